' Reads gridded data files and returns one value per site from them. zonalmean_td fills the shared
' monthly array tdi from a text table and reads the shared MNReg, latitude, altitude, tti and
' datadir, so tti must already hold its monthly values. Each snowlast_ or windlast_ function maps
' latitude and longitude linearly to a record (row) and column of a random-access grid of two-byte
' codes. It samples several nearby cells, turns each code into a value and returns the largest.
' Coordinates outside the grid, or any read error, give -999, and the snow functions also leave
' their result in the shared snowlast.
Imports System.Math
Imports System.Runtime.InteropServices.Marshal


Partial Public Module InterPolation

    ''' <summary>
    ''' Reads 12 months of 31 records, each a region number, a zone and a value, and keeps only the
    ''' records whose zone matches this site; tdi(12) collects the matched values for the yearly
    ''' mean.
    ''' </summary>
    Friend Sub zonalmean_td()

        Dim ff As Short
        ff = FreeFile()
        Dim itd, ItReg, imonth, izone As Short
        Dim zonal As Single
        ' Months with no matching record keep whatever tdi held before this call.
        tdi(12) = 0

        Try

            FileOpen(ff, datadir & "zonalmean_td.txt", OpenMode.Input)
            For imonth = 0 To 11
                For itd = 0 To 30
                    Input(ff, ItReg)
                    Input(ff, izone)
                    Input(ff, zonal)
                    ' When MNReg is 102, records of zone 101 are used instead of records matching
                    ' MNReg.
                    If (MNReg = 102) Then
                        If (izone = 101) Then
                            If (latitude > 0) Then
                                tdi(imonth) = zonal
                                ' Above 200 the value drops by 0.004 per unit of altitude, e.g.
                                ' altitude 700 gives 500 * 0.004 = 2.0 less.
                                If (altitude > 200) Then tdi(imonth) -= (altitude - 200) * 0.004

                                ' Keeps the value at least 1 below tti for the same month, e.g.
                                ' tti 10 and zonal 12 give 9.
                                If (tdi(imonth) > tti(imonth) - 1) Then tdi(imonth) = tti(imonth) - 1  'Var Difusa >= Var Total
                                ' Every matching record is added, so dividing by 12 gives the
                                ' monthly mean only when each month matches exactly once.
                                tdi(12) += tdi(imonth)
                            Else
                                ' For latitude 0 or below, the month is shifted by six, e.g.
                                ' imonth 8 gives 14, wrapped to 2.
                                Dim inew = imonth + 6
                                If (inew > 11) Then inew -= 12
                                tdi(inew) = zonal

                                If (altitude > 200) Then tdi(inew) -= (altitude - 200) * 0.004

                                If (tdi(inew) > tti(inew) - 1) Then tdi(inew) = tti(inew) - 1   'Var Difusa >= Var Total
                                tdi(12) += tdi(inew)
                            End If
                        End If
                    Else
                        If (izone = MNReg) Then
                            If (latitude > 0) Then
                                tdi(imonth) = zonal
                                If (altitude > 200) Then tdi(imonth) -= (altitude - 200) * 0.004
                                If (tdi(imonth) > tti(imonth) - 1) Then tdi(imonth) = tti(imonth) - 1   'Var Difusa >= Var Total
                                tdi(12) += tdi(imonth)
                            Else
                                Dim inew = imonth + 6
                                If (inew > 11) Then inew -= 12
                                tdi(inew) = zonal
                                If (altitude > 200) Then tdi(inew) -= (altitude - 200) * 0.004
                                If (tdi(inew) > tti(inew) - 1) Then tdi(inew) = tti(inew) - 1   'Var Difusa >= Var Total
                                tdi(12) += tdi(inew)
                            End If
                        End If
                    End If
                Next
            Next
            FileClose(ff)
            ' With no match the sum stays 0, so the mean becomes 0 and the months keep their old
            ' values; a sum of -100 or less marks all months -999.
            If (tdi(12) > -100) Then
                tdi(12) /= 12
            Else
                For imonth = 0 To 11
                    tdi(imonth) = -999
                Next
            End If
        Catch ex As Exception
            ' Only the message is carried into the new exception; the months are set to -999 and
            ' the file is closed first.
            Dim msg = ex.Message
            FileClose(ff)
            For imonth = 0 To 11
                tdi(imonth) = -999
            Next
            Throw New Exception(msg)
        End Try
    End Sub

    'FUNCTION SNOWLAST(LAT,LON,ALT)
    '/*************************************************************************/
    '/*                                                                       */
    '/* Function:        Snowlast                                             */
    '/* Modified:        18-10-1993                                           */
    '/*                                                                       */
    '/*************************************************************************/
    Public Function snowlast_de(datadirX As String, lat As Single, lon As Single, alt As Single) As Single
        Dim ff, isn, lat0, lon0 As Short
        Dim ixxx(997) As Short
        Dim xs1, xs2, xsn As Single
        Dim ysnow(8) As Single
        Dim bg As Single = 0
        Try
            ff = FreeFile()
            ' Each record is 1994 bytes, that is 997 two-byte codes for one grid row.
            FileOpen(ff, datadirX & "de_snow.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 1994)
            ' Example: lat 50 gives Int(207.5) = 207, so row 392; lon 10 gives Int(427.2) + 1 =
            ' 428.
            lat0 = 599 - Int(-3534.5 + 74.84 * lat)
            lon0 = Int(-333.9 + 76.11 * lon) + 1
            ' These bounds keep the offsets of ±4 used below inside the rows and columns of the
            ' file.
            If (lon0 < 5 Or lon0 > 992 Or lat0 < 5 Or lat0 > 594) Then
                snowlast = -999
                snowlast_de = snowlast
                FileClose(ff)
                Exit Function
            End If

            For isn = 0 To 8
                ysnow(isn) = 0
            Next
            ' Nine codes in a 3 by 3 pattern, four cells apart, around the centre cell.
            FileGet(ff, ixxx, lat0 - 4)
            ysnow(0) = ixxx(lon0 - 4)
            ysnow(1) = ixxx(lon0)
            ysnow(2) = ixxx(lon0 + 4)
            FileGet(ff, ixxx, lat0)
            ysnow(3) = ixxx(lon0 - 4)
            ysnow(4) = ixxx(lon0)
            ysnow(5) = ixxx(lon0 + 4)
            FileGet(ff, ixxx, lat0 + 4)
            ysnow(6) = ixxx(lon0 - 4)
            ysnow(7) = ixxx(lon0)
            ysnow(8) = ixxx(lon0 + 4)

            FileClose(ff)

            ' Defaults for the first sample; because Select Case does not reset them, a code not
            ' listed reuses the coefficients of the previous sample.
            xs1 = 0.19
            xs2 = 0.91
            xsn = 0.65
            For isn = 0 To 8
                Select Case ysnow(isn)
                    Case 10, 11
                        xs1 = 0.19
                        xs2 = 0.91
                        xsn = 0.65
                    Case 20, 22
                        xs1 = 0.25
                        xs2 = 1.91
                        xsn = 0.85
                    Case 30
                        xs1 = 0.31
                        xs2 = 2.91
                        xsn = 1.1
                End Select
                ' Example: code 10 at alt 500 gives 0.19 + 0.91 * (640/760)^2 = 0.835, above the
                ' floor 0.65; code 11 then scales this to 1.044.
                snowlast = xs1 + xs2 * Pow((alt + 140) / 760, 2)
                If (snowlast < xsn) Then snowlast = xsn
                If (ysnow(isn) = 11 Or ysnow(isn) = 22) Then snowlast *= 1.25
                ' bg starts at 0, so the result is the largest of the nine values.
                If (snowlast > bg) Then bg = snowlast
            Next
            snowlast_de = bg
        Catch ex As Exception
            snowlast = -999
            snowlast_de = snowlast
            FileClose(ff)
        End Try
    End Function


    Public Function snowlast_at(datadirX As String, lat As Single, lon As Single, alt As Single) As Single
        Dim ff, isn, lat0, lon0 As Short
        Dim ixxx(1092) As Short
        Dim xxs As Single
        Dim ysnow(8) As Single
        Dim bg As Single = 0
        Try
            ff = FreeFile()
            ' Each record is 2186 bytes, that is 1093 two-byte codes per row.
            FileOpen(ff, datadirX & "at_snow.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 2186)
            ' Example: lat 47.5 gives Int(302.25) = 302; lon 14 gives Int(843) - 1 = 842.
            lat0 = Int(9883.0 - 201.7 * lat)
            lon0 = Int(-1075.0 + 137.0 * lon) - 1
            If (lon0 < 10 Or lon0 > 1280 Or lat0 < 10 Or lat0 > 550) Then
                snowlast = -999
                snowlast_at = snowlast
                FileClose(ff)
                Exit Function
            End If

            FileGet(ff, ixxx, lat0 - 4)
            ysnow(0) = ixxx(lon0 - 4)
            ysnow(1) = ixxx(lon0)
            ysnow(2) = ixxx(lon0 + 4)
            FileGet(ff, ixxx, lat0)
            ysnow(3) = ixxx(lon0 - 4)
            ysnow(4) = ixxx(lon0)
            ysnow(5) = ixxx(lon0 + 4)
            FileGet(ff, ixxx, lat0 + 4)
            ysnow(6) = ixxx(lon0 - 4)
            ysnow(7) = ixxx(lon0)
            ysnow(8) = ixxx(lon0 + 4)

            FileClose(ff)

            ' 2.0 applies until a listed code appears, and an unlisted code keeps the previous
            ' factor.
            xxs = 2.0
            For isn = 0 To 8
                Select Case ysnow(isn)
                    Case 21
                        xxs = 1.6
                    Case 20
                        xxs = 2.0
                    Case 30
                        xxs = 3.0
                    Case 40
                        xxs = 4.5
                End Select
                ' Example: xxs 2.0 at alt 728 gives (1.284 + 0.009) * 2 = 2.586.
                snowlast = (0.642 * xxs + 0.009) * (1.0 + Pow(alt / 728, 2))
                If (snowlast > bg) Then bg = snowlast
            Next
            snowlast_at = bg
        Catch ex As Exception
            snowlast = -999
            snowlast_at = snowlast
            FileClose(ff)
        End Try
    End Function

    'FUNCTION SNOWLAST(LAT,LON,ALT)
    '/*************************************************************************/
    '/*                                                                       */
    '/* Function:        Snowlast                                             */
    '/* Modified:        18-10-1993                                           */
    '/*                                                                       */
    '/*************************************************************************/
    Public Function snowlast_ch(datadirX As String, latx As Single, lonx As Single, alt As Single) As Single
        Dim ff, isn, lat0, lon0, ysn As Short
        Dim ixxx(959) As Short
        Dim ysnow(8) As Single
        Dim bg As Single = 0
        Try
            ff = FreeFile()
            ' Each record is 1920 bytes, that is 960 two-byte codes per row.
            FileOpen(ff, datadirX & "ch_snow.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 1920)
            ' Rows count down from 720 as latitude rises; Int rounds down, so points just south of
            ' the grid origin land on row 721 or more and fail the bound below.
            lat0 = 720 - Int((latx - 45.5143295) / 0.00352954)
            lon0 = Int((lonx - 5.86478055) / 0.00532142)
            If (lon0 < 5 Or lon0 > 955 Or lat0 < 5 Or lat0 > 715) Then
                snowlast = -999
                snowlast_ch = snowlast
                FileClose(ff)
                Exit Function
            End If

            For isn = 0 To 8
                ysnow(isn) = 0
            Next
            ' Same 3 by 3 pattern as the other grids, but only two cells apart.
            FileGet(ff, ixxx, lat0 - 2)
            ysnow(0) = ixxx(lon0 - 2)
            ysnow(1) = ixxx(lon0)
            ysnow(2) = ixxx(lon0 + 2)
            FileGet(ff, ixxx, lat0)
            ysnow(3) = ixxx(lon0 - 2)
            ysnow(4) = ixxx(lon0)
            ysnow(5) = ixxx(lon0 + 2)
            FileGet(ff, ixxx, lat0 + 2)
            ysnow(6) = ixxx(lon0 - 2)
            ysnow(7) = ixxx(lon0)
            ysnow(8) = ixxx(lon0 + 2)

            FileClose(ff)

            For isn = 0 To 8
                ysn = ysnow(isn)
                ' The grid code is added to alt before scaling, e.g. code 0 at alt 700 gives (1 +
                ' 4) * 0.4 = 2.0, while alt 0 gives 0.4, raised to the floor 0.9.
                snowlast = (1.0 + Pow((ysn + alt) / 350, 2)) * 0.4
                If (snowlast < 0.9) Then snowlast = 0.9
                If (snowlast > bg) Then bg = snowlast
            Next
            snowlast_ch = bg
        Catch ex As Exception
            snowlast = -999
            snowlast_ch = snowlast
            FileClose(ff)
        End Try
    End Function


    ''' <summary>
    ''' Reads five cells in a cross (the centre, east and west in row i, and the centre column in
    ''' rows i + 1 and i - 1) and returns a value between 0.9 and 3.3.
    ''' </summary>
    Public Function windlast_ch(datadirX As String, latitude As Single, longitude As Single, altitude As Single) As Single
        Dim ff, i, j, iw As Short
        Dim xws As Single
        Dim ixxx(927) As Short
        Dim index(4) As Short
        Try
            ff = FreeFile()
            FileOpen(ff, datadirX & "sia_wind.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 1854)
            ' Example: latitude 46.5 gives Int(217.05) = 217, so row 364.
            i = 581 - Int(255.96 * (latitude - 45.652))
            j = Int(176.17 * (longitude - 5.768))
            If (j < 5 Or j > 922 Or i < 5 Or i > 570) Then
                xws = -999
                windlast_ch = xws
                FileClose(ff)
                Exit Function
            End If
            FileGet(ff, ixxx, i)
            index(0) = ixxx(j)
            index(1) = ixxx(j + 1)
            index(2) = ixxx(j - 1)
            FileGet(ff, ixxx, i + 1)
            index(3) = ixxx(j)
            FileGet(ff, ixxx, i - 1)
            index(4) = ixxx(j)

            FileClose(ff)

            ' Starting at 9 makes the largest code at least 9, that is 0.9 after dividing by 10.
            xws = 9
            For iw = 0 To 4
                If (index(iw) > xws) Then xws = index(iw)
            Next
            ' Example: a largest code of 27 gives 2.7.
            xws = xws / 10
            If (xws < 0.9) Then xws = 0.9
            If (xws > 3.3) Then xws = 3.3
            ' Below altitude 900, any value above 2.5 falls back to 0.9, e.g. 2.7 at altitude 500
            ' becomes 0.9.
            If ((altitude < 900) And (xws > 2.5)) Then xws = 0.9
            windlast_ch = xws
        Catch ex As Exception
            xws = -999
            windlast_ch = xws
            FileClose(ff)
        End Try
    End Function

End Module
