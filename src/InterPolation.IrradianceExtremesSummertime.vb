' Builds one row of values for the current site by weighting nearby stations from a database
' table, and shifts hourly series by one hour inside a day window. gh_smm_interpolate reads the
' module's site position (latitude, longitude, latrad, lonrad, altitude). It writes rdyG,
' nearestdist_gh and nearestwmo_gh. set_summertime_begin_end sets the ts1 and ts2 day indices that
' correct_summertime reads, so it has to run first. correct_summertime then moves the chosen
' arrays one hour earlier within that window. Option Strict Off lets DataRow fields mix with
' numbers in arithmetic and assignment without casts.
Option Strict Off
Option Explicit On
Imports System.Math
Imports MN8.Shared.DataLayer
Partial Public Module InterPolation

    Sub gh_smm_interpolate()
        ' Fills the module's rdyG, which ReadStatistics reads. Slots 0-3 hold wmonr, lon, lat and
        ' alt. Slots 4-127 hold data columns 7-130 of the table row.
        Dim stat As String
        Dim select_string As String
        Dim sort_string As String
        Dim rows() As DataRow
        Dim where_expression As String
        Dim dt As DataTable
        Dim i As Short
        Dim j As Short
        Dim irow As Short
        ' Holds up to six station rows with the same slot layout as rdyG; row i matches nrx(i) and
        ' distx(i).
        Dim ghx(6, 127) As Single
        Dim lats2 As Short
        Dim lats1 As Short
        Dim lons2 As Short
        Dim lons1 As Short
        Dim m As Short
        Dim dith As Single
        Dim radiuss As Single
        Dim dlon As Single
        Dim lat As Single
        Dim lon As Single
        Dim sinelon As Single
        Dim cosinelon As Single
        Dim coslat As Single
        Dim sinelat As Single
        Dim sinelonq As Single
        Dim sinlatq As Single
        Dim cosinelonq As Single
        Dim coslatq As Single
        Dim hulpe As Single
        ' Buffer for every candidate within distk. m is capped at 1000, so indices stay within 0
        ' to 999.
        Dim dixx(999) As Single
        Dim nrghx(999) As String
        ' The chosen nearest stations, at most six. After sorting, index 0 is the nearest, and
        ' label 2 reports it.
        Dim distx(6) As Single
        Dim nrx(6) As String
        Dim distk As Single
        Try


            Dim weight As Single
            Dim ds2 As Single

            Dim rtotg As Single


            stat = "gh_sdmm_v723"

            select_string = "SELECT * FROM " & stat
            dt = dbHelper.GetDataTable(select_string, "data")
            ' distk is the first search radius. It is also the scale of the weights further down,
            ' so widening the search changes every weight.
            nearestdist_gh = 100000.0#
            distk = 400.0#
            ' The box reaches 5 degrees each way in latitude on the first pass. CShort rounds the
            ' bounds to whole degrees.
            lats2 = CShort(latitude - 5)
            lats1 = CShort(latitude + 5)

            ' The longitude half-width grows as 1/cos(latitude) so the box stays about as wide on
            ' the ground. For example, at latitude 52, cos is about 0.616 and 10/0.616 rounds to
            ' 16.
            If Cos(latrad) > 0.01 Then ' north or south pole
                dlon = Math.Round(10 / Cos(latrad), 0)
                If dlon > 179 Then dlon = 179
            Else
                dlon = 179
            End If
            Do While True 'until setting of distk
                lons2 = CShort(longitude - dlon)
                lons1 = CShort(longitude + dlon)

                ' Wraps the bounds across the dateline. For example, longitude 175 with dlon 16
                ' gives lons1 191, which becomes -169, and lons2 159. Since lons2 > lons1, the OR
                ' filter keeps lon > 159 or lon < -169.
                If lons1 > 180 Then lons1 = lons1 - 360
                If lons2 < -180 Then lons2 = lons2 + 360
                If lons2 > lons1 Then
                    select_string = "lat > " & lats2 & " and lat < " & lats1 & " and (lon > " & lons2 & " or lon < " & lons1 & ")"
                Else
                    select_string = "lat > " & lats2 & " and lat < " & lats1 & " and lon > " & lons2 & " and lon < " & lons1
                End If
                where_expression = select_string
                sort_string = "wmonr DESC"
                rows = dt.Select(where_expression, sort_string, DataViewRowState.CurrentRows)

                m = 0
                If rows.Length > 0 Then
                    irow = -1
                    Do While irow <> rows.Length - 1
                        irow = irow + 1
                        ' A row with a null in column 4 gets radiuss = distk. That value fails
                        ' both tests below, so the row is skipped.
                        If Not IsDBNull(rows(irow)(4)) Then
                            lat = DGTORD * CSng(rows(irow)("lat"))
                            lon = DGTORD * CSng(rows(irow)("lon"))
                            sinelon = Sin(lon)
                            cosinelon = Cos(lon)
                            sinelonq = Sin(lonrad)
                            cosinelonq = Cos(lonrad)
                            sinelat = Sin(lat)
                            coslat = Cos(lat)
                            sinlatq = Sin(latrad)
                            coslatq = Cos(latrad)
                            ' dith is the chord between the two points as unit vectors.
                            ' 2*asin(chord/2) turns it into the central angle in radians, and
                            ' multiplying by 6378 gives the arc length. That arc is then combined
                            ' by Pythagoras with 0.1 times the altitude difference.
                            dith = Sqrt((coslat * sinelon - coslatq * sinelonq) ^ 2 + (coslat * cosinelon - coslatq * cosinelonq) ^ 2 + (sinelat - sinlatq) ^ 2)
                            hulpe = 2.0# * Math.Asin(dith / 2)
                            If hulpe < 0 Then hulpe = -hulpe
                            If hulpe > PI / 2 Then hulpe = hulpe - PI / 2
                            radiuss = Sqrt((hulpe * 6378) ^ 2 + (0.1 * (rows(irow)("alt") - altitude)) ^ 2)
                        Else
                            radiuss = distk
                        End If
                        ' A station within 5 is copied straight into rdyG. GoTo 2 skips the
                        ' remaining rows and all weighting, and reports this station as the
                        ' nearest.
                        If radiuss <= 5.0 Then
                            nrx(0) = rows(irow)("wmonr")
                            distx(0) = radiuss
                            rdyG(0) = rows(irow)("wmonr")
                            rdyG(1) = rows(irow)("lon")
                            rdyG(2) = rows(irow)("lat")
                            rdyG(3) = rows(irow)("alt")
                            For j = 4 To 127
                                rdyG(j) = rows(irow)(j + 3)
                            Next
                            m = 1
                            GoTo 2
                        ElseIf radiuss < distk And m < 1000 Then
                            m = m + 1
                            nrghx(m - 1) = rows(irow)("wmonr")
                            dixx(m - 1) = radiuss
                        End If
                    Loop
                End If
                ' With two or more candidates, the first m distances are sorted together with
                ' their station numbers, and the six nearest are kept.
                If m > 1 Then

                    Dim idixx(m - 1) As Single
                    Dim dnrghx(m - 1) As String
                    Array.Copy(dixx, idixx, m)
                    Array.Copy(nrghx, dnrghx, m)

                    Array.Sort(idixx, dnrghx)
                    If m > 6 Then m = 6
                    Array.Copy(idixx, distx, m)
                    Array.Copy(dnrghx, nrx, m)

                    Exit Do
                ElseIf m > 0 Then

                    Array.Copy(dixx, distx, m)
                    Array.Copy(nrghx, nrx, m)

                    Exit Do


                ElseIf distk < 1000 Then
                    distk = 1000.0#
                    lats2 = CShort(latitude - 10)
                    lats1 = CShort(latitude + 10)
                    If Cos(latrad) > 0.01 Then ' north or south pole
                        dlon = Math.Round(10 / Cos(latrad), 0)
                        If dlon > 179 Then dlon = 179
                    Else
                        dlon = 179
                    End If
                ElseIf distk < 2000 Then
                    distk = 2000
                    lats2 = CShort(latitude - 20)
                    lats1 = CShort(latitude + 20)
                    If Cos(latrad) > 0.01 Then ' north or south pole
                        dlon = Math.Round(20 / Cos(latrad), 0)
                        If dlon > 179 Then dlon = 179
                    Else
                        dlon = 179
                    End If
                ElseIf distk < 6000 Then
                    distk = 6000
                    lats2 = CShort(latitude - 60)
                    lats1 = CShort(latitude + 60)
                    If Cos(latrad) > 0.01 Then ' north or south pole
                        dlon = Math.Round(40 / Cos(latrad), 0)
                        If dlon > 179 Then dlon = 179
                    Else
                        dlon = 179
                    End If
                ElseIf distk < 9000 Then
                    distk = 9000
                    lats2 = CShort(latitude - 60)
                    lats1 = CShort(latitude + 60)
                    If Cos(latrad) > 0.01 Then ' north or south pole
                        dlon = Math.Round(40 / Cos(latrad), 0)
                        If dlon > 179 Then dlon = 179
                    Else
                        dlon = 179
                    End If
                Else
                    ' No station within 9000: the nearest distance stays 100000, so ReadStatistics
                    ' takes the regional record.
                    distx(0) = nearestdist_gh
                    Exit Do
                End If

            Loop

            ' Each chosen station is fetched again by wmonr. If no row matches, its ghx row stays
            ' 0. If the search gave up at 9000, m is 0, so this loop and the weighting do nothing
            ' and rdyG is not written.
            For i = 0 To m - 1

                select_string = "wmonr = " & nrx(i)


                where_expression = select_string
                sort_string = "wmonr DESC"
                rows = dt.Select(where_expression, sort_string, DataViewRowState.CurrentRows)

                If rows.Length > 0 Then
                    ghx(i, 0) = rows(0)("wmonr")
                    ghx(i, 1) = rows(0)("lon")
                    ghx(i, 2) = rows(0)("lat")
                    ghx(i, 3) = rows(0)("alt")
                    For j = 4 To 127
                        ghx(i, j) = rows(0)(j + 3)
                    Next
                End If
            Next
            ' ft(j) sums the weights of the stations whose value in column j is above -999. Values
            ' of -999 and below count as missing and are left out of both sums.
            Dim ft(127) As Single
            For i = 0 To 127
                ft(i) = 0
            Next
            For i = 0 To m - 1
                ' The weight is (1-d)^2/d^2 with d = distance/distk. With distk 400, distances
                ' 100, 200 and 300 give weights 9, 1 and 0.111. Normalised, these become about
                ' 0.89, 0.099 and 0.011.
                ds2 = distx(i) / distk
                For j = 4 To 127
                    If ghx(i, j) > -999 Then
                        ft(j) = ft(j) + (1 - ds2) ^ 2 / ds2 ^ 2
                    End If
                Next
            Next

            For j = 4 To 127
                rtotg = 0
                For i = 0 To m - 1
                    ds2 = distx(i) / distk
                    ' Dividing by ft(j) makes the weights of the valid values sum to 1. If every
                    ' station is missing column j, nothing is added and rdyG(j) ends as 0.
                    weight = ((1 - ds2) ^ 2 / ds2 ^ 2) / ft(j)
                    If ghx(i, j) > -999 Then
                        rtotg = rtotg + ghx(i, j) * weight
                    End If
                Next
                rdyG(j) = rtotg
            Next
        Catch ex As Exception
            ' A failed read counts as no station found, so ReadStatistics takes the regional
            ' record.
            distx(0) = 100000.0#
        End Try
