' The project's own implementation of the shared minute splitter its callers name (ktmin_gen5):
' hourly global irradiance to minute values that keep each hour's mean.
Namespace Global.PVModelling.MinuteSplitter

    ''' <summary>
    ''' Site of the series: degrees (north, east positive), time zone in hours east of UTC,
    ''' altitude in metres.
    ''' </summary>
    Public Class LocationInfo
        Friend ReadOnly Property Latitude As Double
        Friend ReadOnly Property Longitude As Double
        Friend ReadOnly Property TimeZone As Double
        Friend ReadOnly Property Altitude As Double

        Public Sub New(ByVal latitude As Double, ByVal longitude As Double, ByVal timeZone As Double, ByVal altitude As Double)
            Me.Latitude = latitude
            Me.Longitude = longitude
            Me.TimeZone = timeZone
            Me.Altitude = altitude
        End Sub
    End Class

    ''' <summary>
    ''' Splits hourly global horizontal irradiance (W/m², 24 values a day from 1 January, hour h
    ''' covering h:00 to h+1:00 local standard time) into 60 minute values per hour. The minutes
    ''' follow a clear-sky curve times a clear-sky index that varies at random (seeded by the site)
    ''' around the hour's index, most for broken skies; each hour is then rescaled so that its
    ''' mean equals the hourly value, with no minute above the extraterrestrial irradiance on the
    ''' horizontal. Hours of 0 or below (night, -999 missing) are repeated.
    ''' </summary>
    Public Class MinuteSplitter
        ' Linke turbidity of the clear-sky curve.
        Private Const LinkeTurbidity As Double = 3.0
        ' Largest relative spread of the minute index (at an hourly index of 0.5).
        Private Const MaxSpread As Double = 0.5
        ' Minute-to-minute correlation of the fluctuation.
        Private Const Rho As Double = 0.9
        ' Upper bound of a minute's clear-sky index (cloud enhancement).
        Private Const KcMax As Double = 1.3

        Private location As LocationInfo
        Private hourly As List(Of Double)

        Public Sub SetLocationInfo(ByVal li As LocationInfo)
            location = li
        End Sub

        Public Sub SetInputData(ByVal values As List(Of Double))
            hourly = values
        End Sub

        Public Function Run() As List(Of Double)
            Dim rnd As New Random(CInt(System.Math.Round(location.Latitude * 1000)) * 7919 Xor CInt(System.Math.Round(location.Longitude * 1000)))
            Dim result As New List(Of Double)(hourly.Count * 60)
            Dim cs(59), v(59), cap(59) As Double
            Dim e As Double = 0
            For idx As Integer = 0 To hourly.Count - 1
                Dim g As Double = hourly(idx)
                Dim doy As Integer = (idx \ 24) Mod 365 + 1
                Dim hour As Integer = idx Mod 24
                Dim sumCs As Double = 0, sumCap As Double = 0
                For i As Integer = 0 To 59
                    cs(i) = ClearSky(doy, hour + (i + 0.5) / 60, cap(i))
                    sumCs += cs(i)
                    sumCap += cap(i)
                Next
                If g <= 0 Or sumCs <= 0 Then
                    ' Night, missing, or light the clear-sky curve puts before sunrise: flat.
                    For i As Integer = 0 To 59
                        result.Add(g)
                    Next
                    Continue For
                End If
                Dim k As Double = g / (sumCs / 60)
                Dim kk As Double = System.Math.Min(k, 1)
                Dim spread As Double = MaxSpread * 4 * kk * (1 - kk)
                Dim sumV As Double = 0
                For i As Integer = 0 To 59
                    e = Rho * e + System.Math.Sqrt(1 - Rho * Rho) * Gauss(rnd)
                    Dim km As Double = k * (1 + spread * e)
                    km = System.Math.Max(0, System.Math.Min(km, System.Math.Max(KcMax, k)))
                    v(i) = km * cs(i)
                    sumV += v(i)
                Next
                Dim excess As Double = 0, headroom As Double = 0
                For i As Integer = 0 To 59
                    If sumV > 0 Then
                        v(i) = v(i) * g * 60 / sumV
                    Else
                        v(i) = cs(i) * g * 60 / sumCs
                    End If
                    ' No minute above the extraterrestrial irradiance on the horizontal: what lies
                    ' above it goes to the minutes below it, in proportion to their headroom, so
                    ' the hour keeps its mean (an hour above the bound's own mean follows its shape).
                    If g * 60 >= sumCap Then
                        v(i) = cap(i) * g * 60 / sumCap
                    ElseIf v(i) > cap(i) Then
                        excess += v(i) - cap(i) : v(i) = cap(i)
                    Else
                        headroom += cap(i) - v(i)
                    End If
                Next
                For i As Integer = 0 To 59
                    If excess > 0 Then v(i) += excess * (cap(i) - v(i)) / headroom
                    result.Add(v(i))
                Next
            Next
            Return result
        End Function

        ' Standard normal deviate (Box-Muller).
        Private Shared Function Gauss(ByVal rnd As Random) As Double
            Dim u1 As Double = 1.0 - rnd.NextDouble()
            Dim u2 As Double = rnd.NextDouble()
            Return System.Math.Sqrt(-2 * System.Math.Log(u1)) * System.Math.Cos(2 * System.Math.PI * u2)
        End Function

        ''' <summary>
        ''' Clear-sky global horizontal irradiance (W/m²) at local standard time t (hours) of day
        ''' doy: sun position from Spencer's declination and equation of time, irradiance from the
        ''' Kasten / Ineichen-Perez form with the site altitude; extraHorizontal gets the
        ''' extraterrestrial irradiance on the horizontal at that time (0 with the sun down).
        ''' </summary>
        Private Function ClearSky(ByVal doy As Integer, ByVal t As Double, ByRef extraHorizontal As Double) As Double
            Dim b As Double = 2 * System.Math.PI * (doy - 1) / 365
            Dim decl As Double = 0.006918 - 0.399912 * System.Math.Cos(b) + 0.070257 * System.Math.Sin(b) -
                                 0.006758 * System.Math.Cos(2 * b) + 0.000907 * System.Math.Sin(2 * b) -
                                 0.002697 * System.Math.Cos(3 * b) + 0.00148 * System.Math.Sin(3 * b)
            Dim eotMin As Double = 229.18 * (0.000075 + 0.001868 * System.Math.Cos(b) - 0.032077 * System.Math.Sin(b) -
                                             0.014615 * System.Math.Cos(2 * b) - 0.040849 * System.Math.Sin(2 * b))
            Dim solarTime As Double = t - location.TimeZone + location.Longitude / 15 + eotMin / 60
            Dim omega As Double = (solarTime - 12) * 15 * System.Math.PI / 180
            Dim phi As Double = location.Latitude * System.Math.PI / 180
            Dim cosz As Double = System.Math.Sin(phi) * System.Math.Sin(decl) + System.Math.Cos(phi) * System.Math.Cos(decl) * System.Math.Cos(omega)
            extraHorizontal = 0
            If cosz <= 0 Then Return 0
            Dim zDeg As Double = System.Math.Acos(cosz) * 180 / System.Math.PI
            Dim i0 As Double = 1367 * (1 + 0.033 * System.Math.Cos(2 * System.Math.PI * doy / 365))
            extraHorizontal = i0 * cosz
            Dim am As Double = 1 / (cosz + 0.50572 * System.Math.Pow(96.07995 - zDeg, -1.6364))
            Dim fh1 As Double = System.Math.Exp(-location.Altitude / 8000)
            Dim fh2 As Double = System.Math.Exp(-location.Altitude / 1250)
            Return 0.84 * i0 * cosz * System.Math.Exp(-0.027 * am * (fh1 + fh2 * (LinkeTurbidity - 1)))
        End Function
    End Class

End Namespace
