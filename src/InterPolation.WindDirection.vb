' Estimates twelve monthly wind directions and one annual wind direction for the module's current
' point, storing them in ddi(0..12), from station rows in the mn80xt_dd table. The point's
' latitude, longitude, their radian forms, altitude and the monthly speeds in ffi come from module
' state and must be set before DDInterPolGeo runs. DDInterPolGeo widens a latitude/longitude box
' step by step until it finds enough stations, keeps at most six within a distance limit, and
' averages each month's dd value with inverse-distance weights. The annual value is then the
' direction of the speed-weighted vector sum of the monthly directions, or
' MeanOfValidMonthlyDirections when the annual speed is not positive.
Imports MN8.Shared.DataLayer
Partial Public Module InterPolation

#Region " Travail sur DD "

    ''' <summary>
    ''' Radii grow through 2, 3, 5, 10, 20 and 30 degrees, with dlimax at 200, 300, 500, 1000, 2000
    ''' and 3000. GoTo labels skip ahead to the shared station loop, and the dlimax value later
    ''' decides where to jump back for a wider search. The method writes -999 for every month when
    ''' no station lies within 3000 or when any exception occurs.
    ''' </summary>
    Friend Sub DDInterPolGeo()

        'interpolation geometrique des directions du vent
        'interpolation entre stations, pas pour un point 1-km par 1-km
        'cette méthode est distincte, pour chaque mois
        '=================================================================
        ' recherche des mn's à moins de dlimax
        '=================================================================
        Dim dlimax As Single, sanct, sancti As Single
        Dim i, j, k, l, m, latmin, latmax, longmin, longmax As Short
        Dim irow As Integer

        Dim dl, x1, y1, z1, case1, x2, y2, z2, case2, lc As Single
        Dim statLatRad, statLonRad, lonSpan As Single
        Dim t(120), toi(120) As Short
        Dim xd(120), yd(120) As Single
        Dim alti(120) As Short, dee(6), def(6), dlon(6) As Single
        Dim x(120) As Single
        Dim nom(120) As String, delta(120) As String
        Dim dMoy As Single
        Dim dmin As Single, ddStat(5), fdd As Single
        Dim r0overa2 As Single
        Dim ffx, ffy As Single
        Dim varRowRes As DataRow()
        Dim varResDD() As DataRow
        Dim sRequete As String
        Dim sFiltre As String
        Dim sOrdre As String

        'lecture des 'mn's entourants

        'precision initiale: environ 0,1deg=10km
        'DEGRADEE POUR LIMITER NOMBRE STATIONS autour
        Try

            sRequete = "SELECT * FROM mn80xt_dd"

            ' The whole table is loaded once, and every later box and per-station lookup filters
            ' this one DataTable in memory.
            Dim myData = dbHelper.GetDataTable(sRequete, "data")

            ' This stays as the annual value when the vector sum comes out exactly zero in both
            ' components.
            ddi(12) = 0
            dlimax = 200
            ' latmin and the other box bounds are Short, so fractional coordinates are rounded to
            ' whole degrees when stored.
            latmin = latitude - 2
            latmax = latitude + 2
            ' Dividing by cos(latitude) widens the longitude span toward the poles so the box
            ' covers a similar distance east–west. For example, at 60° the span is 2/0.5 = 4
            ' degrees. The 0.01 guard and the 179 cap stop the span from blowing up near a pole.
            If Math.Cos(latrad) > 0.01 Then
                lonSpan = Math.Round(2.0 / Math.Cos(latrad), 0)
                If lonSpan > 179.0 Then
                    lonSpan = 179.0
                End If
            Else
                lonSpan = 179.0
            End If
            longmin = longitude - lonSpan
            longmax = longitude + lonSpan
            ' Bounds that go past ±180 are wrapped. At longitude 179 with span 2, longmax becomes
            ' 181 − 360 = −179, so longmin 177 is greater than longmax and the OR filter below
            ' selects both sides of the antimeridian.
            If longmin < -180 Then
                longmin += 360
            End If
            If longmax > 180 Then
                longmax -= 360
            End If
            Dim strSql1 As Object
            If longmin > longmax Then
                strSql1 = "lat > " & latmin & " and lat < " & latmax & " and (lon > " & longmin & " or lon < " & longmax & ")"
            Else
                strSql1 = "lat > " & latmin & " and lat < " & latmax & " and lon > " & longmin & " and lon < " & longmax
            End If

            sFiltre = strSql1
            sOrdre = "wmonr DESC"
            varRowRes = myData.Select(sFiltre, sOrdre, DataViewRowState.CurrentRows)


            ' With zero or one row the search jumps straight to 5 degrees. With more than ten rows
            ' it keeps the 2-degree box. With two to ten rows it falls through to the 3-degree
            ' box.
            If varRowRes.Length <= 1 Then
                GoTo again
            End If
            If varRowRes.Length > 10 Then
                GoTo first
            End If

