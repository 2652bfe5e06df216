' Builds a per-day history of wind speed, gust and direction on the Tempdata sheet and points the
' DayChart on TimeCharts at it. The day loop fills three in-memory arrays with one header row and
' one row per calendar day, reading each day's values through qd and nqd. The arrays are then
' written to Tempdata in a single block each, starting at column 100. Finally the chart series are
' bound to those columns, so the column numbers used in the write and in the chart binding must
' stay in step.
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.Interaction
Imports Microsoft.VisualBasic.Strings
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.Excel.Constants

Imports GigaSoft.ProEssentials.Enums


Module Prep_Sheets
    Public Sub Prep_DailyHistory()
        Dim i As Integer
        Dim TRng As Range
        Dim icnt As Integer
        Dim RR As Range
        Dim PRng As Range
        Dim day As Integer
        Dim month As Integer
        Dim year As Integer

        oxl.StatusBar = "Preparing Daily average history..."
        '==================== 9 ========================

        '====================== Prepare sheet "Tempdata=========================
        icnt = DateDiff(DateInterval.Day, DateOf1stData, DateOfLastData) + 2
        ' icnt is the number of days in the span plus one for the header row, e.g. Jan 1 to Jan 3
        ' gives DateDiff 2, so icnt is 4. Row 0 of each array holds headers and row i+1 holds day
        ' i.
        Dim TempMainData(icnt, 3) As Object
        Dim TempGusts(icnt, 0) As Object
        Dim TempDirData(icnt, 4) As Object

        If GR Then
            ' Headers are Greek when GR is set, otherwise English. TimeStep/60 formatted with "#"
            ' turns the step into whole minutes, e.g. 600 gives "10".
            TempMainData(0, 0) = "Ημερομηνία"
            TempMainData(0, 1) = "Μέση τιμή ημέρας"
            TempMainData(0, 2) = "Ελάχιστο"
            TempMainData(0, 3) = "Μέγιστη ταχύτητα " & Format((TimeStep/60), "#") & "λεπτου ημέρας"

            TempGusts(0, 0) = "Μέγιστη Ριπή ημέρας"

            TempDirData(0, 0) = "Τομέας Μέσης διεύθυνσης ημέρας"
            TempDirData(0, 1) = "Μέση διεύθυνση ημέρας"
            TempDirData(0, 2) = "Ελάχιστo διεύθυνσης ημέρας"
            TempDirData(0, 3) = "Μέγιστο διεύθυνσης ημέρας"
            TempDirData(0, 4) = "% Πληρότητα ημέρας"

        Else

            TempMainData(0, 0) = "Date"
            TempMainData(0, 1) = "Daily Mean"
            TempMainData(0, 2) = "Daily Min (" & Format((TimeStep/60), "#") & "min data)"
            TempMainData(0, 3) = "Daily Max (" & Format((TimeStep/60), "#") & "min data)"

            TempGusts(0, 0) = "Max Gust of day"

            TempDirData(0, 0) = "Daily Mean Sector"
            TempDirData(0, 1) = "Daily Mean Direction"
            TempDirData(0, 2) = "Daily Min Direction"
            TempDirData(0, 3) = "Daily Max Direction"
            TempDirData(0, 4) = "Daily % full"
        End If
        '*************************************************************************
        '==============================================================
        '
        ' reading and writing averages per day history data
        '
        '==============================================================
        i = 0
        ' Whole-day serials from Int of the OA dates are compared, so the time of day on the first
        ' or last date does not change how many days are covered.
        Do While (Int(DateOf1stData.ToOADate()) + i <= Int(DateOfLastData.ToOADate()))

            Dim TempDate As Date = DateAdd(DateInterval.Day, i, DateOf1stData)
            year = Microsoft.VisualBasic.DateAndTime.Year(TempDate)
            month = Microsoft.VisualBasic.DateAndTime.Month(TempDate)
            day = Microsoft.VisualBasic.DateAndTime.Day(TempDate)

            ' The date is stored as an integer serial. The "m/d/yyyy" format set on that column
            ' later makes Excel display it as a date.
            TempMainData(i + 1, 0) = Int(TempDate.ToOADate())

            ' Days for which nqd gives zero keep empty cells in every array, which leaves gaps in
            ' the chart. The year is always passed shifted by ifd1.
            If nqd(qU, RefInstr(1), day, month, year - ifd1) > 0 Then
                '=== Wind speed ===
                TempMainData(i + 1, 1) = qd(qU, RefInstr(1), 1, day, month, year - ifd1)
                ' Value indices 1, 3 and 4 feed the columns headed mean, min and max.
                TempMainData(i + 1, 2) = qd(qU, RefInstr(1), 3, day, month, year - ifd1)
                TempMainData(i + 1, 3) = qd(qU, RefInstr(1), 4, day, month, year - ifd1)

                '=== Gusts ===
                If ReadInstr(6) Then TempGusts(i + 1, 0) = qd(qUgust, RefInstr(1), 4, day, month, year - ifd1)

                '=== Wind direction ===
                tempSng = qd(qDir, RefInstr(2), 1, day, month, year - ifd1)

                ' The sector label is looked up from the day's mean direction, using the Greek or
                ' English label table.
                TempDirData(i + 1, 0) = IIf(GR, GRdirs(SectorIndex(tempSng)), Dirs(SectorIndex(tempSng)))
                TempDirData(i + 1, 1) = tempSng
                TempDirData(i + 1, 2) = qd(qDir, RefInstr(2), 3, day, month, year - ifd1)
                TempDirData(i + 1, 3) = qd(qDir, RefInstr(2), 4, day, month, year - ifd1)

                ' The count is divided by the expected samples per day. For example, with TimeStep
                ' 600, 3600/600*24 gives 144, so 72 samples yields 50.
                TempDirData(i + 1, 4) = nqd(qDir, RefInstr(2), day, month, year - ifd1) / (3600 / TimeStep * 24) * 100      'samples per day = 86400/Timestep
            End If
            i = i + 1
        Loop

        curSheet = oxl.Worksheets("Tempdata")
        ' Each range spans rows 1 to icnt+1, which matches the array's 0..icnt rows, so the header
        ' lands in row 1. Columns 100–103 hold main data, 104 holds gusts and 105–109 hold
        ' direction.
        TRng = curSheet.Range(NR(1, 100, icnt + 1, 103))
        TRng.Value = TempMainData
        RR = curSheet.Range(NR(1, 104, icnt + 1, 104))
        RR.Value = TempGusts
        PRng = curSheet.Range(NR(1, 105, icnt + 1, 109))
        PRng.Value = TempDirData
        '=====    Custom number formats    =====

        TRng.Columns(1).NumberFormat = "m/d/yyyy"
        ' The "0.0" format on PRng also covers the text sector column, which it does not alter.
        TRng.Columns(2).NumberFormat = "0.00"
        TRng.Columns(3).NumberFormat = "0.00"
        TRng.Columns(4).NumberFormat = "0.00"
        RR.NumberFormat = "0.00"
        PRng.NumberFormat = "0.0"

        ' Dropping these references releases the arrays and the COM Range objects before the chart
        ' is edited.
        TempMainData = Nothing
        TempGusts = Nothing
        TempDirData = Nothing
        TRng = Nothing
        RR = Nothing
        PRng = Nothing

        '=====    Edit Data required for chart on sheet TIMECharts    =====

        With curSheet
            ' Columns 6–9 and 36 are emptied of both values and formats so that no earlier results
            ' remain there.
            .Columns(6).clearcontents
            .Columns(6).clearformats

            .Columns(7).clearcontents
            .Columns(7).clearformats

            .Columns(8).clearcontents
            .Columns(8).clearformats

            .Columns(9).clearcontents
            .Columns(9).clearformats

            ' Prepare for statistics
            .Columns(36).clearcontents
            .Columns(36).clearformats
        End With
        curSheet = Nothing
        With oxl.Worksheets("TimeCharts").ChartObjects("DayChart").Chart
            ' Each series takes its name from the header cell in row 1, and its values from row 2
            ' down against the date column. Series 1 shows gusts, series 2 the daily max and
            ' series 3 the daily mean.
            .SeriesCollection(1).name = "=TempData!" & NumRC(1, 104)
            .SeriesCollection(1).XValues = "TempData!" & NR(2, 100, icnt + 1, 100)
            .SeriesCollection(1).Values = "TempData!" & NR(2, 104, icnt + 1, 104)

            .SeriesCollection(2).name = "=TempData!" & NumRC(1, 103)
            .SeriesCollection(2).XValues = "TempData!" & NR(2, 100, icnt + 1, 100)
            .SeriesCollection(2).Values = "TempData!" & NR(2, 103, icnt + 1, 103)

            .SeriesCollection(3).name = "=TempData!" & NumRC(1, 101)
            .SeriesCollection(3).XValues = "TempData!" & NR(2, 100, icnt + 1, 100)
            .SeriesCollection(3).Values = "TempData!" & NR(2, 101, icnt + 1, 101)

            If GR Then
                .Axes(XlAxisType.xlValue).AxisTitle.Caption = "Ταχύτητα ανέμου (m/s)"
                .ChartTitle.Text = "Διακύμανση της ταχύτητας ανέμου ανά ημέρα"
            Else
                .Axes(XlAxisType.xlValue).AxisTitle.Caption = "Wind speed (m/s)"
                .ChartTitle.Text = "Variation of the wind speed per day"
            End If
        End With
    End Sub
End Module
