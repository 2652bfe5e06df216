' Reads a fixed-width text data file into the module-level arrays MyTitles and MyData, then writes
' them to Sheet1 of the Excel application passed in as a late-bound object. The header line is
' chosen from the file name, and lines above it are skipped; every later line becomes one row of
' doubles, with two date-time fields turned into Excel serial date-times. Afterwards it formats
' those two columns and adds a relative-error formula column two to the right of DateTime2. It
' then points the chart series on the Graphs sheet at the written ranges. DataFile, NPmax,
' MeasHeight and the column-number globals must be set before the call.
Option Compare Text
Imports Excel = Microsoft.Office.Interop.Excel
Imports VB = Microsoft.VisualBasic
Imports System.Drawing
Partial Module IEA_Module1

    Public Sub ReadSyncData(ByVal oxl As Object)
        Dim DM As String
        Dim Dateint As Date
        Dim Timeint As Date
        Dim DateTime1 As Date
        Dim DateTime2 As Date
        Dim DateTime3 As Date
        Dim j As Integer
        Dim i As Integer
        Dim fields() As String
        Dim currentField As String
        Dim ii As Integer
        Dim TitleLine As Integer

        ' Only the first nc = DateTime2ColNumber fields are stored, but widths cover five more;
        ' for example DateTime2ColNumber 10 gives 15 widths and 10 stored columns.
        DateTime3ColNumber = DateTime2ColNumber + 5

        TotalColumns = DateTime3ColNumber
        nc = DateTime2ColNumber
        ' Rows are sized by NPmax, so a file with more data lines than NPmax runs past the array
        ' bounds.
        ReDim MyData(NPmax - 1, nc - 1)
        ReDim MyTitles(nc - 1)

        Dim FieldWidths(TotalColumns - 1) As Integer
        For ii = 0 To TotalColumns - 1
            ' Date-time fields are 34 characters wide; every other field is 17.
            FieldWidths(ii) = IIf((ii = DateTime1ColNumber - 1) Or (ii = DateTime2ColNumber - 1) Or (ii = DateTime3ColNumber - 1), 34, 17)
        Next ii
        ' If the name holds both words, "export" wins because it is tested last; if it holds
        ' neither, TitleLine stays 0, so every line is read as data and the titles stay empty.
        If InStr(LCase(DataFile), "sync") > 0 Then TitleLine = 11
        If InStr(LCase(DataFile), "export") > 0 Then TitleLine = 1


        MsgBox("Assuming that column names are in line No=" + Str(TitleLine))
        With oxl.Worksheets("Sheet1")
            .activate()
            .cells.clear
            .cells.delete
        End With
        i = 0

        Using parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(DataFile)
            With parser
                .TextFieldType = FileIO.FieldType.FixedWidth
                .SetFieldWidths(FieldWidths)
                .TrimWhiteSpace = True
                While Not .EndOfData
                    Try
                        ' LineNumber is the 1-based number of the line about to be read, so the
                        ' test is made before reading it.
                        If .LineNumber < TitleLine Then
                            DM = .ReadLine()
                        ElseIf .LineNumber = TitleLine Then
                            fields = .ReadFields()
                            For j = 0 To nc - 1 'this is titles
                                MyTitles(j) = fields(j)
                            Next j
                        Else
                            fields = .ReadFields()
                            j = 0
                            For ii = 0 To nc - 1
                                currentField = fields(ii)
                                If ii = DateTime1ColNumber - 1 Then
                                    ' Within a date-time field, hours, minutes and seconds sit at
                                    ' characters 1, 4 and 7, and day, month and year at 16, 19 and
                                    ' 22.
                                    Dateint = DateSerial(Mid(currentField, 22, 4), Mid(currentField, 19, 2), Mid(currentField, 16, 2))
                                    Timeint = TimeSerial(Mid(currentField, 1, 2), Mid(currentField, 4, 2), Mid(currentField, 7, 2))
                                    ' The date gives whole days and the time alone gives a
                                    ' fraction of a day, so 12:00:00 adds 0.5 to the date's
                                    ' serial.
                                    MyData(i, j) = Dateint.ToOADate + Timeint.ToOADate
                                    j = j + 1
                                ElseIf ii = DateTime2ColNumber - 1 Then
                                    Dateint = DateSerial(Mid(currentField, 22, 4), Mid(currentField, 19, 2), Mid(currentField, 16, 2))
                                    Timeint = TimeSerial(Mid(currentField, 1, 2), Mid(currentField, 4, 2), Mid(currentField, 7, 2))
                                    MyData(i, j) = Dateint.ToOADate + Timeint.ToOADate
                                    j = j + 1
                                Else
                                    ' A non-numeric field throws a cast error, which the Catch
                                    ' below does not handle.
                                    MyData(i, j) = CDbl(currentField)
                                    j = j + 1
                                End If
                            Next
                            ' i counts only stored data rows, so skipped and header lines leave no
                            ' gaps.
                            i = i + 1
                        End If
                    Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                        ' A malformed line does not advance i, and reading continues with the next
                        ' line.
                        MsgBox("Line " & ex.Message & "is not valid and will be skipped.")
                        ' The line is skipped and the read goes on with the next one.
                    End Try
                End While
                .Close()
                .Dispose()
            End With
        End Using

        np = i 'last used row
        MsgBox(CStr(np) + " data (+ 1 title)")
        ' Row 1 is kept for titles, so data fills rows 2 to np + 1; array rows beyond np fall
        ' outside the range.
        oxl.Worksheets("Sheet1").Range(oxl.Cells(2, 1), oxl.Cells(np + 1, nc)) = MyData

        oxl.Worksheets("Sheet1").Range(oxl.Cells(1, 1), oxl.Cells(1, nc)) = MyTitles
        oxl.Worksheets("Sheet1").Cells(1, DateTime1ColNumber) = "DateTime1"
        With oxl.Worksheets("Sheet1")
            rng = .Range(oxl.Cells(2, DateTime1ColNumber), oxl.Cells(np + 1, DateTime1ColNumber))
            ' The cells hold serial numbers, and this format shows them as date and time.
            rng.NumberFormat = "d/M/yyyy HH:mm:ss"
            rng.Font.Color = ColorTranslator.ToOle(Color.Teal)
        End With

        oxl.Worksheets("Sheet1").Cells(1, DateTime2ColNumber) = "DateTime2"
        With oxl.Worksheets("Sheet1")
            rng = .Range(oxl.Cells(2, DateTime2ColNumber), oxl.Cells(np + 1, DateTime2ColNumber))
            rng.NumberFormat = "d/M/yyyy HH:mm:ss"
            rng.Font.Color = ColorTranslator.ToOle(Color.Teal)
        End With

        'add error column (difference between ref and LIDAR)
        oxl.Worksheets("Sheet1").cells(1, DateTime2ColNumber + 2) = "(Ulidar-Ucup)/Ucup"

        With oxl.Worksheets("Sheet1")
            rng = .Range(oxl.Cells(2, DateTime2ColNumber + 2), oxl.Cells(np + 1, DateTime2ColNumber + 2))
            ' One formula is given to the whole range at once, built for row 2 from the reference
            ' and LIDAR speed columns.
            rng.Formula = "=(" + NumRC(2, UrefLidarColNumber) + "-" + NumRC(2, UrefColNumber) + ")/" + NumRC(2, UrefColNumber)

        End With


        'add the series of U
        oxl.Worksheets("Graphs").ChartObjects("IEC1").Chart.ChartTitle.Text = "Comparison Height: " + Str(MeasHeight) + "m"
        oxl.Worksheets("Graphs").ChartObjects("IEC2").Chart.ChartTitle.Text = "Comparison Height: " + Str(MeasHeight) + "m"

        ' Series 1 plots LIDAR speed against reference speed; series 2 plots the error column
        ' against the same reference speed.
        oxl.Worksheets("Graphs").ChartObjects("IEC1").Chart.SeriesCollection(1).XValues = "Sheet1" + "!" + NR(2, UrefColNumber, np + 1, UrefColNumber)
        oxl.Worksheets("Graphs").ChartObjects("IEC1").Chart.SeriesCollection(1).Values = "Sheet1" + "!" + NR(2, UrefLidarColNumber, np + 1, UrefLidarColNumber)

        oxl.Worksheets("Graphs").ChartObjects("IEC1").Chart.SeriesCollection(2).XValues = "Sheet1" + "!" + NR(2, UrefColNumber, np + 1, UrefColNumber)
        oxl.Worksheets("Graphs").ChartObjects("IEC1").Chart.SeriesCollection(2).Values = "Sheet1" + "!" + NR(2, DateTime2ColNumber + 2, np + 1, DateTime2ColNumber + 2)


        fields = Nothing
    End Sub
End Module
