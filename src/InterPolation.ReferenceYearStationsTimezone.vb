' Loads reference-year data and location settings into module-level state for the interpolation
' module. DRYNummer maps the chosen SIndex to a record number DRYNr, a flag SHHF and a code
' SKuerzel. DRYm then reads record DRYNr of drymm2.rdm into the twelve monthly slots of mnd_70
' plus an annual slot, so DRYNummer must run first. WMOHighHor also overwrites SHHF from a
' tab-separated station table, and calc_timezone looks up a time-zone value in a quarter-degree
' grid file. Rest_InterpolGeo runs the remaining InterPolGeo steps in a fixed order.
Option Strict Off
Option Explicit On

Imports PVModelling

Partial Public Module InterPolation

    ''' <summary>
    ''' Reads one 144-value record and spreads it over twelve-month blocks. Slot 12 of each mnd_70
    ''' array collects a running sum inside the loop and becomes the annual mean afterwards, so it
    ''' has to be zeroed before the loop starts.
    ''' </summary>
    Friend Sub DRYm()
        'open drymm2.rdm to determine real Dry-Year for chosen INDEX
        'day, month, hour, end of hour?,
        'extraterr.rad, global rad, temperatures, rel hum, wind speed, precip.

        Dim SDry As Short
        ' Static keeps the buffer between calls, but each call overwrites all 144 values with
        ' record DRYNr.
        Static Dry(143) As Single
        Dim Dx, MX As Short

        SDry = FreeFile()
        ' The record length is 144 singles (576 bytes), so record n of the file is exactly one
        ' station's array; DRYNr must already be set by DRYNummer.
        FileOpen(SDry, datadir & "drymm2.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, Len(Dry(0)) * 144)
        FileGet(SDry, Dry, DRYNr)

        'clear fields
        mnd_70.ffei(12) = 0
        mnd_70.ffni(12) = 0
        mnd_70.tti(12) = 0
        mnd_70.rhi(12) = 0
        mnd_70.ppi(12) = 0
        mnd_70.ghi(12) = 0
        mnd_70.ffi(12) = 0
        mnd_70.tdi(12) = 0
        mnd_70.tpsi(12) = 0
        mnd_70.bgi(12) = 0
        mnd_70.rri(12) = 0
        mnd_70.sdi(12) = 0

        ' Values are stored as consecutive twelve-month blocks: ffei at 0, tti at 24, rhi 36, ppi
        ' 48, rri 60, ghi 72, sdi 84, ffi 96, tdi 108, tpsi 120 and bgi 132; offsets 12 to 23 are
        ' not copied here.
        For Dx = 0 To 11
            mnd_70.ffei(Dx) = Dry(Dx)

            mnd_70.ffei(12) = mnd_70.ffei(12) + mnd_70.ffei(Dx)

            mnd_70.tti(Dx) = Dry(Dx + 24)
            mnd_70.tti(12) = mnd_70.tti(12) + mnd_70.tti(Dx)
            mnd_70.rhi(Dx) = Dry(Dx + 36)
            mnd_70.rhi(12) = mnd_70.rhi(12) + mnd_70.rhi(Dx)
            mnd_70.ppi(Dx) = Dry(Dx + 48)
            mnd_70.ppi(12) = mnd_70.ppi(12) + mnd_70.ppi(Dx)
            mnd_70.rri(Dx) = Dry(Dx + 60)
            mnd_70.rri(12) = mnd_70.rri(12) + mnd_70.rri(Dx)
            mnd_70.ghi(Dx) = Dry(Dx + 72)
            mnd_70.ghi(12) = mnd_70.ghi(12) + mnd_70.ghi(Dx)
            mnd_70.sdi(Dx) = Dry(Dx + 84)
            mnd_70.sdi(12) = mnd_70.sdi(12) + mnd_70.sdi(Dx)
            mnd_70.ffi(Dx) = Dry(Dx + 96)
            mnd_70.ffi(12) = mnd_70.ffi(12) + mnd_70.ffi(Dx)
            mnd_70.tdi(Dx) = Dry(Dx + 108)
            mnd_70.tdi(12) = mnd_70.tdi(12) + mnd_70.tdi(Dx)
            mnd_70.tpsi(Dx) = Dry(Dx + 120)
            mnd_70.tpsi(12) = mnd_70.tpsi(12) + mnd_70.tpsi(Dx)
            mnd_70.bgi(Dx) = Dry(Dx + 132)
            mnd_70.bgi(12) = mnd_70.bgi(12) + mnd_70.bgi(Dx)

            ' ffni is the second component of a vector whose length is ffi and whose first
            ' component is ffei; for ffi = 5 and ffei = 3 it gives 4.
            mnd_70.ffni(Dx) = System.Math.Sqrt(mnd_70.ffi(Dx) ^ 2 - mnd_70.ffei(Dx) ^ 2)

            mnd_70.ffni(12) = mnd_70.ffni(12) + mnd_70.ffni(Dx)

            If mnd_70.ffei(Dx) > 0 Then
                ' RDTODG is 180/pi. For ffei = 3 and ffni = 4, atan(4/3) is 53.13 degrees, so
                ' the direction is 90 - 53.13 = 36.87, and CShort rounds it to 37.
                mnd_70.ddi(Dx) = CShort(90 - RDTODG * System.Math.Atan(mnd_70.ffni(Dx) / mnd_70.ffei(Dx)))
            Else
                ' For ffei = -3 and ffni = 4, atan(4/-3) is -53.13 degrees, so the direction is
                ' 270 + 53.13, stored as 323.
                If mnd_70.ffei(Dx) < 0 Then
                    mnd_70.ddi(Dx) = CShort(270 - RDTODG * System.Math.Atan(mnd_70.ffni(Dx) / mnd_70.ffei(Dx)))
                Else
                    ' With ffei at zero, the angle comes from the sign of ffni alone; when both
                    ' are zero, ddi for that month is not assigned and keeps whatever it held
                    ' before.
                    If mnd_70.ffni(Dx) > 0 Then
                        mnd_70.ddi(Dx) = 360
                    Else
                        If mnd_70.ffni(Dx) < 0 Then
                            mnd_70.ddi(Dx) = 180
                        End If
                    End If
                End If
            End If
        Next

        FileClose(SDry)

        ' Only the two components become means here; ffi(12) stays a sum until later, so the test
        ' below still sees the raw total.
        mnd_70.ffei(12) = mnd_70.ffei(12) / 12
        mnd_70.ffni(12) = mnd_70.ffni(12) / 12


        ' With no total speed, the annual direction is the rounded plain average of the twelve
        ' monthly angles; otherwise it is derived from the mean components with the same quadrant
        ' rules as the monthly values.
        If mnd_70.ffi(12) <= 0 Then
            mnd_70.ddi(12) = 0
            For Dx = 0 To 11
                mnd_70.ddi(12) = mnd_70.ddi(12) + mnd_70.ddi(Dx)
            Next
            mnd_70.ddi(12) = CShort(mnd_70.ddi(12) / 12)
        Else
            If mnd_70.ffei(12) > 0 Then
                mnd_70.ddi(12) = CShort(90 - RDTODG * System.Math.Atan(mnd_70.ffni(12) / mnd_70.ffei(12)))
            Else
                If mnd_70.ffei(12) < 0 Then
                    mnd_70.ddi(12) = CShort(270 - RDTODG * System.Math.Atan(mnd_70.ffni(12) / mnd_70.ffei(12)))
                Else
                    If mnd_70.ffni(12) > 0 Then
                        mnd_70.ddi(12) = 360
                    Else
                        If mnd_70.ffni(12) < 0 Then
                            mnd_70.ddi(12) = 180
                        End If
                    End If
                End If
            End If
        End If

        mnd_70.tti(12) = mnd_70.tti(12) / 12
        mnd_70.rhi(12) = mnd_70.rhi(12) / 12
        mnd_70.ppi(12) = mnd_70.ppi(12) / 12
        mnd_70.ghi(12) = mnd_70.ghi(12) / 12
        mnd_70.ffi(12) = mnd_70.ffi(12) / 12
        mnd_70.tdi(12) = mnd_70.tdi(12) / 12
        mnd_70.tpsi(12) = mnd_70.tpsi(12) / 12
        mnd_70.bgi(12) = mnd_70.bgi(12) / 12

        ' SIF is set to -1 after every record load.
        mnd_70.SIF = -1

    End Sub


    ''' <summary>
    ''' Resolves SIndex into DRYNr, SHHF and, for indices 101 to 122, the four-letter SKuerzel. An
    ''' index with no case leaves DRYNr at 0, SHHF False and SKuerzel untouched; for example, 157 is
    ''' not listed and so ends with SHHF False.
    ''' </summary>
    Friend Sub DRYNummer()

        'determine DRY-File-Number

        SHHF = False

        DRYNr = 0
        Dim Nummer As Short = 0
        Select Case SIndex
            Case 101 'Berlin-Dahlem
                DRYNr = 16
                Nummer = 53
                SHHF = False
                SKuerzel = "BERD"

            Case 102 'Geneva
                DRYNr = 10
                Nummer = 31
                SHHF = False
                SKuerzel = "GVED"

            Case 103 ' "Basel
                DRYNr = 15
                Nummer = 48
                SHHF = False
                SKuerzel = "BASD"

            Case 104 'Chur
                DRYNr = 3
                Nummer = 19
                SHHF = True
                SKuerzel = "CHUD"


            Case 105 'Saentis
                DRYNr = 14
                Nummer = 44
                SHHF = False
                SKuerzel = "SMAD"

            Case 106 'Altdorf
                DRYNr = 1
                Nummer = 14
                SHHF = True
                SKuerzel = "ALTD"

            Case 107 'Davos
                DRYNr = 7
                Nummer = 28
                SHHF = True
                SKuerzel = "DAVD"

            Case 108 'Glarus
                DRYNr = 9
                Nummer = 30
                SHHF = True
                SKuerzel = "GLAD"

            Case 109 'Interlaken
                DRYNr = 6
                Nummer = 25
                SHHF = True
                SKuerzel = "INTD"

            Case 110 'La Chaux de Fonds
                DRYNr = 12
                Nummer = 38
                SHHF = False
                SKuerzel = "CDFD"

            Case 111 'Locarno
                DRYNr = 5
                Nummer = 22
                SHHF = False
                SKuerzel = "MAGD"

            Case 112 'Luzern
                DRYNr = 13
                Nummer = 41
                SHHF = False
                SKuerzel = "LUZD"

            Case 113 'Samedan
                DRYNr = 2
                Nummer = 18
                SHHF = True
                SKuerzel = "SAMD"

            Case 114 'Sion
                DRYNr = 4
                Nummer = 21
                SHHF = True
                SKuerzel = "SIOD"

            Case 115 'Stgallen
                DRYNr = 8
                Nummer = 29
                SHHF = False
                SKuerzel = "STGD"

            Case 116 'Kloten
                DRYNr = 11
                Nummer = 32
                SHHF = False
                SKuerzel = "KLOD"
            Case 117 '"Guttannen
                DRYNr = 17
                Nummer = 54
                SHHF = False
                SKuerzel = "GUTD"

            Case 118 'Lugano
                DRYNr = 18
                Nummer = 17
                SHHF = False
                SKuerzel = "LUGD"

            Case 119 'Meiringen
                DRYNr = 19
                Nummer = 10
                SHHF = False
                SKuerzel = "MVED"
            Case 120 'Payern
                DRYNr = 20
                Nummer = 2
                SHHF = False
                SKuerzel = "PAYD"

            Case 121 'Piotta Nord
                DRYNr = 21
                Nummer = 34
                SHHF = False
                SKuerzel = "PUYD"

            Case 122 'Wynau
                DRYNr = 22
                Nummer = 4
                SHHF = False
                SKuerzel = "WYND"


            ' From here on only SHHF is chosen; the record number comes from the formula after the
            ' Select.
            Case 123 To 130 ' train

                SHHF = False

            Case 131 '"Ghi Aargau" 'Altenrhein, Koeppel Winterthur
                SHHF = True

            Case 132 'Walenstadt
                SHHF = False

            Case 133 To 134 'Germany
                SHHF = True

            Case 135 To 141 'France
                SHHF = False

            Case 142 To 144 'Netherlands
                SHHF = True

            Case 145 'Netherlands De Kooy
                SHHF = False

            Case 146 To 147 'England, Ireland
                SHHF = False

            Case 148 ' Bundeswasserstr. Rhine, Ems
                SHHF = False

            Case 149 'Belgium
                SHHF = True

            Case 150 To 151 'France, United Kingdon
                SHHF = False

            Case 152 'Norway
                SHHF = True

            Case 153 To 154 'Sweden, United Kingdom
                SHHF = False

            Case 155 To 156 'Denmark
                SHHF = True
            Case 158 To 161 ' various ger, us
                SHHF = False

            Case 162 'austria
                SHHF = True

            Case 163 'Spain
                SHHF = False

            Case 164 To 166 'Italy, ecolic
                SHHF = True

            Case 167 'Switzerland Mtto
                SHHF = False

            Case 168 To 172 'Denmark
                SHHF = True

            Case 173 To 174 'Denmark, Estonia
                SHHF = False

            Case 175 To 176 'latvia, lithuania
                SHHF = True
            Case 177 To 182 'Poland, czech rep
                SHHF = False
            Case 183 To 190
                SHHF = True
            Case 191 To 192 'Romania, US
                SHHF = False
            Case 193 To 196 'US, 
                SHHF = True
            Case 197 To 198 'US, Montenegro
                SHHF = False
            Case 199 To 200 ' Serbia
                SHHF = True
            Case 201 To 218 'germany
                SHHF = False
            Case 219 To 220 'Slovakis
                SHHF = True

            Case 221 To 222  'spain
                SHHF = False
            Case 223 To 224 'SPAIN, FRANEC
                SHHF = True

            Case 225 To 226 'NL, LU
                SHHF = False
            Case 227 To 230 'UK
                SHHF = True
            Case 231 To 232 'ROMANIA, GR
                SHHF = False
            Case 233 To 236 ' bulgaria Portugal
                SHHF = True
            Case 237 To 238 'rest of the world
                SHHF = False
            Case 239 To 242 'Argentinia
                SHHF = True
            Case 243 To 244 'PERU, SYCHELLES
                SHHF = False
            Case 245 To 246 'Fiji, Mexico
                SHHF = True
            Case 247 To 250 'pacific to madagaskar
                SHHF = False
            Case Is > 250
                SHHF = False
        End Select

        ' Indices from 123 upward map directly, so SIndex 131 gives DRYNr 31; the table values for
        ' 118 to 122 already follow the same offset.
        If SIndex >= 123 Then DRYNr = CShort(SIndex - 100)

        SHHIF = False

        ' When no case has set a record number, an STyp of 1 is switched to 5.
        If (DRYNr = 0) And (STyp = 1) Then STyp = 5

    End Sub

    ''' <summary>
    ''' Scans the whole table and sets SHHF to True only if the line whose first field equals SIndex
    ''' passes the threshold test. SHHF is reset first, so a missing or failing station leaves it
    ''' False.
    ''' </summary>
    Friend Sub WMOHighHor()

        Dim Num, Datei, nx As Short
        Dim HGH As Single
        Dim sum_ghr As Single
        Dim station_id As Long
        Dim month_glo As Single
        SHHF = False
        Try
            Datei = FreeFile()
            FileOpen(Datei, datadir & "station_hhor7.txt", OpenMode.Input)

            Num = -1

            Do Until EOF(Datei)
                Dim spaceData = LineInput(Datei)
                Dim data = spaceData.Split(ControlChars.Tab)
                Num = CShort(Num + 1)

                ' Every line must have 13 tab-separated fields, the station id followed by twelve
                ' monthly values; one bad line aborts the whole scan.
                If data.Length <> 13 Then Throw New Exception("Invalid number of values in file station_hhor7.txt")
                station_id = CLng(data(0))

                ' HGH starts at 1, so it holds the largest month or 1 if no month is higher. Val
                ' turns non-numeric text into 0 rather than throwing.
                HGH = 1
                sum_ghr = 0
                For nx = 0 To 11

                    month_glo = CSng(Val(data(nx + 1)))

                    If month_glo > HGH Then HGH = month_glo
                    sum_ghr = sum_ghr + month_glo
                Next nx

                ' For example, one month at 1.1 and the rest at 0 gives HGH 1.1 and a sum of 1.1,
                ' which passes both tests.
                If HGH > 1.06 And sum_ghr > 1.04 Then
                    If station_id = SIndex Then SHHF = True

                End If
            Loop

            FileClose(Datei)

            Exit Sub

        Catch ex As Exception

            ' Any failure, including a non-numeric id or a short line, closes the file and
            ' surfaces only as the code "107"; the original message is dropped.
            FileClose(Datei)
            Throw New Exception("107")

        End Try

    End Sub

#Disable Warning BC42105  'Not all control paths return a value
#Disable Warning BC42105  ' Function can miss a return value
    ''' <summary>
    ''' Looks up the zone in a global grid of 1440 columns per record, four cells per degree. It
    ''' returns 0 for longitudes outside -180 to 180 or on any read error.
    ''' </summary>
    Public Function calc_timezone(ByVal datadirX As String, ByVal lat As Single, ByVal lon As Single) As Single
        Dim tz_zones(1439) As Single, Nummer_x, line, column As Short

        If lon < -180 Or lon > 180 Then
            calc_timezone = 0  'required for software
            Exit Function

        End If
        ' Clamping keeps the column in 1 to 1439, so the wrap-around checks below do not change it
        ' for accepted longitudes.
        If lon < -179.75 Then lon = -179.75
        If lon > 179.75 Then lon = 179.75
        Try
            Nummer_x = FreeFile()
            FileOpen(Nummer_x, datadirX & "timezones_hr.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, Len(tz_zones(0)) * 1440)
            ' For lat 47.5 and lon 8.5, line is Int(41.5 * 4) + 1 = 167 and column is Int(188.5 *
            ' 4) = 754. Latitudes above 89 give a line below 1, which is clamped to the first
            ' record.
            line = CShort((Int((89 - lat) * 4)) + 1)
            column = CShort(Int((180 + lon) * 4))
            If column < 1 Then column = CShort(column + 1440)
            If column > 1440 Then column = CShort(column - 1440)
            If line < 1 Then line = 1
            If line > 712 Then line = 712
            FileGet(Nummer_x, tz_zones, line)
            FileClose(Nummer_x)
            Dim tz_new As Single = tz_zones(column)
            ' The grid value is replaced by the rounded longitude zone Fix(lon/15 + 0.5) when the
            ' two differ by more than 3 but less than 21; larger gaps, such as 12 against -11
            ' across the date line, are kept. For lon 8.5 the longitude zone is Fix(1.07) = 1.
            If Math.Abs(tz_new - Fix(lon / 15 + 0.5)) > 3 And Math.Abs(tz_new - Fix(lon / 15 + 0.5)) < 21 Then tz_new = Fix(lon / 15 + 0.5)

            calc_timezone = tz_new   'required for software

        Catch ex As Exception
            calc_timezone = 0 'required for software
        End Try


    End Function
#Enable Warning BC42105 ' Function can miss a return value
#Enable Warning BC42105 ' Not all control paths return a value


    ''' <summary>
    ''' Runs the remaining interpolation steps in a fixed order, choosing the _tmy3usa variants for
    ''' FF and Td when option_tmy3 is set. It shows one warning at the end if any of the seven
    ''' station flags is below 4.
    ''' </summary>
    Friend Sub Rest_InterpolGeo()

        If option_tmy3 Then FFInterPolGeo_tmy3usa() Else FFInterPolGeo()

        DDInterPolGeo()
        RRInterPolGeo()
        SdInterPolGeo()
        ' Td interpolation runs only when tdi entries 0 and 6 are both below -100; if either
        ' already holds a larger value, the existing tdi values are kept.
        If ((tdi(0) < -100) And (tdi(6) < -100)) Then
            If option_tmy3 Then TdInterPolGeo_tmy3usa() Else TdInterPolGeo()
        End If

        RDInterPolGeo()
        If NStatTaFlag < 4 Or NStatGhFlag < 4 Or NStatFFFlag < 4 Or NStatTdFlag < 4 Or NStatRRFlag < 4 Or NStatSDFlag < 4 Or NStatRDFlag < 4 Then
            Message_FewStat()

        End If

    End Sub


End Module
