' Estimates monthly global horizontal irradiance at the site in globaldefinitions from a satellite
' grid with 1/16-degree spacing. GhInt_Sat reads a 3x3 block of samples around the site for month
' mo. When the block is nearly flat it returns the centre sample. Otherwise it blends the centre
' with three neighbours using inverse-distance weights. The result is then checked against the
' month's clear-sky value in gcsi, with -999 marking no usable value.
Imports System.Math

Partial Public Module InterPolation

    ''' <summary>
    ''' mo indexes monname2 and gcsi as well as the satellite data. Any failure inside the Try
    ''' reaches the caller as an Exception with message 108.
    ''' </summary>
    Public Function GhInt_Sat(ByVal mo As Object) As Single

        Dim ghi As Single
        Dim j As Short, k As Short, m As Short, n As Short
        Dim disttot As Single
        Dim GhEst(3), DistEst(3) As Single
        Dim latcell, latsouth, loncell, latnorth, loneast, lonwest, distmis As Single
        ' Radius of the weight kernel in degrees. A sample at distance d gets weight (1 -
        ' (d/stdis)^2)/(d/stdis)^2, which is positive only while d < stdis.
        Dim stdis As Single = 0.4716
        ' Stays -1 unless a distance is exactly zero, in which case it holds that sample's index.
        Dim lifound As Short = -1
        Dim grdst As Single = 0.0625 ' grid step degree
        Dim issi As String
        Dim dmn, dmx As Double
        ' This is created before the Try, so a failure here propagates unchanged rather than as
        ' 108. Every path through the Try disposes it in Finally.
        Dim satData As MN8.Shared.Helper.ISateliteData = MN8.Shared.Helper.SateliteDataFactory.NewSateliteData(globaldefinitions.datadir, globaldefinitions.CacheSateliteData)
        Try
            ghi = 0.0
            ' Outside ±62 degrees latitude the grid is not read and the result is -999.
            If Math.Abs(globaldefinitions.latitude) < 62.0 Then
                ' Int floors, so latitude 49.98 gives Int(255.8)+1 = 256 and latitude 50.02 gives
                ' Int(255.2)+1 = 256. Both map to the node at 50.0 that the corner rebuild below
                ' recovers.
                k = Int((65.96875 - globaldefinitions.latitude) * 16) + 1
                j = Int((179.96875 + globaldefinitions.longitude) * 16)
                issi = globaldefinitions.monname2(mo)

                Dim GeoData = satData.GetGeoDataForMonth(mo)
                ' The first index runs west, centre, east along longitude. The second runs south,
                ' centre, north along latitude, one grdst per step.
                Dim ghij(3, 3) As Double
                Dim ghicenter As Object = GeoData.GetData(New RdmTools.Lib.Types.LatLon(globaldefinitions.latitude, globaldefinitions.longitude))
                ghij(2, 1) = GeoData.GetData(New RdmTools.Lib.Types.LatLon(globaldefinitions.latitude, globaldefinitions.longitude + grdst))
                ghij(2, 2) = GeoData.GetData(New RdmTools.Lib.Types.LatLon(globaldefinitions.latitude + grdst, globaldefinitions.longitude + grdst))
                ghij(2, 0) = GeoData.GetData(New RdmTools.Lib.Types.LatLon(globaldefinitions.latitude - grdst, globaldefinitions.longitude + grdst))
                ghij(0, 1) = GeoData.GetData(New RdmTools.Lib.Types.LatLon(globaldefinitions.latitude, globaldefinitions.longitude - grdst))
                ghij(0, 2) = GeoData.GetData(New RdmTools.Lib.Types.LatLon(globaldefinitions.latitude + grdst, globaldefinitions.longitude - grdst))
                ghij(0, 0) = GeoData.GetData(New RdmTools.Lib.Types.LatLon(globaldefinitions.latitude - grdst, globaldefinitions.longitude - grdst))
                ghij(1, 2) = GeoData.GetData(New RdmTools.Lib.Types.LatLon(globaldefinitions.latitude + grdst, globaldefinitions.longitude))
                ghij(1, 0) = GeoData.GetData(New RdmTools.Lib.Types.LatLon(globaldefinitions.latitude - grdst, globaldefinitions.longitude))
                ghij(1, 1) = ghicenter

                dmn = 1000
                dmx = 0
                ' Finds the spread of the nine samples. A spread under 1 counts as flat, and the
                ' centre value is taken directly.
                For m = 0 To 2
                    For n = 0 To 2

                        If ghij(m, n) < dmn Then dmn = ghij(m, n)
                        If ghij(m, n) > dmx Then dmx = ghij(m, n)
                    Next
                Next
                If (dmx - dmn) < 1 Then
                    ghi = ghij(1, 1)
                Else
                    ' These rebuild the cell corner from k and j: the example gives latcell =
                    ' 50.0 and loncell = 10.0. The other four lie one grid step away, in the
                    ' direction each name says.
                    latcell = 65.96875 - k / 16 + 0.5 / 16
                    loncell = j / 16 - 179.96875 + 0.5 / 16
                    latsouth = 65.96875 - (k + 1) / 16 + 0.5 / 16
                    latnorth = 65.96875 - (k - 1) / 16 + 0.5 / 16
                    lonwest = (j - 1) / 16 - 179.96875 + 0.5 / 16
                    loneast = (j + 1) / 16 - 179.96875 + 0.5 / 16
                    DistEst(0) = Sqrt(((globaldefinitions.latitude - latcell) ^ 2 + (globaldefinitions.longitude - loncell) ^ 2))
                    DistEst(1) = Sqrt(((globaldefinitions.latitude - latcell) ^ 2 + (globaldefinitions.longitude - loneast) ^ 2))
                    DistEst(2) = Sqrt(((globaldefinitions.latitude - latnorth) ^ 2 + (globaldefinitions.longitude - loncell) ^ 2))
                    DistEst(3) = Sqrt(((globaldefinitions.latitude - latsouth) ^ 2 + (globaldefinitions.longitude - loncell) ^ 2))
                    distmis = Sqrt(((globaldefinitions.latitude - latcell) ^ 2 + (globaldefinitions.longitude - lonwest) ^ 2))
                    ' The site's position relative to the node (loncell, latcell) picks the
                    ' branch, first east or west, then north or south. Each branch fills four
                    ' distances and four samples, and the first sample is always the centre
                    ' ghij(1, 1).
                    If globaldefinitions.longitude >= loncell And globaldefinitions.longitude < loneast Then
                        If globaldefinitions.latitude >= latcell And globaldefinitions.latitude < latnorth Then
                            DistEst(0) = Sqrt(((globaldefinitions.latitude - latcell) ^ 2 + (globaldefinitions.longitude - loncell) ^ 2))
                            DistEst(1) = Sqrt(((globaldefinitions.latitude - latcell) ^ 2 + (globaldefinitions.longitude - loneast) ^ 2))
                            DistEst(2) = Sqrt(((globaldefinitions.latitude - latnorth) ^ 2 + (globaldefinitions.longitude - loneast) ^ 2))
                            DistEst(3) = Sqrt(((globaldefinitions.latitude - latnorth) ^ 2 + (globaldefinitions.longitude - loncell) ^ 2))
                            GhEst(0) = ghij(1, 1)
                            GhEst(1) = ghij(2, 1)
                            GhEst(2) = ghij(2, 0)
                            GhEst(3) = ghij(1, 0)
                        Else
                            DistEst(0) = Sqrt(((globaldefinitions.latitude - latcell) ^ 2 + (globaldefinitions.longitude - loncell) ^ 2))
                            DistEst(1) = Sqrt(((globaldefinitions.latitude - latcell) ^ 2 + (globaldefinitions.longitude - loneast) ^ 2))
                            DistEst(2) = Sqrt(((globaldefinitions.latitude - latsouth) ^ 2 + (globaldefinitions.longitude - loneast) ^ 2))
                            DistEst(3) = Sqrt(((globaldefinitions.latitude - latsouth) ^ 2 + (globaldefinitions.longitude - loncell) ^ 2))
                            GhEst(0) = ghij(1, 1)
                            GhEst(1) = ghij(2, 1)
                            GhEst(2) = ghij(2, 2)
                            GhEst(3) = ghij(1, 2)
                        End If
                    Else
                        If globaldefinitions.latitude >= latcell And globaldefinitions.latitude < latnorth Then
                            DistEst(0) = Sqrt(((globaldefinitions.latitude - latcell) ^ 2 + (globaldefinitions.longitude - loncell) ^ 2))
                            DistEst(1) = Sqrt(((globaldefinitions.latitude - latcell) ^ 2 + (globaldefinitions.longitude - lonwest) ^ 2))
                            DistEst(2) = Sqrt(((globaldefinitions.latitude - latnorth) ^ 2 + (globaldefinitions.longitude - lonwest) ^ 2))
                            DistEst(3) = Sqrt(((globaldefinitions.latitude - latnorth) ^ 2 + (globaldefinitions.longitude - loncell) ^ 2))
                            GhEst(0) = ghij(1, 1)
                            GhEst(1) = ghij(0, 1)
                            GhEst(2) = ghij(0, 0)
                            GhEst(3) = ghij(1, 0)
                        Else
                            DistEst(0) = Sqrt(((globaldefinitions.latitude - latcell) ^ 2 + (globaldefinitions.longitude - loncell) ^ 2))
                            DistEst(1) = Sqrt(((globaldefinitions.latitude - latcell) ^ 2 + (globaldefinitions.longitude - lonwest) ^ 2))
                            DistEst(2) = Sqrt(((globaldefinitions.latitude - latsouth) ^ 2 + (globaldefinitions.longitude - lonwest) ^ 2))
                            DistEst(3) = Sqrt(((globaldefinitions.latitude - latsouth) ^ 2 + (globaldefinitions.longitude - loncell) ^ 2))
                            GhEst(0) = ghij(1, 1)
                            GhEst(1) = ghij(0, 1)
                            GhEst(2) = ghij(0, 2)
                            GhEst(3) = ghij(1, 2)
                        End If
                    End If
                    ' Sums the weights. With stdis = 0.4716, a distance of 0.04716 has ratio 0.1
                    ' and weight 0.99/0.01 = 99. A distance of 0.09432 has ratio 0.2 and weight
                    ' 0.96/0.04 = 24, so nearer samples dominate strongly.
                    For m = 0 To 3
                        If DistEst(m) > 0.0 Then
                            DistTot = DistTot + (1.0 - (DistEst(m) / stdis) ^ 2) / (DistEst(m) / stdis) ^ 2
                        Else
                            ' A zero distance would divide by zero, so the loop stops here and the
                            ' matching sample is used instead.
                            DistTot = 0.0
                            lifound = m
                            Exit For
                        End If
                    Next
                    ' Takes the normalised weighted mean: each GhEst(n) times its weight, summed,
                    ' then divided by DistTot.
                    If DistTot > 0.0 And lifound = -1 Then
                        For n = 0 To 3
                            ghi = ghi + GhEst(n) * (1.0 - (DistEst(n) / stdis) ^ 2) / (DistEst(n) / stdis) ^ 2
                        Next
                        ghi = ghi / DistTot
                    Else
                        ' An exact hit lands here and returns that sample without weighting.
                        ghi = GhEst(lifound)
                    End If
                End If
            Else
                ghi = -999.0
            End If
            ' Results far from the clear-sky level are rejected, and near misses are clamped. With
            ' gcsi = 200, 225 becomes 220, 35 becomes 40, and 250 or 25 becomes -999.
            If ghi > -999 Then
                ' An exact zero also enters this test and, with a positive gcsi, falls through to
                ' -999.
                If ghi = 0.0 Or ghi < 0.2 * globaldefinitions.gcsi(mo) Or ghi > 1.1 * globaldefinitions.gcsi(mo) Then

                    If ghi > 1.1 * globaldefinitions.gcsi(mo) And ghi < 1.15 * globaldefinitions.gcsi(mo) Then
                        ghi = 1.1 * globaldefinitions.gcsi(mo)
                    ElseIf ghi > 0.15 * globaldefinitions.gcsi(mo) And ghi < 0.2 * globaldefinitions.gcsi(mo) Then
                        ghi = 0.2 * globaldefinitions.gcsi(mo)
                    Else
                        ghi = -999.0
                    End If
                End If
            End If
        Catch ex As Exception
            ' The original exception is discarded, so callers see only the code 108.
            Throw New Exception("108")
        Finally
            satData.Dispose()
        End Try
        Return ghi
    End Function

End Module
