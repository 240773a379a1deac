' Splits minute global horizontal irradiance into beam and diffuse parts with a DirInt-based
' model, derives tilted-plane values and a cloud estimate in eighths, and averages them into
' monthly and annual means. The other routines rescale a row of extreme values, estimate hourly
' PAR and build hourly monthly means. All routines work on module-level arrays and sun-position
' state: Sonne.SetDay and Sonne.SetHour run before sinhs, hs and ws are read, and par_model needs
' dofy and hi set by its caller. Index 12 of each monthly array holds the annual figure.
Imports System.Math

Partial Module mngen

   ''' <summary>
   ''' Each hour takes two passes: the first fills dhmi and beammin for all 60 minutes, and the
   ''' second derives beam, cloud and tilted values from them and adds them to the month sums.
   ''' Minutes with sinhs not above zero are skipped, so they count as zero in the means.
   ''' </summary>
   Public Sub diffuse_dirint()
      'Berechnungen zur Zerlegung der Globalstrahlung auf Basis MN22

      Dim mon, mi As Int16
      Dim k As Single
      Dim i, dmp, bmp As Single
      Dim dmin As Single = -999
      Dim GHmin() As Single = New Single(2) {}
      Dim Zsin() As Single = New Single(2) {}
      Dim bkr As Single
      Dim beammin(,) As Single
      ' Indexed by day 0..365 and minute of day 0..1439, so a leap day fits.
      ReDim beammin(365, 1439)
      Dim AzE, DAz As Single


      ' The annual slots are cleared before the month loop because each month's mean is added to
      ' them.
      DhMonth(12) = 0
      BmMonth(12) = 0
      gkmonth(12) = 0
      DkMonth(12) = 0

      If SHF Then
         dhhmonth(12) = 0
         BmhMonth(12) = 0
         ghhmonth(12) = 0
      End If

      Try
         For mon = 0 To 11
            DhMonth(mon) = 0
            BmMonth(mon) = 0
            gkmonth(mon) = 0
            DkMonth(mon) = 0
            If SHF Then
               dhhmonth(mon) = 0
               BmhMonth(mon) = 0
               ghhmonth(mon) = 0
            End If

            dpm = Sonne.DaysPerMonth(mon)


            For dofm = 0 To (dpm - 1)
               dofy = dofm + tnr(mon + 1, sy(mon + 1))

               Sonne.SetDay(dofy)
               k = Sonne.I0(dofy)

               For hi = 0 To 23
                  bkr = 0
                  For mi = 0 To 59
                     Sonne.SetHour(hi + mi / 60.0, False)

                     If sinhs > 0 Then
                        ' The previous and next minutes feed DirInt_min; at minute 0 and minute
                        ' 1439 the current minute stands in for the missing neighbour, so lookups
                        ' stay inside the day.
                        If hi * 60 + mi - 1 >= 0 Then
                           GHmin(0) = ghmi(dofy, hi * 60 + mi - 1)
                        Else
                           GHmin(0) = ghmi(dofy, hi * 60 + mi)
                        End If

                        GHmin(1) = ghmi(dofy, hi * 60 + mi)

                        If hi * 60 + mi + 1 < 1440 Then
                           GHmin(2) = ghmi(dofy, hi * 60 + mi + 1)
                        Else
                           GHmin(2) = ghmi(dofy, hi * 60 + mi)
                        End If

                        Zs = Acos(sinhs)
                        Zsin(0) = Zs
                        Zsin(1) = Zs
                        Zsin(2) = Zs

                        If ghmi(dofy, hi * 60 + mi) > 0 Then
                           dmp = DirInt_min(GHmin(0), GHmin(1), GHmin(2), Zsin(0), Zsin(1), Zsin(2), dmin, k)
                           ' Diffuse is the global left over after the beam is projected onto the
                           ' horizontal.
                           dhmi(dofy, hi * 60 + mi) = GHmin(1) - dmp * sinhs

                           If dmp > 0 Then
                              ' Caps the beam with a limit from the hourly Gcs and gdif arrays.
                              ' Example: Gcs 800, gdif 100 and sinhs 0.5 give bmp 1820. With
                              ' global 600 the leftover diffuse of -310 is below 30, so bmp drops
                              ' to (600-30)/0.5 = 1140. Any larger dmp is clamped, which leaves
                              ' diffuse at exactly 0.3 times gdif.
                              bmp = 1.3 * (Gcs(dofy, hi) - gdif(dofy, hi)) / sinhs
                              If ghmi(dofy, hi * 60 + mi) - bmp * sinhs < gdif(dofy, hi) * 0.3 Then
                                 If (gdif(dofy, hi) * 0.3) < ghmi(dofy, hi * 60 + mi) Then
                                    bmp = (ghmi(dofy, hi * 60 + mi) - gdif(dofy, hi) * 0.3) / sinhs
                                 Else
                                    ' A global at or below 0.3 times gdif leaves no room for beam.
                                    bmp = 0.0
                                 End If
                              End If

                              If dmp > bmp Then
                                 dmp = bmp
                                 dhmi(dofy, hi * 60 + mi) = ghmi(dofy, hi * 60 + mi) - dmp * sinhs
                              End If
                           End If

                           beammin(dofy, hi * 60 + mi) = dmp
                        Else
                           dhmi(dofy, hi * 60 + mi) = 0
                           gkmi(dofy, hi * 60 + mi) = 0
                           dkmi(dofy, hi * 60 + mi) = 0
                           beammin(dofy, hi * 60 + mi) = 0
                        End If

                        bkr = bkr + dhmi(dofy, hi * 60 + mi)
                     End If


                  Next

                  bkr = bkr / 60

                  For mi = 0 To 59
                     Sonne.SetHour(hi + mi / 60.0, False)

                     If sinhs > 0 Then
                        If sinhs > 0.01 Then
                           ' Beam normal is recomputed from the stored split. For sinhs up to 0.01
                           ' it is zero, which avoids huge values from a tiny divisor.
                           dmp = (ghmi(dofy, hi * 60 + mi) - dhmi(dofy, hi * 60 + mi)) / sinhs
                        Else
                           dmp = 0
                        End If

                        If ghmi(dofy, hi * 60 + mi) > 0 Then
                           ' Divides this minute's beam fraction by the hourly clear-sky beam
                           ' fraction, then scales by 1.15. Example: diffuse share 0.5 and
                           ' gdif/Gcs 0.2 give 0.5/0.8*1.15 = 0.719, and 8*Sqrt(0.281/0.825) =
                           ' 4.67 rounds to 5.
                           Dim kt As Single = (1 - (dhmi(dofy, hi * 60 + mi) / ghmi(dofy, hi * 60 + mi))) / (1 - (gdif(dofy, hi) / Gcs(dofy, hi)))
                           kt = kt * 1.15


                           If kt < 1 Then
                              bemi(dofy, hi * 60 + mi) = Round(8 * Sqrt((1 - kt) / 0.825), 0)
                           Else
                              bemi(dofy, hi * 60 + mi) = 0
                           End If

                           ' A negative kt yields more than 8 (kt -0.5 gives 11), so the value is
                           ' clamped to 0..8.
                           If bemi(dofy, hi * 60 + mi) > 8 Then bemi(dofy, hi * 60 + mi) = 8
                           If bemi(dofy, hi * 60 + mi) < 0 Then bemi(dofy, hi * 60 + mi) = 0

                           ' Tilted values are computed for an inclined plane, or for a horizontal
                           ' plane when SHF is set; otherwise tilted equals horizontal.
                           If FlNeigDeg > 0 Or (FlNeigDeg = 0 And SHF) Then
                              Dim cosazs As Single

                              If Cos(hs) > 0 Then
                                 ' Solar azimuth cosine from latitude, declination and hour-angle
                                 ' terms. It is forced to -1 when Cos(hs) is not positive and held
                                 ' inside [-1, 1] so Acos stays defined. The sign of ws picks the
                                 ' side of noon.
                                 cosazs = (sinPhicosDec * Cos(ws) - CosPhiSinDec) / Cos(hs)
                              Else
                                 cosazs = -1
                              End If

                              If cosazs > 1 Then cosazs = 1
                              If cosazs < -1 Then cosazs = -1

                              Azs = Sign(ws) * Acos(cosazs)

                              ' The globals gkmin and dkmin are read right after this call, before
                              ' the next minute overwrites them.
                              Tilt_minute_Perez(ghmi(dofy, hi * 60 + mi), dhmi(dofy, hi * 60 + mi), beammin(dofy, hi * 60 + mi), SHF, rhody(dofy), hi + mi / 60.0)

                              gkmi(dofy, hi * 60 + mi) = gkmin
                              dkmi(dofy, hi * 60 + mi) = dkmin
                           Else
                              gkmi(dofy, hi * 60 + mi) = ghmi(dofy, hi * 60 + mi)
                              dkmi(dofy, hi * 60 + mi) = dhmi(dofy, hi * 60 + mi)
                           End If

                           ' With SHF, the horizontal minute arrays are overwritten with
                           ' globaldefinitions.ghmin and dhmin, so later readers of ghmi and dhmi
                           ' see these values.
                           If SHF Then
                              ghmi(dofy, hi * 60 + mi) = globaldefinitions.ghmin
                              dhmi(dofy, hi * 60 + mi) = dhmin
                           End If
                        Else
                           dhmi(dofy, hi * 60 + mi) = 0
                           gkmi(dofy, hi * 60 + mi) = 0
                           dkmi(dofy, hi * 60 + mi) = 0
                           dmp = 0
                        End If

                        ' The sums cover only sunlit minutes but are divided below by every minute
                        ' of the month, which gives a 24-hour mean. BmMonth sums beam normal, not
                        ' horizontal beam.
                        DhMonth(mon) += dhmi(dofy, hi * 60 + mi)
                        BmMonth(mon) += dmp
                        gkmonth(mon) += gkmi(dofy, hi * 60 + mi)
                        DkMonth(mon) += dkmi(dofy, hi * 60 + mi)

                        If SHF Then
                           dhhmonth(mon) += dhmi(dofy, hi * 60 + mi)
                           ghhmonth(mon) += ghmi(dofy, hi * 60 + mi)
                           BmhMonth(mon) += bnmin
                        End If

                        bkr += dhmi(dofy, hi * 60 + mi)
                     End If
                  Next

               Next

            Next ' Ende dofm loop

            ' Example: a 30-day month divides by 43200 minutes.
            DhMonth(mon) = DhMonth(mon) / (dpm * 24 * 60)
            gkmonth(mon) = gkmonth(mon) / (dpm * 24 * 60)
            DkMonth(mon) = DkMonth(mon) / (dpm * 24 * 60)
            BmMonth(mon) = BmMonth(mon) / (dpm * 24 * 60)

            If SHF Then
               dhhmonth(mon) = dhhmonth(mon) / (dpm * 24 * 60)
               BmhMonth(mon) = BmhMonth(mon) / (dpm * 24 * 60)
               ghhmonth(mon) = ghhmonth(mon) / (dpm * 24 * 60)
            End If

            gkmonth(12) = gkmonth(12) + gkmonth(mon)
            DkMonth(12) = DkMonth(12) + DkMonth(mon)
            DhMonth(12) = DhMonth(12) + DhMonth(mon)
            BmMonth(12) = BmMonth(12) + BmMonth(mon)

            If SHF Then
               dhhmonth(12) = dhhmonth(12) + dhhmonth(mon)
               BmhMonth(12) = BmhMonth(12) + BmhMonth(mon)
               ghhmonth(12) = ghhmonth(12) + ghhmonth(mon)
            End If

         Next 'mon

         ' mon is 12 after the loop, so these lines turn the annual sums into the unweighted
         ' average of the twelve monthly means.
         DhMonth(mon) = DhMonth(mon) / 12
         gkmonth(mon) = gkmonth(mon) / 12
         DkMonth(mon) = DkMonth(mon) / 12
         BmMonth(mon) = BmMonth(mon) / 12

         If SHF Then
            dhhmonth(mon) = dhhmonth(mon) / 12
            BmhMonth(mon) = BmhMonth(mon) / 12
            ghhmonth(mon) = ghhmonth(mon) / 12
         End If

      Catch ex As Exception
         ' Rethrown as a plain Exception that carries only the message text.
         Dim strText As String = ex.Message
         Throw New Exception(strText)
      End Try

   End Sub          ' end dirint


   ''' <summary>
   ''' Fills the mean, minimum, maximum and two further extremes for twelve columns from the flat
   ''' rdt row, then shifts each set so its mean matches tdi.
   ''' </summary>
   Public Sub td_minmax()
      Dim rowstart As String = CLng(rdt(0))
      Dim coli As Int16

      'read TD data for minimum and maximum values of all parameters

      For coli = 0 To 11
         ' Each column's block of five values starts at 25 + 26 * coli, so column 1 reads rdt(51)
         ' through rdt(55).
         dpmm(coli) = rdt(25 + coli * 26)
         ' After these three lines dpmm(coli) always equals tdi(coli). dtti is the offset that
         ' does this, and it shifts the four extremes below by the same amount. Example: rdt 12
         ' and tdi 10 give dtti 2, mean 10, and a minimum of 5 becomes 3.
         dtti = dpmm(coli) - tdi(coli)
         dpmm(coli) = dpmm(coli) - dtti

         dpmi(coli) = rdt(26 + coli * 26) - dtti
         dpmx(coli) = rdt(27 + coli * 26) - dtti
         dpmmi(coli) = rdt(28 + coli * 26) - dtti
         dpmmx(coli) = rdt(29 + coli * 26) - dtti
      Next
   End Sub

   ''' <summary>
   ''' Estimates PAR for the current dofy and hi. Clearness f = Gh / (I0 * sinhs), capped at 1,
   ''' feeds the factor (1.832 - 0.191 ln f + 0.099 sinhs) / 4.6. Example: Gh 400, f 0.5 and sinhs
   ''' 0.5 give 2.014 / 4.6 = 0.438, so ghpar is about 175.
   ''' </summary>
   Public Sub par_model()
      Dim ghfc(), albedo, f, xf As Single
      Dim albedom As Single = 0.13

      ' When sinhs is at or below 0.001 the result is zero, which also keeps the divisor away from
      ' zero.
      If sinhs > 0.001 Then
         f = Gh(dofy, hi) / (Sonne.I0(dofy) * sinhs)
         If f > 1 Then f = 1

         ' For a tilted plane or SHF the tilted hourly global Gkh is used. In horizon mode without
         ' SHF, Gknh is used instead, though the positivity test still checks Gkh.
         If (SHF Or FlNeigDeg > 0) Then
            ' f must be positive because Log is undefined at zero or below.
            If (Gkh(dofy, hi) > 0 And f > 0) Then
               If HorizonMode Then
                  If SHF Then
                     ghpar(dofy, hi) = Gkh(dofy, hi) * (1.832 - 0.191 * Log(f) + 0.099 * sinhs) / 4.6
                  Else
                     ghpar(dofy, hi) = Gknh(dofy, hi) * (1.832 - 0.191 * Log(f) + 0.099 * sinhs) / 4.6
                  End If
               Else
                  ghpar(dofy, hi) = Gkh(dofy, hi) * (1.832 - 0.191 * Log(f) + 0.099 * sinhs) / 4.6
               End If

            Else
               If Gh(dofy, hi) = 0 Then
                  ghpar(dofy, hi) = 0
               Else
                  ' -999 marks hours whose horizontal global is nonzero but gave no PAR, unlike a
                  ' zero global, which yields 0.
                  ghpar(dofy, hi) = -999
               End If
            End If

         Else
            If (Gh(dofy, hi) > 0 And f > 0) Then
               ghpar(dofy, hi) = Gh(dofy, hi) * (1.832 - 0.191 * Log(f) + 0.099 * sinhs) / 4.6

            Else
               If Gh(dofy, hi) = 0 Then
                  ghpar(dofy, hi) = 0
               Else
                  ghpar(dofy, hi) = -999
               End If
            End If

         End If

      Else
         ghpar(dofy, hi) = 0

      End If

   End Sub

   ''' <summary>
   ''' Builds monthly and annual hourly means of global, diffuse and beam, plus horizontal direct
   ''' (global minus diffuse), which is also stored per hour in bkz.
   ''' </summary>
   Public Sub calc_diffuse_monmean()
      'berechnet die Monatsmittelwerte der diffusen und direkten Strahlung, sowie Globalstrahlung
      '
      '''' Parameterbeschreibung
      'co                      Schleifenindex
      '''''

      Dim co As Int16

      Dim bkr As Single
      Dim calc_iteration As Single

      Sonne.SetAlbedoN()

      ghmonth(12) = 0
      DhMonth(12) = 0
      BmMonth(12) = 0
      gkmonth(12) = 0
      DkMonth(12) = 0
      BmhMonth(12) = 0

      For co = 0 To 11
         ghmonth(co) = 0
         DhMonth(co) = 0
         BmMonth(co) = 0
         gkmonth(co) = 0
         DkMonth(co) = 0

         dpm = Sonne.DaysPerMonth(co)

         For dofm = 0 To (dpm - 1)
            dofy = dofm + tnr(co + 1, sy(co + 1))

            For hi = 0 To 23
               ghmonth(co) = ghmonth(co) + Gh(dofy, hi)
               DhMonth(co) = DhMonth(co) + dh(dofy, hi)
               BmMonth(co) = BmMonth(co) + Bm(dofy, hi)

               bkz(dofy, hi) = Gh(dofy, hi) - dh(dofy, hi)
               bkmonth(co) = bkmonth(co) + bkz(dofy, hi)
            Next
         Next

         ' The annual totals take the raw monthly sums before the division below; swapping the two
         ' blocks would make the annual value a sum of means.
         ghmonth(12) = ghmonth(12) + ghmonth(co)
         DhMonth(12) = DhMonth(12) + DhMonth(co)
         BmMonth(12) = BmMonth(12) + BmMonth(co)
         bkmonth(12) = bkmonth(12) + bkmonth(co)

         ' Divides by every hour of the month, night included; a 31-day month divides by 744.
         ghmonth(co) = ghmonth(co) / (dpm * 24)
         DhMonth(co) = DhMonth(co) / (dpm * 24)
         BmMonth(co) = BmMonth(co) / (dpm * 24)
         bkmonth(co) = bkmonth(co) / (dpm * 24)

      Next

      ' 8760 is the number of hours in a 365-day year, so the annual figure is an hourly mean over
      ' the whole year.
      ghmonth(12) = ghmonth(12) / 8760
      DhMonth(12) = DhMonth(12) / 8760
      BmMonth(12) = BmMonth(12) / 8760
      bkmonth(12) = bkmonth(12) / 8760

   End Sub

End Module
