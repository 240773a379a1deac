' Estimates monthly global horizontal irradiation at the site held in latitude, longitude and
' altitude, writing months 0–11 and the annual mean to ghi(12). Station records from table
' mn80xt_gh are searched in widening rings (200, 300, 500, 1000, 2000 km), and user stations from
' KS_USER are added within 300 km. The nearest six stations are combined by inverse-distance
' weighting of each station's ratio to the extraterrestrial value from Sonne.GetGhex, after
' applying monthly factors from station_hhor7.txt. The result is blended with GhInt_Sat satellite
' values according to distance and altitude mismatch. Months that stay missing fall back to
' ZonalMean_GH, and a station at the site itself takes a separate direct path.
Imports System.IO
Imports System.Math

Partial Public Module InterPolation


    ''' <summary>
    ''' Besides ghi, sets the module-level outputs NearestStationGh, nearestGh, nearestGh_y1/y2,
    ''' NStatGhFlag, NotPossFlag and Gh_share_satellite; any failure is rethrown as the message
    ''' "107".
    ''' </summary>
    Friend Sub GhInterPolGeo()

        Dim dh As Single
        Dim fd, fi As Short
        Dim d, i, j, k, l, latMin, latMax, lonMin, lonMax As Short
        Dim lat1, lon1, d1, d2, cosc, cos_sinc, Rp, sin_sinc, sinc, r2, r1, alpha, dIkf, DiffS_i As Single
        Dim rowIdx As Integer
        ' Candidate arrays hold up to 121 stations (indices 0 to 120). cand_* collect search hits
        ' in row order, and st_* and wmonr receive them after sorting by distance.
        Dim cand_nr(120) As String
        Dim cand_lat(120) As Single
        Dim cand_alt(120) As Short
        Dim cand_dh(120) As Single
        Dim cand_lon(120) As Single
        Dim cand_guid(120) As String
        Dim wmonr(120) As String
        Dim st_dh(120) As Single
        Dim st_lat(120) As Single
        Dim st_alt(120) As Short
        Dim guid_shorties(120) As String 'user_stations.guid
        Dim st_lon(120) As Single
        ' Per-station values for the month being processed; only the first six sorted stations are
        ' used, because d is capped at 6 before this point.
        Dim ghex(6) As Single
        Dim nearDist, SearchRadiusUser, alth As Single
        Dim cand_y1(120), cand_y2(120), st_y1(120), st_y2(120) As Short
        Dim gh6(5) As Single
        Dim ghStat, lnb2, lnb3 As Single
        Dim sFilter, ws As String
        Dim stRows(), datRows() As DataRow
        Dim sSQL, sSQL2 As String
        Dim lnb1 As Single
        Dim distFactor As Object
        Dim j1 As Short
        Dim gh, altDiff, gha, gtemp As Single
        Dim mo As Short
        Dim hhorid As Double
        ' Monthly correction factors indexed (month, station); -999 marks a station that has no
        ' line in station_hhor7.txt.
        Dim G_Hh_D(12, 6) As Single
        Dim flaghhor(12) As Single
        Dim rNear, rFar, dp1 As Single
        ' Per-month satellite share between 0 and 1; it stays 0 for months where no satellite
        ' value was blended in.
        Dim fsat(11) As Single
        Dim nGhMonths As Short

        ' Reset here, so a run that ends on the direct-station path or on a zonal fallback reports
        ' no satellite share unless one is set later.
        Gh_share_satellite = 0

        NotPossFlag = 0 ' Flag falls keine Daten vorhanden

        Dim savedGhi() As Single
        Dim nPositiveMonths As Short

        Try

            ' Hoehe aus dem 1/8-Grad-Raster
            alth = AltitudeX_0125_smooth(latitude, longitude, datadir)

            ' Limits station records by the y2 column, keeping those ending before 2000 or those
            ' ending after 1999, depending on the period setting.
            If Period_AdaptionR = 0 Then
                sSQL = "SELECT * FROM mn80xt_gh WHERE y2 < 2000 "
            ElseIf Period_Adaption = 1 Then
                sSQL = "SELECT * FROM mn80xt_gh WHERE y2 > 1999 "
            Else
                sSQL = "SELECT * FROM mn80xt_gh WHERE y2 > 1999 "
            End If

' Re-entered once when the period-limited query leaves too few stations even at 1000 km.
L0:
            Dim ds1 As DataTable = dbHelper.GetDataTable(sSQL, "data")
            sSQL2 = "SELECT * FROM KS_USER"
            ' User stations are kept in a separate table; later lookups tell them apart from
            ' mn80xt_gh stations by a guid other than "0".
            Dim ds2 As Object = userDbHelper.GetDataTable(sSQL2, "user_stations")
            ' Annual accumulator; monthly values are added into it and divided at the end.
            ghi(12) = 0

            ' Auswahlbereich um den Standort
            DiffS_i = 200

            ' CShort rounds to the nearest whole degree, and the filter below uses strict
            ' comparisons, so the box is about ±2° around the rounded bounds.
            latMin = CShort(latitude - 2)
            latMax = CShort(latitude + 2)

            ' Widens the longitude window by 1/cos(latitude) so it keeps roughly the same ground
            ' width; for example, at 60° it gives round(2/0.5) = ±4°. Near the poles it is capped
            ' at 179°.
            If Cos(latrad) > 0.01 Then
                lnb1 = CSng(Round(2 / (Cos(latrad)), 0))
                If lnb1 > 179 Then lnb1 = 179
            Else
                lnb1 = 179
            End If

            lonMin = CShort(longitude - lnb1)
            lonMax = CShort(longitude + lnb1)
            ' Wraps across the date line; for example, longitude 178 with ±4 gives lonMax 182,
            ' which becomes -178.
            If lonMax > 180 Then lonMax = lonMax - 360
            If lonMin < -180 Then lonMin = lonMin + 360

            ' After wrapping, lonMin > lonMax means the window straddles ±180, so the longitude
            ' test must be an OR (for example, lon > 174 or lon < -178).
            If lonMin > lonMax Then
                sSQL2 = "lat > " & latMin & " and lat < " & latMax & " and (lon > " & lonMin & " or lon < " & lonMax & ")"
            Else
                sSQL2 = "lat > " & latMin & " and lat < " & latMax & " and lon > " & lonMin & " and lon < " & lonMax
            End If

            sFilter = sSQL2
            ws = "wmonr DESC"
            ' Rows come back in descending wmonr order; this order is kept in the candidate arrays
            ' until the distance sort.
            datRows = ds1.Select(sFilter, ws, DataViewRowState.CurrentRows)

            ' With at most one row in the 2° box, the search skips the 300 km ring and goes
            ' straight to the 5° / 500 km ring.
            If datRows.Length <= 1 Then GoTo L2

            ' More than ten rows is enough, so the 200 km ring is evaluated directly; otherwise
            ' the search falls through to the next ring.
            If datRows.Length > 10 Then GoTo L8

L1:
            ' Each ring pairs a search radius DiffS_i in km with a lat/lon box of DiffS_i/100
            ' degrees; DiffS_i later also scales the interpolation weights.
            DiffS_i = 300

            latMin = CShort(latitude - 3)
            latMax = CShort(latitude + 3)

            If Cos(latrad) > 0.01 Then
                lnb1 = CSng(Round(3 / (Cos(latrad)), 0))
                If lnb1 > 179 Then lnb1 = 179
            Else
                lnb1 = 179
            End If

            lonMin = CShort(longitude - lnb1)
            lonMax = CShort(longitude + lnb1)
            If lonMax > 180 Then lonMax = lonMax - 360
            If lonMin < -180 Then lonMin = lonMin + 360

            If lonMin > lonMax Then
                sSQL2 = "lat > " & latMin & " and lat < " & latMax & " and (lon > " & lonMin & " or lon < " & lonMax & ")"
            Else
                sSQL2 = "lat > " & latMin & " and lat < " & latMax & " and lon > " & lonMin & " and lon < " & lonMax
            End If

            sFilter = sSQL2
            ws = "wmonr DESC"
            datRows = ds1.Select(sFilter, ws, DataViewRowState.CurrentRows)

            If datRows.Length > 10 Then GoTo L7

L2:
            DiffS_i = 500

            latMin = CShort(latitude - 5)
            latMax = CShort(latitude + 5)

            If Cos(latrad) > 0.01 Then
                lnb1 = CSng(Round(5 / (Cos(latrad)), 0))
                If lnb1 > 179 Then lnb1 = 179
            Else
                lnb1 = 179
            End If

            lonMin = CShort(longitude - lnb1)
            lonMax = CShort(longitude + lnb1)
            If lonMax > 180 Then lonMax = lonMax - 360
            If lonMin < -180 Then lonMin = lonMin + 360

            If lonMin > lonMax Then
                sSQL2 = "lat > " & latMin & " and lat < " & latMax & " and (lon > " & lonMin & " or lon < " & lonMax & ")"
            Else
                sSQL2 = "lat > " & latMin & " and lat < " & latMax & " and lon > " & lonMin & " and lon < " & lonMax
            End If

            sFilter = sSQL2
            ws = "wmonr DESC"
            datRows = ds1.Select(sFilter, ws, DataViewRowState.CurrentRows)

            If datRows.Length > 10 Then GoTo L6

L3:
            DiffS_i = 1000

            latMin = CShort(latitude - 10)
            latMax = CShort(latitude + 10)

            If Cos(latrad) > 0.01 Then
                lnb1 = CSng(Round(10 / (Cos(latrad)), 0))
                If lnb1 > 179 Then lnb1 = 179
            Else
                lnb1 = 179
            End If

            lonMin = CShort(longitude - lnb1)
            lonMax = CShort(longitude + lnb1)
            If lonMax > 180 Then lonMax = lonMax - 360
            If lonMin < -180 Then lonMin = lonMin + 360

            If lonMin > lonMax Then
                sSQL2 = "lat > " & latMin & " and lat < " & latMax & " and (lon > " & lonMin & " or lon < " & lonMax & ")"
            Else
                sSQL2 = "lat > " & latMin & " and lat < " & latMax & " and lon > " & lonMin & " and lon < " & lonMax
            End If

            sFilter = sSQL2
            ws = "wmonr DESC"
            datRows = ds1.Select(sFilter, ws, DataViewRowState.CurrentRows)

            If datRows.Length > 10 Then GoTo L5

            ' Only a query equal to one of these two strings triggers the reload with the whole
            ' table. The new query matches neither, so this retry happens at most once.
            If sSQL = "SELECT * FROM mn80xt_gh WHERE y2 > 1998 " Or sSQL = "SELECT * FROM mn80xt_gh WHERE y2 < 2000 " Then
                sSQL = "SELECT * FROM mn80xt_gh"
                GoTo L0
            End If

L4:
            ' Last ring; its rows are always evaluated, however few there are.
            DiffS_i = 2000

            latMin = CShort(latitude - 20)
            latMax = CShort(latitude + 20)

            If Cos(latrad) > 0.01 Then
                lnb1 = CSng(Round(20 / (Cos(latrad)), 0))
                If lnb1 > 179 Then lnb1 = 179
            Else
                lnb1 = 179
            End If

            lonMin = CShort(longitude - lnb1)
            lonMax = CShort(longitude + lnb1)
            If lonMax > 180 Then lonMax = lonMax - 360
            If lonMin < -180 Then lonMin = lonMin + 360

            If lonMin > lonMax Then
                sSQL2 = "lat > " & latMin & " and lat < " & latMax & " and (lon > " & lonMin & " or lon < " & lonMax & ")"
            Else
                sSQL2 = "lat > " & latMin & " and lat < " & latMax & " and lon > " & lonMin & " and lon < " & lonMax
            End If

            sFilter = sSQL2
            ws = "wmonr DESC"
            datRows = ds1.Select(sFilter, ws, DataViewRowState.CurrentRows)

L5:
L6:
L7:
L8:
            ' d counts accepted candidates; the labels above all land here with datRows and
            ' DiffS_i from whichever ring succeeded.
            d = 0

            ' finden der naechstgelegenen Stationen
            If datRows.Length > 0 Then

                rowIdx = -1
                ' Walks rowIdx from 0 to the last row; an empty array never reaches this loop
                ' because of the guard above.
                Do Until rowIdx = datRows.Length - 1
                    rowIdx = rowIdx + 1
                    fi = 0

                    ' Rows with a null fifth column get no distance computed and their month count
                    ' fi stays 0, so they cannot become candidates.
                    If IsDBNull(datRows(rowIdx)(4)) = False Then

                        lat1 = DGTORD * CSng(datRows(rowIdx)("lat"))   ' in rad
                        lon1 = DGTORD * CSng(datRows(rowIdx)("lon"))   ' in rad

                        sinc = Sin(lon1)
                        cosc = Cos(lon1)
                        sin_sinc = Sin(lonrad)
                        cos_sinc = Cos(lonrad)
                        r1 = Sin(lat1)
                        d1 = Cos(lat1)
                        r2 = Sin(latrad)
                        d2 = Cos(latrad)

                        ' Chord length on the unit sphere between site and station, from their 3D
                        ' coordinates (cos lat·sin lon, cos lat·cos lon, sin lat).
                        Rp = Sqrt((d1 * sinc - d2 * sin_sinc) ^ 2 + (d1 * cosc - d2 * cos_sinc) ^ 2 + (r1 - r2) ^ 2)
                        ' Converts the chord to the central angle; multiplied by 6378 below, it
                        ' gives the great-circle distance in km.
                        alpha = 2 * Asin(Rp / 2)
                        If alpha < 0 Then alpha = -alpha
                        If alpha > 1.5707963267948966 Then alpha = alpha - 1.5707963267948966

                        ' Penalises latitude separation. For a 1° gap near 45°N, where both sines
                        ' are about 0.71, the factor is about 1 + 0.3·1·1.71 ≈ 1.51; at the
                        ' equator the same gap gives 1.3.
                        distFactor = 1 + 0.3 * Abs(latrad - lat1) * RDTODG * (1 + (r1 + r2) / 2)

                        ' Entfernung inklusive Hoehendifferenz
                        dh = distFactor * Sqrt((alpha * 6378) ^ 2 + (0.15 * (datRows(rowIdx)("alt") - altitude)) ^ 2)

                        ' Months are counted only inside the ring radius; each gh column that is
                        ' at least 0 counts as a valid month.
                        If dh < DiffS_i Then
                            fi = 0
                            If datRows(rowIdx)("gh1") >= 0 Then fi = fi + 1
                            If datRows(rowIdx)("gh2") >= 0 Then fi = fi + 1
                            If datRows(rowIdx)("gh3") >= 0 Then fi = fi + 1
                            If datRows(rowIdx)("gh4") >= 0 Then fi = fi + 1
                            If datRows(rowIdx)("gh5") >= 0 Then fi = fi + 1
                            If datRows(rowIdx)("gh6") >= 0 Then fi = fi + 1
                            If datRows(rowIdx)("gh7") >= 0 Then fi = fi + 1
                            If datRows(rowIdx)("gh8") >= 0 Then fi = fi + 1
                            If datRows(rowIdx)("gh9") >= 0 Then fi = fi + 1
                            If datRows(rowIdx)("gh10") >= 0 Then fi = fi + 1
                            If datRows(rowIdx)("gh11") >= 0 Then fi = fi + 1
                            If datRows(rowIdx)("gh12") >= 0 Then fi = fi + 1
                        End If
                    End If

                    ' A station within 1 km with a complete record (or more than six months
                    ' poleward of 65°) is taken alone via L15 and ends the search.
                    If dh <= 1 And ((fi > 6 And Abs(latitude) > 65) Or (fi = 12 And Abs(latitude) <= 65)) Then

                        wmonr(0) = datRows(rowIdx)("wmonr")
                        st_dh(0) = dh
                        st_lat(0) = datRows(rowIdx)("lat")
                        st_alt(0) = datRows(rowIdx)("alt")
                        st_lon(0) = datRows(rowIdx)("lon")
                        st_y1(0) = datRows(rowIdx)("y1")
                        st_y2(0) = datRows(rowIdx)("y2")
                        cand_guid(0) = CStr(0)
                        guid_shorties(0) = cand_guid(0)
                        d = 1

                        GoTo L15

                    ElseIf dh < DiffS_i And fi > 6 And d < 121 Then

                        ' Otherwise a station inside the radius with at least seven valid months
                        ' is appended, while fewer than 121 are stored.
                        d = d + 1
                        cand_nr(d - 1) = datRows(rowIdx)("wmonr")
                        cand_dh(d - 1) = dh
                        cand_lat(d - 1) = datRows(rowIdx)("lat")
                        cand_alt(d - 1) = datRows(rowIdx)("alt")
                        cand_lon(d - 1) = datRows(rowIdx)("lon")
                        cand_guid(d - 1) = CStr(0)
                        cand_y1(d - 1) = datRows(rowIdx)("y1")
                        cand_y2(d - 1) = datRows(rowIdx)("y2")

                        ' After NearCH and InOutCH both pass, when LaKoX is between 560 and 680
                        ' and LaKoY is up to 60 units below the line LaKoY = -97 + 0.387·LaKoX,
                        ' station 67350 gets 60 km added to its distance.
                        If NearCH(longitude, latitude) Then
                            If InOutCH(LaKoX, LaKoY, datadir) Then
                                If LaKoX > 560 And LaKoX < 680 Then
                                    If LaKoY < (-97 + 0.387 * LaKoX) And LaKoY > (-97 + 0.387 * LaKoX - 60) Then
                                        If datRows(rowIdx)("wmonr") = "67350" Then cand_dh(d - 1) = dh + 60
                                    End If
                                End If
                            End If
                        End If

                        ' The mirror case: when the site is up to 60 units above that line,
                        ' station 67240 is pushed back by 60 km instead.
                        If NearCH(longitude, latitude) Then
                            If InOutCH(LaKoX, LaKoY, datadir) Then
                                If LaKoX > 560 And LaKoX < 680 Then
                                    If LaKoY > (-97 + 0.387 * LaKoX) And LaKoY < (-97 + 0.387 * LaKoX + 60) Then
                                        If datRows(rowIdx)("wmonr") = "67240" Then cand_dh(d - 1) = dh + 60
                                    End If
                                End If
                            End If
                        End If

                    End If

                Loop
            End If

            ' With no candidates, the search jumps from 200 or 300 km to 500, from 500 to 1000,
            ' and from 1000 to 2000; at 2000 it continues with none.
            If d = 0 Then
                Select Case DiffS_i
                    Case 200 To 300
                        GoTo L2
                    Case 500
                        GoTo L3
                    Case 1000
                        GoTo L4
                End Select
            End If

            ' With only one or two candidates in the small rings, the next ring is tried; from 500
            ' km upward, any nonzero count is accepted.
            If d < 3 Then
                Select Case DiffS_i
                    Case 200
                        GoTo L1
                    Case 300
                        GoTo L2
                End Select
            End If

            ' Benutzerdefinierte Stationen
            SearchRadiusUser = 300

            ' User stations are always searched in a fixed ±3° box and within 300 km, whatever
            ' ring the database stations came from.
            latMin = CShort(latitude - 3)
            latMax = CShort(latitude + 3)

            If Cos(latrad) > 0.01 Then
                lnb1 = CSng(Round(3 / (Cos(latrad)), 0))
                If lnb1 > 179 Then lnb1 = 179
            Else
                lnb1 = 179
            End If

            lonMin = CShort(longitude - lnb1)
            lonMax = CShort(longitude + lnb1)
            If lonMax > 180 Then lonMax = lonMax - 360
            If lonMin < -180 Then lonMin = lonMin + 360

            If lonMin > lonMax Then
                sSQL2 = "lat > " & latMin & " and lat < " & latMax & " and (lon > " & lonMin & " or lon < " & lonMax & ")"
            Else
                sSQL2 = "lat > " & latMin & " and lat < " & latMax & " and lon > " & lonMin & " and lon < " & lonMax
            End If

            sFilter = sSQL2
            ws = "lat DESC"
            ' Uses the datRows variable again, so the database rows selected above are no longer
            ' available after this.
            datRows = ds2.Select(sFilter, ws, DataViewRowState.CurrentRows)

            If datRows.Length > 0 Then
                rowIdx = -1
                Do Until rowIdx = datRows.Length - 1
                    rowIdx = rowIdx + 1
                    ' Preset to the radius so that a row with a null fifth column fails both tests
                    ' below and is skipped.
                    dh = SearchRadiusUser

                    If IsDBNull(datRows(rowIdx)(4)) = False Then

                        lat1 = DGTORD * CSng(datRows(rowIdx)("lat"))   ' in rad
                        lon1 = DGTORD * CSng(datRows(rowIdx)("lon"))   ' in rad

                        sinc = Sin(lon1)
                        cosc = Cos(lon1)
                        sin_sinc = Sin(lonrad)
                        cos_sinc = Cos(lonrad)
                        r1 = Sin(lat1)
                        d1 = Cos(lat1)
                        r2 = Sin(latrad)
                        d2 = Cos(latrad)

                        Rp = Sqrt((d1 * sinc - d2 * sin_sinc) ^ 2 + (d1 * cosc - d2 * cos_sinc) ^ 2 + (r1 - r2) ^ 2)
                        alpha = 2 * Asin(Rp / 2)
                        If alpha < 0 Then alpha = -alpha
                        If alpha > 1.5707963267948966 Then alpha = alpha - 1.5707963267948966

                        distFactor = 1 + 0.3 * Abs(latrad - lat1) * RDTODG * (1 + (r1 + r2) / 2)

                        ' Entfernung inklusive Hoehendifferenz
                        dh = distFactor * Sqrt((alpha * 6378) ^ 2 + (0.15 * (datRows(rowIdx)("alt") - altitude)) ^ 2)
                    End If

                    ' A user station within 1 km overrides everything found so far and goes to the
                    ' direct path, with its guid as the station id.
                    If dh <= 1 Then

                        wmonr(0) = datRows(rowIdx)("guid")
                        guid_shorties(0) = datRows(rowIdx)("guid")
                        st_dh(0) = dh
                        st_lat(0) = datRows(rowIdx)("lat")
                        st_alt(0) = datRows(rowIdx)("alt")
                        st_lon(0) = datRows(rowIdx)("lon")
                        d = 1

                        GoTo L15

                    ElseIf dh < SearchRadiusUser And d < 121 Then

                        ' User stations are appended after the database candidates, keeping their
                        ' guid so later lookups go to KS_USER.
                        d = d + 1
                        cand_nr(d - 1) = datRows(rowIdx)("guid")
                        cand_guid(d - 1) = datRows(rowIdx)("guid")
                        cand_dh(d - 1) = dh
                        cand_lat(d - 1) = datRows(rowIdx)("lat")
                        cand_alt(d - 1) = datRows(rowIdx)("alt")
                        cand_lon(d - 1) = datRows(rowIdx)("lon")

                    End If

                Loop
            End If

            ' Sorts the candidate ids by distance and then rebuilds the other attributes in that
            ' order.
            If d > 1 Then

                Dim temp1(d - 1) As Single
                Dim temp2(d - 1) As String

                Array.Copy(cand_dh, temp1, d)
                Array.Copy(cand_nr, temp2, d)

                ' Array.Sort with a keys array and an items array reorders temp2 (ids) alongside
                ' the ascending distances in temp1.
                Array.Sort(temp1, temp2)

                Dim id As Short
                For i = 0 To d - 1
                    ' Finds each sorted id's original slot in cand_nr; if two candidates share an
                    ' id, both sorted positions receive the attributes of the first.
                    id = Array.IndexOf(cand_nr, temp2(i))
                    st_alt(i) = cand_alt(id)
                    guid_shorties(i) = cand_guid(id)
                    st_lat(i) = cand_lat(id)
                    st_lon(i) = cand_lon(id)
                    st_y1(i) = cand_y1(id)
                    st_y2(i) = cand_y2(id)
                Next i

                ' Only the nearest six stations are kept, matching the size of gh6 and ghex.
                If d > 6 Then d = 6

                Array.Copy(temp1, st_dh, d)
                Array.Copy(temp2, wmonr, d)

            ElseIf d > 0 Then

                ' A single candidate needs no sorting and is copied as is.
                Array.Copy(cand_dh, st_dh, d)
                Array.Copy(cand_nr, wmonr, d)
                Array.Copy(cand_alt, st_alt, d)
                Array.Copy(cand_lat, st_lat, d)
                Array.Copy(cand_lon, st_lon, d)
                Array.Copy(cand_guid, guid_shorties, d)
                Array.Copy(cand_y1, st_y1, d)
                Array.Copy(cand_y2, st_y2, d)

            Else
                ' With no stations at all, lower latitudes continue so the satellite data can
                ' supply values; from 61° poleward, the code goes straight to zonal means.
                If Abs(latitude) < 61 Then
                Else
                    GoTo L18
                End If
            End If

            ' Einlesen der hhor7 Korrekturen
            Try
                fd = FreeFile()
                ' Each line must hold a station id followed by 12 monthly factors, separated by
                ' tabs; any read or format error becomes exception "107".
                FileOpen(fd, datadir & "station_hhor7.txt", OpenMode.Input)

                i = 0
                ' Clears the factors of the d stations in use so that stations not listed in the
                ' file keep -999.
                For j = 0 To d - 1
                    For mo = 0 To 11
                        G_Hh_D(mo, j) = -999
                    Next mo
                Next j

                ' zeilenweise abarbeiten
                Do While Not EOF(fd)

                    i = i + 1

                    Dim text As String = LineInput(fd)
                    Dim parts() As String = text.Split(ControlChars.Tab)

                    ' A malformed line aborts the whole computation rather than being skipped.
                    If parts.Length <> 13 Then
                        Throw New Exception("Invalid number of values in file station_hhor7.txt")
                    End If

                    ' Ids are compared as numbers, so a station id in wmonr is matched regardless
                    ' of leading zeros.
                    hhorid = CDbl(parts(0))

                    For mo = 1 To 12
                        flaghhor(mo) = Val(parts(mo))
                    Next mo

                    ' Only database stations with ids shorter than 10 characters are matched; user
                    ' stations never receive a correction factor.
                    For j = 0 To d - 1
                        If guid_shorties(j) = "0" Then ' keine Benutzerstation
                            If wmonr(j).Length < 10 Then
                                If hhorid = CDbl(wmonr(j)) Then
                                    For mo = 0 To 11
                                        G_Hh_D(mo, j) = flaghhor(mo + 1)
                                    Next mo
                                End If
                            End If
                        End If
                    Next j

                Loop
                ' The file is closed on both the normal path and the error path.
                FileClose(fd)

            Catch myException As Exception
                FileClose(fd)
                Throw New Exception("107")
            End Try

            ' Interpolation Hauptberechnung
            For j1 = 0 To 11

                ' lnb3 gathers the sum of weights of the stations that have a valid value this
                ' month.
                k = 0
                lnb3 = 0

                For j = 0 To d - 1

                    ' -999 means "no usable value"; every later test treats anything at or below
                    ' -100 as missing.
                    gh6(j) = -999
                    ' The station's extraterrestrial value for the month; dividing by it turns
                    ' irradiation into a ratio that can be interpolated across latitudes.
                    ghex(j) = Sonne.GetGhex(j1, st_lat(j), st_lon(j))

                    If guid_shorties(j) = "0" Then

                        sFilter = "wmonr = " & wmonr(j)
                        ws = "wmonr DESC"
                        stRows = ds1.Select(sFilter, ws, DataViewRowState.CurrentRows)

                        If stRows.Length > 0 Then

                            gh6(j) = stRows(0)("gh" & (j1 + 1))

                            ' Corrects a positive value by the factor from station_hhor7.txt when
                            ' one exists, then normalises it. Where ghex is at most 2 (polar
                            ' night), the ratio is forced to 0 so the station still counts.
                            If gh6(j) > 0 Then
                                If G_Hh_D(j1, j) > 0 Then
                                    gh6(j) = G_Hh_D(j1, j) * gh6(j)
                                End If
                                If ghex(j) > 2 Then
                                    gh6(j) = gh6(j) / ghex(j)
                                Else
                                    gh6(j) = 0
                                End If
                            Else
                                ' A missing or negative value counts as 0 in the dark season, and
                                ' otherwise as missing.
                                If ghex(j) <= 2 Then
                                    gh6(j) = 0
                                Else
                                    gh6(j) = -999
                                End If
                            End If

                        Else
                            gh6(j) = -999
                        End If
                    Else
                        ' Benutzerstation: user_stations.guid
                        sFilter = "guid = '" & guid_shorties(j) & "'"
                        ws = "guid DESC"
                        stRows = ds2.Select(sFilter, ws, DataViewRowState.CurrentRows)

                        If stRows.Length > 0 Then

                            ' User stations store their months in columns gh_1..gh_12, which may
                            ' be null; a null is treated as missing.
                            Dim ghObj As Object = stRows(0)("gh_" & (j1 + 1))

                            If IsDBNull(ghObj) Then
                                gh6(j) = -999
                            Else
                                gh6(j) = ghObj
                            End If

                            If gh6(j) > 0 Then
                                If G_Hh_D(j1, j) > 0 Then
                                    gh6(j) = gh6(j)
                                End If
                                If ghex(j) > 2 Then
                                    gh6(j) = gh6(j) / ghex(j)
                                Else
                                    gh6(j) = 0
                                End If
                            Else
                                If ghex(j) <= 2 Then
                                    gh6(j) = 0
                                Else
                                    gh6(j) = -999
                                End If
                            End If
                        Else
                            gh6(j) = -999
                        End If
                    End If

                    ' The weight is ((1 − x)/x)² with x = distance/DiffS_i. At 500 km, stations at
                    ' 50 and 250 km get weights 81 and 1. A station at exactly 0 km is excluded to
                    ' avoid dividing by zero.
                    dIkf = st_dh(j) / DiffS_i
                    If gh6(j) > -100 And dIkf > 0 Then
                        lnb3 = lnb3 + (1 - dIkf) ^ 2 / dIkf ^ 2
                    End If

                Next j

                ' The nearest distance and station ids are reported for every month, but only the
                ' values from the last month remain.
                If d < 2 And d > 0 Then
                    NearestStationGh(0) = wmonr(0)
                    nearDist = st_dh(0)
                ElseIf d > 0 Then
                    nearDist = st_dh(0)
                    For i = 0 To d - 1
                        NearestStationGh(i) = wmonr(i)
                    Next i
                Else
                    ' With no stations, the nearest distance is set to 10000 km so that the
                    ' satellite branch below takes over within 62°.
                    nearDist = 10000
                    NearestStationGh(0) = ""
                    NearestStationGh(1) = ""
                    NearestStationGh(2) = ""
                End If
                nearestGh = nearDist
                ' The record years of the nearest station; they are overwritten with fixed periods
                ' further down when the nearest station is beyond 2000 km.
                nearestGh_y1 = st_y1(0)
                nearestGh_y2 = st_y2(0)

                If d > 0 Then

                    lnb2 = 0
                    l = 0

                    For i = 0 To d - 1
                        dIkf = st_dh(i) / DiffS_i
                        If gh6(i) > -100 And dIkf > 0 Then
                            lnb2 = lnb2 + gh6(i) * ((1 - dIkf) ^ 2 / dIkf ^ 2)
                        End If
                    Next i

                    ' A station within 1 km that has a valid value is used unweighted; gh6·ghex
                    ' restores its corrected irradiation.
                    If st_dh(0) < 1 And gh6(0) > -100 Then
                        ghStat = gh6(0) * ghex(0)
                    Else
                        If lnb3 > 0 Then
                            ' The weighted mean ratio is multiplied by the site's own
                            ' extraterrestrial value to give irradiation at the site.
                            ghStat = lnb2 / lnb3 * Sonne.GetGhex(j1, latitude, longitude)
                        Else
                            ghStat = -999
                        End If
                    End If

                Else
                    ghStat = -999
                    ghi(j1) = -999
                End If

                ' The distances at which satellite data start to be blended (rNear) and take over
                ' fully (rFar) depend on region: 10/50 km in the first box, 20/100 km in the
                ' second, and 30/200 km elsewhere.
                If latitude > 27 And latitude < 62 And longitude > -19 And longitude < 30 Then
                    rNear = 10
                    rFar = 50
                    altDiff = Abs(altitude - alth)
                Else
                    If latitude > -62 And latitude < 62 And longitude > -50 And longitude < 50 Then
                        rNear = 20
                        rFar = 100
                        altDiff = Abs(altitude - alth)
                    Else
                        rNear = 30
                        rFar = 200
                        altDiff = Abs(altitude - alth)
                    End If
                End If

                ' Satellitenwerte einbeziehen
                gh = -999
                ' Satellite values are consulted only within 62° of the equator, when the nearest
                ' station is beyond rNear or the station estimate is missing.
                If (nearDist > rNear Or ghStat < -99) And Abs(latitude) < 62 Then

                    gh = GhInt_Sat(j1)

                    ' Beyond rFar, the satellite value is used whenever it is at least 0; fsat is
                    ' 1 whenever GhInt_Sat returned anything other than -999.
                    If nearDist > rFar Then

                        If gh >= 0 Then
                            ghi(j1) = gh
                        Else
                            ghi(j1) = Round(ghStat, 1)
                        End If

                        If gh > -999 Then fsat(j1) = 1 Else fsat(j1) = 0

                    Else

                        If gh >= 0 Then
                            gha = Round(ghStat, 1)
                            If gha >= 0 And gh >= 0 Then
                                ' Linear blend by distance: in the first box with the nearest
                                ' station at 30 km, the satellite share is (30 − 10)/40 = 0.5, so
                                ' station 100 and satellite 120 give 110.
                                gtemp = gha * (1 - (nearDist - rNear) / (rFar - rNear)) + gh * ((nearDist - rNear) / (rFar - rNear))
                                fsat(j1) = ((nearDist - rNear) / (rFar - rNear))
                                NotPossFlag = 0
                                If altDiff < 200 Then
                                    ghi(j1) = gtemp
                                Else
                                    If altDiff < 3600 Then
                                        ' The satellite share shrinks with altDiff, the gap
                                        ' between site altitude and the 1/8° grid altitude. With
                                        ' fsat 0.5 and altDiff 1900, dp1 = (1 − 0.5·0.5)·0.5 =
                                        ' 0.375, so 110 and 100 give 103.75.
                                        dp1 = (1 - (1 - (1 - (altDiff - 200) / 3400)) * 0.5) * fsat(j1)
                                        ghi(j1) = gtemp * dp1 + gha * (1 - dp1)
                                        fsat(j1) = dp1
                                    Else
                                        ' From an altitude gap of 3600 upward, the satellite value
                                        ' is ignored and the station estimate is used alone.
                                        ghi(j1) = gha
                                        fsat(j1) = 0
                                    End If
                                End If
                            Else
                                If gha >= 0 Then
                                    ghi(j1) = gha
                                    NotPossFlag = 0
                                Else
                                    If gh >= 0 Then
                                        ghi(j1) = gh
                                        NotPossFlag = 0
                                    Else
                                        ghi(j1) = -999
                                        ghi(12) = -11988
                                    End If
                                End If
                            End If
                        Else
                            ghi(j1) = Round(ghStat, 1)
                            NotPossFlag = 0
                        End If

                    End If
                Else
                    ghi(j1) = Round(ghStat, 1)
                End If

                ' Uebergang an der Grenze der Satellitendaten
                If Abs(ghi(j1) - Round(ghStat, 1)) > 1 And ghStat > -999 Then
                    ' Near the poleward edge of the satellite data, the value is faded toward the
                    ' station estimate. Between longitudes -180 and -120 the band is 60–61°;
                    ' elsewhere it is 60–62°.
                    If longitude > -180 And longitude < -120 Then
                        If Abs(latitude) > 60 And Abs(latitude) < 61 Then
                            gtemp = ghi(j1)
                            ' Linear over one degree: at |latitude| 60.25, the result is 0.75 of
                            ' the current value plus 0.25 of ghStat.
                            ghi(j1) = Round(gtemp * (61 - Abs(latitude)) + ghStat * (Abs(latitude) - 60), 1)
                            fsat(j1) *= ((61 - Abs(latitude)) * 1.0)
                        End If
                    Else
                        If Abs(latitude) > 60 And Abs(latitude) < 62 Then
                            gtemp = ghi(j1)
                            ' Linear over two degrees: at |latitude| 61.5, the weights are 0.25
                            ' for the current value and 0.75 for ghStat.
                            ghi(j1) = Round(gtemp * (62 - Abs(latitude)) * 0.5 + ghStat * (Abs(latitude) - 60) * 0.5, 1)
                            fsat(j1) *= ((62 - Abs(latitude)) * 0.5)
                        End If
                    End If
                End If

                ' Jahresmittelwert
                If ghi(j1) > -99 Then ghi(12) += ghi(j1)

            Next j1

            ' Always divides by 12, even when some months were missing; such months send the code
            ' to L18 below, which recomputes the mean.
            ghi(12) = ghi(12) / 12

            ' Normally the number of stations used; it becomes 90 when the nearest station lies
            ' beyond rFar within 62°.
            NStatGhFlag = d

            If nearDist > rFar And Abs(latitude) < 62 Then
                NStatGhFlag = 98 - d
                If nearDist > rFar Then NStatGhFlag = 90
            End If

            ' Anteil der Satellitendaten
            If nearDist > 2000 And latitude < 62 Then
                ' A nearest station beyond 2000 km means the values are taken as fully
                ' satellite-based, and the reported record years become the satellite period
                ' chosen by longitude.
                Gh_share_satellite = 1
                If longitude < -45 Or longitude > 55 Then
                    nearestGh_y1 = 2016
                    nearestGh_y2 = 2021
                Else
                    If longitude > -15 And longitude < 30 And latitude > 35 Then
                        nearestGh_y1 = 2010
                        nearestGh_y2 = 2021
                    Else
                        nearestGh_y1 = 2010
                        nearestGh_y2 = 2021
                    End If
                End If
            Else
                ' Otherwise the satellite share is the mean of the monthly blend weights.
                Gh_share_satellite = 0
                For j1 = 0 To 11
                    Gh_share_satellite += fsat(j1)
                Next j1
                Gh_share_satellite /= 12
            End If

            ' In this north-western region, any month below -5 triggers the zonal-mean fallback.
            If latitude > 58 And longitude < -125 Then
                For j1 = 0 To 11
                    If ghi(j1) < -5 Then GoTo L18
                Next j1
            End If

            ' A missing month falls back to zonal means.
            For j1 = 0 To 11
                ' Any month that is still missing triggers the zonal-mean fallback.
                If ghi(j1) <= -99 Then GoTo L18
            Next j1

            ' Normal end of the interpolation path; only the direct-station path continues past
            ' the Try block.
            Exit Sub

            '--------------------------------------------------------------------------
L15:        ' Station unmittelbar am Standort
            ' The direct path reads the same correction file but keeps only station 0, without
            ' checking whether it is a user station.
            Try
                fd = FreeFile()
                FileOpen(fd, datadir & "station_hhor7.txt", OpenMode.Input)

                i = 0
                For j = 0 To d - 1
                    For mo = 0 To 11
                        G_Hh_D(mo, j) = -999
                    Next mo
                Next j

                ' zeilenweise abarbeiten
                Do While Not EOF(fd)

                    i = i + 1

                    Dim text As String = LineInput(fd)
                    Dim parts() As String = text.Split(ControlChars.Tab)

                    If parts.Length <> 13 Then
                        Throw New Exception("Invalid number of values in file station_hhor7.txt")
                    End If

                    hhorid = CDbl(parts(0))

                    For mo = 1 To 12
                        flaghhor(mo) = Val(parts(mo))
                    Next mo

                    For j = 0 To d - 1
                        If wmonr(j).Length < 10 Then
                            If hhorid = CDbl(wmonr(j)) Then
                                For mo = 0 To 11
                                    G_Hh_D(mo, j) = flaghhor(mo + 1)
                                Next mo
                            End If
                        End If
                    Next j

                Loop
                FileClose(fd)

            Catch myException As Exception
                FileClose(fd)
                Throw New Exception("107")
            End Try

            ' The direct station's distance, id and years are reported as they are, with no
            ' interpolation or satellite blending.
            nearestGh = st_dh(0)
            NearestStationGh(0) = wmonr(0)
            nearestGh_y1 = st_y1(0)
            nearestGh_y2 = st_y2(0)

            For j1 = 0 To 11

                If guid_shorties(0) = "0" Then

                    sFilter = "wmonr = " & wmonr(0)
                    ws = "wmonr DESC"
                    stRows = ds1.Select(sFilter, ws, DataViewRowState.CurrentRows)

                    If stRows.Length > 0 Then

                        ' Column names gh1..gh12 are built from the zero-based month index plus 1.
                        ghStat = stRows(0)("gh" & (j1 + 1))

                        ' A negative value becomes 0 only when the extraterrestrial value is
                        ' exactly 0, so missing months during polar night count as zero
                        ' irradiation.
                        If ghStat < 0 Then
                            ghex(0) = Sonne.GetGhex(j1, st_lat(0), st_lon(0))
                            If ghex(0) = 0 Then ghStat = 0
                        End If

                        If G_Hh_D(j1, 0) > 0 And ghStat > 0 Then
                            ghStat = G_Hh_D(j1, 0) * ghStat
                        End If

                        ' If the month is still negative and the selection found a second row with
                        ' the same id, that row's value is tried with the same rules.
                        If ghStat < 0 And stRows.Length > 1 Then
                            ghStat = stRows(1)("gh" & (j1 + 1))

                            If ghStat < 0 Then
                                ghex(0) = Sonne.GetGhex(j1, st_lat(0), st_lon(0))
                                If ghex(0) = 0 Then ghStat = 0
                            End If

                            If G_Hh_D(j1, 0) > 0 And ghStat > 0 Then
                                ghStat = G_Hh_D(j1, 0) * ghStat
                            End If
                        End If
                    Else
                        ghStat = -999
                    End If
                Else
                    ' Benutzerstation: user_stations.guid
                    sFilter = "guid = '" & guid_shorties(0) & "'"
                    ws = "guid DESC"
                    stRows = ds2.Select(sFilter, ws, DataViewRowState.CurrentRows)

                    If stRows.Length > 0 Then

                        ' User stations store nulls, which are mapped to -999 so they follow the
                        ' same negative-value handling.
                        If IsDBNull(stRows(0)("gh_" & (j1 + 1))) Then
                            ghStat = -999
                        Else
                            ghStat = stRows(0)("gh_" & (j1 + 1))
                        End If

                        If ghStat < 0 Then
                            ghex(0) = Sonne.GetGhex(j1, st_lat(0), st_lon(0))
                            If ghex(0) = 0 Then ghStat = 0
                        End If

                        If G_Hh_D(j1, 0) > 0 And ghStat > 0 Then
                            ghStat = G_Hh_D(j1, 0) * ghStat
                        End If

                        If ghStat < 0 And stRows.Length > 1 Then
                            If IsDBNull(stRows(1)("gh_" & (j1 + 1))) Then
                                ghStat = -999
                            Else
                                ghStat = stRows(1)("gh_" & (j1 + 1))
                            End If

                            If ghStat < 0 Then
                                ghex(0) = Sonne.GetGhex(j1, st_lat(0), st_lon(0))
                                If ghex(0) = 0 Then ghStat = 0
                            End If

                            If G_Hh_D(j1, 0) > 0 And ghStat > 0 Then
                                ghStat = G_Hh_D(j1, 0) * ghStat
                            End If
                        End If
                    Else
                        ghStat = -999
                    End If
                End If

                ' Here the annual mean is averaged over the valid months only; if none are valid,
                ' it is set to -999.
                ghi(j1) = Round(ghStat, 1)
                If ghi(j1) > -99 Then
                    ghi(12) += ghi(j1)
                    nGhMonths += 1
                End If
            Next j1

            If nGhMonths > 0 Then ghi(12) = ghi(12) / nGhMonths Else ghi(12) = -999

            ' 99 marks a result taken from a single station at the site.
            NStatGhFlag = 99

        Catch ex As Exception
            ' Any failure, including the inner "107" errors, clears all thirteen values before the
            ' error is rethrown.
            For j1 = 0 To 12
                ghi(j1) = -999
            Next j1

            NStatGhFlag = 0

            Throw New Exception("107")
        End Try

        ' Reached only after the direct-station path. If no valid month was found or NotPossFlag
        ' is set, zonal means replace the result.
        If NotPossFlag Or ghi(12) = -999 Then
            ZonalMean_GH()
            NStatGhFlag = d
        End If

        Exit Sub

L18:
        ' Zonale Mittelwerte, positive Monatswerte bleiben erhalten
        ReDim savedGhi(11)
        ' Counts the months that had positive interpolated values before they are overwritten for
        ' ZonalMean_GH.
        nPositiveMonths = 0
        For j1 = 0 To 11
            savedGhi(j1) = ghi(j1)
            If ghi(j1) > 0 Then nPositiveMonths = nPositiveMonths + 1
            ghi(j1) = -999
        Next j1

        ' Called with every month set to -999; the saved values are merged back in afterwards.
        ZonalMean_GH()

        ghi(12) = 0
        For j1 = 0 To 11
            ' Interpolated months above 2 override the zonal means, and the annual mean is
            ' recomputed over all 12 months.
            If savedGhi(j1) > 2 Then ghi(j1) = savedGhi(j1)
            ghi(12) += ghi(j1)
        Next j1
        ghi(12) /= 12

        ' With fewer than seven positive interpolated months, the result counts as purely zonal,
        ' so the nearest-station outputs are reset.
        If nPositiveMonths < 7 Then
            nearestGh = 20000
            NearestStationGh(0) = CStr(0)
            NStatGhFlag = 0
        End If

    End Sub

End Module
