' Generates synthetic hourly horizontal irradiance Gh for each day of the year from monthly and
' daily targets, then derives hourly cloud values from the result. KThGenSODA_hv_v3 builds each
' sunlit day as a random AR(1) series of hourly clearness around the mean profile ghmp. It retries
' each day until its mean matches ghdm and repeats the whole month until the monthly mean matches
' ghi, then rescales and caps by Gcs and I0. CloudFactor reads the Gh grid with dh and gdif to
' make 0–8 values for daylight hours, interpolates them across the night, and averages them per
' month. Both routines share module state such as dofy and hi, and read hs, sinhs and sunpart
' after calling Sonne.Sonnenwinkel.
Imports System.Runtime.CompilerServices
Imports mnd_70.globaldefinitions
Imports mnd_70.Sonne
Imports PVModelling
Imports PVModelling.MinuteSplitter
Partial Module mngen
	Public Sub KThGenSODA_hv_v3()
		Dim g_rx, minGhtest, maxGhtest, minGht, maxGht As Single
		Dim dtz, IO, dg, ktz, dd, max, rd, sumg, dsum, dgr, ifac, ed, phi, g As Single
		Dim j, i, rep, tm, z, ar, d As Short
		Dim tv(24) As Single
		Dim cgh(30, 23), gtz(30, 23), spread(30, 23) As Single
		Dim ggr(23), gr(13), gd(13) As Single
		Dim cga(31, 23) As Single
		Dim b As Short
		Dim tol, atol
		Dim minGh, maxGh, dggh, com, kty As Single
		' Rnd with a negative argument reseeds the generator, so every run draws the same random
		' sequence.
		dg = Rnd(-0.153)
		NotPossFlag = 0
		ed = 0
		Try
			For ma As Short = 0 To 11
				tm = Sonne.DaysPerMonth(ma)
				If ghi(ma) > 2 Then
					dd = 0
					ktm(ma) = ghi(ma) / ghex(ma)
					ar = CShort(Int(20 * ktm(ma) - 4.001))
					If ktm(ma) <= 0.3 Then ar = 1
					If ktm(ma) > 0.7 Then ar = 10
					rd = 0
					rep = 0
					tol = 0.05
					atol = 3
					dg = 0
					' Reruns the whole month at least once (rep > 0) until the generated mean
					' dd/tm is within tol relative or atol absolute of ghi(ma). Example: 30 days,
					' ghi 150 and dd 4300 give rd 0.956, within 0.05, so it stops.
					Do Until (Math.Abs(1 - rd) < tol Or Math.Abs(dd / tm - ghi(ma)) < atol) And rep > 0
						dd = 0
						For dofm = 0 To tm - 1
							dofy = dofm + tnr(ma + 1, sy(ma + 1))
							If ktdy(dofy) > 0 Then
								IO = I0(dofy)
								Sonne.Declination(dofy)
								' Day parameters from ktdy: phi is the hour-to-hour correlation,
								' ktz the spread amplitude and kty how spread grows as sinhs
								' falls. Example: ktdy 0.35 gives phi about 0.44, ktz 0.14 and kty
								' about 0.114.
								phi = 0.38 + 0.06 * Math.Cos(7.4 * ktdy(dofy) - 2.5)
								ktz = 0.14 * Math.Exp(-20 * (ktdy(dofy) - 0.35) ^ 2)
								kty = 3 * (ktdy(dofy) - 0.45) ^ 2 + 16 * ktdy(dofy) ^ 5
								If phi > 0.999 Then phi = 0.999
								' sqrt(1 - phi^2) keeps the AR(1) series near unit variance, e.g.
								' phi 0.44 gives 0.898. The 0.999 cap keeps g above zero.
								g = Math.Sqrt(1 - phi ^ 2)
								hi = 0
								Do
									Sonne.Sonnenwinkel(hi, True)
									If hs > 0.01 Then
										' Per hour, gtz is the target clearness, cga the Gcs
										' reference and spread the noise scale, e.g.
										' 0.14*exp(0.114*0.5) ≈ 0.148 at sinhs 0.5.
										gtz(dofm, hi) = ghmp(dofy, hi) / (IO * sinhs)
										cga(dofm, hi) = Gcs(dofy, hi) / (IO * sinhs * sunpart)
										spread(dofm, hi) = ktz * Math.Exp(kty * (1 - sinhs))
									Else
										gtz(dofm, hi) = 0
										cga(dofm, hi) = 0
										spread(dofm, hi) = 0
									End If
									hi = hi + 1
								Loop While hi <= 23
								i = 0
								j = 1
								' Each pass draws a fresh random series for the day and sums its
								' irradiance into dgr.
								Do
									max = 0
									j = 0
									dgr = 0
									b = 0
									minGh = 2
									maxGh = -1
									z = 0
									Do
										Sonne.Sonnenwinkel(z, True)
										If hs > 0.01 And cga(dofm, z) > 0 Then
											b = b + 1
											ggr(z) = 0
											ktz = Rnd()
											' Maps a uniform draw to an approximately standard
											' normal value, e.g. 0.5 gives 0.
											dtz = g * (ktz ^ 0.135 - (1 - ktz) ^ 0.135) / 0.1975
											' The first sunlit hour starts the chain and later
											' hours follow phi times the previous hour plus new
											' noise.
											If b > 1 Then tv(z) = phi * tv(z - 1) + dtz Else tv(z) = dtz
											ggr(z) = spread(dofm, z) * tv(z) + gtz(dofm, z)
											j = j + 1
											max = max + ggr(z)
											' The extreme hours and their tv values are kept so
											' the deviation can be rescaled below.
											If ggr(z) < minGh Then
												minGh = ggr(z)
												minGhtest = tv(z)
												minGht = z
											End If
											If ggr(z) > maxGh Then
												maxGh = ggr(z)
												maxGhtest = tv(z)
												maxGht = z
											End If
											dgr = dgr + ggr(z) * IO * sinhs * sunpart
										Else
											ggr(z) = 0
											tv(z) = 0
											Gcs(dofy, z) = 0
											gdif(dofy, z) = 0
										End If
										cgh(dofm, z) = ggr(z)
										z = z + 1
									Loop While z <= 23
									' If an hour leaves [0.05, 0.8], one factor com replaces
									' spread so that hour lands exactly on its bound. When both
									' bounds apply, the maximum case wins. Example: cga 1, gtz 0.3
									' and tv -2 give com 0.11, so the hour becomes 0.08.
									If minGh < 0.05 Or maxGh > 0.8 Then
										dgr = 0
										com = 1
										If minGh < 0.05 And minGhtest < 0 Then
											If 0.08 * cga(dofm, minGht) - gtz(dofm, minGht) < 0 Then
												com = Math.Abs((0.08 * cga(dofm, minGht) - gtz(dofm, minGht)) / minGhtest)
											End If
										End If
										If maxGh > 0.8 And maxGhtest > 0 Then
											If 1.1 * cga(dofm, maxGht) - gtz(dofm, maxGht) > 0 Then
												com = Math.Abs((1.1 * cga(dofm, maxGht) - gtz(dofm, maxGht)) / maxGhtest)
											End If
										End If
										' The floor keeps some variability when a bound lies close
										' to the mean.
										If com < 0.1 Then com = 0.1
										z = 0
										Do
											Sonne.Sonnenwinkel(z, True)
											If hs > 0 Then
												ggr(z) = tv(z) * com + gtz(dofm, z)
												' Every sunlit hour is clipped to 8%–110% of cga.
												If ggr(z) < 0.08 * cga(dofm, z) Then ggr(z) = 0.08 * cga(dofm, z)
												If ggr(z) > cga(dofm, z) * 1.1 Then ggr(z) = cga(dofm, z) * 1.1
												cgh(dofm, z) = ggr(z)
												dgr = dgr + ggr(z) * IO * sinhs * sunpart
											End If
											z = z + 1
										Loop While z <= 23
									End If
									' A pass ends the loop within 5% or 1 of ghdm. After MAXREP
									' passes, 10% or 2 is enough if dgr stays within 2%–105% of
									' GHmaxDy. After 100 passes, 20% is enough under the same
									' range, and a gap under 3 always ends it, as does i over
									' 1200.
									i = i + 1
									dgr = dgr / 24
								Loop Until Math.Abs(dgr / ghdm(dofy) - 1) < 0.05 Or Math.Abs(dgr - ghdm(dofy)) < 1 _
									Or i > MAXREP And dgr / GHmaxDy(dofy) <= 1.05 And dgr / GHmaxDy(dofy) > 0.02 And (Math.Abs(dgr / ghdm(dofy) - 1) < 0.1 Or Math.Abs(dgr - ghdm(dofy)) < 2) _
									Or (i > 100 And dgr / GHmaxDy(dofy) <= 1.05 And dgr / GHmaxDy(dofy) >= 0.02 And Math.Abs(dgr / ghdm(dofy) - 1) < 0.2 Or Math.Abs(dgr - ghdm(dofy)) < 3 Or i > 1200)
								' An error above 2% is removed by scaling every hour by ghdm/dgr,
								' e.g. 200/190 ≈ 1.053, and dgr is recomputed.
								If Math.Abs((dgr - ghdm(dofy)) / ghdm(dofy)) > 0.02 Then
									dggh = 0
									hi = 0
									Do
										Sonne.Sonnenwinkel(hi, True)
										cgh(dofm, hi) = cgh(dofm, hi) * (ghdm(dofy) / dgr)
										If hs > 0 Then dggh = dggh + cgh(dofm, hi) * IO * sinhs * sunpart
										hi = hi + 1
									Loop While hi <= 23
									dggh = dggh / 24
									dgr = dggh
								End If
								dg = g_rx
								dd = dd + dgr
							Else
								hi = 0
								Do
									Gh(dofy, hi) = 0
									cgh(dofm, hi) = 0
									hi = hi + 1
								Loop While hi <= 23
							End If
						Next
						rd = dd / (tm * ghi(ma))
						' Tolerances loosen after 100 month passes, and after 200 the month is
						' abandoned through UpdateG.
						If rep > 100 Then
							tol = 0.1
							atol = 5
							If rep > 200 Then GoTo UpdateG
						End If
						rep = rep + 1
					Loop
					ed = ed + rd
					dsum = 0
					For dofm = 0 To tm - 1
						dofy = dofm + tnr(ma + 1, sy(ma + 1))
						If ktdy(dofy) > 0 Then
							Sonne.Declination(dofy)
							sumg = 0
							' Dividing by rd removes the remaining monthly bias, e.g. rd 0.956
							' raises each hour by about 4.6%.
							If rd > 0 Then ifac = I0(dofy) / rd Else ifac = I0(dofy)
							z = 0
							Do
								Sonne.Sonnenwinkel(z, True)
								If sinhs > 0 Then
									Gh(dofy, z) = ifac * sinhs * cgh(dofm, z) * sunpart
									' The cap above Gcs tightens with ktdy*ghexdy/GHmaxDy: 4%
									' above 0.9, 7% above 0.75, else 10%. Each hour is then held
									' below 99% of I0*sinhs.
									If ktdy(dofy) * ghexdy(dofy) / GHmaxDy(dofy) > 0.9 Then
										If Gh(dofy, z) > 1.04 * Gcs(dofy, z) Then Gh(dofy, z) = 1.04 * Gcs(dofy, z)
									Else
										If ktdy(dofy) * ghexdy(dofy) / GHmaxDy(dofy) > 0.75 Then
											If Gh(dofy, z) > 1.07 * Gcs(dofy, z) Then Gh(dofy, z) = 1.07 * Gcs(dofy, z)
										Else
											If Gh(dofy, z) > 1.1 * Gcs(dofy, z) Then Gh(dofy, z) = 1.1 * Gcs(dofy, z)
										End If
									End If
									If Gh(dofy, z) > I0(dofy) * sinhs * 0.99 Then Gh(dofy, z) = I0(dofy) * sinhs * 0.99
								Else
									Gh(dofy, z) = 0
								End If
								sumg = sumg + Gh(dofy, z)
								' td is reset only when imp_td is False and td exceeds -100, while
								' dh is always reset.
								If Not imp_td And td(dofy, z) > -100 Then td(dofy, z) = -999
								dh(dofy, z) = -999
								z = z + 1
							Loop While z <= 23
							ghdm(dofy) = sumg / 24
							dsum = sumg / 24 + dsum
						Else
							z = 0
							Do
								Gh(dofy, z) = 0
								z = z + 1
							Loop While z <= 23
						End If
					Next
				Else
					' Months with ghi of 2 or less are zeroed and get ktdy 0, so CloudFactor gives
					' them default values.
					dsum = 0
					For dofm = 0 To tm - 1
						dofy = dofm + tnr(ma + 1, sy(ma + 1))
						z = 0
						Do
							Gh(dofy, z) = 0
							If Not imp_td And td(dofy, z) > -100 Then td(dofy, z) = -999
							dh(dofy, z) = -999
							z = z + 1
						Loop While z <= 23
						ghdm(dofy) = 0
						ktdy(dofy) = 0
					Next
				End If
			Next
			NotPossFlag = 0
			Return
