' Sets the Prn_Strahlungsregion label from a region code, and estimates twelve monthly
' precipitation values plus their annual sum for the current site from nearby stations.
' RRInterPolGeo reads the site's position and altitude from module-level fields and loads one of
' two station tables, chosen by Period_Adaption. It widens a lat/lon search box step by step until
' enough stations fall within a distance radius. It then averages each month with distance
' weights, or copies a single station lying within a distance of 1, writing into rri and
' NStatRRFlag. If the first table yields too few stations, it retries with the other table and
' restores Period_Adaption before leaving.
Imports MN8.[Shared].DataLayer

Partial Public Module InterPolation

  ''' <summary>
  ''' Int(Region / 100) picks the prefix, and above 99 the remainder is appended; for example 203
  ''' gives "II, " and then 203 - 200 = 3, so "II, 3". Codes 0 to 99 return "III, 3" with nothing
  ''' appended. A quotient outside 0 to 5 matches no case, so the shared Prn_Strahlungsregion keeps
  ''' whatever it held before.
  ''' </summary>
  Public Function SetClimZone(ByVal Region) As String
    Select Case Int(Region / 100)
      Case 0
        Prn_Strahlungsregion = "III, 3"
      Case 1
        Prn_Strahlungsregion = "I, "
      Case 2
        Prn_Strahlungsregion = "II, "
      Case 3
        Prn_Strahlungsregion = "III, "
      Case 4
        Prn_Strahlungsregion = "IV, "
      Case 5
        Prn_Strahlungsregion = "V, "
    End Select
    If (Region > 99) Then
      ' The subtraction binds tighter than &, so the numeric remainder is computed first and then
      ' appended as text.
      Prn_Strahlungsregion = Prn_Strahlungsregion & Region - (100 * Int(Region / 100))
    End If
    Return Prn_Strahlungsregion
  End Function

  '----------------------------------------------------------------------
  Friend Sub RRInterPolGeo()
    ' Reads latitude, longitude, latrad, lonrad and altitude from module fields. It writes rri(0)
    ' to rri(11) as monthly values rounded to one decimal, and rri(12) as their sum. NStatRRFlag
    ' ends as the number of stations used (at most 6), 99 when one very close station is copied,
    ' or 0 on failure.
    Dim i As Short, j As Short, l As Short, m As Short
    Dim minlat As Short, maxlat As Short, minlong As Short, maxlong As Short
    Dim lati As Single, longi As Single
    Dim y1 As Single, y2 As Single, y3 As Single, y4 As Single
    Dim xb1 As Single, xb2 As Single, xb3 As Single, xb4 As Single
    Dim lamda As Single, alpha As Single, YY_Alt As Single
    Dim Abstd As Single, us As Single
    Dim sumz As Single, sumn As Single, rrt As Single
    Dim v As Single
    Dim nstats As Short, nstations As Short
    Dim ir As Integer
    Dim kwmo(120) As Short
    Dim StationsNamen(120) As String
    Dim breite(120) As Single
    Dim hoehe(120) As Short
    Dim abstd0(120) As Single
    Dim laenge(120) As Single
    Dim StationsNamen1(120) As String
    Dim abstd_sort(6) As Single
    Dim lage1(6) As Single
    Dim hoehe_sort(120) As Short
    Dim alif(6) As Single
    Dim alim(5) As Single
    Dim Row() As DataRow, Row0() As DataRow
    Dim selstr1, sortstr1 As String
    Dim DataTable As DataTable
    Dim SQL_Stmt As String
    Dim RR_Period As Single, RR_Nachbar As Single
    Dim dlon As Single
    Dim im0 As Short
    Dim Temp_Flag As Boolean

    Try
      ' Temp_Flag records that Period_Adaption was switched from 1 to 0 for a retry, so each exit
      ' path can set it back to 1.
      Temp_Flag = False
Start:
      ' Period_Adaption = 1 reads mn80xt_rr_0019 and any other value reads mn80xt_rr_6190; a GoTo
      ' Start after switching reloads the table and resets the annual sum.
      If (Period_Adaption = 1) Then
        SQL_Stmt = "SELECT * FROM mn80xt_rr_0019"
      Else
        SQL_Stmt = "SELECT * FROM mn80xt_rr_6190"
      End If
      DataTable = dbHelper.GetDataTable(SQL_Stmt, "data")
      ' rri(12) is the running annual total and must start at 0 so the monthly loop can add onto
      ' it.
      rri(12) = 0
      ' RR_Period serves as the search radius in km and as the divisor that turns each distance
      ' into the weight ratio v.
      RR_Period = 200
