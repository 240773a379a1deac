' Helpers for a climate-data program: point elevation lookups, region and nation tests, conversion
' between latitude/longitude and a projected coordinate pair, unit conversion and text formatting
' of weather values, hourly wind-direction statistics, and leap-year tables. The grid readers take
' a FreeFile handle, open a binary file under the given data directory in random mode, read one or
' a few whole rows of Int16 values, and close the file before returning. GeoKoord2, chkoord2,
' UniPX and winddir_proportion take no parameters for their main data: they read and write
' latitude, longitude, LaKoX, LaKoY, DruckIndex and the wind arrays directly, so those values must
' be set before the call. Most unit converters pass values below -998 through unchanged, so the
' -999 missing-value marker survives conversion and formatting.
Imports MN8.Shared

Namespace ProjectMath
Public Module math

    ''' <summary>
    ''' Each call creates a Helper.Altitude for the directory, asks it for one point, and disposes
    ''' it when the Using block ends, so nothing is cached between calls.
    ''' </summary>
    Public Function AltitudeX(ByVal datadirX As String, ByVal latitude As Single,
                              ByVal longitude As Single, Optional ByVal checkOnline As Boolean = True) As Int16
        Using r As New Helper.Altitude(datadirX, Nothing)
            Return r.GetAltitude(latitude, longitude, checkOnline)
        End Using
    End Function

    ''' <summary>
    ''' Same per-call pattern as AltitudeX, using the medium-resolution lookup.
    ''' </summary>
    Public Function AltitudeMediumRes(ByVal Lat As Single, ByVal Lon As Single, ByVal datadir As String) As Single

        Using r As New Helper.Altitude(datadir, Nothing)
            Return r.GetAltitudeMediumRes(Lat, Lon)
        End Using

    End Function

    ''' <summary>
    ''' Same per-call pattern as AltitudeX, using the 8 km lookup.
    ''' </summary>
    Public Function Altitude8Km(ByVal latitude As Single, ByVal longitude As Single, ByVal datadir As String) As Single
        Using r As New Helper.Altitude(datadir, Nothing)
            Return r.GetAltitude8Km(latitude, longitude)
        End Using
    End Function

    ''' <summary>
    ''' Reads one row of a Europe grid with 52 cells per degree and returns the cell's elevation,
    ''' -999 outside the grid, and 0 for negative cells.
    ''' </summary>
    Public Function Altitude_europe_2km(ByVal lat As Single, ByVal lon As Single, ByVal datadir As String) As Single
        Dim dateiNr As Int16 = FreeFile()
        Dim laenge, elevation As Int16
        Dim nBreite As Int16
        Const recSize As Short = 2028
        Dim ElevBuf(recSize - 1) As Int16

        Try
            ' The record length is in bytes, so each record holds recSize Int16 values, one full
            ' grid row.
            FileOpen(dateiNr, datadir & "europe_2km_v2.rdm", OpenMode.Random, OpenAccess.Read,
                     OpenShare.Shared, recSize * 2)

            ' Columns start at 11 degrees west and rows count down from the north edge; for lat
            ' 47, lon 8, laenge = Int(19*52) = 988 and nBreite = 1423 - Int(14*52) = 695.
            laenge = Int((lon + 11.0) * 52.0)
            nBreite = 1422 - Int((lat - 33.0) * 52.0) + 1

            ' Points outside the grid close the file and return -999 without reading.
            If laenge < 1 Or laenge > (recSize - 2) Or nBreite < 1 Or nBreite > 1421 Then
                Altitude_europe_2km = -999
                FileClose(dateiNr)
                Exit Function
            End If

            ' Reads record nBreite into the whole buffer; laenge is then used directly as a
            ' zero-based index into that row.
            FileGet(dateiNr, ElevBuf, nBreite)
            FileClose(dateiNr)
        Catch ex As Exception
            FileClose(dateiNr)
            ' The file is closed before rethrowing, and only the message is kept in the new
            ' exception.
            Throw New Exception(ex.Message)
        End Try
        elevation = ElevBuf(laenge)
        ' Negative cell values are clamped to 0.
        If elevation < 0 Then elevation = 0
        Altitude_europe_2km = elevation
    End Function

    ''' <summary>
    ''' Nearest-cell lookup in a world grid with 8 cells per degree: 2880 columns by 1440 rows, row
    ''' 1 at the north edge.
    ''' </summary>
    Public Function AltitudeX_0125(ByVal Lat As Single, ByVal Lon As Single, ByVal datadir As String) As Single
        Dim dateiNr As Int16 = FreeFile()
        Dim nBreite As Int16
        Dim nLaenge As Int16
        Const recSize As Short = 2880
        Dim elevBuf(recSize - 1) As Int16

        Try
            FileOpen(dateiNr, datadir & "world_0125g.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared,
                     recSize * 2)

            ' Column and row are 1-based; for Lat 47, Lon 8, nLaenge = Int(188*8) + 1 = 1505 and
            ' nBreite = 1440 - Int(137*8) = 344.
            nLaenge = Int((180 + Lon) * 8) + 1
            nBreite = 1440 - Int((90 + Lat) * 8)

            ' Longitudes outside -180..180 wrap by one full turn of 2880 columns, and rows past
            ' the south edge are clamped to the last row.
            If nLaenge < 1 Then nLaenge = nLaenge + 2880
            If nLaenge > 2880 Then nLaenge = nLaenge - 2880
            If nBreite > 1440 Then nBreite = 1440

            FileGet(dateiNr, elevBuf, nBreite)
            FileClose(dateiNr)
        Catch ex As Exception
            FileClose(dateiNr)
            Throw New Exception(ex.Message)
        End Try

        ' nLaenge is 1-based, so the zero-based buffer index is nLaenge - 1.
        AltitudeX_0125 = elevBuf(nLaenge - 1)

    End Function

    ''' <summary>
    ''' Smoothed version of AltitudeX_0125: it reads the cell's row and both neighbouring rows,
    ''' picks the 2x2 block of cell centres around the point, and returns their weighted mean.
    ''' </summary>
    Public Function AltitudeX_0125_smooth(ByVal Lat As Single, ByVal Lon As Single, _
                                          ByVal datadir As String) As Single
        Dim dateiNr As Int16 = FreeFile()
        Dim nBreite As Int16
        Dim nLaenge As Int16
        Const recSize As Short = 2880
        Dim elevBufc(recSize - 1) As Int16
        Dim elevBufn(recSize - 1) As Int16
        Dim elevBufs(recSize - 1) As Int16
        Dim elevDat(2, 2) As Int16
        Dim distx As Single
        Dim disty As Single
        Dim elevx As Single
        Dim dr0, dr1, dr2, dr3, drx As Single
        Dim elevm As Single
        Try
            FileOpen(dateiNr, datadir & "world_0125g.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared,
                     recSize * 2)

            nLaenge = Int((180 + Lon) * 8) + 1
            nBreite = 1440 - Int((90 + Lat) * 8)

            If nLaenge < 1 Then nLaenge = nLaenge + 2880
            If nLaenge > 2880 Then nLaenge = nLaenge - 2880
            If nBreite > 1440 Then nBreite = 1440

            FileGet(dateiNr, elevBufc, nBreite)
            ' Rows grow southward, so nBreite + 1 is the row to the south and nBreite - 1 the row
            ' to the north.
            FileGet(dateiNr, elevBufn, nBreite + 1)
            FileGet(dateiNr, elevBufs, nBreite - 1)
            FileClose(dateiNr)
        Catch ex As Exception
            FileClose(dateiNr)
            Throw New Exception(ex.Message)
        End Try

        ' First index is the column (0 west, 1 centre, 2 east) and second the row (0 south, 1
        ' centre, 2 north); (nLaenge + 2878) Mod 2880 and nLaenge Mod 2880 are the zero-based west
        ' and east neighbours, wrapping around the date line.
        elevDat(0, 1) = elevBufc((nLaenge + 2878) Mod 2880)
        elevDat(1, 1) = elevBufc(nLaenge - 1)
        elevDat(2, 1) = elevBufc(nLaenge Mod 2880)
        elevDat(0, 0) = elevBufn((nLaenge + 2878) Mod 2880)
        elevDat(1, 0) = elevBufn(nLaenge - 1)
        elevDat(2, 0) = elevBufn(nLaenge Mod 2880)
        elevDat(0, 2) = elevBufs((nLaenge + 2878) Mod 2880)
        elevDat(1, 2) = elevBufs(nLaenge - 1)
        elevDat(2, 2) = elevBufs(nLaenge Mod 2880)

        ' distx and disty are the point's fractional position inside its cell, measured eastward
        ' and northward from the cell's south-west corner.
        distx = (180 + Lon) * 8 - Int((180 + Lon) * 8)
        disty = (90 + Lat) * 8 - Int((90 + Lat) * 8)

        ' Above 0.5 the point lies past the cell centre, so the block uses this cell and its east
        ' or north neighbour; otherwise the west or south neighbour. dr0 and dr1 become the offset
        ' from the block's south-west cell centre, in cell units.
        If distx > 0.5 Then
            dr0 = distx - 0.5
            If disty > 0.5 Then
                dr1 = disty - 0.5
            Else
                dr1 = disty + 0.5
            End If
        Else
            dr0 = distx + 0.5
            If disty > 0.5 Then
                dr1 = disty - 0.5
            Else
                dr1 = disty + 0.5
            End If
        End If

        ' After the complement, each of the four weights is the distance from the point to the
        ' diagonally opposite cell centre, so nearer centres weigh more: dr2 goes with the
        ' south-west cell, dr3 the south-east, drx the north-east and the new dr0 the north-west.
        dr0 = 1 - dr0
        dr1 = 1 - dr1
        dr2 = System.Math.Sqrt(dr0 ^ 2 + dr1 ^ 2)
        dr3 = System.Math.Sqrt((1 - dr0) ^ 2 + dr1 ^ 2)
        drx = System.Math.Sqrt((1 - dr0) ^ 2 + (1 - dr1) ^ 2)
        dr0 = System.Math.Sqrt((dr0) ^ 2 + (1 - dr1) ^ 2)
        elevm = dr2 + dr3 + drx + dr0
        elevx = 0
        If distx > 0.5 Then
            If disty > 0.5 Then
                elevx = elevDat(1, 1) * dr2 + elevDat(2, 1) * dr3 + elevDat(2, 2) * drx + elevDat(1, 2) * dr0
            Else
                elevx = elevDat(1, 0) * dr2 + elevDat(2, 0) * dr3 + elevDat(2, 1) * drx + elevDat(1, 1) * dr0
            End If
        Else
            If disty > 0.5 Then
                elevx = elevDat(0, 1) * dr2 + elevDat(1, 1) * dr3 + elevDat(1, 2) * drx + elevDat(0, 2) * dr0
            Else
                elevx = elevDat(0, 0) * dr2 + elevDat(1, 0) * dr3 + elevDat(1, 1) * drx + elevDat(0, 1) * dr0
            End If
        End If
        ' Dividing by the weight sum makes the weights add to 1; at the south-west centre itself
        ' the weights are about 0.414, 0.293, 0 and 0.293, so neighbours still blend in.
        Return elevx / elevm

    End Function

    ''' <summary>
    ''' Returns -1 when X lies in 5.55..11 and Y in 45..48 (upper bound excluded), otherwise 0; the
    ''' ByRef arguments are not changed.
    ''' </summary>
    Public Function NearCH(ByRef X As Single, ByRef Y As Single) As Short

        Dim AllOut As Int16 = -1

        If X > 11 Or X < 5.55 Or Y < 45 Or Y >= 48 Then AllOut = 0

        Return AllOut

    End Function

    ''' <summary>
    ''' Looks up a nation code in a 12-cells-per-degree Europe grid and returns -999 outside the
    ''' grid or on any file error.
    ''' </summary>
    Public Function nation_europe(ByVal latx As Single, ByVal lonx As Single, ByVal datadirX As String) As Short

        Dim dateiNr As Int16
        Const recSize As Short = 1201
        Dim nationsBuf(recSize - 1) As Int16
        Dim nBreite As Int16
        Dim laenge As Int16
        Dim nation As Int16 = 1

        Try


            dateiNr = FreeFile()
            FileOpen(dateiNr, datadirX & "nations_europe.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared,
                     recSize * 2)

            ' For lat 47, lon 8: nBreite = 651 - Fix(232.35) = 419 and laenge = Fix(471.26) = 471;
            ' Fix truncates toward zero.
            nBreite = 651 - Fix(12 * (latx - 27.6374))
            laenge = Fix(12 * (lonx + 31.2716))

            ' The bounds keep laenge - 1 and laenge + 1 inside the row buffer for the fallbacks
            ' below.
            If laenge < 1 Or laenge > (recSize - 3) Or nBreite < 1 Or nBreite > 649 Then
                nation = -999
                FileClose(dateiNr)
                Exit Try
            End If


            FileGet(dateiNr, nationsBuf, nBreite)
            nation = nationsBuf(laenge)
            ' Negative cells fall back in a fixed order: east neighbour, west neighbour, row to
            ' the south, row to the north. The result can still be negative if all five are.
            If nation < 0 Then
                nation = nationsBuf(laenge + 1)
                If nation < 0 Then
                    nation = nationsBuf(laenge - 1)
                    If nation < 0 Then
                        FileGet(dateiNr, nationsBuf, nBreite + 1)
                        nation = nationsBuf(laenge)
                        If nation < 0 Then
                            FileGet(dateiNr, nationsBuf, nBreite - 1)
                            nation = nationsBuf(laenge)
                        End If
                    End If
                End If
            End If


            FileClose(dateiNr)
        Catch ex As Exception
            nation = -999
            FileClose(dateiNr)
        End Try


        nation_europe = nation


    End Function

    ''' <summary>
    ''' Tests a point in a 5-unit raster that covers X 480..840 and Y 75..300: returns -1 when the
    ''' cell is non-zero and 0 when it is zero or outside the box.
    ''' </summary>
    Public Function InOutCH(ByVal X, ByVal Y, ByVal datadirX) As Integer

        Dim Col As Int16
        Dim Row As Int16
        Dim DateiNr As Int16
        Const RecSize As Short = 72
        Dim RegBuf(RecSize - 1) As Int16
        Dim SLand As Int16

        InOutCH = -1

        If X < 480 Or X >= 840 Or Y < 75 Or Y >= 300 Then InOutCH = 0 : Exit Function

        ' Row 0 is at the largest Y; for X = 600, Y = 200: Row = 45 - 25 - 1 = 19 and Col = 24,
        ' read from record 20.
        Row = 45 - Int((Y - 75) / 5) - 1
        Col = Int((X - 480) / 5)

        If Row < 0 Or Row > 44 Then InOutCH = 0 : Exit Function

        DateiNr = FreeFile()

        Try
            FileOpen(DateiNr, datadirX & "SRegRast.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared,
                     RecSize * 2)

            FileGet(DateiNr, RegBuf, Row + 1)
            SLand = RegBuf(Col)

            If SLand = 0 Then InOutCH = 0
            FileClose(DateiNr)
        Catch ex As Exception
            FileClose(DateiNr)
        End Try



    End Function
    ''' <summary>
    ''' Converts latitude and longitude (degrees) to LaKoX and LaKoY with fixed polynomials;
    ''' chkoord2 does the reverse.
    ''' </summary>
    Friend Sub GeoKoord2()
        Dim vx, wx As Double
        ' Inputs become arc-seconds offset from fixed reference values, scaled to units of 10000
        ' arc-seconds.
        vx = (latitude * 3600 - 169028.66) / 10000
        wx = (longitude * 3600 - 26782.5) / 10000
        LaKoY = 200147.07 + 308807.95 * vx + 3745.25 * wx ^ 2 + 76.63 * vx ^ 2 - 194.56 * wx ^ 2 * vx +
                119.79 * vx ^ 3
        ' Both outputs are divided by 1000, so at the reference point LaKoX is about 600 and LaKoY
        ' about 200, the scale InOutCH's box uses.
        LaKoY = LaKoY / 1000
        LaKoX = 600072.37 + 211455.93 * wx - 10938.51 * wx * vx - 0.36 * wx * vx ^ 2 - 44.54 * wx ^ 3
        LaKoX = LaKoX / 1000
    End Sub
    ''' <summary>
    ''' 0.024 = 24 h / 1000, turning a mean value in W/m2 into kWh/m2 per day; the -999 marker
    ''' passes through.
    ''' </summary>
    Public Function Unitkwhd(ByVal X) As Single
        If X < -998 Then Unitkwhd = X : Exit Function
        Unitkwhd = 0.024 * X
    End Function

    ''' <summary>
    ''' Draws two Rnd() values and turns them into one normally distributed number with a
    ''' square-root-of-log radius and a cosine angle.
    ''' </summary>
    Friend Function Gauss() As Single
        Dim iset As Short = -1
        Dim v1 As Double
        Dim v2 As Double
        Dim r As Double
        v1 = 0
        v2 = 0
        r = 0
        If iset <> 0 Then
            v1 = Rnd()
            v2 = Rnd()
            ' Clamps v1 away from zero so Log stays finite.
            If v1 <= 0 Then v1 = 0.001
            r = System.Math.Sqrt(-2 * System.Math.Log(v1))
            Gauss = r * System.Math.Cos(TWOPI * v2)
            iset = 0
        Else
            Gauss = r * System.Math.Sin(TWOPI * v2)
            iset = -1
        End If
    End Function
    ''' <summary>
    ''' Interpolates a 30-entry table spaced 0.1 apart for X from 1.0 to 3.9; outside that range it
    ''' falls back to 1 / factor(1 / X).
    ''' </summary>
    Friend Function gamma_k(ByVal X) As Single
        Dim Index As Short
        Dim q, qq As Single
        Dim gam1(29) As Single
        Dim m1 As Single

        gam1(0) = 1.0
        gam1(1) = 1.036
        gam1(2) = 1.063
        gam1(3) = 1.083
        gam1(4) = 1.097
        gam1(5) = 1.108
        gam1(6) = 1.115
        gam1(7) = 1.121
        gam1(8) = 1.124
        gam1(9) = 1.127
        gam1(10) = 1.128
        gam1(11) = 1.129
        gam1(12) = 1.129
        gam1(13) = 1.129
        gam1(14) = 1.128
        gam1(15) = 1.127
        gam1(16) = 1.126
        gam1(17) = 1.125
        gam1(18) = 1.123
        gam1(19) = 1.121
        gam1(20) = 1.12
        gam1(21) = 1.118
        gam1(22) = 1.117
        gam1(23) = 1.115
        gam1(24) = 1.113
        gam1(25) = 1.111
        gam1(26) = 1.11
        gam1(27) = 1.108
        gam1(28) = 1.106
        gam1(29) = 1.105
        Index = 1 + Int((X - 1) * 10) - 1
        m1 = (X - 1) * 10 - Int((X - 1) * 10)
        Index = 1 + Int((X - 1) * 10) - 1
        ' Index is the table slot below X and m1 the fraction toward the next one.
        Index = Int((X - 1) * 10)
        ' Index up to 28 keeps Index + 1 inside the table.
        If Index < 0 Or Index > 28 Then
            gamma_k = 1 / factor(1 / X)
            Exit Function
        End If
        q = gam1(Index)
        qq = gam1(Index + 1)
        ' Example: X = 1.25 gives Index 2 and m1 0.5, so the result is (1.063 + 1.083) / 2 =
        ' 1.073.
        gamma_k = (1 - m1) * q + m1 * qq
    End Function
    ''' <summary>
    ''' Stirling-style form sqrt(2*pi*X) * X^X * e^-X with a correction term of 0.9/(12X) in the
    ''' exponent.
    ''' </summary>
    Public Function factor(ByVal X) As Single

        factor = System.Math.Sqrt(TWOPI * X) * X ^ X * System.Math.Exp(-X + 0.9 / (12 * X))

    End Function

    ''' <summary>
    ''' Angle of the vector (X, Y) in radians, in the range -pi..pi like a two-argument arctangent;
    ''' the origin gives 0 and the negative X axis gives pi.
    ''' </summary>
    Public Function AtanS(ByVal X As Single, ByVal Y As Single) As Single

        If X = 0 Then AtanS = System.Math.Sign(Y) * (System.Math.PI / 2) * Ord(Y <> 0) : Exit Function
        If Y = 0 Then AtanS = (System.Math.PI * Ord(X < 0)) : Exit Function

        ' Atan alone returns -pi/2..pi/2, so left-half results are shifted by pi: X = -1, Y = 1
        ' gives -pi/4 + pi = 3pi/4.
        AtanS = System.Math.Atan(Y / X) - System.Math.PI * Ord(X < 0 And Y < 0) + System.Math.PI * Ord(X < 0 And Y > 0)

    End Function

    '#############################################################
    '# Ord macht Boolean-Wert numerisch
    '#############################################################

    Public Function Ord(ByVal Bool) As Integer

        If Bool Then Ord = 1 : Exit Function
        Ord = 0
    End Function
    ''' <summary>
    ''' Takes degrees in D.MM form, with minutes after the point: 47.30 becomes 47 + 0.30/0.6 = 47.5
    ''' degrees before scaling by DGTORD; Fix keeps the sign for negative input.
    ''' </summary>
    Public Function DegToRad(ByVal A As Single) As Single
        DegToRad = DGTORD * ((A - Fix(A)) / 0.6 + Fix(A))
    End Function
    ''' <summary>
    ''' Trims the text to at most 30 characters and replaces the listed lowercase accented letters
    ''' with plain letters; uppercase accents are left unchanged.
    ''' </summary>
    Public Function clear_specialsigns(ByVal String1 As String) As String
        Dim Pos, Pos2 As Int16
        Dim String2 As String

        String2 = Trim(Left(String1, 30))

        Pos = InStr(String2, "ä")
        ' Each pass rebuilds the text around the first match and searches again, until no match
        ' remains.
        While Pos > 0
            Pos2 = Pos
            String1 = Left(String2, Pos2 - 1) & "a" & Right(String2, Len(String2) - Pos2)
            Pos = InStr(String1, "ä")
            String2 = String1
        End While

        Pos = InStr(String2, "ö")
        While Pos > 0
            Pos2 = Pos
            String1 = Left(String2, Pos2 - 1) & "o" & Right(String2, Len(String2) - Pos2)
            Pos = InStr(String1, "ö")
            String2 = String1
        End While

        Pos = InStr(String2, "ü")
        While Pos > 0
            Pos2 = Pos
            String1 = Left(String2, Pos2 - 1) & "u" & Right(String2, Len(String2) - Pos2)
            Pos = InStr(String1, "ü")
            String2 = String1
        End While

        Pos = InStr(String2, "à")
        While Pos > 0
            Pos2 = Pos
            String1 = Left(String2, Pos2 - 1) & "a" & Right(String2, Len(String2) - Pos2)
            Pos = InStr(String1, "à")
            String2 = String1
        End While

        Pos = InStr(String2, "é")
        While Pos > 0
            Pos2 = Pos
            String1 = Left(String2, Pos2 - 1) & "e" & Right(String2, Len(String2) - Pos2)
            Pos = InStr(String1, "é")
            String2 = String1
        End While

        Pos = InStr(String2, "è")
        While Pos > 0
            Pos2 = Pos
            String1 = Left(String2, Pos2 - 1) & "e" & Right(String2, Len(String2) - Pos2)
            Pos = InStr(String1, "è")
            String2 = String1
        End While

        Pos = InStr(String2, "ò")
        While Pos > 0
            Pos2 = Pos
            String1 = Left(String2, Pos2 - 1) & "o" & Right(String2, Len(String2) - Pos2)
            Pos = InStr(String1, "ò")
            String2 = String1
        End While

        Pos = InStr(String2, "ó")
        While Pos > 0
            Pos2 = Pos
            String1 = Left(String2, Pos2 - 1) & "o" & Right(String2, Len(String2) - Pos2)
            Pos = InStr(String1, "ó")
            String2 = String1
        End While

        clear_specialsigns = Left(String2, 30)
    End Function

    ''' <summary>
    ''' Same 30-character trim as clear_specialsigns, then removes every comma.
    ''' </summary>
    Public Function clear_commas(ByVal String1 As String) As String
        Dim Pos, Pos2 As Int16
        Dim String2 As String

        String2 = Trim(Left(String1, 30))

        Pos = InStr(String2, ",")
        While Pos > 0
            Pos2 = Pos
            String1 = Left(String2, Pos2 - 1) & Right(String2, Len(String2) - Pos2)
            Pos = InStr(String1, ",")
            String2 = String1
        End While

        clear_commas = Left(String2, 30)

    End Function

    ''' <summary>
    ''' Formats a radiation value in the unit chosen by stramonindexX; m and dpm select the month,
    ''' year or hour conversion.
    ''' </summary>
    Public Function UniGX(ByVal X As Single, ByVal m As Short, ByVal stramonindexX As Short,
                          ByVal dpm As Short) As String
        ' The missing-value marker is printed as is, never converted.
        If X < -998 Then UniGX = Format(X, "0") : Exit Function
        Select Case stramonindexX
            Case 0 : UniGX = Format(X, "0") ' W/m2
            Case 1 : UniGX = Format(UnitMJm2m1(X, m, dpm), "0") ' MJ/m2
            Case 2 : UniGX = Format(UnitkJh(X), "0") ' kJ/m2h
            Case 3 : UniGX = Format(UnitBtu(X), "0") ' Btu/ft2d
            Case 4 : UniGX = Format(UnitkWh(X, m, dpm), "0") ' kWh/m2
            Case 5 : UniGX = Format(UnitWh(X, m, dpm), "0") ' Wh/m2
            Case 6 : UniGX = Format(Unitkwhd(X), "0.00") ' kWh/m2d
            Case Else : UniGX = Format(X, "0") ' W/m2
        End Select

    End Function

    ''' <summary>
    ''' Formats a temperature by TempIndexX, with -999 printed unchanged.
    ''' </summary>
    Public Function UniTX(ByVal X As Single, ByVal TempIndexX As Short) As String

        If X < -998 Then UniTX = Format(X, "0.0") : Exit Function

        Select Case TempIndexX
            Case 0 : UniTX = Format(X, "0.0") ' °C
            Case 1 : UniTX = Format(Unit10m1(X), "0") ' °C*10 -> °C
            Case 2 : UniTX = Format(System.Math.Round(UnitF(X), 1), "0.0") ' °F
            Case Else : UniTX = Format(X, "0.0") ' °C
        End Select

    End Function
    ''' <summary>
    ''' Converts a mean W/m2 value to MJ/m2 over a month of dpm days when m is 0..11, over a year
    ''' when m is 12, and over one hour when m is negative; 0.0864 = 86400 s / 10^6.
    ''' </summary>
    Public Function UnitMJm2m1(ByVal X As Single, ByVal m As Short, ByVal dpm As Short) As Single
        If X < -998 Then UnitMJm2m1 = X : Exit Function
        If (m >= 0) And (m < 12) Then
            UnitMJm2m1 = X * 0.0864 * dpm
        ElseIf m = 12 Then
            UnitMJm2m1 = X * 31.5
        ElseIf m < 0 Then
            UnitMJm2m1 = X * 0.0036
        End If
    End Function
    Public Function UnitkJh(ByVal X As Single) As Single
        If X < -998 Then UnitkJh = X : Exit Function
        UnitkJh = 3.6 * X
    End Function

    Public Function UnitHg(ByVal X As Single) As Single
        If X < -998 Then UnitHg = X : Exit Function
        UnitHg = 0.029528 * X
    End Function

    Public Function UnitBtu(ByVal X As Single) As Single
        If X < -998 Then UnitBtu = X : Exit Function
        UnitBtu = 0.317 * X
    End Function

    ''' <summary>
    ''' Same month, year and hour cases as UnitMJm2m1, giving kWh/m2: 0.024 per day and 8.76 per
    ''' year.
    ''' </summary>
    Public Function UnitkWh(ByVal X As Single, ByVal m As Short, ByVal dpm As Short) As Single
        If X < -998 Then UnitkWh = X : Exit Function
        If (m >= 0) And (m < 12) Then
            UnitkWh = X * 0.024 * dpm
        ElseIf m = 12 Then
            UnitkWh = X * 8.76
        ElseIf m < 0 Then
            UnitkWh = X * 0.001
        End If
    End Function

    ''' <summary>
    ''' Wh/m2 version: 24 per day, 8760 per year, unchanged per hour.
    ''' </summary>
    Public Function UnitWh(ByVal X As Single, ByVal m As Short, ByVal dpm As Short) As Single
        If X < -998 Then UnitWh = X : Exit Function
        If (m >= 0) And (m < 12) Then
            UnitWh = X * 24 * dpm
        ElseIf m = 12 Then
            UnitWh = X * 8760
        ElseIf m < 0 Then
            UnitWh = X
        End If
    End Function

    Public Function Unit10m1(ByVal X As Single) As Single

        If X < -998 Then Unit10m1 = X : Exit Function
        Unit10m1 = X * 10

    End Function

    ''' <summary>
    ''' Celsius to Fahrenheit; the marker is returned as exactly -999.
    ''' </summary>
    Public Function UnitF(ByVal X) As Single
        If X < -998 Then UnitF = -999 : Exit Function
        UnitF = X * 1.8 + 32
    End Function

    ''' <summary>
    ''' Formats with Y decimals (1 for any other Y) and turns a comma decimal separator into a
    ''' point, so the output does not depend on locale.
    ''' </summary>
    Public Function KoTrm(ByVal X As Single, ByVal Y As Short) As String
        Dim Pos As Int16

        Select Case Y
            Case 0 : KoTrm = Format(X, "0")
            Case 1 : KoTrm = Format(X, "0.0")
            Case 2 : KoTrm = Format(X, "0.00")
            Case 3 : KoTrm = Format(X, "0.000")
            Case Else : KoTrm = Format(X, "0.0")
        End Select

        Pos = InStr(KoTrm, ",")
        If Pos > 0 Then KoTrm = Left(KoTrm, Pos - 1) + "." + Right(KoTrm, Len(KoTrm) - Pos)
    End Function

    ''' <summary>
    ''' Zero-pads a number string to width Y; for negatives the zeros go after the sign, so "-5"
    ''' with Y = 4 becomes "-005". Y - Len(X) must not exceed 6, the largest padding in ZAus.
    ''' </summary>
    Public Function LnTrm0(ByVal X As String, ByVal Y As Short) As String
        Static ZAus(6) As String
        ZAus(0) = ""
        ZAus(1) = "0"
        ZAus(2) = "00"
        ZAus(3) = "000"
        ZAus(4) = "0000"
        ZAus(5) = "00000"
        ZAus(6) = "000000"

        Dim Lng1 As Short
        X = Trim(X)
        Lng1 = Len(X)
        If Val(X) >= 0 Then
            If (Lng1 < Y) Then X = ZAus(Y - Lng1) + X
        Else
            If (Lng1 < Y) Then X = "-" + ZAus(Y - Lng1) + Right(X, Lng1 - 1)
        End If

        LnTrm0 = X

    End Function

    ''' <summary>
    ''' Inverse of UniTX: it formats a value given in the selected unit back on the Celsius scale.
    ''' </summary>
    Public Function UniTXInv(ByVal X As Single, ByVal TempInvIndexX As Short) As String


        If X < -998 Then UniTXInv = Format(X, "0.0") : Exit Function

        Select Case TempInvIndexX
            Case 0 : UniTXInv = Format(X, "0.0") ' °C
            Case 1 : UniTXInv = Format(Unit10m1Inv(X), "0") ' °C*10-> °C
            Case 2 : UniTXInv = Format(System.Math.Round(UnitFInv(X), 1), "0.0") ' °F
            Case Else : UniTXInv = Format(X, "0.0") ' °C
        End Select
    End Function

    ''' <summary>
    ''' Inverse of UnitMJm2m1 with the same m cases.
    ''' </summary>
    Public Function UnitMJm2m1Inv(ByVal X As Single, ByVal m As Short, ByVal dpm As Short) As Single
        If X < -998 Then UnitMJm2m1Inv = X : Exit Function
        If (m >= 0) And (m < 12) Then
            UnitMJm2m1Inv = X / (0.0864 * dpm)
        ElseIf m = 12 Then
            UnitMJm2m1Inv = X / 31.5
        ElseIf m < 0 Then
            UnitMJm2m1Inv = X / 0.0036
        End If
    End Function
    Public Function UnitkJhInv(ByVal X As Single) As Single
        If X < -998 Then UnitkJhInv = X : Exit Function
        UnitkJhInv = X / 3.6
    End Function
    Public Function UnitBtuInv(ByVal X As Single) As Single
        If X < -998 Then UnitBtuInv = X : Exit Function
        UnitBtuInv = X / 0.317
    End Function
    Public Function UnitkWhInv(ByVal X As Single, ByVal m As Short, ByVal dpm As Short) As Single
        If X < -998 Then UnitkWhInv = -999 : Exit Function
        If (m >= 0) And (m < 12) Then
            UnitkWhInv = X / (0.024 * dpm)
        ElseIf m = 12 Then
            UnitkWhInv = X / 8.76
        ElseIf m < 0 Then
            UnitkWhInv = X / 0.001
        End If
    End Function

    ''' <summary>
    ''' Inverse of UnitWh; the year case X / 8.76 / 1000 equals X / 8760.
    ''' </summary>
    Public Function UnitWhInv(ByVal X As Single, ByVal m As Short, ByVal dpm As Short) As Single
        If X < -998 Then UnitWhInv = -999 : Exit Function
        If (m >= 0) And (m < 12) Then
            UnitWhInv = X / (24 * dpm)
        ElseIf m = 12 Then
            UnitWhInv = X / 8.76 / (1000)
        ElseIf m < 0 Then
            UnitWhInv = X
        End If
    End Function
    Public Function Unit10m1Inv(ByVal X As Single) As Single

        If X < -998 Then Unit10m1Inv = X : Exit Function
        Unit10m1Inv = X / 10

    End Function

    Public Function UnitFInv(ByVal X As Single) As Single
        If X < -998 Then UnitFInv = X : Exit Function
        UnitFInv = (X - 32) / 1.8
    End Function

    ''' <summary>
    ''' Relative humidity in percent from dew point and air temperature, as the ratio of their
    ''' saturation vapour pressures; for 10 and 20 degrees this gives about 12.31 / 23.46 * 100 =
    ''' 52.5. Inputs outside the accepted ranges give -999.
    ''' </summary>
    Public Function rhcalc(ByVal tdx As Single, ByVal ttx As Single) As Single
        If tdx > -80 And tdx < 50 And ttx > -80 And ttx < 70 Then
            rhcalc = 100 * ep(tdx) / ep(ttx)
        Else
            rhcalc = -999
        End If
    End Function

    ''' <summary>
    ''' 41.6667 is about 1 / 0.024, undoing Unitkwhd.
    ''' </summary>
    Public Function UnitkWhd_inv(ByVal X As Single) As Single
        If X < -998 Then UnitkWhd_inv = -999 : Exit Function
        UnitkWhd_inv = X * 41.6667
    End Function

    Public Function UniGX_hInv(ByVal X As Single, ByVal StraInvIndexX As Short) As String


        If X < -998 Then UniGX_hInv = Format(X, "0.0") : Exit Function

        Select Case StraInvIndexX
            Case 0 : UniGX_hInv = Format(X, "0") ' W/m2
            Case 1 : UniGX_hInv = Format(UnitMJm2m1_hInv(X), "0") ' W/m2
            Case 2 : UniGX_hInv = Format(UnitkJhInv(X), "0") ' kJ/m2d
            Case 3 : UniGX_hInv = Format(UnitBtuInv(X), "0") ' Btu/ft2d
            Case 4 : UniGX_hInv = Format(UnitkWh_hInv(X), "0") ' W/m2
            Case Else : UniGX_hInv = Format(X, "0") ' W/m2
        End Select
    End Function

    ''' <summary>
    ''' 1000 / 3.6 undoes the hourly 0.0036 factor of UnitMJm2m1.
    ''' </summary>
    Public Function UnitMJm2m1_hInv(ByVal X As Single) As Single
        If X < -998 Then UnitMJm2m1_hInv = X : Exit Function
        UnitMJm2m1_hInv = 1000 * X / 3.6
    End Function

    Public Function UnitkWh_hInv(ByVal X As Single) As Single
        If X < -998 Then UnitkWh_hInv = X : Exit Function
        UnitkWh_hInv = X * 1000
    End Function

    ''' <summary>
    ''' Inverse of GeoKoord2: it reads LaKoX and LaKoY and overwrites latitude, longitude and their
    ''' radian forms latrad and lonrad.
    ''' </summary>
    Friend Sub chkoord2()
        Dim vx, wx As Double
        wx = (LaKoX * 1000 - 600000) / 1000000
        vx = (LaKoY * 1000 - 200000) / 1000000
        Dim long1 As Double
        Dim lat1 As Double
        long1 = 2.6779094 + 4.728982 * wx + 0.791484 * wx * vx + 0.1306 * wx * vx ^ 2 - 0.0436 * wx ^ 3
        lat1 = 16.9023892 + 3.238272 * vx - 0.270978 * wx ^ 2 - 0.002528 * vx ^ 2 - 0.0447 * wx ^ 2 * vx _
               - 0.014 * vx ^ 3
        ' The polynomials give units of 10000 arc-seconds; multiplying by 10000 / 3600 = 100 / 36
        ' gives degrees.
        latitude = lat1 * 100 / 36
        longitude = long1 * 100 / 36
        latrad = latitude * DGTORD
        lonrad = longitude * DGTORD
    End Sub

    ''' <summary>
    ''' Right-aligns text to width Y with up to 8 spaces, then turns the first comma into a point.
    ''' </summary>
    Public Function LnTrm(ByVal X As String, ByVal Y As Short) As String
        Static ZAus(8) As String
        ZAus(0) = ""
        ZAus(1) = " "
        ZAus(2) = "  "
        ZAus(3) = "   "
        ZAus(4) = "    "
        ZAus(5) = "     "
        ZAus(6) = "      "
        ZAus(7) = "       "
        ZAus(8) = "        "

        Dim Lng1, PosK As Short
        X = Trim(X)
        Lng1 = Len(X)
        If Lng1 < Y Then X = ZAus(Y - Lng1) + X

        LnTrm = X

        PosK = InStr(LnTrm, ",")

        If PosK > 0 Then LnTrm = Left(LnTrm, PosK - 1) + "." + Right(LnTrm, Len(LnTrm) - PosK)

    End Function

    ''' <summary>
    ''' Right-aligns to width Y with up to 4 spaces and appends a point, but only when padding was
    ''' added.
    ''' </summary>
    Public Function LnTrP(ByVal X As String, ByVal Y As Short) As String
        Static ZAus(4) As String
        ZAus(0) = ""
        ZAus(1) = " "
        ZAus(2) = "  "
        ZAus(3) = "   "
        ZAus(4) = "    "

        Dim Lng1 As Short
        X = Trim(X)
        Lng1 = Len(X)
        If Lng1 < Y Then X = ZAus(Y - Lng1) + X + "."

        LnTrP = X

    End Function

    ''' <summary>
    ''' Converts m/s to knots; only exactly -999 passes through, so UniFX checks for the marker
    ''' first.
    ''' </summary>
    Public Function Unitkn(ByVal X As Single) As Single
        If X = -999 Then Unitkn = X : Exit Function
        Unitkn = X * 1.944
    End Function

    Public Function UniFX(ByVal X As Single, ByVal windindexX As Short) As String


        If X < -998 Then UniFX = Format(X, "0.0") : Exit Function
        Select Case windindexX
            Case 0 : UniFX = Format(X, "0.0") ' m/s
            Case 1 : UniFX = Format(Unit10m1(X), "0") ' m/s*10 -> m/s
            Case 2 : UniFX = Format(Unitkn(X), "0.0") ' kn
            Case 3 : UniFX = Format(Unitkmh(X), "0.0") ' km/h
            Case Else : UniFX = Format(X, "0.0") ' m/s
        End Select
    End Function

    Public Function Unitkmh(ByVal X As Single) As Single
        If X < -998 Then Unitkmh = X : Exit Function
        Unitkmh = X * 3.6
    End Function

    ''' <summary>
    ''' Formats pressure by DruckIndex: 1 uses UnitHg with two decimals, and any other index an
    ''' integer.
    ''' </summary>
    Public Function UniPX(ByVal X As Single) As String

        If DruckIndex = 0 Or X < -998 Then UniPX = Format(X, "0") : Exit Function
        If DruckIndex = 1 Then UniPX = Format(UnitHg(X), "0.00") : Exit Function

        UniPX = Format(X, "0")

    End Function
    ''' <summary>
    ''' Left-aligned form of LnTrm: it pads on the right with up to 6 spaces.
    ''' </summary>
    Public Function LnTrmLeft(ByVal X As String, ByVal Y As Short) As String
        Static ZAus(6) As String
        ZAus(0) = ""
        ZAus(1) = " "
        ZAus(2) = "  "
        ZAus(3) = "   "
        ZAus(4) = "    "
        ZAus(5) = "     "
        ZAus(6) = "      "

        Dim Lng1, PosK As Short
        X = Trim(X)
        Lng1 = Len(X)
        If Lng1 < Y Then X = X + ZAus(Y - Lng1)

        LnTrmLeft = X

        PosK = InStr(LnTrmLeft, ",")

        If PosK > 0 Then LnTrmLeft = Left(LnTrmLeft, PosK - 1) + "." + Right(LnTrmLeft, Len(LnTrmLeft) - PosK)

    End Function

    ''' <summary>
    ''' For each month, turns hourly wind speed ff and direction dd into mean east and north
    ''' components and four directional shares; slot 12 holds the mean of the twelve monthly values.
    ''' dpm, dofm, dofy and hi are not local, so their last loop values remain set after the call.
    ''' </summary>
    Friend Sub winddir_proportion()

        Dim wests, norths, easts, souths As Single
        Dim wx, wy As Single
        Dim fac1 As Short
        Dim mm As Short
        Dim ww As Short

        ' Only ffei(12) and ffni(12) are zeroed here; FFAW, FFAN, FFAE and FFAS slot 12 are added
        ' to below, so they must start at 0 for a correct yearly mean.
        ffei(12) = 0
        ffni(12) = 0


        For mm = 0 To 11
            dpm = DaysPerMonth(mm)

            wests = 0
            norths = 0
            souths = 0
            easts = 0
            ffei(mm) = 0
            ffni(mm) = 0

            For dofm = 0 To (dpm - 1)
                ' Day of year is the day of month plus the month's start offset from tnr, chosen
                ' by the leap flag in sy.
                dofy = dofm + tnr(mm + 1, sy(mm + 1))
                For hi = 0 To 23
                    ' FFE and FFN are the speed times the sine and cosine of the direction.
                    FFE(dofy, hi) = ff(dofy, hi) * System.Math.Sin(dd(dofy, hi) * DGTORD)
                    FFN(dofy, hi) = ff(dofy, hi) * System.Math.Cos(dd(dofy, hi) * DGTORD)
                    If ff(dofy, hi) > 0 Then
                        fac1 = 10
                        If ff(dofy, hi) > 5 Then fac1 = 5
                        If ff(dofy, hi) > 8 Then fac1 = 0
                        ' The four shares of an hour always sum to 100: each gets fac1, and ww =
                        ' 100 - 4*fac1 is split by sin^2 + cos^2 = 1. Example: ff = 6, dd = 90
                        ' gives fac1 = 5 and ww = 80, so east 85 and the other three 5 each.
                        ww = 100 - 4 * fac1
                        wy = System.Math.Sin(dd(dofy, hi) * DGTORD)
                        wx = System.Math.Cos(dd(dofy, hi) * DGTORD)

                        FFaNh(dofy, hi) = fac1
                        FFaSh(dofy, hi) = fac1
                        If wx >= 0 Then
                            FFaNh(dofy, hi) = FFaNh(dofy, hi) + (ww * wx ^ 2)
                        Else
                            FFaSh(dofy, hi) = FFaSh(dofy, hi) + (ww * wx ^ 2)
                        End If
                        FFaEh(dofy, hi) = fac1
                        FFaWh(dofy, hi) = fac1
                        If wy >= 0 Then
                            FFaEh(dofy, hi) = FFaEh(dofy, hi) + (ww * wy ^ 2)
                        Else
                            FFaWh(dofy, hi) = FFaWh(dofy, hi) + (ww * wy ^ 2)
                        End If
                    Else
                        ' Calm hours (ff of 0 or less) split evenly, 25 to each direction.
                        FFaWh(dofy, hi) = 25
                        FFaNh(dofy, hi) = 25
                        FFaEh(dofy, hi) = 25
                        FFaSh(dofy, hi) = 25
                    End If
                    wests = wests + FFaWh(dofy, hi)
                    norths = norths + FFaNh(dofy, hi)
                    easts = easts + FFaEh(dofy, hi)
                    souths = souths + FFaSh(dofy, hi)
                    ffei(mm) += FFE(dofy, hi)
                    ffni(mm) += FFN(dofy, hi)
                Next hi
            Next dofm
            ' Monthly shares are averaged over every hour of the month.
            FFAW(mm) = wests / (dpm * 24)
            FFAN(mm) = norths / (dpm * 24)
            FFAE(mm) = easts / (dpm * 24)
            FFAS(mm) = souths / (dpm * 24)
            FFAS(12) += FFAS(mm)
            FFAW(12) += FFAW(mm)
            FFAN(12) += FFAN(mm)
            FFAE(12) += FFAE(mm)

            ffei(mm) /= (dpm * 24)
            ffni(mm) /= (dpm * 24)
            ffei(12) += ffei(mm)
            ffni(12) += ffni(mm)
        Next mm

        ' The yearly value is the plain mean of the monthly means, so months are not weighted by
        ' their length.
        FFAS(12) /= 12
        FFAW(12) /= 12
        FFAN(12) /= 12
        FFAE(12) /= 12
        ffei(12) /= 12
        ffni(12) /= 12

    End Sub

    ''' <summary>
    ''' Saturation vapour pressure with a Magnus-type exponential, 6.11 at 0 degrees; input is
    ''' clamped at -100 to keep the denominator positive.
    ''' </summary>
    Public Function ep(ByVal X) As Single
        If X < -100 Then X = -100
        ep = 6.11 * System.Math.Exp(17.1 * X / (234.2 + X))
    End Function

    ''' <summary>
    ''' Writes values below -990 as size nines, otherwise as a rounded, zero-padded integer: 12.6
    ''' with size 4 gives "0013".
    ''' </summary>
    Public Function Tmy2Format(ByVal value, ByVal size)
        If value < -990 Then
            Return StrDup(size, "9")
        End If

        Return LnTrm0(Format(value, "0"), size)
    End Function

    ''' <summary>
    ''' Gregorian rule: divisible by 4, except centuries not divisible by 400.
    ''' </summary>
    Public Function IsLeapYear(year As Integer) As Boolean
        Return year Mod 4 = 0 And (year Mod 100 <> 0 Or year Mod 400 = 0)
    End Function

    ''' <summary>
    ''' Month 0 means the year itself; months 1 and 2 check this year and later months check the
    ''' next year, whose February follows them.
    ''' </summary>
    Public Function IsLeapYearMonth(month As Integer, year As Integer) As Boolean
        If month = 0 Then Return IsLeapYear(year)

        If IsLeapYear(year) And month <= 2 Then
            Return True
        ElseIf IsLeapYear(year + 1) And month > 2 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns 14 leap flags (1 or 0), one per slot; slots below month use year + 1 and the rest
    ''' use year, so with month 3, slots 0 to 2 describe the following year.
    ''' </summary>
    Public Function FillSYTable(month As Integer, year As Integer) As Short()

        Dim SyTable(13) As Short
        Dim k As Integer
        Dim tempYear As Integer

        For k = 0 To 13
            tempYear = IIf(k < month, year + 1, year)
            SyTable(k) = If(IsLeapYear(tempYear), 1, 0)
        Next k

        Return SyTable
    End Function

End Module
End Namespace
