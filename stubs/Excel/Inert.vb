' Stand-in for Excel's object model (Excel cannot be had here): inert chart and format objects that keep what is set.
Imports System.Dynamic
Imports System.Reflection

Namespace Microsoft.Office.Interop.Excel
    ' Late-bound members not declared by a subclass are created on first get and keep what is set.
    ' A member called with arguments is a collection indexed by them (SeriesCollection(1), Axes(xlValue, xlSecondary)).
    Public Class Inert
        Inherits DynamicObject
        Friend ReadOnly P As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly Items As New List(Of Inert)
        Friend Parent As Inert, Kind As String, Seq As Integer

        Friend Sub New(Optional kind As String = "", Optional parent As Inert = Nothing)
            Me.Kind = kind : Me.Parent = parent
        End Sub

        ' Members a subclass declares are left to the ordinary binder.
        Private Function Own(name As String) As Boolean
            Return Me.GetType().GetMember(name, BindingFlags.IgnoreCase Or BindingFlags.Public Or BindingFlags.Instance).Length > 0
        End Function

        Friend Function GetV(name As String) As Object
            Dim v As Object = Nothing
            If P.TryGetValue(name, v) Then Return v
            v = Dflt(name.ToUpperInvariant())
            If v Is Nothing Then v = New Inert(name, Me) : P(name) = v
            Return v
        End Function

        ' Plain defaults for values read before the code sets them; sizes come from the enclosing chart object.
        Private Function Dflt(n As String) As Object
            Select Case n
                Case "WIDTH", "HEIGHT"
                    If Kind = "ChartObject" Then Return If(n = "WIDTH", 360.0, 216.0)
                    Dim a = Parent
                    While a IsNot Nothing AndAlso a.Kind <> "ChartObject" : a = a.Parent : End While
                    Return If(a Is Nothing, 0.0, a.GetV(n))
                Case "TOP", "LEFT", "COLOR", "MAXIMUMSCALE", "MINIMUMSCALE", "MAJORUNIT", "MINORUNIT" : Return 0.0
                Case "BOLD", "SUPERSCRIPT" : Return False
                Case "SIZE" : Return 10.0
                Case "COLORINDEX" : Return -4105
                Case "NAME", "TEXT", "CAPTION" : Return ""
                Case "COUNT" : Return Items.Count
            End Select
            Return Nothing
        End Function

        Private Shared Function Key(a As Object()) As String
            Return "#" & String.Join(",", a.Select(Function(x) CStr(x)))
        End Function

        ' Item by position (created up to it), by name (found or added) or by a key of several indices.
        Friend Function Item(a As Object()) As Object
            a = a.Where(AddressOf Xl.Given).Select(Function(x) If(TypeOf x Is [Enum], CObj(CInt(x)), x)).ToArray()
            If a.Length = 1 AndAlso TypeOf a(0) Is String Then
                Dim s = CStr(a(0))
                ' A name not yet present adds a new item here; Excel raises an error for a
                ' collection item that does not exist.
                Return If(Items.Find(Function(i) String.Equals(CStr(i.GetV("Name")), s, StringComparison.OrdinalIgnoreCase)), NewItem(s))
            End If
            If Kind = "Axes" AndAlso a.Length = 1 Then a = {a(0), 1}
            If a.Length = 1 AndAlso CInt(a(0)) >= 1 Then
                ' A position beyond the count creates the missing items here, so Item(3) on an
                ' empty collection makes three; Excel raises an error instead.
                While Items.Count < CInt(a(0)) : NewItem(Nothing) : End While
                Return Items(CInt(a(0)) - 1)
            End If
            Dim v As Object = Nothing
            If Not P.TryGetValue(Key(a), v) Then v = New Inert(Kind & "()", Me) : P(Key(a)) = v
            Return v
        End Function

        Friend Function NewItem(name As String, Optional src As Inert = Nothing) As Inert
            Dim i = If(src IsNot Nothing, src.Clone(Me), New Inert(If(Kind = "ChartObjects", "ChartObject", Kind & "()"), Me))
            Seq += 1
            If name Is Nothing Then
                Select Case Kind
                    Case "ChartObjects" : name = "Chart " & Seq
                    Case "DropDowns" : name = "Drop Down " & Seq
                    Case "TextBoxes" : name = "TextBox " & Seq
                End Select
            End If
            If name IsNot Nothing Then i.P("Name") = name
            Items.Add(i) : Return i
        End Function

        Friend Function Clone(parent As Inert) As Inert
            Dim c As New Inert(Kind, parent) With {.Seq = Seq}
            For Each e In P : c.P(e.Key) = If(TypeOf e.Value Is Inert, DirectCast(e.Value, Inert).Clone(c), e.Value) : Next
            For Each i In Items : c.Items.Add(i.Clone(c)) : Next
            Return c
        End Function

        Friend Function Invoke(name As String, a As Object(), names As IList(Of String)) As Object
            Select Case name.ToUpperInvariant()
                Case "DELETE"
                    If Parent IsNot Nothing AndAlso Not Parent.Items.Remove(Me) Then
                        For Each k In Parent.P.Where(Function(e) e.Value Is Me).Select(Function(e) e.Key).ToList() : Parent.P.Remove(k) : Next
                    End If
                    Return True
                Case "DUPLICATE" : Return If(Parent Is Nothing, Clone(Nothing), Parent.NewItem(Nothing, Me))
                Case "NEWSERIES" : Return NewItem(Nothing)
                Case "ITEM" : Return Item(a)
                Case "ADD"
                    ' ChartObjects.Add(Left, Top, Width, Height); other collections keep named arguments (Trendlines.Add(Type:=...)).
                    Dim i = NewItem(Nothing), np = a.Length - names.Count
                    ' Positional arguments of Add on any collection but ChartObjects are dropped
                    ' here, whereas Excel applies them, as with the Type of Trendlines.Add.
                    For j = 0 To a.Length - 1
                        If j >= np Then
                            i.P(names(j - np)) = a(j)
                        ElseIf Kind = "ChartObjects" AndAlso j < 4 Then
                            i.P({"Left", "Top", "Width", "Height"}(j)) = CDbl(a(j))
                        End If
                    Next
                    Return i
            End Select
            If a.Length = 0 Then Return GetV(name)
            Dim c = TryCast(GetV(name), Inert)
            Return If(c Is Nothing, GetV(name), c.Item(a))
        End Function

        ''' <summary>
        ''' Any member name not declared by a subclass, even one Excel lacks, yields a value here
        ''' instead of the error Excel raises for an unknown member.
        ''' </summary>
        Public Overrides Function TryGetMember(b As GetMemberBinder, ByRef r As Object) As Boolean
            If Own(b.Name) Then Return False
            r = Invoke(b.Name, {}, {}) : Return True
        End Function
        Public Overrides Function TryInvokeMember(b As InvokeMemberBinder, a() As Object, ByRef r As Object) As Boolean
            If Own(b.Name) Then Return False
            r = Invoke(b.Name, a, b.CallInfo.ArgumentNames) : Return True
        End Function
        Public Overrides Function TrySetMember(b As SetMemberBinder, v As Object) As Boolean
            If Own(b.Name) Then Return False
            If TypeOf v Is Drawing.Color Then Throw New InvalidCastException("Excel takes a colour as a number")
            P(b.Name) = v : Return True
        End Function
        Public Overrides Function TryGetIndex(b As GetIndexBinder, a() As Object, ByRef r As Object) As Boolean
            If Own("Item") Then Return False
            If Not P.TryGetValue(Key(a), r) Then r = Item(a)
            Return True
        End Function
        Public Overrides Function TrySetIndex(b As SetIndexBinder, a() As Object, v As Object) As Boolean
            If Own("Item") Then Return False
            P(Key(a)) = v : Return True
        End Function
    End Class

    ' Colors are Excel's numbers (ColorTranslator.ToOle, palette indexes): a Drawing.Color fails, as in Excel.
    Public Class Font
        Inherits Inert
        Public Property Bold As Object = False
        Public Property Color As Double = 0
        Public Property Size As Object = 11.0
    End Class

    Public Class Interior
        Inherits Inert
        Public Property Color As Double = 16777215
        Public Property ColorIndex As Integer = XlColorIndex.xlColorIndexNone
    End Class

    Public Class Border
        Inherits Inert
        Public Property LineStyle As Object = XlLineStyle.xlLineStyleNone
        Public Property Weight As Object = XlBorderWeight.xlThin
        Public Property ColorIndex As Object = XlColorIndex.xlColorIndexAutomatic
    End Class

    ' Setting LineStyle or Weight on the collection sets every edge and inside line.
    Public Class Borders
        Inherits Inert
        Private ReadOnly B As New Dictionary(Of Integer, Border)
        Default Public ReadOnly Property Item(Index As XlBordersIndex) As Border
            Get
                Dim x As Border = Nothing
                If Not B.TryGetValue(Index, x) Then x = New Border : B(Index) = x
                Return x
            End Get
        End Property
        Public Property LineStyle As Object
            Get
                Return Item(XlBordersIndex.xlEdgeLeft).LineStyle
            End Get
            Set(v As Object)
                For i = XlBordersIndex.xlEdgeLeft To XlBordersIndex.xlInsideHorizontal : Item(i).LineStyle = v : Next
            End Set
        End Property
        Public Property Weight As Object
            Get
                Return Item(XlBordersIndex.xlEdgeLeft).Weight
            End Get
            Set(v As Object)
                For i = XlBordersIndex.xlEdgeLeft To XlBordersIndex.xlInsideHorizontal : Item(i).Weight = v : Next
            End Set
        End Property
    End Class

    Public Class PageSetup
        Inherits Inert
        ''' <summary>
        ''' These values are only kept and never reach the sheet's page setup or printing, unlike
        ''' Excel's PageSetup.
        ''' </summary>
        Public Property Zoom As Object = 100
        Public Property FitToPagesWide As Object = 1
        Public Property FitToPagesTall As Object = 1
        Public Property CenterHorizontally As Boolean
        Public Property CenterVertically As Boolean
        Public Property Orientation As XlPageOrientation = XlPageOrientation.xlPortrait
    End Class

    ' The window shows the active sheet; its gridline switch is the sheet's.
    Public Class Window
        Inherits Inert
        Friend App As _Application
        Public Property DisplayGridlines As Boolean
            Get
                Return App.Sheet().XS.ShowGridLines
            End Get
            Set(v As Boolean)
                App.Sheet().XS.ShowGridLines = v
            End Set
        End Property
    End Class
End Namespace
