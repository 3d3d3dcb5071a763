#Region "Imports"

Imports System.Math
Imports System.Runtime.CompilerServices

#End Region

''' <summary>
''' Simplified moon position from mean orbital elements, measured in days since J2000.
''' </summary>
Public Module MoonPositionModule

    Const PI = Math.PI
    Const rad = PI / 180
    Const J2000 = 2451545d
    ''' <summary>
    ''' Tilt of Earth's axis, used to turn ecliptic coordinates into equatorial ones.
    ''' </summary>
    Const e = rad * 23.4397   ' Obliquity of the Ecliptic

    ''' <summary>
    ''' Days since 2000-01-01 12:00 UTC; for example, 2000-01-02 12:00 UTC gives 1.0. A value of
    ''' kind Unspecified is treated as local time by ToUniversalTime.
    ''' </summary>
    Private Function ToDays(inputDate As DateTime) As Double

        Return (inputDate.ToUniversalTime - New DateTime(2000, 1, 1, 12, 0, 0, DateTimeKind.Utc)).TotalDays

    End Function

    Private Function RightAscension(l As Double, b As Double) As Double

        Return ATan2(Cos(b) * Sin(l) * Cos(e) - Sin(b) * Sin(e), Cos(b) * Cos(l))

    End Function


    Private Function Declination(l As Double, b As Double) As Double

        Return ASin(Sin(b) * Cos(e) + Cos(b) * Sin(e) * Sin(l))

    End Function

    ''' <summary>
    ''' Returns (latitude, longitude) in degrees of the point on Earth with the moon straight
    ''' overhead.
    ''' </summary>
    Public Function GetMoonGeographicPosition(inputDate As DateTime) As (Double, Double)
        ' Tag des Datums
        Dim days As Double = ToDays(inputDate) ' Berechnung der Tage seit J2000

        Dim M As Double
        Dim l As Double

        ' Mean anomaly; the 6.289° sine term on the next line corrects the mean longitude for the
        ' eccentric orbit.
        M = rad * (134.963 + 13.064993 * days)
        ' Correct for Ecliptic Longitude
        l = rad * (218.316 + 13.176396 * days) + rad * (6.289 * Math.Sin(M))

        Dim b As Double
        Dim Ra As Double
        Dim Dec As Double

        ' Argument of Latitude (Mean distance from the node)
        Dim argumentOfLatitude As Double = rad * (93.272 + 13.22935 * days)

        ' Ecliption Latitude
        b = rad * (5.128 * Math.Sin(argumentOfLatitude))

        ' Berechnung der Rektaszension und Deklination (RA und DEC) des Mondes
        Ra = RightAscension(l, b)
        Dec = Declination(l, b)

        ' Berechnung des Greenwich-Meridiansternzeit (GMST)
        Dim gmst As Double = rad * (280.16 + 360.9856235 * days) Mod (2 * PI)
        ' VB Mod keeps the sign of the dividend, so dates before J2000 give a negative angle that
        ' needs lifting into 0..2π.
        If gmst < 0 Then gmst += 2 * PI

        ' Berechnung der terrestrischen Länge (Longitude) des Mondes
        Dim longitude As Double = (Ra - gmst) * 180 / PI

        ' Normalisierung der Länge auf den Bereich [-180, 180]
        If longitude > 180 Then longitude -= 360
        If longitude < -180 Then longitude += 360

        ' Berechnung der terrestrischen Breite (Latitude) des Mondes
        Dim latitude As Double = Dec * 180 / PI

        ' Rückgabe der geografischen Koordinaten des Mondes als Tupel
        Return (latitude, longitude)
    End Function

    ''' <summary>
    ''' Ranges from 364096 km at M = 0 (perigee) to 405906 km at M = π (apogee).
    ''' </summary>
    Public Function GetMoonDistanceKm(inputDate As DateTime) As Double

        Dim days As Double = ToDays(inputDate) ' Berechnung der Tage seit J2000

        ' Mittlere Anomalie
        Dim M As Double = rad * (134.963 + 13.064993 * days)

        ' Berechnung der mittleren Entfernung des Mondes von der Erde
        Return 385001 - 20905 * Math.Cos(M)
    End Function

End Module
