' Builds two Excel outputs from monthly, daily and hourly statistics that are already computed.
' Prep_TempT deletes any existing "TempT" sheet and adds a new one after "Tables". It then writes
' one 33-row by 26-column block for each month that has temperature samples: days as rows, hours
' as columns, plus a daily-mean column. Prep_ALL_Umean_per_hour writes each month's hourly mean
' wind speeds as a two-column list in columns 30 and 31 of "TempData". Both subs need ReadInstr to
' succeed, take month names from column 26 of the data sheet, and share the module-level curSheet
' and rng.
Option Strict Off
Option Explicit On

Imports Microsoft.Office.Interop
Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Color
Imports System.Reflection
Imports AddinExpress.MSO

Partial Module Prep_Sheets

	Public Sub Prep_TempT()
		Dim k As Integer

		Dim wTempT As Integer

		Dim ir As Integer

		k = 0
		' Any earlier TempT sheet is deleted so the name is free. Alerts are off around Delete so
		' Excel does not ask for confirmation.
		Do While k < oxl.ActiveWorkbook.Worksheets.Count
			k = k + 1
			If oxl.ActiveWorkbook.Worksheets.Item(k).Name = "TempT" Then
				oxl.ActiveWorkbook.Worksheets(k).Activate()
				oxl.DisplayAlerts = False
				oxl.ActiveWorkbook.Worksheets.Item(k).Delete()
				oxl.DisplayAlerts = True
			End If
		Loop

		' If instrument 4 cannot be read, the sub returns after the old sheet is gone and before a
		' new one is made.
		If Not ReadInstr(4) Then Return

		curSheet = Nothing
		'Create new Worksheet 
		curSheet = oxl.ActiveWorkbook.Worksheets.Add(Missing.Value, oxl.Worksheets("Tables"), Missing.Value, Missing.Value)
		With curSheet
			.Name = "TempT"
			.Rows.Font.Size = 6
			.Rows.RowHeight = 8
			.Columns.ColumnWidth = 2.6
			.Columns(1, Missing.Value).ColumnWidth = 4.0
			.Activate()
		End With
		oxl.ActiveWindow.DisplayGridlines = False

		With curSheet.Cells(1, 6)
			.Font.Bold = True
			.Font.ColorIndex = 41
			.Font.Size = 12
			.RowHeight = 17
			If GR Then
				.Value = "Μέση ωριαία θερμοκρασία ανά ημέρα και ώρα"
			Else
				.Value = "Mean Temperature per day and hour"
			End If
		End With

		Dim ijh As Integer
		Dim icd As Integer
		Dim icol As Integer
		Dim StartDate, EndDate As Date
		Dim header As Object
		Dim S As String
		Dim ncol As Integer

		ir = 2
		ncol = 1
		wTempT = ir

		For iy = Year(DateOf1stData) To Year(DateOfLastData)
			For im = 1 To 12
				' GoTo 97 jumps to Next im, which skips months before the first data month. Exit
				' For stops the month loop after the last data month.
				If iy = Year(DateOf1stData) And im < Month(DateOf1stData) Then
					GoTo 97
				End If
				If iy = Year(DateOfLastData) And im > Month(DateOfLastData) Then
					Exit For
				End If

				' A month with no temperature samples writes nothing and leaves wTempT unchanged,
				' so blocks stay contiguous.
				If nqm(qTemp, RefInstr(4), im, iy - ifd1) = 0 Then GoTo 97
				S = oxl.Worksheets("Tempdata").Cells(im + 1, 26).value & " " & CStr(iy)

				icd = wTempT
				' Row 0 holds the title and row 1 the hour labels. Rows 2 to 32 hold days 1 to 31.
				' Column 0 holds labels, columns 1 to 24 hold hours 0 to 23, and column 25 holds
				' the daily mean.
				ReDim header(33, 0 To 25)
				header(0, 0) = S
				If GR Then
					header(1, 0) = "Ώρα"
					header(1, 25) = "μ.ο."
				Else
					header(1, 0) = "Hour"
					header(1, 25) = "Mean"
				End If
				For id = 1 To 31
					header(id + 1, 0) = id
				Next
				For ij = 0 To 23
					header(1, ij + 1) = ij
				Next

				'Temperature  
				If nqm(qTemp, RefInstr(4), im, iy - ifd1) > 0 Then
					oxl.StatusBar = "Preparing Mean Temperature per hour & day ..." & S
					StartDate = DateSerial(iy, im, 1)
					EndDate = DateAdd(DateInterval.Month, 1, StartDate)
					' Completeness compares the sample count with the possible samples in the
					' month. For example, a 30-day month with TimeStep 600 allows 30*24*3600/600 =
					' 4320 samples, so 2160 samples give 50.0%.
					PerCentPossibleData = 100 * nqm(qTemp, RefInstr(4), im, iy - ifd1) / ((EndDate.ToOADate - StartDate.ToOADate) * 24 * 3600 / TimeStep)
					If GR Then
						header(0, 5) = "Μέση θερμοκρασία: " & Format(qm(qTemp, RefInstr(4), 1, im, iy - ifd1), "0.0") & "°C   Πληρότητα δεδομένων: " & Format(PerCentPossibleData, "0.0") & "%"
					Else
						header(0, 5) = "Mean Temperature: " & Format(qm(qTemp, RefInstr(4), 1, im, iy - ifd1), "0.0") & "°C   Data completeness: " & Format(PerCentPossibleData, "0.0") & "%"
					End If

					For ijd = 1 To 31
						For ijh = 0 To 23
							icol = ncol + 1 + ijh
							' A cell whose hour or day count is zero stays Empty and shows blank
							' on the sheet.
							If nqh(qTemp, RefInstr(4), ijh, ijd, im, iy - ifd1) > 0 Then header(ijd + 1, ijh + 1) = qh(qTemp, RefInstr(4), 1, ijh, ijd, im, iy - ifd1)
						Next ijh
						If nqd(qTemp, RefInstr(4), ijd, im, iy - ifd1) > 0 Then header(ijd + 1, 25) = qd(qTemp, RefInstr(4), 1, ijd, im, iy - ifd1)
					Next ijd
				End If

				rng = curSheet.Range(curSheet.Cells(icd, ncol), curSheet.Cells(icd + 33 - 1, ncol + 25))

				With rng
					.NumberFormat = "0.0"
					' Block row 3 is day 1, so the shaded rows 6–8, 12–14, …, 30–32 band days 4–6,
					' 10–12 and so on up to 28–30.
					For ij = 6 To 30 Step 6
						.Rows(ij).Interior.color = ColorTranslator.ToOle(Gainsboro)
						.Rows(ij + 1).Interior.color = ColorTranslator.ToOle(Gainsboro)
						.Rows(ij + 2).Interior.color = ColorTranslator.ToOle(Gainsboro)
					Next ij

					'Hours 
					.Columns(1).Font.ColorIndex = 2
					.Columns(1).NumberFormat = "General"
					.Columns(1).Font.Bold = True
					.Columns(1).Interior.color = ColorTranslator.ToOle(System.Drawing.Color.Teal)

					'Mean
					.Columns(26).Interior.color = ColorTranslator.ToOle(Silver)
					.Columns(26).ColumnWidth = 3.4

					'Dates
					.Rows(1).RowHeight = 17
					.Rows(1).Interior.ColorIndex = Excel.XlColorIndex.xlColorIndexAutomatic
					.Rows(2).Font.ColorIndex = 2
					.Rows(2).Font.Bold = True
					.Rows(2).NumberFormat = "General"
					.Rows(2).Interior.ColorIndex = 41

					With .Borders(Excel.XlBordersIndex.xlEdgeLeft)
						.LineStyle = Excel.XlLineStyle.xlDouble
						.Weight = Excel.XlBorderWeight.xlThick
						.ColorIndex = Excel.XlColorIndex.xlColorIndexAutomatic
					End With
					With .Borders(Excel.XlBordersIndex.xlEdgeTop)
						.LineStyle = Excel.XlLineStyle.xlDouble
						.Weight = Excel.XlBorderWeight.xlThick
						.ColorIndex = Excel.XlColorIndex.xlColorIndexAutomatic
					End With
					With .Borders(Excel.XlBordersIndex.xlEdgeBottom)
						.LineStyle = Excel.XlLineStyle.xlDouble
						.Weight = Excel.XlBorderWeight.xlThick
						.ColorIndex = Excel.XlColorIndex.xlColorIndexAutomatic
					End With
					With .Borders(Excel.XlBordersIndex.xlEdgeRight)
						.LineStyle = Excel.XlLineStyle.xlDouble
						.Weight = Excel.XlBorderWeight.xlThick
						.ColorIndex = Excel.XlColorIndex.xlColorIndexAutomatic
					End With

					'Colors for first row
					With .Cells(1, 1)
						.Interior.ColorIndex = Excel.XlColorIndex.xlColorIndexAutomatic
						.Font.ColorIndex = 1
						.Font.Bold = True
					End With
					With .Cells(1, 6).Font
						.ColorIndex = 1
						.Bold = False
						.Size = 10
					End With

					' The whole array is written in one assignment, after the formatting above.
					.Value = header

				End With
				header = Nothing
				' The next month's block starts 33 rows lower.
				wTempT = wTempT + 33
