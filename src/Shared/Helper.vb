' The project's own implementation of the shared helpers its callers name: site altitude,
' moist-air enthalpy, future climate changes (IPCC folder) and the monthly satellite irradiance.
Imports System.Globalization
Imports System.IO

Namespace Global.MN8.[Shared].Helper

    ''' <summary>
    ''' Altitude of a site in metres, from the online lookup or the project's terrain grids
    ''' (europe_2km_v2.rdm, world_0125g.rdm in the data directory).
    ''' </summary>
    Public Class Altitude
        Implements IDisposable

        Private Const EuropeGrid As String = "europe_2km_v2.rdm"

        Private ReadOnly myDataDir As String

        ' The callers pass Nothing as the second argument.
        Public Sub New(ByVal dataDir As String, ByVal unused As Object)
            myDataDir = If(dataDir, "")
        End Sub

        ''' <summary>
        ''' Online value when asked for and available, else the 2 km grid inside Europe, else the
        ''' interpolated 1/8 degree world grid.
        ''' </summary>
        Public Function GetAltitude(ByVal lat As Double, ByVal lon As Double, ByVal checkOnline As Boolean) As Single
            If checkOnline Then
                ' The project's online lookup answers -999 when the service has no value.
                Dim online As Integer = CInt(mnd_70.Turbidity.get_xml_online_altitude(CSng(lat), CSng(lon)))
                If online > -999 Then Return online
            End If
            ' The Europe grid is optional: a missing random file would read as zeros.
            If File.Exists(myDataDir & EuropeGrid) Then
                Dim europe As Single = Altitude_europe_2km(CSng(lat), CSng(lon), myDataDir)
                If europe > -999 Then Return europe
            End If
            Try
                Return AltitudeX_0125_smooth(CSng(lat), CSng(lon), myDataDir)
            Catch ex As IndexOutOfRangeException
                ' The smoothing block has no neighbour beyond the first or last grid column.
                Return AltitudeX_0125(CSng(lat), CSng(lon), myDataDir)
            End Try
        End Function

        ''' <summary>
        ''' Mean height of the 16 world-grid cells (1/8 degree) in the 0.5 degree cell of the
        ''' turbidity grids; sea cells count as 0 m.
        ''' </summary>
        Public Function GetAltitudeMediumRes(ByVal lat As Double, ByVal lon As Double) As Single
            ' South-west corner of the 0.5 degree cell, aligned on -90 / -180 like tldata72.rdm.
            Dim lat0 As Double = System.Math.Min(Int((90 + lat) * 2) / 2.0 - 90, 89.5)
            Dim lon0 As Double = Int((180 + lon) * 2) / 2.0 - 180
            Dim sum As Double = 0
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    Dim h As Single = AltitudeX_0125(CSng(lat0 + (i + 0.5) / 8), CSng(lon0 + (j + 0.5) / 8), myDataDir)
                    sum += System.Math.Max(h, 0)
                Next
            Next
            Return CSng(sum / 16)
        End Function

        ''' <summary>
        ''' Height of the world-grid cell (1/8 degree) that holds the point.
        ''' </summary>
        Public Function GetAltitude8Km(ByVal lat As Double, ByVal lon As Double) As Single
            Return AltitudeX_0125(CSng(lat), CSng(lon), myDataDir)
        End Function

        ' Nothing is held open between calls.
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' Moist-air properties.
    ''' </summary>
    Public Class Thermodynamics

        ''' <summary>
        ''' Enthalpy of moist air in kJ per kg of dry air, from temperature ta (°C) and mixing
        ''' ratio mx (g/kg): cp_air * t + x * (latent heat at 0 °C + cp_vapour * t).
        ''' </summary>
        Public Function Enthalpy(ByVal ta As Double, ByVal mx As Double) As Double
            Dim x As Double = mx / 1000.0
            Return 1.006 * ta + x * (2501.0 + 1.86 * ta)
        End Function
    End Class

    ''' <summary>
    ''' Monthly climate changes of the emission scenarios, read from the text tables of the IPCC
    ''' folder: &lt;var&gt;_r45.txt and &lt;var&gt;_r85.txt (var tt, rr or gh). Each data line is
    ''' "latS latN lonW lonE year c1 .. c12" (degrees, year 2030, 2055 or 2080, twelve monthly
    ''' changes); '#' starts a comment. The first box that holds the site gives the values.
    ''' </summary>
    Public Class Rcp
        Private Shared ReadOnly Periods As Integer() = {2030, 2055, 2080}

        Private ReadOnly folder As String

        Public Sub New(ByVal folderPath As String)
            folder = folderPath
        End Sub

        ''' <summary>
        ''' Additive change per [period 0..2 (2030, 2055, 2080), month 0..11] at the site.
        ''' Scenarios 1 and 2 use the r45 table, all others r85, as the distribution tables do.
        ''' </summary>
        Public Function GetFutureData(ByVal var As String, ByVal scen As Types.FutureScenarios,
                                      ByVal lat As Double, ByVal lon As Double) As Single(,)
            Dim table As String = If(scen = Types.FutureScenarios.RCP26 Or scen = Types.FutureScenarios.RCP45, "r45", "r85")
            Dim fileName As String = Path.Combine(folder, var.ToLowerInvariant() & "_" & table & ".txt")
            Dim result(2, 11) As Single
            Dim found(2) As Boolean
            For Each line As String In File.ReadAllLines(fileName)
                Dim text As String = line
                If text.Contains("#"c) Then text = text.Substring(0, text.IndexOf("#"c))
                Dim f As String() = text.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                If f.Length = 0 Then Continue For
                Dim v(16) As Double
                For k As Integer = 0 To 16
                    v(k) = Double.Parse(f(k), CultureInfo.InvariantCulture)
                Next
                Dim p As Integer = Array.IndexOf(Periods, CInt(v(4)))
                If p < 0 OrElse found(p) Then Continue For
                If lat >= v(0) And lat <= v(1) And lon >= v(2) And lon <= v(3) Then
                    For m As Integer = 0 To 11
                        result(p, m) = CSng(v(5 + m))
                    Next
                    found(p) = True
                End If
            Next
            Return result
        End Function
    End Class

    ''' <summary>
    ''' Monthly mean global horizontal irradiance from satellite data.
    ''' </summary>
    Public Interface ISateliteData
        Inherits IDisposable
        Function GetGeoDataForMonth(ByVal month As Integer) As SateliteMonthGrid
    End Interface

    Public Class SateliteDataFactory
        ''' <summary>
        ''' Grids are read from datadir\satellite\gh_01.asc .. gh_12.asc. With cache the grids
        ''' read stay in memory for later instances.
        ''' </summary>
        Public Shared Function NewSateliteData(ByVal datadir As String, ByVal cache As Boolean) As ISateliteData
            Return New SateliteGridFiles(datadir, cache)
        End Function
    End Class

    ''' <summary>
    ''' The twelve monthly grid files of the data directory.
    ''' </summary>
    Friend Class SateliteGridFiles
        Implements ISateliteData

        ' Grids kept between instances, by file name.
        Private Shared ReadOnly sharedCache As New Dictionary(Of String, SateliteMonthGrid)

        Private ReadOnly folder As String
        Private ReadOnly useCache As Boolean
        Private ReadOnly ownGrids As New Dictionary(Of String, SateliteMonthGrid)

        Public Sub New(ByVal datadir As String, ByVal cache As Boolean)
            folder = Path.Combine(If(datadir, ""), "satellite")
            useCache = cache
        End Sub

        Public Function GetGeoDataForMonth(ByVal month As Integer) As SateliteMonthGrid Implements ISateliteData.GetGeoDataForMonth
            Dim fileName As String = Path.Combine(folder, "gh_" & (month + 1).ToString("00") & ".asc")
            Dim store As Dictionary(Of String, SateliteMonthGrid) = If(useCache, sharedCache, ownGrids)
            SyncLock store
                Dim grid As SateliteMonthGrid = Nothing
                If Not store.TryGetValue(fileName, grid) Then
                    grid = SateliteMonthGrid.Load(fileName)
                    store(fileName) = grid
                End If
                Return grid
            End SyncLock
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ownGrids.Clear()
        End Sub
    End Class

    ''' <summary>
    ''' One month of irradiance on a regular grid, read from an ESRI ASCII grid (header ncols,
    ''' nrows, xllcorner, yllcorner, cellsize, NODATA_value; rows from north to south).
    ''' </summary>
    Public Class SateliteMonthGrid
        Private ncols, nrows As Integer
        Private xll, yll, cellsize, nodata As Double
        Private values As Single(,)

        Friend Shared Function Load(ByVal fileName As String) As SateliteMonthGrid
            Dim g As New SateliteMonthGrid With {.nodata = -9999}
            Using r As New StreamReader(fileName)
                ' Header: "key value" lines up to the first line that starts with a number.
                Dim line As String = r.ReadLine()
                While line IsNot Nothing AndAlso line.Length > 0 AndAlso Char.IsLetter(line.TrimStart()(0))
                    Dim f As String() = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                    Dim v As Double = Double.Parse(f(1), CultureInfo.InvariantCulture)
                    Select Case f(0).ToLowerInvariant()
                        Case "ncols" : g.ncols = CInt(v)
                        Case "nrows" : g.nrows = CInt(v)
                        Case "xllcorner" : g.xll = v
                        Case "yllcorner" : g.yll = v
                        Case "cellsize" : g.cellsize = v
                        Case "nodata_value" : g.nodata = v
                    End Select
                    line = r.ReadLine()
                End While
                ReDim g.values(g.nrows - 1, g.ncols - 1)
                Dim row As Integer = 0
                While line IsNot Nothing And row < g.nrows
                    Dim f As String() = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                    If f.Length > 0 Then
                        For c As Integer = 0 To g.ncols - 1
                            g.values(row, c) = Single.Parse(f(c), CultureInfo.InvariantCulture)
                        Next
                        row += 1
                    End If
                    line = r.ReadLine()
                End While
            End Using
            Return g
        End Function

        ''' <summary>
        ''' Value in W/m² of the cell that holds the point; 0 outside the grid or where the grid
        ''' has no data.
        ''' </summary>
        Public Function GetData(ByVal p As RdmTools.Lib.Types.LatLon) As Double
            Dim c As Integer = CInt(System.Math.Floor((p.Lon - xll) / cellsize))
            Dim rowFromSouth As Integer = CInt(System.Math.Floor((p.Lat - yll) / cellsize))
            If c < 0 Or c >= ncols Or rowFromSouth < 0 Or rowFromSouth >= nrows Then Return 0
            Dim v As Single = values(nrows - 1 - rowFromSouth, c)
            If v = nodata Then Return 0
            Return v
        End Function
    End Class

End Namespace
