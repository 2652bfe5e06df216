' Rebuilds the UhourT worksheet as a table of mean wind speed by day and hour, one 33-row block
' for each month that has data, from the first to the last data month. It deletes the old sheet
' and adds a new one after UhourG. For each month it fills an Object array in memory, formats the
' target range, and then writes the array in one assignment. Labels are Greek or English depending
' on GR. All values are read for RefInstr(1).
Option Strict Off
Option Explicit On

Partial Module Prep_Sheets
    Public Sub Prep_UhourT()
        Dim m As Integer
        Dim iy As Integer, im As Integer, id As Integer, ih As Integer
        Dim ihd As Integer, ix As Integer, ixd As Integer
        Dim CurrentRow As Integer, CurrentColumn As Integer, nextstartingrow As Integer
        Dim x As String, Output(,) As Object
        Dim StartDate As Date, EndDate As Date

        ' When ReadInstr(1) returns False the routine stops before deleting anything, so the
        ' existing UhourT sheet is left as it was.
        If ReadInstr(1) = False Then Exit Sub

        'Prepare UhourT sheet...
        curSheet = oxl.Worksheets("UhourT")
        ' Alerts are off so that Delete does not ask for confirmation; they are switched back on
        ' straight away.
        oxl.DisplayAlerts = False
        curSheet.Delete()
        oxl.DisplayAlerts = True

        curSheet = Nothing
        ' Add takes (Before, After), so passing only UhourG as the second argument puts the new
        ' sheet directly after it.
        curSheet = oxl.ActiveWorkbook.Worksheets.Add(, oxl.Worksheets("UhourG"))

        With curSheet
            .Name = "UhourT"
            .Rows.Font.Size = 6
            .Rows.RowHeight = 8
            .Columns.ColumnWidth = 2.6
            .Columns(1).ColumnWidth = 4
            .Activate()
        End With

        oxl.ActiveWindow.DisplayGridlines = False

        With curSheet.Cells(1, 6)
            .Font.Bold = True
            .Font.ColorIndex = 41
            .Font.Size = 12
            .RowHeight = 17
            If GR Then
                .Value = "Μέση ταχύτητα ανέμου ανά ημέρα και ώρα"
            Else
                .Value = "Mean Wind Speed per day and hour"
            End If
        End With

        'Initialize table range
        CurrentRow = 2
        CurrentColumn = 1
        ' nextstartingrow moves down 33 rows only when a month block is written, so skipped months
        ' leave no gap.
        nextstartingrow = CurrentRow
        ' Cycle by year
        For iy = Year(DateOf1stData) To Year(DateOfLastData)
            ' Cycle by month
            For im = 1 To 12
                ' GoTo is used here because the later months of the first year still have to be
                ' processed. The next line uses Exit For because months after the last data month
                ' are never needed. For example, if data starts in March 2010, January and
                ' February 2010 are skipped.
                If iy = Year(DateOf1stData) And im < Month(DateOf1stData) Then GoTo EndMonth
                If iy = Year(DateOfLastData) And im > Month(DateOfLastData) Then Exit For

                'if month is empty, skip
                If nqm(qU, RefInstr(1), im, iy - ifd1) = 0 Then GoTo EndMonth

                ' The month name comes from column 26 of Tempdata at row im+1, so January reads
                ' row 2.
                x = oxl.Worksheets("Tempdata").Cells(im + 1, 26).value & " " & CStr(iy)

                m = nextstartingrow
                ' Output is indexed from 0: row 0 holds the title, row 1 the hour labels and rows
                ' 2–32 days 1–31. Column 0 holds labels, columns 1–24 hours 0–23 and column 25 the
                ' daily value. The target range is only 33 rows, so array row 33 is never written.
                ReDim Output(33, 25)
                Output(0, 0) = x
                'Output labels
                If GR Then
                    Output(1, 0) = "Ώρα"
                    Output(1, 25) = "μ.ο."
                Else
                    Output(1, 0) = "Hour"
                    Output(1, 25) = "Mean"
                End If
                For id = 1 To 31
                    Output(id + 1, 0) = id
                Next id

                'Write Hour labels
                For ih = 0 To 23
                    Output(1, ih + 1) = ih
                Next ih
                If nqm(qU, RefInstr(1), im, iy - ifd1) > 0 Then
                    oxl.StatusBar = "Preparing Mean Wind speed per hour & day ..." & x
                    StartDate = DateSerial(iy, im, 1)
                    EndDate = DateAdd(DateInterval.Month, 1, StartDate)
                    ' The divisor is the number of possible time steps in the month: length in
                    ' days × 86400 / TimeStep. For example, a 30-day month with TimeStep 600
                    ' allows 4320 steps, so an nqm of 2160 gives 50%.
                    PerCentPossibleData = 100 * nqm(qU, RefInstr(1), im, iy - ifd1) / _
                            ((EndDate.ToOADate - StartDate.ToOADate) * 24 * 3600 / TimeStep)
                    If GR Then
                        ' This text goes in column 5 of the title row, the same cell whose font is
                        ' set later via .Cells(1, 6).
                        Output(0, 5) = "Μέση ταχύτητα: " & Format(qm(qU, RefInstr(1), 1, im, iy - ifd1), "0.0") & "m/s   Πληρότητα δεδομένων: " & Format(PerCentPossibleData, "0.0") & "%"
                    Else
                        Output(0, 5) = "Mean Wind Speed: " & Format(qm(qU, RefInstr(1), 1, im, iy - ifd1), "0.0") & "m/s   Data completeness: " & Format(PerCentPossibleData, "0.0") & "%"
                    End If
                    For id = 1 To 31
                        For ix = 0 To 23
                            ixd = CurrentColumn + 1 + ix
                            ' Elements are left empty when nqh is zero, so hours without data and
                            ' days the month lacks (such as 31 April) appear blank.
                            If nqh(qU, RefInstr(1), ix, id, im, iy - ifd1) > 0 Then Output(id + 1, ix + 1) = qh(qU, RefInstr(1), 1, ix, id, im, iy - ifd1)
                        Next ix
                        If nqd(qU, RefInstr(1), id, im, iy - ifd1) > 0 Then Output(id + 1, 25) = qd(qU, RefInstr(1), 1, id, im, iy - ifd1)
                    Next id
                End If

                rng = curSheet.Range(curSheet.Cells(m, CurrentColumn), curSheet.Cells(m + 33 - 1, CurrentColumn + 25))

                With rng
                    .NumberFormat = "0.0"

                    ' Range row r holds day r−2, so ih = 6, 12, …, 30 shades days 4–6, 10–12,
                    ' 16–18, 22–24 and 28–30 in bands of three.
                    For ih = 6 To 30 Step 6
                        .Rows(ih).Interior.color = ColorTranslator.ToOle(System.Drawing.Color.Gainsboro)
                        .Rows(ih + 1).Interior.color = ColorTranslator.ToOle(System.Drawing.Color.Gainsboro)
                        .Rows(ih + 2).Interior.color = ColorTranslator.ToOle(System.Drawing.Color.Gainsboro)
                    Next ih

                    ' Format the leftmost section of the output...

                    ' Column of labels is white
                    .Columns(1).Font.ColorIndex = 2
                    .Columns(1).NumberFormat = "General"

                    With .Columns(1).Font
                        .Bold = True
                    End With
                    .Columns(1).Interior.color = ColorTranslator.ToOle(System.Drawing.Color.Teal)

                    .Columns(26).Interior.color = ColorTranslator.ToOle(System.Drawing.Color.Silver)
                    .Columns(26).ColumnWidth = 3.4

                    ' Format the top section of the output

                    .Rows(1).RowHeight = 17
                    ' This resets the title row's fill after the column fills above have coloured
                    ' its first and last cells.
                    .Rows(1).Interior.ColorIndex = Excel.XlColorIndex.xlColorIndexAutomatic
                    .Rows(2).Font.ColorIndex = 2
                    .Rows(2).Font.Bold = True

                    .Rows(2).NumberFormat = "General"
                    .Rows(2).Interior.ColorIndex = 41

                    ' Each of the four edges gets its own double border, which frames the whole
                    ' month block.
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
                        .Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Black)
                        .Font.Bold = True
                    End With

                    With .Cells(1, 6).Font
                        .ColorIndex = 1
                        .Bold = False
                        .Size = 10
                    End With

                    ' The array is written after all formatting is done, in one call, instead of
                    ' cell by cell.
                    .Value = Output

                End With
                Output = Nothing

                ' Each block is a fixed 33 rows, so the next month starts right below this one.
                nextstartingrow = nextstartingrow + 33

EndMonth:
            Next im
        Next iy

        curSheet = Nothing

    End Sub

End Module
