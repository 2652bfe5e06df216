' Rebuilds the SRadG worksheet as a set of monthly solar-radiation column charts that read their
' data from the SRadT sheet. Any existing SRadG sheet is removed first, and the procedure stops
' there when ReadInstr(5) is False. One chart is built and styled as a template. Then each month
' from DateOf1stData to DateOfLastData with a nonzero nqm count gets the template or a duplicate
' of it. Each chart is stacked below the previous one, pointed at its 31-row block on SRadT, and
' titled with the month total and data completeness. SRadT must already exist, because the new
' sheet is inserted before it and every series refers to it.
#Region " Option Statements "

Option Strict Off
Option Explicit On

#End Region

#Region " Imports "
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports System.Math
#End Region

Partial Module Prep_Sheets
	Public Sub Prep_SRadG()
		
		Dim n, ii, nn As Integer
		Dim Top0, Left0 As Double
		
        ' Delete SRadG tabs, if any
        ' **************************
        n = 0
		' Sheet names are unique in a workbook, so at most one sheet matches. Alerts are switched
		' off only around the Delete, so Excel asks for no confirmation.
		While n < oxl.ActiveWorkbook.Worksheets.Count
			n = n + 1
			If oxl.ActiveWorkbook.Worksheets(n).Name = "SRadG" Then
				oxl.ActiveWorkbook.Worksheets(n).Activate()
				oxl.DisplayAlerts = False
				oxl.ActiveWorkbook.Worksheets(n).Delete()
				oxl.DisplayAlerts = True
			End If
		End While
		
		' When ReadInstr(5) is False the procedure ends right after the delete and leaves no SRadG
		' sheet.
		If Not ReadInstr(5) Then
			Exit Sub
		End If
		
		' Create chartsheet for, currently only the hourly, SRad grsphs.
		' **************************************************************
        Dim SRadGcharts(DateDiff("m", DateOf1stData, DateOfLastData) + 1) As Object
		Dim SRadGchartsheet As Excel.Worksheet = oxl.ActiveWorkbook.Worksheets.Add(oxl.ActiveWorkbook.Worksheets("SRadT"))
		With SRadGchartsheet
			.Name = "SRadG"
		End With
		
		' The array is sized to the month span plus one. For example, January to March gives
		' DateDiff 2 and indexes 0 to 3. Slot 0 is unused, and slot 1 holds this template chart of
		' 420 by 150 points.
		SRadGcharts(1) = oxl.Sheets("SRadG").ChartObjects.Add(5, 10, 420, 150)
        Dim SRadTsheet As Excel.Worksheet = oxl.ActiveWorkbook.Worksheets("SRadT")
		
		' Add all necessary series to all charts.
		' ***************************************
		SRadGcharts(1).Chart.SeriesCollection.NewSeries()
		
        Dim ErstStunde, LetzteStunde As Integer
        Dim y As Integer
        Dim TitleText As String
		
		With SRadGchartsheet.Cells(1, 2)
			If GR Then
				TitleText = "Ηλιακή ακτινοβολία ανά μέρα"
			Else
				TitleText = "Solar Radiation per day"
			End If
			.Value = TitleText
			With .Font
				.Bold = True
				.Name = "Arial"
				.Size = 12
			End With
		End With
		' Later charts are stacked from this position. With the 150-point height, the second chart
		' gets Top 25 + 150 + 5 = 180.
		SRadGcharts(1).Top = 25
		
		' CODE SPECIFIC TO THIS DIAGRAM'S TYPE
		' *******************************************************************************
		With SRadGcharts(1).Chart
			.HasTitle = True
			.HasLegend = False
			.ChartArea.Border.LineStyle = Excel.XlLineStyle.xlLineStyleNone
			
			Dim lT As Double = .ChartArea.Height
			Dim wT As Double = .ChartArea.Width
			With .PlotArea
				.Interior.color = ColorTranslator.ToOle(System.Drawing.Color.Gainsboro)
				' Top0 and Left0 are zero here, so the plot area sits 10 points in from the
				' top-left corner.
				.Top = Top0 + 10
				.Left = Left0 + 10
				.Width = wT
				.Height = 0.9 * lT
			End With
			
			.DisplayBlanksAs = Excel.XlDisplayBlanksAs.xlNotPlotted
			
			' Everything set on chart 1 here reaches the other months through Duplicate, so
			' styling changes belong in this block.
			With .SeriesCollection(1)
				.ChartType = Excel.XlChartType.xlColumnClustered
				.Interior.ColorIndex = 19
				With .Border
					.LineStyle = Excel.XlLineStyle.xlContinuous
				End With
			End With
			With .ChartGroups(1)
				.Overlap = 100 'With Overlap = 100 the data area is wide enough to completely overlap all bars/columns.
				.GapWidth = 50 'This creates small separations between adjacent data points/days.
				.HasSeriesLines = False
			End With
			With .ChartTitle
				.Font.Name = "Verdana"
				.Font.Bold = True
				.Font.Size = 8
			End With
			With .Axes(Excel.XlAxisType.xlCategory)
				.HasTitle = True
				.CrossesAt = 1
				.TickLabelSpacing = 2
				.TickMarkSpacing = 1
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
				.HasMajorGridlines = False
				.HasMinorGridlines = False
			End With
			
			With .Axes(Excel.XlAxisType.xlValue)
				.HasTitle = True
				.CrossesAt = 0
				.MinimumScale = 0
				With .AxisTitle
					.Caption = "S.Rad. [Wh/m2]"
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
				.MajorGridlines.Border.Color = ColorTranslator.ToOle(System.Drawing.Color.White)
				.MajorGridlines.Border.LineStyle = Excel.XlLineStyle.xlContinuous
			End With
		End With
		
		' Fill sheet with data
		' ********************
		n = 0
		ii = 1
		nn = 0
		' n counts charted months only, so a month without data takes neither a chart nor a row
		' block.
		For y = DatePart(DateInterval.Year, DateOf1stData) To DatePart(DateInterval.Year, DateOfLastData)
			For m As Integer = 1 To 12
				If y = DatePart(DateInterval.Year, DateOf1stData) And m < DatePart(DateInterval.Month, DateOf1stData) Then
					'skip missing months of first year of measurement
					GoTo NextMonth
				End If
				If y = DatePart(DateInterval.Year, DateOfLastData) And m > DatePart(DateInterval.Month, DateOfLastData) Then
					'skip missing months of last year of measurement
					Exit For ' go to next year
				End If
				' A month whose count is zero gets no chart.
				If nqm(qSR, RefInstr(5), m, y - ifd1) = 0 Then
					GoTo NextMonth
				End If
				n = n + 1 ' nr of activated charts
				' The first charted month uses the template itself, and each later month
				' duplicates ChartObjects(1).
				If n >= 2 Then
					SRadGcharts(n) = oxl.ActiveWorkbook.Worksheets("SRadG").ChartObjects(1).Duplicate()
					SRadGcharts(n).Top = SRadGcharts(n - 1).Top + SRadGcharts(n - 1).Height + 5 'positions the top of the new chart relative to the position of the last drawn chart
				End If
				With SRadGcharts(n).Chart
					With .SeriesCollection(1)
						' Block n starts at row 4 + 33*(n - 1) on SRadT. For example, n = 1 gives
						' rows 4 to 34 and n = 2 gives rows 37 to 67. Column 1 supplies the day
						' numbers and column 26 the plotted values.
						ErstStunde = ii + 33 * (n - 1) + 3 'first data row for each month. 33=31days + title + "season-percentage-line"
						LetzteStunde = ErstStunde + 31 - 1
						' If the block would run past MaxSheetRows, the chart just made is removed
						' and the whole month loop ends.
						If LetzteStunde > MaxSheetRows Then
							SRadGcharts(n).Delete()
							GoTo AllChartsDone
						End If
						.XValues = "SRadT!" & NR(ErstStunde, nn + 1, LetzteStunde, nn + 1)
						.Values = "SRadT!" & NR(ErstStunde, nn + 26, LetzteStunde, nn + 26)
					End With
					With .ChartTitle
						tempVar1 = DateSerial(y, m, 1)
						tempVar2 = DateAdd(DateInterval.Month, 1, tempVar1)
						' Completeness compares the stored count with the number of time steps in
						' the calendar month. For a 30-day month and TimeStep 600 that is
						' 30*24*3600/600 = 4320 steps, so 2160 values give 50.0%.
						PerCentPossibleData = _
						100.0 * nqm(qSR, RefInstr(5), m, y - ifd1) / ((tempVar2.toOAdate - tempVar1.toOAdate) * 24.0 * 3600.0 / TimeStep)
						If GR Then
							' The month name comes from column 26 of Tempdata, row m + 1. The
							' total is qm times TimeStep/3600, so with TimeStep 600 a value of 600
							' shows as 100.
							TitleText = oxl.Worksheets("Tempdata").Cells(m + 1, 26).value & " " & y & " Σύνολο: " & Format(qm(qSR, RefInstr(5), 5, m, y - ifd1) * TimeStep / 3600.0F, "0") & "Wh/m2" & " Πληρότητα δεδομένων: " & Format(PerCentPossibleData, "0.0") & "%"
							.Text = TitleText
							tempVar = InStr(1, TitleText, "Σύνολο", CompareMethod.Text)
							' The characters from Σύνολο to the end are set to regular 7-point
							' text, which leaves the month and year in the bold 8-point title
							' style.
							With .Characters(tempVar).Font
								.Bold = False
								.Size = 7
							End With
						Else
							TitleText = oxl.Worksheets("Tempdata").Cells(m + 1, 26).value & " " & y & " Total: " & Format(qm(qSR, RefInstr(5), 5, m, y - ifd1) * TimeStep / 3600.0F, "0") & "Wh/m2" & " Data completeness: " & Format(PerCentPossibleData, "0.0") & "%"
							.Text = TitleText
							tempVar = InStr(1, TitleText, "Total", CompareMethod.Text)
							' The characters from Total onward get the same smaller regular font
							' as in the Greek title.
							With .Characters(tempVar).Font
								.Bold = False
								.Size = 7
							End With
						End If
					End With
				End With
NextMonth:
			Next m
		Next y
		
AllChartsDone:
		On Error GoTo 0
		
		
		SRadGchartsheet.Cells(1, 1).Activate()
		With SRadGchartsheet
			' Columns K onward are hidden, and the page setup fits what remains one page wide by
			' four tall.
			rng = .Range(.Cells(1, 11), .Cells(1, MaxSheetCols))
			rng.EntireColumn.Hidden = True
			With .PageSetup
				.Zoom = False
				.FitToPagesWide = 1
				.FitToPagesTall = 4 ' does overwrite other Gcharts if less pages are filled
				.CenterHorizontally = True
				.Orientation = Excel.XlPageOrientation.xlPortrait
			End With
			.Activate()
			oxl.ActiveWindow.DisplayGridlines = False
		End With
		
		' The COM references held by this procedure are dropped before returning.
		SRadTsheet = Nothing
		SRadGchartsheet = Nothing
		Erase SRadGcharts
		
		
	End Sub

End Module
