' Looks up a design load for a point from gridded random-access files: snowlast_fr reads a coded
' grid for France and windlast_de a zone grid for Germany, each found under the given data
' directory. Each function maps latitude and longitude linearly to a record number (grid row) and
' a column index. It reads that cell and its four neighbours from three consecutive records and
' returns the largest load the five cells yield, so a point near a boundary takes the higher
' value. Off-grid points and any exception give -999, and the file is closed on every path.
' snowlast_fr also leaves its result in the shared snowlast value.
Imports System.Math
Partial Public Module InterPolation
    ''' <summary>
    ''' Returns a snow load for the point. It starts from a base value chosen by the grid code's
    ''' class, raises it by altitude, and keeps the maximum over five neighbouring cells.
    ''' </summary>
    Public Function snowlast_fr(datadirX As String, lat As Single, lon As Single, alt As Single) As Single
        Dim ix As Short
        Dim file As Short
        Try
            file = FreeFile()
            ' Records are read by number with FileGet, so a record must hold one full row of napx.
            FileOpen(file, datadirX & "fr_snow.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 390)

            Dim napx(195) As Short
            Dim tindex(95) As String
            Dim i1 As Short, i2 As Short
            Dim idf(4) As Single, odf(4) As Single, sd(4) As Single
            ' Every index 1..95 defaults to class "1". Index 0 is never set, so a code that maps
            ' to 0 finds no class below.
            For ix = 1 To 95
                tindex(ix) = "1"     '1=norm.
            Next
            tindex(1) = "3"
            tindex(4) = "2"
            tindex(5) = "2"
            tindex(7) = "3"
            tindex(9) = "3"
            tindex(11) = "4"
            tindex(12) = "2"
            tindex(25) = "2"
            tindex(26) = "3"
            tindex(30) = "2"
            tindex(31) = "3"
            tindex(34) = "3"
            tindex(38) = "3"
            tindex(39) = "2"
            tindex(42) = "2"
            tindex(43) = "2"
            tindex(48) = "2"
            tindex(54) = "2"
            tindex(57) = "2"
            tindex(66) = "4"
            tindex(73) = "3"
            tindex(74) = "3"
            tindex(81) = "3"
            tindex(83) = "3"
            tindex(84) = "2"
            tindex(88) = "2"
            tindex(90) = "3"

            ' Rows count downward as latitude rises. For example, lat 45 gives 12*6.7412 = 80.89,
            ' Int 80, i1 = 111; lon 2 gives 12*7.91898 = 95.03, i2 = 95.
            i1 = 191 - Int(12 * (lat - 38.2588))
            i2 = Int(12 * (lon + 5.91898))
            ' The margin of 5 keeps i2-1 and i2+1 inside napx(0..195) and the records i1-1 and
            ' i1+1 inside the file.
            If i2 < 5 Or i2 > 190 Or i1 < 5 Or i1 > 186 Then
                snowlast = -999
                snowlast_fr = snowlast
                FileClose(file)
                Exit Function
            End If

            ' Reads centre, east, west, then the next record (one row south) and the previous
            ' record (one row north). Each FileGet overwrites napx, so the values are copied out
            ' before the next read.
            FileGet(file, napx, i1)
            idf(0) = napx(i2)
            idf(1) = napx(i2 + 1)
            idf(2) = napx(i2 - 1)
            FileGet(file, napx, i1 + 1)
            idf(3) = napx(i2)
            FileGet(file, napx, i1 - 1)
            idf(4) = napx(i2)
            FileClose(file)

            ' Translates each raw cell code into an index into tindex. A code not listed leaves
            ' odf at 0, so that cell gets no base value.
            For ix = 0 To 4
                If idf(ix) = 4 Then odf(ix) = 1
                If idf(ix) = 5 Then odf(ix) = 2
                If idf(ix) = 18 Then odf(ix) = 3
                If idf(ix) = 20 Then odf(ix) = 4
                If idf(ix) = 21 Then odf(ix) = 6
                If idf(ix) = 34 Then odf(ix) = 7
                If idf(ix) = 35 Then odf(ix) = 8
                If idf(ix) = 38 Then odf(ix) = 9
                If idf(ix) = 47 Then odf(ix) = 10
                If idf(ix) = 48 Then odf(ix) = 11
                If idf(ix) = 53 Then odf(ix) = 12
                If idf(ix) = 69 Then odf(ix) = 67

                If idf(ix) = 115 Then odf(ix) = 13
                If idf(ix) = 149 Then odf(ix) = 14
                If idf(ix) = 152 Then odf(ix) = 15
                If idf(ix) = 171 Then odf(ix) = 16
                If idf(ix) = 172 Then odf(ix) = 17
                If idf(ix) = 177 Then odf(ix) = 18
                If idf(ix) = 194 Then odf(ix) = 19
                If idf(ix) = 195 Then odf(ix) = 20
                If idf(ix) = 197 Then odf(ix) = 21
                If idf(ix) = 198 Then odf(ix) = 22
                If idf(ix) = 201 Then odf(ix) = 23
                If idf(ix) = 228 Then odf(ix) = 79
                If idf(ix) = 242 Then odf(ix) = 24
                If idf(ix) = 243 Then odf(ix) = 25
                If idf(ix) = 246 Then odf(ix) = 26
                If idf(ix) = 266 Then odf(ix) = 91

                If idf(ix) = 270 Then odf(ix) = 27
                If idf(ix) = 271 Then odf(ix) = 28
                If idf(ix) = 278 Then odf(ix) = 29
                If idf(ix) = 292 Then odf(ix) = 30
                If idf(ix) = 301 Then odf(ix) = 32
                If idf(ix) = 306 Then odf(ix) = 33

                If idf(ix) = 351 Then odf(ix) = 68
                If idf(ix) = 352 Then odf(ix) = 20
                If idf(ix) = 353 Then odf(ix) = 31
                If idf(ix) = 354 Then odf(ix) = 43
                If idf(ix) = 355 Then odf(ix) = 52
                If idf(ix) = 356 Then odf(ix) = 70
                If idf(ix) = 357 Then odf(ix) = 74
                If idf(ix) = 358 Then odf(ix) = 87
                If idf(ix) = 359 Then odf(ix) = 5
                If idf(ix) = 360 Then odf(ix) = 65
                If idf(ix) = 361 Then odf(ix) = 92
                If idf(ix) = 363 Then odf(ix) = 34
                If idf(ix) = 378 Then odf(ix) = 35
                If idf(ix) = 381 Then odf(ix) = 36
                If idf(ix) = 382 Then odf(ix) = 37
                If idf(ix) = 386 Then odf(ix) = 38
                If idf(ix) = 412 Then odf(ix) = 39

                If idf(ix) = 535 Then odf(ix) = 40
                If idf(ix) = 582 Then odf(ix) = 41
                If idf(ix) = 583 Then odf(ix) = 42
                If idf(ix) = 584 Then odf(ix) = 44
                If idf(ix) = 585 Then odf(ix) = 45
                If idf(ix) = 590 Then odf(ix) = 46
                If idf(ix) = 591 Then odf(ix) = 47
                If idf(ix) = 596 Then odf(ix) = 48
                If idf(ix) = 621 Then odf(ix) = 49
                If idf(ix) = 631 Then odf(ix) = 50
                If idf(ix) = 635 Then odf(ix) = 51
                If idf(ix) = 641 Then odf(ix) = 53
                If idf(ix) = 653 Then odf(ix) = 54
                If idf(ix) = 654 Then odf(ix) = 55
                If idf(ix) = 678 Then odf(ix) = 56
                If idf(ix) = 679 Then odf(ix) = 57
                If idf(ix) = 705 Then odf(ix) = 58
                If idf(ix) = 708 Then odf(ix) = 59

                If idf(ix) = 739 Then odf(ix) = 60
                If idf(ix) = 767 Then odf(ix) = 61
                If idf(ix) = 792 Then odf(ix) = 75
                If idf(ix) = 795 Then odf(ix) = 62
                If idf(ix) = 885 Then odf(ix) = 63
                If idf(ix) = 886 Then odf(ix) = 64
                If idf(ix) = 887 Then odf(ix) = 66
                If idf(ix) = 914 Then odf(ix) = 69
                If idf(ix) = 956 Then odf(ix) = 71
                If idf(ix) = 959 Then odf(ix) = 72
                If idf(ix) = 962 Then odf(ix) = 73
                If idf(ix) = 970 Then odf(ix) = 77
                If idf(ix) = 971 Then odf(ix) = 76
                If idf(ix) = 972 Then odf(ix) = 93
                If idf(ix) = 1021 Then odf(ix) = 80
                If idf(ix) = 1086 Then odf(ix) = 81
                If idf(ix) = 1087 Then odf(ix) = 82
                If idf(ix) = 1102 Then odf(ix) = 90
                If idf(ix) = 1153 Then odf(ix) = 95
                If idf(ix) = 1154 Then odf(ix) = 94
                If idf(ix) = 1159 Then odf(ix) = 83
                If idf(ix) = 1166 Then odf(ix) = 84
                If idf(ix) = 1172 Then odf(ix) = 85
                If idf(ix) = 1182 Then odf(ix) = 86
                If idf(ix) = 1193 Then odf(ix) = 88
                If idf(ix) = 1239 Then odf(ix) = 89
                If idf(ix) = 1241 Then odf(ix) = 78
            Next

            For ix = 0 To 4
                ' Classes 1 to 4 give 0.45, 0.55, 0.65 and 0.9. A non-matching index (0) leaves sd
                ' at 0 before the altitude step.
                Select Case tindex(odf(ix))
                    Case "1" : sd(ix) = 0.45
                    Case "2" : sd(ix) = 0.55
                    Case "3" : sd(ix) = 0.65
                    Case "4" : sd(ix) = 0.9
                End Select
                ' Index 83 ignores its class and uses latitude bands instead: below 43.25, then
                ' 43.25 to 43.6, then above.
                If odf(ix) = 83 Then
                    If lat < 43.25 Then sd(ix) = 0.55
                    If lat >= 43.25 And lat < 43.6 Then sd(ix) = 0.65
                    If lat >= 43.6 Then sd(ix) = 0.45
                End If
                ' The three altitude bands join without steps: 500 gives +0.45 from either side
                ' and 1000 gives +1.95. For example, class "2" at 300 m gives 0.55 + 0.15 = 0.70.
                ' Altitudes of 200 or less, or above 2000, add nothing.
                If alt > 200 And alt <= 500 Then sd(ix) += (0.15 * alt - 30) / 100
                If alt > 500 And alt <= 1000 Then sd(ix) += (0.3 * alt - 105) / 100
                If alt > 1000 And alt <= 2000 Then sd(ix) += (0.45 * alt - 255) / 100
            Next
            ' Starting at 0 means a result is never negative, even if all five cells found no
            ' class.
            snowlast = 0
            For ix = 0 To 4
                If sd(ix) > snowlast Then snowlast = sd(ix)
            Next
            snowlast_fr = snowlast

        Catch ex As Exception
            ' Any failure, such as a missing file or a bad index, reports -999 like an off-grid
            ' point.
            snowlast = -999
            snowlast_fr = snowlast
            FileClose(file)
        End Try
    End Function
    ''' <summary>
    ''' Returns a wind load for the point from the largest zone number among five neighbouring
    ''' cells, adjusted by longitude, latitude and lokal.
    ''' </summary>
    Public Function windlast_de(datadirX As String, latitude As Single, longitude As Single, altitude As Single, lokal As Short) As Single
        Dim file As Short
        Dim my As Single
        Try
            file = FreeFile()
            FileOpen(file, datadirX & "de_wind.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 1802)
            Dim napx2(901) As Short
            Dim idf2(4) As Short
            Dim i1 As Short, i2 As Short
            Dim ix As Short

            ' For example, latitude 51 gives 83.58*51 - 3895.7 = 366.88, Int 366, i1 = 711 - 366 -
            ' 1 = 344. Longitude 10 gives 848.8 - 431.6 = 417.2, i2 = 418.
            i1 = 711 - Int(-3895.7 + 83.58 * latitude) - 1
            i2 = Int(-431.6 + 84.88 * longitude) + 1
            ' These bounds keep i2±1 within napx2(0..901) and leave room for the records on either
            ' side of i1.
            If i2 < 5 Or i2 > 895 Or i1 < 5 Or i1 > 706 Then
                my = -999
                windlast_de = my
                FileClose(file)
                Exit Function
            End If

            ' Same five-cell pattern as the snow lookup: the row i1 gives centre, east and west,
            ' then i1+1 and i1-1 each give the centre column.
            FileGet(file, napx2, i1)
            idf2(0) = napx2(i2)
            idf2(1) = napx2(i2 + 1)
            idf2(2) = napx2(i2 - 1)
            FileGet(file, napx2, i1 + 1)
            idf2(3) = napx2(i2)
            FileGet(file, napx2, i1 - 1)
            idf2(4) = napx2(i2)
            FileClose(file)

            ' Starting at 10 makes zone 1 the floor even when every cell holds a smaller code.
            my = 10
            For ix = 0 To 4
                If idf2(ix) > my Then my = idf2(ix)
            Next
            ' Cell codes are ten times the zone, so 30 becomes zone 3. The result is clamped to
            ' 1..4.
            my /= 10
            If my < 1 Then my = 1
            If my > 4 Then my = 4

            windlast_de = 0.5

            ' my is a Single, so a quotient that is not a whole number, such as 2.5, matches no
            ' case and keeps the 0.5 set above.
            Select Case my
                Case 1
                    windlast_de = 0.5
                Case 2
                    windlast_de = 0.65
                    ' Zones 2, 3 and 4 have a raised value for some longitudes. For example, zone
                    ' 3 at longitude 11 gives 1.05.
                    If longitude > 10 And longitude < 11.25 And latitude > 53.9 Then windlast_de = 0.85
                Case 3
                    windlast_de = 0.8
                    If longitude > 10.25 Then windlast_de = 1.05
                Case 4
                    windlast_de = 1.25
                    If longitude < 10.25 And lokal = 3 Then windlast_de = 1.4
            End Select

        Catch ex As Exception
            ' Errors report -999, the same as an off-grid point.
            my = -999
            windlast_de = my
            FileClose(file)
        End Try
    End Function

End Module
