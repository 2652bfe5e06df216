' Builds a per-day summary on the "Tempdata" sheet, one row per calendar day from the first to the
' last data date. Each row holds the date serial plus the day's mean, min and max wind speed in
' columns 6–9, the max gust in column 36, and the direction sector, mean, min, max and
' completeness in columns 105–109. Headers and the "DayChart" titles are written in Greek or
' English depending on GR. Daily figures come from qd and nqd lookups keyed by day, month and the
' year minus ifd1.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports AddinExpress.MSO
Imports Microsoft.Office.Interop
Partial Module Prep_Sheets

    Public Sub Prep_xx_DailyHistory()
        'And Daily max/min wind speed - direction
        oxl.StatusBar = "Preparing Daily average history..."
        Dim d As Integer, m As Integer, y As Integer, i As Integer, Valid As Boolean
        ' Days is the inclusive day count plus one, leaving a row for the header; e.g. 1 Jan to 3
        ' Jan gives DateDiff 2, so Days is 4: header plus three days.
        Dim Days As Integer = CInt(DateDiff(DateInterval.Day, DateOf1stData, DateOfLastData, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 2)
        curSheet = oxl.Worksheets("Tempdata")
        Dim d1st As Date, rng As Excel.Range, rngm As Excel.Range, rng36 As Excel.Range
        ' Row 0 holds the headers. Only the first Days rows fit into rng, so the extra last row is
        ' never written.
        Dim Data(Days + 1, 3)
        rng = curSheet.Range(NR(1, 6, Days, 9))
        rng36 = curSheet.Range(NR(1, 36, Days, 36))
        rngm = curSheet.Range(NR(1, 105, Days, 109))
        If GR Then
            Data(0, 0) = "Ημερομηνία"
            Data(0, 1) = "Μέση τιμή ημέρας"
            Data(0, 2) = "Ελάχιστο"
            Data(0, 3) = "Μέγιστη ταχύτητα " & Format(TimeStep / 60, "#") & "λεπτου ημέρας"
            rng36.Cells(1, 1).Value = "Μέγιστη Ριπή ημέρας"
            With rngm
                .Cells(1, 1).Value = "Τομέας Μέσης διεύθυνσης ημέρας"
                .Cells(1, 2).Value = "Μέση διεύθυνση ημέρας"
                .Cells(1, 3).Value = "Ελάχιστo διεύθυνσης ημέρας"
                .Cells(1, 4).Value = "Μέγιστο διεύθυνσης ημέρας"
                .Cells(1, 5).Value = "% Πληρότητα ημέρας"
            End With
            oxl.Worksheets("TimeCharts").ChartObjects("DayChart").Chart.Axes(2).AxisTitle.Caption = "Ταχύτητα ανέμου (m/s)"
            oxl.Worksheets("TimeCharts").ChartObjects("DayChart").Chart.ChartTitle.Text = "Διακύμανση της ταχύτητας ανέμου ανά ημέρα"
        Else
            Data(0, 0) = "Date"
            Data(0, 1) = "Daily Mean"
            Data(0, 2) = "Daily Min (" & Format(TimeStep / 60, "#") & "min data)"
            Data(0, 3) = "Daily Max (" & Format(TimeStep / 60, "#") & "min data)"
            rng36.Cells(1, 1).Value = "Max Gust of day"
            With rngm
                .Cells(1, 1).Value = "Daily Mean Sector"
                .Cells(1, 2).Value = "Daily Mean Direction"
                .Cells(1, 3).Value = "Daily Min Direction"
                .Cells(1, 4).Value = "Daily Max Direction"
                .Cells(1, 5).Value = "Daily % full"
            End With
            oxl.Worksheets("TimeCharts").ChartObjects("DayChart").Chart.Axes(2).AxisTitle.Caption = "Wind speed (m/s)"
            oxl.Worksheets("TimeCharts").ChartObjects("DayChart").Chart.ChartTitle.Text = "Variation of the wind speed per day"
        End If

        i = 0
        ' Comparing whole-day OA serials keeps the time of day from dropping the last day.
        While Int(DateOf1stData.ToOADate()) + i <= Int(DateOfLastData.ToOADate())
            d1st = DateAdd(DateInterval.Day, i, DateOf1stData)
            y = Year(d1st)
            m = Month(d1st)
            d = Day(d1st)
            Data(i + 1, 0) = Int(d1st.ToOADate)
            ' A day with no speed samples keeps only its date; its gust and direction cells stay
            ' empty.
            Valid = nqd(qU, RefInstr(1), d, m, y - ifd1) > 0
            If Valid Then
                Data(i + 1, 1) = qd(qU, RefInstr(1), 1, d, m, y - ifd1)
                Data(i + 1, 2) = qd(qU, RefInstr(1), 3, d, m, y - ifd1)
                Data(i + 1, 3) = qd(qU, RefInstr(1), 4, d, m, y - ifd1)
                If ReadInstr(6) Then
                    rng36.Cells(i + 2, 1).Value = qd(qUgust, RefInstr(1), 4, d, m, y - ifd1)
                End If
                tempSng = qd(qDir, RefInstr(2), 1, d, m, y - ifd1)
                ' The sector name comes from the Greek or English table, picked by SectorIndex of
                ' the mean direction.
                rngm.Cells(i + 2, 1).Value = IIf(GR, GRdirs(SectorIndex(tempSng)), Dirs(SectorIndex(tempSng)))
                rngm.Cells(i + 2, 2).Value = tempSng
                rngm.Cells(i + 2, 3).Value = qd(qDir, RefInstr(2), 3, d, m, y - ifd1)
                rngm.Cells(i + 2, 4).Value = qd(qDir, RefInstr(2), 4, d, m, y - ifd1)
                ' Completeness is the direction sample count over the expected samples per day;
                ' e.g. TimeStep 600 s expects 144, so 72 samples give 50.
                rngm.Cells(i + 2, 5).Value = CSng(nqd(qDir, RefInstr(2), d, m, y - ifd1)) / (3600 / TimeStep * 24) * 100
            End If
            i = i + 1
        End While
        ' Speeds are written in one block, while gust and direction were written cell by cell
        ' inside the loop.
        rng.Value = Data
        For i = 1 To 5
            ' The five direction columns take the fill colour of the date column.
            rngm.Columns(i).Interior.ColorIndex = rng.Columns(1).Interior.ColorIndex
        Next i
        Erase Data
        rng = Nothing
        rng36 = Nothing
        rngm = Nothing
        curSheet = Nothing

    End Sub

End Module
