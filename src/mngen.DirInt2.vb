Imports MN8.Shared
Partial Module mngen

    ''' <summary>
    ''' Direct irradiance for 30 min
    ''' </summary>
    ''' <remarks>
    ''' INull = Kontanta
    ''' G_3 = Globalstrålning på förmiddag
    ''' Z_3 = Solhöjd på förmiddagen
    ''' G3 = Globalstrålning på eftermiddag
    ''' Z3 = Solhöjd på eftermiddagen
    ''' CM = Faktormätrike
    ''' </remarks>
	Function DirInt2( _
						     G3a As Single, ByVal G3b As Single, ByVal G3c As Single, _
						     Z3a As Single, ByVal Z3b As Single, ByVal Z3c As Single, _
						     ByVal TD As Single, ByVal INull As Single) As Single
        Dim G(2) As Single
        Dim Z(2) As Single
        G(0) = G3a
        G(1) = G3b
        G(2) = G3c
        Z(0) = Z3a
        Z(1) = Z3b
        Z(2) = Z3c
        Static RG As Single() = {0.24, 0.4, 0.56, 0.7, 0.8, 1.0}
        Static RZ As Object() = {25.0, 40.0, 55.0, 70.0, 80.0, 90.0}
        Static RD As Object() = {0.015, 0.035, 0.07, 0.15, 0.3, 1.0}
        Static RT As Object() = {1.0, 2.0, 3.0, 1.0E+33}
        Static RTD As Object() = {19.0, 32.5, 47.5, 62.5, 75.0, 82.5}
        Static RLD As Object() = {0.75, 1.5, 2.5, 3.5}
        Dim fAMG(2) As Single
        Dim G_1(2) As Single
        Dim Z_1(2) As Single
        Dim FM(2) As Single
        Dim GN(2) As Single
        Dim d1 As Single
        Dim EK1 As Single
        Dim itd As Short
        Dim iminord As Short
        Dim indort As Short
        Dim i As Short
        Dim AM1 As Single
        Dim AMG1 As Single
        Dim K1H As Single
        Dim K2H As Single
        Dim K3H As Single
        Dim amg As Single
        Dim Z_ As Single
        Dim LD As Double
        Dim ILD As Single
        Dim FNY, FNZ, FZ, CMG, FNulG4 As Single
        ' No direct beam under 1 W of global irradiance or with the zenith angle past 90 degrees.
        If G(1) < 1.0 Or Z(1) > Math.PI / 2 Then Return 0.0

        'Extinction
        d1 = Math.Exp((-0.1184) * (altitude / 1000))

        'Find i such that G3=G3,G(i) and G_1(i),G_3 and min G_1
        'will not ocour for the same i, (exept i=1)
        iminord = 0
        indort = 2
        'G_3=-999,G3 from 4 pm to midnight
        If G(0) < -990.0 Or Z(0) < -990.0 Then
            ' A neighbour step marked -999 is left out of the loop and flagged in fAMG.
            iminord = 1
            fAMG(0) = -999
        End If
        'G3=-999,G_3 from midnight to 4pm
        If G(2) < -990.0 Or Z(2) < -990.0 Then
            indort = 1
            fAMG(2) = -999
        End If
        For i = iminord To indort
            FM(i) = Math.Cos(Z(i))
            If FM(i) < 0.0 Then
                fAMG(i) = -999
                Continue For
            End If
            'From hour angle to solar altitude
            GN(i) = Z(i) * RDTODG

            'AMG1
            'Mean value of radiation
            G_1(i) = G(i) / (INull * Math.Max(0.0521791, FM(i)))

            'AMG
            'From mean value of radiation to air mass
            Z_1(i) = Math.Min(15.25, _
            1.0 / (FM(i) + 0.15 * Math.Pow(93.885 - GN(i), (-1.253))))
            fAMG(i) = G_1(i) / _
            (1.031 * Math.Exp(-1.4 / (0.9 + 9.4 / (Z_1(i) * d1))) + 0.1)

            'AMG may not be larger than air mass for solar altitude 5 degrees
            If fAMG(i) > 0.82 Then fAMG(i) = 0.82
        Next i
        AM1 = Z_1(1)
        AMG1 = G_1(1)

        If (AMG1 <= 0.6) Then
            K1H = 0.512 + AMG1 * (-1.56 + AMG1 * (2.286 - AMG1 * 2.22))
            K2H = 0.37 + 0.962 * AMG1
            K3H = -0.28 + AMG1 * (0.932 - AMG1 * 2.048)
        Else
            K1H = -5.743 + AMG1 * (21.77 + AMG1 * (-27.49 + AMG1 * 11.56))
            K2H = 41.4 + AMG1 * (-118.5 + AMG1 * (66.05 + AMG1 * 31.9))
            K3H = -47.01 + AMG1 * (184.2 + AMG1 * (-222.0 + AMG1 * 73.81))
        End If
        ILD = 0.0121 + AM1 * (-0.000653 + AM1 * 0.000014)
        amg = 0.866 + AM1 * (-0.122 + AM1 * ILD)
        ' Skip the correction when the exponential below would overflow a Single.
        If (K3H * AM1) > 500.0 Then Return 0.0
        Z_ = amg - (K1H + K2H * Math.Exp(K3H * AM1))
        ' A negative correction means no direct beam, so 0 is returned rather than a negative
        ' irradiance.
        If Z_ < 0.0 Then Return 0.0

        'Check for values of G3=-999 and G_3=-999
        If ((fAMG(0) < -990.0 Or GN(0) >= 85.0) And (fAMG(2) < -990.0 Or GN(2) >= 85.0)) Then
            ' Bin 6 means no neighbour step is available to measure variability.
            indort = 6
        Else
            'Check for values of G3=-999 or G_3=-999
            If (fAMG(0) < -990.0 Or GN(0) >= 85.0) Then
                LD = Math.Abs(fAMG(2) - fAMG(1))
            Else
                If (fAMG(2) < -990.0 Or GN(2) >= 85.0) Then
                    LD = Math.Abs(fAMG(1) - fAMG(0))
                Else
                    LD = (Math.Abs(fAMG(1) - fAMG(0)) + Math.Abs(fAMG(2) - fAMG(1))) / 2
                End If
            End If
            indort = 0
            ' Bins the step-to-step change LD against RD into 0 to 5.
            Do While (indort < 5 And LD >= RD(indort))
                indort += 1
            Loop
        End If
        i = 0
        ' Because fAMG is capped at 0.82, bin 5 is reached only for values of 0.8 and above.
        Do While (i < 5 And fAMG(1) >= RG(i))
            i += 1
        Loop
        iminord = 0
        Do While (iminord < 6 And GN(1) >= RZ(iminord))
            iminord += 1
        Loop

        If TD < -990.0 Then
            ' Column 4 is used when the dew point is missing.
            itd = 4
        Else
            EK1 = Math.Exp(-0.075 + 0.07 * TD)
            itd = 0
            ' Starts at 0, so known dew points land in columns 0 to 3.
            Do While (itd < 3 And EK1 >= RT(itd))
                itd += 1
            Loop
        End If

        ' Only the two clearest bins (4 and 5) are interpolated; lower bins use the table cell
        ' directly.
        If i < 4 Then Return INull * Z_ * CM(i, iminord, indort, itd)

	Dim FNul, FNul1, FNul2, FNul3 As Single
	Dim FNul4, FNul5, FNul6, FNul7 As Single
	Dim FNulG1, FNulG2, FNulG3 As Single

        'Normally G3 <= 0.75
        If (fAMG(1) >= 0.75) Then
            ' Blends rows 4 and 5 over fAMG from 0.75 to the 0.82 cap, so fAMG = 0.785 gives 0.5.
            FNul = Math.Min(1.0, (fAMG(1) - 0.75) / 0.07)
        Else
            FNul = 0.0
        End If
        FNul1 = 1.0 - FNul
        FNul7 = GN(1) - RTD(iminord)
        If (FNul7 >= 0.0) Then
            If (iminord = 5) Then
                FNul2 = 1.0
            Else
                FNul2 = (RTD(iminord + 1) - GN(1)) / (RTD(iminord + 1) - RTD(iminord))
            End If
        Else
            If (iminord = 0) Then
                FNul2 = 1.0
            Else
                ' Steps to the lower node when GN lies below its centre, so GN = 40 gives iminord
                ' 1 and FNul2 = (47.5-40)/15 = 0.5.
                iminord -= 1
                FNul2 = (RTD(iminord + 1) - GN(1)) / (RTD(iminord + 1) - RTD(iminord))
            End If
        End If
	FNul3 = 1.0-FNul2

        If (itd = 4) Then
            FNul4 = 1.0
        Else
            FNul5 = EK1 - RLD(itd)
            If (FNul5 >= 0.0) Then
                If (itd = 3) Then
                    FNul4 = 1.0
                Else
                    FNul4 = (RLD(itd + 1) - EK1) / (RLD(itd + 1) - RLD(itd))
                End If
            Else
                If (itd = 0) Then
                    FNul4 = 1.0
                Else
                    ' Same lower-node step for the dew-point factor, so itd may become 0 here.
                    itd -= 1
                    FNul4 = (RLD(itd + 1) - EK1) / (RLD(itd + 1) - RLD(itd))
                End If
            End If
        End If
	FNul6 = 1.0 - FNul4

	'Interpolation
        FNulG1 = FNul*CM(5, CShort(Math.Min(5, iminord + 1)), indort, itd) + _
                 FNul1*CM(4, CShort(Math.Min(5, iminord + 1)), indort, itd)
        FNulG2 = FNul*CM(5, iminord, indort, itd) + _
                 FNul1*CM(4, iminord, indort, itd)
        ' Upper-altitude, upper-dew-point corner; the Min calls keep the indices inside the table.
        FNulG3 = FNul*CM(5, CShort(Math.Min(5, iminord + 1)), indort, _
                 CShort(Math.Min(4, itd + 1))) + _
                 FNul1*CM(4, CShort(Math.Min(5, iminord + 1)), _
                 indort, CShort(Math.Min(4, itd + 1)))
        FNulG4 = FNul*CM(5, iminord, indort, CShort(Math.Min(4, itd + 1))) + _
                   FNul1*CM(4, iminord, indort, _
                   CShort(Math.Min(4, itd + 1)))

        FNY = FNul2*FNulG2+FNul3*FNulG1
        FNZ = FNul2*FNulG4+FNul3*FNulG3
        ' Bilinear mix: FNul2 and FNul3 weight altitude, FNul4 and FNul6 weight dew point.
        FZ = FNul4*FNY+FNul6*FNZ
	CMG = FZ
        Return INull * Z_ * CMG
    End Function

    ''' <summary>
    ''' Direct irradiance for 60 min
    ''' </summary>
    ''' <remarks></remarks>
	Function Dir_aus(G3a As Single, G3b As Single, G3c As Single, Z3a As Single, Z3b As Single, Z3c As Single, TD As Single, INull As Single) As Single
	Dim amc, ak5 As Single
        Dim FNul0 As Single
        Dim hc As Single = hi + globaldefinitions.TimeOffSet - IZRS - 12
        If G3b < 1.0 Or Z3b > Math.PI / 2 Then Return 0.0

        amc = (G3a / (INull * Math.Cos(Z3a)))
        Dim AMG1 As Single = (G3b / (INull * Math.Cos(Z3b)))
        Dim AMG As Single = (G3c / (INull * Math.Cos(Z3c)))
        ' Mean index of the two neighbouring steps.
        FNul0 = (AMG + amc) / 2

        ak5 = -5.3796 + 6.6316 * AMG1 + 0.006 * hc - _
        0.0077 * Math.Sin(hs) + 1.75 * ktdy(dofy) + _
        1.3066 * FNul0
        ' Logistic fraction, always strictly between 0 and 1.
        Dim FKT As Single = 1.0 / (1.0 + Math.Exp(ak5))

        ' Removes the FKT share from the hourly global value and divides by cos(Z3b) to get the
        ' beam normal value.
        Return (Gh(dofy, hi) - Gh(dofy, hi) * FKT) / Math.Cos(Z3b) 'Ber. värden, håller sig inom max - min
    End Function

    ''' <summary>
    ''' The table is flattened as m = i*42 + j*7 + k; for example, CM(4, 2, 3, 1) reads CMx(1, 185).
    ''' </summary>
    Function CM(ByVal i As Short, ByVal j As Short, ByVal k As Short, ByVal l As Short) As Single
	Dim m As Short
        Try
            m = CShort(i * 7 * 6 + j * 7 + k)
            Return CMx(l, m)
        Catch ex As Exception
            ' An index past the 252 loaded records falls back to record 251; any other failure
            ' returns 0.
            If m > 251 Then Return CMx(l, 251)
        End Try
        Return 0.0!
    End Function

    Sub CM_read()
        Dim Rec As Short
        Dim r_CMx(4) As Single
        Dim FN, i As Short
        FN = FreeFile()
        Try
            FileOpen(FN, CMTabName, OpenMode.Random, OpenAccess.Read, OpenShare.Shared)
            ' Each of the 252 random-access records holds five Singles, one per dew-point column
            ' of CMx. A missing file is opened empty, so it fails like a short one: a record read
            ' past the end is a read failure.
            For Rec = 1 To 252
                FileGet(FN, r_CMx, Rec)
                If EOF(FN) Then Throw New Exception("4")
                For i = 0 To 4
                    CMx(i, Rec - 1) = r_CMx(i)
                Next
            Next
            FileClose(FN)
        Catch ex As Exception
            ' On a read failure the file is closed and the caller gets error 4.
            FileClose(FN)
            Throw New Exception("4")
        End Try

    End Sub

End Module