a0:         dlimax = 300
            latmin = latitude - 3
            latmax = latitude + 3
            If Math.Cos(latrad) > 0.01 Then
                lonSpan = Math.Round(3.0 / Math.Cos(latrad), 0)
                If lonSpan > 179 Then
                    lonSpan = 179
                End If
            Else
                lonSpan = 179.0
            End If
            longmin = longitude - lonSpan
            longmax = longitude + lonSpan
            If longmin < -180 Then
                longmin += 360
            End If
            If longmax > 180 Then
                longmax -= 360
            End If
            If longmin > longmax Then
                strSql1 = "lat > " & latmin & " and lat < " & latmax & " and (lon > " & longmin & " or lon < " & longmax & ")"
            Else
                strSql1 = "lat > " & latmin & " and lat < " & latmax & " and lon > " & longmin & " and lon < " & longmax
            End If

            sFiltre = strSql1
            sOrdre = "wmonr DESC"
            varRowRes = myData.Select(sFiltre, sOrdre, DataViewRowState.CurrentRows)

            If varRowRes.Length > 10 Then
                GoTo seconda
            End If

' From here, each wider box is tried only while ten or fewer rows are found. A box with more than
' ten rows jumps to the station loop with that box's dlimax.
again:      dlimax = 500
            latmin = latitude - 5
            latmax = latitude + 5

            If Math.Cos(latrad) > 0.01 Then
                lonSpan = Math.Round(5.0 / Math.Cos(latrad), 0)
                If lonSpan > 179 Then
                    lonSpan = 179
                End If
            Else
                lonSpan = 179.0
            End If

            longmin = longitude - lonSpan
            longmax = longitude + lonSpan
            If longmin < -180 Then
                longmin += 360
            End If
            If longmax > 180 Then
                longmax -= 360
            End If
            If longmin > longmax Then
                strSql1 = "lat > " & latmin & " and lat < " & latmax & " and (lon > " & longmin & " or lon < " & longmax & ")"
            Else
                strSql1 = "lat > " & latmin & " and lat < " & latmax & " and lon > " & longmin & " and lon < " & longmax
            End If
            sFiltre = strSql1
            sOrdre = "wmonr DESC"
            varRowRes = myData.Select(sFiltre, sOrdre, DataViewRowState.CurrentRows)
            If varRowRes.Length > 10 Then
                GoTo third
            End If
fourth:     dlimax = 1000
            latmin = latitude - 10
            latmax = latitude + 10
            If Math.Cos(latrad) > 0.01 Then
                lonSpan = Math.Round(10.0 / Math.Cos(latrad), 0)
                If lonSpan > 179.0 Then
                    lonSpan = 179.0
                End If
            Else
                lonSpan = 179.0
            End If
            longmin = longitude - lonSpan
            longmax = longitude + lonSpan
            If longmin < -180 Then
                longmin += 360
            End If
            If longmax > 180 Then
                longmax -= 360
            End If
            If longmin > longmax Then
                strSql1 = "lat > " & latmin & " and lat < " & latmax & " and (lon > " & longmin & " or lon < " & longmax & ")"
            Else
                strSql1 = "lat > " & latmin & " and lat < " & latmax & " and lon > " & longmin & " and lon < " & longmax
            End If
            sFiltre = strSql1
            sOrdre = "wmonr DESC"
            varRowRes = myData.Select(sFiltre, sOrdre, DataViewRowState.CurrentRows)
            If varRowRes.Length > 10 Then
                GoTo fifth
            End If
sixth:      dlimax = 2000
            latmin = latitude - 20
            latmax = latitude + 20
            If Math.Cos(latrad) > 0.01 Then
                lonSpan = Math.Round(20.0 / Math.Cos(latrad), 0)
                If lonSpan > 179.0 Then
                    lonSpan = 179.0
                End If
            Else
                lonSpan = 179.0
            End If
            longmin = longitude - lonSpan
            longmax = longitude + lonSpan
            If longmin < -180 Then
                longmin += 360
            End If
            If longmax > 180 Then
                longmax = longmax - 360
            End If
            If longmin > longmax Then
                strSql1 = "lat > " & latmin & " and lat < " & latmax & " and (lon > " & longmin & " or lon < " & longmax & ")"
            Else
                strSql1 = "lat > " & latmin & " and lat < " & latmax & " and lon > " & longmin & " and lon < " & longmax
            End If
            sFiltre = strSql1
            sOrdre = "wmonr DESC"
            varRowRes = myData.Select(sFiltre, sOrdre, DataViewRowState.CurrentRows)
            If varRowRes.Length > 10 Then
                GoTo seventh
            End If
