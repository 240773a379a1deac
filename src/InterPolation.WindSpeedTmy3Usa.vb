' Estimates twelve monthly wind speeds and their annual mean for the current site, using
' module-level state (latitude, longitude, latrad, lonrad, altitude, lokal), and writes them to
' ffi(0..11) and ffi(12). It loads a station data table and a station lookup table, then picks
' rows from the data table inside a latitude/longitude box. The box widens in steps named 200 to
' 3000 until enough stations qualify, and it switches once to other tables when the first set
' yields too few. Qualifying stations get a weighted distance and the closest six are kept. Each
' month is then an inverse-distance-weighted mean, adjusted by per-station and per-site offsets
' from ffoffset. A station within 1 of the site is copied directly, and an exception or an
' exhausted search sets every output to -999 and calls zonalmean_ff.
Imports MN8.Shared.DataLayer

Partial Public Module InterPolation

	Sub FFInterPolGeo_tmy3usa()
		Dim wrow As Integer
		Dim radiushl As Single
		Dim kw As Short
		Dim latmin As Short
		Dim latmax As Short
		Dim lonmin As Short
		Dim lonmax As Short

		Dim stationslatrad, stationslonrad As Single
		Dim coslon1, coslon2, coslat1, sinlon1, sinlon2 As Single
		Dim sinlat1, sinlat2, coslat2 As Single
		Dim alphakm, gama, calcreturn, calcreturn2 As Single
		Dim calcff As Single
		Dim k, j As Short
		Dim penalty, penalty2 As Short
		Dim stationsanz As Short
		Dim lokalstations(6) As Short
		Dim stationsid(120) As Short
		Dim diststations(6) As Single
		Dim stationswmonr(120) As String
		Dim abstand(120) As Single
		Dim stationslatitude(120) As Single
		Dim stationsaltitude(120) As Short
		Dim stationslongitude(120) As Single
		Dim stationstmnr(120) As String
		Dim Latitudestations(6) As Single
		Dim altitudestations(120) As Short
		Dim Longitudestations(6) As Single
		Dim lokaltemp(6) As Single
		Dim mindist, alphaff, corff, smalsumpp As Single
		Dim stationsff(5) As Single
		Dim con1 As String
		Dim sort As String
		Dim Rows() As DataRow
		Dim Rowsfound() As DataRow
		Dim sqlstring, sqlstringstations As String
		Dim tollerance2 As Single
		Dim f As Short
		' ffoffset is indexed by GetLageF results for the site and for each station, so those
		' results must lie in 0 to 3; any other value throws and ends in the Catch branch.
		Dim ffoffset(3) As Single
		ffoffset(0) = -1
		ffoffset(1) = 0
		ffoffset(2) = 1
		ffoffset(3) = 3
		Dim switch As Boolean
		Dim dt As DataTable, dtstations As DataTable
		Try
			' switch records that Period_Adaption was forced to 1 for a reload, so the exit paths
			' can set it back to 0.
			switch = False
			sqlstring = "SELECT * FROM windspeed_tmy3"
			sqlstringstations = "SELECT * FROM mn70_tmy3"
' Reload point: when switch is set, the tables are chosen by Period_Adaption; otherwise the
' current sqlstring and sqlstringstations are reused, which lets the tmy3 fallback below swap both
' strings and jump here without touching Period_Adaption.
ReloadSW:
			If (switch = True) Then
				sqlstringstations = "SELECT * FROM mn80xt_stations"
				If (Period_Adaption = 1) Then
					sqlstring = "SELECT * FROM windspeed_0009"
				ElseIf (Period_Adaption = 0) Then
					sqlstring = "SELECT * FROM windspeed_6190"
				Else
					sqlstring = "SELECT * FROM windspeed_0009"
				End If
			End If
			dt = dbHelper.GetDataTable(sqlstring, "data")
			dtstations = dbHelper.GetDataTable(sqlstringstations, "stations")
			' ffi(12) serves as a running sum of valid months until it is turned into the mean.
			ffi(12) = 0.0
			'
			' radius 200
			'
