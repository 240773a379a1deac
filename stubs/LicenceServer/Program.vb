' Stands in for the web service that checks licence keys (Turbidity.active_key) and answers
' altitude requests (Turbidity.get_xml_online_altitude), at globaldefinitions.serviceurl.
' This stand-in refuses every request: it answers each one with HTTP 403.
' Usage: LicenceServer [port]   (listens on 127.0.0.1, port 8403 by default)
Imports System.Net

Module Program
    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, Integer.Parse(args(0)), 8403)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("Refusing every request on http://127.0.0.1:" & port & "/")
        Do
            Dim context = listener.GetContext()
            context.Response.StatusCode = 403
            context.Response.StatusDescription = "Forbidden"
            context.Response.Close()
        Loop
    End Sub
End Module
