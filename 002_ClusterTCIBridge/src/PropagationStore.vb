' Keeps received propagation spots in a SQLite file in a Propagation folder beside the executable.
' The constructor creates the folder, file and table as needed. AddSpot inserts one spot and lets
' the table's UNIQUE key drop repeats, and on every hundredth counted call it also deletes rows
' older than 24 hours. GetPropagationSpots returns recent endpoint pairs for plotting. Timestamps
' are stored in UTC as "yyyy-MM-dd HH:mm:ss" text, and the cleanup and the query compare them as
' strings, which orders correctly only because every value has that fixed-width format.
Imports System.Data.SQLite
Imports System.IO
' Stores PSK-Reporter spots in a local SQLite database.
' This class handles creation of the database, schema setup,
' inserts, and lightweight querying/cleanup.
Public Class PropagationStore

    Private ReadOnly dbPath As String
    Private ReadOnly connectionString As String

    ''' <summary>
    ''' Shared by all instances, so the cleanup cadence counts calls across every store and includes
    ''' ignored duplicates. It is not advanced when the insert throws.
    ''' </summary>
    Private Shared insertCounter As Integer = 0

    ' Constructor: Sets database path under /Propagation
    ' Ensures database file exists, then makes sure schema is created
    Public Sub New()
        ' Directory setup
        Dim folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Propagation")
        If Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)

        dbPath = Path.Combine(folder, "propagation.sqlite")
        ' Each method opens and disposes its own connection with this string instead of keeping
        ' one open.
        connectionString = $"Data Source={dbPath};Version=3;"

        ' Create the file if not existing
        If Not File.Exists(dbPath) Then
            ' An existing file is reused as it is, and the schema step below still runs for it.
            SQLiteConnection.CreateFile(dbPath)
            WriteDebug("PropagationStore: New database created", LogLevel.DebugLevel)
        End If

        ' Always ensure schema exists
        EnsureSchema()
    End Sub

    ' Creates the Propagation table (if it does not exist).
    ' The table has a UNIQUE constraint on TimestampUtc, DxCallsign, SpotterCall, Frequency
    ' so duplicate spots are automatically ignored by SQLite.
    Private Sub EnsureSchema()
        Using conn As New SQLiteConnection(connectionString)
            conn.Open()

            ' IF NOT EXISTS leaves an existing table untouched, so a column added to this
            ' statement never reaches a database created earlier.
            Dim createSql As String = "
                CREATE TABLE IF NOT EXISTS PropagationReports (
                    Id            INTEGER PRIMARY KEY AUTOINCREMENT,
                    TimestampUtc  TEXT NOT NULL,
                    InsertedUtc   TEXT NOT NULL,
                    DxCallsign    TEXT NOT NULL,
                    DxLat         REAL,
                    DxLon         REAL,
                    SpotterCall   TEXT NOT NULL,
                    SpotterLat    REAL,
                    SpotterLon    REAL,
                    Frequency     REAL NOT NULL,
                    Band          TEXT,
                    Mode          TEXT,
                    Modegroup     TEXT,
                    SNR           REAL,
                    Source        TEXT,
                    RawData       TEXT,
                    UNIQUE (TimestampUtc, DxCallsign, SpotterCall, Frequency)
                );"
            Using cmd As New SQLiteCommand(createSql, conn)
                cmd.ExecuteNonQuery()
            End Using

        End Using

        WriteDebug("PropagationStore: Schema ensured", LogLevel.DebugLevel)
    End Sub


    ' Adds a spot to the database.
    ' Duplicate spots (same timestamp, call, spotter, and frequency) are automatically ignored
    ' Logs the result in debug output.
    Public Sub AddSpot(dxCall As String, dxLat As Double?, dxLon As Double?,
                   spotterCall As String, spotterLat As Double?, spotterLon As Double?,
                   freq As Double, band As String, mode As String, modegroup As String,
                   snr As Double?, source As String, timestampUtc As DateTime,
                   Optional rawData As String = Nothing)
        Try
            Using conn As New SQLiteConnection(connectionString)
                conn.Open()

                ' Insert
                Dim insertSql As String = "
            INSERT OR IGNORE INTO PropagationReports
            (TimestampUtc, InsertedUtc, DxCallsign, DxLat, DxLon,
             SpotterCall, SpotterLat, SpotterLon, Frequency,
             Band, Mode, Modegroup, SNR, Source, RawData)
            VALUES
            (@ts, @ins, @dx, @dxLat, @dxLon,
             @spotter, @sLat, @sLon, @freq,
             @band, @mode, @modegroup, @snr, @src, @raw);"

                Using cmd As New SQLiteCommand(insertSql, conn)
                    ' ToUniversalTime treats a value of Kind Unspecified as local time and shifts
                    ' it. The format drops fractions of a second, so two reports with the same DX
                    ' call, spotter and frequency within one second collide on the UNIQUE key.
                    cmd.Parameters.Add("@ts", DbType.String).Value = timestampUtc.ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss")
                    ' Records when the row was written, apart from when the spot was heard;
                    ' cleanup and queries use only TimestampUtc.
                    cmd.Parameters.Add("@ins", DbType.String).Value = DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")
                    cmd.Parameters.Add("@dx", DbType.String).Value = dxCall
                    cmd.Parameters.Add("@spotter", DbType.String).Value = spotterCall
                    cmd.Parameters.Add("@freq", DbType.Double).Value = freq
                    ' A missing band, mode or mode group is stored as an empty string rather than
                    ' NULL.
                    cmd.Parameters.Add("@band", DbType.String).Value = If(band, "")
                    cmd.Parameters.Add("@mode", DbType.String).Value = If(mode, "")
                    cmd.Parameters.Add("@modegroup", DbType.String).Value = If(modegroup, "")
                    cmd.Parameters.Add("@src", DbType.String).Value = source

                    ' Optional fields → use NULL if not provided
                    cmd.Parameters.Add("@dxLat", DbType.Double).Value = If(dxLat.HasValue, DirectCast(dxLat, Object), DBNull.Value)
                    cmd.Parameters.Add("@dxLon", DbType.Double).Value = If(dxLon.HasValue, DirectCast(dxLon, Object), DBNull.Value)
                    cmd.Parameters.Add("@sLat", DbType.Double).Value = If(spotterLat.HasValue, DirectCast(spotterLat, Object), DBNull.Value)
                    cmd.Parameters.Add("@sLon", DbType.Double).Value = If(spotterLon.HasValue, DirectCast(spotterLon, Object), DBNull.Value)
                    cmd.Parameters.Add("@snr", DbType.Double).Value = If(snr.HasValue, DirectCast(snr, Object), DBNull.Value)
                    ' RawData, unlike band and mode, becomes NULL when absent.
                    cmd.Parameters.Add("@raw", DbType.String).Value = If(rawData, DBNull.Value)

                    ' INSERT OR IGNORE returns 0 rows for a duplicate instead of throwing, which
                    ' is how the two log messages are told apart.
                    Dim rows As Integer = cmd.ExecuteNonQuery()

                    If rows > 0 Then
                        WriteDebug($"PropagationStore: Added spot {dxCall} via {spotterCall} on {freq} Hz {band}/{mode}", LogLevel.DebugLevel)
                    Else
                        WriteDebug($"PropagationStore: Ignored duplicate spot {dxCall}/{spotterCall} on {freq} Hz {band}/{mode}", LogLevel.DebugLevel)
                    End If
                End Using
            End Using
            insertCounter += 1

            ' Only run cleanup every 100 inserts
            If insertCounter Mod 100 = 0 Then
                ' Cleanup has its own Try, so a failure here is logged as a cleanup error and does
                ' not affect the spot already stored.
                Try
                    Using conn2 As New SQLiteConnection(connectionString)
                        conn2.Open()
                        ' The cutoff is compared as text with TimestampUtc. A spot heard 25 hours
                        ' ago sorts before this cutoff string and is deleted; one heard 23 hours
                        ' ago stays.
                        Dim cutoff = DateTime.UtcNow.AddHours(-24)
                        Dim deleteSql As String = "DELETE FROM PropagationReports WHERE TimestampUtc < @cutoff;"
                        Using cmdDel As New SQLiteCommand(deleteSql, conn2)
                            cmdDel.Parameters.AddWithValue("@cutoff", cutoff.ToString("yyyy-MM-dd HH:mm:ss"))
                            Dim deleted = cmdDel.ExecuteNonQuery()
                            If deleted > 0 Then
                                WriteDebug($"PropagationStore: Cleanup removed {deleted} old rows", LogLevel.Info)
                            End If
                        End Using
                    End Using
                Catch ex As Exception
                    WriteDebug("PropagationStore: Cleanup failed - " & ex.Message, LogLevel.Error)
                End Try
            End If

        Catch ex As Exception
            WriteDebug("PropagationStore: AddSpot failed - " & ex.Message, LogLevel.Error)
        End Try
    End Sub


    ' Returns all spots from the last X minutes (default = 60).
    ' Optionally filter by Band and/or Modegroup.
    ' The result is distinct (no duplicates) and useful for map plotting.
    ' Returns a list of endpoints (Dx and Spotter positions).
    ' Each tuple = (DxLat, DxLon, SpotterLat, SpotterLon, Band, Modegroup)

    Public Function GetPropagationSpots(Optional minutesBack As Integer = 60,
                                    Optional bandFilter As String = Nothing,
                                    Optional modegroupFilter As String = Nothing) _
                                    As List(Of (Double, Double, Double, Double, String, String))
        Dim result As New List(Of (Double, Double, Double, Double, String, String))
        Try
            ' With the default of 60, rows stamped at or after one hour before now are kept. Zero
            ' moves the cutoff to now, and a negative value moves it into the future.
            Dim cutoff As DateTime = DateTime.UtcNow.AddMinutes(-minutesBack)
            Using conn As New SQLiteConnection(connectionString)
                conn.Open()
                ' SELECT includes Modegroup
                Dim sql As String = "
    SELECT DISTINCT DxLat, DxLon, SpotterLat, SpotterLon, Band, Modegroup
