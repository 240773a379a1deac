
''' <summary>
''' Sun geometry and clear-sky irradiance for one site. Results are written to shared module and
''' global state, so calls depend on each other and each entry point's set-up order matters.
''' </summary>
Public Module Sonne

    Private dib As Single, did As Single, dig As Single, TLk As Single
    Private dib2 As Single, did2 As Single, dig2 As Single
    Private dib13 As Single, did13 As Single, dig13 As Single
    Private cib As Single, cid As Single, cig As Single
    Private cib2 As Single, cid2 As Single, cig2 As Single
    Private cib13 As Single, cid13 As Single, cig13 As Single
    Private mk As Single, mk2 As Single, dcda As Single, pressurex As Single, dr As Single, hst As Single, TL01c As Single, TLn As Single
    Private TLpr As Single
    Private GDir(25) As Single
    Private TLmon(12) As Single
    Private GHexx(25) As Single
    ''' <summary>
    ''' tnr(k, leap) is the number of days before the zero-based month k - 1. tnr(1) is 0 for
    ''' January, tnr(0) is -31 for the preceding December, and tnr(13) is the year length. Column 1
    ''' is the leap year, where March starts after tnr(3, 1) = 60 days.
    ''' </summary>
    Friend Sub DayNrofMonth_dll()
        tnr(0, 0) = -31 : tnr(1, 0) = 0 : tnr(2, 0) = 31 : tnr(3, 0) = 59 : tnr(4, 0) = 90 : tnr(5, 0) = 120 : tnr(6, 0) = 151
        tnr(7, 0) = 181 : tnr(8, 0) = 212 : tnr(9, 0) = 243 : tnr(10, 0) = 273 : tnr(11, 0) = 304 : tnr(12, 0) = 334 : tnr(13, 0) = 365

        tnr(0, 1) = -31 : tnr(1, 1) = 0 : tnr(2, 1) = 31 : tnr(3, 1) = 60 : tnr(4, 1) = 91 : tnr(5, 1) = 121 : tnr(6, 1) = 152
        tnr(7, 1) = 182 : tnr(8, 1) = 213 : tnr(9, 1) = 244 : tnr(10, 1) = 274 : tnr(11, 1) = 305 : tnr(12, 1) = 335 : tnr(13, 1) = 366
    End Sub
    ''' <summary>
    ''' Maps a 1-based day of year to months 1 to 12; a nonzero sy selects the leap-year bounds.
    ''' Days above 366 keep the default 1.
    ''' </summary>
    Friend Function FindMon(dy, sy) As Int16
        FindMon = 1

        If sy Then
            Select Case dy
                Case Is <= 31 : FindMon = 1
                Case Is <= 60 : FindMon = 2
                Case Is <= 91 : FindMon = 3
                Case Is <= 121 : FindMon = 4
                Case Is <= 152 : FindMon = 5
                Case Is <= 182 : FindMon = 6
                Case Is <= 213 : FindMon = 7
                Case Is <= 244 : FindMon = 8
                Case Is <= 274 : FindMon = 9
                Case Is <= 305 : FindMon = 10
                Case Is <= 335 : FindMon = 11
                Case Is <= 366 : FindMon = 12
            End Select
        Else
            Select Case dy
                Case Is <= 31 : FindMon = 1
                Case Is <= 59 : FindMon = 2
                Case Is <= 90 : FindMon = 3
                Case Is <= 120 : FindMon = 4
                Case Is <= 151 : FindMon = 5
                Case Is <= 181 : FindMon = 6
                Case Is <= 212 : FindMon = 7
                Case Is <= 243 : FindMon = 8
                Case Is <= 273 : FindMon = 9
                Case Is <= 304 : FindMon = 10
                Case Is <= 334 : FindMon = 11
                Case Is <= 366 : FindMon = 12
            End Select
        End If
    End Function
    ''' <summary>
    ''' m is zero-based and sy(m + 1) picks the tnr column, so both must already be set. m of 11 or
    ''' more gives 31. Example: m 1 in a leap year gives 60 - 31 = 29.
    ''' </summary>
    Friend Function DaysPerMonth(ByVal m) As Integer
        If m < 11 Then
            DaysPerMonth = tnr(m + 2, sy(m + 1)) - tnr(m + 1, sy(m + 1))
        Else
            DaysPerMonth = 31
        End If
    End Function
    ''' <summary>
    ''' Returns the solar elevation hs in radians. An altitude at or below -999 is looked up, and a
    ''' tzone below -12 is computed from the position. SetYear, SetLocation and SetMeteo must run
    ''' before SetDay, and SetDay before SetHour.
    ''' </summary>
    Public Function get_hs(ByVal lat, lon, alt, tzone, IZRMX, yearXX, dofy, hi, shbool) As Single
        '
        ' IZZone - Zeitzone des Ortes
        ' tnr() - Anzahl der Tage seit dem letzten Tag im Vorjahr
        ' IZRM - Minuten des Zeit- bzw. Winkelbezuges
        '
        latitude = lat
        longitude = lon
        altitude = alt
        If altitude <= -999 Then altitude = Turbidity.Get_Altitude(latitude, longitude, Nothing)
        If tzone >= -12 Then
            IZZone = tzone
        Else
            IZZone = InterPolation.calc_timezone(datadir, latitude, longitude)
        End If
        yearx = yearXX
        IZRM = IZRMX
        ' Minutes to hours: 30 gives 0.5.
        IZRS = IZRM / 60
        ' gib Breite und Laenge in rad
        latrad = latitude * DGTORD
        lonrad = longitude * DGTORD
        SetYear(yearx)
        SetLocation()
        SetMeteo()

        SetDay(dofy)
        SetHour(hi, shbool)
        get_hs = hs
    End Function
    ''' <summary>
    ''' Returns ts, the solar time in hours behind the hour angle, after the same set-up as get_hs.
    ''' </summary>
    Public Function get_ts(ByVal lat, lon, alt, tzone, IZRMX, yearXX, dofy, hi, shbool) As Single
        '
        ' IZZone - Zeitzone des Ortes
        ' tnr() - Anzahl der Tage seit dem letzten Tag im Vorjahr
        ' IZRM - Minuten des Zeit- bzw. Winkelbezuges
        '
        latitude = lat
        longitude = lon
        altitude = alt
        If altitude <= -999 Then altitude = Turbidity.Get_Altitude(latitude, longitude, Nothing)
        If tzone >= -12 Then
            IZZone = tzone
        Else
            IZZone = InterPolation.calc_timezone(datadir, latitude, longitude)
        End If
        yearx = yearXX
        IZRM = IZRMX
        IZRS = IZRM / 60
        ' gib Breite und Laenge in rad
        latrad = latitude * DGTORD
        lonrad = longitude * DGTORD
        SetYear(yearx)
        SetLocation()
        SetMeteo()

        SetDay(dofy)
        SetHour(hi, shbool)
        get_ts = ts
    End Function
    ''' <summary>
    ''' Returns d in radians. It also sets sy for years divisible by 4 other than 2100.
    ''' </summary>
    Public Function get_declination(ByVal lat, lon, alt, tzone, IZRMX, yearXX, dofy) As Single
        '
        ' IZZone - Zeitzone des Ortes
        ' tnr() - Anzahl der Tage seit dem letzten Tag im Vorjahr
        ' IZRM - Minuten des Zeit- bzw. Winkelbezuges
        '
        Dim i As Int16
        latitude = lat
        longitude = lon
        altitude = alt
        If altitude <= -999 Then altitude = Turbidity.Get_Altitude(latitude, longitude, Nothing)
        If tzone >= -12 Then
            IZZone = tzone
        Else
            IZZone = InterPolation.calc_timezone(datadir, latitude, longitude)
        End If
        yearx = yearXX
        ' Schaltjahr setzen
        If (yearx Mod 4 = 0) And (yearx <> 2100) Then
            For i = 0 To 13
                sy(i) = 1
            Next
        Else
            For i = 0 To 13
                sy(i) = 0
            Next
        End If
        IZRM = IZRMX
        IZRS = IZRM / 60
        ' gib Breite und Laenge in rad
        latrad = latitude * DGTORD
        lonrad = longitude * DGTORD
        SetYear(yearx)
        SetLocation()
        SetMeteo()
        SetDay(dofy)
        Return d
    End Function
    ''' <summary>
    ''' Returns the sunset hour angle in radians, from 0 to pi.
    ''' </summary>
    Public Function get_wss(ByVal lat, lon, alt, tzone, IZRMX, yearXX, dofy) As Single
        '
        ' IZZone - Zeitzone des Ortes
        ' tnr() - Anzahl der Tage seit dem letzten Tag im Vorjahr
        ' IZRM - Minuten des Zeit- bzw. Winkelbezuges
        '
        Dim i As Int16
        latitude = lat
        longitude = lon
        altitude = alt
        If altitude <= -999 Then altitude = Turbidity.Get_Altitude(latitude, longitude, Nothing)
        If tzone >= -12 Then
            IZZone = tzone
        Else
            IZZone = InterPolation.calc_timezone(datadir, latitude, longitude)
        End If
        yearx = yearXX
        ' Schaltjahr setzen
        If (yearx Mod 4 = 0) And (yearx <> 2100) Then
            For i = 0 To 13
                sy(i) = 1
            Next
        Else
            For i = 0 To 13
                sy(i) = 0
            Next
        End If
        IZRM = IZRMX
        IZRS = IZRM / 60
        ' gib Breite und Laenge in rad
        latrad = latitude * DGTORD
        lonrad = longitude * DGTORD
        SetYear(yearx)
        SetLocation()
        SetMeteo()
        SetDay(dofy)
        Return Wss()
    End Function
    ''' <summary>
    ''' Sets d in radians, sindec, cosdec and TimeOffSet for day jour. yearx, lonrad, Equinox and
    ''' Timeshift must be set first.
    ''' </summary>
    Friend Sub Declination(ByVal jour As Single)
        '
        ' dcda - Korrekturwert ab Tag 173 = 21.6. Sommerwende
        ' d - Deklination der Sonne
        Dim dcda As Single
        ' dcda ist Null ausser im Sommer, wo die Sonnendeklination berichtigt wird um die
        ' Tatsache, dass das  Kosinusmodell nicht stimmt im Sommer
        If jour > 173 Then
            dcda = 0.026 * Math.Sin(RDPERDAY * (jour - 173))
        Else
            dcda = 0
        End If
        '
        d = Math.Asin(0.39795 * Math.Sin(RDPERDAY * (jour - Equinox))) + dcda
        '
        ' Deklination als Fourierreihe im tropischen Jahr
        Dim wtrop As Object
        ' This is the angular rate per day over a tropical year.
        wtrop = TWOPI / 365.2422
        ' The phase moves by 0.2422 day per year, minus one day per four years. For 2021 this
        ' gives 78.8946 + 15.5008 - 16 = 78.3954.
        Dim mjdw As Object = 78.8946 + 0.2422 * (yearx - 1957) - Int((yearx - 1957) / 4)

        ' lonrad / (2 pi) is the site's longitude as a fraction of a day.
        Dim ew As Object = -0.5 - lonrad / TWOPI - mjdw

        Dim wtropw As Object = wtrop * (jour + ew)
        d = 0.0064979 + 0.405906 * Math.Sin(wtropw) + 0.0020054 * Math.Sin(2 * wtropw) - 0.002988 * Math.Sin(3 * wtropw) - 0.0132296 * Math.Cos(wtropw) + 0.0063809 * Math.Cos(2 * wtropw) + 0.0003508 * Math.Cos(3 * wtropw)

        '
        Dim dakt As Object
        Dim akt As Object = jour / 365.25
        dakt = Math.Asin(0.3978 * Math.Sin(akt - 1.4 + 0.0355 * Math.Sin(akt - 0.0489)))
        sindec = Math.Sin(d)
        cosdec = Math.Cos(d)

        ' timesys 2 leaves out the equation of time.
        If timesys <> 2 Then
            TimeOffSet = Timeshift + ET(jour)
        Else
            TimeOffSet = Timeshift
        End If
    End Sub

    '
    Public Function ET(ByVal jouran As Single) As Single
        ' The result is the equation of time in hours; day 45 gives about -0.24 h, or -14.5
        ' minutes.
        Dim jahr As Object = TWOPI * jouran / 365.25
        ET = -0.128 * Math.Sin(jahr - 0.04887) - 0.165 * Math.Sin(2 * jahr + 0.34383)
    End Function
    '
    Friend Sub SetYear(ByVal ThisYear)
        ' Define position of equinox for any leap year group
        Dim Equinoxes() = {79.0, 79.25, 79.5, 79.75}
        Equinox = Equinoxes(ThisYear Mod 4 And ThisYear <> 2100)
        Erase Equinoxes
    End Sub
    '
    Public Function I0(ByVal tagja) As Single
        ' This varies by 3.344 percent either way over the year: 1411.7 near day 2 and 1320.3 near
        ' day 185.
        I0 = SK * (1 + 0.03344 * Math.Cos((RDPERDAY * tagja) - 0.048869))
    End Function
    '
    Friend Sub Sonnenwinkel(ByVal heur As Single, ByVal hourdata As Boolean)
        'ts ist Ortszeit
        If (hourdata = True) Then
            ' Hourly data add one hour to the hour index. Momentary data subtract the IZRS offset
            ' instead.
            ts = heur + TimeOffSet + 1
        Else ' Momentandaten
            ts = heur + TimeOffSet - IZRS
        End If
        ' ws ist Stunden, mit der Verschiebung zwischen Orts- und Zonenzeit verbessert (wsm),
        ' und dann Grad (ws) umgesetzt. Werte sind gegen Mitternacht negativ, gegen Mittag positiv.
        ws = (ts - 12) * 0.261799593
        '
        ' sinhs ist Sinus der Sonnenhoehe
        ' normale Winkelformel
        sinhs = sinphi * sindec + cosphi * cosdec * Math.Cos(ws)
        ' ws uses pi/12 rad per hour, so ts 15 gives 0.785 rad. hso keeps the centre-of-hour
        ' elevation from before the horizon adjustment below.
        hs = Math.Asin(sinhs)
        hso = hs
        ' From the centre elevation, sunpart is 0 or 1. Only hourly data refine it further down.
        If hs < 0 Then sunpart = 0 Else sunpart = 1
        If (hourdata = True) Then
            If Math.Abs(hs) < 0.3 Then
                ' Near the horizon (within 0.3 rad, about 17 degrees), hourly data are checked
                ' half an hour either side of ts. sinhsp is evaluated half an hour before ts and
                ' sinhsM half an hour after.
                Dim wspM As Single = (ts - 12 - 0.5) * 0.261799593
                Dim sinhsp As Single = sinphi * sindec + cosphi * cosdec * Math.Cos(wspM)

                Dim wspP As Single = (ts - 12 + 0.5) * 0.261799593
                Dim sinhsM As Single = sinphi * sindec + cosphi * cosdec * Math.Cos(wspP)

                ' Opposite signs mean the sun crosses the horizon inside this hour. sunpart is
                ' then scaled from the positive end, and sinhs becomes half of that end value.
                ' Example: sinhsp -0.05 and sinhsM 0.15 give sunpart 0.5 * 0.15 / 0.2 = 0.375 and
                ' sinhs 0.075.
                If (((sinhsp < 0) And (sinhsM > 0)) Or ((sinhsp > 0) And (sinhsM < 0))) Then
                    If sinhsM > 0 Then
                        sunpart = 0.5 * sinhsM / (sinhsM - sinhsp)
                        sinhs = sinhsM * 0.5
                        hs = Math.Asin(sinhs)
                    Else
                        sunpart = 0.5 * sinhsp / (sinhsp - sinhsM)
                        sinhs = sinhsp * 0.5
                        hs = Math.Asin(sinhs)
                    End If
                Else
                    ' Without a crossing, the hour counts as sunlit only when both ends are above
                    ' the horizon. This overrides the value taken from the centre of the hour.
                    If (sinhsp > 0) And (sinhsM > 0) Then
                        sunpart = 1
                    Else
                        sunpart = 0
                    End If
                End If
            End If
        End If
    End Sub
    '
    Public Function hs_spez(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal IZRMX As Int16, ByVal yearXX As Int16, ByVal dofy As Int16, ByVal hi As Single, ByVal hourdata As Boolean) As Single
        ' Returns the elevation at the centre time only, without Sonnenwinkel's horizon
        ' refinement. The module hs is left unchanged, but ts is overwritten.
        Dim j As Int16
        latitude = lat
        longitude = lon
        altitude = alt
        If altitude <= -999 Then altitude = Turbidity.Get_Altitude(latitude, longitude, Nothing)
        If tzone >= -12 Then
            IZZone = tzone
        Else
            IZZone = InterPolation.calc_timezone(datadir, latitude, longitude)
        End If
        yearx = yearXX
        ' Schaltjahr setzen
        If (yearx Mod 4 = 0) And (yearx <> 2100) Then
            For j = 0 To 13
                sy(j) = 1
            Next j
        Else
            For j = 0 To 13
                sy(j) = 0
            Next j
        End If
        IZRM = IZRMX
        IZRS = IZRM / 60
        ' gib Breite und Laenge in rad
        latrad = latitude * DGTORD
        lonrad = longitude * DGTORD
        SetYear(yearx)
        SetLocation()
        SetMeteo()

        SetDay(dofy)

        If hourdata = True Then ' mean data
            ts = hi + TimeOffSet + 1
        Else ' momentary data
            ts = hi + TimeOffSet - IZRMX / 60

        End If ' If hourdata = True Then

        ' ws ist Stunden, mit der Verschiebung zwischen Orts- und
        ' Zonenzeit verbessert und dann in Grad (ws) umgesetzt.


        Dim ws1 As Single, sinhs1 As Single
        ws1 = (ts - 12) * 0.261799593
        sinhs1 = sinphi * sindec + cosphi * cosdec * Math.Cos(ws1)
            hs_spez = Math.Asin(sinhs1)
    End Function
    Public Function azs_spez(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal IZRMX As Int16, ByVal yearXX As Int16, ByVal dofy As Int16, ByVal hi As Single, ByVal hourdata As Boolean) As Single
        ' Returns the solar azimuth in radians: 0 at south, negative before solar noon and
        ' positive after. At exact solar noon Math.Sign gives 0, so the result is 0.
        Dim j As Int16
        latitude = lat
        longitude = lon
        altitude = alt
        If altitude <= -999 Then altitude = Turbidity.Get_Altitude(latitude, longitude, Nothing)
        If tzone >= -12 Then
            IZZone = tzone
        Else
            IZZone = InterPolation.calc_timezone(datadir, latitude, longitude)
        End If
        yearx = yearXX
        ' Schaltjahr setzen
        If (yearx Mod 4 = 0) And (yearx <> 2100) Then
            For j = 0 To 13
                sy(j) = 1
            Next j
        Else
            For j = 0 To 13
                sy(j) = 0
            Next j
        End If
        IZRM = IZRMX
        IZRS = IZRM / 60
        ' gib Breite und Laenge in rad
        latrad = latitude * DGTORD
        lonrad = longitude * DGTORD
        SetYear(yearx)
        SetLocation()
        SetMeteo()

        SetDay(dofy)

        If hourdata = True Then ' mean data
            ts = hi + TimeOffSet + 1
        Else ' momentary data
            ts = hi + TimeOffSet - IZRMX / 60

        End If
        Dim ws1 As Single, sinhs1 As Single, hs1 As Single, COSAZSx As Single
        ws1 = (ts - 12) * 0.261799593
        sinhs1 = sinphi * sindec + cosphi * cosdec * Math.Cos(ws1)
        hs1 = Math.Asin(sinhs1)
        COSAZSx = (sinPhicosDec * Math.Cos(ws1) - CosPhiSinDec) / Math.Cos(hs1)
        ' The clamp keeps Math.Acos defined when rounding pushes the ratio just outside -1 to 1.
        If COSAZSx > 1 Then COSAZSx = 1
        If COSAZSx < -1 Then COSAZSx = -1
        azs_spez = Math.Sign(ws1) * Math.Acos(COSAZSx)
    End Function
    ''' <summary>
    ''' Caps each monthly ghi at the smaller of 1.2 times gcsi and 0.9 times ghex. Example: gcsi 200
    ''' and ghex 250 give 225. Index 12 is not touched.
    ''' </summary>
    Friend Sub GHmaxMaxEsra2()
        ' Begrenzung der monatlichen Globalstrahlung gh
        Dim m As Int16
        ' oberes Limit 1.2 gcs bzw. 0.9 ghex
        For m = 0 To 11
            If (ghi(m) > gcsi(m) * 1.2 Or ghi(m) > ghex(m) * 0.9) Then
                If ghi(m) > gcsi(m) * 1.2 Then ghi(m) = gcsi(m) * 1.2
                If ghi(m) > ghex(m) * 0.9 Then ghi(m) = ghex(m) * 0.9
            End If

        Next
    End Sub
    ''' <summary>
    ''' Applies the same caps to the imported ghi_imp.
    ''' </summary>
    Friend Sub GHmaxMaxEsra3()
        ' Begrenzung der monatlichen Globalstrahlung gh (Importwerte)
        Dim m As Int16
        ' oberes Limit 1.2 gcs bzw. 0.9 ghex
        For m = 0 To 11
            If (ghi_imp(m) > gcsi(m) * 1.2 Or ghi_imp(m) > ghex(m) * 0.9) Then
                If ghi_imp(m) > gcsi(m) * 1.2 Then ghi_imp(m) = gcsi(m) * 1.2
                If ghi_imp(m) > ghex(m) * 0.9 Then ghi_imp(m) = ghex(m) * 0.9
            End If

        Next
    End Sub
    '
    Public Function Wss() As Single
        '
        ' wss - Stundenwinkel bei Sonnenuntergang
        If Math.Abs((sinphi * sindec) / (cosphi * cosdec)) <= 1 Then
            ' Example at latitude 45 with declination 23.44 degrees: acos(-0.434) = 2.02 rad, or
            ' 15.4 hours of day.
            wss = Math.Acos(-(sinphi * sindec) / (cosphi * cosdec))

            If (latitude > 65 And d > 0) Or (latitude < -65 And d < 0) Then
                If wss = 0 Then wss = Math.PI
            End If
        Else
            ' With the ratio beyond 1 there is no sunset or sunrise. Beyond 65 degrees, with
            ' declination toward that pole, the sun stays up (pi); otherwise the result is 0.
            If (latitude > 65 And d > 0) Or (latitude < -65 And d < 0) Then
                wss = Math.PI
            Else
                wss = 0
            End If
        End If
    End Function
    Friend Sub SetLocation()
        sinphi = Math.Sin(latrad)
        cosphi = Math.Cos(latrad)
        tanphi = Math.Tan(latrad)
        ' This is the pressure ratio to sea level; an altitude of 1000 gives 0.888.
        airmass = Math.Exp(-altitude / 8435.5)
    End Sub
    Friend Sub SetMeteo()

        ' 3.819715634 is 12/pi, so the longitude term equals longitude / 15 hours. Longitude 13.4
        ' in zone 1 gives -1 + 0.893 = -0.107 h, plus IZRS.
        If timesys <> 2 Then
            Timeshift = -IZZone + 3.819715634 * lonrad + IZRS
        Else
            Timeshift = IZRS
        End If
    End Sub
    Friend Sub SetPlane(ByVal BetaDeg, ByVal GammaDeg)
        ' call after SetMeteo
        Dim Betaw As Single = DGTORD * BetaDeg
        ' Above 89.9 degrees the cosine is forced to exactly 0, which makes rdiso and rriso both
        ' 0.5.
        If BetaDeg > 89.9 Then cosflneig = 0 Else cosflneig = Math.Cos(Betaw)
        sinflneig = Math.Sin(Betaw)
        flazi = DGTORD * GammaDeg
        ' isotropic sky
        rdiso = (1 + cosflneig) * 0.5
        rriso = (1 - cosflneig) * 0.5
    End Sub
    '
    Friend Sub GHmaxHideEsra()
        ' Bestimmung der monatlichen Clear-Sky-Einstrahlung
        ' Die Tagesmittel der Truebung werden mit einem Autokorrelationsterm fortgeschrieben
        Dim tlDay As Single, aotMonth As Single, aotd As Single, aot0 As Single, aot1 As Single
        ' Builds daily TL and AOT from the monthly tli and aoti. From those it computes
        ' minute-resolved clear-sky global, diffuse, beam and extraterrestrial values, averaged
        ' into Gcs, gdif, GHmaxDy, ghexdy, beamdy, gcsi, ghex and beammo. tnr, sy and the site
        ' state must be set beforehand.
        Dim i As Int16, m As Int16, ndays As Int16
        Dim Ln1 As Single, Ln2 As Single, Ln3 As Single
        Dim del1 As Single, i010 As Single, dcda As Single
        Dim pres1 As Single, pres2 As Single, pres3 As Single, pres4 As Single, pres5 As Single, pres8 As Single
        Dim cen As Object, cenw As Object, cnw As Object, cnw1 As Object, cosaz As Object
        Dim cid As Single, gext As Single, gtot As Single
        gcsi(12) = 0
        ghex(12) = 0
        ' init Betrag Esra, damit Austausch mit MN-5 ueberprueft wird
        SIF = 0
        pressurex = Math.Exp(-altitude / 8435.5)
        aotMonth = Turbidity.aot_scs(datadir, 12, latitude, longitude, altitude)
        ' Berechnung der taeglichen Truebung
        Dim tl01(365), st0 As Single, re As Single, re0 As Single, ras As Single
        st0 = 0.7 ' mean daily TL/ TL
        ' With the lag-one factor st0 of 0.7, scaling the noise by sqrt(1 - 0.49) = 0.714 keeps
        ' the long-run standard deviation of tl01 equal to re.
        re0 = Math.Sqrt(1 - (st0 ^ 2))
        ' A negative argument reseeds Rnd, so the daily random sequence below repeats from run to
        ' run for the same inputs.
        ras = Rnd(-0.153)
        tldbi(12) = 0
        aotdbi(12) = 0
        For i = 0 To 11

            tldbi(i) = 0
            aotdbi(i) = 0
            If i > 0 Then Ln1 = tli(i - 1) : aot0 = aoti(i - 1) Else Ln1 = tli(11) : aot0 = aoti(11)
            If i < 11 Then Ln2 = tli(i + 1) : aot1 = aoti(i + 1) Else Ln2 = tli(0) : aot1 = aoti(0)
            Ln3 = tli(i) : aotMonth = aoti(i)
            ndays = DaysPerMonth(i)
            ' For KatI 5, the monthly TL is raised by 0.5 and the AOT is scaled by the same ratio.
            ' Example: TL 4 becomes 4.5 and the AOT is multiplied by 1.125.
            If KatI = 5 Then Ln3 = Ln3 + 0.5 : aotMonth = aotMonth * (Ln3 / (Ln3 - 0.5))
            ' re is the standard deviation of the daily TL deviation. It is 25 percent of the
            ' monthly TL below 10 and 15 percent from 10 up, so TL 5 gives 1.25.
            If tli(i) < 10 Then
                re = tli(i) * 0.25
            Else
                re = tli(i) * 0.15
            End If
            For dofm = 0 To ndays - 1
                dofy = dofm + tnr(i + 1, sy(i + 1))
                GHmaxDy(dofy) = 0
                ghexdy(dofy) = 0
                ' Interpolation zwischen den Monatswerten
                If dofm >= 15 Then
                    tlDay = ((dofm - 15) / (tnr(i + 1, sy(i + 1)) - tnr(i, sy(i)))) * (Ln2 - Ln3) + Ln3
                    aotd = ((dofm - 15) / (tnr(i + 1, sy(i + 1)) - tnr(i, sy(i)))) * (aot1 - aotMonth) + aotMonth
                Else
                    If i > 0 Then
                        tlDay = ((dofm - 15) / (tnr(i, sy(i)) - tnr(i - 1, sy(i - 1)))) * (Ln3 - Ln1) + Ln3
                        aotd = ((dofm - 15) / (tnr(i, sy(i)) - tnr(i - 1, sy(i - 1)))) * (aotMonth - aot0) + aotMonth

                    Else
                        ' January has no tnr entry two months back, so a fixed 31-day span is used
                        ' here.
                        tlDay = ((dofm - 15) / 31) * (Ln3 - Ln1) + Ln3
                        aotd = ((dofm - 15) / 31) * (aotMonth - aot0) + aotMonth

                    End If
                End If
                ' TL aenderung bekommt eine Zufallskomponente, (re ist mittlere Abweichung sigma)
                ras = Rnd()
                ' This maps the uniform ras to an approximately standard normal value. ras 0.5
                ' gives 0 and ras 0.84 gives about 0.99.
                del1 = (re * re0 * ((ras ^ 0.135) - ((1 - ras) ^ 0.135))) / 0.1975
                If dofy > 0 Then
                    ' tl01 is indexed by day of year, so the autocorrelated deviation carries
                    ' across month boundaries. Day 0 restarts it at zero on every call.
                    tl01(dofy) = st0 * tl01(dofy - 1) + del1
                Else
                    tl01(dofy) = 0
                End If
                If TL_varied Then
                    tl_daily(dofy) = tlDay + tl01(dofy)
                    ' AOT follows the same relative change as TL on each day, so tlDay must be
                    ' nonzero here.
                    aot_daily(dofy) = aotd * (tl_daily(dofy) / tlDay)
                Else
                    tl_daily(dofy) = tlDay
                    aot_daily(dofy) = aotd
                End If
                ' TL innerhalb der Grenzen um den Monatswert halten
                If tlDay < 12 Then   ' 0.7 and 1.4 range
                    tl_daily(dofy) = Math.Max(tl_daily(dofy), tlDay * 0.7)
                    tl_daily(dofy) = Math.Min(tl_daily(dofy), tlDay * 1.4)
                ElseIf tlDay < 14 Then
                    tl_daily(dofy) = Math.Max(tl_daily(dofy), tlDay * 0.75)
                    tl_daily(dofy) = Math.Min(tl_daily(dofy), tlDay * 1.3)
                ElseIf tlDay < 16 Then
                    tl_daily(dofy) = Math.Max(tl_daily(dofy), tlDay * 0.8)
                    tl_daily(dofy) = Math.Min(tl_daily(dofy), tlDay * 1.15)
                Else
                    tl_daily(dofy) = Math.Max(tl_daily(dofy), tlDay * 0.8)
                    tl_daily(dofy) = Math.Min(tl_daily(dofy), tlDay * 1.1)
                End If
                tl_daily(dofy) = Math.Min(tl_daily(dofy), 19.9)
                tldbi(i) += tl_daily(dofy)
                aotdbi(i) += aot_daily(dofy)
            Next dofm
            tldbi(i) = tldbi(i) / ndays ' mean TL
            tldbi(12) += tldbi(i)
            aotdbi(i) = aotdbi(i) / ndays ' mean AOT
            aotdbi(12) += aotdbi(i)
        Next i
        tldbi(12) = tldbi(12) / 12
        aotdbi(12) = aotdbi(12) / 12
        ' Clear-Sky-Einstrahlung mit der taeglichen Truebung
        For i = 0 To 11
            Ln3 = tldbi(i)

            ' sets the GCS and GHEX
            gcsi(i) = 0
            ghex(i) = 0
            ndays = DaysPerMonth(i)
            For dofm = 0 To ndays - 1
                dofy = dofm + tnr(i + 1, sy(i + 1))
                GHmaxDy(dofy) = 0
                ghexdy(dofy) = 0
                beamdy(dofy) = 0
                Declination(dofy)

                i010 = I0(dofy)
                TLn = tl_daily(dofy)
                TLpr = tl_daily(dofy)
                ' Minutenwerte je Stunde
                For hi = 0 To 23
                    Gcs(dofy, hi) = 0
                    gdif(dofy, hi) = 0
                    GDir(hi) = 0
                    GHexx(hi) = 0
                    For m = 0 To 59
                        ' IZRS is added because Sonnenwinkel subtracts it for momentary data.
                        ' Minute m of hour hi is therefore evaluated at hi + 0.5 + m/60 plus
                        ' TimeOffSet.
                        Sonnenwinkel(hi + (m / 60) + (0.5 + IZRS), False)
                        ' Below 0.01 rad of elevation, every component is zero for that minute.
                        If hs > 0.01 Then
                            hst = hs + 0.061359 * (0.1594 + (1.123 * hs) + 0.065656 * (hs ^ 2)) / (1 + (28.9344 * hs) + (277.3971 * (hs ^ 2)))
                            ' Airmasszahl bei Sonnenhoehe hst
                            mk2 = pressurex / (Math.Sin(hst) + 0.50572 * ((RDTODG * hst + 6.07995) ^ (-1.6364)))
                            ' This local dcda is the air mass without the pressure factor; mk2
                            ' above is the same value scaled by pressurex. Both feed the Rayleigh
                            ' and beam terms.
                            dcda = 1 / (Math.Sin(hst) + 0.50572 * ((RDTODG * hst + 6.07995) ^ (-1.6364)))
                            ' Sites below 5 get no pressure correction.
                            If altitude < 5 Then
                                pres8 = 1
                            Else
                                pres1 = 1
                                pres2 = 1.248174 - (0.011997 * dcda) + (0.00037 * dcda ^ 2)
                                pres3 = 1.68219 - (0.03059 * dcda) + (0.00089 * dcda ^ 2)
                                ' pres8 interpolates linearly: 1 at pressure ratio 1, pres2 at
                                ' 0.75, pres3 at 0.5, and it holds pres3 below 0.5. Example: ratio
                                ' 0.875 gives 0.5 + 0.5 * pres2.
                                If pressurex >= 0.75 Then
                                    pres4 = (pressurex - 0.75) / 0.25
                                    pres5 = (1 - pressurex) / 0.25
                                    pres8 = (pres1 * pres4) + (pres2 * pres5)
                                ElseIf pressurex >= 0.5 Then
                                    pres4 = (pressurex - 0.5) / 0.25
                                    pres5 = (0.75 - pressurex) / 0.25
                                    pres8 = (pres2 * pres4) + (pres3 * pres5)
                                Else
                                    pres8 = pres3
                                End If
                            End If
                            ' Rayleighstreuung
                            If dcda < 20 Then dr = 1 / (pres8 * (6.625928 + (1.92969 * dcda) - (0.170073 * (dcda ^ 2)) + (0.011517 * (dcda ^ 3)) - (0.000285 * (dcda ^ 4)))) Else dr = 1 / (pres8 * (10.4 + 0.718 * dcda))
                            ' direct normal beam irradianz
                            del1 = i010 * Math.Exp(-TLn * 0.8662 * mk2 * dr) * sunpart

                            cen = (-0.015843 + 0.030543 * TLpr + 0.0003797 * (TLpr ^ 2))
                            cenw = (0.26463 - 0.061581 * TLpr + 0.0031408 * TLpr ^ 2)

                            ' This keeps cenw * cen at 0.002 or more. At the horizon cosaz equals
                            ' cenw, so diffuse stays at or above 0.002 times I0 there.
                            If cenw * cen < 0.002 Then
                                cenw = 0.002 / cen
                            End If
                            cnw = (2.0402 + 0.018945 * TLpr - 0.011161 * TLpr ^ 2)
                            cnw1 = (-1.3025 + 0.039231 * TLpr + 0.0085079 * TLpr ^ 2)
                            cosaz = cenw + cnw * sinhs + cnw1 * sinhs ^ 2
                            ' Diffus
                            cid = i010 * cen * cosaz * sunpart
                            ' Global horizontal
                            gtot = del1 * sinhs + cid
                            gext = i010 * sinhs * sunpart
                            ' Global is never reported below diffuse.
                            If gtot < cid Then gtot = cid
                        Else
                            gtot = 0 : cid = 0 : del1 = 0 : gext = 0 : mk2 = 0 : dr = 0
                        End If
                        ' gcsmi holds minute values at index hi * 60 + m, which runs 0 to 1439 per
                        ' day.
                        gcsmi(dofy, hi * 60 + m) = del1 * sinhs + cid
                        Gcs(dofy, hi) = Gcs(dofy, hi) + gtot
                        gdif(dofy, hi) = gdif(dofy, hi) + cid
                        GDir(hi) = GDir(hi) + del1
                        GHexx(hi) = GHexx(hi) + gext
                    Next
                    ' Stundenmittel
                    Gcs(dofy, hi) = Gcs(dofy, hi) / 60
                    gdif(dofy, hi) = gdif(dofy, hi) / 60
                    GDir(hi) = GDir(hi) / 60
                    GHexx(hi) = GHexx(hi) / 60
                    GHmaxDy(dofy) = GHmaxDy(dofy) + Gcs(dofy, hi)
                    ghexdy(dofy) = ghexdy(dofy) + GHexx(hi)
                    beamdy(dofy) = (GDir(hi) * sinhs) + beamdy(dofy)

                Next hi
                ' Tagesmittel
                GHmaxDy(dofy) = GHmaxDy(dofy) / 24
                gcsi(i) = gcsi(i) + GHmaxDy(dofy)
                ghexdy(dofy) = ghexdy(dofy) / 24
                ghex(i) = ghex(i) + ghexdy(dofy)
                beamdy(dofy) = beamdy(dofy) / 24
                beammo(i) = beammo(i) + beamdy(dofy)
            Next dofm
            gcsi(i) = gcsi(i) / ndays
            ghex(i) = ghex(i) / ndays
            beammo(i) = beammo(i) / ndays
        Next i
        gcsi(12) = 0
        ghex(12) = 0
        beammo(12) = 0
        For i = 0 To 11
            gcsi(12) += gcsi(i)
            ghex(12) += ghex(i)
            beammo(12) += beammo(i)
        Next
        ' The annual entry at index 12 is the plain mean of the 12 monthly means, not weighted by
        ' month length.
        gcsi(12) = gcsi(12) / 12
        ghex(12) = ghex(12) / 12
        beammo(12) = beammo(12) / 12

    End Sub
    ' Clear-Sky-Einstrahlung nach dem Solis-Modell
    Friend Sub GHmaxHideSolis()
        ' Die Tagesmittel der Truebung werden mit einem Autokorrelationsterm fortgeschrieben
        Dim tlDay As Single, aotMonth As Single, aotd As Single, aot0 As Single, aot1 As Single
        ' Uses the same daily TL and AOT steps as GHmaxHideEsra, but irradiance comes from a Solis
        ' coefficient table and the monthly water vapour. A missing or short table raises an
        ' exception before any module state is changed.
        Dim i As Int16, n As Int16, m As Int16, ndays As Int16
        Dim Ln1 As Single, Ln2 As Single, Ln3 As Single, Ln5 As Single
        Dim del1 As Single, i010 As Single, dcda As Single, sinhst As Single
        Dim glob1 As Single, dirn As Single, difh As Single, gext As Single, gtot As Single
        Dim taug As Single, taub As Single, taud As Single, gexp As Single, bexp As Single, dexp As Single, i0fac As Single
        ' Solis-Koeffizienten
        Dim Linie As Object
        Dim Zeile As Object
        Dim rg As Object
        Dim Datei As Int16
        Dim i0c3(5) As Single, i0c2(5) As Single, i0c1(5) As Single, i0c0(5) As Single
        Dim tgc3(5) As Single, tgc2(5) As Single, tgc1(5) As Single, tgc0(5) As Single
        Dim tbc3(5) As Single, tbc2(5) As Single, tbc1(5) As Single, tbc0(5) As Single
        Dim tdc(5) As Object
        Dim ggc(5) As Object
        Dim bgc(2) As Object
        Dim dgc(6) As Object
        Dim ka1 As Single, ka2 As Single, ka3 As Single
        Dim kb1 As Single, kb2 As Single, kb3 As Single
        Dim kc1 As Single, kc2 As Single, kc3 As Single
        Dim kd1 As Single, kd2 As Single, kd3 As Single
        Dim i0a3 As Single, i0a2 As Single, i0a1 As Single, i0a0 As Single
        Dim tga3 As Single, tga2 As Single, tga1 As Single, tga0 As Single
        Dim tba3 As Single, tba2 As Single, tba1 As Single, tba0 As Single
        ' Read Solis Coeffs
        Dim dateiname As String = datadir & "solis_rural.txt"
        If lokalProv = 4 Then dateiname = datadir & "solis_urban.txt"
        If lokalProv = 3 Then dateiname = datadir & "solis_maritim.txt"
        Datei = FreeFile()
        Try
            ' Expected layout: 2 header lines, then 4 tab-separated rows of 6 values for the I0
            ' factor. Each later block follows one header line: 4 rows tg, 6 single values gg, 4
            ' rows tb, 3 bg, 6 tdc, 7 dgc, 42 lines in all. A short file or a row with fewer than
            ' six fields raises an exception.
            FileOpen(Datei, dateiname, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
            Linie = LineInput(Datei)
            Linie = LineInput(Datei)
            Zeile = LineInput(Datei)
            rg = Zeile.Split(Chr(9))
            For n = 0 To 5
                ' Val always reads a period as the decimal separator, whatever the culture. It
                ' returns 0 for text it cannot parse.
                i0c3(n) = Val(rg(n))
            Next
            Zeile = LineInput(Datei)
            rg = Zeile.Split(Chr(9))
            For n = 0 To 5
                i0c2(n) = Val(rg(n))
            Next
            Zeile = LineInput(Datei)
            rg = Zeile.Split(Chr(9))
            For n = 0 To 5
                i0c1(n) = Val(rg(n))
            Next
            Zeile = LineInput(Datei)
            rg = Zeile.Split(Chr(9))
            For n = 0 To 5
                i0c0(n) = Val(rg(n))
            Next
            Linie = LineInput(Datei)
            Zeile = LineInput(Datei)
            rg = Zeile.Split(Chr(9))
            For n = 0 To 5
                tgc3(n) = Val(rg(n))
            Next
            Zeile = LineInput(Datei)
            rg = Zeile.Split(Chr(9))
            For n = 0 To 5
                tgc2(n) = Val(rg(n))
            Next
            Zeile = LineInput(Datei)
            rg = Zeile.Split(Chr(9))
            For n = 0 To 5
                tgc1(n) = Val(rg(n))
            Next
            Zeile = LineInput(Datei)
            rg = Zeile.Split(Chr(9))
            For n = 0 To 5
                tgc0(n) = Val(rg(n))
            Next
            Linie = LineInput(Datei)
            For n = 0 To 5
                Zeile = LineInput(Datei)
                rg = Zeile.Split(Chr(9))
                ggc(n) = CSng(Val(rg(0)))
            Next
            Linie = LineInput(Datei)
            Zeile = LineInput(Datei)
            rg = Zeile.Split(Chr(9))
            For n = 0 To 5
                tbc3(n) = Val(rg(n))
            Next
            Zeile = LineInput(Datei)
            rg = Zeile.Split(Chr(9))
            For n = 0 To 5
                tbc2(n) = Val(rg(n))
            Next
            Zeile = LineInput(Datei)
            rg = Zeile.Split(Chr(9))
            For n = 0 To 5
                tbc1(n) = Val(rg(n))
            Next
            Zeile = LineInput(Datei)
            rg = Zeile.Split(Chr(9))
            For n = 0 To 5
                tbc0(n) = Val(rg(n))
            Next
            Linie = LineInput(Datei)
            For n = 0 To 2
                Zeile = LineInput(Datei)
                rg = Zeile.Split(Chr(9))
                bgc(n) = CSng(Val(rg(0)))
            Next
            Linie = LineInput(Datei)
            For n = 0 To 5
                Zeile = LineInput(Datei)
                rg = Zeile.Split(Chr(9))
                tdc(n) = CSng(Val(rg(0)))
            Next
            Linie = LineInput(Datei)
            For n = 0 To 6
                Zeile = LineInput(Datei)
                rg = Zeile.Split(Chr(9))
                dgc(n) = CSng(Val(rg(0)))
            Next
            FileClose(Datei)
        Catch ex As Exception
            Dim errorString As String = ex.Message
            FileClose(Datei)
            ' Only the message is passed on; the original exception type and stack are not.
            Throw New Exception(errorString)
        End Try


        ' init Betrag Esra, damit Austausch mit MN-5 ueberprueft wird
        gcsi(12) = 0
        ghex(12) = 0
        SIF = 0
        pressurex = Math.Exp(-altitude / 8435.5)
        aotMonth = Turbidity.aot_scs(datadir, 12, latitude, longitude, altitude)
        ' Berechnung der taeglichen Truebung
        Dim tl01(365), st0 As Single, re As Single, re0 As Single, ras As Single
        st0 = 0.7 ' mean daily TL/ TL
        re0 = Math.Sqrt(1 - (st0 ^ 2))
        ras = Rnd(-0.153)
        tldbi(12) = 0
        aotdbi(12) = 0
        aoti(0) = aoti(0)
        aoti(10) = aoti(10)
        For i = 0 To 11
            tldbi(i) = 0
            aotdbi(i) = 0

            If i > 0 Then Ln1 = tli(i - 1) : aot0 = aoti(i - 1) Else Ln1 = tli(11) : aot0 = aoti(11)
            If i < 11 Then Ln2 = tli(i + 1) : aot1 = aoti(i + 1) Else Ln2 = tli(0) : aot1 = aoti(0)
            Ln3 = tli(i) : aotMonth = aoti(i)
            ndays = DaysPerMonth(i)
            If KatI = 5 Then Ln3 = Ln3 + 0.5 : aotMonth = aotMonth * (Ln3 / (Ln3 - 0.5))
            If tli(i) < 10 Then
                re = tli(i) * 0.25
            Else
                re = tli(i) * 0.15
            End If
            For dofm = 0 To ndays - 1
                dofy = dofm + tnr(i + 1, sy(i + 1))
                GHmaxDy(dofy) = 0
                ghexdy(dofy) = 0
                ' Interpolation zwischen den Monatswerten
                If dofm >= 15 Then
                    tlDay = ((dofm - 15) / (tnr(i + 1, sy(i + 1)) - tnr(i, sy(i)))) * (Ln2 - Ln3) + Ln3
                    aotd = ((dofm - 15) / (tnr(i + 1, sy(i + 1)) - tnr(i, sy(i)))) * (aot1 - aotMonth) + aotMonth
                Else
                    If i > 0 Then
                        tlDay = ((dofm - 15) / (tnr(i, sy(i)) - tnr(i - 1, sy(i - 1)))) * (Ln3 - Ln1) + Ln3
                        aotd = ((dofm - 15) / (tnr(i, sy(i)) - tnr(i - 1, sy(i - 1)))) * (aotMonth - aot0) + aotMonth
                    Else
                        tlDay = ((dofm - 15) / 31) * (Ln3 - Ln1) + Ln3
                        aotd = ((dofm - 15) / 31) * (aotMonth - aot0) + aotMonth

                    End If
                End If
                ' TL aenderung bekommt eine Zufallskomponente, (re ist mittlere Abweichung sigma)
                ras = Rnd()
                del1 = (re * re0 * ((ras ^ 0.135) - ((1 - ras) ^ 0.135))) / 0.1975
                If dofy > 0 Then
                    tl01(dofy) = st0 * tl01(dofy - 1) + del1
                Else
                    tl01(dofy) = 0
                End If
                If TL_varied Then
                    tl_daily(dofy) = tlDay + tl01(dofy)
                    aot_daily(dofy) = aotd * (tl_daily(dofy) / tlDay)

                Else
                    tl_daily(dofy) = tlDay
                    aot_daily(dofy) = aotd
                End If
                ' TL innerhalb der Grenzen um den Monatswert halten
                If tlDay < 12 Then   ' 0.7 and 1.4 range
                    tl_daily(dofy) = Math.Max(tl_daily(dofy), tlDay * 0.7)
                    tl_daily(dofy) = Math.Min(tl_daily(dofy), tlDay * 1.4)
                ElseIf tlDay < 14 Then
                    tl_daily(dofy) = Math.Max(tl_daily(dofy), tlDay * 0.75)
                    tl_daily(dofy) = Math.Min(tl_daily(dofy), tlDay * 1.3)
                ElseIf tlDay < 16 Then
                    tl_daily(dofy) = Math.Max(tl_daily(dofy), tlDay * 0.8)
                    tl_daily(dofy) = Math.Min(tl_daily(dofy), tlDay * 1.15)
                Else
                    tl_daily(dofy) = Math.Max(tl_daily(dofy), tlDay * 0.8)
                    tl_daily(dofy) = Math.Min(tl_daily(dofy), tlDay * 1.1)
                End If
                If aotd < 1.0 Then
                    tl_daily(dofy) = Math.Max(tl_daily(dofy), tlDay * 0.7)
                    tl_daily(dofy) = Math.Min(tl_daily(dofy), tlDay * 1.4)
                ElseIf tlDay < 2 Then
                    tl_daily(dofy) = Math.Max(tl_daily(dofy), tlDay * 0.75)
                    tl_daily(dofy) = Math.Min(tl_daily(dofy), tlDay * 1.3)
                ElseIf tlDay < 3 Then
                    tl_daily(dofy) = Math.Max(tl_daily(dofy), tlDay * 0.8)
                    tl_daily(dofy) = Math.Min(tl_daily(dofy), tlDay * 1.15)
                Else
                    tl_daily(dofy) = Math.Max(tl_daily(dofy), tlDay * 0.8)
                    tl_daily(dofy) = Math.Min(tl_daily(dofy), tlDay * 1.1)
                End If
                tl_daily(dofy) = Math.Min(tl_daily(dofy), 19.9)
                tldbi(i) += tl_daily(dofy)
                aotdbi(i) += aot_daily(dofy)
            Next dofm
            tldbi(i) = tldbi(i) / ndays ' mean TL
            tldbi(12) += tldbi(i)
            aotdbi(i) = aotdbi(i) / ndays ' mean AOT
            aotdbi(12) += aotdbi(i)
        Next i
        tldbi(12) = tldbi(12) / 12
        aotdbi(12) = aotdbi(12) / 12
        Try
            ' Clear-Sky-Einstrahlung mit der taeglichen Truebung
            For i = 0 To 11
                Ln3 = tldbi(i)

                ' sets the GCS and GHEX
                gcsi(i) = 0
                ghex(i) = 0
                ndays = DaysPerMonth(i)
                ' Wasserdampf in cm
                Ln5 = Turbidity.WvX(i, latitude, longitude) / 100
                ' Koeffizienten abhaengig von Luftdruck und Wasserdampf
                ka1 = i0c3(0) * pressurex + i0c3(1)
                ka2 = i0c3(2) * pressurex + i0c3(3)
                ka3 = i0c3(4) * pressurex + i0c3(5)
                i0a3 = ka1 + Ln5 ^ 0.5 * ka2 + Math.Log(Ln5) * ka3
                kb1 = i0c2(0) * pressurex + i0c2(1)
                kb2 = i0c2(2) * pressurex + i0c2(3)
                kb3 = i0c2(4) * pressurex + i0c2(5)
                i0a2 = kb1 + Ln5 ^ 0.5 * kb2 + Math.Log(Ln5) * kb3
                kc1 = i0c1(0) * pressurex + i0c1(1)
                kc2 = i0c1(2) * pressurex + i0c1(3)
                kc3 = i0c1(4) * pressurex + i0c1(5)
                i0a1 = kc1 + Ln5 ^ 0.5 * kc2 + Math.Log(Ln5) * kc3
                kd1 = i0c0(0) * pressurex + i0c0(1)
                kd2 = i0c0(2) * pressurex + i0c0(3)
                kd3 = i0c0(4) * pressurex + i0c0(5)
                i0a0 = kd1 + Ln5 ^ 0.5 * kd2 + Math.Log(Ln5) * kd3
                ka1 = tgc3(0) * pressurex + tgc3(1)
                ka2 = tgc3(2) * pressurex + tgc3(3)
                ka3 = tgc3(4) * pressurex + tgc3(5)
                tga3 = ka1 + Ln5 ^ 0.5 * ka2 + Math.Log(Ln5) * ka3
                kb1 = tgc2(0) * pressurex + tgc2(1)
                kb2 = tgc2(2) * pressurex + tgc2(3)
                kb3 = tgc2(4) * pressurex + tgc2(5)
                tga2 = kb1 + Ln5 ^ 0.5 * kb2 + Math.Log(Ln5) * kb3
                kc1 = tgc1(0) * pressurex + tgc1(1)
                kc2 = tgc1(2) * pressurex + tgc1(3)
                kc3 = tgc1(4) * pressurex + tgc1(5)
                tga1 = kc1 + Ln5 ^ 0.5 * kc2 + Math.Log(Ln5) * kc3
                kd1 = tgc0(0) * pressurex + tgc0(1)
                kd2 = tgc0(2) * pressurex + tgc0(3)
                kd3 = tgc0(4) * pressurex + tgc0(5)
                tga0 = kd1 + Ln5 ^ 0.5 * kd2 + Math.Log(Ln5) * kd3
                ka1 = tbc3(0) * pressurex + tbc3(1)
                ka2 = tbc3(2) * pressurex + tbc3(3)
                ka3 = tbc3(4) * pressurex + tbc3(5)
                tba3 = ka1 + Ln5 ^ 0.5 * ka2 + Math.Log(Ln5) * ka3
                kb1 = tbc2(0) * pressurex + tbc2(1)
                kb2 = tbc2(2) * pressurex + tbc2(3)
                kb3 = tbc2(4) * pressurex + tbc2(5)
                tba2 = kb1 + Ln5 ^ 0.5 * kb2 + Math.Log(Ln5) * kb3
                kc1 = tbc1(0) * pressurex + tbc1(1)
                kc2 = tbc1(2) * pressurex + tbc1(3)
                kc3 = tbc1(4) * pressurex + tbc1(5)
                tba1 = kc1 + Ln5 ^ 0.5 * kc2 + Math.Log(Ln5) * kc3
                kd1 = tbc0(0) * pressurex + tbc0(1)
                kd2 = tbc0(2) * pressurex + tbc0(3)
                kd3 = tbc0(4) * pressurex + tbc0(5)
                tba0 = kd1 + Ln5 ^ 0.5 * kd2 + Math.Log(Ln5) * kd3
                For dofm = 0 To ndays - 1
                    dofy = dofm + tnr(i + 1, sy(i + 1))
                    GHmaxDy(dofy) = 0
                    ghexdy(dofy) = 0
                    beamdy(dofy) = 0
                    Declination(dofy)

                    i010 = I0(dofy)
                    ' optische Dicken und Exponenten fuer global, direkt und diffus
                    taug = -((tga3 * (aot_daily(dofy) ^ 3)) + (tga2 * (aot_daily(dofy) ^ 2)) + (tga1 * aot_daily(dofy)) + tga0)
                    taub = -((tba3 * (aot_daily(dofy) ^ 3)) + (tba2 * (aot_daily(dofy) ^ 2)) + (tba1 * aot_daily(dofy)) + tba0)
                    taud = -tdc(0) + tdc(1) * taug + tdc(2) / taub - tdc(3) * taug ^ 2 - tdc(4) / taub ^ 2 - tdc(5) * taug / taub
                    gexp = ggc(0) + ggc(1) * Math.Log(Ln5) + ggc(2) * Math.Log(aot_daily(dofy)) + ggc(3) * Math.Log(Ln5) ^ 2 + ggc(4) * Math.Log(aot_daily(dofy)) ^ 2 + ggc(5) * Math.Log(aot_daily(dofy))
                    bexp = bgc(0) * Ln5 ^ bgc(1) * bgc(2) ^ aot_daily(dofy)
                    dexp = dgc(0) + dgc(1) * Math.Log(Ln5) + dgc(2) * aot_daily(dofy) + dgc(3) * aot_daily(dofy) ^ 2 + _
                        dgc(4) * aot_daily(dofy) ^ 3 + dgc(5) * aot_daily(dofy) ^ 4 + _
                        dgc(6) * aot_daily(dofy) ^ 5
                    i0fac = i0a3 * (aot_daily(dofy) ^ 3) + i0a2 * (aot_daily(dofy) ^ 2) + i0a1 * aot_daily(dofy) + i0a0
                    For hi = 0 To 23
                        Gcs(dofy, hi) = 0
                        gdif(dofy, hi) = 0
                        GDir(hi) = 0
                        GHexx(hi) = 0
                        For m = 0 To 59
                            Sonnenwinkel(hi + (m / 60) + (0.5 + IZRS), False)
                            If hs > 0.01 Then
                                hst = hs + 0.061359 * (0.1594 + (1.123 * hs) + 0.065656 * (hs ^ 2)) / (1 + (28.9344 * hs) + (277.3971 * (hs ^ 2)))
                                ' Airmasszahl bei Sonnenhoehe hst
                                dcda = 1 / (Math.Sin(hst) + 0.50572 * ((RDTODG * hst + 6.07995) ^ (-1.6364)))
                                sinhst = Math.Sin(hst)
                                ' Each component is I0 times i0fac times exp(-tau / sin(h) ^
                                ' exponent), using the refraction-corrected elevation.
                                glob1 = i0fac * i010 * Math.Exp(-taug / sinhst ^ gexp) * sinhst
                                dirn = i0fac * i010 * Math.Exp(-taub / sinhst ^ bexp)
                                difh = i0fac * i010 * Math.Exp(-taud / sinhst ^ dexp)
                                gtot = dirn * sinhst + difh
                                gext = i010 * sinhst * sunpart
                                If gtot < difh Then gtot = difh
                            Else
                                gtot = 0 : difh = 0 : dirn = 0 : gext = 0 : mk2 = 0 : dr = 0
                            End If
                            gcsmi(dofy, hi * 60 + m) = dirn * sinhs + difh
                            Gcs(dofy, hi) = Gcs(dofy, hi) + gtot
                            gdif(dofy, hi) = gdif(dofy, hi) + difh
                            GDir(hi) = GDir(hi) + dirn
                            GHexx(hi) = GHexx(hi) + gext
                        Next
                        ' Stundenmittel
                        Gcs(dofy, hi) = Gcs(dofy, hi) / 60
                        gdif(dofy, hi) = gdif(dofy, hi) / 60
                        GDir(hi) = GDir(hi) / 60
                        GHexx(hi) = GHexx(hi) / 60
                        GHmaxDy(dofy) = GHmaxDy(dofy) + Gcs(dofy, hi)
                        ghexdy(dofy) = ghexdy(dofy) + GHexx(hi)
                        beamdy(dofy) = (GDir(hi) * sinhs) + beamdy(dofy)

                    Next hi
                    ' Tagesmittel
                    GHmaxDy(dofy) = GHmaxDy(dofy) / 24
                    gcsi(i) = gcsi(i) + GHmaxDy(dofy)
                    ghexdy(dofy) = ghexdy(dofy) / 24
                    ghex(i) = ghex(i) + ghexdy(dofy)
                    beamdy(dofy) = beamdy(dofy) / 24
                    beammo(i) = beammo(i) + beamdy(dofy)
                Next dofm
                gcsi(i) = gcsi(i) / ndays
                ghex(i) = ghex(i) / ndays
                beammo(i) = beammo(i) / ndays
            Next i
            gcsi(12) = 0
            ghex(12) = 0
            beammo(12) = 0
            For i = 0 To 11
                gcsi(12) += gcsi(i)
                ghex(12) += ghex(i)
                beammo(12) += beammo(i)
            Next
            gcsi(12) = gcsi(12) / 12
            ghex(12) = ghex(12) / 12
            beammo(12) = beammo(12) / 12
        Catch ex As Exception
            gcsi(12) = 0
        End Try

    End Sub
    ''' <summary>
    ''' Returns a day of year for month mon (1 to 12), blended linearly between Betragd at latitude
    ''' 30 and above and Betragx at -30 and below. Latitude 0 in January gives 16.5, stored as 16
    ''' because the Integer result rounds halves to even. Any other mon gives 0.
    ''' </summary>
    Friend Function monmaxday(ByVal mon) As Integer
        ' Tag im Monat, interpoliert zwischen -30 und 30 Grad Breite
        Dim Betragd As Single, Betragx As Single
        Select Case mon
            Case 1
                Betragd = 29
                Betragx = 4
            Case 2
                Betragd = 57
                Betragx = 35
            Case 3
                Betragd = 88
                Betragx = 65
            Case 4
                Betragd = 118
                Betragx = 93
            Case 5
                Betragd = 149
                Betragx = 124
            Case 6
                Betragd = 172
                Betragx = 155
            Case 7
                Betragd = 185
                Betragx = 210
            Case 8
                Betragd = 217
                Betragx = 238
            Case 9
                Betragd = 247
                Betragx = 272
            Case 10
                Betragd = 277
                Betragx = 301
            Case 11
                Betragd = 308
                Betragx = 333
            Case 12
                Betragd = 333
                Betragx = 355
        End Select
        If latitude > -30 And latitude < 30 Then
            monmaxday = (latitude + 30) / 60 * Betragd + (30 - latitude) / 60 * Betragx
        Else
            If latitude >= 30 Then monmaxday = Betragd
            If latitude <= -30 Then monmaxday = Betragx
        End If


    End Function
    ''' <summary>
    ''' Must follow SetLocation: the cached products use sinphi and cosphi and feed the azimuth in
    ''' SetHour.
    ''' </summary>
    Friend Sub SetDay(ByVal dayofye)
        Declination(dayofye)
        ' sun angle calculation

        sinPhicosDec = sinphi * cosdec
        CosPhiSinDec = cosphi * sindec

    End Sub
    ''' <summary>
    ''' Sets hs, Zs, azs and am for hour heur. For hourly data around sunrise and sunset, Zs uses
    ''' the adjusted sinhs.
    ''' </summary>
    Friend Sub SetHour(ByVal heur As Single, ByVal hourdata As Boolean)
        Sonnenwinkel(heur, hourdata)
        Zs = Math.Acos(sinhs)
        ' azs ist der Azimut der Sonne in Rad
        Dim hsw As Single, COSAZSx As Single
        ' hsw ist Sonnenhoehenwinkel in Grad
        hsw = RDTODG * hs
        cosHs = Math.Cos(hs)
        COSAZSx = (sinPhicosDec * Math.Cos(ws) - CosPhiSinDec) / Math.Cos(hs)
        If COSAZSx > 1 Then COSAZSx = 1
        If COSAZSx < -1 Then COSAZSx = -1
        azs = Math.Sign(ws) * Math.Acos(COSAZSx)
        ' Luftmasszahl nach Kasten and Young 1989
        If hs > 0.0 Then
            ' Sonnenhoehe mit Brechungskorrektur
            Dim hstx As Single = hs + 0.061359 * (0.1594 + (1.123 * hs) + 0.065656 * (hs ^ 2)) / (1 + (28.9344 * hs) + (277.3971 * (hs ^ 2)))
            ' Airmasszahl bei Sonnenhoehe hstx
            am = airmass / (Math.Sin(hstx) + 0.50572 * ((RDTODG * hstx + 6.07995) ^ (-1.6364)))
        Else ' waehrend Sonnenuntergang
            ' Below the horizon, am is fixed at 37.92 times the pressure ratio.
            am = airmass * 37.92
        End If
    End Sub

    ''' <summary>
    ''' Upper limit for direct normal irradiance at the module's current dofy and hi. Gcs, gdif, Gh
    ''' and ktdy must be filled for that hour; below the horizon the limit is 0.
    ''' </summary>
    Public Function Beam_max(ByVal sinushs As Single) As Single
        '
        ' kt index bestimmt den Faktor fuer die maximale Direktstrahlung
        If sinushs > 0.0 Then
            Dim fka As Single
            ' fka is 1.2 up to kt 0.6 and falls linearly to 1.1 at kt 1, so kt 0.8 gives 1.15.
            If ktdy(dofy) <= 0.6 Then
                fka = 1.2
            ElseIf ktdy(dofy) > 0.6 And ktdy(dofy) <= 1 Then
                fka = 1.2 - (0.25 * (ktdy(dofy) - 0.6))
            Else
                fka = 1.1
            End If
            Beam_max = fka * (Gcs(dofy, hi) - gdif(dofy, hi)) / sinushs
            ' DIREKTSTRAHLUNG, BEGRENZUNG NACH OBEN
            If ((Gh(dofy, hi) - Beam_max * sinushs) < gdif(dofy, hi) * 0.5) Then
                If gdif(dofy, hi) * 0.5 < Gh(dofy, hi) Then
                    Beam_max = (Gh(dofy, hi) - gdif(dofy, hi) * 0.5) / sinushs
                Else
                    Beam_max = 0
                End If
            End If

        Else
            Beam_max = 0
        End If
    End Function
    ''' <summary>
    ''' Same limit as Beam_max, but with a fixed factor of 1.2 and the values passed in.
    ''' </summary>
    Public Function Beam_max2(ByVal ghx As Single, ByVal sinushs As Single, ByVal gcsx As Single, ByVal dcsx As Single) As Single
        '
        ' maximale Direktstrahlung aus Clear-Sky-Werten
        If sinushs > 0.0 Then
            Dim fka As Single
            fka = 1.2
            Beam_max2 = fka * (gcsx - dcsx) / sinushs
            ' DIREKTSTRAHLUNG, BEGRENZUNG NACH OBEN
            If ((ghx - Beam_max2 * sinushs) < dcsx * 0.5) Then
                If dcsx * 0.5 < ghx Then
                    Beam_max2 = (ghx - dcsx * 0.5) / sinushs
                Else
                    Beam_max2 = 0
                End If
            End If

        Else
            Beam_max2 = 0
        End If
    End Function
    ''' <summary>
    ''' Sets rhody, rhouva, albedo and rho. Preference order: a fixed value, then daily
    ''' temperatures, then monthly temperatures. When calc_snow_flag is set, only a Fix_Albedo above
    ''' -999 replaces the snow-based values.
    ''' </summary>
    Friend Sub SetAlbedoN()
        ' Bodenalbedo aus Temperaturmitteln oder fester Albedo
        Dim i As Int16, j As Int16
        Dim mittel As Single
        Dim dpm As Int16
        ' Puffer der Monatstemperaturen
        Dim tim(13), timb(13) As Single
        ' calculation is skipped if albedo is fixed or set by the environment
        If calc_snow_flag = False Then
            ' With STyp 1, SIndex above 123 and rhody already set on days 1, 90 and 180, nothing
            ' is changed here unless Fix_Albedo is positive.
            If Fix_Albedo > 0 Or (STyp = 1 And SIndex > 123 And rhody(1) >= 0.04 And rhody(90) > 0.04 And rhody(180) > 0.04) Then
                If Fix_Albedo > 0 Then
                    For dofy = 0 To 365
                        rhody(dofy) = Fix_Albedo
                        If rhody(dofy) > 0.2 Then
                            ' rhouva maps albedo 0.2 to 0.19 and 0.5 to 0.69 linearly, so 0.35
                            ' gives 0.44.
                            rhouva(dofy) = 0.19 + (((rhody(dofy) - 0.2) / 0.3) * 0.5)
                        Else
                            rhouva(dofy) = 0.19
                        End If
                        For hi = 0 To 23
                            albedo(dofy, hi) = rhody(dofy)
                        Next
                    Next
                    For j = 0 To 12
                        rho(j) = Fix_Albedo
                    Next
                End If
            Else
                ' Tagesmittel der Temperatur vorhanden
                If taday(1) > -999 And taday(180) > -999 And taday(364) > -999 And Not (taday(1) = 0 And taday(180) = 0 And taday(364) = 0) Then
                    rho(12) = 0
                    For j = 0 To 11
                        dpm = DaysPerMonth(j)
                        rho(j) = 0
                        For dofm = 0 To dpm - 1
                            dofy = tnr(j + 1, sy(j + 1)) + dofm
                            mittel = 0
                            ' This is a trailing 14-day mean that includes the current day. Days
                            ' before January 1 wrap to the end of the year through tnr(13), which
                            ' is 365 or 366.
                            For i = 0 To 13
                                If dofy - i >= 0 Then
                                    mittel += taday(dofy - i)
                                Else
                                    mittel += taday(dofy - i + tnr(13, sy(13)))
                                End If

                            Next
                            mittel = mittel / 14
                            ' Amount_of_snow returns -1 or 0, which is read here as True or False.
                            If Amount_of_snow() Then
                                rhody(dofy) = 0.617726 - (0.0441622 * mittel)
                            Else
                                rhody(dofy) = 0.422654 - (0.0424783 * mittel)
                            End If
                            ' Example without snow: a mean of -5 gives 0.635, clamped to 0.5. A
                            ' mean of 5 gives 0.210.
                            If rhody(dofy) < 0.2 Then rhody(dofy) = 0.2
                            If rhody(dofy) > 0.5 Then rhody(dofy) = 0.5
                            rho(j) += rhody(dofy)
                            If rhody(dofy) > 0.2 Then
                                rhouva(dofy) = 0.19 + (((rhody(dofy) - 0.2) / 0.3) * 0.5)
                            Else
                                rhouva(dofy) = 0.19
                            End If
                            For hi = 0 To 23
                                albedo(dofy, hi) = rhody(dofy)
                            Next
                        Next
                        rho(j) = rho(j) / dpm
                        rho(12) += rho(j)
                    Next j
                    rho(12) = rho(12) / 12
                Else
                    If tti(12) < -900 Then
                        For j = 0 To 12
                            tim(j) = tti(j)   ' buffering to prevent conflict in interpolation algorithms
                        Next
                        If option_tmy3 Then
                            InterPolation.TaInterPolGeo_tmy3usa()
                        Else
                            InterPolation.TaInterPolGeo()
                        End If
                        ' Rueckwaertserzeugung
                        For j = 0 To 12
                            tti(j) = tim(j)
                        Next
                    End If
                    ' Monatswerte mit Randmonaten fuer die Interpolation
                    For j = 0 To 12
                        timb(j + 1) = tti(j)
                    Next
                    ' timb(1) to timb(12) hold January to December. timb(0) holds December and
                    ' timb(13) January, so the interpolation wraps the year.
                    timb(13) = timb(1) : timb(0) = timb(12)
                    For j = 0 To 11
                        dpm = DaysPerMonth(j)
                        For dofm = 0 To dpm - 1
                            dofy = tnr(j + 1, sy(j + 1)) + dofm
                            If dofm >= 15 Then
                                mittel = ((dofm + 1 - 15) / (tnr(j + 2, sy(j + 2)) - tnr(j + 1, sy(j + 1)))) * (timb(j + 2) - timb(j + 1)) + timb(j + 1)
                            Else
                                mittel = ((dofm + 1 - 15) / (tnr(j + 1, sy(j + 1)) - tnr(j, sy(j)))) * (timb(j + 1) - timb(j)) + timb(j + 1)
                            End If
                            ' Values are written five days after the day they are computed for.
                            ' Days from 360 on wrap to the start of the year; day 362 writes index
                            ' 2.
                            If dofy < 360 Then
                                If Amount_of_snow() Then
                                    rhody(dofy + 5) = 0.617726 - (0.0441622 * mittel)
                                Else
                                    rhody(dofy + 5) = 0.422654 - (0.0424783 * mittel)
                                End If
                                If rhody(dofy + 5) < 0.2 Then rhody(dofy + 5) = 0.2
                                If rhody(dofy + 5) > 0.5 Then rhody(dofy + 5) = 0.5
                                If rhody(dofy + 5) > 0.2 Then
                                    rhouva(dofy + 5) = 0.19 + (((rhody(dofy + 5) - 0.2) / 0.3) * 0.5)
                                Else
                                    rhouva(dofy + 5) = 0.19
                                End If
                                For hi = 0 To 23
                                    albedo(dofy + 5, hi) = rhody(dofy + 5)
                                Next

                            Else
                                If Amount_of_snow() Then
                                    rhody(dofy - 360) = 0.617726 - (0.0441622 * mittel)
                                Else
                                    rhody(dofy - 360) = 0.422654 - (0.0424783 * mittel)
                                End If
                                If rhody(dofy - 360) < 0.2 Then rhody(dofy - 360) = 0.2
                                If rhody(dofy - 360) > 0.5 Then rhody(dofy - 360) = 0.5
                                If rhody(dofy - 360) > 0.2 Then
                                    rhouva(dofy - 360) = 0.19 + (((rhody(dofy - 360) - 0.2) / 0.3) * 0.5)
                                Else
                                    rhouva(dofy - 360) = 0.19
                                End If
                                For hi = 0 To 23
                                    albedo(dofy - 360, hi) = rhody(dofy - 360)
                                Next
                            End If
                        Next dofm
                    Next j
                    rho(12) = rho(12) / 12
                    ' The shifted writes never reach day 365, so it copies day 364.
                    dofy = 365
                    rhody(dofy) = rhody(dofy - 1)
                    For hi = 0 To 23
                        albedo(dofy, hi) = rhody(dofy)
                    Next

                    ' annual mean rho (for check measurement)
                    rho(12) = 0
                    For j = 0 To 11
                        dpm = DaysPerMonth(j)
                        rho(j) = 0
                        For dofm = 0 To dpm - 1
                            dofy = tnr(j + 1, sy(j + 1)) + dofm
                            rho(j) += rhody(dofy)
                        Next
                        rho(j) = rho(j) / dpm
                        rho(12) += rho(j)
                    Next j
                    rho(12) = rho(12) / 12
                End If

            End If
        Else
            ' If Snow calculation switch is used
            If Fix_Albedo > -999 Then
                For j = 0 To 11
                    dpm = DaysPerMonth(j)
                    rho(j) = 0
                    For dofm = 0 To dpm - 1
                        dofy = tnr(j + 1, sy(j + 1)) + dofm
                        rhody(dofy) = Fix_Albedo
                        For hi = 0 To 23
                            albedo(dofy, hi) = Fix_Albedo
                        Next
                        If rhody(dofy) > 0.2 Then
                            rhouva(dofy) = 0.19 + (((rhody(dofy) - 0.2) / 0.3) * 0.5)
                        Else
                            rhouva(dofy) = 0.19
                        End If
                    Next dofm
                    rho(j) = Fix_Albedo
                Next j
                ' save to change after annual calculation algorithms
                rho(12) = Fix_Albedo
            End If
        End If

    End Sub


    ''' <summary>
    ''' Returns the mean extraterrestrial horizontal irradiance over all 24 hours of every day in
    ''' the zero-based month monat, with night hours counting as zero. latrad and lonrad are
    ''' restored afterwards. sinphi, cosphi, airmass, Timeshift and the declination state stay at
    ''' the given location.
    ''' </summary>
    Friend Function GetGhex(monat, latitudeX, longitudeX)
        ' calculates a mean Ghx daily for selected location
        dpm = DaysPerMonth(monat)
        GetGhex = 0
        Dim lonradw As Single = lonrad
        Dim latradw As Single = latrad
        lonrad = longitudeX / RDTODG
        latrad = latitudeX / RDTODG
        SetLocation()
        SetMeteo()
        For dofm = 0 To dpm - 1
            dofy = dofm + tnr(monat + 1, 1)
            Declination(dofy)
            For hi = 0 To 23
                Sonnenwinkel(hi, True)
                If hs > 0.0 Then
                    GetGhex += I0(dofy) * sinhs * sunpart
                End If
            Next hi
        Next dofm
        GetGhex = GetGhex / (dpm * 24)
        lonrad = lonradw
        latrad = latradw
    End Function


    ''' <summary>
    ''' Seeds hourly Gh and dh with the clear-sky Gcs and gdif, marks td as missing with -999, and
    ''' copies gcsi into ghi.
    ''' </summary>
    Friend Sub GHmaxMain()

        ' Clear-Sky-Werte als Startwerte fuer Global- und Diffusstrahlung
        Dim ghsum As Single
        Dim j As Int16, i As Int16
        Dim maxtmp(13) As Single, maxcmp(13) As Single
        ghi(12) = 0
        If GhMaxF = True Then Chain_algorithms.chain_interpolation7()
        For j = 0 To 11
            maxtmp(j) = tti(j)
            maxcmp(j) = rhi(j)
            ghi(j) = 0
        Next
        maxtmp(0) = tti(12)
        maxtmp(12) = tti(1)
        maxcmp(0) = rhi(12)
        maxcmp(12) = rhi(1)
        ghi(12) = 0
        For i = 0 To 11

            For dofm = 0 To DaysPerMonth(i) - 1
                dofy = dofm + tnr(i + 1, sy(i + 1))
                ghsum = 0
                For hi = 0 To 23
                    Gh(dofy, hi) = Gcs(dofy, hi)
                    td(dofy, hi) = -999
                    dh(dofy, hi) = gdif(dofy, hi)
                    ghsum += Gh(dofy, hi)
                Next
                ghdm(dofy) = ghsum / 24
                ' This is the daily clearness index. When ghexdy is 0 (no sun all day), the Single
                ' division gives NaN or Infinity rather than an error.
                ktdy(dofy) = ghdm(dofy) / ghexdy(dofy)
            Next
            ghi(i) = gcsi(i)
            ghi(12) = ghi(12) + ghi(i)
        Next
        ghi(12) = ghi(12) / 12
        SGF = True
        SIF = -1
        GhMaxF = True
    End Sub
    ''' <summary>
    ''' Returns -1 when the winter quarter averages below -3 and has more than 150 of precipitation;
    ''' otherwise it returns 0. The winter quarter is December to February in the north and June to
    ''' August in the south. Latitude 0 counts as south.
    ''' </summary>
    Friend Function Amount_of_snow()
        If latitude > 0 Then
            If (((tti(11) + tti(0) + tti(1)) / 3 < -3) And (rri(11) + rri(0) + rri(1)) > 150) Then
                Amount_of_snow = -1
            Else
                Amount_of_snow = 0
            End If
        Else
            If (((tti(5) + tti(6) + tti(7)) / 3 < -3) And (rri(5) + rri(6) + rri(7)) > 150) Then
                Amount_of_snow = -1
            Else
                Amount_of_snow = 0
            End If
        End If
    End Function

    Public Function Alpes(ByVal X As Single, ByVal Y As Single) As Boolean
        '
        ' Lage innerhalb der Alpenzone (5 bis 16 Grad Ost, 44 bis 48 Grad Nord)
        '
        Alpes = True
        '
        If (X > 16 Or X < 5 Or Y < 44 Or Y >= 48) Then Alpes = False
    End Function
    ''' <summary>
    ''' monname1 holds German and monname2 English abbreviations at indices 0 to 11. Only monname2
    ''' has index 12, for the annual column.
    ''' </summary>
    Friend Sub Monatsname_dll()
        monname1(0) = "Jan"
        monname1(1) = "Feb"
        monname1(2) = "Mar"
        monname1(3) = "Apr"
        monname1(4) = "Mai"
        monname1(5) = "Jun"
        monname1(6) = "Jul"
        monname1(7) = "Aug"
        monname1(8) = "Sep"
        monname1(9) = "Okt"
        monname1(10) = "Nov"
        monname1(11) = "Dez"
        monname2(0) = "Jan"
        monname2(1) = "Feb"
        monname2(2) = "Mar"
        monname2(3) = "Apr"
        monname2(4) = "May"
        monname2(5) = "Jun"
        monname2(6) = "Jul"
        monname2(7) = "Aug"
        monname2(8) = "Sep"
        monname2(9) = "Oct"
        monname2(10) = "Nov"
        monname2(11) = "Dec"
        monname2(12) = "Year"
    End Sub
    ''' <summary>
    ''' Builds an hourly snow depth for one year from ta, ppt, ff and Gh. It then counts snow days
    ''' and sets daily and monthly albedo. It also sets calc_snow_flag, after which SetAlbedoN keeps
    ''' these values unless Fix_Albedo is above -999.
    ''' </summary>
    Public Sub calc_snow()
        '
        ' Schneehoehe und Albedo aus stuendlichen Temperatur-, Wind-, Strahlungs- und Niederschlagsdaten
        '
        Dim mfn(8784) As Single   'Neuschnee
        Dim schm(8784) As Single  'Schmelze
        Dim gtg(8784) As Single
        Dim mon As Int16, hni As Int16, hno As Int16
        Dim mittel As Single, schOx As Single
        Dim SBY As Int16   'Schneetage gesamt gezaehlt
        ' flag fuer Schneehoehe ueber 10 cm am Tag erreicht
        Dim IST As Boolean
        ' letzte Stunde mit Schnee
        Dim schO As Int16
        calc_snow_flag = False
        snowdaysMorning = 0 : snmax = 0
        hni = 0
        For mon = 0 To 11
            For dofm = 0 To DaysPerMonth(mon) - 1
                dofy = dofm + tnr(mon + 1, sy(mon + 1))
                For hi = 0 To 23
                    ' Neuschnee bei Temperaturen unter 0.5 Grad
                    If ta(dofy, hi) < 0.5 And ta(dofy, hi) > -999 And ppt(dofy, hi) > 0 And ppt(dofy, hi) < 100 Then mfn(hni) = ppt(dofy, hi) * 5
                    ' Schmelze durch Temperatur und Wind
                    If ta(dofy, hi) > 0 Then
                        ' Example: ta 2 and ff 3 give 0.0108 * 8.8 * 2, about 0.19. A negative ff
                        ' uses the wind-free factor of 0.095 per degree.
                        If ff(dofy, hi) >= 0 Then schm(hni) = 0.010799136069114472 * (4 + 1.6 * ff(dofy, hi)) * ta(dofy, hi) Else schm(hni) = 0.09503239740820736 * ta(dofy, hi)
                    End If
                    ' Schmelze durch Einstrahlung
                    If Gh(dofy, hi) > 300 And ta(dofy, hi) > -5 Then schm(hni) = schm(hni) + (Gh(dofy, hi) - 300) * 0.0008
                    ' Schmelze durch Regen
                    If ta(dofy, hi) > 0 And ppt(dofy, hi) > 0 Then schm(hni) = schm(hni) + 0.01255 * ppt(dofy, hi) * ta(dofy, hi)
                    ' Melt is scaled by the month's mean global irradiance: 7.5 above 200, 5 above
                    ' 100, otherwise 2.5.
                    If ghi(mon) > 200 Then
                        schm(hni) = schm(hni) * 7.5
                    ElseIf ghi(mon) > 100 Then
                        schm(hni) = schm(hni) * 5
                    Else
                        schm(hni) = schm(hni) * 2.5
                    End If
                    ' A constant melt is added every hour: 0.125 when the day mean is above -5,
                    ' else 0.0625. It only removes snow, because snt is clamped at 0.
                    If taday(dofy) > -5 Then
                        schm(hni) = schm(hni) + (15 / 120)
                    Else
                        schm(hni) = schm(hni) + (7.5 / 120)
                    End If
                    hni = hni + 1
                Next hi
            Next dofm
        Next mon
        ' Schneedecke kumulieren, beginnend ausserhalb des Winters
        snmax = 0
        If latitude < 0 Then  ' Suedhalbkugel
            ' 90 * 24 = 2160 is the first hour of April in a common year. Starting there lets the
            ' later pass from hour 0 read the end-of-year depth in snt(8759) as its preceding
            ' hour.
            hni = tnr(4, sy(mon)) * 24
            For mon = 3 To 11
                For dofm = 0 To DaysPerMonth(mon) - 1
                    dofy = dofm + tnr(mon + 1, sy(mon + 1))
                    IST = False
                    For hi = 0 To 23
                        If hni > 0 Then snt(hni) = snt(hni - 1) + mfn(hni) Else snt(hni) = snt(8759) + mfn(hni)
                        If snt(hni) > 0 Then snt(hni) = snt(hni) - schm(hni)
                        If snt(hni) < 0 Then snt(hni) = 0
                        If ta(dofy, hi) > 0 And snt(hni) > 0 Then gtg(hni) = 0.010799136069114472 * (4 + 1.6 * ff(dofy, hi)) * ta(dofy, hi)
                        If ta(dofy, hi) > 0.5 And snt(hni) > 0 And ppt(dofy, hi) > 0 Then gtg(hni) = gtg(hni) + 0.0125 * ppt(dofy, hi) * ta(dofy, hi)
                        If snt(hni) > 0 Then gtg(hni) = gtg(hni) + 0.1
                        ' A day is counted once when the depth reaches 10 at any hour; IST resets
                        ' at the start of each day.
                        If snt(hni) >= 10 And IST = False Then
                            SBY = SBY + 1
                            IST = True

                        End If
                        ' A morning snow day needs a depth of at least 15 at hour index 5.
                        If hi = 5 And snt(hni) >= 15 Then
                            snowdaysMorning = snowdaysMorning + 1
                        End If
                        If snt(hni) > snmax Then snmax = snt(hni)
                        ' schO keeps the last hour with snow from the first pass only. It seeds
                        ' the hours-since-snowfall count at hour 0.
                        If snt(hni) > 0 Then schO = hni
                        hni = hni + 1
                    Next
                Next dofm
            Next mon
            ' Jan bis Mar
            hni = 0
            For mon = 0 To 2
                For dofm = 0 To DaysPerMonth(mon) - 1
                    dofy = dofm + tnr(mon + 1, sy(mon + 1))
                    IST = False
                    For hi = 0 To 23
                        If hni > 0 Then snt(hni) = snt(hni - 1) + mfn(hni) Else snt(hni) = snt(8759) + mfn(hni)
                        If snt(hni) > 0 Then snt(hni) = snt(hni) - schm(hni)
                        If snt(hni) < 0 Then snt(hni) = 0
                        If ta(dofy, hi) > 0 And snt(hni) > 0 Then gtg(hni) = 0.010799136069114472 * (4 + 1.6 * ff(dofy, hi)) * ta(dofy, hi)
                        If ta(dofy, hi) > 0.5 And snt(hni) > 0 And ppt(dofy, hi) > 0 Then gtg(hni) = gtg(hni) + 0.0125 * ppt(dofy, hi) * ta(dofy, hi)
                        If snt(hni) > 0 Then gtg(hni) = gtg(hni) + 0.1
                        If snt(hni) >= 10 And IST = False Then
                            SBY = SBY + 1
                            IST = True

                        End If
                        If hi = 5 And snt(hni) >= 15 Then
                            snowdaysMorning = snowdaysMorning + 1
                        End If
                        If snt(hni) > snmax Then snmax = snt(hni)
                        hni = hni + 1
                    Next
                Next dofm
            Next mon
        Else      'Nordhalbkugel

            ' 273 * 24 = 6552 is the first hour of October in a common year. The pass from hour 0
            ' then continues from snt(8759).
            hni = tnr(10, sy(mon)) * 24
            For mon = 9 To 11
                For dofm = 0 To DaysPerMonth(mon) - 1
                    dofy = dofm + tnr(mon + 1, sy(mon + 1))
                    IST = False
                    For hi = 0 To 23
                        If hni > 0 Then snt(hni) = snt(hni - 1) + mfn(hni) Else snt(hni) = snt(8759) + mfn(hni)
                        If snt(hni) > 0 Then snt(hni) = snt(hni) - schm(hni)
                        If snt(hni) < 0 Then snt(hni) = 0
                        If ta(dofy, hi) > 0 And snt(hni) > 0 Then gtg(hni) = 0.010799136069114472 * (4 + 1.6 * ff(dofy, hi)) * ta(dofy, hi)
                        If ta(dofy, hi) > 0.5 And snt(hni) > 0 And ppt(dofy, hi) > 0 Then gtg(hni) = gtg(hni) + 0.0125 * ppt(dofy, hi) * ta(dofy, hi)
                        If snt(hni) > 0 Then gtg(hni) = gtg(hni) + 0.1
                        If snt(hni) >= 10 And IST = False Then
                            SBY = SBY + 1
                            IST = True
                        End If
                        If hi = 5 And snt(hni) >= 15 Then
                            snowdaysMorning = snowdaysMorning + 1
                        End If
                        If snt(hni) > snmax Then snmax = snt(hni)
                        If snt(hni) > 0 Then schO = hni
                        hni = hni + 1
                    Next
                Next dofm
            Next mon
            ' Jan bis Sep
            hni = 0
            For mon = 0 To 8
                For dofm = 0 To DaysPerMonth(mon) - 1
                    dofy = dofm + tnr(mon + 1, sy(mon + 1))
                    IST = False
                    For hi = 0 To 23
                        If hni > 0 Then snt(hni) = snt(hni - 1) + mfn(hni) Else snt(hni) = snt(8759) + mfn(hni)
                        If snt(hni) > 0 Then snt(hni) = snt(hni) - schm(hni)
                        If snt(hni) < 0 Then snt(hni) = 0
                        If ta(dofy, hi) > 0 And snt(hni) > 0 Then gtg(hni) = 0.010799136069114472 * (4 + 1.6 * ff(dofy, hi)) * ta(dofy, hi)
                        If ta(dofy, hi) > 0.5 And snt(hni) > 0 And ppt(dofy, hi) > 0 Then gtg(hni) = gtg(hni) + 0.0125 * ppt(dofy, hi) * ta(dofy, hi)
                        If snt(hni) > 0 Then gtg(hni) = gtg(hni) + 0.1
                        If snt(hni) >= 10 And IST = False Then
                            SBY = SBY + 1
                            IST = True

                        End If
                        If hi = 5 And snt(hni) >= 15 Then
                            snowdaysMorning = snowdaysMorning + 1
                        End If
                        If snt(hni) > snmax Then snmax = snt(hni)
                        hni = hni + 1
                    Next
                Next dofm
            Next mon
        End If         'Nord
        ' Mittlere Schneehoehe und Tage seit letztem Schneefall
        calc_snow_flag = True
        hni = 0 : hno = 0 : snowmon(12) = 0
        For mon = 0 To 11
            snowmon(mon) = 0
            For dofm = 0 To DaysPerMonth(mon) - 1
                dofy = dofm + tnr(mon + 1, sy(mon + 1))
                For hi = 0 To 23
                    snowmon(mon) += snt(hni)
                    snta(dofy, hi) = snt(hni)
                    If hni > 0 Then
                        ' hno counts hours since the depth last increased. dsls turns it into
                        ' days, capped at 88.
                        If snt(hni) - snt(hni - 1) > 0 Then hno = 0 Else hno += 1
                    Else
                        If sy(11) = -1 Then
                            hno = 8783 - schO
                        Else
                            hno = 8759 - schO
                        End If
                        If hno > 88 Then hno = 88
                    End If
                    dsls(dofy, hi) = hno / 24
                    If dsls(dofy, hi) > 88 Then dsls(dofy, hi) = 88
                    hni = hni + 1
                Next hi
            Next dofm
            snowmon(mon) = snowmon(mon) / (DaysPerMonth(mon) * 24)
            snowmon(12) += snowmon(mon)
        Next mon
        snowmon(12) = snowmon(12) / 12
        ' This is the same fixed-albedo test as in SetAlbedoN. When it holds without a positive
        ' Fix_Albedo, the existing rhody is kept and only the snow depths change.
        If Fix_Albedo > 0 Or (STyp = 1 And SIndex > 123 And rhody(1) >= 0.04 And rhody(90) > 0.04 And rhody(180) > 0.04) Then
            ' feste Albedo
            If Fix_Albedo > 0 Then
                For dofy = 0 To 365
                    rhody(dofy) = Fix_Albedo
                    If rhody(dofy) > 0.2 Then
                        rhouva(dofy) = 0.19 + (((rhody(dofy) - 0.2) / 0.3) * 0.5)
                    Else
                        rhouva(dofy) = 0.19
                    End If
                    For hi = 0 To 23
                        albedo(dofy, hi) = rhody(dofy)
                    Next
                Next
                For mon = 0 To 12
                    rho(mon) = Fix_Albedo
                Next
            End If
        Else
            ' Albedo aus Schneehoehe und Alter der Schneedecke
            hno = 0 : hni = 0 : rho(12) = 0
            For mon = 0 To 11
                rho(mon) = 0
                dpm = DaysPerMonth(mon)
                For dofm = 0 To dpm - 1
                    dofy = tnr(mon + 1, sy(mon + 1)) + dofm
                    mittel = 0
                    For hi = 0 To 23
                        If snt(hni) = 0 Then
                            albedo(dofy, hi) = 0.2
                        Else
                            ' Albedo rises linearly from 0.2 with no snow to 0.5 at a depth of 50,
                            ' so 25 gives 0.35.
                            If snt(hni) < 50 Then
                                albedo(dofy, hi) = 0.2 + (0.3 * (snt(hni) / 50))
                            Else
                                albedo(dofy, hi) = 0.5
                            End If

                        End If
                        If hni > 0 Then
                            If snt(hni) - snt(hni - 1) > 0 Then hno = 0 Else hno += 1
                        Else
                            hno = 0
                        End If
                        If albedo(dofy, hi) > 0.3 Then
                            If (hno >= 0 And hno <= 239) Then
                                ' The ageing term is about +0.23 right after new snow. It crosses
                                ' zero after about 27 hours and tends to -0.083. It applies only
                                ' up to 239 hours after the last increase.
                                schOx = -0.083 + Math.Exp(-0.049 * hno - 1.156)
                                albedo(dofy, hi) += schOx
                            End If
                        End If
                        mittel += albedo(dofy, hi)
                        hni = hni + 1
                    Next hi
                    rhody(dofy) = mittel / 24
                    If rhody(dofy) > 0.2 Then
                        rhouva(dofy) = 0.19 + (((rhody(dofy) - 0.2) / 0.3) * 0.5)
                    Else
                        rhouva(dofy) = 0.19
                    End If
                    rho(mon) += rhody(dofy)
                Next dofm
                rho(mon) = rho(mon) / dpm
                rho(12) += rho(mon)
            Next mon
            rho(12) = rho(12) / 12
        End If

    End Sub


    ''' <summary>
    ''' Mirrors the sun direction on a plane with azimuth faz and tilt fel; all four inputs are in
    ''' radians. fd(0) and fd(1) return the reflected azimuth and elevation in degrees, and fd(2)
    ''' the cosine of incidence. ra, re and rc are not declared here, so the call also overwrites
    ''' those shared values.
    ''' </summary>
    Public Function reflex(ByVal saz, ByVal sel, ByVal faz, ByVal fel) As mnd_class1.pa2
        '
        ' sel ... Sonnenhoehenwinkel Elevation
        ' ra   ... Reflexionsazimut
        ' re   ... Reflexionselevation
        ' rc   ... Cosinus des Einfallswinkels
        Dim a1 As Single, a2 As Single, a3 As Single, p As Single, a4 As Single, z As Single
        Dim r1 As Single, r2 As Single, r3 As Single
        reflex = New mnd_class1.pa2
        reflex.Initialize()

        a1 = -(Math.Cos(saz) * Math.Cos(sel))
        a2 = -(Math.Sin(saz) * Math.Cos(sel))
        a3 = Math.Sin(sel)
        a4 = Math.Cos(faz) * Math.Sin(fel)
        Dim b1 As Single = Math.Sin(faz) * Math.Sin(fel)
        Dim b2 As Single = -Math.Cos(fel)
        p = a1 * a4 + a2 * b1 + a3 * b2

        rc = -p

        ' The reflection is r = a - 2(a·n)n with p = a·n. The z axis points down in this frame, so
        ' re flips the sign. A horizontal plane returns elevation sel, azimuth saz plus 180
        ' degrees and rc = sin(sel).
        z = -2 * p
        '
        r1 = a1 + z * a4
        r2 = a2 + z * b1
        r3 = a3 + z * b2

        ra = Math.Atan2(r2, r1)
        re = -Math.Asin(r3)

        ra = ra * RDTODG
        re = re * RDTODG
        '
        reflex.fd(0) = ra
        reflex.fd(1) = re
        reflex.fd(2) = rc
    End Function
    Public Function get_hss(ByVal lat, lon, alt, tzone, IZRMX, yearXX, dofy, hi) As Single
        '
        ' IZZone - Zeitzone des Ortes
        ' tnr() - Anzahl der Tage seit dem letzten Tag im Vorjahr
        ' IZRM - Minuten des Zeit- bzw. Winkelbezuges
        '
        Dim i As Int16
        latitude = lat
        longitude = lon
        altitude = alt
        If altitude <= -999 Then altitude = Turbidity.Get_Altitude(latitude, longitude, Nothing)
        If tzone >= -12 Then
            IZZone = tzone
        Else
            IZZone = InterPolation.calc_timezone(datadir, latitude, longitude)
        End If
        yearx = yearXX
        ' Schaltjahr setzen
        If (yearx Mod 4 = 0) And (yearx <> 2100) Then
            For i = 0 To 13
                sy(i) = 1
            Next
        Else
            For i = 0 To 13
                sy(i) = 0
            Next
        End If
        IZRM = IZRMX
        IZRS = IZRM / 60
        ' gib Breite und Laenge in rad
        latrad = latitude * DGTORD
        lonrad = longitude * DGTORD

        DayNrofMonth_dll()

        SetYear(yearx)
        SetLocation()
        SetMeteo()

        SetDay(dofy)
        ' The result below is half the day length in hours: 12/pi times the hour angle at a -0.83
        ' degree horizon. At latitude 0 and declination 0, acos(-0.01449) = 1.5853 rad, about 6.06
        ' h. Without a sunset, the Acos argument leaves -1 to 1 and Math.Acos returns NaN.
        SetHour(hi, True)
        ' Sonnenuntergang mit -0.83 Grad Horizont, in Stunden
        get_hss = 3.819718634 * Math.Acos((Math.Sin(-0.0144862307) - sinphi * sindec) / (cosphi * cosdec))
    End Function
    Public Function get_sunposition(ByVal lat, lon, alt, tzone, IZRMX, yearXX, dofy, hi, shbool) As mnd_class1.pa1
        '
        Dim sunpos As mnd_class1.pa1 = New mnd_class1.pa1
        sunpos.Initialize()
        '
        ' IZZone - Zeitzone des Ortes
        ' tnr() - Anzahl der Tage seit dem letzten Tag im Vorjahr
        ' IZRM - Minuten des Zeit- bzw. Winkelbezuges
        '
        latitude = lat
        longitude = lon
        altitude = alt
        If altitude <= -999 Then altitude = Turbidity.Get_Altitude(latitude, longitude, Nothing)
        If tzone >= -12 Then
            IZZone = tzone
        Else
            IZZone = InterPolation.calc_timezone(datadir, latitude, longitude)
        End If
        yearx = yearXX
        IZRM = IZRMX
        IZRS = IZRM / 60
        ' gib Breite und Laenge in rad
        latrad = latitude * DGTORD
        lonrad = longitude * DGTORD
        SetYear(yearx)

        SetLocation()
        SetMeteo()

        SetDay(dofy)
        SetHour(hi, shbool)
        '
        sunpos.fd(0) = hs
        sunpos.fd(1) = azs
        Return sunpos
    End Function

End Module