InterP_200:
      minlat = latitude - 2
      maxlat = latitude + 2
      ' The longitude half-width is the latitude half-width divided by cos(latitude), so the box
      ' spans a similar ground distance east-west; at 60 degrees, cos = 0.5 turns ±2 into ±4. Near
      ' the poles it is capped at 179, covering almost every longitude.
      If (Math.Cos(latrad) > 0.01) Then
        dlon = Math.Round(2 / Math.Cos(latrad), 0)
        If dlon > 179 Then dlon = 179
      Else
        dlon = 179
      End If
      minlong = longitude - dlon
      maxlong = longitude + dlon
      ' Bounds past ±180 wrap around; at longitude 175 with dlon 10 this gives minlong 165 and
      ' maxlong -175.
      If maxlong > 180 Then
        maxlong = maxlong - 360
      End If
      If minlong < -180 Then
        minlong = minlong + 360
      End If
      ' When wrapping makes minlong exceed maxlong, the box straddles the dateline and needs an
      ' OR, e.g. lon > 165 or lon < -175.
      If (minlong > maxlong) Then
        selstr1 = "lat > " & minlat & " and lat < " & maxlat & " and (lon > " & minlong & " or lon < " & maxlong & ")"
      Else
        selstr1 = "lat > " & minlat & " and lat < " & maxlat & " and lon > " & minlong & " and lon < " & maxlong
      End If
      sortstr1 = "wmonr DESC"
      Row = DataTable.Select(selstr1, sortstr1, DataViewRowState.CurrentRows)
      ' With at most one candidate in the ±2 box, the ±3 step is skipped; more than 10 candidates
      ' go straight to the distance filter.
      If Row.Length <= 1 Then GoTo InterP_500
      If (Row.Length > 10) Then GoTo InterP_Still
' Each following step repeats the box query with a larger half-width (3, 5, 10, 20, 30 degrees)
' and a matching radius; the 30-degree step always goes on to filtering whatever it finds.
InterP_300:
      RR_Period = 300
      minlat = latitude - 3
      maxlat = latitude + 3
      If (Math.Cos(latrad) > 0.01) Then
        dlon = Math.Round(3 / Math.Cos(latrad), 0)
        If dlon > 179 Then dlon = 179
      Else
        dlon = 179
      End If
      minlong = longitude - dlon
      maxlong = longitude + dlon
      If maxlong > 180 Then
        maxlong = maxlong - 360
      End If
      If minlong < -180 Then
        minlong = minlong + 360
      End If
      If (minlong > maxlong) Then
        selstr1 = "lat > " & minlat & " and lat < " & maxlat & " and (lon > " & minlong & " or lon < " & maxlong & ")"
      Else
        selstr1 = "lat > " & minlat & " and lat < " & maxlat & " and lon > " & minlong & " and lon < " & maxlong
      End If
      sortstr1 = "wmonr DESC"
      Row = DataTable.Select(selstr1, sortstr1, DataViewRowState.CurrentRows)
      If (Row.Length > 10) Then GoTo InterP_Still
InterP_500:
      RR_Period = 500
      minlat = latitude - 5
      maxlat = latitude + 5
      If (Math.Cos(latrad) > 0.01) Then
        dlon = Math.Round(5 / Math.Cos(latrad), 0)
        If dlon > 179 Then dlon = 179
      Else
        dlon = 179
      End If
      minlong = longitude - dlon
      maxlong = longitude + dlon
      If maxlong > 180 Then
        maxlong = maxlong - 360
      End If
      If minlong < -180 Then
        minlong = minlong + 360
      End If
      If (minlong > maxlong) Then
        selstr1 = "lat > " & minlat & " and lat < " & maxlat & " and (lon > " & minlong & " or lon < " & maxlong & ")"
      Else
        selstr1 = "lat > " & minlat & " and lat < " & maxlat & " and lon > " & minlong & " and lon < " & maxlong
      End If
      sortstr1 = "wmonr DESC"
      Row = DataTable.Select(selstr1, sortstr1, DataViewRowState.CurrentRows)
      If (Row.Length > 10) Then GoTo InterP_Still
