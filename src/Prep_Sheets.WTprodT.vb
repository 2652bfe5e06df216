' Rebuilds the "WTprodT" worksheet as a column of monthly tables of expected wind-turbine
' production, one table for each month that has data, by hour of day and by day of month.
' Prep_WTprodT deletes the old sheet and adds a new one after "WTprodG". It then walks every month
' from DateOf1stData to DateOfLastData and fills an array from qh, qd and qm, using nqh, nqd and
' nqm to decide which cells get a value. Each month's range is formatted and then receives the
' whole array in one write, and the tables are stacked 33 rows apart under a title in row 1.
Option Strict Off
Option Explicit On

Imports Microsoft.Office.Interop
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports VB = Microsoft.VisualBasic


Partial Module Prep_Sheets


    Public Sub Prep_WTprodT()
        Dim i, j, im, col, k, c, r, y, M As Integer
        Dim TempDataString As String
        Dim WorkArray As Object

        ' If ReadInstr(1) returns False, the sub exits before the existing sheet is touched.
        If ReadInstr(1) = False Then Exit Sub

        ' Both "WTprodT" and "WTprodG" must already exist, because the old sheet is fetched by
        ' name and the new one is placed after "WTprodG".
        curSheet = oxl.Worksheets("WTprodT")
        ' Turning alerts off stops Excel from asking for confirmation before the delete.
        oxl.DisplayAlerts = False
        curSheet.Delete()
        oxl.DisplayAlerts = True
        curSheet = Nothing
        curSheet = oxl.ActiveWorkbook.Worksheets.Add(, oxl.Worksheets("WTprodG"))

        With curSheet
            .Name = "WTprodT"
            .Rows.Font.Size = 6
            .Rows.RowHeight = 8
            .Columns.ColumnWidth = 2.6
            .Columns(1).ColumnWidth = 4.0
            .Activate()
        End With
        oxl.ActiveWindow.DisplayGridlines = False

        With curSheet.Cells(1, 5)
            .Font.Bold = True
            .Font.ColorIndex = 41 'blue
            .Font.Size = 12
            .RowHeight = 17
            If GR Then
                .Value = "Αναμενόμενη παραγωγή Α/Γ (" & WTname & ") ανά ημέρα και ώρα"
            Else
                .Value = "Expected WT production (" & WTname & ") per day and hour"
            End If
        End With

        ' k is the left column of every table, and r is the top row of the next table, starting at
        ' row 2 below the title.
        c = 2
        k = 1
        r = c
        For y = Year(DateOf1stData) To Year(DateOfLastData)
            For M = 1 To 12
                If y = Year(DateOf1stData) And M < Month(DateOf1stData) Then GoTo skipper
                If y = Year(DateOfLastData) And M > Month(DateOfLastData) Then Exit For

                ' A month with a zero count is skipped without advancing r, so no empty table or
                ' gap is left.
                If nqm(qU, RefInstr(1), M, y - ifd1) = 0 Then GoTo skipper

                'get sheet name
                TempDataString = oxl.Worksheets("Tempdata").Cells(M + 1, 26).value & " " & CStr(y)
                im = r
                ' The array is indexed from 0. Row 0 holds the month label and totals, row 1 holds
                ' the headers, and rows 2 to 32 hold days 1 to 31. Column 0 holds labels, columns
                ' 1 to 24 hold hours 0 to 23, and column 25 holds the day sum.
                ReDim WorkArray(33, 25)
                WorkArray(0, 0) = TempDataString
                If GR Then
                    WorkArray(1, 0) = "Ώρα"
                    WorkArray(1, 25) = "Σύνολο"
                Else
                    WorkArray(1, 0) = "Hour"
                    WorkArray(1, 25) = "Sum"
                End If

                For i = 1 To 31
                    WorkArray(i + 1, 0) = i
                Next i
                For i = 0 To 23
                    WorkArray(1, i + 1) = i
                Next i

                If nqm(qU, RefInstr(1), M, y - ifd1) > 0 Then
                    oxl.StatusBar = "Preparing the expected WT production per hour & day ..." & TempDataString
                    Dim StartDate As Date = DateSerial(y, M, 1)
                    Dim StartDateNextM As Date = DateAdd(DateInterval.Month, 1, StartDate)
                    ' The count is taken as a share of possible steps in the month. For example, a
                    ' 30-day month has 2,592,000 s, so with TimeStep 600 there are 4320 steps, and
                    ' a count of 2160 gives 50%.
                    PerCentPossibleData = 100 * nqm(qWTE, 1, M, y - ifd1) / (((StartDateNextM.ToOADate - StartDate.ToOADate) * 24 * 3600) / TimeStep)
                    If GR Then
                        WorkArray(0, 5) = "Σύνολο: " & Format(qm(qWTE, 1, 5, M, y - ifd1), "0") & "kWh  Μέση ταχύτητα: " & _
                            Format(qm(qU, RefInstr(1), 1, M, y - ifd1), "0.0") & "m/s  Πληρότητα δεδομένων: " & Format(PerCentPossibleData, "0.0") & "%"
                    Else
                        WorkArray(0, 5) = "Total: " & Format(qm(qWTE, 1, 5, M, y - ifd1), "0") & "kWh  Mean Wind Speed: " & _
                            Format(qm(qU, RefInstr(1), 1, M, y - ifd1), "0.0") & "m/s  Data completeness: " & Format(PerCentPossibleData, "0.0") & "%"
                    End If

                    For i = 1 To 31
                        For j = 0 To 23
                            col = k + 1 + j
                            ' Hours or days with no count keep an empty cell rather than a zero.
                            If nqh(qWTE, 1, j, i, M, y - ifd1) > 0 Then WorkArray(i + 1, j + 1) = qh(qWTE, 1, 5, j, i, M, y - ifd1)
                        Next j
                        If nqd(qWTE, 1, i, M, y - ifd1) > 0 Then WorkArray(i + 1, 25) = qd(qWTE, 1, 5, i, M, y - ifd1)
                    Next i
                End If
                ' The range spans 33 rows by 26 columns starting at row im, so array rows 0 to 32
                ' land on the sheet.
                rng = curSheet.Range(curSheet.Cells(im, k), curSheet.Cells(im + 33 - 1, k + 25))
                With rng
                    .NumberFormat = "0"
                    ' i takes the values 6, 12, 18, 24 and 30, so range rows 6-8, 12-14 and so on
                    ' up to 30-32 are shaded. These rows are days 4-6, 10-12 and up to 28-30,
                    ' giving alternating bands of three days.
                    For i = 6 To 30 Step 6
                        .Rows(i).Interior.color = ColorTranslator.ToOle(Color.Gainsboro)
                        .Rows(i + 1).Interior.color = ColorTranslator.ToOle(Color.Gainsboro)
                        .Rows(i + 2).Interior.color = ColorTranslator.ToOle(Color.Gainsboro)
                    Next i

                    ' Column 1 holds the day numbers and the "Hour" label, shown in white bold on
                    ' teal.
                    .Columns(1).Font.ColorIndex = 2
                    .Columns(1).NumberFormat = "General"
                    .Columns(1).Font.Bold = True
                    .Columns(1).Interior.color = ColorTranslator.ToOle(Color.Teal)

                    .Columns(26).Interior.color = ColorTranslator.ToOle(Color.Silver)
                    .Columns(26).ColumnWidth = 3.4

                    ' Row 1 is the month title row, so its fill is reset and it is made taller
                    ' than the data rows.
                    .Rows(1).RowHeight = 17
                    .Rows(1).Interior.ColorIndex = Excel.XlColorIndex.xlColorIndexAutomatic
                    .Rows(2).Font.ColorIndex = 2
                    .Rows(2).Font.Bold = True
                    .Rows(2).NumberFormat = "General"
                    .Rows(2).Interior.ColorIndex = 41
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

                    ' Cell (1,1) receives the month name, and cell (1,6) receives the totals text
                    ' from WorkArray(0,5).
                    With .Cells(1, 1)
                        .Interior.ColorIndex = Excel.XlColorIndex.xlColorIndexAutomatic
                        .Font.Color = ColorTranslator.ToOle(Color.Black)
                        .Font.Bold = True
                    End With

                    With .Cells(1, 6).Font
                        .ColorIndex = 1
                        .Bold = False
                        .Size = 10
                    End With
                    ' Assigning the whole array writes every cell of the table in one COM call.
                    .Value = WorkArray
                End With
                WorkArray = Nothing
                ' Each table takes exactly 33 rows, so the next one starts directly below with no
                ' blank row.
                r += 33
skipper:
            Next M
        Next y

        curSheet = Nothing


    End Sub


End Module
