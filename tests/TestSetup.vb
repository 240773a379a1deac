Imports System.IO
Imports System.Net
Imports System.Net.Sockets

' The library keeps its state in modules and binds its database connections to the first
' datapath it is given, so the tests run one at a time on one scratch copy of data/.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module TestSetup

    ''' <summary>
    ''' A scratch copy of data/ (the entry points write files into datapath), ending with a
    ''' separator. Building it also starts the licence stand-in and points the service setting at
    ''' it, so no test asks the address the code names.
    ''' </summary>
    Friend ReadOnly DataPath As String = Prepare()

    ''' <summary>
    ''' An entry point's monthly import with nothing imported: every cell -999.
    ''' </summary>
    Friend Function NoImport() As mnd_class1.impdata
        Dim imp As New mnd_class1.impdata
        imp.Initialize()
        For i = 0 To 10
            For j = 0 To 11
                imp.fd(i, j) = -999
            Next
        Next
        Return imp
    End Function

    ''' <summary>
    ''' Mean of an hourly year array over the 8760 hours of a common year.
    ''' </summary>
    Friend Function HourlyMean(a As Single(,)) As Double
        Dim sum As Double = 0
        For d = 0 To 364
            For h = 0 To 23
                sum += a(d, h)
            Next
        Next
        Return sum / 8760
    End Function

    ''' <summary>
    ''' Column of the highest sun (row 1 of a solar-position result) among count columns from
    ''' first.
    ''' </summary>
    Friend Function HighestSun(sp As Single(,), first As Integer, count As Integer) As Integer
        Dim best As Integer = first
        For i = first To first + count - 1
            If sp(1, i) > sp(1, best) Then best = i
        Next
        Return best
    End Function

    Friend Sub Near(expected As Double, actual As Double, Optional tol As Double = 0.02)
        Assert.InRange(actual, expected - tol, expected + tol)
    End Sub

    Private Function Prepare() As String
        Dim repo As String = AppContext.BaseDirectory
        Do Until Directory.Exists(Path.Combine(repo, "data")) AndAlso File.Exists(Path.Combine(repo, "src", "mnd70.vbproj"))
            repo = Path.GetDirectoryName(repo.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Dim target As String = Path.Combine(Path.GetTempPath(), "mnd70-tests-" & Guid.NewGuid().ToString("N"))
        For Each f In Directory.GetFiles(Path.Combine(repo, "data"), "*", SearchOption.AllDirectories)
            Dim dest As String = Path.Combine(target, Path.GetRelativePath(Path.Combine(repo, "data"), f))
            Directory.CreateDirectory(Path.GetDirectoryName(dest))
            File.Copy(f, dest)
        Next
        StartLicenceStandIn()
        Return target & Path.DirectorySeparatorChar
    End Function

    Private Sub StartLicenceStandIn()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim server = Process.Start(New ProcessStartInfo("dotnet", $"""{Path.Combine(AppContext.BaseDirectory, "LicenceServer.dll")}"" {port}") With {.RedirectStandardOutput = True})
        server.StandardOutput.ReadLine()
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() server.Kill()
        globaldefinitions.serviceurl = $"http://127.0.0.1:{port}/api_v1"
    End Sub

End Module
