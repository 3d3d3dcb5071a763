' Keeps local lookup tables of the callsigns on three online user lists (LoTW, eQSL and Club Log)
' and answers per-callsign queries against them. LoadAsync runs three independent loaders. Each
' one downloads its list or reuses a recent cached copy in the cache-hash folder. It then rebuilds
' that list's SQLite database only when the cache is newer than the database, using matching file
' write times as the marker. GetUserSourcesShort and its three private lookups open each database
' read-only per query, so they see whatever the last finished rebuild left on disk.
' StartBackgroundLoopAsync repeats the load hourly until shutdown, and the Is...Loaded flags
' report which lists have loaded successfully at least once.
Imports System.Data.SQLite
Imports System.IO
Imports System.Net.Http

Public Class QslUserSources
    ''' <summary>
    ''' Each value is a separate bit, so values combine with Or; for example, LoTW Or ClubLog gives
    ''' 5, and None (0) means no source.
    ''' </summary>
    <Flags>
    Public Enum QslSource
        None = 0
        LoTW = 1
        EQSL = 2
        ClubLog = 4
    End Enum


    ''' <summary>
    ''' Part of the Club Log cache file name, so changing this value points the loader at a file
    ''' that does not exist yet, which forces a fresh download and database rebuild.
    ''' </summary>
    Private Const ImporterVersion As String = "v2"

    ''' <summary>
    ''' Set to True only after a successful load or a confirmed up-to-date database. A later failed
    ''' load does not reset it.
    ''' </summary>
    Private _isLotwLoaded As Boolean = False
    Public ReadOnly Property IsLotwLoaded As Boolean
        Get
            Return _isLotwLoaded
        End Get
    End Property

    Private _isEqslLoaded As Boolean = False
    Public ReadOnly Property IsEqslLoaded As Boolean
        Get
            Return _isEqslLoaded
        End Get
    End Property

    Private _isClublogLoaded As Boolean = False
    Public ReadOnly Property IsClublogLoaded As Boolean
        Get
            Return _isClublogLoaded
        End Get
    End Property

    Private Shared ReadOnly lotwUrl As String = "https://lotw.arrl.org/lotw-user-activity.csv"
    Private Shared ReadOnly eqslUrl As String = "https://www.eqsl.cc/qslcard/DownloadedFiles/AGMemberList.txt"
    Private Shared ReadOnly clublogUrl As String = "https://cdn.clublog.org/clublog-users.json.zip"

    ''' <summary>
    ''' The three *CacheFile paths hold the raw downloaded lists. The SQLite databases sit in the
    ''' same folder, but each method rebuilds their paths from BaseDirectory.
    ''' </summary>
    Private ReadOnly cacheFolder As String
    Private ReadOnly lotwCacheFile As String
    Private ReadOnly eqslCacheFile As String

    Private ReadOnly clublogCacheFile As String

    ''' <summary>
    ''' Creating the cache folder here lets the first cache write succeed even before any loader has
    ''' run.
    ''' </summary>
    Public Sub New()

        cacheFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cache-hash")
        If Not Directory.Exists(cacheFolder) Then Directory.CreateDirectory(cacheFolder)

        lotwCacheFile = Path.Combine(cacheFolder, "lotw-users.csv")
        eqslCacheFile = Path.Combine(cacheFolder, "eqsl-users.txt")
        clublogCacheFile = Path.Combine(cacheFolder, $"clublog-users.{ImporterVersion}.json")
    End Sub

    ''' <summary>
    ''' Builds a short tag string from the three lookups in a fixed order. For example, a callsign
    ''' on LoTW and on Club Log with hasOqrs 1 gives "L | C (OQRS)"; a callsign found nowhere, or
    ''' looked up before any database exists, gives an empty string.
    ''' </summary>
    Public Function GetUserSourcesShort(callsign As String) As String
        Dim sources As New List(Of String)()

        If IsLotwUser(callsign) Then sources.Add("L")
        If IsEqslUser(callsign) Then sources.Add("E")

        ' Club Log has three outcomes: Nothing adds no tag, False adds "C", and True adds "C
        ' (OQRS)".
        Dim clublog = GetClublogStatus(callsign)

        If clublog.HasValue Then
            If clublog.Value Then
                sources.Add("C (OQRS)")
            Else
                sources.Add("C")
            End If
        End If

        Return String.Join(" | ", sources)

    End Function

    ''' <summary>
    ''' Returns Nothing when the database file is missing, the callsign has no row, or any error
    ''' occurs. Otherwise it returns whether the stored hasOqrs is 1. A Nothing callsign fails
    ''' inside the Try and also yields Nothing.
    ''' </summary>
    Private Function GetClublogStatus(callsign As String) As Boolean?
        Dim dbFile As String = Path.Combine(
        AppDomain.CurrentDomain.BaseDirectory,
            "cache-hash",
            "clublogusers.sqlite"
    )
        If Not File.Exists(dbFile) Then Return Nothing

        Try
            ' Opens a new read-only connection for every call, so a lookup never holds the
            ' database open between queries.
            Using conn As New SQLiteConnection($"Data Source={dbFile};Version=3;Read Only=True;")
                conn.Open()

                Using cmd As New SQLiteCommand(
                    "SELECT hasOqrs FROM clublogusers WHERE callsign=@cs LIMIT 1", conn)

                    ' The loaders store callsigns in upper case, so the key is upper-cased too; a
                    ' lookup for "dl1abc" then matches the stored "DL1ABC".
                    cmd.Parameters.AddWithValue("@cs", callsign.ToUpperInvariant())

                    Dim res = cmd.ExecuteScalar()
                    If res Is Nothing OrElse res Is DBNull.Value Then
                        Return Nothing
                    End If

                    ' The loader writes only 0 or 1 here. SQLite hands the integer back as a boxed
                    ' 64-bit value, which CInt converts before the comparison.
                    Return CInt(res) = 1
                End Using
            End Using
        Catch ex As Exception
            Logger.WriteDebug($"GetClublogStatus() error for {callsign}: {ex.Message}", LogLevel.Warn)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Yes/no membership test against the LoTW database. A missing file, a missing row or any error
    ''' gives False, so a rebuild in progress (file deleted or table still empty) reads as "not a
    ''' user".
    ''' </summary>
    Private Function IsLotwUser(callsign As String) As Boolean
        Dim dbFile As String = Path.Combine(
        AppDomain.CurrentDomain.BaseDirectory,
        "cache-hash",
        "lotwusers.sqlite"
    )
        If Not File.Exists(dbFile) Then Return False

        Try
            Using conn As New SQLiteConnection($"Data Source={dbFile};Version=3;Read Only=True;")
                conn.Open()

                Using cmd As New SQLiteCommand(
                "SELECT 1 FROM lotwusers WHERE callsign=@cs LIMIT 1", conn)

                    cmd.Parameters.AddWithValue("@cs", callsign.ToUpperInvariant())
                    ' SELECT 1 yields 1 when a row exists and Nothing when none does, so the
                    ' result of ExecuteScalar decides the answer.
                    Return cmd.ExecuteScalar() IsNot Nothing
                End Using
            End Using
        Catch ex As Exception
            Logger.WriteDebug($"IsLotwUser() error for {callsign}: {ex.Message}", LogLevel.Warn)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as IsLotwUser, against the eQSL database and table.
    ''' </summary>
    Private Function IsEqslUser(callsign As String) As Boolean
        Dim dbFile As String = Path.Combine(
        AppDomain.CurrentDomain.BaseDirectory,
        "cache-hash",
        "eqslusers.sqlite"
    )
        If Not File.Exists(dbFile) Then Return False

        Try
            Using conn As New SQLiteConnection($"Data Source={dbFile};Version=3;Read Only=True;")
                conn.Open()

                Using cmd As New SQLiteCommand(
                "SELECT 1 FROM eqslusers WHERE callsign=@cs LIMIT 1", conn)

                    cmd.Parameters.AddWithValue("@cs", callsign.ToUpperInvariant())
                    Return cmd.ExecuteScalar() IsNot Nothing
                End Using
            End Using
        Catch ex As Exception
            Logger.WriteDebug($"IsEqslUser() error for {callsign}: {ex.Message}", LogLevel.Warn)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Background loop started once by Form1: loads the lists now and then every hour. A load
    ''' within 24 hours of the last download reuses the cached files, so the lists are fetched
    ''' again once a day. Ends when the program shuts down.
    ''' </summary>
    Public Shared Async Function StartBackgroundLoopAsync() As Task
        ' The shutdown flag is checked only before each pass, so the loop can still sleep up to an
        ' hour after shutdown begins. When Form1.Users is Nothing, the pass skips the load but
        ' still waits.
        Do Until Form1.isShuttingDown
            If Form1.Users IsNot Nothing Then Await Form1.Users.LoadAsync()
            Await Task.Delay(TimeSpan.FromHours(1))
        Loop
    End Function

    Public Async Function LoadAsync() As Task
        ' The three loaders run concurrently and write separate files. Each one catches and logs
        ' its own errors inside its Try, so one failed list does not stop the others.
        Await Task.WhenAll(LoadLotwAsync(), LoadEqslAsync(), LoadClublogAsync())
    End Function

    ''' <summary>
    ''' Two stages: get the CSV text (cache if under 24 hours old, otherwise download), then rebuild
    ''' lotwusers.sqlite only if it is missing or older than the cache. A newer download always
    ''' forces a rebuild.
    ''' </summary>
    Private Async Function LoadLotwAsync() As Task
        Dim sw = Stopwatch.StartNew()

        Dim lotwSqliteFile As String = Path.Combine(
        AppDomain.CurrentDomain.BaseDirectory,
        "cache-hash",
        "lotwusers.sqlite"
    )
        Dim rebuildNeeded As Boolean = False

        Try
            ' CreateDirectory does nothing when the folder already exists, so calling it on every
            ' load costs little.
            Directory.CreateDirectory(Path.GetDirectoryName(lotwSqliteFile)) ' CreateFile/OpenAsync failen sonst, wenn cache-hash noch fehlt?!
            Dim contents As String = Nothing
            ' Cache aktuell?
            If File.Exists(lotwCacheFile) AndAlso
               (DateTime.UtcNow - File.GetLastWriteTimeUtc(lotwCacheFile) <= TimeSpan.FromHours(24)) Then
                ' Reading the cache here lets a missing or stale database be rebuilt without a
                ' download.
                contents = File.ReadAllText(lotwCacheFile)
                Logger.WriteDebug("QslUserSources - LoadLotwAsync() Loaded LOTW list from cache", LogLevel.DebugLevel)

                If Not File.Exists(lotwSqliteFile) Then
                    rebuildNeeded = True
                    Logger.WriteDebug("QslUserSources - LoadLotwAsync() Database missing -> rebuild", LogLevel.DebugLevel)
                Else
                    Dim dbTime = File.GetLastWriteTimeUtc(lotwSqliteFile)
                    Dim cacheTime = File.GetLastWriteTimeUtc(lotwCacheFile)

                    ' A rebuild stamps the database with the cache file's write time, so equal
                    ' times mean the database came from this cache. Only a newer download makes
                    ' the cache newer and forces a rebuild.
                    ' Under Mono a stamped time keeps only microseconds, so less than 1 ms apart is the same time.
                    If cacheTime - dbTime >= TimeSpan.FromMilliseconds(1) Then
                        rebuildNeeded = True
                        Logger.WriteDebug("QslUserSources - LoadLotwAsync() Database older than cache -> rebuild", LogLevel.DebugLevel)
                    Else
                        Logger.WriteDebug("QslUserSources - LoadLotwAsync() Database up-to-date, skipping rebuild", LogLevel.DebugLevel)
                    End If
                End If
            Else
                ' GetStringAsync throws on a non-success HTTP status. The Catch below then logs
                ' it, leaving the old cache and database in place.
                Using httpClient As New HttpClient()
                    contents = Await httpClient.GetStringAsync(lotwUrl)
                    ' Overwrites the cache file, which gives it a fresh write time. The database
                    ' stamp then follows that time after the rebuild.
                    Using sw2 As New StreamWriter(lotwCacheFile, False, System.Text.Encoding.UTF8)
                        Await sw2.WriteAsync(contents)
                    End Using
                    Logger.WriteDebug("QslUserSources - LoadLotwAsync() Downloaded LOTW list from server", LogLevel.DebugLevel)
                End Using
                rebuildNeeded = True
            End If

            ' Skip path: the database already matches the cache, so only the flag and timing are
            ' recorded.
            If Not rebuildNeeded Then
                _isLotwLoaded = True
                sw.Stop()
                Logger.WriteDebug($"QslUserSources - LoadLotwAsync() Skipped rebuild, DB up-to-date (took {sw.ElapsedMilliseconds} ms)", LogLevel.DebugLevel)
                Return
            End If

            ' The database is deleted and recreated, so CREATE TABLE always starts from an empty
            ' file. Until the commit, lookups see no file or an empty table.
            If File.Exists(lotwSqliteFile) Then File.Delete(lotwSqliteFile)
            SQLiteConnection.CreateFile(lotwSqliteFile)

            ' Synchronous=OFF together with one transaction around all inserts keeps the bulk
            ' import fast.
            Using sqliteConn As New SQLiteConnection($"Data Source={lotwSqliteFile};Version=3;Synchronous=OFF;")
                Await sqliteConn.OpenAsync()

                Using createCmd = New SQLiteCommand("
                CREATE TABLE IF NOT EXISTS lotwusers (
                    callsign TEXT PRIMARY KEY
                );
                CREATE INDEX IF NOT EXISTS idx_lotw_callsign ON lotwusers(callsign);
            ", sqliteConn)
                    Await createCmd.ExecuteNonQueryAsync()
                End Using

                ' INSERT OR IGNORE drops a repeated callsign instead of failing on the primary
                ' key. insertedCount still counts each attempt, so it can exceed the row count.
                Dim insertCmd As New SQLiteCommand("INSERT OR IGNORE INTO lotwusers (callsign) VALUES (@cs)", sqliteConn)
                insertCmd.Parameters.Add(New SQLiteParameter("@cs"))

                Dim insertedCount As Integer = 0

                ' If anything throws before Commit, disposing the transaction rolls back all
                ' inserts of this run.
                Using transaction = sqliteConn.BeginTransaction()
                    Using reader As New StringReader(contents)
                        Dim line As String
                        Do
                            line = Await reader.ReadLineAsync()
                            If line Is Nothing Then Exit Do
                            If String.IsNullOrWhiteSpace(line) Then Continue Do
                            ' Only the first comma-separated field is used. For example, " dl1abc
                            ' ,x,y" is stored as "DL1ABC". No header line is skipped, and lines
                            ' that are blank or have an empty first field add nothing.
                            Dim f = line.Split(","c)
                            If f.Length > 0 AndAlso Not String.IsNullOrWhiteSpace(f(0)) Then
                                insertCmd.Parameters("@cs").Value = f(0).Trim().ToUpperInvariant()
                                Await insertCmd.ExecuteNonQueryAsync()
                                insertedCount += 1
                                ' Logs progress at Trace level every 40000 attempted inserts, at
                                ' 40000, 80000 and so on.
                                If insertedCount Mod 40000 = 0 Then
                                    Logger.WriteDebug($"QslUserSources - LoadLotwAsync() LoTW import: inserted {insertedCount}", LogLevel.Trace)
                                End If
                            End If
                        Loop
                    End Using
                    transaction.Commit()
                End Using
            End Using

            ' Markierung auf LoTW-Cachefile-Zeit setzen
            File.SetLastWriteTimeUtc(lotwSqliteFile, File.GetLastWriteTimeUtc(lotwCacheFile))

            ' The flag is set only after the commit and the timestamp copy, so a partly built
            ' database never counts as loaded.
            _isLotwLoaded = True
            Logger.WriteDebug("QslUserSources - LoadLotwAsync() LoTW list stored in SQLite", LogLevel.Info)

        Catch ex As Exception
            ' Any failure ends up here: download, file I/O or SQLite. The error is logged and not
            ' rethrown, so LoadAsync and the hourly loop continue.
            Logger.WriteDebug("QslUserSources - LoadLotwAsync() failed: " & ex.Message, LogLevel.Warn)
        End Try

        ' Timing is logged on the rebuild and failure paths; the skip path logged its own timing
        ' before returning.
        sw.Stop()
        Logger.WriteDebug($"QslUserSources - LoadLotwAsync() Took {sw.ElapsedMilliseconds} ms", LogLevel.DebugLevel)
    End Function

    ''' <summary>
    ''' Same cache, download and rebuild scheme as LoadLotwAsync, with a 24-hour window. Each line
    ''' of the list is one whole callsign, after a header line.
    ''' </summary>
    Private Async Function LoadEqslAsync() As Task

        Dim sw = Stopwatch.StartNew()

        Dim eqslSqliteFile As String = Path.Combine(
        AppDomain.CurrentDomain.BaseDirectory,
        "cache-hash",
        "eqslusers.sqlite"
    )

        Dim rebuildNeeded As Boolean = False

        Try
            ' Makes sure the cache-hash folder exists before any cache or database file is
            ' written.
            Directory.CreateDirectory(Path.GetDirectoryName(eqslSqliteFile)) 'CreateFile/OpenAsync failen sonst, wenn cache-hash noch fehlt?!
            Dim contents As String = Nothing
            If File.Exists(eqslCacheFile) AndAlso
               (DateTime.UtcNow - File.GetLastWriteTimeUtc(eqslCacheFile) <= TimeSpan.FromHours(24)) Then

                contents = File.ReadAllText(eqslCacheFile)
                Logger.WriteDebug("QslUserSources - LoadEqslAsync() Loaded EQSL list from cache", LogLevel.DebugLevel)

                If Not File.Exists(eqslSqliteFile) Then
                    rebuildNeeded = True
                    Logger.WriteDebug("QslUserSources - LoadEqslAsync() Database missing -> rebuild", LogLevel.DebugLevel)
                Else
                    Dim dbTime = File.GetLastWriteTimeUtc(eqslSqliteFile)
                    Dim cacheTime = File.GetLastWriteTimeUtc(eqslCacheFile)

                    ' Under Mono a stamped time keeps only microseconds, so less than 1 ms apart is the same time.
                    If cacheTime - dbTime >= TimeSpan.FromMilliseconds(1) Then
                        rebuildNeeded = True
                        Logger.WriteDebug("QslUserSources - LoadEqslAsync() Database older than cache -> rebuild", LogLevel.DebugLevel)
                    Else
                        Logger.WriteDebug("QslUserSources - LoadEqslAsync() Database up-to-date, skipping rebuild", LogLevel.DebugLevel)
                    End If
                End If
            Else
                Using httpClient As New HttpClient()
                    contents = Await httpClient.GetStringAsync(eqslUrl)
                    Using sw2 As New StreamWriter(eqslCacheFile, False, System.Text.Encoding.UTF8)
                        Await sw2.WriteAsync(contents)
                    End Using
                    Logger.WriteDebug("QslUserSources - LoadEqslAsync() Downloaded EQSL list from server", LogLevel.DebugLevel)
                End Using
                rebuildNeeded = True
            End If

            If Not rebuildNeeded Then
                _isEqslLoaded = True
                sw.Stop()
                Logger.WriteDebug($"QslUserSources - LoadEqslAsync() Skipped rebuild, DB up-to-date (took {sw.ElapsedMilliseconds} ms)", LogLevel.DebugLevel)
                Return
            End If

            ' Full rebuild from scratch, as for LoTW. Lookups in IsEqslUser return False until the
            ' commit.
            If File.Exists(eqslSqliteFile) Then File.Delete(eqslSqliteFile)
            SQLiteConnection.CreateFile(eqslSqliteFile)

            Using sqliteConn As New SQLiteConnection($"Data Source={eqslSqliteFile};Version=3;Synchronous=OFF;")
                Await sqliteConn.OpenAsync()

                Using createCmd = New SQLiteCommand("
                CREATE TABLE IF NOT EXISTS eqslusers (
                    callsign TEXT PRIMARY KEY
                );
                CREATE INDEX IF NOT EXISTS idx_eqsl_callsign ON eqslusers(callsign);
            ", sqliteConn)
                    Await createCmd.ExecuteNonQueryAsync()
                End Using

                Dim insertCmd As New SQLiteCommand("INSERT OR IGNORE INTO eqslusers (callsign) VALUES (@cs)", sqliteConn)
                insertCmd.Parameters.Add(New SQLiteParameter("@cs"))

                Dim insertedCount As Integer = 0

                Using transaction = sqliteConn.BeginTransaction()
                    Using reader As New StringReader(contents)
                        Dim line As String
                        ' The first non-blank line is treated as a header and dropped. Blank lines
                        ' before it are skipped without using up the header slot.
                        Dim firstLine As Boolean = True
                        Do
                            line = Await reader.ReadLineAsync()
                            If line Is Nothing Then Exit Do
                            If String.IsNullOrWhiteSpace(line) Then Continue Do
                            If firstLine Then
                                firstLine = False
                                Continue Do
                            End If
                            ' The whole trimmed line is the key, with no splitting; "  dl1abc "
                            ' becomes "DL1ABC". INSERT OR IGNORE drops repeats.
                            insertCmd.Parameters("@cs").Value = line.Trim().ToUpperInvariant()
                            Await insertCmd.ExecuteNonQueryAsync()
                            insertedCount += 1
                            If insertedCount Mod 40000 = 0 Then
                                Logger.WriteDebug($"QslUserSources - LoadEqslAsync() EQSL import: inserted {insertedCount}", LogLevel.Trace)
                            End If
                        Loop
                    End Using
                    ' Commits all rows at once; an exception before this rolls the whole import
                    ' back when the transaction is disposed.
                    transaction.Commit()
                End Using
            End Using

            ' Markierung auf eqsl-Cachefile-Zeit setzen
            File.SetLastWriteTimeUtc(eqslSqliteFile, File.GetLastWriteTimeUtc(eqslCacheFile))

            ' Set only after the commit and stamp; a failed run leaves the previous value.
            _isEqslLoaded = True
            Logger.WriteDebug("QslUserSources - LoadEqslAsync() EQSL list stored in SQLite", LogLevel.Info)

        Catch ex As Exception
            Logger.WriteDebug("QslUserSources - LoadEqslAsync() failed: " & ex.Message, LogLevel.Warn)
        End Try

        sw.Stop()
        Logger.WriteDebug($"QslUserSources - LoadEqslAsync() Took {sw.ElapsedMilliseconds} ms", LogLevel.DebugLevel)
    End Function

    ''' <summary>
    ''' Club Log variant. It uses a 7-day cache window, the download is a zip whose first entry is
    ''' JSON, and each row also stores a 0/1 flag taken from the entry's "oqrs" value.
    ''' </summary>
    Private Async Function LoadClublogAsync() As Task

        Dim sw = Stopwatch.StartNew()

        Dim clublogSqliteFile As String = Path.Combine(
        AppDomain.CurrentDomain.BaseDirectory,
        "cache-hash",
        "clublogusers.sqlite"
    )

        Dim rebuildNeeded As Boolean = False

        Try
            ' Unlike the other loaders, no text is kept in memory. The rebuild below streams the
            ' JSON straight from the cache file.
            Directory.CreateDirectory(Path.GetDirectoryName(clublogSqliteFile))
            ' Cache prüfen / herunterladen
            If File.Exists(clublogCacheFile) AndAlso
       (DateTime.UtcNow - File.GetLastWriteTimeUtc(clublogCacheFile) <= TimeSpan.FromDays(7)) Then

                ' The cache is reused for up to 7 days, while LoTW and eQSL are reused for only 24
                ' hours.
                Logger.WriteDebug("QslUserSources - LoadClublogAsync() Loaded Clublog list from cache", LogLevel.DebugLevel)

                If Not File.Exists(clublogSqliteFile) Then
                    rebuildNeeded = True
                    Logger.WriteDebug("QslUserSources - LoadClublogAsync() Database missing -> rebuild", LogLevel.DebugLevel)
                Else
                    Dim dbTime As DateTime = File.GetLastWriteTimeUtc(clublogSqliteFile)
                    Dim cacheTime As DateTime = File.GetLastWriteTimeUtc(clublogCacheFile)

                    ' Under Mono a stamped time keeps only microseconds, so less than 1 ms apart is the same time.
                    If cacheTime - dbTime >= TimeSpan.FromMilliseconds(1) Then
                        rebuildNeeded = True
                        Logger.WriteDebug("QslUserSources - LoadClublogAsync() Database older than cache -> rebuild", LogLevel.DebugLevel)
                    Else
                        Logger.WriteDebug("QslUserSources - LoadClublogAsync() Database up-to-date, skipping rebuild", LogLevel.DebugLevel)
                    End If
                End If
            Else

                Using httpClient As New HttpClient()
                    ' The whole archive is held in memory as bytes. Only the unpacked JSON is
                    ' written to disk as the cache file.
                    Dim bytes = Await httpClient.GetByteArrayAsync(clublogUrl)
                    Using ms As New MemoryStream(bytes)
                        Using zip As New Compression.ZipArchive(ms)
                            ' Only the first archive entry is read. An archive with no entries
                            ' throws here, and the Catch below logs it.
                            Using zipEntry As Stream = zip.Entries(0).Open()
                                ' FileMode.Create truncates any older cache, and the new write
                                ' time makes it newer than the database, which forces the rebuild.
                                Using fs As New FileStream(clublogCacheFile, FileMode.Create, FileAccess.Write)
                                    Await zipEntry.CopyToAsync(fs)
                                End Using
                            End Using
                        End Using
                    End Using
                End Using

                Logger.WriteDebug("QslUserSources - LoadClublogAsync() Downloaded Clublog list from server", LogLevel.DebugLevel)
                rebuildNeeded = True
            End If

            If Not rebuildNeeded Then
                _isClublogLoaded = True
                sw.Stop()
                Logger.WriteDebug($"QslUserSources - LoadClublogAsync() Skipped rebuild, DB up-to-date (took {sw.ElapsedMilliseconds} ms)", LogLevel.DebugLevel)
                Return
            End If

            ' Neue DB schreiben
            If File.Exists(clublogSqliteFile) Then File.Delete(clublogSqliteFile)
            SQLiteConnection.CreateFile(clublogSqliteFile)

            Using conn As New SQLiteConnection($"Data Source={clublogSqliteFile};Version=3;Synchronous=OFF;")
                Await conn.OpenAsync()

                Using tableCmd As New SQLiteCommand("
                CREATE TABLE IF NOT EXISTS clublogusers (
                    callsign TEXT PRIMARY KEY,
                    hasOqrs INTEGER NOT NULL
                );
                CREATE INDEX IF NOT EXISTS idx_clublog_callsign ON clublogusers(callsign);
            ", conn)
                    Await tableCmd.ExecuteNonQueryAsync()
                End Using

                ' Insert-Befehl vorbereiten
                Dim insert As New SQLiteCommand("INSERT OR REPLACE INTO clublogusers (callsign, hasOqrs) VALUES (@cs, @oqrs)", conn)
                ' INSERT OR REPLACE lets a repeated callsign overwrite the earlier row, so the
                ' last occurrence in the file wins.
                insert.Parameters.Add(New SQLiteParameter("@cs"))
                insert.Parameters.Add(New SQLiteParameter("@oqrs"))

                Dim insertedCount As Integer = 0

                ' A single transaction covers the whole streamed import. If the JSON read or an
                ' insert fails, the transaction is disposed without Commit and rolls back.
                Using tx = conn.BeginTransaction()
                    Using fs As FileStream = New FileStream(clublogCacheFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                        Using sr As New StreamReader(fs)
                            Using reader As New Newtonsoft.Json.JsonTextReader(sr)

                                ' Reads the JSON token by token instead of loading it whole, which
                                ' keeps memory flat for a large list.
                                While Await reader.ReadAsync()

                                    ' A property name reached at this level is taken as a
                                    ' callsign. The inner loop consumes that callsign's own
                                    ' object, so its field names are not mistaken for callsigns.
                                    If reader.TokenType = Newtonsoft.Json.JsonToken.PropertyName Then
                                        Dim callsign = reader.Value.ToString().ToUpperInvariant()
                                        Dim oqrs As Boolean = False

                                        ' This read moves onto the callsign's value. If the value
                                        ' is not an object, the callsign is still stored with
                                        ' hasOqrs 0.
                                        If Await reader.ReadAsync() AndAlso
               reader.TokenType = Newtonsoft.Json.JsonToken.StartObject Then

                                            ' Scans the fields of the callsign's object until its
                                            ' EndObject and picks out "oqrs" in any letter case.
                                            While Await reader.ReadAsync() AndAlso
                    reader.TokenType <> Newtonsoft.Json.JsonToken.EndObject

                                                If reader.TokenType = Newtonsoft.Json.JsonToken.PropertyName AndAlso
                       String.Equals(reader.Value?.ToString(), "oqrs", StringComparison.OrdinalIgnoreCase) Then

                                                    ' Moves to the value of "oqrs". Only a JSON boolean
                                                    ' is accepted; a string or number leaves oqrs False.
                                                    Await reader.ReadAsync()
                                                    If reader.TokenType = Newtonsoft.Json.JsonToken.Boolean Then

                                                        oqrs = CBool(reader.Value)
                                                    End If
                                                End If
                                            End While
                                        End If

                                        ' Insert
                                        insert.Parameters("@cs").Value = callsign
                                        ' Examples: {"dl1abc":{"oqrs":true}} stores ("DL1ABC", 1);
                                        ' {"k1xyz":{"oqrs":false}} or an object without "oqrs"
                                        ' stores 0.
                                        insert.Parameters("@oqrs").Value = If(oqrs, 1, 0)
                                        Await insert.ExecuteNonQueryAsync()

                                        insertedCount += 1
                                        ' Trace progress every 40000 inserts; replaced duplicates
                                        ' are counted too.
                                        If insertedCount Mod 40000 = 0 Then
                                            Logger.WriteDebug($"QslUserSources - LoadClublogAsync() Clublog import: inserted {insertedCount}", LogLevel.Trace)
                                        End If

                                    End If

                                End While

                            End Using
                        End Using
                    End Using

                    ' Commit makes all rows visible at once. Only after this is the database
                    ' stamped with the cache file's time.
                    tx.Commit()
                End Using
            End Using

            ' Datum setzen
            File.SetLastWriteTimeUtc(clublogSqliteFile,
        File.GetLastWriteTimeUtc(clublogCacheFile))

            ' Set only after the commit and stamp; a failed run keeps the previous value.
            _isClublogLoaded = True
            Logger.WriteDebug("QslUserSources - LoadClublogAsync() Clublog list stored in SQLite (streaming mode)", LogLevel.Info)

        Catch ex As Exception
            ' Errors are logged and swallowed, like in the other loaders, so LoadAsync's WhenAll
            ' still finishes normally.
            Logger.WriteDebug("QslUserSources - LoadClublogAsync() Clublog load failed: " & ex.Message, LogLevel.Warn)
        End Try

        ' Reached after a rebuild or a failure; the skip path returned earlier with its own timing
        ' log.
        sw.Stop()
        Logger.WriteDebug($"QslUserSources - LoadClublogAsync() Took {sw.ElapsedMilliseconds} ms", LogLevel.DebugLevel)
    End Function

End Class
