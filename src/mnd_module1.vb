' Computes climate figures for one location by running a shared calculation chain and returns them
' in fixed-size result arrays, with a status cell that reports setup or calculation errors. Each
' entry point first writes its settings and location into globaldefinitions fields. It then fills
' month tables and location parameters through Sonne and InterPolation, runs
' Chain_algorithms.calculate_x, and reads back the arrays that call leaves behind. get_ttx_pvd
' reduces those arrays to a minimum temperature and a high percentile of hourly temperature in the
' warmest month. The other two functions copy sixteen monthly quantities into a grid with one row
' per quantity. Because every input travels through shared global fields, each call must set them
' all before the chain runs.
Imports System
Imports System.Data.SQLite
Imports System.IO

Imports System.Data.Odbc
Imports System.Security.Cryptography

Partial Public Module mnd_module1

    ''' <summary>
    ''' Year bounds for the temperature (PT) and radiation (PG) periods, private to the module and
    ''' reassigned by every entry point before calculation; the grid functions copy the PG pair into
    ''' their period column.
    ''' </summary>
    Dim beginnPT, beginnPG, endPT, endPG As Short

   ''' <summary>
   ''' Returns a pa3 whose fd holds the status in fd(0) (0 ok, 12 database file missing, 13 code
   ''' mismatch, a code taken from an exception message, or -999), the lowest monthly minimum
   ''' temperature in fd(1) and the warm-month percentile in fd(2); fd(3) keeps -999.
   ''' </summary>
   Public Function get_ttx_pvd(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal datapath As String, ByVal option_tmy3x As Boolean, ByVal randomseedx As Short, ByVal codex As String) As Object

        Dim monatnummer As Short

        globaldefinitions.timesys = 0 ' Parameter nicht Verändern

        globaldefinitions.SHHIF = False

        globaldefinitions.SIndex = 0

        globaldefinitions.SName = "hott"

        globaldefinitions.Fix_Albedo = -999

        globaldefinitions.STyp = 5
        globaldefinitions.Formattyp = 1

        globaldefinitions.TL_varied = True
        globaldefinitions.Tilt_model = 0
        globaldefinitions.diffuse_model = 0
        globaldefinitions.tempvariante = 0
        globaldefinitions.yearx = 2005
        globaldefinitions.IZRMProv = -30

        globaldefinitions.gen_variante = 1
        ' outputdir is copied before datadir is replaced by datapath, so it takes the datadir left
        ' by the previous call, or its initial value on the first call.
        globaldefinitions.outputdir = globaldefinitions.datadir ' Ausgabedir
        globaldefinitions.horiname = ""
        globaldefinitions.Period_Adaption = 1
        globaldefinitions.Period_AdaptionR = 1


        Dim site_data As New mnd_class1.pa3()


        Try

            site_data.Initialize()

            Dim TTmin, TTmax, TLres As Single

            ' Every result slot starts at -999, so a value that is never reached keeps that
            ' marker.
            For i As Int64 = 0 To 3 ' Vorbelegung der Fehlerflag
                site_data.fd(i) = -999
            Next i


            globaldefinitions.option_tmy3 = option_tmy3x
            globaldefinitions.datadir = datapath
            ' userdir is only filled when empty, so the datapath of the first call stays in use
            ' for the database check on all later calls; file names are appended directly, so the
            ' path must end with a separator.
            If globaldefinitions.userdir = "" Then globaldefinitions.userdir = datapath

            globaldefinitions.RandomSeed = randomseedx


            ' Returns code 12 before any location field is written.
            If System.IO.File.Exists(globaldefinitions.userdir + "meteonorm8_small.sqlite") = False Then
                site_data.fd(0) = 12
                Return site_data
            End If

            ' The code must match exactly; any other string returns 13 without calculating.
            If codex <> "<ACCESS_CODE_TTX>" Then
                site_data.fd(0) = 13
                Return site_data
            End If


            globaldefinitions.latitude = lat
            globaldefinitions.longitude = lon
            globaldefinitions.altitude = alt ' Höhe erzwingen
            ' An altitude of -999 or lower means unknown, and it is then looked up for the
            ' coordinates from datadir.
            If globaldefinitions.altitude <= -999 Then
                globaldefinitions.altitude = Turbidity.Get_Altitude(globaldefinitions.latitude,
                 globaldefinitions.longitude,
                 globaldefinitions.datadir)
            End If
            ' A zone of -12 or more is used as given; for example -13 makes the zone computed from
            ' the coordinates and stored in both IZZone and IZzoneProv.
            If tzone >= -12 Then
                globaldefinitions.IZzoneProv = tzone
            Else


                globaldefinitions.IZZone = InterPolation.calc_timezone(globaldefinitions.datadir,
                  globaldefinitions.latitude,
                  globaldefinitions.longitude)
                globaldefinitions.IZzoneProv = globaldefinitions.IZZone
            End If

            globaldefinitions.lokalProv = lage

            globaldefinitions.SIndexProv = globaldefinitions.SIndex
            globaldefinitions.STypProv = globaldefinitions.STyp


            Call Sonne.Monatsname_dll()
            Call Sonne.DayNrofMonth_dll()
            ' Tilt and azimuth are both zero, so SetPlane receives a horizontal plane.
            globaldefinitions.FlAziDeg = 0
            globaldefinitions.FlNeigDeg = 0

            'ini
            Call Sonne.SetPlane(globaldefinitions.FlNeigDeg, globaldefinitions.FlAziDeg)

            TLres = Turbidity.TLxx_scs(globaldefinitions.datadir,
               12,
               globaldefinitions.latitude,
               globaldefinitions.longitude,
               globaldefinitions.altitude)

            globaldefinitions.scenX = 0

            ' Fixed periods, the same values the grid functions choose when their period flags are
            ' 1.
            beginnPT = 2000
            endPT = 2009
            beginnPG = 1991
            endPG = 2010

            ' The adjustment inputs are zeroed here, while the grid functions take them from the
            ' caller.
            globaldefinitions.Ta_WiMo = 0
            globaldefinitions.Ta_SoMo = 0
            globaldefinitions.Gh_WiMo = 0
            globaldefinitions.Gh_SoMo = 0
            globaldefinitions.Ta_extr = 0
            globaldefinitions.gh_extr = 0
            globaldefinitions.Ta_year = 0
            globaldefinitions.Gh_year = 0

            Dim IM As Int64

            ' yearx is fixed at 2005 and 2005 Mod 4 = 1, so every sy flag becomes 0 and the
            ' non-leap column of tnr is used below; the test counts years divisible by 4 as leap
            ' except 2100.
            If globaldefinitions.yearx Mod 4 = 0 And globaldefinitions.yearx <> 2100 Then

                'leap year
                For IM = 0 To 13
                    globaldefinitions.sy(IM) = 1
                Next IM

            Else

                For IM = 0 To 13
                    globaldefinitions.sy(IM) = 0
                Next IM

            End If

            ' Runs once location, time zone and leap flags are stored in globaldefinitions.
            Call InterPolation.set_location_params_dll()

            ' Status 0 marks setup as finished; the outer handler replaces only this 0 with -999,
            ' so earlier codes survive.
            site_data.fd(0) = 0

            Dim tarray() As Single

            'Calculate extra values
            Try
                Chain_algorithms.calculate_x()
            Catch ex As Exception
                ' The message is read as a number and cut to a whole code. If the message is not
                ' numeric, the conversion throws and the outer handler returns with fd(0) = -999.
                site_data.fd(0) = CSng(Fix(ex.Message))
            End Try

            ' Sentinels: the first minti below 100 and the first tti above -100 replace them. The
            ' strict comparison keeps the earliest month on ties, and if no tti exceeds -100,
            ' monatnummer stays 0.
            TTmin = 100
            TTmax = -100

            For mo As Short = 0 To 11
                If globaldefinitions.minti(mo) < TTmin Then
                    TTmin = globaldefinitions.minti(mo)
                End If

                If globaldefinitions.tti(mo) > TTmax Then

                    TTmax = globaldefinitions.tti(mo)
                    monatnummer = mo


                End If
            Next
            ' Lowest of the twelve monthly minti values.
            site_data.fd(1) = TTmin ' Min TT


            ' Warmes Jahr

            globaldefinitions.dpm = Sonne.DaysPerMonth(monatnummer)

            ' One slot per hour of the warmest month; a 31-day month gives 744 values, indices 0
            ' to 743.
            ReDim tarray(globaldefinitions.dpm * 24 - 1)


            For globaldefinitions.dofm = 0 To globaldefinitions.dpm - 1 ' Tagesschleife, relativ 0-28/29/30/31

                ' The day-of-year row of ta is the day in the month plus the tnr offset for that
                ' month, indexed 1-based as monatnummer + 1 and by the leap flag in sy.
                globaldefinitions.dofy = globaldefinitions.dofm + globaldefinitions.tnr(monatnummer + 1,
                        globaldefinitions.sy(monatnummer + 1))


                For globaldefinitions.hi = 0 To 23

                    tarray(globaldefinitions.dofm * 24 + globaldefinitions.hi) = globaldefinitions.ta(globaldefinitions.dofy,
                                                                     globaldefinitions.hi)

                Next


            Next
            ' After the ascending sort, a high index picks a value near the top of the month's
            ' hourly temperatures.
            Array.Sort(tarray) ' Aufsteigend sortieren

            site_data.fd(2) = tarray(657) ' 98 % Percentile wird genommen

            ' Each index is about 0.98 × (n − 1) cut to a whole number: 28 days give 672 values
            ' and 0.98 × 671 = 657.6, so index 657; 31 days give 744 values and 0.98 × 743 =
            ' 728.1, so index 728.
            Select Case globaldefinitions.dpm
                Case 28
                    site_data.fd(2) = tarray(657)
                Case 29
                    site_data.fd(2) = tarray(681)
                Case 30
                    site_data.fd(2) = tarray(704)
                Case 31
                    site_data.fd(2) = tarray(728)
            End Select


            Return site_data


        Catch ex As Exception
            ' Failures after setup, including a non-numeric exception message in the inner
            ' handler, end here; a nonzero status already set is kept.
            If site_data.fd(0) = 0 Then site_data.fd(0) = -999
            Return site_data

        End Try


    End Function


    ''' <summary>
    ''' Returns an f39_16s grid fd(row 0–15, column 0–38). Columns 0–35 hold three runs of twelve
    ''' months and column 36 keeps -999. Rows 0–3 of column 37 hold period years, and column 38
    ''' holds the status in row 0 plus single values in rows 1–15.
    ''' </summary>
    Public Function get_meteo_etu3_m(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal datapath As String, ByVal outpath As String, ByVal horname As String, ByVal period_TTX As Short, ByVal period_GHX As Short, ByVal Ta_WiMoX As Short, ByVal Ta_SoMoX As Short, ByVal Gh_WiMoX As Short, ByVal Gh_SoMoX As Short, ByVal Ta_extrX As Short, ByVal gh_extrX As Short, ByVal Ta_yearX As Short, ByVal Gh_yearX As Short, ByVal codex As String, key As String) As mnd_class1.f39_16s


        globaldefinitions.timesys = 0 ' Parameter nicht Verändern

        globaldefinitions.SHHIF = False

        globaldefinitions.SIndex = 0

        globaldefinitions.SName = "hott"

        globaldefinitions.Fix_Albedo = -999
        globaldefinitions.STyp = 5
        globaldefinitions.Formattyp = 13

        globaldefinitions.TL_varied = True
        globaldefinitions.Tilt_model = 0
        globaldefinitions.diffuse_model = 0
        globaldefinitions.tempvariante = 0
        globaldefinitions.yearx = 2005
        globaldefinitions.IZRMProv = -30

        ' Overwritten for each run inside the calculation loop.
        globaldefinitions.RandomSeed = 0
        globaldefinitions.gen_variante = 9
        globaldefinitions.option_tmy3 = False ' choose TMY2
        Dim site_data As New mnd_class1.f39_16s()


        Try

            site_data.Initialize()

            ' All 16 × 39 cells start at -999, so column 36 and rows 4–15 of column 37, which are
            ' never written, keep the marker.
            For j As Int64 = 0 To 15
                For i As Int64 = 0 To 38 ' Vorbelegung der Fehlerflag
                    site_data.fd(j, i) = -999
                Next i
            Next

            globaldefinitions.datadir = datapath
            globaldefinitions.outputdir = outpath
            If globaldefinitions.userdir = "" Then globaldefinitions.userdir = datapath

            ' The status lives in fd(0, 38); code 12 means the database file was not found under
            ' userdir.
            If System.IO.File.Exists(globaldefinitions.userdir + "meteonorm8_small.sqlite") = False Then
                site_data.fd(0, 38) = 12
                Return site_data
            End If

            globaldefinitions.latitude = lat
            globaldefinitions.longitude = lon
            globaldefinitions.altitude = alt ' Höhe erzwingen
            If globaldefinitions.altitude <= -999 Then
                globaldefinitions.altitude = Turbidity.Get_Altitude(globaldefinitions.latitude,
                 globaldefinitions.longitude,
                 globaldefinitions.datadir)
            End If
            If tzone >= -12 Then
                globaldefinitions.IZzoneProv = tzone
            Else


                globaldefinitions.IZZone = InterPolation.calc_timezone(globaldefinitions.datadir,
                  globaldefinitions.latitude,
                  globaldefinitions.longitude)
                globaldefinitions.IZzoneProv = globaldefinitions.IZZone
            End If

            globaldefinitions.lokalProv = lage
            'check for valid key
            If IsLicenseValid(key, lat, lon) = False Then
                ' The key is checked with the caller's coordinates after the location fields are
                ' stored; an invalid key returns 199 before any calculation.
                site_data.fd(0, 38) = 199
                Return site_data
            End If


            globaldefinitions.SIndexProv = globaldefinitions.SIndex
            globaldefinitions.STypProv = globaldefinitions.STyp


            Call Sonne.Monatsname_dll()
            Call Sonne.DayNrofMonth_dll()
            globaldefinitions.FlAziDeg = 0
            globaldefinitions.FlNeigDeg = 0

            'ini
            Call Sonne.SetPlane(globaldefinitions.FlNeigDeg, globaldefinitions.FlAziDeg)

            Dim IM, spalte As Int64
            Dim monatnummer As Short

            Dim TLres As Single = Turbidity.TLxx_scs(globaldefinitions.datadir,
               12,
               globaldefinitions.latitude,
               globaldefinitions.longitude,
               globaldefinitions.altitude)

            'Check which adaption is activated 
            globaldefinitions.scenX = 0

            ' Only 0 and 1 are taken as given; any other value, such as 5 or -1, falls back to 1.
            If period_GHX >= 0 And period_GHX <= 1 Then
                globaldefinitions.Period_AdaptionR = period_GHX
            Else
                globaldefinitions.Period_AdaptionR = 1
            End If

            If period_TTX >= 0 And period_TTX <= 1 Then
                globaldefinitions.Period_Adaption = period_TTX
            Else
                globaldefinitions.Period_Adaption = 1
            End If


            ' Temperature period: flag 0 gives 1961–1990, anything else 2000–2009.
            If globaldefinitions.Period_Adaption = 0 Then

                beginnPT = 1961
                endPT = 1990

            Else

                beginnPT = 2000
                endPT = 2009


            End If


            ' Radiation period: flag 0 gives 1981–1990, anything else 1991–2010.
            If globaldefinitions.Period_AdaptionR = 0 Then

                beginnPG = 1981
                endPG = 1990

            Else

                beginnPG = 1991
                endPG = 2010


            End If

            ' The caller's adjustment settings reach the calculation chain only through these
            ' global fields.
            globaldefinitions.Ta_WiMo = Ta_WiMoX
            globaldefinitions.Ta_SoMo = Ta_SoMoX
            globaldefinitions.Gh_WiMo = Gh_WiMoX
            globaldefinitions.Gh_SoMo = Gh_SoMoX
            globaldefinitions.Ta_extr = Ta_extrX
            globaldefinitions.gh_extr = gh_extrX
            globaldefinitions.Ta_year = Ta_yearX
            globaldefinitions.Gh_year = Gh_yearX


            If globaldefinitions.yearx Mod 4 = 0 And globaldefinitions.yearx <> 2100 Then

                'leap year
                For IM = 0 To 13
                    globaldefinitions.sy(IM) = 1
                Next IM

            Else

                For IM = 0 To 13
                    globaldefinitions.sy(IM) = 0
                Next IM


            End If


            Call InterPolation.set_location_params_dll()

            ' An empty name or "-999" leaves the horizon unset and "auto" computes one. Any other
            ' name is appended directly to outputdir, so outpath must end with a separator.
            If horname.Length > 0 Then
                If horname = "auto" Then
                    Call horizont.calc_horizonline()
                Else
                    If horname <> "-999" Then Call horizont.HoriChoose(globaldefinitions.outputdir + horname)
                End If
            End If

            ' Status 0 is set just before calculation, so the outer handler can tell a later
            ' failure from the early return codes.
            site_data.fd(0, 38) = 0

            Try
                ' spalte starts at -1 and is incremented before each write, so run g and month m
                ' land in column g × 12 + m; for example the second run (gen = 1) for March (m =
                ' 2) goes to column 14.
                spalte = -1

                For gen As Int64 = 0 To 2

                    ' Seeds 1, 2 and 3 are fixed, so repeated calls with the same inputs use the
                    ' same three seeds.
                    globaldefinitions.RandomSeed = CShort(gen + 1)
                    Chain_algorithms.calculate_x()

                    ' These two run only after the first run; row 15 of later runs takes hs_meanM
                    ' as it stands at that time.
                    If gen = 0 Then
                        Chain_algorithms.calc_normtemp() ' with adapted min Temp
                        Chain_algorithms.calc_hs_mean()
                    End If

                    For monatnummer = 0 To 11

                        spalte = spalte + 1
                        site_data.fd(0, spalte) = globaldefinitions.bgi(monatnummer)
                        site_data.fd(1, spalte) = globaldefinitions.ddi(monatnummer)
                        site_data.fd(2, spalte) = globaldefinitions.ffi(monatnummer)
                        ' Row 3 is 0.97 times the row 2 value, and row 4 is filled with -999 for
                        ' every month.
                        site_data.fd(3, spalte) = globaldefinitions.ffi(monatnummer) * 0.97    'dw10
                        site_data.fd(4, spalte) = -999
                        site_data.fd(5, spalte) = globaldefinitions.rri(monatnummer)
                        site_data.fd(6, spalte) = globaldefinitions.ppi(monatnummer)
                        site_data.fd(7, spalte) = globaldefinitions.tti(monatnummer)
                        site_data.fd(8, spalte) = globaldefinitions.rhi(monatnummer)
                        site_data.fd(9, spalte) = globaldefinitions.bkmonth(monatnummer)
                        ' SHF selects which of the two diffuse arrays fills row 10.
                        If globaldefinitions.SHF Then site_data.fd(10, spalte) = globaldefinitions.dhhmonth(monatnummer) Else site_data.fd(10, spalte) = globaldefinitions.DhMonth(monatnummer)

                        site_data.fd(11, spalte) = globaldefinitions.ghlumm(monatnummer)
                        site_data.fd(12, spalte) = globaldefinitions.irumon(monatnummer)
                        site_data.fd(13, spalte) = globaldefinitions.irdmon(monatnummer)
                        site_data.fd(14, spalte) = globaldefinitions.snowmon(monatnummer)

                        site_data.fd(15, spalte) = globaldefinitions.hs_meanM(monatnummer)

                    Next monatnummer
                Next gen

            Catch ex As Exception
                ' An exception in any run stops the loop, leaving the columns of unfinished runs
                ' at -999. The status comes from the message, and a non-numeric message passes to
                ' the outer handler.
                site_data.fd(0, 38) = CSng(Fix(ex.Message))
            End Try

            ' Rows 0-1 follow Period_Adaption and rows 2-3 follow the radiation period.
            If globaldefinitions.Period_Adaption = 0 Then

                site_data.fd(0, 37) = 1961

                site_data.fd(1, 37) = 1990

                ' Rows 2–3 take the radiation bounds chosen from period_GHX above.
                site_data.fd(2, 37) = beginnPG

                site_data.fd(3, 37) = endPG
            Else
                site_data.fd(0, 37) = 2000

                site_data.fd(1, 37) = 2009

                site_data.fd(2, 37) = beginnPG

                site_data.fd(3, 37) = endPG
            End If

            ' Element 12 of each array, as left by the last completed run.
            site_data.fd(1, 38) = globaldefinitions.bgi(12)
            site_data.fd(2, 38) = globaldefinitions.ddi(12)
            site_data.fd(3, 38) = globaldefinitions.ffi(12)
            site_data.fd(4, 38) = globaldefinitions.ppi(12)
            site_data.fd(5, 38) = globaldefinitions.rri(12)
            site_data.fd(6, 38) = globaldefinitions.tti(12)
            site_data.fd(7, 38) = globaldefinitions.rhi(12)
            site_data.fd(8, 38) = globaldefinitions.bkmonth(12)
            If globaldefinitions.SHF Then site_data.fd(9, 38) = globaldefinitions.dhhmonth(12) Else site_data.fd(9, 38) = globaldefinitions.DhMonth(12)
            site_data.fd(10, 38) = globaldefinitions.ghlumm(12)
            site_data.fd(11, 38) = globaldefinitions.irumon(12)
            site_data.fd(12, 38) = globaldefinitions.irdmon(12)
            site_data.fd(13, 38) = globaldefinitions.snowmon(12)


            ' Assigning a Boolean to a Single gives -1 for True and 0 for False.
            site_data.fd(14, 38) = globaldefinitions.SHF 'Diffuse Method
            site_data.fd(15, 38) = globaldefinitions.tt_din 'Thermal Time Constant


            Return site_data

        Catch ex As Exception
            If site_data.fd(0, 38) = 0 Then site_data.fd(0, 38) = -999
            Return site_data

        End Try

    End Function
    ''' <summary>
    ''' Returns an f15_16s grid fd(row 0–15, column 0–14). Columns 0–12 hold elements 0–12 of each
    ''' array, and rows 0–3 of column 13 hold period years. Column 14 holds the status in row 0 and
    ''' single values in rows 1–15.
    ''' </summary>
    Public Function get_meteo_etu_m(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal datapath As String, ByVal outpath As String, ByVal horname As String, ByVal period_TTX As Short, ByVal period_GHX As Short, ByVal Ta_WiMoX As Short, ByVal Ta_SoMoX As Short, ByVal Gh_WiMoX As Short, ByVal Gh_SoMoX As Short, ByVal Ta_extrX As Short, ByVal gh_extrX As Short, ByVal Ta_yearX As Short, ByVal Gh_yearX As Short, ByVal randomseedX As Short, ByVal codex As String, key As String) As mnd_class1.f15_16s
        globaldefinitions.timesys = 0 ' Parameter nicht Verändern

        globaldefinitions.SHHIF = False

        globaldefinitions.SIndex = 0

        globaldefinitions.SName = "hott"

        globaldefinitions.Fix_Albedo = -999
        globaldefinitions.STyp = 5
        globaldefinitions.Formattyp = 13

        globaldefinitions.TL_varied = True
        globaldefinitions.Tilt_model = 0
        globaldefinitions.diffuse_model = 0
        globaldefinitions.tempvariante = 0
        globaldefinitions.yearx = 2005
        globaldefinitions.IZRMProv = -30

        globaldefinitions.gen_variante = 1
        globaldefinitions.option_tmy3 = False ' choose TMY2
        Dim site_data As New mnd_class1.f15_16s()


        Try

            site_data.Initialize()

            For j As Int64 = 0 To 15
                For i As Int64 = 0 To 14 ' Vorbelegung der Fehlerflag
                    site_data.fd(j, i) = -999
                Next i
            Next

            globaldefinitions.datadir = datapath
            globaldefinitions.outputdir = outpath
            If globaldefinitions.userdir = "" Then globaldefinitions.userdir = datapath

            If System.IO.File.Exists(globaldefinitions.userdir + "meteonorm8_small.sqlite") = False Then
                site_data.fd(0, 14) = 12
                Return site_data
            End If

            ' The code must match exactly; a mismatch returns 13 in fd(0, 14).
            If codex <> "<ACCESS_CODE_ETU>" Then
                site_data.fd(0, 14) = 13
                Return site_data
            End If


            globaldefinitions.latitude = lat
            globaldefinitions.longitude = lon
            globaldefinitions.altitude = alt ' Höhe erzwingen
            If globaldefinitions.altitude <= -999 Then
                globaldefinitions.altitude = Turbidity.Get_Altitude(globaldefinitions.latitude,
                 globaldefinitions.longitude,
                 globaldefinitions.datadir)
            End If
            If tzone >= -12 Then
                globaldefinitions.IZzoneProv = tzone
            Else


                globaldefinitions.IZZone = InterPolation.calc_timezone(globaldefinitions.datadir,
                  globaldefinitions.latitude,
                  globaldefinitions.longitude)
                globaldefinitions.IZzoneProv = globaldefinitions.IZZone
            End If

            globaldefinitions.lokalProv = lage
            'check for valid key
            If IsLicenseValid(key, lat, lon) = False Then
                site_data.fd(0, 14) = 199
                Return site_data
            End If


            globaldefinitions.SIndexProv = globaldefinitions.SIndex
            globaldefinitions.STypProv = globaldefinitions.STyp
            ' The caller's seed is stored only after the license check passes, and the single
            ' calculation run uses it.
            globaldefinitions.RandomSeed = randomseedX

            Call Sonne.Monatsname_dll()
            Call Sonne.DayNrofMonth_dll()
            globaldefinitions.FlAziDeg = 0
            globaldefinitions.FlNeigDeg = 0

            'ini
            Call Sonne.SetPlane(globaldefinitions.FlNeigDeg, globaldefinitions.FlAziDeg)

            Dim IM, spalte As Int64
            Dim monatnummer As Short

            Dim TLres As Single = Turbidity.TLxx_scs(globaldefinitions.datadir,
               12,
               globaldefinitions.latitude,
               globaldefinitions.longitude,
               globaldefinitions.altitude)

            'Check which adaption is activated 
            globaldefinitions.scenX = 0

            If period_GHX >= 0 And period_GHX <= 1 Then
                globaldefinitions.Period_AdaptionR = period_GHX
            Else
                globaldefinitions.Period_AdaptionR = 1
            End If

            If period_TTX >= 0 And period_TTX <= 1 Then
                globaldefinitions.Period_Adaption = period_TTX
            Else
                globaldefinitions.Period_Adaption = 1
            End If


            If globaldefinitions.Period_Adaption = 0 Then

                beginnPT = 1961
                endPT = 1990

            Else

                beginnPT = 2000
                endPT = 2009


            End If


            If globaldefinitions.Period_AdaptionR = 0 Then

                beginnPG = 1981
                endPG = 1990

            Else

                beginnPG = 1991
                endPG = 2010


            End If

            globaldefinitions.Ta_WiMo = Ta_WiMoX
            globaldefinitions.Ta_SoMo = Ta_SoMoX
            globaldefinitions.Gh_WiMo = Gh_WiMoX
            globaldefinitions.Gh_SoMo = Gh_SoMoX
            globaldefinitions.Ta_extr = Ta_extrX
            globaldefinitions.gh_extr = gh_extrX
            globaldefinitions.Ta_year = Ta_yearX
            globaldefinitions.Gh_year = Gh_yearX


            If globaldefinitions.yearx Mod 4 = 0 And globaldefinitions.yearx <> 2100 Then

                'leap year
                For IM = 0 To 13
                    globaldefinitions.sy(IM) = 1
                Next IM

            Else

                For IM = 0 To 13
                    globaldefinitions.sy(IM) = 0
                Next IM


            End If


            Call InterPolation.set_location_params_dll()

            If horname.Length > 0 Then
                If horname = "auto" Then
                    Call horizont.calc_horizonline()
                Else
                    If horname <> "-999" Then Call horizont.HoriChoose(globaldefinitions.outputdir + horname)
                End If
            End If

            site_data.fd(0, 14) = 0

            Try
                Chain_algorithms.calculate_x()
            Catch ex As Exception
                ' After a numeric failure code is stored, processing continues; an exception from
                ' the following calls then goes to the outer handler, which keeps that code.
                site_data.fd(0, 14) = CSng(Fix(ex.Message))
            End Try


            Chain_algorithms.calc_normtemp() ' with adapted min Temp
            Chain_algorithms.calc_hs_mean()

            spalte = -1

            ' The loop runs through element 12, so column 12 holds the same element 12 values that
            ' column 14 repeats below.
            For monatnummer = 0 To 12

                spalte = spalte + 1
                site_data.fd(0, spalte) = globaldefinitions.bgi(monatnummer)
                site_data.fd(1, spalte) = globaldefinitions.ddi(monatnummer)
                site_data.fd(2, spalte) = globaldefinitions.ffi(monatnummer)
                site_data.fd(3, spalte) = globaldefinitions.ffi(monatnummer) * 0.97    'dw10
                site_data.fd(4, spalte) = -999
                site_data.fd(5, spalte) = globaldefinitions.rri(monatnummer)
                site_data.fd(6, spalte) = globaldefinitions.ppi(monatnummer)
                site_data.fd(7, spalte) = globaldefinitions.tti(monatnummer)
                site_data.fd(8, spalte) = globaldefinitions.rhi(monatnummer)
                site_data.fd(9, spalte) = globaldefinitions.bkmonth(monatnummer)
                If globaldefinitions.SHF Then site_data.fd(10, spalte) = globaldefinitions.dhhmonth(monatnummer) Else site_data.fd(10, spalte) = globaldefinitions.DhMonth(monatnummer)

                site_data.fd(11, spalte) = globaldefinitions.ghlumm(monatnummer)
                site_data.fd(12, spalte) = globaldefinitions.irumon(monatnummer)
                site_data.fd(13, spalte) = globaldefinitions.irdmon(monatnummer)
                site_data.fd(14, spalte) = globaldefinitions.snowmon(monatnummer)

                site_data.fd(15, spalte) = globaldefinitions.hs_meanM(monatnummer)

            Next monatnummer

            ' Column 13 is written after the loop, so only rows 0–3 change and rows 4–15 keep
            ' -999.
            If globaldefinitions.Period_Adaption = 0 Then

                site_data.fd(0, 13) = 1961

                site_data.fd(1, 13) = 1990

                site_data.fd(2, 13) = beginnPG

                site_data.fd(3, 13) = endPG
            Else
                site_data.fd(0, 13) = 2000

                site_data.fd(1, 13) = 2009

                site_data.fd(2, 13) = beginnPG

                site_data.fd(3, 13) = endPG
            End If

            ' Row 13 of column 14 is not assigned and keeps -999; row 14 receives SHF as -1 or 0.
            site_data.fd(1, 14) = globaldefinitions.bgi(12)
            site_data.fd(2, 14) = globaldefinitions.ddi(12)
            site_data.fd(3, 14) = globaldefinitions.ffi(12)
            site_data.fd(4, 14) = globaldefinitions.ppi(12)
            site_data.fd(5, 14) = globaldefinitions.rri(12)
            site_data.fd(6, 14) = globaldefinitions.tti(12)
            site_data.fd(7, 14) = globaldefinitions.rhi(12)
            site_data.fd(8, 14) = globaldefinitions.bkmonth(12)
            If globaldefinitions.SHF Then site_data.fd(9, 14) = globaldefinitions.dhhmonth(12) Else site_data.fd(9, 14) = globaldefinitions.DhMonth(12)
            site_data.fd(10, 14) = globaldefinitions.ghlumm(12)
            site_data.fd(11, 14) = globaldefinitions.irumon(12)
            site_data.fd(12, 14) = globaldefinitions.irdmon(12)
            site_data.fd(14, 14) = globaldefinitions.SHF 'Diffuse Method
            site_data.fd(15, 14) = globaldefinitions.tt_din 'Thermal Time Constant

            Return site_data

        Catch ex As Exception
            ' Only a status still at 0 becomes -999, so codes 12, 13, 199 or one from a failed
            ' calculation are returned unchanged.
            If site_data.fd(0, 14) = 0 Then site_data.fd(0, 14) = -999
            Return site_data

        End Try
    End Function

End Module