RadiusGeo200:
			' Each radius block filters on the data table's lat and lon columns: the latitude
			' half-width is radius/100 degrees, and the longitude half-width is that divided by
			' cos(latitude), rounded and capped at 179, so at latitude 60 the 2-degree band
			' becomes ±4 degrees of longitude.
			radiushl = 200.0
			latmin = latitude - 2
			latmax = latitude + 2
			If (Math.Cos(latrad) > 0.01) Then
				tollerance2 = Math.Round(2.0 / Math.Cos(latrad), 0)
				If (tollerance2 > 179) Then
					tollerance2 = 179
				End If
			Else
				tollerance2 = 179
			End If
			lonmin = longitude - tollerance2
			lonmax = longitude + tollerance2
			' Wrap bounds past ±180; e.g. longitude 178 with tolerance 4 gives lonmin 174 and
			' lonmax 182→-178, so lonmin > lonmax and the filter uses OR to span the dateline.
			If (lonmax > 180) Then
				lonmax = lonmax - 360
			End If
			If (lonmin < -180) Then
				lonmin = lonmin + 360
			End If
			If (lonmin > lonmax) Then
				sqlstringstations = "lat > " & latmin & " and lat < " & latmax & " and (lon > " & lonmin & " or lon < " & lonmax & ")"
			Else
				sqlstringstations = "lat > " & latmin & " and lat < " & latmax & " and lon > " & lonmin & " and lon < " & lonmax
			End If
			con1 = sqlstringstations
			sort = "wmonr DESC"
			Rows = dt.Select(con1, sort, DataViewRowState.CurrentRows)
			' One or no row in the smallest box: with the tmy3 tables, switch to the 0009 tables
			' and restart, otherwise skip straight to the 500 box; more than ten rows goes to
			' distance evaluation, and two to ten fall through to the 300 box.
			If (Rows.Length <= 1) Then
				If (sqlstring = "SELECT * FROM windspeed_tmy3") Then
					sqlstring = "SELECT * FROM windspeed_0009"
					sqlstringstations = "SELECT * FROM mn80xt_stations"
					GoTo ReloadSW
				End If
				GoTo RadiusGeo500
			ElseIf (Rows.Length > 10) Then
				GoTo StationDistances
			End If
			'
			' radius 300
			'
RadiusGeo300:
			radiushl = 300.0
			latmin = latitude - 3
			latmax = latitude + 3
			If (Math.Cos(latrad) > 0.01) Then
				tollerance2 = Math.Round(3.0 / Math.Cos(latrad), 0)
				If (tollerance2 > 179) Then
					tollerance2 = 179
				End If
			Else
				tollerance2 = 179
			End If
			lonmin = longitude - tollerance2
			lonmax = longitude + tollerance2
			If (lonmax > 180) Then
				lonmax = lonmax - 360
			End If
			If (lonmin < -180) Then
				lonmin = lonmin + 360
			End If
			If (lonmin > lonmax) Then
				sqlstringstations = "lat > " & latmin & " and lat < " & latmax & " and (lon > " & lonmin & " or lon < " & lonmax & ")"
			Else
				sqlstringstations = "lat > " & latmin & " and lat < " & latmax & " and lon > " & lonmin & " and lon < " & lonmax
			End If
			con1 = sqlstringstations
			sort = "wmonr DESC"
			Rows = dt.Select(con1, sort, DataViewRowState.CurrentRows)
			' At 300, ten or fewer rows trigger the same one-time table switch; once already
			' switched, control falls through to the 500 box.
			If (Rows.Length <= 10) Then
				If (sqlstring = "SELECT * FROM windspeed_tmy3") Then
					sqlstring = "SELECT * FROM windspeed_0009"
					sqlstringstations = "SELECT * FROM mn80xt_stations"
					GoTo ReloadSW
				End If
			Else
				GoTo StationDistances
			End If
			'
			' radius 500
			'
RadiusGeo500:
			radiushl = 500.0
			latmin = latitude - 5
			latmax = latitude + 5
			If (Math.Cos(latrad) > 0.01) Then
				tollerance2 = Math.Round(5.0 / Math.Cos(latrad), 0)
				If (tollerance2 > 179) Then
					tollerance2 = 179
				End If
			Else
				tollerance2 = 179
			End If
			lonmin = longitude - tollerance2
			lonmax = longitude + tollerance2
			If (lonmax > 180) Then
				lonmax = lonmax - 360
			End If
			If (lonmin < -180) Then
				lonmin = lonmin + 360
			End If
			If (lonmin > lonmax) Then
				sqlstringstations = "lat > " & latmin & " and lat < " & latmax & " and (lon > " & lonmin & " or lon < " & lonmax & ")"
			Else
				sqlstringstations = "lat > " & latmin & " and lat < " & latmax & " and lon > " & lonmin & " and lon < " & lonmax
			End If
			con1 = sqlstringstations
			sort = "wmonr DESC"
			Rows = dt.Select(con1, sort, DataViewRowState.CurrentRows)
			' From 500 on, only more than ten rows in the box ends the widening early; the 3000
			' box always proceeds to distance evaluation.
			If (Rows.Length > 10) Then
				GoTo StationDistances
			End If
			'
			' radius 1000
			'
