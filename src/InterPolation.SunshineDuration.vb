' Estimates twelve monthly sunshine-duration values and their annual sum for the module's current
' site from stations in the mn80xt_sd table. It selects stations inside a latitude/longitude box
' that widens step by step, with a search radius from 200 up to 3000 km, until enough usable
' stations lie within the radius. It then ranks them by a distance penalised for latitude and
' altitude difference. Results go into sdi(0..11) for the months and sdi(12) for the sum.
' NStatSDFlag records how many stations were used, 99 for a station at the site, or 0 when nothing
' could be derived, and per-station monthly offsets may be added from sdkorr.txt.
Imports MN8.[Shared].DataLayer

Partial Public Module InterPolation

    ''' <summary>
    ''' Needs latitude, longitude, latrad, lonrad, altitude and datadir set before the call, and
    ''' publishes results only through sdi and NStatSDFlag. Control moves by GoTo: label0 to label4
    ''' are the successively wider search windows, label9 scores stations, label15 handles a station
    ''' at the site and label17 marks no data.
    ''' </summary>
    Friend Sub SdInterPolGeo()
        Dim commandText As String
        Dim db As DataTable
        Dim dr() As DataRow
        Dim sort As String
        Dim i, j, n As Short
        Dim maxdist As Single
        Dim lat, lon, cos_phi1, cos_phi2, cos_lambda1, cos_lambda2 As Single
        Dim sin_phi1, sin_phi2, sin_lambda1, sin_lambda2 As Single
        Dim dsum, dref As Single
        Dim latw As Single
        Dim mapback As Short
        Dim acount As Short
        Dim allr(120) As Short
        ' wmons, dists, lats, alts and lons hold candidates in the order found. wmosort, distsort
        ' and altlist hold the at most six stations used for weighting, and slot 0 is the one
        ' treated as closest.
        Dim wmons(120) As String
        Dim statcount As Short
        Dim dists(120) As Single
        Dim lats(120) As Single
        Dim alts(120) As Short
        Dim lons(120) As Single
        Dim latlist(6) As Single
        Dim altlist(120) As Short
        Dim lonlist(6) As Single
        Dim distsort(6) As Single
        Dim wmosort(120) As String
        Dim filenr As Short
        Dim korrwmo As Double
        Dim value(12) As Single
        Dim found As Boolean

        Dim weight As Single
        Dim dw As Single
        Dim mindist As Single
        Dim wsum As Single
        Dim sd(5) As Single
        Dim sd11 As Single
        Dim ii As Short
        Dim stringval As String
        Dim row As DataRow()
        Dim stringr As String
        Dim adist As Single
        Dim latmin, latmax As Short
        Dim lonmin, lonmax As Short
        Dim dellon As Short
        Try
            'build a datatable 
            commandText = "SELECT * FROM mn80xt_sd"
            ' The station table is loaded once, and every later window and monthly lookup filters
            ' this in-memory copy with DataTable.Select.
            db = dbHelper.GetDataTable(commandText, "data")

            commandText = "SELECT * FROM mn80xt_stations"

            ' sdi(12) starts at zero because the monthly loops add each month into it.
            sdi(12) = 0
            ' The first window is ±2° of latitude, with a longitude half-width of 2/cos(latitude)
            ' degrees so the box keeps a similar ground width. At latitude 50°, 2/0.643 ≈ 3.11,
            ' which CShort rounds to 3.
            maxdist = 200
            latmin = CShort(latitude - 2)
            latmax = CShort(latitude + 2)
            ' Near the poles the cosine approaches zero, so the division is skipped and the
            ' half-width is capped at 179°.
            If Math.Cos(latrad) > 0.01 Then
                dellon = CShort(2 / Math.Cos(latrad))
                If dellon > 179 Then dellon = 179
            Else
                dellon = 179
            End If
            lonmin = CShort(longitude - dellon)
            lonmax = CShort(longitude + dellon)
            ' Past ±180° a bound wraps to the other side, and the test below then joins
            ' the two longitude ranges with OR.
            If lonmax > 180 Then lonmax = CShort(lonmax - 360)
            If lonmin < -180 Then lonmin = CShort(lonmin + 360)
            ' For example, longitude 179 with dellon 3 gives lonmin 176 and lonmax 182, which
            ' wraps to -178. The filter then becomes "lon > 176 or lon < -178".
            If lonmin > lonmax Then
                stringval =
                    "lat > " & latmin & " and lat < " & latmax & " and (lon > " & lonmin & " or lon < " & lonmax & ")"
            Else
                stringval =
                    "lat > " & latmin & " and lat < " & latmax & " and lon > " & lonmin & " and lon < " & lonmax
            End If
            stringr = stringval
            sort = "wmonr DESC"
            row = db.Select(stringr, sort, DataViewRowState.CurrentRows)
            ' With at most one row, the 3° window is skipped and the search resumes at 5°. More
            ' than ten rows go straight to scoring with the 200 km radius, and otherwise execution
            ' falls into the next window.
            If row.Length <= 1 Then GoTo label1
            If row.Length > 10 Then GoTo label9

