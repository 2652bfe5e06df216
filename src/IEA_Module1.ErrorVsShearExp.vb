' Builds two binned tables on Sheet2 of the workbook passed in, each relating a
' lidar-versus-reference relative error to the lidar shear exponent: turbulence intensity from row
' 920 and mean wind speed from row 860. Each sub filters the records of the shared MyData table
' and collects the error in the shared array wrk, with the lidar shear exponent alongside it in
' wrk4. It hands both arrays to bin_xy with the ShExpbins edges, then writes per-bin counts,
' statistics, box-plot offsets and a cumulative share. Each sub sets the shared Tbl12Row, Tbl12Col
' and rng itself before writing, and returns without touching the sheet when a needed column is
' unmapped or no record passes the filters.
Option Strict Off
Option Explicit On
Imports Excel = Microsoft.Office.Interop.Excel
Partial Module IEA_Module1


    ''' <summary>
    ''' Relative error of lidar turbulence intensity against the reference cup, binned by lidar
    ''' shear exponent and written to Sheet2 starting at row 920, column 16.
    ''' </summary>
    Public Sub TIrelerrorVsShearExp(ByVal oxl As Object)
        ' Nothing is written when a shear or SDV column it reads is not mapped.
        If (ShExpLidarColNumber <= 0 Or ShExpCupColNumber <= 0 Or UsdvRefCupColNumber <= 0 Or UsdvRefLidarColNumber <= 0) Then Return


        '::: availability  based on all valid data
        ReDim wrk(np - 1)

        ' kk counts kept records and is also the next free slot, so wrk and wrk4 hold the kept
        ' records packed at the front in MyData order.
        Dim kk As Integer = 0
        Dim wrk4() As Single
        ReDim wrk4(np - 1)

        Dim k As Integer
        For k = 0 To np - 1
            Dim ShExpCup As Double
            Dim ShExpLidar As Double
            ShExpCup = MyData(k, ShExpCupColNumber - 1)
            ShExpLidar = MyData(k, ShExpLidarColNumber - 1)
            ' A shear exponent of 99.9 or more counts as invalid, and a record is kept only if
            ' both exponents are valid, the reference speed is at least 4 and IsValidDir accepts
            ' it.
            Dim ShExpCupIsValid As Boolean = ShExpCup < 99.9
            Dim ShExpLidarIsValid As Boolean = ShExpLidar < 99.9
            Dim UrefIsValid As Boolean = MyData(k, UrefColNumber - 1) >= 4
            Dim DirIsValid As Boolean = IsValidDir(k)
            If (ShExpCupIsValid And ShExpLidarIsValid And UrefIsValid And DirIsValid) Then
                ' Each SDV is divided by its own speed to give a turbulence intensity: a cup SDV
                ' of 0.8 at 8 gives 0.10 and a lidar SDV of 0.9 at 8 gives 0.1125, so the stored
                ' error is (0.1125 - 0.10) / 0.10 = 0.125.
                Dim usdvref_cup As Double = MyData(k, UsdvRefCupColNumber - 1) / MyData(k, UrefColNumber - 1)
                Dim usdvref_lid As Double = MyData(k, UsdvRefLidarColNumber - 1) / MyData(k, UrefLidarColNumber - 1)
                wrk(kk) = (usdvref_lid - usdvref_cup) / usdvref_cup
                wrk4(kk) = ShExpLidar
                kk = kk + 1
            End If
        Next k
        If kk = 0 Then Return ' no record kept: the table is left out
        ' Trims wrk to the kept records so nothing past index kk - 1 is left in it.
        ReDim Preserve wrk(kk - 1)

        ' One row per statistic and one column per bin; the rows read below are 0 average, 1 SDV,
        ' 2 min, 3 max, 5 median, 6 P5, 7 P25, 8 P75 and 9 P95.
        Dim qstat(,) As Single
        ReDim qstat(nqStat - 1, nShExpbins - 1)
        Dim nData(nShExpbins - 1) As Integer
        ' bin_xy gets the first element of each array plus kk and nShExpbins, and its results are
        ' read back from qstat and nData afterwards.
        bin_xy(wrk(0), wrk4(0), kk, 0, ShExpbins(0), nShExpbins, qstat(0, 0), nData(0))

        ' Write results to the spreadsheet
        Tbl12Row = 920
        Tbl12Col = 16
        Dim XLSheet2 As Object
        XLSheet2 = oxl.Worksheets("Sheet2")
        ' One header row plus one row per bin, across 22 columns; clearing the whole block first
        ' removes values left by an earlier run.
        rng = oxl.Range(XLSheet2.Cells(Tbl12Row, Tbl12Col), XLSheet2.Cells(Tbl12Row + nShExpbins, Tbl12Col + 21))
        With rng
            .Cells.Clear()
            .Cells(1, 1).value = "ShExpfrom"
            .Cells(1, 2).value = "ShExpto"
            .Cells(1, 3).value = "NumberOfData"
            .Cells(1, 4).value = "Average"
            .Cells(1, 5).value = "SDV"
            .Cells(1, 6).value = "Min"
            .Cells(1, 7).value = "Max"
            .Cells(1, 8).value = "NumberOfHours"
            .Cells(1, 9).value = "P5"
            .Cells(1, 10).value = "P25"
            .Cells(1, 11).value = "Median"
            .Cells(1, 12).value = "P75"
            .Cells(1, 13).value = "P95"
            .Cells(1, 14).value = "ShExp"
            .Cells(1, 15).value = "CDFaboveShExpfrom"
            .Cells(1, 16).value = "Median-P25"   ' for bottom of box
            .Cells(1, 17).value = "P75-Median"   ' for top of box
            .Cells(1, 18).value = "whisker-"     ' whisker bottom
            .Cells(1, 19).value = "whisker+"  '  whisker top
            .Cells(1, 20).value = "fakeAxis"  ' fake axis ;-p
            .Cells(1, 21).value = "P5plus100"
            .Cells(1, 22).value = "ZeroAxis"
            Dim ibin, ihist As Integer
            For ibin = 0 To nShExpbins - 1
                .Cells(ibin + 2, 1).value = ShExpbins(ibin)
                .Cells(ibin + 2, 2).value = ShExpbins(ibin + 1)
                .Cells(ibin + 2, 3).value = nData(ibin)
                .Cells(ibin + 2, 4).value = qstat(0, ibin)
                .Cells(ibin + 2, 5).value = qstat(1, ibin)
                .Cells(ibin + 2, 6).value = qstat(2, ibin)
                .Cells(ibin + 2, 7).value = qstat(3, ibin)
                ' Records times the time step in seconds, in hours: 6 records at a TimeStep of 600
                ' give 1.0.
                .Cells(ibin + 2, 8).value = nData(ibin) * TimeStep / 3600.0
                .Cells(ibin + 2, 9).value = qstat(6, ibin)
                .Cells(ibin + 2, 10).value = qstat(7, ibin)
                .Cells(ibin + 2, 11).value = qstat(5, ibin)
                .Cells(ibin + 2, 12).value = qstat(8, ibin)
                .Cells(ibin + 2, 13).value = qstat(9, ibin)
                ' Bin centre, assuming bins of width dShExp: an edge of 0.1 with dShExp 0.05 gives
                ' 0.125.
                .Cells(ibin + 2, 14).value = ShExpbins(ibin) + dShExp / 2
                ' The box and whisker offsets are written only for bins with at least six records;
                ' other bins leave columns 16 to 19 empty.
                If Not nData(ibin) < 6 Then
                    .Cells(ibin + 2, 16).value = qstat(5, ibin) - qstat(7, ibin)
                    .Cells(ibin + 2, 17).value = qstat(8, ibin) - qstat(5, ibin)
                    .Cells(ibin + 2, 18).value = qstat(7, ibin) - qstat(6, ibin)
                    .Cells(ibin + 2, 19).value = qstat(9, ibin) - qstat(8, ibin)
                End If
                ' P5 and the zero line are both shifted by 100, so the zero line sits at 100. A
                ' P5 of -3 becomes 97.
                .Cells(ibin + 2, 21).value = qstat(6, ibin) + 100.0
                .Cells(ibin + 2, 22).value = 100.0
            Next ibin
            ' Only the first and last bin rows get a value in column 20; the rows between stay
            ' empty.
            .Cells(2, 20).value = -99.99
            .Cells(nShExpbins + 1, 20).value = -99.99
            Dim kount, kount1 As Integer
            kount = 0
            For ibin = 0 To nShExpbins - 1
                kount = kount + nData(ibin)
            Next ibin
            kount1 = 0
            ' kount1 leaves out bin 0, so the cumulative share in column 15 is taken over bins 1
            ' and up only.
            For ibin = 1 To nShExpbins - 1
                kount1 = kount1 + nData(ibin)
            Next ibin
            ' With nData of 5, 2, 3 and 5, kount1 is 10 and column 15 gets 0.2, 0.5 and 1.0 for
            ' bins 1 to 3, while bin 0's row stays empty.
            For ibin = 1 To nShExpbins - 1
                If (ibin = 1) Then
                    .Cells(ibin + 2, 15).value = nData(ibin) / kount1
                Else
                    ' Each running total is read back from the previous row of the sheet, which is
                    ' why bin 1 starts fresh: the row above it holds no value.
                    .Cells(ibin + 2, 15).value = .Cells(ibin + 1, 15).value + nData(ibin) / kount1
                End If
            Next ibin
            .Columns(15).NumberFormat = "0.00%"
        End With

        ' Total of NumberOfData in column Tbl12Col + 2, placed in the row just below the range
        ' that was cleared, over the bin rows only.
        XLSheet2.Cells(Tbl12Row + nShExpbins + 1, Tbl12Col + 2).formula = "=SUM(" & NR(Tbl12Row + 1, Tbl12Col + 2, Tbl12Row + nShExpbins, Tbl12Col + 2) & ")"
        XLSheet2.Cells(Tbl12Row + nShExpbins + 1, Tbl12Col + 2).font.bold = True

        ' clean up
        XLSheet2 = Nothing

        ' more clean up
        wrk = Nothing
        wrk4 = Nothing
        qstat = Nothing
        ' more clean up
        nData = Nothing


    End Sub

    ''' <summary>
    ''' Relative error of lidar mean wind speed against the reference, binned by lidar shear
    ''' exponent and written to Sheet2 starting at row 860, column 16; unlike the turbulence table
    ''' it also requires the reference direction column.
    ''' </summary>
    Public Sub UrelerrorVsShearExp(ByVal oxl As Object)
        ' Check to see that all required fields are there
        If (ShExpLidarColNumber <= 0 Or ShExpCupColNumber <= 0 Or UsdvRefCupColNumber <= 0 Or UsdvRefLidarColNumber <= 0 Or DIRrefColNumber <= 0) Then Return


        '::: availability  based on all valid data
        ReDim wrk(np - 1)

        Dim kk As Integer = 0
        Dim wrk4() As Single
        ReDim wrk4(np - 1)

        Dim k As Integer
        For k = 0 To np - 1
            Dim ShExpCup As Double
            Dim ShExpLidar As Double
            ShExpCup = MyData(k, ShExpCupColNumber - 1)
            ShExpLidar = MyData(k, ShExpLidarColNumber - 1)
            Dim ShExpCupIsValid As Boolean = ShExpCup < 99.9
            Dim ShExpLidarIsValid As Boolean = ShExpLidar < 99.9
            Dim UrefIsValid As Boolean = MyData(k, UrefColNumber - 1) >= 4
            Dim DirIsValid As Boolean = IsValidDir(k)
            If (ShExpCupIsValid And ShExpLidarIsValid And UrefIsValid And DirIsValid) Then
                ' Lidar speed minus reference speed over the reference speed: a lidar speed of 8.2
                ' against a reference of 8.0 gives 0.025.
                wrk(kk) = (MyData(k, UrefLidarColNumber - 1) - MyData(k, UrefColNumber - 1)) / MyData(k, UrefColNumber - 1)
                wrk4(kk) = ShExpLidar
                kk = kk + 1
            End If
        Next k
        If kk = 0 Then Return ' no record kept: the table is left out
        ReDim Preserve wrk(kk - 1)
        ' Both arrays are trimmed to the kept records here.
        ReDim Preserve wrk4(kk - 1)

        Dim qstat(,) As Single
        ReDim qstat(nqStat - 1, nShExpbins - 1)
        Dim nData(nShExpbins - 1) As Integer
        bin_xy(wrk(0), wrk4(0), kk, 0, ShExpbins(0), nShExpbins, qstat(0, 0), nData(0))

        ' Write results to the spreadsheet
        Tbl12Row = 860
        Tbl12Col = 16
        Dim XLSheet2 As Object
        XLSheet2 = oxl.Worksheets("Sheet2")
        rng = oxl.Range(XLSheet2.Cells(Tbl12Row, Tbl12Col), XLSheet2.Cells(Tbl12Row + nShExpbins, Tbl12Col + 21))
        With rng
            .Cells.Clear()
            .Cells(1, 1).value = "ShExpfrom"
            .Cells(1, 2).value = "ShExpto"
            .Cells(1, 3).value = "NumberOfData"
            .Cells(1, 4).value = "Average"
            .Cells(1, 5).value = "SDV"
            .Cells(1, 6).value = "Min"
            .Cells(1, 7).value = "Max"
            .Cells(1, 8).value = "NumberOfHours"
            .Cells(1, 9).value = "P5"
            .Cells(1, 10).value = "P25"
            .Cells(1, 11).value = "Median"
            .Cells(1, 12).value = "P75"
            .Cells(1, 13).value = "P95"
            .Cells(1, 14).value = "ShExp"
            .Cells(1, 15).value = "CDFaboveShExpfrom"
            .Cells(1, 16).value = "Median-P25"   ' for bottom of box
            .Cells(1, 17).value = "P75-Median"   ' for top of box
            .Cells(1, 18).value = "whisker-"     ' whisker bottom
            .Cells(1, 19).value = "whisker+"  '  whisker top
            .Cells(1, 20).value = "fakeAxis"  ' fake axis ;-p
            .Cells(1, 21).value = "P5plus100"
            .Cells(1, 22).value = "ZeroAxis"
            Dim ibin, ihist As Integer
            For ibin = 0 To nShExpbins - 1
                .Cells(ibin + 2, 1).value = ShExpbins(ibin)
                .Cells(ibin + 2, 2).value = ShExpbins(ibin + 1)
                .Cells(ibin + 2, 3).value = nData(ibin)
                .Cells(ibin + 2, 4).value = qstat(0, ibin)
                .Cells(ibin + 2, 5).value = qstat(1, ibin)
                .Cells(ibin + 2, 6).value = qstat(2, ibin)
                .Cells(ibin + 2, 7).value = qstat(3, ibin)
                .Cells(ibin + 2, 8).value = nData(ibin) * TimeStep / 3600.0
                .Cells(ibin + 2, 9).value = qstat(6, ibin)
                .Cells(ibin + 2, 10).value = qstat(7, ibin)
                .Cells(ibin + 2, 11).value = qstat(5, ibin)
                .Cells(ibin + 2, 12).value = qstat(8, ibin)
                .Cells(ibin + 2, 13).value = qstat(9, ibin)
                .Cells(ibin + 2, 14).value = ShExpbins(ibin) + dShExp / 2
                If Not nData(ibin) < 6 Then
                    .Cells(ibin + 2, 16).value = qstat(5, ibin) - qstat(7, ibin)
                    .Cells(ibin + 2, 17).value = qstat(8, ibin) - qstat(5, ibin)
                    .Cells(ibin + 2, 18).value = qstat(7, ibin) - qstat(6, ibin)
                    .Cells(ibin + 2, 19).value = qstat(9, ibin) - qstat(8, ibin)
                End If
                .Cells(ibin + 2, 21).value = qstat(6, ibin) + 100.0
                .Cells(ibin + 2, 22).value = 100.0
            Next ibin
            .Cells(2, 20).value = -99.99
            .Cells(nShExpbins + 1, 20).value = -99.99
            Dim kount, kount1 As Integer
            kount = 0
            For ibin = 0 To nShExpbins - 1
                kount = kount + nData(ibin)
            Next ibin
            kount1 = 0
            For ibin = 1 To nShExpbins - 1
                kount1 = kount1 + nData(ibin)
            Next ibin
            ' The cumulative share is built the same way as in the turbulence table, from bin 1
            ' onward with bin 0 left out.
            For ibin = 1 To nShExpbins - 1
                If (ibin = 1) Then
                    .Cells(ibin + 2, 15).value = nData(ibin) / kount1
                Else
                    .Cells(ibin + 2, 15).value = .Cells(ibin + 1, 15).value + nData(ibin) / kount1
                End If
            Next ibin
            .Columns(15).NumberFormat = "0.00%"
        End With

        XLSheet2.Cells(Tbl12Row + nShExpbins + 1, Tbl12Col + 2).formula = "=SUM(" & NR(Tbl12Row + 1, Tbl12Col + 2, Tbl12Row + nShExpbins, Tbl12Col + 2) & ")"
        XLSheet2.Cells(Tbl12Row + nShExpbins + 1, Tbl12Col + 2).font.bold = True

        ' clean up
        XLSheet2 = Nothing

        ' more clean up
        wrk = Nothing
        wrk4 = Nothing
        qstat = Nothing
        ' more clean up
        nData = Nothing

    End Sub

End Module
