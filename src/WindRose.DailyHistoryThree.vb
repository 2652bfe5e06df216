' Builds the per-day table behind the Daily History chart on the Tempdata sheet. It writes headers
' in Greek or English depending on GR and retitles the DayChart on TimeCharts to match. It then
' fills one row for each calendar day from the first to the last data date: the date, mean/min/max
' speed, gust and direction figures, and percent completeness. The date and speed columns are
' mirrored into columns 100–104. Those columns and the direction columns 105–109 are then given
' column 6's fill colour.
Imports AddinExpress.MSO
Imports System.Runtime.InteropServices

Partial Module WindRose


    Sub Prep_DailyHistory3()
        Dim i As Integer, d As Integer, m As Integer, y As Integer
        Dim dtD As Date
        With oxl
            .StatusBar = "Preparing Daily History chart..."
            curSheet = .Worksheets("Tempdata")
        End With
        With curSheet
            If GR Then
                .Cells(1, 6).Value = "Ημερομηνία"
                .Cells(1, 7).Value = "Μέση τιμή ημέρας"
                .Cells(1, 8).Value = "Ελάχιστο"
                .Cells(1, 9).Value = "Μέγιστη ταχύτητα " & Format(TimeStep / 60, "#") & "λεπτου ημέρας"
                .Cells(1, 36).Value = "Μέγιστη Ριπή ημέρας"
                .Cells(1, 105).Value = "Τομέας Μέσης διεύθυνσης ημέρας"
                .Cells(1, 106).Value = "Μέση διεύθυνση ημέρας"
                .Cells(1, 107).Value = "Ελάχιστo διεύθυνσης ημέρας"
                .Cells(1, 108).Value = "Μέγιστο διεύθυνσης ημέρας"
                .Cells(1, 109).Value = "% Πληρότητα ημέρας"
                oxl.Worksheets("TimeCharts").ChartObjects("DayChart").Chart.Axes(2).AxisTitle.Caption = "Ταχύτητα ανέμου (m/s)"
                oxl.Worksheets("TimeCharts").ChartObjects("DayChart").Chart.ChartTitle.Text = "Διακύμανση της ταχύτητας ανέμου ανά ημέρα"
            Else
                .Cells(1, 6).Value = "Date"
                .Cells(1, 7).Value = "Daily Mean"
                .Cells(1, 8).Value = "Daily Min (" & Format(TimeStep / 60, "#") & "min data)"
                .Cells(1, 9).Value = "Daily Max (" & Format(TimeStep / 60, "#") & "min data)"
                .Cells(1, 36).Value = "Max Gust of day"
                .Cells(1, 105).Value = "Daily Mean Sector"
                .Cells(1, 106).Value = "Daily Mean Direction"
                .Cells(1, 107).Value = "Daily Min Direction"
                .Cells(1, 108).Value = "Daily Max Direction"
                .Cells(1, 109).Value = "Daily % full"
                oxl.Worksheets("TimeCharts").ChartObjects("DayChart").Chart.Axes(2).AxisTitle.Caption = "Wind speed (m/s)"
                oxl.Worksheets("TimeCharts").ChartObjects("DayChart").Chart.ChartTitle.Text = "Variation of the wind speed per day"
            End If
            ' Columns 100–104 repeat the date, speed and gust headers, so they stay in step with
            ' whichever language was chosen above.
            .Cells(1, 100).Value = .Cells(1, 6).Value
            .Cells(1, 101).Value = .Cells(1, 7).Value
            .Cells(1, 102).Value = .Cells(1, 8).Value
            .Cells(1, 103).Value = .Cells(1, 9).Value
            .Cells(1, 104).Value = .Cells(1, 36).Value

            i = 0
            ' Comparing the whole-day parts of the OLE dates includes partly covered first and
            ' last days. Each day i lands on row i+2, below the header row.
            Do While Int(DateOf1stData.ToOADate) + i <= Int(DateOfLastData.ToOADate)
                dtD = DateAdd(DateInterval.Day, i, DateOf1stData)
                y = Year(dtD)
                m = Month(dtD)
                d = Day(dtD)

                .Cells(i + 2, 6).Value = Int(dtD.ToOADate) 'Date
                .Cells(i + 2, 100).Value = .Cells(i + 2, 6).Value
                ' When no speed records exist for the day, only the date is written on its row.
                If nqd(qU, RefInstr(1), d, m, y - ifd1) > 0 Then
                    .Cells(i + 2, 7).Value = qd(qU, RefInstr(1), 1, d, m, y - ifd1)    'Tav speed
                    .Cells(i + 2, 8).Value = qd(qU, RefInstr(1), 3, d, m, y - ifd1)    'min speed
                    .Cells(i + 2, 9).Value = qd(qU, RefInstr(1), 4, d, m, y - ifd1)    'max speed
                    If ReadInstr(6) Then .Cells(i + 2, 36).Value = qd(qUgust, RefInstr(1), 4, d, m, y - ifd1) 'max Gust of day

                    tempSng = qd(qDir, RefInstr(2), 1, d, m, y - ifd1)   'Tav Dir
                    ' Stores the mean direction's sector label, taken from GRdirs or Dirs to match
                    ' the header language.
                    .Cells(i + 2, 105).Value = IIf(GR, GRdirs(SectorIndex(tempSng)), Dirs(SectorIndex(tempSng)))  'Dir sector
                    .Cells(i + 2, 106).Value = tempSng              'Tav Dir
                    .Cells(i + 2, 107).Value = qd(qDir, RefInstr(2), 3, d, m, y - ifd1)  'min Dir
                    .Cells(i + 2, 108).Value = qd(qDir, RefInstr(2), 4, d, m, y - ifd1)   'max Dir
                    ' 3600 / TimeStep * 24 is the number of time steps in a day. For example, with
                    ' TimeStep = 600 there are 144 steps, so 72 direction records give 50%.
                    .Cells(i + 2, 109).Value = CSng(nqd(qDir, RefInstr(2), d, m, y - ifd1)) / (3600 / TimeStep * 24) * 100 'Nof daily data/day in %

                    .Cells(i + 2, 101).Value = .Cells(i + 2, 7).Value
                    .Cells(i + 2, 102).Value = .Cells(i + 2, 8).Value
                    .Cells(i + 2, 103).Value = .Cells(i + 2, 9).Value
                    .Cells(i + 2, 104).Value = .Cells(i + 2, 36).Value
                End If
                i = i + 1
            Loop
            ' Gives columns 100–109 the same interior ColorIndex as column 6.
            For i = 100 To 109
                .Columns(i).Interior.ColorIndex = .Columns(6).Interior.ColorIndex
            Next
        End With
        ' Clears the module-level sheet reference once the table is filled.
        curSheet = Nothing
    End Sub

End Module
