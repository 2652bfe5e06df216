' Computes each sample's relative wind speed error of the lidar against the reference, bins the
' errors by wind speed, and writes a per-bin statistics table to Sheet2. The table starts at row
' 130, column 16. The error array wrk is filled first and passed with the bin definitions to
' std_U_bin, which fills the stats matrix and the per-bin counts Nu. The table is then built from
' stats and Nu, together with box-plot segment widths, a cumulative share of data per bin and a
' summed count row. Ubins must hold nUbins+1 bin edges.
Option Strict Off
Option Explicit On

Imports System
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO

Imports VB = Microsoft.VisualBasic
Imports Excel = Microsoft.Office.Interop.Excel


Partial Module IEA_Module1

    'Insert from Mod7

    'Common 
    'Insert

 
    

    Public Sub URelerrorVsU(ByVal oxl As Object)
        ReDim wrk(np - 1)
        For j As Integer = 0 To np - 1
            ' Each error is relative to the reference speed. For example, a lidar reading of 10.5
            ' against a reference of 10 gives 0.05, which shows as 5.00% once the columns are
            ' formatted below.
            wrk(j) = (MyData(j, UrefLidarColNumber - 1) - MyData(j, UrefColNumber - 1)) / MyData(j, UrefColNumber - 1)
        Next j
        Dim stats(nqStat - 1, nUbins - 1) As Single
        ' Nu receives the number of samples in each bin. It drives the NumberOfData and hour
        ' columns, the box-plot threshold and the cumulative column.
        Dim Nu(nUbins - 1) As Integer
        ' stats holds one row per statistic and one column per bin. The writes below use row 0 for
        ' average, 1 for SDV, 2 for min, 3 for max, 5 for median, 6 for P5, 7 for P25, 8 for P75
        ' and 9 for P95.
        std_U_bin(wrk(0), np, nUbins, numUbin(0), stats(0, 0), Nu(0), 6, DirOK(0))

        Tbl3Row = 130                                ' set first row of Table3 (time series statistics)
        Tbl3Col = 16                                 ' set first column of Table3
        'we write up to max windspeed


        With oxl.Worksheets("Sheet2")
            ' The range covers a header row plus nUbins bin rows, over 22 columns. Cells inside
            ' the With block are addressed relative to the range, so (1,1) is Tbl3Row, Tbl3Col.
            ' Clearing it first leaves no stale values where cells are written only conditionally.
            rng = oxl.Range(.Cells(Tbl3Row, Tbl3Col), .Cells(Tbl3Row + nUbins, Tbl3Col + 21))       ' <-- for error vs wind speed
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

                .Cells(1, 9) = "P5"                         '09/04/2014
                .Cells(1, 10) = "P25"
                .Cells(1, 11) = "Median"
                .Cells(1, 12) = "P75"
                .Cells(1, 13) = "P95"
                .Cells(1, 14) = "U"
 
                .Cells(1, 15) = "CDFaboveUfrom"

                .Cells(1, 16) = "Median-P25"                         '09/04/2014
                .Cells(1, 17) = "P75-Median"
                .Cells(1, 18) = "whisker-"
                .Cells(1, 19) = "whisker+"

                .Cells(1, 20) = "fakeAxis"
                .Cells(1, 21) = "P5plusOffset"
                .Cells(1, 22) = "ZeroError"

                For i As Integer = 0 To nUbins - 1
                    .Cells(i + 2, 1) = Ubins(i)
                    .Cells(i + 2, 2) = Ubins(i + 1)
                    .Cells(i + 2, 3) = Nu(i)
                    .Cells(i + 2, 4) = stats(0, i)
                    .Cells(i + 2, 5) = stats(1, i)
                    .Cells(i + 2, 6) = stats(2, i)                         'Min                        '09/04/2014
                    .Cells(i + 2, 7) = stats(3, i)                         'Max
                    ' Converts the sample count to hours. For example, 36 samples with a TimeStep
                    ' of 600 seconds give 36*600/3600 = 6 hours.
                    .Cells(i + 2, 8) = Nu(i) * TimeStep / 3600.0

                    .Cells(i + 2, 9) = stats(6, i)                         'P5
                    .Cells(i + 2, 10) = stats(7, i)                         'P25
                    .Cells(i + 2, 11) = stats(5, i)                         'Median
                    .Cells(i + 2, 12) = stats(8, i)                         'P75
                    .Cells(i + 2, 13) = stats(9, i)                         'P95
                    ' Column 14 holds the bin centre, one half of du above the lower edge.
                    .Cells(i + 2, 14) = Ubins(i) + du / 2             '09/04/2014  'ReferenceWind (for box plot) 'NEWU
                

                    ' The four segment widths are written only for bins with at least 6 samples.
                    ' Other bins keep the blank cells left by the clear.
                    If Nu(i) >= 6 Then                                'Minimum number of data in the bin to show the box-plot with whis
                        .Cells(i + 2, 16) = stats(5, i) - stats(7, i)
                        .Cells(i + 2, 17) = stats(8, i) - stats(5, i)
                        .Cells(i + 2, 18) = stats(7, i) - stats(6, i)
                        .Cells(i + 2, 19) = stats(9, i) - stats(8, i)
                    End If
                    ' Column 21 is P5 plus 5.0 and column 22 is the constant 5.0, so subtracting
                    ' the two columns gives P5 again.
                    .Cells(i + 2, 21) = stats(6, i) + 5.0             '09/04/2014
                    .Cells(i + 2, 22) = 5.0                       '09/04/2014
                Next i
                ' fakeAxis gets -99.99 only in the rows for bin 1 (range row 3) and the last bin
                ' (range row nUbins+1).
                .Cells(2 + 1, 20) = -99.99
                .Cells(nUbins + 1, 20) = -99.99
 

                Dim tot As Integer = 0
                Dim tot_1 As Integer = 0

                For i As Integer = 0 To nUbins - 1
                    tot = tot + Nu(i)
                Next i
                ' tot_1 leaves out bin 0, so the cumulative column below is normalised over bins 1
                ' to nUbins-1 only.
                For i As Integer = 1 To nUbins - 1
                    tot_1 = tot_1 + Nu(i)
                Next i


                For i As Integer = 1 To nUbins - 1       '09/04/2014
                    If i = 1 Then
                        .Cells(i + 2, 15).value = CDbl(Nu(i)) / CDbl(tot_1)      ' CDFaboveUfrom   
                    Else
                        ' Adds this bin's share to the value in the row above. For example, with
                        ' tot_1 = 100, Nu(1) = 20 and Nu(2) = 30, the column holds 0.20, then
                        ' 0.50.
                        .Cells(i + 2, 15).value = .Cells(i + 1, 15).value + CDbl(Nu(i)) / CDbl(tot_1)
                    End If
                Next i

                ' The percent format shows fractions as percentages, so 0.05 displays as 5.00%.
                .Columns(15).NumberFormat = "0.00%"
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

            ' The total sits one row below the last bin row, under the NumberOfData column. This
            ' is outside the cleared range, so it is overwritten on each run rather than cleared.
            .Cells(Tbl3Row + nUbins + 1, Tbl3Col + 2).formula = "=SUM(" & NR(Tbl3Row + 1, Tbl3Col + 2, Tbl3Row + nUbins, Tbl3Col + 2) & ")"      '09/04/2014
            .Cells(Tbl3Row + nUbins + 1, Tbl3Col + 2).font.bold = True
        End With


      
        ' The work arrays are released once the table has been written.
        wrk = Nothing
        wrk2 = Nothing
         
        stats = Nothing
        Nu = Nothing

    End Sub

End Module
