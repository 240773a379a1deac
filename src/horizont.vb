' Loads a horizon profile of azimuth and elevation pairs in degrees, adds points along it and
' converts it to radians. From that profile it derives a sky-view fraction (rdiso, rriso) and, for
' each day of the year, the times the sun crosses the horizon. HoriChoose is the entry point: it
' fills the shared AzHor/HHor arrays and HorPt, then calls RdZZ_numint (Romberg integration driven
' by Trapezoid, Interpolate and ZZ) and tasasu_num. tasasu_num stores the crossing times in SAU
' and their count in AnzSAu. CrossHori, SunAbove, SunShine and SunShine_min read those tables, so
' a profile must be loaded first. Profiles come from a file, from terrain via calc_horizonline, or
' from an XML service via get_xml_online_file.
Imports MN8.Shared.Logging
Imports MN8.Shared.Geo
Imports MN8.Shared.Helper
Imports System.Math
Imports System.Xml

Public Module horizont
    ''' <summary>
    ''' Romberg state shared by RdZZ_numint, Trapezoid and Interpolate: Sum accumulates integrand
    ''' samples, Spacing is the current step width, Neu and Old hold the current and previous
    ''' extrapolation rows, Nspaces is the number of midpoints Trapezoid adds next, and Rep is the
    ''' refinement round.
    ''' </summary>
    Private Sum As Double
    Private Spacing As Double
    Private Neu() As Double, Old() As Double
    Private Nspaces, Rep As Int16
    ''' <summary>
    ''' Window boundaries for one hour, filled by CrossHori and read by SunShine, so both must run
    ''' back to back for the same window.
    ''' </summary>
    Dim CrossHr(21) As Single
    ''' <summary>
    ''' Text of the last coverage element read by get_xml_online_file; only the exact value "yes"
    ''' lets it write a horizon file.
    ''' </summary>
    Private coverage_yn As String

    ''' <summary>
    ''' Linear scan returning the 1-based position of the first point whose azimuth exceeds azimut,
    ''' capped at HorPt. With AzHor = -π, -π/2, 0, π/2, π and azimut 0.3, the loop passes three
    ''' points and stops at π/2, so 4 is returned and Interpolate_Hor uses points 2 and 3. An azimut
    ''' below the first point yields 1.
    ''' </summary>
    Public Function Find_HorAzi(ByVal azimut As Single) As Int32

        '---------------------------------------------------------------------------
        ' Sucht in LR.AzHor() den Controlpoint
        '---------------------------------------------------------------------------
        Dim i As Int16

        While (azimut >= AzHor(i) And i < HorPt - 1)
            i = i + 1
        End While
        Return i + 1
    End Function

    ''' <summary>
    ''' Uses sin δ = sin h·sinφ − cos h·cosφ·cos A with the latitude terms sinphi and cosphi, all in
    ''' radians; the clamp keeps rounding from pushing the Asin argument past ±1.
    ''' </summary>
    Public Function FnDK(ByVal Azi As Single, ByVal ELE As Single) As Double
        '---------------------------------------------------------------------------
        ' Berechnet die Deklination eines Punkts bei ELE,Azi
        '---------------------------------------------------------------------------
        Dim p As Double = Sin(ELE) * sinphi - Cos(ELE) * cosphi * Cos(Azi)
        If p > 1 Then p = 1
        If p < -1 Then p = -1
        Return System.Math.Asin(p)  'Deklination in [rad]
    End Function

    ''' <summary>
    ''' Solves cos H = sin h/(cosφ·cosδ) − tanφ·tanδ, signs the acos result by Azi, scales it by
    ''' 3.819718 and adds 12. Example: y = 0 gives acos 1.5708, times 3.819718 is 6.0, so Azi &gt; 0
    ''' returns 18 and Azi &lt; 0 returns 6. When cosφ·cosδ is zero the sin h term is dropped to
    ''' avoid dividing by zero.
    ''' </summary>
    Public Function FnST(ByVal Azi As Single, ByVal ELE As Single, ByVal dk As Single) As Double
        '---------------------------------------------------------------------------
        ' Berechnet die Stunde, bei <dk> (rad) wird Azi von ELE ueberschritten
        '---------------------------------------------------------------------------
        Dim x As Single = cosphi * Cos(dk)
        If x = 0 Then
            Dim y As Double = -tanphi * System.Math.Tan(dk)
            If y > 1 Then y = 1
            If y < -1 Then y = -1
            Return (System.Math.Sign(Azi) * Acos(y) * 3.819718 + 12)
        Else
            Dim y As Double = Sin(ELE) / x - tanphi * System.Math.Tan(dk)
            If y > 1 Then y = 1
            If y < -1 Then y = -1
            Return (System.Math.Sign(Azi) * Acos(y) * 3.819718 + 12)
        End If
    End Function

    ''' <summary>
    ''' Horizon elevation in radians at a radian azimuth: the position comes from Find_HorAzi, then
    ''' linear interpolation.
    ''' </summary>
    Public Function Hor_To_Azi(ByVal azimut As Single) As Single
        '-------------------------------------------------------------------------------
        ' returns the correct horizon angle
        '-------------------------------------------------------------------------------
        Dim HorNr As Int16
        HorNr = Find_HorAzi(azimut)
        Hor_To_Azi = Interpolate_Hor(HorNr, azimut)
    End Function

    ''' <summary>
    ''' Reads the file with Input as alternating azimuth and elevation values in degrees. The first
    ''' value out of range jumps to Sort_No_Oki and discards the whole profile.
    ''' </summary>
    Public Sub HoriChoose(ByRef horiname As String)

        Dim Fih As Int16
        Dim AZ As Single 'DGTORD * AZ [rad]
        Dim HH As Single

        ReDim AzHor(360)
        ReDim HHor(360)
        Dim Ih As Int16
        Dim HorLast As Int16  'initial AzHor() dimension :0 to HorLast
        Dim Espaceaze As Int16
        Dim AzOld, Azinter As Single
        'number of points for 10 degrees of horizon
        Dim nbre_points_horis As Int16
        ' For each original segment, up to 35 inserted azimuths and their interpolated elevations;
        ' nbre_points_added records how many each segment received.
        Dim Azi_imed(360, 35), Hori_imed(360, 35) As Object
        'number of points inserted before each point
        Dim nbre_points_added(360) As Integer
        Dim AzOli(360), HoOli(360) As Single

        Dim Secteur, Fef As Int16
        Dim clocou(8) As Int16

        ' Flags are reset first so they reflect only this file.
        HorPt = 0
        SHFGT5 = False
        SHF = False
        Try
            Fih = FreeFile()
            FileOpen(Fih, horiname, OpenMode.Input, OpenAccess.Read)
            While Not EOF(Fih)
                Input(Fih, AZ)
                Input(Fih, HH)
                If AZ < -180 Or AZ > 180 Or HH < 0 Or HH > 90 Then GoTo Sort_No_Oki
                ' A point above 5° sets both SHFGT5 and SHF; a point from 3° up to 5° sets only
                ' SHF.
                If HH > 5 Then
                    SHFGT5 = True
                    SHF = True
                End If
                If HH >= 3 Then SHF = True
                AzHor(HorPt) = AZ
                HHor(HorPt) = HH
                HorPt += 1
            End While

            'calculate the average "high" by 8 directions to get Rriso
            shfgt15 = False

            For p As Int16 = 0 To 7
                hh7(p) = 0
                clocou(p) = 0
            Next
            hh7(8) = 0

            ' Sector means are computed only when some point exceeds 5°; otherwise hh7 stays all
            ' zero.
            If SHFGT5 = True Then
                For Ih = 1 To HorPt - 1

                    ' The circle is split into 45° sectors shifted by 12.5°: -180 gives 12.5/45,
                    ' so sector 0; 0 gives 192.5/45, so 4; 170 gives 362.5/45, so 8, clamped to 7.
                    ' The loop starts at 1, so the first point is not counted.
                    Secteur = Int((AzHor(Ih) + 180 + 12.5) / 45)
                    If Secteur > 7 Then Secteur = 7

                    hh7(Secteur) += HHor(Ih)
                    clocou(Secteur) += 1
                Next
                hh7(8) = 0
                For p As Int16 = 0 To 7

                    ' An empty sector counts as 2°. hh7(8) becomes the mean of the eight sector
                    ' values, and shfgt15 is set when any sector mean exceeds 10°.
                    If clocou(p) > 0 Then hh7(p) /= clocou(p) Else hh7(p) = 2
                    hh7(8) += hh7(p)
                    If hh7(p) > 10 Then shfgt15 = True

                Next
                hh7(8) /= 8.0
            End If


            'Eliminate vertical jumps
            For Ih = 1 To HorPt - 1
                nbre_points_horis = 0
                ' A segment gets new points only if at least one end lies within ±140°. New points
                ' go on each multiple of 10° between the ends, but are skipped within 1° of an end
                ' or at |az| ≥ 150.
                If Abs(AzHor(Ih)) <= 140 Or Abs(AzHor(Ih - 1)) <= 140 Then
                    'azimuth differnce in total with this step
                    Azinter = AzHor(Ih) - AzHor(Ih - 1)
                    'how many 10 degree steps in this step
                    Espaceaze = Int(AzHor(Ih) / 10) - Int(AzHor(Ih - 1) / 10)
                    ' Capped to fit the second dimension of Azi_imed and Hori_imed.
                    If Espaceaze > 35 Then
                        Espaceaze = 35
                    End If
                    If Espaceaze > 0 Then
                        For Fef = 0 To Espaceaze - 1
                            ' Int floors, so for ends at -23° and 5°, Espaceaze is 0 − (−3) = 3
                            ' and the candidates are -20°, -10° and 0°. Each elevation is linear
                            ' between the ends; at -20° it is HHor(Ih) plus 25/28 of the
                            ' difference towards HHor(Ih-1).
                            AzOld = 10 * (Int(AzHor(Ih - 1) / 10) + Fef + 1)
                            If Abs(AzOld - AzHor(Ih)) >= 1 And Abs(AzOld - AzHor(Ih - 1)) >= 1 And Abs(AzOld) < 150 Then
                                Azi_imed(Ih, nbre_points_horis) = AzOld
                                Hori_imed(Ih, nbre_points_horis) = HHor(Ih) + (AzHor(Ih) - Azi_imed(Ih, nbre_points_horis)) * ((HHor(Ih - 1) - HHor(Ih)) / Azinter)
                                nbre_points_horis = nbre_points_horis + 1
                            End If
                        Next
                    End If
                End If
                ' Index 0 is never a segment end, so nbre_points_added(0) stays 0.
                nbre_points_added(Ih) = nbre_points_horis
            Next
            ' Rebuilds the profile in AzOli/HoOli, placing each original point after the points
            ' inserted on the segment leading to it. This keeps the input order, which Find_HorAzi
            ' needs ascending.
            HorLast = HorPt
            HorPt = 0
            For Ih = 0 To HorLast - 1
                If nbre_points_added(Ih) > 0 Then
                    For Fef = 0 To nbre_points_added(Ih) - 1
                        AzOli(HorPt) = Azi_imed(Ih, Fef)
                        HoOli(HorPt) = Hori_imed(Ih, Fef)
                        HorPt = HorPt + 1
                    Next
                End If
                AzOli(HorPt) = AzHor(Ih)
                HoOli(HorPt) = HHor(Ih)
                HorPt = HorPt + 1
            Next
            ' Converted to radians (DGTORD = Pi/180). All later lookups expect radians.
            For Ih = 0 To HorPt - 1
                AzHor(Ih) = DGTORD * AzOli(Ih)
                HHor(Ih) = DGTORD * HoOli(Ih)
            Next
            FileClose(Fih)

        Catch ex As Exception
            Dim Msg As String = ex.Message
            FileClose(Fih)
            Throw New Exception(Msg)
        End Try

        'HorPt est 'le nombre de points' dans le fichier *.hor
        'AzHor(i),HHor(i) represente le ieme points de vision du site en coordonnees radiale i <=HorPt-1
        If HorPt > 0 Then
            ReDim Preserve AzHor(HorPt - 1)
            ReDim Preserve HHor(HorPt - 1)
            '-------------------------------------------------------------------------------
            ' calcul de rdiso,rriso
            '-------------------------------------------------------------------------------
            rdiso = RdZZ_numint()
            rriso = 1 - rdiso

            ' ZZ reads flazi, sinflneig and cosflneig. For a tilted plane they are set to a
            ' horizontal plane (0, 0, 1) for the rdiso0 run and restored right after, before
            ' tasasu_num runs.
            If flazi = 0 And sinflneig = 0 Then
                rdiso0 = rdiso
                RrIso0 = rriso
            Else
                ' rdiso0
                Dim saz0 As Single = flazi
                Dim ssinflneig0 As Single = sinflneig
                Dim ccosflneig0 As Single = cosflneig
                flazi = 0 : sinflneig = 0 : cosflneig = 1

                rdiso0 = RdZZ_numint()
                RrIso0 = 1 - rdiso0
                flazi = saz0 : sinflneig = ssinflneig0 : cosflneig = ccosflneig0
            End If

            ' Crossing times depend on the new profile, so they are rebuilt here.
            tasasu_num()
        Else
            SHFGT5 = False
            shfgt15 = False
            HorPt = 0
            ' With a valid but empty file the arrays are released and tasasu_num is not called, so
            ' SAU and AnzSAu keep their previous content.
            AzHor = Nothing
            HHor = Nothing
        End If
        Exit Sub
