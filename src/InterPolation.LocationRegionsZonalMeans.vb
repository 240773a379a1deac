' Classifies a site and looks up its climate inputs from data files. GetLage and GetLageF turn a
' location-type code and an altitude into small integer classes, and GetLage also consults NearCH
' and InOutCH using the shared latitude, longitude, LaKoX, LaKoY and datadir. MNRegion reads a
' region code for a latitude and longitude from the random-access file KliZo.rdm. ZonalMean_TT and
' ZonalMean_GH take no arguments: they read the shared latitude, altitude and datadir, fill the
' shared arrays tti and ghi with twelve monthly values plus an annual mean in index 12, and set
' NotPossFlag, so those shared values must be set before either is called.
Partial Public Module InterPolation
    ''' <summary>
    ''' A Lokalt outside 0 to 13 matches no Case, so the function returns the Integer default 0.
    ''' Altitude tests here are strict, so an alti of exactly 1000 takes the Else branch: case 1
    ''' gives 0 and case 2 gives 3.
    ''' </summary>
    Public Function GetLage(ByVal Lokalt, ByVal alti) As Integer
        Select Case Lokalt
            Case 0 '  	    Hinderlitz
                GetLage = 0          '      0.05
            Case 1 '         ' Ebenem Meissen
                If alti > 1000 Then
                    GetLage = 3      '     0.01
                Else
                    GetLage = 0       '   0.05
                End If
            Case 2 '        ' Flachhügeliges Land
                If alti > 1000 Then
                    GetLage = 10       '     0.01
                Else
                    GetLage = 3      '     0.01
                End If
            Case 3 '  wie     '   0.01
                GetLage = 4      '        0.05
            Case 4   'Gipfel- und Hoehenlagen   0.07	1.0	3.0
                GetLage = 5       ' 0.07	0.5	0.5
            Case 5 'locations in open terrain
                ' Cases 5, 6, 9, 11 and 12 share one pattern. The coordinates come from module
                ' state, not from the parameters, and InOutCH is only called when NearCH is true.
                ' The alternate class is returned only if both checks pass and the point lies
                ' south of 46.5 and east of 8.5. For example, case 5 at latitude 46.2, longitude
                ' 9.0 gives 6 when both checks pass, otherwise 1.
                If NearCH(longitude, latitude) Then
                    If InOutCH(LaKoX, LaKoY, datadir) Then
                        If latitude < 46.5 And longitude > 8.5 Then
                            GetLage = 6      '     0.05	1.0	0.5
                        Else
                            GetLage = 1   '      0.05	0.5	0.5
                        End If
                    Else
                        GetLage = 1      '     0.05	0.5	0.5
                    End If
                Else
                    GetLage = 1      '        0.05	0.5	0.5
                End If
            Case 6 '  enclosed
                ' Weinlandgemeinden
                If NearCH(longitude, latitude) Then
                    If InOutCH(LaKoX, LaKoY, datadir) Then
                        If latitude < 46.5 And longitude > 8.5 Then
                            GetLage = 9      '     0.01	1.0	1.0
                        Else
                            GetLage = 8      '     0.01	0.5	0.5
                        End If
                    Else
                        GetLage = 8      '     0.01	0.5	0.5
                    End If
                Else
                    GetLage = 8      '     0.01	0.5	0.5
                End If
            Case 7 'mmw
                ' This comparison runs the other way from cases 1 and 2: alti < 1000, so exactly
                ' 1000 gives 0.
                If alti < 1000 Then
                    GetLage = 2
                Else
                    GetLage = 0
                End If
            Case 8
                GetLage = 0
            Case 9
                If NearCH(longitude, latitude) Then
                    If InOutCH(LaKoX, LaKoY, datadir) Then
                        If latitude < 46.5 And longitude > 8.5 Then
                            GetLage = 7
                        Else
                            GetLage = 2
                        End If
                    Else
                        GetLage = 2
                    End If
                Else
                    GetLage = 2
                End If
            Case 10
                If alti < 1000 Then
                    GetLage = 2
                Else
                    GetLage = 0
                End If
            Case 11
                If NearCH(longitude, latitude) Then
                    If InOutCH(LaKoX, LaKoY, datadir) Then
                        If latitude < 46.5 And longitude > 8.5 Then
                            GetLage = 6 ' in open construction place
                        Else
                            GetLage = 1
                        End If
                    Else
                        GetLage = 1
                    End If
                Else
                    GetLage = 1
                End If
            Case 12
                If NearCH(longitude, latitude) Then
                    If InOutCH(LaKoX, LaKoY, datadir) Then
                        If latitude < 46.5 And longitude > 8.5 Then
                            GetLage = 9
                        Else
                            GetLage = 8 'erhalte CHenclosed
                        End If
                    Else
                        GetLage = 8
                    End If
                Else
                    GetLage = 8
                End If
            Case 13
                GetLage = 0
        End Select
    End Function
    ''' <summary>
    ''' GetLageF ignores alti except for Lokalt 13, and unmatched codes return 0.
    ''' </summary>
    Public Function GetLageF(ByVal Lokalt, ByVal alti) As Integer
        Select Case Lokalt
            Case 0 '  	    Hinderlitz
                GetLageF = 1       '      0.05
            Case 1 '         ' Ebenem Meissen
                GetLageF = 0
            Case 2 '        ' Flachhügeliges Land
                GetLageF = 1
            Case 3 '  wie     '   0.01
                GetLageF = 2
            Case 4   'Gipfel- und Hoehenlagen   0.07	1.0	3.0
                GetLageF = 0
            Case 5 'locations in open terrain
                GetLageF = 1
            Case 6 '  enclosed
                GetLageF = 1
            Case 7 'mmw
                GetLageF = 1
            Case 8
                GetLageF = 1
            Case 9
                GetLageF = 1
            Case 10
                GetLageF = 1
            Case 11
                GetLageF = 1
            Case 12
                GetLageF = 1
            Case 13
                GetLageF = 2
                ' Case 13 starts at 2 and only rises to 3 above 2000. For example, alti 1500 stays
                ' 2 and alti 2500 gives 3.
                If alti > 2000 Then
                    GetLageF = 3
                ElseIf alti > 1000 Then
                    GetLageF = 2
                End If
        End Select
    End Function
    ''' <summary>
    ''' Outside the open band -70 &lt; lat &lt; 70, no file is read and 102 is returned. Inside it,
    ''' each 20-byte record holds ten Short codes, one per degree of longitude across a 10-degree
    ''' block. There are 36 records per one-degree latitude row, and rows are counted down from 70.
    ''' </summary>
    Function MNRegion(ByVal datadirX As String, ByVal lat As Single, ByVal lon As Single) As Short
        Dim Anf
        Dim ov
        Dim zh
        Dim r
        Dim reg(9) As Short
        Dim tes As String
        If lat < 70 And lat > -70 Then
            ' zh is the row counted from the top. For lat 47.3, Fix(-22.7) = -22, so zh = 23. The
            ' clamp keeps zh within 1 to 140.
            zh = -Fix(lat - 70) + 1
            If zh < 1 Then zh = 1
            If zh > 140 Then zh = 140
            ' ov is the 10-degree block counted from -180. For lon 8.5, Fix(188.5/10) + 1 = 19.
            ov = Fix((lon + 180) / 10) + 1

            ' With zh 23 and ov 19, Anf = 22*36 + 19 = 811. r = 188 Mod 10 = 8, which picks the
            ' ninth entry of reg.
            Anf = (zh - 1) * 36 + ov
            r = Fix(lon + 180) Mod 10
            Dim rn As Object = FreeFile()
            Try
                ' A record length of 20 matches reg, which is ten two-byte Shorts, so one FileGet
                ' fills the whole array.
                FileOpen(rn, datadirX & "KliZo.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 20)
                FileGet(rn, reg, Anf)
                FileClose(rn)
            Catch ex As Exception
                tes = ex.Message
                FileClose(rn)
                Throw New Exception(tes)
            End Try

            MNReg = reg(r)
        Else
            MNReg = 102 ' Ausland Polar
        End If
        Return MNReg
    End Function
    ''' <summary>
    ''' Each input file lists, for each of 12 months, 36 values for 5-degree latitude bands starting
    ''' at -90. All 36 values are read in order, because Input is sequential, and only the value for
    ''' the site's band is kept.
    ''' </summary>
    Friend Sub ZonalMean_TT()
        Dim i As Short
        Dim j As Short
        Dim breitenkreis As Short
        Dim tmp As Single
        Dim rn As Short
        rn = FreeFile()
        tti(12) = 0
        ' Latitude 47.3 gives Floor(137.3/5) = 27. Latitude 90 would give 36, which is folded into
        ' the last band, 35.
        breitenkreis = CShort(Math.Floor((latitude + 90) / 5))
        If breitenkreis = 36 Then breitenkreis = 35
        Try
            ' Below 50 the low file is used. From 50 upward the high file is used, with an
            ' altitude correction applied only above 200.
            If altitude < 50 Then
                FileOpen(rn, datadir & "zonalmean_low_tt.txt", OpenMode.Input)
                For i = 0 To 11
                    For j = 0 To 35
                        Input(rn, tmp)
                        If j = breitenkreis Then tti(i) = tmp
                    Next j
                    tti(12) = tti(12) + tti(i)
                Next i
                FileClose(rn)
            Else
                FileOpen(rn, datadir & "zonalmean_high_tt.txt", OpenMode.Input)
                breitenkreis = CShort(Math.Floor((latitude + 90) / 5))
                If breitenkreis = 36 Then breitenkreis = 35
                For i = 0 To 11
                    For j = 0 To 35
                        Input(rn, tmp)
                        If j = breitenkreis Then tti(i) = tmp
                    Next j
                    ' Subtracts 0.004 per metre above 200. For example, an altitude of 1200 lowers
                    ' each month by 4.
                    If altitude > 200 Then tti(i) = tti(i) - (altitude - 200) * 0.004
                    tti(12) = tti(12) + tti(i)
                Next i
                FileClose(rn)
            End If
            ' tti(12) becomes the mean of the twelve monthly values, including any correction.
            tti(12) = tti(12) / 12
            NotPossFlag = 0
        Catch e As Exception
            Dim tes As String = e.Message
            FileClose(rn)
            For i = 0 To 11
                tti(i) = -999
            Next i
            Throw New Exception(tes)
        End Try
    End Sub
    ''' <summary>
    ''' Uses the same band selection and file layout as ZonalMean_TT, but applies no altitude
    ''' correction in either file. Band values of -100 or below are treated as missing rather than
    ''' summed.
    ''' </summary>
    Friend Sub ZonalMean_GH()
        Dim i As Short
        Dim j As Short
        Dim breitenkreis As Short
        Dim tmp As Single
        Dim rn As Short
        rn = FreeFile()
        ghi(12) = 0
        breitenkreis = CShort(Math.Floor((latitude + 90) / 5))
        If breitenkreis = 36 Then breitenkreis = 35
        Try
            If altitude < 50 Then
                FileOpen(rn, datadir & "zonalmean_low_gh.txt", OpenMode.Input)
                For i = 0 To 11
                    For j = 0 To 35
                        Input(rn, tmp)

                        If j = breitenkreis Then ghi(i) = tmp
                    Next j
                    ' A band value of -100 or below makes the sum -999, and once the sum is -999
                    ' it stays -999 for the remaining months.
                    If ghi(i) > -100 And ghi(12) > -100 Then
                        ghi(12) = ghi(12) + ghi(i)
                    Else
                        ghi(12) = -999
                    End If
                Next i
                FileClose(rn)
            Else
                FileOpen(rn, datadir & "zonalmean_high_gh.txt", OpenMode.Input)
                For i = 0 To 11
                    For j = 0 To 35
                        Input(rn, tmp)
                        If j = breitenkreis Then ghi(i) = tmp
                    Next j
                    If ghi(i) > -100 And ghi(12) > -100 Then
                        ghi(12) = ghi(12) + ghi(i)
                    Else
                        ghi(12) = -999
                    End If
                Next i
                FileClose(rn)
            End If
            ' A sum still above -100 is averaged and clears NotPossFlag. Otherwise every month is
            ' marked -999 and NotPossFlag becomes -1, so a missing value is reported without an
            ' exception.
            If (ghi(12) > -100) Then
                ghi(12) = ghi(12) / 12
                NotPossFlag = 0
            Else
                For i = 0 To 11
                    ghi(i) = -999
                Next i
                NotPossFlag = -1
            End If
        Catch e As Exception
            Dim tes As String = e.Message
            FileClose(rn)
            For i = 0 To 11
                ghi(i) = -999
            Next i
            Throw New Exception(tes)
        End Try
    End Sub

End Module