2:
        ' Reached from the direct copy, after weighting, and after a failed read. distx(0) holds
        ' the nearest distance because the candidates were sorted.
        nearestdist_gh = distx(0) 'note the distance of gh from the (x,y,z) interpolated point 
        nearestwmo_gh = nrx(0)
        Exit Sub
    End Sub

    ''' <summary>
    ''' chkdh governs both dh and Bm. Each other flag governs one array.
    ''' </summary>
    Sub correct_summertime(chkgh As Boolean, chkdh As Boolean, chkta As Boolean, chktd As Boolean, chkff As Boolean, chkrr As Boolean, chkpp As Boolean, chkld As Boolean)
        Dim month As Short

        If (latitude > 0.0#) Then
            ' Days run upward, so day dofy+1 hour 0 is still unshifted when it is read. For
            ' example, with ts1 86 and ts2 299, days 86 to 298 shift, and day 298 hour 23 takes
            ' day 299 hour 0.
            For dofy = ts1 To ts2 - 1
                ' Hours run upward, so each hour reads the next hour before that hour is
                ' overwritten. When the loop ends, hi is 23, so the lines below fill hour 23 from
                ' the next day's hour 0.
                For hi = 0 To 22
                    If (chkgh) Then Gh(dofy, hi) = Gh(dofy, hi + 1)
                    If (chkdh) Then dh(dofy, hi) = dh(dofy, hi + 1)
                    If (chkdh) Then Bm(dofy, hi) = Bm(dofy, hi + 1)
                    If (chkta) Then ta(dofy, hi) = ta(dofy, hi + 1)
                    If (chktd) Then td(dofy, hi) = td(dofy, hi + 1)
                    If (chkrr) Then ppt(dofy, hi) = ppt(dofy, hi + 1)
                    If (chkff) Then ff(dofy, hi) = ff(dofy, hi + 1)
                    If (chkpp) Then prs(dofy, hi) = prs(dofy, hi + 1)
                    If (chkld) Then ird(dofy, hi) = ird(dofy, hi + 1)
                Next
                If (chkgh) Then Gh(dofy, hi) = Gh(dofy + 1, 0)
                If (chkdh) Then dh(dofy, hi) = dh(dofy + 1, 0)
                If (chkdh) Then Bm(dofy, hi) = Bm(dofy + 1, 0)
                If (chkta) Then ta(dofy, hi) = ta(dofy + 1, 0)
                If (chktd) Then td(dofy, hi) = td(dofy + 1, 0)
                If (chkrr) Then ppt(dofy, hi) = ppt(dofy + 1, 0)
                If (chkff) Then ff(dofy, hi) = ff(dofy + 1, 0)
                If (chkpp) Then prs(dofy, hi) = prs(dofy + 1, 0)
                If (chkld) Then ird(dofy, hi) = ird(dofy + 1, 0)
            Next
        Else
            ' The southern window is the northern one moved by 182 days: from ts1 + 182 to the
            ' end of the year, then from the start of the year to ts2 - 182. The first part
            ' stops at day 364, as the arrays hold no day after 365.
            For dofy = ts1 + 182 To 364
                For hi = 0 To 22
                    If (chkgh) Then Gh(dofy, hi) = Gh(dofy, hi + 1)
                    If (chkdh) Then dh(dofy, hi) = dh(dofy, hi + 1)
                    If (chkdh) Then Bm(dofy, hi) = Bm(dofy, hi + 1)
                    If (chkta) Then ta(dofy, hi) = ta(dofy, hi + 1)
                    If (chktd) Then td(dofy, hi) = td(dofy, hi + 1)
                    If (chkrr) Then ppt(dofy, hi) = ppt(dofy, hi + 1)
                    If (chkff) Then ff(dofy, hi) = ff(dofy, hi + 1)
                    If (chkpp) Then prs(dofy, hi) = prs(dofy, hi + 1)
                    If (chkld) Then ird(dofy, hi) = ird(dofy, hi + 1)
                Next
                If (chkgh) Then Gh(dofy, hi) = Gh(dofy + 1, 0)
                If (chkdh) Then dh(dofy, hi) = dh(dofy + 1, 0)
                If (chkdh) Then Bm(dofy, hi) = Bm(dofy + 1, 0)
                If (chkta) Then ta(dofy, hi) = ta(dofy + 1, 0)
                If (chktd) Then td(dofy, hi) = td(dofy + 1, 0)
                If (chkrr) Then ppt(dofy, hi) = ppt(dofy + 1, 0)
                If (chkff) Then ff(dofy, hi) = ff(dofy + 1, 0)
                If (chkpp) Then prs(dofy, hi) = prs(dofy + 1, 0)
                If (chkld) Then ird(dofy, hi) = ird(dofy + 1, 0)
            Next
            ' Day 116 in that example takes its hour 23 from day 117 hour 0, which is not shifted.
            For dofy = 0 To ts2 - 182 - 1
                For hi = 0 To 22
                    If (chkgh) Then Gh(dofy, hi) = Gh(dofy, hi + 1)
                    If (chkdh) Then dh(dofy, hi) = dh(dofy, hi + 1)
                    If (chkdh) Then Bm(dofy, hi) = Bm(dofy, hi + 1)
                    If (chkta) Then ta(dofy, hi) = ta(dofy, hi + 1)
                    If (chktd) Then td(dofy, hi) = td(dofy, hi + 1)
                    If (chkrr) Then ppt(dofy, hi) = ppt(dofy, hi + 1)
                    If (chkff) Then ff(dofy, hi) = ff(dofy, hi + 1)
                    If (chkpp) Then prs(dofy, hi) = prs(dofy, hi + 1)
                    If (chkld) Then ird(dofy, hi) = ird(dofy, hi + 1)
                Next
                If (chkgh) Then Gh(dofy, hi) = Gh(dofy + 1, 0)
                If (chkdh) Then dh(dofy, hi) = dh(dofy + 1, 0)
                If (chkdh) Then Bm(dofy, hi) = Bm(dofy + 1, 0)
                If (chkta) Then ta(dofy, hi) = ta(dofy + 1, 0)
                If (chktd) Then td(dofy, hi) = td(dofy + 1, 0)
                If (chkrr) Then ppt(dofy, hi) = ppt(dofy + 1, 0)
                If (chkff) Then ff(dofy, hi) = ff(dofy + 1, 0)
                If (chkpp) Then prs(dofy, hi) = prs(dofy + 1, 0)
                If (chkld) Then ird(dofy, hi) = ird(dofy + 1, 0)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Default window, used as day indices by correct_summertime, which adds 182 to them for
    ''' southern sites.
    ''' </summary>
    Sub set_summertime_begin_end()
        ts1 = 86
        ts2 = 299
        ' The comparisons are strict, so a site at exactly latitude 30 or longitude -20 or 50
        ' keeps the defaults. A yearx not listed below also keeps them.
        If latitude > 30.0 And longitude > -20.0 And longitude < 50.0 Then
            If yearx = 2006 Then ts1 = 84 : ts2 = 301
            If yearx = 2007 Then ts1 = 83 : ts2 = 300
            If yearx = 2008 Then ts1 = 88 : ts2 = 298
            If yearx = 2009 Then ts1 = 87 : ts2 = 297
            If yearx = 2010 Then ts1 = 86 : ts2 = 303
            If yearx = 2011 Then ts1 = 85 : ts2 = 302
            If yearx = 2012 Then ts1 = 83 : ts2 = 300
            If yearx = 2013 Then ts1 = 89 : ts2 = 299
            If yearx = 2014 Then ts1 = 88 : ts2 = 298
            If yearx = 2015 Then ts1 = 87 : ts2 = 297
        End If
    End Sub
End Module