RadiusGeo1000:
			radiushl = 1000.0
			latmin = latitude - 10
			latmax = latitude + 10
			If (Math.Cos(latrad) > 0.01) Then
				tollerance2 = Math.Round(10.0 / Math.Cos(latrad), 0)
				If (tollerance2 > 179) Then
					tollerance2 = 179
				End If
			Else
				tollerance2 = 179
			End If
			lonmin = longitude - tollerance2
			lonmax = longitude + tollerance2
			If (lonmax > 180) Then
				lonmax = lonmax - 360
			End If
			If (lonmin < -180) Then
				lonmin = lonmin + 360
			End If
			If (lonmin > lonmax) Then
				sqlstringstations = "lat > " & latmin & " and lat < " & latmax & " and (lon > " & lonmin & " or lon < " & lonmax & ")"
			Else
				sqlstringstations = "lat > " & latmin & " and lat < " & latmax & " and lon > " & lonmin & " and lon < " & lonmax
			End If
			con1 = sqlstringstations
			sort = "wmonr DESC"
			Rows = dt.Select(con1, sort, DataViewRowState.CurrentRows)
			If (Rows.Length > 10) Then
				GoTo StationDistances
			End If
			'
			' radius 2000
			'
RadiusGeo2000:
			radiushl = 2000.0
			latmin = latitude - 20
			latmax = latitude + 20
			If (Math.Cos(latrad) > 0.01) Then
				tollerance2 = Math.Round(20.0 / Math.Cos(latrad), 0)
				If (tollerance2 > 179) Then
					tollerance2 = 179
				End If
			Else
				tollerance2 = 179
			End If
			lonmin = longitude - tollerance2
			lonmax = longitude + tollerance2
			If (lonmax > 180) Then
				lonmax = lonmax - 360
			End If
			If (lonmin < -180) Then
				lonmin = lonmin + 360
			End If
			If (lonmin > lonmax) Then
				sqlstringstations = "lat > " & latmin & " and lat < " & latmax & " and (lon > " & lonmin & " or lon < " & lonmax & ")"
			Else
				sqlstringstations = "lat > " & latmin & " and lat < " & latmax & " and lon > " & lonmin & " and lon < " & lonmax
			End If
			con1 = sqlstringstations
			sort = "wmonr DESC"
			Rows = dt.Select(con1, sort, DataViewRowState.CurrentRows)
			If (Rows.Length > 10) Then
				GoTo StationDistances
			End If
			'
			' radius 3000
			'
RadiusGeo3000:
			radiushl = 3000.0
			latmin = latitude - 30
			latmax = latitude + 30
			If (Math.Cos(latrad) > 0.01) Then
				tollerance2 = Math.Round(30.0 / Math.Cos(latrad), 0)
				If (tollerance2 > 179) Then
					tollerance2 = 179
				End If
			Else
				tollerance2 = 179
			End If
			lonmin = longitude - tollerance2
			lonmax = longitude + tollerance2
			If (lonmax > 180) Then
				lonmax = lonmax - 360
			End If
			If (lonmin < -180) Then
				lonmin = lonmin + 360
			End If
			If (lonmin > lonmax) Then
				sqlstringstations = "lat > " & latmin & " and lat < " & latmax & " and (lon > " & lonmin & " or lon < " & lonmax & ")"
			Else
				sqlstringstations = "lat > " & latmin & " and lat < " & latmax & " and lon > " & lonmin & " and lon < " & lonmax
			End If
			con1 = sqlstringstations
			sort = "wmonr DESC"
			Rows = dt.Select(con1, sort, DataViewRowState.CurrentRows)
