' A client program: prints the sun's position at noon and the monthly climate for a site given
' on the command line.
' Usage: dotnet run --project example -- LAT LON ALT TZONE DATAPATH
' DATAPATH is a copy of data/ (the library writes files into it), ending with a separator.
Module Program
    Sub Main(args As String())
        Dim inv = Globalization.CultureInfo.InvariantCulture
        Dim lat As Single = Single.Parse(args(0), inv)
        Dim lon As Single = Single.Parse(args(1), inv)
        Dim alt As Single = Single.Parse(args(2), inv)
        Dim tz As Single = Single.Parse(args(3), inv)
        Dim datapath As String = args(4)

        Dim sp = mnd_module2.get_solar_position(lat, lon, alt, tz, -30, 2025, True)
        Console.WriteLine($"Sun at {lat}, {lon} (UTC{tz:+0;-0}), 12:00-13:00 local standard time, 2025:")
        Dim dofy As Integer = 0
        For m = 1 To 12
            Dim i As Integer = (dofy + 20) * 24 + 12
            Console.WriteLine($"  {m:00}-21  altitude {sp.fd(1, i) * 180 / Math.PI,6:0.0} deg  azimuth {sp.fd(0, i) * 180 / Math.PI,7:0.0} deg")
            dofy += DateTime.DaysInMonth(2025, m)
        Next

        ' Horizontal plane, no horizon, present climate, seed 1, hourly resolution.
        Dim mon = mnd_module2.get_meteo_short_month(lat, lon, alt, tz, 1, datapath, "", 0, 0, -999, "", 0,
                                                    1, 1, 0, 0, 1, 0, 1, "YOUR-ACCESS-CODE", 0)
        Console.WriteLine($"Monthly means (status {mon.fd(0, 0)}):")
        Console.WriteLine("  month   Gh W/m2   Dh W/m2   Ta C   RH %")
        For m = 0 To 12
            Console.WriteLine($"  {If(m < 12, (m + 1).ToString("00"), "year")}   {mon.fd(1, m),7:0.0}   {mon.fd(2, m),7:0.0}   {mon.fd(3, m),5:0.0}   {mon.fd(4, m),4:0}")
        Next
    End Sub
End Module
