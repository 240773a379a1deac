Public Class SolarPositionTests

    ' Zürich (47.38 N, 8.54 E, UTC+1) on 21 June 2025: the sun culminates at 90 - 47.38 + 23.44
    ' = 66.06 degrees, in the south (azimuth 0), at 12:28 local standard time. IZRM -30 puts each
    ' hour's position at its centre, so hour 12 (12:00-13:00) is the highest.
    <Fact>
    Public Sub Noon_altitude_at_the_summer_solstice_matches_the_declination()
        Dim sp = mnd_module2.get_solar_position(47.38, 8.54, 556, 1, -30, 2025, True)
        Dim first As Integer = 171 * 24
        Dim best As Integer = TestSetup.HighestSun(sp.fd, first, 24)
        Assert.InRange(sp.fd(1, best) * 180 / Math.PI, 65.4, 66.3)
        Assert.Equal(12, best - first)
        Assert.InRange(sp.fd(0, best) * 180 / Math.PI, -5.0, 5.0)
        ' Midnight is below the horizon.
        Assert.True(sp.fd(1, first) < 0)
    End Sub

End Class
