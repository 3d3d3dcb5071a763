''' <summary>
''' Modul zur Berechnung der Position der Sonne.
''' </summary>
Module SunPositionModule
    ' --- Konstanten
    Private Const PI As Double = Math.PI
    Private Const rad As Double = PI / 180
    Private Const dayMs As Double = 1000 * 60 * 60 * 24
    Private Const J1970 As Double = 2440588
    Private Const J2000 As Double = 2451545
    Private Const e As Double = 23.4397 * rad ' Ekliptikale Neigung

    ' --- Hilfsfunktion: Datum in Julianischen Tag umrechnen
    Private Function ToJulian(inputdate As DateTime) As Double
        Return (inputdate - New DateTime(1970, 1, 1)).TotalMilliseconds / dayMs - 0.5 + J1970
    End Function

    ' --- Hilfsfunktion: Datum in "Tage seit J2000"
    Private Function ToDays(inputDate As DateTime) As Double
        Return ToJulian(inputDate) - J2000
    End Function


    ' --------- öffentliche Methoden


    ''' <summary>
    ''' Gibt die geografische Position der Sonne zu einem bestimmten Zeitpunkt in UTC zurück
    ''' </summary>
    ''' <returns>Koordinaten der Sonne in UTC in Degree (Latitude, Longitude)</returns>
    Public Function GetSunGeographicPosition(inputDate As DateTime) As (Latitude As Double, Longitude As Double)
        Dim d As Double = ToDays(inputDate)

        ' --- Mittlere Anomalie
        Dim M As Double = rad * (357.5291 + 0.98560028 * d)

        ' --- Zentralgleichung
        Dim C As Double = rad * (1.9148 * Math.Sin(M) + 0.02 * Math.Sin(2 * M) + 0.0003 * Math.Sin(3 * M))

        ' --- Ekliptische Länge der Sonne
        Dim perihelion As Double = 102.9372 * rad
        ' Adding π turns the Earth's heliocentric longitude into the sun's geocentric ecliptic
        ' longitude.
        Dim L As Double = M + C + perihelion + PI

        ' --- Deklination und Rektaszension
        Dim dec As Double = Math.Asin(Math.Sin(e) * Math.Sin(L))
        ' Atan2 keeps the right ascension in the right quadrant, within −π..π.
        Dim ra As Double = Math.Atan2(Math.Cos(e) * Math.Sin(L), Math.Cos(L))

        ' --- Greenwich Sternzeit
        Dim GMST As Double = rad * (280.16 + 360.9856235 * d) Mod (2 * PI)
        ' VB Mod keeps the sign of the dividend, so a negative angle needs one full turn added.
        If GMST < 0 Then GMST += 2 * PI

        ' --- Längengrad
        Dim longitude As Double = (ra - GMST) * (180 / PI)
        ' ra lies in −180..180° and GMST in 0..360°, so the difference is in −540..180°. A single
        ' shift of 360° brings it into −180..180°.
        If longitude > 180 Then longitude -= 360
        If longitude < -180 Then longitude += 360

        ' --- Breitengrad
        Dim latitude As Double = dec * (180 / PI)

        Return (latitude, longitude)
    End Function


    ''' <summary>
    ''' Gibt die Entfernung der Sonne zur Erde in Kilometern zu einem bestimmten Zeitpunkt zurück
    ''' </summary>
    Public Function GetSunDistanceKm(inputDate As DateTime) As Double
        Dim d As Double = ToDays(inputDate)
        Dim M0 = rad * (357.5291 + 0.98560028 * d)
        ' At M0 = 0 this gives 0.98329 AU, about 147.1 million km. At M0 = π it gives 1.01671 AU,
        ' about 152.1 million km.
        Dim SunDistanceAU As Double = 1.00014 - 0.01671 * Math.Cos(M0) - 0.00014 * Math.Cos(2 * M0)
        Return SunDistanceAU * 149597870.7 ' 1 AU = 149597870.7 km
    End Function

End Module
