' Fills the data and settings behind the wind-rose bar charts and the Results pie chart. It titles
' the four BarCharts charts and writes TempData headers in Greek when GR is set, otherwise in
' English. It then reads NT fixed-width records from rose.bar into several TempData layouts,
' keeping the two largest Ev1 values (reported as time) and width values (reported as energy) with
' their direction numbers. Those winners go to rows 30 to 33 of Results and decide which slices of
' its Chart 3 pie are coloured and exploded.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.Office.Core
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Excel
Imports System.Drawing.Printing

Partial Module WindRose

    Public Sub Prep_BarCharts()
        Dim Sh As Object
        Sh = oxl.ActiveWorkbook.Worksheets("TempData")
        oxl.StatusBar = "Preparing BAR charts..."

        Dim i As Integer, col1 As Integer, Row1 As Integer
        Dim pt As Object, PL As Object, pw As Object, ph As Object

        Dim chart As Object
        chart = oxl.Worksheets("BarCharts")
        If GR Then
            chart.ChartObjects("chart 1").Chart.ChartTitle.Text = "Κατανομή Ενέργειας ανά διεύθυνση"
            chart.ChartObjects("chart 2").Chart.ChartTitle.Text = "Κατανομή Ενέργειας ανά ταχύτητα"
            chart.ChartObjects("chart 3").Chart.ChartTitle.Text = "Κατανομή Χρόνου ανά διεύθυνση"
            chart.ChartObjects("chart 4").Chart.ChartTitle.Text = "Κατανομή Χρόνου ανά ταχύτητα"
        Else
            chart.ChartObjects("chart 1").Chart.ChartTitle.Text = "Energy Distribution vs Wind Direction"
            chart.ChartObjects("chart 2").Chart.ChartTitle.Text = "Energy Distribution vs Wind Speed"
            chart.ChartObjects("chart 3").Chart.ChartTitle.Text = "Time Distribution vs Wind Direction"
            chart.ChartObjects("chart 4").Chart.ChartTitle.Text = "Time Distribution vs Wind Speed"
        End If
        chart = Nothing

        Dim TChart As Object
        TChart = oxl.Worksheets("Tempdata")
        If GR Then
            TChart.Cells(1, 16).Value = "Διεύθυνση ανέμου"
            TChart.Cells(1, 17).Value = "Χρονική κατανομή δεδομένων"
            TChart.Cells(1, 18).Value = "Ενεργειακή κατανομή δεδομένων"
            TChart.Cells(1, 4).Value = "Διεύθυνση"
            TChart.Cells(1, 5).Value = "εύρος"
        Else
            TChart.Cells(1, 16).Value = "Wind direction"
            TChart.Cells(1, 17).Value = "Time distribution"
            TChart.Cells(1, 18).Value = "Energy Distribution"
            TChart.Cells(1, 4).Value = "Wind Dir."
            TChart.Cells(1, 5).Value = "width"
        End If

        ' The loop compares every record against these module-level fields, so leftover values
        ' from an earlier run would keep smaller results from ever replacing them.
        E1best = 0
        E2best = 0
        T1best = 0
        T2best = 0
        E1bestDirNum = 0
        E2bestDirNum = 0
        T1bestDirNum = 0
        T2bestDirNum = 0
        E1bestDir = ""
        E2bestDir = ""
        T1bestDir = ""
        T2bestDir = ""

        Dim Row2, c2
        Row2 = 2
        c2 = 40
        Dim Datarow As Integer
        If GR Then
            TChart.Cells(Row2 - 1, c2).Value = "Διεύθυνση"
            TChart.Cells(Row2 - 1, c2 + 1).Value = "Κατανομή δεδομένων"
            TChart.Cells(Row2 - 1, c2 + 2).Value = "Πιθανότητα στο χρόνο"
        Else
            TChart.Cells(Row2 - 1, c2).Value = "Wind Direction"
            TChart.Cells(Row2 - 1, c2 + 1).Value = "Data distribution"
            TChart.Cells(Row2 - 1, c2 + 2).Value = "Probability"
        End If
        ' Speed-band headers for the col 40 table; the lower bound of the first band comes from
        ' Ucalm.
        TChart.Cells(Row2, c2 + 1).Value = Ucalm & "-5m/s"
        TChart.Cells(Row2, c2 + 2).Value = "5-10m/s"
        TChart.Cells(Row2, c2 + 3).Value = "10-15m/s"
        TChart.Cells(Row2, c2 + 4).Value = ">15m/s"
        Dim width As Single
        Dim Ev1 As Single
        Dim Ev2 As Single
        Dim Ev3 As Single
        Dim V1 As Single
        Dim V2 As Single
        ' A second layout starts here with four rows per direction, so NT = 16 fills rows 223 to
        ' 286.
        Datarow = 223

        Dim Ndir As Integer
        ' File number 5 must be closed before the file can be deleted below.
        FileOpen(5, "rose.bar", OpenMode.Input)

        ' Exactly NT lines are read; a shorter file raises an end-of-file error partway through.
        For i = 1 To NT
            ligne = LineInput(5)
            ' Fixed-width record: direction number in characters 1 to 4, then 10-character numeric
            ' fields from position 21. Val yields 0 for a blank field.
            Ndir = Mid(ligne, 1, 4)
            tempChar = Mid(ligne, 8, 3)
            tempVar1 = Mid(ligne, 11, 10)
            width = Val(Mid(ligne, 21, 10))
            Ev1 = Val(Mid(ligne, 31, 10))
            Ev2 = Val(Mid(ligne, 41, 10))
            Ev3 = Val(Mid(ligne, 51, 10))
            V1 = Val(Mid(ligne, 61, 10))
            V2 = Val(Mid(ligne, 71, 10))
            Dim Rcol As Integer
            ' The label read from the file is replaced by the i-th entry of the Greek or English
            ' direction table, and Rcol is i in both branches.
            If GR Then
                tempChar = GRdirs(i)
                Rcol = i
            Else
                tempChar = Dirs(i)
                Rcol = i
            End If

            TChart.Cells(Datarow, 16).Value = tempChar
            TChart.Cells(Datarow, 17).Value = Ev2
            Datarow = Datarow + 1
            TChart.Cells(Datarow, 16).Value = tempChar
            TChart.Cells(Datarow, 17).Value = Ev3
            Datarow = Datarow + 1
            TChart.Cells(Datarow, 16).Value = tempChar
            TChart.Cells(Datarow, 17).Value = V1
            Datarow = Datarow + 1
            TChart.Cells(Datarow, 16).Value = tempChar
            TChart.Cells(Datarow, 17).Value = V2
            Datarow = Datarow + 1

            TChart.Cells(Row2 + i, c2).Value = Trim(tempChar)
            ' Each band value is scaled by Ev1, e.g. Ev1 = 0.1 and Ev2 = 0.4 give 0.04.
            TChart.Cells(Row2 + i, c2 + 1).Value = Ev2 * Ev1
            TChart.Cells(Row2 + i, c2 + 2).Value = Ev3 * Ev1
            TChart.Cells(Row2 + i, c2 + 3).Value = V1 * Ev1
            TChart.Cells(Row2 + i, c2 + 4).Value = V2 * Ev1
            TChart.Cells(1 + Rcol, 4).Value = Trim(tempChar)
            ' Every sector gets the same width, e.g. NT = 16 gives 22.5, so the pie below has
            ' equal slices.
            TChart.Cells(1 + Rcol, 5).Value = 360.0# / NT
            ' prepare datapoint MAx during energy rose drawing
            TChart.Cells(i + 1, 16).Value = tempChar
            TChart.Cells(i + 1, 17).Value = Ev1
            TChart.Cells(i + 1, 18).Value = width

            ' find best dir for energy and time
            If Ev1 > T1best Then
                ' The old best moves to second place before being replaced. Example Ev1 = 5, 8, 8,
                ' 3 gives best 8 and second 5.
                T2best = T1best
                T2bestDir = T1bestDir
                T2bestDirNum = T1bestDirNum
                T1best = Ev1
                T1bestDir = tempChar
                T1bestDirNum = Ndir
            End If
            ' The inequality keeps a value tied with the best from also becoming second; in the
            ' example the second 8 changes nothing.
            If Ev1 > T2best And Ev1 <> T1best Then
                T2best = Ev1
                T2bestDir = tempChar
                T2bestDirNum = Ndir
            End If
            If width > E1best Then
                E2best = E1best
                E2bestDir = E1bestDir
                E2bestDirNum = E1bestDirNum
                E1best = width
                E1bestDir = tempChar
                E1bestDirNum = Ndir
            End If
            If width > E2best And width <> E1best Then
                E2best = width
                E2bestDir = tempChar
                E2bestDirNum = Ndir
            End If

        Next
        FileClose(5)
        ' The file is deleted only when EraseFiles is set and nInstr(1) is 1.
        If EraseFiles And nInstr(1) = 1 Then Kill("rose.bar")

        TChart = Nothing

        Dim Rslt As Object
        Rslt = oxl.Worksheets("Results")
        col1 = 2
        Row1 = 30
        If GR Then
            Rslt.Cells(Row1, col1).Value = "Ενέργεια: κύρια διεύθυνση"
            Rslt.Cells(Row1 + 1, col1).Value = "                2η κύρια διεύθυνση"
            Rslt.Cells(Row1 + 2, col1).Value = "Χρόνος: κύρια διεύθυνση"
            Rslt.Cells(Row1 + 3, col1).Value = "               2η κύρια διεύθυνση"
        Else
            Rslt.Cells(Row1, col1).Value = "Best Sector in Energy contain"
            Rslt.Cells(Row1 + 1, col1).Value = "2nd best Sector in Energy contain"
            Rslt.Cells(Row1 + 2, col1).Value = "Best Sector in Time distribution"
            Rslt.Cells(Row1 + 3, col1).Value = "2nd best Sector in Time distribution"
        End If
        Rslt.Cells(Row1, col1 + 1).Value = E1bestDir
        ' Second-best cells are written only when a second direction was recorded, so a single
        ' winner leaves them as they were.
        If E2bestDirNum > 0 Then Rslt.Cells(Row1 + 1, col1 + 1).Value = E2bestDir
        Rslt.Cells(Row1 + 2, col1 + 1).Value = T1bestDir
        If T2bestDirNum > 0 Then Rslt.Cells(Row1 + 3, col1 + 1).Value = T2bestDir
        Rslt.Cells(Row1, col1 + 2).Value = E1best
        If E2bestDirNum > 0 Then Rslt.Cells(Row1 + 1, col1 + 2).Value = E2best
        Rslt.Cells(Row1 + 2, col1 + 2).Value = T1best
        If T2bestDirNum > 0 Then Rslt.Cells(Row1 + 3, col1 + 2).Value = T2best
        With Rslt.ChartObjects("Chart 3").Chart
            ' Rotates the pie back by half a slice, e.g. NT = 16 gives 348.75, so the first sector
            ' is centred at the top.
            .ChartGroups(1).FirstSliceAngle = 360 - 360 / NT / 2
            .SeriesCollection(1).Explosion = 0
            .SeriesCollection(1).Interior.ColorIndex = 37
            ' The argument pairs match rows 2 to NT+1 of columns 4 and 5, where the loop wrote
            ' labels and equal widths.
            .SeriesCollection(1).XValues = "TempData!" & NR(2, 4, NT + 1, 4)
            .SeriesCollection(1).Values = "TempData!" & NR(2, 5, NT + 1, 5)
            ' For version 7.0 the plot area is resized and its geometry captured. The same
            ' condition guards the restore below, so pt, PL, ph and pw are never read unset.
            If oxl.Version = "7.0" Then
                Dim Hght, Wdth
                Hght = .ChartArea.Height
                Wdth = .ChartArea.Width
                .PlotArea.Top = Hght * 0.35
                .PlotArea.Left = Wdth * 0.15
                .PlotArea.Height = Hght * 0.9
                .PlotArea.Width = Wdth * 0.7
                pt = .PlotArea.Top
                PL = .PlotArea.Left
                ph = .PlotArea.Height
                pw = .PlotArea.Width
            End If

            ' Energy winners get colour 31 and are pulled out; a direction number of 0 means no
            ' winner, so its point is skipped.
            If E1bestDirNum = 0 Then GoTo a1
            .SeriesCollection(1).Points(E1bestDirNum).Interior.ColorIndex = 31
            .SeriesCollection(1).Points(E1bestDirNum).Explosion = 40
