' Fills ghi(0..11) with monthly values for the site in the module fields latitude, longitude and
' altitude, and ghi(12) with their mean, from the gh1..gh12 columns of nearby stations. Stations
' come from radiation_tmy3, or from mn80xt_gh when too few lie near the site, inside a search
' window that widens step by step. They are ranked by effective distance and scaled by monthly
' factors from station_hhor7.txt. Their ratios to GetGhex are averaged with distance weights, then
' blended with GhInt_Sat. NStatGhFlag, nearestGh and NearestStationGh record the outcome, and
' ZonalMean_GH covers some no-data paths.
Imports MN8.Shared
Imports System.IO
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Math
Imports System.Data.SQLite

Partial Public Module InterPolation
    ''' <summary>
    ''' Control moves by labels. 50 reloads the table. The first window uses DistMax 200, and labels
    ''' 1, 2, 4 and 6 are windows of 300, 500, 1000 and 2000. 7 filters and ranks stations, 13 uses
    ''' one coincident station, and 16 gives up to ZonalMean_GH.
    ''' </summary>
    Friend Sub GhInterPolGeo_tmy3usa()

#Region "Declarations of geographical interpolation in tmy3"
        Dim Dist_Eff As Single
        Dim FFile, Flag As Short
        Dim NStatProf1, i, j, NBasStatGhFlag, NStatGhJaFlag, Lon_Min, Lat_Min, Lat_Max, Lon_Max As Short
        Dim Phi1, Lambda1, CosPhi1, CosPhi2, CosLambda1, CosLambda2, x, SinLambda2, SinLambda1, SinPhi2, SinPhi1, Dist, Dist_Ratio, DistMax As Single
        Dim My_row As Integer
        ' Candidate lists indexed 0..120; the guard NStatProf1 < 121 below keeps at most 121
        ' candidates.
        Dim WMONrT(120) As String
        Dim lat_StatT(120) As Single
        Dim Alt_StatT(120) As Short
        Dim Dist_StatT(120), long_StatT(120) As Single
        Dim NearestDIfStatT(120), NearestGhStat(120) As String
        Dim Dist_Stat(120), Lat_Stat(120) As Single
        Dim Alt_Stat(120) As Short
        Dim NearestDIfStat(120) As String
        Dim Long_Stat(120) As Single
        Dim Ghex_Stat(6) As Single
        Dim NearestDist As Single
        Dim GhStat(5) As Single
        Dim Gh_Stat_final, Sum_WeightedRatio, Sum_Weight As Single
        Dim SqlSelect, SqlSort As String
        Dim RowsAltM(), row() As DataRow
        Dim Sql, SqlStatSort As String
        Dim Lon_Grad_hilf As Single
        Dim Deltah As Object
        Dim MonthNr As Short
        Dim GhInt_Sat_iProfile, D_h_Alt_Sat_Stat, GHInt_Stat, Ghi_MEAN_STAT_SAT As Single
        Dim IStat, nGhMonths As Short
        Dim IMo As Short
        Dim number As Double
        ' Monthly factors per selected station as HelpStatGEO(month, slot), read from
        ' station_hhor7.txt; -999 marks a station absent from the file, and factors of 0 or less
        ' are never applied.
        Dim HelpStatGEO(12, 6) As Single
        Dim values(12) As Single
        Dim MinDist, MaxDist As Single
        Dim Altitude_Sat_Interpol_iRadTemp As Single = 0
#End Region

        NotPossFlag = 0
        Try
            Sql = "SELECT * FROM radiation_tmy3"
            SqlStatSort = "SELECT * FROM mn70_tmy3"

            ' Inside this lat/lon box the site altitude comes from Altitude_europe_2km, falling
            ' back to AltitudeX_0125 when that returns below -500; outside the box only
            ' AltitudeX_0125 is used. The gap to altitude later fades the satellite share.
            If latitude > 33 And latitude < 60.35 And longitude > -11 And longitude < 28 Then
                Altitude_Sat_Interpol_iRadTemp = Altitude_europe_2km(latitude, longitude, datadir)
                If Altitude_Sat_Interpol_iRadTemp < -500 Then Altitude_Sat_Interpol_iRadTemp = AltitudeX_0125(latitude, longitude, datadir)
            Else
                Altitude_Sat_Interpol_iRadTemp = AltitudeX_0125(latitude, longitude, datadir)
            End If
50:
            ' Reloaded whenever Sql switches to mn80xt_gh; every window filter below runs in
            ' memory with DataTable.Select on this table.
            Dim dt As DataTable = dbHelper.GetDataTable(Sql, "data")
            ' ghi(12) is the running sum for the yearly mean on both the multi-station and the
            ' single-station path.
            ghi(12) = 0
            DistMax = 200     'T4/10/06
            ' Lat_Min and the other bounds are Short, so each window edge is rounded to a whole
            ' degree.
            Lat_Min = latitude - 2
            Lat_Max = latitude + 2
            ' The longitude half-width grows as 2/cos(latitude), e.g. Round(2/0.5) = 4 degrees at
            ' 60°; near the poles it is capped at 179.
            If Cos(latrad) > 0.01 Then
                Lon_Grad_hilf = Round(2 / Cos(latrad), 0)
                If Lon_Grad_hilf > 179 Then Lon_Grad_hilf = 179
            Else
                Lon_Grad_hilf = 179
            End If
            Lon_Min = longitude - Lon_Grad_hilf
            If Lon_Min < -180 Then Lon_Min = Lon_Min + 360
            Lon_Max = longitude + Lon_Grad_hilf
            If Lon_Max > 180 Then Lon_Max = Lon_Max - 360

            ' After wrapping, Lon_Min > Lon_Max means the window crosses ±180, so the longitude
            ' test becomes an OR: longitude 179 with half-width 4 gives 175 and 183-360 = -177,
            ' selecting lon > 175 or lon < -177.
            If Lon_Min > Lon_Max Then
                SqlStatSort = "lat > " & Lat_Min & " and lat < " & Lat_Max & " and " &
                "(lon > " & Lon_Min & " or lon < " & Lon_Max & ")"

            Else
                SqlStatSort = "lat > " & Lat_Min & " and lat < " & Lat_Max & " and " &
                "lon > " & Lon_Min & " and lon < " & Lon_Max

            End If
            SqlSelect = SqlStatSort
            SqlSort = "wmonr DESC"
            row = dt.Select(SqlSelect, SqlSort, DataViewRowState.CurrentRows)

            ' With one row or none in the 200 window, radiation_tmy3 is dropped for mn80xt_gh and
            ' the search restarts at 50; if mn80xt_gh is already loaded, the search jumps to the
            ' 500 window.
            If row.Length > 1 Then
            Else
                If Sql = "SELECT * FROM radiation_tmy3" Then
                    Sql = "SELECT * FROM mn80xt_gh"
                    SqlStatSort = "SELECT * FROM mn80xt_stations"
                    GoTo 50
                Else
                    GoTo 2
                End If
            End If

            ' More than ten rows go straight to ranking; otherwise the window widens to 300.
            If row.Length > 10 Then GoTo 7
1:          DistMax = 300     'T4/10/06
            Lat_Min = latitude - 3
            Lat_Max = latitude + 3
            If Cos(latrad) > 0.01 Then
                Lon_Grad_hilf = Round(3 / Cos(latrad), 0)
                If Lon_Grad_hilf > 179 Then Lon_Grad_hilf = 179
            Else
                Lon_Grad_hilf = 179
            End If
            Lon_Min = longitude - Lon_Grad_hilf
            If Lon_Min < -180 Then Lon_Min = Lon_Min + 360
            Lon_Max = longitude + Lon_Grad_hilf
            If Lon_Max > 180 Then Lon_Max = Lon_Max - 360

            If Lon_Min > Lon_Max Then
                SqlStatSort = "lat > " & Lat_Min & " and lat < " & Lat_Max & " and " &
                "(lon > " & Lon_Min & " or lon < " & Lon_Max & ")"

            Else
                SqlStatSort = "lat > " & Lat_Min & " and lat < " & Lat_Max & " and " &
                "lon > " & Lon_Min & " and lon < " & Lon_Max

            End If
            SqlSelect = SqlStatSort
            SqlSort = "wmonr DESC"
            row = dt.Select(SqlSelect, SqlSort, DataViewRowState.CurrentRows)

            If row.Length > 10 Then GoTo 7

            ' Still ten rows or fewer at 300 in radiation_tmy3: the whole search repeats from 200
            ' on mn80xt_gh. On mn80xt_gh it goes on to 500, 1000 and 2000, and the 2000 window is
            ' used whatever its row count.
            If Sql = "SELECT * FROM radiation_tmy3" Then
                Sql = "SELECT * FROM mn80xt_gh"
                SqlStatSort = "SELECT * FROM mn80xt_stations"
                GoTo 50
            End If
2:          DistMax = 500     'T4/10/06
            Lat_Min = latitude - 5
            Lat_Max = latitude + 5
            If Cos(latrad) > 0.01 Then
                Lon_Grad_hilf = Round(5 / Cos(latrad), 0)
                If Lon_Grad_hilf > 179 Then Lon_Grad_hilf = 179
            Else
                Lon_Grad_hilf = 179
            End If
            Lon_Min = longitude - Lon_Grad_hilf
            If Lon_Min < -180 Then Lon_Min = Lon_Min + 360
            Lon_Max = longitude + Lon_Grad_hilf
            If Lon_Max > 180 Then Lon_Max = Lon_Max - 360

            If Lon_Min > Lon_Max Then
                SqlStatSort = "lat > " & Lat_Min & " and lat < " & Lat_Max & " and " &
                "(lon > " & Lon_Min & " or lon < " & Lon_Max & ")"

            Else
                SqlStatSort = "lat > " & Lat_Min & " and lat < " & Lat_Max & " and " &
                "lon > " & Lon_Min & " and lon < " & Lon_Max

            End If
            SqlSelect = SqlStatSort
            SqlSort = "wmonr DESC"
            row = dt.Select(SqlSelect, SqlSort, DataViewRowState.CurrentRows)

            If row.Length > 10 Then GoTo 7

4:          DistMax = 1000     'T4/10/06
            Lat_Min = latitude - 10
            Lat_Max = latitude + 10
            If Cos(latrad) > 0.01 Then
                Lon_Grad_hilf = Round(10 / Cos(latrad), 0)
                If Lon_Grad_hilf > 179 Then Lon_Grad_hilf = 179
            Else
                Lon_Grad_hilf = 179
            End If
            Lon_Min = longitude - Lon_Grad_hilf
            If Lon_Min < -180 Then Lon_Min = Lon_Min + 360
            Lon_Max = longitude + Lon_Grad_hilf
            If Lon_Max > 180 Then Lon_Max = Lon_Max - 360

            If Lon_Min > Lon_Max Then
                SqlStatSort = "lat > " & Lat_Min & " and lat < " & Lat_Max & " and " &
                "(lon > " & Lon_Min & " or lon < " & Lon_Max & ")"

            Else
                SqlStatSort = "lat > " & Lat_Min & " and lat < " & Lat_Max & " and " &
                "lon > " & Lon_Min & " and lon < " & Lon_Max

            End If
            SqlSelect = SqlStatSort
            SqlSort = "wmonr DESC"
            row = dt.Select(SqlSelect, SqlSort, DataViewRowState.CurrentRows)

            If row.Length > 10 Then GoTo 7
6:          DistMax = 2000     'T4/10/06
            Lat_Min = latitude - 20
            Lat_Max = latitude + 20
            If Cos(latrad) > 0.01 Then
                Lon_Grad_hilf = Round(20 / Cos(latrad), 0)
                If Lon_Grad_hilf > 179 Then Lon_Grad_hilf = 179
            Else
                Lon_Grad_hilf = 179
            End If
            Lon_Min = longitude - Lon_Grad_hilf
            If Lon_Min < -180 Then Lon_Min = Lon_Min + 360
            Lon_Max = longitude + Lon_Grad_hilf
            If Lon_Max > 180 Then Lon_Max = Lon_Max - 360

            If Lon_Min > Lon_Max Then
                SqlStatSort = "lat > " & Lat_Min & " and lat < " & Lat_Max & " and " &
                "(lon > " & Lon_Min & " or lon < " & Lon_Max & ")"

            Else
                SqlStatSort = "lat > " & Lat_Min & " and lat < " & Lat_Max & " and " &
                "lon > " & Lon_Min & " and lon < " & Lon_Max

            End If
            SqlSelect = SqlStatSort
            SqlSort = "wmonr DESC"
            row = dt.Select(SqlSelect, SqlSort, DataViewRowState.CurrentRows)

7:          NStatProf1 = 0
            If row.Length > 0 Then

                For My_row = 0 To row.Length - 1
                    Flag = 0
                    ' For a row whose fifth column is null, Flag stays 0, so neither test below
                    ' can select it.
                    If IsDBNull(row(My_row).Item(4)) = False Then
                        Phi1 = DGTORD * CSng(row(My_row).Item("lat"))
                        Lambda1 = DGTORD * CSng(row(My_row).Item("lon"))
                        SinLambda1 = Sin(Lambda1)
                        CosLambda1 = Cos(Lambda1)
                        SinLambda2 = Sin(lonrad)
                        CosLambda2 = Cos(lonrad)
                        SinPhi1 = Sin(Phi1)
                        CosPhi1 = Cos(Phi1)
                        SinPhi2 = Sin(latrad)
                        CosPhi2 = Cos(latrad)
                        'chord length between station and site on the unit sphere
                        x = Sqrt((CosPhi1 * SinLambda1 - CosPhi2 * SinLambda2) ^ 2 + (CosPhi1 * CosLambda1 - CosPhi2 * CosLambda2) ^ 2 + (SinPhi1 - SinPhi2) ^ 2)
                        ' x is the chord between both points on the unit sphere, and 2*Asin(x/2)
                        ' turns it into the central angle in radians; two points 1° apart in
                        ' latitude give about 0.01745.
                        Dist = 2 * Asin(x / 2)
                        If Dist < 0 Then Dist = -Dist
                        If Dist > PI / 2 Then Dist = Dist - PI / 2
                        ' Deltah enlarges the distance by 0.3 per degree of latitude difference,
                        ' times 1 plus the mean sine of both latitudes; for a station 1° north of
                        ' a site at 45°: 1 + 0.3*1*(1+0.713) ≈ 1.514.
                        Deltah = 1 + 0.3 * Abs(latrad - Phi1) * RDTODG * (1 + (SinPhi1 + SinPhi2) / 2)
                        ' Continuing the example at equal altitude: 0.01745*6378 ≈ 111.3, times
                        ' 1.514 ≈ 168.5, inside the 200 window; an altitude difference of 400 adds
                        ' 0.15*400 = 60, giving sqrt(111.3²+60²) ≈ 126.4 and 191.4.
                        Dist_Eff = Deltah * Sqrt((Dist * 6378) ^ 2 + (0.15 * (row(My_row).Item("alt") - altitude)) ^ 2)
                        If Dist_Eff < DistMax Then
                            Flag = 0

                            ' Flag counts monthly columns that are not negative, only for stations
                            ' inside DistMax; more than six are needed to become a candidate.
                            If row(My_row).Item("gh1") >= 0 Then Flag = Flag + 1
                            If row(My_row).Item("gh2") >= 0 Then Flag = Flag + 1
                            If row(My_row).Item("gh3") >= 0 Then Flag = Flag + 1
                            If row(My_row).Item("gh4") >= 0 Then Flag = Flag + 1
                            If row(My_row).Item("gh5") >= 0 Then Flag = Flag + 1
                            If row(My_row).Item("gh6") >= 0 Then Flag = Flag + 1
                            If row(My_row).Item("gh7") >= 0 Then Flag = Flag + 1
                            If row(My_row).Item("gh8") >= 0 Then Flag = Flag + 1
                            If row(My_row).Item("gh9") >= 0 Then Flag = Flag + 1
                            If row(My_row).Item("gh10") >= 0 Then Flag = Flag + 1
                            If row(My_row).Item("gh11") >= 0 Then Flag = Flag + 1
                            If row(My_row).Item("gh12") >= 0 Then Flag = Flag + 1
                        End If
                    End If
                    ' And binds tighter than Or, so this reads (Flag > 6 and |latitude| > 65) or
                    ' (Flag = 12 and |latitude| <= 65). A station within 1 of the site that meets
                    ' it is used alone at label 13, ending the scan.
                    If Dist_Eff <= 1 And
                (Flag > 6 And Abs(latitude) > 65 Or Flag = 12 _
                 And Abs(latitude) <= 65) Then
                        NearestGhStat(0) = CStr(row(My_row).Item("wmonr"))
                        Dist_Stat(0) = Dist_Eff
                        Lat_Stat(0) = CSng(row(My_row).Item("lat"))
                        Alt_Stat(0) = CShort(row(My_row).Item("alt"))
                        Long_Stat(0) = CSng(row(My_row).Item("lon"))
                        NearestDIfStatT(0) = CStr(0)
                        NearestDIfStat(0) = NearestDIfStatT(0)
                        NStatProf1 = 1
                        GoTo 13
                    End If
                    ' Candidates are stored unsorted in the ...T arrays, in the wmonr DESC order
                    ' of the selection.
                    If Dist_Eff < DistMax And Flag > 6 And NStatProf1 < 121 Then
                        NStatProf1 = NStatProf1 + 1
                        WMONrT(NStatProf1 - 1) = CStr(row(My_row).Item("wmonr"))
                        Dist_StatT(NStatProf1 - 1) = Dist_Eff
                        lat_StatT(NStatProf1 - 1) = CSng(row(My_row).Item("lat"))
                        Alt_StatT(NStatProf1 - 1) = CShort(row(My_row).Item("alt"))
                        long_StatT(NStatProf1 - 1) = CSng(row(My_row).Item("lon"))
                        NearestDIfStatT(NStatProf1 - 1) = CStr(0)
                        ' When NearCH and InOutCH accept the site and LaKoX lies between 560 and
                        ' 680, the line LaKoY = -97 + 0.387*LaKoX splits the area. In the 60-wide
                        ' band below it, station 67350 gets 60 added to its stored distance. In
                        ' the band above, station 67240 does, which moves it back in the distance
                        ' sort. Dist_Eff itself is unchanged.
                        If NearCH(longitude, latitude) Then
                            If InOutCH(LaKoX, LaKoY, datadir) Then
                                If LaKoX > 560 And LaKoX < 680 Then
                                    If LaKoY < -97 + 0.387 * LaKoX And LaKoY > -97 + 0.387 * LaKoX - 60 Then
                                        If row(My_row).Item("wmonr") = "67350" Then
                                            Dist_StatT(NStatProf1 - 1) = Dist_Eff + 60
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        If NearCH(longitude, latitude) Then
                            If InOutCH(LaKoX, LaKoY, datadir) Then
                                If LaKoX > 560 And LaKoX < 680 Then
                                    If LaKoY > -97 + 0.387 * LaKoX And LaKoY < -97 + 0.387 * LaKoX + 60 Then
                                        If row(My_row).Item("wmonr") = "67240" Then
                                            Dist_StatT(NStatProf1 - 1) = Dist_Eff + 60
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next My_row
            End If
            ' No candidate at all: 200 and 300 jump to 500, 500 to 1000, and 1000 to 2000; at 2000
            ' the code goes on with none.
            If NStatProf1 = 0 Then
                Select Case DistMax
                    Case 200 To 300
                        GoTo 2
                    Case 500
                        GoTo 4
                    Case 1000
                        GoTo 6
                End Select
            End If
            ' One or two candidates at 200 or 300 widen the window once more; from 500 on, any
            ' positive count is accepted.
            If NStatProf1 < 3 Then
                Select Case DistMax
                    Case 200
                        GoTo 1
                    Case 300
                        GoTo 2
                End Select
            End If

            ' With six or more candidates, distances are sorted together with their wmonr keys,
            ' and the other attributes are found again by key. Array.IndexOf returns the first
            ' match, so a repeated wmonr takes the first entry's attributes. Only the six nearest
            ' are kept.
            If NStatProf1 > 5 Then
                Dim Dist_StatSorted(NStatProf1 - 1) As Single, STABaT(NStatProf1 - 1) As String
                Array.Copy(Dist_StatT, Dist_StatSorted, NStatProf1)
                Array.Copy(WMONrT, STABaT, NStatProf1)
                Array.Sort(Dist_StatSorted, STABaT)
                For i = 0 To NStatProf1 - 1
                    IStat = Array.IndexOf(WMONrT, STABaT(i))
                    Alt_Stat(i) = Alt_StatT(IStat)
                    NearestDIfStat(i) = NearestDIfStatT(IStat)
                    Lat_Stat(i) = lat_StatT(IStat)
                    Long_Stat(i) = long_StatT(IStat)
                Next
                If NStatProf1 > 6 Then
                    NStatProf1 = 6
                End If
                Array.Copy(Dist_StatSorted, Dist_Stat, NStatProf1)
                Array.Copy(STABaT, NearestGhStat, NStatProf1)
            Else
                ' Fewer than six candidates are copied in selection order, not sorted by distance.
                If NStatProf1 > 0 Then
                    Array.Copy(Dist_StatT, Dist_Stat, NStatProf1)
                    Array.Copy(WMONrT, NearestGhStat, NStatProf1)
                    Array.Copy(Alt_StatT, Alt_Stat, NStatProf1)
                    Array.Copy(lat_StatT, Lat_Stat, NStatProf1)
                    Array.Copy(long_StatT, Long_Stat, NStatProf1)
                    Array.Copy(NearestDIfStatT, NearestDIfStat, NStatProf1)
                Else
                    ' No candidate at 61° latitude or more leads to label 16; below that, the
                    ' monthly loop runs with no stations and falls back on GhInt_Sat.
                    If Abs(latitude) >= 61 Then GoTo 16
                End If
            End If

            Try

                FFile = FreeFile()
                ' Each line must hold 13 tab-separated fields, a station number and twelve monthly
                ' factors; any other count, or an unparsable number, ends in error "107".
                FileOpen(FFile, datadir & "station_hhor7.txt", OpenMode.Input)
                i = 0
                For j = 0 To NStatProf1 - 1
                    For IMo = 0 To 11
                        HelpStatGEO(IMo, j) = -999
                    Next
                Next

                Do Until EOF(FFile)
                    i = i + 1
                    Dim stationtext = LineInput(FFile)

                    'read tab-delimited values from stationtext
                    Dim stationline = stationtext.Split(vbTab)
                    If stationline.Length <> 13 Then Throw New Exception("Invalid number of values in file station_hhor7.txt")

                    'parse stationline
                    number = CDbl(stationline(0))
                    For IMo = 1 To 12
                        values(IMo) = Val(stationline(IMo))
                    Next

                    'save values
                    For j = 0 To NStatProf1 - 1
                        ' A selected id shorter than ten characters is compared numerically with
                        ' the line's number; a station listed twice keeps the factors of its last
                        ' line.
                        If NearestGhStat(j).Length < 10 Then
                            If number = CDbl(NearestGhStat(j)) Then
                                For IMo = 0 To 11
                                    HelpStatGEO(IMo, j) = values(IMo + 1)
                                Next
                            End If
                        End If
                    Next
                Loop

                FileClose(FFile)
            Catch ex As Exception
                Dim errormsg = ex.Message
                FileClose(FFile)
                Throw New Exception("107")
            End Try


            ' Each month recomputes the station ratios, the weights and the nearest distance.
            For MonthNr = 0 To 11
                NBasStatGhFlag = 0
                Sum_Weight = 0

                For j = 0 To NStatProf1 - 1
                    GhStat(j) = -999
                    Ghex_Stat(j) = CSng(GetGhex(MonthNr, Lat_Stat(j), Long_Stat(j)))
                    SqlSelect = "wmonr = " & NearestGhStat(j)
                    SqlSort = "wmonr DESC"
                    RowsAltM = dt.Select(SqlSelect, SqlSort, DataViewRowState.CurrentRows)
                    If RowsAltM.Length > 0 Then
                        ' A positive station value is multiplied by its factor, then divided by
                        ' GetGhex at the station, giving a ratio that is 0 where GetGhex is 2 or
                        ' less. A value of 0 or less counts as 0 where GetGhex is 2 or less and as
                        ' missing (-999) otherwise.
                        GhStat(j) = CSng(RowsAltM(0).Item("gh" & CStr(MonthNr + 1)))
                        If GhStat(j) > 0 Then
                            If HelpStatGEO(MonthNr, j) > 0 Then GhStat(j) = HelpStatGEO(MonthNr, j) * GhStat(j)
                            If Ghex_Stat(j) > 2 Then
                                GhStat(j) = GhStat(j) / Ghex_Stat(j)
                            Else
                                GhStat(j) = 0
                            End If
                        Else
                            If Ghex_Stat(j) <= 2 Then
                                GhStat(j) = 0
                            Else
                                GhStat(j) = -999
                            End If
                        End If
                    Else
                        GhStat(j) = -999
                    End If
                    ' The weight is (1-r)²/r² with r = distance/DistMax: at DistMax 200, a station
                    ' at 50 (r = 0.25) weighs 9 and one at 150 (r = 0.75) about 0.111. Missing
                    ' stations and a zero distance are left out.
                    Dist_Ratio = Dist_Stat(j) / DistMax
                    If GhStat(j) > -100 And Dist_Ratio > 0 Then
                        Sum_Weight = Sum_Weight + (1 - Dist_Ratio) ^ 2 / Dist_Ratio ^ 2
                    End If
                Next j

                ' NearestStationGh gets the selected ids ordered by distance; with six stations
                ' they are already sorted. nearestGh gets the smallest distance, or 10000 when
                ' nothing was selected.
                If NStatProf1 < 6 And NStatProf1 > 0 Then
                    Dim Dist_ProfT(NStatProf1 - 1) As Single
                    Array.Copy(NearestGhStat, NearestStationGh, NStatProf1)
                    Array.Copy(Dist_Stat, Dist_ProfT, NStatProf1)
                    Array.Sort(Dist_ProfT, NearestStationGh)
                    NearestDist = Dist_ProfT(0)
                Else
                    If NStatProf1 > 0 Then
                        NearestDist = Dist_Stat(0)
                        For i = 0 To 5
                            NearestStationGh(i) = NearestGhStat(i)
                        Next
                    Else
                        NearestDist = 10000
                        NearestStationGh(0) = ""
                        NearestStationGh(1) = ""
                        NearestStationGh(2) = ""
                    End If
                End If
                nearestGh = NearestDist
                If NStatProf1 > 0 Then
                    Sum_WeightedRatio = 0
                    NStatGhJaFlag = 0
                    For i = 0 To NStatProf1 - 1
                        Dist_Ratio = Dist_Stat(i) / DistMax
                        If GhStat(i) > -100 And Dist_Ratio > 0 Then
                            Sum_WeightedRatio = Sum_WeightedRatio + GhStat(i) * ((1 - Dist_Ratio) ^ 2 / Dist_Ratio ^ 2)
                        End If
                    Next
                    ' A first listed station closer than 1 gives back its own value, the ratio
                    ' times its GetGhex.
                    If Dist_Stat(0) < 1 And GhStat(0) > -100 Then
                        Gh_Stat_final = GhStat(0) * Ghex_Stat(0)
                    Else
                        If Sum_Weight > 0 Then
                            ' Otherwise the weighted mean ratio is scaled by GetGhex at the site:
                            ' ratios 0.5 (weight 9) and 0.6 (weight 0.111) give 4.567/9.111 ≈
                            ' 0.501. No usable weight leaves -999.
                            Gh_Stat_final = Sum_WeightedRatio / Sum_Weight * GetGhex(MonthNr, latitude, longitude)
                        Else
                            Gh_Stat_final = -999
                        End If
                    End If
                Else
                    Gh_Stat_final = -999 : ghi(MonthNr) = -999
                End If

                ' MinDist and MaxDist bound the fade from station to satellite: 10/50 in the first
                ' box, 20/100 in the wider one, and 30/200 elsewhere.
                If latitude > 27 And latitude < 63 And longitude > -19 And longitude < 30 Then
                    MinDist = 10 : MaxDist = 50
                    D_h_Alt_Sat_Stat = Abs(altitude - Altitude_Sat_Interpol_iRadTemp)
                Else
                    If latitude > -62 And latitude < 62 And longitude > -50 And longitude < 50 Then
                        MinDist = 20 : MaxDist = 100
                        D_h_Alt_Sat_Stat = Abs(altitude - Altitude_Sat_Interpol_iRadTemp)
                    Else
                        MinDist = 30 : MaxDist = 200
                        D_h_Alt_Sat_Stat = Abs(altitude - Altitude_Sat_Interpol_iRadTemp)
                    End If
                End If

                'Use satellite data if no stations are close and if abs(latitude)<62
                If (NearestDist > MinDist Or Gh_Stat_final < -99) And Abs(latitude) < 62 Then
                    GhInt_Sat_iProfile = GhInt_Sat(MonthNr)
                    ' Beyond MaxDist, the satellite value is taken whenever it is not negative.
                    If NearestDist > MaxDist Then
                        If GhInt_Sat_iProfile >= 0 Then
                            ghi(MonthNr) = GhInt_Sat_iProfile
                        Else
                            ghi(MonthNr) = Round(Gh_Stat_final, 1)
                        End If
                    Else
                        If GhInt_Sat_iProfile >= 0 Then
                            GHInt_Stat = Round(Gh_Stat_final, 1)
                            If GHInt_Stat >= 0 And GhInt_Sat_iProfile >= 0 Then
                                ' Between MinDist and MaxDist, the satellite share grows linearly:
                                ' with 20/100 and NearestDist 40 it is (40-20)/80 = 0.25, and the
                                ' station share is 0.75.
                                Ghi_MEAN_STAT_SAT = GHInt_Stat * (1 - (NearestDist - MinDist) / (MaxDist - MinDist)) + GhInt_Sat_iProfile * ((NearestDist - MinDist) / (MaxDist - MinDist))
                                NotPossFlag = 0
                                ' A site-to-grid altitude gap below 200 keeps the blend. At 300
                                ' the result is 0.75 blend plus 0.25 station. From 600 on, only
                                ' the station value is used.
                                If D_h_Alt_Sat_Stat < 200 Then
                                    ghi(MonthNr) = Ghi_MEAN_STAT_SAT
                                Else
                                    If D_h_Alt_Sat_Stat < 600 Then
                                        ghi(MonthNr) = Ghi_MEAN_STAT_SAT * (1 - (D_h_Alt_Sat_Stat - 200) / 400) + GHInt_Stat * ((D_h_Alt_Sat_Stat - 200) / 400)
                                    Else
                                        ghi(MonthNr) = GHInt_Stat
                                    End If
                                End If
                            Else
                                If GHInt_Stat >= 0 Then
                                    ghi(MonthNr) = GHInt_Stat
                                    NotPossFlag = 0
                                Else
                                    If GhInt_Sat_iProfile >= 0 Then
                                        ghi(MonthNr) = GhInt_Sat_iProfile
                                        NotPossFlag = 0
                                    Else
                                        ghi(MonthNr) = -999
                                        ' -11988 (12 × -999) outweighs the later months, so
                                        ' the yearly mean stays negative and counts as missing.
                                        ghi(12) = -11988
                                    End If
                                End If
                            End If
                        Else
                            ' A negative satellite value leaves the station result.
                            ghi(MonthNr) = Round(Gh_Stat_final, 1)
                            NotPossFlag = 0
                        End If
                    End If
                Else
                    ghi(MonthNr) = Round(Gh_Stat_final, 1)
                End If
                ' Missing months are left out of the sum and of the yearly divisor.
                If ghi(MonthNr) > -99 Then ghi(12) = ghi(12) + ghi(MonthNr) : nGhMonths = nGhMonths + 1

            Next MonthNr

            If nGhMonths > 0 Then ghi(12) = ghi(12) / nGhMonths Else ghi(12) = -999

            ' NStatGhFlag is the number of stations used, or 90 when the nearest lies beyond
            ' MaxDist below 62° latitude.
            NStatGhFlag = NStatProf1
            If NearestDist > MaxDist And Abs(latitude) < 62 Then
                NStatGhFlag = 98 - NStatProf1
                If NearestDist > MaxDist Then
                    NStatGhFlag = 90
                End If
            End If

            ' At 61° latitude or more, missing ghi(2) and ghi(8) together discard the result for
            ' label 16.
            If ghi(2) < 0 And ghi(8) < 0 And Abs(latitude) >= 61 Then GoTo 16
            ' Returning here skips the ZonalMean_GH check after the Try block, so only the
            ' single-station path reaches it.
            Exit Sub
13:
            ' Single-station path: the same factor file is read, and only slot 0 is filled.
            Try
                FFile = FreeFile()
                FileOpen(FFile, datadir & "station_hhor7.txt", OpenMode.Input)
                i = 0
                For j = 0 To NStatProf1 - 1
                    For IMo = 0 To 11
                        HelpStatGEO(IMo, j) = -999
                    Next
                Next

                Do Until EOF(FFile)
                    i = i + 1
                    Dim stationtext = LineInput(FFile)

                    'read tab-delimited values from stationtext
                    Dim stationline = stationtext.Split(vbTab)
                    If stationline.Length <> 13 Then Throw New Exception("Invalid number of values in file station_hhor7.txt")

                    'parse stationline
                    number = CDbl(stationline(0))
                    For IMo = 1 To 12
                        values(IMo) = Val(stationline(IMo))
                    Next

                    'save values
                    For j = 0 To NStatProf1 - 1
                        If NearestGhStat(j).Length < 10 Then
                            If number = CDbl(NearestGhStat(j)) Then
                                For IMo = 0 To 11
                                    HelpStatGEO(IMo, j) = values(IMo + 1)
                                Next
                            End If
                        End If
                    Next
                Loop

                FileClose(FFile)
            Catch ex As Exception
                Dim errormsg = ex.Message
                FileClose(FFile)
                Throw New Exception("107")
            End Try
            nearestGh = Dist_Stat(0)
            NearestStationGh(0) = NearestGhStat(0)
            For MonthNr = 0 To 11
                SqlSelect = "wmonr = " & NearestGhStat(0)
                SqlSort = "wmonr DESC"
                RowsAltM = dt.Select(SqlSelect, SqlSort, DataViewRowState.CurrentRows)
                If RowsAltM.Length > 0 Then
                    Gh_Stat_final = CSng(RowsAltM(0).Item("gh" & CStr(MonthNr + 1)))
                    ' A negative month becomes 0 only where GetGhex at the station is 0. Otherwise
                    ' it stays negative and is left out of the yearly sum.
                    If Gh_Stat_final < 0 Then
                        Ghex_Stat(0) = CSng(GetGhex(MonthNr, Lat_Stat(0), Long_Stat(0)))
                        If Ghex_Stat(0) = 0 Then Gh_Stat_final = 0
                    End If
                    ' The factor applies only when both it and the value are positive; no
                    ' weighting or satellite blend is done, and NStatGhFlag becomes 99.
                    If HelpStatGEO(MonthNr, 0) > 0 And Gh_Stat_final > 0 Then Gh_Stat_final = HelpStatGEO(MonthNr, 0) * Gh_Stat_final
                Else
                    Gh_Stat_final = -999
                End If
                ghi(MonthNr) = Round(Gh_Stat_final, 1)
                ' Here only months of 0 or more enter the yearly sum.
                If ghi(MonthNr) >= 0 Then ghi(12) = ghi(12) + ghi(MonthNr) : nGhMonths = nGhMonths + 1
            Next MonthNr
            If nGhMonths > 0 Then ghi(12) = ghi(12) / nGhMonths Else ghi(12) = -999
            NStatGhFlag = 99

        Catch ex As Exception
            ' File errors inside arrive here as "107" too, so every failure in the Try ends with
            ' all thirteen ghi entries at -999 and NStatGhFlag 0 before rethrowing.
            Dim errormsg = ex.Message
            For MonthNr = 0 To 12
                ghi(MonthNr) = -999
            Next MonthNr
            NStatGhFlag = 0
            Throw New Exception("107")
        End Try

        ' A yearly value of exactly -999, or a nonzero NotPossFlag, hands over to ZonalMean_GH.
        If NotPossFlag Or ghi(12) = -999 Then
            ZonalMean_GH()
            NStatGhFlag = NStatProf1
        End If
        Exit Sub
16:
        ' Marks every month and the year missing, sets nearestGh to 20000 and NearestStationGh(0)
        ' to "0", then calls ZonalMean_GH with NStatGhFlag 0.
        For MonthNr = 0 To 12
            ghi(MonthNr) = -999
        Next MonthNr
        nearestGh = 20000
        NearestStationGh(0) = CStr(0)
        ZonalMean_GH()
        NStatGhFlag = 0
    End Sub

End Module
