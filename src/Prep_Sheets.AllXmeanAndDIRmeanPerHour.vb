' Lays out hourly mean values from the collected arrays on the TempData worksheet, one block per
' month of the data range. Each block is a month label row followed by 744 rows (31 days × 24
' hours). Prep_ALL_Xmean_per_hour writes one quantity into two columns starting at jcol.
' Prep_ALL_DIRmean_per_hour writes wind direction into three columns chosen by the hour's mean
' speed. Both share curSheet and rng, read month labels from column 26, fill a 2-D array per month
' and assign it to the sheet in one call, and stop once rows would pass MaxSheetRows.
Partial Module Prep_Sheets

    ''' <summary>
    ''' qX selects the quantity and mX the column whose instrument is read and whose description
    ''' goes in the header; jcol gets day numbers and jcol+1 the means.
    ''' </summary>
    Public Sub Prep_ALL_Xmean_per_hour(ByVal qX As Long, ByVal mX As Long, ByVal jcol As Integer)

        If Not ReadInstr(mX) Then Exit Sub
        Dim i_row = 2
        curSheet = oxl.Worksheets("TempData")

        If GR Then
            curSheet.Cells(i_row - 1, jcol).Value = "Ημέρα του μήνα"
            curSheet.Cells(i_row - 1, jcol + 1).Value = "μ.ο. " & ColDesc(mX) & "/ώρα"
        Else
            curSheet.Cells(i_row - 1, jcol).Value = "day of month"
            curSheet.Cells(i_row - 1, jcol + 1).Value = "mean " & ColDesc(mX) & "/hour"
        End If

        Dim tbl As Object
        For j As Integer = Year(DateOf1stData) To Year(DateOfLastData)
            For i_month = 1 To 12
                ' The empty branch skips months before the first data month; in the last year, a
                ' month past the last data month ends the month loop.
                If j = Year(DateOf1stData) And i_month < Month(DateOf1stData) Then
                ElseIf j = Year(DateOfLastData) And i_month > Month(DateOfLastData) Then
                    Exit For
                Else
                    'If there are no values for this month, continue
                    If nqm(qX, RefInstr(mX), i_month, j - ifd1) = 0 Then Continue For

                    ' Rows 0..743 cover every day-hour slot of a 31-day month, so shorter months
                    ' keep blank slots for days that don't exist and every block has the same
                    ' height.
                    tbl = New Object(743, 1) {}
                    ' Rows 2–13 of column 26 are read as month labels, so row i_month+1 gives this
                    ' month's name.
                    Dim sMonthYear As String = curSheet.Cells(i_month + 1, 26).value & ", " & j
                    oxl.StatusBar = "Writing ALL mean Signals per hour..." + sMonthYear
                    'Write month-year next to column header
                    curSheet.Cells(i_row, jcol).Value = sMonthYear
                    i_row += 1
                    ' ls1 remembers the block's first sheet row; i_row then advances once per
                    ' slot, 744 per month, to find the block's last row.
                    Dim ls1 As Integer = i_row
                    For i_day = 1 To 31
                        For i_hour = 0 To 23
                            If i_hour = 0 Then
                                ' The slot index is (day-1)*24+hour, e.g. day 3 hour 5 lands in
                                ' tbl row 53; the day number is written only on its hour-0 row.
                                tbl((i_day - 1) * 24 + i_hour, 0) = i_day
                            End If
                            ' Hours with a zero count stay blank rather than showing a value.
                            If nqh(qX, RefInstr(mX), i_hour, i_day, i_month, j - ifd1) > 0 Then
                                tbl((i_day - 1) * 24 + i_hour, 1) = qh(qX, RefInstr(mX), 1, i_hour, i_day, i_month, j - ifd1)
                            End If
                            i_row += 1
                        Next i_hour
                    Next i_day
                    ' The month is written only if its last row fits; otherwise it is dropped and
                    ' both loops end at Done.
                    If i_row <= MaxSheetRows Then
                        rng = curSheet.Range(curSheet.Cells(ls1, jcol), curSheet.Cells(i_row - 1, jcol + 1))
                        rng.Value = tbl
                        tbl = Nothing
                    Else
                        GoTo Done
                    End If
                End If
            Next i_month
        Next j

