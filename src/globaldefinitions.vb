''' <summary>
''' Holds the program's shared state as module-level fields: folders, site and station settings,
''' option and import flags, and day-by-hour, daily and monthly arrays that calculation steps fill
''' and later read. Because a VB module's public members are shared and can be used without
''' qualification, any code in the project can read or overwrite them, so routines that pass data
''' through these fields depend on the order in which they run. VB array bounds are upper indices,
''' not counts, so a (365, 23) array has 366 × 24 cells and a (365, 1439) array has 366 × 1440.
''' Every array here is sized by its declaration and created when the module initializes, not on
''' demand. The two GetCurrentYear overloads map a month to a year relative to ImportDataStartMonth,
''' and the enums give names to the DataSource and FutureScenarioModel choices.
''' </summary>
Public Module globaldefinitions

    ''' <summary>
    ''' outputdir, horiname, CMTabName, userdir, tempdir and userformatfile have no initializer, so
    ''' they are Nothing until assigned. VB's = comparison treats Nothing as equal to "", but
    ''' calling a String member such as Length on them before assignment throws.
    ''' </summary>
    Public outputdir As String
    Public horiname As String
    Public CMTabName As String
    Public userdir As String
    ''' <summary>
    ''' datadir starts as "" rather than Nothing, so string members can be called on it before any
    ''' assignment; the same holds for dtm3datadir and drypath.
    ''' </summary>
    Public datadir As String = ""
    Public tempdir As String
    ''' <summary>
    ''' Holds only a file name, with no folder part.
    ''' </summary>
    Public Const printFilename As String = "montemp.prn"
    Public dtm3datadir As String = ""
    Public userformatfile As String
    Public drypath As String = ""

    ''' <summary>
    ''' monname has 14 slots (0 to 13), while monname1 and monname2 have 13 each (0 to 12).
    ''' </summary>
    Public monname(13) As String, monname1(12) As String, monname2(12) As String
    Public Param(12) As Short

    'grenzwerte
    Public Const RDPERDAY As Double = 0.017202424
    ''' <summary>
    ''' Computed from Math.PI, so it carries full Double precision, unlike the typed-in degree and
    ''' radian constants further down.
    ''' </summary>
    Public Const TWOPI As Double = Math.PI * 2
    Public Const SK As Integer = 1366
    '
    'für Noten berechnung
    Public hh7(8) As Single
    Public gh_extr As Short = 0
    Public Ta_extr As Short = 0
    ''' <summary>
    ''' One counter slot per day index, 0 to 365, which matches the second dimension of SAU.
    ''' </summary>
    Public AnzSAu(365) As Integer
    ''' <summary>
    ''' There is no As clause, so with Option Strict off this is an Object field holding a boxed 45.
    ''' SAU reads it once, during module initialization, to get its first bound, which gives 46 ×
    ''' 366 cells. Assigning a new value later does not resize SAU.
    ''' </summary>
    Public MaxSunshineCount = 45
    Public SAU(MaxSunshineCount, 365) As Single
    Public NStatGhFlag As Short = 99
    Public NStatTaFlag As Short = 99
    Public NStatTdFlag As Short = 99
    Public NStatFFFlag As Short = 99
    Public NStatRRFlag As Short = 99
    Public NStatSDFlag As Short = 99
    Public NStatRDFlag As Short = 99
    ''' <summary>
    ''' Six names each (indices 0 to 5). Every entry is Nothing until it is filled.
    ''' </summary>
    Public NearestStationTa(5) As String
    Public NearestStationGh(5) As String
    ''' <summary>
    ''' AzHor and HHor have 361 entries each (0 to 360), so a whole-degree index from 0 through 360
    ''' inclusive fits.
    ''' </summary>
    Public AzHor(360) As Single
    Public HHor(360) As Single
    '
    'from module systemvar
    Public tnr(13, 1) As Short
    Public sy(13) As Short
    ''' <summary>
    ''' The first dimension, 0 to 4, is the same as in DayGkHel and GkHel. The second has 13 month
    ''' slots.
    ''' </summary>
    Public MonGkHel(4, 12) As Single
    Public MonDkHel(12) As Single
    Public MonBeam(12) As Single
    Public moneh(12) As Single
    '

    '--------------end notenberechnung------------------------------------------------

    Public phpp_type As Short
    Public phpp_runs As Short
    ''' <summary>
    ''' 11 × 16 × 2 cells.
    ''' </summary>
    Public phpp_array(10, 15, 1) As Single

    Public snowlast As Single
    Public ghimp As Boolean
    Public dhimp As Boolean
    Public scenX As Short
    Public ra As Single
    Public re As Single
    Public rc As Single
    ''' <summary>
    ''' Like the other Boolean fields without an initializer, the imp_* flags start False.
    ''' </summary>
    Public imp_gh As Boolean
    Public imp_ta As Boolean
    Public imp_td As Boolean
    Public imp_ff As Boolean
    Public imp_rr As Boolean
    Public imp_rd As Boolean
    Public imp_dh As Boolean
    Public imp_dd As Boolean
    Public imp_ld As Boolean
    Public imp_pp As Boolean
    Public imp_tdist As Boolean
    Public imp_ad As Boolean
    Public imp_ghd As Boolean
    Public imp_tad As Boolean
    Public imp_tdd As Boolean
    Public imp_ffd As Boolean
    Public imp_rrd As Boolean
    Public imp_ppd As Boolean
    Public imp_aod As Boolean
    Public calc_snow_flag As Boolean


    Public DJ10(12) As Integer
    Public JC10(12) As Integer
    Public DJ12(12) As Integer
    Public JC12(12) As Integer
    Public DJ14(12) As Integer
    Public JC14(12) As Integer
    Public DJ18h(12) As Integer
    Public JC18h(12) As Integer
    Public DJ18c(12) As Integer
    Public JC18c(12) As Integer
    ''' <summary>
    ''' These four pairs are Long, whereas the DJ/JC pairs above are Integer.
    ''' </summary>
    Public DJh12(12) As Long
    Public JCh12(12) As Long
    Public DJh24(12) As Long
    Public JCh24(12) As Long
    '-----------
    Public bm_dirx(12) As Single, bm_diry(12) As Single, bm_dirz(12) As Single
    Public Const mdbpw As String = "YOUR_MDB_PASSWORD"
    '
    Public Const nPar As Short = 45
    '
    Public errorcode As Short
    Public LoginSucceeded As Boolean
    Public password As String
    ''' <summary>
    ''' The web service address, the part before "?", that active_key and get_xml_online_altitude
    ''' (Turbidity.vb) ask.
    ''' </summary>
    Public serviceurl As String = "https://api.example/api_v1"
    '
    Public Timeperiod_coldest As Short = 12
    Public nighttimecooling_tempmax As Short = 21
    Public nighttimecooling_humidmax As Short = 14
    '
    Public latitude As Single
    ''' <summary>
    ''' Nothing here derives latrad and lonrad from latitude and longitude. They match only after
    ''' code that sets them has run.
    ''' </summary>
    Public latrad As Single
    Public longitude As Single
    Public lonrad As Single
    Public altitude As Single

    Public LaKoX As Single
    Public LaKoY As Single
    Public Equinox As Single

    Public ttio(12) As Single
    Public rrio(12) As Single
    Public rdio(12) As Single
    Public ghio(12) As Single
    Public hs_meanM(12) As Single
    ''' <summary>
    ''' Day-indexed, with 366 slots, beside the 13 month slots of hs_meanM.
    ''' </summary>
    Public hs_meanD(365) As Single
    '
    Public sinhs As Single
    Public d As Single
    Public ws As Single
    Public am As Single
    '
    Public CosPhiSinDec As Single
    Public sinPhicosDec As Single
    Public cosHs As Single
    Public Azs As Single
    Public Zs As Single

    Public sunpart As Single
    Public TL_reduction_factor As Single

    Public STyp As Short
    Public STypProv As Short
    Public WorldPart As Short
    Public MapFlag As Short
    Public Language As Short
    Public Formattyp As Short

    Public azmin1 As Single
    Public azmin2 As Single

    Public SHFGT5 As Boolean
    Public SHF As Boolean
    Public shfgt15 As Boolean
    Public NotPossFlag As Short
    Public SIF As Short
    Public SGF As Boolean
    Public SHHF As Boolean
    Public SHHIF As Boolean

    Public Period_Adaption As Short
    Public Period_AdaptionR As Short
    Public GhMaxF As Boolean
    Public Fix_Albedo As Single

    'PHPP Neu Januar 2012
    Public year_simport As Short
    'PHPP Neu 2016
    Public generate_temperature_for_hourlyimportdata As Boolean

    ''' <summary>
    ''' The UV and PV results follow a fixed layering: day-by-hour arrays, then daily ones with a d
    ''' suffix, then monthly ones with an m suffix. guvib/duvib, pv and pvpa all use this pattern.
    ''' </summary>
    Public guvib(365, 23) As Single
    Public duvib(365, 23) As Single
    Public guvibd(365) As Single
    Public duvibd(365) As Single
    Public guvibm(12) As Single
    Public duvibm(12) As Single
    Public pv(365, 23) As Single
    Public pvpa(365, 23) As Single
    Public pvd(365) As Single
    Public pvpad(365) As Single
    Public pvm(12) As Single
    Public pvpam(12) As Single
    ''' <summary>
    ''' Stored as fractions below 1 (0.15 and 0.82), not as percentages.
    ''' </summary>
    Public ModuleEfficiency As Single = 0.15
    Public PerformanceRatio As Single = 0.82
    Public Montageart As Short = 1
    Public TempCoefficient_Aufdach As Single = 0.03
    Public TempCoefficient_Indach As Single = 0.04
    Public TempCoefficient_Fassade As Single = 0.04
    Public TempCoefficient_Freistehend As Single = 0.02
    ''' <summary>
    ''' TempCoefficient starts at 0.03, the same value as TempCoefficient_Aufdach, and Montageart
    ''' starts at 1. Nothing in this module links them, so any choice between the mounting-specific
    ''' coefficients is made by code that assigns TempCoefficient.
    ''' </summary>
    Public TempCoefficient As Single = 0.03
    Public ModuleAlpha As Single = 0.005

    ''' <summary>
    ''' Same leading 0 to 4 index as GkHel, but with one value per day instead of per hour.
    ''' </summary>
    Public DayGkHel(4, 365) As Single
    Public DayDkHel(365) As Single
    Public DayBeam(365) As Single

    Public man_tab_index As Short
    Public HorizonMode As Boolean
    Public CacheSateliteData As Boolean

    Public Gh_WiMo As Short
    Public Gh_SoMo As Short
    Public Gh_year As Short
    Public Ta_WiMo As Short
    Public Ta_SoMo As Short
    Public Ta_year As Short

    '
    Public gen_variante As Short
    Public TL_varied As Boolean
    Public Tilt_model As Short
    Public diffuse_model As Short
    Public clearsky_model As Short
    Public tempvariante As Short
    Public prev_count As Short
    Public nearestGh As Single
    Public nearestTa As Single
    '
    ' ----------------------------------------------------
    '
    Public KatI As Short
    '
    Public MNReg As Short
    Public Grossregion As Short
    Public GrossregionProv As Short
    Public groundtype As String
    Public SIndex As Long
    Public SIndexProv As Long
    Public lokal As Short
    Public lokalProv As Short
    Public SName As String
    Public SKuerzel As String
    Public MeasurementPeriodGlobalRadiation As String
    Public MeasurementPeriodTemperature As String
    Public DRYNr As Short

    ''' <summary>
    ''' Sized by the constant nPar (45), so each has 46 slots, 0 to 45. Changing nPar resizes both
    ''' arrays together.
    ''' </summary>
    Public ParamX(nPar) As Integer
    Public ParamS(nPar) As String

    Public RandomSeed As Short

    Public StraMonIndex As Short

    Public StrahlIndex As Short
    Public WindIndex As Short
    Public chkKopfzeilen As Short
    Public StraInvIndex As Short
    Public TempInvIndex As Short
    Public TempIndex As Short
    Public TrennIndex As Short
    Public DruckIndex As Short

    Public StrahlEinh As String
    Public StraMonEinh As String
    Public Trennz As String
    Public DruckEinh As String
    Public WindEinh As String
    Public TempEinh As String

    Public HorPt As Short
    Public SnameProvMap As String
    Public SlatProvMap As String
    Public yearx As Short
    Public timesys As Short
    Public TimeOffSet As Single
    Public Timeshift As Single
    Public IZZone As Single
    Public IZzoneProv As Single
    Public IZRS As Single
    Public IZRM As Short
    Public IZRMProv As Short
    Public gkmin As Short
    Public gkminHori As Short
    Public dkmin As Short
    Public dkminHori As Short
    Public dhmin As Short
    Public bnmin As Short
    Public ghmin As Short
    Public ghminhori As Short
    Public dhminhori As Short
    Public tij10 As Single
    Public tij12 As Single
    Public tij14 As Single
    Public tij18 As Single
    Public tijh12 As Single
    Public tijh24 As Single
    Public FlAziDeg As Single
    Public FlNeigDeg As Single
    Public maxelmax As Single

    ''' <summary>
    ''' Equals 180/π, so 1.5707963 rad × 57.29577951 gives about 90 degrees.
    ''' </summary>
    Public Const RDTODG As Double = 57.29577951

    ''' <summary>
    ''' Equals π/180 to eight figures, so 90 × 0.01745329 gives about 1.570796 rad.
    ''' </summary>
    Public Const DGTORD As Double = 0.01745329


    Public dpm As Short
    Public dofm As Short
    Public dofy As Short
    Public hi As Short
    Public month As Short
    Public sindec As Single
    Public cosdec As Single
    Public hs As Single
    Public sinphi As Single
    Public cosphi As Single
    Public tanphi As Single
    Public airmass As Single
    Public hso As Single
    Public cosflneig As Single
    Public sinflneig As Single
    Public flazi As Single

    Public rdiso As Single
    Public rriso As Single
    Public rdiso0 As Single
    Public ts As Single
    Public RrIso0 As Single


    ''' <summary>
    ''' 5 × 252 cells.
    ''' </summary>
    Public CMx(4, 251) As Single
    Public Prn_Strahlungsregion As String
    Public InstallTime As Single
    Public TimeCode As Long
    Public daysleft As Short
    Public endtime As Long
    Public firstdatum As Single

    Public securitynumber As Long
    Public MiniTime As Long
    Public LastTime As Single
    '
    Public cdnr2 As Single
    Public dummyfill As Single
    Public InstCode As Long
    Public cdnr As Long
    Public xnr As Long
    '
    '###################################################################################
    '
    Public useranz As Short

    Public hdhcrit_low As Short = 12
    Public hdhcrit_up As Short = 20

    Public cdhcrit As Short = 24

    ''' <summary>
    ''' 167 × 1230 Singles, about 0.8 MB, allocated at module initialization whether or not they are
    ''' used.
    ''' </summary>
    Public hist_schmiede(166, 1229) As Single
    Public ydry(12) As Short

    'ParameterArrays
    Public ghmi(365, 1439) As Short, ghmihori(365, 1439) As Short, dhmihori(365, 1439) As Short, ghminohori(365, 1439) As Short

    ''' <summary>
    ''' Each minute-resolution array has 366 days × 1440 minutes = 527,040 cells: about 1 MB for
    ''' every Short array and 2 MB for the Single tami. All of them exist from module initialization
    ''' onward.
    ''' </summary>
    Public gkmi(365, 1439) As Short, gknhmi(365, 1439) As Short
    Public dhmi(365, 1439) As Short, dhminohori(365, 1439) As Short
    Public dkmi(365, 1439) As Short, dkmihori(365, 1439) As Short

    Public bemi(365, 1439) As Short, gcsmi(365, 1439) As Short
    ''' <summary>
    ''' tami is Single while the other minute arrays are Short. With Option Strict off, assigning a
    ''' fractional value to a Short array rounds it to the nearest whole number, with ties going to
    ''' the even number.
    ''' </summary>
    Public pvmi(365, 1439) As Short, tami(365, 1439) As Single

    '
    '#########################################################################################
    'hourly Value Parameter
    Public ghmp(365, 23) As Single
    Public gdif(365, 23) As Single
    '
    Public td(365, 23) As Single
    Public bew(365, 23) As Single
    '
    'y=Tag, x=weissnicht
    Public epy(365, 23) As Single
    '
    Public ghhori(365, 23) As Single

    Public g0h(365, 23) As Single

    ' hourly Standard-Parameter
    Public Gh(365, 23) As Single, dh(365, 23) As Single
    Public dhhori(365, 23) As Single
    Public Bm(365, 23) As Single
    Public BMh(365, 23) As Single
    Public Gknh(365, 23) As Single
    Public Gkh(365, 23) As Single
    Public Dkh(365, 23) As Single
    Public Dknh(365, 23) As Single
    Public Gcs(365, 23) As Single
    Public bkz(365, 23) As Single
    Public ta(365, 23) As Single
    Public tgrd(365, 23) As Single
    Public ff(365, 23) As Single
    Public ffx(365, 23) As Single
    Public albedo(365, 23) As Single
    Public mx(365, 23) As Single
    Public rh(365, 23) As Single
    Public prs(365, 23) As Single
    Public tatf(365, 23) As Single
    Public drr(365, 23) As Single, ppt(365, 23) As Single
    Public dd(365, 23) As Single
    Public tsurf(365, 23) As Single
    ''' <summary>
    ''' One-dimensional, with 8785 slots (0 to 8784), one more than the 8784 hours of a 366-day
    ''' year. snta keeps the day-by-hour layout.
    ''' </summary>
    Public snt(8784) As Single
    Public snta(365, 23) As Single
    Public dsls(365, 23) As Single
    ''' <summary>
    ''' gh1 to gh4 and bm1 to bm4 are Friend, so they are visible only inside this assembly. They
    ''' are flat, with 8784 slots (0 to 8783). A day-by-hour pair (d, h), with d from 0 to 365 and h
    ''' from 0 to 23, flattens to d × 24 + h, whose largest value is 365 × 24 + 23 = 8783.
    ''' </summary>
    Friend gh1(8783) As Single
    Friend gh2(8783) As Single
    Friend gh3(8783) As Single
    Friend gh4(8783) As Single
    Friend bm1(8783) As Single
    Friend bm2(8783) As Single
    Friend bm3(8783) As Single
    Friend bm4(8783) As Single
    Public rbil(365, 23) As Single
    Public iru(365, 23) As Single
    Public ird(365, 23) As Single
    Public irv(365, 23) As Single
    Public sd(365, 23) As Single
    Public ghlum(365, 23) As Single
    Public dhlum(365, 23) As Single
    Public ehx(365, 23) As Single
    Public evx(365, 23) As Single
    ''' <summary>
    ''' wet is Short, unlike the Single hourly arrays around it, so fractional values assigned to it
    ''' are rounded.
    ''' </summary>
    Public wet(365, 23) As Short

    Public FFN(365, 23) As Single
    Public FFE(365, 23) As Single
    Public FFaWh(365, 23) As Single
    Public FFaNh(365, 23) As Single
    Public FFaEh(365, 23) As Single
    Public FFaSh(365, 23) As Single
    Public gn1(365, 23) As Single
    Public gn2(365, 23) As Single
    '
    Public Guva(365, 23) As Single
    Public gcuva(365, 23) As Single
    Public dcuva(365, 23) As Single
    Public gcuvb(365, 23) As Single, dcuvb(365, 23) As Single, gcuve(365, 23) As Single
    Public dcuve(365, 23) As Single
    Public guvi(365, 23) As Single, guvb(365, 23) As Single
    Public guve(365, 23) As Single
    Public duva(365, 23) As Single, duvb(365, 23) As Single
    Public duve(365, 23) As Single, sdhor(365, 23) As Single
    '
    Public ghpar(365, 23) As Single
    Public nnop(365, 23) As Single
    Public precw(365, 23) As Single
    Public tsky(365, 23) As Single
    '
    'hourly derived Parameters
    Public GkHel(4, 365, 23) As Single
    ''' <summary>
    ''' DkHel and BnHel are day-by-hour only, while GkHel adds a leading 0 to 4 index.
    ''' </summary>
    Public DkHel(365, 23) As Single
    Public BnHel(365, 23) As Single
    '
    '   year
    Public gkheld(4, 365) As Single, ghdm(365) As Single, gkday(365) As Single, taday(365) As Single
    Public GHmaxDy(365) As Single
    Public ghexdy(365) As Single
    Public tat(365) As Single

    Public dhday(365) As Single
    Public bmday(365) As Single
    Public tamaxday(365) As Single, taminday(365) As Single
    Public ktdy(365) As Single
    Public beamdy(365) As Single
    Public irudy(365) As Single, irddy(365) As Single
    Public irvdy(365) As Single
    Public rbildy(365) As Single
    Public tl_daily(365) As Single, rhody(365) As Single, rhouva(365) As Single
    Public aot_daily(365) As Single

    '
    Public gcuvad(365) As Single, dcuvad(365) As Single
    Public gcuvbd(365) As Single, dcuvbd(365) As Single
    Public gcuved(365) As Single, dcuved(365) As Single
    '
    Public guvad(365) As Single, guvbd(365) As Single
    Public guved(365) As Single, duvad(365) As Single
    Public duvbd(365) As Single
    Public duved(365) As Single
    '
    Public Guvid(365) As Single
    '
    '
    Public sdaday(365) As Single
    Public rrday(365) As Single
    Public ffday(365) As Single
    Public prsday(365) As Single
    Public ttday(365) As Single, tdday(365) As Single
    Public rhday(365) As Single, precwday(365) As Single

    'monthly parameters
    Public ghmonth(12) As Single
    Public DhMonth(12) As Single
    Public DkMonth(12) As Single, DkNhMonth(12) As Single, BmMonth(12) As Single, dhiori(12) As Single, BmhMonth(12) As Single
    Public gcsi(12) As Single, beammo(12) As Single
    Public gknhmonth(12) As Single, gkmonth(12) As Single
    Public ghhmonth(12) As Single, dhhmonth(12) As Single
    Public tli(12) As Single
    Public o3dbi(12) As Single, wvdbi(12) As Single
    Public wvi(12) As Single, o3i(12) As Single
    Public aoti(12) As Single
    '
    Public tti(12) As Single, ghi(12) As Single
    Public tamindm(12) As Single, tamaxdm(12) As Single
    '
    Public ttiori(12) As Single, ghiori(12) As Single
    Public ghi_imp(12) As Single
    Public tti_imp(12) As Single, ffi_imp(12) As Single
    Public tdi_imp(12) As Single
    Public rri_imp(12) As Single, rdi_imp(12) As Single
    Public dhi_imp(12) As Single
    Public aod_imp(12) As Single
    Public precwmon(12) As Single
    Public tskymon(12) As Single
    Public ghex(12) As Single
    Public ghmme(12) As Single
    Public bkmonth(12) As Single, dhi(12) As Single, bni(12) As Single
    Public ghmpi(12) As Single, bgi(12) As Single
    Public tddmax(12) As Single, tddmin(12) As Single, thmini(12) As Single, thmaxi(12) As Single
    Public minti(12) As Single, maxti(12) As Single, tdi(12) As Single
    Public rhi(12) As Single, tsi(12) As Single
    Public mxmon(12) As Single, tpsi(12) As Single
    ''' <summary>
    ''' nti and yym are Short, as are ddi, sdi, sda, rri and drrmon below, so fractional monthly
    ''' values stored in them are rounded rather than kept.
    ''' </summary>
    Public ppi(12) As Single, nti(12) As Short, yym(12) As Short
    Public ddi(12) As Short
    Public sdi(12) As Short, sda(12) As Short
    Public rri(12) As Short, drrmon(12) As Short
    Public ffi(12) As Single, rbilmon(12) As Single
    Public irdmon(12) As Single, irvmon(12) As Single
    Public irumon(12) As Single, rdi(12) As Single
    '
    Public ghlumm(12) As Single, dhlumm(12) As Single
    Public ffei(12) As Single, ffni(12) As Single
    Public sdic(12) As Single, sdich(12) As Single
    '
    Public tldbi(12) As Single
    Public FFAS(12) As Single, FFAW(12) As Single
    Public FFAN(12) As Single, FFAE(12) As Single
    Public Gn1Month(12) As Single
    Public Gn2Month(12) As Single
    '
    Public Guvam(12) As Single
    Public gcuvam(12) As Single
    Public dcuvam(12) As Single, gcuvbm(12) As Single
    Public dcuvbm(12) As Single, gcuvem(12) As Single
    Public dcuvem(12) As Single
    Public duvam(12) As Single, guvbm(12) As Single
    Public duvbm(12) As Single
    Public guvem(12) As Single, duvem(12) As Single
    Public Guvim(12) As Single
    Public Duvim(12) As Single
    Public Guvemm(12) As Single
    Public tt90(12) As Single, gh90(12) As Single
    Public rr90(12) As Single, rd90(12) As Single, td90(12) As Single
    Public ghparm(12) As Single
    Public aotdbi(12) As Single
    '
    Public rho(12) As Single
    Public bgo(12) As Single
    Public snowmon(12) As Single
    Public enthmon(12) As Single
    'classes
    Public imp2 As impdata
    'schleifen
    Public snowdaysMorning As Short = 0
    Public snmax As Single = 0 '(cm)
    '
    Public dpmm(12) As Single
    Public dpmx(12) As Single
    Public dpmi(12) As Single
    Public dpmmx(12) As Single
    Public dpmmi(12) As Single

    'kalenareentries meteoimp_Form
    Public GHi2(12, 5) As Single
    Public TTi2(12, 5) As Single, Tdi2(12, 5) As Single
    Public RHi2(12, 5) As Single, FFi2(12, 5) As Single
    Public DDi2(12, 5) As Single, RRi2(12, 5) As Single
    Public Sdi2(12, 5) As Single, Rdi2(12, 5) As Single
    Public Dhi2(12, 5) As Single
    '
    Public GkvJ10(4) As Single, GkvJ12(4) As Single
    Public GkvJ14(4) As Single, GkvJ18(4) As Single
    Public GkvJ24(4) As Single
    '

    Public gh_fut(3, 12) As Single
    ''' <summary>
    ''' gh_fut, rr_fut and tt_fut share a 4 × 13 layout (0 to 3 by 0 to 12).
    ''' </summary>
    Public rr_fut(3, 12) As Single
    Public tt_fut(3, 12) As Single

    Public gh_trend As Single
    Public gh_variability As Single
    Public gh_quality As Single
    Public gh_endperiod As Short
    Public gh_duration As Short
    Public gh_dist_nearest_stats As Short
    Public tt_dist_nearest_stats As Short
    Public option_tmy3 As Boolean
    Public importfilename As String
    Public gh_trendM As Single
    Public gh_variabilityM As Single
    Public gh_qualityM As Single
    Public gh_endperiodM As Short
    Public gh_durationM As Short
    ''' <summary>
    ''' These M variants are Single, whereas gh_dist_nearest_stats and tt_dist_nearest_stats are
    ''' Short and hold only whole numbers.
    ''' </summary>
    Public gh_dist_nearest_statsM As Single
    Public tt_dist_nearest_statsM As Single
    Public gh_quality_Ip As Single
    Public tt_quality_Ip As Single
    Public ff_quality_Ip As Single
    Public rr_quality_Ip As Single
    Public td_quality_Ip As Single
    Public bn_quality As Single
    Public gk_quality As Single
    Public nr_hot_days As Single
    Public nr_cold_days As Single
    Public phpp_means_hot As Boolean
    Public phpp_means_cold As Boolean


    Public t12min As Single
    Public taminsia As Single
    Public nightcoolposs As Short
    Public nightcoolNotposs As Short
    Public nightcoolNotposs2 As Short
    Public TL_nearest As Boolean

    Public CCMIndex As Long

    Public gh_10ymin As Single
    Public gh_10ymax As Single
    Public tt_10ymin As Single
    Public tt_10ymax As Single
    Public tt_sdx As Single
    Public tt_din As Single

    Public nearestGh_y1 As Short
    Public nearestGh_y2 As Short
    Public Gh_share_satellite As Single

    ''' <summary>
    ''' IIf evaluates both branches and returns Object, which is converted to Integer on return.
    ''' With ImportDataStartMonth = 7 and yearx = Y, month 9 gives Y and month 3 gives Y + 1, so
    ''' months before the start month are placed in the following year. While ImportDataStartMonth
    ''' keeps its default of 0, every month from 0 up returns yearx.
    ''' </summary>
    Public Function GetCurrentYear(ByVal currentMonth As Integer) As Integer
        Return IIf(currentMonth >= ImportDataStartMonth, yearx, yearx + 1)
    End Function
    ''' <summary>
    ''' Applies the same start-month rule but takes the base year as an argument instead of reading
    ''' the shared yearx. For example, month 3 with start month 7 and base year Y returns Y + 1.
    ''' </summary>
    Public Function GetCurrentYear(ByVal currentMonth As Integer, ByVal currentYear As Integer) As Integer
        Return IIf(currentMonth >= ImportDataStartMonth, currentYear, currentYear + 1)
    End Function


    ''' <summary>
    ''' Both GetCurrentYear overloads read this field. It is declared after them, which is fine for
    ''' module fields, and it is 0 until assigned.
    ''' </summary>
    Public ImportDataStartMonth As Integer
    Public ImportDataPeriodLocalized As String


    Public Enum DataSourceType
        Meteonorm = 0
        ImportedDataMonthly = 1
        ImportedDataHourly = 2
    End Enum


    Public Enum FutureScenarioModelType
        IPCC = 0
        ClimateFitCity = 1
    End Enum

    ''' <summary>
    ''' Neither field has an initializer, so each starts at its enum's zero member until assigned.
    ''' </summary>
    Public DataSource As DataSourceType
    Public FutureScenarioModel As FutureScenarioModelType

    Public FutureScenarioName As String

    ''' <summary>
    ''' The Gh quality values are Integer while the Ta ones are Single, so only the temperature
    ''' figures keep fractions.
    ''' </summary>
    Public HourlyImportFileQualityGh As Integer
    Public HourlyImportFileQualityTa As Single
    Public MonthlyImportDataQualityGh As Integer
    Public MonthlyImportDataQualityTa As Single
End Module

Namespace Global.enums
    ''' <summary>
    ''' The diffuse_model codes of the hourly beam split (Select at mngen.DiffuseBeam2HorizonMode.vb).
    ''' </summary>
    Public Enum emdiffuseModel
        ''' <summary>
        ''' Numbering starts at 0, so diffuse_model, a Short with default 0, selects DIRINT2 until
        ''' it is assigned.
        ''' </summary>
        DIRINT2 = 0
        Dir_aus = 1
        DirIntSkart = 2
        Engerer = 3
    End Enum
End Namespace
