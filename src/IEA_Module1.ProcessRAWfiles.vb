' Loads a tab-delimited station file into memory and copies it onto Sheet1 of the given Excel
' object. The first line becomes the column headings in row 1, and each later line becomes one
' data row from row 2 on.
Imports System.IO
Imports Microsoft.Office.Interop
Partial Module IEA_Module1

    Public Sub ProcessRAWfilesDev1(ByVal oxl As Object)
        Dim records As Integer, cellCount As Integer, iTotalRecords As Integer
        Dim aVectors(1000) As Date
        Dim aYears(1000, 18) As Single
        Dim aData(1000, 100)
        Dim covertData() As String
        Dim datatypes() As String

        records = 0

        Using MyReader As New FileIO.TextFieldParser("c:\temp\krekeza\STA\WT120806.sta")
            MyReader.TextFieldType = FileIO.FieldType.Delimited
            MyReader.SetDelimiters(vbTab)
            Dim currentRow As String()

            ' Loop through all fields in the file.
            ' If any lines are corrupt, report an error and continue parsing.
            While Not MyReader.EndOfData
                Try
                    ' Only the first line read is treated as the heading row. Every other line is
                    ' stored as data.
                    If MyReader.LineNumber = 1 Then
                        currentRow = MyReader.ReadFields
                        ' The array gets one more slot than there are heading fields.
                        ReDim datatypes(UBound(currentRow) + 1)
                        For cellCount = 0 To UBound(currentRow)
                            datatypes(cellCount) = currentRow(cellCount)
                        Next
                    Else
                        currentRow = MyReader.ReadFields
                        cellCount = 0
                        For Each currentField As String In currentRow
                            ' aData holds at most 1001 records of 101 fields each.
                            aData(records, cellCount) = currentField
                            cellCount = cellCount + 1
                        Next
                        ' The first field of each record must convert to a Date.
                        aVectors(records) = CDate(aData(records, 0))
                        records = records + 1
                    End If
                Catch ex As FileIO.MalformedLineException
                    MsgBox("Line " & ex.Message & "is not valid and will be skipped.")
                End Try
            End While
        End Using
        iTotalRecords = records
        MsgBox(records & " data (+ 1 title)")

        oxl.Worksheets("Sheet1").Range(oxl.Cells(1, 1), oxl.Cells(1, 18)) = datatypes
        ' The range starts at row 2, so with 5 records it covers rows 2 to 6, columns 1 to 18.
        oxl.Worksheets("Sheet1").Range(oxl.Cells(2, 1), oxl.Cells(iTotalRecords + 1, 18)) = aData

    End Sub

End Module