FROM PropagationReports
WHERE TimestampUtc >= @cutoff
  AND DxLat IS NOT NULL AND DxLon IS NOT NULL
  AND SpotterLat IS NOT NULL AND SpotterLon IS NOT NULL"

                ' Each filter adds its condition here and its parameter below under the same test,
                ' and the two checks must stay matched. An empty or Nothing filter means no
                ' filtering on that column.
                If Not String.IsNullOrEmpty(bandFilter) Then
                    sql &= " AND Band = @band"
                End If
                If Not String.IsNullOrEmpty(modegroupFilter) Then
                    sql &= " AND Modegroup = @modegroup"
                End If
                sql &= ";"
                ' DISTINCT applies to the six returned columns, so repeated reports between the
                ' same two positions on one band and mode group yield one entry.
                Using cmd As New SQLiteCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@cutoff", cutoff.ToString("yyyy-MM-dd HH:mm:ss"))
                    If Not String.IsNullOrEmpty(bandFilter) Then
                        cmd.Parameters.AddWithValue("@band", bandFilter)
                    End If
                    If Not String.IsNullOrEmpty(modegroupFilter) Then
                        cmd.Parameters.AddWithValue("@modegroup", modegroupFilter)
                    End If
                    Using reader = cmd.ExecuteReader()
                        ' GetDouble is called without null checks because the WHERE clause already
                        ' excludes rows with any missing coordinate.
                        While reader.Read()
                            ' Tuple includes Modegroup as 6th element (index 5)
                            Dim dxLat = reader.GetDouble(0)
                            Dim dxLon = reader.GetDouble(1)
                            Dim spotterLat = reader.GetDouble(2)
                            Dim spotterLon = reader.GetDouble(3)
                            ' Band and mode group can still be NULL, and are returned as empty
                            ' strings in that case.
                            Dim band As String = If(reader.IsDBNull(4), "", reader.GetString(4))
                            Dim modegroup As String = If(reader.IsDBNull(5), "", reader.GetString(5))
                            result.Add((dxLat, dxLon, spotterLat, spotterLon, band, modegroup))
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' On failure the error is logged and the rows read so far are returned, or an empty
            ' list if the failure came before any row.
            WriteDebug("PropagationStore: GetPropagationSpots failed - " & ex.Message, LogLevel.Error)
        End Try
        Return result
    End Function

End Class
