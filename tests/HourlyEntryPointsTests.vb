Imports System.IO

Public Class HourlyEntryPointsTests

    Private Const Code As String = "YOUR-ACCESS-CODE"

    Private Shared Function ShortHour(lat As Single, lon As Single, alt As Single, tz As Single, horname As String, codex As String) As mnd_class1.f8763_4s
        Return mnd_module2.get_meteo_short_hour(lat, lon, alt, tz, 1, TestSetup.DataPath, "", 0, 0, -999, horname, 0,
                                                1, 1, 0, 0, 1, 0, 1, codex)
    End Function

    ' The job: a generated hourly year at a site with a given altitude. Row 0 holds Gh from
    ' column 1 (hour 0 of 1 January), row 1 Ta. The time zone must be the one given, so in
    ' Sydney (UTC+10) the sun is down at local midnight on 21 December and up at local noon in the
    ' days around it.
    <Fact>
    Public Sub Short_hour_year_in_local_time_of_the_given_zone()
        Dim r = ShortHour(-33.87, 151.21, 40, 10, "", Code)
        Assert.Equal(0, r.fd(0, 0))
        For j = 1 To 8760
            Assert.InRange(r.fd(0, j), 0, 1400)
            Assert.InRange(r.fd(1, j), -10, 50)
        Next
        Dim dec21 As Integer = 1 + 354 * 24
        Assert.Equal(0, r.fd(0, dec21))
        Dim noons As Double = 0
        For d = 348 To 360
            noons += r.fd(0, 1 + d * 24 + 12) / 13
        Next
        Assert.True(noons > 300)
        Assert.Equal(10, globaldefinitions.IZzoneProv)
        Assert.InRange(r.fd(3, 12), 150, 250)
        Assert.Equal(40, r.fd(3, 26))
    End Sub

    ' With a horizon of 25 degrees all round, row 0 holds the shaded global radiation (SHF set),
    ' whose yearly mean agrees with the monthly summary in row 3 and lies below the unshaded Gh.
    <Fact>
    Public Sub Short_hour_with_a_horizon_returns_the_shaded_radiation()
        Dim hor As String = Path.Combine(TestSetup.DataPath, "ring25.hor")
        Dim lines As New Text.StringBuilder()
        For az = -180 To 180 Step 30
            lines.Append(az & ",25" & vbCrLf)
        Next
        File.WriteAllText(hor, lines.ToString())
        Dim r = ShortHour(47.38, 8.54, 556, 1, hor, Code)
        Assert.Equal(0, r.fd(0, 0))
        Assert.True(globaldefinitions.SHF)
        Dim sumRow, sumGh As Double
        For j = 1 To 8760
            sumRow += r.fd(0, j)
        Next
        For d = 0 To 364
            For h = 0 To 23
                sumGh += globaldefinitions.Gh(d, h)
            Next
        Next
        Assert.InRange(sumRow / 8760, r.fd(3, 12) - 2, r.fd(3, 12) + 2)
        Assert.True(sumRow < 0.9 * sumGh)
    End Sub

    ' A wrong access code stops before any calculation: 13 in the status cell of each layout,
    ' the rest left at -999. A failed setup (an ID that is no number) answers -999, not 0.
    <Fact>
    Public Sub Wrong_access_code_gives_13_and_a_failed_setup_minus_999()
        Dim r = ShortHour(47.38, 8.54, 556, 1, "", "wrong")
        Assert.Equal(13, r.fd(0, 0))
        Assert.Equal(-999, r.fd(1, 100))
        Dim imp As New mnd_class1.impdata
        imp.Initialize()
        Dim tlmo(12) As Single
        Dim st = mnd_module2.get_meteo_gk4_h("0", "t", 47.38, 8.54, 556, 1, 1, imp, TestSetup.DataPath, "", 1, False, 0, 0, -999,
                                             0, 0, True, tlmo, "", 0, 1, 1, 0, 0, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 1, "", 2005, -30, "wrong")
        Assert.Equal(13, st)
        st = mnd_module2.get_meteo_gk4_h("x", "t", 47.38, 8.54, 556, 1, 1, imp, TestSetup.DataPath, "", 1, False, 0, 0, -999,
                                         0, 0, True, tlmo, "", 0, 1, 1, 0, 0, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 1, "", 2005, -30, "YOUR-ACCESS-CODE")
        Assert.Equal(-999, st)
        st = mnd_module2.get_meteo_h("x", "t", 47.38, 8.54, 556, 1, 1, imp, TestSetup.DataPath, "", 1, False, 0, 0, -999,
                                     0, 0, True, tlmo, "", 0, 1, 1, 0, 0, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 1, "", 2005, -30, "YOUR-ACCESS-CODE")
        Assert.Equal(-999, st)
    End Sub

    ' Design temperatures: the lowest monthly minimum and the 98 % hourly temperature of the
    ' warmest month; fd(3) is not filled.
    <Fact>
    Public Sub Design_temperatures_of_a_generated_year()
        Dim r = CType(mnd_module1.get_ttx_pvd(47.38, 8.54, 556, 1, 1, TestSetup.DataPath, False, 1, "<ACCESS_CODE_TTX>"), mnd_class1.pa3)
        Assert.Equal(0, r.fd(0))
        Assert.InRange(r.fd(1), -25, 0)
        Assert.InRange(r.fd(2), 20, 40)
        Assert.Equal(-999, r.fd(3))
    End Sub

    ' alratro keeps its yearly and monthly summaries in column 8760, rows 1 to 91, so its result
    ' has 92 rows; behind a refused licence they stay -999 next to status 199.
    <Fact>
    Public Sub Alratro_result_holds_the_summary_rows()
        Dim r = mnd_module1.get_meteo_alratro(47.38, 8.54, 556, 1, 1, TestSetup.DataPath, 1,
                                              "18A953E3-67FF-48D9-BCAB-0F69692B78B2", "any-key")
        Assert.Equal(199, r.fd(0, 8760))
        Assert.Equal(92, r.fd.GetLength(0))
        Assert.Equal(-999, r.fd(91, 8760))
    End Sub

    ' A leap-year call leaves its 366-day table in module state. The entry points after it walk
    ' their own year, so column 8760 keeps the status and the yearly summary, as in a fresh process.
    <Fact>
    Public Sub Entry_points_after_a_leap_year_call_walk_their_own_year()
        Dim tl(12) As Single
        Assert.Equal(0S, mnd_module2.get_meteo_h("0", "t", 47.38, 8.54, 556, 1, 1, TestSetup.NoImport(), TestSetup.DataPath, "", 0, False, 0, 0, -999, 5, 1,
                                                 True, tl, "", 0, 1, 1, 0, 0, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 1, "", 2004, -30, Code))
        Dim d = mnd_module1.get_meteo_dallavio(47.38, 8.54, 556, 1, 1, TestSetup.DataPath, 1, "CODEX_PLACEHOLDER_3")
        Assert.Equal(0, d.fd(0, 8760))
        Dim e = mnd_module1.get_meteo_evrozo(47.38, 8.54, 556, 1, 1, TestSetup.DataPath, 1, 0, 0, 0, 0, 0, 0, 0, 0, 1, 0, 2005, "CODEX_PLACEHOLDER_1")
        Assert.Equal(0, e.fd(0, 8760))
        Assert.Equal(ghi(12), e.fd(1, 8760))
        Assert.Equal(tti(12), e.fd(2, 8760))
    End Sub


End Class
