' The project's own implementation of the shared geo helpers its callers name: the terrain
' horizon line that calc_horizonline writes and HoriChoose reads back.
Imports System.Globalization
Imports System.IO

Namespace Global.MN8.[Shared].Geo

    ''' <summary>
    ''' A site in degrees, latitude north and longitude east positive.
    ''' </summary>
    Public Class Coords
        Friend ReadOnly Property Latitude As Double
        Friend ReadOnly Property Longitude As Double

        Public Sub New(ByVal latitude As Double, ByVal longitude As Double)
            Me.Latitude = latitude
            Me.Longitude = longitude
        End Sub
    End Class

    ''' <summary>
    ''' Horizon elevation per azimuth, in degrees; azimuth 0 = south, -90 = east, 90 = west,
    ''' ascending from -180 to 180.
    ''' </summary>
    Public Class Horizon
        Private ReadOnly azimuths As Double()
        Private ReadOnly elevations As Double()

        Friend Sub New(ByVal azimuths As Double(), ByVal elevations As Double())
            Me.azimuths = azimuths
            Me.elevations = elevations
        End Sub

        ''' <summary>
        ''' Writes one "azimuth elevation" line per point (degrees, one decimal, '.' separator),
        ''' the horizon file format HoriChoose reads.
        ''' </summary>
        Public Sub SaveToFile(ByVal fileName As String, ByVal append As Boolean)
            Using w As New StreamWriter(fileName, append)
                ' VB's Input ends a field at CR, not at a bare LF.
                w.NewLine = ControlChars.CrLf
                For i As Integer = 0 To azimuths.Length - 1
                    w.WriteLine(azimuths(i).ToString("0.0", CultureInfo.InvariantCulture) & " " &
                                elevations(i).ToString("0.0", CultureInfo.InvariantCulture))
                Next
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' Computes the terrain horizon of a site from the project's altitude grids: the 2 km grid
    ''' (europe_2km_v2.rdm) where it covers the point, else the 1/8 degree world grid
    ''' (world_0125g.rdm).
    ''' </summary>
    Public Class HorizonCalculator
        Private Const EarthRadiusM As Double = 6371000.0
        Private Const AzimuthStep As Double = 5.0
        Private Const EuropeGrid As String = "europe_2km_v2.rdm"
        ' Cell heights (north-south) of the two grids in metres.
        Private Const EuropeCellM As Double = 111195.0 / 52
        Private Const WorldCellM As Double = 111195.0 / 8

        Private ReadOnly myDataDir As String
        Private ReadOnly hasEurope As Boolean

        ' dtm3datadir names a finer terrain model; the project has no reader for one, so it is
        ' not read.
        Public Sub New(ByVal datadir As String, ByVal dtm3datadir As String)
            myDataDir = If(datadir, "")
            hasEurope = File.Exists(myDataDir & EuropeGrid)
        End Sub

        ''' <summary>
        ''' Horizon seen from the site at the given altitude (m), scanning terrain out to
        ''' maxdistance degrees of arc (2 = about 222 km) along every 5 degrees of azimuth.
        ''' Earth curvature lowers distant terrain by d²/2R. Elevations below 0 count as 0.
        ''' </summary>
        Public Function CalculateHorizonLine(ByVal site As Coords, ByVal altitude As Double, ByVal maxdistance As Double) As Horizon
            Dim maxM As Double = maxdistance * System.Math.PI / 180 * EarthRadiusM
            ' Start one grid cell out: nearer samples would compare the site with its own cell.
            Dim firstM As Double = If(EuropeHeight(site.Latitude, site.Longitude) > -999, EuropeCellM, WorldCellM)
            Dim n As Integer = CInt(360 / AzimuthStep)
            Dim az(n), el(n) As Double
            For i As Integer = 0 To n
                az(i) = -180 + i * AzimuthStep
                ' Azimuth 0 = south, positive west, so the bearing from north is 180 + azimuth.
                Dim bearing As Double = (180 + az(i)) * System.Math.PI / 180
                Dim best As Double = 0
                Dim d As Double = firstM
                While d <= maxM
                    Dim lat2, lon2 As Double
                    Destination(site.Latitude, site.Longitude, bearing, d, lat2, lon2)
                    Dim drop As Double = d * d / (2 * EarthRadiusM)
                    Dim angle As Double = System.Math.Atan2(TerrainHeight(lat2, lon2) - altitude - drop, d) * 180 / System.Math.PI
                    If angle > best Then best = angle
                    ' Half-cell steps near the site, then 3 % of the distance.
                    d += System.Math.Max(firstM / 2, 0.03 * d)
                End While
                el(i) = best
            Next
            Return New Horizon(az, el)
        End Function

        ' Point at distance d (m) along the great circle with the given bearing (rad from north).
        Private Shared Sub Destination(ByVal lat As Double, ByVal lon As Double, ByVal bearing As Double, ByVal d As Double,
                                       ByRef lat2 As Double, ByRef lon2 As Double)
            Dim phi1 As Double = lat * System.Math.PI / 180
            Dim delta As Double = d / EarthRadiusM
            Dim phi2 As Double = System.Math.Asin(System.Math.Sin(phi1) * System.Math.Cos(delta) +
                                                  System.Math.Cos(phi1) * System.Math.Sin(delta) * System.Math.Cos(bearing))
            Dim dLon As Double = System.Math.Atan2(System.Math.Sin(bearing) * System.Math.Sin(delta) * System.Math.Cos(phi1),
                                                   System.Math.Cos(delta) - System.Math.Sin(phi1) * System.Math.Sin(phi2))
            lat2 = phi2 * 180 / System.Math.PI
            lon2 = lon + dLon * 180 / System.Math.PI
            If lon2 >= 180 Then lon2 -= 360
            If lon2 < -180 Then lon2 += 360
        End Sub

        Private Function EuropeHeight(ByVal lat As Double, ByVal lon As Double) As Single
            If Not hasEurope Then Return -999
            Return Altitude_europe_2km(CSng(lat), CSng(lon), myDataDir)
        End Function

        Private Function TerrainHeight(ByVal lat As Double, ByVal lon As Double) As Double
            Dim h As Single = EuropeHeight(lat, lon)
            If h > -999 Then Return h
            ' Sea cells count as sea level.
            Return System.Math.Max(AltitudeX_0125(CSng(lat), CSng(lon), myDataDir), 0)
        End Function
    End Class

End Namespace
