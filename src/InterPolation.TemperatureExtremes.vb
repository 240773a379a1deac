' Derives values for an interpolation by reading and writing module-level fields rather than
' passing arguments. CheckH0 steps the shared hour counter hi back by one, rolling dofy over a day
' boundary. check_timedifference scans the day-by-hour grids Gh and Gcs to set import_time_diff.
' tt_smm_interpolate picks up to six stations near the site from the tt_smm_v730 table and fills
' rdyT with their distance-weighted values, then records the nearest station in nearestdist_tt and
' nearestwmo_tt. check_timedifference uses hi and dofy as its own loop counters, so any values a
' caller left in them are lost.
Imports MN8.Shared
Imports MN8.Shared.DataLayer

Partial Public Module InterPolation

    ''' <summary>
    ''' Moves hi back one hour. At hour 0 it wraps to 23 and moves dofy back one day, but only while
    ''' dofy is above 0. After that, for m from 1 to 11 and dofy below 31, it adds tnr(m + 1, sy(m +
    ''' 1)) to dofy.
    ''' </summary>
    Public Sub CheckH0(ByVal m As Short)
        If hi = 0 Then
            hi = 23
            If dofy > 0 Then dofy -= 1S
        Else
            hi -= 1S
        End If
        ' All three tests are always evaluated because And does not short-circuit, so m + 1 is
        ' only used as an index when m lies between 1 and 11.
        If m > 0 And m < 12 And dofy < 31 Then dofy = tnr(m + 1, sy(m + 1)) + dofy
    End Sub

    ''' <summary>
    ''' For each hour, finds the largest Gh and Gcs values over a set of days. On each side of hour
    ''' 11 it estimates the hour at which each series passes through 200, and then takes the
    ''' difference between the two series. This runs once for each of two day sets, giving
    ''' import_time_diff_winter and import_time_diff_summer.
    ''' </summary>
    Private Sub check_timedifference()
        ' Each array has 25 slots, but only indices 0 to 23 are filled or read.
        Dim gmax_max(24) As Single
        Dim lat_max(24) As Single
        Dim im_max(24) As Long
        Dim im_lat_max(24) As Long

        hi = 0
        Do
            gmax_max(hi) = 0
            lat_max(hi) = 0
            im_max(hi) = 0
            im_lat_max(hi) = 0
            hi += 1S
        Loop Until hi = 24S
        Dim x1 As Single
        Dim y1 As Single
        Dim xs1 As Short
        Dim ys1 As Short
        Dim xt2 As Short
        Dim yt2 As Short
        Dim dx1 As Single
        Dim dx2 As Single
        Dim yx1 As Single
        Dim yx2 As Single

        dofy = 0
        ' The first day set is days 0 to ts1 - 7 together with days ts2 + 7 to 364. This block
        ' counts only strictly positive values, while the next one also accepts zero.
        Do While dofy <= ts1 - 7S
            hi = 0
            Do
                If Gh(dofy, hi) > 0 Then
                    If Gh(dofy, hi) > gmax_max(hi) Then
                        gmax_max(hi) = Gh(dofy, hi)
                    End If
                    im_max(hi) += 1
                End If
                If Gcs(dofy, hi) > 0 Then
                    If Gcs(dofy, hi) > lat_max(hi) Then
                        lat_max(hi) = Gcs(dofy, hi)
                    End If
                    im_lat_max(hi) += 1
                End If
                hi += 1S
            Loop Until hi = 24S
            dofy += 1S
        Loop
        dofy = CShort(ts2 + 7)
        Do While dofy <= 364
            hi = 0
            Do
                If Gh(dofy, hi) >= 0 Then
                    If Gh(dofy, hi) > gmax_max(hi) Then
                        gmax_max(hi) = Gh(dofy, hi)
                    End If
                    im_max(hi) += 1
                End If
                If Gcs(dofy, hi) >= 0 Then
                    If Gcs(dofy, hi) > lat_max(hi) Then
                        lat_max(hi) = Gcs(dofy, hi)
                    End If
                    im_lat_max(hi) += 1
                End If
                hi += 1S
            Loop Until hi = 24S
            dofy += 1S
        Loop

        Dim xs As Single
        Dim yt As Single

        xs1 = 0 : ys1 = 0 : xt2 = 0 : yt2 = 0 : x1 = 0 : xs = 0
        ' Scans hours 11 to 21 upward. ys1 and x1 end as the last hour whose Gh maximum is above
        ' 220, and xs1 and xs as the first hour at or below 180. yt2, y1, xt2 and yt do the same
        ' for Gcs.
        hi = 11
        Do
            If gmax_max(hi) > 220 Then
                x1 = gmax_max(hi)
                ys1 = hi
            End If
            If gmax_max(hi) <= 180 And xs1 = 0 Then
                xs = gmax_max(hi)
                xs1 = hi
            End If
            If lat_max(hi) > 220 Then
                y1 = lat_max(hi)
                yt2 = hi
            End If
            If lat_max(hi) <= 180 And xt2 = 0 Then
                yt = lat_max(hi)
                xt2 = hi
            End If
            hi += 1S
        Loop Until hi = 22S
        ' Draws a straight line through the two points found and reads off the hour at value 200.
        ' For example, ys1 = 14, x1 = 260, xs1 = 17 and xs = 170 give dx1 = 3 / -90. The hour is
        ' then 14 + 60/30 = 16. The Gcs hour is then subtracted from it. If no Gh maximum above
        ' 220 was found, the result is 0.
        If x1 > 0 Then
            dx1 = (xs1 - ys1) / (xs - x1)
            dx2 = (xt2 - yt2) / (yt - y1)
            yx1 = ys1 - dx1 * (x1 - 200) - (yt2 - dx2 * (y1 - 200))
        Else
            yx1 = 0
        End If

        xs1 = 0 : ys1 = 0 : xt2 = 0 : yt2 = 0 : x1 = 0 : xs = 0
        ' Same search, this time scanning downward from hour 11 to hour 2. Hour 1 is not visited,
        ' because the loop ends once hi reaches 1.
        hi = 11
        Do
            If gmax_max(hi) > 220 Then
                x1 = gmax_max(hi)
                ys1 = hi
            End If
            If gmax_max(hi) <= 180 And xs1 = 0 Then
                xs = gmax_max(hi)
                xs1 = hi
            End If
            If lat_max(hi) > 220 Then
                y1 = lat_max(hi)
                yt2 = hi
            End If
            If lat_max(hi) <= 180 And xt2 = 0 Then
                yt = lat_max(hi)
                xt2 = hi
            End If
            hi -= 1S
        Loop Until hi = 1S
        If x1 > 0 Then
            dx1 = (xs1 - ys1) / (xs - x1)
            dx2 = (xt2 - yt2) / (yt - y1)
            yx2 = ys1 - dx1 * (x1 - 200) - (yt2 - dx2 * (y1 - 200))
        Else
            yx2 = 0
        End If
        ' The offset for this day set is the mean of the upward and downward estimates.
        import_time_diff_winter = (yx1 + yx2) / 2

        hi = 0
        Do
            gmax_max(hi) = 0
            lat_max(hi) = 0
            im_max(hi) = 0
            im_lat_max(hi) = 0
            hi += 1S
        Loop Until hi = 24S
        ' The second day set runs from ts2 - 175 to ts1 + 175, which is the first window shifted
        ' by 182 days.
        dofy = CShort(ts2 - 182 + 7)
        Do While dofy <= ts1 + 182 - 7
            hi = 0
            Do
                If Gh(dofy, hi) > 0 Then
                    If Gh(dofy, hi) > gmax_max(hi) Then
                        gmax_max(hi) = Gh(dofy, hi)
                    End If
                    im_max(hi) += 1
                End If
                If Gcs(dofy, hi) > 0 Then
                    If Gcs(dofy, hi) > lat_max(hi) Then
                        lat_max(hi) = Gcs(dofy, hi)
                    End If
                    im_lat_max(hi) += 1
                End If
                hi += 1S
            Loop Until hi = 24S
            dofy += 1S
        Loop
        xs1 = 0 : ys1 = 0 : xt2 = 0 : yt2 = 0 : x1 = 0 : xs = 0
        hi = 11
        Do
            If gmax_max(hi) > 220 Then
                x1 = gmax_max(hi)
                ys1 = hi
            End If
            If gmax_max(hi) <= 180 And xs1 = 0 Then
                xs = gmax_max(hi)
                xs1 = hi
            End If
            If lat_max(hi) > 220 Then
                y1 = lat_max(hi)
                yt2 = hi
            End If
            If lat_max(hi) <= 180 And xt2 = 0 Then
                yt = lat_max(hi)
                xt2 = hi
            End If
            hi += 1S
        Loop Until hi = 22S
        If x1 > 0 Then
            dx1 = (xs1 - ys1) / (xs - x1)
            dx2 = (xt2 - yt2) / (yt - y1)
            yx1 = ys1 - dx1 * (x1 - 200) - (yt2 - dx2 * (y1 - 200))
        Else
            yx1 = 0
        End If
        xs1 = 0 : ys1 = 0 : xt2 = 0 : yt2 = 0 : x1 = 0 : xs = 0
        hi = 11
        Do
            If gmax_max(hi) > 220 Then
                x1 = gmax_max(hi)
                ys1 = hi
            End If
            If gmax_max(hi) <= 180 And xs1 = 0 Then
                xs = gmax_max(hi)
                xs1 = hi
            End If
            If lat_max(hi) > 220 Then
                y1 = lat_max(hi)
                yt2 = hi
            End If
            If lat_max(hi) <= 180 And xt2 = 0 Then
                yt = lat_max(hi)
                xt2 = hi
            End If
            hi -= 1S
        Loop Until hi = 1S
        If x1 > 0 Then
            dx1 = (xs1 - ys1) / (xs - x1)
            dx2 = (xt2 - yt2) / (yt - y1)
            yx2 = ys1 - dx1 * (x1 - 200) - (yt2 - dx2 * (y1 - 200))
        Else
            yx2 = 0
        End If
        import_time_diff_summer = (yx1 + yx2) / 2

        ' The two estimates are accepted only when they differ by less than 0.6, and their mean is
        ' kept. Otherwise import_time_diff is set to -999.
        If System.Math.Abs(import_time_diff_winter - import_time_diff_summer) < 0.6 Then
            import_time_diff = (import_time_diff_winter + import_time_diff_summer) / 2
        Else
            import_time_diff = -999
        End If
    End Sub

    ''' <summary>
    ''' Looks for stations in a latitude/longitude box around the site and measures each station's
    ''' distance. A station within 5 is copied straight into rdyT. Otherwise up to six of the
    ''' nearest stations are blended column by column. When nothing is found, the search widens in
    ''' three steps.
    ''' </summary>
    Public Sub tt_smm_interpolate()

        Dim sstr As String
        Dim sf As String
        Dim dt() As Data.DataRow
        Dim scriptsql As String
        Dim maxdist As Single
        Dim r As Single
        Dim i As Short
        Dim i2 As Short
        Dim j2 As Short
        Dim ttnetv(6, 55) As Single
        Dim ia1 As Short
        Dim i21 As Short
        Dim lonmin As Short
        Dim lonmax As Short
        Dim lat As Single
        Dim lon As Single
        Dim coslon As Single
        Dim sinlon As Single
        Dim coslat As Single
        Dim sinlat As Single
        Dim coslatstat As Single
        Dim sinlonstat As Single
        Dim coslonstat As Single
        Dim sinlatstat As Single
        Dim dsigm As Single
        Dim wmonr_tt(999) As String
        Dim dist_tt(999) As Single
        Dim wmonr_tt1(6) As String
        Dim dist_tt1(6) As Single
        Dim sum_pdw As Single
        Dim pdw As Single

        Try
            sstr = "SELECT * FROM tt_smm_v730"
            Dim l As Data.DataTable = dbHelper.GetDataTable(sstr, "stations")

            nearestdist_tt = 100000
            maxdist = 400
            ' i21 and ia1 start as the latitude band, ±10 degrees around the site.
            i21 = CShort(latitude - 10)
            ia1 = CShort(latitude + 10)
            ' The longitude half-width grows as cos(latitude) shrinks, and is capped at 179. At
            ' latitude 60, cos is 0.5, so r = 20.
            If Math.Cos(latrad) > 0.01 Then
                r = CSng(Math.Round(10 / Math.Cos(latrad), 0))
                If r > 179 Then r = 179
            Else
                r = 179
            End If

again:
            lonmin = CShort(longitude - r)
            lonmax = CShort(longitude + r)
            ' When the window crosses +180 or -180, it is wrapped, and the longitude test becomes an OR
            ' across the date line.
            If lonmax > 180 Then lonmax = CShort(lonmax - 360)
            If lonmin < -180 Then lonmin = CShort(lonmin + 360)
            If lonmin > lonmax Then
                sstr = "lat > " & i21 & " and lat < " & ia1 & " and (lon > " & lonmin & " or lon < " & lonmax & ")"
            Else
                sstr = "lat > " & i21 & " and lat < " & ia1 & " and lon > " & lonmin & " and lon < " & lonmax
            End If
            sf = sstr
            scriptsql = "wmonr DESC"
            ' DataTable.Select applies the box filter to the rows already loaded. No new database
            ' query is made.
            dt = l.Select(sf, scriptsql, DataViewRowState.CurrentRows)
            i = 0
            If dt.Length > 0 Then
                ia1 = -1S
                ' ia1 now serves as the row index, which overwrites the upper latitude bound. This
                ' is why every retry branch below recomputes i21 and ia1 before jumping to again.
                While Not ia1 = dt.Length - 1
                    ia1 = ia1 + 1S
                    ' A null in column 4 gives the row a distance of maxdist. That value fails
                    ' both the ≤ 5 test and the < maxdist test, so the row is dropped.
                    If Not IsDBNull(dt(ia1).Item(4)) Then
                        lat = CSng(dt(ia1).Item("lat")) * DGTORD
                        lon = CSng(dt(ia1).Item("lon")) * DGTORD
                        sinlonstat = Math.Sin(lon)
                        coslonstat = Math.Cos(lon)
                        sinlon = Math.Sin(lonrad)
                        coslon = Math.Cos(lonrad)
                        sinlatstat = Math.Sin(lat)
                        coslatstat = Math.Cos(lat)
                        sinlat = Math.Sin(latrad)
                        coslat = Math.Cos(latrad)
                        ' Computes the straight-line chord between the unit vectors of the station
                        ' and the site. 2·asin(chord/2) then turns the chord into the central
                        ' angle in radians.
                        dsigm = CSng(Math.Sqrt((coslatstat * sinlonstat - coslat * sinlon) ^ 2 + (coslatstat * coslonstat - coslat * coslon) ^ 2 + (sinlatstat - sinlat) ^ 2))
                        r = CSng(2 * Math.Asin(dsigm / 2))
                        If r < 0 Then r = -r
                        If r > (Math.PI / 2) Then r = CSng(r - Math.PI / 2)
                        ' Combines the angle, scaled by 6378, with one tenth of the altitude
                        ' difference, Pythagorean style.
                        dsigm = CSng(Math.Sqrt((6378 * r) ^ 2 + (0.1 * (dt(ia1).Item("alt") - altitude)) ^ 2))
                    Else
                        dsigm = maxdist
                    End If

                    ' A station within 5 is used on its own. rdyT columns 0 to 55 become that row,
                    ' i is set to 1, and the code jumps past the weighting. Because of this, every
                    ' distance that reaches the weighting is above 5, so r is never 0 there.
                    If dsigm <= 5 Then
                        wmonr_tt1(0) = CStr(dt(ia1).Item("wmonr"))
                        dist_tt1(0) = dsigm

                        rdyT(0) = CSng(dt(ia1).Item("wmonr"))
                        rdyT(1) = CSng(dt(ia1).Item("lon"))
                        rdyT(2) = CSng(dt(ia1).Item("lat"))
                        rdyT(3) = CSng(dt(ia1).Item("alt"))
                        For j2 = 4S To 55S
                            rdyT(j2) = CSng(dt(ia1).Item(j2))
                        Next
                        i = 1S
                        GoTo LL2
                    ElseIf dsigm < maxdist And i < 1000S Then
                        i = i + 1S
                        wmonr_tt(i - 1S) = CStr(dt(ia1).Item("wmonr"))
                        dist_tt(i - 1S) = dsigm
                    End If
                End While
            End If

            ' Array.Sort orders the distances ascending and reorders the station numbers with
            ' them. At most the six nearest are then kept.
            If i > 1 Then
                'sort
                Dim d1() As Single, a1() As String
                ReDim d1(i - 1S)
                ReDim a1(i - 1S)
                Array.Copy(dist_tt, d1, i)
                Array.Copy(wmonr_tt, a1, i)
                Array.Sort(d1, a1)
                If i > 6S Then i = 6S
                Array.Copy(d1, dist_tt1, i)
                Array.Copy(a1, wmonr_tt1, i)

            ElseIf i > 0 Then
                Array.Copy(dist_tt, dist_tt1, i)
                Array.Copy(wmonr_tt, wmonr_tt1, i)
            ElseIf maxdist < 1000 Then
                maxdist = 1000
                i21 = CShort(latitude - 10)
                ia1 = CShort(latitude + 10)
                If Math.Cos(latrad) > 0.01 Then
                    r = CSng(Math.Round(10 / Math.Cos(latrad), 0))
                    If r > 179 Then r = 179
                Else
                    r = 179
                End If
                GoTo again
            ElseIf maxdist < 2000 Then
                maxdist = 2000
                i21 = CShort(latitude - 20)
                ia1 = CShort(latitude + 20)
                If Math.Cos(latrad) > 0.01 Then
                    r = CSng(Math.Round(20 / Math.Cos(latrad), 0))
                    If r > 179 Then r = 179
                Else
                    r = 179
                End If
                GoTo again
            ElseIf maxdist < 4000 Then
                maxdist = 4000
                i21 = CShort(latitude - 40)
                ia1 = CShort(latitude + 40)
                If Math.Cos(latrad) > 0.01 Then
                    r = CSng(Math.Round(40 / Math.Cos(latrad), 0))
                    If r > 179 Then r = 179
                Else
                    r = 179
                End If
                GoTo again
            Else
                ' No station within 4000: the nearest distance stays 100000, so ReadStatistics
                ' takes the regional record.
                dist_tt1(0) = nearestdist_tt
            End If

            ' Reloads each chosen station's row by its wmonr value. Columns 0 to 55 go into
            ' ttnetv, with one row per station.
            For i2 = 0S To i - 1S
                sstr = "wmonr = " & wmonr_tt1(i2)
                sf = sstr
                scriptsql = "wmonr DESC"
                dt = l.Select(sf, scriptsql, DataViewRowState.CurrentRows)
                If dt.Length > 0 Then
                    ttnetv(i2, 0) = CSng(dt(0).Item("wmonr"))
                    ttnetv(i2, 1) = CSng(dt(0).Item("lon"))
                    ttnetv(i2, 2) = CSng(dt(0).Item("lat"))
                    ttnetv(i2, 3) = CSng(dt(0).Item("alt"))
                    For j2 = 4S To 55S
                        ttnetv(i2, j2) = CSng(dt(0).Item(j2))
                    Next
                End If
            Next
            Dim nodat As Boolean = False
            Dim summe As Single = 0

            For i2 = 0S To i - 1S
                r = dist_tt1(i2) / maxdist
                summe += (1 - r) ^ 2 / (r ^ 2)
            Next
            ' For each value column, weights each station by ((1 - r)/r)^2, where r =
            ' distance/maxdist, and divides the weights by their total. Values at or below -990
            ' are left out of both the weights and the total. For example, distances 100 and 200
            ' with maxdist 400 give weights 9 and 1, that is 0.9 and 0.1. Values 10 and 20 then
            ' blend to 11.
            For j2 = 4S To 55
                summe = 0
                For i2 = 0S To i - 1S
                    If ttnetv(i2, j2) > -990 Then
                        r = dist_tt1(i2) / maxdist
                        summe += ((1 - r) ^ 2 / r ^ 2)
                    End If
                Next
                sum_pdw = 0
                For i2 = 0S To i - 1S
                    If ttnetv(i2, j2) > -990 Then
                        r = dist_tt1(i2) / maxdist
                        pdw = CSng(((1 - r) ^ 2 / r ^ 2) / summe)
                        sum_pdw += ttnetv(i2, j2) * pdw
                    End If
                Next
                ' If every station is excluded for a column, no term is added, so rdyT for that
                ' column becomes 0. Columns 0 to 3 are not written on this path.
                rdyT(j2) = sum_pdw
            Next

        Catch ex As Exception
            ' A failed read counts as no station found, so ReadStatistics takes the regional
            ' record.
            dist_tt1(0) = 100000
        End Try
LL2:

        ' After sorting, element 0 is the nearest station. If no station was found, only the
        ' distance is set, and nearestwmo_tt takes whatever wmonr_tt1(0) holds.
        nearestdist_tt = dist_tt1(0)
        nearestwmo_tt = wmonr_tt1(0)


    End Sub
End Module
