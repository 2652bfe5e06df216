Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing
Imports System.IO
Imports Microsoft
Imports System.Math

Partial Module WindRose
    '
    ' EXCEL™ Interops
    '
    ' variables related to Charts
    '

    Sub Prep_Diurnal()
        oxl.StatusBar = "Preparing Diurnal chart..."
        curSheet = oxl.Worksheets("Tempdata")
        Dim d5 As Object = New Object(324, 2) {} '323 weather measures + titles per year + annual values
        ' Part extracted from original TimeChart.vb-Prep_chartTab() sub...
        '
        ' read the hourly data file
        FileOpen(4, "rose.hou", OpenMode.Input) ' lecture du fichier temporaire
        If GR Then
            oxl.Worksheets("TimeCharts").ChartObjects("HourChart").Chart.ChartTitle.Text = "Μεταβολή της ταχύτητας ανά ώρα"
            d5(0, 0) = "Ώρα"
            d5(0, 1) = "Ταχύτητα ανέμου (m/s)"
            d5(0, 2) = "Παραγωγή Α/Γς (kWh)"
        Else
            oxl.Worksheets("TimeCharts").ChartObjects("HourChart").Chart.ChartTitle.Text = "Mean Hourly wind speed variation"
            d5(0, 0) = "Hour"
            d5(0, 1) = "Wind speed (m/s)"
            d5(0, 2) = "WT Production (kWh)"
        End If
        '
        ' then fill the datasheet with new values
        '
        For i = 1 To 24
            ' The file must hold at least 24 lines, or LineInput fails at end of file.
            ligne = LineInput(4)
            d5(i, 0) = Val(Mid(ligne, 1, 3))
            d5(i, 1) = Val(Mid(ligne, 4, 8))
            d5(i, 2) = Val(Mid(ligne, 13, 14))
        Next i
        FileClose(4)
        If EraseFiles Then Kill("rose.hou")  ' removes temporary file for data table
        '
        ' same for the table of 12 months x 24 hours
        '
        oxl.StatusBar = "Preparing 12 Diurnal charts; one per month..."
        FileOpen(4, "rose.12m", OpenMode.Input) ' 12 mois * 24 heures
        For i = 1 To 12
            For j = 1 To 24
                ligne = LineInput(4)
                ' Each month takes a 25-row block: its title at row i*25 and its 24 hours below
                ' it. For example, month 1 uses rows 25 to 49 and month 12 uses rows 300 to 324,
                ' which is why d5 has 325 rows.
                jj = i * 25 + j
                ' The month title is copied from column 26 of TempData, one row per month starting
                ' at row 2.
                If j = 1 Then d5(jj - 1, 0) = curSheet.Cells(i + 1, 26).Value
                d5(jj, 0) = Val(Mid(ligne, 4, 3))
                d5(jj, 1) = Val(Mid(ligne, 7, 8))
                d5(jj, 2) = Val(Mid(ligne, 15, 14))
            Next j
        Next i
        FileClose(4)
        If EraseFiles Then Kill("rose.12m") ' removes temporary file for data table

        ' ... End of first part ...
        rng = curSheet.Range(curSheet.Cells(1, 10), curSheet.Cells(325, 12))
        ' d5 is 325 rows by 3 columns, matching columns 10 to 12. It is written in one
        ' assignment instead of cell by cell.
        rng.Value = d5
        d5 = Nothing
        '
        curSheet = Nothing
    End Sub
    Public Function SectorIndex(ByVal gonia As Single) As Integer
        Dim boll As Boolean
        ' wd needs NT+1 bounds. Sector 1 wraps past 360, so it matches angles at or above wd(1) or
        ' below wd(2). If no sector matches, the function returns 0.
        For section = 1 To NT
            If section = 1 Then boll = (gonia >= wd(section)) Or (gonia < wd(section + 1)) Else _
 boll = (gonia >= wd(section)) And (gonia < wd(section + 1))
            If boll Then Return section
        Next
    End Function
    Public Sub Prep_MonthlyHistoryPerYear()
        oxl.StatusBar = "Preparing Monthly History per *each* year..."
        curSheet = oxl.Worksheets("Tempdata")
        If GR Then
            curSheet.Cells(1, 57).Value = "Ημερομηνία"
            curSheet.Cells(1, 58).Value = "Μέση τιμή μήνα"
            curSheet.Cells(1, 59).Value = "Πληρότητα %"
            curSheet.Cells(1, 60).Value = "Μέγιστη ταχύτητα " & Format(TimeStep / 60, "#") & "λεπτου μήνα"
            ' Add-in colonnes optionnelles	si rafales
            curSheet.Cells(1, 61).Value = "Μέγιστη Ριπή μήνα"
            curSheet.Cells(1, 110).Value = "Αναμενόμενη παραγωγή Α/Γ (" & WTname & ") ανά μήνα"
        Else
            curSheet.Cells(1, 57).Value = "Date"
            curSheet.Cells(1, 58).Value = "Monthly Mean"
            curSheet.Cells(1, 59).Value = "% full"
            curSheet.Cells(1, 60).Value = "Max " & Format(TimeStep / 60, "#") & "min value"
            ' Add-in columns if Gust present
            curSheet.Cells(1, 61).Value = "Max Gust of month"
            curSheet.Cells(1, 110).Value = "Expected WT production (" & WTname & ") per month"
        End If
        Dim l As Integer = 1
        For annee = Year(DateOf1stData) To Year(DateOfLastData)
            For imois = 1 To 12
                ' Months before the first data month are skipped, and the loop stops after the
                ' last data month, so rows stay contiguous from row 2.
                If annee = Year(DateOf1stData) And imois < Month(DateOf1stData) Then Continue For
                If annee = Year(DateOfLastData) And imois > Month(DateOfLastData) Then Exit For
                l += 1
                curSheet.Cells(l, 57).Value = DateSerial(annee, imois, 1)
                curSheet.Cells(l, 58).Value = qm(qU, RefInstr(1), 1, imois, annee - ifd1)
                tempVar1 = DateSerial(annee, imois, 1)
                tempVar2 = DateAdd(DateInterval.Month, 1, CType(tempVar1, Date))
                ' TimeStep is in seconds. A 30-day month with TimeStep 600 expects 2592000 / 600 =
                ' 4320 records.
                tempVar = ((tempVar2.ToOADate - tempVar1.ToOADate) * 24 * 3600) / TimeStep ' number of data expected per month
                ' This is a fraction, not a percent. For example, 3888 / 4320 = 0.9.
                PerCentPossibleData = nqm(qU, RefInstr(1), imois, annee - ifd1) / tempVar
                curSheet.Cells(l, 59).Value = PerCentPossibleData ' Percent of data
                curSheet.Cells(l, 60).Value = qm(qU, RefInstr(1), 4, imois, annee - ifd1) ' max wind speed of month
                ' The gust header is always written, but its values are only filled when
                ' instrument 6 was read.
                If ReadInstr(6) Then curSheet.Cells(l, 61).Value = qm(qUgust, RefInstr(6), 4, imois, annee - ifd1) ' max Gust of month
                curSheet.Cells(l, 110).Value = qm(qWTE, 1, 5, imois, annee - ifd1) ' expected WT production
            Next
        Next
        curSheet = Nothing
    End Sub

End Module
