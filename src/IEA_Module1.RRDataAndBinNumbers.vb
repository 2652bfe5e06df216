' Reads a delimited measurement text file into the shared MyData and MyTitles arrays, writes it to
' Sheet1 of the given workbook, then assigns each row its wind speed, direction, hour and
' turbulence bin numbers. ReadRRData sets np, nc and MyData, and DefNumXXXBin reads all three, so
' ReadRRData must run first. Each of the two date and time field pairs in a line becomes one OLE
' Automation date value, so a row has two fewer values than fields. Bin numbers are 1-based and
' are stored per row in the module-level num*bin arrays, next to the bin edge arrays that define
' them.
Option Strict Off
Option Explicit On

Imports AddinExpress.MSO
Imports Microsoft.Office.Interop
Imports System.Math
Imports Microsoft.Office.Core

Imports System.IO
Imports System.Windows.Forms


Partial Module IEA_Module1


    Public Sub ReadRRData(ByVal oxl As Object)
        Dim i, j, k As Integer
        Dim Delimiters(1) As String
        Delimiters(0) = " " ' Splitting character
        Delimiters(1) = vbTab
        Dim Text As String
        Dim S As String
        Dim DataLine As String
        Dim DateSerial2 As Date
        Dim TimeSerial1 As Date
        Dim x() As String
        Dim LineNumberTitle As Integer
        Dim LineNo As Long
        LineNumberTitle = 14

        nc = DateTime2ColNumber

        MsgBox("Warning: Un-tested format for yet...")

        ' Go to Sheet1 and clear it
        With oxl.Worksheets("Sheet1")
            .activate()
            .cells.clear()
            .cells.delete()
        End With

        ' Read data file
        i = 0

        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(DataFile)

            ' Loop through the fields in the file. 
            ' If any lines are corrupt, report an error and continue parsing. 

            MyReader.TextFieldType = FileIO.FieldType.Delimited
            MyReader.HasFieldsEnclosedInQuotes = False
            MyReader.CommentTokens = New String() {"#", "!"}

            MyReader.TrimWhiteSpace = True

            While Not MyReader.EndOfData

                Try

                    ' LineNumber turns -1 once the last line is read, so it is taken before the read.
                    LineNo = MyReader.LineNumber + 1
                    DataLine = MyReader.ReadLine ' Read next line of data
                    x = DataLine.Split(Delimiters, StringSplitOptions.RemoveEmptyEntries)

                    ' Skips lines with fewer than DateTime2ColNumber + 2 fields. For example, with
                    ' DateTime2ColNumber = 3 a line needs at least 5 fields.
                    If UBound(x) - 1 < DateTime2ColNumber Then
                        ' skip this line
                    ElseIf LineNo < LineNumberTitle Then
                        ' skip these lines
                    ElseIf LineNo - 1 = LineNumberTitle Then 'Add Column names: the '-1' is required as startline is 1 and line number in NR_series starts from 0...
                        x = DataLine.Split(Delimiters, StringSplitOptions.RemoveEmptyEntries)
                        ' MyData is sized only here, so data rows can be stored only after the
                        ' title line has been read. It holds NPmax rows, and i is not checked
                        ' against that limit.
                        ReDim MyData(NPmax - 1, nc - 1)
                        ReDim MyTitles(nc - 1)
                        ' MyTitles(0) is left empty by this loop, and the field index runs one
                        ' ahead of k; column DateTime1ColNumber gets its title later on.
                        For k = 1 To nc - 1
                            MyTitles(k) = x(k + 1)
                        Next k
                    ElseIf LineNo - 1 >= LineNumberTitle Then
                        x = DataLine.Split(Delimiters, StringSplitOptions.RemoveEmptyEntries)
                        k = 0
                        ' Reads nc + 2 fields and writes nc values, because each date and time
                        ' pair gives one value. For example, nc = 5 reads fields 0 to 6.
                        For j = 0 To nc + 1 ' nc + 1 because the DATE and TIME columns are merged into one DateTime column
                            Text = x(j) ' Read next item         

                            ' The DateTime1 pair comes first, so the DateTime2 time sits one field later.
                            If j = DateTime1ColNumber - 1 Or j = DateTime2ColNumber Then
                                S = x(j + 1)
                                ' The first field of the pair is read as hh:mm:ss and the second
                                ' as dd/mm/yyyy, using fixed character positions.
                                TimeSerial1 = TimeSerial(Mid(Text, 1, 2), Mid(Text, 4, 2), Mid(Text, 7, 2))
                                DateSerial2 = DateSerial(Mid(S, 7, 4), Mid(S, 4, 2), Mid(S, 1, 2))
                                ' A time-only Date converts to just its day fraction, so 12:00:00
                                ' on 05/03/2020 gives the day serial plus 0.5.
                                MyData(i, k) = DateSerial2.ToOADate + TimeSerial1.ToOADate
                                k = k + 1
                            ElseIf j = DateTime1ColNumber Or j = DateTime2ColNumber + 1 Then
                                ' Nothing
                            Else
                                ' Only MalformedLineException is caught below, so a non-numeric
                                ' field raises an exception that leaves this loop.
                                MyData(i, k) = CDbl(Text)
                                k = k + 1
                            End If


                        Next j
                        i = i + 1
                    Else 'title lines
                        ' nothing 
                    End If

                Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                    MsgBox("Line " & ex.Message & "is not valid and will be skipped.")
                End Try

            End While

            MsgBox(CStr(LineNo - 1) & " lines")
            MyReader.Close()
            MyReader.Dispose()

        End Using

        ' np counts the stored data rows and sets the row range for the sheet writes and for every
        ' array in DefNumXXXBin.
        np = i

        MsgBox(CStr(np) & " data (+ 1 title)")
        MsgBox(CStr(np) & " data (+ 1 title)")

        ' MyData has NPmax rows, but only its first np rows fit the target range, starting at row
        ' 2 under the titles.
        oxl.Worksheets("Sheet1").Range(oxl.Cells(2, 1), oxl.Cells(np + 1, nc)) = MyData
        oxl.Worksheets("Sheet1").Range(oxl.Cells(1, 1), oxl.Cells(1, nc)) = MyTitles

        ' Title
        oxl.Worksheets("Sheet1").Cells(1, DateTime1ColNumber) = "DateTime1"
        rng = oxl.Worksheets("Sheet1").Range(oxl.Cells(2, DateTime1ColNumber), _
                                    oxl.Cells(np + 1, DateTime1ColNumber))
        rng.NumberFormat = "d/M/yyyy HH:mm:ss" ' !!dd or m or mm or m or m or mm
        rng.Font.Color = ColorTranslator.ToOle(Color.Teal)

        oxl.Worksheets("Sheet1").Cells(1, DateTime2ColNumber) = "DateTime2"
        rng = oxl.Worksheets("Sheet1").Range(oxl.Cells(2, DateTime2ColNumber), _
                                    oxl.Cells(np + 1, DateTime2ColNumber))
        rng.NumberFormat = "d/M/yyyy HH:mm:ss" ' dd or m or mm or m or m or mm
        rng.Font.Color = ColorTranslator.ToOle(Color.Teal)

    End Sub

    Public Sub DefNumXXXBin()

        Dim i, j As Integer
        Dim di, TImeas As Double
        Dim DirIsValid As Boolean

        'U wind speed bins
        Ubins(0) = 0.0
        ' Bin edges are 0, then 3.75, then rise by du each step, so the first bin spans 0 to 3.75.
        Ubins(1) = 3.75
        For i = 2 To nUbins
            Ubins(i) = Ubins(i - 1) + du
        Next i
        ReDim numUbin(np - 1)
        For j = 0 To np - 1
            di = MyData(j, UrefColNumber - 1)
            For i = 0 To nUbins - 1
                ' Gives 1-based bin i + 1 for values in [Ubins(i), Ubins(i+1)); anything at or
                ' above the top edge goes to bin nUbins. For example, with du = 0.5, 4.0 falls in
                ' [3.75, 4.25) and gets bin 2. Negative speeds keep 0, which the check at the end
                ' reports.
                If di >= Ubins(i) And di < Ubins(i + 1) Then
                    numUbin(j) = i + 1
                    Exit For
                ElseIf di >= Ubins(nUbins) Then
                    numUbin(j) = nUbins
                End If
            Next i
        Next j

        'Direction bins
        If DIRrefColNumber > 0 Then
            Dim nth As Integer
            nth = WindRose.NT
            For i = 0 To nth
                ' With NT = 12 and DirWidth = 30, the edges are -15, 15, 45 and so on, and then
                ' wd(0) becomes 345. Each sector is then centred on a multiple of 30.
                wd(i) = -180.0 / WindRose.NT + i * DirWidth
            Next i
            wd(0) = wd(0) + 360.0F 'wd is assumed to be a 360 deg range vector
            ReDim numDIRbin(np - 1)
            For j = 0 To np - 1
                di = MyData(j, DIRrefColNumber - 1)
                For i = 0 To WindRose.NT - 1
                    If i = 0 Then 'first Quadrant
                        ' The first sector wraps through north, so it uses Or: 350 and 10 both get
                        ' bin 1.
                        If di >= wd(i) Or di < wd(i + 1) Then
                            numDIRbin(j) = i + 1
                            Exit For
                        End If
                    Else
                        If di >= wd(i) And di < wd(i + 1) Then
                            numDIRbin(j) = i + 1
                            Exit For
                        End If
                    End If
                Next i
            Next j

            'Valid direction filter
            ReDim IsValidDir(np - 1)
            ReDim DirOK(np - 1)
            For j = 0 To np - 1
                IsValidDir(j) = False
                DirIsValid = False
                ' tmp1 is module-level and is overwritten for every row.
                tmp1 = MyData(j, DIRrefColNumber - 1)
                ' Up to four enabled ranges are tried in order, and once one matches the later
                ' ones are not tested. A range with from > to wraps through 0, so from 300 to 60
                ' accepts values of 300 or more and values below 60.
                If Not DirIsValid And DirInclRange1 Then
                    If ValidDIRfrom1 > ValidDIRto1 Then
                        DirIsValid = tmp1 >= ValidDIRfrom1 Or tmp1 < ValidDIRto1
                    Else
                        DirIsValid = tmp1 >= ValidDIRfrom1 And tmp1 < ValidDIRto1
                    End If
                    If DirIsValid Then IsValidDir(j) = True
                End If

                If Not DirIsValid And DirInclRange2 Then
                    If ValidDIRfrom2 > ValidDIRto2 Then
                        DirIsValid = tmp1 >= ValidDIRfrom2 Or tmp1 < ValidDIRto2
                    Else
                        DirIsValid = tmp1 >= ValidDIRfrom2 And tmp1 < ValidDIRto2
                    End If
                    If DirIsValid Then IsValidDir(j) = True
                End If

                If Not DirIsValid And DirInclRange3 Then
                    If ValidDIRfrom3 > ValidDIRto3 Then
                        DirIsValid = tmp1 >= ValidDIRfrom3 Or tmp1 < ValidDIRto3
                    Else
                        DirIsValid = tmp1 >= ValidDIRfrom3 And tmp1 < ValidDIRto3
                    End If
                    If DirIsValid Then IsValidDir(j) = True
                End If

                If Not DirIsValid And DirInclRange4 Then
                    If ValidDIRfrom4 > ValidDIRto4 Then
                        DirIsValid = tmp1 >= ValidDIRfrom4 Or tmp1 < ValidDIRto4
                    Else
                        DirIsValid = tmp1 >= ValidDIRfrom4 And tmp1 < ValidDIRto4
                    End If
                    If DirIsValid Then IsValidDir(j) = True
                End If

                ' DirOK is a numeric 1/0 copy of IsValidDir.
                DirOK(j) = IIf(IsValidDir(j), 1.0F, 0.0F)
            Next j
        Else
            ' With no direction column, every row counts as valid.
            ReDim IsValidDir(np - 1), DirOK(np - 1)
            For j = 0 To np - 1
                IsValidDir(j) = True
                DirOK(j) = 1
            Next j
        End If


        ' HourBins
        ReDim numHourbin(np - 1)
        For j = 0 To np - 1
            ' Hour bins are 0 to 23 and are not 1-based, unlike the other bins.
            numHourbin(j) = Hour(Date.FromOADate(MyData(j, DateTime1ColNumber - 1)))
        Next j

        'TI bins
        If UsdvRefCupColNumber > 0 Then
            TIbins(0) = 0.0
            For i = 1 To nTIbins
                TIbins(i) = TIbins(i - 1) + dTI
            Next i
            ReDim numTIbin(np - 1)
            For j = 0 To np - 1
                ' TI is the speed standard deviation over the mean speed, for example 0.9 / 8 =
                ' 0.1125. A zero speed gives Infinity, which goes to the last bin, while 0 / 0
                ' gives NaN, which matches no bin and keeps 0.
                TImeas = MyData(j, UsdvRefCupColNumber - 1) / MyData(j, UrefColNumber - 1)
                For i = 0 To nTIbins - 1
                    If TImeas >= TIbins(i) And TImeas < TIbins(i + 1) Then
                        numTIbin(j) = i + 1
                        Exit For
                    ElseIf TImeas >= TIbins(nTIbins) Then
                        numTIbin(j) = nTIbins
                    End If
                Next i
            Next j
        End If

        'shear exp bins
        ShExpbins(0) = -1.0
        ' Only the shear exponent edges are built here; rows get no shear bin in this method.
        For i = 1 To nShExpbins
            ShExpbins(i) = ShExpbins(i - 1) + dShExp
        Next i

        'Temp bins
        Tempbins(0) = -11.0
        ' The first temperature edge is -11, and the edges rise by dTemp.
        For i = 1 To nTempbins  ' additional temp bin for temps<t_min
            Tempbins(i) = Tempbins(i - 1) + dTemp
        Next i


        'Check
        For j = 0 To np - 1
            ' Reports rows whose speed bin is outside 1 to nUbins, such as rows left at 0. TI and
            ' direction bins are checked only when their columns are present, and hour bins are
            ' not checked.
            If numUbin(j) > nUbins Or numUbin(j) < 1 Then MsgBox("Invalid numUbin value=" & Str(numUbin(j)) & " at i=" & Str(j) & " with U=" & Str(MyData(j, UrefColNumber - 1)))
            If UsdvRefCupColNumber > 0 Then
                If numTIbin(j) > nTIbins Or numTIbin(j) < 1 Then MsgBox("Invalid numTIbin value=" & Str(numTIbin(j)) & " at i=" & Str(j))
            End If
            If DIRrefColNumber > 0 Then
                If numDIRbin(j) > WindRose.NT Or numDIRbin(j) < 1 Then MsgBox("Invalid numDIRbin value: " & Str(numDIRbin(j)) & " i=" & Str(j))
            End If
        Next j


    End Sub
End Module
