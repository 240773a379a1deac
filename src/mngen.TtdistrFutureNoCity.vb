' Fills the module arrays rdtF and rdtFx for the current site by distance-weighted interpolation
' of station records lying within endx km. The first pass reads two scenario tables, chosen by
' scenX and urban_city, into rdtF. The second pass reads two base tables named by
' GetUrbanCityBaseTable into rdtFx. Each pass filters stations to a latitude/longitude box, ranks
' them by a distance that mixes great-circle km with scaled altitude difference, keeps up to six,
' and blends their 333-slot records. The module fields latitude, longitude, latrad, lonrad and
' altitude must be set before the call.
Imports System.Math

Imports MN8.Shared
Imports MN8.Shared.DataLayer

Partial Module mngen


    '
    '************************************************************************
    '*                                                                      *
    '*    ttdistr_ip_future_no_city-subroutine                              *
    '*                                                                      *
    '*    calculates monthly pattern of future temperature differences      *
    '*                                                                      *
    '*           based on RCM scenarios (4ยบ and 8.5ยบ)                       *
    '*    + reads calculated pattern from database 'rdtF'                   *
    '*    - gets annual temperatur difference and calculate monthly factors *
    '*    + reads actual climate from database 'rdtFx'                      *
    '*                                                                      *
    '************************************************************************
    '
    Public Sub ttdistr_ip_future_no_city(urban_city As String)
        Dim rd As DataRow()
        Dim rdx() As DataRow
        Dim i, j, k As Int16
        Dim filt1, filt2, sort2 As String
        Dim tbl_t, tbl_tx, base_tbl As String
        Dim tblxbt2, tblxbtx2 As Object
        Dim A, l, lat1, lat2, lon1, lon2 As Int16
        Dim bg, b, cg, ch, cf, ci, cj, ck, ce, cl, cm, cmm, ddst As Single

        ' cfn and di hold the ids and distances of candidate stations inside endx; the A < 2000
        ' test keeps them within these bounds.
        Dim cfn(1999) As String
        Dim endx As Single
        ' Each stawet row is laid out like rdtF: slots 0–3 are the header, 4–159 are Feld7–162 of
        ' table a, 160–319 are Feld7–166 of table b, 320–331 are ttub1–12 and 332 is ttuby.
        Dim di(1999) As Single, statl(6) As String, stadis(6) As Single, stawet(6, 332) As Single

        Dim out As Single, ls As Boolean, os, os1, stsum, gew As Single, stdnum(4) As String

        'calculate annual pattern for provided basin
        If scenX = 1 Or scenX = 2 Then
            tbl_t = "SELECT * FROM distr_4655_r45_ua" + urban_city
            tbl_tx = "SELECT * FROM distr_4655_r45_ub" + urban_city
        Else
            tbl_t = "SELECT * FROM distr_4655_r85_ua" + urban_city
            tbl_tx = "SELECT * FROM distr_4655_r85_ub" + urban_city
        End If

        Dim tblxbt As Object = cityDbHelper.GetDataTable(tbl_t, "stations")
        Dim tblxbtx As Object = cityDbHelper.GetDataTable(tbl_tx, "stations")

        ' endx is the search radius, and it is also the scale for the weights below; a station at
        ' endx or beyond is never kept.
        endx = 100
        lat1 = CShort(Math.Round(latitude - 10, 0))
        lat2 = CShort(Math.Round(latitude + 10, 0))
        ' The longitude half-width is 10/cos(lat), so the box keeps roughly the width of the ±10°
        ' latitude band, capped at 179°. For example, latitude 60 gives ddst 20.
        If Math.Cos(latrad) > 0.01 Then
            ddst = Math.Round(10 / Cos(latrad), 0) : If ddst > 179 Then ddst = 179
        Else
            ddst = 179
        End If
        lon1 = CShort(Math.Round(longitude - ddst, 0))
        lon2 = CShort(Math.Round(longitude + ddst, 0))
        ' Wraps the window across ±180. For example, longitude 175 with ddst 20 gives lon1 155 and
        ' lon2 195 → -165, so lon1 > lon2 and the filter uses OR.
        If lon2 > 180 Then lon2 = CShort(lon2 - 360) 'changed 5/20/02
        If lon1 < -180 Then lon1 = CShort(lon1 + 360)
        If lon1 > lon2 Then
            filt1 = "lat > " + CStr(lat1) + " and lat < " + CStr(lat2) + " and (lon > " + CStr(lon1) + " or lon < " + CStr(lon2) + ")"
        Else
            filt1 = "lat > " + CStr(lat1) + " and lat < " + CStr(lat2) + " and lon > " + CStr(lon1) + " and lon < " + CStr(lon2)
        End If

        filt2 = filt1 : sort2 = "wmonr DESC"
        ' Both tables get the same filter and sort, and rdx(l) is read alongside rd(l), so the
        ' code relies on the two tables yielding matching rows at the same index.
        rd = tblxbt.Select(filt2, sort2, DataViewRowState.CurrentRows) : rdx = tblxbtx.Select(filt2, sort2, DataViewRowState.CurrentRows)

        A = 0
        If rd.Length > 0 Then
            l = -1
            Do Until l = rd.Length - 1
                l += 1
                ' A null in column 4 sets the distance to endx, which fails the out < endx test,
                ' so the station is dropped.
                If Not IsDBNull(rd(l)(4)) Then
                    bg = DGTORD * CSng(rd(l)("lat")) : b = DGTORD * CSng(rd(l)("lon")) '5.3.2002
                    cg = Sin(b) : ch = Cos(b) : cf = Sin(lonrad) : ci = Cos(lonrad)
                    cj = Sin(bg) : ck = Cos(bg) : ce = Sin(latrad) : cl = Cos(latrad)
                    ' cm is the chord between the two points on the unit sphere. 2·Asin(cm/2)
                    ' converts it to the central angle in radians, and multiplying by the 6378 km
                    ' Earth radius gives km.
                    cm = Sqrt((ck * cg - cl * cf) ^ 2 + (ck * ch - cl * ci) ^ 2 + (cj - ce) ^ 2)
                    cmm = 2 * Asin((cm / 2))
                    If cmm < 0.0 Then cmm = -cmm
                    If cmm > (PI / 2) Then cmm = cmm - (PI / 2)
                    ' Altitude difference counts at 0.1 per unit. At the same position, a station
                    ' 500 higher gets distance 50.
                    out = Sqrt((cmm * 6378) ^ 2 + (0.1 * (rd(l)("alt") - altitude)) ^ 2)
                Else
                    out = endx
                End If
                ' A station within 0.1 is treated as the site itself. Its record is copied
                ' straight into rdtF, and the jump to 1111 skips the interpolation.
                If out <= 0.1 Then
                    statl(0) = CStr(rd(l)("wmonr"))
                    stadis(0) = out
                    rdtF(0) = CSng(rd(l)("wmonr"))
                    rdtF(1) = CSng(rd(l)("lon"))
                    rdtF(2) = CSng(rd(l)("lat"))
                    rdtF(3) = CSng(rd(l)("alt"))
                    k = 4
                    For j = 7 To 162
                        rdtF(k) = CSng(rd(l)("Feld" + CStr(j)))
                        k += 1
                    Next j
                    For j = 7 To 166
                        rdtF(k) = CSng(rdx(l)("Feld" + CStr(j)))
                        k += 1
                    Next j
                    For j = 1 To 12
                        rdtF(k) = CSng(rdx(l)("ttub" + CStr(j)))
                        k += 1
                    Next j
                    rdtF(k) = CSng(rdx(l)("ttuby"))
                    A = 1
                    GoTo 1111
                ElseIf out < endx And A < 2000 Then
                    A += 1 : cfn(A - 1) = CStr(rd(l)("wmonr")) : di(A - 1) = out
                End If
            Loop
        End If

        ' With more than five candidates, they are sorted by distance and cut to the six nearest.
        ' With one to five, they stay in wmonr-descending order, so statl(0) need not be the
        ' nearest.
        If A > 5 Then
            Dim cfnx(A - 1) As Single, cfn2x(A - 1) As String

            Array.Copy(di, cfnx, A) : Array.Copy(cfn, cfn2x, A) 'search stations with distance
            Array.Sort(Of Single, String)(cfnx, cfn2x) ' sort the stations with their distance from Loc
            If A > 6 Then A = 6
            Array.Copy(cfnx, stadis, A) : Array.Copy(cfn2x, statl, A)

        ElseIf A > 0 Then
            Array.Copy(di, stadis, A) : Array.Copy(cfn, statl, A)
        End If

        ' Header slots 0–3 of rdtF are taken only from statl(0); the data slots come from all kept
        ' stations.
        For i = 0 To A - 1
            filt2 = "wmonr = " + statl(i) : sort2 = "wmonr DESC"
            rd = tblxbt.Select(filt2, sort2, DataViewRowState.CurrentRows) : rdx = tblxbtx.Select(filt2, sort2, DataViewRowState.CurrentRows)
            If rd.Length > 0 Then
                If (i = 0) Then
                    rdtF(0) = CSng(rd(0)("wmonr"))
                    rdtF(1) = CSng(rd(0)("lon"))
                    rdtF(2) = CSng(rd(0)("lat"))
                    rdtF(3) = CSng(rd(0)("alt"))
                End If
                k = 4
                For j = 7 To 162
                    stawet(i, k) = CSng(rd(0)("Feld" + CStr(j)))
                    k += 1
                Next j
                For j = 7 To 166
                    stawet(i, k) = CSng(rdx(0)("Feld" + CStr(j)))
                    k += 1
                Next j
                For j = 1 To 12
                    stawet(i, k) = CSng(rdx(0)("ttub" + CStr(j)))
                    k += 1
                Next j
                stawet(i, k) = CSng(rdx(0)("ttuby"))
            End If
        Next i

        ' Interpolation des zeitlichen Verlaufs aller Stationsdaten
        ls = False : stsum = 0.0
        ' Every stadis reaching this point is above 0.1, because exact matches jumped away, so os
        ' is never zero in the divisions.
        For i = 0 To A - 1
            os = stadis(i) / endx
            stsum = stsum + ((1 - os) ^ 2 / os ^ 2)
        Next i

        For j = 4 To 332 ' Felder 7-166 und Ttaeg 1-12
            os1 = 0.0
            For i = 0 To A - 1
                os = stadis(i) / endx
                ' Each weight is (1-os)²/os² divided by stsum, so the weights add up to 1. For
                ' example, stations at 20 km and 50 km score 16 and 1, giving weights 16/17 and
                ' 1/17.
                gew = (1 - os) ^ 2 / os ^ 2 / stsum
                os1 = os1 + stawet(i, j) * gew
            Next i
            ' When A = 0 the inner loop never runs, so every slot 4–332 is set to 0.
            rdtF(j) = os1
        Next j

