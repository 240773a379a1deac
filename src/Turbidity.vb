' Looks up monthly atmospheric values for a latitude/longitude from gridded random-access data
' files: ozone, water vapour, turbidity and aerosol optical depth. Each reader turns the
' coordinates into a 1-based record number and array index, reads one latitude row per month, and
' scales the value by exp((gridAltitude - siteAltitude)/scale) so the grid value matches the
' site's height. Month 0..11 picks one month; month 12 loops over all twelve, writes each month
' into a shared array declared outside this module (o3dbi, wvdbi, tli, aoti) and returns their
' mean. Most readers clamp the result or fall back to a fixed default when the file can't be read.
' Two functions query a web service over XML for an altitude and a key status.
Option Strict Off
Option Explicit On
Imports System.Xml

Public Module Turbidity
    ''' <summary>
    ''' Reads ozone from a one-degree grid. Each record holds 360 Shorts (720 bytes), one per
    ''' longitude, and each month is a block of 180 latitude rows, so the record is Lat2 +
    ''' month*180.
    ''' </summary>
    Public Function O3X(ByVal month As Object, ByVal Lat As Object, ByVal Lon As Object) As Integer
        Dim o3data(359) As Short
        Dim Lon2 As Short
        Dim Lat2 As Short
        Dim nr As Short
        Dim o3 As Integer
        Dim ii As Short


        nr = FreeFile()
        Try

            FileOpen(nr, datadir & "o3data.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 720)

            ' Example: Lon -180 gives 1 and Lon 179.9 gives 360. Lon 180 gives 361, which the wrap
            ' below turns into 1.
            Lon2 = Int(Lon + 180) + 1
            ' Rows run south to north: Lat -90 is row 1 and Lat 89.5 is row 180. Lat 90 would give
            ' 181, so it is capped.
            Lat2 = Int(Lat) + 91

            If Lat2 > 180 Then
                Lat2 = 180
            End If

            If Lon2 < 1 Then
                Lon2 = Lon2 + 360
            End If

            If Lon2 > 360 Then
                Lon2 = Lon2 - 360
            End If

            ' Month 12 means the whole year. The loop reads all twelve month blocks, ii = 0..11,
            ' and stores each rounded value in o3dbi.
            If month = 12 Then
                o3 = 0
                For ii = 0 To 11
                    FileGet(nr, o3data, Lat2 + ii * 180)
                    o3 = o3 + System.Math.Round(o3data(Lon2 - 1), 0)
                    o3dbi(ii) = CSng(System.Math.Round(o3data(Lon2 - 1), 0))
                Next
                ' Integer division assigned back to an Integer rounds to the nearest value
                ' (banker's rounding). After the loop ii is 12, so the mean goes into o3dbi(12).
                o3 = o3 / 12 '14 'changed 25.2.2009
                o3dbi(ii) = o3
            Else
                '******************************************
                'Access month data
                '******************************************
                FileGet(nr, o3data, Lat2 + month * 180)
                o3 = CInt(System.Math.Round(o3data(Lon2 - 1), 0))
            End If

            FileClose(nr)
            'Limits changed 22.2.2008; source OGV2003 do not exceed this limits
            If o3 < 170 And o3 > 0 Then
                o3 = 170
            End If

            If o3 > 450 Then
                o3 = 450
            End If

        Catch ex As Exception
            ' The file is closed before the error is re-raised. The new exception carries only the
            ' original message.
            FileClose(nr)
            Throw New Exception(ex.Message)

        End Try

        Return o3

    End Function
    ''' <summary>
    ''' Returns water vapour for a one-degree cell. It first reads the grid terrain height from the
    ''' topography file, then scales the monthly water-vapour values by k = exp((terrain - site
    ''' altitude)/4000). Example: terrain 200 m and site 1000 m give exp(-0.2) ≈ 0.82.
    ''' </summary>
    Public Function WvX(ByVal month As Object, ByVal Lat As Object, ByVal Lon As Object) As Integer
        Dim wvdata(359) As Short
        'wv data
        Dim WV As Integer
        Dim Lon2 As Short
        Dim Lat2 As Short
        Dim Lat2_alt As Short
        Dim nr As Short
        Dim atmp As Short
        Dim ii As Short

        'altitude scale
        Dim k As Object

        nr = FreeFile()
        Try

            FileOpen(nr, datadir & "topo_100s5.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 720)
            Lon2 = Int(Lon + 180) + 1
            ' Same south-to-north row numbering as Lat2. The terrain file has a single block, so
            ' no month offset is added.
            Lat2_alt = Int(Lat + 90) + 1
            If Lon2 < 1 Then
                Lon2 = Lon2 + 360
            End If
            If Lon2 > 360 Then
                Lon2 = Lon2 - 360
            End If

            FileGet(nr, wvdata, Lat2_alt)

            atmp = wvdata(Lon2 - 1)
            ' Negative grid heights (below sea level) count as 0, so the site altitude alone
            ' drives k.
            If atmp < 0 Then
                atmp = 0
            End If

            'altitude correction
            Dim Alt As Short = CInt(globaldefinitions.altitude)

            ' k is set only if the terrain read succeeds. Otherwise the exception is re-raised, so
            ' the second block never runs without it.
            k = System.Math.Exp((atmp - Alt) / 4000)

            FileClose(nr)

        Catch ex As Exception
            FileClose(nr)
            Throw New Exception(ex.Message)

        End Try

        Try
            'water vapor
            nr = FreeFile()

            FileOpen(nr, datadir & "wvdata.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 720)

            Lon2 = Int(Lon + 180) + 1
            Lat2 = Int(Lat) + 90 + 1

            If Lon2 < 1 Then
                Lon2 = Lon2 + 360
            End If
            If Lon2 > 360 Then
                Lon2 = Lon2 - 360
            End If

            ' For the annual case each month is scaled and rounded into wvdbi. Because ii is 12
            ' after the loop, the rounded mean goes into slot 12.
            If month = 12 Then
                WV = 0
                For ii = 0 To 11

                    FileGet(nr, wvdata, Lat2 + ii * 180)
                    WV = WV + System.Math.Round((wvdata(Lon2 - 1) * k), 0)
                    wvdbi(ii) = System.Math.Round((wvdata(Lon2 - 1) * k), 0)
                Next
                WV = System.Math.Round(WV / 12, 0)
                wvdbi(ii) = WV
            Else
                '******************************************
                'Access month data
                '******************************************
                FileGet(nr, wvdata, Lat2 + month * 180)
                WV = System.Math.Round((wvdata(Lon2 - 1)) * k, 0)
            End If

            FileGet(nr, wvdata, 100)

            FileGet(nr, wvdata, 200)

            'End of year mean value
            Rem Global Data only
            FileGet(nr, wvdata, 500)
            FileClose(nr)

            ' The returned value is kept within 1..1000. The wvdbi entries are not clamped.
            If WV < 1 Then
                WV = 1
            End If

            If WV > 1000 Then
                WV = 1000
            End If

        Catch ex As Exception
            FileClose(nr)
            Throw New Exception(ex.Message)

        End Try

        Return WV

    End Function
    ''' <summary>
    ''' Half-degree variant. It reads 720 Singles per record (2880 bytes) from the named file, with
    ''' 360 latitude rows per month block. The terrain height comes from AltitudeMediumRes, and k
    ''' uses the same 4000 divisor as WvX.
    ''' </summary>
    Public Function wv_scs(ByVal datadirX As Object, ByVal month As Object, ByVal lat As Object, ByVal lon As Object, ByVal myAltitude As Double) As Single
        Dim wv12(719) As Single
        Dim filenr As Short
        'water vapor
        Dim wv As Single
        Dim Lon2 As Short
        Dim Lat2_alt As Short
        Dim i As Short
        Dim ii As Short
        Dim k As Single
        Dim w As Short, Alt As Short
        Dim atmp As Single


        w = AltitudeMediumRes(lat, lon, datadirX)
        Alt = CInt(myAltitude)
        k = System.Math.Exp((w - Alt) / 4000)

        filenr = FreeFile()
        Try
            FileOpen(filenr, datadirX & "aotdata72.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 2880)
            ' Example: lon -180 gives 1 and lon 179.7 gives Int(719.4)+1 = 720.
            Lon2 = Int(((lon + 180) * 2)) + 1
            ' Rows run north to south. lat 90 gives 1, lat 89.6 gives 360-359+1 = 2, and lat -90
            ' gives 361, which is capped to 360.
            Lat2_alt = 360 - Int(((90 + lat) * 2)) + 1
            If Lon2 < 1 Then
                Lon2 = Lon2 + 720
            End If
            If Lon2 > 720 Then
                Lon2 = Lon2 - 720
            End If
            If Lat2_alt > 360 Then
                Lat2_alt = 360
            End If
            '******************************************
            'Access month data
            '******************************************

            If month = 12 Then
                wv = 0
                For ii = 0 To 11
                    FileGet(filenr, wv12, Lat2_alt + ii * 360)
                    ' Values are rounded to three decimals after scaling.
                    atmp = System.Math.Round(wv12(Lon2 - 1) * k, 3)
                    wvdbi(ii) = atmp
                    wv = wv + atmp
                Next
                wv = wv / 12
                wvdbi(12) = wv
            Else
                FileGet(filenr, wv12, Lat2_alt + month * 360)
                atmp = System.Math.Round(wv12(Lon2 - 1) * k, 3)
                wv = atmp
            End If
            ' Values of zero or below become 0.001. The wvdbi entries,
            ' including the mean in slot 12, stay unclamped.
            If wv <= 0 Then
                wv = 0.001
            End If
            If wv > 20 Then
                wv = 20
            End If
            FileClose(filenr)
        Catch ex As Exception
            ' Any read failure makes the function return 1. For the annual case it also fills all
            ' thirteen wvdbi slots with 1.
            FileClose(filenr)
            If month = 12 Then
                For i = 0 To 12
                    wvdbi(i) = 1
                Next
            End If
            wv = 1
        End Try


        Return wv

    End Function
    ''' <summary>
    ''' Derives a value from tl and W, using coefficients that vary with the module-level altitude.
    ''' Example at altitude 0 (expo = 1), W = 2, tl = 4: A5 ≈ 2.383 and B1 ≈ 16.16, so the result is
    ''' (4 - 2.383)/16.16 ≈ 0.10.
    ''' </summary>
    Public Function BeX(ByVal tl As Object, ByVal W As Object) As Single
        Dim A1, A2, A3, A4, A5 As Object
        Dim B1 As Object
        Dim expo As Object

        ' Non-positive inputs set -999. The lower clamp below then turns that into 0.005, so the
        ' caller never sees -999.
        If W > 0 And tl > 0 Then
            expo = System.Math.Exp(-altitude / 8435.2)
            A1 = 15.814 * expo ^ (-0.7174)
            A3 = 2.1435 * expo ^ (-0.4077)
            A2 = 0.030617 + 0.0006 * expo
            A4 = 0.3523 - 0.1994 * expo
            A5 = A3 * W ^ A4
            B1 = A1 * W ^ A2
            BeX = (tl - (1.8494 + 0.2425 * W - 0.0203 * W ^ 2)) / (15.427 + 0.3153 * W - 0.0254 * W ^ 2)
            BeX = (tl - A5) / B1
        Else
            BeX = -999
        End If

        ' The result always lies within 0.005..1.
        If BeX < 0.005 Then
            BeX = 0.005
        End If
        If BeX > 1 Then
            BeX = 1
        End If

    End Function
    ''' <summary>
    ''' Returns turbidity on a one-degree grid. Terrain height comes from topo_100.rdm, and the
    ''' monthly values come from tldata7.rdm (360 Singles = 1440 bytes per record). Values are
    ''' scaled by exp((terrain - site)/6000) and then damped by a reduction factor.
    ''' </summary>
    Public Function TLxx_lr(ByVal datadirX As Object, ByVal month As Object, ByVal lat As Object, ByVal lon As Object, ByVal myAltitude As Double) As Single
        Dim i As Short, ii As Short, filenr As Short, Lon2 As Short, Lat2 As Short
        Dim topoAlt As Short

        Dim topo(359) As Short

        Dim tl2(359) As Single
        Dim m_Tl As Single
        Dim u As Single

        Dim Lat_s As Short

        'altitude scale
        Dim k As Single
        Dim Alt As Short

        'L2 100-1000 meters data
        '*****************************
        filenr = FreeFile()
        Try
            FileOpen(filenr, datadirX & "topo_100" & ".rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 720)
            ' The topography file is indexed from longitude 0 eastward, unlike the other grids.
            ' Example: lon -10 gives -9, and the wrap below turns that into 351.
            Lon2 = Int(lon) + 1
            ' Topography rows run north to south. lat 90 gives row 1, and lat -90 gives 181, which
            ' is capped to 180.
            Lat_s = Int(90 - lat) + 1
            If Lon2 < 1 Then
                Lon2 = Lon2 + 360
            End If
            If Lon2 > 360 Then
                Lon2 = Lon2 - 360
            End If
            If Lat_s > 180 Then
                Lat_s = 180
            End If

            FileGet(filenr, topo, Lat_s)

            FileClose(filenr)

            topoAlt = topo(Lon2 - 1)

            If topoAlt < 0 Then
                topoAlt = 0
            End If

        Catch
            FileClose(filenr)
            ' If the topography can't be read, a terrain height of 200 m is assumed and processing
            ' continues.
            topoAlt = 200
        End Try

        Rem -------------- altitude correction
        Alt = CInt(myAltitude)
        k = System.Math.Exp((topoAlt - Alt) / 6000)

        '******************************************
        'Turbidities
        '******************************************

        filenr = FreeFile()
        Try
            FileOpen(filenr, datadirX & "tldata7.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 1440)
            Lon2 = Int(lon + 180) + 1
            ' The turbidity file uses south-to-north rows with 180 rows per month block, like O3X.
            Lat2 = Int((90 + lat)) + 1
            If Lon2 < 1 Then
                Lon2 = Lon2 + 360
            End If
            If Lon2 > 360 Then
                Lon2 = Lon2 - 360
            End If
            If Lat2 > 180 Then
                Lat2 = 180
            End If

            If month = 12 Then
                m_Tl = 0
                For ii = 0 To 11

                    FileGet(filenr, tl2, Lat2 + ii * 180)
                    u = System.Math.Round(tl2(Lon2 - 1) * k, 3)


                    ' TL_reduction_factor is not declared here, so it holds the last factor
                    ' computed after the call. Examples: u = 3 gives 0.933, u = 1 gives 1.066,
                    ' which is capped to 1.05, and u = 5 gives 0.80.
                    TL_reduction_factor = 1.133 - 0.0667 * u
                    TL_reduction_factor = System.Math.Max(TL_reduction_factor, 0.8)        'dry places
                    TL_reduction_factor = System.Math.Min(TL_reduction_factor, 1.05)
                    tli(ii) = u * TL_reduction_factor
                    m_Tl = m_Tl + u * TL_reduction_factor
                Next
                m_Tl = m_Tl / 12
                ' ii is 12 after the loop, so tli(12) receives the annual mean.
                tli(ii) = m_Tl

            Else
                '******************************************
                'Access month data
                '******************************************
                'since 26.09.2011
                FileGet(filenr, tl2, Lat2 + month * 180)


                u = System.Math.Round(tl2(Lon2 - 1) * k, 3)

                TL_reduction_factor = 1.133 - 0.0667 * u
                TL_reduction_factor = System.Math.Max(TL_reduction_factor, 0.8)        'dry places
                TL_reduction_factor = System.Math.Min(TL_reduction_factor, 1.05)
                m_Tl = u * TL_reduction_factor
            End If
            FileClose(filenr)
        Catch ex As Exception
            ' On failure the function returns 3. For month 12 it sets tli(0) through tli(11) to 3.
            FileClose(filenr)
            If month = 12 Then
                For ii = 0 To 11
                    tli(ii) = 3
                Next
            End If
            m_Tl = 3
        End Try

        'End L2 data


        Return m_Tl
    End Function
    ''' <summary>
    ''' Half-degree turbidity from tldata72.rdm. Terrain comes from AltitudeMediumRes, the scale
    ''' divisor is 6000, and rows run north to south as in wv_scs.
    ''' </summary>
    Public Function TLxx_scs(ByVal datadirX As Object, ByVal month As Object, ByVal lat As Object, ByVal lon As Object, ByVal myAltitude As Double) As Single
        Dim i As Short, ii As Short, filenr As Short, Lon2 As Short

        Dim tl2(719) As Single
        Dim m_Tl As Single

        Dim u As Single

        Dim Lat_s As Short

        'altitude scale
        Dim k As Single
        Dim w As Short, Alt As Short

        w = AltitudeMediumRes(lat, lon, datadirX)
        Alt = CInt(myAltitude)
        k = System.Math.Exp((w - Alt) / 6000)
        filenr = FreeFile()
        Try
            FileOpen(filenr, datadirX & "tldata72.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 2880)

            Lon2 = Int(((lon + 180) * 2)) + 1
            Lat_s = 360 - Int(((90 + lat) * 2)) + 1
            If Lon2 < 1 Then
                Lon2 = Lon2 + 720
            End If
            If Lon2 > 720 Then
                Lon2 = Lon2 - 720
            End If
            If Lat_s > 360 Then
                Lat_s = 360
            End If
            If month = 12 Then
                m_Tl = 0
                For ii = 0 To 11
                    FileGet(filenr, tl2, Lat_s + ii * 360)
                    u = System.Math.Round(tl2(Lon2 - 1) * k, 3)
                    ' Values above 8 are compressed by half. Example: 10 becomes 8 + 2*0.5 = 9.
                    If u > 8 Then
                        u = 8 + (u - 8) * 0.5
                    End If
                    tli(ii) = u
                    m_Tl = m_Tl + u
                Next
                m_Tl = m_Tl / 12
                tli(ii) = m_Tl
            Else
                '******************************************
                FileGet(filenr, tl2, Lat_s + month * 360)
                u = System.Math.Round(tl2(Lon2 - 1) * k, 3)
                If u > 8 Then
                    u = 8 + (u - 8) * 0.5
                End If
                m_Tl = u
            End If
            FileClose(filenr)
        Catch ex As Exception
            ' On failure the function returns 3. For month 12 it fills all thirteen tli slots with
            ' 3.
            FileClose(filenr)
            If month = 12 Then
                For ii = 0 To 12
                    tli(ii) = 3
                Next
            End If
            m_Tl = 3
        End Try
        'End L2 data


        Return m_Tl
    End Function
    ''' <summary>
    ''' Use MN7 code to return the altitude from topography grid files. Note we have to use the 4km resolution grid files here
    ''' </summary>
    ''' <param name="Lat"></param>
    ''' <param name="Lon"></param>
    ''' <returns></returns>
    Public Function Get_Altitude(Lat As Double, Lon As Double, Optional dataDir As String = Nothing) As Single
        ' IIf evaluates both arguments, so globaldefinitions.datadir is read even when dataDir is
        ' given.
        Dim myDataDir = IIf(dataDir IsNot Nothing, dataDir, globaldefinitions.datadir)

        ' The Altitude helper is disposed by Using as soon as the lookup returns.
        Using altObj As New MN8.Shared.Helper.Altitude(myDataDir, Nothing)
            Return altObj.GetAltitude(Lat, Lon, True)
        End Using
    End Function
    ''' <summary>
    ''' Returns aerosol optical depth from the half-degree file, with 360 rows per month block. It
    ''' uses the same indexing as wv_scs, but the altitude divisor changes with height.
    ''' </summary>
    Public Function aot_scs(ByVal datadirX As Object, ByVal month As Object, ByVal lat As Object, ByVal lon As Object, ByVal myAltitude As Double) As Single
        Dim aot(719) As Single
        Dim filenr As Short
        'aerosol layer
        Dim aotm_l As Single
        Dim Lon2 As Short
        Dim Lat2 As Short
        Dim i, ii As Short
        Dim atmp As Single

        'altitude scale
        Dim k As Single
        Dim w As Short, Alt As Short

        'aop via scs
        w = AltitudeMediumRes(lat, lon, datadirX)
        Alt = CInt(myAltitude)
        ' The branch tests the module-level altitude, while the exponent uses myAltitude. Example
        ' below 2000: w = 300 and Alt = 800 give exp(-500/2700) ≈ 0.83.
        If altitude < 2000 Then
            k = System.Math.Exp((w - Alt) / 2700)
        Else
            k = System.Math.Exp((w - Alt) / 12000)
        End If

        filenr = FreeFile()
        Try
            FileOpen(filenr, datadirX & "aotdata72.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 2880)

            Lon2 = Int(((lon + 180) * 2)) + 1
            Lat2 = 360 - Int(((90 + lat) * 2)) + 1

            If Lon2 < 1 Then
                Lon2 = Lon2 + 720
            End If
            If Lon2 > 720 Then
                Lon2 = Lon2 - 720
            End If
            If Lat2 > 360 Then
                Lat2 = 360
            End If

            If month = 12 Then
                aotm_l = 0
                For ii = 0 To 11
                    FileGet(filenr, aot, Lat2 + ii * 360)
                    atmp = System.Math.Round(aot(Lon2 - 1) * k, 3)
                    aoti(ii) = atmp
                    aotm_l = aotm_l + atmp
                Next
                aotm_l = aotm_l / 12 '13 'changed 25.2.2009
                ' The annual mean goes into aoti(12). Unlike the other readers, no clamping is
                ' applied to the result.
                aoti(12) = aotm_l
            Else
                '******************************************
                'Access month data
                '******************************************
                FileGet(filenr, aot, Lat2 + month * 360)
                atmp = System.Math.Round(aot(Lon2 - 1) * k, 3)
                aotm_l = atmp
            End If
            FileClose(filenr)
        Catch ex As Exception
            ' On failure the function returns 0.05. For month 12 it fills all thirteen aoti slots
            ' with 0.05.
            FileClose(filenr)
            If month = 12 Then
                For i = 0 To 12
                    aoti(i) = 0.05
                Next
            End If
            aotm_l = 0.05
        End Try


        Return aotm_l

    End Function
    ''' <summary>
    ''' Asks the web service for the elevation at a point. It has no declared return type, so it
    ''' returns an Object: an Integer elevation, or -999.
    ''' </summary>
    Public Function get_xml_online_altitude(ByVal lat As Single, ByVal lon As Single)
        Dim altitude_lon_lat As String = KoTrm(lat, 3) & "," & KoTrm(lon, 3)
        Dim xmlX, coverage As String
        'elevation
        Dim elevationX As Object
        Dim M_XmlTxtReader As XmlTextReader = Nothing
        Dim pfad As String
        ' Both coordinates are passed through KoTrm with 3, the same as in active_key.
        pfad = serviceurl & "?key=YOUR_API_KEY&source=turbidity&service=meteonorm&action=legacyhorizon&lat=" &
       KoTrm(lat, 3) & "&lon=" & KoTrm(lon, 3)

        elevationX = -999

        Try
            M_XmlTxtReader = New XmlTextReader(pfad)
            'laden der Daten erfolgt durch ein XmlTextReader Objekt
            M_XmlTxtReader.WhitespaceHandling = WhitespaceHandling.Significant
            ' Prohibiting DTDs makes a response that contains one raise an exception, which ends
            ' in -999.
            M_XmlTxtReader.DtdProcessing = DtdProcessing.Prohibit
            Do While M_XmlTxtReader.Read
                ' Val reads the leading number of the element text, and CInt rounds it. Empty text
                ' gives -999.
                If M_XmlTxtReader.Name = "value" Then
                    xmlX = M_XmlTxtReader.ReadString()
                    If xmlX.Length > 0 Then
                        elevationX = CInt(Val(xmlX))
                    Else
                        elevationX = -999
                    End If
                End If
                ' Reading stops at the first "coverage" element. A "no" there overrides any
                ' elevation already read, and a "value" that appears after coverage is never seen.
                If M_XmlTxtReader.Name = "coverage" Then
                    coverage = M_XmlTxtReader.ReadString()

                    If coverage = "no" Then
                        elevationX = -999
                    End If
                    Exit Do
                End If
            Loop
            M_XmlTxtReader.Close()
        Catch ex As Exception
            If M_XmlTxtReader IsNot Nothing Then
                M_XmlTxtReader.Close()
            End If
            elevationX = -999
        End Try
        Return elevationX
    End Function
    ''' <summary>
    ''' Checks a key against the service and returns the first non-empty "status" text. It returns
    ''' "-999" (the number converted to String) when there is no status or on a general error.
    ''' </summary>
    Public Function active_key(ByVal keyX As String, ByVal lat As Single, ByVal lon As Single) As String
        Dim xmlX As String = ""
        Dim pfad As String = serviceurl & "?key=" & keyX & "&service=meteonorm&action=altitude&lat=" & KoTrm(lat, 3) & "&lon=" & KoTrm(lon, 3) & "&format=xml"

        Dim M_XmlTxtReader As XmlTextReader
        active_key = -999

        Try
            M_XmlTxtReader = New XmlTextReader(pfad)
            'laden der Daten erfolgt durch ein XmlTextReader Objekt
            M_XmlTxtReader.WhitespaceHandling = WhitespaceHandling.Significant
            M_XmlTxtReader.DtdProcessing = DtdProcessing.Prohibit
            ' The loop ends once a non-empty status has been read or the document runs out.
            Do While M_XmlTxtReader.Read And xmlX = ""
                If M_XmlTxtReader.Name = "status" Then
                    xmlX = M_XmlTxtReader.ReadString()
                    If xmlX.Length > 0 Then
                        active_key = xmlX
                    Else
                        active_key = -999
                    End If
                End If
            Loop
            M_XmlTxtReader.Close()
        Catch ex As Exception
            ' A failure whose message mentions 403 is reported as "error", so callers can tell a
            ' refused key apart from other failures.
            If InStr(ex.Message, "403") > 0 Then
                active_key = "error"
            Else
                active_key = -999
            End If
        End Try
    End Function
End Module