StationDistances:
			' Row counts only pick a box; stationsanz counts stations that also pass the weighted
			' distance test against radiushl, which may be fewer.
			stationsanz = 0
			If (Rows.Length > 0) Then
				wrow = -1
				Do While wrow <> Rows.Length - 1
					wrow = wrow + 1
					' Rows with a null fifth column get gama = radiushl, which fails both tests
					' below and drops them.
					If (IsDBNull(Rows(wrow).Item(4)) <> True) Then
						stationslatrad = DGTORD * CSng(Rows(wrow).Item("lat"))
						stationslonrad = DGTORD * CSng(Rows(wrow).Item("lon"))
						sinlon1 = Math.Sin(stationslonrad) 'Längengrad Station 11
						coslon1 = Math.Cos(stationslonrad) 'Längengrad Station 12
						sinlon2 = Math.Sin(globaldefinitions.lonrad) 'Längengrad Station HH 21
						coslon2 = Math.Cos(globaldefinitions.lonrad) 'Längengrad Station HH 22
						sinlat1 = Math.Sin(stationslatrad) 'Breitegrad Station 31
						coslat1 = Math.Cos(stationslatrad) 'Breitegrad Station 32
						sinlat2 = Math.Sin(globaldefinitions.latrad) 'Breitegrad Station HH 41
						coslat2 = Math.Cos(globaldefinitions.latrad) 'Breitegrad Station HH 42
						' Chord length between the two points on the unit sphere from the
						' components cos(lat)·sin(lon), cos(lat)·cos(lon) and sin(lat);
						' 2·asin(chord/2) turns it into the central angle in radians.
						alphakm = Math.Sqrt((coslat1 * sinlon1 - coslat2 * sinlon2) ^ 2 + (coslat1 * coslon1 - coslat2 * coslon2) ^ 2 + (sinlat1 - sinlat2) ^ 2)
						calcreturn = 2.0 * Math.Asin(alphakm / 2)
						If calcreturn < 0 Then
							calcreturn = -calcreturn
						End If
						If calcreturn > Math.PI / 2 Then
							calcreturn = calcreturn - Math.PI / 2
						End If
						' Distance factor grows with the latitude difference in degrees and with
						' the mean sine of both latitudes; e.g. 2 degrees apart near 45° gives 1 +
						' 0.3·2·(1+0.707) ≈ 2.02.
						calcreturn2 = 1.0 + 0.3 * Math.Abs(globaldefinitions.latrad - stationslatrad) * RDTODG * (1 + (sinlat1 + sinlat2) / 2)
						' gama combines the arc length on a 6378 km radius with 0.3 times the
						' altitude difference, then scales by the factor, so stations differing in
						' latitude or height count as farther away.
						gama = calcreturn2 * Math.Sqrt((calcreturn * 6378) ^ 2 + (0.3 * (Rows(wrow).Item("alt") - globaldefinitions.altitude)) ^ 2)
						If gama < radiushl Then
							' ff3 serves here only as a marker of usable data; values at or below
							' -990 exclude the station.
							calcff = Rows(wrow).Item("ff3")
						End If
					Else
						gama = radiushl
					End If
					' A station within 1 of the site skips the weighting and has its monthly
					' values copied at next9_0.
					If ((gama <= 1) And (calcff > -990)) Then
						stationswmonr(0) = Rows(wrow).Item("wmonr")
						diststations(0) = gama
						Latitudestations(0) = Rows(wrow).Item("lat")
						altitudestations(0) = Rows(wrow).Item("alt")
						Longitudestations(0) = Rows(wrow).Item("lon")
						stationsanz = 1
						GoTo next9_0
					End If
					If ((gama < radiushl) And (calcff > -990)) Then
						stationsanz = stationsanz + 1
						' The arrays start with 121 slots; beyond that they grow one element per
						' station, keeping earlier entries.
						If (stationsanz > abstand.Length) Then
							ReDim Preserve stationstmnr(stationsanz - 1)
							ReDim Preserve abstand(stationsanz - 1)
							ReDim Preserve stationslatitude(stationsanz - 1)
							ReDim Preserve stationsaltitude(stationsanz - 1)
							ReDim Preserve stationslongitude(stationsanz - 1)
							ReDim Preserve altitudestations(stationsanz - 1)
						End If
						stationstmnr(stationsanz - 1) = Rows(wrow).Item("wmonr")
						abstand(stationsanz - 1) = gama
						stationslatitude(stationsanz - 1) = Rows(wrow).Item("lat")
						stationsaltitude(stationsanz - 1) = Rows(wrow).Item("alt")
						stationslongitude(stationsanz - 1) = Rows(wrow).Item("lon")
					End If
				Loop
			End If
			'*****************************************************************************
			If stationsanz < 3 Then
				' Fewer than three stations widens the search: the 200 and 300 boxes go to 500 and
				' 500 goes to 1000 regardless, while from 1000 up only zero stations widens it, so
				' one or two are accepted. The first empty result there forces Period_Adaption to
				' 1 and reloads, restarting at 200; if Period_Adaption is already nonzero it moves
				' to the next box, and at 3000 it gives up.
				Select Case radiushl
					Case 200 To 300
						GoTo RadiusGeo500
					Case 500
						GoTo RadiusGeo1000
					Case 1000
						If (stationsanz = 0) Then
							If (Period_Adaption = 0) Then
								Period_Adaption = 1
								switch = True
								GoTo ReloadSW
							Else
								GoTo RadiusGeo2000
							End If
						End If
					Case 2000
						If (stationsanz = 0) Then
							If (Period_Adaption = 0) Then
								Period_Adaption = 1
								switch = True
								GoTo ReloadSW
							Else
								GoTo RadiusGeo3000
							End If
						End If
					Case 3000
						If (stationsanz = 0) Then
							If (Period_Adaption = 0) Then
								Period_Adaption = 1
								switch = True
								GoTo ReloadSW
							Else
								GoTo NoStations
							End If
						End If
				End Select
			End If