1111:
        ' The second pass repeats the same search against the base tables and writes rdtFx; it
        ' overwrites statl, stadis, stawet, cfn and di.
        base_tbl = GetUrbanCityBaseTable(urban_city)

        tbl_t = "SELECT * FROM " + base_tbl + "a" + urban_city
        tbl_tx = "SELECT * FROM " + base_tbl + "b" + urban_city

        tblxbt2 = cityDbHelper.GetDataTable(tbl_t, "stations")
        tblxbtx2 = cityDbHelper.GetDataTable(tbl_tx, "stations")

        endx = 100
        lat1 = CShort(Math.Round(latitude - 10, 0))
        lat2 = CShort(Math.Round(latitude + 10, 0))
        If Math.Cos(latrad) > 0.01 Then
            ddst = Math.Round(10 / Cos(latrad), 0) : If ddst > 179 Then ddst = 179
        Else
            ddst = 179
        End If
        lon1 = CShort(Math.Round(longitude - ddst, 0))
        lon2 = CShort(Math.Round(longitude + ddst, 0))
        If lon2 > 180 Then lon2 = CShort(lon2 - 360) 'changed 5/20/02
        If lon1 < -180 Then lon1 = CShort(lon1 + 360)
        If lon1 > lon2 Then
            filt1 = "lat > " + CStr(lat1) + " and lat < " + CStr(lat2) + " and (lon > " + CStr(lon1) + " or lon < " + CStr(lon2) + ")"
        Else
            filt1 = "lat > " + CStr(lat1) + " and lat < " + CStr(lat2) + " and lon > " + CStr(lon1) + " and lon < " + CStr(lon2)
        End If

        filt2 = filt1 : sort2 = "wmonr DESC"
        rd = tblxbt2.Select(filt2, sort2, DataViewRowState.CurrentRows) : rdx = tblxbtx2.Select(filt2, sort2, DataViewRowState.CurrentRows)

        A = 0
        If rd.Length > 0 Then
            l = -1
            Do Until l = rd.Length - 1
                l += 1
                If Not IsDBNull(rd(l)(4)) Then
                    bg = DGTORD * CSng(rd(l)("lat")) : b = DGTORD * CSng(rd(l)("lon")) '5.3.2002
                    cg = Sin(b) : ch = Cos(b) : cf = Sin(lonrad) : ci = Cos(lonrad)
                    cj = Sin(bg) : ck = Cos(bg) : ce = Sin(latrad) : cl = Cos(latrad)
                    cm = Sqrt((ck * cg - cl * cf) ^ 2 + (ck * ch - cl * ci) ^ 2 + (cj - ce) ^ 2)
                    cmm = 2 * Asin((cm / 2))
                    If cmm < 0.0 Then cmm = -cmm
                    If cmm > (PI / 2) Then cmm = cmm - (PI / 2)
                    out = Sqrt((cmm * 6378) ^ 2 + (0.1 * (rd(l)("alt") - altitude)) ^ 2)
                Else
                    out = endx
                End If
                If out <= 0.1 Then
                    statl(0) = CStr(rd(l)("wmonr"))
                    stadis(0) = out
                    rdtFx(0) = CSng(rd(l)("wmonr"))
                    rdtFx(1) = CSng(rd(l)("lon"))
                    rdtFx(2) = CSng(rd(l)("lat"))
                    rdtFx(3) = CSng(rd(l)("alt"))
                    k = 4
                    For j = 7 To 162
                        rdtFx(k) = CSng(rd(l)("Feld" + CStr(j)))
                        k += 1
                    Next j
                    For j = 7 To 166
                        rdtFx(k) = CSng(rdx(l)("Feld" + CStr(j)))
                        k += 1
                    Next j
                    For j = 1 To 12
                        rdtFx(k) = CSng(rdx(l)("ttub" + CStr(j)))
                        k += 1
                    Next j
                    rdtFx(k) = CSng(rdx(l)("ttuby"))
                    A = 1
                    ' An exact match ends the routine here, since rdtF was already filled by the
                    ' first pass.
                    Exit Sub
                ElseIf out < endx And A < 2000 Then
                    A += 1 : cfn(A - 1) = CStr(rd(l)("wmonr")) : di(A - 1) = out
                End If
            Loop
        End If
        If A > 5 Then
            Dim cfnx(A - 1) As Single, cfn2x(A - 1) As String

            Array.Copy(di, cfnx, A) : Array.Copy(cfn, cfn2x, A) 'search stations with distance
            Array.Sort(Of Single, String)(cfnx, cfn2x) ' sort the stations with their distance from Loc
            If A > 6 Then A = 6
            Array.Copy(cfnx, stadis, A) : Array.Copy(cfn2x, statl, A)

        ElseIf A > 0 Then
            Array.Copy(di, stadis, A) : Array.Copy(cfn, statl, A)
        End If

        For i = 0 To A - 1
            filt2 = "wmonr = " + statl(i) : sort2 = "wmonr DESC"
            rd = tblxbt2.Select(filt2, sort2, DataViewRowState.CurrentRows) : rdx = tblxbtx2.Select(filt2, sort2, DataViewRowState.CurrentRows)
            If rd.Length > 0 Then
                ' Header slots 0–3 of rdtFx come from statl(0) alone, which is the nearest station
                ' only when more than five candidates were sorted.
                If (i = 0) Then
                    rdtFx(0) = CSng(rd(0)("wmonr"))
                    rdtFx(1) = CSng(rd(0)("lon"))
                    rdtFx(2) = CSng(rd(0)("lat"))
                    rdtFx(3) = CSng(rd(0)("alt"))
                End If
                k = 4
                For j = 7 To 162
                    stawet(i, k) = CSng(rd(0)("Feld" + CStr(j)))
                    k += 1
                Next j
                For j = 7 To 166
                    stawet(i, k) = CSng(rdx(0)("Feld" + CStr(j)))
                    k += 1
                Next j
                For j = 1 To 12
                    stawet(i, k) = CSng(rdx(0)("ttub" + CStr(j)))
                    k += 1
                Next j
                stawet(i, k) = CSng(rdx(0)("ttuby"))
            End If
        Next i

        ' Interpolation des zeitlichen Verlaufs aller Stationsdaten
        ls = False : stsum = 0.0
        For i = 0 To A - 1
            os = stadis(i) / endx
            stsum = stsum + ((1 - os) ^ 2 / os ^ 2)
        Next i

        os1 = 0.0
        For j = 4 To 332 ' Felder 7-166 und Ttaeg 1-12
            os1 = 0.0
            For i = 0 To A - 1
                os = stadis(i) / endx
                ' These are the same normalized weights as in the first pass, computed from the
                ' base-table distances.
                gew = (1 - os) ^ 2 / os ^ 2 / stsum
                os1 = os1 + stawet(i, j) * gew
            Next i
            ' As in the first pass, A = 0 leaves every rdtFx slot from 4 to 332 at 0.
            rdtFx(j) = os1
        Next j

    End Sub


End Module
