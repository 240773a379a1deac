' Sets shared module fields for one site, runs calculate_x, and packs the results into an array
' that also carries a status code. get_meteo_jalrotix returns hourly columns of month, day, hour,
' ta, gh and 153 GkHel values, plus a summary column. get_meteo_jaltatro returns yearly means of
' the first 24 GkHel entries. Both follow the same order: reset the settings, check for
' meteonorm8_small.sqlite in userdir and check the access code, then set location, time zone and
' leap flags before calculate_x reads them. Failures are reported through the status cell rather
' than thrown to the caller.
Imports MN8.Shared
Imports System.IO
Imports System.Data.SQLite
Imports PVModelling.MinuteSplitter
Imports Microsoft.VisualBasic.DateAndTime
Imports RdmTools.Lib

Partial Public Module mnd_module1

    ''' <summary>
    ''' The status sits in fd(0, 8760). It is 12 when the database file is missing, 13 for a wrong
    ''' access code and 0 on success. It can also be a number taken from calculate_x's exception
    ''' message, or -999 for other failures. fd(1, 8760) and fd(2, 8760) receive ghi(12) and
    ''' tti(12).
    ''' </summary>
    Public Function get_meteo_jalrotix(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Int16,
                             ByVal datapath As String, ByVal randomseedx As Int16, ByVal codex As String) As mnd_class1.f8761_158s

        ' Both functions in this module write these same module-level fields, so each call resets
        ' all of them and the result does not depend on which function ran before.
        timesys = 0
        SHHIF = False
        SIndex = 0
        SName = "jalrotix"
        Fix_Albedo = -999
        STyp = 5
        Formattyp = 1
        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        yearx = 2005
        IZRMProv = -30
        gen_variante = 1
        outputdir = datapath
        horiname = ""
        Period_Adaption = 1
        Period_AdaptionR = 1
        ' Formattyp was set to 1 above and is overwritten here, so 38 is the value in force when
        ' calculate_x runs.
        Formattyp = 38
        RandomSeed = randomseedx

        FlAziDeg = 0
        FlNeigDeg = 0
        Sonne.SetPlane(FlNeigDeg, FlAziDeg)

        Dim f8761_jalrotix1 As mnd_class1.f8761_158s

        f8761_jalrotix1 = New mnd_class1.f8761_158s


        Try

            f8761_jalrotix1.Initialize()
            ' Every cell starts at -999, including the status column 8760, so any cell the loops
            ' never reach reads as missing.
            For i As Int64 = 0 To 157
                For k As Int64 = 0 To 8760
                    f8761_jalrotix1.fd(i, k) = -999
                Next
            Next

            datadir = datapath
            If userdir = "" Then userdir = datapath

            ' userdir falls back to datapath only when it is empty, and the path is built by plain
            ' concatenation, so the directory string must end with a separator.
            If (Not System.IO.File.Exists(userdir & "meteonorm8_small.sqlite")) Then
                f8761_jalrotix1.fd(0, 8760) = 12
                get_meteo_jalrotix = f8761_jalrotix1
                Exit Function
            End If

            If codex <> "YOUR-ACCESS-CODE" Then
                f8761_jalrotix1.fd(0, 8760) = 13
                get_meteo_jalrotix = f8761_jalrotix1
                Exit Function
            End If


            latitude = lat
            longitude = lon
            altitude = alt

            ' An altitude of -999 or less requests a lookup from datadir in place of the given
            ' value.
            If altitude <= -999 Then
                altitude = get_Altitude(latitude, longitude, datadir)
            End If

            ' Any tzone of -12 or above is used as given, and lower values make calc_timezone
            ' derive the zone from the coordinates.
            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If

            If lage >= 0 Then
                lokalProv = lage
            Else
                lokalProv = 0
            End If
            SIndexProv = SIndex
            STypProv = STyp

            Call Sonne.Monatsname_dll()
            Call Sonne.DayNrofMonth_dll()

            Dim scs As Single
            scs = TLxx_scs(datadir, 12, latitude, longitude, altitude)

            scenX = 0 'berechnung_nach
            beginnPT = 2000
            endPT = 2009
            beginnPG = 1991
            endPG = 2010

            Ta_WiMo = 0
            Ta_SoMo = 0
            Gh_WiMo = 0
            Gh_SoMo = 0
            Ta_extr = 0
            gh_extr = 0
            Ta_year = 0
            Gh_year = 0

            ' yearx is fixed at 2005 and 2005 Mod 4 = 1, so the else branch runs and every sy
            ' entry is 0.
            If yearx Mod 4 = 0 And yearx <> 2100 Then
                For u As Int64 = 0 To 13
                    sy(u) = 1
                Next
            Else
                For u As Int64 = 0 To 13
                    sy(u) = 0
                Next
            End If

            Call set_location_params_dll()

            ' The status is set to 0 before calculate_x so that the inner catch can overwrite it
            ' with a code, and the outer catch can still recognise an unset status.
            f8761_jalrotix1.fd(0, 8760) = 0
            Try
                Call calculate_x()
            Catch ex As Exception
                f8761_jalrotix1.fd(0, 8760) = Fix(ex.Message)
            End Try

            Dim i4 As Int16
            Dim m As Int64
            m = -1

            ' m counts hours from 0 across the whole year and serves as the column index. Rows
            ' hold month 1..12, day of month from 1, hour 1..24, ta, gh, then GkHel entries 0..152
            ' in rows 5..157. For example, if DaysPerMonth(0) is 31, then 2 January at hi = 5
            ' lands in column 31*24 + 24 + 5 = 773.
            For i4 = 0 To 11
                dpm = DaysPerMonth(i4)

                For dofm = 0 To (dpm - 1)
                    ' The day of year is the zero-based day within the month plus the tnr entry
                    ' chosen by the month number (i4 + 1) and the leap flag sy.
                    dofy = dofm + tnr(i4 + 1, sy(i4 + 1))
                    Call SetDay(dofy)

                    For hi = 0 To 23
                        m = m + 1

                        Call SetHour(hi, True)  '!!!!!!!!! wichtig !!!!!!!!!!!!!

                        f8761_jalrotix1.fd(0, m) = i4 + 1
                        f8761_jalrotix1.fd(1, m) = dofm + 1
                        f8761_jalrotix1.fd(2, m) = hi + 1
                        f8761_jalrotix1.fd(3, m) = ta(dofy, hi)
                        f8761_jalrotix1.fd(4, m) = gh(dofy, hi)

                        For n2 As Int64 = 0 To 152
                            f8761_jalrotix1.fd(5 + n2, m) = GkHel(n2, dofy, hi)
                        Next n2

                    Next
                Next
            Next

            ' The summary values go into column 8760, which lies beyond the hourly columns, and
            ' fd(0, 8760) keeps the status.
            f8761_jalrotix1.fd(1, 8760) = ghi(12)
            f8761_jalrotix1.fd(2, 8760) = tti(12)

            get_meteo_jalrotix = f8761_jalrotix1

        Catch ex As Exception
            ' Only a status still at 0 becomes -999, so codes 12, 13 or a code from calculate_x
            ' survive. The partly filled array is returned either way.
            If f8761_jalrotix1.fd(0, 8760) = 0 Then f8761_jalrotix1.fd(0, 8760) = -999
            get_meteo_jalrotix = f8761_jalrotix1
        End Try

    End Function

    ''' <summary>
    ''' Column 0 holds the status in fd(0,0), using the same codes as get_meteo_jalrotix, followed
    ''' by ghi(12), tti(12) and the altitude actually used. Rows 2..25 of column 1 hold the yearly
    ''' means, while rows 0 and 1 of column 1 stay -999.
    ''' </summary>
    Public Function get_meteo_jaltatro(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Int16,
                             ByVal datapath As String, ByVal randomseedx As Int16, ByVal codex As String) As mnd_class1.f2_26s

        timesys = 0
        SHHIF = False
        SIndex = 0
        SName = "jaltatro"
        Fix_Albedo = -999
        STyp = 5
        Formattyp = 1
        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        yearx = 2005
        IZRMProv = -30
        gen_variante = 1
        outputdir = datapath
        horiname = ""
        Period_Adaption = 1
        Period_AdaptionR = 1
        Formattyp = 39
        RandomSeed = randomseedx

        FlAziDeg = 0
        FlNeigDeg = 0
        Sonne.SetPlane(FlNeigDeg, FlAziDeg)

        Dim f2_26_jaltatro1 As mnd_class1.f2_26s

        f2_26_jaltatro1 = New mnd_class1.f2_26s

        Try

            f2_26_jaltatro1.Initialize()
            ' Both columns of all 26 rows start at -999.
            For i As Int64 = 0 To 25
                For k As Int64 = 0 To 1
                    f2_26_jaltatro1.fd(i, k) = -999
                Next
            Next

            datadir = datapath
            If userdir = "" Then userdir = datapath

            If (Not System.IO.File.Exists(userdir & "meteonorm8_small.sqlite")) Then
                f2_26_jaltatro1.fd(0, 0) = 12
                get_meteo_jaltatro = f2_26_jaltatro1
                Exit Function
            End If

            If codex <> "YOUR-ACCESS-CODE" Then
                f2_26_jaltatro1.fd(0, 0) = 13
                get_meteo_jaltatro = f2_26_jaltatro1
                Exit Function
            End If


            latitude = lat
            longitude = lon
            altitude = alt

            If altitude <= -999 Then
                altitude = get_Altitude(latitude, longitude, datadir)
            End If

            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If

            If lage >= 0 Then
                lokalProv = lage
            Else
                lokalProv = 0
            End If
            SIndexProv = SIndex
            STypProv = STyp

            Call Sonne.Monatsname_dll()
            Call Sonne.DayNrofMonth_dll()

            Dim scs As Single
            scs = TLxx_scs(datadir, 12, latitude, longitude, altitude)

            scenX = 0 'berechnung_nach
            beginnPT = 2000
            endPT = 2009
            beginnPG = 1991
            endPG = 2010

            Ta_WiMo = 0
            Ta_SoMo = 0
            Gh_WiMo = 0
            Gh_SoMo = 0
            Ta_extr = 0
            gh_extr = 0
            Ta_year = 0
            Gh_year = 0

            If yearx Mod 4 = 0 And yearx <> 2100 Then
                For u As Int64 = 0 To 13
                    sy(u) = 1
                Next
            Else
                For u As Int64 = 0 To 13
                    sy(u) = 0
                Next
            End If

            Call set_location_params_dll()

            f2_26_jaltatro1.fd(0, 0) = 0
            Try
                Call calculate_x()
            Catch ex As Exception
                f2_26_jaltatro1.fd(0, 0) = Fix(ex.Message)
            End Try

            Dim i4 As Int16
            ' gk_y is a new local array that starts at zero. It sums each of the first 24 GkHel
            ' entries over every day and hour visited, and GkHel is read directly by dofy and hi
            ' without SetDay or SetHour.
            Dim gk_y(23) As Single

            For i4 = 0 To 11
                dpm = DaysPerMonth(i4)

                For dofm = 0 To (dpm - 1)
                    dofy = dofm + tnr(i4 + 1, sy(i4 + 1))

                    For hi = 0 To 23

                        For n2 As Int64 = 0 To 23
                            gk_y(n2) = gk_y(n2) + GkHel(n2, dofy, hi)
                        Next n2

                    Next
                Next
            Next

            f2_26_jaltatro1.fd(1, 0) = ghi(12)
            f2_26_jaltatro1.fd(2, 0) = tti(12)
            f2_26_jaltatro1.fd(3, 0) = altitude

            ' Each sum is divided by a fixed 8760, and entry n lands in row n + 2. For example, a
            ' sum of 1,314,000 for entry 0 gives 150 in fd(2, 1).
            For l As Int64 = 2 To 25

                f2_26_jaltatro1.fd(l, 1) = gk_y(l - 2) / 8760.0F
            Next

            get_meteo_jaltatro = f2_26_jaltatro1

        Catch ex As Exception
            ' As in the hourly function, only a status still at 0 becomes -999, and the partly
            ' filled array is returned.
            If f2_26_jaltatro1.fd(0, 0) = 0 Then f2_26_jaltatro1.fd(0, 0) = -999
            get_meteo_jaltatro = f2_26_jaltatro1
        End Try

    End Function

End Module
