Public Class LicenceTests

    ' The stand-in refuses every key, so an entry point that checks the licence stops with 199
    ' after the data and access-code checks pass, whatever key it is given.
    <Fact>
    Public Sub Licensed_entry_point_answers_199_when_the_service_refuses_the_key()
        Dim r = mnd_module1.get_meteo_sellarel(47.38, 8.54, 556, 1, 1, TestSetup.DataPath, 1, 0, 0, 0,
                                               "<HOURLY_MONTHLY_ACCESS_CODE>", "any-key")
        Assert.Equal(199, r.fd(0, 8760))
    End Sub

End Class
