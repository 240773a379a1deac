' Estimates the twelve monthly mean temperatures and the annual mean for the current site
' (latitude, longitude, altitude) and writes them into tti. Stations come from a lat/lon box
' around the site, which is widened step by step (200, 300, 500, 1000, 2000, 3000 km search
' radius). If too few stations are found, it switches to other tables and starts over. Up to six
' of the nearest valid stations are weighted by distance. Their values are corrected for altitude
' and for a per-month terrain-class offset taken from the ala table. If a station lies within 1 km
' its values are copied directly, and if nothing is found ZonalMean_TT is the fallback.
Partial Public Module InterPolation


#Region "   Temperature"

#Region "   Temperatur Grid"

    ''' <summary>
    ''' Reads module state (latitude, longitude, latrad, lonrad, altitude, lokal, Period_Adaption)
    ''' and writes tti(0..12), nearestTa, NearestStationTa and NStatTaFlag. It may also set
    ''' Period_Adaption to 0 for later callers.
    ''' </summary>
    Friend Sub TaInterPolGeo_tmy3usa()
        Dim entf, tInVal As Single
        Dim nAnzWerte, anzahl, i, j, m, w, l, k As Short
        Dim minlat, maxlat As Short
        Dim minlon, maxlon As Short
        Dim alfarad, lambdarad, c1, c2, c3, c4, c5, c6, c7, c8, c9, alpha As Single
        Dim tividx(6) As Short
        ' The *121 arrays collect every candidate station inside the current radius. The loop
        ' below stops adding at 121 entries, so index 120 is the last one used.
        Dim tem121(120) As Short, tot121(120) As String, entf121(120) As Single, untiefe121(120) As Short
        Dim alfa121(120) As Single, lambda121(120) As Single, gefaktor(120) As Short
        ' Offset table indexed by (month 0..11, terrain class 0..10). It is refilled on every
        ' call, so Static only keeps the storage and no values carry over between calls.
        Static ala(11, 10) As Single
        Dim owmostr(120) As String, entfw(6) As Single, alfaw(120) As Single, untiefe(120) As Short, lambdaw(6) As Single
        Dim lidx(6) As Single, gefaktor1(120) As Short, ta_pred(5) As Single
        Dim selStat As DataRow()
        Dim em_act, mk, entf_fakt, minentf, minHdiff, lonSpan, faktor As Single
        Dim taw_pred(,) As Single = New Single(11, 10) {}

        ' Class 0 is zero in every month, so a station or site with class 0 gets no terrain
        ' offset.
        ala(0, 0) = 0
        ala(1, 0) = 0
        ala(2, 0) = 0
        ala(3, 0) = 0
        ala(4, 0) = 0
        ala(5, 0) = 0
        ala(6, 0) = 0
        ala(7, 0) = 0
        ala(8, 0) = 0
        ala(9, 0) = 0
        ala(10, 0) = 0
        ala(11, 0) = 0
        ' Each following block fills one class column for January to December in
        ' northern-hemisphere month order. Southern sites read it shifted by six months further
        ' down.
        ala(0, 1) = 1.8
        ala(1, 1) = 1.5
        ala(2, 1) = 1.2
        ala(3, 1) = 1
        ala(4, 1) = 0.8
        ala(5, 1) = 0.6
        ala(6, 1) = 0.8
        ala(7, 1) = 0.8
        ala(8, 1) = 1.1
        ala(9, 1) = 1.4
        ala(10, 1) = 1.7
        ala(11, 1) = 1.7
        ala(0, 2) = 0.3
        ala(1, 2) = 0.3
        ala(2, 2) = 0.2
        ala(3, 2) = 0.2
        ala(4, 2) = 0.2
        ala(5, 2) = 0.2
        ala(6, 2) = 0.1
        ala(7, 2) = 0.1
        ala(8, 2) = 0.1
        ala(9, 2) = 0.2
        ala(10, 2) = 0.2
        ala(11, 2) = 0.2
        ala(0, 3) = -1.6
        ala(1, 3) = -0.7
        ala(2, 3) = -0.5
        ala(3, 3) = -0.4
        ala(4, 3) = -0.4
        ala(5, 3) = -0.3
        ala(6, 3) = -0.3
        ala(7, 3) = -0.2
        ala(8, 3) = -0.2
        ala(9, 3) = -0.4
        ala(10, 3) = -0.7
        ala(11, 3) = -1.2
        ala(0, 4) = 1.2
        ala(1, 4) = 0.8
        ala(2, 4) = 0
        ala(3, 4) = -0.5
        ala(4, 4) = -0.7
        ala(5, 4) = -0.7
        ala(6, 4) = -0.4
        ala(7, 4) = -0.1
        ala(8, 4) = 0.4
        ala(9, 4) = 0.6
        ala(10, 4) = 0.7
        ala(11, 4) = 1.1
        ala(0, 5) = 1.1
        ala(1, 5) = 1
        ala(2, 5) = 0.8
        ala(3, 5) = 0.8
        ala(4, 5) = 0.8
        ala(5, 5) = 0.8
        ala(6, 5) = 0.8
        ala(7, 5) = 0.9
        ala(8, 5) = 0.9
        ala(9, 5) = 0.9
        ala(10, 5) = 1.1
        ala(11, 5) = 1.2
        ala(0, 6) = 3.4
        ala(1, 6) = 2.9
        ala(2, 6) = 1.9
        ala(3, 6) = 1.3
        ala(4, 6) = 1.3
        ala(5, 6) = 1.3
        ala(6, 6) = 1.5
        ala(7, 6) = 1.7
        ala(8, 6) = 1.8
        ala(9, 6) = 2.1
        ala(10, 6) = 2.8
        ala(11, 6) = 3.7
        ala(0, 7) = 1.8
        ala(1, 7) = 1.6
        ala(2, 7) = 1.1
        ala(3, 7) = 1
        ala(4, 7) = 1
        ala(5, 7) = 0.7
        ala(6, 7) = 0.9
        ala(7, 7) = 1
        ala(8, 7) = 1
        ala(9, 7) = 1.2
        ala(10, 7) = 1.6
        ala(11, 7) = 2.1
        ala(0, 8) = 0.9
        ala(1, 8) = 0.8
        ala(2, 8) = 0.6
        ala(3, 8) = 0.5
        ala(4, 8) = 0.4
        ala(5, 8) = 0.4
        ala(6, 8) = 0.3
        ala(7, 8) = 0.4
        ala(8, 8) = 0.4
        ala(9, 8) = 0.6
        ala(10, 8) = 0.7
        ala(11, 8) = 0.9
        ala(0, 9) = 1.7
        ala(1, 9) = 0.5
        ala(2, 9) = 1
        ala(3, 9) = 0.7
        ala(4, 9) = 0.7
        ala(5, 9) = 0.7
        ala(6, 9) = 0.8
        ala(7, 9) = 0.9
        ala(8, 9) = 0.9
        ala(9, 9) = 1.1
        ala(10, 9) = 1.4
        ala(11, 9) = 1.9
        ala(0, 10) = -3.9
        ala(1, 10) = -2.8
        ala(2, 10) = -1.7
        ala(3, 10) = -0.4
        ala(4, 10) = -0.4
        ala(5, 10) = -0.3
        ala(6, 10) = -0.3
        ala(7, 10) = -0.2
        ala(8, 10) = -0.2
        ala(9, 10) = -1
        ala(10, 10) = -2.2
        ala(11, 10) = -3.8

        ' NotPossFlag is cleared here and is only tested after the Try block. Nothing in this
        ' method sets it again, so the test depends on other code.
        NotPossFlag = 0

        Try
            Dim sql_tt_MN70 As String = "SELECT * FROM temperature_tmy3"
            Dim sql_si_MN70 As String = "SELECT * FROM mn70_tmy3"
            Dim selectstr As String
            Dim sortstr As String
            Dim usedRows() As DataRow
            Dim dbTemp As DataTable
            Dim dbStat As Object
            Dim nrows As Integer
            Dim w_range As Single
            Dim repeat1Flag As Boolean = False
            Const IstWert = -999
' Restart point. Each pass reloads both tables, resets tti(12) and rebuilds the first 200 km box.
' Jumps back here change the SQL strings first, so later passes read different tables.
repeatZone:
            If repeat1Flag = True Then
                sql_si_MN70 = "SELECT * FROM mn80xt_stations"
                ' repeat1Flag is only set right after Period_Adaption was forced to 0, so on that
                ' path the mn80xt_tt_6190 table is the one chosen.
                If Period_Adaption = 0 Then
                    sql_tt_MN70 = "SELECT * FROM mn80xt_tt_6190"
                ElseIf Period_Adaption = 1 Then
                    sql_tt_MN70 = "SELECT * FROM mn80xt_tt_0019"
                Else
                    sql_tt_MN70 = "SELECT * FROM mn80xt_tt_0019"
                End If
            End If
            ' Station positions (lat, lon, alt) and monthly values tt1..tt12 are all filtered out
            ' of dbTemp. dbStat is used only to look up the Lokaldb class per wmonr.
            dbTemp = dbHelper.GetDataTable(sql_tt_MN70, "data")
            dbStat = dbHelper.GetDataTable(sql_si_MN70, "stations") 'Speicher reservieren für Temperaturverlauf
            ' The annual sum is reset before any monthly values are added, including on every
            ' restart.
            tti(12) = 0
            w_range = 200
            ' The first box is ±2 degrees of latitude. Longitude is widened by 1/cos(latitude) so
            ' the box keeps roughly the same ground width, e.g. at 60° latitude cos is 0.5 and the
            ' span is ±4 degrees.
            minlat = CType(Math.Round(latitude - 2, 0), Short)
            maxlat = CType(Math.Round(latitude + 2, 0), Short)
            ' Near the poles cos(latrad) approaches zero. The guard avoids a huge or infinite span
            ' and caps it at 179 degrees.
            If Math.Cos(latrad) > 0.01 Then
                lonSpan = CType(Math.Round(2.0 / Math.Cos(latrad), 0), Single)
                If lonSpan > 179 Then lonSpan = 179
            Else
                lonSpan = 179
            End If
            minlon = CType(Math.Round(longitude - lonSpan, 0), Short)
            maxlon = CType(Math.Round(longitude + lonSpan, 0), Short)
            ' Bounds that run past ±180 are wrapped back into range. After wrapping minlon can
            ' exceed maxlon, which marks a box that crosses the dateline.
            If maxlon > 180 Then maxlon = CType(maxlon - 360, Short)
            If minlon < -180 Then minlon = CType(minlon + 360, Short)
            ' Example: longitude 179 with span 2 gives 177 and 181→-179. Since 177 > -179, the
            ' filter becomes lon > 177 or lon < -179.
            If minlon > maxlon Then
                sql_si_MN70 = "lat > " & minlat & " and lat < " & maxlat & " and (lon > " & minlon & " or lon < " & maxlon & ")" 'Länge
            Else
                sql_si_MN70 = "lat > " & minlat & " and lat < " & maxlat & " and lon > " & minlon & " and lon < " & maxlon
            End If
            selectstr = sql_si_MN70
            sortstr = "wmonr DESC"
            ' The DataTable.Select filter uses strict < and > against whole degrees. Stations
            ' lying exactly on a rounded bound are excluded.
            usedRows = dbTemp.Select(selectstr, sortstr, DataViewRowState.CurrentRows)

            ' With at most one station in the 200 km box, the tmy3 table is swapped for
            ' mn80xt_tt_0019 and the whole search restarts. Other tables skip straight to the 500
            ' km box.
            If usedRows.Length <= 1 Then
                If sql_tt_MN70 = "SELECT * FROM temperature_tmy3" Then
                    sql_tt_MN70 = "SELECT * FROM mn80xt_tt_0019"
                    sql_si_MN70 = "SELECT * FROM mn80xt_stations"
                    GoTo repeatZone
                Else
                    GoTo Schritt2
                End If
            End If
            ' More than ten candidates at 200 km is enough to go to selection. Two to ten fall
            ' through to the 300 km box.
            If usedRows.Length > 10 Then GoTo Auswahl 'more than 10 stations
' Also reached from the selection step when fewer than three stations survived at 200 km.
Schritt1: 'try with another w_range
            w_range = 300
            minlat = CType(Math.Round(latitude - 3, 0), Short)
            maxlat = CType(Math.Round(latitude + 3, 0), Short)
            If Math.Cos(latrad) > 0.01 Then
                lonSpan = CType(Math.Round(3.0 / Math.Cos(latrad), 0), Single)
                If lonSpan > 179 Then lonSpan = 179
            Else
                lonSpan = 179
            End If
            minlon = CType(Math.Round(longitude - lonSpan, 0), Short)
            maxlon = CType(Math.Round(longitude + lonSpan, 0), Short)
            If maxlon > 180 Then maxlon = CType(maxlon - 360, Short)
            If minlon < -180 Then minlon = CType(minlon + 360, Short)
            If minlon > maxlon Then
                sql_si_MN70 = "lat > " & minlat & " and lat < " & maxlat & " and (lon > " & minlon & " or lon < " & maxlon & ")" 'Länge
            Else
                sql_si_MN70 = "lat > " & minlat & " and lat < " & maxlat & " and lon > " & minlon & " and lon < " & maxlon
            End If
            selectstr = sql_si_MN70
            sortstr = "wmonr DESC"
            usedRows = dbTemp.Select(selectstr, sortstr, DataViewRowState.CurrentRows)

            ' With ten or fewer at 300 km, the tmy3 table is exchanged for the temperature table
            ' and the search restarts. Any other table moves on to the 500 km box.
            If usedRows.Length <= 10 Then
                If sql_tt_MN70 = "SELECT * FROM temperature_tmy3" Then
                    sql_tt_MN70 = "SELECT * FROM temperature"
                    sql_si_MN70 = "SELECT * FROM mn80xt_stations"
                    GoTo repeatZone
                Else
                    GoTo Schritt2
                End If
            End If
            GoTo Auswahl
' Entered directly when earlier steps gave up. For any other table it is also where fewer than
' three survivors at 300 km lead.
Schritt2: 'try with another w_range
            w_range = 500
            minlat = CType(Math.Round(latitude - 5, 0), Short)
            maxlat = CType(Math.Round(latitude + 5, 0), Short)
            If Math.Cos(latrad) > 0.01 Then
                lonSpan = CType(Math.Round(5.0 / Math.Cos(latrad), 0), Single)
                If lonSpan > 179 Then lonSpan = 179
            Else
                lonSpan = 179
            End If
            minlon = CType(Math.Round(longitude - lonSpan, 0), Short)
            maxlon = CType(Math.Round(longitude + lonSpan, 0), Short)
            If maxlon > 180 Then maxlon = CType(maxlon - 360, Short)
            If minlon < -180 Then minlon = CType(minlon + 360, Short)
            If minlon > maxlon Then
                sql_si_MN70 = "lat > " & minlat & " and lat < " & maxlat & " and (lon > " & minlon & " or lon < " & maxlon & ")" 'Länge
            Else
                sql_si_MN70 = "lat > " & minlat & " and lat < " & maxlat & " and lon > " & minlon & " and lon < " & maxlon
            End If
            selectstr = sql_si_MN70
            sortstr = "wmonr DESC"
            usedRows = dbTemp.Select(selectstr, sortstr, DataViewRowState.CurrentRows)

            ' Each wider box is only tried while the previous one held ten or fewer rows.
            ' Otherwise execution continues to selection with the current w_range.
            If usedRows.Length <= 10 Then
Schritt3: 'try with another w_range
                w_range = 1000
                minlat = CType(Math.Round(latitude - 10, 0), Short)
                maxlat = CType(Math.Round(latitude + 10, 0), Short)
                If Math.Cos(latrad) > 0.01 Then
                    lonSpan = CType(Math.Round(10.0 / Math.Cos(latrad), 0), Single)
                    If lonSpan > 179 Then lonSpan = 179
                Else
                    lonSpan = 179
                End If
                minlon = CType(Math.Round(longitude - lonSpan, 0), Short)
                maxlon = CType(Math.Round(longitude + lonSpan, 0), Short)
                If maxlon > 180 Then maxlon = CType(maxlon - 360, Short)
                If minlon < -180 Then minlon = CType(minlon + 360, Short)
                If minlon > maxlon Then
                    sql_si_MN70 = "lat > " & minlat & " and lat < " & maxlat & " and (lon > " & minlon & " or lon < " & maxlon & ")" 'Länge
                Else
                    sql_si_MN70 = "lat > " & minlat & " and lat < " & maxlat & " and lon > " & minlon & " and lon < " & maxlon
                End If
                selectstr = sql_si_MN70
                sortstr = "wmonr DESC"
                usedRows = dbTemp.Select(selectstr, sortstr, DataViewRowState.CurrentRows)

                ' The 2000 km step, like 1000 and 3000, can also be entered by jumping from the
                ' empty-result handling after selection.
                If usedRows.Length <= 10 Then
Schritt4: 'try with another w_range
                    w_range = 2000
                    minlat = CType(Math.Round(latitude - 20, 0), Short)
                    maxlat = CType(Math.Round(latitude + 20, 0), Short)
                    If Math.Cos(latrad) > 0.01 Then
                        lonSpan = CType(Math.Round(20.0 / Math.Cos(latrad), 0), Single)
                        If lonSpan > 179 Then lonSpan = 179
                    Else
                        lonSpan = 179
                    End If
                    minlon = CType(Math.Round(longitude - lonSpan, 0), Short)
                    maxlon = CType(Math.Round(longitude + lonSpan, 0), Short)
                    If maxlon > 180 Then maxlon = CType(maxlon - 360, Short)
                    If minlon < -180 Then minlon = CType(minlon + 360, Short)
                    If minlon > maxlon Then
                        sql_si_MN70 = "lat > " & minlat & " and lat < " & maxlat & " and (lon > " & minlon & " or lon < " & maxlon & ")" 'Länge
                    Else
                        sql_si_MN70 = "lat > " & minlat & " and lat < " & maxlat & " and lon > " & minlon & " and lon < " & maxlon
                    End If
                    selectstr = sql_si_MN70
                    sortstr = "wmonr DESC"
                    usedRows = dbTemp.Select(selectstr, sortstr, DataViewRowState.CurrentRows)

                    '*******************************
                    If usedRows.Length <= 10 Then
' Largest box, ±30 degrees. Whatever it returns goes to selection, and an empty result there leads
' to the no-station path.
Schritt5: 'try with another w_range
                        w_range = 3000
                        minlat = CType(Math.Round(latitude - 30, 0), Short)
                        maxlat = CType(Math.Round(latitude + 30, 0), Short)
                        If Math.Cos(latrad) > 0.01 Then
                            lonSpan = CType(Math.Round(30.0 / Math.Cos(latrad), 0), Single)
                            If lonSpan > 179 Then lonSpan = 179
                        Else
                            lonSpan = 179
                        End If
                        minlon = CType(Math.Round(longitude - lonSpan, 0), Short)
                        maxlon = CType(Math.Round(longitude + lonSpan, 0), Short)
                        If maxlon > 180 Then maxlon = CType(maxlon - 360, Short)
                        If minlon < -180 Then minlon = CType(minlon + 360, Short)
                        If minlon > maxlon Then
                            sql_si_MN70 = "lat > " & minlat & " and lat < " & maxlat & " and (lon > " & minlon & " or lon < " & maxlon & ")" 'Länge
                        Else
                            sql_si_MN70 = "lat > " & minlat & " and lat < " & maxlat & " and lon > " & minlon & " and lon < " & maxlon
                        End If
                        selectstr = sql_si_MN70
                        sortstr = "wmonr DESC"
                        usedRows = dbTemp.Select(selectstr, sortstr, DataViewRowState.CurrentRows)
                    End If
                End If
            End If
' Computes an effective distance for each row in usedRows. It keeps the rows closer than w_range
' whose tt3 value is above -990.
Auswahl:
            nAnzWerte = 0
            If usedRows.Length > 0 Then
                nrows = -1
                Do Until nrows = usedRows.Length - 1
                    nrows = nrows + 1
                    ' entf defaults to w_range, so a row with a null fifth column never counts as
                    ' inside the radius.
                    entf = w_range
                    If IsDBNull(usedRows(nrows).Item(4)) = False Then
                        alfarad = DGTORD * CSng(usedRows(nrows).Item("lat"))
                        lambdarad = DGTORD * CSng(usedRows(nrows).Item("lon"))
                        c2 = Math.Sin(lambdarad)
                        c8 = Math.Cos(lambdarad)
                        c1 = Math.Sin(lonrad)
                        c7 = Math.Cos(lonrad)
                        c4 = Math.Sin(alfarad)
                        c5 = Math.Cos(alfarad)
                        c3 = Math.Sin(latrad)
                        c6 = Math.Cos(latrad)
                        ' c9 is the straight-line chord between the two points on a unit sphere,
                        ' built from their Cartesian coordinates.
                        c9 = Math.Sqrt((c5 * c2 - c6 * c1) ^ 2 + (c5 * c8 - c6 * c7) ^ 2 + (c4 - c3) ^ 2)
                        ' Converts the chord to the central angle in radians: angle =
                        ' 2·asin(chord/2).
                        alpha = 2 * Math.Asin(c9 / 2)
                        If (alpha < 0) Then alpha = -alpha
                        If alpha > Math.PI / 2 Then alpha = alpha - Math.PI / 2
                        ' The distance is penalised by latitude difference in degrees, more so
                        ' where sines of the latitudes are positive. Example: site at 40°, station
                        ' at 41° gives 1 + 0.3·1·(1 + 0.65) ≈ 1.49.
                        faktor = 1 + 0.3 * Math.Abs(latrad - alfarad) * RDTODG * (1 + (c4 + c3) / 2)
                        ' Great-circle km (Earth radius 6378) is combined with 0.4 times the
                        ' altitude difference. Example: 1° apart is about 111.3 km; with 100 m
                        ' height difference that gives sqrt(111.3² + 40²) ≈ 118.3, times 1.49 ≈
                        ' 177. That fits the 200 km radius.
                        entf = faktor * Math.Sqrt((alpha * 6378) ^ 2 + (0.4 * (usedRows(nrows).Item("alt") - altitude)) ^ 2)
                        If entf < w_range Then
                            ' The tt3 column serves as a validity probe. tInVal is not reset per
                            ' row, so a row outside the radius is judged by the last value read.
                            tInVal = usedRows(nrows).Item("tt3")
                        End If
                    End If
                    ' A station within 1 km is taken alone. The search ends and its monthly values
                    ' are copied unchanged at Naechste.
                    If entf <= 1 And tInVal > -990 Then
                        '***********nearest Station
                        '********************************
                        owmostr(0) = usedRows(nrows).Item("wmonr")
                        entfw(0) = entf 'dist_km
                        alfaw(0) = usedRows(nrows).Item("lat")
                        untiefe(0) = usedRows(nrows).Item("alt")
                        lambdaw(0) = usedRows(nrows).Item("lon")
                        nAnzWerte = 1
                        gefaktor(0) = 0
                        gefaktor1(0) = gefaktor(0)
                        GoTo Naechste
                    ElseIf entf < w_range And tInVal > -990 And nAnzWerte < 121 Then
                        nAnzWerte = nAnzWerte + 1
                        tot121(nAnzWerte - 1) = usedRows(nrows).Item("wmonr")
                        entf121(nAnzWerte - 1) = entf
                        alfa121(nAnzWerte - 1) = usedRows(nrows).Item("lat")
                        untiefe121(nAnzWerte - 1) = usedRows(nrows).Item("alt")
                        lambda121(nAnzWerte - 1) = usedRows(nrows).Item("lon")
                        gefaktor(nAnzWerte - 1) = 0
                    End If
                Loop
            End If

            ' Nothing usable found: small radii jump to the next larger box. At 1000 km and above,
            ' a first miss with Period_Adaption = 1 switches to the mn80xt tables and restarts. A
            ' miss at 3000 km ends at Entfernung.
            If nAnzWerte = 0 Then
                Select Case w_range
                    Case 200 To 300
                        GoTo Schritt2 ' w_range = 500
                    Case 500
                        GoTo Schritt3 'w_range = 1000
                    Case 1000
                        If nAnzWerte = 0 Then
                            ' Period_Adaption is set to 0 before the restart, so this fallback
                            ' happens once per call and the change stays visible to the rest of
                            ' the program.
                            If Period_Adaption = 1 Then
                                Period_Adaption = 0
                                repeat1Flag = True
                                GoTo repeatZone
                            Else
                                GoTo Schritt4  'w_range = 2000
                            End If
                        End If
                    Case 2000
                        If nAnzWerte = 0 Then
                            If Period_Adaption = 1 Then
                                Period_Adaption = 0
                                repeat1Flag = True
                                GoTo repeatZone
                            Else
                                GoTo Schritt5  'w_range = 3000
                            End If
                        End If
                    Case 3000
                        If nAnzWerte = 0 Then
                            If Period_Adaption = 1 Then
                                Period_Adaption = 0
                                repeat1Flag = True
                                GoTo repeatZone
                            Else
                                GoTo Entfernung  'keine Station verfügbar
                            End If
                        End If
                End Select
            End If

            ' One or two stations at 200 or 300 km are too few, so the box is widened. From 500 km
            ' upward even a single station is accepted.
            If nAnzWerte < 3 Then
                Select Case w_range
                    Case 200
                        GoTo Schritt1
                    Case 300
                        GoTo Schritt2
                End Select
            End If
            Dim temp_entf() As Single, temp_tot() As String, l_idx As Short
            ' With six or more candidates, distances and ids are sorted together by distance. The
            ' other attributes are then put in the same order.
            If nAnzWerte > 5 Then
                ReDim temp_entf(nAnzWerte - 1)
                ReDim temp_tot(nAnzWerte - 1)
                Array.Copy(entf121, temp_entf, nAnzWerte)
                Array.Copy(tot121, temp_tot, nAnzWerte)
                Array.Sort(temp_entf, temp_tot)
                For i = 0 To nAnzWerte - 1
                    ' Attributes are found again by station id. If the same wmonr appears twice,
                    ' both positions take the first entry's altitude and latitude.
                    l_idx = CType(Array.IndexOf(tot121, temp_tot(i)), Short)
                    untiefe(i) = untiefe121(l_idx)
                    alfaw(i) = alfa121(l_idx)
                    gefaktor1(i) = gefaktor(l_idx)
                Next

                ' Only the six nearest are kept, matching the six slots of entfw, lidx and tividx.
                If nAnzWerte > 6 Then
                    nAnzWerte = 6
                End If
                Array.Copy(temp_entf, entfw, nAnzWerte)
                Array.Copy(temp_tot, owmostr, nAnzWerte)
            ElseIf nAnzWerte > 0 Then
                Array.Copy(entf121, entfw, nAnzWerte)
                Array.Copy(tot121, owmostr, nAnzWerte)
                Array.Copy(untiefe121, untiefe, nAnzWerte)
                Array.Copy(alfa121, alfaw, nAnzWerte)
                Array.Copy(gefaktor, gefaktor1, nAnzWerte)

            End If
            ' Looks up each station's Lokaldb value by wmonr for the terrain class. If no station
            ' row matches, lidx keeps its initial 0.
            For i = 0 To nAnzWerte - 1
                If gefaktor1(i) = 0 Then
                    selectstr = "wmonr = " & owmostr(i)
                    sortstr = "wmonr DESC"
                    selStat = dbStat.Select(selectstr, sortstr, DataViewRowState.CurrentRows)

                    If selStat.Length > 0 Then
                        lidx(i) = CSng(selStat(0).Item("Lokaldb"))
                    End If
                Else
                    lidx(i) = 0
                End If
            Next
            '*************INTERPOLATION DER TEMPERATUR**************
            KaTi = GetLage(lokal, altitude)
            ' Per month: gather each station's value and class, compute the weights, then form a
            ' weighted mean of offset- and altitude-corrected values. The target's own class
            ' offset is added back (KaTi is the target's class from GetLage).
            For m = 0 To 11
                w = 0
                mk = 0
                For j = 0 To nAnzWerte - 1
                    ta_pred(j) = IstWert
                    ' tividx is recomputed every month but depends only on the station, so it is
                    ' the same each month.
                    tividx(j) = GetLage(lidx(j), untiefe(j))
                    selectstr = "wmonr = " & owmostr(j)
                    sortstr = "wmonr DESC"
                    selStat = dbTemp.Select(selectstr, sortstr, DataViewRowState.CurrentRows)

                    If selStat.Length > 0 Then
                        ta_pred(j) = CSng(selStat(0).Item("tt" & (m + 1)))
                    Else
                        ta_pred(j) = IstWert
                    End If
                    ' Weight is (1 − d)²/d² with d = distance/w_range. Example: d = 0.25 gives 9,
                    ' d = 0.5 gives 1, d = 0.75 about 0.11. Since entf < w_range, d stays below 1
                    ' and every weight is positive.
                    entf_fakt = entfw(j) / w_range
                    If ta_pred(j) > -100 And entf_fakt > 0 Then
                        mk = mk + (1 - entf_fakt) ^ 2 / entf_fakt ^ 2
                    End If
                Next
                ' minHdiff becomes the smallest height of the site above any station within 1.5×
                ' the nearest distance. Starting at 2000, it chooses the lapse rate below.
                minHdiff = 2000
                Dim hv() As Single
                ' For one to five stations the ids are sorted by distance into NearestStationTa
                ' and the smallest distance is taken. With six the lists are already sorted.
                If nAnzWerte < 6 And nAnzWerte > 0 Then
                    ReDim hv(nAnzWerte - 1)
                    Array.Copy(owmostr, NearestStationTa, nAnzWerte)
                    Array.Copy(entfw, hv, nAnzWerte)
                    Array.Sort(hv, NearestStationTa)
                    minentf = hv(0)
                ElseIf nAnzWerte > 0 Then
                    minentf = entfw(0)
                    For i = 0 To 5
                        NearestStationTa(i) = owmostr(i)
                    Next
                Else
                    ' With no stations, nearestTa reports 10000 and the first three names are
                    ' cleared.
                    minentf = 10000
                    NearestStationTa(0) = ""
                    NearestStationTa(1) = ""
                    NearestStationTa(2) = ""
                End If
                nearestTa = minentf
                For i = 0 To nAnzWerte - 1
                    If entfw(i) < minentf * 1.5 Then
                        If altitude - untiefe(i) < minHdiff Then minHdiff = altitude - untiefe(i)
                    End If
                Next
                em_act = 0
                l = 0
                For i = 0 To nAnzWerte - 1
                    entf_fakt = entfw(i) / w_range
                    'TT Startschätzung saisonal und orographisch --> alle Stationen
                    If tividx(i) > 0 Then
                        ' Hemisphere is taken from the station's own latitude. Southern stations
                        ' read the row six months on, e.g. January (0) uses row 6.
                        If alfaw(i) >= 0 Then
                            taw_pred(m, tividx(i)) = ala(m, tividx(i))
                        Else
                            k = CType((m + 6) Mod 12, Short)
                            taw_pred(m, tividx(i)) = ala(k, tividx(i))
                        End If
                        ' Class 4 gets no offset between 10°S and 10°N.
                        If tividx(i) = 4 And (alfaw(i) < 10 And alfaw(i) > -10) Then 'nur JWB-Bereich
                            taw_pred(m, tividx(i)) = 0
                        End If
                    End If
                    If ta_pred(i) > -100 And entf_fakt > 0 Then
                        ' If all nearby stations lie more than 200 m below the site, values are
                        ' shifted by 0.005 per metre, otherwise by 0.001. Example: a station 300 m
                        ' lower is lowered by 1.5 with the first rate.
                        If minHdiff > 200 Then
                            em_act = em_act + (ta_pred(i) - taw_pred(m, tividx(i)) + (untiefe(i) - altitude) * 0.005) * ((1 - entf_fakt) ^ 2 / entf_fakt ^ 2)
                        Else
                            em_act = em_act + (ta_pred(i) - taw_pred(m, tividx(i)) + (untiefe(i) - altitude) * 0.001) * ((1 - entf_fakt) ^ 2 / entf_fakt ^ 2)
                        End If
                    End If
                Next
                ' The target's class offset follows the same hemisphere and class 4 rules, using
                ' the site latitude.
                If KaTi > 0 Then
                    If latitude >= 0 Then
                        taw_pred(m, KaTi) = ala(m, KaTi)
                    Else
                        k = CType((m + 6) Mod 12, Short)
                        taw_pred(m, KaTi) = ala(k, KaTi)
                    End If
                    If KaTi = 4 And (latitude <= 10 And latitude >= -10) Then 'nur JWB-Bereich
                        taw_pred(m, KaTi) = 0
                    End If
                End If

                ' A first station under 1 km with a value above -80 is used directly instead of
                ' the weighted mean.
                If entfw(0) < 1 And ta_pred(0) > -80 Then
                    tInVal = ta_pred(0)
                Else
                    ' The weighted mean is Σ(weight·corrected value)/Σweight plus the site's class
                    ' offset. Without any weight the month is -999.
                    If mk > 0 Then
                        tInVal = em_act / mk + taw_pred(m, KaTi)
                    Else
                        tInVal = IstWert
                    End If
                End If
                ' Months are rounded to one decimal and the annual mean is computed from the
                ' rounded values.
                tti(m) = Math.Round(tInVal, 1)
                anzahl = nAnzWerte
                tti(12) = tti(12) + tti(m)
            Next
            ' If any month is -999, the mean is pulled far down but is only exactly -999 when all
            ' twelve are -999.
            tti(12) = tti(12) / 12
            ' On this path the flag holds the number of stations used (1 to 6), and the method
            ' returns without the zonal fallback check.
            NStatTaFlag = nAnzWerte
            Exit Sub

' Single-station path: monthly values of the station found within 1 km are copied as they are. A
' missing row gives -999 for that month.
Naechste:
            '***********nearest Station
            nearestTa = entfw(0)
            NearestStationTa(0) = owmostr(0)
            For m = 0 To 11
                selectstr = "wmonr = " & owmostr(0)
                sortstr = "wmonr DESC"
                selStat = dbTemp.Select(selectstr, sortstr, DataViewRowState.CurrentRows)
                If selStat.Length > 0 Then
                    tInVal = CSng(selStat(0).Item("tt" & (m + 1)))
                Else
                    tInVal = IstWert
                End If
                tti(m) = Math.Round(tInVal, 1)
                tti(12) = tti(12) + tti(m)
            Next
            tti(12) = tti(12) / 12
            ' 99 marks the single-station result. Execution leaves the Try block and reaches the
            ' fallback check below.
            NStatTaFlag = 99
        Catch ex As Exception
            ' The original message is kept only in a local. The caller receives a new exception
            ' with the text "109" after tti has been set to -999.
            Dim Errmesg As String = ex.Message
            For m = 0 To 12
                tti(m) = -999
            Next m
            NStatTaFlag = 99
            Throw New Exception("109")
        End Try
        ' Reached only after the single-station path, since the interpolation path returns inside
        ' the Try.
        NStatTaFlag = 99
        ' If all copied months were missing (mean exactly -999) or NotPossFlag is nonzero,
        ' ZonalMean_TT supplies the values and the flag is set to 0.
        If NotPossFlag Or tti(12) = -999 Then
            ZonalMean_TT()
            NStatTaFlag = 0
        End If
        Exit Sub

' No station in any box: everything is set to -999 before ZonalMean_TT is called. nearestTa 20000
' and station name "0" mark the absence of a station.
Entfernung:
        'keine Station verfügbar
        For m = 0 To 12
            tti(m) = -999
        Next m
        NearestStationTa(0) = CStr(0)
        ZonalMean_TT()
        NStatTaFlag = 0
        nearestTa = 20000

    End Sub


#End Region


#End Region

End Module
