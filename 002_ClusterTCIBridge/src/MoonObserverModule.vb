' Computes the Moon's position, distance and phase for a moment in time from a low-precision
' series in days since J2000, optionally adding the azimuth and elevation seen from an observer.
' Both public overloads go through BuildMoonObserverData, which converts the time to UTC and
' derives Moon and Sun equatorial coordinates. It takes the sub-lunar point from
' GetMoonGeographicPosition and turns the Sun–Moon geometry into an illuminated fraction, a cyclic
' phase and a phase name. Angles are radians internally; only the outputs are in degrees.
#Region "Imports"

Imports System.Math

#End Region

Public Module MoonObserverModule
    Private Const PI As Double = Math.PI
    Private Const Rad As Double = PI / 180
    ''' <summary>
    ''' The obliquity of the ecliptic, 23.4397 degrees, stored in radians. EarthSunDistanceKm is a
    ''' fixed mean distance, used both as the Sun's distance and in the phase-angle formula.
    ''' </summary>
    Private Const Obliquity As Double = Rad * 23.4397
    Private Const EarthSunDistanceKm As Double = 149598000

    ''' <summary>
    ''' AzimuthDeg and ElevationDeg carry meaning only when HasObserverData is True; otherwise they
    ''' stay 0.
    ''' </summary>
    Public Structure MoonObserverData
        Public UtcTime As DateTime
        Public SubpointLatitude As Double
        Public SubpointLongitude As Double
        Public DistanceKm As Double
        Public IlluminationFraction As Double
        Public PhaseFraction As Double
        Public PhaseName As String
        Public HasObserverData As Boolean
        Public AzimuthDeg As Double
        Public ElevationDeg As Double
    End Structure

    Private Structure EquatorialCoordinates
        Public RightAscension As Double
        Public Declination As Double
        Public DistanceKm As Double
        Public EclipticLongitude As Double
        Public EclipticLatitude As Double
    End Structure

    ''' <summary>
    ''' Without an observer, HasObserverData stays False and the horizontal fields stay zero.
    ''' </summary>
    Public Function GetMoonObserverData(inputDate As DateTime) As MoonObserverData
        Return BuildMoonObserverData(inputDate, False, 0.0, 0.0)
    End Function

    Public Function GetMoonObserverData(inputDate As DateTime, observerLat As Double, observerLon As Double) As MoonObserverData
        Return BuildMoonObserverData(inputDate, True, observerLat, observerLon)
    End Function

    Private Function BuildMoonObserverData(inputDate As DateTime, includeObserver As Boolean, observerLat As Double, observerLon As Double) As MoonObserverData
        ' The time is converted here because ToDays does not convert it. ToUniversalTime treats a
        ' DateTime of Unspecified kind as local time.
        Dim utcTime As DateTime = inputDate.ToUniversalTime
        Dim days As Double = ToDays(utcTime)
        Dim moonCoords As EquatorialCoordinates = GetMoonCoords(days)
        Dim sunCoords As EquatorialCoordinates = GetSunCoords(days)
        Dim subpoint As (Double, Double) = GetMoonGeographicPosition(utcTime)
        Dim phaseInfo As Tuple(Of Double, Double) = GetMoonPhaseInfo(sunCoords, moonCoords)

        Dim result As New MoonObserverData With {
            .UtcTime = utcTime,
            .SubpointLatitude = subpoint.Item1,
            .SubpointLongitude = subpoint.Item2,
            .DistanceKm = moonCoords.DistanceKm,
            .IlluminationFraction = phaseInfo.Item1,
            .PhaseFraction = phaseInfo.Item2,
            .PhaseName = GetPhaseName(phaseInfo.Item2),
            .HasObserverData = False,
            .AzimuthDeg = 0.0,
            .ElevationDeg = 0.0
        }

        If includeObserver Then
            Dim observerCoords As Tuple(Of Double, Double) = GetObserverHorizontalCoordinates(days, observerLat, observerLon,
                                                                                             moonCoords.RightAscension,
                                                                                             moonCoords.Declination)
            result.HasObserverData = True
            result.AzimuthDeg = observerCoords.Item1
            result.ElevationDeg = observerCoords.Item2
        End If

        Return result
    End Function

    Private Function ToDays(inputDate As DateTime) As Double
        ' Returns fractional days since the J2000 epoch built here. A time 12 hours after the
        ' epoch gives 0.5, and earlier times give negative values.
        Dim j2000 As DateTime = New DateTime(2000, 1, 1, 12, 0, 0, DateTimeKind.Utc)
        Return (inputDate - j2000).TotalDays
    End Function

    ''' <summary>
    ''' Standard ecliptic-to-equatorial conversion using the fixed obliquity. ATan2 returns right
    ''' ascension in radians within (-π, π].
    ''' </summary>
    Private Function RightAscension(lambda As Double, beta As Double) As Double
        Return ATan2(Sin(lambda) * Cos(Obliquity) - Tan(beta) * Sin(Obliquity), Cos(lambda))
    End Function

    Private Function Declination(lambda As Double, beta As Double) As Double
        Return ASin(Sin(beta) * Cos(Obliquity) + Cos(beta) * Sin(Obliquity) * Sin(lambda))
    End Function

    Private Function GetMoonCoords(days As Double) As EquatorialCoordinates
        ' Mean longitude, mean anomaly and argument of latitude are left unnormalized, since only
        ' their sines and cosines are used. The distance varies with cos M between 364096 km and
        ' 405906 km.
        Dim l As Double = Rad * (218.316 + 13.176396 * days)
        Dim M As Double = Rad * (134.963 + 13.064993 * days)
        Dim f As Double = Rad * (93.272 + 13.22935 * days)

        Dim eclipticLon As Double = l + Rad * (6.289 * Sin(M))
        Dim eclipticLat As Double = Rad * (5.128 * Sin(f))
        Dim distanceKm As Double = 385001 - 20905 * Cos(M)

        Return New EquatorialCoordinates With {
            .RightAscension = RightAscension(eclipticLon, eclipticLat),
            .Declination = Declination(eclipticLon, eclipticLat),
            .DistanceKm = distanceKm,
            .EclipticLongitude = eclipticLon,
            .EclipticLatitude = eclipticLat
        }
    End Function

    Private Function GetSunCoords(days As Double) As EquatorialCoordinates
        ' Adding the perihelion longitude and π turns the Sun's anomaly into its geocentric
        ' ecliptic longitude. The Sun's ecliptic latitude is taken as zero.
        Dim meanAnomaly As Double = Rad * (357.5291 + 0.98560028 * days)
        Dim centerCorrection As Double = Rad * (1.9148 * Sin(meanAnomaly) + 0.02 * Sin(2 * meanAnomaly) + 0.0003 * Sin(3 * meanAnomaly))
        Dim perihelionLongitude As Double = Rad * 102.9372
        Dim eclipticLon As Double = meanAnomaly + centerCorrection + perihelionLongitude + PI

        Return New EquatorialCoordinates With {
            .RightAscension = RightAscension(eclipticLon, 0.0),
            .Declination = Declination(eclipticLon, 0.0),
            .DistanceKm = EarthSunDistanceKm,
            .EclipticLongitude = eclipticLon,
            .EclipticLatitude = 0.0
        }
    End Function

    Private Function GetMoonPhaseInfo(sunCoords As EquatorialCoordinates, moonCoords As EquatorialCoordinates) As Tuple(Of Double, Double)
        ' Elongation is the angular separation of Sun and Moon, from the spherical law of cosines.
        Dim elongation As Double = Acos(Sin(sunCoords.Declination) * Sin(moonCoords.Declination) +
                                        Cos(sunCoords.Declination) * Cos(moonCoords.Declination) *
                                        Cos(sunCoords.RightAscension - moonCoords.RightAscension))
        Dim phaseAngle As Double = ATan2(EarthSunDistanceKm * Sin(elongation),
                                         moonCoords.DistanceKm - EarthSunDistanceKm * Cos(elongation))
        Dim directionAngle As Double = ATan2(Cos(sunCoords.Declination) * Sin(sunCoords.RightAscension - moonCoords.RightAscension),
                                             Sin(sunCoords.Declination) * Cos(moonCoords.Declination) -
                                             Cos(sunCoords.Declination) * Sin(moonCoords.Declination) *
                                             Cos(sunCoords.RightAscension - moonCoords.RightAscension))
        ' Illumination runs from 1 at phase angle 0 down to 0 at π. Phase maps onto a cycle where
        ' 0 is new and 0.5 is full, and directionAngle's sign picks the half. For example, an
        ' angle of π/2 (illumination 0.5) gives 0.75 for a positive direction and 0.25 for a
        ' negative one. The two wraps below keep phase in [0, 1).
        Dim illumination As Double = (1 + Cos(phaseAngle)) / 2
        Dim phase As Double = 0.5 + 0.5 * phaseAngle * (If(directionAngle < 0, -1, 1)) / PI
        If phase < 0 Then phase += 1
        If phase >= 1 Then phase -= 1

        Return Tuple.Create(illumination, phase)
    End Function

    Private Function GetObserverHorizontalCoordinates(days As Double, observerLat As Double, observerLon As Double,
                                                      rightAscension As Double, declination As Double) As Tuple(Of Double, Double)
        Dim latRad As Double = observerLat * Rad
        ' The sidereal angle grows about 360.9856 degrees per day. Adding the east-positive
        ' observer longitude and subtracting right ascension gives the hour angle, which is
        ' normalized to [-π, π].
        Dim hourAngle As Double = NormalizeRadians(Rad * (280.16 + 360.9856235 * days) + observerLon * Rad - rightAscension)
        Dim altitudeRad As Double = ASin(Sin(latRad) * Sin(declination) + Cos(latRad) * Cos(declination) * Cos(hourAngle))
        ' Refraction raises the altitude, so ElevationDeg is the refracted value.
        altitudeRad += GetRefractionCorrection(altitudeRad)
        ' ATan2 gives an angle measured from south. Adding 180 makes it north-based, and adding
        ' 360 then taking Mod 360 keeps it in [0, 360). Example: -90 becomes 450 Mod 360 = 90.
        Dim azimuthDeg As Double = (ATan2(Sin(hourAngle), Cos(hourAngle) * Sin(latRad) - Tan(declination) * Cos(latRad)) * 180 / PI + 180 + 360) Mod 360
        Dim elevationDeg As Double = altitudeRad * 180 / PI

        Return Tuple.Create(azimuthDeg, elevationDeg)
    End Function

    Private Function GetRefractionCorrection(altitudeRad As Double) As Double
        Dim altitudeDeg As Double = altitudeRad * 180 / PI
        Dim correctionRad As Double

        ' Below -1 degree no correction is applied, which also keeps altitudeDeg + 5.11 away from
        ' zero. Example: at 0 degrees the term is 1.02 / tan(about 2.02 degrees), about 29
        ' arcminutes or 0.48 degrees, then converted to radians.
        If altitudeDeg < -1 Then
            correctionRad = 0
        Else
            correctionRad = 1.02 / Tan((altitudeDeg + 10.3 / (altitudeDeg + 5.11)) * Rad) / 60 * Rad
        End If

        Return correctionRad
    End Function

    ''' <summary>
    ''' Shifts by full turns: 3.5π becomes 1.5π and then -0.5π. An angle already in range is
    ''' returned unchanged.
    ''' </summary>
    Private Function NormalizeRadians(angle As Double) As Double
        Do While angle < -PI
            angle += 2 * PI
        Loop

        Do While angle > PI
            angle -= 2 * PI
        Loop

        Return angle
    End Function

    ''' <summary>
    ''' Bands 0.06 wide around 0, 0.25, 0.5 and 0.75 name the principal phases, and the gaps between
    ''' them name the intermediate ones. For example, 0.97 counts as New Moon, 0.25 as First Quarter
    ''' and 0.60 as Waning Gibbous.
    ''' </summary>
    Private Function GetPhaseName(phase As Double) As String
        ' Definieren der Phasenverteilung im Zahnrad-Diagramm
        If phase < 0.03 OrElse phase >= 0.97 Then
            Return "New Moon"
        ElseIf phase < 0.22 Then
            Return "Waxing Crescent"
        ElseIf phase < 0.28 Then
            Return "First Quarter"
        ElseIf phase < 0.47 Then
            Return "Waxing Gibbous"
        ElseIf phase < 0.53 Then
            Return "Full Moon"
        ElseIf phase < 0.72 Then
            Return "Waning Gibbous"
        ElseIf phase < 0.78 Then
            Return "Last Quarter"
        Else
            Return "Waning Crescent"
        End If

    End Function

End Module
