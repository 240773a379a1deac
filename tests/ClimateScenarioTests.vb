' Climate periods and future scenarios. get_meteo_h leaves the year in the module arrays;
' the expected changes are the IPCC/ stand-in deltas of data/ (30-60 N and 60-30 S bands) and the
' Zürich tables of the city database.
Public Class ClimateScenarioTests

    Private Shared Function RunYear(lat As Single, lon As Single, alt As Single, tz As Single, lage As Short,
                                    scenario As Short, year As Short, periodTT As Short) As Single()
        Dim imp = TestSetup.NoImport()
        Dim tl(12) As Single
        Dim st = mnd_module2.get_meteo_h("0", "t", lat, lon, alt, tz, lage, imp, TestSetup.DataPath, "", 0, False, 0, 0, -999, 5, 1,
                                         True, tl, "", scenario, periodTT, 1, 0, 0, 1, 0, 1, 1, 1, 1, 0, 0, 0, 0, 1, "", year, -30,
                                         "YOUR-ACCESS-CODE")
        Assert.Equal(0S, st)
        Return CType(globaldefinitions.tti.Clone(), Single())
    End Function

    <Fact>
    Public Sub Scenario_year_moves_monthly_Ta_by_the_deltas_and_scenario_0_leaves_it()
        Dim baseline = RunYear(47.38, 8.54, 556, 1, 1, 0, 2005, 1)
        Dim same = RunYear(47.38, 8.54, 556, 1, 1, 0, 2050, 1)
        Dim future = RunYear(47.38, 8.54, 556, 1, 1, 2, 2050, 1)
        ' r45, 2050: the 2030 change plus 20/25 of the step to the 2055 change.
        Dim d2030 = {1.19, 1.17, 1.13, 1.08, 1.03, 0.99, 0.97, 0.99, 1.03, 1.08, 1.13, 1.17}
        Dim d2055 = {1.98, 1.96, 1.89, 1.8, 1.71, 1.64, 1.62, 1.64, 1.71, 1.8, 1.89, 1.96}
        For m = 0 To 11
            Assert.Equal(baseline(m), same(m), 3)
            TestSetup.Near(baseline(m) + d2030(m) + (d2055(m) - d2030(m)) * 0.8, future(m))
        Next
        ' The generated hours follow the moved months.
        TestSetup.Near(future(12), TestSetup.HourlyMean(globaldefinitions.ta), 0.3)
    End Sub

    <Fact>
    Public Sub Scenario_picks_its_table_and_period_and_leaves_years_past_2100()
        ' Sydney, scenario 3 (r85) in 2080: the full 2080 change of the 60-30 S band.
        Dim baseline = RunYear(-33.87, 151.21, 40, 10, 1, 0, 2005, 1)
        Dim r85 = RunYear(-33.87, 151.21, 40, 10, 1, 3, 2080, 1)
        Dim late = RunYear(-33.87, 151.21, 40, 10, 1, 2, 2120, 1)
        Dim d2080 = {2.26, 2.28, 2.32, 2.38, 2.44, 2.48, 2.5, 2.48, 2.44, 2.38, 2.32, 2.28}
        For m = 0 To 11
            TestSetup.Near(baseline(m) + d2080(m), r85(m))
            Assert.Equal(baseline(m), late(m), 3)
        Next
    End Sub

    <Fact>
    Public Sub Period_argument_selects_the_older_normals_unless_a_scenario_forces_the_recent_ones()
        Dim recent = RunYear(47.38, 8.54, 556, 1, 1, 0, 2005, 1)
        Dim older = RunYear(47.38, 8.54, 556, 1, 1, 0, 2005, 0)
        Assert.True(older(12) < recent(12) - 0.5)
        Dim scen0 = RunYear(47.38, 8.54, 556, 1, 1, 2, 2030, 0)
        Dim scen1 = RunYear(47.38, 8.54, 556, 1, 1, 2, 2030, 1)
        Assert.Equal(scen1(12), scen0(12), 3)
    End Sub

    <Fact>
    Public Sub City_branch_adds_the_city_table_change_and_box_delta_for_rural_and_urban_sites()
        ' 2050 is inside the 2040-2060 window of the city tables; the change is the 2055 r45 block
        ' mean change plus the box delta 0.2. lage 1 reads the tables through
        ' ttdistr_ip_future_no_city, lage 4 through ttdistr_ip_future.
        Dim d2055 = {1.98, 1.96, 1.89, 1.8, 1.71, 1.64, 1.62, 1.64, 1.71, 1.8, 1.89, 1.96}
        globaldefinitions.FutureScenarioModel = globaldefinitions.FutureScenarioModelType.ClimateFitCity
        Try
            For Each lage As Short In {1S, 4S}
                Dim present = RunYear(47.38, 8.54, 556, 1, lage, 0, 2005, 1)
                Dim future = RunYear(47.38, 8.54, 556, 1, lage, 2, 2050, 1)
                For m = 0 To 11
                    TestSetup.Near(present(m) + d2055(m) + 0.2, future(m))
                Next
                TestSetup.Near(future(12), TestSetup.HourlyMean(globaldefinitions.ta), 0.3)
            Next
        Finally
            globaldefinitions.FutureScenarioModel = globaldefinitions.FutureScenarioModelType.IPCC
        End Try
    End Sub

    <Fact>
    Public Sub Wrong_access_code_answers_13_and_selrario_checks_the_site_it_is_given()
        Dim m = mnd_module2.get_meteo_short_month(47.38, 8.54, 556, 1, 1, TestSetup.DataPath, "", 0, 0, -999, "", 2,
                                                  1, 1, 0, 0, 1, 0, 1, "wrong", 1)
        Assert.Equal(13, m.fd(0, 0))
        Dim e3 = mnd_module1.get_meteo_etu3(47.38, 8.54, 556, 1, 1, TestSetup.DataPath, TestSetup.DataPath, "", 1, 1,
                                            1, 1, 1, 1, 0, 0, 1, 1, "wrong", "k")
        Assert.Equal(13, e3.fd(0, 26281))
        ' The licence check reads the module's site, so it must be this call's site.
        mnd_module1.get_meteo_selrario("a", 47.38, 8.54, 556, 1, 1, TestSetup.DataPath, "", 1, 0, 0, "<SELRARIO_CLIENT_CODE>", "k")
        Dim r = mnd_module1.get_meteo_selrario("b", -33.87, 151.21, 40, 10, 1, TestSetup.DataPath, "", 1, 0, 0, "<SELRARIO_CLIENT_CODE>", "k")
        Assert.Equal(199, r.fd(10, 0))
        Assert.Equal(-33.87F, globaldefinitions.latitude)
        Assert.Equal(151.21F, globaldefinitions.longitude)
    End Sub

    ' A site exactly at a city-table station (Zürich-Fluntern, 66600) reaches ttdistr_ip_future with
    ' distance 0: its weight divided by zero and every monthly Ta became NaN.
    <Fact>
    Public Sub City_branch_at_the_station_itself_gives_finite_months()
        globaldefinitions.FutureScenarioModel = globaldefinitions.FutureScenarioModelType.ClimateFitCity
        Try
            Dim future = RunYear(47.378, 8.566, 556, 1, 4, 2, 2050, 1)
            For m = 0 To 12
                Assert.False(Single.IsNaN(future(m)), $"month {m}")
            Next
            Dim present = RunYear(47.378, 8.566, 556, 1, 4, 0, 2005, 1)
            TestSetup.Near(present(0) + 1.98 + 0.2, future(0))
        Finally
            globaldefinitions.FutureScenarioModel = globaldefinitions.FutureScenarioModelType.IPCC
        End Try
    End Sub

End Class