next10_0:
			'----------------------------------------------------------------------------------------
			'   Die Werte der matrix auf die kleinsten 6 werte beschränken.
			'
			If stationsanz > 5 Then
				' More than five stations: sort copies of the distances with their IDs as paired
				' keys and items so diststations(0) becomes the nearest, then keep at most six.
				Dim myarray(stationsanz - 1) As Single
				Dim mystringarray(stationsanz - 1) As String
				Array.Copy(abstand, myarray, stationsanz)
				Array.Copy(stationstmnr, mystringarray, stationsanz)
				Array.Sort(myarray, mystringarray)
				For k = 0 To stationsanz - 1
					' Altitudes are realigned to the sorted order by looking up each ID;
					' Array.IndexOf returns the first match, so a repeated ID takes the first
					' station's altitude.
					Dim i As Short = Array.IndexOf(stationstmnr, mystringarray(k))
					altitudestations(k) = stationsaltitude(i)
				Next
				If stationsanz > 6 Then stationsanz = 6
				Array.Copy(myarray, diststations, stationsanz)
				Array.Copy(mystringarray, stationswmonr, stationsanz)
			ElseIf stationsanz > 0 Then
				' With one to five stations the collection order is kept unsorted.
				Array.Copy(abstand, diststations, stationsanz)
				Array.Copy(stationstmnr, stationswmonr, stationsanz)
				Array.Copy(stationsaltitude, altitudestations, stationsanz)
			End If
			'--------------------------------------------------------------------------------------
			' Austauschen der MN8 Stations ID gegen die Lokalenergy Stations Id
			' in den Standort Arrays.
			'
			For k = 0 To stationsanz - 1
				' Each kept station's Lokaldb value from the stations table feeds GetLageF below;
				' a station with no match keeps 0 in lokaltemp.
				con1 = "wmonr =" & stationswmonr(k)
				sort = "wmonr DESC"
				Rowsfound = dtstations.Select(con1, sort, DataViewRowState.CurrentRows)
				If (Rowsfound.Length > 0) Then
					lokaltemp(k) = CSng(Rowsfound(0).Item("Lokaldb"))
				End If
			Next
			' gpi selects the site's own offset from ffoffset, added to every month's estimate.
			Dim gpi As Short = GetLageF(lokal, altitude)
			Dim nvalid As Short = 0
			For f = 0 To 11
				penalty = 0
				corff = 0.0
				'---------------------------------------------------------------------------------------
				'
				For j = 0 To stationsanz - 1
					stationsff(j) = -999.0
					lokalstations(j) = GetLageF(lokaltemp(j), altitudestations(j))
					con1 = "wmonr = " & stationswmonr(j)
					sort = "wmonr DESC"
					Rowsfound = dt.Select(con1, sort, DataViewRowState.CurrentRows)
					If (Rowsfound.Length > 0) Then
						' Monthly values sit in columns ff1 to ff12; a missing station row yields
						' -999 and is left out of both sums.
						stationsff(j) = Rowsfound(0).Item("ff" & (f + 1))
					Else
						stationsff(j) = -999
					End If
					' Weight is ((1-a)^2)/a^2 with a = distance/radiushl: at radius 200 a station
					' at 50 has a=0.25 and weight 9, one at 100 has weight 1; corff sums weights
					' of stations with a value above -100 this month.
					alphaff = diststations(j) / radiushl
					If stationsff(j) > -100 And alphaff > 0.0 Then
						corff = corff + ((1 - alphaff) ^ 2) / (alphaff ^ 2)
					End If
				Next j
				'
				' stationen ermitteln die am nahesten sind
				'-----------------------------------------------------------------------------------------------
				mindist = 10000.0
				For k = 0 To stationsanz - 1
					If (diststations(k) > 0) And (diststations(k) < mindist) Then mindist = diststations(k)
				Next
				smalsumpp = 0.0
				penalty2 = 0
				For k = 0 To stationsanz - 1
					alphaff = diststations(k) / radiushl
					If stationsff(k) > -100 And alphaff > 0.0 Then
						' The station's own offset is removed before weighting unless that would
						' leave 0.5 or less; e.g. 4.0 with offset 3 becomes 1.0, while 3.2 stays
						' 3.2.
						If stationsff(k) - ffoffset(lokalstations(k)) > 0.5 Then
							smalsumpp = smalsumpp + (stationsff(k) - ffoffset(lokalstations(k))) * (((1 - alphaff) ^ 2) / (alphaff ^ 2))
						Else
							smalsumpp = smalsumpp + stationsff(k) * (((1 - alphaff) ^ 2) / (alphaff ^ 2))
						End If
					End If
				Next k
				' A first station under distance 1 with a valid value is used directly; otherwise
				' the weighted mean plus the site offset is used, e.g. values 5 and 4 with weights
				' 9 and 1 and zero offsets give 4.9, and with no weighted valid station the month
				' is -999.
				If (diststations(0) < 1) And (stationsff(0) > -80) Then
					calcff = stationsff(0) + ffoffset(gpi)
				Else
					If corff > 0 Then
						calcff = smalsumpp / corff + ffoffset(gpi)
					Else
						calcff = -999
					End If
				End If
				ffi(f) = Math.Round(calcff, 1)
				kw = stationsanz
				' Months at -999 stay in ffi but are left out of the annual mean.
				If (ffi(f) > -990) Then
					ffi(12) += ffi(f)
					nvalid += 1
				End If
			Next
			' ffi(12) holds the sum of the valid monthly values and becomes the yearly mean
			' here.
			If (nvalid > 0) Then
				ffi(12) = ffi(12) / nvalid
			Else
				ffi(12) = -999
			End If
			' NStatFFFlag reports how many stations, at most six, fed the estimate.
			NStatFFFlag = stationsanz
			' Restored here because Exit Sub leaves before the restore that follows End Try.
			If (switch = True) Then
				Period_Adaption = 0
			End If
			Exit Sub
			'*****************************************************************************
