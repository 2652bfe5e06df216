' Stand-in for Excel's object model (Excel cannot be had here): cell ranges, values and formulas kept in ClosedXML.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Public Class Range
        Friend ReadOnly Sheet As _Worksheet, R1 As Integer, C1 As Integer, R2 As Integer, C2 As Integer
        Friend ReadOnly Kind As Integer ' 0 cells, 1 rows, 2 columns: what a single index counts

        Friend Sub New(s As _Worksheet, ra As Integer, ca As Integer, rb As Integer, cb As Integer, Optional kind As Integer = 0)
            Sheet = s : R1 = Math.Min(ra, rb) : R2 = Math.Max(ra, rb) : C1 = Math.Min(ca, cb) : C2 = Math.Max(ca, cb) : Me.Kind = kind
            If R1 < 1 OrElse C1 < 1 OrElse R2 > MaxR OrElse C2 > MaxC Then Throw Xl.Err()
        End Sub

        Friend ReadOnly Property XR As IXLRange
            Get
                Return Sheet.XS.Range(R1, C1, R2, C2)
            End Get
        End Property
        Private ReadOnly Property First As IXLCell
            Get
                Return Sheet.XS.Cell(R1, C1)
            End Get
        End Property
        Private ReadOnly Property WholeRows As Boolean
            Get
                Return C1 = 1 AndAlso C2 = MaxC
            End Get
        End Property
        Private ReadOnly Property WholeCols As Boolean
            Get
                Return R1 = 1 AndAlso R2 = MaxR
            End Get
        End Property

        ' Cells(r, c) relative to this range; one index counts rows, columns or cells (across, then down); "3:5"/"B:D" spans.
        Default Public Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                If Xl.Given(ColumnIndex) Then
                    Dim r = R1 + CInt(RowIndex) - 1, c = C1 + CInt(ColumnIndex) - 1
                    Return New Range(Sheet, r, c, r, c)
                End If
                If TypeOf RowIndex Is String Then
                    Dim a = Xl.Area(CStr(RowIndex))
                    If a Is Nothing Then Throw Xl.Err()
                    If Kind = 1 Then Return New Range(Sheet, R1 + a(0) - 1, C1, R1 + a(2) - 1, C2, 1)
                    If Kind = 2 Then Return New Range(Sheet, R1, C1 + a(1) - 1, R2, C1 + a(3) - 1, 2)
                    Return New Range(Sheet, R1 + a(0) - 1, C1 + a(1) - 1, R1 + a(2) - 1, C1 + a(3) - 1)
                End If
                Dim n = CInt(RowIndex)
                If Kind = 1 Then Return New Range(Sheet, R1 + n - 1, C1, R1 + n - 1, C2, 1)
                If Kind = 2 Then Return New Range(Sheet, R1, C1 + n - 1, R2, C1 + n - 1, 2)
                Dim w = C2 - C1 + 1, rr = R1 + (n - 1) \ w, cc = C1 + (n - 1) Mod w
                Return New Range(Sheet, rr, cc, rr, cc)
            End Get
            Set(v As Object)
                DirectCast(Item(RowIndex, ColumnIndex), Range).Value = v
            End Set
        End Property

        ' One cell gives a scalar, several give a 1-based Object(,) like Excel's.
        Public Property Value(Optional RangeValueDataType As Object = Nothing) As Object
            Get
                ' RangeValueDataType is ignored here; Excel uses it to return other forms of the
                ' range's value.
                If R1 = R2 AndAlso C1 = C2 Then Return Xl.Read(First)
                Dim a = Array.CreateInstance(GetType(Object), {R2 - R1 + 1, C2 - C1 + 1}, {1, 1})
                For r = R1 To R2
                    For c = C1 To C2 : a.SetValue(Xl.Read(Sheet.XS.Cell(r, c)), r - R1 + 1, c - C1 + 1) : Next
                Next
                Return a
            End Get
            Set(v As Object)
                Fill(v, 0)
            End Set
        End Property

        Public Property Formula As Object
            Get
                Return Form(False)
            End Get
            Set(v As Object)
                Fill(v, 1)
            End Set
        End Property
        ''' <summary>
        ''' Same as Formula here, English A1 syntax both ways; Excel's FormulaLocal uses the user's
        ''' language for function names and separators.
        ''' </summary>
        Public Property FormulaLocal As Object
            Get
                Return Form(False)
            End Get
            Set(v As Object)
                Fill(v, 1)
            End Set
        End Property
        Public Property FormulaR1C1 As Object
            Get
                Return Form(True)
            End Get
            Set(v As Object)
                Fill(v, 2)
            End Set
        End Property
        ''' <summary>
        ''' Only the top-left cell is read, so a block gives one formula string here, while Excel's
        ''' Formula returns an array for a multi-cell range.
        ''' </summary>
        Private Function Form(r1c1 As Boolean) As Object
            Dim c = First
            If c.HasFormula Then Return "=" & If(r1c1, c.FormulaR1C1, c.FormulaA1)
            Dim v = Xl.Read(c)
            Return If(v Is Nothing, "", Convert.ToString(v, CultureInfo.InvariantCulture))
        End Function

        ' Writes a value or formula (mode 0/1/2 = value, A1, R1C1): scalars fill the range, arrays are laid out from
        ' the top-left (1-D as a row; a single row/column repeats; cells past the array's end get #N/A; extra elements are ignored).
        Friend Sub Fill(v As Object, mode As Integer)
            If TypeOf v Is Range Then v = DirectCast(v, Range).Value
            Dim a = TryCast(v, Array)
            If a Is Nothing Then
                Dim s = TryCast(v, String)
                If mode = 0 AndAlso (v Is Nothing OrElse TypeOf v Is DBNull OrElse "".Equals(s)) Then XR.Clear(XLClearOptions.Contents) : Return
                If mode = 1 AndAlso s IsNot Nothing AndAlso s.StartsWith("=") AndAlso (R1 <> R2 OrElse C1 <> C2) Then
                    ' A relative formula given to a block is adjusted cell by cell, as Excel does.
                    First.FormulaA1 = s.Substring(1)
                    v = "=" & First.FormulaR1C1 : mode = 2
                End If
                For r = R1 To R2
                    For c = C1 To C2 : Xl.Write(Sheet.XS.Cell(r, c), v, mode) : Next
                Next
                Return
            End If
            Dim n0 = a.GetLength(0), n1 = If(a.Rank = 2, a.GetLength(1), 1)
            For r = R1 To R2
                For c = C1 To C2
                    Dim i = If(n0 = 1 OrElse a.Rank = 1, 0, r - R1), j = If(a.Rank = 1, If(n0 = 1, 0, c - C1), If(n1 = 1, 0, c - C1))
                    Dim x As Object = Xl.NA
                    If a.Rank = 1 Then
                        If j < n0 Then x = a.GetValue(a.GetLowerBound(0) + j)
                    ElseIf i < n0 AndAlso j < n1 Then
                        x = a.GetValue(a.GetLowerBound(0) + i, a.GetLowerBound(1) + j)
                    End If
                    Xl.Write(Sheet.XS.Cell(r, c), x, mode)
                Next
            Next
        End Sub

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Sheet, R1, C1, R2, C2)
            End Get
        End Property
        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Sheet, R1, C1, R2, C2, 1)
            End Get
        End Property
        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Sheet, R1, C1, R2, C2, 2)
            End Get
        End Property
        Public ReadOnly Property EntireRow As Range
            Get
                Return New Range(Sheet, R1, 1, R2, MaxC, 1)
            End Get
        End Property
        Public ReadOnly Property EntireColumn As Range
            Get
                Return New Range(Sheet, 1, C1, MaxR, C2, 2)
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return If(Kind = 1, R2 - R1 + 1, If(Kind = 2, C2 - C1 + 1, (R2 - R1 + 1) * (C2 - C1 + 1)))
            End Get
        End Property

        ' Formats: number formats, row heights, column widths and hiding go to the workbook; the rest is kept per address.
        Private Function Styl() As IXLStyle
            If WholeCols AndAlso WholeRows Then Return Sheet.XS.Style
            If WholeCols Then Return Sheet.XS.Columns(C1, C2).Style
            If WholeRows Then Return Sheet.XS.Rows(R1, R2).Style
            Return XR.Style
        End Function
        Public Property NumberFormat As Object
            Get
                ' Reads the top-left cell only; Excel gives Null when the cells of the range have
                ' different number formats.
                Dim f = First.Style.NumberFormat.Format
                Return If(String.IsNullOrEmpty(f), "General", f)
            End Get
            Set(v As Object)
                Styl().NumberFormat.Format = CStr(v)
            End Set
        End Property
        Public Property RowHeight As Object
            Get
                ' Height of the first row only; Excel gives Null when the rows of the range differ
                ' in height, and ColumnWidth below likewise reads only the first column.
                Return Sheet.XS.Row(R1).Height
            End Get
            Set(v As Object)
                If WholeCols Then Sheet.XS.RowHeight = CDbl(v) : Sheet.XS.Rows().Height = CDbl(v) Else Sheet.XS.Rows(R1, R2).Height = CDbl(v)
            End Set
        End Property
        Public Property ColumnWidth As Object
            Get
                Return Sheet.XS.Column(C1).Width
            End Get
            Set(v As Object)
                If WholeRows Then Sheet.XS.ColumnWidth = CDbl(v) : Sheet.XS.Columns().Width = CDbl(v) Else Sheet.XS.Columns(C1, C2).Width = CDbl(v)
            End Set
        End Property
        Public Property Hidden As Object
            Get
                Return If(WholeRows, Sheet.XS.Row(R1).IsHidden, Sheet.XS.Column(C1).IsHidden)
            End Get
            Set(v As Object)
                If WholeRows Then
                    If CBool(v) Then Sheet.XS.Rows(R1, R2).Hide() Else Sheet.XS.Rows(R1, R2).Unhide()
                ElseIf WholeCols Then
                    If CBool(v) Then Sheet.XS.Columns(C1, C2).Hide() Else Sheet.XS.Columns(C1, C2).Unhide()
                Else
                    Throw Xl.Err("Unable to set the Hidden property of the Range class")
                End If
            End Set
        End Property

        ' Position in points from row heights and column widths (hidden ones count 0).
        Private Function Pts(a As Integer, b As Integer, rows As Boolean) As Double
            Dim t = 0.0
            For i = a To b
                If rows Then
                    If Not Sheet.XS.Row(i).IsHidden Then t += Sheet.XS.Row(i).Height
                ElseIf Not Sheet.XS.Column(i).IsHidden Then
                    ' Widths become points assuming a 7-pixel digit (width 8.43 gives
                    ' Truncate(64.01) = 64 pixels, so 48 points), whereas Excel measures with the
                    ' workbook's standard font.
                    t += Math.Truncate(Sheet.XS.Column(i).Width * 7 + 5) * 0.75
                End If
            Next
            Return t
        End Function
        Public ReadOnly Property Top As Object
            Get
                Return Pts(1, R1 - 1, True)
            End Get
        End Property
        Public ReadOnly Property Left As Object
            Get
                Return Pts(1, C1 - 1, False)
            End Get
        End Property

        ''' <summary>
        ''' Keyed by the exact address, so a Font set on A1:B2 is not seen through A1 or A1:C3; in
        ''' Excel each cell carries its own format.
        ''' </summary>
        Private Function Fmt(kind As String, Optional make As Func(Of Inert) = Nothing) As Inert
            Dim k = kind & "|" & R1 & "|" & C1 & "|" & R2 & "|" & C2, x As Inert = Nothing
            If Not Sheet.Fmt.TryGetValue(k, x) Then x = If(make Is Nothing, New Inert(kind), make()) : Sheet.Fmt(k) = x
            Return x
        End Function
        Private Function Kept(name As String, dflt As Object) As Object
            Dim v As Object = Nothing
            Return If(Fmt("Align").P.TryGetValue(name, v), v, dflt)
        End Function
        Public ReadOnly Property Font As Font
            Get
                Return DirectCast(Fmt("Font", Function() New Font), Font)
            End Get
        End Property
        Public ReadOnly Property Interior As Interior
            Get
                Return DirectCast(Fmt("Interior", Function() New Interior), Interior)
            End Get
        End Property
        Public ReadOnly Property Borders As Borders
            Get
                Return DirectCast(Fmt("Borders", Function() New Borders), Borders)
            End Get
        End Property
        Public ReadOnly Property Characters(Optional Start As Object = Nothing, Optional Length As Object = Nothing) As Object
            Get
                ' Gives a kept object that changes nothing in the cell's text; Excel's Characters
                ' formats that part of the text.
                Return Fmt("Characters " & CStr(Start) & " " & CStr(Length))
            End Get
        End Property
        Public Property HorizontalAlignment As Object
            Get
                Return Kept("H", 1)
            End Get
            Set(v As Object)
                Fmt("Align").P("H") = v
            End Set
        End Property
        Public Property VerticalAlignment As Object
            Get
                Return Kept("V", -4107)
            End Get
            Set(v As Object)
                Fmt("Align").P("V") = v
            End Set
        End Property
        Public Property WrapText As Object
            Get
                Return First.Style.Alignment.WrapText
            End Get
            Set(v As Object)
                Styl().Alignment.WrapText = CBool(v)
            End Set
        End Property

        Public Function BorderAround(Optional LineStyle As Object = Nothing, Optional Weight As Object = Nothing, Optional ColorIndex As Object = Nothing, Optional Color As Object = Nothing) As Object
            For i = XlBordersIndex.xlEdgeLeft To XlBordersIndex.xlEdgeRight
                With Borders(i)
                    .LineStyle = If(Xl.Given(LineStyle), LineStyle, XlLineStyle.xlContinuous)
                    If Xl.Given(Weight) Then .Weight = Weight
                    If Xl.Given(ColorIndex) Then .ColorIndex = ColorIndex
                    If Xl.Given(Color) Then .P("Color") = Color
                End With
            Next
            Return True
        End Function

        ' Legacy cell note, kept as the cell's comment.
        Public Function NoteText(Optional Text As Object = Nothing, Optional Start As Object = Nothing, Optional Length As Object = Nothing) As String
            ' Length is ignored and, when reading, so is Start, so the whole note comes back;
            ' Excel's NoteText reads or sets only Length characters from Start.
            Dim c = First, t = If(c.HasComment, c.GetComment().Text, "")
            If Xl.Given(Text) Then
                t = If(Xl.Given(Start), t.Substring(0, Math.Min(t.Length, CInt(Start) - 1)), "") & CStr(Text)
                c.Clear(XLClearOptions.Comments)
                If t <> "" Then c.CreateComment().AddText(t)
            End If
            Return t
        End Function

        Private Sub Forget()
            For Each k In Sheet.Fmt.Keys.ToList()
                Dim p = k.Split("|"c)
                If CInt(p(1)) >= R1 AndAlso CInt(p(2)) >= C1 AndAlso CInt(p(3)) <= R2 AndAlso CInt(p(4)) <= C2 Then Sheet.Fmt.Remove(k)
            Next
        End Sub
        Public Function Clear() As Object
            XR.Clear() : Forget() : Return True
        End Function
        Public Function ClearContents() As Object
            XR.Clear(XLClearOptions.Contents) : Return True
        End Function
        Public Function ClearFormats() As Object
            XR.Clear(XLClearOptions.AllFormats) : Forget() : Return True
        End Function
        ' Shift: xlShiftToLeft -4159, xlShiftUp -4162; omitted, a wide range shifts up and a tall one left.
        Public Function Delete(Optional Shift As Object = Nothing) As Object
            If WholeRows AndAlso WholeCols Then
                Sheet.XS.Clear() : Sheet.Fmt.Clear()
            ElseIf WholeRows Then
                ' Deleting rows or columns leaves Sheet.Fmt entries at their old addresses; in
                ' Excel the formats move with the shifted cells.
                Sheet.XS.Rows(R1, R2).Delete()
            ElseIf WholeCols Then
                Sheet.XS.Columns(C1, C2).Delete()
            Else
                Dim left = If(Xl.Given(Shift), CInt(Shift) = -4159, R2 - R1 > C2 - C1)
                XR.Delete(If(left, XLShiftDeletedCells.ShiftCellsLeft, XLShiftDeletedCells.ShiftCellsUp))
            End If
            Return True
        End Function

        ''' <summary>
        ''' Only the sheet is activated here; Excel also moves the selection or active cell to this
        ''' range.
        ''' </summary>
        Public Function Activate() As Object
            Sheet.Activate() : Return True
        End Function
        Public Function [Select]() As Object
            Sheet.Activate() : Return True
        End Function

        ' Copy without a destination keeps the range for PasteSpecial.
        Public Function Copy(Optional Destination As Object = Nothing) As Object
            If Xl.Given(Destination) Then XR.CopyTo(DirectCast(Destination, Range).First) Else Sheet.Book.App.Clip = Me
            Return True
        End Function
        ''' <summary>
        ''' Operation, SkipBlanks and Transpose are ignored here; Excel applies them while pasting.
        ''' </summary>
        Public Function PasteSpecial(Optional Paste As Object = Nothing, Optional Operation As Object = Nothing, Optional SkipBlanks As Object = Nothing, Optional Transpose As Object = Nothing) As Object
            Dim s = Sheet.Book.App.Clip, p = If(Xl.Given(Paste), CInt(Paste), XlPasteType.xlPasteAll)
            If s Is Nothing Then Throw Xl.Err("PasteSpecial method of Range class failed")
            Dim h = s.R2 - s.R1 + 1, w = s.C2 - s.C1 + 1
            Dim rb = If(R1 = R2 AndAlso C1 = C2, R1 + h - 1, R2), cb = If(R1 = R2 AndAlso C1 = C2, C1 + w - 1, C2)
            For r = R1 To rb
                For c = C1 To cb
                    Dim f = s.Sheet.XS.Cell(s.R1 + (r - R1) Mod h, s.C1 + (c - C1) Mod w), d = Sheet.XS.Cell(r, c)
                    If p = XlPasteType.xlPasteFormats Then
                        d.Style = f.Style
                    ElseIf p = XlPasteType.xlPasteValues Then
                        Xl.Write(d, Xl.Read(f), 0)
                    Else
                        d.CopyFrom(f)
                    End If
                Next
            Next
            Return True
        End Function
    End Class

    ' Late-bound "sheet.Range(a[, b]) = v" reaches this through the worksheet (see _Worksheet.TryGetMember).
    Public Class RangeSetter
        Friend W As _Worksheet
        Default Public WriteOnly Property Item(Cell1 As Object, Optional Cell2 As Object = Nothing) As Object
            Set(v As Object)
                W.Range(Cell1, Cell2).Value = v
            End Set
        End Property
    End Class

    Friend Module Xl
        Friend Const MaxR As Integer = 1048576, MaxC As Integer = 16384
        Friend ReadOnly NA As New Object
        Private ReadOnly Part As New Regex("^\$?([A-Za-z]{0,3})\$?([0-9]{0,7})$")

        Friend Function Given(x As Object) As Boolean
            Return x IsNot Nothing AndAlso Not TypeOf x Is Global.System.Reflection.Missing
        End Function

        Friend Function Err(Optional msg As String = "Application-defined or object-defined error") As Exception
            Return New Global.System.Runtime.InteropServices.COMException(msg, &H800A03EC)
        End Function

        ' "A1", "$A$1:B3", "A:C", "3:5", "AH1..AI105" -> {r1, c1, r2, c2}; Nothing when not an address.
        Friend Function Area(s As String) As Integer()
            Dim a = {Xl.MaxR, Xl.MaxC, 0, 0}
            Dim ps = s.Replace("..", ":").Split(":"c)
            If ps.Length > 2 Then Return Nothing
            For Each p In ps
                Dim m = Part.Match(p.Trim())
                If Not m.Success OrElse m.Length = 0 Then Return Nothing
                Dim col = m.Groups(1).Value, row = m.Groups(2).Value
                Dim c = If(col = "", 0, XLHelper.GetColumnNumberFromLetter(col)), r = If(row = "", 0, CInt(row))
                a(0) = Math.Min(a(0), If(r = 0, 1, r)) : a(2) = Math.Max(a(2), If(r = 0, Xl.MaxR, r))
                a(1) = Math.Min(a(1), If(c = 0, 1, c)) : a(3) = Math.Max(a(3), If(c = 0, Xl.MaxC, c))
            Next
            Return a
        End Function

        ' Excel's answers: numbers as Double (Date under a date format), text as String, blank as Nothing, errors as CVErr codes.
        Friend Function Read(c As IXLCell) As Object
            Dim v As XLCellValue
            Try
                v = c.Value
            Catch
                v = c.CachedValue
            End Try
            Select Case v.Type
                Case XLDataType.Blank : Return Nothing
                Case XLDataType.Boolean : Return v.GetBoolean()
                Case XLDataType.Text : Return v.GetText()
                Case XLDataType.Error : Return -2146826288 + {0, 7, 15, 23, 29, 36, 42}(CInt(v.GetError()))
                Case XLDataType.DateTime : Return v.GetDateTime()
                Case XLDataType.TimeSpan : Return v.GetTimeSpan().TotalDays
            End Select
            Dim nf = c.Style.NumberFormat, id = nf.NumberFormatId
            Dim f = Regex.Replace(If(nf.Format, ""), """[^""]*""|\[[^\]]*\]|\\.", "")
            If (id >= 14 AndAlso id <= 17) OrElse id = 22 OrElse f.IndexOfAny("dDyY".ToCharArray()) >= 0 Then
                Try
                    Return DateTime.FromOADate(v.GetNumber())
                Catch
                End Try
            End If
            Return v.GetNumber()
        End Function

        ' As typed into Excel: "=..." is a formula, "'..." text, numeric text a number (local for Value, English for Formula), "" clears.
        Friend Sub Write(c As IXLCell, v As Object, mode As Integer)
            If v Is NA Then c.Value = XLError.NoValueAvailable : Return
            If TypeOf v Is Range Then v = DirectCast(v, Range).Value
            If v Is Nothing OrElse TypeOf v Is DBNull Then c.Clear(XLClearOptions.Contents) : Return
            Dim s = TryCast(v, String)
            If s IsNot Nothing Then
                Dim d As Double, b As Boolean
                If s = "" Then
                    c.Clear(XLClearOptions.Contents)
                ElseIf s.StartsWith("=") AndAlso s.Length > 1 Then
                    If mode = 2 Then c.FormulaR1C1 = s.Substring(1) Else c.FormulaA1 = s.Substring(1)
                ElseIf s.StartsWith("'") Then
                    c.Value = s.Substring(1)
                ElseIf Double.TryParse(s, NumberStyles.Float, If(mode = 0, CultureInfo.CurrentCulture, CultureInfo.InvariantCulture), d) Then
                    c.Value = d
                ElseIf Boolean.TryParse(s, b) Then
                    c.Value = b
                Else
                    c.Value = s
                End If
                Return
            End If
            Select Case Type.GetTypeCode(v.GetType())
                Case TypeCode.Boolean : c.Value = CBool(v)
                Case TypeCode.DateTime : c.Value = CDate(v)
                Case TypeCode.SByte To TypeCode.Decimal : c.Value = Convert.ToDouble(v)
                Case Else : c.Value = v.ToString()
            End Select
        End Sub
    End Module
End Namespace