97:		Next im
		Next iy

		curSheet = Nothing

	End Sub

	''' <summary>
	''' For each month with wind data, writes a label row followed by 744 rows (31 days × 24 hours).
	''' The day number appears only on each day's hour-0 row.
	''' </summary>
	Public Sub Prep_ALL_Umean_per_hour()

		Dim wAllUMh As Integer
		Dim ind As Integer
		Dim HourCnt As Integer

		Dim ir1 As Object
		Dim S As String

		Dim z As Integer

		If Not ReadInstr(1) Then Return

		wAllUMh = 2
		' Column 30 gets day numbers or month labels, and column 31 gets the speeds.
		ind = 30
		curSheet = oxl.Worksheets("TempData")
		If GR Then
			curSheet.Cells(wAllUMh - 1, ind).Value = "Ημέρα του μήνα"
			curSheet.Cells(wAllUMh - 1, ind + 1).Value = "μ.ο. ταχύτητας/ώρα"
		Else
			curSheet.Cells(wAllUMh - 1, ind).Value = "day of month"
			curSheet.Cells(wAllUMh - 1, ind + 1).Value = "mean wind speed/hour"
		End If

		''ALL 
		For iy = Year(DateOf1stData) To Year(DateOfLastData)
			For im = 1 To 12
				If iy = Year(DateOf1stData) And im < Month(DateOf1stData) Then
					GoTo 999
				End If
				If iy = Year(DateOfLastData) And im > Month(DateOfLastData) Then
					Exit For
				End If
				If nqm(qU, RefInstr(1), im, iy - ifd1) = 0 Then GoTo 999
				' Row index is (day−1)*24+hour. For example, day 2, hour 5 goes to row 29.
				ReDim ir1(743, 1)
				S = curSheet.Cells(im + 1, 26).value & ", " & CStr(iy)
				oxl.StatusBar = "Writing ALL mean wind speeds per hour..." & S
				curSheet.Cells(wAllUMh, ind).Value = S
				wAllUMh = wAllUMh + 1
				z = wAllUMh
				For ijd = 1 To 31
					For HourCnt = 0 To 23
						If HourCnt = 0 Then ir1((ijd - 1) * 24 + HourCnt, 0) = ijd
						If nqh(qU, RefInstr(1), HourCnt, ijd, im, iy - ifd1) > 0 Then ir1((ijd - 1) * 24 + HourCnt, 1) = qh(qU, RefInstr(1), 1, HourCnt, ijd, im, iy - ifd1)
						' The row counter advances 744 per month whether or not data exist, plus 1
						' for the label row.
						wAllUMh = wAllUMh + 1
					Next HourCnt
				Next ijd
				' When a month's rows would pass MaxSheetRows, all remaining months are skipped.
				' That month's label, already written, keeps no data below it.
				If wAllUMh <= MaxSheetRows Then
					rng = curSheet.Range(curSheet.Cells(z, ind), curSheet.Cells(wAllUMh - 1, ind + 1))
					rng.Value = ir1
					ir1 = Nothing
				Else
					GoTo 1000
				End If
999:    Next im
		Next iy

1000:
		' The array and the sheet reference are released on both exit paths.
		ir1 = Nothing

		curSheet = Nothing

	End Sub

End Module
