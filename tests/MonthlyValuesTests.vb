' Monthly, daily and yearly values. The licensed entry points are tried behind the licence
' check: the stand-in refuses the key (199), so their tests set what the entry point sets and run
' the chain it runs.
Public Class MonthlyValuesTests

    Private Const Code As String = "YOUR-ACCESS-CODE"

    ' The settings norvario_d and galnelio_year make before their chain (horizontal plane, 2005,
    ' STyp 5, present-day periods), for a site at lat/lon.
    Private Shared Sub SetLikeTheEntryPoints(lat As Single, lon As Single, alt As Single, tz As Single, seed As Short)
        timesys = 0 : SHHIF = False : SIndex = 0 : SName = "test" : Fix_Albedo = -999
        STyp = 5 : Formattyp = 1 : TL_varied = True : Tilt_model = 0 : diffuse_model = 0
        tempvariante = 0 : yearx = 2005 : IZRMProv = -30 : gen_variante = 1
        Period_Adaption = 1 : Period_AdaptionR = 1 : scenX = 0 : RandomSeed = seed
        FlAziDeg = 0 : FlNeigDeg = 0 : SetPlane(FlNeigDeg, FlAziDeg)
        datadir = TestSetup.DataPath : outputdir = datadir
        If userdir = "" Then userdir = datadir
        latitude = lat : longitude = lon : altitude = alt : IZzoneProv = tz : lokalProv = 1
        SIndexProv = SIndex : STypProv = STyp
        Monatsname_dll() : DayNrofMonth_dll()
        TLxx_scs(datadir, 12, latitude, longitude, altitude)
        Ta_WiMo = 0 : Ta_SoMo = 0 : Gh_WiMo = 0 : Gh_SoMo = 0 : Ta_extr = 0 : gh_extr = 0 : Ta_year = 0 : Gh_year = 0
        For i = 0 To 13 : sy(i) = 0 : Next
        set_location_params_dll()
    End Sub

    <Fact>
    Public Sub Short_month_gives_monthly_and_yearly_values_of_a_site()
        Dim r = mnd_module2.get_meteo_short_month(47.38, 8.54, 556, 1, 1, TestSetup.DataPath, "", 0, 0, -999, "", 0,
                                                  1, 1, 0, 0, 1, 0, 1, Code, 1)
        Assert.Equal(0, r.fd(0, 0))
        For m = 0 To 11
            Assert.InRange(r.fd(1, m), 20, 350)       ' Gh W/m2
            Assert.InRange(r.fd(2, m), 5, r.fd(1, m)) ' Dh below Gh
            Assert.InRange(r.fd(4, m), 30, 100)       ' rh %
        Next
        Assert.True(r.fd(3, 6) > r.fd(3, 0) + 10)     ' July warmer than January
        Assert.InRange(r.fd(1, 12), 120, 150)         ' yearly Gh
        Assert.InRange(r.fd(3, 12), 8, 13)            ' yearly Ta
    End Sub

    ' The code is checked in two ways: short_month throws after writing 13, ghrr_mon returns at
    ' once; either way the values stay missing.
    <Fact>
    Public Sub Wrong_access_code_gives_13_and_no_values()
        Dim r = mnd_module2.get_meteo_short_month(47.38, 8.54, 556, 1, 1, TestSetup.DataPath, "", 0, 0, -999, "", 0,
                                                  1, 1, 0, 0, 1, 0, 1, "wrong", 1)
        Assert.Equal(13, r.fd(0, 0))
        Assert.Equal(-999, r.fd(1, 0))
        Dim g = mnd_module2.get_meteo_ghrr_mon(-33.87, 151.21, 40, 10, TestSetup.DataPath, "wrong")
        Assert.Equal(13, g.fd(0, 0))
        Assert.Equal(-999, g.fd(0, 1))
        Assert.Equal(-999, g.fd(1, 13))
    End Sub

    ' Daily values are means of the hourly year (norvario_d, etu_d): their monthly means must
    ' match the monthly Gh of the same run, and the yearly temperature its annual mean.
    <Fact>
    Public Sub Daily_means_of_the_hourly_year_agree_with_its_monthly_values()
        Assert.Equal(199, mnd_module1.get_meteo_norvario_d(-33.87, 151.21, 40, 10, 1, TestSetup.DataPath, 1, "CODEX_PLACEHOLDER_B", "key").fd(0, 365))
        SetLikeTheEntryPoints(-33.87, 151.21, 40, 10, 1)
        calculate_x()
        Dim taYear As Double = 0
        For m As Short = 0 To 11
            Dim gh As Double = 0
            For d = 0 To DaysPerMonth(m) - 1
                Dim dy = d + tnr(m + 1, sy(m + 1))
                For h = 0 To 23
                    gh += globaldefinitions.Gh(dy, h) : taYear += ta(dy, h)
                Next
            Next
            Assert.InRange(gh / (24 * DaysPerMonth(m)), ghi(m) * 0.99, ghi(m) * 1.01)
        Next
        Assert.InRange(taYear / 8760, tti(12) - 0.1, tti(12) + 0.1)
    End Sub

    ' galnelio_year writes -code when the monthly chain fails and must keep it rather than
    ' overwrite it with ghi(12) * 8.76 (a site off the globe gave -8751, i.e. -999 * 8.76).
    <Fact>
    Public Sub Yearly_total_keeps_the_code_of_a_failed_chain()
        Assert.Equal(199, mnd_module1.get_meteo_galnelio_year(47.38, 8.54, 556, 1, 1, TestSetup.DataPath, 1, "ACCESS-CODE-PLACEHOLDER-A", "key").fd(0))
        Dim status As Single
        SetLikeTheEntryPoints(95, 0, 0, 0, 1)
        Try
            calculate_xsg_mon()
            status = 0
        Catch ex As Exception
            status = -Fix(ex.Message)
        End Try
        Assert.True(status < 0)
        Assert.True(status > -999)
        SetLikeTheEntryPoints(47.38, 8.54, 556, 1, 1)
        calculate_xsg_mon()
        Assert.InRange(ghi(12) * 8.76, 1000, 1400)    ' kWh/m2 a year in Zurich
    End Sub

    Private Shared Function ShortMonth(inclin As Short) As mnd_class1.f14_7s
        Return mnd_module2.get_meteo_short_month(47.38, 8.54, 556, 1, 1, TestSetup.DataPath, "", inclin, 0, -999, "", 0,
                                                 1, 1, 0, 0, 1, 0, 1, Code, 0)
    End Function

    ' Row 6 is the plane's irradiance: Gh itself on a horizontal plane, more than Gh on a plane
    ' tilted 30 degrees to the south.
    <Fact>
    Public Sub Short_month_plane_irradiance_of_a_horizontal_and_a_tilted_plane()
        Dim flat = ShortMonth(0)
        For m = 0 To 12
            Assert.Equal(flat.fd(1, m), flat.fd(6, m))
        Next
        Dim tilted = ShortMonth(30)
        Assert.True(tilted.fd(6, 12) > tilted.fd(1, 12) + 10)
    End Sub

    ' The yearly enthalpy and precipitable water are the means of their months, also on a second
    ' call in the process, where they must not add to what the first call left.
    <Fact>
    Public Sub Yearly_humidity_values_are_the_means_of_their_months()
        ShortMonth(0)
        ShortMonth(0)
        TestSetup.Near(enthmon.Take(12).Average(), enthmon(12), 0.01)
        TestSetup.Near(precwmon.Take(12).Average(), precwmon(12), 0.01)
        Assert.InRange(enthmon(12), 15, 40)
    End Sub

    ' gen_variante 10 with no anomaly block for the site (a name that is not a number, as the
    ' entry points give) keeps the normals; it dropped the rain to the 0.1 floor (1144 -> 117).
    <Fact>
    Public Sub Anomaly_variant_without_anomalies_for_the_site_keeps_the_normal_rain()
        SetLikeTheEntryPoints(47.38, 8.54, 556, 1, 1)
        calculate_x()
        Dim normal As Single = rri(12)
        SetLikeTheEntryPoints(47.38, 8.54, 556, 1, 1)
        gen_variante = 10
        calculate_x()
        Assert.InRange(rri(12), normal - 1, normal + 1)
    End Sub

    <Fact>
    Public Sub A_site_1500_km_west_of_its_only_station_finds_it_at_the_2000_km_step()
        SetLikeTheEntryPoints(42, -106, 200, -7, 1)
        SdInterPolGeo()
        Assert.Equal(1S, NStatSDFlag)
        Assert.InRange(sdi(0), 1, 400)
        RDInterPolGeo()
        Assert.Equal(1S, NStatRDFlag)
        DDInterPolGeo()
        Assert.InRange(ddi(0), 0, 360)
    End Sub

    <Fact>
    Public Sub Each_reference_year_station_reads_its_own_record()
        Dim records As New HashSet(Of Short)
        For index As Short = 101 To 122
            SIndex = index : DRYNummer() : records.Add(DRYNr)
        Next
        SIndex = 0
        Assert.Equal(22, records.Count)
    End Sub

    <Fact>
    Public Sub Zonal_mean_temperature_at_the_pole_above_50_m_reads_the_last_band()
        datadir = TestSetup.DataPath
        latitude = 90 : altitude = 100
        For i = 0 To 12 : tti(i) = -999 : Next
        InterPolation.ZonalMean_TT()
        For i = 0 To 11
            Assert.InRange(tti(i), -60.0F, 10.0F)
        Next
        Assert.InRange(tti(12), -60.0F, 0.0F)
    End Sub

    ' A satellite month is checked against its clear-sky value: one just under the 20 % floor is
    ' raised to the floor, as one just over 110 % is lowered to it, and one far under is rejected.
    <Fact>
    Public Sub Satellite_month_just_under_the_clear_sky_floor_is_raised_to_it()
        SetLikeTheEntryPoints(47.38, 8.54, 556, 1, 1)
        gcsi(5) = 1000
        Dim sat = GhInt_Sat(5)
        Assert.InRange(sat, 200, 1000)
        gcsi(5) = sat / 0.18F
        TestSetup.Near(0.2 * gcsi(5), GhInt_Sat(5), 0.01)
        gcsi(5) = sat / 0.12F
        Assert.Equal(-999, GhInt_Sat(5))
    End Sub

    ' Runs the daily temperature distribution search for a site; False if it is still searching
    ' after a minute.
    Private Shared Function DistributionSearchEnds(lat As Single, lon As Single, tz As Single) As Boolean
        SetLikeTheEntryPoints(lat, lon, 0, tz, 1)
        Dim worker As New Threading.Thread(Sub() ttdistr_interpolate()) With {.IsBackground = True}
        worker.Start()
        Return worker.Join(60000)
    End Function

    <Fact>
    Public Sub Daily_temperature_distribution_finds_a_station_across_the_date_line()
        Assert.True(DistributionSearchEnds(-40, -170, -11))
    End Sub

    <Fact>
    Public Sub Daily_temperature_distribution_ends_with_no_station_within_5000_km()
        Assert.True(DistributionSearchEnds(-50, -120, -8))
    End Sub

End Class
