Imports System.Math


Partial Module IEA_Module1

#Region "TI Power and Error characteristics: TIerrorVsTI() and TIRelerrorVsTI()"

    'to be decided
    ''' <summary>
    ''' Seconds per record. It is used only to convert record counts into hours.
    ''' </summary>
    Private Const TimeStep As Double = 600   'sampling time;  net will be set that 10 minutes

    Public Sub TIerrorVsTI(ByVal oxl As Object)

        'This Routine produce, two table for the the Power Curve Error vs TI
        '  The first table is ΔΤΙ vs TI
        '  The second table is ΔP/P vs TI
        'The parameters are (7 columns)
        '   TI up and low bin limit,
        '   the average,  the std, min and max of ΔP/P
        '   the 5,25,50,75,95% quartiles

        If (UsdvRefCupColNumber <= 0) Or (UsdvRefLidarColNumber <= 0) Then Exit Sub


        ReDim wrk(np - 1)
        For n = 0 To np - 1
            With MyData
                ' Columns are 1-based, hence the -1. TI is the standard deviation over the mean
                ' speed. For example, a cup ratio of 1.0/10 = 0.10 and a lidar ratio of 1.2/10 =
                ' 0.12 give a ΔTI of 2.0 percentage points.
                Dim Eref As Double = MyData(n, UsdvRefCupColNumber - 1) / MyData(n, UrefColNumber - 1)
                Dim Elidarref As Double = MyData(n, UsdvRefLidarColNumber - 1) / MyData(n, UrefLidarColNumber - 1)
                wrk(n) = (Elidarref - Eref) * 100.0
            End With
        Next n

        ' Row indices follow the comments below: 0 average, 1 sdv, 2 min, 3 max, 5 median, and 6
        ' to 9 for P5, P25, P75 and P95.
        Dim q(,) As Single = New Single(nqStat - 1, nTIbins - 1) {}                             'store the 10 quartiles' values
        Dim nq(nTIbins - 1) As Integer                                                         'number of values which belong to each TI bin (intensity)

        std_U_bin(wrk(0), np, nTIbins, numTIbin(0), q(0, 0), nq(0), 6, DirOK(0))           'call this function to perform all calculations and fill the arrays

        Tbl6Row = 340
        Tbl6Col = 16
        With oxl.Worksheets("Sheet2")
            ' The range covers a header row plus one row per bin and 22 columns. Row 1 of the
            ' range is sheet row Tbl6Row, so bin i sits on sheet row Tbl6Row + 1 + i.
            rng = oxl.Range(.Cells(Tbl6Row, Tbl6Col), .Cells(Tbl6Row + nTIbins, Tbl6Col + 21))

            With rng
                .Cells.Clear()
                .Cells(1, 1) = "TIfrom"
                .Cells(1, 2) = "TIto"
                .Cells(1, 3) = "NumberOfData"
                .Cells(1, 4) = "ΔΤΙave"
                .Cells(1, 5) = "ΔΤΙsdv"
                .Cells(1, 6) = "ΔΤΙmin"
                .Cells(1, 7) = "ΔΤΙmax"
                .Cells(1, 8) = "NumberOfHours"
                .Cells(1, 9) = "P5"
                .Cells(1, 10) = "P25"
                .Cells(1, 11) = "Median"
                .Cells(1, 12) = "P75"
                .Cells(1, 13) = "P95"
                'part of chart
                .Cells(1, 14) = "TI"
                .Cells(1, 15) = "CDFaboveTIfrom"
                .Cells(1, 16) = "Median-P25"
                .Cells(1, 17) = "P75-Median"
                .Cells(1, 18) = "whisker-"
                .Cells(1, 19) = "whisker+"
                .Cells(1, 20) = "fakeAxis"
                .Cells(1, 21) = "P5plus100"
                .Cells(1, 22) = "ZeroAxis"


                For i = 0 To nTIbins - 1
                    .Cells(i + 2, 1) = TIbins(i) * 100.0
                    ' TIbins holds nTIbins + 1 edges, so i + 1 is the upper edge of bin i.
                    .Cells(i + 2, 2) = TIbins(i + 1) * 100.0
                    .Cells(i + 2, 3) = nq(i)
                    .Cells(i + 2, 4) = q(0, i)          'average
                    .Cells(i + 2, 5) = q(1, i)          'standard deviation
                    .Cells(i + 2, 6) = q(2, i)          'min
                    .Cells(i + 2, 7) = q(3, i)          'max
                    ' Each record covers TimeStep seconds, so 30 records give 30 * 600 / 3600 = 5
                    ' hours.
                    .Cells(i + 2, 8) = nq(i) * TimeStep / 3600.0          'number of hours
                    .Cells(i + 2, 9) = q(6, i)          'Perc.05
                    .Cells(i + 2, 10) = q(7, i)          'Perc.25
                    .Cells(i + 2, 11) = q(5, i)          'Perc.50
                    .Cells(i + 2, 12) = q(8, i)          'Perc.75
                    .Cells(i + 2, 13) = q(9, i)          'Perc.95
                    ' Bin centre in percent. A bin starting at 0.10 with dTI 0.02 gives 11.
                    .Cells(i + 2, 14) = (TIbins(i) + dTI / 2) * 100.0
                    ' Box segments are only written for bins with at least 6 values, the same 6
                    ' passed to std_U_bin. Other bins leave columns 16 to 19 empty.
                    If nq(i) >= 6 Then
                        .Cells(i + 2, 16) = q(5, i) - q(7, i)
                        .Cells(i + 2, 17) = q(8, i) - q(5, i)

                        .Cells(i + 2, 18) = q(7, i) - q(6, i)           'for whiskers
                        .Cells(i + 2, 19) = q(9, i) - q(8, i)           'for whiskers


                    End If

                    ' Column 21 adds the same 100 that column 22 holds, so both columns carry one
                    ' offset.
                    .Cells(i + 2, 21) = q(6, i) + 100.0
                    .Cells(i + 2, 22) = 100.0
                Next i

                ' Only the first and last bin rows get the fakeAxis value, and the rows between
                ' stay empty.
                .Cells(2, 20) = -99.99
                .Cells(nTIbins + 1, 20) = -99.99

                Dim numOfData As Integer = 0    'number of data
                For i = 0 To nTIbins - 1
                    numOfData += nq(i)
                Next i

                Dim numOfDataFromBin2 As Integer = 0  'number of data excluding the first bin
                For i = 1 To nTIbins - 1
                    numOfDataFromBin2 += nq(i)
                Next i

                ' Bin 0 is left out of the cumulative share, so its row stays empty in column 15
                ' and the shares of bins 1 onward reach 100%. If bins 1 onward are all empty, the
                ' division by zero gives NaN or infinity.
                For i = 1 To nTIbins - 1
                    If i = 1 Then        'the cummulative percentage of the first data
                        .Cells(i + 2, 15).value = nq(i) / numOfDataFromBin2
                    Else
                        ' Row i + 1 is the previous bin's row, so each cell adds its own share to
                        ' the running total written just above it.
                        .Cells(i + 2, 15).value = .Cells(i + 1, 15).value + nq(i) / numOfDataFromBin2
                    End If
                Next i
                .Columns(15).NumberFormat = "0.00%"

            End With

            ' The total goes one row below the cleared block, in the NumberOfData column, and sums
            ' only the bin rows. Clear() does not reach this row, so it is overwritten on each
            ' run.
            .Cells(Tbl6Row + nTIbins + 1, Tbl6Col + 2).formula = "=SUM(" & WindRose.NR(Tbl6Row + 1, Tbl6Col + 2, Tbl6Row + nTIbins, Tbl6Col + 2) & ")"
            .Cells(Tbl6Row + nTIbins + 1, Tbl6Col + 2).font.bold = True
        End With


        ' wrk is module-level, so it is Nothing after this line until the next ReDim.
        Erase wrk
        Erase q
        Erase nq
    End Sub

    Public Sub TIRelerrorVsTI(ByVal oxl As Object)

        'This Routine produce, two table for the the Power Curve Error vs TI
        '  The first table is  (ριγματικη ΔΤΙ  - Calculated ΔΤΙ) vs TI
        '  The second table is (Πραγματικό ΔP/P - Calculated ΔP/P)) / Πραγματικό ΔP/P
        'The parameters are (7 columns)
        '   TI up and low bin limit,
        '   the average,  the std, min and max of ΔP/P
        '   the 5,25,50,75,95% quartiles


        If (UsdvRefCupColNumber <= 0) Or (UsdvRefLidarColNumber <= 0) Then Exit Sub

        ReDim wrk(np - 1)

        For n = 0 To np - 1
            With MyData
                Dim Eref As Double = MyData(n, UsdvRefCupColNumber - 1) / MyData(n, UrefColNumber - 1)
                Dim Elidarref As Double = MyData(n, UsdvRefLidarColNumber - 1) / MyData(n, UrefLidarColNumber - 1)
                ' This is a relative error, stored as a fraction. A cup TI of 0.10 and a lidar TI
                ' of 0.12 give 0.2, which the percent formats below show as 20.00%.
                wrk(n) = (Elidarref - Eref) / (Eref)
            End With
        Next n

        Dim q(,) As Single = New Single(nqStat - 1, nTIbins - 1) {}                             'store the 10 quartiles' values
        Dim nq(nTIbins - 1) As Integer                                                         'number of values which belong to each TI bin (intensity)

        std_U_bin(wrk(0), np, nTIbins, numTIbin(0), q(0, 0), nq(0), 6, DirOK(0))           'call this function to perform all calculations and fill the arrays

        Tbl7Row = 390
        Tbl7Col = 16
        With oxl.Worksheets("Sheet2")
            rng = oxl.Range(.Cells(Tbl7Row, Tbl7Col), .Cells(Tbl7Row + nTIbins, Tbl7Col + 21))

            With rng
                .Cells.Clear()
                .Cells(1, 1) = "TIfrom"
                .Cells(1, 2) = "TIto"
                .Cells(1, 3) = "NumberOfData"
                .Cells(1, 4) = "Average"
                .Cells(1, 5) = "SDV"
                .Cells(1, 6) = "Min"
                .Cells(1, 7) = "Max"
                .Cells(1, 8) = "NumberOfHours"
                .Cells(1, 9) = "P5"
                .Cells(1, 10) = "P25"
                .Cells(1, 11) = "Median"
                .Cells(1, 12) = "P75"
                .Cells(1, 13) = "P95"
                'part of chart
                .Cells(1, 14) = "TI"
                .Cells(1, 15) = "CDFaboveTIfrom"
                .Cells(1, 16) = "Median-P25"
                .Cells(1, 17) = "P75-Median"
                .Cells(1, 18) = "whisker-"
                .Cells(1, 19) = "whisker+"
                .Cells(1, 20) = "fakeAxis"
                .Cells(1, 21) = "P5plusOffset"
                .Cells(1, 22) = "ZeroError"


                For i = 0 To nTIbins - 1
                    ' Bin limits are written as fractions here, while column 14 is still scaled by
                    ' 100.
                    .Cells(i + 2, 1) = TIbins(i)
                    .Cells(i + 2, 2) = TIbins(i + 1)
                    .Cells(i + 2, 3) = nq(i)
                    .Cells(i + 2, 4) = q(0, i)          'average
                    .Cells(i + 2, 5) = q(1, i)          'standard deviation
                    .Cells(i + 2, 6) = q(2, i)          'min
                    .Cells(i + 2, 7) = q(3, i)          'max
                    .Cells(i + 2, 8) = nq(i) * TimeStep / 3600.0          'number of hours
                    .Cells(i + 2, 9) = q(6, i)          'Perc.05
                    .Cells(i + 2, 10) = q(7, i)          'Perc.25
                    .Cells(i + 2, 11) = q(5, i)          'Perc.50
                    .Cells(i + 2, 12) = q(8, i)          'Perc.75
                    .Cells(i + 2, 13) = q(9, i)          'Perc.95
                    .Cells(i + 2, 14) = (TIbins(i) + dTI / 2) * 100.0
                    If nq(i) >= 6 Then
                        .Cells(i + 2, 16) = q(5, i) - q(7, i)
                        .Cells(i + 2, 17) = q(8, i) - q(5, i)

                        .Cells(i + 2, 18) = q(7, i) - q(6, i)                               'for whiskers
                        .Cells(i + 2, 19) = q(9, i) - q(8, i)                               'for whiskers


                    End If

                    ' This table uses an offset of 5 in columns 21 and 22, not 100.
                    .Cells(i + 2, 21) = q(6, i) + 5.0
                    .Cells(i + 2, 22) = 5.0
                Next i

                .Cells(2, 20) = -99.99
                .Cells(nTIbins + 1, 20) = -99.99

                Dim numOfData As Integer = 0    'number of data
                For i = 0 To nTIbins - 1
                    numOfData += nq(i)
                Next i

                Dim numOfDataFromBin2 As Integer = 0  'number of data excluding the first bin
                For i = 1 To nTIbins - 1
                    numOfDataFromBin2 += nq(i)
                Next i

                For i = 1 To nTIbins - 1
                    If i = 1 Then        'the cummulative percentage of the first data
                        .Cells(i + 2, 15).value = nq(i) / numOfDataFromBin2
                    Else
                        .Cells(i + 2, 15).value = .Cells(i + 1, 15).value + nq(i) / numOfDataFromBin2
                    End If
                Next i
                .Columns(15).NumberFormat = "0.00%"

                .Columns(4).NumberFormat = "0.00%"          'correct from before to after ....4/2011
                .Columns(5).NumberFormat = "0.00%"

                .Columns(6).NumberFormat = "0.00%"          'correct from before to after ....4/2011
                .Columns(7).NumberFormat = "0.00%"          'correct from before to after ....4/2011

                .Columns(9).NumberFormat = "0.00%"          'correct from before to after ....4/2011
                .Columns(10).NumberFormat = "0.00%"          'correct from before to after ....4/2011
                .Columns(11).NumberFormat = "0.00%"          'correct from before to after ....4/2011
                .Columns(12).NumberFormat = "0.00%"          'correct from before to after ....4/2011

                .Columns(16).NumberFormat = "0.00%"          'correct from before to after ....4/2011
                .Columns(17).NumberFormat = "0.00%"          'correct from before to after ....4/2011

                .Columns(18).NumberFormat = "0.00%"          'correct from before to after ....4/2011
                .Columns(19).NumberFormat = "0.00%"          'correct from before to after ....4/2011
                .Columns(13).NumberFormat = "0.00%"          'correct from before to after ....4/2011

            End With

            .Cells(Tbl7Row + nTIbins + 1, Tbl7Col + 2).formula = "=SUM(" & WindRose.NR(Tbl7Row + 1, Tbl7Col + 2, Tbl7Row + nTIbins, Tbl7Col + 2) & ")"
            .Cells(Tbl7Row + nTIbins + 1, Tbl7Col + 2).font.bold = True
        End With


        Erase wrk
        Erase q
        Erase nq
    End Sub


#End Region

End Module
