' For each month, this builds hourly wind speeds in two stages. First, an autocorrelated Gaussian
' series is drawn and sorted into 0.2-wide bins. Each bin is then replaced by the Weibull quantile
' at its cumulative frequency, so the values follow the monthly Weibull distribution while keeping
' the series' hour-to-hour ordering. Inputs come from globaldefinitions (MNReg, latitude,
' altitude, ffi, ktdy, ghdm, ffday, imp_ffd), and results go to ff(dofy, hi). The day and hour
' loop counters are globaldefinitions fields, and x1 carries the series from one month into the
' next. When imp_ffd is set, a final pass shifts each day toward its given daily mean.
Option Strict Off
Option Explicit On

Partial Module mngen
    '*****************************************************************************
    ' NAME:            WindGen
    '
    ' PURPOSE:
    ' Calculate hourly wind speed ff for every month of the year
    ' according to 2 parameter weibull distribution,
    ' generates random hourly values of ff
    '
    ' CALLING SEQUENCE:
    ' WindGen
    '
    ' INPUTS: none
    '
    ' OUTPUTS: none
    '
    '*****************************************************************************

    Public Sub WindGen()

        '**********************************************************************

        'define variables

        Dim ffinc As Single, norm_sd As Single, rr As Single, windloc As Single, wcorr As Single, ffsd As Single, rnck As Single

        ' nums counts hours within a month and indexes ffind. The largest month has 31*24 = 744
        ' hours, which matches ffind(0..743).
        Dim nums As Short, ibin As Short, binmax As Short, binmin As Short, sumcount As Short, numdim As Short, stind As Short

        ' discrete array for ff, number of records in each bin, 0.2 wide

        Dim fftest(220) As Short, ffind(743) As Short

        ' rngg maps a bin index to a wind speed. Only bins between binmin and binmax are filled
        ' each month, and only bins actually hit by ffind are read back.
        Dim rngg(230) As Single

        Dim wscale As Single, wshape As Single, k1 As Single, gamma_z As Single

        'Array for hourly ff correction per station group, 24 hrs

        Dim corff(6, 23) As Single

        'initialize corff array

        corff(0, 0) = -0.4 : corff(0, 1) = -0.5 : corff(0, 2) = -0.5 : corff(0, 3) = -0.6 : corff(0, 4) = -0.6 : corff(0, 5) = -0.6 : corff(0, 6) = -0.6 : corff(0, 7) = -0.5 : corff(0, 8) = -0.2 : corff(0, 9) = 0.0 : corff(0, 10) = 0.3 : corff(0, 11) = 0.5 : corff(0, 12) = 0.6 : corff(0, 13) = 0.7 : corff(0, 14) = 0.8 : corff(0, 15) = 0.8 : corff(0, 16) = 0.7 : corff(0, 17) = 0.6 : corff(0, 18) = 0.3 : corff(0, 19) = 0.0 : corff(0, 20) = -0.1 : corff(0, 21) = -0.2 : corff(0, 22) = -0.3 : corff(0, 23) = -0.3
        corff(1, 0) = -0.1 : corff(1, 1) = -0.2 : corff(1, 2) = -0.2 : corff(1, 3) = -0.2 : corff(1, 4) = -0.1 : corff(1, 5) = -0.3 : corff(1, 6) = -0.4 : corff(1, 7) = -0.4 : corff(1, 8) = -0.3 : corff(1, 9) = -0.1 : corff(1, 10) = 0.1 : corff(1, 11) = 0.2 : corff(1, 12) = 0.2 : corff(1, 13) = 0.2 : corff(1, 14) = 0.3 : corff(1, 15) = 0.2 : corff(1, 16) = 0.1 : corff(1, 17) = 0.1 : corff(1, 18) = 0.1 : corff(1, 19) = 0.3 : corff(1, 20) = 0.3 : corff(1, 21) = 0.2 : corff(1, 22) = 0.1 : corff(1, 23) = 0.1
        corff(2, 0) = -0.8 : corff(2, 1) = -0.8 : corff(2, 2) = -0.9 : corff(2, 3) = -0.9 : corff(2, 4) = -0.9 : corff(2, 5) = -1.0 : corff(2, 6) = -0.9 : corff(2, 7) = -0.9 : corff(2, 8) = -0.7 : corff(2, 9) = -0.3 : corff(2, 10) = 0.1 : corff(2, 11) = 0.7 : corff(2, 12) = 1.1 : corff(2, 13) = 1.6 : corff(2, 14) = 1.8 : corff(2, 15) = 1.9 : corff(2, 16) = 1.6 : corff(2, 17) = 1.2 : corff(2, 18) = 0.6 : corff(2, 19) = 0.0 : corff(2, 20) = -0.4 : corff(2, 21) = -0.6 : corff(2, 22) = -0.7 : corff(2, 23) = -0.8
        corff(3, 0) = 0.5 : corff(3, 1) = 0.3 : corff(3, 2) = 0.2 : corff(3, 3) = 0.2 : corff(3, 4) = 0.1 : corff(3, 5) = 0.1 : corff(3, 6) = 0.0 : corff(3, 7) = -0.2 : corff(3, 8) = -0.3 : corff(3, 9) = -0.5 : corff(3, 10) = -0.5 : corff(3, 11) = -0.5 : corff(3, 12) = -0.5 : corff(3, 13) = -0.5 : corff(3, 14) = -0.4 : corff(3, 15) = -0.4 : corff(3, 16) = -0.3 : corff(3, 17) = -0.1 : corff(3, 18) = 0.1 : corff(3, 19) = 0.4 : corff(3, 20) = 0.6 : corff(3, 21) = 0.7 : corff(3, 22) = 0.6 : corff(3, 23) = 0.6
        corff(4, 0) = -0.3 : corff(4, 1) = -0.4 : corff(4, 2) = -0.4 : corff(4, 3) = -0.5 : corff(4, 4) = -0.6 : corff(4, 5) = -0.6 : corff(4, 6) = -0.6 : corff(4, 7) = -0.5 : corff(4, 8) = -0.3 : corff(4, 9) = -0.1 : corff(4, 10) = 0.0 : corff(4, 11) = 0.2 : corff(4, 12) = 0.4 : corff(4, 13) = 0.5 : corff(4, 14) = 0.7 : corff(4, 15) = 0.8 : corff(4, 16) = 0.8 : corff(4, 17) = 0.8 : corff(4, 18) = 0.6 : corff(4, 19) = 0.3 : corff(4, 20) = 0.0 : corff(4, 21) = -0.1 : corff(4, 22) = -0.2 : corff(4, 23) = -0.3
        corff(5, 0) = -1.1 : corff(5, 1) = -1.2 : corff(5, 2) = -1.4 : corff(5, 3) = -1.5 : corff(5, 4) = -1.5 : corff(5, 5) = -1.5 : corff(5, 6) = -1.5 : corff(5, 7) = -1.4 : corff(5, 8) = -1.0 : corff(5, 9) = -0.4 : corff(5, 10) = 0.3 : corff(5, 11) = 0.9 : corff(5, 12) = 1.4 : corff(5, 13) = 1.8 : corff(5, 14) = 2.1 : corff(5, 15) = 2.2 : corff(5, 16) = 2.1 : corff(5, 17) = 1.8 : corff(5, 18) = 1.3 : corff(5, 19) = 0.7 : corff(5, 20) = 0.2 : corff(5, 21) = -0.5 : corff(5, 22) = -0.8 : corff(5, 23) = -1.0
        corff(6, 0) = -0.7 : corff(6, 1) = -0.7 : corff(6, 2) = -0.8 : corff(6, 3) = -0.9 : corff(6, 4) = -0.9 : corff(6, 5) = -0.9 : corff(6, 6) = -0.9 : corff(6, 7) = -0.7 : corff(6, 8) = -0.4 : corff(6, 9) = 0.1 : corff(6, 10) = 0.5 : corff(6, 11) = 0.8 : corff(6, 12) = 1.0 : corff(6, 13) = 1.1 : corff(6, 14) = 1.2 : corff(6, 15) = 1.2 : corff(6, 16) = 1.2 : corff(6, 17) = 1.0 : corff(6, 18) = 0.6 : corff(6, 19) = 0.2 : corff(6, 20) = -0.3 : corff(6, 21) = -0.5 : corff(6, 22) = -0.6 : corff(6, 23) = -0.6

        ' Row 4 is overwritten with zeros here, so station group 5 gets no diurnal correction
        ' despite its listed values.
        For nums = 0 To 23
            corff(4, nums) = 0.0
        Next nums

        'month variable

        Dim mi As Short

        Dim ffdiff As Single

        '
        'loop over months
        '
        For mi = 0 To 11
            sumcount = 0

            'weibull shape parameter by region

            If globaldefinitions.MNReg > 300 And globaldefinitions.MNReg < 400 Then
                ' The log term needs ffi above 2.07. For example, ffi=4.07 gives log(2)=0.693, so
                ' wshape = 1.48+0.245 = 1.725. Lower means fall back to shape 1.
                If globaldefinitions.ffi(mi) > 2.07 Then
                    wshape = 1.48 + 0.353 * System.Math.Log(globaldefinitions.ffi(mi) - 2.07)
                Else
                    wshape = 1
                End If
            ElseIf globaldefinitions.MNReg = 401 Then
                ' Inside the 15 to 32 degree latitude band the shape is linear in the mean. For
                ' example, ffi=3 gives 1.093+0.618 = 1.711.
                If System.Math.Abs(globaldefinitions.latitude) > 15 And System.Math.Abs(globaldefinitions.latitude) < 32 Then
                    wshape = 1.093 + 0.206 * globaldefinitions.ffi(mi)
                Else
                    If globaldefinitions.ffi(mi) > 1.585 Then
                        wshape = 1.212 + 0.289 * System.Math.Log(globaldefinitions.ffi(mi) - 1.585)
                    Else
                        wshape = 1
                    End If
                End If
            Else
                ' Regions above 401 use the linear form in a wider band, up to 35 degrees.
                ' Everything else uses the same log formula as the 300 regions.
                If globaldefinitions.MNReg > 401 And System.Math.Abs(globaldefinitions.latitude) > 15 And System.Math.Abs(globaldefinitions.latitude) < 35 Then
                    wshape = 1.093 + 0.206 * globaldefinitions.ffi(mi)
                Else
                    If globaldefinitions.ffi(mi) > 2.07 Then
                        wshape = 1.48 + 0.353 * System.Math.Log(globaldefinitions.ffi(mi) - 2.07)
                    Else
                        wshape = 1
                    End If
                End If
            End If
            ' The shape is clamped to [1, 3.8] whichever formula produced it.
            If wshape < 1 Then wshape = 1
            If wshape > 3.8 Then wshape = 3.8

            'weibull scale parameter and standard deviation

            gamma_z = gamma_k(wshape)
            ' The scale comes from the monthly mean times gamma_k of the shape. The same gamma_z
            ' enters the spread estimate below.
            wscale = globaldefinitions.ffi(mi) * gamma_z
            ' If the variance expression is not positive, the square root would fail, so a fixed
            ' spread of 3 is used instead.
            If 1 / gamma_k(wshape / 2) - (1 / gamma_z) ^ 2 > 0 Then
                ffsd = System.Math.Sqrt(wscale ^ 2 * (1 / gamma_k(wshape / 2) - (1 / gamma_z) ^ 2))
            Else
                ffsd = 3
            End If

            'autocorrelation coefficient

            If globaldefinitions.ffi(mi) > 0 Then
                ' The lag-one coefficient rises with the mean. For ffi=3, the denominator is
                ' -9.1+21.3 = 12.2, so k1 = 1-0.082 = 0.918. For ffi=1.5, k1 = 1-1/1.55 = 0.355,
                ' which is raised to 0.75. For ffi=1, the denominator is -2, so k1 = 1.5, which is
                ' cut to 0.99.
                k1 = 1 - 1 / (-9.1 + 7.1 * globaldefinitions.ffi(mi))
                If k1 > 0.99 Then k1 = 0.99
                If k1 < 0.75 Then k1 = 0.75
            Else
                k1 = 0.8
            End If

            'station group for correction

            stind = 1
            ' Groups are numbered 1 to 7 and later turned into corff rows 0 to 6. In the next test
            ' And binds tighter than Or, so the altitude limit applies only to regions 308 and
            ' 407. Any MNReg of 302 or below reaches group 5 regardless of altitude.
            If globaldefinitions.MNReg = 303 Or globaldefinitions.MNReg < 16 Then
                stind = 1
            ElseIf globaldefinitions.MNReg <= 302 Or (globaldefinitions.MNReg = 308 Or globaldefinitions.MNReg = 407) And globaldefinitions.altitude < 8 Then
                stind = 5
            ElseIf globaldefinitions.MNReg >= 401 And globaldefinitions.altitude < 8 Then
                stind = 6
            ElseIf Not (globaldefinitions.MNReg < 304) Then
                stind = 7
            End If
            ' This converts the 1-based group number to the 0-based first index of corff.
            stind -= 1

            '     ffinc=(1-k1)*ffi
            '     norm_sd=sqrt(1-k1^2)*ffsd

            ffinc = (1 - k1) * globaldefinitions.ffi(mi)
            ' With innovations of mean ffinc and spread norm_sd, the stationary mean of x = k1*x +
            ' rr is ffinc/(1-k1) = ffi. Its stationary variance is (1-k1²)ffsd²/(1-k1²) = ffsd².
            ' The series therefore matches the monthly mean and spread before any Weibull
            ' remapping.
            norm_sd = System.Math.Sqrt(1 - k1 ^ 2) * ffsd

            'set up accumulating vector fftest

            For nums = 0 To 220
                fftest(nums) = 0
            Next nums
            ' binmax starts below any clamped bin, so the first value raises it. binmin starts at
            ' 30, so bins above 30 never lower it. Those empty bins add nothing to sumcount in the
            ' loop below.
            binmin = 30
            binmax = -10

            'initialize x1

            If mi = 0 Then
                ' x1 is shared at module level. It is seeded only for the first month, from
                ' ffi(1), and after that continues from the last hour of the previous month. Rnd
                ' with a negative argument restarts the VB random sequence at a fixed point.
                x1 = globaldefinitions.ffi(1)
                rnck = Rnd(-4.153)
            End If

            'generate hourly values and count them in bins

            nums = -1
            ' The hourly index nums reaches numdim*24-1, which stays within ffind.
            numdim = Sonne.DaysPerMonth(mi)
            For globaldefinitions.dofm = 0 To numdim - 1
                globaldefinitions.dofy = globaldefinitions.dofm + globaldefinitions.tnr(mi + 1, globaldefinitions.sy(mi + 1))
                For globaldefinitions.hi = 0 To 23
                    ' The diurnal correction applies only on days where ktdy exceeds 0.45 and ghdm
                    ' exceeds 100. Other days use the plain series.
                    If globaldefinitions.ktdy(globaldefinitions.dofy) > 0.45 And globaldefinitions.ghdm(globaldefinitions.dofy) > 100 Then
                        wcorr = corff(stind, globaldefinitions.hi)
                    Else
                        wcorr = 0
                    End If
                    nums += 1
                    rr = ffinc + norm_sd * Gauss()
                    ' x1 keeps the uncorrected value, so wcorr and ffdiff shift only the binning
                    ' and never feed back into the autoregression.
                    windloc = k1 * x1 + rr
                    x1 = windloc
                    If globaldefinitions.imp_ffd Then
                        ffdiff = 0
                        ffdiff = globaldefinitions.ffday(globaldefinitions.dofy) - globaldefinitions.ffi(mi)
                        ' ffdiff moves each hour by the gap between the day's given mean and the
                        ' month's mean. The bin index is floor(v/0.2+1)+20, which leaves room for
                        ' negative values. For example, v=3.05 gives Int(16.25)+20 = 36, and v=-1
                        ' gives Int(-4)+20 = 16.
                        ibin = CShort(Int((windloc + wcorr + ffdiff) / 0.2 + 1) + 20)
                    Else
                        ibin = CShort(Int((windloc + wcorr) / 0.2 + 1) + 20)
                    End If
                    ' Values beyond the bin range collect in the end bins 0 and 220.
                    If ibin < 0 Then ibin = 0
                    If ibin > 220 Then ibin = 220
                    ffind(nums) = ibin
                    fftest(ibin) += 1
                    If ibin < binmin Then binmin = ibin
                    If ibin > binmax Then binmax = ibin
                Next globaldefinitions.hi
            Next globaldefinitions.dofm

            'associate a wind speed with the probability of each bin

            For ibin = binmin To binmax
                ' sumcount holds the running number of hours at or below this bin. It is at most
                ' 744, which fits a Short.
                sumcount = fftest(ibin) + sumcount
                ' The bin's midpoint cumulative probability is p = (sumcount - count/2)/N, and the
                ' speed is the inverse Weibull CDF, scale*(-ln(1-p))^(1/shape). For example, with
                ' N=720, count 10 and sumcount 370, p = 0.507 and -ln(0.493) = 0.707. Shape 2 and
                ' scale 5 then give 5*0.841 = 4.2.
                If 1 - (sumcount - fftest(ibin) / 2) / (nums + 1) > 0 Then
                    rngg(ibin) = wscale * (-System.Math.Log(1 - (sumcount - fftest(ibin) / 2) / (nums + 1))) ^ (1 / wshape)
                Else
                    ' When 1-p is not positive, the bin reuses the speed of the bin below it.
                    If ibin > 0 Then
                        rngg(ibin) = rngg(ibin - 1)
                    Else
                        rngg(ibin) = rngg(ibin)
                    End If
                End If
            Next ibin

            'store hourly wind speeds

            nums = -1
            For globaldefinitions.dofm = 0 To numdim - 1
                globaldefinitions.dofy = globaldefinitions.dofm + globaldefinitions.tnr(mi + 1, globaldefinitions.sy(mi + 1))
                For globaldefinitions.hi = 0 To 23
                    nums += 1
                    ' Hours look up their bin's speed, so ranking is preserved. Values are rounded
                    ' to 0.1 and limited to 0 to 40.
                    globaldefinitions.ff(globaldefinitions.dofy, globaldefinitions.hi) = System.Math.Round(rngg(ffind(nums)), 1)
                    If globaldefinitions.ff(globaldefinitions.dofy, globaldefinitions.hi) < 0 Then globaldefinitions.ff(globaldefinitions.dofy, globaldefinitions.hi) = 0
                    If globaldefinitions.ff(globaldefinitions.dofy, globaldefinitions.hi) > 40 Then globaldefinitions.ff(globaldefinitions.dofy, globaldefinitions.hi) = 40
                Next globaldefinitions.hi
            Next globaldefinitions.dofm
        Next mi

        'adjust hourly values to the given daily means

        If globaldefinitions.imp_ffd Then
            ' Daily means are adjusted only after every month has been generated, since this pass
            ' reads the finished ff array.
            Dim ffmean As Single = 0
            For mi = 0 To 11
                numdim = Sonne.DaysPerMonth(mi)
                For globaldefinitions.dofm = 0 To numdim - 1
                    globaldefinitions.dofy = globaldefinitions.dofm + globaldefinitions.tnr(mi + 1, globaldefinitions.sy(mi + 1))
                    ffmean = 0
                    For globaldefinitions.hi = 0 To 23
                        ffmean += globaldefinitions.ff(globaldefinitions.dofy, globaldefinitions.hi)
                    Next globaldefinitions.hi
                    ffmean /= 24
                    ' Days whose mean misses ffday by more than 0.1 are shifted by the whole
                    ' difference.
                    If System.Math.Abs(ffmean - globaldefinitions.ffday(globaldefinitions.dofy)) > 0.1 Then
                        For globaldefinitions.hi = 0 To 23
                            ' Negative results are set to zero after the shift, so such a day's
                            ' mean can end above ffday.
                            globaldefinitions.ff(globaldefinitions.dofy, globaldefinitions.hi) -= ffmean - globaldefinitions.ffday(globaldefinitions.dofy)
                            If globaldefinitions.ff(globaldefinitions.dofy, globaldefinitions.hi) < 0 Then globaldefinitions.ff(globaldefinitions.dofy, globaldefinitions.hi) = 0
                        Next globaldefinitions.hi
                    End If
                Next globaldefinitions.dofm
            Next mi
        End If

    End Sub
End Module
