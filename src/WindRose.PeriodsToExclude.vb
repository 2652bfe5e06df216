' Builds and validates a two-column table of time periods to exclude on the "Input" worksheet and
' saves the valid periods to PeriodsToExclude.txt in the working directory. The table is laid out
' and cleared only when its title cell is missing. The rows are then read from the top until the
' first blank FROM cell. Work goes through module-level state (oxl, rng, tempChar, tempVar1,
' tempVar2, WrkDir, InputTable6Col0), and the caller learns of bad input through the ByRef flag.
Partial Module WindRose


    ''' <summary>
    ''' NeedToExit is reset to False before reading and set to True only when a row fails
    ''' validation, so the caller should check it after the call.
    ''' </summary>
    Public Sub ReadTableWithPeriodsToExclude(ByRef NeedToExit As Boolean)

        Dim InputSheet As Object
        Dim iPeriod As Integer

        'Check if it has previously excluded periods 
        tempChar = CStr(oxl.Worksheets("Input").Cells(1, InputTable6Col0).Value)
        ' The table is built and cleared only when row 1 of the table column lacks the title, so
        ' periods already entered under an existing title survive.
        If tempChar <> "Time Periods to Exclude" Then
            ' Erase Previously selected Input Periods
            'Format Table with Periods to Exclude 
            InputSheet = oxl.Worksheets("Input")
            With InputSheet
                ' The block spans sheet rows 1 to 301: a title row, a FROM/TO row, then data rows
                ' starting at row 3.
                rng = .Range(.Cells(1, InputTable6Col0), .Cells(3 * 100 + 1, InputTable6Col0 + 1))
                With rng
                    .Borders.LineStyle = Excel.XlLineStyle.xlDouble
                    .Borders.Weight = Excel.XlBorderWeight.xlThick
                    .Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = Excel.XlLineStyle.xlLineStyleNone
                    .Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = Excel.XlLineStyle.xlLineStyleNone
                    .Font.Size = 8
                    .Interior.ColorIndex = oxl.Worksheets("Input").Cells(3, 1).Interior.ColorIndex
                    .Columns(1).ColumnWidth = 12
                    .Columns(2).ColumnWidth = 12
                    ' Setting Value to an empty string clears every cell in the block.
                    .Value = ""
                    .NumberFormat = "m/d/yyyy hh:mm"
                    .Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Black)
                    .Font.Bold = False
                    .Cells(1, 1).Interior.ColorIndex = oxl.Worksheets("Input").Cells(1, 1).Interior.ColorIndex
                    .Cells(1, 1).Font.Bold = True
                    .Cells(1, 1).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.White)
                End With
                ' The title and FROM/TO rows copy the fill and font of cell A1 on Input,
                ' overriding the plain styling just applied.
                rng = .Range(.Cells(1, InputTable6Col0), .Cells(2, InputTable6Col0 + 1))
                With rng
                    .Interior.ColorIndex = oxl.Worksheets("Input").Cells(1, 1).Interior.ColorIndex
                    With .Font
                        .Size = oxl.Worksheets("Input").Cells(1, 1).Font.Size
                        .Bold = oxl.Worksheets("Input").Cells(1, 1).Font.Bold
                        .Color = oxl.Worksheets("Input").Cells(1, 1).Font.Color
                    End With
                    .Cells(1, 1).Value = "Time Periods to Exclude"
                    .Cells(1, 2).Value = ""

                    .Cells(2, 1).Value = "FROM"
                    .Cells(2, 2).Value = "TO"

                    .Cells(2, 1).Font.Size = 8
                    .Cells(2, 2).Font.Size = 8

                End With
            End With

        End If

        NeedToExit = False

        ' Save Input Values to the input value file
        FileOpen(100, WrkDir & "PeriodsToExclude.txt", OpenMode.Output)

        ' WriteLine encloses each string in double quotes in the file.
        WriteLine(100, "Exclude data in between time periods (including both limits):")
        WriteLine(100, "dd/MM/yyyy HH:mm:ss - dd/MM/yyyy HH:mm:ss")

        InputSheet = oxl.Worksheets("Input")
        rng = InputSheet.Range(InputSheet.Cells(1, InputTable6Col0), InputSheet.Cells(3 * 100 + 1, InputTable6Col0 + 1))

        With rng
            ' Data starts at row 3, so iPeriod runs over rows 3 to 300; row 301 of the formatted
            ' range is never read.
            For iPeriod = 1 To 100 * 3 - 2

                ' Loop index 1 reads sheet row 3, the first data row under FROM/TO.
                tempVar1 = .Cells(iPeriod + 2, 1).value
                tempVar2 = .Cells(iPeriod + 2, 2).value

                ' A blank FROM ends the list, so rows below a gap are ignored. For example, if
                ' rows 3 and 4 are filled and row 5 is blank, two periods are written.
                If Trim(tempVar1) = "" Then
                    ' End in an empty cell the date is not a date
                    Exit For

                ElseIf IsDate(tempVar1) = False Then
                    NeedToExit = True

                    MsgBox("The value: " & tempVar1 & " is NOT a valid date", MsgBoxStyle.Critical)
                    oxl.Worksheets("Input").Activate()
                    ' oxl.Cells points at the active sheet, so Input must be activated first; row
                    ' 1 + iPeriod + 1 is the sheet row of the faulty entry.
                    oxl.Cells(1 + iPeriod + 1, InputTable6Col0).Activate()
                    Exit For

                ElseIf IsDate(tempVar2) = False Then
                    NeedToExit = True

                    MsgBox("The value: " & tempVar2 & " is NOT a valid date", MsgBoxStyle.Critical)
                    oxl.Worksheets("Input").Activate()
                    oxl.Cells(1 + iPeriod + 1, InputTable6Col0 + 1).Activate()
                    Exit For

                ElseIf tempVar2 <= tempVar1 Then
                    NeedToExit = True

                    MsgBox("Check the dates to exclude.", MsgBoxStyle.Critical)
                    oxl.Worksheets("Input").Activate()
                    oxl.Cells(1 + iPeriod + 1, InputTable6Col0).Activate()
                    Exit For
                End If
                ' Dates are written day-first, matching the second header line, and each valid row
                ' is written before the next one is checked. Rows that passed before a failing row
                ' stay in the file.
                WriteLine(100, Format(tempVar1, "dd/MM/yyyy HH:mm:ss") & " - " & Format(tempVar2, "dd/MM/yyyy HH:mm:ss"))
            Next iPeriod
        End With
        ' This line is reached both at the normal end and after any Exit For, so the file is
        ' closed on validation failures too.
        FileClose(100)

    End Sub


End Module