eighth:     dlimax = 3000
            latmin = latitude - 30
            latmax = latitude + 30
            If Math.Cos(latrad) > 0.01 Then
                lonSpan = Math.Round(30.0 / Math.Cos(latrad), 0)
                If lonSpan > 179.0 Then
                    lonSpan = 179.0
                End If
            Else
                lonSpan = 179.0
            End If
            longmin = longitude - lonSpan
            longmax = longitude + lonSpan
            If longmin < -180 Then
                longmin += 360
            End If
            If longmax > 180 Then
                longmax = longmax - 360
            End If
            If longmin > longmax Then
                strSql1 = "lat > " & latmin & " and lat < " & latmax & " and (lon > " & longmin & " or lon < " & longmax & ")"
            Else
                strSql1 = "lat > " & latmin & " and lat < " & latmax & " and lon > " & longmin & " and lon < " & longmax
            End If
            sFiltre = strSql1
            sOrdre = "wmonr DESC"
            varRowRes = myData.Select(sFiltre, sOrdre, DataViewRowState.CurrentRows)
seventh:
fifth:
third:
seconda:
first:

            i = 0
            If varRowRes.Length > 0 Then
                irow = -1
                Do Until irow = varRowRes.Length - 1
                    irow = irow + 1
                    fdd = -999.0F
                    ' Rows whose fifth column is null are skipped for distance purposes.
                    If Not IsDBNull(varRowRes(irow).Item(4)) Then
                        'fin valeur manquante
                        statLatRad = CSng(DGTORD * CSng(varRowRes(irow)("lat")))
                        statLonRad = CSng(DGTORD * CSng(varRowRes(irow)("lon")))
                        y1 = CSng(Math.Sin(statLonRad))
                        x1 = CSng(Math.Cos(statLonRad))
                        y2 = CSng(Math.Sin(lonrad))
                        x2 = CSng(Math.Cos(lonrad))
                        z1 = CSng(Math.Sin(statLatRad))
                        case1 = CSng(Math.Cos(statLatRad))
                        z2 = CSng(Math.Sin(latrad))
                        case2 = CSng(Math.Cos(latrad))
                        ' dl is the straight-line chord between the two points placed on a unit
                        ' sphere, and 2·asin(dl/2) turns it into the central angle in radians.
                        dl = CSng(Math.Sqrt((case1 * y1 - case2 * y2) ^ 2 + (case1 * x1 - case2 * x2) ^ 2 + (z1 - z2) ^ 2))
                        lc = CSng(2.0 * Math.Asin(dl / 2.0))
                        If lc < 0 Then
                            lc = -lc
                        End If
                        'difference de longitude
                        If lc > 1.5707963267948966 Then
                            ' Angles above π/2 are reduced by π/2 before being scaled to a
                            ' distance.
                            lc = CSng(lc - 1.5707963267948966)
                        End If
                        'on combine la distance orthodromique avec la difference de longitude
                        sancti = CSng(1.0 + 0.3 * Math.Abs((latrad - statLatRad)) * RDTODG * (1 + (z1 + z2) / 2))
                        ' The arc (angle × 6378) is combined with one tenth of the altitude
                        ' difference, and the result is multiplied by sancti. This gives the score
                        ' that is compared against dlimax.
                        sanct = CSng(sancti * Math.Sqrt((lc * 6378) ^ 2 + (0.1 * (varRowRes(irow)("alt") - altitude)) ^ 2))
                        'check maximum distance used in this combination
                        If sanct < dlimax Then
                            ' The dd3 value is used here only as a presence test. A station counts
                            ' only if this month's value is above −990.
                            fdd = varRowRes(irow)("dd3")
                        End If
                    End If
