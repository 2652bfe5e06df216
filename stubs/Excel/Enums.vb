' Stand-in for Excel's object model (Excel cannot be had here): the enumerations the add-in uses, with Excel's values.
Namespace Microsoft.Office.Core
    ''' <summary>
    ''' Only msoFalse is declared here; Office's MsoTriState also has msoTrue and other members.
    ''' </summary>
    Public Enum MsoTriState
        msoFalse = 0
    End Enum
End Namespace

Namespace Microsoft.Office.Interop.Excel
    ' A class, not an enum as in Excel: "Imports ...Excel.Constants" would otherwise also import System.Enum.Format,
    ' which clashes with VB's Format.
    Public NotInheritable Class Constants
        Public Const xlCenter As Integer = -4108
        Public Const xlRight As Integer = -4152
        Private Sub New()
        End Sub
    End Class
    Public Enum XlLineStyle
        xlContinuous = 1
        xlDouble = -4119
        xlLineStyleNone = -4142
    End Enum
    Public Enum XlBorderWeight
        xlThin = 2
        xlMedium = -4138
        xlThick = 4
    End Enum
    Public Enum XlBordersIndex
        xlEdgeLeft = 7
        xlEdgeTop = 8
        xlEdgeBottom = 9
        xlEdgeRight = 10
        xlInsideVertical = 11
        xlInsideHorizontal = 12
    End Enum
    Public Enum XlColorIndex
        xlColorIndexAutomatic = -4105
        xlColorIndexNone = -4142
    End Enum
    Public Enum XlHAlign
        xlHAlignCenter = -4108
        xlHAlignRight = -4152
    End Enum
    Public Enum XlVAlign
        xlVAlignBottom = -4107
        xlVAlignCenter = -4108
    End Enum
    Public Enum XlAxisType
        xlCategory = 1
        xlValue = 2
    End Enum
    Public Enum XlAxisGroup
        xlPrimary = 1
        xlSecondary = 2
    End Enum
    ''' <summary>
    ''' Only four chart types are declared here, while Excel's XlChartType has many more.
    ''' </summary>
    Public Enum XlChartType
        xlColumnClustered = 51
        xlLineMarkers = 65
        xlXYScatter = -4169
        xlXYScatterLinesNoMarkers = 75
    End Enum
    Public Enum XlMarkerStyle
        xlMarkerStyleCircle = 8
        xlMarkerStyleNone = -4142
        xlMarkerStyleX = -4168
    End Enum
    Public Enum XlDisplayBlanksAs
        xlNotPlotted = 1
    End Enum
    Public Enum XlLegendPosition
        xlLegendPositionRight = -4152
        xlLegendPositionCorner = 2
    End Enum
    Public Enum XlPageOrientation
        xlPortrait = 1
    End Enum
    Public Enum XlCategoryType
        xlAutomaticScale = -4105
    End Enum
    Public Enum XlTrendlineType
        xlLinear = -4132
    End Enum
    Public Enum XlPasteType
        xlPasteAll = -4104
        xlPasteFormats = -4122
        xlPasteValues = -4163
    End Enum
    Public Enum XlApplicationInternational
        xlDecimalSeparator = 3
        xlThousandsSeparator = 4
        xlListSeparator = 5
    End Enum
End Namespace
