' Stand-in for ProEssentials (Gigasoft.ProEssentials): the product cannot be had here; charts keep what is set and export blank PNGs.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Gigasoft.ProEssentials.Enums
Imports Gigasoft.ProEssentials.Parts

Namespace Gigasoft.ProEssentials.Enums
    Public Enum PSGraphPlottingMethod : Line = 0 : Point = 1 : PointsPlusLine = 2 : End Enum
    Public Enum SGraphPlottingMethod : Area : End Enum
    Public Enum ManualScaleControl : None = 0 : Min = 1 : MinMax = 3 : End Enum
    Public Enum FontSize : Large = 0 : Medium = 1 : Small = 2 : End Enum
    Public Enum TABorder : SingleLine = 1 : End Enum
    Public Enum RenderEngine : GDI = 0 : GdiPlus = 2 : End Enum
    Public Enum LegendLocation : Top = 0 : Bottom = 1 : End Enum
    Public Enum SimpleLegendStyle : OneLine : End Enum
    Public Enum LegendStyle : TwoLine = 0 : OneLine = 1 : End Enum
    Public Enum PointSize : Small = 0 : Large = 2 : End Enum
    Public Enum PointType : DotSolid = 3 : SquareSolid = 5 : End Enum
    Public Enum LineType : ThinSolid = 0 : MediumDash = 20 : End Enum ' the code also assigns 0
    Public Enum TimeLabelType : ShortTimeBest : End Enum
    Public Enum MultiAxisStyle : GroupAllAxes : End Enum
    Public Enum ForceGridLines : Major : End Enum
    Public Enum AllowZooming : Horizontal = 1 : HorzAndVert = 3 : End Enum
    Public Enum ZoomStyle : Ro2Not = 1 : End Enum
    Public Enum DataShadows : None : End Enum
    Public Enum MinimumPointSize : Small = 1 : End Enum ' the code assigns 1
End Namespace

Namespace Gigasoft.ProEssentials

    Public Class Pesgo
        Inherits PeChart
        Public PePlot As PlotParts(Of SGraphPlottingMethod)
        Public PeLegend As LegendParts(Of LegendStyle)
        Public PeUserInterface As UserInterfaceParts
        Protected Overrides Sub Clear()
            MyBase.Clear()
            PePlot = New PlotParts(Of SGraphPlottingMethod)
            PeLegend = New LegendParts(Of LegendStyle)
            PeUserInterface = New UserInterfaceParts
        End Sub
    End Class

    Public Class Pepso
        Inherits PeChart
        Public PePlot As PlotParts(Of PSGraphPlottingMethod)
        Public PeLegend As LegendParts(Of SimpleLegendStyle)
        Public PeAnnotation As AnnotationParts
        Protected Overrides Sub Clear()
            MyBase.Clear()
            PePlot = New PlotParts(Of PSGraphPlottingMethod)
            PeLegend = New LegendParts(Of SimpleLegendStyle)
            PeAnnotation = New AnnotationParts
        End Sub
    End Class

    Public Class Api
        Private Const XDataII As Integer = 3013 ' Double X data
        Private Const YData As Integer = 2140   ' Single Y data

        ' Bulk load, subset-major (item k is subset k \ Points, point k Mod Points). Other properties are not kept.
        Public Shared Sub PEvsetW(hObject As IntPtr, nProperty As Integer, data As Array, nItems As Integer)
            ' hObject must be the weak GCHandle that this stub's PeSpecial.HObject gives out, not
            ' a native ProEssentials object handle as in the real library.
            Dim chart = TryCast(GCHandle.FromIntPtr(hObject).Target, PeChart)
            If chart Is Nothing Then Return
            Dim target As PeTable(Of Double)
            Select Case nProperty
                Case XDataII : target = chart.PeData.X
                Case YData : target = chart.PeData.Y
                Case Else : Return
            End Select
            Dim n = Math.Max(1, chart.PeData.Points)
            For k = 0 To Math.Min(nItems, data.Length) - 1
                target(k \ n, k Mod n) = Convert.ToDouble(data.GetValue(k))
            Next
        End Sub
    End Class

End Namespace