' A station at a score of 1 or less short-circuits everything. Its own monthly values are copied
' directly through dd1, and no other station is used.
trois:              If sanct <= 1 And fdd > -990 Then
                        delta(0) = varRowRes(irow)("wmonr")
                        dee(0) = sanct
                        def(0) = varRowRes(irow)("lat")
                        alti(0) = varRowRes(irow)("alt")
                        dlon(0) = CSng(varRowRes(irow)("lon"))
                        i = 1
                        GoTo dd1
                    End If

                    If sanct < dlimax And fdd > -990 Then
                        ' The working arrays start with 121 slots and grow one element at a time
                        ' if more stations qualify.
                        If i > UBound(nom) Then
                            ReDim Preserve nom(i), yd(i), xd(i), toi(i), x(i), alti(i)
                        End If
                        i = i + 1
                        nom(i - 1) = varRowRes(irow)("wmonr")
                        yd(i - 1) = sanct
                        xd(i - 1) = varRowRes(irow)("lat")
                        toi(i - 1) = varRowRes(irow)("alt")
                        x(i - 1) = CSng(varRowRes(irow)("lon"))
                    End If
cinq:
                Loop
            End If
            ' When no station qualifies, the search restarts at the next wider box. After the 3000
            ' box, control goes to ninth, which marks every value as missing.
            If i = 0 Then
                Select Case dlimax
                    Case 200 To 300
                        GoTo again
                    Case 500
                        GoTo fourth
                    Case 1000
                        GoTo sixth
                    Case 2000
                        GoTo eighth
                    Case 3000
                        GoTo ninth
                End Select
            End If
            ' Fewer than three stations is only accepted from the 500 box outward. At 200 or 300
            ' the search is widened first.
            If i < 3 Then
                Select Case dlimax
                    Case 200
                        GoTo a0
                    Case 300
                        GoTo again
                End Select
            End If
            'tri selon distance

            If i > 5 Then
                ' Distances are sorted with the station names carried along. Each altitude is then
                ' found again by name, so if a wmonr appears twice, both entries get the first
                ' one's altitude.
                Dim sortKey(i - 1) As Single
                Dim sortnom(i - 1) As String
                Dim lm As Short
                Array.Copy(yd, sortKey, i)
                Array.Copy(nom, sortnom, i)
                Array.Sort(sortKey, sortnom)
                For k = 0 To i - 1
                    lm = Array.IndexOf(nom, sortnom(k))
                    alti(k) = toi(lm)
                Next
                ' Only the six nearest stations are kept, which matches the six slots of ddStat.
                If i > 6 Then
                    i = 6
                End If
                Array.Copy(sortKey, dee, i)
                Array.Copy(sortnom, delta, i)

            Else
                If i > 0 Then
                    ' With five or fewer stations there is no sort, so dee(0) is the first station
                    ' in wmonr-descending order rather than the nearest one.
                    Array.Copy(yd, dee, i)
                    Array.Copy(nom, delta, i)
                    Array.Copy(toi, alti, i)
                End If
            End If

            'interpolation horizontale: method of optimal interpolation

            For m = 0 To 11
                l = 0
                Dim dc0overa2_sum As Single = 0

                For j = 0 To i - 1
                    ddStat(j) = -999.0F
                    ' Each station's monthly value comes from the first table row with that wmonr,
                    ' taken from column dd1 through dd12 for month m.
                    sFiltre = "wmonr = " & delta(j)
                    sOrdre = "wmonr DESC"
                    varResDD = myData.Select(sFiltre, sOrdre, DataViewRowState.CurrentRows)
                    If varResDD.Length > 0 Then
                        ddStat(j) = varResDD(0).Item("dd" & (m + 1))
                    Else
                        ddStat(j) = -999.0F
                    End If

                    'method of optimal interpolation
                    ' r0 = signal covariance matrix for data values (IN)
                    ' rin = diagonal matrix: (r0=observation error covariance matrix)
                    r0overa2 = dee(j) / dlimax    ' == r0/(alfa^2)
                    ' The −100 test drops missing (−999) values. The r > 0 test avoids dividing by
                    ' zero for a station at zero distance.
                    If ddStat(j) > -100 And r0overa2 > 0 Then

                        dc0overa2_sum += ((1 - r0overa2) ^ 2) / (r0overa2 ^ 2)

                    End If

                Next

                dmin = 10000
                For l = 0 To i - 1
                    If dee(l) > 0 And dee(l) < dmin Then
                        dmin = dee(l)
                    End If
                Next
                dMoy = 0.0
                k = 0

                For l = 0 To i - 1
                    r0overa2 = dee(l) / dlimax
                    If ddStat(l) > -100 And r0overa2 > 0 Then
                        ' Continuing the example, directions 90 and 180 with weights 16 and 2.25
                        ' give (1440 + 405)/18.25 ≈ 101.1.
                        dMoy += ddStat(l) * (((1 - r0overa2) ^ 2) / (r0overa2 ^ 2))
                    End If
                Next

                ' A station nearer than 1 with a valid value overrides the weighted mean. When no
                ' weight was summed, the month is marked −999.
                If dee(0) < 1 And ddStat(0) > -80 Then
                    fdd = ddStat(0)
                Else
                    If dc0overa2_sum > 0.0 Then
                        fdd = dMoy / dc0overa2_sum
                    Else
                        fdd = -999.0F
                    End If
                End If

                ddi(m) = Math.Round(fdd, 1)
                'm mois
                j = i
                If ddi(m) > -990 Then
                    ' Monthly directions are summed as vectors whose lengths are that month's
                    ' speed in ffi. Months marked missing add nothing.
                    ffx += ffi(m) * Math.Cos(ddi(m) * DGTORD) ' making a vector average
                    ffy += ffi(m) * Math.Sin(ddi(m) * DGTORD)
                End If

            Next

            'filtre sur le ffi
            If ffi(12) <= 0 Then
                ' Without a usable annual speed the annual value is the mean of the valid months.
                ddi(12) = MeanOfValidMonthlyDirections()
            Else
                ' The annual angle is rebuilt from the vector sum into the range (0, 360]. If ffy
                ' > 0, 90 − atan(ffx/ffy) gives the angle, so ffx = 0 gives 90. If ffy < 0, 270 −
                ' atan(ffx/ffy) covers the lower half. A due-east sum (ffy = 0, ffx > 0) is
                ' written as 360, not 0.
                If ffy > 0 Then
                    ddi(12) = Math.Round((90 - RDTODG * Math.Atan(ffx / ffy)))
                Else
                    If ffy < 0 Then
                        ddi(12) = Math.Round((270 - RDTODG * Math.Atan(ffx / ffy)))
                    Else
                        If ffx > 0 Then
                            ddi(12) = 360
                        Else
                            If ffx < 0 Then
                                ddi(12) = 180
                            End If
                        End If
                    End If
                End If
            End If
            ' Leaving here keeps the weighted path from running into the single-station block
            ' below.
            Exit Sub

            'si pluie mnd max dist = 200km SEULEMENT UN PLUVIO EST CONSIDERE (forcement)
