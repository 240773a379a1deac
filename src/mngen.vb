' Module-level single-precision tables, per day (0 to 365) and per day and hour (0 to 23), hold
' state shared across the module, alongside database helpers opened from the data directory.
' GetPlane_main turns a plane's tilt and azimuth in degrees into cosine-based weights.
Option Explicit On

Imports System.Math
Imports MN8.Shared.DataLayer
Imports System.IO
Imports System.Data.SQLite
Imports System.Runtime.InteropServices

Partial Module mngen
    Private Const ktp As Double = 1.041
    Dim Taup As Single
    Dim ktm(0 To 12) As Single
    Dim dirk As Single
    Dim dirkHori As Single
    Dim ktdmax(0 To 365) As Single
    Dim tdm(0 To 6, 0 To 11) As Single
    Dim dtti As Single
    ''' <summary>
    ''' First index is day, second is hour.
    ''' </summary>
    Dim ktx(0 To 365, 0 To 23) As Single
    Dim kty(0 To 365, 0 To 23) As Single
    Dim difk As Single
    Dim difkHori As Single
    Dim gkm(0 To 126, 0 To 12) As Single
    Dim gk As Single
    Dim gkHori As Single
    Dim rdt(0 To 332) As Single
    Dim rdtF(0 To 332) As Single
    Dim rdtFx(0 To 332) As Single
    Dim x1 As Single
    Dim CosTheta As Single

    Private ReadOnly factory = New ConnectionFactory(globaldefinitions.datadir)
    ''' <summary>
    ''' Shared field initializers run in declaration order, so factory must stay above this line and
    ''' cityDb above the city helper.
    ''' </summary>
    Private ReadOnly dbHelper As New DbHelper(factory.GetConnection, True)
    Private ReadOnly cityDb As Object = (Path.Combine(globaldefinitions.datadir, "meteonorm8_ttdistr_city.sqlite"))
    Private ReadOnly cityDbHelper As New DbHelper((CType(factory.GetGenericConnection(cityDb), SQLiteConnection)), True)
    Private Function GetPlane_main(BetaDeg As Object, GammaDeg As Object) As Single()

        'Program for the plane tilted with angle Beta and azimuth Gamma 
        'The arguments are in degrees where the south corresponds 0

        Dim BetaRad As Single = CType(DGTORD * BetaDeg, Single)
        Dim CosBeta As Single
        Dim GammaRad As Single
        ' Tilts above 89.9 degrees force the cosine to exactly zero, so both returned weights
        ' become exactly 0.5.
        If BetaDeg > 89.9 Then
            CosBeta = 0.0!
        Else
            CosBeta = CType(Math.Cos(CType(BetaRad, Double)), Single)
        End If
        Dim SinBeta As Single = CType(Math.Sin(CType(BetaRad, Double)), Single)
        GammaRad = CType(DGTORD * GammaDeg, Single)
        ' This local shadows the module-level CosTheta field, which stays unchanged.
        Dim CosTheta As Single = CType(0.5 * (1.0 + CosBeta), Single)
        ' The two weights always sum to 1; a 30 degree tilt gives 0.933 and 0.067.
        Dim CosTheta2 As Single = CType(0.5 * (1.0 - CosBeta), Single)
        ' Callers read index 0, 1 and 2 as the two weights and the sine, in that order.
        Return {CosTheta, CosTheta2, SinBeta}

    End Function
End Module
