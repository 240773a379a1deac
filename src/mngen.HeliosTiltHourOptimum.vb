
' Derives tilted-plane hourly values from horizontal hourly global, diffuse and beam data, and
' uses them two ways. HeliosHourData24 fills GkHel for 24 fixed planes. StOpHourdata searches a
' grid of tilts, and optionally azimuths, for the plane with the largest annual value.
' HeliosTiltHour does the hourly work for the plane Sonne currently holds: it splits each hour
' into beam and diffuse, runs the selected tilt model and reduces the results into monthly and
' annual means. The routines share module-level state (FlNeigDeg, FlAziDeg, rdiso, rriso, the
' hourly arrays and the month arrays), so Sonne.SetPlane must come before each hourly pass.
Partial Module mngen

    ''' <summary>
    ''' Builds 24 planes from 8 azimuths (-180 to 135 in 45-degree steps) times 3 tilts (30, 60 and
    ''' 90 degrees). The plane index is j*3 + k/30 - 1, so azimuth -135 at tilt 60 is index 4. Each
    ''' plane's hourly tilted values end up in GkHel(plane, day, hour).
    ''' </summary>
    Public Sub HeliosHourData24()
        Static planeAzi As [Single]() = New [Single](23) {}
        Static planeTilt As [Single]() = New [Single](23) {}
        Dim j, k As Short
        Dim m0 As Short
        m0 = 0
        For j = 0 To 7
            For k = 30 To 90 Step 30
                planeAzi(m0) = -180 + j * 45
                planeTilt(m0) = k
                m0 = m0 + 1
            Next k
        Next j

        ' The planes are recomputed unless STyp is 1, SHF is off and both sampled GkHel cells hold
        ' values of -990 or more; a value below -990 in either cell forces a new pass.
        If ((STyp <> 1) Or SHF Or GkHel(1, 90, 12) < -990 Or GkHel(2, 270, 14) < -990) Then
            ' ReDim without Preserve clears GkHel to zeros, so it is done only when the planes are
            ' computed again.
            ReDim GkHel(23, 365, 23)
            For m0 = 0 To 23
                FlNeigDeg = planeTilt(m0)
                FlAziDeg = planeAzi(m0)
                ' SetPlane comes first so the following HeliosTiltHour pass works on this plane;
                ' with SHF, rdiso and its complement rriso are refreshed for it as well.
                Sonne.SetPlane(FlNeigDeg, FlAziDeg)
                If (SHF) Then

                    rdiso = horizont.RdZZ_numint()
                    rriso = 1.0F - rdiso
                End If
                HeliosTiltHour()

                For dofy = 0 To 365
                    For hi = 0 To 23
                        ' Negative hourly values are stored as 0, so GkHel holds no negative
                        ' markers.
                        If (Gkh(dofy, hi) >= 0) Then
                            GkHel(m0, dofy, hi) = Gkh(dofy, hi)
                        Else
                            GkHel(m0, dofy, hi) = 0
                        End If
                    Next hi
                Next dofy
            Next m0

        End If

    End Sub 'HeliosHourData24

    ''' <summary>
    ''' For every hour of the year, obtains beam Bb and diffuse dh on the horizontal, clips the beam
    ''' so it never exceeds Sonne.Beam_max, then runs the tilt model chosen by Tilt_model. Sums of
    ''' Gh, dh, Bb and of Gkh, Dkh and BMh after the tilt call give monthly means in slots 0 to 11
    ''' and annual means in slot 12.
    ''' </summary>
    Public Sub HeliosTiltHour()
        Dim imon As Short
        Dim dj As Object
        Dim Beam_max1, Bb As [Single]
        Dim mi() As Short
        Dim ghw(), anw() As Double
        ReDim mi(12)
        ' ghw and anw are three-hour windows of Gh and Zs: index 0 is the previous hour, 1 the
        ' current hour and 2 the next hour. They start at -999, so the first hour of the year has
        ' no previous hour. Index 0 carries across day and month boundaries because it is set at
        ' the end of every hour.
        ReDim ghw(2), anw(2)
        ghw(0) = -999
        ghw(1) = -999
        ghw(2) = -999
        anw(0) = -999
        anw(1) = -999
        anw(2) = -999
        Taup = -999
        ghmonth(12) = 0
        DhMonth(12) = 0
        BmMonth(12) = 0
        gkmonth(12) = 0
        DkMonth(12) = 0
        BmhMonth(12) = 0
        mi(12) = 0
        ghmonth(12) = 0
        DhMonth(12) = 0
        BmMonth(12) = 0
        gkmonth(12) = 0
        DkMonth(12) = 0
        BmhMonth(12) = 0
        mi(12) = 0
        Sonne.SetAlbedoN()
        For imon = 0 To 11
            ghmonth(imon) = 0
            DhMonth(imon) = 0
            BmMonth(imon) = 0
            gkmonth(imon) = 0
            DkMonth(imon) = 0
            mi(imon) = 0
            dpm = Sonne.DaysPerMonth(imon)
            For dofm = 0 To dpm - 1
                ' dofy adds the month offset from tnr to the day of the month; tnr(13, sy(13)) - 1
                ' is used below as the last day of the year.
                dofy = dofm + tnr(imon + 1, sy(imon + 1))
                Sonne.SetDay(dofy)
                For hi = 0 To 23
                    ' There are three paths. When diffuse is present and STyp is not 1, 11 or 12,
                    ' beam comes from Gh minus dh. STyp 1 takes the beam already stored in Bm.
                    ' Every other case estimates the beam with the function chosen by
                    ' diffuse_model.
                    If (dh(dofy, hi) > -900 And STyp <> 1 And STyp <> 11 And STyp <> 12) Then
                        Sonne.SetHour(hi, True)
                        ' Beam is (Gh - dh)/sinhs only when both Gh and sinhs are positive,
                        ' otherwise 0, so no division by a zero or negative sinhs happens here.
                        ' Example: Gh 500, dh 200 and sinhs 0.5 give Bb 600.
                        If (Gh(dofy, hi) > 0 And sinhs > 0) Then
                            Bb = (Gh(dofy, hi) - dh(dofy, hi)) / sinhs
                        Else
                            Bb = 0
                        End If

                        Beam_max1 = Sonne.Beam_max(sinhs)
                        ' After clipping, dh is recomputed as Gh - Bb*sinhs so that Gh = dh +
                        ' Bb*sinhs still holds. Example: with Beam_max 550 in the example above,
                        ' dh becomes 500 - 275 = 225.
                        If (Bb > Beam_max1) Then
                            Bb = Beam_max1
                            dh(dofy, hi) = Gh(dofy, hi) - Bb * sinhs
                        End If
                        Bm(dofy, hi) = Bb
                        Select Case Tilt_model
                            Case 0
                                TiltPerez(Gh(dofy, hi), dh(dofy, hi), Bb, SHF, rhody(dofy))
                            Case 1
                                tilthay(Gh(dofy, hi), dh(dofy, hi), Bb, SHF, rhody(dofy))
                            Case 2
                                tiltgueymard(Gh(dofy, hi), dh(dofy, hi), Bb, SHF, rhody(dofy))

                            Case 3
                                tiltskart(Gh(dofy, hi), dh(dofy, hi), Bb, SHF, rhody(dofy))
                        End Select
                    Else
                        If (STyp = 1) Then
                            Sonne.SetHour(hi, True)
                            Bb = Bm(dofy, hi)
                            Select Case Tilt_model
                                Case 0
                                    TiltPerez(Gh(dofy, hi), dh(dofy, hi), Bb, SHF, rhody(dofy))
                                Case 1
                                    tilthay(Gh(dofy, hi), dh(dofy, hi), Bb, SHF, rhody(dofy))

                                Case 2
                                    tiltgueymard(Gh(dofy, hi), dh(dofy, hi), Bb, SHF, rhody(dofy))

                                Case 3
                                    tiltskart(Gh(dofy, hi), dh(dofy, hi), Bb, SHF, rhody(dofy))
                            End Select
                        Else
                            ' For hours 0 to 22 the next hour is on the same day. Hour 23 looks at
                            ' hour 0 of the next day, and SetDay(dofy) restores the current day
                            ' afterwards so later calls see the right day.
                            Select Case hi
                                Case 0 To 22
                                    Sonne.SetHour(hi + 1, True)
                                    ghw(2) = Gh(dofy, hi + 1)
                                    anw(2) = Zs
                                Case 23
                                    Sonne.SetDay(dofy + 1)
                                    Sonne.SetHour(0, True)
                                    ' The last day of the year reuses its own hour 0 as the next
                                    ' hour.
                                    If dofy < tnr(13, sy(13)) - 1 Then
                                        ghw(2) = Gh(dofy + 1, 0)
                                    Else
                                        ghw(2) = Gh(dofy, 0)
                                    End If
                                    anw(2) = Zs
                                    Sonne.SetDay(dofy)
                            End Select
                            ' SetHour(hi) is repeated so that anw(1) takes Zs for the current hour
                            ' after the look-ahead moved the hour on.
                            Sonne.SetHour(hi, True)
                            ghw(1) = Gh(dofy, hi)
                            anw(1) = Zs
                            ' A td value below -900 is passed on as the -999 marker.
                            If (td(dofy, hi) < -900) Then
                                Taup = -999
                            Else
                                Taup = td(dofy, hi)
                            End If
                            ' Cases 0 to 2 use the full three-hour window, and dirskart takes no
                            ' Taup; case 3 uses only the current hour plus Gcs.
                            Select Case diffuse_model
                                Case 0
                                    Bb = DirInt2(CSng(ghw(0)), CSng(ghw(1)), CSng(ghw(2)), CSng(anw(0)), CSng(anw(1)), CSng(anw(2)), Taup, Sonne.I0(dofy))

                                Case 1
                                    Bb = Dir_aus(CSng(ghw(0)), CSng(ghw(1)), CSng(ghw(2)), CSng(anw(0)), CSng(anw(1)), CSng(anw(2)), Taup, Sonne.I0(dofy))

                                Case 2
                                    Bb = dirskart(CSng(ghw(0)), CSng(ghw(1)), CSng(ghw(2)), CSng(anw(0)), CSng(anw(1)), CSng(anw(2)), Sonne.I0(dofy))
                                Case 3
                                    Bb = Dir_eng(CSng(ghw(1)), CSng(anw(1)), Sonne.I0(dofy), Gcs(dofy, hi))
                            End Select
                            Beam_max1 = Sonne.Beam_max(sinhs)
                            If (Bb > Beam_max1) Then Bb = Beam_max1
                            ' On this path dh is always rewritten from the model beam, even when
                            ' no clipping happened, and Bm is left unchanged.
                            dh(dofy, hi) = ghw(1) - Bb * sinhs

                            Select Case Tilt_model
                                Case 0
                                    TiltPerez(Gh(dofy, hi), dh(dofy, hi), Bb, SHF, rhody(dofy))
                                Case 1
                                    tilthay(Gh(dofy, hi), dh(dofy, hi), Bb, SHF, rhody(dofy))

                                Case 2
                                    tiltgueymard(Gh(dofy, hi), dh(dofy, hi), Bb, SHF, rhody(dofy))

                                Case 3
                                    tiltskart(Gh(dofy, hi), dh(dofy, hi), Bb, SHF, rhody(dofy))
                            End Select
                        End If
                    End If
                    ' Hours with Gh at -5 or below are left out of both the sums and the counts in
                    ' mi.
                    If (Gh(dofy, hi) > -5) Then
                        ghmonth(imon) = ghmonth(imon) + Gh(dofy, hi)
                        DhMonth(imon) = DhMonth(imon) + dh(dofy, hi)
                        BmMonth(imon) = BmMonth(imon) + Bb
                        gkmonth(imon) = gkmonth(imon) + Gkh(dofy, hi)
                        DkMonth(imon) = DkMonth(imon) + Dkh(dofy, hi)
                        BmhMonth(imon) = BmhMonth(imon) + BMh(dofy, hi)
                        mi(imon) = mi(imon) + 1
                        mi(12) = mi(12) + 1

                    End If
                    ' Hour hi is set again before ghw(0) and anw(0) store this hour as the
                    ' previous hour for the next iteration.
                    Sonne.SetHour(hi, True)
                    ghw(0) = Gh(dofy, hi)
                    anw(0) = Zs
                Next hi
            Next dofm
            ' With STyp 7 and dhimp, the month's diffuse is rescaled to match dhi whenever the
            ' rounded gap between dhi(imon) and the mean dh is at least 1. Example: dhi 60 and
            ' mean 50 give dj 1.2. Every dh of the month is multiplied by 1.2, then the beam is
            ' recomputed and clipped and the tilt model is rerun. mi and ghmonth keep their
            ' first-pass values.
            If (STyp = 7 And dhimp) Then
                If (Math.Abs(Math.Round(dhi(imon) - DhMonth(imon) / mi(imon), 0)) > 0.5F) Then
                    dj = dhi(imon) / (DhMonth(imon) / mi(imon))
                    DhMonth(imon) = 0
                    BmMonth(imon) = 0
                    bkmonth(imon) = 0
                    gkmonth(imon) = 0
                    BmhMonth(imon) = 0
                    DkMonth(imon) = 0
                    dpm = Sonne.DaysPerMonth(imon)
                    For dofm = 0 To dpm - 1
                        dofy = dofm + tnr(imon + 1, sy(imon + 1))
                        Sonne.SetDay(dofy)
                        For hi = 0 To 23
                            Sonne.SetHour(hi, True)
                            dh(dofy, hi) = dh(dofy, hi) * dj
                            Bm(dofy, hi) = (Gh(dofy, hi) - dh(dofy, hi)) / sinhs
                            Beam_max1 = Sonne.Beam_max(sinhs)
                            If (Bm(dofy, hi) > Beam_max1) Then
                                Bm(dofy, hi) = Beam_max1
                                dh(dofy, hi) = Gh(dofy, hi) - Bm(dofy, hi) * sinhs
                            End If
                            Bb = Bm(dofy, hi)
                            If (Gh(dofy, hi) > -5) Then
                                DhMonth(imon) = DhMonth(imon) + dh(dofy, hi)
                                BmMonth(imon) = BmMonth(imon) + Bm(dofy, hi)
                            End If
                            Select Case Tilt_model
                                Case 0
                                    TiltPerez(Gh(dofy, hi), dh(dofy, hi), Bb, SHF, rhody(dofy))
                                Case 1
                                    tilthay(Gh(dofy, hi), dh(dofy, hi), Bb, SHF, rhody(dofy))
                                Case 2
                                    tiltgueymard(Gh(dofy, hi), dh(dofy, hi), Bb, SHF, rhody(dofy))
                                Case 3
                                    tiltskart(Gh(dofy, hi), dh(dofy, hi), Bb, SHF, rhody(dofy))
                            End Select
                            If (Gh(dofy, hi) > -5) Then
                                gkmonth(imon) = gkmonth(imon) + Gkh(dofy, hi)
                                DkMonth(imon) = DkMonth(imon) + Dkh(dofy, hi)
                                BmhMonth(imon) = BmhMonth(imon) + BMh(dofy, hi)
                            End If
                        Next hi
                    Next dofm
                End If
            End If
            ' Yearly sums take the raw monthly totals before the monthly division below. So the
            ' annual mean weights every counted hour equally, including hours in months later set
            ' to -999.
            ghmonth(12) = ghmonth(12) + ghmonth(imon)
            DhMonth(12) = DhMonth(12) + DhMonth(imon)
            BmMonth(12) = BmMonth(12) + BmMonth(imon)
            gkmonth(12) = gkmonth(12) + gkmonth(imon)
            DkMonth(12) = DkMonth(12) + DkMonth(imon)
            BmhMonth(12) = BmhMonth(12) + BmhMonth(imon)
            ' A monthly mean is kept only when a month averages more than 18 counted hours per
            ' day, for example more than 558 hours in a 31-day month; otherwise all six values
            ' become -999.
            If (mi(imon) > Sonne.DaysPerMonth(imon) * 18) Then
                ghmonth(imon) = ghmonth(imon) / mi(imon)
                DhMonth(imon) = DhMonth(imon) / mi(imon)
                BmMonth(imon) = BmMonth(imon) / mi(imon)
                gkmonth(imon) = gkmonth(imon) / mi(imon)
                DkMonth(imon) = DkMonth(imon) / mi(imon)
                BmhMonth(imon) = BmhMonth(imon) / mi(imon)
            Else
                ghmonth(imon) = -999
                DhMonth(imon) = -999
                BmMonth(imon) = -999
                gkmonth(imon) = -999
                DkMonth(imon) = -999
                BmhMonth(imon) = -999
            End If
        Next
        ' Annual means need more than 7884 counted hours in mi(12); otherwise all six annual
        ' values become -999.
        If (mi(12) > 7884) Then
            ghmonth(12) = ghmonth(12) / mi(12)
            DhMonth(12) = DhMonth(12) / mi(12)
            BmMonth(12) = BmMonth(12) / mi(12)
            gkmonth(12) = gkmonth(12) / mi(12)
            DkMonth(12) = DkMonth(12) / mi(12)
            BmhMonth(12) = BmhMonth(12) / mi(12)
        Else
            ghmonth(12) = -999
            DhMonth(12) = -999
            BmMonth(12) = -999
            gkmonth(12) = -999
            DkMonth(12) = -999
            BmhMonth(12) = -999
        End If

    End Sub
    ''' <summary>
    ''' Runs the hourly pass for the plane in FlNeigDeg and FlAziDeg and stores its 13 monthly and
    ''' annual values in row incl_nr of gkm. A tilt of 0 or less goes through DiffuseBeam2, and any
    ''' other tilt goes through TiltHourData.
    ''' </summary>
    Public Sub get_stopt(incl_nr As Short)
        Sonne.SetPlane(FlNeigDeg, FlAziDeg)
        If (SHF) Then
            rdiso = horizont.RdZZ_numint()
            rriso = 1.0F - rdiso
        End If
        If (FlNeigDeg <= 0) Then
            DiffuseBeam2()
        Else
            TiltHourData()
        End If
        Dim imon As Short
        ' A horizontal plane takes ghhmonth when SHF is set and ghmonth otherwise; a negative tilt
        ' falls to the gkmonth branch even though it ran DiffuseBeam2.
        If (FlNeigDeg = 0) Then
            If (SHF) Then
                For imon = 0 To 12
                    gkm(incl_nr, imon) = ghhmonth(imon)
                Next

            Else

                For imon = 0 To 12

                    gkm(incl_nr, imon) = ghmonth(imon)
                Next
            End If

        Else

            For imon = 0 To 12
                gkm(incl_nr, imon) = gkmonth(imon) 'Strahlung al in Inc_nr -te Anlage
            Next
        End If

    End Sub
    ''' <summary>
    ''' Chooses the plane with the largest annual value in gkm column 12. Tilts step by 5 degrees up
    ''' to |latitude| + 30, capped at 90, with base azimuth 0 for latitude 0 or above and 180 below.
    ''' With SHFGT5, seven azimuths from base - 45 to base + 45 in 15-degree steps are also tried.
    ''' Row 0 holds the horizontal values.
    ''' </summary>
    Public Sub StOpHourdata()
        Dim m1 As Short
        Dim i, mm As Short
        Dim dneig, daziAll As Single
        Dim GkmSort() As [Single]
        Dim GkmOrd() As Short
        dneig = Math.Abs(CInt(latitude)) + 30
        If (dneig > 90) Then dneig = 90
        ' Example: latitude 47.3 gives CInt 47, dneig 77 and m1 = CInt(15.4) = 15. So tilts 5 to
        ' 75 are tried with SHFGT5, and 5 to 70 without it.
        m1 = CInt(dneig / 5)
        If (latitude < 0) Then
            daziAll = 180
        Else
            daziAll = 0
        End If
        FlAziDeg = daziAll
        ' Rows the search skips stay 0, so they can win the sort only if no annual value is above
        ' 0.
        For i = 0 To 126
            For mm = 0 To 12
                gkm(i, mm) = 0
            Next mm
        Next i
        If (SHF) Then
            For mm = 0 To 12
                gkm(0, mm) = ghhmonth(mm)
            Next
        Else
            For mm = 0 To 12
                gkm(0, mm) = ghi(mm)
            Next mm
        End If

        If (SHFGT5) Then
            For i = 1 To m1
                For mm = 0 To 6
                    FlNeigDeg = i * 5
                    If (FlNeigDeg > 90) Then FlNeigDeg = 90
                    FlAziDeg = daziAll + mm * 15 - 45

                    ' Row index packs tilt step i (tilt = i*5) and azimuth step mm as i + mm*18;
                    ' the decode below uses (index - 1) Mod 18 and \ 18, so both must change together. With m1
                    ' = 18 and mm = 6 the index reaches 126.
                    get_stopt(i + mm * 18)
                Next mm
            Next i
        Else
            ' Without SHFGT5 only row i is used, at azimuth daziAll.
            For i = 1 To m1 - 1
                FlNeigDeg = i * 5
                get_stopt(i)
            Next i
        End If
        ReDim GkmSort(126)
        ReDim GkmOrd(126)
        'Iteration max Stopt**********************************
        For i = 0 To 126
            GkmSort(i) = gkm(i, 12)
            GkmOrd(i) = i
        Next i
        ' Array.Sort orders the annual values ascending and moves GkmOrd with them, so GkmOrd(126)
        ' is the row of the largest value.
        Array.Sort(GkmSort, GkmOrd)

        ' Example: row 39 (i 3, mm 2) decodes to tilt ((38 Mod 18) + 1)*5 = 15 and azimuth daziAll
        ' + 2*15 - 45 = daziAll - 15. Row 0 decodes to tilt 0, because -1 Mod 18 is -1 in Visual
        ' Basic.
        FlNeigDeg = (((GkmOrd(126) - 1) Mod 18) + 1) * 5
        If (SHFGT5) Then
            FlAziDeg = daziAll + ((GkmOrd(126) - 1) \ 18) * 15 - 45
        Else
            FlAziDeg = daziAll
        End If
        ' The winning plane is computed once more so that the module-level hourly and monthly
        ' arrays describe it rather than the last plane tried.
        get_stopt(GkmOrd(126))
        ' At tilt 0 the row also goes to ghhmonth; in every case gkmonth takes the row in the loop
        ' below.
        If (FlNeigDeg > 0) Then
            For mm = 0 To 12
                gkmonth(mm) = gkm(GkmOrd(126), mm)
            Next mm
        Else
            If (SHF) Then
                For mm = 0 To 12
                    ghhmonth(mm) = gkm(GkmOrd(126), mm)
                Next
            Else
                For mm = 0 To 12
                    ghhmonth(mm) = gkm(GkmOrd(126), mm)
                Next mm
            End If
        End If

        For mm = 0 To 12
            gkmonth(mm) = gkm(GkmOrd(126), mm)

        Next mm
        ' rdiso and rriso are refreshed for the plane left in Sonne by the final get_stopt call.
        If (SHF) Then
            rdiso = horizont.RdZZ_numint()
            rriso = 1.0F - rdiso
        End If
        Return
    End Sub
End Module