label0:
            ' Each following window repeats the same box construction (3°/300, 5°/500, 10°/1000,
            ' 20°/2000, 30°/3000 km) and jumps to scoring once it yields more than ten rows.
            maxdist = 300
            latmin = CShort(latitude - 3)
            latmax = CShort(latitude + 3)
            If Math.Cos(latrad) > 0.01 Then
                dellon = CShort(3 / Math.Cos(latrad))
                If dellon > 179 Then dellon = 179
            Else
                dellon = 179
            End If
            lonmin = CShort(longitude - dellon)
            lonmax = CShort(longitude + dellon)
            If lonmax > 180 Then lonmax = CShort(lonmax - 360)
            If lonmin < -180 Then lonmin = CShort(lonmin + 360)
            If lonmin > lonmax Then
                stringval =
                    "lat > " & latmin & " and lat < " & latmax & " and (lon > " & lonmin & " or lon < " & lonmax & ")"
            Else
                stringval =
                    "lat > " & latmin & " and lat < " & latmax & " and lon > " & lonmin & " and lon < " & lonmax
            End If
            stringr = stringval
            sort = "wmonr DESC"
            row = db.Select(stringr, sort, DataViewRowState.CurrentRows)
            If row.Length > 10 Then GoTo label9

label1:
            maxdist = 500
            latmin = CShort(latitude - 5)
            latmax = CShort(latitude + 5)
            If Math.Cos(latrad) > 0.01 Then
                dellon = CShort(5 / Math.Cos(latrad))
                If dellon > 179 Then dellon = 179
            Else
                dellon = 179
            End If
            lonmin = CShort(longitude - dellon)
            lonmax = CShort(longitude + dellon)
            If lonmax > 180 Then lonmax = CShort(lonmax - 360)
            If lonmin < -180 Then lonmin = CShort(lonmin + 360)
            If lonmin > lonmax Then
                stringval =
                    "lat > " & latmin & " and lat < " & latmax & " and (lon > " & lonmin & " or lon < " & lonmax &
                    ")"
            Else
                stringval =
                    "lat > " & latmin & " and lat < " & latmax & " and lon > " & lonmin & " and lon < " &
                    lonmax
            End If
            stringr = stringval
            sort = "wmonr DESC"
            row = db.Select(stringr, sort, DataViewRowState.CurrentRows)
            If row.Length > 10 Then GoTo label9

label2:
            maxdist = 1000
            latmin = CShort(latitude - 10)
            latmax = CShort(latitude + 10)
            If Math.Cos(latrad) > 0.01 Then
                dellon = CShort(10 / Math.Cos(latrad))
                If dellon > 179 Then dellon = 179
            Else
                dellon = 179
            End If
            lonmin = CShort(longitude - dellon)
            lonmax = CShort(longitude + dellon)
            If lonmax > 180 Then lonmax = CShort(lonmax - 360)
            If lonmin < -180 Then lonmin = CShort(lonmin + 360)
            If lonmin > lonmax Then
                stringval =
                    "lat > " & latmin & " and lat < " & latmax & " and (lon > " & lonmin & " or lon < " &
                    lonmax & ")"
            Else
                stringval =
                    "lat > " & latmin & " and lat < " & latmax & " and lon > " & lonmin & " and lon < " &
                    lonmax
            End If
            stringr = stringval
            sort = "wmonr DESC"
            row = db.Select(stringr, sort, DataViewRowState.CurrentRows)
            If row.Length > 10 Then GoTo label9

