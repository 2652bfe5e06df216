' Shared state for the WindRose module: fixed worksheet positions, native routine signatures, code
' numbers for measured quantities and statistics, and the module-wide arrays that hold file
' settings and results. No procedures appear here, so every value and array below is filled and
' read by other code of the same module or project. The unsized arrays are Nothing until a ReDim
' sizes them. The array bounds follow from the constants above them, and VB upper bounds are
' inclusive, so an array declared (N) holds N + 1 elements.
Option Strict On
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Drawing.Printing
Imports AddinExpress.MSO
Imports System.Runtime.InteropServices.Marshal
Imports AddinExpress
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Windows.Forms.Control
Imports Microsoft.Win32
Partial Module WindRose
    ''' <summary>
    ''' Held as Single, so comparing it with other Single version fields such as OpenedFileCOMver or
    ''' DLLversion is a floating-point comparison.
    ''' </summary>
    Public Const XLAversion As Single = 4.42
    'Worksheets/range names
    Public Const InputTable1Row0 As Integer = 1
    ''' <summary>
    ''' Row and column origins are 1-based, matching Excel's Cells indexing; table 1 starts at cell
    ''' (1, 1).
    ''' </summary>
    Public Const InputTable1Col0 As Integer = 1

    Public Const InputTable2Row0 As Integer = 3
    ''' <summary>
    ''' The tables sit side by side across columns: table 2 at column 20, table 3 at 23, table 4 at
    ''' 51, table 5 at 54 and table 6 at 58, so each table's width must stay below the gap to the
    ''' next origin.
    ''' </summary>
    Public Const InputTable2Col0 As Integer = 20
    Public Const InputTable3Row0 As Integer = 1
    Public Const InputTable3Col0 As Integer = 23

    Public Const InputTable4Row0 As Integer = 1
    Public Const InputTable4Col0 As Integer = 51

    Public Const InputTable5Row0 As Integer = 1
    Public Const InputTable5Col0 As Integer = 54
    Public Const InputTable6Row0 As Integer = 1
    Public Const InputTable6Col0 As Integer = 58
    ''' <summary>
    ''' Column 49 lies between table 3 (origin 23) and table 4 (origin 51).
    ''' </summary>
    Public Const InputHiddenCol As Integer = 49

    'Perform declarations
    Public Const mxnp As Integer = 300
    ''' <summary>
    ''' Sizes the parameter arrays declared as (nv - 1): bound 66 gives 67 slots, indices 0 to 66.
    ''' </summary>
    Public Const nv As Integer = 67
    ''' <summary>
    ''' NTmax and NT64 are both 64, matching the (64) bound of the 64-sector arrays further down.
    ''' </summary>
    Public Const NTmax As Integer = 64
    Public Const NT64 As Integer = 64
    ''' <summary>
    ''' Declare entries bind to WindRose2.dll when they are first called, so a missing DLL or entry
    ''' point only raises an error at that call. Every argument is ByRef, so the native side
    ''' receives addresses and can write results back into the caller's variables. Integer is 32-bit
    ''' and Short is 16-bit, and the native routines must use the same sizes.
    ''' </summary>
    Public Declare Sub test3darr Lib "WindRose2.dll" (ByRef s1 As Single, ByRef s2 As Single)
    Public Declare Sub windcorr Lib "WindRose2.dll" (ByRef s1 As Single, ByRef s1a As Single, ByRef s2 As Single, ByRef s3 As Single, ByRef l1 As Integer, ByRef l2 As Integer, ByRef l3 As Integer, ByRef s4 As Single, ByRef s5 As Single, ByRef s6 As Single, ByRef l4 As Integer)
    Public Declare Sub kodikos Lib "WindRose2.dll" (ByRef s1 As Single, ByRef l1 As Integer)
    ''' <summary>
    ''' Takes six Short values and one Integer and returns through ByRef; timeunpack below uses the
    ''' same six Short slots in the opposite direction.
    ''' </summary>
    Public Declare Sub timepack Lib "WindRose2.dll" (ByRef l1 As Integer, ByRef i1 As Short, ByRef i2 As Short, ByRef i3 As Short, ByRef i4 As Short, ByRef i5 As Short, ByRef i6 As Short, ByRef l2 As Integer)
    Public Declare Sub timeunpack Lib "WindRose2.dll" (ByRef l1 As Integer, ByRef i1 As Short, ByRef i2 As Short, ByRef i3 As Short, ByRef i4 As Short, ByRef i5 As Short, ByRef i6 As Short)
    ''' <summary>
    ''' The only Declare Function here; it returns a Single as well as possibly writing to its ByRef
    ''' arguments.
    ''' </summary>
    Public Declare Function rtwo Lib "WindRose2.dll" (ByRef s1 As Single, ByRef s2 As Single, ByRef l1 As Integer, ByRef s3 As Single, ByRef s4 As Single) As Single
    Public Declare Sub dir_binning Lib "WindRose2.dll" (ByRef s1 As Single, ByRef s2 As Single, ByRef s3 As Single, ByRef s4 As Single, ByRef s5 As Single, ByRef l1 As Integer, ByRef s6 As Single, ByRef s7 As Single, ByRef l2 As Integer, ByRef l3 As Integer, ByRef s8 As Single, ByRef s9 As Single, ByRef s10 As Single, ByRef s11 As Single, ByRef s12 As Single, ByRef l4 As Integer, ByRef l5 As Integer)
    Public zz(1000) As Single
    ''' <summary>
    ''' In VB.NET a trailing As clause applies to every name in the list, so both arrays are Single
    ''' with 13 elements (0 to 12). The same rule makes nubins and TimeStep both Integer and every
    ''' tempChar a String.
    ''' </summary>
    Public UMmean(12), WTPMmean(12) As Single
    Public oxl As Excel.Application
    Public oWrkSheet As Excel.Worksheet
    Public oWrkBook As Excel.Workbook
    Public curSheet As Excel.Worksheet
    Public curBook As Excel.Workbook
    Public DecSeparator As String
    Public ThSeparator As String
    Public BadDecSeparator As String
    Public BadThSeparator As String
    Public IsExcel95 As Boolean
    Public IsExcel97 As Boolean
    Public IsExcelGE2007 As Boolean
    Public nbin As Integer
    Public dubin As Single
    Public nubins, TimeStep As Integer
    ''' <summary>
    ''' Nothing until it is ReDim'd, so reading it before sizing throws.
    ''' </summary>
    Public Ubin() As Single
    Public ubinwide As Single
    Public tempDate, mera, ora As DateTime
    Public rng As Excel.Range
    Public StrArr() As String
    ''' <summary>
    ''' Module-level Booleans start as False until code sets them.
    ''' </summary>
    Public EraseFiles, GR, demo, demo_corr, IsCodeWanted, BatchMode, RemSeasBias, ExportAlso1hAveData, IsMe As Boolean
    Public kleidi, buyer As String
    Public tmpStr1, tmpStr2, ligne As String
    Public tmpInt1, tmpInt2 As Integer
    Public tempChar, tempChar1, tempChar2, tempChar3, tempChar4, tempChar5, tempChar6, tempChar7, tempChar8, tempChar9, tempChar10, tempChar11, tempChar12 As String
    Public tempVar, tempVar1, tempVar2, tempVar3 As Object
    Public tempSng As Single
    Public tempInt32, NT, NT36 As Integer
    Public i2y, i2m, i2d, i2h, i2n, i2s As Short
    Public numfiles, ier, ierr, nsecs, ifd1, ifd2, ifd, ni As Integer
    Public VersionDate, LicenceDate As DateTime
    Public WrkDir As String
    Public WindRoseFile As String
    Public arow, acol, MaxSheetRows, MaxSheetCols As Integer
    Public TmpString As String
    Public nv_blanks As Integer
    Public OpenedFileCOMver, OpenedFileDLLver As Single

    Public Const MaxFiles As Integer = 2000
    Public Const Load_TimeSeries_Viewer As Boolean = True
    ''' <summary>
    ''' Rows 6 to 105 inclusive give 100 data rows. The control-type row (4) and the hub-height row
    ''' (2) lie above them.
    ''' </summary>
    Public Const DataStartRow As Integer = 6
    Public Const DataStopRow As Integer = 105
    Public Const CtrlTypeRow As Integer = 4
    Public Const HubHeightRow As Integer = 2
    Public Const NumColsSearch As Integer = 50

    'Indicators of presence of various parameters
    Public Const nqMax As Integer = 16 ' max num of physical quantities (instruments)
    ''' <summary>
    ''' Arrays declared with a MaxInstr bound hold indices 0 to 12, so 13 slots per quantity.
    ''' </summary>
    Public Const MaxInstr As Integer = 12 'max number of instruments per quantity
    Public qU, qDir, qUsdv, qTemp, qSR, qUgust, qPress, qHum, qIncl, qPow, qRPM, qCtrlA, qCtrlB, qCtrlC, qUhub, qWTE, nq As Integer

    ''' <summary>
    ''' Codes 1 to 17 index the (mQuant) arrays such as nInstr, ColDesc and InstrStyle. Slot 0 of
    ''' those arrays is never addressed by any of these codes.
    ''' </summary>
    Public Const mU As Integer = 1
    Public Const mDir As Integer = 2
    Public Const mUsdv As Integer = 3
    Public Const mTemp As Integer = 4
    Public Const mSR As Integer = 5
    Public Const mUgust As Integer = 6
    Public Const mPress As Integer = 7
    Public Const mHum As Integer = 8
    Public Const mIncl As Integer = 9
    Public Const mPow As Integer = 10
    Public Const mRPM As Integer = 11
    Public Const mCtrlA As Integer = 12
    Public Const mCtrlB As Integer = 13
    Public Const mCtrlC As Integer = 14
    Public Const mTime As Integer = 15
    Public Const mDate As Integer = 16
    Public Const mSkip As Integer = 17
    ''' <summary>
    ''' mQuant equals mSkip, and both are the top index of the per-quantity arrays below.
    ''' </summary>
    Public Const mQuant As Integer = 17
    Public Const mCol As Integer = 1
    Public Const mMult As Integer = 2
    Public Const mOff As Integer = 3
    ''' <summary>
    ''' mWhat equals mOff (3), so it is the top index of the second dimension of nColumns and sCols,
    ''' covering mCol, mMult and mOff.
    ''' </summary>
    Public Const mWhat As Integer = 3

    Public Const qAve As Integer = 1
    Public Const qSDV As Integer = 2
    Public Const qMin As Integer = 3
    Public Const qMax As Integer = 4
    Public Const qSum As Integer = 5
    ''' <summary>
    ''' Statistic codes run 1 to 5, and nqStat is the highest of them.
    ''' </summary>
    Public Const nqStat As Integer = 5 'max possible num of stats for a phys.quant.
    'remember last dimension must correspond to numfiles (=2000)

    'Qhourly averages
    Public qh(,,,,,,) As Single
    ''' <summary>
    ''' Each coarser level has one dimension fewer: qh has seven, qd six, qm five and qy four.
    ''' </summary>
    Public qd(,,,,,) As Single
    Public qm(,,,,) As Single
    Public qy(,,,) As Single
    ''' <summary>
    ''' Each count array has one dimension fewer than the value array of the same level, for example
    ''' nqh six against qh seven.
    ''' </summary>
    Public nqh(,,,,,) As Integer
    Public nqd(,,,,) As Integer
    Public nqm(,,,) As Integer
    Public nqy(,,) As Integer

    'q12hourly averages
    Public q12h(,,,,,) As Single
    ''' <summary>
    ''' Same layering as the q arrays, but each level has one dimension fewer than its q counterpart
    ''' (q12h six against qh seven).
    ''' </summary>
    Public q12d(,,,,) As Single
    Public q12m(,,,) As Single
    Public q12y(,,) As Single

    Public nq12h(,,,,) As Integer
    Public nq12d(,,,) As Integer
    Public nq12m(,,) As Integer
    Public nq12y(,) As Integer

    'Wind speed bins
    Public wsbin_udhm(,,,,) As Single
    Public wsbin_udh(,,,) As Single
    Public wsbin_ud(,,) As Single
    Public wsbin_u(,) As Single
    Public wsbin_d(,) As Single
    ''' <summary>
    ''' Count arrays again drop one dimension compared with their value arrays, down to the
    ''' one-dimensional nwsbin_u and nwsbin_d.
    ''' </summary>
    Public nwsbin_udhm(,,,) As Integer
    Public nwsbin_udh(,,) As Integer
    Public nwsbin_ud(,) As Integer
    Public nwsbin_u() As Integer
    Public nwsbin_d() As Integer

    'Weibull parameters
    Public wbl(,,,) As Single
    ''' <summary>
    ''' wd and wdc are unsized, unlike wd64 and wdc64, which are fixed at 66 elements.
    ''' </summary>
    Public wd() As Single
    Public wdc() As Single

    Public Umean, turb10, MeanPower, TotalEnergy, Umean12 As Single
    Public Uhubmean, Uhubmean12, WTProduction, WBk, WBc As Single
    Public NP, NPcalms, NPmiss As Integer
    Public PercentMiss As Single
    Public Umax As Single
    Public UgustMax As Single
    Public IsWildcardPresent As Boolean
    Public MultipleFiles As Integer
    Public PathMultipleFiles As String
    Public Is_CtrlA_DIRsdv As Boolean
    Public Is_CtrlB_Umin As Boolean
    Public DLLversion As Single
    Public rot_minus, rot_plus As Single
    Public MeanAirDensity As Single
    Public SameNumUDIRHeights As Boolean
    Public Ok12mois As Boolean
    Public tempInt1, tempInt2, tempInt3, tempInt4 As Integer
    Public tempSng1, tempSng2, tempSng3, tempSng4 As Single
    ''' <summary>
    ''' Bound 65 gives 66 elements, one more than the 65 of the (64) sector arrays below.
    ''' </summary>
    Public wd64(65) As Single
    Public wdc64(65) As Single
    ''' <summary>
    ''' St64 and Se64 have 14 rows (0 to 13), while Umean64, Umax64 and Ugust64 have 13 (0 to 12).
    ''' Each has 65 columns.
    ''' </summary>
    Public St64(13, 64), Se64(13, 64), Umean64(12, 64), Umax64(12, 64), Ugust64(12, 64) As Single
    Public SectorName(64), Dirs(64), GRdirs(64) As String
    Public ALLdirs, ALLdirsGr, Rindex As String
    Public dir_names_as_letters As Boolean
    Public WTname As String
    ''' <summary>
    ''' Each array is 2001 × 13 = 26,013 Integers. Tcol and Dcol are indexed only by file.
    ''' </summary>
    Public Ucol(MaxFiles, MaxInstr), DIRcol(MaxFiles, MaxInstr), SDVcol(MaxFiles, MaxInstr), Tcol(MaxFiles), Dcol(MaxFiles) As Integer
    Public Thetacol(MaxFiles, MaxInstr), SRcol(MaxFiles, MaxInstr), Umaxcol(MaxFiles, MaxInstr), Sigcol(MaxFiles, MaxInstr) As Integer
    ''' <summary>
    ''' Entries come in pairs with the same shape (corUm with corUof, corDm with corDof, and so on).
    ''' corTm and corTof, like Tcol, are per file only.
    ''' </summary>
    Public corUm(MaxFiles, MaxInstr), corUof(MaxFiles, MaxInstr), corDm(MaxFiles, MaxInstr), corDof(MaxFiles, MaxInstr), corTm(MaxFiles), corTof(MaxFiles) As Single
    Public corThetam(MaxFiles, MaxInstr), corThetaof(MaxFiles, MaxInstr), corSRm(MaxFiles, MaxInstr), corSRof(MaxFiles, MaxInstr) As Single
    Public corUmaxm(MaxFiles, MaxInstr), corUmaxof(MaxFiles, MaxInstr), corSigm(MaxFiles, MaxInstr), corSigof(MaxFiles, MaxInstr) As Single
    Public ErrorOccured As Boolean
    Public PathOfData As String
    Public MinHoursOfData As Single
    Public MinNumOfData As Integer
    Public Hagl(MaxInstr), Hasl, HighestHeight, LowestHeight As Single
    ''' <summary>
    ''' PCp and PCu both have 101 slots (0 to 100), so they stay index-aligned. speedup is unsized
    ''' until a ReDim.
    ''' </summary>
    Public speedup(,,), Coeffa, HubHeight, PCp(100), PCu(100), PCpMax, Cap_Factor, TemperMean, GammaRate As Single
    Public NamesOfMonths(12) As String
    Public npc, Density_method, WBL_method As Integer
    Public ispeedup(,) As Integer
    Public jj As Integer
    ''' <summary>
    ''' Private in a Partial Module is visible to every part of WindRose but not outside it.
    ''' </summary>
    Private Property MsgRes As MsgBoxResult
    Public My_DevEnvDir, SiteName, CoordXY As String
    Public BinFname, ExportFname As String
    Public fromDate, toDate, DateOf1stData, DateOfLastData, UmaxDate, UgustMaxDate As DateTime
    Public u10, du10, Umult, Uoff, DIRmult, DIRoff, wblu1, wblu2 As Single
    Public uncertainty, uncertA, uncertB, AnemometerMax As Single
    Public Nbits As Integer
    Public Uerr_at_Umean As Single
    Public E1best, E2best, T1best, T2best As Single
    Public E1bestDir, E2bestDir, T1bestDir, T2bestDir As String
    Public E1bestDirNum, E2bestDirNum, T1bestDirNum, T2bestDirNum As Integer
    ''' <summary>
    ''' DefValues, UserValues, DescParameters and ParamID share the 0 to 66 range, so one index
    ''' addresses the same parameter in all four.
    ''' </summary>
    Public DefValues(nv - 1) As String
    Public UserValues(nv - 1) As String
    Public DescParameters(nv - 1) As String
    Public ParamID(nv - 1) As Integer
    Public fname(MaxFiles) As String
    Public nInstr(mQuant), RefInstr(mQuant) As Integer
    Public ReadInstr(mQuant) As Boolean
    ''' <summary>
    ''' Upper bounds are inclusive, so MaxFiles = 2000 gives indices 0 to 2000.
    ''' </summary>
    Public InstrStyle(mQuant, MaxInstr, MaxFiles), nColumns(mQuant, mWhat, MaxFiles), skiplines(MaxFiles) As Integer
    Public ColDesc(mQuant), ColUnits(mQuant), ColDeviceDesc(mQuant) As String
    ''' <summary>
    ''' 18 × 4 × 13 × 2001 = 1,872,936 Singles, about 7.5 MB, allocated with the module because the
    ''' bounds are fixed.
    ''' </summary>
    Public sCols(mQuant, mWhat, MaxInstr, MaxFiles) As Single
    Public PerCentPossibleData As Single
    Public StrArr1() As String
    Public PNGrow, PNGrow_Shear As Integer
    Public DevPath As String
End Module
