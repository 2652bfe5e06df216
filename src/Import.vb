' Copies input settings from a previously saved workbook into the workbook that is active in the
' shared Excel instance oxl. The browse handler picks the source file and calls StartImporting,
' which opens the source read-only and finds the "Input" sheet in both workbooks. It then copies
' the Input, WindCorr and PowerCurve sheets, each only when its check box is ticked. Most values
' on Input are found by searching header rows or label cells for keywords, so they can be matched
' even when the source columns sit in other places. The fields oldSheet, WindRoseFile and
' NewWindRoseFile carry state between the steps; when the import runs to its end, the source is
' closed without saving and the target is activated again.
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

Public Class Import
    ''' <summary>
    ''' The source worksheet currently being read. Each import block reassigns it, and it is cleared
    ''' to Nothing after the Input, WindCorr and PowerCurve blocks.
    ''' </summary>
    Dim oldSheet As Excel.Worksheet
    ''' <summary>
    ''' Holds the full path chosen in the dialog until StartImporting opens it. After that it holds
    ''' only the file name, because the Workbooks collection is indexed by name. It is reset to an
    ''' empty string when the dialog is cancelled.
    ''' </summary>
    Dim WindRoseFile As String
    ''' <summary>
    ''' Name of the workbook that was active when the import started. That workbook is the
    ''' destination for every copied value, and it is activated again at the end.
    ''' </summary>
    Dim NewWindRoseFile As String

    ''' <summary>
    ''' Runs the whole import from one click. Because Me.Close comes after the If block, the form
    ''' closes whether the user picks a file and the import finishes or returns early, or the dialog
    ''' is cancelled.
    ''' </summary>
    Private Sub BrowseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BrowseButton.Click


        With OpenFileDialog1
            ' Clearing the name stops the dialog from suggesting the file picked on the previous
            ' run.
            .FileName = ""
            'set the file type
            .Filter = "Excel 2007-2019 files (*.xls?)|*.xls?|Excel 2000-2003 files (*.xls)|*.xls|All Files (*.*)|*.*"

            ' If user selected a file
            If (.ShowDialog() = DialogResult.OK) Then

                ' The path is shown in the text box and then read back from it, so WindRoseFile
                ' ends up holding exactly what the text box holds.
                TextBox1.Text = .FileName

                WindRoseFile = TextBox1.Text
                ' The call is synchronous, so the form stays open until every sheet has been
                ' copied or the import has stopped early.
                StartImporting()

            Else
                'Browse for file cancelled 
                'Reset the file name to nothing
                WindRoseFile = ""
            End If
        End With
        ' Closes the form after the import or the cancel, so each import needs a fresh open of the
        ' form.
        Me.Close()

    End Sub

    ''' <summary>
    ''' Copies selected sheets from the workbook at WindRoseFile into the workbook that is active
    ''' when the method is called. Both workbooks must have an "Input" sheet, even when the Input
    ''' box is unticked, or nothing is imported. Every early exit closes the source without saving
    ''' but keeps any values already written to the target.
    ''' </summary>
    Public Sub StartImporting()

        ' The active name must be captured before the Open call, because opening the source makes
        ' the source the active workbook.
        NewWindRoseFile = oxl.ActiveWorkbook.Name()

        ' The third argument of Workbooks.Open is ReadOnly, so the source is opened read-only; the
        ' parameters in between take their defaults.
        oxl.Workbooks.Open(WindRoseFile, , True)


        ' Workbooks() is indexed by file name, not full path, so the folder part is dropped. For
        ' "C:\data\site.xlsx" InStrRev gives 8, Len is 17, and Right keeps 9 characters, giving
        ' "site.xlsx". The separator is the platform's ("\" on Windows, "/" elsewhere); with none
        ' InStrRev gives 0 and the whole string is kept.
        tempVar = InStrRev(WindRoseFile, IO.Path.DirectorySeparatorChar)
        WindRoseFile = Strings.Right(WindRoseFile, Len(WindRoseFile) - tempVar)


        ' Both sheet lookups sit in one Try, so a missing Input sheet in either workbook leads to
        ' the same message and the same exit.
        Try
            curSheet = CType(oxl.Workbooks(NewWindRoseFile).Worksheets("Input"), Excel.Worksheet)
            oldSheet = CType(oxl.Workbooks(WindRoseFile).Worksheets("Input"), Excel.Worksheet)

        Catch ex As Exception
            MsgBox("The INPUT Sheet was NOT found !" & vbCrLf & vbCrLf & _
                   "Most probably, this Excel file was not created with the WindRose !", MsgBoxStyle.Information)
            curSheet = Nothing
            ' The source is closed with SaveChanges False, and the target is left as it was
            ' because nothing has been copied yet.
            oxl.Workbooks(WindRoseFile).Close(False)

            Exit Sub
        End Try


        ' to import all the sheets or just some of them, read the Checked state
        Dim importInput, importPowerCurve, importWindCorr As Boolean

        ' The checked state alone decides which sheets are imported.
        importInput = CheckBox1.Checked
        importWindCorr = CheckBox2.Checked
        importPowerCurve = CheckBox3.Checked

        ' Input block. First, row data are copied into target columns 1 to 18 and per-row
        ' correction factors into columns 23 to 48. Then single settings are copied into column
        ' 21, and several fixed ranges are copied by position.
        If (importInput) Then

            ' i walks the source rows while arow walks the target rows, starting at row 3 in both,
            ' so source row n lands on target row n. j is the first source column.
            Dim i As Integer = 3
            Dim j As Integer = 1

            arow = 3
            acol = 1

            ' Clears target rows 3 to 2003 in columns 1 to 18 (acol to acol + 17). A column whose
            ' header is not found in the source is left blank rather than keeping old data.
            curSheet.Range(curSheet.Cells(arow, acol), curSheet.Cells(arow + 2000, acol + 17)).ClearContents()

            ' Stops at the first source row whose column 1 is blank after trimming, so a gap in
            ' column 1 ends the copy even if rows follow it.
            Do Until Trim(oldSheet.Cells(i, j).Value) = ""

                ' The first four columns are copied by position. The columns after them are found
                ' by header name.
                curSheet.Cells(arow, acol).Value = oldSheet.Cells(i, j).Value
                curSheet.Cells(arow, acol + 1).Value = oldSheet.Cells(i, j + 1).Value
                curSheet.Cells(arow, acol + 2).Value = oldSheet.Cells(i, j + 2).Value
                curSheet.Cells(arow, acol + 3).Value = oldSheet.Cells(i, j + 3).Value


                ' Each search below scans header row 2 from column j + 4 = 5 through column 55 (kk
                ' from 0 to 50). The first header holding the keyword, compared
                ' case-insensitively, picks the source column. For example, "Temperature" in
                ' column 7 gives kk = 2, and cell (i, 7) goes to target column 5. When no header
                ' matches, the target cell stays cleared.
                Dim kk As Integer = 0
                Do
                    ' The match is a substring test, so a header such as "Air Temp." also counts.
                    ' If two headers contain the keyword, the leftmost one wins.
                    If InStr(1, oldSheet.Cells(2, j + 4 + kk).Value, "Temp", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 4).Value = oldSheet.Cells(i, j + 4 + kk).Value
                        Exit Do
                    End If
                    kk = kk + 1
                Loop While kk <= 50

                Dim kk1 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + 4 + kk1).Value, "Solar", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 5).Value = oldSheet.Cells(i, j + 4 + kk1).Value
                        Exit Do
                    End If
                    kk1 = kk1 + 1
                Loop While kk1 <= 50

                Dim kk2 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + 4 + kk2).Value, "Gust", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 6).Value = oldSheet.Cells(i, j + 4 + kk2).Value
                        Exit Do
                    End If
                    kk2 = kk2 + 1
                Loop While kk2 <= 50

                Dim kk3 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + 4 + kk3).Value, "Pressure", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 7).Value = oldSheet.Cells(i, j + 4 + kk3).Value
                        Exit Do
                    End If
                    kk3 = kk3 + 1
                Loop While kk3 <= 50

                Dim kk4 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + 4 + kk4).Value, "Humid", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 8).Value = oldSheet.Cells(i, j + 4 + kk4).Value
                        Exit Do
                    End If
                    kk4 = kk4 + 1
                Loop While kk4 <= 50

                Dim kk5 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + 4 + kk5).Value, "Incli", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 9).Value = oldSheet.Cells(i, j + 4 + kk5).Value
                        Exit Do
                    End If
                    kk5 = kk5 + 1
                Loop While kk5 <= 50

                Dim kk6 As Integer = 0
                Do
                    ' Any header containing "Power" matches, so the leftmost such column is taken.
                    If InStr(1, oldSheet.Cells(2, j + 4 + kk6).Value, "Power", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 10).Value = oldSheet.Cells(i, j + 4 + kk6).Value
                        Exit Do
                    End If
                    kk6 = kk6 + 1
                Loop While kk6 <= 50

                Dim kk7 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + 4 + kk7).Value, "RPM", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 11).Value = oldSheet.Cells(i, j + 4 + kk7).Value
                        Exit Do
                    End If
                    kk7 = kk7 + 1
                Loop While kk7 <= 50

                Dim kk8 As Integer = 0
                Do
                    ' Each signal keyword includes its letter, so "Signal A", "Signal B" and
                    ' "Signal C" pick different columns.
                    If InStr(1, oldSheet.Cells(2, j + 4 + kk8).Value, "Signal A", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 12).Value = oldSheet.Cells(i, j + 4 + kk8).Value
                        Exit Do
                    End If
                    kk8 = kk8 + 1
                Loop While kk8 <= 50

                Dim kk9 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + 4 + kk9).Value, "Signal B", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 13).Value = oldSheet.Cells(i, j + 4 + kk9).Value
                        Exit Do
                    End If
                    kk9 = kk9 + 1
                Loop While kk9 <= 50

                Dim kk10 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + 4 + kk10).Value, "Signal C", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 14).Value = oldSheet.Cells(i, j + 4 + kk10).Value
                        Exit Do
                    End If
                    kk10 = kk10 + 1
                Loop While kk10 <= 50

                Dim kk11 As Integer = 0
                Do
                    ' "Time" is also found inside longer headers, so the leftmost header holding
                    ' it is used.
                    If InStr(1, oldSheet.Cells(2, j + 4 + kk11).Value, "Time", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 15).Value = oldSheet.Cells(i, j + 4 + kk11).Value
                        Exit Do
                    End If
                    kk11 = kk11 + 1
                Loop While kk11 <= 50

                Dim kk12 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + 4 + kk12).Value, "Date", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 16).Value = oldSheet.Cells(i, j + 4 + kk12).Value
                        Exit Do
                    End If
                    kk12 = kk12 + 1
                Loop While kk12 <= 50

                Dim kk13 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + 4 + kk13).Value, "Lines", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 17).Value = oldSheet.Cells(i, j + 4 + kk13).Value
                        Exit Do
                    End If
                    kk13 = kk13 + 1
                Loop While kk13 <= 50

                ' The header scans are repeated for every data row. They always give the same
                ' columns, because row 2 does not change.
                i = i + 1
                arow = arow + 1
            Loop

            ' Second pass over the same data rows, copying per-row correction factors. Their
            ' headers are searched in row 2 from column 10 (j) through column 60.
            i = 3
            j = 10

            arow = 3
            acol = 23

            ' Clears target rows 3 to 305 in columns 23 to 48 (acol to acol + 25).
            curSheet.Range(curSheet.Cells(arow, acol), curSheet.Cells(arow + 302, acol + 25)).ClearContents()

            ' Ends on the same condition as the first pass, a blank column 1, so both passes cover
            ' the same number of rows.
            Do Until Trim(oldSheet.Cells(i, 1).Value) = ""

                Dim kk As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + kk).Value, "Speed MULT", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol).Value = oldSheet.Cells(i, j + kk).Value
                        Exit Do
                    End If
                    kk = kk + 1
                Loop While kk <= 50

                Dim kk1 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + kk1).Value, "Speed OFF", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 1).Value = oldSheet.Cells(i, j + kk1).Value
                        Exit Do
                    End If
                    kk1 = kk1 + 1
                Loop While kk1 <= 50

                Dim kk2 As Integer = 0
                Do
                    ' Direction headers must contain both "Dir" and "MULT", so any spelling that
                    ' holds both words matches. And evaluates both InStr calls every time.
                    If InStr(1, oldSheet.Cells(2, j + kk2).Value, "Dir", CompareMethod.Text) <> 0 And InStr(1, oldSheet.Cells(2, j + kk2).Value, "MULT", CompareMethod.Text) <> 0 Then
                        curSheet.Cells(arow, acol + 2).Value = oldSheet.Cells(i, j + kk2).Value
                        Exit Do
                    End If
                    kk2 = kk2 + 1
                Loop While kk2 <= 50

                Dim kk3 As Integer = 0
                Do
                    ' As above, but the header must contain both "Dir" and "OFFSET".
                    If InStr(1, oldSheet.Cells(2, j + kk3).Value, "Dir", CompareMethod.Text) <> 0 And InStr(1, oldSheet.Cells(2, j + kk3).Value, "OFFSET", CompareMethod.Text) <> 0 Then
                        curSheet.Cells(arow, acol + 3).Value = oldSheet.Cells(i, j + kk3).Value
                        Exit Do
                    End If
                    kk3 = kk3 + 1
                Loop While kk3 <= 50

                Dim kk4 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + kk4).Value, "Temperature MULT", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 4).Value = oldSheet.Cells(i, j + kk4).Value
                        Exit Do
                    End If
                    kk4 = kk4 + 1
                Loop While kk4 <= 50

                Dim kk5 As Integer = 0
                Do
                    ' The shorter key "ture OFFSET" still matches a header such as "Temperature
                    ' OFFSET", because the test is a case-insensitive substring search.
                    If InStr(1, oldSheet.Cells(2, j + kk5).Value, "ture OFFSET", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 5).Value = oldSheet.Cells(i, j + kk5).Value
                        Exit Do
                    End If
                    kk5 = kk5 + 1
                Loop While kk5 <= 50

                Dim kk6 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + kk6).Value, "Radiation MULT", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 6).Value = oldSheet.Cells(i, j + kk6).Value
                        Exit Do
                    End If
                    kk6 = kk6 + 1
                Loop While kk6 <= 50

                Dim kk7 As Integer = 0
                Do
                    ' This key needs the abbreviated text "Sol. Rad. OFFSET" in the header,
                    ' whereas the multiplier above needs "Radiation MULT".
                    If InStr(1, oldSheet.Cells(2, j + kk7).Value, "Sol. Rad. OFFSET", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 7).Value = oldSheet.Cells(i, j + kk7).Value
                        Exit Do
                    End If
                    kk7 = kk7 + 1
                Loop While kk7 <= 50

                Dim kk8 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + kk8).Value, "Pressure MULT", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 8).Value = oldSheet.Cells(i, j + kk8).Value
                        Exit Do
                    End If
                    kk8 = kk8 + 1
                Loop While kk8 <= 50

                Dim kk9 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + kk9).Value, "Pressure OFFSET", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 9).Value = oldSheet.Cells(i, j + kk9).Value
                        Exit Do
                    End If
                    kk9 = kk9 + 1
                Loop While kk9 <= 50

                Dim kk10 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + kk10).Value, "Humidity MULT", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 10).Value = oldSheet.Cells(i, j + kk10).Value
                        Exit Do
                    End If
                    kk10 = kk10 + 1
                Loop While kk10 <= 50

                Dim kk11 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + kk11).Value, "Humidity OFFSET", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 11).Value = oldSheet.Cells(i, j + kk11).Value
                        Exit Do
                    End If
                    kk11 = kk11 + 1
                Loop While kk11 <= 50

                Dim kk12 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + kk12).Value, "Inclination MULT", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 12).Value = oldSheet.Cells(i, j + kk12).Value
                        Exit Do
                    End If
                    kk12 = kk12 + 1
                Loop While kk12 <= 50

                Dim kk13 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + kk13).Value, "Inclination OFFSET", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 13).Value = oldSheet.Cells(i, j + kk13).Value
                        Exit Do
                    End If
                    kk13 = kk13 + 1
                Loop While kk13 <= 50

                Dim kk14 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + kk14).Value, "Power MULT", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 14).Value = oldSheet.Cells(i, j + kk14).Value
                        Exit Do
                    End If
                    kk14 = kk14 + 1
                Loop While kk14 <= 50

                Dim kk15 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + kk15).Value, "Power OFFSET", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 15).Value = oldSheet.Cells(i, j + kk15).Value
                        Exit Do
                    End If
                    kk15 = kk15 + 1
                Loop While kk15 <= 50

                Dim kk16 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + kk16).Value, "RPM MULT", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 16).Value = oldSheet.Cells(i, j + kk16).Value
                        Exit Do
                    End If
                    kk16 = kk16 + 1
                Loop While kk16 <= 50

                Dim kk17 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + kk17).Value, "RPM OFFSET", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 17).Value = oldSheet.Cells(i, j + kk17).Value
                        Exit Do
                    End If
                    kk17 = kk17 + 1
                Loop While kk17 <= 50

                Dim kk18 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + kk18).Value, "Signal A MULT", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 18).Value = oldSheet.Cells(i, j + kk18).Value
                        Exit Do
                    End If
                    kk18 = kk18 + 1
                Loop While kk18 <= 50

                Dim kk19 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + kk19).Value, "Signal A OFFSET", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 19).Value = oldSheet.Cells(i, j + kk19).Value
                        Exit Do
                    End If
                    kk19 = kk19 + 1
                Loop While kk19 <= 50

                Dim kk20 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + kk20).Value, "Signal B MULT", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 20).Value = oldSheet.Cells(i, j + kk20).Value
                        Exit Do
                    End If
                    kk20 = kk20 + 1
                Loop While kk20 <= 50

                Dim kk21 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + kk21).Value, "Signal B OFFSET", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 21).Value = oldSheet.Cells(i, j + kk21).Value
                        Exit Do
                    End If
                    kk21 = kk21 + 1
                Loop While kk21 <= 50

                Dim kk22 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + kk22).Value, "Signal C MULT", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 22).Value = oldSheet.Cells(i, j + kk22).Value
                        Exit Do
                    End If
                    kk22 = kk22 + 1
                Loop While kk22 <= 50

                Dim kk23 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + kk23).Value, "Signal C OFFSET", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 23).Value = oldSheet.Cells(i, j + kk23).Value
                        Exit Do
                    End If
                    kk23 = kk23 + 1
                Loop While kk23 <= 50

                Dim kk24 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + kk24).Value, "Time MULT", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 24).Value = oldSheet.Cells(i, j + kk24).Value
                        Exit Do
                    End If
                    kk24 = kk24 + 1
                Loop While kk24 <= 50

                Dim kk25 As Integer = 0
                Do
                    If InStr(1, oldSheet.Cells(2, j + kk25).Value, "Time OFFSET", CompareMethod.Text) Then
                        curSheet.Cells(arow, acol + 25).Value = oldSheet.Cells(i, j + kk25).Value
                        Exit Do
                    End If
                    kk25 = kk25 + 1
                Loop While kk25 <= 50

                ' Moves to the next data row; target rows stay aligned with source rows.
                i = i + 1
                arow = arow + 1
            Loop

            'Import Location

            i = 3
            ' Location settings. In each search, a label is looked for in source row i from column
            ' 9 through column 59, and the cell just right of the label (j + kk + 1) is copied
            ' into target column 21 (acol + 1) of the same row.
            j = 9

            arow = 3
            acol = 20

            ' Clears target rows 3 to 38 in column 21, which covers every row written below, the
            ' last being row 37.
            curSheet.Range(curSheet.Cells(arow, acol + 1), curSheet.Cells(arow + 35, acol + 1)).ClearContents()

            Dim kk00 As Integer = 0
            Do
                ' Either of two label texts is accepted for the title row. A blank label cell
                ' gives InStr 0 and is skipped.
                If InStr(1, oldSheet.Cells(i, j + kk00).Value, "Title1", CompareMethod.Text) <> 0 Or InStr(1, oldSheet.Cells(i, j + kk00).Value, "Location - title", CompareMethod.Text) <> 0 Then
                    curSheet.Cells(arow, acol + 1).Value = oldSheet.Cells(i, j + kk00 + 1).Value
                    Exit Do
                End If
                kk00 = kk00 + 1
            Loop While kk00 <= 50

            ' i and arow always step together, so source and target rows stay equal. The rows
            ' visited are 3, 4, 6, 7, 9, 10, 14, 15, 18, 19, 22, 25, 26, 29, 30, 31, 34 and 37.
            i = i + 1
            arow = arow + 1

            Dim kk01 As Integer = 0
            Do
                If InStr(1, oldSheet.Cells(i, j + kk01).Value, "Title2", CompareMethod.Text) <> 0 Or InStr(1, oldSheet.Cells(i, j + kk01).Value, "Coordinates", CompareMethod.Text) <> 0 Then
                    curSheet.Cells(arow, acol + 1).Value = oldSheet.Cells(i, j + kk01 + 1).Value
                    Exit Do
                End If
                kk01 = kk01 + 1
            Loop While kk01 <= 50

            i = i + 2
            arow = arow + 2

            Dim kk02 As Integer = 0
            Do
                ' Only the label's own row is searched, so a label that sits on another row in the
                ' source is not found, and target column 21 stays blank for that row.
                If InStr(1, oldSheet.Cells(i, j + kk02).Value, "Start", CompareMethod.Text) Then
                    curSheet.Cells(arow, acol + 1).Value = oldSheet.Cells(i, j + kk02 + 1).Value
                    Exit Do
                End If
                kk02 = kk02 + 1
            Loop While kk02 <= 50

            i = i + 1
            arow = arow + 1

            Dim kk03 As Integer = 0
            Do
                If InStr(1, oldSheet.Cells(i, j + kk03).Value, "End", CompareMethod.Text) Then
                    curSheet.Cells(arow, acol + 1).Value = oldSheet.Cells(i, j + kk03 + 1).Value
                    Exit Do
                End If
                kk03 = kk03 + 1
            Loop While kk03 <= 50

            i = i + 2
            arow = arow + 2

            Dim kk04 As Integer = 0
            Do
                If InStr(1, oldSheet.Cells(i, j + kk04).Value, "Minutes", CompareMethod.Text) Then
                    curSheet.Cells(arow, acol + 1).Value = oldSheet.Cells(i, j + kk04 + 1).Value
                    Exit Do
                End If
                kk04 = kk04 + 1
            Loop While kk04 <= 50

            i = i + 1
            arow = arow + 1


            Dim kk05 As Integer = 0
            Do
                If InStr(1, oldSheet.Cells(i, j + kk05).Value, "calm", CompareMethod.Text) Then
                    curSheet.Cells(arow, acol + 1).Value = oldSheet.Cells(i, j + kk05 + 1).Value
                    Exit Do
                End If
                kk05 = kk05 + 1
            Loop While kk05 <= 50

            i = i + 4
            arow = arow + 4

            Dim kk06 As Integer = 0
            Do
                If InStr(1, oldSheet.Cells(i, j + kk06).Value, "Ground", CompareMethod.Text) Then
                    curSheet.Cells(arow, acol + 1).Value = oldSheet.Cells(i, j + kk06 + 1).Value
                    Exit Do
                End If
                kk06 = kk06 + 1
            Loop While kk06 <= 50

            i = i + 1
            arow = arow + 1


            Dim kk07 As Integer = 0
            Do
                If InStr(1, oldSheet.Cells(i, j + kk07).Value, "Sea", CompareMethod.Text) Then
                    curSheet.Cells(arow, acol + 1).Value = oldSheet.Cells(i, j + kk07 + 1).Value
                    Exit Do
                End If
                kk07 = kk07 + 1
            Loop While kk07 <= 50

            i = i + 3
            arow = arow + 3


            Dim kk08 As Integer = 0
            Do
                If InStr(1, oldSheet.Cells(i, j + kk08).Value, "wind speed", CompareMethod.Text) Then
                    curSheet.Cells(arow, acol + 1).Value = oldSheet.Cells(i, j + kk08 + 1).Value
                    Exit Do
                End If
                kk08 = kk08 + 1
            Loop While kk08 <= 50

            i = i + 1
            arow = arow + 1

            Dim kk09 As Integer = 0
            Do
                If InStr(1, oldSheet.Cells(i, j + kk09).Value, "bin width", CompareMethod.Text) Then
                    curSheet.Cells(arow, acol + 1).Value = oldSheet.Cells(i, j + kk09 + 1).Value
                    Exit Do
                End If
                kk09 = kk09 + 1
            Loop While kk09 <= 50

            i = i + 3
            arow = arow + 3

            Dim kk010 As Integer = 0
            Do
                If InStr(1, oldSheet.Cells(i, j + kk010).Value, "coef", CompareMethod.Text) Then
                    curSheet.Cells(arow, acol + 1).Value = oldSheet.Cells(i, j + kk010 + 1).Value
                    Exit Do
                End If
                kk010 = kk010 + 1
            Loop While kk010 <= 50

            i = i + 3
            arow = arow + 3

            Dim kk011 As Integer = 0
            Do
                ' "low" is a substring test, so a label such as "Lower limit" matches too.
                If InStr(1, oldSheet.Cells(i, j + kk011).Value, "low", CompareMethod.Text) Then
                    curSheet.Cells(arow, acol + 1).Value = oldSheet.Cells(i, j + kk011 + 1).Value

                    ' The copied value is read back from the target. If it is blank, 4 is written
                    ' instead. This default applies only when the label was found.
                    If Trim(curSheet.Cells(arow, acol + 1).Value) = "" Then
                        curSheet.Cells(arow, acol + 1).Value = 4
                    End If
                    Exit Do
                End If
                kk011 = kk011 + 1
            Loop While kk011 <= 50

            i = i + 1
            arow = arow + 1

            Dim kk012 As Integer = 0
            Do
                If InStr(1, oldSheet.Cells(i, j + kk012).Value, "high", CompareMethod.Text) Then
                    curSheet.Cells(arow, acol + 1).Value = oldSheet.Cells(i, j + kk012 + 1).Value

                    ' Same pattern as the low value, but the default is 16.
                    If Trim(curSheet.Cells(arow, acol + 1).Value) = "" Then
                        curSheet.Cells(arow, acol + 1).Value = 16
                    End If
                    Exit Do
                End If
                kk012 = kk012 + 1
            Loop While kk012 <= 50

            i = i + 3
            arow = arow + 3

            Dim kk013 As Integer = 0
            Do
                If InStr(1, oldSheet.Cells(i, j + kk013).Value, "Umean", CompareMethod.Text) Then
                    curSheet.Cells(arow, acol + 1).Value = oldSheet.Cells(i, j + kk013 + 1).Value
                    Exit Do
                End If
                kk013 = kk013 + 1
            Loop While kk013 <= 50

            i = i + 1
            arow = arow + 1

            Dim kk014 As Integer = 0
            Do
                If InStr(1, oldSheet.Cells(i, j + kk014).Value, "max", CompareMethod.Text) Then
                    curSheet.Cells(arow, acol + 1).Value = oldSheet.Cells(i, j + kk014 + 1).Value
                    Exit Do
                End If
                kk014 = kk014 + 1
            Loop While kk014 <= 50

            i = i + 1
            arow = arow + 1

            Dim kk015 As Integer = 0
            Do
                ' Row 31 is reached by stepping +1 twice from row 29.
                If InStr(1, oldSheet.Cells(i, j + kk015).Value, "bits", CompareMethod.Text) Then
                    curSheet.Cells(arow, acol + 1).Value = oldSheet.Cells(i, j + kk015 + 1).Value
                    Exit Do
                End If
                kk015 = kk015 + 1
            Loop While kk015 <= 50

            i = i + 3
            arow = arow + 3

            Dim kk016 As Integer = 0
            Do
                If InStr(1, oldSheet.Cells(i, j + kk016).Value, "Correlation", CompareMethod.Text) Then
                    curSheet.Cells(arow, acol + 1).Value = oldSheet.Cells(i, j + kk016 + 1).Value
                    Exit Do
                End If
                kk016 = kk016 + 1
            Loop While kk016 <= 50

            i = i + 3
            arow = arow + 3

            Dim kk017 As Integer = 0
            Do
                If InStr(1, oldSheet.Cells(i, j + kk017).Value, "file name", CompareMethod.Text) Then
                    curSheet.Cells(arow, acol + 1).Value = oldSheet.Cells(i, j + kk017 + 1).Value
                    Exit Do
                End If
                kk017 = kk017 + 1
            Loop While kk017 <= 50


            ' Import Density

            i = 1
            ' Density block. It is copied only when source cell (1, 30) contains "ensity", which
            ' matches "Density" or "density".
            j = 30

            arow = 1
            acol = 51

            If InStr(1, oldSheet.Cells(i, j).Value, "ensity", CompareMethod.Text) Then
                ' One range assignment copies source rows 3 to 17 of column 31 into target rows 3
                ' to 17 of column 52 (acol + 1), which is 15 cells in all.
                curSheet.Range(curSheet.Cells(arow + 2, acol + 1), curSheet.Cells(arow + 16, acol + 1)).Value = oldSheet.Range(oldSheet.Cells(i + 2, j + 1), oldSheet.Cells(i + 16, j + 1)).Value
                ' A single value is copied by fixed position, from source column 28 to target
                ' column 49 of row 11.
                curSheet.Cells(11, 49).Value = oldSheet.Cells(11, 28).Value

            End If

            ' Advanced Switch to Air Density Formula

            i = 1
            j = 54

            arow = 1
            acol = 54

            ' When source cell (1, 54) contains "Advanced", a block of 68 rows by 2 columns (rows
            ' 1 to 68, columns 54 and 55) is copied to the same place in the target.
            If InStr(1, oldSheet.Cells(i, j).Value, "Advanced", CompareMethod.Text) Then
                curSheet.Range(curSheet.Cells(arow, acol), curSheet.Cells(arow + 67, acol + 1)).Value = oldSheet.Range(oldSheet.Cells(i, j), oldSheet.Cells(i + 67, j + 1)).Value
            End If

            ' Number of sectors

            i = 1
            arow = 1

            j = 11
            acol = 20

            Dim kk020 As Integer = 0
            Do
                ' Row 1 is scanned from column 11 through 61. The label cell itself, not its
                ' right-hand neighbour, is copied to target (1, 20).
                If InStr(1, oldSheet.Cells(i, j + kk020).Value, "Regist", CompareMethod.Text) Then
                    curSheet.Cells(arow, acol).Value = oldSheet.Cells(i, j + kk020).Value
                    Exit Do
                End If
                kk020 = kk020 + 1
            Loop While kk020 <= 50


            ' Any exception while reading the sector count is reported in a message, and the
            ' import carries on with the next block.
            Try

                i = 11
                arow = 11

                j = 19
                acol = 49

                Dim kk21 As Integer = 0
                Do
                    ' The scan of row 11 covers columns 19 to 48 only, and stops before reading
                    ' column 49.
                    If j + kk21 = 49 Then
                        Exit Do
                    End If
                    ' tempChar keeps the last value read. If no numeric cell is found, it holds
                    ' the value of column 48, and the fallback below runs only when that value is
                    ' blank.
                    tempChar = oldSheet.Cells(i, j + kk21).Value
                    ' The first non-blank numeric cell wins, and its value is converted with Val
                    ' into target (11, 21).
                    If tempChar <> "" And IsNumeric(tempChar) Then
                        curSheet.Cells(arow, 21).Value = Val(tempChar)
                        Exit Do
                    End If
                    kk21 = kk21 + 1
                Loop While kk21 <= 50

                ' Fallback: row 2 is scanned from column 18 through 68, and the first numeric cell
                ' holds a code that is turned into the count written to target (11, 21).
                If tempChar = "" Then
                    i = 2
                    j = 18

                    Dim kk24 As Integer = 0
                    Do
                        tempChar = oldSheet.Cells(i, j + kk24).Value
                        If tempChar <> "" And IsNumeric(tempChar) Then
                            ' Example: a code of 2 writes 12. Codes 3 and every other number both
                            ' write 16.
                            If Val(tempChar) = 1 Then
                                curSheet.Cells(arow, 21).Value = 8
                            ElseIf Val(tempChar) = 2 Then
                                curSheet.Cells(arow, 21).Value = 12
                            ElseIf Val(tempChar) = 3 Then
                                curSheet.Cells(arow, 21).Value = 16
                            Else
                                curSheet.Cells(arow, 21).Value = 16
                            End If
                            Exit Do
                        End If
                        kk24 = kk24 + 1
                    Loop While kk24 <= 50
                End If
            Catch ex As Exception
                MsgBox("Failed to import the Number of sectors. Please import manually.")
            End Try

            'wind cos phi, sin phi

            i = 6
            arow = 6

            j = 18
            acol = 49

            ' Row 6 is scanned from column 18 through 68, and the first numeric cell whose value
            ' is 1 or 2 is copied to target (6, 49). Other numbers are passed over. If none
            ' matches, the target cell is left unchanged.
            Dim kk26 As Integer = 0
            Do
                If IsNumeric(oldSheet.Cells(i, j + kk26).Value) Then
                    If Val(oldSheet.Cells(i, j + kk26).Value) = 1 Or Val(oldSheet.Cells(i, j + kk26).Value) = 2 Then
                        curSheet.Cells(arow, acol).Value = oldSheet.Cells(i, j + kk26).Value
                        Exit Do
                    End If
                End If
                kk26 = kk26 + 1
            Loop While kk26 <= 50

            ' Both references are released, and the later blocks look up their sheets again from
            ' scratch.
            curSheet = Nothing
            oldSheet = Nothing

        End If


        ' Now importing the WindCorr sheet
        If (importWindCorr) Then

            ' A missing WindCorr sheet in either workbook closes the source and returns. The
            ' PowerCurve block, the reactivation of the target and the final success message are
            ' then all skipped.
            Try
                curSheet = CType(oxl.Workbooks(NewWindRoseFile).Worksheets("WindCorr"), Excel.Worksheet)
                oldSheet = CType(oxl.Workbooks(WindRoseFile).Worksheets("WindCorr"), Excel.Worksheet)

                ' Copies rows 1 to 18 of column 1 by position in one range assignment.
                curSheet.Range(curSheet.Cells(1, 1), curSheet.Cells(18, 1)).Value = oldSheet.Range(oldSheet.Cells(1, 1), oldSheet.Cells(18, 1)).Value

            Catch ex As Exception
                MsgBox("The WindCorr Sheet was NOT found !", MsgBoxStyle.Information)
                oxl.Workbooks(WindRoseFile).Close(False)
                Exit Sub
            End Try

            curSheet = Nothing
            oldSheet = Nothing
        End If

        ' Now importing the PowerCurve sheet
        If (importPowerCurve) Then

            ' As for WindCorr: if either workbook lacks the PowerCurve sheet, the source is closed
            ' and the method returns, keeping the values already written.
            Try
                ' The source is looked up by its reduced file name, which works only because the
                ' path was stripped earlier.
                curSheet = CType(oxl.Workbooks(NewWindRoseFile).Worksheets("PowerCurve"), Excel.Worksheet)
                oldSheet = CType(oxl.Workbooks(WindRoseFile).Worksheets("PowerCurve"), Excel.Worksheet)
            Catch ex As Exception
                MsgBox("The PowerCurve Sheet was NOT found !", MsgBoxStyle.Information)
                oxl.Workbooks(WindRoseFile).Close(False)
                Exit Sub
            End Try

            ' "control" in source cell (3, 1) or (3, 3) marks a source layout one row shorter than
            ' the target. In that case the rows are shifted down by one while copying, and target
            ' row 3 is rebuilt.
            If InStr(1, LCase(oldSheet.Cells(3, 1).Value), "control", CompareMethod.Text) > 0 Or InStr(1, LCase(oldSheet.Cells(3, 3).Value), "control", CompareMethod.Text) > 0 Then
                ' Rows 1 and 2, columns 1 to 256, are copied unchanged.
                curSheet.Range(curSheet.Cells(1, 1), curSheet.Cells(2, 256)).Value = oldSheet.Range(oldSheet.Cells(1, 1), oldSheet.Cells(2, 256)).Value
                ' Source rows 3 to 103 land on target rows 4 to 104, so each row moves down by one
                ' and target row 3 is left free.
                curSheet.Range(curSheet.Cells(4, 1), curSheet.Cells(104, 256)).Value = oldSheet.Range(oldSheet.Cells(3, 1), oldSheet.Cells(103, 256)).Value

                ' Columns are visited in pairs. For example, ik = 5 gives i = 10, so column 9 gets
                ' the label and column 10 is blanked. In all, 128 pairs cover columns 1 to 256.
                For ik As Integer = 1 To 128
                    Dim i As Integer = 2 * ik
                    curSheet.Cells(3, i - 1).Value = "diameter(m):"
                    curSheet.Cells(3, i).Value = ""

                    ' tempVar, which earlier held a character position, is reused here for the
                    ' control text that was shifted into target row 4.
                    tempVar = curSheet.Cells(4, i).Value
                    If InStr(1, tempVar, "stall", CompareMethod.Text) = 0 And InStr(1, tempVar, "pitch", CompareMethod.Text) = 0 Then
                        ' Row 4 of the even column names no control type, so the code in the odd
                        ' column of source row 104 sets it: 1 writes "stall" and 2 writes "pitch"
                        ' into row 4 of the even column. Any other code leaves the copied value.
                        If oldSheet.Cells(104, i - 1).Value = 1 Then curSheet.Cells(4, i).Value = "stall"
                        If oldSheet.Cells(104, i - 1).Value = 2 Then curSheet.Cells(4, i).Value = "pitch"
                    End If

                Next

            Else
                ' Same layout in both workbooks: rows 1 to 105, columns 1 to 256, are copied by
                ' position.
                curSheet.Range(curSheet.Cells(1, 1), curSheet.Cells(105, 256)).Value = oldSheet.Range(oldSheet.Cells(1, 1), oldSheet.Cells(105, 256)).Value
            End If

            curSheet = Nothing
            oldSheet = Nothing

        End If


        ' The source is closed without saving only at this point, so the workbook stays open
        ' through all the chosen blocks.
        oxl.Workbooks(WindRoseFile).Close(False)
        ' Reactivates the target, because opening the source had made the source the active
        ' workbook.
        oxl.Workbooks(NewWindRoseFile).Activate()

        ' The elevation is read through Correlate.Value, which needs Excel's separators.
        SetWorkingFolder(oxl)
        ' Runs after the source is closed and the target is active again, so any work it does on
        ' the active workbook applies to the target.
        PowerCurveCopy()

        ' The same message is shown whatever boxes were ticked, even when none were, as long as no
        ' block exited early.
        MsgBox("Import Successful!" & vbCrLf & vbCrLf & _
               "**ATTENTION**" & vbCrLf & vbCrLf & _
               "Re-run WindRose to update the results," & vbCrLf & _
               "since ONLY the input settings were imported," & vbCrLf & _
               "NOT the results.", _
                                  MsgBoxStyle.Information)
    End Sub


End Class