' Reached only when a month fails to converge, since normal completion returns above. It zeroes Gh
' for earlier days and sets NotPossFlag to -1.
UpdateG:
			For d = 0 To dofy - 1 Step 1
				For hi = 0 To 23
					Gh(d, hi) = 0
				Next hi
			Next d
			NotPossFlag = -1
		Catch ex As Exception
			' Same cleanup as UpdateG, then rethrows with only the message text.
			Dim msg1 As String = ex.Message
			For d = 0 To dofy - 1 Step 1
				For hi = 0 To 23
					Gh(d, hi) = 0
				Next hi
			Next d
			NotPossFlag = -1
			Throw New Exception(msg1)
		End Try
	End Sub
	''' <summary>
	''' Fills bew and nnop per hour, monthly means in bgi and bgo, and the yearly mean in index 12.
	''' </summary>
	Public Sub CloudFactor()
		Dim m1, mt, tgz, tvz As Single
		Dim nb(32, 23) As Single
		Dim z1(32) As Integer
		Dim z2(32) As Integer
		Dim z, tm As Short
		Dim rd As Single
		Dim h
		bgi(12) = 0
		bgo(12) = 0
		For ma As Short = 0 To 11
			tm = Sonne.DaysPerMonth(ma)
			bgo(ma) = 0
			For dofm = 0 To tm - 1
				dofy = dofm + tnr(ma + 1, sy(ma + 1))
				z = 0
				If ktdy(dofy) > 0 Then
					Sonne.Declination(dofy)
					For hi = 0 To 23
						Sonne.Sonnenwinkel(hi, True)
						' z counts daylight hours, z1 keeps the second such hour and z2 the last.
						If (hs > 0.0873 Or latitude > 60 And hs > 0.01) And Gh(dofy, hi) > -5 Then
							z = z + 1
							If Not Gh(dofy, hi) = -999 Then
								If Gcs(dofy, hi) > 0 And Gh(dofy, hi) > 0 Then
									' Compares 1 - dh/Gh with 1 - gdif/Gcs, scaled by 1.15.
									' Example: h 0.67 gives 8*sqrt(0.4) ≈ 5.06, and h of 1 or more
									' gives 0.
									h = (1 - dh(dofy, hi) / Gh(dofy, hi)) / (1 - gdif(dofy, hi) / Gcs(dofy, hi))
									h *= 1.15
									If h < 1 Then nb(dofm, hi) = 8 * Math.Sqrt((1 - h) / 0.825) Else nb(dofm, hi) = 0
								End If
								If nb(dofm, hi) < 0 Then nb(dofm, hi) = 0
								If nb(dofm, hi) > 8 Then nb(dofm, hi) = 8
							Else
								nb(dofm, hi) = -999
							End If
							If z = 2 Then z1(dofm + 1) = hi
							z2(dofm + 1) = hi
						End If
					Next hi
					' Pulls z2 in by one hour but keeps it above z1, and z1 starts no earlier than
					' hour 2. Example: z1 5 and z2 5 end as 4 and 5.
					If z2(dofm + 1) > 23 Then z2(dofm + 1) = 23
					If z1(dofm + 1) < 2 Then z1(dofm + 1) = 2
					z2(dofm + 1) -= 1
					If z2(dofm + 1) <= z1(dofm + 1) Then
						z2(dofm + 1) += 1
						z1(dofm + 1) -= 1
					End If
				Else
					For hi = 0 To 23
						nb(dofm, hi) = 4
					Next hi
					z2(dofm + 1) = 18
					z1(dofm + 1) = 6
				End If
			Next dofm
			' Pads both ends so day 0 and the last day have neighbours, where z1/z2 index dofm+1
			' belongs to day dofm.
			z2(0) = z2(1)
			z1(tm + 1) = z1(tm)
			nb(tm, z1(tm - 1 + 1)) = nb(tm - 1, z1(tm - 1 + 1))

			For dofm = 0 To tm - 1
				dofy = dofm + tnr(ma + 1, sy(ma + 1))
				If ktdy(dofy) > 0 Then
					tgz = nb(dofm, z1(dofm + 1))
					tvz = nb(dofm, z2(dofm + 1))
					If dofm > 0 Then mt = nb(dofm - 1, z2(dofm - 1 + 1)) Else mt = nb(dofm, z2(dofm + 1))
					m1 = nb(dofm + 1, z1(dofm + 1 + 1))

					For hi = 0 To 23
						' Hours before z1 interpolate across midnight from the previous evening
						' value mt to tgz. Example: z2 18 and z1 7 put hour 3 at 9/13 of the way.
						' Day 0 uses its own evening value.
						If hi < z1(dofm + 1) Then
							If tgz = -999 Or mt = -999 Then
								nb(dofm, hi) = -999
							Else
								If dofm > 0 Then
									nb(dofm, hi) = (tgz - mt) * ((24 - z2(dofm - 1 + 1) + hi) / (24 - z2(dofm - 1 + 1) + z1(dofm + 1))) + mt
								Else
									nb(dofm, hi) = (tgz - mt) * ((24 - z2(dofm + 1) + hi) / (24 - z2(dofm + 1) + z1(dofm + 1))) + mt
								End If
							End If
						End If
						' Hours after z2 run from tvz toward the next morning's m1, e.g. 3/13 at
						' hour 21 when z2 is 18 and the next z1 is 7. A -999 at either end yields
						' -999.
						If hi > z2(dofm + 1) Then
							If m1 = -999 Or tvz = -999 Then
								nb(dofm, hi) = -999
							Else
								nb(dofm, hi) = (m1 - tvz) * ((hi - z2(dofm + 1)) / (24 - z2(dofm + 1) + z1(dofm + 1 + 1))) + tvz
							End If
						End If
						' Math.Round uses banker's rounding, so 2.5 becomes 2.
						bew(dofy, hi) = Math.Round(nb(dofm, hi))
						bgi(ma) += bew(dofy, hi)
						' Humidity picks the linear map, e.g. bew 4 at humidity 50 gives 3.444,
						' which rounds to 3.
						If rh(dofy, hi) > 80 Then rd = bew(dofy, hi) * 0.965 - 0.187 Else If rh(dofy, hi) > 5 Then rd = bew(dofy, hi) * 0.858 + 0.012 Else rd = bew(dofy, hi) * 0.8995 - 0.061
						If rd < 0 Then rd = 0
						nnop(dofy, hi) = Math.Round(rd)
						bgo(ma) += nnop(dofy, hi)
					Next hi
				Else
					' These defaults are left out of the monthly sums.
					For hi = 0 To 23
						bew(dofy, hi) = 4
						nnop(dofy, hi) = 3
					Next hi
				End If
			Next dofm
			' Means cover all tm*24 hours, and index 12 ends as the mean of the twelve months.
			bgi(ma) /= (tm * 24)
			bgi(12) += bgi(ma)
			bgo(ma) /= (tm * 24)
			bgo(12) += bgo(ma)
		Next ma
		bgi(12) /= 12
		bgo(12) /= 12
	End Sub
End Module