' Reached from the read loop on the first out-of-range value; rdiso, rriso and the sun tables are
' not recomputed.
Sort_No_Oki:
        FileClose(Fih)
        ' No points, cleared arrays of the full size: tasasu_num and the lookups need them.
        HorPt = 0
        SHF = False
        SHFGT5 = False
        shfgt15 = False
        ReDim AzHor(360)
        ReDim HHor(360)
    End Sub

    ''' <summary>
    ''' Richardson step of Romberg integration: with Quad0 = 4^n, Neu(n) = (4^n·Neu(n−1) −
    ''' Old(n−1))/(4^n − 1). It combines the fresh trapezoid value in Neu(0) with the previous row
    ''' in Old, so it must run after Trapezoid in the same round.
    ''' </summary>
    Private Sub Interpolate()
        Dim Nn As Int16
        Dim Quad0 As Single
        Try
            Quad0 = 1
            For Nn = 1 To Rep
                Quad0 = 4 * Quad0
                Neu(Nn) = (Quad0 * Neu(Nn - 1) - Old(Nn - 1)) / (Quad0 - 1)
            Next
        Catch ex As Exception
            Dim Msg As String = ex.Message
            Throw New Exception(Msg & " " & "(Interpolate)")
        End Try
    End Sub

    ''' <summary>
    ''' Interpolates linearly between points HorNr−2 and HorNr−1; past the last point the same line
    ''' is extended. HorNr 1 means the azimuth lies before the first point and gives elevation 0.
    ''' </summary>
    Public Function Interpolate_Hor(ByVal HorNr As Int16, ByVal AziRad As Single) As Single
        If HorNr > 1 Then
            Return (HHor(HorNr - 2) + (HHor(HorNr - 1) - HHor(HorNr - 2)) / (AzHor(HorNr - 1) - AzHor(HorNr - 2)) * (AziRad - AzHor(HorNr - 2)))
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Romberg integration of ZZ over azimuth from −π to π, divided by 2π to give the mean over
    ''' directions. The start value uses ZZ(π) for both end samples, treating −π and π as one
    ''' direction. It stops when two successive extrapolations differ by at most 0.0000063 after
    ''' more than five rounds, or at round 99.
    ''' </summary>
    Public Function RdZZ_numint() As Single
        ReDim Old(98), Neu(98)
        Rep = 0
        'number of subintervals to begin with
        Nspaces = 1


        'magnitude of delta for trapezoidal rule
        Spacing = TWOPI

        'Sum in trapezoidal rule
        Sum = ZZ(Pi)

        'first approximation to integral
        Old(0) = Spacing * Sum

        Do
            Rep = Rep + 1
            Trapezoid()
            Interpolate()
            For i As Int16 = 0 To Rep
                Old(i) = Neu(i)
            Next
            If (System.Math.Abs(Neu(Rep - 1) - Neu(Rep)) <= 0.0000063 And Rep > 5) Or (Rep >= 99) Then Exit Do
        Loop
        RdZZ_numint = Neu(Rep) / TWOPI
        ' Work arrays are released; the next call reallocates them.
        Neu = Nothing : Old = Nothing
    End Function

    ''' <summary>
    ''' For each day, after SetDay and SetHour it reads hs and Azs at the middle of each minute. It
    ''' records in SAU(anz, dofy) every minute at which the above-horizon state changes, and
    ''' AnzSAu(dofy) holds the count.
    ''' </summary>
    Public Function tasasu_num()
        Dim clause As Long
        Dim time As Single
        Dim SunIsUp, SunWasUp As Boolean
        Dim anz As Short

        Dim horokey As Boolean = False
        ReDim SAU(MaxSunshineCount, 365)
        ' Without a profile, a four-point zero horizon is installed for this run and wiped again
        ' at the end, leaving HorPt at 0.
        If HorPt = 0 Then
            horokey = False
            AzHor(0) = -135.0 : HHor(0) = 0.0
            AzHor(1) = -45.0 : HHor(1) = 0.0
            AzHor(2) = 45.0 : HHor(2) = 0.0
            AzHor(3) = 135.0 : HHor(3) = 0.0
            HorPt = 4
        Else
            horokey = True
        End If
        For mm As Short = 0 To 11
            'number of days per month
            dpm = DaysPerMonth(mm)
            For dofm = 0 To dpm - 1
                ' Day index from the tables tnr and sy for the month; SAU is dimensioned for
                ' indices 0 to 365.
                dofy = dofm + tnr(mm + 1, sy(mm + 1))
                SetDay(dofy)
                anz = 0
                ' clause counts the day's samples so the first minute never records a crossing.
                ' SunWasUp carries over from the previous day but is compared only from the second
                ' sample on.
                clause = 0
                For hi = 0 To 23
                    For mins As Short = 0 To 59
                        time = hi + (mins + 0.5) / 60.0
                        SetHour(time, False)
                        ' The sun counts as up only when it is above 0 and above the interpolated
                        ' horizon at its azimuth.
                        If hs > 0 Then
                            If SunAboveX(Azs, hs) Then
                                SunIsUp = True
                            Else
                                SunIsUp = False
                            End If
                        Else
                            SunIsUp = False
                        End If
                        If clause > 0 Then
                            If Not SunIsUp = SunWasUp Then
                                SAU(anz, dofy) = time
                                ' Once MaxSunshineCount is reached anz stops growing, so later
                                ' crossings overwrite the last slot.
                                If anz < MaxSunshineCount Then anz += 1
                            End If
                        End If
                        clause += 1
                        SunWasUp = SunIsUp
                    Next
                Next
                'sunset missing
                AnzSAu(dofy) = anz
            Next
        Next
        'Return both sa and an for the next step, the sunset missing
        Dim a(1) As Object
        ' The tables are returned as a two-element object array and are also kept in the shared
        ' SAU and AnzSAu that the other functions read.
        a(0) = SAU : a(1) = AnzSAu
        If horokey = False Then
            HorPt = 0
            AzHor(0) = 0.0 : HHor(0) = 0.0
            AzHor(1) = 0.0 : HHor(1) = 0.0
            AzHor(2) = 0.0 : HHor(2) = 0.0
            AzHor(3) = 0.0 : HHor(3) = 0.0
        End If
        Return a
    End Function

    ''' <summary>
    ''' Adds the Nspaces midpoints of the current step to Sum, then halves Spacing and doubles
    ''' Nspaces. In the first round the midpoint is 0.5·2π − π = 0, so Neu(0) = π·(ZZ(π) + ZZ(0)).
    ''' </summary>
    Private Sub Trapezoid()
        Dim Nn As Int16

        Try
            For Nn = 1 To Nspaces
                Sum = Sum + ZZ((Nn - 0.5) * Spacing - Pi)
            Next
            'set spacing to half as much
            Spacing = 0.5 * Spacing
            Neu(0) = Spacing * Sum
            Nspaces = 2 * Nspaces
        Catch ex As Exception
            Dim Msg As String = ex.Message
            Throw New Exception(Msg & " " & "(Trapezoid)")
        End Try
    End Sub

    ''' <summary>
    ''' Integrand at azimuth A: e is the higher of the horizon and the AtanS value from the tilt
    ''' terms. The result is cosflneig·cos²e − sinflneig·(e + ½·sin 2e)·cos(A − flazi). For a
    ''' horizontal plane it reduces to cos²e, so a higher horizon lowers it.
    ''' </summary>
    Private Function ZZ(ByVal A As Single) As Double
        Try
            Dim GAZ As Single, ELEMIN As Double
            GAZ = Cos(A - flazi)
            ' Near-zero cosines become exactly 0, so directions perpendicular to flazi drop the
            ' tilt term.
            If Abs(GAZ) < 0.0001 Then GAZ = 0
            ELEMIN = System.Math.Max(Hor_To_Azi(A), AtanS(cosflneig, -sinflneig * GAZ))
            ZZ = (cosflneig * Cos(ELEMIN) ^ 2 - sinflneig * (ELEMIN + 0.5 * Sin(2 * ELEMIN)) * GAZ)
        Catch ex As Exception
            Dim Msg As String = ex.Message
            Throw New Exception(Msg & " " & "(ZZ)")
        End Try
    End Function

    ''' <summary>
    ''' Strictly above: an elevation equal to the interpolated horizon counts as hidden. Both
    ''' arguments are Object and are converted at run time.
    ''' </summary>
    Public Function SunAboveX(ByVal azimutx As Object, ByVal elevx As Object) As Boolean
        Dim KritElevx As Single 'horizont in de azimut

        KritElevx = Hor_To_Azi(azimutx)
        If elevx > KritElevx Then
            SunAboveX = True
        Else
            SunAboveX = False
        End If
    End Function

    ''' <summary>
    ''' Computes a terrain horizon at latitude/longitude and the point's altitude, writes it to
    ''' outputdir as dtmh_&lt;lat&gt;_&lt;lon&gt;.hor and loads it through HoriChoose. Any
    ''' exception, including one from HoriChoose, is logged and not rethrown.
    ''' </summary>
    Public Sub calc_horizonline()

        Const maxdistance = 2 'in m
        Using altitudeProvider As New MN8.Shared.Helper.Altitude(datadir, Nothing)
            Try
                Dim nh As New MN8.Shared.Geo.HorizonCalculator(datadir, dtm3datadir)
                Dim Altitude = altitudeProvider.GetAltitude(latitude, longitude, True)
                Dim outfile2 = IO.Path.Combine(outputdir, $"dtmh_{latitude:0.000}_{longitude:0.000}.hor")
                Dim myHorizon As Horizon = nh.CalculateHorizonLine(New Coords(latitude, longitude), Altitude, maxdistance)
                myHorizon.SaveToFile(outfile2, False)
                HoriChoose(outfile2)
            Catch ex As Exception
                Logger.Exception(ex)
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Fills CrossHr with MidHr − 0.5, then the crossings strictly inside the window, then MidHr +
    ''' 0.5, and returns the index of the last entry. Example: MidHr 7.5 and a crossing at 7.2 give
    ''' 7.0, 7.2, 8.0 and return 2. A day without crossings returns 0; a window without an inner
    ''' crossing returns 1.
    ''' </summary>
    Public Function CrossHori(ByVal MidHr As Single, ByVal jouranee As Short) As Int32
        Dim i, suang As Int16
        Dim InitTime, Endtime As Single

        InitTime = MidHr - 0.5
        Endtime = MidHr + 0.5
        suang = 0
        CrossHr(0) = InitTime

        If AnzSAu(jouranee) > 0 Then
            For i = 0 To AnzSAu(jouranee) - 1
                If SAU(i, jouranee) > InitTime And SAU(i, jouranee) < Endtime Then
                    suang = suang + 1
                    CrossHr(suang) = SAU(i, jouranee)
                End If
            Next
            suang = suang + 1
            CrossHr(suang) = Endtime
        Else
            Return 0
        End If
        Return suang
    End Function
    ''' <summary>
    ''' Counts the crossings strictly before heur and returns −1 (True) when that count is odd, that
    ''' is after a rise and before its set. Example: with SAU 6.1 and 18.4, heur 12 counts 1 and
    ''' returns −1, while heur 20 counts 2 and returns 0.
    ''' </summary>
    Public Function SunAbove(ByVal heur As Object, ByVal jour As Object) As Int32
        Dim clause As Int16
        If AnzSAu(jour) = 0 Then Return 0
        clause = 0
        While heur > SAU(clause, jour) And clause <= AnzSAu(jour) - 1
            clause += 1
        End While
        clause += 1
        If clause Mod 2 = 0 Then
            Return -1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Fraction of the hour centred on MidStd with the sun up. With no inner crossing, the state at
    ''' MidStd decides between 1 and 0. Otherwise each CrossHr subinterval is tested at its midpoint
    ''' and its length added; 7.0, 7.2, 8.0 with a rise at 7.2 gives 0.8.
    ''' </summary>
    Public Function SunShine(ByVal MidStd As Object, ByVal tagja As Object) As Single
        Dim tjz As Int16 'temps de jonction entre les zones
        Dim ach As Int16 'pour savoir si le soleil est au dessus des nuages
        Dim jula As Single 'temp ensoleillement partiel
        SunShine = 0
        tjz = CrossHori(MidStd, tagja)
        If tjz = 0 Then Return SunShine
        If tjz = 1 Then
            If SunAbove(MidStd, tagja) Then Return 1 Else Return 0
        End If
        For i As Int16 = 1 To tjz
            jula = CrossHr(i) - CrossHr(i - 1)
            ach = SunAbove(CrossHr(i - 1) + (jula / 2), tagja)
            If ach <> 0 Then
                SunShine = SunShine + jula
            End If
        Next i
        'approximative shadow
        If SunShine > 1 Then SunShine = 1 'error MidStd=56.3699997
        Return SunShine
    End Function

    ''' <summary>
    ''' Returns 1 when time lies strictly between SAU(0) and SAU(1), SAU(2) and SAU(3), and so on.
    ''' Each pair is tested only while AnzSAu covers both entries, up to twelve pairs; otherwise it
    ''' returns 0.
    ''' </summary>
    Public Function SunShine_min(ByVal time As Single, ByVal tagja As Short) As Single
        SunShine_min = 0
        If AnzSAu(tagja) > 0 Then
            Dim i As Int16 = 2
            Do
                If (Not AnzSAu(tagja) < i) Then
                    If time > SAU(i - 2, tagja) And time < SAU(i - 1, tagja) Then
                        SunShine_min = 1
                        Exit Do
                    End If
                End If
                i += 2
            Loop Until i > 24
        End If
    End Function

    ''' <summary>
    ''' Requests the horizon for latitude/longitude as XML and reads the coverage, value_azimuth and
    ''' value_elevation elements into arrays of up to 361 entries. It then writes a .hor file that
    ''' HoriChoose loads.
    ''' </summary>
    Public Sub get_xml_online_file()
        Dim hori1 As Int16
        Dim horisg(360) As Int16, horisn(360) As Int16
        Dim anzz As Int16
        Dim Fih As Int16
        Dim strurl As String
        strurl = "https://api.horizon-data.example/api_v1?key=YOUR_API_KEY" & "&source=turbidity&service=meteonorm&action=legacyhorizon" & "&lat=" & KoTrm(latitude, 3) & "&lon=" & KoTrm(longitude, 3)

        coverage_yn = "no"

        Dim tr As XmlTextReader = New XmlTextReader(strurl)
        Try
            tr.WhitespaceHandling = WhitespaceHandling.Significant
            ' With no resolver, the reader does not fetch external DTDs or entities.
            tr.XmlResolver = Nothing
            While tr.Read
                If tr.Name = "coverage" Then coverage_yn = tr.ReadString()
                If tr.Name = "value_azimuth" Then
                    Dim aziText As String = tr.ReadString()
                    If anzz <= horisg.GetUpperBound(0) Then
                        ' Val parses the text, and storing into Int16 rounds it to whole degrees.
                        horisg(anzz) = Val(aziText)
                        anzz += 1
                    End If
                End If
                If tr.Name = "value_elevation" Then
                    Dim eleText As String = tr.ReadString()
                    If hori1 <= horisn.GetUpperBound(0) Then
                        horisn(hori1) = Val(eleText)
                        hori1 += 1
                    End If
                End If
            End While
            ' The point count follows the elevation entries; azimuths and elevations are paired by
            ' position.
            anzz = hori1
        Finally
            tr.Close()
        End Try
        If anzz > 3 And coverage_yn = "yes" Then
            Try
                Fih = FreeFile()
                ' The path is built by plain concatenation, so outputdir needs its trailing
                ' separator for the file to land inside it.
                FileOpen(Fih, (outputdir) + "dtmh_" + (Format(latitude, "0.000")) + "_" + (Format(longitude, "0.000")) + ".hor", OpenMode.Output)
                For hori1 = 0 To anzz - 1
                    PrintLine(Fih, horisg(hori1), horisn(hori1))
                Next
                ' After the loop hori1 equals anzz, so this tests the last azimuth. If it is below
                ' 180, a closing point at 180 repeats the first elevation so the profile spans the
                ' full circle.
                If horisg(hori1 - 1) < 180 Then
                    PrintLine(Fih, " 180", horisn(0))
                End If
                FileClose(Fih)
                Dim dtmhfile As String
                dtmhfile = outputdir + "dtmh_" + (Format(latitude, "0.000")) + "_" + (Format(longitude, "0.000")) + ".hor"
                Call HoriChoose(dtmhfile)
            Catch ex As Exception
                Dim Msg As String = ex.Message
                FileClose(Fih)
                Throw New Exception(Msg)
            End Try
        End If
        ' With coverage but three or fewer points, a zero horizon at -180, -120, -60, 0, 60, 120
        ' and 180 is written. Without coverage "yes", nothing is written and the loaded horizon
        ' stays as it was.
        If anzz <= 3 And coverage_yn = "yes" Then    'no data quickly create flat horizon
            Try
                Fih = FreeFile()
                FileOpen(Fih, (outputdir) + "dtmh_" + (Format(latitude, "0.000")) + "_" + (Format(longitude, "0.000")) + ".hor", OpenMode.Output)
                For hori1 = 0 To 5
                    PrintLine(Fih, hori1 * 60 - 180, "0")
                Next
                PrintLine(Fih, " 180", "0")
                FileClose(Fih)
            Catch ex As Exception
                Dim Msg As String = ex.Message
                FileClose(Fih)
                Throw New Exception(Msg)
            End Try
            Dim dtmhfile As String
            dtmhfile = outputdir + "dtmh_" + (Format(latitude, "0.000")) + "_" + (Format(longitude, "0.000")) + ".hor"
            Call HoriChoose(dtmhfile)
        End If
    End Sub
End Module