label3:
            maxdist = 2000
            latmin = CShort(latitude - 20)
            latmax = CShort(latitude + 20)
            If Math.Cos(latrad) > 0.01 Then
                dellon = CShort(20 / Math.Cos(latrad))
                If dellon > 179 Then dellon = 179
            Else
                dellon = 179
            End If
            lonmin = CShort(longitude - dellon)
            lonmax = CShort(longitude + dellon)
            If lonmax > 180 Then lonmax = CShort(lonmax - 360)
            If lonmin < -180 Then lonmin = CShort(lonmin + 360)
            If lonmin > lonmax Then
                stringval =
                    "lat > " & latmin & " and lat < " & latmax & " and (lon > " & lonmin & " or lon < " &
                    lonmax & ")"
            Else
                stringval =
                    "lat > " & latmin & " and lat < " & latmax & " and lon > " & lonmin & " and lon < " &
                    lonmax
            End If
            stringr = stringval
            sort = "wmonr DESC"
            row = db.Select(stringr, sort, DataViewRowState.CurrentRows)
            If row.Length > 10 Then GoTo label9

label4:
            maxdist = 3000
            latmin = CShort(latitude - 30)
            latmax = CShort(latitude + 30)
            If Math.Cos(latrad) > 0.01 Then
                dellon = CShort(30 / Math.Cos(latrad))
                If dellon > 179 Then dellon = 179
            Else
                dellon = 179
            End If
            lonmin = CShort(longitude - dellon)
            lonmax = CShort(longitude + dellon)
            If lonmax > 180 Then lonmax = CShort(lonmax - 360)
            If lonmin < -180 Then lonmin = CShort(lonmin + 360)
            If lonmin > lonmax Then
                stringval =
                    "lat > " & latmin & " and lat < " & latmax & " and (lon > " & lonmin & " or lon < " & lonmax & ")"
            Else
                stringval =
                    "lat > " & latmin & " and lat < " & latmax & " and lon > " & lonmin & " and lon < " & lonmax
            End If
            stringr = stringval
            sort = "wmonr DESC"
            row = db.Select(stringr, sort, DataViewRowState.CurrentRows)

