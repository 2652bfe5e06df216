' Builds a worksheet of monthly charts that show a wind turbine's expected daily energy next to
' the wind speed, one chart for each month that has wind data. A single template chart is created
' and formatted first, then duplicated for each later month, with every copy stacked below the
' previous one. Each chart reads one 31-row block from the WTprodT and UhourT sheets, so those
' sheets must already be filled. The chart title carries the month's energy total, mean speed and
' data completeness.
Partial Module Prep_Sheets
    Public Sub Prep_WTprodG()

        ' Nothing is built unless the instrument read succeeds.
        If Not ReadInstr(1) Then Exit Sub
        Dim cht() As Object, WS, WSD, WS1, WS2 As Excel.Worksheet
        Dim r1, r2, xlb, Y0, YY, MM, JS As Integer
        Dim Top0, Left0 As Double
        Dim txt As String
        JS = 0
        ' Removing any old WTprodG sheet lets the new sheet take that name without a clash. Alerts
        ' are turned off so Excel does not ask to confirm the delete.
        Do While JS < oxl.ActiveWorkbook.Worksheets.Count
            JS = JS + 1
            If oxl.ActiveWorkbook.Worksheets(JS).Name = "WTprodG" Then
                oxl.ActiveWorkbook.Worksheets(JS).Activate()
                oxl.DisplayAlerts = False : oxl.ActiveWorkbook.Worksheets(JS).Delete() : oxl.DisplayAlerts = True

            End If
        Loop
        ' One slot per calendar month in the data span, counted from index 1. For example, January
        ' to March gives DateDiff 2, so the array runs 0..3. At most one chart is made per month,
        ' so the index cannot go past the end.
        ReDim cht(CInt(DateDiff("m", DateOf1stData, DateOfLastData) + 1))
        WSD = oxl.ActiveWorkbook.Worksheets.Add(oxl.ActiveWorkbook.Worksheets("WTprodT"))
        WSD.Name = "WTprodG"
        ' This first chart is the template. All the formatting below is set on it once, and the
        ' copies inherit it through Duplicate.
        cht(1) = oxl.Sheets("WTprodG").ChartObjects.Add(5, 10, 500, 150)
        WS = oxl.ActiveWorkbook.Worksheets("WTprodT") : WS1 = oxl.ActiveWorkbook.Worksheets("UhourT")
        cht(1).Chart.SeriesCollection.NewSeries()
        cht(1).Chart.SeriesCollection.NewSeries()
        ' Cell B1 gets the sheet heading, in Greek or English depending on GR.
        With WSD.Cells(1, 2)
            If GR Then txt = "Αναμενόμενη παραγωγή Α/Γ (" & WTname & ") ανά ημέρα" Else txt = "Expected WT production (" & WTname & ") per day"
            .Value = txt
            With .Font : .Bold = True : .Name = "Arial" : .Size = 12 : End With
        End With
        cht(1).Top = 25
        With cht(1).Chart
            .HasTitle = True : .HasLegend = True
            With .Legend : .Position = Excel.XlLegendPosition.xlLegendPositionRight : .Font.Size = 7
                .Interior.ColorIndex = Excel.XlColorIndex.xlColorIndexNone : End With
            .ChartArea.Border.LineStyle = Excel.XlLineStyle.xlLineStyleNone : .ChartArea.AutoScaleFont = False
            Dim ChartHeight As Double = .ChartArea.Height
            Dim ChartWidth As Double = .ChartArea.Width
            With .PlotArea
                .Interior.color = ColorTranslator.ToOle(Color.Gainsboro)
                ' Top0 and Left0 are never assigned, so they stay 0 and the plot area sits 10
                ' points in from the chart corner.
                .Top = Top0 + 10
                .Left = Left0 + 10
                .Width = 0.88 * ChartWidth
                .Height = 0.9 * ChartHeight
            End With
            .DisplayBlanksAs = Excel.XlDisplayBlanksAs.xlNotPlotted
            With .ChartTitle : .Font.Name = "Verdana" : .Font.Bold = True : .Font.Size = 8 : End With
            ' Series 1 holds the daily energy as columns on the left axis.
            With .SeriesCollection(1)
                .AxisGroup = Excel.XlAxisGroup.xlPrimary
                .Name = "E"
                .ChartType = Excel.XlChartType.xlColumnClustered
                .Interior.ColorIndex = 31 : .Border.LineStyle = Excel.XlLineStyle.xlLineStyleNone
            End With
            ' Series 2 holds the wind speed as a marked line on its own right axis, so the two
            ' scales stay independent.
            With .SeriesCollection(2)
                .AxisGroup = Excel.XlAxisGroup.xlSecondary
                .Name = "U"
                .ChartType = Excel.XlChartType.xlLineMarkers
                .MarkerBackgroundColorIndex = 2 : .MarkerForegroundColorIndex = 41
                .MarkerStyle = Excel.XlMarkerStyle.xlMarkerStyleCircle
                With .Border
                    .ColorIndex = 41
                    .Weight = Excel.XlBorderWeight.xlThin
                    .LineStyle = Excel.XlLineStyle.xlContinuous
                End With
            End With
            'τίτλος άξονα Χ
            With .Axes(Excel.XlAxisType.xlCategory)
                ' Only every second day gets a tick label, which keeps the 31 day labels readable
                ' at font size 7.
                .HasTitle = True : .CrossesAt = 1 : .TickLabelSpacing = 2 : .TickMarkSpacing = 1
                With .AxisTitle : .Caption = "Day" : .VerticalAlignment = Excel.XlVAlign.xlVAlignBottom
                    With .Font : .Name = "Verdana" : .Bold = False : .Size = 7 : End With
                End With
                With .TickLabels : .NumberFormat = "0"
                    With .Font : .Name = "Verdana" : .Bold = False : .Size = 7 : End With
                End With
                .HasMajorGridlines = False : .HasMinorGridlines = False
            End With
            'Άξονας Υ Primary
            With .Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary)
                .HasTitle = True : .CrossesAt = 0 : .MinimumScale = 0
                With .AxisTitle
                    .Caption = "El.Energy [kWh]"
                    With .Font : .Name = "Verdana" : .Bold = False : .Size = 7 : End With
                End With
                With .TickLabels : .NumberFormat = "0"
                    With .Font : .Name = "Verdana" : .Bold = False : .Size = 7 : End With
                End With
                .HasMajorGridlines = True
                .MajorGridlines.Border.Color = ColorTranslator.ToOle(Color.White) : .MajorGridlines.Border.LineStyle = Excel.XlLineStyle.xlContinuous
            End With
            'Άξονας Υ Secondary
            With .Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlSecondary)
                .HasTitle = True : .CrossesAt = 0 : .MinimumScale = 0 : .MajorUnit = 4
                With .AxisTitle
                    .Caption = "U [m/s]"
                    With .Font : .Name = "Verdana" : .Bold = False : .Size = 7 : End With
                End With
                'Αριθμοί άξονα Υ
                With .TickLabels : .NumberFormat = "0"
                    With .Font : .Name = "Verdana" : .Bold = False : .Size = 7 : End With
                End With
            End With
            'group series
            With .ChartGroups(1) : .Overlap = 100 : .GapWidth = 50 : .HasSeriesLines = False : End With
        End With 'With cht(1).Chart
        ' JS now counts the charted months. It is not the calendar position, so the months that
        ' are skipped leave no gaps.
        JS = 0
        xlb = 1 : Y0 = 0
        For YY = Year(DateOf1stData) To Year(DateOfLastData)
            For MM = 1 To 12
                If YY = Year(DateOf1stData) And MM < Month(DateOf1stData) Then GoTo SKMM
                If YY = Year(DateOfLastData) And MM > Month(DateOfLastData) Then Exit For
                ' A month with zero wind samples for the reference instrument gets no chart.
                If nqm(qU, RefInstr(1), MM, YY - ifd1) = 0 Then GoTo SKMM 'ไม่ใช็ตอนเริ่ม ตอนจบ// ตรงกลาง ถ้าไม่มี หาอันต่อไป
                JS = JS + 1
                If JS >= 2 Then
                    ' Each copy keeps the template's formatting and is placed 5 points below the
                    ' previous chart.
                    cht(JS) = oxl.ActiveWorkbook.Worksheets("WTprodG").ChartObjects(1).Duplicate()
                    cht(JS).Top = cht(JS - 1).Top + cht(JS - 1).Height + 5
                End If
                With cht(JS).Chart
                    With .SeriesCollection(1)
                        ' Each month uses a 31-row block, and blocks are spaced 33 rows apart
                        ' starting at row 4. For example, JS=1 gives rows 4–34 and JS=2 gives rows
                        ' 37–67. Y0 is 0, so the columns used are 1 for the day number and 26 for
                        ' the value.
                        r1 = xlb + (JS - 1) * 33 + 3 : r2 = r1 + 31 - 1
                        If r2 <= MaxSheetRows Then
                            .XValues = "WTprodT!" & NR(r1, Y0 + 1, r2, Y0 + 1)
                            .Values = "WTprodT!" & NR(r1, Y0 + 26, r2, Y0 + 26)
                        Else
                            ' When a block would pass the sheet's row limit, that chart is removed
                            ' and all remaining months are abandoned.
                            cht(JS).Delete : GoTo 12
                        End If
                    End With
                    With .SeriesCollection(2)
                        ' The wind speed is read from the same rows and column in UhourT, so its
                        ' days line up with the energy columns.
                        .Values = "UhourT!" & NR(r1, Y0 + 26, r2, Y0 + 26)
                    End With
                    With .ChartTitle
                        tempVar1 = DateSerial(YY, MM, 1)
                        tempVar2 = DateAdd(DateInterval.Month, 1, tempVar1)
                        ' Completeness is the number of samples divided by the number of samples
                        ' the month could hold. For example, a 30-day month with TimeStep 600
                        ' allows 30·24·3600/600 = 4320 samples, so 4104 samples give 95.0%.
                        PerCentPossibleData = 100 * nqm(qU, RefInstr(1), MM, YY - ifd1) / ((tempVar2.toOAdate - tempVar1.toOAdate) * 24 * 3600 / TimeStep)
                        If GR Then
                            ' The month name comes from Tempdata column 26, row MM+1. The energy
                            ' total is divided by 1000 to show MWh.
                            txt = oxl.Worksheets("Tempdata").Cells(MM + 1, 26).value & " " & YY & " Σύνολο: " & Format(qm(qWTE, 1, 5, MM, YY - ifd1) / 1000, "0.00") & "MWh" & " Μέση ταχύτητα: " & Format(qm(qU, RefInstr(1), 1, MM, YY - ifd1), "0.0") & "m/s" & " Πληρότητα δεδομένων: " & Format(PerCentPossibleData, "0.0") & "%"
                            .Text = txt
                            tempVar = InStr(1, txt, "Σύνολο", CompareMethod.Text)
                            ' From "Σύνολο" to the end, the title is set non-bold at size 7, so
                            ' only the month and year keep the bold size-8 title font.
                            With .Characters(tempVar).Font
                                .Bold = False : .Size = 7
                            End With
                        Else
                            txt = oxl.Worksheets("Tempdata").Cells(MM + 1, 26).value & " " & YY & " Total: " & Format(qm(qWTE, 1, 5, MM, YY - ifd1) / 1000, "0.00") & "MWh" & " Mean Wind Speed: " & Format(qm(qU, RefInstr(1), 1, MM, YY - ifd1), "0.0") & "m/s" & " Data completeness: " & Format(PerCentPossibleData, "0.0") & "%"
                            .Text = txt
                            tempVar = InStr(1, txt, "Total", CompareMethod.Text)
                            ' Same split as the Greek title: only the month and year stay bold.
                            With .Characters(tempVar).Font
                                .Bold = False : .Size = 7
                            End With
                        End If
                    End With
                End With
SKMM:
            Next MM
        Next YY
12:
        On Error GoTo 0
        ' This point is reached either when the loop ends or when the row limit is hit.
        WSD.Cells(1, 1).Activate()
        'Hide columns
        With WSD
            ' Columns from K onward are hidden, leaving only the chart area visible.
            rng = .Range(.Cells(1, 11), .Cells(1, MaxSheetCols)) : rng.EntireColumn.Hidden = True
            With .PageSetup
                ' Zoom is turned off so the FitToPages settings take effect: one page wide and up
                ' to four tall, in portrait.
                .Zoom = False : .FitToPagesWide = 1 : .FitToPagesTall = 4 : .CenterHorizontally = True : .Orientation = Excel.XlPageOrientation.xlPortrait
            End With
            .Activate() : oxl.ActiveWindow.DisplayGridlines = False
        End With
        WS2 = Nothing : WSD = Nothing : WS = Nothing : WS1 = Nothing : cht = Nothing
    End Sub
End Module
