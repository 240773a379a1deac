' Sets up database helpers and per-location working state, then copies a site's settings from the
' globaldefinitions `...Prov` fields into their active counterparts. Along the way it derives
' radian coordinates, the time-zone offset and the region codes, and configures the Sonne solar
' routines. It then resets the monthly climate arrays to -999 unless the matching import flags
' keep them. Last, it picks period-adaptation modes by station type. All results go into shared
' globaldefinitions fields, so later steps read values that earlier steps wrote.
Imports MN8.Shared.DataLayer

Partial Public Module InterPolation
    ''' <summary>
    ''' Module fields initialise in textual order, so factory must stay above the two DbHelper
    ''' fields that call it; since it is typed Object, GetConnection and GetGenericConnection are
    ''' late-bound.
    ''' </summary>
    Private ReadOnly factory As Object = New ConnectionFactory(globaldefinitions.datadir)
    Private ReadOnly userDb As Object = System.IO.Path.Combine(globaldefinitions.userdir, "stnuser2013.sqlite")
    Private ReadOnly dbHelper As DbHelper = New DbHelper(factory.GetConnection(), True)
    Private ReadOnly userDbHelper As DbHelper = New DbHelper(factory.GetGenericConnection(userDb), True)

    Private KaTi As Short
    ''' <summary>
    ''' VB arrays are declared by upper bound, so each of these has 13 elements, indices 0 to 12.
    ''' </summary>
    Private ti10n(12) As Single, ti10x(12) As Single
    Private gh10n(12) As Single, gh10x(12) As Single, import_time_diff As Single, import_time_diff_winter As Single, import_time_diff_summer As Single, nearestdist_tt As Single, nearestdist_gh As Single, nearestwmo_tt As String, nearestwmo_gh As String
    Private rdyT(55) As Single, rdyG(127) As Single, ts1 As Short, ts2 As Short

    Friend Sub set_location_params_dll()
        Dim i As Short

        If globaldefinitions.STyp <> 17 Then globaldefinitions.STyp = globaldefinitions.STypProv
        globaldefinitions.SIndex = globaldefinitions.SIndexProv

        ' Degrees to radians, e.g. 47 * DGTORD = 0.8203.
        globaldefinitions.latrad = globaldefinitions.latitude * DGTORD
        globaldefinitions.lonrad = globaldefinitions.longitude * DGTORD

        ' Left returns the whole name when it has fewer than four characters; type 1 keeps its
        ' existing SKuerzel.
        If globaldefinitions.STyp <> 1 Then globaldefinitions.SKuerzel = Left(globaldefinitions.SName, 4)
        If NearCH(globaldefinitions.longitude, globaldefinitions.latitude) Then
            GeoKoord2()
        Else
            ' Outside the NearCH area, LaKoX and LaKoY are zeroed instead of left from an earlier
            ' location.
            globaldefinitions.LaKoY = 0
            globaldefinitions.LaKoX = 0
        End If
        ' A type 3 station becomes type 2 only when it passes both NearCH and InOutCH; STypProv is
        ' changed too so the later copy keeps it.
        If globaldefinitions.STyp = 3 Then
            If NearCH(globaldefinitions.longitude, globaldefinitions.latitude) Then
                If InOutCH(globaldefinitions.LaKoX, globaldefinitions.LaKoY, globaldefinitions.datadir) Then
                    globaldefinitions.STyp = 2
                    globaldefinitions.STypProv = 2
                End If
            End If
        End If

        For i = 0 To 5
            globaldefinitions.NearestStationGh(i) = "0"
            globaldefinitions.NearestStationTa(i) = "0"
        Next
        globaldefinitions.Grossregion = globaldefinitions.GrossregionProv
        globaldefinitions.lokal = globaldefinitions.lokalProv
        globaldefinitions.IZZone = globaldefinitions.IZzoneProv
        ' This overwrites STyp from STypProv unless STyp is 17, so the type-3-to-2 change above
        ' survives only because it also sets STypProv.
        If globaldefinitions.STyp <> 17 Then globaldefinitions.STyp = globaldefinitions.STypProv

        globaldefinitions.dhimp = False
        ' And binds tighter than Or, so -30 applies to STypProv 2, 3 or 8 and up, or to any type
        ' when Formattyp is 98; STypProv 5 with Formattyp 0 takes IZRMProv.
        If globaldefinitions.STypProv > 1 And (globaldefinitions.STypProv < 4 Or globaldefinitions.STypProv > 7) Or globaldefinitions.Formattyp = 98 Then
            globaldefinitions.IZRM = -30 ' MeteoSchweiz stations or manual data (stn files) or PVModellingImport
        Else
            globaldefinitions.IZRM = globaldefinitions.IZRMProv
        End If
        ' The minutes value becomes hours, e.g. -30 / 60 = -0.5.
        globaldefinitions.IZRS = globaldefinitions.IZRM / 60

        ' These calls run only after the coordinates, type and time-zone fields above have been
        ' assigned.
        Sonne.SetYear(globaldefinitions.yearx)
        Sonne.SetLocation()
        Sonne.SetMeteo()

        ' Only the value 1 selects GHmaxHideSolis; any other value uses GHmaxHideEsra.
        If globaldefinitions.clearsky_model = 1 Then
            Sonne.GHmaxHideSolis()
        Else
            Sonne.GHmaxHideEsra()
        End If

        ' Type 8 forces imp_dh on and leaves dhiori untouched; other imported diffuse data is
        ' copied to dhiori for months 0 to 11 before the reset loop below; without import, dhiori
        ' is filled with -999.
        If globaldefinitions.imp_dh Or globaldefinitions.STyp = 8 Then
            If globaldefinitions.STyp = 8 Then
                globaldefinitions.imp_dh = True
            Else
                For i = 0 To 11
                    globaldefinitions.dhiori(i) = globaldefinitions.dhi(i)
                Next
            End If 'If STyp = 8 Then
        Else
            For i = 0 To 11
                globaldefinitions.dhiori(i) = -999
            Next
        End If

        ' Inside the InOutCH area, GRegion overwrites the Grossregion copied above; elsewhere
        ' MNRegion uses latitude and longitude and Grossregion keeps the copied value.
        If NearCH(globaldefinitions.longitude, globaldefinitions.latitude) Then
            If InOutCH(globaldefinitions.LaKoX, globaldefinitions.LaKoY, globaldefinitions.datadir) Then
                globaldefinitions.MNReg = SRegion(globaldefinitions.datadir, globaldefinitions.LaKoX, globaldefinitions.LaKoY)
                globaldefinitions.Grossregion = GRegion(globaldefinitions.datadir, globaldefinitions.LaKoX, globaldefinitions.LaKoY)
            Else
                globaldefinitions.MNReg = MNRegion(globaldefinitions.datadir, globaldefinitions.latitude, globaldefinitions.longitude)
            End If
        Else
            globaldefinitions.MNReg = MNRegion(globaldefinitions.datadir, globaldefinitions.latitude, globaldefinitions.longitude)
        End If

        globaldefinitions.Prn_Strahlungsregion = SetClimZone(globaldefinitions.MNReg)

        globaldefinitions.SHHF = False

        ' These run after STyp is final; DRYNummer must precede the DRYNr test further down.
        If globaldefinitions.STyp = 1 Then DRYNummer()           'In case of 'DR'-Station try to set number of Y-file
        If globaldefinitions.STyp = 2 Or globaldefinitions.STyp = 3 Then WMOHighHor()   'If Station is a WMO station

        KaTi = GetLage(globaldefinitions.lokal, globaldefinitions.altitude)

        ' Only indices 0 to 11 are reset here, and only when no distribution import is active.
        For i = 0 To 11
            If Not globaldefinitions.imp_tdist Then
                globaldefinitions.tddmin(i) = -999
                globaldefinitions.tddmax(i) = -999
                globaldefinitions.thmini(i) = -999
                globaldefinitions.thmaxi(i) = -999
            End If
        Next i

        globaldefinitions.SIF = 0
        globaldefinitions.SGF = False
        globaldefinitions.SHF = False
        globaldefinitions.azmin1 = 90
        globaldefinitions.azmin2 = 90

        globaldefinitions.phpp_type = 1
        globaldefinitions.NStatGhFlag = 99
        globaldefinitions.NStatTaFlag = 99
        globaldefinitions.NStatTdFlag = 99
        globaldefinitions.NStatFFFlag = 99
        globaldefinitions.NStatRRFlag = 99
        globaldefinitions.NStatSDFlag = 99
        globaldefinitions.NStatRDFlag = 99

        ' Gh, ta, ff, rr and td values survive only when both their monthly and daily flags are
        ' set, while dh, dd and rd need one flag; sdi is always reset, over all 13 entries.
        For i = 0 To 12
            If Not globaldefinitions.imp_gh Or Not globaldefinitions.imp_ghd Then globaldefinitions.ghi(i) = -999
            If Not globaldefinitions.imp_ta Or Not globaldefinitions.imp_tad Then globaldefinitions.tti(i) = -999
            If Not globaldefinitions.imp_dh Then globaldefinitions.dhi(i) = -999
            If Not globaldefinitions.imp_ff Or Not globaldefinitions.imp_ffd Then globaldefinitions.ffi(i) = -999
            If Not globaldefinitions.imp_dd Then globaldefinitions.ddi(i) = -999
            If Not globaldefinitions.imp_rr Or Not globaldefinitions.imp_rrd Then globaldefinitions.rri(i) = -999
            If Not globaldefinitions.imp_td Or Not globaldefinitions.imp_tdd Then
                globaldefinitions.tdi(i) = -999
                globaldefinitions.rhi(i) = -999
            End If
            If Not globaldefinitions.imp_rd Then globaldefinitions.rdi(i) = -999
            globaldefinitions.sdi(i) = -999
        Next

        ' Clears all 366 entries, 0 to 365.
        For i = 0 To 365
            globaldefinitions.rhody(i) = 0
        Next i

        ' Types 6, 7 and 17 always get 2. A requested 2 is lowered for types 2 and 3 to 0 with
        ' Period_AdaptionR 1, and for type 10 to 1 and 1. For example, STyp 3 with Period_Adaption
        ' 0 stays unchanged.
        If globaldefinitions.STyp = 6 Or globaldefinitions.STyp = 7 Or globaldefinitions.STyp = 17 Then
            globaldefinitions.Period_Adaption = 2
        Else
            If (globaldefinitions.STyp = 2 Or globaldefinitions.STyp = 3 Or globaldefinitions.STyp = 10) And globaldefinitions.Period_Adaption = 2 Then
                If globaldefinitions.STyp = 2 Or globaldefinitions.STyp = 3 Then
                    globaldefinitions.Period_Adaption = 0
                    globaldefinitions.Period_AdaptionR = 1
                Else
                    globaldefinitions.Period_Adaption = 1
                    globaldefinitions.Period_AdaptionR = 1
                End If
            End If
        End If
        If globaldefinitions.STyp = 1 Then
            ' DRYNr comes from DRYNummer above; e.g. DRYNr 22 gives 0 and 0, while 23 gives 1 and
            ' 1.
            If globaldefinitions.DRYNr < 23 Then 'TRY stations
                globaldefinitions.Period_Adaption = 0
                globaldefinitions.Period_AdaptionR = 0
            Else
                globaldefinitions.Period_Adaption = 1
                globaldefinitions.Period_AdaptionR = 1
            End If
        End If
        If globaldefinitions.STyp = 8 Then 'manual Input of hourly datas
            globaldefinitions.Period_Adaption = 1
            globaldefinitions.Period_AdaptionR = 1
        End If
    End Sub

End Module