next9_0:
			'*****************************************************************************
			For f = 0 To 11
				' Single-station path: that station's twelve monthly values are copied without
				' offsets, and the flag is 99 instead of a station count.
				con1 = "wmonr = " & stationswmonr(0)
				sort = "wmonr DESC"
				Rowsfound = dt.Select(con1, sort, DataViewRowState.CurrentRows)
				If (Rowsfound.Length > 0) Then
					calcff = Rowsfound(0).Item("ff" & (f + 1))
				Else
					calcff = -999
				End If
				ffi(f) = Math.Round(calcff, 1)
				If (ffi(f) > -990) Then
					ffi(12) += ffi(f)
					nvalid += 1
				End If
			Next
			If (nvalid > 0) Then
				ffi(12) = ffi(12) / nvalid
			Else
				ffi(12) = -999
			End If
			NStatFFFlag = 99

		Catch ex As Exception
			' Any exception, such as an out-of-range ffoffset index or a failed conversion, sets
			' all outputs to -999, the flag to 0, and calls zonalmean_ff.
			Dim errmsg As String = ex.Message
			For f = 0 To 12
				ffi(f) = -999
			Next
			NStatFFFlag = 0
			zonalmean_ff()
		End Try
		' Reached after the single-station path and after the Catch; restores Period_Adaption if a
		' reload forced it.
		If (switch = True) Then
			Period_Adaption = 0
		End If
		Exit Sub
NoStations:
		' Reached when the 3000 box still yields no station after the reload; the outcome matches
		' the exception path.
		For f = 0 To 12
			ffi(f) = -999
		Next
		NStatFFFlag = 0
		zonalmean_ff()
		If (switch = True) Then
			Period_Adaption = 0
		End If
	End Sub
End Module
