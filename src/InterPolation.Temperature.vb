
' Estimates twelve monthly mean temperatures and their annual mean in tti for the point given by
' latitude, longitude, altitude, latrad and lonrad, using station climate rows from a table chosen
' by Period_Adaption. TaInterPolGeo widens a latitude/longitude search box in steps, with distance
' limits from 200 to 3000 km, until enough usable stations turn up, moving between the steps with
' GoTo labels, and then keeps the nearest six. A station within 1 km that has all six sampled
' months is copied directly. Otherwise each month is a distance-weighted mean of station values:
' each value has a month- and hemisphere-dependent situation correction from lageta removed, is
' shifted to the target altitude, and the target's own class correction KaTi is then added. When
' no station is found, or a month stays empty, ZonalMean_TT supplies the values, and NStatTaFlag
' records which path produced the result.
Partial Public Module InterPolation

''' <summary>
''' Reads the module-level inputs latitude, longitude, altitude, latrad, lonrad, lokal and
''' Period_Adaption, and writes tti(0..12), NStatTaFlag, nearestTa and NearestStationTa. tti must
''' hold at least 13 entries. Index 12 receives the annual mean.
''' </summary>
Friend Sub TaInterPolGeo()


        Dim Dist, tts, tts2, tt11, tt22, tt33, tt44 As Single
        Dim b, i, minlong As Int16
        Dim radlati, radloni, dloni, dlone, dlonj, dlonje, dlati, dlatj, Distemp, dist1, dist2, dist5 As Single
        Dim TtFak, MaxDist As Single
        Dim LageArr2(6) As Int16
        Dim c As Integer
        ' The candidate arrays hold up to 121 stations (indices 0 to 120), which matches the b <
        ' 121 guard when stations are accepted.
        Dim WmoArr(120) As String
        Dim LatArr(120) As Single
        Dim AltArr(120) As Int16
        Dim DistArr(120) As Single
        Dim LonArr(120) As Single
        Dim VorzArr(120) As Int16
        Dim WmoArrTtOut(120) As String
        ' Holds the sorted distances of the stations actually used. Only the first six slots are
        ' filled, because b is capped at 6 before the copy.
        Dim WmoArrTt(6) As Single 'Array der kleintmoeglichen Entfernunge
        Dim LatArrOut(120) As Single
        Dim AltArrOut(120) As Int16
        Dim LonArrOut(6) As Single
        Dim LokArrTt(6) As Single 'Array der kleintmoeglichen Entfernunge
        Dim VorzArrOut(120) As Int16
        ' Holds one month's value per selected station. Its last index, 5, matches the cap of six
        ' stations applied before interpolation.
        Dim TwerteTt(5) As Single
        Dim kaltemp, Score As Single
        Dim tt0 As Single = -999
        Dim selstring, orderstring As String
        Dim srStation, sr As DataRow()
        Dim sqlQuery As String
        Dim lonSpan, latFak As Single
        ' Holds, for the current month, the correction chosen for each situation class. Column 0
        ' is never written, so class 0 always reads 0.
        Dim lageTemp(11, 10) As Single
        ' Rows are the month index NePe (0 to 11) and columns are the situation class returned by
        ' GetLage (0 to 10). Although Static, every entry is reassigned on each call. Column 0 is
        ' all zeros, so class 0 gets no correction.
        Static lageta(11, 10) As Single
        Dim VcritikaliTt As Single
        Dim NePe, slotas As Int16
        lageta(0, 0) = 0
        lageta(1, 0) = 0
        lageta(2, 0) = 0
        lageta(3, 0) = 0
        lageta(4, 0) = 0
        lageta(5, 0) = 0
        lageta(6, 0) = 0
        lageta(7, 0) = 0
        lageta(8, 0) = 0
        lageta(9, 0) = 0
        lageta(10, 0) = 0
        lageta(11, 0) = 0

        'Lage-Ta 0-, 1.0-, 2.0-, Grad
        lageta(0, 1) = 1.8
        lageta(1, 1) = 1.5
        lageta(2, 1) = 1.2
        lageta(3, 1) = 1
        lageta(4, 1) = 0.8
        lageta(5, 1) = 0.6
        lageta(6, 1) = 0.8
        lageta(7, 1) = 0.8
        lageta(8, 1) = 1.1
        lageta(9, 1) = 1.4
        lageta(10, 1) = 1.7
        lageta(11, 1) = 1.7

        'Lage-Ta 0-, 1.0-, 2.0-Grad (stadt)
        lageta(0, 2) = 0.3
        lageta(1, 2) = 0.3
        lageta(2, 2) = 0.2
        lageta(3, 2) = 0.2
        lageta(4, 2) = 0.2
        lageta(5, 2) = 0.2
        lageta(6, 2) = 0.1
        lageta(7, 2) = 0.1
        lageta(8, 2) = 0.1
        lageta(9, 2) = 0.2
        lageta(10, 2) = 0.2
        lageta(11, 2) = 0.2

        lageta(0, 3) = -1.6
        lageta(1, 3) = -0.7
        lageta(2, 3) = -0.5
        lageta(3, 3) = -0.4
        lageta(4, 3) = -0.4
        lageta(5, 3) = -0.3
        lageta(6, 3) = -0.3
        lageta(7, 3) = -0.2
        lageta(8, 3) = -0.2
        lageta(9, 3) = -0.4
        lageta(10, 3) = -0.7
        lageta(11, 3) = -1.2

        'Lage-Grad Nordwesthanglage
        lageta(0, 4) = 1.2
        lageta(1, 4) = 0.8
        lageta(2, 4) = 0.0
        lageta(3, 4) = -0.5
        lageta(4, 4) = -0.7
        lageta(5, 4) = -0.7
        lageta(6, 4) = -0.4
        lageta(7, 4) = -0.1
        lageta(8, 4) = 0.4
        lageta(9, 4) = 0.6
        lageta(10, 4) = 0.7
        lageta(11, 4) = 1.1

        'Lage-Nordosthanglage
        lageta(0, 5) = 1.1
        lageta(1, 5) = 1.0
        lageta(2, 5) = 0.8
        lageta(3, 5) = 0.8
        lageta(4, 5) = 0.8
        lageta(5, 5) = 0.8
        lageta(6, 5) = 0.8
        lageta(7, 5) = 0.9
        lageta(8, 5) = 0.9
        lageta(9, 5) = 0.9
        lageta(10, 5) = 1.1
        lageta(11, 5) = 1.2

        'Lage- Gebirgskuppe (groß)
        lageta(0, 6) = 3.4
        lageta(1, 6) = 2.9
        lageta(2, 6) = 1.9
        lageta(3, 6) = 1.3
        lageta(4, 6) = 1.3
        lageta(5, 6) = 1.3
        lageta(6, 6) = 1.5
        lageta(7, 6) = 1.7
        lageta(8, 6) = 1.8
        lageta(9, 6) = 2.1
        lageta(10, 6) = 2.8
        lageta(11, 6) = 3.7

        'Lage- Gebirgshang
        lageta(0, 7) = 1.8
        lageta(1, 7) = 1.6
        lageta(2, 7) = 1.1
        lageta(3, 7) = 1.0
        lageta(4, 7) = 1.0
        lageta(5, 7) = 0.7
        lageta(6, 7) = 0.9
        lageta(7, 7) = 1.0
        lageta(8, 7) = 1.0
        lageta(9, 7) = 1.2
        lageta(10, 7) = 1.6
        lageta(11, 7) = 2.1

        'Lage- Gebirge
        lageta(0, 8) = 0.9
        lageta(1, 8) = 0.8
        lageta(2, 8) = 0.6
        lageta(3, 8) = 0.5
        lageta(4, 8) = 0.4
        lageta(5, 8) = 0.4
        lageta(6, 8) = 0.3
        lageta(7, 8) = 0.4
        lageta(8, 8) = 0.4
        lageta(9, 8) = 0.6
        lageta(10, 8) = 0.7
        lageta(11, 8) = 0.9

        'Lage- Talgrund
        lageta(0, 9) = 1.7
        lageta(1, 9) = 0.5
        lageta(2, 9) = 1.0
        lageta(3, 9) = 0.7
        lageta(4, 9) = 0.7
        lageta(5, 9) = 0.7
        lageta(6, 9) = 0.8
        lageta(7, 9) = 0.9
        lageta(8, 9) = 0.9
        lageta(9, 9) = 1.1
        lageta(10, 9) = 1.4
        lageta(11, 9) = 1.9

        'Lage- Senke (Steppe, offene Prärie)
        lageta(0, 10) = -3.9
        lageta(1, 10) = -2.8
        lageta(2, 10) = -1.7
        lageta(3, 10) = -0.4
        lageta(4, 10) = -0.4
        lageta(5, 10) = -0.3
        lageta(6, 10) = -0.3
        lageta(7, 10) = -0.2
        lageta(8, 10) = -0.2
        lageta(9, 10) = -1.0
        lageta(10, 10) = -2.2
        lageta(11, 10) = -3.8

        ' Cleared on every call. It is tested again at ZonalCheck.
        NotPossFlag = 0

        Dim minlat As Int16
        Dim maxlat As Int16
        Dim maxlong As Int16

        Try ' error mode


DbWasZu:
            ' Only Period_Adaption = 1 can fall back. When the mn80xt_tt_0019 table yields no
            ' usable station at the 1000, 2000 or 3000 km steps, the sub sets the global to 0 and
            ' restarts here with the other table. The change persists after return.
            If Period_Adaption = 0 Then
                sqlQuery = "SELECT * FROM mn80xt_tt_6190"
            ElseIf Period_Adaption = 1 Then
                sqlQuery = "SELECT * FROM mn80xt_tt_0019"
            Else
                sqlQuery = "SELECT * FROM mn80xt_tt_0019"
            End If
            Dim dataTable As DataTable
            ' This table supplies wmonr, lat, lon, alt and the monthly columns tt1 to tt12. The
            ' station table below supplies Lokaldb.
            dataTable = dbHelper.GetDataTable(sqlQuery, "data")

            sqlQuery = "SELECT * FROM mn80xt_stations"
            Dim dataTableStation As DataTable
            dataTableStation = dbHelper.GetDataTable(sqlQuery, "stations")

            'prepare max distance which we search and zones
            tti(12) = 0
            ' tti(12) collects the sum of the monthly values, so it is zeroed here. Because this
            ' line follows DbWasZu, a fallback restart also resets it.
            MaxDist = 200
            ' minlat, maxlat, minlong and maxlong are Int16, so the box edges are rounded to whole
            ' degrees.
            minlat = latitude - 2
            maxlat = latitude + 2
            ' The longitude half-width is divided by cos(lat) so the box spans a similar east-west
            ' distance at any latitude. Example: at latitude 60 the cosine is 0.5, giving
            ' round(2/0.5) = 4 degrees each side. Near the poles the cosine is at most 0.01, so
            ' the span becomes 179, nearly the whole circle, and the cap keeps the wrap below a
            ' full turn.
            If Math.Cos(latrad) > 0.01 Then
                lonSpan = Math.Round(2 / Math.Cos(latrad), 0)
                If lonSpan > 179 Then lonSpan = 179
            Else
                lonSpan = 179
            End If
            minlong = longitude - lonSpan
            If minlong < -180 Then minlong = minlong + 360
            maxlong = longitude + lonSpan
            If maxlong > 180 Then
                maxlong = maxlong - 360
            End If


            ' After wrapping, minlong > maxlong means the window crosses the antimeridian and needs
            ' OR. Example: longitude 178 with span 4 gives lon > 174 or lon < -178.
            If minlong > maxlong Then
                selstring = "lat > " & minlat & " and lat < " & maxlat & " and (lon > " & minlong & " or lon < " & maxlong & ")"
            Else
                selstring = "lat > " & minlat & " and lat < " & maxlat & " and lon > " & minlong & " and lon < " & maxlong
            End If

            ' Rows come sorted by wmonr descending. When more stations qualify than the 121 slots
            ' hold, this order decides which are kept.
            orderstring = "wmonr" & " " & "DESC"
            sr = dataTable.Select(selstring, orderstring, DataViewRowState.CurrentRows)


            ' This counts rows in the box, not usable stations. With 0 or 1 row the ±3 step is
            ' skipped and the search goes straight to ±5. More than 10 rows go directly to
            ' selection, and 2 to 10 rows try ±3 first.
            If sr.Length <= 1 Then GoTo ExpandZ2
            If sr.Length > 10 Then GoTo dbok

            'if not enough stations search with increased zones and distance
ExpandZ1:
            ' Each step pairs a box half-width in degrees with a MaxDist in km. The Select Case on
            ' MaxDist further down identifies the step just tried from these values, so they must
            ' stay distinct and match the Case values.
            MaxDist = 300
            minlat = latitude - 3
            maxlat = latitude + 3
            If Math.Cos(latrad) > 0.01 Then
                lonSpan = Math.Round(3 / Math.Cos(latrad), 0)
                If lonSpan > 179 Then lonSpan = 179
            Else
                lonSpan = 179
            End If
            minlong = longitude - lonSpan
            If minlong < -180 Then minlong = minlong + 360
            maxlong = longitude + lonSpan
            If maxlong > 180 Then
                maxlong = maxlong - 360
            End If

            If minlong > maxlong Then
                selstring = "lat > " & minlat & " and lat < " & maxlat & " and (lon > " & minlong & " or lon < " & maxlong & ")"
            Else
                selstring = "lat > " & minlat & " and lat < " & maxlat & " and lon > " & minlong & " and lon < " & maxlong
            End If

            orderstring = "wmonr" & " " & "DESC"
            sr = dataTable.Select(selstring, orderstring, DataViewRowState.CurrentRows)
            If sr.Length > 10 Then GoTo dbok
' The labels ending in "n" are the jump targets used after an empty result. Each sits just before
' the next wider step, so a jump there continues outward.
ExpandZ1n:


ExpandZ2:
            MaxDist = 500
            minlat = latitude - 5
            maxlat = latitude + 5
            If Math.Cos(latrad) > 0.01 Then
                lonSpan = Math.Round(5 / Math.Cos(latrad), 0)
                If lonSpan > 179 Then lonSpan = 179
            Else
                lonSpan = 179
            End If
            minlong = longitude - lonSpan
            If minlong < -180 Then minlong = minlong + 360
            maxlong = longitude + lonSpan
            If maxlong > 180 Then
                maxlong = maxlong - 360
            End If

            If minlong > maxlong Then
                selstring = "lat > " & minlat & " and lat < " & maxlat & " and (lon > " & minlong & " or lon < " & maxlong & ")"
            Else
                selstring = "lat > " & minlat & " and lat < " & maxlat & " and lon > " & minlong & " and lon < " & maxlong
            End If

            orderstring = "wmonr" & " " & "DESC"
            sr = dataTable.Select(selstring, orderstring, DataViewRowState.CurrentRows)
            If sr.Length > 10 Then GoTo dbok
ExpandZ2n:


ExpandZ3:
            MaxDist = 1000
            minlat = latitude - 10
            maxlat = latitude + 10
            If Math.Cos(latrad) > 0.01 Then
                lonSpan = Math.Round(10 / Math.Cos(latrad), 0)
                If lonSpan > 179 Then lonSpan = 179
            Else
                lonSpan = 179
            End If
            minlong = longitude - lonSpan
            If minlong < -180 Then minlong = minlong + 360
            maxlong = longitude + lonSpan
            If maxlong > 180 Then
                maxlong = maxlong - 360
            End If

            If minlong > maxlong Then
                selstring = "lat > " & minlat & " and lat < " & maxlat & " and (lon > " & minlong & " or lon < " & maxlong & ")"
            Else
                selstring = "lat > " & minlat & " and lat < " & maxlat & " and lon > " & minlong & " and lon < " & maxlong
            End If

            orderstring = "wmonr" & " " & "DESC"
            sr = dataTable.Select(selstring, orderstring, DataViewRowState.CurrentRows)
            If sr.Length > 10 Then GoTo dbok
ExpandZ3n:


ExpandZ4:
            MaxDist = 2000
            minlat = latitude - 20
            maxlat = latitude + 20
            If Math.Cos(latrad) > 0.01 Then
                lonSpan = Math.Round(20 / Math.Cos(latrad), 0)
                If lonSpan > 179 Then lonSpan = 179
            Else
                lonSpan = 179
            End If
            minlong = longitude - lonSpan
            If minlong < -180 Then minlong = minlong + 360
            maxlong = longitude + lonSpan
            If maxlong > 180 Then
                maxlong = maxlong - 360
            End If

            If minlong > maxlong Then
                selstring = "lat > " & minlat & " and lat < " & maxlat & " and (lon > " & minlong & " or lon < " & maxlong & ")"
            Else
                selstring = "lat > " & minlat & " and lat < " & maxlat & " and lon > " & minlong & " and lon < " & maxlong
            End If

            orderstring = "wmonr" & " " & "DESC"
            sr = dataTable.Select(selstring, orderstring, DataViewRowState.CurrentRows)
            If sr.Length > 10 Then GoTo dbok
ExpandZ4n:


ExpandZ5:
            MaxDist = 3000
            minlat = latitude - 30
            maxlat = latitude + 30
            If Math.Cos(latrad) > 0.01 Then
                lonSpan = Math.Round(30 / Math.Cos(latrad), 0)
                If lonSpan > 179 Then lonSpan = 179
            Else
                lonSpan = 179
            End If
            minlong = longitude - lonSpan
            If minlong < -180 Then minlong = minlong + 360
            maxlong = longitude + lonSpan
            If maxlong > 180 Then
                maxlong = maxlong - 360
            End If

            If minlong > maxlong Then
                selstring = "lat > " & minlat & " and lat < " & maxlat & " and (lon > " & minlong & " or lon < " & maxlong & ")"
            Else
                selstring = "lat > " & minlat & " and lat < " & maxlat & " and lon > " & minlong & " and lon < " & maxlong
            End If

            orderstring = "wmonr" & " " & "DESC"
            sr = dataTable.Select(selstring, orderstring, DataViewRowState.CurrentRows)
' The ±30 step goes on to selection whatever the row count.
ExpandZ5n:


dbok:
            'search the stations near enough to be usefull
            b = 0
            If sr.Length > 0 Then
                c = -1

                Do Until c = sr.Length - 1
                    c += 1
                    ' Rows whose fifth column (index 4) is null are skipped, leaving Dist and the
                    ' tt variables unchanged.
                    If IsDBNull(sr(c)(4)) = False Then
                        ' Station and target are turned into unit vectors (cos lat·sin lon, cos
                        ' lat·cos lon, sin lat). Distemp is the chord between them, and
                        ' 2·asin(chord/2) converts it to the central angle in radians. Example:
                        ' points 1° apart on a meridian give a chord of about 0.01745, the same
                        ' angle, and about 111 km after multiplying by 6378.
                        radlati = DGTORD * CSng(sr(c)("lat")) 'neighbor station
                        radloni = DGTORD * CSng(sr(c)("lon")) 'neighbor station
                        dloni = Math.Sin(radloni)
                        dlone = Math.Cos(radloni)
                        dlonj = Math.Sin(lonrad) 'station 999/999
                        dlonje = Math.Cos(lonrad)

                        dlati = Math.Sin(radlati)
                        dist1 = Math.Cos(radlati)
                        dlatj = Math.Sin(latrad)
                        dist2 = Math.Cos(latrad)
                        Distemp = Math.Sqrt((dist1 * dloni - dist2 * dlonj) ^ 2 + (dist1 * dlone - dist2 * dlonje) ^ 2 + (dlati - dlatj) ^ 2)
                        dist5 = 2 * Math.Asin(Distemp / 2)
                        If dist5 < 0 Then dist5 = -dist5
                        If dist5 > Math.PI / 2 Then dist5 = dist5 - Math.PI / 2

                        'lat korrektur
                        latFak = 1 + 0.3 * Math.Abs(latrad - radlati) * RDTODG * (1 + (dlati + dlatj) / 2)

                        ' latFak stretches distances across latitude: 1 + 0.3 × |Δlat| scaled by
                        ' RDTODG × (1 + mean of the two latitude sines). If the scaled difference
                        ' is 2 and both sines are 0.5, latFak = 1 + 0.3·2·1.5 = 1.9. Each unit of
                        ' height difference counts as 0.4 km. Example: a 100 km arc with 100
                        ' height difference gives sqrt(100² + 40²) ≈ 107.7, times latFak.
                        Dist = latFak * Math.Sqrt((dist5 * 6378) ^ 2 + (0.4 * (sr(c)("alt") - altitude)) ^ 2) 'in km

                        ' Only stations inside MaxDist have their values read. Outside it, the tt
                        ' variables keep the previous row's values, but both branches below also
                        ' require Dist < MaxDist (Dist <= 1 implies it), so those stale values are
                        ' not used.
                        If Dist < MaxDist Then
                            ' Every other month (tt1, tt3, … tt11) is sampled as a completeness
                            ' check. Values of -990 or below count as missing.
                            tts = CSng(sr(c)("tt1"))
                            tts2 = CSng(sr(c)("tt3"))
                            tt0 = CSng(sr(c)("tt3"))
                            tt11 = CSng(sr(c)("tt5"))
                            tt22 = CSng(sr(c)("tt7"))
                            tt33 = CSng(sr(c)("tt9"))
                            tt44 = CSng(sr(c)("tt11"))
                        End If

                    Else
                        Continue Do
                    End If

                    ' A station within 1 km with all six sampled months present ends the search at
                    ' once. Its twelve values are then copied unchanged at LabelHome, skipping
                    ' interpolation.
                    If (Dist <= 1) And (tts > -990 And tts2 > -990 And tt11 > -990 And tt22 > -990 And tt33 > -990 And tt44 > -990) Then
                        'nearest station within continous climate periods -999..999
                        WmoArrTtOut(0) = sr(c)("wmonr")
                        WmoArrTt(0) = Dist
                        LatArrOut(0) = CSng(sr(c)("lat"))
                        AltArrOut(0) = CShort(sr(c)("alt"))
                        LonArrOut(0) = CSng(sr(c)("lon"))
                        b = 1
                        VorzArr(0) = 0
                        VorzArrOut(0) = VorzArr(0)
                        GoTo LabelHome
                    Else
                        ' The b < 121 guard keeps indices within 0 to 120. A station is accepted
                        ' when at least four of its six sampled months are present (pl1 > 3).
                        If (Dist < MaxDist) And b < 121 Then
                            Dim pl1 As Int64
                            pl1 = 0
                            If tts > -990 Then pl1 = 1
                            If tts2 > -990 Then pl1 += 1
                            If tt11 > -990 Then pl1 += 1
                            If tt22 > -990 Then pl1 += 1
                            If tt33 > -990 Then pl1 += 1
                            If tt44 > -990 Then pl1 += 1

                            If pl1 > 3 Then
                                b += 1
                                WmoArr(b - 1) = sr(c)("wmonr")
                                DistArr(b - 1) = Dist
                                LatArr(b - 1) = CSng(sr(c)("lat"))
                                AltArr(b - 1) = CShort(sr(c)("alt"))
                                LonArr(b - 1) = CSng(sr(c)("lon"))
                                VorzArr(b - 1) = 0
                            End If
                        End If
                    End If
                Loop
            End If

            ' With no usable station, the Select jumps to the label closing the current step.
            ' Example: from 200 or 300 km it goes to ExpandZ1n, which falls into ExpandZ2 (500
            ' km), so the 300 km step is never retried after an empty 200. From 1000 km on,
            ' Period_Adaption = 1 first switches tables and restarts at 200 km. At 3000 km
            ' otherwise, the search gives up.
            If b = 0 Then

                Select Case MaxDist
                    Case 200 To 300
                        GoTo ExpandZ1n
                    Case 500
                        GoTo ExpandZ2n
                    Case 1000
                        If b = 0 Then
                            If Period_Adaption = 1 Then
                                Period_Adaption = 0
                                GoTo DbWasZu
                            Else
                                GoTo ExpandZ3n
                            End If
                        End If
                    Case 2000
                        If b = 0 Then
                            If Period_Adaption = 1 Then
                                Period_Adaption = 0
                                GoTo DbWasZu
                            Else
                                GoTo ExpandZ4n
                            End If
                        End If
                    Case 3000
                        If b = 0 Then
                            If Period_Adaption = 1 Then
                                Period_Adaption = 0
                                GoTo DbWasZu
                            Else
                                GoTo noStations
                            End If
                        End If
                End Select
            End If

            ' With one or two stations, the search widens only from the 200 and 300 km steps. From
            ' 500 km on, one or two stations are accepted.
            If b < 3 Then 'at min three stations 
                Select Case MaxDist
                    Case 200
                        GoTo ExpandZ1
                    Case 300
                        GoTo ExpandZ2
                End Select
            End If


            ' Array.Sort(keys, items) sorts the distances and reorders the WMO numbers with them.
            ' The other attributes are then recovered by finding each WMO number in the unsorted
            ' WmoArr, where IndexOf returns the first match. The cut to six follows the
            ' reordering, so the six nearest stations are kept.
            If b > 1 Then 'if more then one station re-arrange arrays by distances
                Dim TtTemp(b - 1) As Single
                Dim WmoArrPoola(b - 1) As String
                Dim Postar As Int16
                Array.Copy(DistArr, TtTemp, b)
                Array.Copy(WmoArr, WmoArrPoola, b)
                Array.Sort(TtTemp, WmoArrPoola) 'sort after distance
                For i = 0 To b - 1
                    Postar = Array.IndexOf(WmoArr, WmoArrPoola(i))
                    AltArrOut(i) = AltArr(Postar)
                    LatArrOut(i) = LatArr(Postar)
                    VorzArrOut(i) = VorzArr(Postar)
                Next
                ' The cap of six matches TwerteTt's indices 0 to 5.
                If b > 6 Then b = 6
                Array.Copy(TtTemp, WmoArrTt, b)
                Array.Copy(WmoArrPoola, WmoArrTtOut, b)
            ElseIf b > 0 Then 'if nearest station only one,
                Array.Copy(DistArr, WmoArrTt, b)
                Array.Copy(WmoArr, WmoArrTtOut, b)
                Array.Copy(AltArr, AltArrOut, b)
                Array.Copy(LatArr, LatArrOut, b)
                Array.Copy(VorzArr, VorzArrOut, b)
            End If

            ' Each kept station's Lokaldb value is looked up in the station table. When no row
            ' matches, the slot keeps its earlier value, which is 0 at the start of a call.
            For i = 0 To b - 1 'now build the lokarr array for the right database
                If VorzArrOut(i) = 0 Then
                    selstring = "wmonr" & " = " & WmoArrTtOut(i) 'Find station info
                    orderstring = "wmonr" & " " & "DESC"
                    srStation = dataTableStation.Select(selstring, orderstring, DataViewRowState.CurrentRows)
                    If srStation.Length > 0 Then
                        LokArrTt(i) = srStation(0)("Lokaldb")
                    End If
                Else
                    LokArrTt(i) = 0
                End If
            Next
            ' KaTi is the target's own situation class. It selects the lageta column added back at
            ' the end of each month. Stations get their classes through the same GetLage in the
            ' month loop.
            KaTi = GetLage(lokal, altitude)

            Dim TemperaturArrTT(12, b) As Single
            'Now do continuous periods
            Dim nps As Int16
            Dim nsTemp As Int16
            Dim vertcount As Int16

            ' Each month is computed independently from column "tt" & NePe + 1.
            For NePe = 0 To 11

                Dim xi As Int16
                nsTemp = 0
                Score = 0

                ' Score sums the weights w = (1 − f)² / f², where f = distance / MaxDist. Only
                ' stations with a value above -100 and f > 0 count, which avoids a division by
                ' zero. Example with MaxDist 200: 50 km gives f 0.25 and w 9, 100 km gives w 1,
                ' and 150 km gives w 1/9. The weight falls to 0 at MaxDist.
                For xi = 0 To b - 1 'search for reference values

                    TwerteTt(xi) = -999
                    LageArr2(xi) = GetLage(LokArrTt(xi), AltArrOut(xi))
                    If VorzArrOut(xi) = 0 Then 'get reference value
                        selstring = "wmonr" & " = " & WmoArrTtOut(xi)
                        orderstring = "wmonr DESC"
                        srStation = dataTable.Select(selstring, orderstring, DataViewRowState.CurrentRows)
                        If srStation.Length > 0 Then
                            TwerteTt(xi) = CSng(srStation(0)("tt" & NePe + 1))
                        Else
                            TwerteTt(xi) = -999
                        End If
                    Else
                        TwerteTt(xi) = TemperaturArrTT(NePe, xi) ' wert replay data
                    End If

                    TtFak = WmoArrTt(xi) / MaxDist 'get weight of wmo station if inside search radius / more weighting factor
                    If TwerteTt(xi) > -100 And TtFak > 0 Then Score += ((1 - TtFak) ^ 2) / (TtFak ^ 2) 'wenn station angepasst werden kann

                Next

                'Start TA Interpol lit. Flohn 1954

                VcritikaliTt = 2000
                'calculate nearest station reference
                If b < 2 And b > 0 Then
                    ' nearestTa and NearestStationTa are module-level outputs. They are rewritten
                    ' with the same values in every month.
                    NearestStationTa(0) = WmoArrTtOut(0) 'Ref station
                    nearestTa = WmoArrTt(0) 'Ref distance
                ElseIf b > 0 Then
                    nearestTa = WmoArrTt(0) 'Ref distance
                    For i = 0 To b - 1 'Ref station
                        NearestStationTa(i) = WmoArrTtOut(i)
                    Next
                Else
                    nearestTa = 10000
                    NearestStationTa(0) = ""
                    NearestStationTa(1) = ""
                    NearestStationTa(2) = ""
                End If

                ' VcritikaliTt ends as the smallest signed height of the target above any station
                ' within 1.5 times the nearest distance, starting from 2000. Example: a target at
                ' 800 with near stations at 500 and 550 gives 250. A near station above the target
                ' makes it negative.
                For i = 0 To b - 1
                    If WmoArrTt(i) < nearestTa * 1.5 Then
                        If altitude - AltArrOut(i) < VcritikaliTt Then VcritikaliTt = altitude - AltArrOut(i)
                    End If
                Next

                kaltemp = 0
                vertcount = 0

                ' Each station value has its situation correction removed and is moved to the
                ' target altitude, then weighted by the same w used in Score. The lapse is 0.005
                ' per unit of height only when the target is more than 200 above every near
                ' station, and 0.001 otherwise. Example: value 10, correction 0.8, station at 500,
                ' target at 800, steep case: 10 − 0.8 − 1.5 = 7.7.
                For i = 0 To b - 1
                    TtFak = WmoArrTt(i) / MaxDist 'get weight of wmo station if inside search radius / more weighting factor
                    If LageArr2(i) > 0 Then

                        If LatArrOut(i) >= 0 Then
                            ' lageTemp is keyed only by month and class, so the entry is
                            ' recomputed for each station just before it is used. The target's
                            ' KaTi entry is written after this loop.
                            lageTemp(NePe, LageArr2(i)) = lageta(NePe, LageArr2(i)) 'nordhemisphere
                        Else 'or southhemisphere
                            ' Southern stations read the row six months later: NePe 0 uses row 6,
                            ' and NePe 8 uses row 2.
                            slotas = (NePe + 6) Mod 12 'adapt positive and negative signes
                            lageTemp(NePe, LageArr2(i)) = lageta(slotas, LageArr2(i))
                        End If

                        ' Class 4 between latitudes -10 and 10 gets no correction.
                        If LageArr2(i) = 4 And (LatArrOut(i) < 10 And LatArrOut(i) > -10) Then  'lageangepasst n/s not in tropical area but.tt
                            lageTemp(NePe, LageArr2(i)) = 0
                        End If
                    End If

                    If TwerteTt(i) > -100 And TtFak > 0 Then
                        If VcritikaliTt > 200 Then
                            kaltemp += (TwerteTt(i) - lageTemp(NePe, LageArr2(i)) + ((AltArrOut(i) - altitude) * 0.005)) * (((1 - TtFak) ^ 2) / (TtFak ^ 2))
                        Else
                            kaltemp += (TwerteTt(i) - lageTemp(NePe, LageArr2(i)) + ((AltArrOut(i) - altitude) * 0.001)) * (((1 - TtFak) ^ 2) / (TtFak ^ 2))
                        End If
                    End If
                Next

                ' The target's correction follows the target's own latitude and class. When KaTi
                ' is 0, lageTemp(NePe, 0) is never written and stays 0.
                If KaTi > 0 Then 'goods from siebert/hobbs pages 34,35 figure 19 if station with station data
                    If latitude >= 0 Then
                        lageTemp(NePe, KaTi) = lageta(NePe, KaTi) 'nordhemisphere
                    Else 'or southhemisphere
                        slotas = (NePe + 6) Mod 12 'adapt signes
                        lageTemp(NePe, KaTi) = lageta(slotas, KaTi)
                    End If

                    If KaTi = 4 And (latitude <= 10 And latitude >= -10) Then  'lageangepasst n/s not in tropical area
                        lageTemp(NePe, KaTi) = 0
                    End If
                End If

                ' A station closer than 1 km with a value above -80 is taken directly. This case
                ' arises when that station lacked one of the six sampled months and so missed
                ' LabelHome. Otherwise the month is kaltemp/Score plus the target correction. A
                ' Score of 0 means no station contributed, giving -999.
                If WmoArrTt(0) < 1 And TwerteTt(0) > -80 Then
                    tt0 = TwerteTt(0)
                ElseIf Score > 0.0 Then 'no bad values or interpolation with bad values
                    tt0 = kaltemp / Score + lageTemp(NePe, KaTi)
                Else
                    tt0 = -999
                End If

                ' Each month is rounded to one decimal before it is summed, so the annual mean is
                ' the mean of the rounded values.
                tti(NePe) = Math.Round(tt0, 1)
                nps = b
                tti(12) += tti(NePe)

            Next

            tti(12) = tti(12) / 12
            ' On a complete interpolation the flag is the number of stations used (1 to 6). It is
            ' overwritten at ZonalCheck when a month is missing.
            NStatTaFlag = b

            ' A month that no station carried is -999, and then the zonal means below take the
            ' whole year.
            If Array.IndexOf(tti, -999.0F, 0, 12) < 0 Then Exit Sub
            ' The exact -999 test works because rounding leaves -999 unchanged. Setting tti(12) to
            ' -999 is what sends ZonalCheck to ZonalMean_TT.
            tti(12) = -999
            GoTo ZonalCheck

LabelHome:
            ' The flag value 99 set below marks a single-station result. Here all twelve months
            ' are read directly from the station found within 1 km.
            nearestTa = WmoArrTt(0)
            NearestStationTa(0) = WmoArrTtOut(0)
            Dim TT(12) As Single
            For NePe = 0 To 11
                If VorzArrOut(0) = 0 Then
                    selstring = "wmonr" & " = " & WmoArrTtOut(0)
                    orderstring = "wmonr DESC"
                    srStation = dataTable.Select(selstring, orderstring, DataViewRowState.CurrentRows)
                    If srStation.Length > 0 Then
                        tt0 = CSng(srStation(0)("tt" & NePe + 1))
                    Else
                        tt0 = -999
                    End If
                Else
                    tt0 = TT(NePe)
                End If
                tti(NePe) = Math.Round(tt0, 1)
                tti(12) += tti(NePe)
            Next
            ' tti(12) was zeroed before the search, so dividing the sum by 12 gives the annual
            ' mean.
            tti(12) = tti(12) / 12
            NStatTaFlag = 99

        Catch ex As Exception
            Dim error1 As String
            error1 = ex.Message


            ' On any exception all thirteen outputs become -999 and a new exception with message
            ' "109" is raised. The original exception is not attached to it.
            For NePe = 0 To 12
                tti(NePe) = -999
            Next

            NStatTaFlag = 99
            Throw New Exception("109")

        End Try

        ' The single-station path falls through to here, and the interpolation path comes here
        ' only with a missing month. The Catch rethrows.
ZonalCheck:
        ' Reached by falling out of the Try after LabelHome, or by the jump after an interpolation
        ' with a missing month.
        NStatTaFlag = 99

        'calculate TT zonal mean

        If NotPossFlag Or (tti(12) = -999) Then
            ' The annual mean is -999 when every month is -999, or when the interpolation missed
            ' a month. NStatTaFlag 0 then marks a zonal-mean result instead of a station result.
            ZonalMean_TT()
            NStatTaFlag = 0
        End If

' ##################################################################################################
        Exit Sub

' Reached only from the 3000 km step with no usable station when Period_Adaption is not 1. All
' outputs are set to -999 before ZonalMean_TT fills them. nearestTa = 20000 and
' NearestStationTa(0) = 0 then mark that no reference station was found.
noStations:  'no stations

        For NePe = 0 To 12
            tti(NePe) = -999
        Next

        NearestStationTa(0) = 0
        ZonalMean_TT()
        NStatTaFlag = 0

        nearestTa = 20000

    End Sub

End Module
