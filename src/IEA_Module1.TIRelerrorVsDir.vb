' Builds a per-direction-bin table on Sheet2 showing how far the lidar's turbulence intensity
' departs from the cup's, relative to the cup value. Each sample's relative error goes into the
' module-level wrk array. std_DIR_bin reduces wrk into per-bin statistics and counts. Those are
' written as rows with percentile, box-plot and cumulative-share columns. np, NT, wd, DirWidth and
' the column numbers are shared module state that must be set before the call.
Option Strict Off
Option Explicit On

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Partial Module IEA_Module1




    Sub TIRelerrorVsDir(oxl As Object)

        ' Column numbers are 1-based, hence the -1 when indexing MyData; zero or below for any of
        ' these three skips the whole table.
        If UsdvRefCupColNumber <= 0 Or UsdvRefLidarColNumber <= 0 Or DIRrefColNumber <= 0 Then Exit Sub
        ReDim wrk(np - 1)
        Dim i As Integer
        For i = 0 To np - 1
            Dim TIrealCup As Double = MyData(i, UsdvRefCupColNumber - 1) / MyData(i, UrefColNumber - 1)
            Dim TIrealLidar As Double = MyData(i, UsdvRefLidarColNumber - 1) / MyData(i, UrefLidarColNumber - 1)
            ' TI is standard deviation over mean speed, so a cup TI of 0.10 and a lidar TI of 0.12
            ' give (0.12-0.10)/0.10 = 0.2, later shown as 20.00%.
            wrk(i) = (TIrealLidar - TIrealCup) / (TIrealCup)
        Next

        Dim statistic(nqStat - 1, NT - 1) As Single
        Dim numData(NT - 1) As Integer
        ' The literal 6 passed here matches the six-sample threshold used below for the box-plot
        ' columns.
        std_DIR_bin(wrk(0), np, NT, numDIRbin(0), statistic(0, 0), numData(0), 6, DirOK(0), numUbin(0))

        'Create  table
        Tbl10Row = 570
        Tbl10Col = 16

        With oxl.Worksheets("Sheet2")
            ' Get a range object where the table will be placed.
            rng = oxl.Range(.Cells(Tbl10Row, Tbl10Col), .Cells(Tbl10Row + NT, Tbl10Col + 20))

            ' Cells inside rng are relative to its top-left corner, so .Cells(1,1) is sheet row
            ' 570, column 16, and data rows start at relative row 2.
            With rng
                .Cells.Clear()

                .Cells(1, 1) = "DIRfrom"
                .Cells(1, 2) = "DIRto"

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

                .Cells(1, 14) = "DIR"
                .Cells(1, 15) = "CDFaboveDIRfrom"
                .Cells(1, 16) = "Median-P25"
                .Cells(1, 17) = "P75-Median"
                .Cells(1, 18) = "whisker-"
                .Cells(1, 19) = "whisker+"


                .Cells(1, 20) = "fakeAxis"
                .Cells(1, 21) = "P5plusOffset"
                .Cells(1, 22) = "ZeroError"

                Dim ir As Integer
                For ir = 0 To NT - 1
                    .Cells(ir + 2, 1) = wd(ir)
                    .Cells(ir + 2, 2) = wd(ir + 1)
                    .Cells(ir + 2, 3) = numData(ir)

                    .Cells(ir + 2, 4) = statistic(0, ir)
                    .Cells(ir + 2, 5) = statistic(1, ir)
                    .Cells(ir + 2, 6) = statistic(2, ir)
                    .Cells(ir + 2, 7) = statistic(3, ir)

                    ' TimeStep is in seconds, so 144 samples at 600 s give 24 hours.
                    .Cells(ir + 2, 8) = numData(ir) * TimeStep / 3600 'hours

                    .Cells(ir + 2, 9) = statistic(6, ir)
                    .Cells(ir + 2, 10) = statistic(7, ir)
                    .Cells(ir + 2, 11) = statistic(5, ir)
                    .Cells(ir + 2, 12) = statistic(8, ir)
                    .Cells(ir + 2, 13) = statistic(9, ir)


                    ' Bin centre is the upper edge minus half a width, e.g. wd(ir+1)=30 with
                    ' DirWidth 30 gives 15.
                    .Cells(ir + 2, 14) = wd(ir + 1) - DirWidth / 2
                    ' Box-plot segments are written only for bins with at least six samples;
                    ' sparser bins leave these cells empty.
                    If (numData(ir) >= 6) Then
                        .Cells(ir + 2, 16) = statistic(5, ir) - statistic(7, ir)
                        .Cells(ir + 2, 17) = statistic(8, ir) - statistic(5, ir)
                        .Cells(ir + 2, 18) = statistic(7, ir) - statistic(6, ir)
                        .Cells(ir + 2, 19) = statistic(9, ir) - statistic(8, ir)
                    End If
                    ' P5 and the zero-error line are both raised by the same 5.0, so their
                    ' relative position is kept.
                    .Cells(ir + 2, 21) = statistic(6, ir) + 5.0
                    .Cells(ir + 2, 22) = 5.0
                Next

                ' Only the first and last data rows of fakeAxis get a value.
                .Cells(2, 20) = -99.99
                .Cells(NT + 1, 20) = -99.99

                Dim ndata As Integer
                ndata = 0
                For ir = 0 To NT - 1
                    ndata = ndata + numData(ir)
                Next

                ' The running total starts at bin 0 (north), as ndata does; counts 10, 20, 30
                ' give 16.67%, 50% then 100%.
                For ir = 0 To NT - 1
                    If ir = 0 Then
                        .Cells(ir + 2, 15).value = numData(ir) / ndata
                    Else
                        .Cells(ir + 2, 15).value = .Cells(ir + 1, 15).value + numData(ir) / ndata
                    End If
                Next ir

                ' Error statistics are fractions, so 0.2 displays as 20.00%.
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

            ' Writes a SUM of the NumberOfData column directly below the last bin row, using the
            ' range NR builds from those corner cells.
            .Cells(Tbl10Row + NT + 1, Tbl10Col + 2).formula = "=SUM(" & NR(Tbl10Row + 1, Tbl10Col + 2, (Tbl10Row + NT), Tbl10Col + 2) & ")"
            .Cells(Tbl10Row + NT + 1, Tbl10Col + 2).font.bold = True
        End With


        ' wrk is module-level and is cleared here after its use.
        Erase wrk
        Erase statistic
        Erase numData

    End Sub

End Module
