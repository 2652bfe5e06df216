' Fills per-year wind statistics on the TempData sheet, points chart series and the Weibull table
' at the current count NT, and sets up the Input sheet's drop-downs. Prep_PerYearValues writes
' headers in Greek or English, depending on GR, and then one row per calendar year in columns 62
' to 66, taking values from qy and nqy. FixNTissues gives every chart range NT rows, so the ranges
' match TempData only once that many rows are filled. FixDropDownButtonsNames renames each
' drop-down under its first name and falls back to the new name when the first one is not found.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.Drawing.Color


Partial Module WindRose

    Public Sub Prep_PerYearValues()
        oxl.StatusBar = "Preparing Mean Wind Speed & SDV per year *each* year..."
        curSheet = oxl.Worksheets("Tempdata")
        If GR Then
            curSheet.Cells(1, 62).Value = "Ημερομηνία"
            curSheet.Cells(1, 63).Value = "Μέση τιμή έτους"
            curSheet.Cells(1, 64).Value = "Πληρότητα %"
            ' The step is shown in minutes: a TimeStep of 600 formats as "10".
            curSheet.Cells(1, 65).Value = "Μέγιστη ταχύτητα " & Format(TimeStep / 60, "#") & "λεπτου μήνα"
            curSheet.Cells(1, 66).Value = "Μέγιστη Ριπή έτους"
        Else
            curSheet.Cells(1, 62).Value = "Date"
            curSheet.Cells(1, 63).Value = "Yearly Mean"
            curSheet.Cells(1, 64).Value = "% full"
            curSheet.Cells(1, 65).Value = "Max " & Format(TimeStep / 60, "#") & "min value"
            curSheet.Cells(1, 66).Value = "Max Gust of year"
        End If
        ' Instr#1 = Wind Speed
        Dim ir As Integer = 1
        ' There is one row per calendar year, first to last data year inclusive, starting at row 2
        ' below the header; qy and nqy get the year as the offset i - ifd1.
        For i As Integer = Year(DateOf1stData) To Year(DateOfLastData)
            ir += 1
            curSheet.Cells(ir, 62).Value = DateSerial(i, 1, 1)
            curSheet.Cells(ir, 63).Value = qy(qU, RefInstr(1), 1, i - ifd1)
            tempVar1 = DateSerial(i, 1, 1)
            tempVar2 = DateAdd("yyyy", 1, tempVar1)
            ' This is the number of records the year could hold: 365 days is 31,536,000 seconds,
            ' which gives 52,560 records for a TimeStep of 600, and a leap year gives 52,704.
            tempVar = (tempVar2.tooadate - tempVar1.ToOADate) * 24 * 3600 / TimeStep
            ' Completeness is stored as a fraction, not a percentage: 26,280 records out of 52,560
            ' gives 0.5.
            PerCentPossibleData = nqy(qU, RefInstr(1), i - ifd1) / tempVar
            curSheet.Cells(ir, 64).Value = PerCentPossibleData
            curSheet.Cells(ir, 65).Value = qy(qU, RefInstr(1), 4, i - ifd1)
            ' The gust column is written only when instrument 6 was read; otherwise column 66
            ' keeps its earlier contents.
            If ReadInstr(6) = True Then curSheet.Cells(ir, 66).Value = qy(qUgust, RefInstr(6), 4, i - ifd1)
        Next
        curSheet = Nothing
    End Sub

    Public Sub FixNTissues()
        Dim Data_Sheet = oxl.ActiveWorkbook.Worksheets("TempData")
        Dim BCS = oxl.Worksheets("BarCharts")
        ' NR gets rows 2 to NT + 1, so each series has NT points. Chart 1 plots column 16 against
        ' 18, and Chart 3 plots column 16 against 17.
        BCS.ChartObjects("Chart 1").Chart.SeriesCollection(1).XValues = "TempData!" & NR(2, 16, NT + 1, 16)
        BCS.ChartObjects("Chart 1").Chart.SeriesCollection(1).Values = "TempData!" & NR(2, 18, NT + 1, 18)
        BCS.ChartObjects("Chart 3").Chart.SeriesCollection(1).XValues = "TempData!" & NR(2, 16, NT + 1, 16)
        BCS.ChartObjects("Chart 3").Chart.SeriesCollection(1).Values = "TempData!" & NR(2, 17, NT + 1, 17)
        BCS = Nothing
        Dim NewSheetDistr = oxl.Worksheets("Weibull")
        NewSheetDistr.ChartObjects("Chart 3").Chart.SeriesCollection(1).XValues = "TempData!" & NR(2, 24, NT + 1, 24)
        NewSheetDistr.ChartObjects("Chart 3").Chart.SeriesCollection(1).Values = "TempData!" & NR(2, 25, NT + 1, 25)
        ' The formats of row 20 are copied onto rows 21 to 19 + NT, so every table row looks like
        ' the first.
        NewSheetDistr.range("A20:G20").copy()
        NewSheetDistr.Range(NR(21, 1, 19 + NT, 7)).PasteSpecial(Excel.XlPasteType.xlPasteFormats)
        ' Old borders are cleared through row 83 before the medium frame is drawn, so a frame left
        ' from a larger NT does not remain. With NT = 16, the frame spans rows 19 to 35.
        NewSheetDistr.Range(NR(19, 1, 83, 7)).Borders.LineStyle = Excel.XlLineStyle.xlLineStyleNone
        NewSheetDistr.Range(NR(19, 1, 19 + NT, 7)).BorderAround(ColorIndex:=Excel.XlColorIndex.xlColorIndexAutomatic, Weight:=Excel.XlBorderWeight.xlMedium)
        ' NT = 12 clears rows 32 to 84 below the table.
        NewSheetDistr.Range(NR(20 + NT, 1, 84, 7)) = ""
        NewSheetDistr.activate
        NewSheetDistr.Range("A18").Select
        NewSheetDistr = Nothing
        Dim ResultsSheet = oxl.Worksheets("Results")
        ' The Results chart starts one row lower, at rows 3 to NT + 2; its four series share
        ' column 40 as X and take Y from columns 41 to 44.
        ResultsSheet.ChartObjects("Chart 4").Chart.SeriesCollection(1).XValues = "TempData!" & NR(3, 40, NT + 2, 40)
        ResultsSheet.ChartObjects("Chart 4").Chart.SeriesCollection(1).Values = "TempData!" & NR(3, 41, NT + 2, 41)
        ResultsSheet.ChartObjects("Chart 4").Chart.SeriesCollection(2).XValues = "TempData!" & NR(3, 40, NT + 2, 40)
        ResultsSheet.ChartObjects("Chart 4").Chart.SeriesCollection(2).Values = "TempData!" & NR(3, 42, NT + 2, 42)
        ResultsSheet.ChartObjects("Chart 4").Chart.SeriesCollection(3).XValues = "TempData!" & NR(3, 40, NT + 2, 40)
        ResultsSheet.ChartObjects("Chart 4").Chart.SeriesCollection(3).Values = "TempData!" & NR(3, 43, NT + 2, 43)
        ResultsSheet.ChartObjects("Chart 4").Chart.SeriesCollection(4).XValues = "TempData!" & NR(3, 40, NT + 2, 40)
        ResultsSheet.ChartObjects("Chart 4").Chart.SeriesCollection(4).Values = "TempData!" & NR(3, 44, NT + 2, 44)
        ResultsSheet = Nothing
        Data_Sheet = Nothing
    End Sub

    Public Sub FixDropDownButtonsNames()
        ' If "Drop Down 3" no longer exists, the error jumps to L0, which sets the same properties
        ' on "SelectPC".
        On Error GoTo L0
        With oxl.Worksheets("Input").DropDowns("Drop Down 3")
            ' The list range is built from positions 21 and 151, and the linked cell from position
            ' 20, all in the InputHiddenCol column.
            .ListFillRange = Correlate.IndexToString(21, InputHiddenCol) & ":" & Correlate.IndexToString(151, InputHiddenCol)
            .LinkedCell = Correlate.IndexToString(20, InputHiddenCol)
            .OnAction = "ThisWorkBook.PowerCurveCopy"
            .Name = "SelectPC"
        End With
        GoTo L1
L0:
        With oxl.Worksheets("Input").DropDowns("SelectPC")
            .ListFillRange = Correlate.IndexToString(21, InputHiddenCol) & ":" & Correlate.IndexToString(151, InputHiddenCol)
            .LinkedCell = Correlate.IndexToString(20, InputHiddenCol)
            .OnAction = "ThisWorkBook.PowerCurveCopy"
        End With
L1:
        ' GoTo -1 ends an error taken at L0, or the next handler could not take another one.
        On Error GoTo -1
        On Error GoTo L2
        With oxl.Worksheets("Input").DropDowns("Drop Down 5")
            .Name = "SelectWBL"
        End With
        GoTo L3
L2:
        With oxl.Worksheets("Input").DropDowns("SelectWBL")
        End With
L3:
        On Error GoTo -1
        On Error GoTo L4
        With oxl.Worksheets("Input").DropDowns("Drop Down 8")
            .Name = "SelectAD"
        End With
        GoTo L5
L4:
        With oxl.Worksheets("Input").DropDowns("SelectAD")
        End With
L5:
        ' The error handler is turned off before returning, so later errors reach the caller.
        On Error GoTo 0
    End Sub
End Module
