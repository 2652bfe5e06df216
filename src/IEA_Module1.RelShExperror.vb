' Builds two summary tables on Sheet2 of an Excel workbook for the relative difference (lidar −
' cup)/cup of the shear exponent. One table bins it by the cup shear exponent and the other by
' reference wind speed. Each routine filters the rows of MyData, fills the module-level wrk array
' and an x array, and passes both to bin_xy with the bin edges. It then writes per-bin counts,
' statistics, percentiles, box-plot offsets and a cumulative share from the xu and lxu results.
' Both routines overwrite the shared Tbl12Row, Tbl12Col and rng, and the tables at rows 700 and
' 750 stay apart only while there are at most 48 shear-exponent bins.
Option Explicit On

Imports System.Math

Partial Module IEA_Module1

    'array for analysis


    Sub RelShExperrorVsShExp(ByVal oxl)
        ' The column numbers are 1-based, and the "- 1" below turns them into zero-based MyData
        ' indices, so zero or less means the column is absent. UrefColNumber is not checked here.
        If ShExpCupColNumber <= 0 Or ShExpLidarColNumber <= 0 Then Exit Sub

        ' wrk is module-level and sized for the case where every row passes the filter; it is
        ' trimmed to the real count once the loop ends.
        ReDim wrk(np - 1)
        Dim isample, i, j As Integer
        Dim valShExpCup, valShExpLidar As Double
        Dim ValidShExpCup, ValidShExpLidar, ValidUref, ValidDir As Boolean

        Dim xShExp(np - 1) As Single
        isample = 0
        For i = 0 To np - 1
            valShExpCup = MyData(i, ShExpCupColNumber - 1)
            valShExpLidar = MyData(i, ShExpLidarColNumber - 1)
            ' A shear exponent of 99.9 or more rejects the row, as do a reference speed below 4
            ' and a direction for which IsValidDir is False.
            ValidShExpCup = (valShExpCup < 99.9)
            ValidShExpLidar = (valShExpLidar < 99.9)
            ValidUref = (MyData(i, UrefColNumber - 1) >= 4)
            ValidDir = IsValidDir(i)
            If (ValidShExpCup And ValidShExpLidar And ValidUref And ValidDir) Then
                ' The difference is a fraction, not a percent: cup 0.20 and lidar 0.22 give (0.22
                ' - 0.20) / 0.20 = 0.1.
                wrk(isample) = CSng((valShExpLidar - valShExpCup) / valShExpCup)
                xShExp(isample) = CSng(MyData(i, ShExpCupColNumber - 1))
                isample = isample + 1
            End If
        Next
        ' With no valid sample the arrays would be empty and wrk(0) below would throw, so the
        ' table is left out.
        If isample = 0 Then Exit Sub
        ' Trimming to isample keeps the unfilled tail of both arrays out of the binning.
        ReDim Preserve wrk(0 To isample - 1)
        ReDim Preserve xShExp(0 To isample - 1)
        Dim xu(0 To nqStat - 1, 0 To nShExpbins - 1) As Single
        Dim lxu(0 To nShExpbins - 1) As Integer
        ' bin_xy gets the first element of each array, the sample count and the bin count. The
        ' per-bin statistics come back in xu (nqStat rows by bin) and the counts in lxu.
        bin_xy(wrk(0), xShExp(0), isample, 0, ShExpbins(0), nShExpbins, xu(0, 0), lxu(0))

        Tbl12Row = 700
        Tbl12Col = 16
        Dim oS2 = oxl.Worksheets("Sheet2")
        ' The range is nShExpbins + 1 rows (header plus one row per bin) by 22 columns, starting
        ' at row 700, column 16. Clearing it first removes values left by an earlier run with more
        ' bins.
        rng = oxl.Range(oS2.Cells(Tbl12Row, Tbl12Col), oS2.Cells(Tbl12Row + nShExpbins, Tbl12Col + 21))
        With rng
            .Cells.Clear()
            'write header
            .Cells(1, 1) = "ShExpfrom"
            .Cells(1, 2) = "ShExpto"
            .Cells(1, 3) = "NumberOfData"
            .Cells(1, 4) = "Average"
            .Cells(1, 5) = "SDV"
            .Cells(1, 6) = "Min"
            .Cells(1, 7) = "Max"
            .Cells(1, 8) = "NumberOfHours"
            '----check support for Q-share lost-----
            .Cells(1, 9) = "P5"
            .Cells(1, 10) = "P25"
            .Cells(1, 11) = "Median"
            .Cells(1, 12) = "P75"
            .Cells(1, 13) = "P95"
            .Cells(1, 14) = "ShExp"
            .Cells(1, 15) = "CDFaboveShExpfrom"
            .Cells(1, 16) = "Median-P25"
            .Cells(1, 17) = "P75-Median"
            .Cells(1, 18) = "whisker-"
            .Cells(1, 19) = "whisker+"
            .Cells(1, 20) = "fakeAxis"
            .Cells(1, 21) = "P5plus100"
            .Cells(1, 22) = "ZeroAxis"

            'fill table data
            For i = 0 To nShExpbins - 1
                .Cells(i + 2, 1) = ShExpbins(i)
                ' ShExpbins holds bin edges, so it needs nShExpbins + 1 entries; bin i runs from
                ' edge i to edge i + 1.
                .Cells(i + 2, 2) = ShExpbins(i + 1)
                .Cells(i + 2, 3) = lxu(i)
                .Cells(i + 2, 4) = xu(0, i)
                .Cells(i + 2, 5) = xu(1, i)
                .Cells(i + 2, 6) = xu(2, i)
                .Cells(i + 2, 7) = xu(3, i)
                ' Count times TimeStep gives seconds, and dividing by 3600 gives hours: 6 samples
                ' at a TimeStep of 600 give 1 hour.
                .Cells(i + 2, 8) = lxu(i) * TimeStep / 3600

                '----check support for Q-share lost-----
                .Cells(i + 2, 9) = xu(6, i)
                .Cells(i + 2, 10) = xu(7, i)
                .Cells(i + 2, 11) = xu(5, i)
                .Cells(i + 2, 12) = xu(8, i)
                .Cells(i + 2, 13) = xu(9, i)
                ' Edge plus half of dShExp is the bin centre only while every bin has width
                ' dShExp.
                .Cells(i + 2, 14) = ShExpbins(i) + dShExp / 2

                ' The box-plot offsets are written only for bins with at least 6 samples; in
                ' smaller bins these four cells stay empty after the clear.
                If lxu(i) >= 6 Then
                    .Cells(i + 2, 16) = xu(5, i) - xu(7, i) 'Median - P25
                    .Cells(i + 2, 17) = xu(8, i) - xu(5, i) 'P75-Median
                    .Cells(i + 2, 18) = xu(7, i) - xu(6, i)
                    .Cells(i + 2, 19) = xu(9, i) - xu(8, i)
                End If
                .Cells(i + 2, 21) = xu(6, i) + 100.0
                .Cells(i + 2, 22) = 100.0
            Next
            ' fakeAxis holds -99.99 only in the first and last data rows, giving two points that
            ' span the bins.
            .Cells(2, 20) = -99.99
            .Cells(nShExpbins + 1, 20) = -99.99

            'Ncumulative
            Dim Ncumulative = 0
            For i = 0 To nShExpbins - 1
                Ncumulative = Ncumulative + lxu(i)
            Next i

            ' Npartial counts the samples in every bin except the first, so the cumulative share
            ' is relative to the samples above the lowest bin.
            Dim Npartial = 0
            For i = 1 To nShExpbins - 1
                Npartial = Npartial + lxu(i)
            Next i

            ' Each row adds its own share to the value already written in the row above, so the
            ' rows must be filled top down. Counts 4, 2, 3, 5 give Npartial 10 and values 0.2, 0.5
            ' and 1.0 in rows 3 to 5, while row 2 stays empty.
            For i = 1 To nShExpbins - 1
                If i = 1 Then
                    .Cells(i + 2, 15).value = (lxu(i)) / Npartial
                Else
                    .Cells(i + 2, 15).value = .Cells(i + 1, 15).value + (lxu(i)) / Npartial
                End If
            Next i
            .Columns(15).NumberFormat = "0.00%"
        End With
        ' Tbl12Col + 2 is the NumberOfData column, so the cell just below the table gets a live
        ' SUM over the data rows, with the address built by NR.
        oS2.Cells(Tbl12Row + nShExpbins + 1, Tbl12Col + 2).formula = "=SUM(" & NR(Tbl12Row + 1, Tbl12Col + 2, (Tbl12Row + nShExpbins), (Tbl12Col + 2)) & ")"
        oS2.Cells(Tbl12Row + nShExpbins + 1, Tbl12Col + 2).font.bold = True
        oS2 = Nothing

        wrk = Nothing
        xShExp = Nothing
        xu = Nothing
        lxu = Nothing
    End Sub

    ''' <summary>
    ''' This routine repeats the filter and layout above but bins by reference wind speed. It uses
    ''' Ubins, nUbins and du, and writes the table at row 750.
    ''' </summary>
    Sub RelShExperrorVsU(ByVal oxl)
        If ShExpCupColNumber <= 0 Or ShExpLidarColNumber <= 0 Then Exit Sub

        ReDim wrk(np - 1)
        Dim isample, i, j As Integer
        Dim valShExpCup, valShExpLidar As Double
        Dim ValidShExpCup, ValidShExpLidar, ValidUref, ValidDir As Boolean

        Dim xUref(np - 1) As Single
        isample = 0
        For i = 0 To np - 1
            valShExpCup = MyData(i, ShExpCupColNumber - 1)
            valShExpLidar = MyData(i, ShExpLidarColNumber - 1)
            ValidShExpCup = (valShExpCup < 99.9)
            ValidShExpLidar = (valShExpLidar < 99.9)
            ValidUref = (MyData(i, UrefColNumber - 1) >= 4)
            ValidDir = IsValidDir(i)
            If (ValidShExpCup And ValidShExpLidar And ValidUref And ValidDir) Then
                wrk(isample) = CSng((valShExpLidar - valShExpCup) / valShExpCup)
                ' The x value is the reference wind speed, which always meets the 4 limit here, so
                ' bins below 4 get no samples.
                xUref(isample) = CSng(MyData(i, UrefColNumber - 1))
                isample = isample + 1
            End If
        Next
        If isample = 0 Then Exit Sub ' no valid sample: the table is left out
        ReDim Preserve wrk(0 To isample - 1)
        ReDim Preserve xUref(0 To isample - 1)
        Dim xu(0 To nqStat - 1, 0 To nUbins - 1) As Single
        Dim lxu(0 To nUbins - 1) As Integer
        ' The same bin_xy call as above, with the wind-speed edges in Ubins, which need nUbins + 1
        ' entries.
        bin_xy(wrk(0), xUref(0), isample, 0, Ubins(0), nUbins, xu(0, 0), lxu(0))

        Tbl12Row = 750
        Tbl12Col = 16
        Dim oS2 = oxl.Worksheets("Sheet2")
        rng = oxl.Range(oS2.Cells(Tbl12Row, Tbl12Col), oS2.Cells(Tbl12Row + nUbins, Tbl12Col + 21))
        With rng
            .Cells.Clear()
            'write header
            .Cells(1, 1) = "Ufrom"
            .Cells(1, 2) = "Uto"
            .Cells(1, 3) = "NumberOfData"
            .Cells(1, 4) = "Average"
            .Cells(1, 5) = "SDV"
            .Cells(1, 6) = "Min"
            .Cells(1, 7) = "Max"
            .Cells(1, 8) = "NumberOfHours"
            '----check support for Q-share lost-----
            .Cells(1, 9) = "P5"
            .Cells(1, 10) = "P25"
            .Cells(1, 11) = "Median"
            .Cells(1, 12) = "P75"
            .Cells(1, 13) = "P95"
            .Cells(1, 14) = "U"
            .Cells(1, 15) = "CDFaboveUfrom"
            .Cells(1, 16) = "Median-P25"
            .Cells(1, 17) = "P75-Median"
            .Cells(1, 18) = "whisker-"
            .Cells(1, 19) = "whisker+"
            .Cells(1, 20) = "fakeAxis"
            .Cells(1, 21) = "P5plus100"
            .Cells(1, 22) = "ZeroAxis"

            'fill table data
            For i = 0 To nUbins - 1
                .Cells(i + 2, 1) = Ubins(i)
                .Cells(i + 2, 2) = Ubins(i + 1)
                .Cells(i + 2, 3) = lxu(i)
                .Cells(i + 2, 4) = xu(0, i)
                .Cells(i + 2, 5) = xu(1, i)
                .Cells(i + 2, 6) = xu(2, i)
                .Cells(i + 2, 7) = xu(3, i)
                .Cells(i + 2, 8) = lxu(i) * TimeStep / 3600

                '----check support for Q-share lost-----
                .Cells(i + 2, 9) = xu(6, i)
                .Cells(i + 2, 10) = xu(7, i)
                .Cells(i + 2, 11) = xu(5, i)
                .Cells(i + 2, 12) = xu(8, i)
                .Cells(i + 2, 13) = xu(9, i)
                .Cells(i + 2, 14) = Ubins(i) + du / 2

                If lxu(i) >= 6 Then
                    .Cells(i + 2, 16) = xu(5, i) - xu(7, i) 'Median - P25
                    .Cells(i + 2, 17) = xu(8, i) - xu(5, i) 'P75-Median
                    .Cells(i + 2, 18) = xu(7, i) - xu(6, i)
                    .Cells(i + 2, 19) = xu(9, i) - xu(8, i)
                End If
                .Cells(i + 2, 21) = xu(6, i) + 100.0
                .Cells(i + 2, 22) = 100.0
            Next
            ' In this table, the first fakeAxis value goes in the second data row (sheet row 3),
            ' not in the first.
            .Cells(3, 20) = -99.99
            .Cells(nUbins + 1, 20) = -99.99

            'Ncumulative
            Dim Ncumulative = 0
            For i = 0 To nUbins - 1
                Ncumulative = Ncumulative + lxu(i)
            Next i

            Dim Npartial = 0
            For i = 1 To nUbins - 1
                Npartial = Npartial + lxu(i)
            Next i

            ' The same top-down running share as in the shear-exponent table, again leaving out
            ' the first bin and its row.
            For i = 1 To nUbins - 1
                If i = 1 Then
                    .Cells(i + 2, 15).value = (lxu(i)) / Npartial
                Else
                    .Cells(i + 2, 15).value = .Cells(i + 1, 15).value + (lxu(i)) / Npartial
                End If
            Next i
            .Columns(15).NumberFormat = "0.00%"
        End With
        oS2.Cells(Tbl12Row + nUbins + 1, Tbl12Col + 2).formula = "=SUM(" & NR(Tbl12Row + 1, Tbl12Col + 2, (Tbl12Row + nUbins), (Tbl12Col + 2)) & ")"
        oS2.Cells(Tbl12Row + nUbins + 1, Tbl12Col + 2).font.bold = True
        oS2 = Nothing

        wrk = Nothing
        xUref = Nothing
        xu = Nothing
        lxu = Nothing
    End Sub
End Module
