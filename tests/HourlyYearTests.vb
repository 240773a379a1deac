Public Class HourlyYearTests

    Private Shared Function ShortYear(lat As Single, lon As Single, alt As Single, tz As Single, code As String,
                                      Optional seed As Short = 1) As mnd_class1.f8764_4s
        Dim tl(12) As Single
        Return mnd_module2.get_meteo_short("0", "site", lat, lon, alt, tz, 1, TestSetup.NoImport(), TestSetup.DataPath, "", 1, False, 0, 0, -999, 5, 0,
                                           True, tl, "", 0, 1, 1, 0, 0, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, seed, "", 2005, -30, code)
    End Function

    ' A site next to Zürich-Fluntern: every hour of the generated year holds a value, each
    ' month's hourly Gh and Ta come back to the monthly values interpolated from the stations, and
    ' the year's lowest and highest hours come near the hourly extremes of the distribution
    ' tables (the hour generator stretches the whole year toward extremes it misses).
    <Fact>
    Public Sub Hourly_year_reproduces_the_interpolated_monthly_climate()
        Dim r = ShortYear(47.38, 8.54, 556, 1, "YOUR-ACCESS-CODE")
        Assert.Equal(0, r.fd(3, 0))
        Dim first As Integer = 0
        Dim lo As Single = 99, hi As Single = -99
        For m = 0 To 11
            Dim hours As Integer = DateTime.DaysInMonth(2005, m + 1) * 24
            Dim gh As Double = 0, ta As Double = 0
            For k = first To first + hours - 1
                Assert.True(r.fd(0, k) > -999 And r.fd(2, k) > -999, $"hour {k} missing")
                gh += r.fd(0, k) / hours
                ta += r.fd(2, k) / hours
                lo = Math.Min(lo, r.fd(2, k))
                hi = Math.Max(hi, r.fd(2, k))
            Next
            Assert.InRange(gh, globaldefinitions.ghi(m) * 0.95, globaldefinitions.ghi(m) * 1.05)
            Assert.InRange(ta, globaldefinitions.tti(m) - 0.3, globaldefinitions.tti(m) + 0.3)
            first += hours
        Next
        ' The yearly means lie near the station's normals (129 W/m2, 9.7 C in data/).
        Assert.InRange(globaldefinitions.ghi(12), 120, 150)
        Assert.InRange(globaldefinitions.tti(12), 9, 11.5)
        Assert.InRange(lo, globaldefinitions.thmini(12) - 1, globaldefinitions.thmini(12) + 1)
        Assert.InRange(hi, globaldefinitions.thmaxi(12) - 1, globaldefinitions.thmaxi(12) + 1)
    End Sub

    ' The daily means of each month come back to tti, also in months of 30 days (ranks 16-23
    ' weighted over 10 and 9 steps would lose about 1.3 % of the mean) and south of 30 S, where
    ' seed 2 takes the July coldest-spell shift, which must lower the cold spell alone.
    <Fact>
    Public Sub Daily_means_of_every_month_match_tti()
        Dim r = ShortYear(-33.87, 151.21, 40, 10, "YOUR-ACCESS-CODE", 2)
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

    ' Without the beam coefficient table (cmtable.rdm) the year stops with the generator's read
    ' error 4, not with status 0 and an empty or stale table. Opening the missing table leaves an
    ' empty file in its place, which the move back replaces.
    <Fact>
    Public Sub Missing_beam_coefficient_table_gives_4()
        Dim table As String = IO.Path.Combine(TestSetup.DataPath, "cmtable.rdm")
        IO.File.Move(table, table & ".away")
        Try
            Assert.Equal(4, ShortYear(47.38, 8.54, 556, 1, "YOUR-ACCESS-CODE").fd(3, 0))
        Finally
            IO.File.Move(table & ".away", table, True)
        End Try
    End Sub

    <Fact>
    Public Sub Wrong_access_code_gives_13_and_no_data()
        Dim r = ShortYear(47.38, 8.54, 556, 1, "WRONG")
        Assert.Equal(13, r.fd(3, 0))
        Assert.Equal(-999, r.fd(0, 100))
    End Sub

    ' A site within 1 km of a station at its altitude takes the station's monthly values as
    ' they stand (Zürich-Fluntern, tt of mn80xt_tt_0019).
    <Fact>
    Public Sub Site_at_a_station_takes_its_monthly_temperatures()
        Dim r = mnd_module2.get_meteo_ttrr_mon(47.378, 8.566, 556, 1, TestSetup.DataPath, "YOUR-ACCESS-CODE")
        Assert.Equal(0, r.fd(0, 0))
        Dim expected() As Single = {0.8, 1.8, 5.6, 9.4, 13.5, 17.1, 19.0, 18.5, 14.5, 10.2, 4.9, 1.6}
        For m = 0 To 11
            Assert.Equal(expected(m), r.fd(0, m + 1), 3)
        Next
    End Sub

    ' With no station within 3000 km the temperatures come from the zonal means, which depend on
    ' latitude only.
    <Fact>
    Public Sub Site_with_no_station_in_reach_takes_the_zonal_mean()
        Dim west = mnd_module2.get_meteo_ttrr_mon(60, 90, 200, 6, TestSetup.DataPath, "YOUR-ACCESS-CODE")
        Assert.Equal(20000, globaldefinitions.nearestTa)
        Dim east = mnd_module2.get_meteo_ttrr_mon(60, 100, 200, 7, TestSetup.DataPath, "YOUR-ACCESS-CODE")
        Assert.Equal(20000, globaldefinitions.nearestTa)
        For m = 1 To 12
            Assert.Equal(west.fd(0, m), east.fd(0, m))
        Next
        Assert.True(west.fd(0, 1) < -10 And west.fd(0, 7) > 5, "Siberian winter and summer")
    End Sub

End Class
