' Builds the DIRhourT worksheet, which holds one table per month of mean wind direction for each
' hour of each day. The sheet is recreated on every run and placed after DIRhourG. Each month is
' first filled into an in-memory array and then written to Excel in one step. Every month with
' direction data gets a block 33 rows high, stacked directly under the previous one. Months
' without direction data are skipped and leave no gap.
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Drawing.Color

Partial Module Prep_Sheets

    Public Sub Prep_DIRhourT()
        ' Nothing is built unless ReadInstr(1) succeeds.
        If ReadInstr(1) = False Then Return
        Dim I, j, M, n, cm, igg, IstCol, K As Integer
        Dim mv
        Dim end1 As Integer
        Dim sDate As String
        Dim t1, t2 As Date
        ' Delete sheet if already exists !
        curSheet = oxl.Worksheets("DIRhourT")
        ' Alerts are turned off so that deleting the old sheet does not stop for a confirmation
        ' prompt, then turned back on.
        oxl.DisplayAlerts = False
        curSheet.Delete()
        oxl.DisplayAlerts = True
        curSheet = Nothing
        ' The sheet passed as the second argument of Add is the After position, so the new sheet
        ' goes right after DIRhourG.
        curSheet = oxl.ActiveWorkbook.Worksheets.Add(, oxl.Worksheets("DIRhourG"))
        With curSheet
            .Name = "DIRhourT"
            .Rows.Font.Size = 6
            .Rows.RowHeight = 8
            .Columns.ColumnWidth = 2.6
            .Columns(1).ColumnWidth = 4
            .Activate()
        End With
        oxl.ActiveWindow.DisplayGridlines = False

        With curSheet.Cells(1, 6)
            .Font.Bold = True
            .Font.ColorIndex = 9
            .Font.Size = 12
            .RowHeight = 17
            If GR Then
                .Value = "Μέση διεύθυνση ανέμου ανά ώρα και ημέρα"
            Else
                .Value = "Mean Wind Direction per hour and per day"
            End If
        End With

        '  for each month
        IstCol = 2
        ' Every block starts in column K, and cm is the row where the next block starts; it begins
        ' at row 2, under the title in row 1.
        K = 1
        cm = IstCol

        For j = Year(DateOf1stData) To Year(DateOfLastData)
            For I = 1 To 12
                ' Months before the first data month are skipped, and the loop leaves the last
                ' year after the last data month.
                If j = Year(DateOf1stData) And I < Month(DateOf1stData) Then Continue For
                If j = Year(DateOfLastData) And I > Month(DateOfLastData) Then Exit For

                ' When a month has no direction records, cm is not advanced, so the next month
                ' takes its place.
                If nqm(qDir, RefInstr(2), I, j - ifd1) = 0 Then GoTo nxtMonth
                ' write month and year
                sDate = (oxl.Worksheets("Tempdata").Cells(I + 1, 26).value & " " & j)
                M = cm
                ' Row 0 holds the label and the summary text, row 1 holds the hour header, and
                ' rows 2 to 32 hold days 1 to 31. Column 0 holds the day numbers and columns 1 to
                ' 24 hold hours 0 to 23.
                mv = New Object(33, 24) {}
                mv(0, 0) = sDate
                If GR Then
                    mv(1, 0) = "Ώρα"
                Else
                    mv(1, 0) = "Hour"
                End If

                For n = 1 To 31
                    mv(n + 1, 0) = n
                Next n
                For n = 0 To 23
                    mv(1, n + 1) = n
                Next n
                If nqm(qDir, RefInstr(2), I, j - ifd1) > 0 Then
                    'calculate mean wind speed,completeness
                    oxl.StatusBar = "Preparing Mean Wind Direction per hour & day ..." & sDate
                    t1 = DateSerial(j, I, 1)
                    t2 = DateAdd(DateInterval.Month, 1, t1)
                    ' Completeness is the record count divided by the number of time steps the
                    ' month could hold. For example, a 30-day month with TimeStep 600 gives
                    ' 30*24*3600/600 = 4320 possible records, so 4000 records give 92.6%.
                    PerCentPossibleData = 100 * nqm(qDir, RefInstr(2), I, j - ifd1) / ((t2.ToOADate - t1.ToOADate) * 24 * 3600 / TimeStep)
                    If GR Then
                        ' The speed figure comes from qm with qU and RefInstr(1), while the
                        ' directions come from RefInstr(2).
                        mv(0, 5) = "Μέση ταχύτητα: " & Format(qm(qU, RefInstr(1), 1, I, j - ifd1), "0.0") & "m/s   Πληρότητα δεδομένων: " & Format(PerCentPossibleData, "0.0") & "%"
                    Else
                        mv(0, 5) = "Mean Wind Speed: " & Format(qm(qU, RefInstr(1), 1, I, j - ifd1), "0.0") & "m/s   Data completeness: " & Format(PerCentPossibleData, "0.0") & "%"
                    End If
                    For n = 1 To 31
                        For igg = 0 To 23
                            end1 = K + 1 + igg

                            ' Hours without records stay empty instead of showing zero, and days
                            ' that do not exist in the month stay blank.
                            If nqh(qDir, RefInstr(2), igg, n, I, j - ifd1) > 0 Then
                                mv(n + 1, igg + 1) = qh(qDir, RefInstr(2), 1, igg, n, I, j - ifd1)
                            End If
                        Next igg
                    Next n
                End If
                ' Make it look good
                rng = curSheet.Range(curSheet.Cells(M, K), curSheet.Cells(M + 33 - 1, K + 24))
                With rng
                    .NumberFormat = "0"
                    ' Range row r holds day r-2, so this shades days 4-6, 10-12, and so on up to
                    ' 28-30 as bands of three.
                    For n = 6 To 30 Step 6
                        .Rows(n).Interior.color = ColorTranslator.ToOle(Gainsboro)
                        .Rows(n + 1).Interior.color = ColorTranslator.ToOle(Gainsboro)
                        .Rows(n + 2).Interior.color = ColorTranslator.ToOle(Gainsboro)
                    Next n
                    With .Columns(1)
                        .Font.ColorIndex = 2
                        .NumberFormat = "General"
                        .Font.Bold = True
                        .Interior.ColorIndex = 47
                    End With
                    With .Rows(1)
                        .RowHeight = 17
                        .Interior.ColorIndex = Excel.XlColorIndex.xlColorIndexAutomatic
                    End With
                    With .Rows(2)
                        .Font.ColorIndex = 2
                        .Font.Bold = True
                        .NumberFormat = "General"
                        .Interior.ColorIndex = 9
                    End With
                    With .Borders(Excel.XlBordersIndex.xlEdgeLeft)
                        .LineStyle = Excel.XlLineStyle.xlDouble
                        .Weight = Excel.XlBorderWeight.xlThick
                        .ColorIndex = Excel.XlColorIndex.xlColorIndexAutomatic
                    End With
                    With .Borders(Excel.XlBordersIndex.xlEdgeTop)
                        .LineStyle = Excel.XlLineStyle.xlDouble
                        .Weight = Excel.XlBorderWeight.xlThick
                        .ColorIndex = Excel.XlColorIndex.xlColorIndexAutomatic
                    End With
                    With .Borders(Excel.XlBordersIndex.xlEdgeBottom)
                        .LineStyle = Excel.XlLineStyle.xlDouble
                        .Weight = Excel.XlBorderWeight.xlThick
                        .ColorIndex = Excel.XlColorIndex.xlColorIndexAutomatic
                    End With
                    With .Borders(Excel.XlBordersIndex.xlEdgeRight)
                        .LineStyle = Excel.XlLineStyle.xlDouble
                        .Weight = Excel.XlBorderWeight.xlThick
                        .ColorIndex = Excel.XlColorIndex.xlColorIndexAutomatic
                    End With
                    With .Cells(1, 1)
                        .Interior.ColorIndex = Excel.XlColorIndex.xlColorIndexAutomatic
                        .Font.Color = ColorTranslator.ToOle(Black)
                        .Font.Bold = True
                    End With
                    ' Cell (1,6) takes array element (0,5), the speed and completeness text, so it
                    ' is shown smaller and not bold.
                    With .Cells(1, 6).Font
                        .ColorIndex = 1
                        .Bold = False
                        .Size = 10
                    End With
                    ' The whole array is written to the range in a single assignment.
                    .Value = mv
                End With
                mv = Nothing
                ' The next block starts directly below this one.
                cm += 33

nxtMonth:
            Next I
        Next j
        curSheet = Nothing
    End Sub


End Module
