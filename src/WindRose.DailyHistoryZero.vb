' Fills the Tempdata worksheet with one row per calendar day between the first and last data
' dates, and labels the daily wind chart on TimeCharts. Headers and titles are in Greek or English
' depending on GR. Columns 6 to 9 and 36 hold daily speed values and columns 105 to 109 hold
' direction values, both read from qd and nqd. Columns 100 to 104 repeat the speed columns.
Imports System.IO
Imports AddinExpress.MSO
Imports AddinExpress
Imports System.Reflection
Imports Microsoft.Office.Interop

Partial Module WindRose
    Sub Prep_DailyHistory0()
        Dim Year1, Month1, Day1, iCol As Integer
        Dim CurrDay As Date
        oxl.StatusBar = "Preparing Daily History chart..."
        curSheet = oxl.Worksheets("Tempdata")

        If GR Then
            curSheet.Cells(1, 6).Value = "Ημερομηνία"
            curSheet.Cells(1, 7).Value = "Μέση τιμή ημέρας"
            curSheet.Cells(1, 8).Value = "Ελάχιστο"
            ' TimeStep is divided by 60 for the header, so a TimeStep of 600 appears as "10".
            curSheet.Cells(1, 9).Value = "Μέγιστη ταχύτητα " & Format(TimeStep / 60, "#") & "λεπτου ημέρας"
            curSheet.Cells(1, 36).Value = "Μέγιστη Ριπή ημέρας"
            curSheet.Cells(1, 105).Value = "Τομέας Μέσης διεύθυνσης ημέρας"
            curSheet.Cells(1, 106).Value = "Μέση διεύθυνση ημέρας"
            curSheet.Cells(1, 107).Value = "Ελάχιστo διεύθυνσης ημέρας"
            curSheet.Cells(1, 108).Value = "Μέγιστο διεύθυνσης ημέρας"
            curSheet.Cells(1, 109).Value = "% Πληρότητα ημέρας"
            oxl.Worksheets("TimeCharts").ChartObjects("DayChart").Chart.Axes(2).AxisTitle.Caption = "Ταχύτητα ανέμου (m/s)"
            oxl.Worksheets("TimeCharts").ChartObjects("DayChart").Chart.ChartTitle.Text = "Διακύμανση της ταχύτητας ανέμου ανά ημέρα"
        Else
            curSheet.Cells(1, 6).Value = "Date"
            curSheet.Cells(1, 7).Value = "Daily Mean"
            curSheet.Cells(1, 8).Value = "Daily Min (" & Format(TimeStep / 60, "#") & "min data)"
            curSheet.Cells(1, 9).Value = "Daily Max (" & Format(TimeStep / 60, "#") & "min data)"
            curSheet.Cells(1, 36).Value = "Max Gust of day"
            curSheet.Cells(1, 105).Value = "Daily Mean Sector"
            curSheet.Cells(1, 106).Value = "Daily Mean Direction"
            curSheet.Cells(1, 107).Value = "Daily Min Direction"
            curSheet.Cells(1, 108).Value = "Daily Max Direction"
            curSheet.Cells(1, 109).Value = "Daily % full"
            oxl.Worksheets("TimeCharts").ChartObjects("DayChart").Chart.Axes(2).AxisTitle.Caption = "Wind speed (m/s)"
            oxl.Worksheets("TimeCharts").ChartObjects("DayChart").Chart.ChartTitle.Text = "Variation of the wind speed per day"
        End If
        ' Columns 100 to 104 reuse the headers just written, so they follow the chosen language.
        curSheet.Cells(1, 100).Value = curSheet.Cells(1, 6).Value
        curSheet.Cells(1, 101).Value = curSheet.Cells(1, 7).Value
        curSheet.Cells(1, 102).Value = curSheet.Cells(1, 8).Value
        curSheet.Cells(1, 103).Value = curSheet.Cells(1, 9).Value
        curSheet.Cells(1, 104).Value = curSheet.Cells(1, 36).Value
        Dim tday As Integer = 0
        ' Whole-day serial numbers are compared, so the time of day of the first and last records
        ' is ignored. The last day is still written, and each day gets a row even when it has no
        ' data.
        Do Until Int(DateOf1stData.ToOADate) + tday > Int(DateOfLastData.ToOADate)
            CurrDay = DateAdd(DateInterval.Day, tday, DateOf1stData)
            Year1 = Year(CurrDay)
            Month1 = Month(CurrDay)
            Day1 = Microsoft.VisualBasic.Day(CurrDay)
            ' Rows start at 2 because row 1 holds the headers. The date is stored as a whole
            ' serial number with no time part.
            curSheet.Cells(tday + 2, 6).Value = Int(CurrDay.ToOADate)
            curSheet.Cells(tday + 2, 100).Value = curSheet.Cells(tday + 2, 6).Value

            'write wspeed if valid no of data
            If nqd(qU, RefInstr(1), (Day1), Month1, Year1 - ifd1) > 0 Then
                curSheet.Cells(tday + 2, 7).Value = qd(qU, RefInstr(1), 1, Day1, Month1, Year1 - ifd1)
                curSheet.Cells(tday + 2, 8).Value = qd(qU, RefInstr(1), 3, Day1, Month1, Year1 - ifd1)
                curSheet.Cells(tday + 2, 9).Value = qd(qU, RefInstr(1), 4, Day1, Month1, Year1 - ifd1)
                ' The gust column is written only when ReadInstr(6) is set. Otherwise column 36,
                ' and the copy in column 104, stay empty.
                If ReadInstr(6) Then curSheet.Cells(tday + 2, 36).Value = qd(qUgust, RefInstr(1), 4, Day1, Month1, Year1 - ifd1)
                tempSng = qd(qDir, RefInstr(2), 1, Day1, Month1, Year1 - ifd1)
                ' The sector label comes from the Greek or English direction list, using the same
                ' index computed from the daily mean direction.
                curSheet.Cells(tday + 2, 105).Value = IIf(GR, GRdirs(SectorIndex(tempSng)), Dirs(SectorIndex(tempSng)))
                curSheet.Cells(tday + 2, 106).Value = tempSng
                curSheet.Cells(tday + 2, 107).Value = qd(qDir, RefInstr(2), 3, Day1, Month1, Year1 - ifd1)
                curSheet.Cells(tday + 2, 108).Value = qd(qDir, RefInstr(2), 4, Day1, Month1, Year1 - ifd1)
                ' Completeness counts the direction records against the expected number per day.
                ' With a TimeStep of 600 that is 3600/600*24 = 144, so 72 records give 50.
                curSheet.Cells(tday + 2, 109).Value = nqd(qDir, RefInstr(2), Day1, Month1, Year1 - ifd1) / (3600 / TimeStep * 24) * 100
                curSheet.Cells(tday + 2, 101).Value = curSheet.Cells(tday + 2, 7).Value
                curSheet.Cells(tday + 2, 102).Value = curSheet.Cells(tday + 2, 8).Value
                curSheet.Cells(tday + 2, 103).Value = curSheet.Cells(tday + 2, 9).Value
                curSheet.Cells(tday + 2, 104).Value = curSheet.Cells(tday + 2, 36).Value
            End If
            tday = tday + 1
        Loop
        ' Columns 100 to 109 take the fill of column 6, which also covers the direction columns
        ' from column 105.
        For iCol = 100 To 109
            ' Each column copies only the colour index of column 6.
            curSheet.Columns(iCol).Interior.ColorIndex = curSheet.Columns(6).Interior.ColorIndex
        Next
        curSheet = Nothing
    End Sub

End Module
