' Interpolates station climate records to the current site by inverse distance weighting, then
' corrects the site's monthly temperature, dew point and relative humidity. A tab-separated
' city-limits file decides whether the site lies in an urban box; that picks the city database, a
' table suffix and a temperature offset. Paired "a" and "b" station tables are loaded for a
' bounding box and searched in widening rectangles for up to six nearby stations. The shared rdt
' array is filled from an exact station or as a weighted mean, and scenario runs may also fill
' rdtF. The module-level tti, tdi and rhi arrays, which must already hold monthly values with the
' annual mean at index 12, are corrected in place.
Option Strict Off
Option Explicit On

Imports MN8.Shared.DataLayer
Imports System.IO
Imports System.Data.SQLite
Imports MN8.Shared

Partial Module mngen

    ''' <summary>
    ''' The result goes to rdt: 0 station number, 1 lon, 2 lat, 3 alt, 4..159 Feld7..162 of table a,
    ''' 160..319 Feld7..166 of table b, 320..331 ttub1..12, 332 ttuby. Later steps read these fixed
    ''' positions.
    ''' </summary>
    Sub ttdistr_interpolate()
        'Interpoliert Stationswerte mit inverse distance weighter
        Dim rdist_ As Single
        Dim kad, i, j, k As Short
        Dim select1, sortstr As String
        Dim warray(), warray_zusatz() As DataRow
        Dim query1, query1b As String
        Dim T1001t12loMin, T1001t12laMin, T1001t12laMax, T1001t12loMax, ista As Short
        Dim rla, rb, myLonDiff, rra1, rra2, rri1, rri2, r1, rres2, rres1, rber1, rber, rb1, rdyy, ndist As Single
        Dim name_str(1999) As String
        Dim dwerte(1999) As Single
        Dim stastr(6) As String
        Dim dsta(6) As Single
        Dim dstat(6, 332) As Single
        Dim gew As Single
        Dim uz As Short
        Dim stationName As String = ""
        Dim name_city As String = ""
        Dim cityparam(4) As String
        Dim StationsTable As String = ""
        Dim llat_south, llat_north, llon_west, llon_east, cities_data As Single
        Dim city As Single = 0.0

        'urbanisierte Stationen
        uz = FreeFile()
        Dim name, UrbanTable, boxFilter As String
        Dim mLat As Short
        Dim dataAdapter1 As SQLiteDataAdapter
        Dim dataTable1 As Object
        Dim dataAdapterb1 As SQLiteDataAdapter
        Dim dataTableb1 As Object
        Dim konstante As Boolean
        Dim wsum_np, rdx As Single
        Dim mon As Short
        Dim linebuf As Object
        Try
            ' A missing or unreadable file lands in the Catch, which leaves StationsTable empty
            ' and city at 0, so the site is treated as non-urban.
            FileOpen(uz, datadir & "urban_cities_limits.txt", OpenMode.Input, OpenAccess.Read)
            ' The first line is read and discarded as a header; data lines must carry at least six
            ' tab-separated fields.
            linebuf = LineInput(uz)
            j = 0

            While Not EOF(uz)
                linebuf = LineInput(uz)
                cityparam = linebuf.Split(Chr(9))
                name_city = cityparam(0)
                llat_south = Val(cityparam(1))
                llat_north = Val(cityparam(2))
                llon_west = Val(cityparam(3))
                llon_east = Val(cityparam(4))
                cities_data = Val(cityparam(5))
                ' The bounds are strict, so a site exactly on a box edge does not match. When
                ' several boxes match, the last one in the file wins.
                If ((latitude > llat_south) And (latitude < llat_north) And (longitude > llon_west) And (longitude < llon_east)) Then
                    StationsTable = "_" & name_city
                    city = cities_data
                End If
            End While
            FileClose(uz)
        Catch ex As Exception
            FileClose(uz)
        End Try

        'Infext anfügen, falls Standort im Bereich von urbanisierten Ländern liegt
        name = "distr_9615u"

        'urban
        UrbanTable = IIf(lokal = 4, StationsTable, "")
        ' A city base table is used only when lokal is 4 and the site fell inside a city box;
        ' otherwise the default table name and an empty suffix stay.
        If (UrbanTable <> "") Then
            name = GetUrbanCityBaseTable(UrbanTable)
        End If

        ' This box limits which rows are loaded at all. The in-memory searches below can only see
        ' rows that lie inside it.
        mLat = GetMaxLatLon(latitude, longitude)
        T1001t12laMin = CShort(System.Math.Round(latitude - mLat, 0))
        T1001t12laMax = CShort(System.Math.Round(latitude + mLat, 0))
        ' Longitude degrees shrink with the cosine of latitude, so the half-width is widened. At
        ' 60° latitude a 10° span becomes 20°. Near the poles the cosine guard caps it at 179° and
        ' avoids division by almost zero.
        If (System.Math.Cos(latrad) > 0.01) Then
            myLonDiff = CSng(System.Math.Round(mLat / System.Math.Cos(latrad), 0))
            If myLonDiff > 179 Then
                myLonDiff = 179
            End If
        Else
            myLonDiff = 179
        End If
        T1001t12loMin = CShort(System.Math.Round(longitude - myLonDiff, 0))
        T1001t12loMax = CShort(System.Math.Round(longitude + myLonDiff, 0))
        ' The box is wrapped across the antimeridian. Longitude 175 with a half-width of 10 gives
        ' a max of 185, which becomes -175, while the min stays 165.
        If T1001t12loMax > 180 Then
            T1001t12loMax = T1001t12loMax - 360
        End If
        If T1001t12loMin < -180 Then
            T1001t12loMin = T1001t12loMin + 360
        End If

        ' After wrapping, min > max means the box crosses ±180. The longitude test then needs
        ' "or", as in "lon > 165 or lon < -175".
        If (T1001t12loMin > T1001t12loMax) Then
            boxFilter = "lat > " & CStr(T1001t12laMin) & " and lat < " & CStr(T1001t12laMax) & " and (lon > " & CStr(T1001t12loMin) & " or lon < " & CStr(T1001t12loMax) & ")"
        Else
            boxFilter = "lat > " & CStr(T1001t12laMin) & " and lat < " & CStr(T1001t12laMax) & " and lon > " & CStr(T1001t12loMin) & " and lon < " & CStr(T1001t12loMax)
        End If

        ' Both tables are queried with the same filter. Table a supplies Feld7..162 and table b
        ' supplies Feld7..166 plus the ttub columns.
        query1 = "SELECT * FROM " & name & "a" & UrbanTable & " where " & boxFilter
        query1b = "SELECT * FROM " & name & "b" & UrbanTable & " where " & boxFilter
        dataAdapter1 = dbHelper.GetDataAdapter(query1)
        dataTable1 = New DataTable("stations")
        dataAdapterb1 = dbHelper.GetDataAdapter(query1b)
        dataTableb1 = New DataTable("stations")
        ' Urban sites read from cityDbHelper instead; the adapters built just above are replaced.
        If (UrbanTable <> "") Then
            dataAdapter1 = cityDbHelper.GetDataAdapter(query1)
            dataTable1 = New DataTable("stations")
            dataAdapterb1 = cityDbHelper.GetDataAdapter(query1b)
            dataTableb1 = New DataTable("stations")
        End If

        ' Both tables sort by wmonr DESC below, and rows at the same index are used as the same
        ' station. The two tables must therefore hold the same stations.
        dataAdapter1.Fill(dataTable1)
        dataAdapterb1.Fill(dataTableb1)

        ' ndist is both the search radius in km and the normalising length for the weights below.
        ndist = 1000.0

        'initial search rectangle in degrees
        'We should have at least 5 data available
        'Searching is done only for stations in the documentation file, not for additional stations

        'Set up a quick search rectangle in degrees geographical latitude
        T1001t12laMin = CShort(System.Math.Round(latitude - 10, 0))
        T1001t12laMax = CShort(System.Math.Round(latitude + 10, 0))
        'the longitude has to be corrected with the cosine of the latitude
        If (System.Math.Cos(latrad) > 0.01) Then
            myLonDiff = CSng(System.Math.Round(10 / System.Math.Cos(latrad), 0))
            If myLonDiff > 179 Then
                myLonDiff = 179
            End If
        Else
            myLonDiff = 179
        End If

        ' Each pass searches the current rectangle in memory. The loop ends once at least one
        ' station lies within ndist, or after the 5000 km pass finds none.
        Do
            T1001t12loMin = CShort(System.Math.Round(longitude - myLonDiff, 0))
            T1001t12loMax = CShort(System.Math.Round(longitude + myLonDiff, 0))
            If T1001t12loMax > 180 Then
                T1001t12loMax = T1001t12loMax - 360
            End If
            If T1001t12loMin < -180 Then
                T1001t12loMin = T1001t12loMin + 360
            End If

            If T1001t12loMin > T1001t12loMax Then
                query1 = "lat > " & CStr(T1001t12laMin) & " and lat < " & CStr(T1001t12laMax) & " and (lon > " & CStr(T1001t12loMin) & " or lon < " & CStr(T1001t12loMax) & ")"
            Else
                query1 = "lat > " & CStr(T1001t12laMin) & " and lat < " & CStr(T1001t12laMax) & " and lon > " & CStr(T1001t12loMin) & " and lon < " & CStr(T1001t12loMax)
            End If

            'Get all stations within radius
            select1 = query1
            sortstr = "wmonr DESC"
            ' Select with an empty result returns a zero-length array, not Nothing. Length 0
            ' simply leaves kad at 0.
            warray = dataTable1.Select(select1, sortstr, DataViewRowState.CurrentRows)
            warray_zusatz = dataTableb1.Select(select1, sortstr, DataViewRowState.CurrentRows)

            kad = 0
            If (warray.Length > 0) Then
                'Computes distance and time difference of all stations for interpolation
                ista = -1
                ' Rows whose fifth column is DBNull are skipped through Continue Do, so they never
                ' become candidates.
                Do Until ista = warray.Length - 1
                    ista = ista + 1
                    'distance to given station in degrees
                    If Not IsDBNull(warray(ista)(4)) Then
                        'first calculate distance between stations in km
                        rla = DGTORD * CSng(warray(ista)("lat"))
                        rb = DGTORD * CSng(warray(ista)("lon"))
                        rres1 = System.Math.Sin(rb)
                        rri1 = System.Math.Cos(rb)
                        rres2 = System.Math.Sin(lonrad)
                        rri2 = System.Math.Cos(lonrad)
                        rber = System.Math.Sin(rla)
                        rra1 = System.Math.Cos(rla)
                        rber1 = System.Math.Sin(latrad)
                        rra2 = System.Math.Cos(latrad)
                        ' The chord between the two unit vectors is r1, and 2·asin(r1/2) turns it
                        ' into the central angle in radians.
                        r1 = System.Math.Sqrt(System.Math.Pow(rra1 * rres1 - rra2 * rres2, 2) + System.Math.Pow(rra1 * rri1 - rra2 * rri2, 2) + System.Math.Pow(rber - rber1, 2))
                        rb1 = 2 * System.Math.Asin(r1 / 2)
                        If rb1 < 0 Then
                            rb1 = -rb1
                        End If
                        If rb1 > 1.5707963267948966 Then
                            rb1 = rb1 - 1.5707963267948966
                        End If
                        ' Distance in km mixes the arc on a 6378 km sphere with a tenth of the
                        ' altitude difference. An altitude difference of 1000 therefore adds as
                        ' much as 100 km horizontally.
                        rdist_ = System.Math.Sqrt(System.Math.Pow(rb1 * 6378, 2) + (0.1 * (warray(ista)("alt") - altitude)) ^ 2)
                    Else
                        Continue Do
                    End If
                    ' A station within 0.1 km is copied straight into rdt, and the weighting is
                    ' skipped by jumping to label1. This also keeps the weight formula below away
                    ' from a zero distance.
                    If (rdist_ <= 0.1) Then
                        stastr(0) = warray(ista)("wmonr")
                        dsta(0) = rdist_
                        rdt(0) = warray(ista)("wmonr")
                        rdt(1) = warray(ista)("lon")
                        rdt(2) = warray(ista)("lat")
                        rdt(3) = warray(ista)("alt")
                        k = 4
                        For j = 7 To 162
                            rdt(k) = warray(ista)("Feld" & j)
                            k = k + 1
                        Next j
                        For j = 7 To 166
                            rdt(k) = warray_zusatz(ista)("Feld" & j)
                            k = k + 1
                        Next j
                        For j = 1 To 12
                            rdt(k) = warray_zusatz(ista)("ttub" & j)
                            k = k + 1
                        Next j
                        ' With k ending at 332, this fills the last slot of the layout described
                        ' at the top of the method.
                        rdt(k) = warray_zusatz(ista)("ttuby")
                        'if a station exists for the same location, take it for all values
                        kad = 1
                        GoTo label1
                    End If

                    ' Only stations closer than ndist are kept, so every weight below has 1 -
                    ' d/ndist > 0. The cap of 2000 matches the size of name_str and dwerte.
                    If rdist_ < ndist And kad < 2000 Then
                        kad = kad + 1
                        name_str(kad - 1) = warray(ista)("wmonr")
                        dwerte(kad - 1) = rdist_
                    End If
                Loop
            End If

            ''InvDist and Lapse Rate Interpolation
            If kad > 5 Then
                Dim dwtmp(kad - 1) As Single
                Dim name_strtmp(kad - 1) As String
                Array.Copy(dwerte, dwtmp, kad)
                Array.Copy(name_str, name_strtmp, kad)
                ' The distances are sorted with the station names as keys carried along, so the
                ' six nearest end up first.
                Array.Sort(dwtmp, name_strtmp)
                ' dsta and stastr hold seven slots, but at most six nearest stations are used.
                If kad > 6 Then kad = 6
                Array.Copy(dwtmp, dsta, kad)
                Array.Copy(name_strtmp, stastr, kad)
                Exit Do

            ElseIf kad > 0 Then
                ' With one to five stations nothing is sorted, and the scan order (wmonr DESC) is
                ' kept.
                Array.Copy(dwerte, dsta, kad)
                Array.Copy(name_str, stastr, kad)
                Exit Do
            Else

                ' No station found: widen first to 3000 km and 30 degrees, then to 5000 km and 45
                ' degrees. ndist also rescales the weights. With none within 5000 km the search
                ' ends, and the distribution below stays 0.
                If ndist < 3000 Then
                    ' The first widening goes to 3000 km with a 30° half-height; the second goes
                    ' to 5000 km with 45°.
                    ndist = 3000
                    T1001t12laMin = CShort(System.Math.Round(latitude - 30, 0))
                    T1001t12laMax = CShort(System.Math.Round(latitude + 30, 0))
                    'the longitude has to be corrected with the cosine of the latitude
                    If (System.Math.Cos(latrad) > 0.01) Then
                        myLonDiff = CSng(System.Math.Round(30 / System.Math.Cos(latrad), 0))
                        If myLonDiff > 179 Then
                            myLonDiff = 179
                        End If
                    Else
                        myLonDiff = 179
                    End If
                Else
                    If ndist >= 5000 Then Exit Do
                    ndist = 5000
                    T1001t12laMin = CShort(System.Math.Round(latitude - 45, 0))
                    T1001t12laMax = CShort(System.Math.Round(latitude + 45, 0))
                    'the longitude has to be corrected with the cosine of the latitude
                    If (System.Math.Cos(latrad) > 0.01) Then
                        myLonDiff = CSng(System.Math.Round(45 / System.Math.Cos(latrad), 0))
                        If myLonDiff > 179 Then
                            myLonDiff = 179
                        End If
                    Else
                        myLonDiff = 179
                    End If
                End If
            End If
        Loop

        'Now take the data of the selected stations
        For i = 0 To kad - 1
            ' Each chosen station is looked up again by number, so its full row can be read for
            ' the weighted mean.
            query1 = "wmonr = " & stastr(i)
            select1 = query1
            sortstr = "wmonr DESC"
            warray = dataTable1.Select(select1, sortstr, DataViewRowState.CurrentRows)
            warray_zusatz = dataTableb1.Select(select1, sortstr, DataViewRowState.CurrentRows)
            If (warray.Length > 0) Then
                ' Position and altitude come from the first listed station, which is the nearest
                ' only when more than five candidates were sorted.
                If i = 0 Then
                    rdt(0) = warray(0)("wmonr")
                    rdt(1) = warray(0)("lon")
                    rdt(2) = warray(0)("lat")
                    rdt(3) = warray(0)("alt")
                End If
                ' dstat(i, ...) uses the same index layout as rdt, so dstat(i, j) lines up with
                ' rdt(j) in the mean below.
                k = 4
                For j = 7 To 162
                    dstat(i, k) = warray(0)("Feld" & j)
                    k = k + 1
                Next j
                For j = 7 To 166
                    dstat(i, k) = warray_zusatz(0)("Feld" & j)
                    k = k + 1
                Next j
                For j = 1 To 12
                    dstat(i, k) = warray_zusatz(0)("ttub" & j)
                    k = k + 1
                Next j
                dstat(i, k) = warray_zusatz(0)("ttuby")
            End If
        Next i

        konstante = False

        'compute sum of weight factors
        wsum_np = 0.0
        ' Weight (1-r)²/r² with r = d/ndist. With ndist 1000, a station at 100 km gets 0.81/0.01 =
        ' 81 and one at 500 km gets 0.25/0.25 = 1. Dividing by wsum_np makes the weights sum to 1.
        For i = 0 To kad - 1
            ''Normalized distances
            rdyy = dsta(i) / ndist
            wsum_np = wsum_np + System.Math.Pow((1 - rdyy), 2) / System.Math.Pow(rdyy, 2)
        Next i
        ' Positions 0..3 (number and coordinates) are not averaged; they keep the first station's
        ' values.
        For j = 4 To 332
            rdx = 0.0
            For i = 0 To kad - 1
                ''Normalized distances
                rdyy = dsta(i) / ndist
                'Calculation of the weight
                gew = System.Math.Pow((1 - rdyy), 2) / System.Math.Pow(rdyy, 2) / wsum_np
                ' With the two stations above, the nearer one contributes 81/82 of each value.
                rdx = rdx + dstat(i, j) * gew
            Next i
            rdt(j) = rdx
        Next j

label1:
        ' Scenario data is used only for urban sites in runs for years 2041 to 2059. In every
        ' other case rdtF(0) = 0 marks that no future record exists.
        If StationsTable <> "" And scenX > 0 And yearx > 2040 And yearx < 2060 Then
            If FutureScenarioModel = globaldefinitions.FutureScenarioModelType.ClimateFitCity Then
                If lokal = 4 Then
                    ' After an exact match (kad = 1), only dsta(0) and stastr(0) were set by this
                    ' call; the other slots keep their earlier contents.
                    ttdistr_ip_future(ndist, kad, StationsTable, dsta(0), dsta(1), dsta(2), dsta(3), dsta(4), dsta(5), stastr(0), stastr(1), stastr(2), stastr(3), stastr(4), stastr(5))
                Else
                    ttdistr_ip_future_no_city(StationsTable)
                End If
            Else
                rdtF(0) = 0.0
            End If
        Else
            rdtF(0) = 0.0
        End If
        Dim tdi_interpF(12) As Single
        Dim tti_interp(12) As Single
        For mon = 0 To 11
            tti_interp(mon) = 0.0
        Next mon
        tti_interp(12) = 0.0
        ''Past and actual 
        If lokal = 4 And rdt(332) >= 0.2 Then
            ' ttub values are stored with an offset of 1, so 1.0 is subtracted to get the urban
            ' temperature increment added to each month. This happens only when ttuby is at least
            ' 0.2.
            tti(12) = 0.0
            tti_interp(12) = 0.0
            For mon = 0 To 11
                tti_interp(mon) = rdt(320 + mon) - 1.0
                tti(mon) += tti_interp(mon)
                tti(12) += tti(mon)
                tti_interp(12) += tti_interp(mon)
                ' Relative humidity is recomputed from the unchanged dew point and the raised
                ' temperature.
                rhi(mon) = rhcalc(tdi(mon), tti(mon))
            Next mon
            tti(12) /= 12
            tti_interp(12) /= 12

            ''The correction here has already been applied in the past tti
            rhi(12) = rhcalc(tdi(12), tti(12))
        End If

        ' A positive rdtF(0) (the future station number) shows that a future record was filled.
        If rdtF(0) > 0.0 Then
            For mon = 0 To 11
                tti_interp(mon) = 0.0
            Next mon
            tti_interp(12) = 0.0

            If lokal = 4 And rdtF(332) >= 0.2 Then
                'Interpolated temperature during future period
                For mon = 0 To 11
                    tti_interp(mon) = rdtF(320 + mon) - 1.0
                    tti_interp(12) += tti_interp(mon)
                Next mon
                tti_interp(12) /= 12
            End If

            ''get the TTi interpolated for the further steps of 2050
            Period_Adaption = 1
            ' Period_Adaption is 1 only for this call and goes back to 0 after it.
            InterPolation.TaInterPolGeo()
            Period_Adaption = 0

            tti(12) = 0.0
            tdi_interpF(12) = 0.0
            ' The offset 12 + mon·26 - 1 picks one value per month with a stride of 26, starting
            ' at index 11 for January and ending at 297 for December. The future minus past
            ' difference at that index is added, together with the urban increment and the city
            ' offset.
            For mon = 0 To 11

                'Final TTi value
                '1. TTI Future value after interpolation of tti_interp, rdt and rdtF
                '2. We add the correction delta_Ta from the surrounding grids point
                '3. We add the regional correction emission_under
                '4. We add the delta value from avaraged TTi in the past and actual TTi interpolated
                tti(mon) = tti(mon) + tti_interp(mon) + (rdtF(12 + mon * 26 - 1) - rdt(12 + mon * 26 - 1)) + city
                tti(12) += tti(mon)
                'Interpolated Tdi value from TTi
                tdi_interpF(mon) = TdfRH(tti(mon), rhi(mon))
                ' The dew point comes from the new temperature while the humidity is held at its
                ' earlier value.
                tdi_interpF(12) += tdi_interpF(mon)
            Next mon
            'Average monthly temperature
            tti(12) /= 12
            tdi_interpF(12) /= 12

            'monthly average air device temperature
            tdi(12) = 0.0
            For mon = 0 To 11
                ' The final monthly dew point is the average of the previous value and the one
                ' derived from humidity. Humidity is then recomputed to stay consistent with the
                ' new pair.
                tdi(mon) = (tdi(mon) + tdi_interpF(mon)) / 2
                rhi(mon) = rhcalc(tdi(mon), tti(mon))
                tdi(12) += tdi(mon)
            Next mon
            'average
            tdi(12) /= 12
            'average_rh
            rhi(12) = rhcalc(tdi(12), tti(12))
        End If
    End Sub


End Module
