' The generated hourly temperature of a year keeps the interpolated monthly means (tti): the day
' generator (TaGenDay2) ranks the days and gives them the month's percentiles, and the hour
' generator (TaGenHour2) stretches the year toward its hourly extremes only when it misses them.
Public Class HourlyTemperatureTests

    Private Shared Function NoImport() As mnd_class1.impdata
        Dim imp As New mnd_class1.impdata
        imp.Initialize()
        For i = 0 To 10
            For j = 0 To 11
                imp.fd(i, j) = -999
            Next
        Next
        Return imp
    End Function

    Private Shared Function ShortYear(lat As Single, lon As Single, alt As Single, tz As Single, seed As Short) As mnd_class1.f8764_4s
        Dim tl(12) As Single
        Return mnd_module2.get_meteo_short("0", "site", lat, lon, alt, tz, 1, NoImport(), TestSetup.DataPath, "", 1, False, 0, 0, -999, 5, 0,
                                           True, tl, "", 0, 1, 1, 0, 0, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, seed, "", 2005, -30, "YOUR-ACCESS-CODE")
    End Function

    ' Sydney: each month's hourly mean stays within 0.3 K of tti, with no summer warmed and no
    ' winter cooled by the stretch toward the extremes, and the year's lowest and highest hours
    ' come near the hourly extremes of the distribution tables.
    <Fact>
    Public Sub Southern_hourly_year_keeps_each_monthly_mean()
        Dim r = ShortYear(-33.87, 151.21, 40, 10, 1)
        Assert.Equal(0, r.fd(3, 0))
        Dim first As Integer = 0
        Dim lo As Single = 99, hi As Single = -99
        For m = 0 To 11
            Dim hours As Integer = DateTime.DaysInMonth(2005, m + 1) * 24
            Dim ta As Double = 0
            For k = first To first + hours - 1
                ta += r.fd(2, k) / hours
                lo = Math.Min(lo, r.fd(2, k))
                hi = Math.Max(hi, r.fd(2, k))
            Next
            Assert.InRange(ta, globaldefinitions.tti(m) - 0.3, globaldefinitions.tti(m) + 0.3)
            first += hours
        Next
        Assert.InRange(globaldefinitions.tti(0), 22, 25)
        Assert.InRange(lo, globaldefinitions.thmini(12) - 1, globaldefinitions.thmini(12) + 1)
        Assert.InRange(hi, globaldefinitions.thmaxi(12) - 1, globaldefinitions.thmaxi(12) + 1)
    End Sub

    ' The daily means of each month come back to tti. Months of 30 days used to lose about 1.3 %
    ' of their mean (ranks 16-23 weighted over 10 and 9 steps), and south of 30 S the July
    ' coldest-spell shift (seed 2 takes it) lowered the neighbouring days as well as the cold
    ' spell, cooling July by about 0.4 K.
    <Fact>
    Public Sub Daily_means_of_every_month_match_tti()
        Dim r = ShortYear(-33.87, 151.21, 40, 10, 2)
        Assert.Equal(0, r.fd(3, 0))
        mngen.TaGenDay2()
        Dim first As Integer = 0
        For m = 0 To 11
            Dim n As Integer = DateTime.DaysInMonth(2005, m + 1)
            Dim t As Double = 0
            For d = first To first + n - 1
                t += globaldefinitions.taday(d) / n
            Next
            Assert.InRange(t, globaldefinitions.tti(m) - 0.15, globaldefinitions.tti(m) + 0.15)
            first += n
        Next
    End Sub

End Class
