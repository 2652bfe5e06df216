' Builds the "SRadT" worksheet of hourly and daily solar radiation. It removes any earlier copy of
' the sheet. Then, when ReadInstr(5) is set, it adds a fresh sheet and writes one 33-row block per
' month that has data. Each block is filled in memory as a 2-D array and written to Excel in a
' single assignment, then formatted. The code relies on module-level state set elsewhere: the qSR
' sample arrays, the data date range, TimeStep, the GR language flag and the "PowerCurve" and
' "Tempdata" sheets.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.Office.Interop
Imports System.Windows.Forms

Partial Module Prep_Sheets

    Public Sub Prep_SRadT() ' Prepare SRadT sheet
        Dim i As Int32

        'Delete existing sheet if present on repeat operation
        i = 0
        ' The index is incremented before use, so it runs 1 to Count. A deletion lowers Count and
        ' ends the scan early, which only suits a workbook with a single sheet of this name.
        While i < oxl.ActiveWorkbook.Worksheets.Count
            i = i + 1
            If oxl.ActiveWorkbook.Worksheets(i).Name = "SRadT" Then
                oxl.ActiveWorkbook.Worksheets(i).Activate()
                ' Alerts are turned off so Excel does not ask the user to confirm the deletion,
                ' and turned back on right after.
                oxl.DisplayAlerts = False
                oxl.ActiveWorkbook.Worksheets(i).Delete()
                oxl.DisplayAlerts = True
            End If
        End While

        If (ReadInstr(5) = True) Then

            ' Add the new sheet before the PowerCurve sheet
            curSheet = Nothing
            ' Worksheets("PowerCurve") raises an error if no sheet of that name exists, so it must
            ' be created before this runs.
            curSheet = oxl.ActiveWorkbook.Worksheets.Add(Before:=oxl.Worksheets("PowerCurve"))

            With curSheet
                .Name = "SRadT"
                ' These sheet-wide sizes give a compact grid that fits 24 hour columns plus a sum
                ' column on screen.
                .Rows.Font.Size = 6
                .Rows.RowHeight = 8
                .Columns.ColumnWidth = 2.6
                .Columns(1).ColumnWidth = 4.0#
                .Activate()
            End With
            oxl.ActiveWindow.DisplayGridlines = False

            ' Write a header
            With curSheet.Cells(1, 6)
                .Font.Bold = True
                .Font.ColorIndex = 41
                .Font.Size = 12
                .RowHeight = 17
                If GR Then
                    .Value = "Ηλιακή ακτινοβολία ανά ημέρα και ώρα"
                Else
                    .Value = "Solar Radiation per day and hour"
                End If
            End With
            Dim rngRowS As Integer
            rngRowS = 2

            ' insert data on the new sheet
            Dim yr As Int32, mo As Int32, da As Int32
            Dim r1 As Int32
            Dim wv As String
            Dim rngColumn = 1
            Dim rngRow = rngRowS
            Dim kk As Int32
            Dim col As Int32

            ' Months are walked from the first to the last data month. Partial first and last
            ' years are trimmed by the checks below.
            For yr = Year(DateOf1stData) To Year(DateOfLastData)
                For mo = 1 To 12
                    If yr = Year(DateOf1stData) And mo < Month(DateOf1stData) Then GoTo L101
                    ' Exit For leaves only the month loop, and that is enough because this can
                    ' only happen in the final year.
                    If yr = Year(DateOfLastData) And mo > Month(DateOfLastData) Then Exit For
                    ' Months with no samples are skipped completely: no block is written and
                    ' rngRow does not advance, so the blocks stay contiguous.
                    If nqm(qSR, RefInstr(5), mo, yr - ifd1) = 0 Then GoTo L101

                    ' The month label is read from column 26 of Tempdata, at row mo+1, and the
                    ' year is appended.
                    wv = oxl.Worksheets("Tempdata").Cells(mo + 1, 26).value & " " & yr
                    r1 = rngRow
                    Dim Head As Object
                    ' Array row 0 holds the title and totals, row 1 the hour header, and rows 2 to
                    ' 32 days 1 to 31. Column 0 holds labels, columns 1 to 24 hours 0 to 23, and
                    ' column 25 the daily sum.
                    ReDim Head(0 To 33, 0 To 25)
                    Head(0, 0) = wv
                    If GR Then
                        Head(1, 0) = "Ώρα"
                        Head(1, 25) = "Σύνολο"
                    Else
                        Head(1, 0) = "Hour"
                        Head(1, 25) = "Sum"
                    End If

                    For da = 1 To 31
                        Head(da + 1, 0) = da
                    Next da

                    For kk = 0 To 23
                        Head(1, kk + 1) = kk
                    Next kk

                    If nqm(qSR, RefInstr(5), mo, yr - ifd1) > 0 Then
                        oxl.StatusBar = "Preparing the Solar Radiation per hour & day ..." & wv

                        Dim Dt0 As Date, Dt1 As Date
                        Dt0 = DateSerial(yr, mo, 1)
                        Dt1 = DateAdd(DateInterval.Month, 1, Dt0)
                        ' Completeness is samples found divided by samples possible in the
                        ' calendar month. For example, a 30-day month with a TimeStep of 600 s
                        ' allows 30*24*3600/600 = 4320 samples, so 4104 samples gives 95.0%.
                        PerCentPossibleData = 100 * nqm(qSR, RefInstr(5), mo, yr - ifd1) / ((Dt1.ToOADate - Dt0.ToOADate) * 24 * 3600 / TimeStep)
                        If GR Then
                            ' The sum is multiplied by TimeStep/3600 to turn it into the Wh/m2
                            ' figure shown. It lands in column 6 of the block's first row.
                            Head(0, 5) = "Σύνολο: " & VB.Format(qm(qSR, RefInstr(5), 5, mo, yr - ifd1) * TimeStep / 3600.0, "0") & "Wh/m2  Πληρότητα δεδομένων: " & VB.Format(PerCentPossibleData, "0.0") & "%"
                        Else
                            Head(0, 5) = "Total: " & VB.Format(qm(qSR, RefInstr(5), 5, mo, yr - ifd1) * TimeStep / 3600.0, "0") & "Wh/m2   Data completeness: " & VB.Format(PerCentPossibleData, "0.0") & "%"
                        End If

                        For da = 1 To 31
                            For kk = 0 To 23
                                col = rngColumn + 1 + kk
                                ' Hours without samples are left empty rather than written as
                                ' zero. The same holds for days with no data in the sum column.
                                If nqh(qSR, RefInstr(5), kk, da, mo, yr - ifd1) > 0 Then
                                    Head(1 + da, kk + 1) = qh(qSR, RefInstr(5), 5, kk, da, mo, yr - ifd1) * TimeStep / 3600.0
                                End If
                            Next

                            If nqd(qSR, RefInstr(5), da, mo, yr - ifd1) > 0 Then
                                Head(1 + da, 25) = qd(qSR, RefInstr(5), 5, da, mo, yr - ifd1) * TimeStep / 3600.0
                            End If
                        Next da
                    End If

                    ' The block spans 33 rows by 26 columns starting at r1, which matches the
                    ' array's rows 0 to 32 and columns 0 to 25.
                    rng = curSheet.Range(curSheet.Cells(r1, rngColumn), curSheet.Cells(r1 + 33 - 1, rngColumn + 25))

                    With rng
                        .NumberFormat = "0"
                        ' Range rows 6-8, 12-14, … 30-32 are shaded. With day d at range row d+2,
                        ' that bands days 4-6, 10-12, 16-18, 22-24 and 28-30.
                        For rrow As Int32 = 6 To 30 Step 6
                            .Rows(rrow).Interior.color = ColorTranslator.ToOle(Color.Gainsboro)
                            .Rows(rrow + 1).Interior.color = ColorTranslator.ToOle(Color.Gainsboro)
                            .Rows(rrow + 2).Interior.color = ColorTranslator.ToOle(Color.Gainsboro)
                        Next rrow

                        ' Set fonts
                        .Columns(1).Font.ColorIndex = 2
                        .Columns(1).NumberFormat = "General"
                        .Columns(1).Font.Bold = True

                        .Columns(1).Interior.color = ColorTranslator.ToOle(Color.Teal)

                        .Columns(26).Interior.color = ColorTranslator.ToOle(Color.Silver)

                        .Columns(26).ColumnWidth = 3.4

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

                        With .Cells(1, 1)
                            .Interior.ColorIndex = Excel.XlColorIndex.xlColorIndexAutomatic
                            .Font.ColorIndex = 1
                            .Font.Bold = True
                        End With

                        With .Cells(1, 6).Font
                            .ColorIndex = 1
                            .Bold = False
                            .Size = 10
                        End With

                        ' The whole array is written in one call, which is much faster than
                        ' writing cell by cell through interop.
                        .Value = Head
                    End With
                    Head = Nothing
                    ' The next month's block starts directly below this one.
                    rngRow = rngRow + 33 'jump 33 rows
L101:
                Next mo
            Next yr
            ' The sheet reference is released once all months are written.
            curSheet = Nothing
        End If 'SRadT
    End Sub
End Module
