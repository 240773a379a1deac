Imports System.Math
Imports System.String
Imports System.Convert

Partial Module mngen

#Region "Variables"

#End Region

#Region "Longwave radiation"
    ''' <summary>
    ''' Fills the hourly, daily, monthly and annual longwave arrays month by month. Hourly values
    ''' are either computed or set to -999. A daily mean needs at least 19 valid hours. A monthly
    ''' mean needs more than 18 valid hours per day of the month on average. The annual value is the
    ''' plain mean of the 12 monthly means, not weighted by days.
    ''' </summary>
    Public Sub LWaveGen()
        Dim c1, c2, c3 As Single
        Dim svc1, svc2 As Single
        Dim number, cntnsl As Short
        ' Row layout matches AVGA: row 0 is the day before the month, rows 1..number are the days,
        ' row number+1 is the day after. These rows are not cleared between months or days, so a
        ' day with no high-sun hour keeps older values.
        Dim ircs(32), ircsbk(32) As Short
        ' 33 rows (0..32) hold up to 31 days plus the two padding rows.
        Dim AVGA(32, 23), AVGAbk(32, 23) As Single

        Dim minvl, maxvr As Single
        Dim smly, korva, korvp As Single

        Dim Rnsl, Rnsr As Single
        Dim Rnsbkl, Rnsbkr As Single
        ' ----Variables for savin Irdmon, Irvmon, Irumon and Rbilmon as monthly averages-----
        Dim Waermon, cntm, cntsl, month As Short

        ' Index 12 is the annual accumulator. It must start at 0 because months are added with +=
        ' and divided by 12 at the end.
        rbilmon(12) = 0                         ' Monthly average of longwave net radiation
        irdmon(12) = 0                          ' Monthly average of downwelling longwave radiation
        irvmon(12) = 0                          ' Monthly average of upwelling longwave incident radiation
        irumon(12) = 0                          ' Monthly average of upwelling longwave radiation
        tsi(12) = 0                             ' Monthly average of screen temperature
        tskymon(12) = 0

        ' Begin of the calculation of incoming longwave radiation.
        ' Waermon = loop index for calculation of montly average values of downward- and rad.
        ' number = number of days in the month.

        ' (Waermon) is number of month
        ' *************************************************************
        For Waermon = 0 To 11 Step 1          ' Waermon = index of current month (begin with month 0 !)
            month = Waermon
            number = DaysPerMonth(Waermon)

            ' (number) = number of days in a month, dofy = day of year, dofm = day of month
            ' *************************************************************
            For dofm = 0 To number - 1

                dofy = dofm + tnr(Waermon + 1, CInt(sy(Waermon + 1))) ' Call the beginning of the month in a variable dofy
                cntnsl = 0                                            ' Counter in a day for high sun.

                Declination(dofy)
                ' *************************************************************
                For hi = 0 To 23 Step 1
                    ' The high-sun test below groups as hs > 0.0873 Or (latitude > 60 And hs >
                    ' 0.01), since And binds tighter than Or.
                    Sonnenwinkel(hi, True)
                    ' *************************************************************
                    If hs > 0.0873 Or latitude > 60 And hs > 0.01 Then
                        cntnsl = cntnsl + 1                          ' Counter for high sun

                        ' Gh (or Gkh) is divided by the extraterrestrial irradiation (I0),
                        ' the height of the Sun (sinhs) and sunpart.

                        If Gh(dofy, hi) <> -999 Then
                            If SHF Then                              ' If SHF, AVGA is calculated from Gkh
                                AVGA(dofm + 1, hi) = Gkh(dofy, hi) / (I0(dofy) * sinhs * sunpart)
                            Else                                     ' else AVGA is calculated from Gh.
                                AVGA(dofm + 1, hi) = Gh(dofy, hi) / (I0(dofy) * sinhs * sunpart)
                            End If

                            ' Both arrays get -999 together when Gh is missing, and the
                            ' interpolation then carries that -999 into neighbouring hours.
                            AVGAbk(dofm + 1, hi) = Gh(dofy, hi) / (I0(dofy) * sinhs * sunpart) ' AVGAbk always from Gh
                        Else
                            AVGA(dofm + 1, hi) = -999
                            AVGAbk(dofm + 1, hi) = -999
                        End If


                        '
                        ' dofm is day of month. ircs is "Line corresponding to first high sun hour value".
                        ' hi is hour of the day.
                        ' *************************************************************
                        If cntnsl = 1 Then                           ' first record with high sun
                            ircs(dofm + 1) = hi             ' Line that corresponds to the first high sun hour
                        End If                                         ' An additional array is needed to store the last record,
                        ' as it is not known if sun is high at the next day.
                        ircsbk(dofm + 1) = hi

                    End If
                Next
                ' *************************************************************
            Next
            ' *************************************************************
            ' Values for the day before the first and the day after the last day of the month.
            ircsbk(0) = ircsbk(1)
            ' Neighbouring months are not loaded into AVGA, so the padding rows copy the first and
            ' last day of this month.
            ircs(number + 1) = ircs(number)
            AVGA(0, ircsbk(0)) = AVGA(1, ircs(1))
            AVGA(number + 1, ircs(number + 1)) = AVGA(number, ircs(number))
            AVGAbk(0, ircsbk(0)) = AVGAbk(1, ircs(1))
            AVGAbk(number + 1, ircs(number + 1)) = AVGAbk(number, ircs(number))

            For dofm = 0 To number - 1
                dofy = dofm + tnr(Waermon + 1, CInt(sy(Waermon + 1))) ' Call the beginning of the month in a variable dofy
                AVGA(0, ircsbk(0)) = AVGA(1, ircs(1))
                AVGA(number + 1, ircs(number + 1)) = AVGA(number, ircs(number))
                AVGAbk(0, ircsbk(0)) = AVGAbk(1, ircs(1))
                AVGAbk(number + 1, ircs(number + 1)) = AVGAbk(number, ircs(number))

                ' Endpoints are read before the hour loop. The loop only rewrites hours before
                ' ircs or after ircsbk, so these high-sun entries stay unchanged.
                svc1 = AVGA(dofm + 1, ircs(dofm + 1))
                svc2 = AVGA(dofm + 1, ircsbk(dofm + 1))
                Rnsl = AVGA(dofm - 1 + 1, ircsbk(dofm - 1 + 1))
                Rnsr = AVGA(dofm + 1 + 1, ircs(dofm + 1 + 1))
                korva = AVGAbk(dofm + 1, ircs(dofm + 1))
                korvp = AVGAbk(dofm + 1, ircsbk(dofm + 1))
                Rnsbkr = AVGAbk(dofm + 1 + 1, ircs(dofm + 1 + 1))
                Rnsbkl = AVGAbk(dofm - 1 + 1, ircsbk(dofm - 1 + 1))

                ' ********************************************************
                For hi = 0 To 23 Step 1
                    '*****************************************************************************
                    '             Interpolation for hours without high sun
                    '*****************************************************************************
                    ' Rnsl = AVGA() at the last high sun hour of the day before,
                    ' Rnsr = AVGA() at the first high sun hour of the next day,
                    ' svc1 = AVGA() at the first high sun hour of the current day,
                    ' svc2 = AVGA() at the last high sun hour of the current day,
                    ' Rnsbkl = AVGAbk() at the last high sun hour of the day before,
                    ' Rnsbkr = AVGAbk() at the first high sun hour of the next day,
                    ' korva = AVGAbk() at the first high sun hour of the current day,
                    ' korvp = AVGAbk() at the last high sun hour of the current day.
                    '*****************************************************************************
                    If hi < ircs(dofm + 1) Then
                        If Rnsl = -999 Or svc1 = -999 Then
                            AVGA(dofm + 1, hi) = -999
                            AVGAbk(dofm + 1, hi) = -999
                        Else
                            ' Linear interpolation across the night from the previous day's last
                            ' high-sun hour to today's first one. "/" is floating division here.
                            ' Example: ircsbk(previous)=17, ircs=7, hi=3 gives fraction
                            ' (24-17+3)/(24-17+7) = 10/14.
                            AVGA(dofm + 1, hi) = Round((svc1 - Rnsl) * ((24 - ircsbk(dofm - 1 + 1) + hi) / (24 - ircsbk(dofm - 1 + 1) + ircs(dofm + 1))) + Rnsl, 3)
                            AVGAbk(dofm + 1, hi) = Round((korva - Rnsbkl) * ((24 - ircsbk(dofm - 1 + 1) + hi) / (24 - ircsbk(dofm - 1 + 1) + ircs(dofm + 1))) + Rnsbkl, 3)

                        End If
                    End If
                    If hi > ircsbk(dofm + 1) Then
                        If svc2 = -999 Or Rnsr = -999 Then
                            AVGA(dofm + 1, hi) = -999
                            AVGAbk(dofm + 1, hi) = -999
                        Else
                            ' Same interpolation from today's last high-sun hour toward the next
                            ' day's first. Example: ircsbk=17, next ircs=7, hi=20 gives fraction
                            ' 3/14.
                            AVGA(dofm + 1, hi) = Round((Rnsr - svc2) * ((hi - ircsbk(dofm + 1)) / (24 - ircsbk(dofm + 1) + ircs(dofm + 1 + 1))) + svc2, 3)
                            AVGAbk(dofm + 1, hi) = Round((Rnsbkr - korvp) * ((hi - ircsbk(dofm + 1)) / (24 - ircsbk(dofm + 1) + ircs(dofm + 1 + 1))) + korvp, 3)
                        End If
                    End If
                    ' ktx contains AVGA, kty contains AVGAbk, both by day of year.
                    ktx(dofy, hi) = AVGA(dofm + 1, hi)
                    kty(dofy, hi) = AVGAbk(dofm + 1, hi)
                    ' *************************************************************
                Next
                ' *************************************************************
            Next
            ' ********************************************************
            ' Begin of the longwave radiation calculations.

            tsi(Waermon) = 0                        ' Set all values empty for next month
            tskymon(Waermon) = 0
            irumon(Waermon) = 0
            irvmon(Waermon) = 0
            rbilmon(Waermon) = 0
            irdmon(Waermon) = 0
            cntm = 0                                ' Counter for monthly averages of Ir

            For dofm = 0 To number - 1
                dofy = dofm + tnr(Waermon + 1, CInt(sy(Waermon + 1)))
                ' Daily sums also use +=, so they must start at 0 for each day.
                irudy(dofy) = 0                     ' Clear the values for next day
                irddy(dofy) = 0
                irvdy(dofy) = 0
                rbildy(dofy) = 0
                cntsl = 0
                ' ********************************************************
                For hi = 0 To 23 Step 1
                    If ta(dofy, hi) <> -999 Then
                        ' An hour is computed only if Gh, bew, td and the interpolated ktx are all
                        ' present. Otherwise every output of the hour is set to -999.
                        If Gh(dofy, hi) <> -999 And bew(dofy, hi) > -1 And td(dofy, hi) > -100 And ktx(dofy, hi) > -999 Then

                            ' Stefan–Boltzmann with 5.67e-8 W/m²K⁴. Example: ta = 20 °C gives
                            ' 293.15^4 * 5.67e-8 ≈ 418.7 W/m².
                            c1 = 0.0000000567 * Pow((ta(dofy, hi) + 273.15), 4) ' Emission of the air
                            If Gh(dofy, hi) > 0 Then
                                ' Formattyp 96 uses factor 0.02 instead of 0.015 and also skips
                                ' the snow correction below.
                                If Formattyp <> 96 Then
                                    If ff(dofy, hi) > 0 Then                   ' Surface temperature for day
                                        ' Example: ta=20, rhody=0.2, Gh=500, ff=2 gives (6 - 0.7)
                                        ' * exp(-0.18) ≈ 4.4, so tsurf ≈ 24.4. Exp(-0.27) equals
                                        ' the ff term at ff = 3.
                                        tsurf(dofy, hi) = ta(dofy, hi) + (0.015 * (1 - rhody(dofy)) * Gh(dofy, hi) - 0.7) * System.Math.Exp(-0.09 * ff(dofy, hi))
                                    Else
                                        tsurf(dofy, hi) = ta(dofy, hi) + (0.015 * (1 - rhody(dofy)) * Gh(dofy, hi) - 0.7) * System.Math.Exp(-0.27)
                                    End If
                                Else
                                    If ff(dofy, hi) > 0 Then                   ' Surface temperature for day
                                        tsurf(dofy, hi) = ta(dofy, hi) + (0.02 * (1 - rhody(dofy)) * Gh(dofy, hi) - 0.7) * System.Math.Exp(-0.09 * ff(dofy, hi))
                                    Else
                                        tsurf(dofy, hi) = ta(dofy, hi) + (0.02 * (1 - rhody(dofy)) * Gh(dofy, hi) - 0.7) * System.Math.Exp(-0.27)
                                    End If
                                End If
                            Else                                               ' for all other conditions
                                If ff(dofy, hi) > 0 Then                       ' Surface temperature for night
                                    ' Night offset depends only on bew. Example: bew=0 gives -4.7,
                                    ' bew=8 gives about -3.75, both damped by wind. Exp(-0.436)
                                    ' equals the ff term at ff = 2.
                                    tsurf(dofy, hi) = ta(dofy, hi) + (0.0006 * Pow(bew(dofy, hi), 3) - 0.037 * Pow(bew(dofy, hi), 2) + 0.376 * bew(dofy, hi) - 4.7) * System.Math.Exp(-0.218 * ff(dofy, hi))
                                Else
                                    tsurf(dofy, hi) = ta(dofy, hi) + (0.0006 * Pow(bew(dofy, hi), 3) - 0.037 * Pow(bew(dofy, hi), 2) + 0.376 * bew(dofy, hi) - 4.7) * System.Math.Exp(-0.436)
                                End If
                            End If

                            ' Correct the surface temperature as necessary. while snow.
                            If Formattyp <> 96 Then
                                ' Surface temperature is capped at 0 °C when snow is present (snta
                                ' > 0), or, without snow calculation, when the month's tti is
                                ' below -3.
                                If calc_snow_flag = True Then
                                    If snta(dofy, hi) > 0 Then             ' Si calc_snow_flag est actif
                                        If tsurf(dofy, hi) > 0 Then
                                            tsurf(dofy, hi) = 0
                                        End If
                                    End If
                                Else
                                    If tti(Waermon) < -3 Then
                                        If tsurf(dofy, hi) > 0 Then
                                            tsurf(dofy, hi) = 0
                                        End If
                                    End If
                                End If
                            End If

                            ' No surface emissivity factor is applied.
                            iru(dofy, hi) = 0.0000000567 * Pow(tsurf(dofy, hi) + 273.15, 4)

                            ' svc1 is reused here. This is harmless because it is reassigned per
                            ' day before interpolation.
                            svc1 = ep(td(dofy, hi))

                            ' Log needs 100*svc1 > 0. Imported ird is kept only for STyp 6 with
                            ' imp_ld and a positive value.
                            If Not (STyp = 6 And imp_ld And ird(dofy, hi) > 0) Then
                                ird(dofy, hi) = 0.0000000567 * Pow((94 + 12.6 * Log(100 * svc1) - 13 * ktx(dofy, hi) + 0.341 * (ta(dofy, hi) + 273.15)), 4)
                            End If

                            ' Net balance includes absorbed shortwave Gh*(1-rhody).
                            rbil(dofy, hi) = ird(dofy, hi) - iru(dofy, hi) + Gh(dofy, hi) * (1 - rhody(dofy))

                            ' Calculate irv
                            smly = ird(dofy, hi) * 0.5 + 0.031 * (1 - bew(dofy, hi) / 8 * (0.7067 + 0.00822 * ta(dofy, hi))) * c1
                            ' Inverts Stefan–Boltzmann. Example: ird = 300 W/m² gives ≈ 269.7 K,
                            ' i.e. about -3.4 °C.
                            tsky(dofy, hi) = Pow(ird(dofy, hi) / 0.0000000567, 0.25) - 273.15
                            irv(dofy, hi) = smly + 0.5 * iru(dofy, hi)     ' mnd8.4.2
                            ' For STyp 1 a positive existing ehx is kept. Otherwise it is
                            ' recomputed.
                            If Not (STyp = 1 And ehx(dofy, hi) > 0) Then
                                ehx(dofy, hi) = (1 - 0.84 * bew(dofy, hi) / 8) * (0.75 + 0.005 * td(dofy, hi)) + 0.84 * bew(dofy, hi) / 8 ' Sky emissivity
                            End If

                            ' Calculate values for irdmon, irumon, irvmon and rbilmon

                            ' mnd8.4.2 ************************************************

                            irdmon(Waermon) += ird(dofy, hi)
                            irumon(Waermon) += iru(dofy, hi)
                            irvmon(Waermon) += irv(dofy, hi)
                            rbilmon(Waermon) += rbil(dofy, hi)
                            tsi(Waermon) += tsurf(dofy, hi)

                            ' *********************************************************
                            cntm += 1                             ' counter for montly averages of Ir

                            ' mnd8.4.2 ************************************************
                            ' All calculations in the loop are done with 1 hour resolution.
                            ' We need to summ all ird(), iru() and rbil() values to compute an daily average
                            irddy(dofy) += ird(dofy, hi)
                            irudy(dofy) += iru(dofy, hi)
                            irvdy(dofy) += irv(dofy, hi)
                            rbildy(dofy) += rbil(dofy, hi)       ' add up all rild values for the day
                            ' tskymon is summed per valid hour and divided by the monthly count
                            ' cntm, not by the daily counts.
                            tskymon(Waermon) += tsky(dofy, hi)
                            cntsl += 1                           ' counter for the Values / day

                        Else
                            ird(dofy, hi) = -999
                            irv(dofy, hi) = -999
                            iru(dofy, hi) = -999
                            rbil(dofy, hi) = -999
                            tsurf(dofy, hi) = -999
                            tsky(dofy, hi) = -999                  ' Skytemp. has not been calculated here
                        End If
                    Else
                        ird(dofy, hi) = -999
                        irv(dofy, hi) = -999
                        iru(dofy, hi) = -999
                        rbil(dofy, hi) = -999
                        tsurf(dofy, hi) = -999
                        tsky(dofy, hi) = -999                      ' Skytemp. has not been calculated here
                    End If
                Next
                ' *****************************************************************
                ' Calculate the daymean of all calculated terms
                If cntsl > 18 Then
                    ' Reached only with at least 19 valid hours. tsky gets no daily mean.
                    irddy(dofy) /= cntsl
                    irudy(dofy) /= cntsl
                    irvdy(dofy) /= cntsl
                    rbildy(dofy) /= cntsl

                Else                                  ' Ird, Iru, Irv and Rbil can't be calculated.
                    irddy(dofy) = -999                ' Values has not been calculated here
                    irudy(dofy) = -999
                    irvdy(dofy) = -999
                    rbildy(dofy) = -999               ' True radiant budget
                End If
            Next

            ' Calculate Monthly average values of Id, Iv, Iu and Rbil and check if enough values
            If cntm > number * 18 Then
                ' Example: a 30-day month needs more than 540 valid hours out of 720.
                irdmon(Waermon) /= cntm
                irumon(Waermon) /= cntm
                irvmon(Waermon) /= cntm
                rbilmon(Waermon) /= cntm
                tsi(Waermon) /= cntm
                tskymon(Waermon) /= cntm

                ' Once any month fails, the annual values stay -999 for the rest of the year,
                ' because later months skip adding.
                If irdmon(12) <> -999 Then
                    irdmon(12) += irdmon(Waermon)
                End If
                If irvmon(12) <> -999 Then
                    irvmon(12) += irvmon(Waermon)
                End If
                If irumon(12) <> -999 Then
                    irumon(12) += irumon(Waermon)
                End If
                If rbilmon(12) <> -999 Then
                    rbilmon(12) += rbilmon(Waermon)
                End If
                If tsi(12) <> -999 Then
                    tsi(12) += tsi(Waermon)
                End If
                If tskymon(12) <> -999 Then
                    tskymon(12) += tskymon(Waermon)
                End If

            Else
                irdmon(Waermon) = -999
                irvmon(Waermon) = -999
                irumon(Waermon) = -999
                rbilmon(Waermon) = -999
                tsi(Waermon) = -999
                tskymon(Waermon) = -999
                ' One failed month invalidates the annual value for every quantity.
                irumon(12) = -999
                irvmon(12) = -999
                irdmon(12) = -999
                rbilmon(12) = -999
                tsi(12) = -999
                tskymon(12) = -999

            End If
        Next
        ' End of loop for month
        ' *************************************************
        ' Calculate the year mean of monthly values
        If tsi(12) <> -999 Then
            ' Divides by 12, so the annual value is valid only if all 12 months passed.
            tsi(12) /= 12
        End If
        If tskymon(12) <> -999 Then
            tskymon(12) /= 12
        End If

        If irdmon(12) <> -999 Then
            irdmon(12) /= 12
        End If
        If irvmon(12) <> -999 Then
            irvmon(12) /= 12
        End If
        If irumon(12) <> -999 Then
            irumon(12) /= 12
        End If
        If rbilmon(12) <> -999 Then
            rbilmon(12) /= 12
        End If
    End Sub

#End Region
End Module