' The last window always falls through to here. maxdist still holds the current window's radius,
' which the retry logic after the loop uses to choose the next window.
label9:
            statcount = 0
            If row.Length > 0 Then
                For i = 0 To row.Length - 1
                    ' Rows whose fifth column is null get adist = maxdist, so they fail every
                    ' distance test below.
                    If Not (IsDBNull(row(i).Item(4))) Then
                        lat = CSng((DGTORD) * CSng(row(i).Item("lat")))
                        lon = CSng((DGTORD) * CSng(row(i).Item("lon")))

                        sin_lambda2 = Math.Sin(lon)
                        cos_lambda2 = Math.Cos(lon)

                        sin_lambda1 = Math.Sin(lonrad)
                        cos_lambda1 = Math.Cos(lonrad)

                        sin_phi2 = Math.Sin(lat)
                        cos_phi2 = Math.Cos(lat)
                        sin_phi1 = Math.Sin(latrad)
                        cos_phi1 = Math.Cos(latrad)
                        ' Site and station become unit vectors (cosφ·sinλ, cosφ·cosλ, sinφ). dsum
                        ' is the chord between them, and 2·asin(chord/2) turns it into the central
                        ' angle in radians.
                        dsum = Math.Sqrt((cos_phi2 * sin_lambda2 - cos_phi1 * sin_lambda1) ^ 2 +
                                (cos_phi2 * cos_lambda2 - cos_phi1 * cos_lambda1) ^ 2 +
                                (sin_phi2 - sin_phi1) ^ 2)
                        dref = 2 * Math.Asin((dsum / 2))
                        If dref < 0 Then dref = -dref
                        If dref > Math.PI / 2 Then dref = dref - Math.PI / 2
                        ' latw stretches the distance by 0.3 per degree of latitude difference,
                        ' scaled by one plus the mean sine of both latitudes. For example, two
                        ' stations 2° apart near the equator give about 1.6.
                        latw = 1 + 0.3 * Math.Abs(latrad - lat) * RDTODG * (1 + (sin_phi2 + sin_phi1) / 2)

                        ' The angle times 6378 gives surface kilometres, and the altitude
                        ' difference counts 0.4 per unit. For example, with 30 km apart, altitudes
                        ' differing by 100 and latw 1, the result is sqrt(30² + 40²) = 50.
                        adist = latw * Math.Sqrt((dref * 6378) ^ 2 + (0.4 * (row(i).Item("alt") - altitude)) ^ 2)

                        ' sd11 here is only a validity check on the sd3 column. Out of range it
                        ' keeps the previous row's value, but the distance tests below then fail
                        ' anyway.
                        If adist < maxdist Then sd11 = row(i).Item("sd3")
                    Else
                        adist = maxdist
                    End If

                    ' A station within 1 km counts as the site itself. It alone fills slot 0, and
                    ' label15 copies its monthly values without weighting.
                    If adist <= 1 And sd11 > -990 Then
                        wmosort(0) = row(i).Item("wmonr")
                        distsort(0) = adist
                        latlist(0) = row(i).Item("lat")
                        altlist(0) = row(i).Item("alt")
                        lonlist(0) = row(i).Item("lon")
                        statcount = 1
                        GoTo label15
                    ElseIf adist < maxdist And sd11 > -990 Then
                        ' Past 121 entries the candidate arrays grow by one element per station,
                        ' and ReDim Preserve keeps existing entries.
                        If statcount > UBound(wmons) Then ReDim Preserve wmons(statcount), dists(statcount), lats(statcount), alts(statcount), lons(statcount), altlist(statcount)
                        statcount = CShort(statcount + 1)


                        wmons(statcount - 1) = row(i).Item("wmonr")
                        dists(statcount - 1) = adist
                        lats(statcount - 1) = row(i).Item("lat")
                        alts(statcount - 1) = row(i).Item("alt")
                        lons(statcount - 1) = row(i).Item("lon")

                    End If
                Next i
            End If

            ' With no station in range the search widens. From 200 or 300 km it goes to 500, and
            ' from 3000 it gives up at label17.
            If statcount = 0 Then
                Select Case maxdist
                    Case 200 To 300
                        GoTo label1
                    Case 500
                        GoTo label2
                    Case 1000
                        GoTo label3
                    Case 2000
                        GoTo label4
                    Case 3000
                        GoTo label17
                End Select
            End If
            ' Fewer than three stations only trigger a retry from the two smallest windows. From
            ' 500 km on, one or two stations are accepted.
            If statcount < 3 Then
                Select Case maxdist
                    Case 200
                        GoTo label0
                    Case 300
                        GoTo label1
                End Select
            End If

            ' Distances are sorted together with their wmonr keys, and altitudes are re-matched by
            ' looking each key up in wmons, where the first match wins. Only the six nearest
            ' stations are kept. With one to five stations the found order is kept, so slot 0 is
            ' then the first accepted station rather than the nearest.
            If statcount > 5 Then
                Dim list As Single()
                Dim wmolist As String()

                ReDim list(statcount - 1)
                ReDim wmolist(statcount - 1)

                Array.Copy(dists, list, statcount)
                Array.Copy(wmons, wmolist, statcount)
                Array.Sort(Of Single, String)(list, wmolist)
                For i = 0 To statcount - 1
                    Dim index As Short = CShort(Array.IndexOf(wmons, wmolist(i)))
                    altlist(i) = alts(index)
                Next
                If statcount > 6 Then
                    statcount = 6
                End If
                Array.Copy(list, distsort, statcount)
                Array.Copy(wmolist, wmosort, statcount)
            ElseIf statcount > 0 Then
                Array.Copy(dists, distsort, statcount)
                Array.Copy(wmons, wmosort, statcount)

                Array.Copy(alts, altlist, statcount)
            End If

            Try
                'read sdkorr file
                filenr = CShort(FreeFile())
                found = False
                ' Each sdkorr.txt record is a station number followed by twelve monthly offsets.
                ' Reading stops at the first record equal to wmosort(j); j is still 0 here, so the
                ' match is against wmosort(0).
                FileOpen(filenr, datadir & "sdkorr.txt", OpenMode.Input)
                i = 0
                Do Until EOF(filenr)

                    i = CShort(i + 1)

                    Input(filenr, korrwmo)
                    ii = 0
                    Do
                        Input(filenr, value(ii))
                        ii = CShort(ii + 1)
                    Loop Until ii > 11
                    If korrwmo = wmosort(j) Then
                        found = True
                        GoTo label5
                    End If
                Loop
