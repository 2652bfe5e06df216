' Builds the AnnexK worksheet for the in-situ anemometer comparison. It removes any earlier AnnexK
' sheet, reads the fixed-width file AnnexK.txt (10-character fields plus date lines), and writes
' two tables for each instrument other than the reference one: a reference-period bin table with
' its regression line, and a control-period table with γ, σ and δ per bin. The sheet rows where
' each table lands are kept in per-instrument arrays, and the chart pass reads them back to bind
' each chart's series to those cells. One formatted chart is built first and copied for each
' further instrument. Instruments with fewer than three well-filled reference bins get a title
' saying the data is insufficient instead of series.
Option Strict Off
Option Explicit On
Imports AddinExpress.MSO
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports VB = Microsoft.VisualBasic

Partial Module WindRose

    ''' <summary>
    ''' Needs an open workbook in oxl that has a sheet named Shear, because the new sheet is moved
    ''' after it. Returns early, with no AnnexK sheet left, when ReadInstr(1) fails, when nInstr(1)
    ''' is 1 or when AnnexK.txt is absent.
    ''' </summary>
    Public Sub Prep_AnnexK()

        Dim x As Integer
        x = 0
        ' Any sheet named AnnexK is removed before the early exits below, so a run that stops
        ' early still leaves no table from an earlier run.
        Do While x < oxl.ActiveWorkbook.Worksheets.Count
            x = x + 1
            If oxl.ActiveWorkbook.Worksheets.Item(x).Name = "AnnexK" Then
                oxl.ActiveWorkbook.Worksheets.Item(x).Activate()
                ' DisplayAlerts is off only around Delete, so Excel does not ask for confirmation.
                oxl.DisplayAlerts = False
                oxl.ActiveWorkbook.Worksheets.Item(x).Delete()
                oxl.DisplayAlerts = True
            End If
        Loop

        ' The sheet is rebuilt only when ReadInstr(1) succeeds and nInstr(1) is not 1.
        If Not ReadInstr(1) Then Exit Sub
        If nInstr(1) = 1 Then Exit Sub

        '=============== Start In-Situ anemometer comparison ================================================================
        If Dir("AnnexK.txt") = "" Then Exit Sub

        Dim objSheet
        ' The new sheet must be named AnnexK, because the chart series below address their cells
        ' as AnnexK! ranges.
        objSheet = oxl.ActiveWorkbook.Worksheets.Add
        objSheet.Name = "AnnexK"
        ' Item("Shear") needs a sheet of that name, otherwise the call throws.
        objSheet.Move(after:=oxl.ActiveWorkbook.Worksheets.Item("Shear"))

        Dim i, j As Integer
        Dim DirFrom, DirTo, Ulow, Uhigh As Single
        ' ir and irCtrl hold each instrument's filtered-record counts for the two periods, indexed
        ' from 1; the reference instrument's slot stays 0.
        Dim oldir, RefInst, ir(nInstr(qU)), irCtrl(nInstr(qU)), nPwrCurv As Integer
        Dim RefDate(1), CtrlDate(1) As Date

        oxl.StatusBar = "In-situ anemometer comparison (Annex K)..."
        ' AnnexK.txt is read from the current directory on file number 1. The header line has
        ' seven 10-character fields: DirFrom, DirTo, Ulow, Uhigh, then three integers, the last
        ' being nPwrCurv, the number of bin lines per table. VB.Val reads a blank field as 0.
        FileOpen(1, "AnnexK.txt", OpenMode.Input)
        ligne = LineInput(1)
        DirFrom = VB.Val(Mid(ligne, 1, 10))
        DirTo = VB.Val(Mid(ligne, 11, 10))
        Ulow = VB.Val(Mid(ligne, 21, 10))
        Uhigh = VB.Val(Mid(ligne, 31, 10))
        oldir = VB.Val(Mid(ligne, 41, 10))
        RefInst = VB.Val(Mid(ligne, 51, 10))
        nPwrCurv = VB.Val(Mid(ligne, 61, 10))
        ligne = LineInput(1)
        ' The reference (regression) period is read by position. The start date has day at 2-3,
        ' month at 5-6, year at 8-11, hour at 13-14 and minute at 16-17. The end date uses the
        ' same layout starting at 21. Seconds are always 0, and a non-numeric field makes CInt
        ' throw.
        RefDate(0) = New Date(CInt(Mid(ligne, 8, 4)), CInt(Mid(ligne, 5, 2)), CInt(Mid(ligne, 2, 2)), CInt(Mid(ligne, 13, 2)), CInt(Mid(ligne, 16, 2)), 0) 'dd/mm/YYYY HH:MM:SS
        RefDate(1) = New Date(CInt(Mid(ligne, 27, 4)), CInt(Mid(ligne, 24, 2)), CInt(Mid(ligne, 21, 2)), CInt(Mid(ligne, 32, 2)), CInt(Mid(ligne, 35, 2)), 0) 'dd/mm/YYYY HH:MM:SS
        ' The line after the reference dates is skipped, the next holds the control (application)
        ' period in the same layout, and one more line is skipped before the instrument blocks.
        ligne = LineInput(1)
        ligne = LineInput(1)
        CtrlDate(0) = New Date(CInt(Mid(ligne, 8, 4)), CInt(Mid(ligne, 5, 2)), CInt(Mid(ligne, 2, 2)), CInt(Mid(ligne, 13, 2)), CInt(Mid(ligne, 16, 2)), 0) 'dd/mm/YYYY HH:MM:SS
        CtrlDate(1) = New Date(CInt(Mid(ligne, 27, 4)), CInt(Mid(ligne, 24, 2)), CInt(Mid(ligne, 21, 2)), CInt(Mid(ligne, 32, 2)), CInt(Mid(ligne, 35, 2)), 0) 'dd/mm/YYYY HH:MM:SS
        ligne = LineInput(1)

        Dim RefUfrom(nPwrCurv, nInstr(qU)), RefUto(nPwrCurv, nInstr(qU)) As Single
        Dim RefBinN(nPwrCurv, nInstr(qU)) As Integer
        ' RefUctrlAve is filled with j up to nPwrCurv, so its first bound nbin must be at
        ' least nPwrCurv. Index 0 of every array is unused.
        Dim RefUctrlAve(nbin, nInstr(qU)), RefUrefAve(nPwrCurv, nInstr(qU)), CtrlUctrlAve(nPwrCurv, nInstr(qU)) As Single
        Dim CtrlUfrom(nPwrCurv, nInstr(qU)), CtrlUto(nPwrCurv, nInstr(qU)) As Single
        Dim ControlBinN(nPwrCurv, nInstr(qU)) As Integer
        Dim RefUQCUcGamma(nPwrCurv, nInstr(qU)), RefUQCUcSigma(nPwrCurv, nInstr(qU)), RefUQCUcDelta(nPwrCurv, nInstr(qU)) As Single
        Dim SlopeAnnexKOverall(nInstr(qU)), OffsetAnnexKOverall(nInstr(qU)), R2AnnexKOverall(nInstr(qU)) As Single
        ' These are per-instrument results plus the sheet rows where each instrument's tables are
        ' written; the chart pass reads the row numbers back.
        Dim nRefRecords(nInstr(qU)), nControlRecords(nInstr(qU)), AnnexKRefStartRow(nInstr(qU)), AnnexKRefEndRow(nInstr(qU)), AnnexKCtrlStartRow(nInstr(qU)), AnnexKCtrlEndRow(nInstr(qU)), nLowBins(nInstr(qU)) As Integer

        ' Instrument blocks come in increasing instrument order, and the reference instrument has
        ' none. Each block starts with the reference-period record count. Bin lines follow only
        ' when that count exceeds 2, so an instrument with 2 or fewer records has just that one
        ' line and its tables stay empty.
        For i = 1 To nInstr(qU)
            If i <> RefInstr(qU) Then
                ligne = LineInput(1)
                ir(i) = VB.Val(Mid(ligne, 1, 10))
                If ir(i) > 2 Then
                    For j = 1 To nPwrCurv
                        ligne = LineInput(1)
                        If Trim(ligne) <> "" Then
                            RefUfrom(j, i) = VB.Val(Mid(ligne, 11, 10))
                            RefUto(j, i) = VB.Val(Mid(ligne, 21, 10))
                            RefBinN(j, i) = VB.Val(Mid(ligne, 31, 10))
                            RefUctrlAve(j, i) = VB.Val(Mid(ligne, 41, 10))
                            RefUrefAve(j, i) = VB.Val(Mid(ligne, 51, 10))
                            nRefRecords(i) = j
                        End If
                    Next
                    ' After the bins come the overall regression line, with slope, offset and R²
                    ' in fields 2 to 4, and then the control-period record count.
                    ligne = LineInput(1)
                    SlopeAnnexKOverall(i) = VB.Val(Mid(ligne, 11, 10))
                    OffsetAnnexKOverall(i) = VB.Val(Mid(ligne, 21, 10))
                    R2AnnexKOverall(i) = VB.Val(Mid(ligne, 31, 10))
                    ligne = LineInput(1)
                    irCtrl(i) = VB.Val(Mid(ligne, 1, 10))
                    ' The control bins follow the same blank-line rule, with γ, σ and δ in fields
                    ' 5 to 7.
                    For j = 1 To nPwrCurv
                        ligne = LineInput(1)
                        If Trim(ligne) <> "" Then
                            CtrlUfrom(j, i) = VB.Val(Mid(ligne, 11, 10))
                            CtrlUto(j, i) = VB.Val(Mid(ligne, 21, 10))
                            ControlBinN(j, i) = VB.Val(Mid(ligne, 31, 10))
                            CtrlUctrlAve(j, i) = VB.Val(Mid(ligne, 41, 10))
                            RefUQCUcGamma(j, i) = VB.Val(Mid(ligne, 51, 10))
                            RefUQCUcSigma(j, i) = VB.Val(Mid(ligne, 61, 10))
                            RefUQCUcDelta(j, i) = VB.Val(Mid(ligne, 71, 10))
                            nControlRecords(i) = j
                        End If
                    Next
                    ' This closing line of the instrument block is read and discarded.
                    ligne = LineInput(1)
                End If
            End If
        Next i

        ' The file is closed before it can be deleted. With EraseFiles set it is removed once
        ' parsed, so a later run exits early until a new file is written.
        FileClose(1)
        If EraseFiles Then Kill("AnnexK.txt")

        ' Tables start in column 9 at row 1. Instruments are written in decreasing order, the same
        ' order the chart loop uses, so the first chart matches the topmost table.
        arow = 1 'excel row
        acol = 9 'excel column
        For i = nInstr(qU) To 1 Step -1
            nLowBins(i) = 0
            ' nLowBins is reset before the skip, so the reference instrument's count stays 0.
            If i = RefInstr(qU) Then Continue For
            objSheet.Cells(arow, acol).Value = "Control anemometer at" & Str(Hagl(i)) & "m vs Primary (ref.) anemometer at" & Str(Hagl(RefInstr(qU))) & "m"
            objSheet.Cells(arow, acol).font.bold = True
            ' Str gives the count a leading space, and the period bounds use the General Date
            ' format.
            objSheet.Cells(arow + 1, acol).Value = Str(ir(i)) & " filtered data from: " & Format(RefDate(0), "General Date") & " to: " & Format(RefDate(1), "General Date")
            objSheet.Cells(arow + 2, acol).Value = "Ufrom[m/s]"
            objSheet.Cells(arow + 2, acol + 1).Value = "Uto[m/s]"
            objSheet.Cells(arow + 2, acol + 2).Value = "Num.data"
            objSheet.Cells(arow + 2, acol + 3).Value = "Uctrl_ave[m/s]"
            objSheet.Cells(arow + 2, acol + 4).Value = "Uref_ave[m/s]"

            For j = 1 To nRefRecords(i)
                objSheet.Cells(arow + 2 + j, acol).Value = RefUfrom(j, i)
                objSheet.Cells(arow + 2 + j, acol + 1).Value = RefUto(j, i)
                objSheet.Cells(arow + 2 + j, acol + 2).Value = RefBinN(j, i)
                ' A bin count is black only if it reaches 1800 / TimeStep. For example, with
                ' TimeStep = 600 the threshold is 3, so a bin with 2 records turns red and adds to
                ' nLowBins.
                If RefBinN(j, i) >= 1800 / TimeStep Then
                    objSheet.Cells(arow + 2 + j, acol + 2).Font.Color = ColorTranslator.ToOle(Color.Black)
                Else
                    objSheet.Cells(arow + 2 + j, acol + 2).Font.Color = ColorTranslator.ToOle(Color.Red)
                    nLowBins(i) += 1
                End If
                objSheet.Cells(arow + 2 + j, acol + 3).Value = RefUctrlAve(j, i)
                objSheet.Cells(arow + 2 + j, acol + 4).Value = RefUrefAve(j, i)
            Next
            ' Row bookkeeping for a block starting at arow = 1 with 10 bins: title on row 1,
            ' period on row 2, headers on row 3, data on rows 4 to 13 and the regression on row
            ' 14. The control block then starts at row 16, after a blank row 15.
            AnnexKRefStartRow(i) = arow + 3
            AnnexKRefEndRow(i) = AnnexKRefStartRow(i) + nRefRecords(i) - 1
            objSheet.range(NR(AnnexKRefStartRow(i), acol, AnnexKRefEndRow(i), acol + 4)).HorizontalAlignment = Excel.Constants.xlCenter
            ' Only the two average columns get two decimals; bin limits and counts keep their
            ' default format.
            objSheet.range(NR(AnnexKRefStartRow(i), acol + 3, AnnexKRefEndRow(i), acol + 4)).NumberFormat = "#0.00"
            ' The regression results go on the row right after the last bin.
            objSheet.Cells(arow + nRefRecords(i) + 3, acol).Value = "Slope:"
            objSheet.Cells(arow + nRefRecords(i) + 3, acol + 1).Value = SlopeAnnexKOverall(i)
            objSheet.Cells(arow + nRefRecords(i) + 3, acol + 2).Value = "Offset:"
            objSheet.Cells(arow + nRefRecords(i) + 3, acol + 3).Value = OffsetAnnexKOverall(i)
            objSheet.Cells(arow + nRefRecords(i) + 3, acol + 4).Value = "R2:"
            objSheet.Cells(arow + nRefRecords(i) + 3, acol + 5).Value = R2AnnexKOverall(i)
            arow = arow + nRefRecords(i) + 5

            objSheet.Cells(arow, acol).Value = "Application of the above to:"
            objSheet.Cells(arow + 1, acol).Value = Str(irCtrl(i)) & " filtered data from: " & Format(CtrlDate(0), "General Date") & " to: " & Format(CtrlDate(1), "General Date")
            objSheet.Cells(arow + 2, acol).Value = "Ufrom[m/s]"
            objSheet.Cells(arow + 2, acol + 1).Value = "Uto[m/s]"
            objSheet.Cells(arow + 2, acol + 2).Value = "Num.data"
            objSheet.Cells(arow + 2, acol + 3).Value = "Uctrl_ave[m/s]"
            objSheet.Cells(arow + 2, acol + 4).Value = "γ [m/s]"
            objSheet.Cells(arow + 2, acol + 5).Value = "σ [m/s]"
            objSheet.Cells(arow + 2, acol + 6).Value = "δ [m/s]"
            objSheet.Cells(arow + 2, acol + 7).Value = "Bin_label"

            ' Each row carries the control-period average and the γ, σ and δ of that bin.
            For j = 1 To nControlRecords(i)
                objSheet.Cells(arow + 2 + j, acol).Value = CtrlUfrom(j, i)
                objSheet.Cells(arow + 2 + j, acol + 1).Value = CtrlUto(j, i)
                objSheet.Cells(arow + 2 + j, acol + 2).Value = ControlBinN(j, i)
                If ControlBinN(j, i) >= 1800 / TimeStep Then
                    objSheet.Cells(arow + 2 + j, acol + 2).Font.Color = ColorTranslator.ToOle(Color.Black)
                Else
                    objSheet.Cells(arow + 2 + j, acol + 2).Font.Color = ColorTranslator.ToOle(Color.Red)
                End If
                objSheet.Cells(arow + 2 + j, acol + 3).Value = CtrlUctrlAve(j, i)
                objSheet.Cells(arow + 2 + j, acol + 4).Value = RefUQCUcGamma(j, i)
                objSheet.Cells(arow + 2 + j, acol + 5).Value = RefUQCUcSigma(j, i)
                objSheet.Cells(arow + 2 + j, acol + 6).Value = RefUQCUcDelta(j, i)
                ' Bin_label feeds the chart's category axis. Str gives text such as " 4.5", so a
                ' lower limit containing ".5" gets the numeric label Ufrom + 0.5 (4.5 becomes 5).
                ' Any other bin gets a text label such as '4-5, whose apostrophe keeps Excel from
                ' reading it as a date or number.
                If InStr(Str(CtrlUfrom(j, i)), ".5", CompareMethod.Text) Then
                    objSheet.Cells(arow + 2 + j, acol + 7).Value = CtrlUfrom(j, i) + 0.5
                Else
                    objSheet.Cells(arow + 2 + j, acol + 7).Value = "'" & LTrim(Str(CtrlUfrom(j, i))) & "-" & LTrim(Str(CtrlUto(j, i)))
                End If
                ' δ is black below 0.1 and red at 0.1 or above.
                If RefUQCUcDelta(j, i) < 0.1 Then
                    objSheet.Cells(arow + 2 + j, acol + 6).Font.Color = ColorTranslator.ToOle(Color.Black)
                Else
                    objSheet.Cells(arow + 2 + j, acol + 6).Font.Color = ColorTranslator.ToOle(Color.Red)
                End If
            Next
            ' This uses the same bookkeeping as the reference table. With arow = 16 and 10 bins,
            ' the data fills rows 19 to 28 and the next instrument starts at row 30.
            AnnexKCtrlStartRow(i) = arow + 3
            AnnexKCtrlEndRow(i) = AnnexKCtrlStartRow(i) + nControlRecords(i) - 1
            objSheet.range(NR(AnnexKCtrlStartRow(i), acol, AnnexKCtrlEndRow(i), acol + 7)).HorizontalAlignment = Excel.Constants.xlCenter
            objSheet.range(NR(AnnexKCtrlStartRow(i), acol + 3, AnnexKCtrlEndRow(i), acol + 3)).NumberFormat = "#0.00"
            objSheet.range(NR(AnnexKCtrlStartRow(i), acol + 4, AnnexKCtrlEndRow(i), acol + 5)).NumberFormat = "#0.0000"
            objSheet.range(NR(AnnexKCtrlStartRow(i), acol + 6, AnnexKCtrlEndRow(i), acol + 6)).NumberFormat = "#0.000"
            arow = arow + nControlRecords(i) + 4
        Next i
        ' arow now points two rows past the last control table, so the notes start there.
        objSheet.cells(arow, acol).value = "Notes:"
        objSheet.cells(arow, acol).font.bold = True
        objSheet.cells(arow + 1, acol).value = "γ = Systematic Deviation, σ = standard uncertainty, δ = √ Σ(γ²+σ²)"
        objSheet.cells(arow + 2, acol).value = "Regression performed on binned data."
        objSheet.cells(arow + 3, acol).value = "Ambiguities in Annex K of IEC 61400-12-1[ed2.0 2017] are solved following MEASNET Power Performance Proficiency Test (round 2, 2022)"

        'Charts================================================================================================================================================
        Dim shtChrt(nInstr(qU) - 1) As Object
        ' shtChrt has slots 0 to nInstr(qU) - 1. Slot 0 holds the template copy, and slots 1
        ' onward hold one chart per non-reference instrument. The first chart is styled in place
        ' and later serves as the first instrument's chart.
        shtChrt(1) = oxl.Sheets("AnnexK").ChartObjects.Add(0, 10, 380, 380)
        'Chart Selction
        shtChrt(1).Chart.SeriesCollection.NewSeries
        ' Two empty series are added: the first for δ per bin, the second for reference against
        ' control averages. Their ranges are set only for instruments with enough data.
        shtChrt(1).Chart.SeriesCollection.NewSeries
        ' Top is moved to 5 after creation, and every later chart is placed relative to the one
        ' above it.
        shtChrt(1).Top = 5

        With shtChrt(1).Chart
            'ChartArea Selection
            .ChartArea.Border.LineStyle = Excel.XlLineStyle.xlLineStyleNone
            .ChartArea.AutoScaleFont = False
            ' The plot area is sized from the chart area read here. It takes 90% of the width and
            ' 75% of the height and starts 20% down, leaving the top band for the title.
            Dim ChartHeight As Double = .ChartArea.Height
            Dim ChartWidth As Double = .ChartArea.Width
            'PlotArea Selection
            With .PlotArea
                .Interior.color = ColorTranslator.ToOle(Color.Gainsboro)
                .Width = 0.9 * ChartWidth
                .Height = 0.75 * ChartHeight
                .Top = 0.2 * ChartHeight
                .Left = 0.05 * ChartWidth
            End With

            'Chart Title Selection
            .HasTitle = True
            'Legend Selection
            .HasLegend = True
            With .Legend
                .Left = 220
                .Top = 220
                .Font.Size = 8
                .Interior.ColorIndex = 35
            End With
            ' Blank cells are not plotted, so empty cells in a bound range leave gaps rather than
            ' zeros.
            .DisplayBlanksAs = Excel.XlDisplayBlanksAs.xlNotPlotted
            With .ChartTitle.Font
                .Name = "Verdana"
                .Bold = True
                .Size = 8
            End With
            'Series Selection
            With .SeriesCollection(1)
                ' Series 1 is columns on the primary axes and series 2 is an XY scatter on the
                ' secondary axes, so they share one plot but keep separate scales.
                .AxisGroup = Excel.XlAxisGroup.xlPrimary
                .Name = "Squared Sum of Deviations"
                .ChartType = Excel.XlChartType.xlColumnClustered
                .Interior.ColorIndex = 31
                .Border.LineStyle = Excel.XlLineStyle.xlLineStyleNone
            End With
            With .SeriesCollection(2)
                .AxisGroup = Excel.XlAxisGroup.xlSecondary
                .Name = "Comparison of anemometers"
                .ChartType = Excel.XlChartType.xlXYScatter
                .MarkerBackgroundColorIndex = 2 'White
                .MarkerForegroundColorIndex = 41
                .MarkerStyle = Excel.XlMarkerStyle.xlMarkerStyleCircle
                .MarkerSize = 8
                With .Border
                    .ColorIndex = 41
                    .Weight = Excel.XlBorderWeight.xlThin
                    .LineStyle = Excel.XlLineStyle.xlLineStyleNone
                End With
                With .Trendlines
                    ' The linear trendline shows its equation and R²; its line and label font are
                    ' styled per chart once the series have data.
                    .Add(Type:=Excel.XlTrendlineType.xlLinear, DisplayEquation:=True, DisplayRSquared:=True)
                End With
            End With
            'Axes selection............................................
            With .Legend
                ' Once the trendline exists the legend has a third entry, and deleting it leaves
                ' only the two series.
                .LegendEntries(3).Delete()
            End With

            ' All four axes are switched on, so the column series and the scatter series each get
            ' their own category and value axis.
            .HasAxis(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary) = True
            .HasAxis(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlSecondary) = True
            .HasAxis(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary) = True
            .HasAxis(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlSecondary) = True
            .Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary).CategoryType = Excel.XlCategoryType.xlAutomaticScale
            .Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlSecondary).CategoryType = Excel.XlCategoryType.xlAutomaticScale

            With .Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary)
                .HasTitle = True
                ' Every bin gets a tick label and a tick mark.
                .TickLabelSpacing = 1
                .TickMarkSpacing = 1
                With .AxisTitle
                    .Caption = "Wind speed bin  [m/s]"
                    .VerticalAlignment = Excel.XlVAlign.xlVAlignBottom
                    With .Font : .Name = "Verdana" : .ColorIndex = 31
                        .Bold = False : .Size = 8
                    End With
                End With
                With .TickLabels : .NumberFormat = "0"
                    With .Font : .Name = "Verdana" : .ColorIndex = 31
                        .Bold = False : .Size = 6
                    End With
                End With
                .HasMajorGridlines = False : .HasMinorGridlines = False
            End With
            With .Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlSecondary)
                .HasTitle = True
                ' Both secondary axes use the same Ulow..Uhigh range, so the control and reference
                ' speeds are drawn on equal scales.
                .MinimumScale = Ulow
                .MaximumScale = Uhigh
                .MajorUnit = 1
                With .AxisTitle
                    ' Each chart with enough data overwrites this caption with the control
                    ' anemometer's height.
                    .Caption = "?"
                    .VerticalAlignment = Excel.XlVAlign.xlVAlignBottom
                    With .Font : .Name = "Verdana" : .Bold = False : .ColorIndex = 41
                        .Size = 8
                    End With
                End With
                With .TickLabels : .NumberFormat = "0"
                    With .Font : .Name = "Verdana" : .ColorIndex = 41
                        .Bold = False : .Size = 7
                    End With
                End With
            End With
            With .Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary)
                .HasTitle = True
                ' The primary value axis starts at 0; its maximum is handled per chart below.
                .CrossesAt = 0
                .MinimumScale = 0
                With .AxisTitle
                    .Caption = "Squared sum of deviations  [m/s]"
                    With .Font : .Name = "Verdana" : .ColorIndex = 31
                        .Bold = False : .Size = 8
                    End With
                End With
                With .TickLabels : .numberformat = "General"
                    With .Font : .Name = "Verdana" : .ColorIndex = 31
                        .Bold = False : .Size = 7
                    End With
                End With
                .HasMajorGridlines = True
                With .MajorGridlines.Border : .Color = ColorTranslator.ToOle(Color.White)
                    .LineStyle = Excel.XlLineStyle.xlContinuous
                End With
            End With
            With .Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlSecondary)
                .HasTitle = True
                .MinimumScale = Ulow
                .MaximumScale = Uhigh
                .MajorUnit = 1
                With .AxisTitle
                    ' The reference height is the same for every chart, so this caption is set
                    ' once on the template.
                    .Caption = "Anemometer at" & Str(Hagl(RefInstr(qU))) & "m  [m/s]"
                    With .Font : .Name = "Verdana" : .ColorIndex = 41
                        .Bold = False : .Size = 8
                    End With
                End With
                With .TickLabels : .NumberFormat = "0"
                    With .Font : .Name = "Verdana" : .ColorIndex = 41
                        .Bold = False : .Size = 7
                    End With
                End With
            End With
            'Charts Selection
            With .ChartGroups(1)
                ' Overlap and gap width affect only the column series.
                .Overlap = 100
                .GapWidth = 50
                .HasSeriesLines = False
            End With
        End With

        ' The duplicates are made from a copy of the template taken before any chart gets its
        ' ranges, so a chart without enough data keeps empty series. The copy goes at the end.
        shtChrt(0) = shtChrt(1).Duplicate
        ' j counts the charts handed out in the same decreasing order as the tables, so chart j
        ' matches the j-th table from the top. The first instrument uses shtChrt(1) as built. Each
        ' further one gets a copy of the template, placed 5 points below the chart above it at the
        ' same left edge.
        j = 0
        For ic As Integer = nInstr(qU) To 1 Step -1
            If ic = RefInstr(qU) Then Continue For
            j = j + 1
            If j >= 2 Then
                shtChrt(j) = shtChrt(0).Duplicate
                shtChrt(j).Top = shtChrt(j - 1).Top + shtChrt(j - 1).Height + 5
                shtChrt(j).left = shtChrt(j - 1).left
            End If
            ' A chart is filled only when at least three reference bins are not low. For example,
            ' 10 bins with 8 low leave 2, so the chart keeps empty series and only a title. An
            ' instrument with no bins also lands here.
            If nRefRecords(ic) - nLowBins(ic) < 3 Then
                If GR Then
                    ' The two branches differ only in the language of the text; both name the
                    ' control height first and the reference height second.
                    shtChrt(j).Chart.ChartTitle.text = "Αδύνατη η επιτόπια επαλήθευση της λειτουργίας των ανεμομέτρων στα" & Str(Hagl(ic)) & "μ και στα" & Str(Hagl(RefInstr(qU))) & "μ"
                Else
                    shtChrt(j).Chart.ChartTitle.text = "Not enough data for In-Situ comparison of anemometers at" & Str(Hagl(ic)) & "m and at" & Str(Hagl(RefInstr(qU))) & "m"
                End If
            Else
                With shtChrt(j).Chart
                    'Series Selection
                    With .SeriesCollection(1)
                        ' Series 1 plots δ (column acol + 6) against Bin_label (acol + 7), using
                        ' the control-table rows saved for this instrument.
                        .XValues = "AnnexK!" & NR(AnnexKCtrlStartRow(ic), acol + 7, AnnexKCtrlEndRow(ic), acol + 7)
                        .Values = "AnnexK!" & NR(AnnexKCtrlStartRow(ic), acol + 6, AnnexKCtrlEndRow(ic), acol + 6)
                    End With
                    With .SeriesCollection(2) 'Anemometers Deviation Comparison
                        ' Series 2 plots the reference average (acol + 4) against the control
                        ' average (acol + 3) of the reference table, so the trendline fits
                        ' reference speed on control speed.
                        .XValues = "AnnexK!" & NR(AnnexKRefStartRow(ic), acol + 3, AnnexKRefEndRow(ic), acol + 3)
                        .Values = "AnnexK!" & NR(AnnexKRefStartRow(ic), acol + 4, AnnexKRefEndRow(ic), acol + 4)
                        With .Trendlines(1)
                            With .Border
                                .ColorIndex = 41
                                .Weight = Excel.XlBorderWeight.xlThin
                                .LineStyle = Excel.XlLineStyle.xlContinuous
                            End With
                            .DataLabel.Font.ColorIndex = 41
                            .DataLabel.Font.Size = 7
                        End With
                    End With
                    'Axes selection............................................
                    .Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlSecondary).AxisTitle.Caption = "Anemometer at" & Str(Hagl(ic)) & "m  [m/s]"
                    ' Automatic scaling is switched on and then read back. If the maximum comes
                    ' out below 0.1 it is fixed at 0.1, so the axis always reaches the value at
                    ' which δ turns red.
                    .Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary).MaximumScaleIsAuto = True
                    If .Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary).MaximumScale < 0.1 Then .Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary).MaximumScale = 0.1
                    With .ChartTitle
                        If GR Then
                            ' The title has five lines: the two heights, the direction sector from
                            ' DirFrom to DirTo, an empty line, the regression period and the
                            ' application period, with dates in short format.
                            tempChar = " Επιτόπια επαλήθευση της λειτουργίας των ανεμομέτρων στα" & Str(Hagl(ic)) & "μ και στα" & Str(Hagl(RefInstr(qU))) & "μ" & Chr(10) & "( διευθύνσεις ανέμου: " & Str(DirFrom) & "deg - " & Str(DirTo) & "deg )" & Chr(10) & Chr(10) & "Περίοδος υπολογισμού της γραμμικής συσχέτισης: " & Format(RefDate(0), "Short Date") & " έως: " & Format(RefDate(1), "Short Date") & Chr(10) & "Περίοδος εφαρμογής αυτής: " & Format(CtrlDate(0), "Short Date") & " έως: " & Format(CtrlDate(1), "Short Date")
                            .Text = tempChar
                            ' From the first word on, the title is set to size 7.
                            tempVar = InStr(1, tempChar, "Επιτόπια", vbTextCompare)
                            ' Characters from the first word to the end become bold, then
                            ' everything from the first "(" on is made non-bold again, so only the
                            ' first line stays bold. The leading space keeps its default format.
                            With .Characters(tempVar).Font : .Bold = True : .Size = 7 : End With
                            tempVar = InStr(1, tempChar, "(", vbTextCompare)
                            .Characters(tempVar).Font.Bold = False
                        Else
                            tempChar = " In-Situ comparison of anemometers at" & Str(Hagl(ic)) & "m and at" & Str(Hagl(RefInstr(qU))) & "m" & Chr(10) & "( wind directions: " & Str(DirFrom) & "deg - " & Str(DirTo) & "deg )" & Chr(10) & Chr(10) & "Evaluation period (regression) from: " & Format(RefDate(0), "Short Date") & " to: " & Format(RefDate(1), "Short Date") & Chr(10) & "Application period (deviation results) from: " & Format(CtrlDate(0), "Short Date") & " to: " & Format(CtrlDate(1), "Short Date")
                            .Text = tempChar
                            ' This is the same formatting as the other branch: a bold first line,
                            ' with size 7 from the first word on.
                            tempVar = InStr(1, tempChar, "In-Situ", vbTextCompare)
                            With .Characters(tempVar).Font : .Bold = True : .Size = 7 : End With
                            tempVar = InStr(1, tempChar, "(", vbTextCompare)
                            .Characters(tempVar).Font.Bold = False
                        End If
                    End With
                End With
            End If
        Next ic
        ' The template copy is deleted once every chart exists, and Erase then drops the chart
        ' references.
        shtChrt(0).Delete()
        Erase shtChrt

        ' The local arrays are released before returning.
        RefUfrom = Nothing : RefUto = Nothing : RefBinN = Nothing : RefUctrlAve = Nothing
        CtrlUctrlAve = Nothing : RefUrefAve = Nothing : CtrlUfrom = Nothing : CtrlUto = Nothing : ControlBinN = Nothing
        RefUQCUcGamma = Nothing : RefUQCUcSigma = Nothing : RefUQCUcDelta = Nothing
        SlopeAnnexKOverall = Nothing : OffsetAnnexKOverall = Nothing : R2AnnexKOverall = Nothing
        nRefRecords = Nothing : nControlRecords = Nothing : AnnexKRefStartRow = Nothing : AnnexKRefEndRow = Nothing : AnnexKCtrlStartRow = Nothing : AnnexKCtrlEndRow = Nothing : nLowBins = Nothing
        ' Cell A1 is selected so the sheet is left at its top-left corner, and the sheet reference
        ' is then dropped.
        objSheet.Cells(1, 1).Activate()
        objSheet = Nothing

    End Sub

End Module