' The property objects behind Pe*; kept out of the imported namespaces so their names clash with nothing.
Namespace Gigasoft.ProEssentials.Parts

    Public MustInherit Class PeChart
        Inherits Control
        Public PeData As DataParts
        Public PeGrid As GridParts
        Public PeString As StringParts
        Public PeFont As FontParts
        Public PeColor As ColorParts
        Public PeConfigure As ConfigureParts
        Public PeFunction As FunctionParts
        Public ReadOnly PeSpecial As New SpecialParts(Me)

        Protected Sub New()
            Clear()
        End Sub

        ' Back to a new chart: all data and settings dropped.
        Protected Overridable Sub Clear()
            PeData = New DataParts
            PeGrid = New GridParts
            PeString = New StringParts(Me)
            PeFont = New FontParts
            PeColor = New ColorParts
            PeConfigure = New ConfigureParts
            PeFunction = New FunctionParts(Me)
        End Sub

        Friend Sub ResetChart()
            Clear()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            PeSpecial.Free()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ' An indexed property that grows on demand; unset slots read as the type's default.
    Public Class PeList(Of T)
        Friend ReadOnly Items As New List(Of T)
        Default Public Property Item(i As Integer) As T
            Get
                Return If(i >= 0 AndAlso i < Items.Count, Items(i), Nothing)
            End Get
            Set(value As T)
                While Items.Count <= i
                    Items.Add(Nothing)
                End While
                Items(i) = value
            End Set
        End Property
    End Class

    ' (subset, point) values, growing on demand.
    Public Class PeTable(Of T)
        Friend ReadOnly Rows As New PeList(Of PeList(Of T))
        Default Public Property Item(s As Integer, p As Integer) As T
            Get
                Dim row = Rows(s)
                Return If(row Is Nothing, Nothing, row(p))
            End Get
            Set(value As T)
                If Rows(s) Is Nothing Then Rows(s) = New PeList(Of T)
                Rows(s)(p) = value
            End Set
        End Property
    End Class

    Public Class DataParts
        Public Property Subsets As Integer = 1
        Public Property Points As Integer = 1
        Public ReadOnly Property X As New PeTable(Of Double)
        Public ReadOnly Property Y As New PeTable(Of Double)
        Public Property NullDataValue As Double = Double.NaN  ' nothing is null until set
        Public Property NullDataValueX As Double = Double.NaN
        Public Property DateTimeMode As Boolean
        Public Property UsingXDataii As Boolean
        Public Property UsingYDataii As Boolean
        Public ReadOnly Property SubsetsToShow As New PeList(Of Integer)
    End Class

    Public Class GridParts
        Public ReadOnly Property Configure As New GridConfigure
        Public ReadOnly Property [Option] As New GridOption
        Public Property WorkingAxis As Integer
        Public ReadOnly Property MultiAxesSubsets As New PeList(Of Integer)
        Public ReadOnly Property OverlapMultiAxes As New PeList(Of Integer)
    End Class

    Public Class GridConfigure
        Public Property ManualScaleControlY As ManualScaleControl
        Public Property ManualScaleControlX As ManualScaleControl
        Public Property ManualMinY As Double
        Public Property ManualMaxY As Double
        Public Property ManualMinX As Double
        Public Property ManualMaxX As Double
        Public Property ManualXAxisTicknLine As Boolean
        Public Property ManualXAxisLine As Double
        Public Property ManualXAxisTick As Double
        Public Property ManualYAxisTicknLine As Boolean
        Public Property ManualYAxisLine As Double
        Public Property ManualYAxisTick As Double
        Public Property ManualRYAxisTicknLine As Boolean
        Public Property ManualRYAxisLine As Double
        Public Property ManualRYAxisTick As Double
        Public Property ZeroDegreeOffset As Double
    End Class

    Public Class GridOption
        Public Property InvertedXAxis As Boolean
        Public Property AxisFormatY As String
        Public Property TimeLabelType As TimeLabelType
        Public Property MultiAxisStyle As MultiAxisStyle
        Public Property ForceGridLinesRY As ForceGridLines
    End Class

    Public Class StringParts
        Private ReadOnly chart As PeChart
        Private ReadOnly yLabels As New PeList(Of String)
        Friend Sub New(owner As PeChart)
            chart = owner
        End Sub
        Public Property MainTitle As String
        Public Property SubTitle As String
        Public Property XAxisLabel As String
        Public Property RYAxisLabel As String
        Public ReadOnly Property PointLabels As New PeList(Of String)
        Public ReadOnly Property SubsetLabels As New PeList(Of String)
        ' One label per PeGrid.WorkingAxis.
        Public Property YAxisLabel As String
            Get
                Return yLabels(chart.PeGrid.WorkingAxis)
            End Get
            Set(value As String)
                yLabels(chart.PeGrid.WorkingAxis) = value
            End Set
        End Property
    End Class

    Public Class FontParts
        Public Property FontSize As FontSize
        Public Property SizeGlobalCntl As Single = 1
        Public Property SizeLegendCntl As Single = 1
        Public ReadOnly Property MainTitle As New TextFont
        Public ReadOnly Property SubTitle As New TextFont
    End Class

    Public Class TextFont
        Public Property Font As String
        Public Property Bold As Boolean
    End Class

    Public Class ColorParts
        Public ReadOnly Property SubsetColors As New PeList(Of Color)
        Public Property GraphBackground As Color
    End Class

    Public Class ConfigureParts
        Public Property BorderTypes As TABorder
        Public Property RenderEngine As RenderEngine
    End Class

    Public Class PlotParts(Of TMethod)
        Public Property Method As TMethod
        Public ReadOnly Property Methods As New PeList(Of Integer)
        Public Property PointSize As PointSize
        Public ReadOnly Property PointTypes As New PeTable(Of PointType)
        Public ReadOnly Property SubsetPointTypes As New PeList(Of PointType)
        Public ReadOnly Property SubsetLineTypes As New PeList(Of LineType)
        Public Property MarkDataPoints As Boolean
        Public Property DataShadows As DataShadows
        Public ReadOnly Property [Option] As New PlotOption
    End Class

    Public Class PlotOption
        Public Property NullDataGaps As Boolean
        Public Property LineGapThreshold As Double
        Public Property MinimumPointSize As MinimumPointSize
    End Class

    Public Class LegendParts(Of TStyle)
        Public Property Location As LegendLocation
        Public Property Style As TStyle
        Public Property SimplePoint As Boolean
        Public Property SimpleLine As Boolean
        Public ReadOnly Property SubsetsToLegend As New PeList(Of Integer)
    End Class

    Public Class AnnotationParts
        Public Property Show As Boolean
        Public Property InFront As Boolean
        Public ReadOnly Property Graph As New GraphAnnotations
    End Class

    Public Class GraphAnnotations
        Public ReadOnly Property X As New PeList(Of Double)
        Public ReadOnly Property Y As New PeList(Of Double)
        Public ReadOnly Property [Type] As New PeList(Of Integer)
        Public ReadOnly Property Color As New PeList(Of System.Drawing.Color)
    End Class

    Public Class UserInterfaceParts
        Public ReadOnly Property Allow As New AllowParts
        Public ReadOnly Property Scrollbar As New ScrollbarParts
        Public ReadOnly Property HotSpot As New HotSpotParts
    End Class

    Public Class AllowParts
        Public Property Zooming As AllowZooming
        Public Property ZoomStyle As ZoomStyle
    End Class

    Public Class ScrollbarParts
        Public Property ScrollingHorzZoom As Boolean
        Public Property ScrollingVertZoom As Boolean
    End Class

    Public Class HotSpotParts
        Public Property Data As Boolean
    End Class

    ' HObject is a weak handle to the chart, which Api.PEvsetW resolves.
    Public Class SpecialParts
        Private ReadOnly chart As PeChart
        Private handle As GCHandle
        Friend Sub New(owner As PeChart)
            chart = owner
        End Sub
        Public ReadOnly Property HObject As IntPtr
            Get
                If Not handle.IsAllocated Then handle = GCHandle.Alloc(chart, GCHandleType.Weak)
                Return GCHandle.ToIntPtr(handle)
            End Get
        End Property
        Friend Sub Free()
            If handle.IsAllocated Then handle.Free()
        End Sub
    End Class

    Public Class FunctionParts
        Private ReadOnly chart As PeChart
        Friend Sub New(owner As PeChart)
            chart = owner
            Image = New ImageParts
        End Sub
        Public ReadOnly Property Image As ImageParts

        Public Sub Reset()
            chart.ResetChart()
        End Sub

        ' Rescale: an axis not fixed by ManualScaleControlY takes the range of the non-null Y data shown.
        Public Sub Reinitialize()
            ' Only the Y axis is rescaled here: X data and ManualScaleControlX are not used,
            ' whereas ProEssentials also recomputes the X axis range.
            Dim d = chart.PeData, c = chart.PeGrid.Configure
            If c.ManualScaleControlY = ManualScaleControl.MinMax Then Return
            Dim lo = Double.MaxValue, hi = Double.MinValue
            For s = 0 To d.Subsets - 1
                For p = 0 To d.Points - 1
                    Dim v = d.Y(s, p)
                    If v = d.NullDataValue OrElse Double.IsNaN(v) Then Continue For
                    lo = Math.Min(lo, v) : hi = Math.Max(hi, v)
                Next
            Next
            If lo > hi Then Return
            If c.ManualScaleControlY <> ManualScaleControl.Min Then c.ManualMinY = lo
            c.ManualMaxY = hi
        End Sub

        ' Rescale and redraw after a change: here only the rescale.
        Public Sub ReinitializeResetImage()
            Reinitialize()
        End Sub
    End Class

    Public Class ImageParts
        Public Property ExportImageDpi As Integer = 96

        ' A blank picture of the asked size: the chart itself is not drawn here.
        Public Sub PngToFile(width As Integer, height As Integer, fileName As String)
            Using bmp As New Bitmap(width, height)
                bmp.SetResolution(ExportImageDpi, ExportImageDpi)
                Using g = Graphics.FromImage(bmp)
                    g.Clear(Color.White)
                End Using
                bmp.Save(IO.Path.GetFullPath(fileName), ImageFormat.Png)
            End Using
        End Sub
    End Class

End Namespace
