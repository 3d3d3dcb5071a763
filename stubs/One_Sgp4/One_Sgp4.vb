' Stand-in for the One_Sgp4 library (not served here): parses a two-line element set, propagates it as a
' Kepler orbit with the J2 secular drift of node, perigee and the TLE's mean-motion change, and turns the
' result into the sub-point (WGS ellipsoid, GMST) and the look angles from an observer. Members 002 calls only.
Imports One_Sgp4.Structure

Namespace One_Sgp4

    Public Class Vector
        Public x As Double, y As Double, z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.x = x : Me.y = y : Me.z = z
        End Sub
    End Class

    ''' <summary>Geodetic position: latitude and longitude in degrees, height in km.</summary>
    Public Class Coordinate
        Private ReadOnly lat As Double, lon As Double, height As Double
        Public Sub New(latitude As Double, longitude As Double, height As Double)
            lat = latitude : lon = longitude : Me.height = height
        End Sub
        Public Function getLatitude() As Double
            Return lat
        End Function
        Public Function getLongitude() As Double
            Return lon
        End Function
        Public Function getHeight() As Double
            Return height
        End Function
    End Class

    ''' <summary>A UTC instant.</summary>
    Public Class EpochTime
        Friend ReadOnly Utc As DateTime
        Public Sub New(time As DateTime)
            Utc = If(time.Kind = DateTimeKind.Local, time.ToUniversalTime(), time)
        End Sub
    End Class

    ''' <summary>Mean elements of one TLE (angles in radians, mean motion in rad/min).</summary>
    Public Class Tle
        Friend Name As String, Epoch As DateTime
        Friend Incl As Double, Raan As Double, Ecc As Double, ArgP As Double, M0 As Double, N0 As Double, NDot As Double
    End Class

    Public Class ParserTLE
        Public Shared Function parseTle(line1 As String, line2 As String, name As String) As Tle
            Dim inv = Globalization.CultureInfo.InvariantCulture
            Dim f = Function(s As String, start As Integer, len As Integer) Double.Parse(s.Substring(start - 1, len).Trim(), inv)
            Dim d2r = Math.PI / 180.0, revDay = 2.0 * Math.PI / 1440.0
            Dim yy = CInt(f(line1, 19, 2))
            Return New Tle With {
                .Name = name,
                .Epoch = New DateTime(If(yy < 57, 2000 + yy, 1900 + yy), 1, 1, 0, 0, 0, DateTimeKind.Utc).AddDays(f(line1, 21, 12) - 1.0),
                .NDot = f(line1, 34, 10) * revDay / 1440.0,
                .Incl = f(line2, 9, 8) * d2r, .Raan = f(line2, 18, 8) * d2r, .Ecc = f("." & line2.Substring(26, 7), 1, 8),
                .ArgP = f(line2, 35, 8) * d2r, .M0 = f(line2, 44, 8) * d2r, .N0 = f(line2, 53, 11) * revDay}
        End Function
    End Class

    ''' <summary>Satellite position in the inertial (TEME) frame, km.</summary>
    Public Class Sgp4Data
        Friend Pos As Vector
    End Class

    Public Class Sgp4
        Public Enum wgsConstant
            WGS_72
            WGS_84
        End Enum

        Private ReadOnly tle As Tle, wgs As WgsParams
        Private ReadOnly results As New List(Of Sgp4Data)

        Public Sub New(tle As Tle, constants As wgsConstant)
            Me.tle = tle : wgs = WgsParams.Pick(constants)
        End Sub

        ''' <summary>Propagates from start to stop (inclusive) in steps of stepMinutes.</summary>
        Public Sub runSgp4Cal(start As EpochTime, [stop] As EpochTime, stepMinutes As Double)
            results.Clear()
            Dim span = ([stop].Utc - start.Utc).TotalMinutes
            For k As Integer = 0 To CInt(Math.Floor(span / stepMinutes + 0.000001))
                results.Add(At(start.Utc.AddMinutes(k * stepMinutes)))
            Next
        End Sub

        Public Function getResults() As List(Of Sgp4Data)
            Return results
        End Function

        ''' <summary>
        ''' Propagates the orbit as a Kepler orbit. The only changes over time are a J2 secular
        ''' drift of node and perigee and the quadratic mean-anomaly term taken from the TLE's
        ''' mean-motion change. The real SGP4 propagator also applies the B* drag term, short-period
        ''' and long-period perturbations and, for deep-space orbits, lunar-solar and resonance
        ''' terms. Positions from this stub therefore drift away from the library's as the time from
        ''' epoch grows.
        ''' </summary>
        Friend Function At(time As DateTime) As Sgp4Data
            Dim t = (time - tle.Epoch).TotalMinutes, e = tle.Ecc, n = tle.N0
            Dim a = (wgs.Mu / (n / 60.0) ^ 2) ^ (1.0 / 3.0)
            Dim k = 1.5 * wgs.J2 * (wgs.Re / (a * (1 - e * e))) ^ 2 * n, ci = Math.Cos(tle.Incl), si = Math.Sin(tle.Incl)
            Dim raan = tle.Raan - k * ci * t, w = tle.ArgP + k * (2.5 * ci * ci - 0.5) * t
            Dim m = tle.M0 + n * t + tle.NDot * t * t
            Dim ea = m
            For i As Integer = 1 To 10 ' Kepler's equation, Newton steps
                ea -= (ea - e * Math.Sin(ea) - m) / (1 - e * Math.Cos(ea))
            Next
            Dim xp = a * (Math.Cos(ea) - e), yp = a * Math.Sqrt(1 - e * e) * Math.Sin(ea)
            Dim cO = Math.Cos(raan), sO = Math.Sin(raan), cw = Math.Cos(w), sw = Math.Sin(w)
            Return New Sgp4Data With {.Pos = New Vector(
                xp * (cO * cw - sO * sw * ci) - yp * (cO * sw + sO * cw * ci),
                xp * (sO * cw + cO * sw * ci) + yp * (cO * cw * ci - sO * sw),
                xp * sw * si + yp * cw * si)}
        End Function
    End Class

    Public Class SatFunctions
        Public Shared Function getSatPositionAtTime(tle As Tle, time As EpochTime, constants As Sgp4.wgsConstant) As Sgp4Data
            Return New Sgp4(tle, constants).At(time.Utc)
        End Function

        Public Shared Function calcSatSubPoint(time As EpochTime, data As Sgp4Data, constants As Sgp4.wgsConstant) As Coordinate
            Dim w = WgsParams.Pick(constants), r = clsOne_Sgp4.EciToEcef(data.Pos, time)
            Dim p = Math.Sqrt(r.x * r.x + r.y * r.y), e2 = w.F * (2 - w.F), lat = Math.Atan2(r.z, p), nr = 0.0
            For i As Integer = 1 To 6
                nr = w.Re / Math.Sqrt(1 - e2 * Math.Sin(lat) ^ 2)
                lat = Math.Atan2(r.z + e2 * nr * Math.Sin(lat), p)
            Next
            nr = w.Re / Math.Sqrt(1 - e2 * Math.Sin(lat) ^ 2)
            Return New Coordinate(lat * 180 / Math.PI, Math.Atan2(r.y, r.x) * 180 / Math.PI,
                                  p * Math.Cos(lat) + r.z * Math.Sin(lat) - w.Re * w.Re / nr)
        End Function

        ''' <summary>True when the satellite stands higher than minElevation (degrees) above the observer's horizon.</summary>
        Public Shared Function isSatVisible(observer As Coordinate, minElevation As Double, time As EpochTime, data As Sgp4Data) As Boolean
            Return calcSphericalCoordinate(observer, time, data).z > minElevation
        End Function

        ''' <summary>Look angles from the observer: x = range (km), y = azimuth (deg from north), z = elevation (deg).</summary>
        Public Shared Function calcSphericalCoordinate(observer As Coordinate, time As EpochTime, data As Sgp4Data) As Vector
            Dim s = clsOne_Sgp4.EciToEcef(data.Pos, time), o = clsOne_Sgp4.GeodeticToEcef(observer, WgsParams.Pick(Sgp4.wgsConstant.WGS_84))
            Dim dx = s.x - o.x, dy = s.y - o.y, dz = s.z - o.z
            Dim la = observer.getLatitude() * Math.PI / 180, lo = observer.getLongitude() * Math.PI / 180
            Dim east = -Math.Sin(lo) * dx + Math.Cos(lo) * dy
            Dim north = -Math.Sin(la) * Math.Cos(lo) * dx - Math.Sin(la) * Math.Sin(lo) * dy + Math.Cos(la) * dz
            Dim up = Math.Cos(la) * Math.Cos(lo) * dx + Math.Cos(la) * Math.Sin(lo) * dy + Math.Sin(la) * dz
            Dim range = Math.Sqrt(dx * dx + dy * dy + dz * dz)
            Dim az = Math.Atan2(east, north) * 180 / Math.PI
            Return New Vector(range, If(az < 0, az + 360, az), Math.Asin(up / range) * 180 / Math.PI)
        End Function
    End Class

    ''' <summary>Frame helpers: Greenwich sidereal time and the Earth-fixed frame.</summary>
    Public NotInheritable Class clsOne_Sgp4
        ''' <summary>Greenwich mean sidereal time in radians (IAU 1982 expression, UT1 taken as UTC).</summary>
        Public Shared Function Gmst(time As EpochTime) As Double
            Dim d = (time.Utc - New DateTime(2000, 1, 1, 12, 0, 0)).TotalDays, t = d / 36525.0
            Dim deg = 280.46061837 + 360.98564736629 * d + 0.000387933 * t * t - t * t * t / 38710000.0
            Return (((deg Mod 360.0) + 360.0) Mod 360.0) * Math.PI / 180
        End Function

        Public Shared Function EciToEcef(r As Vector, time As EpochTime) As Vector
            Dim g = Gmst(time), c = Math.Cos(g), s = Math.Sin(g)
            Return New Vector(c * r.x + s * r.y, -s * r.x + c * r.y, r.z)
        End Function

        Public Shared Function GeodeticToEcef(p As Coordinate, w As WgsParams) As Vector
            Dim la = p.getLatitude() * Math.PI / 180, lo = p.getLongitude() * Math.PI / 180, e2 = w.F * (2 - w.F)
            Dim n = w.Re / Math.Sqrt(1 - e2 * Math.Sin(la) ^ 2), h = p.getHeight()
            Return New Vector((n + h) * Math.Cos(la) * Math.Cos(lo), (n + h) * Math.Cos(la) * Math.Sin(lo), (n * (1 - e2) + h) * Math.Sin(la))
        End Function
    End Class

    Namespace [Structure]
        ''' <summary>Earth constants of a WGS set: Mu (km³/s²), equatorial radius Re (km), J2, flattening F.</summary>
        Public NotInheritable Class WgsParams
            Public Mu As Double, Re As Double, J2 As Double, F As Double
            Public Shared Function Pick(c As Sgp4.wgsConstant) As WgsParams
                If c = Sgp4.wgsConstant.WGS_72 Then Return New WgsParams With {.Mu = 398600.8, .Re = 6378.135, .J2 = 0.001082616, .F = 1 / 298.26}
                Return New WgsParams With {.Mu = 398600.5, .Re = 6378.137, .J2 = 0.00108262998905, .F = 1 / 298.257223563}
            End Function
        End Class
    End Namespace

End Namespace
