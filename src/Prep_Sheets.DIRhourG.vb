' Builds the "DIRhourG" worksheet, which holds one direction-versus-hour chart for each month that
' has wind-direction data. Any old sheet of that name is deleted first. One chart is then created
' and fully formatted as a template with three marker series. The month loop duplicates that
' template, stacks each copy under the previous one, and binds its series and title to a 745-row
' block of the TempData sheet. Finally, unused columns are hidden and the page is set up for
' printing.
Partial Module Prep_Sheets
    ''' <summary>
    ''' If ReadInstr(2) returns False, the sub exits before any worksheet or chart is touched. zo is
    ''' sized by the number of calendar months spanned plus one, so indexes 1 through that month
    ''' count are available, one per chart.
    ''' </summary>
    Public Sub Prep_DIRhourG()

        Dim c11 As Excel.Range, c12 As Excel.Range
        Dim Top0, Left0, ChartH, ChartW As Double
        If Not ReadInstr(2) Then Exit Sub

        Dim zo(((DateDiff("m", DateOf1stData, DateOfLastData) + 1)), 0) As Object
        Dim wsChart, ws20, ws21 As Excel.Worksheet
        Dim js, jf, isx, k As Integer
        Dim Rta, Year1, i3, Yr As Integer
        Dim CaptionS As String

        Dim co2, S1, S2, S3, Title As Object

        'delete old sheet
        k = 0
        ' k is incremented before it is used, so worksheet indexes run from 1. After a delete,
        ' Count shrinks and the loop condition is checked against the new count.
        Do While k < oxl.ActiveWorkbook.Worksheets.Count
            k = k + 1
            If oxl.ActiveWorkbook.Worksheets(k).Name = "DIRhourG" Then
                oxl.ActiveWorkbook.Worksheets(k).Activate()
                ' Alerts are turned off only around the delete, so Excel shows no confirmation
                ' prompt and the macro does not stop to wait for one.
                oxl.DisplayAlerts = False
                oxl.ActiveWorkbook.Worksheets(k).Delete()
                oxl.DisplayAlerts = True
            End If
        Loop

        'Create new sheet
        wsChart = oxl.ActiveWorkbook.Worksheets.Add
        wsChart.Name = "DIRhourG"

        'create new charts
        zo(1, 0) = oxl.Sheets("DIRhourG").ChartObjects.Add(5, 10, 500, 150)
        ' TempData is the source of every series range and every chart title below.
        ws20 = oxl.ActiveWorkbook.Worksheets("TempData")

        ' Three series are added now so they exist before formatting. Every duplicate made later
        ' inherits them together with their styles.
        zo(1, 0).chart.SeriesCollection.NewSeries()
        zo(1, 0).chart.SeriesCollection.NewSeries()
        zo(1, 0).chart.SeriesCollection.NewSeries()

        With wsChart.Cells(1, 2)
            .Value = IIf(GR, "Μέση διεύθυνση ανέμου ανά ώρα και ανά ημέρα", "Mean wind direction per hour and per day")
            With .Font
                .Bold = True
                .Color = ColorTranslator.ToOle(Drawing.Color.Blue)
                .Name = "Arial"
                .Size = 12
            End With
        End With

        ' The chart starts at 25 points, below the heading text written into row 1.
        zo(1, 0).Top = 25

        'Format Chart
        With zo(1, 0).Chart
            .ChartType = Excel.XlChartType.xlLineMarkers
            .HasTitle = True
            .HasLegend = True
            .Legend.Position = Excel.XlLegendPosition.xlLegendPositionRight
            .Legend.Font.Size = 7
            .Legend.Interior.ColorIndex = Excel.XlColorIndex.xlColorIndexNone
            .ChartArea.Border.LineStyle = Excel.XlLineStyle.xlLineStyleNone
            .ChartArea.AutoScaleFont = False
        End With

        'calculate chartarea size
        ChartH = oxl.ActiveWorkbook.Worksheets("DIRhourG").ChartObjects(1).Chart.ChartArea.Height
        ' The plot area below is sized from these chart-area dimensions. Top0 and Left0 are never
        ' assigned, so they are 0 and the plot area sits 10 points in from the top-left corner.
        ChartW = oxl.ActiveWorkbook.Worksheets("DIRhourG").ChartObjects(1).Chart.ChartArea.Width

        'resize and reposition plot area
        With zo(1, 0).Chart
            With .PlotArea.Interior
                .color = ColorTranslator.ToOle(Drawing.Color.Gainsboro)
            End With

            With .PlotArea
                .Top = Top0 + 10
                .Left = Left0 + 10
                .Width = 0.9 * ChartW
                .Height = 0.9 * ChartH
            End With 'plotarea
        End With

        ' Blank cells in the TempData ranges produce gaps in the series instead of being drawn as
        ' zero.
        zo(1, 0).Chart.DisplayBlanksAs = Excel.XlDisplayBlanksAs.xlNotPlotted

        With zo(1, 0).Chart.ChartTitle
            With .Font
                .Name = "Verdana"
                .Bold = True
                .Size = 8
            End With
        End With

        With zo(1, 0).chart.Axes(Excel.XlAxisType.xlCategory)
            .HasTitle = True
            .CrossesAt = 1
            ' Each category is one hourly point, so a tick spacing of 24 puts one tick per day. A
            ' label spacing of 48 labels every second day.
            .TickMarkSpacing = 24
            .TickLabelSpacing = 48
            .AxisBetweenCategories = False

            With .AxisTitle
                .Caption = "Day"
                .VerticalAlignment = Excel.XlVAlign.xlVAlignBottom
                With .Font
                    .Name = "Verdana"
                    .Bold = False
                    .Size = 7
                End With
            End With

            With .TickLabels
                .NumberFormat = "0"
                With .Font
                    .Name = "Verdana"
                    .Bold = False
                    .Size = 7
                End With
            End With

            .HasMajorGridlines = True
            With .MajorGridlines.Border
                .Color = ColorTranslator.ToOle(Drawing.Color.White)
                .LineStyle = Excel.XlLineStyle.xlContinuous
            End With

            .HasMinorGridlines = True
            With .MinorGridlines.Border
                .Color = ColorTranslator.ToOle(Drawing.Color.White)
                .LineStyle = Excel.XlLineStyle.xlContinuous
            End With
        End With 'category axis

        'values axis
        With zo(1, 0).chart.Axes(Excel.XlAxisType.xlValue)
            .HasTitle = True
            ' The direction scale is fixed from 0 to 360 degrees in steps of 45, so every monthly
            ' chart uses the same vertical axis.
            .MajorUnit = 45
            .CrossesAt = 0
            .MinimumScale = 0
            .MaximumScale = 360
            With .AxisTitle
                .Caption = "Dir. [deg]"
                With .Font
                    .Name = "Verdana"
                    .Bold = False
                    .Size = 7
                End With
            End With

            With .TickLabels
                .NumberFormat = "0"
                With .Font
                    .Name = "Verdana"
                    .Bold = False
                    .Size = 7
                End With
            End With

            .HasMajorGridlines = True
            With .MajorGridlines.Border
                .Color = ColorTranslator.ToOle(Drawing.Color.White)
                .LineStyle = Excel.XlLineStyle.xlContinuous
            End With

        End With 'value axis

        'format series
        With zo(1, 0).chart.SeriesCollection(1)
            ' The three series split points by wind-speed class. Series 1 uses X markers, series 2
            ' uses open circles, and series 3 uses larger filled circles.
            .Name = "U<5m/s"
            .MarkerSize = 3
            .MarkerStyle = Excel.XlMarkerStyle.xlMarkerStyleX
            .MarkerBackgroundColorIndex = Excel.XlColorIndex.xlColorIndexNone
            .MarkerForegroundColorIndex = 9
            With .Border
                .LineStyle = Excel.XlLineStyle.xlLineStyleNone
            End With
        End With

        'format series
        With zo(1, 0).chart.SeriesCollection(2)
            .Name = "5<U<10m/s"
            .MarkerSize = 3
            .MarkerStyle = Excel.XlMarkerStyle.xlMarkerStyleCircle
            .MarkerBackgroundColor = ColorTranslator.ToOle(Drawing.Color.White)
            .MarkerForegroundColorIndex = 9
            With .Border
                .LineStyle = Excel.XlLineStyle.xlLineStyleNone
            End With
        End With

        'format series
        With zo(1, 0).chart.SeriesCollection(3)
            .Name = "U>10m/s"
            .MarkerSize = 4
            .MarkerStyle = Excel.XlMarkerStyle.xlMarkerStyleCircle
            .MarkerBackgroundColorIndex = 9
            .MarkerForegroundColorIndex = 9
            With .Border
                .LineStyle = Excel.XlLineStyle.xlLineStyleNone
            End With
        End With

        ' From here on, k counts only months that have data. It selects both the chart in zo and
        ' the TempData block, so a skipped month does not use up a block.
        k = 0
        For Year1 = Year(DateOf1stData) To Year(DateOfLastData)
            For i3 = 1 To 12
                ' Months before the first data month are skipped through the empty Then branch.
                If Year1 = Year(DateOf1stData) And i3 < Month(DateOf1stData) Then
                Else
                    ' After the last data month the inner loop stops, which ends the outer loop as
                    ' well because it is the final year.
                    If Year1 = Year(DateOfLastData) And i3 > Month(DateOfLastData) Then Exit For
                    ' A month with a zero count from nqm gets no chart.
                    If nqm(qDir, RefInstr(2), i3, Year1 - ifd1) = 0 Then GoTo nx5
                    k = k + 1
                    ' The first month with data reuses the template chart itself. Each later month
                    ' copies that template and is placed 5 points below the chart before it. If no
                    ' month has data, the template remains with three empty series.
                    If k >= 2 Then
                        zo(k, 0) = zo(1, 0).Duplicate 'New Chart
                        zo(k, 0).Top = zo(k - 1, 0).Top + zo(k - 1, 0).Height + 5
                    End If

                    co2 = zo(k, 0).chart
                    S1 = co2.SeriesCollection(1)

                    ' Each month occupies 745 rows of TempData: one caption row followed by 744
                    ' data rows. For example, k=1 gives js=3 and jf=746, and k=2 gives js=748 and
                    ' jf=1491.
                    js = 1 + 745 * (k - 1) + 2
                    jf = js + 744 - 1
                    ' If a block would run past MaxSheetRows, the chart just created or duplicated
                    ' for it is deleted and the loop ends.
                    If jf > MaxSheetRows Then
                        zo(k, 0).Delete

                        GoTo Exit_
                    End If

                    ' Column 45 supplies the x values for all three series. Columns 46, 47 and 48
                    ' hold the direction values for the three speed classes.
                    S1.XValues = "TempData!" & NR(js, 45, jf, 45)
                    S1.Values = "TempData!" & NR(js, 46, jf, 46)

                    S1 = Nothing

                    S2 = co2.SeriesCollection(2)
                    S2.XValues = "TempData!" & NR(js, 45, jf, 45)
                    S2.Values = "TempData!" & NR(js, 47, jf, 47)
                    S2 = Nothing

                    S3 = co2.SeriesCollection(3)
                    S3.XValues = "TempData!" & NR(js, 45, jf, 45)
                    S3.Values = "TempData!" & NR(js, 48, jf, 48)
                    S3 = Nothing

                    Title = co2.ChartTitle
                    ' The title comes from column 30 of the caption row just above the block, for
                    ' example row 2 when k=1.
                    CaptionS = ws20.Cells(js - 1, 30).value
                    Title.Text = CaptionS
                    Title.Font.Bold = True

                    Title = Nothing
                    co2 = Nothing
                End If

nx5:
            Next i3
        Next Year1

' This point is reached both when the loops finish normally and when the row limit is hit.
Exit_:

        'format sheet
        With wsChart
            ' Column 11 through MaxSheetCols are hidden, leaving the chart area visible.
            c11 = .Cells(1, 11)
            c12 = .Cells(1, MaxSheetCols)
            rng = .Range(c11, c12)
            rng.EntireColumn.Hidden = True

            With .PageSetup
                .Zoom = False
                .FitToPagesWide = 1
                ' Printing is scaled to fit one page wide and at most four pages tall, centred
                ' horizontally in portrait.
                .FitToPagesTall = 4
                .CenterHorizontally = True
                .Orientation = Excel.XlPageOrientation.xlPortrait
            End With

            ' The sheet must be active because gridline display is a setting of the active window,
            ' not of the sheet.
            .Activate()
            oxl.ActiveWindow.DisplayGridlines = False

        End With

        wsChart.Cells(1, 1).Activate()

        'nullify
        ws21 = Nothing
        wsChart = Nothing
        ws20 = Nothing
        ' The local references to the sheets and to the chart array are released before the sub
        ' returns.
        zo = Nothing

        Exit Sub

    End Sub

End Module
