Public Class MinuteLicensedTests

    ' The licensed minute entry points (here get_meteo_ixvevik_min) stop at 13 with a wrong code
    ' and at 199 behind the licence stand-in; the call sets the site, zone and seed up to the check.
    ' Behind it the test runs what the entry point runs with Minutemodel 1: its settings, the
    ' hourly year (calculate_x), then ktmin_gen2, whose bounds come from acsd_all4_mes_c.txt
    ' (missing, its tables stay 0 and cap every minute at a clearness of 0.4: a third of the year's
    ' irradiance lost). Each hour's minutes must average to the hour within the 5 % its redraw
    ' loop promises, and the year to the hourly year.
    <Fact>
    Public Sub Ktmin_gen2_behind_the_licence_check_keeps_each_hour()
        Dim wrong = mnd_module1.get_meteo_ixvevik_min(-33.87, 151.21, 40, 10, 0, 1, 180, 30, TestSetup.DataPath, 1, "x", "k")
        Assert.Equal(13, wrong.fd(11, 0))
        Assert.Equal(-999, wrong.fd(0, 100))
        Dim r = mnd_module1.get_meteo_ixvevik_min(-33.87, 151.21, 40, 10, 0, 1, 180, 30, TestSetup.DataPath, 1,
                                                  "CLIENT-CODE-PLACEHOLDER-1", "k")
        Assert.Equal(199, r.fd(11, 0))

        SIndexProv = SIndex
        STypProv = STyp
        Monatsname_dll()
        DayNrofMonth_dll()
        SetPlane(0, 0)
        TLxx_scs(datadir, 12, latitude, longitude, altitude)
        scenX = 0
        For j = 0 To 13
            sy(j) = 0
        Next
        set_location_params_dll()
        calculate_x()
        mngen.ktmin_gen2()

        Dim sm, sh As Double, off As Integer = 0
        For d = 0 To 364
            For h = 0 To 23
                Dim s As Double = 0
                For i = 0 To 59
                    s += ghmi(d, h * 60 + i)
                Next
                sm += s : sh += Gh(d, h) * 60
                If Gh(d, h) > 100 AndAlso Math.Abs(s / 60 - Gh(d, h)) > 0.05 * Gh(d, h) Then off += 1
            Next
        Next
        Assert.Equal(0, off)
        Assert.InRange(sm / sh, 0.99, 1.01)
    End Sub

End Class