Done:
        tbl = Nothing
        curSheet = Nothing
    End Sub


    Public Sub Prep_ALL_DIRmean_per_hour()
        ' Because Or doesn't short-circuit, both ReadInstr calls run, and failure of either one
        ' skips the whole sheet.
        If Not ReadInstr(2) Or Not ReadInstr(1) Then Exit Sub
        Dim i_row As Integer
        Dim ls1 As Integer
        ' Fixed columns 45–48 hold the day, then one direction column per speed band.
        Dim jcol As Integer = 45
        i_row = 2
        curSheet = oxl.Worksheets("TempData")

        If GR Then
            curSheet.Cells(i_row - 1, jcol).Value = "Ημέρα του μήνα"
            curSheet.Cells(i_row - 1, jcol + 1).Value = "μ.ο. διεύθ./ώρα (<5m/s)"
            curSheet.Cells(i_row - 1, jcol + 2).Value = "μ.ο. διεύθ./ώρα (5-10m/s)"
            curSheet.Cells(i_row - 1, jcol + 3).Value = "μ.ο. διεύθ./ώρα (>10m/s)"
        Else
            curSheet.Cells(i_row - 1, jcol).Value = "day of month"
            curSheet.Cells(i_row - 1, jcol + 1).Value = "mean wind Dir./hour (<5m/s)"
            curSheet.Cells(i_row - 1, jcol + 2).Value = "mean wind Dir./hour (5-10m/s)"
            curSheet.Cells(i_row - 1, jcol + 3).Value = "mean wind Dir./hour (>10m/s)"
        End If
        Dim tbl As Object
        For j As Integer = Year(DateOf1stData) To Year(DateOfLastData)
            For i_month = 1 To 12
                If j = Year(DateOf1stData) And i_month < Month(DateOf1stData) Then
                ElseIf j = Year(DateOfLastData) And i_month > Month(DateOfLastData) Then
                    Exit For
                Else
                    'If there are no values for this month, continue
                    If nqm(qDir, RefInstr(2), i_month, j - ifd1) = 0 Then Continue For

                    tbl = New Object(743, 3) {}
                    Dim sMonthYear As String = curSheet.Cells(i_month + 1, 26).value & ", " & j
                    oxl.StatusBar = "Writing ALL mean wind directions per hour..." + sMonthYear
                    'Write month-year next to column header
                    curSheet.Cells(i_row, jcol).Value = sMonthYear
                    i_row += 1
                    ls1 = i_row
                    For i_day = 1 To 31
                        For i_hour = 0 To 23
                            If i_hour = 0 Then
                                tbl((i_day - 1) * 24 + i_hour, 0) = i_day
                            End If
                            ' An hour is used only if both direction and speed have data; its mean
                            ' speed picks one band, so 7.2 goes to column 2 and exactly 10 to
                            ' column 3, leaving the other two band cells blank.
                            If nqh(qDir, RefInstr(2), i_hour, i_day, i_month, j - ifd1) > 0 And nqh(qU, RefInstr(1), i_hour, i_day, i_month, j - ifd1) > 0 Then
                                tempVar1 = qh(qU, RefInstr(1), 1, i_hour, i_day, i_month, j - ifd1)
                                If tempVar1 < 5 Then
                                    tbl((i_day - 1) * 24 + i_hour, 1) = qh(qDir, RefInstr(2), 1, i_hour, i_day, i_month, j - ifd1)
                                ElseIf tempVar1 >= 5 And tempVar1 < 10 Then
                                    tbl((i_day - 1) * 24 + i_hour, 2) = qh(qDir, RefInstr(2), 1, i_hour, i_day, i_month, j - ifd1)
                                ElseIf tempVar1 >= 10 Then
                                    tbl((i_day - 1) * 24 + i_hour, 3) = qh(qDir, RefInstr(2), 1, i_hour, i_day, i_month, j - ifd1)
                                End If
                            End If
                            i_row += 1
                        Next i_hour
                    Next i_day
                    ' The same MaxSheetRows check as for single quantities: a block that would
                    ' overflow is not written.
                    If i_row <= MaxSheetRows Then
                        rng = curSheet.Range(curSheet.Cells(ls1, jcol), curSheet.Cells(i_row - 1, jcol + 3))
                        rng.Value = tbl
                        tbl = Nothing
                    Else
                        GoTo Done
                    End If
                End If
            Next i_month
        Next j
Done:
        tbl = Nothing
        curSheet = Nothing
    End Sub


End Module
