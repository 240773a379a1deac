Imports System.Globalization
Imports System.IO

' User data import. Monthly imports (check_importmon_variables*), the hourly import file
' (Import_hourly_values) and the in-memory hourly import (Import_hourly_values_dll).
Public Class ImportTests
    Implements IDisposable

    ' Imports stay in the module state; entry points that take no import (get_meteo_batchs)
    ' would carry them into the next test, so each test ends with an empty monthly import.
    Public Sub Dispose() Implements IDisposable.Dispose
        mnd_module2.check_importmon_variables(TestSetup.NoImport())
    End Sub

    Private Shared ReadOnly DaysIn() As Integer = {31, 28, 31, 30, 31, 30, 31, 31, 30, 31, 30, 31}
    Private Shared ReadOnly GhZ() As Single = {40, 70, 120, 160, 200, 220, 230, 190, 140, 90, 50, 35}
    Private Shared ReadOnly TaZ() As Single = {0, 1, 5, 9, 13, 17, 19, 18, 15, 10, 4, 1}

    Private Shared Function MonthMean(get1 As Func(Of Integer, Single), m As Integer) As Double
        Dim first As Integer = DaysIn.Take(m).Sum() * 24
        Return Enumerable.Range(first, DaysIn(m) * 24).Average(Function(i) CDbl(get1(i)))
    End Function

    Private Shared Function Monthly4(dhFactor As Single) As mnd_class1.impdata4
        Dim imp As New mnd_class1.impdata4 : imp.Initialize()
        For m = 0 To 11
            imp.fd(0, m) = GhZ(m) : imp.fd(1, m) = If(dhFactor > 0, GhZ(m) * dhFactor, -999)
            imp.fd(2, m) = TaZ(m) : imp.fd(3, m) = -999
        Next
        Return imp
    End Function

    ' A plain hourly year from the same site, used as plausible hourly input.
    Private Shared Function PlainYear() As mnd_class1.f8764_4s
        Dim imp As New mnd_class1.impdata : imp.Initialize()
        For r = 0 To 10 : For m = 0 To 11 : imp.fd(r, m) = -999 : Next : Next
        Dim tl(12) As Single
        Return mnd_module2.get_meteo_short("0", "plain", 47.38, 8.54, 556, 1, 1, imp, TestSetup.DataPath, "", 0, False, 0, 0, -1, 0, 1, True, tl, "",
                                           0, 1, 1, 0, 0, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 1, "", 2005, -30, "YOUR-ACCESS-CODE")
    End Function

    ' The job as a client runs it: monthly Gh, diffuse and Ta imported through canadian come
    ' back as the monthly means of the generated year.
    <Fact>
    Public Sub Monthly_import_comes_back_as_the_monthly_means_of_the_generated_year()
        Dim r = mnd_module1.get_meteo_canadian(47.38, 8.54, 556, 1, 1, Monthly4(0.45F), TestSetup.DataPath, 1, "ACCESS-CODE-PLACEHOLDER")
        Assert.Equal(0, r.fd(0, 8760))
        For m = 0 To 11
            Assert.InRange(MonthMean(Function(i) r.fd(0, i), m), GhZ(m) - 1, GhZ(m) + 1)
            Assert.InRange(MonthMean(Function(i) r.fd(2, i), m), GhZ(m) * 0.45 - 1, GhZ(m) * 0.45 + 1)
            Assert.InRange(MonthMean(Function(i) r.fd(3, i), m), TaZ(m) - 1, TaZ(m) + 1)
        Next
        Assert.Equal(TaZ.Average(), r.fd(4, 8760), 3)

        Dim bad = mnd_module1.get_meteo_canadian(47.38, 8.54, 556, 1, 1, Monthly4(0), TestSetup.DataPath, 1, "wrong")
        Assert.Equal(13, bad.fd(0, 8760))
        Assert.Equal(-999, bad.fd(0, 0))
    End Sub

    ' Rows with fewer than imp_min months are not imported, and diffuse needs all twelve.
    <Fact>
    Public Sub Short_import_needs_enough_months_and_a_full_diffuse_row()
        Dim imp = Monthly4(0.45F)
        For m = 2 To 11 : imp.fd(0, m) = -999 : Next
        imp.fd(1, 5) = -999
        mnd_module2.check_importmon_variables_short(imp)
        Assert.False(globaldefinitions.imp_gh)
        Assert.Equal(-999, globaldefinitions.ghi_imp(0))
        Assert.False(globaldefinitions.imp_dh)
        Assert.True(globaldefinitions.imp_ta)
        Assert.Equal(TaZ(6), globaldefinitions.tti_imp(6))
    End Sub

    ' melneren (licensed) imports relative humidity in row 3: it becomes the month's dew point,
    ' and the generated year keeps it. Run behind the licence check with the entry point's settings.
    <Fact>
    Public Sub Humidity_import_becomes_the_dew_point_of_the_generated_year()
        Dim imp = Monthly4(0)
        For m = 0 To 11 : imp.fd(3, m) = 75 : Next
        Assert.Equal(199, mnd_module1.get_meteo_melneren(47.38, 8.54, 556, 1, 1, imp, TestSetup.DataPath, 1, "1EE17664-14AC-4781-903F-D67E201717FB", "k").fd(0, 8760))
        globaldefinitions.SIndex = 0 : globaldefinitions.Formattyp = 1 : globaldefinitions.gen_variante = 1
        globaldefinitions.yearx = 2005 : globaldefinitions.IZRMProv = -30 : globaldefinitions.horiname = ""
        globaldefinitions.Period_Adaption = 1 : globaldefinitions.Period_AdaptionR = 1
        globaldefinitions.RandomSeed = 1
        mnd_module2.check_importmon_variables_short_rh(imp)
        globaldefinitions.STyp = 5 : globaldefinitions.STypProv = 5 : globaldefinitions.SIndexProv = 0
        Turbidity.TLxx_scs(TestSetup.DataPath, 12, 47.38, 8.54, 556)
        globaldefinitions.scenX = 0
        InterPolation.set_location_params_dll()
        Chain_algorithms.calculate_x()
        Assert.True(globaldefinitions.imp_td)
        Assert.False(globaldefinitions.imp_ff)
        For m = 0 To 11
            Dim td As Single = mngen.TdfRH(TaZ(m), 75)
            Assert.Equal(td, globaldefinitions.tdi_imp(m), 3)
            Dim d0 = DaysIn.Take(m).Sum()
            Dim mean = Enumerable.Range(d0 * 24, DaysIn(m) * 24).Average(Function(i) CDbl(globaldefinitions.td(i \ 24, i Mod 24)))
            Assert.InRange(mean, td - 0.5, td + 0.5)
        Next
    End Sub

    ' Imported daily temperature ranges (rows 7 and 8) reach the generator. Private copies
    ' refilled from the distribution tables would give about 7.5 K whatever is imported.
    <Fact>
    Public Sub Imported_daily_range_shapes_the_generated_days()
        Dim imp As New mnd_class1.impdata : imp.Initialize()
        For m = 0 To 11
            For r = 0 To 10 : imp.fd(r, m) = -999 : Next
            imp.fd(0, m) = GhZ(m) : imp.fd(1, m) = TaZ(m)
            imp.fd(7, m) = TaZ(m) - 1 : imp.fd(8, m) = TaZ(m) + 1
            imp.fd(9, m) = TaZ(m) - 12 : imp.fd(10, m) = TaZ(m) + 12
        Next
        Dim r1 = mnd_module1.get_meteo_gardazo_h("0", "range", 47.38, 8.54, 556, 1, 1, 2000, 2009, imp, TestSetup.DataPath, 1, "ACCESS_CODE_PLACEHOLDER_3", "k")
        Assert.Equal(0, r1.fd(0, 8761))
        Dim ranges = Enumerable.Range(0, 365).Select(Function(d) Enumerable.Range(0, 24).Max(Function(h) r1.fd(1, d * 24 + h)) - Enumerable.Range(0, 24).Min(Function(h) r1.fd(1, d * 24 + h)))
        Assert.InRange(ranges.Average(), 1.0, 4.5)
    End Sub

    ' The hourly import file (format 1) keeps Gh and Ta as they went in under station type 6;
    ' a semicolon in the column row answers 105 in the status cell (not -999).
    <Fact>
    Public Sub Hourly_import_file_round_trips_and_reports_105()
        Dim plain = PlainYear()
        Assert.Equal(0, plain.fd(3, 0))
        Dim f As String = TestSetup.DataPath & "import_hourly.txt"
        For Each head In {"gh", "gh;"}
            Dim sb As New Text.StringBuilder("mn" & vbLf & "m" & vbTab & "dm" & vbTab & "h" & vbTab & head & vbTab & "ta")
            Dim k = 0
            For m = 0 To 11 : For d = 1 To DaysIn(m) : For h = 0 To 23
                sb.Append(vbLf & (m + 1) & vbTab & d & vbTab & h & vbTab & plain.fd(0, k).ToString(CultureInfo.InvariantCulture) & vbTab & (plain.fd(2, k) + 1).ToString(CultureInfo.InvariantCulture))
                k += 1
            Next : Next : Next
            File.WriteAllText(f, sb.ToString())
            Dim imp As New mnd_class1.impdata : imp.Initialize()
            Dim tl(12) As Single
            Dim r = mnd_module2.get_meteo_short("0", "imp", 47.38, 8.54, 556, 1, 1, imp, TestSetup.DataPath, "", 0, False, 0, 0, -1, 6, 1, True, tl, "",
                                                0, 1, 1, 0, 0, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 1, f, 2005, -30, "YOUR-ACCESS-CODE")
            If head = "gh" Then
                Assert.Equal(0, r.fd(3, 0))
                For i = 0 To 8759
                    Assert.Equal(plain.fd(0, i), r.fd(0, i), 2)
                    Assert.Equal(plain.fd(2, i) + 1, r.fd(2, i), 2)
                Next
            Else
                Assert.Equal(105, r.fd(3, 0))
            End If
        Next
    End Sub

    ' canadian_min's in-memory hourly import: rows 0 (Gh) and 2 (Ta) of impdataH are kept through
    ' the chain (station type 6), with the monthly import row order.
    <Fact>
    Public Sub In_memory_hourly_import_keeps_gh_and_ta()
        Dim plain = PlainYear()
        Dim h As New mnd_class1.impdataH : h.Initialize()
        For i = 0 To 8783
            h.fd(0, i) = If(i < 8760, plain.fd(0, i), 0) : h.fd(1, i) = -999
            h.fd(2, i) = If(i < 8760, plain.fd(2, i) + 2, 0) : h.fd(3, i) = -999
        Next
        Dim r = mnd_module1.get_meteo_canadian_min(47.38, 8.54, 556, 1, 1, Monthly4(0), h, 2005, 11, TestSetup.DataPath, 1, "ACCESS-CODE-PLACEHOLDER")
        Assert.Equal(6, globaldefinitions.STyp)
        For i = 0 To 8759
            Assert.Equal(plain.fd(0, i), globaldefinitions.Gh(i \ 24, i Mod 24), 2)
            Assert.Equal(plain.fd(2, i) + 2, globaldefinitions.ta(i \ 24, i Mod 24), 2)
        Next
        Assert.Equal(0, r.fd(0, 525600))
    End Sub

End Class
