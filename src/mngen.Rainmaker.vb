Option Strict Off
Option Explicit On

Partial Module mngen

	''' <summary>
	''' Works month by month on module-level arrays. It reads rdi, rri, ktdy, ghi, bew, ff and dd,
	''' and writes rrday, ppt, drr and drrmon. Day amounts come first, then hourly amounts, then the
	''' exposure-corrected hourly values.
	''' </summary>
	Public Sub rainmaker()
		' Programmname: rainmaker
		' Stochastische Niederschlagssimulation mit Berücksichtigung der Regenlänge

		' Grundlage (weitgehend) :
		' Ferraris L., Pellegrini S., Caroletti, G.B. and Bianucci, P.(1996)
		' A simulation model for the spatial disaggregation of precipitation
		' in: Physics and Chemestry of the Earth, Vol 21., No. 3, pp. 199-203

		' Variabeldefinition:

		' ddif          Differenz der Windrichtung (dd) und Nach-Luv-Stellungs-
		'                winkel (0 = dem Wind zugewandt, 90 = exponiert, 180 = im
		'                Windschatten)
		' m             counter
		' n             länge der Regendauer
		' nold          previous RRdauer
		' rn            Zufallsgenerator
		' deltaz        Dimension decreasing function defined in 2.3.2.

		' Einzelüberlegungen:
		' Die stochastische Differentialgleichung lautet:
		'
		'               dh(t) = - h'(t)dN + OMEGA dW
		'
		' h  : atm.water vapor,
		' N  : nondecreasing Poisson process and deltaN represents the triggering of summer rain events,
		' W  : increasing Wiener process or Brownian motion,
		' OMEGA: constant value factor
		'
		' h'(t)= dh/dt und h(t) zwischen Null und h' (10 - 0,5 t * g / vf) Mit g
		' (Schwerebeschleunigung und vf (Regentropfen-Fallgeschwindigkeit)

		' Die berechnung erfolgt in 3 Abschnitten:
		' 1: bestimmen der täglichen niederschlagsdauer und startzeitpunkt
		' 2: bestimmen der nschlagshöhe in jeder stunde
		' 3: bestimmen und abziehen vom Atmosphärischen Wasserdampf; bzw. das auffüllen von h(t) durch die Verdunstung

		Dim m, k As Short
		Dim r1 As Short
		Dim rn As Single
		Dim i, maxdry, maxperi, da, nold, imax, ycount As Short
		Dim hdelta, HSUMT, Hsum1, hsum3 As Single
		Dim n, ID As Short
		Dim ido As Short
		Dim SumProb As Single
		Dim minprob, dm As Single
		Dim dryEnd As Short
		Dim MaxID As Short
		Dim z, ddif As Single
		Dim zmax, DeltaZ, deltahih As Single
		Dim xdn As Single

		' rdayz is indexed by day of month (0 to 30). deltaz_ and maxID_ hold the picked rain days
		' in ascending order of ktdy1. deltahih1 and IdDeltahih hold the chosen hours and their
		' scores.
		Dim rdayz(30) As Single
		Dim IdDeltahih(30) As Integer
		Dim deltahih1(23) As Single
		Dim maxID_(30) As Integer
		Dim deltaz_(30) As Single
		Dim p(365, 23) As Single
		Dim wrk1(23) As Single
		Dim wrk2(23) As Single
		Dim ktdy1(365) As Single

		' The neighbour-month substitutions below write only into this copy, so ktdy itself stays
		' unchanged for other code.
		ktdy1 = CType(ktdy.Clone(), Single())
		Try

			' A negative argument reseeds Rnd, so later Rnd calls repeat the same sequence on
			' every run.
			rn = Rnd(-0.153)

			'-----------kt ändern-------------------
			drrmon(12) = 0

			For m = 0 To 11
				drrmon(m) = 0

				r1 = rdi(m) * 1.3
				k = CShort(Sonne.DaysPerMonth(m))

				' For a month with ghi below 2, each day takes the ktdy value k days (or k+28
				' days) away, from a neighbouring month with ghi above 0. The k+28 test runs
				' second, so it wins when both neighbours qualify. North of the equator,
				' first-half months look forward and second-half months look back; south of it the
				' directions swap.
				If ghi(m) < 2 Then
					If latitude > 0 Then
						If m < 6 Then
							For dofm = 0 To k - 1
								dofy = dofm + tnr(m + 1, sy(m + 1))
								If ghi(m + 1) > 0 Then
									ktdy1(dofy) = ktdy(dofy + k)
								End If
								If ghi(m + 2) > 0 Then
									ktdy1(dofy) = ktdy(dofy + k + 28)
								End If
							Next
						Else
							For dofm = 0 To k - 1
								dofy = dofm + tnr(m + 1, sy(m + 1))
								If ghi(m - 1) > 0 Then
									ktdy1(dofy) = ktdy(dofy - k)
								End If
								If ghi(m - 2) > 0 Then
									ktdy1(dofy) = ktdy(dofy - (k + 28))
								End If
							Next
						End If
					Else
						If m < 6 Then
							For dofm = 0 To k - 1
								dofy = dofm + tnr(m + 1, sy(m + 1))
								If ghi(m - 1) > 0 Then
									ktdy1(dofy) = ktdy(dofy - k)
								End If
								If ghi(m - 2) > 0 Then
									ktdy1(dofy) = ktdy(dofy - (k + 28))
								End If
							Next
						Else
							For dofm = 0 To k - 1
								dofy = dofm + tnr(m + 1, sy(m + 1))
								If ghi(m + 1) > 0 Then
									ktdy1(dofy) = ktdy(dofy + k)
								End If
								If ghi(m + 2) > 0 Then
									ktdy1(dofy) = ktdy(dofy + (k + 28))
								End If
							Next
						End If
					End If
				End If

				'------------kt ändern----------------------------

				If rdi(m) > 2 Then

					' dm grows as the mean amount per rain day falls and is clamped to 1..3. For
					' example, rdi 10 and rri 50 give 0.971 + 3.445/5 = 1.66, so r1 = 17.
					dm = (0.971 + 3.445 / (rri(m) / rdi(m)))
					If dm < 1 Then dm = 1
					If dm > 3 Then dm = 3
					r1 = CShort(rdi(m) * dm)
					' maxperi is set only when rdi is above 2, and it is read only under that same
					' condition. For rdi 10: 22.041 - 6.507*ln 10 ≈ 7.06, CInt gives 7, times 1.1
					' gives 7.7, and CShort gives 8.
					maxperi = CShort(1.1 * CInt(22.041 - 6.507 * Math.Log(rdi(m))))
				Else
					r1 = CShort(rdi(m) * 1.3)
				End If

				' There cannot be more rain days than days in the month.
				If r1 > k Then r1 = k

				If r1 > 0 And rri(m) > 0 Then
					DeltaZ = rri(m) / r1
					zmax = 1
					deltaz_(0) = 0
					' Each pass picks the day with the smallest ktdy1 that is below 1 and strictly
					' above the previous pick, so maxID_(0) is the least clear day. A value equal
					' to an earlier pick is never chosen again. If no day qualifies, deltaz_ gets
					' 1 and MaxID repeats the previous day.
					For ido = 0 To 30
						deltaz_(ido) = 0
						maxID_(ido) = 0
					Next
					For ID = 0 To r1 - 1
						For dofm = 0 To k - 1
							dofy = dofm + tnr(m + 1, sy(m + 1))
							If ID > 0 Then
								If ktdy1(dofy) < zmax And ktdy1(dofy) > deltaz_(ID - 1) Then
									zmax = ktdy1(dofy)
									MaxID = dofm
								End If
							Else
								If ktdy1(dofy) < zmax Then
									zmax = ktdy1(dofy)
									MaxID = dofm
								End If
							End If
						Next
						deltaz_(ID) = zmax
						maxID_(ID) = MaxID
						zmax = 1
					Next

					For ido = 0 To 30
						rdayz(ido) = 0
					Next

					SumProb = 0
					DeltaZ = rri(m) / r1
					ycount = 0
					For ID = 0 To r1 - 1
						ido = CShort(maxID_(ID))
						' minprob falls with rank, so the least clear day gets the largest amount.
						' With r1 4 and DeltaZ 10, ID 0 gets 0.84*10*(-ln 0.0714)^1.333 ≈ 30.6 and
						' ID 3 gets about 0.26. ycount counts days above 1.
						minprob = (r1 - ID - 1 + 0.25) / (r1 - 0.5)
						rdayz(ido) = 0.84 * DeltaZ * (-Math.Log(1 - minprob)) ^ 1.3333
						SumProb = SumProb + rdayz(ido)
						If rdayz(ido) > 1 Then
							ycount = ycount + 1
						End If
					Next


					If r1 > 0 Then
						' When the ranked amounts miss rri(m) by more than 1, the entries are
						' scaled by rri(m)/SumProb and ycount is recounted.
						If (Math.Abs(SumProb - rri(m))) > 1 Then
							ycount = 0
							For ido = 1 To 30
								rdayz(ido) = rdayz(ido) * (rri(m) / SumProb)
								If rdayz(ido) > 1 Then
									ycount = ycount + 1
								End If
							Next
						End If
					End If


					'-----------Niederschlagsdauer festlegen-----------
					nold = 0
					' This finds the longest run of zero-rain days. dryEnd is that run's last day,
					' and on a tie the earlier run is kept because the test is strict.
					maxdry = 0

					For dofm = 0 To k - 1
						dofy = dofm + tnr(m + 1, sy(m + 1))
						If rdayz(dofm) = 0 Then
							nold = nold + 1
						Else
							nold = 0
						End If
						If nold > maxdry Then
							maxdry = nold
							dryEnd = dofm
						End If
					Next

					'----------------Niederschlagsdauer adjustieren-------------
					If maxperi - maxdry >= 2 And maxdry < 22 And rdi(m) > 2 Then
						' The second operand is numeric, so with Option Strict Off the test passes
						' when dryEnd is above 10 and not 22.
						If dryEnd > 10 And dryEnd - 22 Then

							' This moves the first wet day after the dry run to the next later
							' empty day. A day qualifies when ktdy1 at that index is 0, or when
							' its GHmaxDy/ghexdy ratio is below 0.5. Setting ID to k-1 ends the
							' loop after one move, and z blocks any second move.
							z = 0
							For ID = dryEnd + 1 To k - 1
								If ktdy1(ID) = 0 Then
									If (rdayz(ID) = 0 And z = 0) Then
										rdayz(ID) = rdayz(dryEnd + 1)
										rdayz(dryEnd + 1) = 0
										z = -1
										ID = k - 1
									End If
								Else
									If (rdayz(ID) = 0 And GHmaxDy(ID) / ghexdy(ID) < 0.5 And z = 0) Then
										rdayz(ID) = rdayz(dryEnd + 1)
										rdayz(dryEnd + 1) = 0
										z = -1
										ID = k - 1
									End If
								End If
							Next

							'    vorschieben vom Regenbeginn, welcher als Index mit
							'    der längsten Regenperiode eingegeben wurde


							z = 0
							' The mirror move takes the last wet day before the dry run to an
							' earlier empty day, so the dry run widens on both sides. Setting ID
							' to 1 ends the Step -1 loop.
							For ID = dryEnd - maxdry - 1 To 1 Step -1
								If ktdy1(ID) = 0 Then
									If (rdayz(ID) = 0 And z = 0) Then
										rdayz(ID) = rdayz(dryEnd - maxdry)
										rdayz(dryEnd - maxdry) = 0
										z = -1
										ID = 1
									End If
								Else

									If (rdayz(ID) = 0 And GHmaxDy(ID) / ghexdy(ID) < 0.5 And z = 0) Then
										rdayz(ID) = rdayz(dryEnd - maxdry)
										rdayz(dryEnd - maxdry) = 0
										z = -1
										ID = 1
									End If
								End If
							Next

						ElseIf Not (dryEnd > 10) Then
							' Regenende nach hinten verschieben
							z = 0
							For ID = dryEnd + 1 To k - 1
								If ktdy1(ID) = 0 Then
									If (rdayz(ID) = 0 And z = 0) Then
										rdayz(ID) = rdayz(dryEnd + 1)
										rdayz(dryEnd + 1) = 0
										z = -1
										ID = k - 1
									End If
								Else
									If (rdayz(ID) = 0 And GHmaxDy(ID) / ghexdy(ID) < 0.5 And z = 0) Then
										rdayz(ID) = rdayz(dryEnd + 1)
										rdayz(dryEnd + 1) = 0
										z = -1
										ID = k - 1
									End If
								End If
							Next

							'        regenende aufteilen auf 2 tage hinter Regenende

							If rdayz(dryEnd + 2) > 0 Then
								' The second wet day after the dry run is moved the same way, so
								' the run can grow by two days at its end.
								z = 0
								For ID = dryEnd + 2 To k - 1
									If ktdy1(ID) = 0 Then
										If (rdayz(ID) = 0 And z = 0) Then
											rdayz(ID) = rdayz(dryEnd + 2)
											rdayz(dryEnd + 2) = 0
											z = -1
											ID = k - 1
										End If
									Else
										If (rdayz(ID) = 0 And GHmaxDy(ID) / ghexdy(ID) < 0.5 And z = 0) Then
											rdayz(ID) = rdayz(dryEnd + 2)
											rdayz(dryEnd + 2) = 0
											z = -1
											ID = k - 1
										End If
									End If
								Next
							End If
						Else

							' Regenende nach vorn verschieben

							z = 0
							For ID = dryEnd - maxdry - 1 To 1 Step -1
								If ktdy1(ID) = 0 Then
									If (rdayz(ID) = 0 And z = 0) Then
										rdayz(ID) = rdayz(dryEnd - maxdry)
										rdayz(dryEnd - maxdry) = 0
										z = -1
										ID = 1
									End If
								Else
									If (rdayz(ID) = 0 And GHmaxDy(ID) / ghexdy(ID) < 0.5 And z = 0) Then
										rdayz(ID) = rdayz(dryEnd - maxdry)
										rdayz(dryEnd - maxdry) = 0
										z = -1
										ID = 1
									End If
								End If
							Next

							'      Regenende so weit vorschieben bis 2 aufeinanderfolgende Tage
							'      vorhanden sind

							If rdayz(dryEnd - maxdry - 1) > 0 Then
								' The same move is repeated for the day before the shifted run
								' start.
								z = 0
								For ID = dryEnd - maxdry - 2 To 1 Step -1
									If ktdy1(ID) = 0 Then
										If (rdayz(ID) = 0 And z = 0) Then
											rdayz(ID) = rdayz(dryEnd - maxdry - 1)
											rdayz(dryEnd - maxdry - 1) = 0
											z = -1
											ID = 1
										End If
									Else
										If (rdayz(ID) = 0 And GHmaxDy(ID) / ghexdy(ID) < 0.5 And z = 0) Then
											rdayz(ID) = rdayz(dryEnd - maxdry - 1)
											rdayz(dryEnd - maxdry - 1) = 0
											z = -1
											ID = 1
										End If
									End If
								Next
							End If
						End If
					End If


					'-----------Niederschlaghöhe berechnen ------------------

					If imp_rrd Then
						' Imported daily totals replace the simulated ones, but DeltaZ still comes
						' from rri and r1.
						For dofm = 0 To k - 1
							dofy = dofm + tnr(m + 1, sy(m + 1))
							rdayz(dofm) = rrday(dofy)
						Next
					End If

					For dofm = 0 To k - 1
						dofy = dofm + tnr(m + 1, sy(m + 1))

						For hi = 0 To 23
							drr(dofy, hi) = 0
							ppt(dofy, hi) = 0
						Next hi

						rrday(dofy) = rdayz(dofm)
						If rdayz(dofm) > 0 Then

							' Niederschlagsstunden pro Tag

							n = CShort(1.5 * ((4.096 * rdayz(dofm) / DeltaZ + 0.365 * DeltaZ - 0.029 * rdayz(dofm))))
							' n is the count of rain hours. For example, rdayz 10 with DeltaZ 10
							' gives 1.5*(4.096 + 3.65 - 0.29) ≈ 11.2, which becomes 11 and is then
							' clamped to 1..24.
							If n > 24 Then n = 24
							If n < 1 Then n = 1

							'               einzelniederschlagshöhen bestimmen

							For hi = 0 To 23
								' xdn equals 1 + 0.15*cos((hi+1)π/12): 1.15 at hour 23 and 0.85 at
								' hour 11. wrk1 is AR(1) noise with coefficient 0.7, and wrk2 is
								' the hourly ranking score.
								xdn = 1 + 0.15 * Math.Sin(Math.PI / 2 + ((hi + 1) * Math.PI / 12))
								If hi > 0 Then
									wrk1(hi) = CSng(0.7 * wrk1(hi - 1) + 0.2 * Gauss())
								Else
									wrk1(hi) = CSng(0.2 * Gauss())
								End If
								wrk2(hi) = wrk1(hi) + xdn
							Next

							imax = 0

							For hi = 0 To 23
								If bew(dofy, hi) >= 8 Then imax = imax + 1
							Next hi

							' Hours are chosen from those with bew at least 8 if there are n of
							' them, otherwise at 7, then 6, then 4. Each pass takes the highest
							' score below the previous pick and below 10.
							If imax >= n Then
								deltahih = -10

								For i = 0 To 23
									deltahih1(i) = 0
									IdDeltahih(i) = 0
								Next i

								For i = 0 To n - 1
									For hi = 0 To 23
										If i > 0 Then
											If wrk2(hi) > deltahih And wrk2(hi) < deltahih1(i - 1) And bew(dofy, hi) >= 8 Then
												deltahih = wrk2(hi)
												da = hi
											End If
										Else
											If wrk2(hi) > deltahih And wrk2(hi) < 10 And bew(dofy, hi) >= 8 Then
												deltahih = wrk2(hi)
												da = hi
											End If
										End If
									Next hi
									deltahih1(i) = deltahih
									IdDeltahih(i) = da
									deltahih = -10
								Next i

							Else
								imax = 0

								For hi = 0 To 23
									If bew(dofy, hi) >= 7 Then imax = imax + 1
								Next hi

								If imax >= n Then
									deltahih = -10
									deltahih1(0) = 10

									For i = 0 To 23
										If bew(dofy, i) = 8 Then
											' Hours with higher bew get a score bonus, so they
											' rank ahead of hours with lower bew.
											wrk2(i) = wrk2(i) + 0.5
										End If
										deltahih1(i) = 0
										IdDeltahih(i) = 0
									Next i

									For i = 0 To n - 1
										For hi = 0 To 23
											If i > 0 Then
												If wrk2(hi) > deltahih And wrk2(hi) < deltahih1(i - 1) And bew(dofy, hi) >= 7 Then
													deltahih = wrk2(hi)
													da = hi
												End If
											Else
												If wrk2(hi) > deltahih And wrk2(hi) < 10 And bew(dofy, hi) >= 7 Then
													deltahih = wrk2(hi)
													da = hi
												End If
											End If
										Next hi
										deltahih1(i) = deltahih
										IdDeltahih(i) = da
										deltahih = -10
									Next i

								Else
									imax = 0

									For hi = 0 To 23
										If bew(dofy, hi) >= 6 Then imax = imax + 1
									Next hi

									If imax >= n Then
										deltahih = -10
										deltahih1(0) = 10

										For i = 0 To 23
											If bew(dofy, i) = 7 Then
												wrk2(i) = wrk2(i) + 0.25
											End If
											If bew(dofy, i) = 8 Then
												wrk2(i) = wrk2(i) + 0.5
											End If
											deltahih1(i) = 0
											IdDeltahih(i) = 0
										Next i

										For i = 0 To n - 1
											For hi = 0 To 23
												If i > 0 Then
													If wrk2(hi) > deltahih And wrk2(hi) < deltahih1(i - 1) And bew(dofy, hi) >= 6 Then
														deltahih = wrk2(hi)
														da = hi
													End If
												Else
													If wrk2(hi) > deltahih And wrk2(hi) < 10 And bew(dofy, hi) >= 6 Then
														deltahih = wrk2(hi)
														da = hi
													End If
												End If
											Next hi
											deltahih1(i) = deltahih
											IdDeltahih(i) = da
											deltahih = -10
										Next i

									Else

										imax = 0

										For hi = 0 To 23
											If bew(dofy, hi) >= 4 Then imax = imax + 1
										Next hi


										' n becomes the count of qualifying hours. If it is 0, the
										' day gets no hourly rain.
										n = imax
										deltahih = -10
										deltahih1(0) = 10
										For i = 0 To 23
											If bew(dofy, i) = 7 Then
												wrk2(i) = wrk2(i) + 0.25
											End If
											If bew(dofy, i) = 8 Then
												wrk2(i) = wrk2(i) + 0.5
											End If
											deltahih1(i) = 0
											IdDeltahih(i) = 0
										Next i
										For i = 0 To n - 1
											For hi = 0 To 23
												If i > 0 Then
													If wrk2(hi) > deltahih And wrk2(hi) < deltahih1(i - 1) And bew(dofy, hi) >= 4 Then
														deltahih = wrk2(hi)
														da = hi
													End If
												Else
													If wrk2(hi) > deltahih And wrk2(hi) < 10 And bew(dofy, hi) >= 4 Then
														deltahih = wrk2(hi)
														da = hi
													End If
												End If
											Next hi
											deltahih1(i) = deltahih
											IdDeltahih(i) = da
											deltahih = -10
										Next i
									End If


								End If
							End If

							For hi = 0 To 23
								ppt(dofy, hi) = 0
							Next hi

							SumProb = 0
							For i = 0 To n - 1
								ID = CShort(IdDeltahih(i))
								' Hourly amounts are ranked with exponent 1.7, so the top-scored
								' hour gets the most. For n 4 and a 10 mm day, i 0 starts at
								' 0.6474*2.5*2.639^1.7 ≈ 8.4, before the rescale below makes the
								' hours sum to rdayz.
								minprob = (n - i + 0.25 - 1) / (n - 0.5)
								ppt(dofy, ID) = 0.6474 * (rdayz(dofm) / n) * (-Math.Log(1 - minprob)) ^ 1.7
								SumProb = SumProb + ppt(dofy, ID)
							Next i

							For i = 0 To n - 1
								ID = CShort(IdDeltahih(i))
								ppt(dofy, ID) = (ppt(dofy, ID) * (rdayz(dofm) / SumProb))

								' For an inclined surface, the hourly amount scales with ff over a
								' cubic in hdelta, capped at 9.2. For ppt 1, hsum1 ≈ 1.001 and
								' HSUMT ≈ 3.92, so z ≈ 0.23*ff.
								hdelta = 1.3 * ppt(dofy, ID) ^ 0.232
								hsum1 = hdelta * 0.7700972158645494
								HSUMT = (-0.16603 + 4.91884 * hsum1 - 0.888016 * hsum1 ^ 2 + 0.054888 * hsum1 ^ 3)
								If HSUMT >= 9.2 Then HSUMT = 9.2
								hsum3 = 1 / HSUMT
								z = 0.9 * hsum3 * ff(dofy, ID) * ppt(dofy, ID)
								If FlNeigDeg > 0 Then
									' Rain coming from more than 90 degrees off FlAziDeg gives
									' zero. Otherwise z is scaled by the cosine, so 60 degrees
									' halves it. It is then capped at 1.2 times ppt for tilts
									' above 45 degrees and 1.1 times ppt otherwise.
									ddif = FlAziDeg - dd(dofy, ID)
									If ddif > 180 Then ddif = ddif - 180
									If ddif < -180 Then ddif = ddif + 180
									If Math.Abs(ddif) < 90 Then
										z = z * Math.Cos(DGTORD * ddif)
									Else
										z = 0
									End If
									If FlNeigDeg > 45 Then
										If z > ppt(dofy, ID) * 1.2 Then z = ppt(dofy, ID) * 1.2
									Else
										If z > ppt(dofy, ID) * 1.1 Then z = ppt(dofy, ID) * 1.1
									End If
								Else
									z = ppt(dofy, ID)

								End If

								drr(dofy, ID) = z
								If drr(dofy, ID) < 0 Then
									drr(dofy, ID) = 0
								End If
								' CShort rounds after each hour, so an hour below 0.5 adds nothing
								' to drrmon. drrmon(12) sums all months.
								drrmon(m) = CShort(drrmon(m) + drr(dofy, ID))
								drrmon(12) = CShort(drrmon(12) + drr(dofy, ID))
							Next i
						Else

							For hi = 0 To 23
								ppt(dofy, hi) = 0
								drr(dofy, hi) = 0
							Next hi

						End If
					Next dofm


				Else

					' A month without rain days or without rri gets all hourly values zeroed.
					' rrday is not written for its days.
					For dofm = 0 To k - 1
						dofy = dofm + tnr(m + 1, sy(m + 1))
						For hi = 0 To 23
							ppt(dofy, hi) = 0
							drr(dofy, hi) = 0
						Next hi
					Next dofm
				End If

			Next m

		Catch ex As Exception
			' NotPossFlag is set before rethrowing. The new exception carries only the message
			' text, without the original type or stack trace.
			Dim msg As String = ex.Message
			NotPossFlag = True
			Throw New Exception(msg)
		End Try
	End Sub

End Module