InterP_1000:
      RR_Period = 1000
      minlat = latitude - 10
      maxlat = latitude + 10
      If (Math.Cos(latrad) > 0.01) Then
        dlon = Math.Round(10 / Math.Cos(latrad), 0)
        If dlon > 179 Then dlon = 179
      Else
        dlon = 179
      End If
      minlong = longitude - dlon
      maxlong = longitude + dlon
      If maxlong > 180 Then
        maxlong = maxlong - 360
      End If
      If minlong < -180 Then
        minlong = minlong + 360
      End If
      If (minlong > maxlong) Then
        selstr1 = "lat > " & minlat & " and lat < " & maxlat & " and (lon > " & minlong & " or lon < " & maxlong & ")"
      Else
        selstr1 = "lat > " & minlat & " and lat < " & maxlat & " and lon > " & minlong & " and lon < " & maxlong
      End If
      sortstr1 = "wmonr DESC"
      Row = DataTable.Select(selstr1, sortstr1, DataViewRowState.CurrentRows)
      If (Row.Length > 10) Then GoTo InterP_Still
InterP_2000:
      RR_Period = 2000
      minlat = latitude - 20
      maxlat = latitude + 20
      If (Math.Cos(latrad) > 0.01) Then
        dlon = Math.Round(20 / Math.Cos(latrad), 0)
        If dlon > 179 Then dlon = 179
      Else
        dlon = 179
      End If
      minlong = longitude - dlon
      maxlong = longitude + dlon
      If maxlong > 180 Then
        maxlong = maxlong - 360
      End If
      If minlong < -180 Then
        minlong = minlong + 360
      End If
      If (minlong > maxlong) Then
        selstr1 = "lat > " & minlat & " and lat < " & maxlat & " and (lon > " & minlong & " or lon < " & maxlong & ")"
      Else
        selstr1 = "lat > " & minlat & " and lat < " & maxlat & " and lon > " & minlong & " and lon < " & maxlong
      End If
      sortstr1 = "wmonr DESC"
      Row = DataTable.Select(selstr1, sortstr1, DataViewRowState.CurrentRows)
      If (Row.Length > 10) Then GoTo InterP_Still
InterP_3000:
      RR_Period = 3000
      minlat = latitude - 30
      maxlat = latitude + 30
      If (Math.Cos(latrad) > 0.01) Then
        dlon = Math.Round(30 / Math.Cos(latrad), 0)
        If dlon > 179 Then dlon = 179
      Else
        dlon = 179
      End If
      minlong = longitude - dlon
      maxlong = longitude + dlon
      If maxlong > 180 Then
        maxlong = maxlong - 360
      End If
      If minlong < -180 Then
        minlong = minlong + 360
      End If
      If (minlong > maxlong) Then
        selstr1 = "lat > " & minlat & " and lat < " & maxlat & " and (lon > " & minlong & " or lon < " & maxlong & ")"
      Else
        selstr1 = "lat > " & minlat & " and lat < " & maxlat & " and lon > " & minlong & " and lon < " & maxlong
      End If
      sortstr1 = "wmonr DESC"
      Row = DataTable.Select(selstr1, sortstr1, DataViewRowState.CurrentRows)
