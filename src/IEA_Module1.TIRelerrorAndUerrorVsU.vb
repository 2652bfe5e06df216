' Two routines bin cup-versus-lidar discrepancies by wind speed and write per-bin statistics to
' tables on Sheet2. Each fills the module-level work array wrk from MyData, passes it to std_U_bin
' with the shared bin arrays, and reads back per-bin statistics (NumData) and sample counts
' (NumHours). It then writes a 22-column table with quantile spreads for box-and-whisker charting,
' a cumulative-fraction column and a bold count total below. TIRelerrorVsU bins the relative
' change between two column ratios. UerrorVsU bins the plain speed difference, then bins each
' speed on its own and writes the per-bin means in two columns to the right of its table.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.Office.Interop
Imports Gigasoft.ProEssentials
Imports Gigasoft.ProEssentials.Enums
Imports System
Imports System.Math
Imports Microsoft.Office.Interop.Excel
Imports VB_Declaration_OK_Excel
Partial Module IEA_Module1

    '============================================================================================================
    Public Sub TIRelerrorVsU(ByVal oxl)
        Dim dIabsREF As Double
        Dim dIabsTST As Double
        Dim i, k As Integer
        Dim NumData(,) As Single
        Dim NumHours() As Integer
        Dim jtmp As Integer
        Dim NumInBin As Integer

        ' Either column number at zero or below would index column -1 of MyData, so the routine
        ' writes nothing in that case.
        If UsdvRefCupColNumber <= 0 Or UsdvRefLidarColNumber <= 0 Then Exit Sub

        ReDim wrk(np - 1)

        'Compute KEY ENERGETICS from stats of UsdvRefCupColNumber, UrefColNumber, UsdvRefLidarColNumber, and UrefLidarColNumber
        For i = 0 To np - 1 'No filter is applied now
            ' Each ratio divides a column by its speed column, and the result is their relative
            ' difference. For example, a reference ratio of 0.10 and a lidar ratio of 0.11 give
            ' 0.10, which shows as 10.00% once the columns are formatted. A zero denominator gives
            ' an infinite or NaN Double rather than an error.
            dIabsREF = MyData(i, UsdvRefCupColNumber - 1) / MyData(i, UrefColNumber - 1)
            dIabsTST = MyData(i, UsdvRefLidarColNumber - 1) / MyData(i, UrefLidarColNumber - 1)
            wrk(i) = (dIabsTST - dIabsREF) / dIabsREF
        Next i

        ' The headers below show how the rows of NumData are read: 0 average, 1 sdv, 2 min, 3 max,
        ' 5 median, and 6 to 9 P5, P25, P75, P95.
        ReDim NumData(nqStat - 1, nUbins - 1)

        ReDim NumHours(nUbins - 1)

        ' The first element of each array is passed, and the results are read afterwards from
        ' NumData and NumHours.
        std_U_bin(wrk(0), np, nUbins, numUbin(0), NumData(0, 0), NumHours(0), 6, DirOK(0))

        '############ Print Table to .xls #################
        Tbl11Row = 650
        ' The table starts at row 650, column 16. It spans 22 columns and nUbins+1 rows: one
        ' header row plus one row per bin.
        Tbl11Col = 16
        With oxl.Worksheets("Sheet2")
            'Use shared range 30.09.2010
            rng = oxl.Range(.Cells(Tbl11Row, Tbl11Col), .Cells(Tbl11Row + nUbins, Tbl11Col + 21))
            With rng
                .Cells.Clear()
                .Cells(1, 1) = "Ufrom"
                .Cells(1, 2) = "Uto"
                .Cells(1, 3) = "NumberOfData"
                .Cells(1, 4) = "ΔTIave"
                .Cells(1, 5) = "ΔTIsdv"
                .Cells(1, 6) = "ΔTImin"
                .Cells(1, 7) = "ΔTImax"
                .Cells(1, 8) = "NumberOfHours"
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
                .Cells(1, 21) = "P5plusOffset"
                .Cells(1, 22) = "ZeroError"

                ' Ubins(i + 1) is read, so Ubins must hold nUbins+1 bin edges.
                For i = 0 To nUbins - 1
                    .Cells(i + 2, 1) = Ubins(i)
                    .Cells(i + 2, 2) = Ubins(i + 1)
                    .Cells(i + 2, 3) = NumHours(i)
                    .Cells(i + 2, 4) = NumData(0, i)
                    .Cells(i + 2, 5) = NumData(1, i)
                    .Cells(i + 2, 6) = NumData(2, i)
                    .Cells(i + 2, 7) = NumData(3, i)
                    ' Turns the sample count into hours. For example, 36 samples with a 600 s
                    ' TimeStep give 36*600/3600 = 6 hours.
                    .Cells(i + 2, 8) = NumHours(i) * TimeStep / 3600 'Calculated 
                    .Cells(i + 2, 9) = NumData(6, i)
                    .Cells(i + 2, 10) = NumData(7, i)
                    .Cells(i + 2, 11) = NumData(5, i) 'Median
                    .Cells(i + 2, 12) = NumData(8, i)
                    .Cells(i + 2, 13) = NumData(9, i)
                    ' With Ubins(i) = 4 and du = 1, the bin center is 4.5.
                    .Cells(i + 2, 14) = Ubins(i) + du / 2.0! 'Center of bin

                    ' The spreads are written only for bins with at least 6 samples, so sparse
                    ' bins leave columns 16 to 19 blank and drop out of the box plot. The four
                    ' values are the stacked segments P25 to median, median to P75, P5 to P25 and
                    ' P75 to P95.
                    If NumHours(i) >= 6 Then
                        .Cells(i + 2, 16) = NumData(5, i) - NumData(7, i)
                        .Cells(i + 2, 17) = NumData(8, i) - NumData(5, i)
                        .Cells(i + 2, 18) = NumData(7, i) - NumData(6, i)
                        .Cells(i + 2, 19) = NumData(9, i) - NumData(8, i)
                    End If

                    ' Column 21 lifts P5 by the constant that column 22 holds. For example, a P5
                    ' of 0.02 becomes 5.02, and subtracting column 22 recovers the original value.
                    .Cells(i + 2, 21) = NumData(6, i) + 5.0# ' P5 plus % offset for chart crunching
                    .Cells(i + 2, 22) = 5.0# ' base for P5 offset for chart crunching (see column 20)
                Next i

                ' fake axis points for 2D view charting
                .Cells(3, 20) = -99.99
                ' Only rows 3 and nUbins+1 of column 20 get a value. Every other row stays blank,
                ' so the chart gets two points spanning bin 1 to the last bin.
                .Cells(nUbins + 1, 20) = -99.99 '  Modified Feb 14, 2003 -- was 39.01 prior to this date

                NumInBin = 0
                For i = 0 To nUbins - 1
                    NumInBin = NumInBin + NumHours(i)
                Next i

                ' Win Rate calculation
                jtmp = 0
                ' The total leaves out bin 0, so the cumulative column starts at bin 1 (row 3),
                ' stays blank for bin 0 and reaches 1.0 at the last bin. If bins 1 onward hold no
                ' samples, jtmp is 0 and the fractions come out non-finite.
                For i = 1 To nUbins - 1
                    jtmp = jtmp + NumHours(i)
                Next i
                For i = 1 To nUbins - 1
                    If i = 1 Then
                        .Cells(i + 2, 15).value = NumHours(i) / jtmp ' value instead of value= because it crashes otherwise
                    Else
                        ' Each row adds its share to the row above, because row i+1 holds bin i-1.
                        ' For example, counts of 10, 30 and 60 give 0.1, 0.4 and 1.0.
                        .Cells(i + 2, 15).value = .Cells(i + 1, 15).value + NumHours(i) / jtmp
                    End If
                Next i

                ' Format columns as Percent
                .Columns(15).NumberFormat = "0.00%" ' win rate
                ' The statistic and spread columns are shown as percentages, while the edges,
                ' counts, hours and bin centers stay in general format.
                .Columns(4).NumberFormat = "0.00%"
                .Columns(5).NumberFormat = "0.00%"
                .Columns(6).NumberFormat = "0.00%"
                .Columns(7).NumberFormat = "0.00%"
                .Columns(9).NumberFormat = "0.00%"
                .Columns(10).NumberFormat = "0.00%"
                .Columns(11).NumberFormat = "0.00%"
                .Columns(12).NumberFormat = "0.00%"
                .Columns(16).NumberFormat = "0.00%"
                .Columns(17).NumberFormat = "0.00%"
                .Columns(18).NumberFormat = "0.00%"
                .Columns(19).NumberFormat = "0.00%"
                .Columns(13).NumberFormat = "0.00%"
            End With

            ' The SUM goes in the row just below the last bin, under the NumberOfData column. It
            ' covers the bin rows only and leaves out the header row at Tbl11Row.
            .Cells(Tbl11Row + nUbins + 1, Tbl11Col + 2).formula = "=SUM(" & NR(Tbl11Row + 1, Tbl11Col + 2, Tbl11Row + nUbins, Tbl11Col + 2) & ")"
            .Cells(Tbl11Row + nUbins + 1, Tbl11Col + 2).font.bold = True
        End With

        ' wrk is module-level, so it is released here, and each routine ReDims it again before
        ' use.
        Erase wrk
        Erase NumData
        Erase NumHours
        '##################################################

    End Sub


    '============================================================================================================
    Public Sub UerrorVsU(ByVal oxl)
        Dim i, k As Integer
        Dim NumData(,) As Single
        Dim NumHours() As Integer
        Dim jtmp As Integer
        Dim NumInBin As Integer

        ' Unlike TIRelerrorVsU, this routine has no check that the column numbers are set.
        ReDim wrk(np - 1)

        For i = 0 To np - 1 'No filtering is applied
            ' The absolute difference is lidar minus cup speed. For example, 8.3 - 8.0 gives 0.3.
            wrk(i) = MyData(i, UrefLidarColNumber - 1) - MyData(i, UrefColNumber - 1)
        Next i

        ReDim NumData(nqStat - 1, nUbins - 1)

        ReDim NumHours(nUbins - 1)

        std_U_bin(wrk(0), np, nUbins, numUbin(0), NumData(0, 0), NumHours(0), 6, DirOK(0))

        '############ Print Table to .xls #################
        Tbl3Row = 80
        ' This table has the same layout as the one in TIRelerrorVsU but starts at row 80. Its
        ' statistics stay in speed units, so only the cumulative column is formatted as percent.
        Tbl3Col = 16

        With oxl.Worksheets("Sheet2")
            'Use existing range 30.09.2010
            rng = oxl.Range(.Cells(Tbl3Row, Tbl3Col), .Cells(Tbl3Row + nUbins, Tbl3Col + 21))
            With rng

                .Cells.Clear()
                .Cells(1, 1) = "Ufrom"
                .Cells(1, 2) = "Uto"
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
                .Cells(1, 14) = "U"

                .Cells(1, 15) = "CDFaboveUfrom"
                .Cells(1, 16) = "Median-P25"
                .Cells(1, 17) = "P75-Median"
                .Cells(1, 18) = "whisker-"
                .Cells(1, 19) = "whisker+"
                .Cells(1, 20) = "fakeAxis"
                .Cells(1, 21) = "P5plus100"
                .Cells(1, 22) = "ZeroAxis"


                For i = 0 To nUbins - 1
                    .Cells(i + 2, 1) = Ubins(i)
                    .Cells(i + 2, 2) = Ubins(i + 1)
                    .Cells(i + 2, 3) = NumHours(i)
                    .Cells(i + 2, 4) = NumData(0, i)
                    .Cells(i + 2, 5) = NumData(1, i)
                    .Cells(i + 2, 6) = NumData(2, i)
                    .Cells(i + 2, 7) = NumData(3, i)
                    .Cells(i + 2, 8) = NumHours(i) * TimeStep / 3600 'Calculated 
                    .Cells(i + 2, 9) = NumData(6, i)
                    .Cells(i + 2, 10) = NumData(7, i)
                    .Cells(i + 2, 11) = NumData(5, i) 'Median
                    .Cells(i + 2, 12) = NumData(8, i)
                    .Cells(i + 2, 13) = NumData(9, i)
                    .Cells(i + 2, 14) = Ubins(i) + du / 2.0! 'Center of bin

                    If NumHours(i) >= 6 Then
                        .Cells(i + 2, 16) = NumData(5, i) - NumData(7, i)
                        .Cells(i + 2, 17) = NumData(8, i) - NumData(5, i)
                        .Cells(i + 2, 18) = NumData(7, i) - NumData(6, i)
                        .Cells(i + 2, 19) = NumData(9, i) - NumData(8, i)
                    End If

                    ' The offset here is 100 rather than 5. Column 22 holds the same 100, so it
                    ' can be subtracted back out.
                    .Cells(i + 2, 21) = NumData(6, i) + 100.0# ' P5 plus offset for chart crunching
                    .Cells(i + 2, 22) = 100.0# ' base for P5 offset for chart crunching (see columm 20)
                Next i

                ' fake axis points for 2D view charting
                .Cells(3, 20) = -99.99 ' this is the end of the scale for the fake Y axis (was 50.00)
                .Cells(nUbins + 1, 20) = -99.99 '  Modified Feb 14, 2003 -- was 39.01 prior to this date

                NumInBin = 0
                For i = 0 To nUbins - 1
                    NumInBin = NumInBin + NumHours(i)
                Next i
                ' Win Rate calculation
                jtmp = 0
                For i = 1 To nUbins - 1
                    jtmp = jtmp + NumHours(i)
                Next i
                For i = 1 To nUbins - 1
                    If i = 1 Then
                        .Cells(i + 2, 15).value = NumHours(i) / jtmp ' value instead of value= because it crashes otherwise
                    Else
                        .Cells(i + 2, 15).value = .Cells(i + 1, 15).value + NumHours(i) / jtmp
                    End If
                Next i

                ' Format columns as Percent
                .Columns(15).NumberFormat = "0.00%"
            End With

            ' Enter Number of Hours and make it bold
            .Cells(Tbl3Row + nUbins + 1, Tbl3Col + 2).formula = "=SUM(" & NR(Tbl3Row + 1, Tbl3Col + 2, Tbl3Row + nUbins, Tbl3Col + 2) & ")"
            .Cells(Tbl3Row + nUbins + 1, Tbl3Col + 2).font.bold = True
        End With

        '##################################################

        Erase wrk
        Erase NumData
        Erase NumHours

        Tbl3Row = 80
        Tbl3Col = 16

        With oxl.Worksheets("Sheet2")
            ' Columns Tbl3Col+22 and +23 sit right after the 22-column table, on the same rows.
            rng = oxl.Range(.Cells(Tbl3Row, Tbl3Col + 22), .Cells(Tbl3Row + nUbins, Tbl3Col + 23))
            With rng
                .Cells.Clear()


                .Cells(1, 1) = "Ucup"
                .Cells(1, 2) = "Ulidar"

                ' The cup speed column is binned by itself, so NumData(0, i) becomes the mean cup
                ' speed of each bin.
                ReDim wrk(np - 1)

                For i = 0 To np - 1 'No filtering is applied
                    wrk(i) = MyData(i, UrefColNumber - 1)
                Next i

                ReDim NumData(nqStat - 1, nUbins - 1)

                ReDim NumHours(nUbins - 1)

                std_U_bin(wrk(0), np, nUbins, numUbin(0), NumData(0, 0), NumHours(0), 6, DirOK(0))

                For i = 0 To nUbins - 1
                    ' Bins with fewer than 6 samples are left blank, matching the threshold used
                    ' for the spread columns.
                    If NumHours(i) >= 6 Then .Cells(i + 2, 1) = NumData(0, i)
                Next i

                Erase wrk
                Erase NumData
                Erase NumHours

                ReDim wrk(np - 1)

                For i = 0 To np - 1 'No filtering is applied
                    ' The lidar speed column is binned the same way to give its per-bin mean in
                    ' the second column.
                    wrk(i) = MyData(i, UrefLidarColNumber - 1)
                Next i

                ReDim NumData(nqStat - 1, nUbins - 1)

                ReDim NumHours(nUbins - 1)

                std_U_bin(wrk(0), np, nUbins, numUbin(0), NumData(0, 0), NumHours(0), 6, DirOK(0))

                For i = 0 To nUbins - 1
                    If NumHours(i) >= 6 Then .Cells(i + 2, 2) = NumData(0, i)
                Next i

                Erase wrk
                Erase NumData
                Erase NumHours
            End With
        End With

    End Sub


End Module
