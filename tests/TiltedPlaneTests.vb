Public Class TiltedPlaneTests

    Private Const TiltCode As String = "5EE16664-14FC-4791-973F-D66D209714FB"

    Private Shared Function Tiltmove(code As String) As mnd_class1.f8784_2s
        Dim tl(12) As Single
        Return mnd_module2.get_meteo_tiltmove("0", "Zurich", 47.38, 8.54, 556, 1, 1, TestSetup.NoImport(), TestSetup.DataPath, "",
                                              1, False, 30, 0, 0.2, 0, 0, False, tl, "", 0, 1, 1, -1, -1, 1, 0,
                                              0, 0, 0, 0, 0, 0, 0, 0, 1, "", 0, 0, code)
    End Function

    ' The job as a client sees it: a year of tracking planes at Zürich. Format 5 runs TiltMove
    ' only when its flag is set, which the entry point sets (else both rows come back 0 with
    ' status 0).
    <Fact>
    Public Sub Tiltmove_returns_a_year_of_one_and_two_axis_tracking()
        Dim r = Tiltmove("YOUR-ACCESS-CODE")
        Assert.Equal(0.0F, r.fd(1, 0))
        Dim gn1, gn2 As Double
        For j = 0 To 8759
            gn1 += r.fd(0, j) : gn2 += r.fd(1, j)
        Next
        ' Yearly kWh/m²: the horizontal year of the stand-in data is about 1190 kWh/m².
        Assert.InRange(gn1 / 1000, 1250, 2200)
        Assert.InRange(gn2 / 1000, gn1 / 1000, 2600)
        ' Midnight in January is dark.
        Assert.Equal(0.0F, r.fd(0, 0))
    End Sub

    ' A wrong access code answers 13 in each entry point's status cell and leaves the prefill.
    ' lorverel_month prefills all 35 rows.
    <Fact>
    Public Sub Wrong_access_code_answers_13_and_leaves_the_prefill()
        Dim t = Tiltmove("wrong")
        Assert.Equal(13.0F, t.fd(1, 0))
        Assert.Equal(-999.0F, t.fd(0, 100))
        Dim r = mnd_module1.get_meteo_ralrorix(47.38, 8.54, 556, 1, 1, TestSetup.DataPath, "", 0, 30, 1, "wrong")
        Assert.Equal(13.0F, r.fd(0, 8760))
        Dim lv = mnd_module1.get_meteo_lorverel_month(47.38, 8.54, 556, 1, 1, TestSetup.DataPath, 1, 0, 30, "wrong", "any-key")
        Assert.Equal(13.0F, lv.fd(0, 13))
        For row = 1 To 34
            Assert.Equal(-999.0F, lv.fd(row, 0))
            Assert.Equal(-999.0F, lv.fd(row, 13))
        Next
    End Sub

    Private Shared Function YearMean(r As mnd_class1.f8761_4s) As Double
        Dim s As Double
        For j = 0 To 8759
            s += r.fd(0, j)
        Next
        Return s / 8760
    End Function

    ' Azimuth 0 is south. At a mid-latitude site a south plane tilted near the latitude gets more
    ' than the horizontal, a north plane less, and the horizontal plane is Gh itself.
    <Fact>
    Public Sub South_plane_gets_more_and_north_plane_less_than_the_horizontal()
        ' A leap-year day table left by an earlier call (yearx 0 of tiltmove) must not carry over:
        ' ralrorix fills 2005, and its loop stops at column 8760, so the status row holds no
        ' temperature.
        sy = ProjectMath.math.FillSYTable(0, 2024)
        Dim flat = mnd_module1.get_meteo_ralrorix(47.38, 8.54, 556, 1, 1, TestSetup.DataPath, "", 0, 0, 1, TiltCode)
        Assert.Equal(0.0F, flat.fd(0, 8760))
        Dim gh As Double = YearMean(flat)
        Assert.InRange(gh, flat.fd(1, 8760) * 0.99, flat.fd(1, 8760) * 1.01)
        Dim south = YearMean(mnd_module1.get_meteo_ralrorix(47.38, 8.54, 556, 1, 1, TestSetup.DataPath, "", 0, 42, 1, TiltCode))
        Dim north = YearMean(mnd_module1.get_meteo_ralrorix(47.38, 8.54, 556, 1, 1, TestSetup.DataPath, "", 180, 42, 1, TiltCode))
        Assert.InRange(south / gh, 1.08, 1.35)
        Assert.InRange(north / gh, 0.4, 0.8)
    End Sub

    ' Behind the licence check of galnelio_gkyear: its settings and its chain (xsg) for Sydney.
    ' South of the equator the north-facing plane (azimuth 180) gains and the south-facing loses.
    <Fact>
    Public Sub Yearly_tilted_chain_favours_the_equator_facing_plane_in_the_south()
        Dim gk = Function(inc As Single, azi As Single) As Single
                     SIndex = 0 : timesys = 0 : SHHIF = False : Fix_Albedo = -999 : Formattyp = 1
                     TL_varied = True : Tilt_model = 0 : diffuse_model = 0 : tempvariante = 0
                     yearx = 2005 : IZRMProv = -30 : gen_variante = 1 : horiname = ""
                     Period_Adaption = 1 : Period_AdaptionR = 1
                     FlAziDeg = azi : FlNeigDeg = inc : SetPlane(FlNeigDeg, FlAziDeg)
                     datadir = TestSetup.DataPath : outputdir = datadir
                     If userdir = "" Then userdir = TestSetup.DataPath
                     latitude = -33.87 : longitude = 151.21 : altitude = 40 : IZzoneProv = 10
                     lokalProv = 1 : RandomSeed = 1 : STyp = 5 : SIndexProv = 0 : STypProv = 5
                     Monatsname_dll() : DayNrofMonth_dll()
                     TLxx_scs(datadir, 12, latitude, longitude, altitude)
                     scenX = 0
                     set_location_params_dll()
                     calculate_xsg()
                     Return gkmonth(12)
                 End Function
        Dim north = gk(30, 180)
        Dim gh = ghi(12)
        Dim south = gk(30, 0)
        Assert.InRange(gh, 150, 250)
        Assert.InRange(north / gh, 1.05, 1.3)
        Assert.InRange(south / gh, 0.5, 0.9)
    End Sub

    ' Hay model at sunrise/sunset: global and diffuse positive but the sun at the horizon
    ' (sinhs 0) while the plane faces it. The circumsolar term divided by sinhs and gave NaN.
    <Fact>
    Public Sub Hay_tilted_value_is_finite_with_the_sun_at_the_horizon()
        Try
            Sonne.SetPlane(30, 0)
            dofy = 100 : hi = 6 : sinhs = 0 : cosHs = 1 : Azs = 0
            mngen.tilthay(20, 20, 0, False, 0.2)
            Assert.False(Single.IsNaN(Gkh(100, 6)) OrElse Single.IsInfinity(Gkh(100, 6)))
        Finally
            Sonne.SetPlane(FlNeigDeg, FlAziDeg)
        End Try
    End Sub

    ' The horizon variant of Perez without a horizon (SHF off) stores the plain tilted values, not
    ' horizon terms that were never set.
    <Fact>
    Public Sub Perez_horizon_variant_without_a_horizon_stores_the_plain_tilted_values()
        Dim neig As Single = FlNeigDeg, azi As Single = FlAziDeg
        Try
            Sonne.SetDay(172) : Sonne.SetPlane(30, 0)
            dofy = 172 : hi = 12 : sinhs = 0.9 : cosHs = Math.Sqrt(0.19) : Azs = 0 : Zs = Math.Acos(0.9) : am = 1.1
            Bm(172, 12) = 600
            mngen.TiltPerezHorizonMode(800, 260, 600, False, 0.2)
            Assert.InRange(Gknh(172, 12), 700.0F, 1000.0F)
            Assert.Equal(Gknh(172, 12), Gkh(172, 12))
            Assert.Equal(Dknh(172, 12), Dkh(172, 12))
        Finally
            Sonne.SetPlane(neig, azi)
        End Try
    End Sub

    ' tiltskart with the sun on the horizon: the circumsolar term must not divide by sinhs = 0,
    ' which makes the tilted global infinite.
    <Fact>
    Public Sub Skartveit_tilt_is_finite_with_the_sun_on_the_horizon()
        Dim neig As Single = FlNeigDeg, azi As Single = FlAziDeg
        Try
            Sonne.SetDay(80) : Sonne.SetPlane(30, 0)
            dofy = 80 : hi = 6 : sinhs = 0 : cosHs = 1 : Azs = 0
            mngen.tiltskart(100, 50, 0, False, 0.2)
            Assert.InRange(Gkh(80, 6), 0.0F, 100.0F)
        Finally
            Sonne.SetPlane(neig, azi)
        End Try
    End Sub

End Class