InterP_Still:
      nstats = 0
      If Row.Length > 0 Then
        ir = -1
        Do Until ir = Row.Length - 1
          ir = ir + 1
          ' Rows whose fifth column is null are skipped before any distance is computed.
          If Not IsDBNull(Row(ir).Item(4)) Then
            lati = DGTORD * CSng(Row(ir)("lat"))
            longi = DGTORD * CSng(Row(ir)("lon"))
            ' Umrechnung von geographischen Koordinaten in Kartesische
            y1 = Math.Sin(longi)
            y2 = Math.Cos(longi)
            y3 = Math.Sin(lonrad)
            y4 = Math.Cos(lonrad)
            xb1 = Math.Sin(lati)
            xb2 = Math.Cos(lati)
            xb3 = Math.Sin(latrad)
            xb4 = Math.Cos(latrad)
            ' lamda is the straight chord between site and station as points on a unit sphere,
            ' built from their x, y and z components; 2·asin(lamda/2) turns that chord into the
            ' central angle in radians.
            lamda = Math.Sqrt(Math.Pow((xb2 * y1 - xb4 * y3), 2) + Math.Pow((xb2 * y2 - xb4 * y4), 2) + Math.Pow((xb1 - xb3), 2))
            alpha = 2 * Math.Asin(lamda / 2)
            If alpha < 0 Then alpha = -alpha
            If alpha > Math.PI / 2 Then alpha = alpha - Math.PI / 2
            ' A 2-degree latitude gap with both points near 30 degrees north gives 1 + 0.3·2·(1 +
            ' 0.5) = 1.9.
            YY_Alt = 1 + 0.3 * Math.Abs(latrad - lati) * RDTODG * (1 + (xb1 + xb3) / 2)
            'Durch YY_Alt wird die Distanz mit dem Breitenunterschied vergroessert
            Abstd = YY_Alt * Math.Sqrt((alpha * 6378) ^ 2 + (0.2 * (Row(ir)("alt") - altitude)) ^ 2)
            ' RR_Nachbar is refreshed only inside the radius, which is also the only case where
            ' the checks below read it. An rr3 value at or below -990 marks a station as lacking
            ' data.
            If Abstd < RR_Period Then
              RR_Nachbar = Row(ir)("rr3")
            End If
          Else
            Continue Do
          End If
          ' A usable station within a distance of 1 ends the search: it becomes the only entry,
          ' and all_geo copies its monthly values directly.
          If Abstd <= 1 And RR_Nachbar > -990 Then
            StationsNamen1(0) = Row(ir)("wmonr")
            abstd_sort(0) = Abstd
            lage1(0) = Row(ir)("lat")
            hoehe_sort(0) = Row(ir)("alt")
            alif(0) = Row(ir)("lon")
            nstats = 1
            GoTo all_geo
          ElseIf Abstd < RR_Period And RR_Nachbar > -990 Then
            ' When nstats passes the current upper bound, the candidate arrays grow by one slot
            ' before the new entry is written.
            If nstats > UBound(StationsNamen) Then ReDim Preserve StationsNamen(nstats), abstd0(nstats), breite(nstats), hoehe(nstats), laenge(nstats), hoehe_sort(nstats)
            nstats = nstats + 1
            StationsNamen(nstats - 1) = Row(ir)("wmonr")
            abstd0(nstats - 1) = Abstd
            breite(nstats - 1) = Row(ir)("lat")
            hoehe(nstats - 1) = Row(ir)("alt")
            laenge(nstats - 1) = Row(ir)("lon")
          End If
        Loop
      End If
InterP_longitu:
      ' Fewer than three stations within the radius sends the search to the next larger box. From
      ' the 1000 step, one or two stations are accepted, but zero triggers the fallback; from 2000
      ' and 3000, three are required. The fallback switches Period_Adaption from 1 to 0 and
      ' restarts with the other table. With no table left, the 3000 step ends in rr_Error.
      Select Case nstats
        Case Is < 3
          Select Case RR_Period
            ' The 200 case arises when the ±2 box had over 10 rows but fewer than three lay within
            ' 200.
            Case 200 To 300
              GoTo InterP_500
            Case 500
              GoTo InterP_1000
            Case 1000
              If nstats = 0 Then
                If Period_Adaption = 1 Then
                  Period_Adaption = 0
                  Temp_Flag = True
                  GoTo Start
                Else
                  GoTo InterP_2000
                End If
              Else
                GoTo all1
              End If
            Case 2000
              If nstats < 3 Then
                If Period_Adaption = 1 Then
                  Period_Adaption = 0
                  Temp_Flag = True
                  GoTo Start
                Else
                  GoTo InterP_3000
                End If
              Else
                GoTo all1
              End If
            Case 3000
              If nstats < 3 Then
                If Period_Adaption = 1 Then
                  Period_Adaption = 0
                  Temp_Flag = True
                  GoTo Start
                Else
                  GoTo rr_Error
                End If
              Else
                GoTo all1
              End If
          End Select
        Case Else
          GoTo all1
      End Select

all1:
      ' With more than five stations, distances are sorted with the names carried along, and only
      ' the nearest six are kept; this keeps j within alim's six slots.
      If nstats > 5 Then
        Dim abstd_sort1(nstats - 1) As Single
        Dim StationsNamen_sort(nstats - 1) As String
        Array.Copy(abstd0, abstd_sort1, nstats)
        Array.Copy(StationsNamen, StationsNamen_sort, nstats)
        Array.Sort(abstd_sort1, StationsNamen_sort)
        Dim ipro1 As Short
        For i = 0 To nstats - 1
          ' Heights are matched back to the sorted order by looking each name up in the unsorted
          ' list.
          ipro1 = Array.IndexOf(StationsNamen, StationsNamen_sort(i))
          hoehe_sort(i) = hoehe(ipro1)
        Next
        If nstats > 6 Then nstats = 6
        'Bei Interpolationen mit 7 Stationen
        Array.Copy(abstd_sort1, abstd_sort, nstats)
        Array.Copy(StationsNamen_sort, StationsNamen1, nstats)
      ElseIf nstats > 0 Then
        Array.Copy(abstd0, abstd_sort, nstats)
        Array.Copy(StationsNamen, StationsNamen1, nstats)
        Array.Copy(hoehe, hoehe_sort, nstats)
      End If
