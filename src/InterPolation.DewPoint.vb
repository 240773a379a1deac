' Estimates twelve monthly dew point values and an annual mean for the current grid point from
' nearby station records, and derives relative humidity from them. TdInterPolGeo widens a
' latitude/longitude search window in steps until it finds enough stations within a distance
' radius. It then weights up to six of them by distance and adjusts each for altitude. It reads
' latitude, longitude, latrad, lonrad, altitude and the air temperatures in tti, and writes tdi,
' rhi, nearestTa and NStatTdFlag. If nothing usable is found, or an error occurs, it fills every
' output with -999 and hands over to zonalmean_td.
Option Strict Off
Option Explicit On

Imports MN8.Shared.DataLayer

Partial Public Module InterPolation

  ''' <summary>
  ''' Spatial interpolation of dew point temperature (GeoPhysical, 1st Method) Production of a dew point temperature grid
  ''' </summary>
  Friend Sub TdInterPolGeo()

    Dim latmin, latmax As Short
    Dim lonmin, lonmax As Short
    Dim lontemp As Single
    Dim latstatrad, lonstatrad As Single
    Dim sinlatstat, coslatstat, sinlonstat, coslonstat As Single
    Dim sinlatrad, coslatrad, sinlonrad, coslonrad As Single
    Dim angdist, ADT, D As Single
    Dim GeoP As Single
    Dim NNStat As Short
    Dim i As Short
    Dim j, k, m As Short
    Dim l As Short
    Dim hsector As Short
    Dim jcrit As Integer
    ' Candidate buffers hold stations whose ADT falls inside the radius, filled in query order;
    ' they grow with ReDim Preserve if more than 121 qualify.
    Dim nnsect(120) As Short
    Dim nnstation(120) As String
    Dim nnlat(120) As Single
    Dim nnalt(120) As Short
    Dim adt1(120) As Single
    Dim nnlon(120) As Single
    Dim wmosect(120) As String
    ' Selected-station buffers (the "sect" arrays) hold the final set used for weighting; radsect,
    ' lonsect and lokalsect have slots 0 to 6, and tdsect5 has 0 to 5, so at most six stations are
    ' ever carried into the monthly loop.
    Dim radsect(6) As Single
    Dim latsect(6) As Single
    Dim hesect(120) As Short
    Dim lonsect(6) As Single
    Dim lokalsect(6) As Single
    Dim minDist As Single
    Dim tdsect5(5) As Single
    Dim tdisect As Single
    Dim wsum As Single
    Dim nnstat5 As Short
    Dim tdi1 As Single
    Dim Radius As Single
    Dim minHeightDiff As Single
    Dim sqh As String = ""
    Dim sqw As String = ""
    Dim stats As System.Data.DataRow()
    Dim statsd As System.Data.DataRow()
    Dim sqm As String
    Dim expr As Single

    ' The two values are set before any work, so every exit path leaves them defined.
    NotPossFlag = 0
    Try
      Dim table As System.Data.DataTable
      ' Any Period_Adaption value other than 0 falls back to the same table as 1.
      If Period_Adaption = 1 Then
        sqm = "SELECT * FROM mn80xt_td_0019"
      ElseIf Period_Adaption = 0 Then
        sqm = "SELECT * FROM mn80xt_td_6190"
      Else
        sqm = "SELECT * FROM mn80xt_td_0019"
      End If
      table = dbHelper.GetDataTable(sqm, "data")
      sqm = "SELECT * FROM mn80xt_stations"
      ' The stations table is queried later only for the Lokaldb value of each selected station.
      Dim table45 As System.Data.DataTable = dbHelper.GetDataTable(sqm, "data")

      ' The annual slot is summed across the monthly loop, so it must start at zero.
      tdi(12) = 0.0

      Radius = 200

      latmin = latitude - 2
      latmax = latitude + 2

      ' A degree of longitude shrinks by cos(latitude), so the longitude half-width is widened by
      ' 1/cos to cover about the same ground as the latitude half-width. Near the poles it is
      ' capped at 179 degrees. For example, at 60 degrees latitude, Round(2/0.5) gives 4 degrees.
      If (System.Math.Cos(latrad) > 0.01) Then
        lontemp = System.Math.Round(2 / System.Math.Cos(latrad), 0)
        If lontemp > 179 Then
          lontemp = 179
        End If
      Else
        lontemp = 179
      End If
      lonmin = longitude - lontemp
      lonmax = longitude + lontemp

      ' Wrap window edges back into -180..180. At longitude 179 with a width of 3, the edges are
      ' 176 and 182, which wraps to -178. The window then crosses the date line, lonmin ends up
      ' larger than lonmax, and the filter below switches to "lon > 176 or lon < -178".
      If lonmax > 180 Then lonmax = lonmax - 360
      If lonmin < -180 Then lonmin = lonmin + 360

      If lonmin > lonmax Then
        sqw = "lat > " + latmin.ToString + " and lat < " + latmax.ToString + " and (lon > " + lonmin.ToString + " or lon < " + lonmax.ToString + ")"
      Else
        sqw = "lat > " + latmin.ToString + " and lat < " + latmax.ToString + " and lon > " + lonmin.ToString + " and lon < " + lonmax.ToString
      End If

      sqh = "wmonr DESC"
      stats = table.Select(sqw, sqh, Data.DataViewRowState.CurrentRows)

      ' With at most one station inside the 2-degree window, the search skips straight to the 500
      ' km stage. With more than ten stations it goes directly to distance computation, keeping
      ' the 200 km radius.
      If stats.Length <= 1 Then GoTo lArea1

      If stats.Length > 10 Then GoTo lArea5
' Each lArea stage widens the window and raises Radius, then falls through to the next stage
' unless more than ten stations are found. The last stage always falls through to lArea5 with
' whatever it found.
lArea0:    'Umgebungsgrösse 300 km
      Radius = 300
      '*************************************************************************
      'Wahl der Statellitenpunkte und Berechnung der Distanzen
      '*************************************************************************

      'Festlegung eines Intervalls
      latmin = latitude - 3
      latmax = latitude + 3
      If System.Math.Cos(latrad) > 0.01 Then
        lontemp = System.Math.Round(3 / System.Math.Cos(latrad), 0)
        If lontemp > 179 Then
          lontemp = 179
        End If
      Else
        lontemp = 179
      End If
      lonmin = longitude - lontemp
      lonmax = longitude + lontemp

      If lonmax > 180 Then lonmax = lonmax - 360
      If lonmin < -180 Then lonmin = lonmin + 360

      If lonmin > lonmax Then
        sqw = "lat > " + latmin.ToString + " and lat < " + latmax.ToString + " and (lon > " + lonmin.ToString + " or lon < " + lonmax.ToString + ")"
      Else
        sqw = "lat > " + latmin.ToString + " and lat < " + latmax.ToString + " and lon > " + lonmin.ToString + " and lon < " + lonmax.ToString
      End If

      'Wahl der Stationen innerhalb des Intervalls nach wmonr geordnet
      sqh = "wmonr DESC"
      stats = table.Select(sqw, sqh, Data.DataViewRowState.CurrentRows)

      If stats.Length > 10 Then GoTo lArea5
lArea1:    'Umgebungsgrösse 500 km
      Radius = 500

      'Festlegung eines erweiteren Intervalls
      latmin = latitude - 5
      latmax = latitude + 5
      If System.Math.Cos(latrad) > 0.01 Then
        lontemp = System.Math.Round(5 / System.Math.Cos(latrad), 0)
        If lontemp > 179 Then
          lontemp = 179
        End If
      Else
        lontemp = 179
      End If
      lonmin = longitude - lontemp
      lonmax = longitude + lontemp
      If lonmax > 180 Then lonmax = lonmax - 360
      If lonmin < -180 Then lonmin = lonmin + 360

      If lonmin > lonmax Then
        sqw = "lat > " + latmin.ToString + " and lat < " + latmax.ToString + " and (lon > " + lonmin.ToString + " or lon < " + lonmax.ToString + ")"
      Else
        sqw = "lat > " + latmin.ToString + " and lat < " + latmax.ToString + " and lon > " + lonmin.ToString + " and lon < " + lonmax.ToString
      End If

      ' Wahl der Stationen innerhalb des erweiterten Intervalls nach wmonr geordnet
      sqh = "wmonr DESC"
      stats = table.Select(sqw, sqh, Data.DataViewRowState.CurrentRows)

      If stats.Length > 10 Then GoTo lArea5
lArea2:    'Umgebungsgrösse 1000 km
      Radius = 1000

      'Festlegung eines weiter erweiterten Intervalls
      latmin = latitude - 10
      latmax = latitude + 10
      If System.Math.Cos(latrad) > 0.01 Then
        lontemp = System.Math.Round(10 / System.Math.Cos(latrad), 0)
        If lontemp > 179 Then
          lontemp = 179
        End If
      Else
        lontemp = 179
      End If
      lonmin = longitude - lontemp
      lonmax = longitude + lontemp

      If lonmax > 180 Then lonmax = lonmax - 360
      If lonmin < -180 Then lonmin = lonmin + 360
      If lonmin > lonmax Then
        sqw = "lat > " + latmin.ToString + " and lat < " + latmax.ToString + " and (lon > " + lonmin.ToString + " or lon < " + lonmax.ToString + ")"
      Else
        sqw = "lat > " + latmin.ToString + " and lat < " + latmax.ToString + " and lon > " + lonmin.ToString + " and lon < " + lonmax.ToString
      End If

      ' Wahl der Stationen innerhalb des weiter erweiterten Intervalls nach wmonr geordnet
      sqh = "wmonr DESC"
      stats = table.Select(sqw, sqh, Data.DataViewRowState.CurrentRows)

      If stats.Length > 10 Then GoTo lArea5
lArea3:    'Umgebungsgrösse 2000 km
      Radius = 2000

      'Festlegung eines weiter erweiterten Intervalls
      latmin = latitude - 20
      latmax = latitude + 20
      If System.Math.Cos(latrad) > 0.01 Then
        ' This stage and the next keep the 10-degree base for the longitude half-width while the
        ' latitude half-width grows to 20 and 30.
        lontemp = System.Math.Round(10 / System.Math.Cos(latrad), 0)
        If lontemp > 179 Then
          lontemp = 179
        End If
      Else
        lontemp = 179
      End If
      lonmin = longitude - lontemp
      lonmax = longitude + lontemp

      If lonmax > 180 Then lonmax = lonmax - 360
      If lonmin < -180 Then lonmin = lonmin + 360
      If lonmin > lonmax Then
        sqw = "lat > " + latmin.ToString + " and lat < " + latmax.ToString + " and (lon > " + lonmin.ToString + " or lon < " + lonmax.ToString + ")"
      Else
        sqw = "lat > " + latmin.ToString + " and lat < " + latmax.ToString + " and lon > " + lonmin.ToString + " and lon < " + lonmax.ToString
      End If

      ' Wahl der Stationen innerhalb des weiter erweiterten Intervalls nach wmonr geordnet
      sqh = "wmonr DESC"
      stats = table.Select(sqw, sqh, Data.DataViewRowState.CurrentRows)

      If stats.Length > 10 Then GoTo lArea5
lArea4:    'Umgebungsgrösse 3000 km
      Radius = 3000

      'Festlegung eines weiter erweiterten Intervalls
      latmin = latitude - 30
      latmax = latitude + 30
      If System.Math.Cos(latrad) > 0.01 Then
        lontemp = System.Math.Round(10 / System.Math.Cos(latrad), 0)
        If lontemp > 179 Then
          lontemp = 179
        End If
      Else
        lontemp = 179
      End If
      lonmin = longitude - lontemp
      lonmax = longitude + lontemp

      If lonmax > 180 Then lonmax = lonmax - 360
      If lonmin < -180 Then lonmin = lonmin + 360
      If lonmin > lonmax Then
        sqw = "lat > " + latmin.ToString + " and lat < " + latmax.ToString + " and (lon > " + lonmin.ToString + " or lon < " + lonmax.ToString + ")"
      Else
        sqw = "lat > " + latmin.ToString + " and lat < " + latmax.ToString + " and lon > " + lonmin.ToString + " and lon < " + lonmax.ToString
      End If

      ' Wahl der Stationen innerhalb des weiter erweiterten Intervalls nach wmonr geordnet
      sqh = "wmonr DESC"
      stats = table.Select(sqw, sqh, Data.DataViewRowState.CurrentRows)
' j counts accepted stations. The label is also the re-entry point for every radius stage, so it
' is reset here.
lArea5:
      j = 0

      ' Berechnung der polaren Koordinaten (ADT,GeoP) der ausgewählten Stationen 
      '*************************************************************************
      If stats.Length > 0 Then
        For jcrit = 0 To stats.Length - 1
          ' A row with a null in column 4 gets a huge ADT, so it can never pass the radius tests
          ' below.
          If (Not IsDBNull(stats(jcrit)(4))) Then

            latstatrad = CSng(DGTORD * CType(stats(jcrit)("lat"), Single)) 'lat vom Satelliten
            lonstatrad = CSng(DGTORD * CType(stats(jcrit)("lon"), Single))   'lon vom Satelliten

            sinlonstat = System.Math.Sin(lonstatrad)
            coslonstat = System.Math.Cos(lonstatrad)

            sinlonrad = System.Math.Sin(lonrad)
            coslonrad = System.Math.Cos(lonrad)

            sinlatstat = System.Math.Sin(latstatrad)
            coslatstat = System.Math.Cos(latstatrad)

            sinlatrad = System.Math.Sin(latrad)
            coslatrad = System.Math.Cos(latrad)

            'Berechnung der Distanz
            GeoP = CSng(System.Math.Sqrt(System.Math.Pow((coslatstat * sinlonstat - coslatrad * sinlonrad), 2) + System.Math.Pow((coslatstat * coslonstat - coslatrad * coslonrad), 2) + System.Math.Pow((sinlatstat - sinlatrad), 2)))
            angdist = CSng(2 * System.Math.Asin(GeoP / 2))
            If angdist < 0 Then
              angdist = -angdist
            End If
            'einmal total um Erde
            If angdist > (2 * System.Math.PI - System.Math.PI) / 2 Then
              angdist = angdist - (2 * System.Math.PI - System.Math.PI) / 2
            End If

            'Berechnung der kinematischen Distanz
            D = 1 + 0.3 * System.Math.Abs(latrad - latstatrad) * RDTODG * (1 + (sinlatstat + sinlatrad) / 2)

            ' Berechnung der adt-Distanz
            'Radius Erde: 6378 km, geografische Distanz
            ADT = D * System.Math.Sqrt((angdist * 6378) ^ 2 + (0.4 * (stats(jcrit)("alt") - altitude)) ^ 2)

            'Speichern der ADT in einem Vektor um Sortierung zu ermöglichen
            If ADT < Radius Then
              ' tdi1 is only refreshed for stations inside the radius. The -990 test below
              ' therefore uses the td3 value of the most recent station that passed this check.
              tdi1 = CSng(stats(jcrit)("td3"))
            End If
          Else
            ADT = 10000000
          End If

          ' A station with ADT of at most 1 counts as coincident with the grid point. Its own
          ' monthly values are copied directly at sec_1, and the whole weighting step is skipped.
          If ADT <= 1 And tdi1 > -990 Then
            wmosect(0) = CStr(stats(jcrit)("wmonr"))
            radsect(0) = ADT
            latsect(0) = CSng(stats(jcrit)("lat"))
            hesect(0) = CType(stats(jcrit)("alt"), Short)
            lonsect(0) = CSng(stats(jcrit)("lon"))
            j = 1
            GoTo sec_1
          ElseIf ADT < Radius And tdi1 > -990 Then
            If j > UBound(nnstation) Then ReDim Preserve nnstation(j), adt1(j), nnlat(j), nnalt(j), nnlon(j), hesect(j)
            j = j + 1
            nnstation(j - 1) = CStr(stats(jcrit)("wmonr"))
            adt1(j - 1) = ADT
            nnlat(j - 1) = CSng(stats(jcrit)("lat"))
            nnalt(j - 1) = CType(stats(jcrit)("alt"), Short)
            nnlon(j - 1) = CSng(stats(jcrit)("lon"))
          End If
        Next
      End If
      ' With no stations accepted, the search moves to the next larger radius. After 3000 km it
      ' gives up and goes to sec_3. Case 200 To 300 sends both small radii to the 500 km stage.
      If j = 0 Then
        Select Case Radius
          Case 200 To 300
            GoTo lArea1
          Case 500
            GoTo lArea2
          Case 1000
            GoTo lArea3
          Case 2000
            GoTo lArea4
          Case 3000
            GoTo sec_3
        End Select
      End If
      '*************************************************************************
      If j < 3 Then
        Select Case Radius
          Case 200
            GoTo lArea0
          Case 300
            GoTo lArea1
        End Select
      End If

      ' Auswahl der Punkte in Abhängigkeit des Verhältnises Stationspunkt Distanz zu Gitterpunkt Distanz
      '*******************************************************************************
      If j > 5 Then

        Dim sortDist(j - 1) As Single
        Dim sortWmonr(j - 1) As String

        Array.Copy(adt1, sortDist, j)
        Array.Copy(nnstation, sortWmonr, j)

        Array.Sort(sortDist, sortWmonr) ' sorting of ADT and corresponding Wmonr


        For k = 0 To j - 1
          m = Array.IndexOf(nnstation, sortWmonr(k))
          hesect(k) = nnalt(m)
        Next

        If j > 6 Then 'last value
          j = 6
        End If

        Array.Copy(sortDist, radsect, j)
        Array.Copy(sortWmonr, wmosect, j)

      ElseIf j > 0 Then
        Array.Copy(adt1, radsect, j)
        Array.Copy(nnstation, wmosect, j)
        Array.Copy(nnalt, hesect, j)
      End If

      ' Auswahl der Stationen und Speicherung der dazugehörigen Daten
      '*************************************************************************
      For k = 0 To j - 1
        sqw = "wmonr =" + wmosect(k)
        sqh = "wmonr DESC"
        statsd = table45.Select(sqw, sqh, Data.DataViewRowState.CurrentRows)
        If statsd.Length > 0 Then
          lokalsect(k) = CSng(statsd(0)("Lokaldb"))
        End If
      Next k

      ' Monthly loop: month l reads column "td" & (l+1), so l = 0 reads td1 and l = 11 reads td12.
      For l = 0 To 11
        NNStat = 0
        wsum = 0.0
        For k = 0 To j - 1
          ' Values at or below -100 mark a missing month, and such stations are left out of both
          ' the weight sum and the weighted total.
          tdsect5(k) = -999
          ' lesen der Td Daten aus tdparam
          sqw = "wmonr = " + wmosect(k)
          sqh = "wmonr DESC"
          statsd = table.Select(sqw, sqh, Data.DataViewRowState.CurrentRows)

          If statsd.Length > 0 Then
            tdsect5(k) = CSng(statsd(0)("td" + CStr(l + 1)))
          Else
            tdsect5(k) = -999.0
          End If
          ' expr is the station's ADT as a fraction of the current search radius.
          expr = radsect(k) / Radius

          ' Produktion des mittleren Gitterwertes (Td)
          '*******************************************************************
          If tdsect5(k) > -100 And expr > 0 Then
            ' The weight is ((1-e)/e)². At Radius 500, ADT 100 gives e = 0.2 and a weight of 16,
            ' while ADT 250 gives e = 0.5 and a weight of 1, so nearby stations dominate steeply.
            wsum = CSng(wsum + (1 - expr) ^ 2 / expr ^ 2)
          End If

        Next
        ' Berechnung der Distanz 5 zur Einstellung des Einflusses der Höhe
        '*************************************************************************

        minDist = 10000
        For k = 0 To j - 1
          If radsect(k) > 0.0 And radsect(k) < minDist Then
            minDist = radsect(k)
          End If
        Next
        nearestTa = minDist

        ' Among stations within 1.5 times minDist, this finds the smallest height of the grid
        ' point above a station, starting from 2000. It does not depend on the month.
        minHeightDiff = 2000
        For k = 0 To j - 1
          If radsect(k) < minDist * 1.5 Then
            If altitude - hesect(k) < minHeightDiff Then
              minHeightDiff = altitude - hesect(k)
            End If
          End If
        Next

        tdisect = 0
        nnstat5 = 0
        For k = 0 To j - 1
          expr = radsect(k) / Radius

          ' Produktions des mittleren Gitterwertes (tdi1) für den Gitterpunkt
          '*******************************************************************
          If tdsect5(k) > -100 And expr > 0 Then
            ' If the grid point lies more than 200 m above every nearby station, a lapse rate of
            ' 0.005 per metre is used; otherwise 0.002. For example, a station at 300 m and a grid
            ' point at 800 m at the higher rate gives (300-800)*0.005 = -2.5.
            If minHeightDiff > 200 Then
              tdisect = CSng(tdisect + (tdsect5(k) + (hesect(k) - altitude) * 0.005) * ((1 - expr) ^ 2 / expr ^ 2))
            Else
              tdisect = CSng(tdisect + (tdsect5(k) + (hesect(k) - altitude) * 0.002) * ((1 - expr) ^ 2 / expr ^ 2))
            End If

          End If
        Next

        ' A coincident first station with a plausible value overrides the weighted mean. If no
        ' station had a valid value, wsum stays 0 and the month becomes -999.
        If radsect(0) < 1 And tdsect5(0) > -80.0 Then
          tdi1 = tdsect5(0)
        Else
          If wsum > 0 Then
            tdi1 = tdisect / wsum
          Else
            tdi1 = -999.0
          End If
        End If
        tdi(l) = CSng(System.Math.Round(tdi1, 1))
        hsector = j
        ' Dew point is not allowed to exceed air temperature. Both when it does, and when the
        ' resulting humidity is above 90, it is replaced by the dew point that gives 90% humidity
        ' at tti(l).
        If tdi(l) > tti(l) Then
          tdi(l) = TdfRH(tti(l), 90)
        End If
        rhi(l) = rhcalc(tdi(l), tti(l))
        If rhi(l) > 90 Then
          tdi(l) = TdfRH(tti(l), 90)
        End If
        ' The annual sum uses the rounded monthly value after any cap.
        tdi(12) = tdi(12) + tdi(l)

      Next l
      ' The annual value is the mean of the twelve rounded monthly values; a -999 month makes it
      ' -999.
      tdi(12) = tdi(12) / 12
      For l = 0 To 11
        If tdi(l) < -990 Then tdi(12) = -999
      Next l
      rhi(12) = rhcalc(tdi(12), tti(12))

      ' Bestimmung des Flags der gefundenen Stationen
      '*************************************************************************
      NStatTdFlag = j
      Exit Sub

' Coincident-station path: all twelve months are copied from that single station without weighting
' or the temperature cap, and the flag is set to 99.
sec_1:
      ' Bestimmung des Flags der gefundenen Stationen
      '*************************************************************************

      For l = 0 To 11
        sqw = "wmonr = " + wmosect(0)
        sqh = "wmonr DESC"
        statsd = table.Select(sqw, sqh, Data.DataViewRowState.CurrentRows)
        If statsd.Length > 0 Then
          tdi1 = CSng(statsd(0)("td" + CStr(l + 1)))
        Else
          tdi1 = -999.0
        End If

        tdi(l) = CSng(System.Math.Round(tdi1, 1))

        tdi(12) = tdi(12) + tdi(l)
        rhi(l) = rhcalc(tdi(l), tti(l))
      Next

      tdi(12) = tdi(12) / 12
      For l = 0 To 11
        If tdi(l) < -990 Then tdi(12) = -999
      Next l
      rhi(12) = rhcalc(tdi(12), tti(12))

      NStatTdFlag = 99

    Catch ex As Exception
      Dim er As String = ex.Message
      For i = 0 To 12
        tdi(i) = -999.0
        rhi(i) = -999.0
      Next i
      tdi(12) = -999.0
      rhi(12) = -999.0
      NStatTdFlag = 0
      zonalmean_td()
      Exit Sub '*
    End Try
    Exit Sub

' Reached only when even the 3000 km search finds no station. The outputs are set the same way as
' in the error path.
sec_3:
    For i = 0 To 12
      tdi(i) = -999
      rhi(i) = -999
    Next
    NStatTdFlag = 0
    Call zonalmean_td()

  End Sub

End Module
