' Converts hourly horizontal global, diffuse and beam irradiance into irradiance on an inclined
' plane with a Perez-style anisotropic sky model, and estimates direct normal irradiance from
' three consecutive hourly global values. TiltPerez takes sun geometry, plane orientation,
' reflection factors and the current day and hour index (dofy, hi) from module-level state. It
' writes its results to the scalars dirk, difk and gk and to the per-day, per-hour arrays Gkh, Dkh
' and BMh, and also to ghhori when the horizon is used. DirInt_min returns its value instead of
' storing it.
Imports System.Data.OleDb
Imports System.Math
Imports RdmTools.Lib

Imports mnd_70.globaldefinitions
Imports MN8.Shared

Partial Module mngen

    'Variablen

	Public Sub TiltPerez(ByVal Gh As Object, ByVal DH As Object, ByVal beam As Object, ByVal MitHori As Object, ByVal rhox As Object)
		'*****************************************
		'Purpose: Module for the computation of the inclined solar radiation
		'Wichtige Variable: Cosliw,m,n	'= Cosinus des Sonneneinfallswinkels (nicht etwa der Sonneneinfallswinkel)
		'                                          o ist die bodennormale mit dem Winkel flneig gegen south geneigt
		'                                          m und n sind waagerecht und senkrecht darauf
		'                   cosflneig = cos(flneig)     'flneig = Neigungswinkel der Anlage gegen horizontal
		'                    sinflneig = system.math.Sin(flneig)
		'
		'                   cosaz = cos(flazi + _1.9635)	'_1.9635=  4 * atan(1)
		'                    sinaz = sin(flazi + _1.9635)	'flazi = Azimutwinkel der Anlage, positiv in W-Richtung
		'                                          '-1.9635 = 1.57075 + 0.3927

		'                   cosm = cosw * Sinflneig * Cosaz + Sinw * Cosflneig
		'                   cosn = cosw * Sinflneig * Sinaz
		'*****************************************
		'
		'Globalstrahlung Gh und Diffusstrahlung Dh sind die nach S217 f. umgerechneten Stundenwerte
		Dim sinhs, Cosn, BStds, EpsKs, Sstd, a1, b1, s1, am_tmp, ghor As Single

        ' Upper bounds of the eight brightness-ratio bins; the bin found for BStds selects a
        ' column in F1 and F2.
        Dim EKLAR As Single() = {1.065!, 1.23!, 1.5!, 1.95!, 2.8!, 4.5!, 6.2!, 10.0!}    '2.8.0.12
		' Each column of F1 and F2 holds a constant, an Sstd factor and a Zs factor; F1 yields the
		' circumsolar weight a1 and F2 yields the horizon weight b1.
		Dim F1(2, 7) As Single
		Dim F2(2, 7) As Single
        'ground scattering MN8.2
        F1(0, 0) = -0.008 : F1(0, 1) = 0.13 : F1(0, 2) = 0.33 : F1(0, 3) = 0.568 : F1(0, 4) = 0.873 : F1(0, 5) = 1.132 : F1(0, 6) = 1.06 : F1(0, 7) = 0.678
        F1(1, 0) = 0.588 : F1(1, 1) = 0.683 : F1(1, 2) = 0.487 : F1(1, 3) = 0.187 : F1(1, 4) = -0.392 : F1(1, 5) = -1.237 : F1(1, 6) = -1.6 : F1(1, 7) = -0.327
        F1(2, 0) = -0.062 : F1(2, 1) = -0.151 : F1(2, 2) = -0.221 : F1(2, 3) = -0.295 : F1(2, 4) = -0.362 : F1(2, 5) = -0.412 : F1(2, 6) = -0.359 : F1(2, 7) = -0.25
        '
        F2(0, 0) = -0.06 : F2(0, 1) = -0.019 : F2(0, 2) = 0.055 : F2(0, 3) = 0.109 : F2(0, 4) = 0.226 : F2(0, 5) = 0.288 : F2(0, 6) = 0.264 : F2(0, 7) = 0.156
        F2(1, 0) = 0.072 : F2(1, 1) = 0.066 : F2(1, 2) = -0.064 : F2(1, 3) = -0.152 : F2(1, 4) = -0.462 : F2(1, 5) = -0.823 : F2(1, 6) = -1.127 : F2(1, 7) = -1.377
        F2(2, 0) = -0.022 : F2(2, 1) = -0.029 : F2(2, 2) = -0.026 : F2(2, 3) = -0.014 : F2(2, 4) = 0.001 : F2(2, 5) = 0.056 : F2(2, 6) = 0.131 : F2(2, 7) = 0.251


        ' With no global or diffuse input, the scalar results and this hour's stored values are
        ' zeroed and the sky model is skipped.
        If Gh <= 0.0 Or DH <= 0.0 Then
            dirk = 0.0!
            difk = 0.0!
            gk = 0.0!

            BMh(dofy, hi) = 0.0
            Gkh(dofy, hi) = 0.0
            Dkh(dofy, hi) = 0.0
            Exit Sub
        End If

        ' A sun at or below the horizon gives no beam; beam is ByVal, so only the local copy
        ' changes.
        If globaldefinitions.sinhs <= 0 Then beam = 0.0
		sinhs = globaldefinitions.sinhs
		EpsKs = ktp * (Zs ^ 3)

		' Brightness ratio, which is 1 when beam is 0. Example: beam 300, DH 100, EpsKs 0.5 gives
		' (1+3+0.5)/1.5 = 3.0, and the loop stops at b_index 5 because 3.0 < 4.5.
		BStds = (1.0 + beam / DH + EpsKs) / (1.0 + EpsKs)
		Sstd = DH * am / I0(dofy)

		Dim b_index As Single = 0
		' The loop stops at 7, so ratios of 10 or more use the last column.
		Do While b_index < 7 And BStds >= EKLAR(b_index)
			b_index += 1
		Loop

		a1 = F1(0, b_index) + F1(1, b_index) * Sstd + F1(2, b_index) * Zs
		b1 = F2(0, b_index) + F2(1, b_index) * Sstd + F2(2, b_index) * Zs

        ' Cosine of the incidence angle on the plane, clamped to [0,1] so a sun behind the plane
        ' adds no direct or circumsolar part.
        CosTheta = globaldefinitions.sinhs * cosflneig + cosHs * sinflneig * Cos(Azs - flazi)
		If CosTheta > 1.0 Then
			CosTheta = 1.0
		End If
		If CosTheta < 0.0 Then
			CosTheta = 0.0
		End If

		Cosn = CosTheta

		' Flooring the sine keeps the division by sinhs bounded near the horizon (1/0.087 is about
		' 11.5).
		If sinhs < 0.087 Then sinhs = 0.087! ' min. positive sun altitude chosen as 5 degrees

		If MitHori Then
			' s1 is the horizon shading factor at mid-hour; it scales the direct, circumsolar and
			' beam values, so BMh stores the shaded beam.
			s1 = horizont.SunShine(hi + 0.5, dofy)
			am_tmp = DH * a1 * s1 * Cosn / sinhs
			dirk = beam * Cosn * s1
			beam = beam * s1
			' The unfloored sine, clamped to [0,1], is used here, so horizontal beam and
			' circumsolar parts vanish when the sun is below the horizon.
			Dim help1 As Single = globaldefinitions.sinhs
			If help1 > 1 Then help1 = 1
			If help1 < 0 Then help1 = 0
			Dim sdf As Single = DH * a1 * s1 * help1 / sinhs
			Dim difk1 As Single = beam * help1
			' ghor is rebuilt as a shaded horizontal global sum, then divided by (1 -
			' rhox*RrIso0); it feeds the ground-reflected term below.
			ghor = (difk1 + rdiso0 * (1 - a1) * DH + sdf) / (1 - rhox * RrIso0) ' rdiso, 0 nicht mosaiksonnengewichtet
			ghhori(dofy, hi) = ghor
		Else
			If globaldefinitions.sinhs <= 0 Then
				am_tmp = 0.0
				dirk = 0.0
				' Without horizon shading the measured Gh is used as the horizontal global for
				' ground reflection.
				ghor = Gh
			Else
				am_tmp = DH * a1 * (Cosn / sinhs)
				dirk = beam * Cosn
				ghor = Gh
			End If
		End If
		' Tilted diffuse combines the isotropic part reduced by the circumsolar share (1-a1), the
		' horizon band b1*sinflneig, the ground-reflected part rhox*rriso*ghor, and the
		' circumsolar part am_tmp.
		difk = (rdiso * (1 - a1) + b1 * sinflneig) * DH + rhox * rriso * ghor + am_tmp
		gk = dirk + difk
		Gkh(dofy, hi) = gk
		Dkh(dofy, hi) = difk
		BMh(dofy, hi) = beam
	End Sub

	''' <summary>
	''' The a, b and c values are the previous, current and next hour; a neighbour below -990 counts
	''' as missing. The result is INull times a DISC-style clear-sky fraction times a coefficient
	''' looked up in CM.
	''' </summary>
	Public Function DirInt_min(ByVal G3a As Single, ByVal G3b As Single, ByVal G3c As Single, ByVal Z3a As Single, ByVal Z3b As Single, ByVal Z3c As Single, ByVal TD As Single, ByVal INull As Single) As Single
		'Purpose: Returns direct normal irradiance for a given (simultaneus) global irradiance
		' Eingabe:
		'Gxx in Wh/m2 Stundenwerte, Zxx in rad
		'INull in Wh/m2 Extraterrestrische Strahlung horizontal
		'TD Taupunkttemperatur

		Dim K2(2) As Single '
		Dim tz(2) As Single
		K2(0) = G3a
		K2(1) = G3b
		K2(2) = G3c
		tz(0) = Z3a
		tz(1) = Z3b
		tz(2) = Z3c
		' G, SZN, Z and WA are bin limits for clearness, zenith, stability and water vapour; YYY
		' and ZK are bin centres used for interpolation.
		Static G As Single() = {0.24, 0.4, 0.56, 0.7, 0.8, 1.0}
		Static SZN As Object() = {25.0, 40.0, 55.0, 70.0, 80.0, 90.0}   '1.3.1.15
		Static Z As Object() = {0.015, 0.035, 0.07, 0.15, 0.3, 1.0}
		Static WA As Object() = {1.0, 2.0, 3.0, 1.0E+33}
		Static YYY As Object() = {19.0, 32.5, 47.5, 62.5, 75.0, 82.5}
		Static ZK As Object() = {0.75, 1.5, 2.5, 3.5}
		Dim ZE, CDS, GAM(2), D(2), SEL(2), SGAM(2), EL(2), MGAM, DK, DDS, DEC, DR1, DR2, DRI, WINF, PW As Single
		Dim J, I, K, L As Short
		Dim WT1, WT2, WZ1, WZ2, WW1, WW2, DZ, DW, C1, C2, C3, C4, C12, C34, CC As Single

		' The current hour needs a global of at least 1 and a zenith no larger than 90 degrees,
		' otherwise 0 is returned.
		If K2(1) < 1 Or tz(1) > PI / 2 Then
			DirInt_min = 0.0
			Exit Function
		End If

		' DK is a pressure ratio from altitude in metres; it scales the air mass in the SGAM
		' denominator.
		DK = Exp(-0.1184 * (altitude / 1000.0!))

		I = 0
		K = 2
		' A missing neighbour narrows the loop range to I..K and is flagged -999 for the stability
		' step.
		If K2(0) < -990 Or tz(0) < -990 Then
			I = 1
			SGAM(0) = -999.0
		End If
		If K2(2) < -990 Or tz(2) < -990 Then
			K = 1
			SGAM(2) = -999.0
		End If
		For J = I To K
			GAM(J) = Cos(tz(J))
			If GAM(J) < 0 Then
				SGAM(J) = -999.0
			Else
				EL(J) = tz(J) * RDTODG
				' D is the clearness index; the cosine floor of 0.0521791 stops it growing without
				' bound near the horizon.
				D(J) = K2(J) / (INull * Math.Max(0.0521791, GAM(J)))
				' SEL is the air mass from the zenith in degrees, capped at 15.25; SGAM divides D
				' by an air-mass term and is capped at 0.82.
				SEL(J) = Min(15.25, 1.0 / (GAM(J) + 0.15 * (93.885 - EL(J)) ^ (-1.253)))
				SGAM(J) = D(J) / (1.031 * Exp(-1.4 / (0.9 + 9.4 / (SEL(J) * DK))) + 0.1)
				'2.7.3.3
				If SGAM(J) > 0.82 Then SGAM(J) = 0.82
			End If
		Next J

		' The current hour's D and air mass drive the piecewise polynomials, which switch at D =
		' 0.6, and the quartic ZE in air mass.
		DDS = SEL(1)
		DEC = D(1)
		If DEC <= 0.6 Then
			DR1 = 0.512 + DEC * (-1.56 + DEC * (2.286 - DEC * 2.22))
			DR2 = 0.37 + 0.962 * DEC
			DRI = -0.28 + DEC * (0.932 - DEC * 2.048)
		Else
			DR1 = -5.743 + DEC * (21.77 + DEC * (-27.49 + DEC * 11.56))
			DR2 = 41.4 + DEC * (-118.5 + DEC * (66.05 + DEC * 31.9))
			DRI = -47.01 + DEC * (184.2 + DEC * (-222.0 + DEC * 73.81))
		End If
		CDS = 0.0121 + DDS * (-0.000653 + DDS * 1.4E-05)
		ZE = 0.866 + DDS * (-0.122 + DDS * CDS)

		' Exponents over 500 return 0 before Exp is evaluated.
		If DRI * DDS > 500.0 Then '2.7.0.2
			DirInt_min = 0.0
			Exit Function
		End If

		WINF = ZE - (DR1 + DR2 * Exp(DRI * DDS))
		If WINF < 0 Then
			DirInt_min = 0.0
			Exit Function
		End If

		'is.norm (J=1)
		If (SGAM(0) < -990 Or EL(0) >= 85) And (SGAM(2) < -990 Or EL(2) >= 85) Then
			' With both neighbours missing or at 85 degrees or more, the variability bin is fixed at 6
			' and the averaging is skipped.
			K = 6
			GoTo l80
		End If
		' With one usable neighbour, stability uses that pair alone; otherwise it is the mean of
		' both absolute differences.
		If SGAM(0) < -990 Or EL(0) >= 85 Then
			MGAM = Abs(SGAM(2) - SGAM(1))
			GoTo l60
		End If
		If SGAM(2) < -990 Or EL(2) >= 85 Then
			MGAM = Abs(SGAM(1) - SGAM(0))
			GoTo l60
		End If
		MGAM = (Abs(SGAM(1) - SGAM(0)) + Abs(SGAM(2) - SGAM(1))) / 2.0

l60:
		' Example: MGAM 0.05 passes 0.015 and 0.035 but not 0.07, so K is 2.
		K = 0
		MGAM = MGAM * 1.0
		Do While K < 5 And MGAM >= Z(K)
			K += 1
		Loop
l80:
        'is.honori
		J = 0
		' Example: SGAM 0.6 passes 0.24, 0.4 and 0.56 but not 0.7, so J is 3.
		Do While J < 5 And SGAM(1) >= G(J)
			J += 1
		Loop

		I = 0
		Do While I < 6 And EL(1) >= SZN(I)
			I += 1
		Loop

		If TD < -990 Then
			L = 4
		Else
			' Example: TD = 10 gives PW = Exp(0.625), about 1.87, so L ends at 1. A missing dew
			' point uses L = 4.
			PW = Exp(-0.075 + 0.07 * TD)
			L = 0
			Do While L < 3 And PW >= WA(L)
				L += 1
			Loop
		End If

		' For J of 4 or more, CC is blended across clearness bins 4 and 5, zenith and water bins
		' instead of read from one cell. Example: SGAM 0.785 gives WT1 = 0.5.
		If J >= 4 Then
			If SGAM(1) >= 0.75 Then
				WT1 = Min(1.0, (SGAM(1) - 0.75) / 0.07)
			Else
				WT1 = 0
			End If
			WT2 = 1.0 - WT1
			DZ = EL(1) - YYY(I)
			If DZ >= 0 Then
				If I = 5 Then
					WZ1 = 1
				Else
					WZ1 = (YYY(I + 1) - EL(1)) / (YYY(I + 1) - YYY(I))
				End If
			Else
				If I = 0 Then
					WZ1 = 1
				Else
					I -= 1
					WZ1 = (YYY(I + 1) - EL(1)) / (YYY(I + 1) - YYY(I))
				End If
			End If
			WZ2 = 1.0 - WZ1
			If L = 4 Then
				' A missing dew point puts full weight on water bin 4.
				WW1 = 1
			Else
				DW = PW - ZK(L)
				If DW >= 0 Then
					If L = 3 Then
						WW1 = 1
					Else
						WW1 = (ZK(L + 1) - PW) / (ZK(L + 1) - ZK(L))
					End If
				Else
					If L = 0 Then
						WW1 = 1
					Else
						L -= 1
						WW1 = (ZK(L + 1) - PW) / (ZK(L + 1) - ZK(L))
					End If
				End If
			End If
			WW2 = 1.0 - WW1
			' The Min calls cap I+1 at 5 and L+1 at 4, so the last bins pair with themselves.
			C1 = WT1 * CM(5, Min(5, I + 1), K, L) + WT2 * CM(4, Min(5, I + 1), K, L)
			C2 = WT1 * CM(5, I, K, L) + WT2 * CM(4, I, K, L)
			C3 = WT1 * CM(5, Min(5, I + 1), K, Min(4, L + 1)) + WT2 * CM(4, Min(5, I + 1), K, Min(4, L + 1))
			C4 = WT1 * CM(5, I, K, Min(4, L + 1)) + WT2 * CM(4, I, K, Min(4, L + 1))
			C12 = WZ1 * C2 + WZ2 * C1
			C34 = WZ1 * C4 + WZ2 * C3
			CC = WW1 * C12 + WW2 * C34
		Else
			CC = CM(J, I, K, L)
		End If

		' WINF is the DISC-style clear-sky fraction; CC rescales it.
		DirInt_min = INull * WINF * CC

		Exit Function

	End Function

End Module