dd1:        For m = 0 To 11
                sFiltre = "wmonr = " & delta(0)
                sOrdre = "wmonr DESC"
                varResDD = myData.Select(sFiltre, sOrdre, DataViewRowState.CurrentRows)
                If varResDD.Length > 0 Then
                    fdd = varResDD(0).Item("dd" & (m + 1))
                Else
                    fdd = -999.0F
                End If
                ddi(m) = Math.Round(fdd, 1)
                If ddi(m) > -990 Then
                    ffx += ffi(m) * Math.Cos(ddi(m) * DGTORD) ' making a vector average
                    ffy += ffi(m) * Math.Sin(ddi(m) * DGTORD)
                End If
r2:         Next

            'filtre sur le ffi
            If ffi(12) <= 0 Then
                ' Without a usable annual speed the annual value is the mean of the valid months.
                ddi(12) = MeanOfValidMonthlyDirections()
            Else
                If ffy > 0 Then
                    ddi(12) = Math.Round((90 - RDTODG * Math.Atan(ffx / ffy)))
                Else
                    If ffy < 0 Then
                        ddi(12) = Math.Round((270 - RDTODG * Math.Atan(ffx / ffy)))
                    Else
                        If ffx > 0 Then
                            ddi(12) = 360
                        Else
                            If ffx < 0 Then
                                ddi(12) = 180
                            End If
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' Any failure, such as a null monthly field that cannot be converted, leaves all
            ' thirteen values at −999.
            Dim s As String = ex.Message
            For m = 0 To 12
                ddi(m) = -999
                ddi(12) = -999
            Next
        End Try
        Exit Sub

ninth:
        ' Reached only when no station qualified even within dlimax 3000.
        For m = 0 To 12
            ddi(m) = -999
        Next
    End Sub


#End Region

    ''' <summary>
    ''' Mean of the monthly directions ddi(0..11) that are present, or -999 when none is.
    ''' </summary>
    Private Function MeanOfValidMonthlyDirections() As Short
        ' Valid months are summed as whole numbers and divided as a Double.
        Dim sum As Integer = 0, n As Integer = 0
        For m = 0 To 11
            If ddi(m) > -990 Then
                sum += ddi(m)
                n += 1
            End If
        Next
        ' CShort rounds half to even, so months of 90 and 91 give 90.5, which becomes 90, while 90
        ' and 100 give 95.
        If n > 0 Then Return CShort(sum / n)
        Return -999
    End Function

End Module
