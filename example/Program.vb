' A client program: prints the sun's position at noon for a site given on the command line.
' Usage: dotnet run --project example -- LAT LON [ALT] [TZONE] [DATAPATH]
Module Program
    Sub Main(args As String())
        Dim inv = Globalization.CultureInfo.InvariantCulture
        Dim lat As Single = Single.Parse(args(0), inv)
        Dim lon As Single = Single.Parse(args(1), inv)
        Dim alt As Single = If(args.Length > 2, Single.Parse(args(2), inv), 0)
        Dim tz As Single = If(args.Length > 3, Single.Parse(args(3), inv), Math.Round(lon / 15))

        Dim sp = mnd_module2.get_solar_position(lat, lon, alt, tz, -30, 2025, True)
        Console.WriteLine($"Sun at {lat}, {lon} (UTC{tz:+0;-0}), 12:00-13:00 local standard time, 2025:")
        Dim dofy As Integer = 0
        For m = 1 To 12
            Dim i As Integer = (dofy + 20) * 24 + 12
            Console.WriteLine($"  {m:00}-21  altitude {sp.fd(1, i) * 180 / Math.PI,6:0.0} deg  azimuth {sp.fd(0, i) * 180 / Math.PI,7:0.0} deg")
            dofy += DateTime.DaysInMonth(2025, m)
        Next
    End Sub
End Module
