' Stand-in for Excel's object model (Excel cannot be had here): the application, its workbooks and the active sheet.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Public Class _Application
        Friend ReadOnly Books As Workbooks, Win As Window
        Friend ActiveBook As Workbook, Clip As Range

        Friend Sub New()
            Books = New Workbooks With {.App = Me} : Win = New Window With {.App = Me}
        End Sub
        Friend Function Book() As Workbook
            If ActiveBook Is Nothing Then Throw Xl.Err("No workbook is open.")
            Return ActiveBook
        End Function
        Friend Function Sheet() As Worksheet
            Return Book().Active
        End Function

        Public ReadOnly Property Workbooks As Workbooks
            Get
                Return Books
            End Get
        End Property
        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return ActiveBook
            End Get
        End Property
        Public ReadOnly Property ActiveWindow As Window
            Get
                Return If(ActiveBook Is Nothing, Nothing, Win)
            End Get
        End Property
        Public ReadOnly Property Worksheets As Sheets
            Get
                Return Book().Worksheets
            End Get
        End Property
        Public ReadOnly Property Sheets As Sheets
            Get
                Return Book().Sheets
            End Get
        End Property
        Public ReadOnly Property Cells As Range
            Get
                Return Sheet().Cells
            End Get
        End Property
        ' On the active sheet, or on the sheet of Cell1 when that is a Range.
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim r = TryCast(Cell1, Range)
                Return If(r Is Nothing, Sheet(), r.Sheet).Range(Cell1, Cell2)
            End Get
        End Property

        Public Property StatusBar As Object = False
        Public Property DisplayAlerts As Boolean = True
        Public ReadOnly Property Version As String
            Get
                ' Always reports "16.0" here, whatever is running; Excel returns the version of
                ' the running application.
                Return "16.0"
            End Get
        End Property

        ' An unknown reference throws a plain Exception (its message does not start with "Exception").
        Public Sub [Goto](Optional Reference As Object = Nothing, Optional Scroll As Object = Nothing)
            Dim r = TryCast(Reference, Range)
            If r Is Nothing AndAlso TypeOf Reference Is String AndAlso ActiveBook IsNot Nothing Then
                Try
                    r = ActiveBook.Resolve(CStr(Reference), ActiveBook.Active)
                Catch
                End Try
            End If
            If r Is Nothing Then Throw New Exception("Reference isn't valid.")
            r.Activate()
        End Sub

        ' Separators from the current culture.
        Public ReadOnly Property International(Index As Object) As Object
            Get
                ' Follows the current culture only and gives Nothing for any other index; Excel
                ' reports its own separator settings and answers many more indexes.
                Dim c = Globalization.CultureInfo.CurrentCulture
                Select Case CInt(Index)
                    Case XlApplicationInternational.xlDecimalSeparator : Return c.NumberFormat.NumberDecimalSeparator
                    Case XlApplicationInternational.xlThousandsSeparator : Return c.NumberFormat.NumberGroupSeparator
                    Case XlApplicationInternational.xlListSeparator : Return c.TextInfo.ListSeparator
                End Select
                Return Nothing
            End Get
        End Property
    End Class

    Public Class Application
        Inherits _Application
        Public Sub New()
        End Sub
    End Class

    Public Class Workbooks
        Friend App As _Application, L As New List(Of Workbook), Seq As Integer

        ' By name (with or without extension, case-insensitive) or 1-based position; a missing one throws.
        Default Public ReadOnly Property Item(Index As Object) As Workbook
            Get
                Dim b As Workbook
                If TypeOf Index Is String Then
                    Dim s = CStr(Index)
                    b = L.Find(Function(x) String.Equals(x.Name, s, StringComparison.OrdinalIgnoreCase) OrElse
                                           String.Equals(IO.Path.GetFileNameWithoutExtension(x.Name), s, StringComparison.OrdinalIgnoreCase))
                Else
                    b = If(CInt(Index) >= 1 AndAlso CInt(Index) <= L.Count, L(CInt(Index) - 1), Nothing)
                End If
                If b Is Nothing Then Throw Xl.Err("Invalid index.")
                Return b
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property
        ' Opens an .xlsx (or returns it if already open) and makes it active.
        Public Function Open(Filename As String, Optional UpdateLinks As Object = Nothing, Optional [ReadOnly] As Object = Nothing) As Workbook
            ' UpdateLinks and ReadOnly are ignored here, so a file is never opened read-only and
            ' links are never updated; Excel honours both.
            Dim f = IO.Path.GetFullPath(Filename)
            Dim b = L.Find(Function(x) String.Equals(x.FullName, f, StringComparison.OrdinalIgnoreCase))
            If b Is Nothing Then
                If Not IO.File.Exists(f) Then Throw Xl.Err("'" & Filename & "' could not be found.")
                b = New Workbook : b.Init(App, New XLWorkbook(f), f, IO.Path.GetFileName(f)) : L.Add(b)
            End If
            b.Activate() : Return b
        End Function
        ' A new workbook "BookN" with one sheet "Sheet1", made active.
        Public Function Add(Optional Template As Object = Nothing) As Workbook
            ' Template is ignored here and the new book always gets the single sheet "Sheet1";
            ' Excel builds the book from a given template.
            Dim x As New XLWorkbook()
            x.Worksheets.Add("Sheet1")
            Seq += 1
            Dim b As New Workbook : b.Init(App, x, Nothing, "Book" & Seq) : L.Add(b)
            b.Activate() : Return b
        End Function
    End Class
End Namespace