a1:         If E2bestDirNum = 0 Then GoTo a2
            .SeriesCollection(1).Points(E2bestDirNum).Interior.ColorIndex = 31
            .SeriesCollection(1).Points(E2bestDirNum).Explosion = 40
' A time winner sharing a sector with an energy winner is skipped, so that slice keeps the energy
' colour rather than colour 41.
a2:         If T1bestDirNum = E1bestDirNum Or T1bestDirNum = E2bestDirNum Then GoTo a3
            .SeriesCollection(1).Points(T1bestDirNum).Interior.ColorIndex = 41
            .SeriesCollection(1).Points(T1bestDirNum).Explosion = 40
a3:         If T2bestDirNum = E1bestDirNum Or T2bestDirNum = E2bestDirNum Or T2bestDirNum = 0 Then GoTo a4
            .SeriesCollection(1).Points(T2bestDirNum).Interior.ColorIndex = 41
            .SeriesCollection(1).Points(T2bestDirNum).Explosion = 40
' Writes back the geometry captured before the slices were exploded.
a4:         If oxl.Version = "7.0" Then
                .PlotArea.Top = pt
                .PlotArea.Left = PL
                .PlotArea.Width = pw
                .PlotArea.Height = ph
            End If
        End With
        Rslt = Nothing
        Sh = Nothing
    End Sub
End Module
