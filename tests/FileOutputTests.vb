Imports System.IO

Public Class FileOutputTests

    Private Const BatchCode As String = "<BATCH_ACCESS_CODE>"

    ' A fresh folder outside datapath, ending with a separator as the entry points expect.
    Private Shared Function NewFolder() As String
        Dim f As String = Path.Combine(Path.GetTempPath(), "mnd70-out-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(f)
        Return f & Path.DirectorySeparatorChar
    End Function

    ' Mean of one column per month (and over the year in slot 12) from data rows whose month is
    ' read by getMonth.
    Private Shared Function MonthMeans(rows As IEnumerable(Of String()), getMonth As Func(Of String(), Integer), col As Integer) As Double()
        Dim s(12) As Double, n(12) As Integer
        For Each f In rows
            Dim m As Integer = getMonth(f) - 1
            s(m) += CDbl(f(col)) : n(m) += 1
            s(12) += CDbl(f(col)) : n(12) += 1
        Next
        For m = 0 To 12 : s(m) /= n(m) : Next
        Return s
    End Function

    ' The job as a client runs it: a TMY3 csv of the generated year in the folder named by
    ' outpath, whose GHI column averages to the monthly Gh the call returns.
    <Fact>
    Public Sub Batch_writes_a_tmy3_csv_of_the_generated_year_into_outpath()
        Dim outpath As String = NewFolder()
        Dim r = mnd_module1.get_meteo_batchs("Zurich", 47.38, 8.54, 556, 1, 1, TestSetup.DataPath, 1, 0, 0, outpath, 33, BatchCode)
        Assert.Equal(0, r.fd(0, 13))
        Dim lines = File.ReadAllLines(outpath & "Zurich.csv")
        Assert.Equal(2 + 8760, lines.Length)
        Assert.Equal("999,Zurich,,1,47.380,8.540, 556", lines(0))
        Assert.StartsWith("Date (MM/DD/YYYY),Time (HH:MM),ETR (W/m^2)", lines(1))
        Assert.StartsWith("01/01/2005,01:00,", lines(2))
        Assert.StartsWith("12/31/2005,24:00,", lines(8761))
        Dim rows = lines.Skip(2).Select(Function(l) l.Split(","c)).ToList()
        Assert.All(rows, Sub(f) Assert.Equal(68, f.Length))
        Dim gh = MonthMeans(rows, Function(f) CInt(f(0).Substring(0, 2)), 4)
        For m = 0 To 12
            Assert.InRange(gh(m), r.fd(2, m) - 1, r.fd(2, m) + 1)
        Next
        Assert.True(gh(5) > 3 * gh(11))
    End Sub

    ' FormatType picks the writer and the file extension; any other type, or an outpath of two
    ' characters or fewer, writes no file and still returns the monthly values.
    <Fact>
    Public Sub Batch_format_type_picks_the_writer_and_short_outpath_writes_nothing()
        Dim outpath As String = NewFolder()
        Dim r = mnd_module1.get_meteo_batchs("std", -33.87, 151.21, 40, 10, 1, TestSetup.DataPath, 1, 0, 0, outpath, 1, BatchCode)
        Assert.Equal(0, r.fd(0, 13))
        Dim std = File.ReadAllLines(outpath & "std.txt").Select(Function(l) l.Split(ControlChars.Tab)).ToList()
        Assert.Equal(8760, std.Count)
        Assert.Equal({"1", "1", "1", "1"}, std(0).Take(4))
        Assert.Equal({"12", "31", "24", "8760"}, std(8759).Take(4))
        Dim ta = MonthMeans(std, Function(f) CInt(f(0)), 9)
        Assert.InRange(ta(12), r.fd(0, 12) - 0.2, r.fd(0, 12) + 0.2)
        Assert.True(ta(0) > ta(6) + 5)

        r = mnd_module1.get_meteo_batchs("bel", -33.87, 151.21, 40, 10, 1, TestSetup.DataPath, 1, 0, 0, outpath, 115, BatchCode)
        Dim bel = File.ReadAllLines(outpath & "bel.csv")
        Assert.Equal(4 + 8760, bel.Length)
        Assert.Equal("bel", bel(0))
        Assert.Equal(37, bel(3).Split(";"c).Length)
        Assert.All(bel.Skip(4), Sub(l) Assert.Equal(37, l.Split(";"c).Length))
        Dim gh = MonthMeans(bel.Skip(4).Select(Function(l) l.Split(";"c)), Function(f) CInt(f(1)), 25)
        Assert.InRange(gh(0), r.fd(2, 0) - 1, r.fd(2, 0) + 1)

        r = mnd_module1.get_meteo_batchs("none", -33.87, 151.21, 40, 10, 1, TestSetup.DataPath, 1, 0, 0, outpath, 2, BatchCode)
        Assert.Equal(0, r.fd(0, 13))
        r = mnd_module1.get_meteo_batchs("none", -33.87, 151.21, 40, 10, 1, TestSetup.DataPath, 1, 0, 0, "x/", 33, BatchCode)
        Assert.Equal(0, r.fd(0, 13))
        Assert.InRange(r.fd(2, 12), 150, 250)
        Assert.Equal({"bel.csv", "std.txt"}, Directory.GetFiles(outpath).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub Batch_with_a_wrong_access_code_answers_13_and_writes_nothing()
        Dim outpath As String = NewFolder()
        Dim r = mnd_module1.get_meteo_batchs("x", 47.38, 8.54, 556, 1, 1, TestSetup.DataPath, 1, 0, 0, outpath, 33, "wrong")
        Assert.Equal(13, r.fd(0, 13))
        Assert.Equal(-999, r.fd(2, 12))
        Assert.Empty(Directory.GetFiles(outpath))
    End Sub

    ' response, selrario and cyvelia write their EPW only past the licence check (199 with the
    ' stand-in), so the file is checked behind it: response's settings, its chain and its writer.
    <Fact>
    Public Sub Epw_of_response_has_its_header_and_the_generated_year()
        Dim outpath As String = NewFolder()
        Dim refused = mnd_module1.get_meteo_response("Zurich", 47.38, 8.54, 556, 1, 1, TestSetup.DataPath, outpath, 1, "CODEX_PLACEHOLDER_2", "any-key")
        Assert.Equal(199, refused.fd(0, 8760))
        Assert.Empty(Directory.GetFiles(outpath))

        SIndex = 0 : SName = "Zurich" : timesys = 0 : SHHIF = False : Fix_Albedo = -999 : Formattyp = 1
        TL_varied = True : Tilt_model = 0 : diffuse_model = 0 : tempvariante = 0 : yearx = 2005
        IZRMProv = -30 : gen_variante = 1 : horiname = "" : Period_Adaption = 1 : Period_AdaptionR = 1
        FlAziDeg = 0 : FlNeigDeg = 0 : Sonne.SetPlane(FlNeigDeg, FlAziDeg)
        datadir = TestSetup.DataPath : outputdir = outpath
        latitude = 47.38 : longitude = 8.54 : altitude = 556
        IZzoneProv = 1 : lokalProv = 1 : RandomSeed = 1 : STyp = 5 : SIndexProv = SIndex : STypProv = STyp
        Sonne.Monatsname_dll() : Sonne.DayNrofMonth_dll()
        Turbidity.TLxx_scs(datadir, 12, latitude, longitude, altitude)
        scenX = 0
        InterPolation.set_location_params_dll()
        Chain_algorithms.calculate_x()
        OutPut.Write_epw_output(outpath & SName & ".epw")

        Dim lines = File.ReadAllLines(outpath & "Zurich.epw")
        Assert.Equal(8 + 8760, lines.Length)
        Assert.Equal("LOCATION,Zurich,-,-,MN7,999,47.380,8.540,1,556", lines(0))
        Assert.Equal({"DESIGN CONDITIONS", "TYPICAL/EXTREME PERIODS", "GROUND TEMPERATURES", "HOLIDAYS/DAYLIGHT SAVINGS", "COMMENTS 1", "COMMENTS 2", "DATA PERIODS"},
                     lines.Skip(1).Take(7).Select(Function(l) l.Split(","c)(0)))
        ' Rows run hour-ending 1..24 in month, day, hour order; GHI (field 14) and dry bulb
        ' (field 7) are the generated hours, so the monthly sums match the arrays.
        Dim i As Integer = 7
        Dim fileGh(11) As Double, arrGh(11) As Double
        For mo = 0 To 11
            For dm = 0 To Sonne.DaysPerMonth(mo) - 1
                Dim dofy As Integer = dm + tnr(mo + 1, sy(mo + 1))
                For h = 0 To 23
                    i += 1
                    Dim f = lines(i).Split(","c)
                    Assert.Equal(32, f.Length)
                    If h = 12 Then
                        Assert.Equal($"2005,{mo + 1:00},{dm + 1:00},13,60", String.Join(",", f.Take(5)))
                        Assert.InRange(CDbl(f(6)), ta(dofy, h) - 0.051, ta(dofy, h) + 0.051)
                    End If
                    fileGh(mo) += CDbl(f(13)) : arrGh(mo) += Gh(dofy, h)
                Next
            Next
        Next
        For mo = 0 To 11
            Assert.InRange(fileGh(mo), arrGh(mo) - 200, arrGh(mo) + 200)
        Next
        Assert.InRange(fileGh.Sum() / 1000, 1000, 1400)
    End Sub

    ' Any failure of the EPW writer comes out as message "131", the status cyvelia reports.
    <Fact>
    Public Sub Epw_writer_reports_131_when_the_folder_is_missing()
        Dim ex = Assert.Throws(Of Exception)(Sub() OutPut.Write_epw_output(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "x.epw")))
        Assert.Equal("131", ex.Message)
    End Sub

    ' cyvelia's settings line ran two statements together ("horiname = Period_Adaption = 1"),
    ' storing "True"/"False" in horiname and leaving Period_Adaption as it was.
    <Fact>
    Public Sub Cyvelia_clears_the_horizon_name_and_sets_period_adaption()
        horiname = "stale.hor" : Period_Adaption = 0
        Dim r = mnd_module1.get_meteo_cyvelia(47.38, 8.54, 556, 1, 1, TestSetup.DataPath, 1, "", "wrong", "any-key")
        Assert.Equal(13, r.fd(0, 8760))
        Assert.Equal("", horiname)
        Assert.Equal(1, Period_Adaption)
    End Sub

    ' mnd_module2: outpath longer than three characters becomes the folder the chain writes to
    ' (here the anomaly file of gen_variante 4); a shorter one falls back to datapath.
    <Fact>
    Public Sub Hourly_entry_point_writes_into_outpath_and_falls_back_to_datapath()
        Dim outpath As String = NewFolder()
        Dim imp As New mnd_class1.impdata : imp.Initialize()
        For a = 0 To 10 : For b = 0 To 11 : imp.fd(a, b) = -999 : Next : Next
        Dim tl(12) As Single
        Dim st = mnd_module2.get_meteo_h("0", "h", 47.38, 8.54, 556, 1, 1, imp, TestSetup.DataPath, outpath, 1, False, 0, 0, -1, 5, 1,
                                         True, tl, "", 0, 1, 1, 0, 0, 4, 0, 0, 0, 0, 0, 0, 0, 0, 0, 1, "", 2005, -30, "YOUR-ACCESS-CODE")
        Assert.Equal(0, st)
        Assert.Equal(outpath, outputdir)
        Assert.True(File.Exists(outpath & "rlast.tmp"))
        Assert.InRange(CDbl(File.ReadAllText(outpath & "rlast.tmp").Trim()), -10, 10)

        st = mnd_module2.get_meteo_h("0", "h", 47.38, 8.54, 556, 1, 1, imp, TestSetup.DataPath, "ab", 1, False, 0, 0, -1, 5, 1,
                                     True, tl, "", 0, 1, 1, 0, 0, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 1, "", 2005, -30, "wrong")
        Assert.Equal(13, st)
        Assert.Equal(TestSetup.DataPath, outputdir)
    End Sub

    ' An outpath whose folder does not exist: the CSV cannot be written and no values are
    ' copied, so the status must not read 0 (done).
    <Fact>
    Public Sub Batch_and_google_with_an_unwritable_outpath_do_not_report_success()
        Dim missing As String = Path.Combine(Path.GetTempPath(), "mnd70-missing-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Dim b = mnd_module1.get_meteo_batchs("Zurich", 47.38, 8.54, 556, 1, 1, TestSetup.DataPath, 1, 0, 0, missing, 33, BatchCode)
        Assert.Equal(-999.0F, b.fd(2, 12))
        Assert.NotEqual(0.0F, b.fd(0, 13))
        Dim g = mnd_module1.get_meteo_google("Zurich", 47.38, 8.54, 556, 1, 1, TestSetup.DataPath, missing, 1, "<ACCESS_CODE_1>")
        Assert.Equal(-999.0F, g.fd(1, 12))
        Assert.NotEqual(0.0F, g.fd(0, 13))
    End Sub

End Class
