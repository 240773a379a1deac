' Temperature and irradiance extremes (Ta_extr, gh_extr with Ta_year, Gh_year and the
' winter/summer selectors). get_meteo_h leaves the year in the module arrays. The expected shifts
' come from the stand-in statistics of data/: tt_smm_v730 (station rows, yearly 10 %/90 % values
' at mean -/+ 1.282 ttysd, monthly spreads sd) and Extreme.rdm (regional spreads, which with no
' irradiance statistics table also set the irradiance bounds).
Public Class ClimateShiftTests

    ' Arguments in the entry point's order: Ta_WiMo, Ta_SoMo, Gh_WiMo, Gh_SoMo, Ta_extr, gh_extr, Ta_year, Gh_year.
    Private Shared Function RunYear(lat As Single, lon As Single, alt As Single, tz As Single, s As Short(),
                                    Optional code As String = "YOUR-ACCESS-CODE") As Short
        Dim imp = TestSetup.NoImport()
        Dim tl(12) As Single
        Return mnd_module2.get_meteo_h("0", "t", lat, lon, alt, tz, 1, imp, TestSetup.DataPath, "", 0, False, 0, 0, -999, 5, 1,
                                       True, tl, "", 0, 1, 1, 0, 0, 1, 0, s(0), s(1), s(2), s(3), s(4), s(5), s(6), s(7), 1, "",
                                       2005, -30, code)
    End Function

    Private Shared Function Tti() As Single()
        Return CType(globaldefinitions.tti.Clone(), Single())
    End Function

    Private Shared Function Ghi() As Single()
        Return CType(globaldefinitions.ghi.Clone(), Single())
    End Function

    <Fact>
    Public Sub Ta_extr_moves_every_month_to_the_cold_or_warm_year_and_no_extreme_leaves_the_year()
        Assert.Equal(0S, RunYear(47.38, 8.54, 556, 1, {1S, 1S, 1S, 1S, 0S, 0S, 0S, 0S}))
        Dim baseline = Tti()
        Dim baseHours = TestSetup.HourlyMean(globaldefinitions.ta)
        ' Zürich's row: yearly spread 0.70, so the 10 % / 90 % years lie 0.90 below / above.
        Assert.Equal(0S, RunYear(47.38, 8.54, 556, 1, {1S, 1S, 1S, 1S, 1S, 0S, 0S, 0S}))
        Dim cold = Tti()
        TestSetup.Near(baseHours - 0.9, TestSetup.HourlyMean(globaldefinitions.ta), 0.1)
        Assert.Equal(0S, RunYear(47.38, 8.54, 556, 1, {1S, 1S, 1S, 1S, 1S, 0S, 2S, 0S}))
        Dim warm = Tti()
        ' A second extreme run starts again from the interpolated months: the shift does not stack.
        Assert.Equal(0S, RunYear(47.38, 8.54, 556, 1, {1S, 1S, 1S, 1S, 1S, 0S, 2S, 0S}))
        Dim again = Tti()
        For m = 0 To 12
            TestSetup.Near(baseline(m) - 0.9, cold(m))
            TestSetup.Near(baseline(m) + 0.9, warm(m))
            Assert.Equal(warm(m), again(m), 3)
        Next
        ' Ta_year 1 with both selectors at 1 keeps every month; the next plain run is the baseline.
        Assert.Equal(0S, RunYear(47.38, 8.54, 556, 1, {1S, 1S, 1S, 1S, 1S, 0S, 1S, 0S}))
        Dim kept = Tti()
        Assert.Equal(0S, RunYear(47.38, 8.54, 556, 1, {1S, 1S, 1S, 1S, 0S, 0S, 0S, 0S}))
        For m = 0 To 12
            Assert.Equal(baseline(m), kept(m), 3)
        Next
        Assert.Equal(baseHours, TestSetup.HourlyMean(globaldefinitions.ta), 3)
        Assert.Equal(13S, RunYear(47.38, 8.54, 556, 1, {1S, 1S, 1S, 1S, 1S, 0S, 2S, 0S}, "wrong"))
    End Sub

    <Fact>
    Public Sub Winter_and_summer_selectors_take_the_low_and_high_month_and_swap_south_of_the_equator()
        ' Ta_WiMo 0 (low month), Ta_SoMo 2 (high month): mean -/+ 1.282 sd of the month.
        ' Zürich: winter is January-March and October-December.
        Assert.Equal(0S, RunYear(47.38, 8.54, 556, 1, {1S, 1S, 1S, 1S, 0S, 0S, 0S, 0S}))
        Dim zb = Tti()
        Assert.Equal(0S, RunYear(47.38, 8.54, 556, 1, {0S, 2S, 1S, 1S, 1S, 0S, 1S, 0S}))
        Dim z = Tti()
        TestSetup.Near(zb(0) - 1.282 * 1.97, z(0))
        TestSetup.Near(zb(3) + 1.282 * 1.52, z(3))
        TestSetup.Near(zb(9) - 1.282 * 1.52, z(9))
        ' Sydney: January-March and October-December take the summer selector.
        Assert.Equal(0S, RunYear(-33.87, 151.21, 40, 10, {1S, 1S, 1S, 1S, 0S, 0S, 0S, 0S}))
        Dim sb = Tti()
        Assert.Equal(0S, RunYear(-33.87, 151.21, 40, 10, {0S, 2S, 1S, 1S, 1S, 0S, 1S, 0S}))
        Dim s = Tti()
        TestSetup.Near(sb(0) + 1.282 * 0.81, s(0))
        TestSetup.Near(sb(6) - 1.282 * 1.35, s(6))
        TestSetup.Near(sb(11) + 1.282 * 0.84, s(11))
        For Each y In {z, s}
            Dim sum As Double = 0
            For m = 0 To 11
                sum += y(m)
            Next
            TestSetup.Near(sum / 12, y(12))
        Next
    End Sub

    <Fact>
    Public Sub Gh_extr_scales_the_months_and_the_generated_hours_follow()
        Assert.Equal(0S, RunYear(47.38, 8.54, 556, 1, {1S, 1S, 1S, 1S, 0S, 0S, 0S, 0S}))
        Dim b = Ghi()
        Dim bt = Tti()
        Dim bh = TestSetup.HourlyMean(globaldefinitions.Gh)
        ' Without an irradiance statistics table no station is reported, and the bounds come from
        ' the regional record (Zürich reads 303, spread 9 %): the monthly choice is -/+1.282 * 9 %,
        ' the yearly one 1.282 * (0.015 + 0.311 * mean(9 / Gh)) * Gh(year) %.
        Assert.Equal(-999S, globaldefinitions.gh_dist_nearest_stats)
        Dim yearly = 1.282 * (0.015 + 0.311 * Enumerable.Range(0, 12).Average(Function(m) 9 / b(m))) * b(12) / 100
        Assert.Equal(0S, RunYear(47.38, 8.54, 556, 1, {1S, 1S, 1S, 1S, 0S, 1S, 0S, 2S}))
        Dim hi = Ghi()
        TestSetup.Near(bh * (1 + yearly), TestSetup.HourlyMean(globaldefinitions.Gh), 1)
        Assert.Equal(0S, RunYear(47.38, 8.54, 556, 1, {1S, 1S, 2S, 0S, 0S, 1S, 0S, 1S}))
        Dim sel = Ghi()
        For m = 0 To 11
            TestSetup.Near(b(m) * (1 + yearly), hi(m), 0.05)
            TestSetup.Near(b(m) * (1 + If(m >= 3 And m <= 8, -1.282, 1.282) * 0.09), sel(m), 0.05)
            ' gh_extr alone leaves the monthly temperatures.
            Assert.Equal(bt(m), globaldefinitions.tti(m), 3)
        Next
    End Sub

    <Fact>
    Public Sub Site_far_from_every_statistics_row_takes_the_regional_spread_of_Extreme_rdm()
        ' 0 N 67.5 E: the nearest row is about 3000 km away, climate zone 504 (the last record of
        ' Extreme.rdm, spread 0.5). Reading that record must succeed, or the year stays at -999.
        Assert.Equal(0S, RunYear(0, 67.5, 0, 4, {1S, 1S, 1S, 1S, 0S, 0S, 0S, 0S}))
        Dim b = Tti()
        Dim bh = TestSetup.HourlyMean(globaldefinitions.ta)
        Assert.InRange(bh, 20, 35)
        Assert.Equal(0S, RunYear(0, 67.5, 0, 4, {1S, 1S, 1S, 1S, 1S, 0S, 2S, 0S}))
        ' Yearly choice: 1.282 (0.18 + 0.37 * 0.5) = 0.468.
        For m = 0 To 12
            TestSetup.Near(b(m) + 0.468, globaldefinitions.tti(m))
        Next
        TestSetup.Near(bh + 0.468, TestSetup.HourlyMean(globaldefinitions.ta), 0.1)
    End Sub

End Class
