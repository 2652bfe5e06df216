Partial Module WindRose

    ''' <summary>
    ''' Runs the wind data analysis on the active workbook (the ribbon's main button): licence,
    ''' working folder, the Input tables and options, the engine, then the result sheets.
    ''' </summary>
    Public Sub Start(ByVal oxl As Excel.Application)
        Dim Abort, FromWindCorr, NeedToExit As Boolean
        WindRose.oxl = oxl

        ' Working folder: the engine's files are read and written there by bare name.
        SetWorkingFolder(oxl)
        ' Licence: demo until ProgramCode accepts the stored code. A demo run analyses one month.
        CheckLicence()
        If demo Then MsgBox("DEMO version limited to analysis of 1 month data", MsgBoxStyle.Exclamation, "WindRose")
        MaxSheetRows = oxl.Worksheets("Input").Rows.Count
        MaxSheetCols = oxl.Worksheets("Input").Columns.Count
        EraseFiles = Not IsInIDE()

        FixDropDownButtonsNames()
        PowerCurveCopy()
        CreateStringWithDefaultControlParameters()
        ReadStringWithUserControlParameters(Abort, FromWindCorr)
        If Abort Then Exit Sub
        ' The options of this run are kept in TempData BO:BP, where the next run looks for them.
        oxl.Worksheets("TempData").Range("BO1:BP68").Value = oxl.Worksheets("Input").Range("BB1:BC68").Value
        ConnectStringWithInputValues()
        Is_CtrlA_DIRsdv = (zz(323) = 1) : Is_CtrlB_Umin = (zz(324) = 1) : RemSeasBias = (zz(46) = 1)
        MinHoursOfData = zz(60)
        ReadInputTables()
        ReadTableWithPeriodsToExclude(NeedToExit)
        If NeedToExit Then Exit Sub

        oxl.StatusBar = "Analysing the data files..."
        ierr = WindRoseEngine()
        If ierr <> 0 Then
            erreur(ierr)
            oxl.StatusBar = False
            Exit Sub
        End If
        ReDimStatistics()
        DLLread()

        Zcolumn()
        ReDim wd(NT + 1), wdc(NT + 1)
        WindDirSectorNames(NT, wd, wdc, Dirs, GRdirs, False)
        Prep_WindRose_Sheet()
        Prep_Tables()
        Prep_BarCharts()
        Prep_12pie()
        Prep_WeibullTable()
        FixNTissues()
        Prep_Diurnal()
        Prep_DailyHistory()
        Prep_MonthlyHistoryPerYear()
        Prep_PerYearValues()
        ' Each of these first deletes the sheet of an earlier run, then checks its own data.
        If ReadInstr(mU) Then Prep_Shear()
        Prep_AnnexK()
        Prep_TI()
        Prep_FlIncl()
        WriteViewerFiles()
        If Load_TimeSeries_Viewer Then Dim f As New UserForm2 : f.Show() : f.TimeSeriesViewer()
        Prep_TScheck()
        If ReadInstr(mU) Then
            Prep_ALL_Umean_per_hour()
            Prep_XhourG(qU, mU, "UhourG", 30, "TimeCharts")
            Prep_UhourT()
        End If
        If ReadInstr(mU) And ReadInstr(mDir) Then
            Prep_ALL_DIRmean_per_hour()
            Prep_DIRhourG()
            Prep_DIRhourT()
        End If
        If ReadInstr(mU) Then
            Prep_WTprodT()
            Prep_WTprodG()
        End If
        Prep_TempT()
        If ReadInstr(mTemp) Then
            Prep_ALL_Xmean_per_hour(qTemp, mTemp, 69)
            Prep_XhourG(qTemp, mTemp, "TemphourG", 69, "TempT")
        End If
        Prep_SRadT()
        If ReadInstr(mSR) Then
            Prep_SRadG()
            Prep_ALL_Xmean_per_hour(qSR, mSR, 71)
            Prep_XhourG(qSR, mSR, "SRadhourG", 71, "SRadT")
        End If
        If ReadInstr(mIncl) Then
            Prep_ALL_Xmean_per_hour(qIncl, mIncl, 73)
            Prep_XhourG(qIncl, mIncl, "InclhourG", 73, "DIRhourT")
        End If
        oxl.StatusBar = False
    End Sub

    ''' <summary>
    ''' The licence check as CheckRegistration makes it: demo until ProgramCode accepts the code
    ''' stored in the registry. It runs in the working folder, which it leaves current.
    ''' </summary>
    Sub CheckLicence()
        demo = True : demo_corr = True : buyer = "" : IsCodeWanted = False
        kleidi = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WindRose", "Code", "")
        If kleidi <> "" Then
            Try
                ProgramCode()
            Catch ex As Exception
                buyer = ""
            End Try
        End If
        kleidi = ""
        PathChangeToWrkDir()
    End Sub

    ''' <summary>
    ''' Makes %TEMP%\WindRose (created if missing) the working folder WrkDir, and takes Excel's
    ''' decimal and thousands separators, which Value and WrongDecSep read.
    ''' </summary>
    Sub SetWorkingFolder(ByVal oxl As Excel.Application)
        If Dir(Environ("TEMP") & "\WindRose", vbHidden Or vbDirectory) = "" Then MkDir(Environ("TEMP") & "\WindRose")
        WrkDir = Environ("TEMP") & "\WindRose\"
        PathChangeToWrkDir()
        DecSeparator = oxl.International(Excel.XlApplicationInternational.xlDecimalSeparator)
        ThSeparator = oxl.International(Excel.XlApplicationInternational.xlThousandsSeparator)
        BadDecSeparator = If(DecSeparator = ",", ".", ",")
        BadThSeparator = If(ThSeparator = ",", ".", ",")
    End Sub

    ''' <summary>
    ''' Reads Input's Table 1 (one row per data file: the file, the file column of each quantity,
    ''' time, date, header lines to skip), Table 2 (site, period, time step, calm, sectors,
    ''' heights, speed bins, shear coefficient) and Table 3 (multiplier and offset of each
    ''' quantity per file). Several instruments of a quantity are listed in one cell as "3;5", the
    ''' first being the reference; their heights go the same way in U14. One Table 3 value serves
    ''' every instrument of the quantity; blank means 1 and 0.
    ''' </summary>
    Sub ReadInputTables()
        Dim ws As Object = oxl.Worksheets("Input"), m, i As Integer, L(), Lm(), Lo() As Double
        ' Table 3 MULT column per quantity; Usdv and Gust are speeds of the anemometers.
        Dim T3col() As Integer = {0, 23, 25, 23, 27, 29, 23, 31, 33, 35, 37, 39, 41, 43, 45}
        Array.Clear(nInstr, 0, nInstr.Length)
        numfiles = 0
        Do While Trim(CStr(ws.Cells(numfiles + 3, 1).Value)) <> ""
            numfiles += 1
            fname(numfiles) = Trim(CStr(ws.Cells(numfiles + 2, 1).Value))
            For m = 1 To mDate
                L = ListValues(ws.Cells(numfiles + 2, m + 1).Value)
                For i = 1 To MaxInstr
                    sCols(m, mCol, i, numfiles) = If(i <= L.Length, L(i - 1), 0)
                Next
                If m > mCtrlC Then Continue For
                nInstr(m) = Math.Max(nInstr(m), L.Length)
                Lm = ListValues(ws.Cells(numfiles + 2, T3col(m)).Value)
                Lo = ListValues(ws.Cells(numfiles + 2, T3col(m) + 1).Value)
                For i = 1 To MaxInstr
                    sCols(m, mMult, i, numfiles) = If(Lm.Length = 0, 1, Lm(Math.Min(i, Lm.Length) - 1))
                    sCols(m, mOff, i, numfiles) = If(Lo.Length = 0 Or m = mUsdv, 0, Lo(Math.Min(i, Lo.Length) - 1))
                Next
            Next
            skiplines(numfiles) = Val(CStr(ws.Cells(numfiles + 2, mSkip + 1).Value))
        Loop
        For m = 1 To mCtrlC
            ReadInstr(m) = nInstr(m) > 0
            RefInstr(m) = Math.Min(1, nInstr(m))
            ColDesc(m) = CStr(ws.Cells(2, m + 1).Value)
        Next
        SameNumUDIRHeights = (nInstr(mU) = nInstr(mDir))

        SiteName = CStr(ws.Cells(3, 21).Value)
        CoordXY = CStr(ws.Cells(4, 21).Value)
        fromDate = CellDate(ws.Cells(6, 21).Value, Date.MinValue)
        toDate = CellDate(ws.Cells(7, 21).Value, Date.MaxValue)
        TimeStep = CInt(CellNum(ws.Cells(9, 21).Value) * 60)
        Ucalm = CellNum(ws.Cells(10, 21).Value)
        NT = CInt(CellNum(ws.Cells(11, 21).Value))
        L = ListValues(ws.Cells(14, 21).Value)
        For i = 1 To MaxInstr
            Hagl(i) = If(L.Length = 0, 0, L(Math.Min(i, L.Length) - 1))
        Next
        ' Bins of the given width from 0 up to the given speed; the last one is open above.
        dubin = CellNum(ws.Cells(19, 21).Value)
        nbin = CInt(CellNum(ws.Cells(18, 21).Value) / dubin)
        ReDim Ubin(nbin + 1)
        For i = 1 To nbin + 1
            Ubin(i) = (i - 1) * dubin
        Next
        Coeffa = CellNum(ws.Cells(22, 21).Value)
        ' "Wind speed range: low" and "high": the speed range of the shear-vs-direction chart.
        zz(377) = CellNum(ws.Cells(25, 21).Value) : zz(378) = CellNum(ws.Cells(26, 21).Value)
    End Sub

    Private Function CellNum(ByVal v As Object) As Double
        If v Is Nothing Then Return 0
        Return Correlate.Value(v)
    End Function

    Private Function CellDate(ByVal v As Object, ByVal Dflt As Date) As Date
        If TypeOf v Is Date Then Return v
        If TypeOf v Is Double Then Return Date.FromOADate(v)
        If IsDate(v) Then Return CDate(v)
        Return Dflt
    End Function

    ''' <summary>
    ''' The numbers of a cell that lists one per instrument, separated by ";" or spaces.
    ''' </summary>
    Private Function ListValues(ByVal v As Object) As Double()
        If v Is Nothing Then Return New Double() {}
        Dim parts() As String = Split(Replace(CStr(v), " ", ";"), ";")
        Dim vals(UBound(parts)) As Double, n As Integer = 0
        For i As Integer = 0 To UBound(parts)
            If Trim(parts(i)) <> "" Then vals(n) = Correlate.Value(CObj(Trim(parts(i)))) : n += 1
        Next
        ReDim Preserve vals(n - 1)
        Return vals
    End Function

    ''' <summary>
    ''' Weibull sheet: one row per direction sector under the headers of row 19 (the rows
    ''' FixNTissues formats) with the shares of time and energy, the mean and max speed and the
    ''' Weibull k and C of the reference anemometer; TempData X:Y holds the sectors and their C
    ''' for the sheet's Chart 3. Run after Prep_BarCharts, whose shares it copies.
    ''' </summary>
    Sub Prep_WeibullTable()
        Dim ws As Object = oxl.Worksheets("Weibull"), td As Object = oxl.Worksheets("TempData")
        Dim n(NT) As Integer, su(NT), mx(NT) As Double, s, r As Integer, u, d As Single
        oxl.StatusBar = "Preparing the Weibull sheet..."
        For r = 1 To RecN
            u = RecVal(mU, RefInstr(mU), r) : d = RecVal(mDir, RefInstr(mDir), r)
            If Single.IsNaN(u) Or Single.IsNaN(d) Then Continue For
            s = SectorOf(d, NT)
            n(s) += 1 : su(s) += u : mx(s) = Math.Max(mx(s), u)
        Next
        ws.Cells(18, 1).Value = IIf(GR, "Κατανομή Weibull ανά διεύθυνση (ύψος" & Str(Hagl(RefInstr(mU))) & "μ)", "Weibull distribution per direction sector (" & Str(Hagl(RefInstr(mU))) & "m height)")
        ws.Range("A19:G19").Value = IIf(GR, New Object() {"Διεύθυνση", "% χρόνου", "% ενέργειας", "Μέση ταχύτητα [m/s]", "Μέγιστη ταχύτητα [m/s]", "Weibull k", "Weibull C [m/s]"},
                                    New Object() {"Direction", "% time", "% energy", "Mean U [m/s]", "Max U [m/s]", "Weibull k", "Weibull C [m/s]"})
        td.Cells(1, 24).Value = ws.Cells(19, 1).Value
        td.Cells(1, 25).Value = ws.Cells(19, 7).Value
        For s = 1 To NT
            ws.Cells(19 + s, 1).Value = Trim(IIf(GR, GRdirs(s), Dirs(s)))
            ws.Cells(19 + s, 2).Value = td.Cells(s + 1, 17).Value
            ws.Cells(19 + s, 3).Value = td.Cells(s + 1, 18).Value
            ws.Cells(19 + s, 4).Value = IIf(n(s) > 0, su(s) / Math.Max(1, n(s)), "")
            ws.Cells(19 + s, 5).Value = IIf(n(s) > 0, mx(s), "")
            ws.Cells(19 + s, 6).Value = wbl(s, 0, RefInstr(mU), 1)
            ws.Cells(19 + s, 7).Value = wbl(s, 0, RefInstr(mU), 2)
            td.Cells(s + 1, 24).Value = ws.Cells(19 + s, 1).Value
            td.Cells(s + 1, 25).Value = wbl(s, 0, RefInstr(mU), 2)
        Next
        ws.Range(NR(20, 2, 19 + NT, 3)).NumberFormat = "0.0%"
        ws.Range(NR(20, 4, 19 + NT, 7)).NumberFormat = "0.00"
    End Sub

    ''' <summary>
    ''' Embeds the picture file on sheet SheetName with its top-left corner at the Target cell,
    ''' at its natural size. The callers delete the file afterwards, so it is not linked; a
    ''' missing file is skipped.
    ''' </summary>
    Public Sub InsertPictureInRange(ByVal SheetName As String, ByVal PictureFile As String, ByVal Target As Excel.Range, ByVal LinkToFile As Boolean)
        If Dir(PictureFile) = "" Then Exit Sub
        ' Width and height -1 keep the picture's own size.
        oxl.ActiveWorkbook.Worksheets(SheetName).Shapes.AddPicture(IO.Path.GetFullPath(PictureFile), LinkToFile, True, Target.Left, Target.Top, -1, -1)
    End Sub
End Module
