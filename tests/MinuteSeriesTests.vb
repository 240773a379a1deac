Public Class MinuteSeriesTests

    ' Zürich, horizontal plane 30° south, seed 1, year 2005, no import.
    Private Shared Function MinuteYear(gv As Short, name As String, code As String) As mnd_class1.f527043_11s
        Dim tl(12) As Single
        Return mnd_module2.get_meteo_min("0", name, 47.38, 8.54, 556, 1, 1, TestSetup.NoImport(), TestSetup.DataPath, "", 1, False,
                                         30, 0, -1, 0, 0, False, tl, "", 0, 1, 1, -1, -1, gv, 0,
                                         0, 0, 0, 0, 0, 0, 0, 0, 1, "", 2005, 0, code)
    End Function

    ' Largest relative gap between an hour's minute mean (row 0) and its hourly value (row 2),
    ' over hours of more than 100 W/m² (sunrise hours are left out: their early minutes are dark).
    Private Shared Function WorstHourGap(r As mnd_class1.f527043_11s) As Double
        Dim worst As Double = 0
        For h = 0 To 8759
            Dim g = r.fd(2, h * 60)
            If g > 100 Then
                Dim s As Double = 0
                For i = 0 To 59
                    s += r.fd(0, h * 60 + i)
                Next
                worst = Math.Max(worst, Math.Abs(s / 60 - g) / g)
            End If
        Next
        Return worst
    End Function

    ' The job: minute series through the minute splitter (variant 11, ktmin_gen5); every minute of
    ' the year is filled, none above the extraterrestrial irradiance on the horizontal at that
    ' day's noon (Spencer's declination, 1 % margin), and each hour's minutes average to the hour.
    <Fact>
    Public Sub Minute_year_with_the_splitter_averages_to_each_hour()
        Dim r = MinuteYear(11, "site", "YOUR-MINUTE-ACCESS-CODE")
        Assert.Equal(0, r.fd(0, 527041))
        For i = 0 To 525599
            Dim day = i \ 1440 + 1
            Dim b = 2 * Math.PI * (day - 1) / 365
            Dim decl = 0.006918 - 0.399912 * Math.Cos(b) + 0.070257 * Math.Sin(b) - 0.006758 * Math.Cos(2 * b) + 0.000907 * Math.Sin(2 * b)
            Dim noonTop = 1.01 * 1367 * (1 + 0.034 * Math.Cos(2 * Math.PI * day / 365)) * Math.Cos(47.38 * Math.PI / 180 - decl)
            Assert.True(r.fd(0, i) >= 0 AndAlso r.fd(0, i) <= noonTop, $"minute {i}: {r.fd(0, i)} (noon bound {noonTop:F0})")
        Next
        Assert.True(WorstHourGap(r) < 0.01)
        Assert.InRange(r.fd(7, 172 * 1440 + 720), 5, 35) ' Ta on 21 June at noon
    End Sub
    ' The minute split's beam means (BmMonth) do not depend on the plane: a horizontal plane
    ' without horizon gives the monthly and yearly beam of a tilted one (it summed the beam left
    ' over from the first pass).
    <Fact>
    Public Sub Minute_beam_means_of_a_horizontal_plane_match_a_tilted_one()
        Dim beam = Function(inclin As Short) As Single()
                       Dim tl(12) As Single
                       Dim r = mnd_module2.get_meteo_min("0", "site", 47.38, 8.54, 556, 1, 1, TestSetup.NoImport(), TestSetup.DataPath, "", 1, False,
                                                         inclin, 0, -1, 0, 0, False, tl, "", 0, 1, 1, -1, -1, 11, 0,
                                                         0, 0, 0, 0, 0, 0, 0, 0, 1, "", 2005, 0, "YOUR-MINUTE-ACCESS-CODE")
                       Assert.Equal(0, r.fd(0, 527041))
                       Return CType(globaldefinitions.BmMonth.Clone(), Single())
                   End Function
        Dim tilted = beam(30), horizontal = beam(0)
        For m = 0 To 12
            Assert.InRange(horizontal(m), tilted(m) * 0.999, tilted(m) * 1.001)
        Next
    End Sub

    ' The profile models read their tables from datadir: ktmin_gen6 (variant 1) gives broken-cloud
    ' minutes from ktmin_all_ESRA_WLD.txt, ktmin_gen3 (variant 7) its bounds from
    ' acsd_all4_mes_c.txt; both keep the yearly mean of the hours.
    <Fact>
    Public Sub Profile_models_vary_within_the_hour_and_keep_the_mean()
        For Each v As Short In {1S, 7S}
            Dim r = MinuteYear(v, "site", "YOUR-MINUTE-ACCESS-CODE")
            Assert.Equal(0, r.fd(0, 527041))
            Dim sm, sh As Double, varied As Integer = 0
            For h = 0 To 8759
                Dim lo As Single = 9999, hi As Single = 0
                For i = 0 To 59
                    Dim x = r.fd(0, h * 60 + i)
                    sm += x
                    lo = Math.Min(lo, x) : hi = Math.Max(hi, x)
                Next
                sh += r.fd(2, h * 60) * 60
                If r.fd(2, h * 60) > 200 AndAlso hi - lo > 0.5 * r.fd(2, h * 60) Then varied += 1
            Next
            Assert.InRange(sm / sh, 0.98, 1.02)
            Assert.True(varied > 100, $"variant {v}: {varied} hours with varying minutes")
        Next
    End Sub

    ' ktmin_gen6 scales a profile of minute clear-sky indices (ktmin_all_ESRA_WLD.txt) to the hour,
    ' and diffuse_dirint splits each minute. Profiles of cloud minutes at 0.05 and clear minutes at 1
    ' gave a minute diffuse of 38 W/m² against the hours' 68, and a beam a half too high; minutes
    ' around the hour's index split like the hours. Each hour with the sun above 6° from its first
    ' minute keeps its mean within the 2 % the rescaling promises (low sun: extraterrestrial caps).
    <Fact>
    Public Sub Gen6_minutes_split_like_the_hours_and_keep_each_hour()
        Dim r = MinuteYear(1, "site", "YOUR-MINUTE-ACCESS-CODE")
        Assert.Equal(0, r.fd(0, 527041))
        Dim gm, dm As Double, off As Integer = 0
        For h = 0 To 8759
            Dim s As Double = 0
            For i = 0 To 59
                s += r.fd(0, h * 60 + i)
                gm += r.fd(0, h * 60 + i) : dm += r.fd(3, h * 60 + i)
            Next
            Dim g = r.fd(2, h * 60)
            If g > 100 AndAlso r.fd(1, h * 60) > 0.1 AndAlso Math.Abs(s / 60 - g) > 0.02 * g Then off += 1
        Next
        Dim dHour = TestSetup.HourlyMean(dh), gHour = TestSetup.HourlyMean(Gh)
        Assert.InRange(dm / 525600 / dHour, 0.85, 1.1)
        Assert.InRange((gm - dm) / 525600 / (gHour - dHour), 0.9, 1.2)
        Assert.Equal(0, off)
    End Sub

    <Fact>
    Public Sub Wrong_access_code_gives_13_and_no_minutes()
        Dim r = MinuteYear(11, "site", "wrong")
        Assert.Equal(13, r.fd(0, 527041))
        Assert.Equal(-999, r.fd(0, 720))
    End Sub

    ' Variant 10 reads its monthly anomalies from datadir, not a fixed drive path; the shipped
    ' file has none, so the rain stays at the normals instead of dropping to the 0.1 floor.
    <Fact>
    Public Sub Variant_10_reads_its_anomalies_from_the_data_folder()
        Dim plain = MinuteYear(1, "5", "YOUR-MINUTE-ACCESS-CODE")
        Dim v10 = MinuteYear(10, "5", "YOUR-MINUTE-ACCESS-CODE")
        Assert.Equal(0, v10.fd(0, 527041))
        Dim rainPlain = plain.fd(8, 10052 + 12), rain10 = v10.fd(8, 10052 + 12)
        Assert.True(rainPlain > 500)
        Assert.InRange(rain10 / rainPlain, 0.8, 1.25)
    End Sub

    ' One hour's minutes take the profile class of the caller's wind speed (below 2, 2 to under 6,
    ' 6 and above), whatever the module's hourly wind holds.
    <Fact>
    Public Sub Single_hour_minutes_take_the_wind_class_of_the_given_speed()
        Dim minutes As Func(Of Single, Single()) = Function(ff As Single) mnd_module1.get_meteo_gallemex_min(47.38, 8.54, 556, 1, 1, TestSetup.DataPath, 1, 6, 21, 13,
                                                                                 450, 10, ff, 4, "<ACCESS_CODE_3>", "").fd
        Dim calm = minutes(1), light = minutes(3)
        TestSetup.Near(450, light.Skip(1).Average(), 10)
        Assert.Equal(light, minutes(5))
        Assert.NotEqual(light, minutes(8))
        Assert.NotEqual(light, calm)
    End Sub


End Class