label5:
                FileClose(filenr)
            Catch ex As Exception
                FileClose(filenr)
                ' A read failure closes the file and rethrows, and the outer Catch then sets every
                ' result to -999.
                Throw New Exception(ex.Message)
            End Try

            ii = 0
            Do
                n = 0
                weight = 0
                For j = 0 To statcount - 1
                    sd(j) = -999
                    stringr = "wmonr = " + wmosort(j)
                    sort = "wmonr DESC"
                    dr = db.Select(stringr, sort, DataViewRowState.CurrentRows)
                    If dr.Length > 0 Then
                        sd(j) = dr(0).Item("sd" + (ii + 1).ToString)
                        ' The offsets of the one matched station are added to every station's
                        ' value for the month.
                        If found Then sd(j) = sd(j) + value(ii)
                    Else
                        sd(j) = -999
                    End If

                    ' Each weight is (1 - dw)² / dw², with dw the distance as a fraction of the
                    ' radius. At a 500 km radius, 100 km (dw 0.2) weighs 0.64/0.04 = 16, while 250
                    ' km weighs 1. dw = 0 is skipped to avoid division by zero, and values of -100
                    ' or below count as missing.
                    dw = distsort(j) / maxdist

                    If sd(j) > -100 And dw > 0 Then

                        weight = CSng(weight + ((1 - dw) ^ 2) / (dw ^ 2))
                    End If
                Next j

                mindist = 10000
                For i = 0 To statcount - 1
                    If distsort(i) > 0 And distsort(i) < mindist Then mindist = distsort(i)
                Next i
                wsum = 0
                mapback = 0
                For i = 0 To statcount - 1
                    dw = distsort(i) / maxdist
                    ' wsum uses the same weights as weight, so wsum/weight is a weighted mean.
                    ' Each value is first shifted by 0.001 per unit the station's altitude exceeds
                    ' the site's.
                    If sd(i) > -100 And dw > 0 Then wsum = CSng(wsum + (sd(i) + (altlist(i) - altitude) * 0.001) * (((1 - dw) ^ 2) / (dw ^ 2)))
                Next i

                ' A station nearer than 1 km with a value above -80 overrides the mean, and with
                ' no usable station the month becomes -999.
                If distsort(0) < 1 And sd(0) > -80 Then
                    sd11 = sd(0)

                ElseIf weight > 0 Then
                    sd11 = wsum / weight

                Else
                    sd11 = -999
                End If
                ' Math.Round keeps one decimal, but CShort then yields a whole number, e.g. 7.36
                ' becomes 7.4 and then 7.
                sdi(ii) = CShort(Math.Round(sd11, 1))
                acount = statcount
                ' The annual sum accumulates here, e.g. 100 + 120 = 220. Once any month is below
                ' -990 the sum becomes -999 and stays so.
                If sdi(ii) < -990 Or sdi(12) < -990 Then sdi(12) = -999 Else sdi(12) = sdi(12) + sdi(ii)
                ii = CShort(ii + 1)
            Loop Until ii > 11
            ' The flag holds the number of stations that fed the weighting, from 1 to 6.
            NStatSDFlag = statcount
            Exit Sub

' On this single-station path j is still 0, so the correction lookup matches the station in slot
' 0, and flag 99 marks the path.
label15:
            'read sdkorr file
            Try
                filenr = CShort(FreeFile())
                found = False
                FileOpen(filenr, datadir & "sdkorr.txt", OpenMode.Input)
                i = 0
                Do Until EOF(filenr)

                    i = CShort(i + 1)

                    Input(filenr, korrwmo)
                    ii = 0
                    Do
                        Input(filenr, value(ii))
                        ii = CShort(ii + 1)
                    Loop Until ii > 11
                    If korrwmo = wmosort(j) Then
                        found = True
                        GoTo label6
                    End If
                Loop
label6:
                FileClose(filenr)
            Catch ex As Exception
                FileClose(filenr)
                NStatSDFlag = 0
                Throw New Exception(ex.Message)
            End Try

            ii = 0
            Do
                stringr = "wmonr = " + wmosort(0)
                sort = "wmonr DESC"
                dr = db.Select(stringr, sort, DataViewRowState.CurrentRows)
                If dr.Length > 0 Then
                    sd11 = dr(0).Item("sd" + (ii + 1).ToString)
                    If found Then sd11 += value(ii)
                Else
                    sd11 = -999
                End If
                sdi(ii) = CShort(Math.Round(sd11, 1))
                If sdi(ii) < -990 Or sdi(12) < -990 Then sdi(12) = -999 Else sdi(12) = sdi(12) + sdi(ii)
                ii = CShort(ii + 1)
            Loop Until ii > 11
            NStatSDFlag = 99
        Catch ex As Exception
            ' On any exception all thirteen entries become -999 and the flag 0.
            For ii = 0 To 12
                sdi(ii) = -999
                sdi(12) = -999
            Next
            NStatSDFlag = 0
        End Try
        Exit Sub
' This is reached only when even the 3000 km window finds no usable station, and it leaves the
' same results as the failure case.
label17: 'no SD found
        For ii = 0 To 12
            sdi(ii) = -999
        Next
        NStatSDFlag = 0
    End Sub
End Module
