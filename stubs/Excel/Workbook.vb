' Stand-in for Excel's object model (Excel cannot be had here): workbooks kept as ClosedXML workbooks.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Public Class _Workbook
        Friend App As _Application, XB As XLWorkbook, File As String, mName As String
        Friend ReadOnly L As New List(Of Worksheet)
        Friend Active As Worksheet
        Private mSheets As Sheets, mNames As Names

        Friend Sub Init(app As _Application, x As XLWorkbook, file As String, name As String)
            Me.App = app : XB = x : Me.File = file : mName = name
            mSheets = New Sheets With {.Book = Me} : mNames = New Names With {.Book = Me}
            For Each s In x.Worksheets : L.Add(New Worksheet(Me, s)) : Next
            Active = If(L.Find(Function(w) w.XS.TabActive), Ordered().FirstOrDefault())
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return mName
            End Get
        End Property
        Public ReadOnly Property FullName As String
            Get
                Return If(File, mName)
            End Get
        End Property
        Public ReadOnly Property Worksheets As Sheets
            Get
                Return mSheets
            End Get
        End Property
        Public ReadOnly Property Sheets As Sheets
            Get
                Return mSheets
            End Get
        End Property
        Public ReadOnly Property Names As Names
            Get
                Return mNames
            End Get
        End Property

        Public Sub Activate()
            App.ActiveBook = DirectCast(Me, Workbook)
        End Sub
        ' Saves .xlsx (the extension is added when missing); the workbook then takes the new name.
        Public Sub SaveAs(Optional Filename As Object = Nothing, Optional FileFormat As Object = Nothing)
            ' FileFormat is ignored in this stub, so ClosedXML always writes the file as an xlsx
            ' workbook. Excel instead saves in the format that FileFormat names.
            Dim f = IO.Path.GetFullPath(CStr(Filename))
            If IO.Path.GetExtension(f) = "" Then f &= ".xlsx"
            For Each s In L : s.Shapes.Sync() : Next
            XB.SaveAs(f)
            File = f : mName = IO.Path.GetFileName(f)
        End Sub
        ''' <summary>
        ''' RouteWorkbook is ignored here. When SaveChanges is omitted, changes are dropped without
        ''' any prompt, unlike Excel, which asks the user whether to save a changed workbook while
        ''' alerts are shown.
        ''' </summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing, Optional RouteWorkbook As Object = Nothing)
            If Xl.Given(SaveChanges) AndAlso CBool(SaveChanges) Then
                SaveAs(If(Xl.Given(Filename), Filename, FullName))
            End If
            App.Books.L.Remove(DirectCast(Me, Workbook))
            If App.ActiveBook Is Me Then App.ActiveBook = App.Books.L.LastOrDefault()
            XB.Dispose()
        End Sub

        Friend Function Ordered() As List(Of Worksheet)
            Return L.OrderBy(Function(w) w.XS.Position).ToList()
        End Function
        Friend Function Find(name As String) As Worksheet
            Return L.Find(Function(w) String.Equals(w.XS.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
        ' Sheets by 1-based position or name (case-insensitive); a missing one throws, as in Excel.
        Friend Function Sheet(Index As Object) As Worksheet
            Dim w As Worksheet
            If TypeOf Index Is String Then
                w = Find(CStr(Index))
            Else
                Dim o = Ordered(), i = CInt(Index)
                w = If(i >= 1 AndAlso i <= o.Count, o(i - 1), Nothing)
            End If
            If w Is Nothing Then Throw Xl.Err("Invalid index.")
            Return w
        End Function
        Friend Function NewSheet(pos As Integer) As Worksheet
            Dim k = L.Count + 1
            While Find("Sheet" & k) IsNot Nothing : k += 1 : End While
            Dim w As New Worksheet(Me, XB.Worksheets.Add("Sheet" & k, pos))
            L.Add(w) : Return w
        End Function
        Friend Sub Remove(w As Worksheet)
            If L.Count = 1 Then Throw Xl.Err("A workbook must contain at least one visible worksheet.")
            Dim p = w.XS.Position
            w.XS.Delete() : L.Remove(w)
            If Active Is w Then Active = Ordered()(Math.Min(p, L.Count) - 1)
        End Sub

        ' An address ("A1:B2", "Sheet!A1", "'My sheet'!A1") or a defined name; Nothing when it is neither.
        Friend Function Resolve(s As String, dflt As _Worksheet) As Range
            s = s.Trim().TrimStart("="c)
            Dim ws = dflt, i = s.LastIndexOf("!"c)
            If i > 0 Then
                ws = Find(s.Substring(0, i).Trim("'"c))
                If ws Is Nothing Then Return Nothing
                s = s.Substring(i + 1)
            End If
            Dim a = Xl.Area(s)
            If a IsNot Nothing Then Return New Range(ws, a(0), a(1), a(2), a(3))
            Dim n As IXLDefinedName = Nothing
            If i > 0 OrElse Not XB.DefinedNames.TryGetValue(s, n) OrElse Not n.Ranges.Any() Then Return Nothing
            Dim r = n.Ranges.First(), f = r.RangeAddress.FirstAddress, t = r.RangeAddress.LastAddress
            Return New Range(Find(r.Worksheet.Name), f.RowNumber, f.ColumnNumber, t.RowNumber, t.ColumnNumber)
        End Function
    End Class

    Public Class Workbook
        Inherits _Workbook
        Friend Sub New()
        End Sub
    End Class

    Public Class Sheets
        Implements IEnumerable
        Friend Book As _Workbook
        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                Return Book.Sheet(Index)
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return Book.L.Count
            End Get
        End Property
        ' The new sheet goes before Before, after After, or before the active sheet, and becomes active.
        Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing, Optional Count As Object = Nothing, Optional [Type] As Object = Nothing) As Object
            ' The Type argument is ignored, so only worksheets are created, unlike Excel, which
            ' can add a chart or another sheet type through it.
            Dim t = TryCast(If(Xl.Given(Before), Before, If(Xl.Given(After), After, Nothing)), _Worksheet)
            Dim pos = If(t Is Nothing, If(Book.Active Is Nothing, 1, Book.Active.XS.Position), t.XS.Position + If(Xl.Given(Before), 0, 1))
            Dim w As Worksheet = Nothing
            For i = 1 To If(Xl.Given(Count), CInt(Count), 1) : w = Book.NewSheet(pos) : Next
            w.Activate() : Return w
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Book.Ordered().GetEnumerator()
        End Function
    End Class

    ' Defined names live in the ClosedXML workbook; adding an existing name replaces it.
    Public Class Names
        Friend Book As _Workbook
        ''' <summary>
        ''' Visible is ignored, and the result is an inert object holding only Name and RefersTo.
        ''' Excel instead can hide the name and returns a live Name object.
        ''' </summary>
        Public Function Add(Optional Name As Object = Nothing, Optional RefersTo As Object = Nothing, Optional Visible As Object = Nothing) As Object
            Dim n = CStr(Name), f = CStr(RefersTo).TrimStart("="c)
            If Book.XB.DefinedNames.Contains(n) Then Book.XB.DefinedNames.Delete(n)
            Book.XB.DefinedNames.Add(n, f)
            Dim r As New Inert("Name")
            r.P("Name") = n : r.P("RefersTo") = "=" & f
            Return r
        End Function
    End Class
End Namespace