all_endall:
      im0 = 0
      Do
        l = 0
        sumn = 0
        ' Each station's monthly value comes from the column rr1 to rr12 picked by im0 + 1; a
        ' missing row gives -999.
        For j = 0 To nstats - 1
          alim(j) = -999.0
          selstr1 = "wmonr = " & StationsNamen1(j)
          sortstr1 = "wmonr DESC"
          Row0 = DataTable.Select(selstr1, sortstr1, DataViewRowState.CurrentRows)
          If Row0.Length > 0 Then
            alim(j) = Row0(0)("rr" & (im0 + 1))
          Else
            alim(j) = -999.0
          End If
          '.  Berechnung Summe der Gewichte
          v = abstd_sort(j) / RR_Period
          ' The weight is ((1 - v)/v)^2 with v = distance / radius; at radius 300, a station 100
          ' away gives v = 1/3 and weight 4, and one 150 away gives weight 1. Values at or below
          ' -100 and zero distances are left out of both sumn and sumz, so both sums cover the
          ' same stations.
          If (alim(j) > -100) And v > 0 Then
            sumn = sumn + (((1 - v) ^ 2) / (v ^ 2))
          End If
        Next
        ' In us wird der kleinste Abstand der Stationen gefuehrt
        us = 10000
        For i = 0 To nstats - 1
          If abstd_sort(i) > 0 And abstd_sort(i) < us Then
            us = abstd_sort(i)
          End If
        Next
        sumz = 0.0
        m = 0
        For i = 0 To nstats - 1
          v = abstd_sort(i) / RR_Period
          If (alim(i) > -100) And v > 0 Then
            sumz = sumz + alim(i) * (((1 - v) ^ 2) / (v ^ 2))
          End If
        Next
        ' Monatl. RR der naechsten Station wird direkt genommen, falls sie naeher als 1 km liegt
        If abstd_sort(0) < 1 And alim(0) > -80 Then
          rrt = alim(0)
        Else
          ' If no station contributed, the month becomes -999.
          If sumn > 0 Then
            rrt = sumz / sumn
          Else
            rrt = -999
          End If
        End If
        rri(im0) = Math.Round(rrt, 1)
        nstations = nstats
        ' Once any month is -999, the annual sum is set to -999, and this check stops any further
        ' additions.
        If rri(12) <> -999 Then rri(12) = If(rri(im0) = -999, -999, rri(12) + rri(im0))
        im0 = im0 + 1
      Loop While im0 <= 11
      ' Restoring Period_Adaption leaves the caller's setting unchanged after a fallback retry.
      If Temp_Flag Then
        Period_Adaption = 1
      End If
      NStatRRFlag = nstats
      Exit Sub

      'Nur eine Station wird benutzt
all_geo:
      im0 = 0
      Do
        ' The single station is looked up by its wmonr for each of the twelve months; NStatRRFlag
        ' 99 marks this path.
        selstr1 = "wmonr = " & StationsNamen1(0)
        sortstr1 = "wmonr DESC"
        Row0 = DataTable.Select(selstr1, sortstr1, DataViewRowState.CurrentRows)
        If Row0.Length > 0 Then
          rrt = Row0(0)("rr" & (im0 + 1))
        Else
          rrt = -999.0
        End If
        rri(im0) = Math.Round(rrt, 1)
        If rri(12) <> -999 Then rri(12) = If(rri(im0) = -999, -999, rri(12) + rri(im0))
        im0 = im0 + 1
      Loop While im0 <= 11
      NStatRRFlag = 99
    Catch ex As Exception
      ' Any exception sets all thirteen entries to -999 and the flag to 0 before zonalmean_rr is
      ' called.
      Dim Message As String = ex.Message
      For im0 = 0 To 12
        rri(im0) = -999
      Next
      NStatRRFlag = 0
      zonalmean_rr()
    End Try
    ' This restore runs after both the exception path and the single-station path.
    If Temp_Flag Then
      Period_Adaption = 1
    End If
    Exit Sub
  '----------------------------------------------------------------------
rr_Error:
    ' Reached from the 3000 step when too few stations remain and no other table is left; the
    ' results are marked missing just as in the exception handler.
    For im0 = 0 To 12
      rri(im0) = -999
    Next
    NStatRRFlag = 0
    zonalmean_rr()
    If Temp_Flag Then Period_Adaption = 1
  End Sub

End Module
