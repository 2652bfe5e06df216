' Runs one analysis pass inside a running Excel instance: TheMain reads its settings from column B
' of the Config sheet, loads a measurement file with one of two readers, and then calls a fixed
' chain of output routines. Settings, data arrays and bin tables are module-level fields visible
' to every routine of the partial module, and TheMain calls the reader and DefNumXXXBin ahead of
' the output routines. Numeric work goes to native routines in CoreCalc.dll through Declare
' statements. A missing data file, a malformed direction range, or a non-positive distance or
' height shows a message box and ends the run before any data is read.
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Math

Partial Module IEA_Module1
    Dim oXL As Excel.Application
    Dim rng As Excel.Range


    Dim nUbins As Integer = 46
    ''' <summary>
    ''' Each bin array is declared with the count as its upper bound, so it holds count+1 entries;
    ''' Ubins has 47 slots (0 to 46), and its step du is 0.5.
    ''' </summary>
    Dim Ubins(nUbins) As Single
    Dim du As Single = 0.5
    Dim nTIbins As Integer = 40
    Dim TIbins(nTIbins) As Single
    Dim dTI As Single = 0.01
    Dim nTempbins As Integer = 20
    Dim Tempbins(nTempbins) As Single
    Dim dTemp As Single = 2
    Dim nShExpbins As Integer = 40
    Dim ShExpbins(nShExpbins) As Single
    Dim dShExp As Single = 0.05

    Dim Tbl1Row As Integer
    Dim Tbl1Col As Integer

    Dim Tbl2Row As Integer
    Dim Tbl2Col As Integer

    Dim Tbl3Row As Integer
    Dim Tbl3Col As Integer

    Dim Tbl4Row As Integer
    Dim Tbl4Col As Integer

    Dim Tbl5Row As Integer
    Dim Tbl5Col As Integer

    Dim Tbl6Row As Integer
    Dim Tbl6Col As Integer

    Dim Tbl7Row As Integer
    Dim Tbl7Col As Integer

    Dim Tbl8Row As Integer
    Dim Tbl8Col As Integer

    Dim Tbl9Row As Integer
    Dim Tbl9Col As Integer

    Dim Tbl10Row As Integer
    Dim Tbl10Col As Integer

    Dim Tbl11Row As Integer
    Dim Tbl11Col As Integer

    Dim Tbl12Row As Integer
    Dim Tbl12Col As Integer


    ''' <summary>
    ''' Ten consecutive indices 0 to 9, one per statistic slot, so a result array indexed by them
    ''' needs an upper bound of at least 9.
    ''' </summary>
    Const qAve As Integer = 0
    Const qSDV As Integer = 1
    Const qMin As Integer = 2
    Const qMax As Integer = 3
    Const qSum As Integer = 4
    Const qMed As Integer = 5
    Const qP5 As Integer = 6
    Const qP25 As Integer = 7
    Const qP75 As Integer = 8
    Const qP95 As Integer = 9


    Dim np As Integer
    Dim wrk() As Single
    Dim wrk2() As Single

    Dim tmp1 As Single
    Dim tmp2 As Single
    Dim tmp3 As Single
    Dim tmp4 As Single
    Dim tmp5 As Single

    ''' <summary>
    ''' Up to four direction intervals parsed by TheMain. A negative start is shifted by 360, so an
    ''' interval can wrap through north with its start above its end, e.g. 330 to 30.
    ''' </summary>
    Dim ValidDIRfrom1 As Single
    Dim ValidDIRto1 As Single
    Dim ValidDIRfrom2 As Single
    Dim ValidDIRto2 As Single
    Dim ValidDIRfrom3 As Single
    Dim ValidDIRto3 As Single
    Dim ValidDIRfrom4 As Single
    Dim ValidDIRto4 As Single

    ''' <summary>
    ''' True for each of the four intervals above that holds a parsed range; blank optional ranges
    ''' leave theirs False.
    ''' </summary>
    Dim DirInclRange1 As Boolean
    Dim DirInclRange2 As Boolean
    Dim DirInclRange3 As Boolean
    Dim DirInclRange4 As Boolean

    Const FilterDirs As Boolean = False                ' some sites need directional filtering

    Dim DataFile As String
    ''' <summary>
    ''' Column indices into the data file, read by TheMain from Config cells B2 to B11.
    ''' </summary>
    Dim UrefColNumber As Integer
    Dim UrefLidarColNumber As Integer
    Dim DIRrefColNumber As Integer
    Dim UsdvRefCupColNumber As Integer
    Dim UsdvRefLidarColNumber As Integer
    Dim DateTime1ColNumber As Integer
    Dim DateTime2ColNumber As Integer
    Dim DateTime3ColNumber As Integer
    Dim TotalColumns As Integer
    Dim ShExpCupColNumber As Integer
    Dim ShExpLidarColNumber As Integer
    Dim FIref As Integer
    Dim FIlidar As Integer
    Dim TemperColNumber As Integer
    Dim nc As Integer
    Dim DistRsdMast As Single
    Dim MeasHeight As Single

    ''' <summary>
    ''' Fixed cap of 100000, kept as a compile-time constant.
    ''' </summary>
    Const NPmax As Integer = 100000
    Dim MyData(,) As Double
    Dim MyTitles() As String
    Dim DirOK() As Single
    Dim MyFormulas() As String

    ''' <summary>
    ''' Sector width in degrees, set to 5 by TheMain, which gives 360 / 5 = 72 sectors.
    ''' </summary>
    Dim DirWidth As Single
    Dim wd() As Single
    ''' <summary>
    ''' SByte holds only -128 to 127, so any bin number kept here must fit that range; the 72
    ''' direction sectors and 47 speed slots both do.
    ''' </summary>
    Dim numUbin() As SByte
    Dim numDIRbin() As SByte
    Dim numTIbin() As SByte
    Dim numHourbin() As SByte
    Dim condition1 As Boolean
    Dim condition2 As Boolean
    Dim condition3 As Boolean
    Dim condition4 As Boolean
    Dim IsValidDir() As Boolean

    ''' <summary>
    ''' Uncertainty settings and the mast flag, read from Config cells B18 to B23.
    ''' </summary>
    Dim ClassK As Single
    Dim WTunc As Single
    Dim cup_mnt_unc As Single
    Dim finial_unc As Single
    Dim daq_unc As Single
    Dim IsFloatMast As Boolean

    ''' <summary>
    ''' Every argument is ByRef, so the native routine receives addresses. Passing an array's first
    ''' element this way hands it a pointer into the contiguous array, and the point count must
    ''' travel alongside it.
    ''' </summary>
    Declare Sub basicstats Lib "CoreCalc.dll" (ByRef s1 As Single, ByRef np As Integer, ByRef s2 As Single, ByRef s3 As Single, ByRef s4 As Single, ByRef s5 As Single, ByRef s6 As Single)

    Declare Sub std_U_bin Lib "CoreCalc.dll" (ByRef s1 As Single, ByRef l1 As Integer, ByRef l2 As Integer, ByRef b1 As SByte, ByRef s2 As Single, ByRef l3 As Integer, ByRef l4 As Integer, ByRef s3 As Single)

    Declare Sub std_DIR_bin Lib "CoreCalc.dll" (ByRef s1 As Single, ByRef l1 As Integer, ByRef l2 As Integer, ByRef b1 As SByte, ByRef s2 As Single, ByRef l3 As Integer, ByRef l4 As Integer, ByRef s3 As Single, ByRef b2 As SByte)

    Declare Sub bin_u Lib "CoreCalc.dll" (ByRef x As Single, ByRef u As Single, ByRef np As Integer, ByRef iCase As Integer, ByRef bin As Single, ByRef nbin As Integer, ByRef xu As Single, ByRef lxu As Integer)

    Declare Sub bin_xy Lib "CoreCalc.dll" (ByRef x As Single, ByRef u As Single, ByRef np As Integer, ByRef iCase As Integer, ByRef bin As Single, ByRef nbin As Integer, ByRef xu As Single, ByRef lxu As Integer)

    Declare Sub HourBin Lib "CoreCalc.dll" (ByRef b1 As SByte, ByRef l1 As Integer, ByRef s1 As Single, ByRef s2 As Single, ByRef l2 As Integer, ByRef s3 As Single, ByRef s4 As Single, ByRef s5 As Single, ByRef l3 As Integer)

    ''' <summary>
    ''' The parameter oXL hides the module field of the same name inside this method, so every Excel
    ''' call here goes through the caller's instance.
    ''' </summary>
    Public Sub TheMain(ByVal oXL As Excel.Application)
        DirWidth = 5
        ' With DirWidth = 5, NT = 72, and ReDim wd(72) gives 73 entries (0 to 72).
        NT = CInt(360 / DirWidth)
        ReDim wd(NT)
        Dim a As Integer
        ' e is typed Object, so Cells and value are resolved late at run time; that is why the
        ' mixed-case e.cells calls below work.
        Dim e As Object = oXL.Worksheets("Config")
        DataFile = e.Cells(1, 2).value
        ' OrElse stops Dir from being called with an empty name. Dir returns "" when no normal
        ' file matches, so both cases end here with nothing read.
        If DataFile = "" OrElse Dir(DataFile, FileAttribute.Normal) = "" Then
            MsgBox(DataFile & " does NOT exists!", MsgBoxStyle.Critical)
        Else
            UrefColNumber = e.Cells(2, 2).value
            UrefLidarColNumber = e.Cells(3, 2).value
            DIRrefColNumber = e.Cells(4, 2).value
            UsdvRefCupColNumber = e.Cells(5, 2).value
            UsdvRefLidarColNumber = e.Cells(6, 2).value
            DateTime1ColNumber = e.Cells(7, 2).value
            DateTime2ColNumber = e.Cells(8, 2).value
            ShExpCupColNumber = e.Cells(9, 2).value
            ShExpLidarColNumber = e.Cells(10, 2).value
            TemperColNumber = e.Cells(11, 2).value
            ' Two Config layouts are accepted. A number in B12 means a single interval from B12 to
            ' B13. Text means up to four "from - to" intervals in B12 to B15, where B12 is
            ' mandatory and the others may be blank.
            If IsNumeric(e.Cells(12, 2).value) Then
                ValidDIRfrom1 = e.Cells(12, 2).value
                If ValidDIRfrom1 < 0.0 Then
                    ' The normalised start is written back, so the sheet shows, e.g., 330 instead
                    ' of -30 on the next run.
                    ValidDIRfrom1 = ValidDIRfrom1 + 360.0
                    e.cells(12, 2).value = ValidDIRfrom1
                End If
                ValidDIRto1 = e.Cells(13, 2).value
                DirInclRange1 = True
            Else
                tempChar = e.cells(12, 2).value
                ' The separator needs spaces around the dash, so a leading minus is not mistaken
                ' for it. For "-30 - 30", a = 4, Mid(…,1,3) = "-30" becomes 330, and Mid(…,7) =
                ' "30".
                a = InStr(tempChar, " - ", CompareMethod.Text)
                If a > 0 Then
                    ValidDIRfrom1 = CSng(Mid(tempChar, 1, a - 1))
                    ValidDIRto1 = CSng(Mid(tempChar, a + 3))
                    If ValidDIRfrom1 < 0.0 Then ValidDIRfrom1 = ValidDIRfrom1 + 360.0
                    ' Str puts a leading space before positive numbers (" 330 -  30"); CSng
                    ' accepts that when the cell is parsed again.
                    e.cells(12, 2).value = Str(ValidDIRfrom1) & " - " & Str(ValidDIRto1)
                    DirInclRange1 = True
                Else
                    DirInclRange1 = False
                    MsgBox("Problem with Valid DIR ranges", MsgBoxStyle.OkOnly)
                    ' Exit Sub ends the whole run, so no data is read and no output is produced.
                    Exit Sub
                End If
                tempChar = e.cells(13, 2).value
                a = InStr(tempChar, " - ", CompareMethod.Text)
                If a > 0 Then
                    ValidDIRfrom2 = CSng(Mid(tempChar, 1, a - 1))
                    ValidDIRto2 = CSng(Mid(tempChar, a + 3))
                    If ValidDIRfrom2 < 0.0 Then ValidDIRfrom2 = ValidDIRfrom2 + 360.0
                    e.cells(13, 2).value = Str(ValidDIRfrom2) & " - " & Str(ValidDIRto2)
                    DirInclRange2 = True
                ElseIf a = 0 And Trim(tempChar) = "" Then
                    DirInclRange2 = False
                Else
                    MsgBox("Problem with Valid DIR ranges", MsgBoxStyle.OkOnly)
                    Exit Sub
                End If
                tempChar = e.cells(14, 2).value
                a = InStr(tempChar, " - ", CompareMethod.Text)
                If a > 0 Then
                    ValidDIRfrom3 = CSng(Mid(tempChar, 1, a - 1))
                    ValidDIRto3 = CSng(Mid(tempChar, a + 3))
                    If ValidDIRfrom3 < 0.0 Then ValidDIRfrom3 = ValidDIRfrom3 + 360.0
                    e.cells(14, 2).value = Str(ValidDIRfrom3) & " - " & Str(ValidDIRto3)
                    DirInclRange3 = True
                ElseIf a = 0 And Trim(tempChar) = "" Then
                    DirInclRange3 = False
                Else
                    MsgBox("Problem with Valid DIR ranges", MsgBoxStyle.OkOnly)
                    Exit Sub
                End If
                tempChar = e.cells(15, 2).value
                a = InStr(tempChar, " - ", CompareMethod.Text)
                If a > 0 Then
                    ValidDIRfrom4 = CSng(Mid(tempChar, 1, a - 1))
                    ValidDIRto4 = CSng(Mid(tempChar, a + 3))
                    If ValidDIRfrom4 < 0.0 Then ValidDIRfrom4 = ValidDIRfrom4 + 360.0
                    e.cells(15, 2).value = Str(ValidDIRfrom4) & " - " & Str(ValidDIRto4)
                    DirInclRange4 = True
                ElseIf a = 0 And Trim(tempChar) = "" Then
                    DirInclRange4 = False
                Else
                    MsgBox("Problem with Valid DIR ranges", MsgBoxStyle.OkOnly)
                    Exit Sub
                End If
            End If
            DistRsdMast = e.Cells(16, 2).value
            ' A zero or negative distance skips everything below and writes a label into column A
            ' as a prompt; height is handled the same way.
            If DistRsdMast <= 0.0 Then
                MsgBox("DistRsdMast=0 !", MsgBoxStyle.Critical)
                e.Cells(16, 1).value = "Distance RSD-Mast"
            Else
                MeasHeight = e.Cells(17, 2).value
                If MeasHeight <= 0.0 Then
                    MsgBox("MeasHeight=0 !", MsgBoxStyle.Critical)
                    e.Cells(17, 1).value = "RSD Meas.Height"
                Else
                    WTunc = e.Cells(18, 2).value
                    ClassK = e.Cells(19, 2).value
                    cup_mnt_unc = e.Cells(20, 2).value
                    finial_unc = e.Cells(21, 2).value
                    daq_unc = e.Cells(22, 2).value
                    ' Int drops the fraction, so 1 and 1.7 both give True, while 0, 2 and a blank
                    ' cell give False.
                    IsFloatMast = IIf(Int(e.Cells(23, 2).value) = 1, True, False)
                    ' Drops the Config sheet reference before the long data load.
                    e = Nothing
                    ' Both LCase and CompareMethod.Text make the test case-insensitive, e.g.
                    ' "Site_EXPORT.csv" goes to ReadSyncData and any other name goes to
                    ' ReadRRData.
                    If InStr(LCase(DataFile), "sync", CompareMethod.Text) > 0 Or InStr(LCase(DataFile), "export", CompareMethod.Text) > 0 Then
                        ReadSyncData(oXL)
                    Else
                        ReadRRData(oXL)
                    End If
                    ' Runs after the reader and before every output routine below, which are
                    ' called strictly in this order.
                    DefNumXXXBin()
                    UdataDistr(oXL)
                    DiurnalCycle(oXL)
                    UerrorVsU(oXL)
                    URelerrorVsU(oXL)
                    UerrorVsDir(oXL)
                    URelerrorVsDir(oXL)
                    TIerrorVsTI(oXL)
                    TIRelerrorVsTI(oXL)
                    TIerrorVsU(oXL)
                    TIRelerrorVsU(oXL)
                    TIerrorVsDir(oXL)
                    TIRelerrorVsDir(oXL)
                    UncertaintyTable(oXL)
                    ShExperrorVsU(oXL)
                    RelShExperrorVsU(oXL)
                    RelShExperrorVsDir(oXL)
                    RelShExperrorVsShExp(oXL)
                    TIrelerrorVsShearExp(oXL)
                    UrelerrorVsTI(oXL)
                    UrelerrorVsShearExp(oXL)
                    UrelerrorVsTemp(oXL)
                    ' Releases the bin arrays once the last output routine has returned.
                    numUbin = Nothing
                    numDIRbin = Nothing
                    numHourbin = Nothing
                    RenameSheet(oXL, "Sheet3", "Graphs")
                    ' The lookup by name needs a sheet called Graphs to exist after the rename;
                    ' otherwise the Worksheets call fails at the end of the run.
                    oXL.Worksheets("Graphs").activate()
                    wd = Nothing
                End If
            End If
        End If
    End Sub

End Module
