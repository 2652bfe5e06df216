' Stand-in for Excel's object model (Excel cannot be had here): worksheets over ClosedXML sheets, with inert charts and controls.
Imports System.Dynamic
Imports ClosedXML.Excel
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Excel
    ' Dynamic only so that late-bound "sheet.Range(a[, b]) = v" works: Mono's late binder then asks for a
    ' member "Range" without arguments (TryGetMember) and index-sets the answer. Everything else binds normally.
    Public Class _Worksheet
        Inherits DynamicObject
        Friend Book As Workbook, XS As IXLWorksheet
        Friend ReadOnly Fmt As New Dictionary(Of String, Inert)
        Friend ReadOnly Charts As New Inert("ChartObjects"), Drops As New Inert("DropDowns")
        Private ReadOnly mShapes As New Shapes With {.Sheet = Me}, mPage As New PageSetup

        Public Overrides Function TryGetMember(b As GetMemberBinder, ByRef r As Object) As Boolean
            If Not b.Name.Equals("Range", StringComparison.OrdinalIgnoreCase) Then Return False
            r = New RangeSetter With {.W = Me} : Return True
        End Function

        Public Property Name As String
            Get
                Return XS.Name
            End Get
            Set(v As String)
                XS.Name = v
            End Set
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, Xl.MaxR, Xl.MaxC)
            End Get
        End Property
        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Me, 1, 1, Xl.MaxR, Xl.MaxC, 1)
            End Get
        End Property
        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Me, 1, 1, Xl.MaxR, Xl.MaxC, 2)
            End Get
        End Property

        ' Range("A1"), Range("A1:B3"), Range(cell, cell), Range("Other!A1"), Range(name). Ranges of another sheet
        ' given as Cell1/Cell2 are taken by their coordinates.
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim a = Find(Cell1)
                If Not Xl.Given(Cell2) Then Return a
                Dim b = Find(Cell2)
                Return New Range(a.Sheet, Math.Min(a.R1, b.R1), Math.Min(a.C1, b.C1), Math.Max(a.R2, b.R2), Math.Max(a.C2, b.C2))
            End Get
        End Property
        Private Function Find(x As Object) As Range
            Dim r = TryCast(x, Range)
            If r IsNot Nothing Then Return New Range(Me, r.R1, r.C1, r.R2, r.C2)
            r = Book.Resolve(CStr(x), Me)
            If r Is Nothing Then Throw Xl.Err("Method 'Range' of object '_Worksheet' failed")
            Return r
        End Function

        Public Sub Activate()
            Book.Active = Me : Book.Activate()
        End Sub
        Public Sub Delete()
            Book.Remove(Me)
        End Sub
        ' Position within the workbook, as Excel counts it after the move.
        Public Sub Move(Optional Before As Object = Nothing, Optional After As Object = Nothing)
            Dim t = TryCast(If(Xl.Given(Before), Before, After), _Worksheet)
            If t Is Nothing OrElse t.Book IsNot Book Then Throw Xl.Err("Move method of Worksheet class failed")
            If t Is Me Then Return
            Dim p = t.XS.Position + If(Xl.Given(Before), 0, 1)
            XS.Position = If(p > XS.Position, p - 1, p)
        End Sub

        ' Chart objects and drop-downs are found by name (case-insensitive) or position, and added when missing.
        Public Function ChartObjects(Optional Index As Object = Nothing) As Object
            Return If(Xl.Given(Index), Charts.Item({Index}), Charts)
        End Function
        Public Function DropDowns(Optional Index As Object = Nothing) As Object
            Return If(Xl.Given(Index), Drops.Item({Index}), Drops)
        End Function
        Public ReadOnly Property Shapes As Shapes
            Get
                Return mShapes
            End Get
        End Property
        Public ReadOnly Property PageSetup As PageSetup
            Get
                Return mPage
            End Get
        End Property
        Public Property StandardWidth As Double
            Get
                Return XS.ColumnWidth
            End Get
            Set(v As Double)
                XS.ColumnWidth = v
            End Set
        End Property
    End Class

    Public Class Worksheet
        Inherits _Worksheet
        Friend Sub New(b As Workbook, x As IXLWorksheet)
            Book = b : XS = x
        End Sub
    End Class

    ' Pictures on a sheet: a record per picture, embedded in the saved workbook unless only linked.
    Public Class Shapes
        Implements IEnumerable
        Friend Sheet As _Worksheet, L As New List(Of Shape)
        Public Function AddPicture(Filename As String, LinkToFile As MsoTriState, SaveWithDocument As MsoTriState, Left As Single, Top As Single, Width As Single, Height As Single) As Shape
            Dim s As New Shape With {.Sheet = Me, .File = IO.Path.GetFullPath(Filename), .Left = Left, .Top = Top, .Width = Width, .Height = Height}
            If Not IO.File.Exists(s.File) Then Throw Xl.Err("The specified file wasn't found.")
            If SaveWithDocument <> MsoTriState.msoFalse Then
                s.Pic = Sheet.XS.AddPicture(s.File)
                If Width < 0 Then s.Width = s.Pic.Width * 0.75F
                If Height < 0 Then s.Height = s.Pic.Height * 0.75F
            End If
            L.Add(s) : Return s
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return L.GetEnumerator()
        End Function
        ' Before saving, embedded pictures take the shape's position and size (points -> pixels).
        Friend Sub Sync()
            For Each s In L.Where(Function(x) x.Pic IsNot Nothing)
                s.Pic.MoveTo(CInt(s.Left / 0.75), CInt(s.Top / 0.75)).WithSize(CInt(s.Width / 0.75), CInt(s.Height / 0.75))
            Next
        End Sub
    End Class

    Public Class Shape
        Inherits Inert
        Friend Sheet As Shapes, Pic As Drawings.IXLPicture
        Public Property Left As Single
        Public Property Top As Single
        Public Property Width As Single
        Public Property Height As Single
        Friend File As String
        ' Not in Excel's model: the picture file the shape was made from.
        Public ReadOnly Property Filename As String
            Get
                Return File
            End Get
        End Property
    End Class
End Namespace
