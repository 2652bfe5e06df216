' Bins lidar-minus-cup turbulence intensity differences by wind speed and writes per-bin
' statistics to Sheet2, starting at row 440, column 16, laid out for a box-and-whisker chart.
' Every series goes through the same cycle: fill the shared wrk array with one value per record in
' MyData, size the result arrays, call std_U_bin, and write out the results. The call fills a
' statistic-by-bin matrix and per-bin counts using the module's shared np, nUbins, numUbin and
' DirOK. A second table to the right then gets bin means of the cup and lidar standard deviations
' and TIs, reusing wrk and the result arrays after each Erase.
Option Strict Off
Option Explicit On

Partial Module IEA_Module1

    ' Parameters
    Private Const nqStat As Integer = 10

    ' global variables


    Public Sub TIerrorVsU(ByVal oxl As Object)
        Dim i As Integer
        Dim k As Integer

        Dim MyStatTIerror(,) As Single
        Dim NumberOfData() As Integer

        ' Column numbers are 1-based, so zero or less means a standard deviation series was not
        ' chosen and nothing is written.
        If UsdvRefCupColNumber <= 0 Or UsdvRefLidarColNumber <= 0 Then Exit Sub ' The needed data series were not chosen as input

        ReDim wrk(0 To np - 1) ' Temporary working array

        Dim TIcup As Double
        Dim TIlidar As Double
        ' Load TIerror to wrk
        For i = 0 To np - 1
            ' TI is the standard deviation divided by the mean speed of the same instrument; the
            ' -1 turns a 1-based column number into a MyData index.
            TIcup = MyData(i, UsdvRefCupColNumber - 1) / MyData(i, UrefColNumber - 1)
            TIlidar = MyData(i, UsdvRefLidarColNumber - 1) / MyData(i, UrefLidarColNumber - 1)
            ' Stored in percentage points, e.g. cup 0.8/8 = 0.10 and lidar 0.88/8 = 0.11 give
            ' (0.11 - 0.10)*100 = 1.0.
            wrk(i) = (TIlidar - TIcup) * 100
        Next i

        ' The DLL call receives only the first element of each array, so these must be sized
        ' before it; rows are statistic indexes 0 to nqStat-1, columns are bins.
        ReDim MyStatTIerror(0 To nqStat - 1, 0 To nUbins - 1)
        ReDim NumberOfData(0 To nUbins - 1)
        ' main call to std_U_bin.DLL dll
        std_U_bin(wrk(0), np, nUbins, numUbin(0), MyStatTIerror(0, 0), NumberOfData(0), 6, DirOK(0))
        ' Results are in: MyStatTIerror(ivar=0 to nqStat-1, iUbin=0 to Ubins.count-1)

        ' write results to cells
        Tbl8Row = 440
        Tbl8Col = 16
        With oxl.Worksheets("Sheet2")
            ' One header row plus one row per bin, and 22 columns (Tbl8Col to Tbl8Col+21).
            rng = oxl.Range(.Cells(Tbl8Row, Tbl8Col), .Cells(Tbl8Row + nUbins, Tbl8Col + 21))
            ' make headers
            With rng
                ' Clearing first matters because bins with too few data skip columns 16 to 19,
                ' which would otherwise keep a previous run's values.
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
                .Cells(1, 21) = "P5plus100"
                .Cells(1, 22) = "ZeroAxis"
                ' make values
                For i = 0 To nUbins - 1
                    ' Ubins holds bin edges, so bin i runs from Ubins(i) to Ubins(i+1) and Ubins
                    ' needs nUbins+1 entries.
                    .Cells(i + 2, 1) = Ubins(i)
                    .Cells(i + 2, 2) = Ubins(i + 1)
                    .Cells(i + 2, 3) = NumberOfData(i)
                    .Cells(i + 2, 4) = MyStatTIerror(0, i)
                    .Cells(i + 2, 5) = MyStatTIerror(1, i)
                    .Cells(i + 2, 6) = MyStatTIerror(2, i)
                    .Cells(i + 2, 7) = MyStatTIerror(3, i)
                    ' Record count times TimeStep divided by 3600, e.g. 144 records at 600 gives
                    ' 24.
                    .Cells(i + 2, 8) = NumberOfData(i) * TimeStep / 3600
                    ' Percentiles come from rows 6 to 9 and the median from row 5, matching the
                    ' headers written above.
                    .Cells(i + 2, 9) = MyStatTIerror(6, i)
                    .Cells(i + 2, 10) = MyStatTIerror(7, i)
                    .Cells(i + 2, 11) = MyStatTIerror(5, i)
                    .Cells(i + 2, 12) = MyStatTIerror(8, i)
                    .Cells(i + 2, 13) = MyStatTIerror(9, i)
                    ' Bin centre, e.g. a bin from 4 with du = 1 gives 4.5.
                    .Cells(i + 2, 14) = Ubins(i) + du / 2
                    ' The stacked box-plot pieces are written only for bins with at least 6 data;
                    ' other bins leave them blank.
                    If NumberOfData(i) >= 6 Then
                        ' Each column holds a height, not a level, e.g. P5=-2, P25=-1, Median=0,
                        ' P75=1.5, P95=3 give 1, 1, 1.5 and 1.5 in columns 16 to 19.
                        .Cells(i + 2, 16) = MyStatTIerror(5, i) - MyStatTIerror(7, i) ' Median - P25
                        .Cells(i + 2, 17) = MyStatTIerror(8, i) - MyStatTIerror(5, i) ' P75 - Median
                        .Cells(i + 2, 18) = MyStatTIerror(7, i) - MyStatTIerror(6, i) ' whisker-
                        .Cells(i + 2, 19) = MyStatTIerror(9, i) - MyStatTIerror(8, i) ' whisker+
                    End If
                    ' P5 is shifted by 100, and ZeroAxis holds the same 100, so a zero ΔTI lines
                    ' up with the ZeroAxis value.
                    .Cells(i + 2, 21) = MyStatTIerror(6, i) + 100.0
                    .Cells(i + 2, 22) = 100.0
                Next i
                ' fakeAxis gets a value only in the second and last bin rows.
                .Cells(3, 20) = -99.99
                .Cells(nUbins + 1, 20) = -99.99
            End With

            ' Cumulative Distribution Function above U from
            Dim TotUbins As Integer = 0
            For k = 0 To nUbins - 1
                TotUbins = TotUbins + NumberOfData(k)
            Next k
            Dim cdf As Integer
            cdf = 0
            ' The denominator sums counts from bin 1 onward, so bin 0 is left out of the
            ' cumulative share and gets no value in column 15.
            For k = 1 To nUbins - 1
                cdf = cdf + NumberOfData(k)
            Next k

            For k = 1 To nUbins - 1
                If k = 1 Then
                    ' Row k+2 is bin k's row; the first share is just bin 1's count over the
                    ' total, e.g. counts 10, 30, 60 give 0.10.
                    rng.Cells(k + 2, 15).value = NumberOfData(k) / cdf
                Else
                    ' Adds to the value already written one row above, so the sheet itself carries
                    ' the running sum: 0.10, 0.40, then 1.00 at the last bin.
                    rng.Cells(k + 2, 15).value = rng.Cells(k + 1, 15).value + NumberOfData(k) / cdf
                End If
            Next k
            rng.Columns(15).NumberFormat = "0.00%"

            ' write sum of NumberOfData
            .Cells(Tbl8Row + nUbins + 1, Tbl8Col + 2).formula = "=SUM(" & NR(Tbl8Row + 1, Tbl8Col + 2, Tbl8Row + nUbins, Tbl8Col + 2) & ")"
            ' The total lands one row below the last bin row, in the NumberOfData column
            ' (Tbl8Col+2).
            .Cells(Tbl8Row + nUbins + 1, Tbl8Col + 2).font.bold = True
        End With
        ' Released here because the second table reuses the same arrays with fresh ReDim calls.
        Erase wrk
        Erase MyStatTIerror
        Erase NumberOfData

        ' Now StatUerror
        ' ----------------------------------------------------------------------------
        Tbl8Row = 440
        Tbl8Col = 16
        With oxl.Worksheets("Sheet2")
            ' Same rows as the first table, in the four columns directly to its right, since the
            ' first table ends at Tbl8Col+21.
            rng = oxl.Range(.Cells(Tbl8Row, Tbl8Col + 22), .Cells(Tbl8Row + nUbins, Tbl8Col + 25))
            ' make headers
            With rng
                .Cells.Clear()
                .Cells(1, 1) = "σUcup"
                .Cells(1, 2) = "σUlidar"
                .Cells(1, 3) = "TIcup"
                .Cells(1, 4) = "TIlidar"

                ' ------------------------------------------------------------
                ReDim wrk(0 To np - 1)
                For i = 0 To np - 1
                    ' Raw cup standard deviation, converted to Single for the DLL call.
                    wrk(i) = CSng(MyData(i, UsdvRefCupColNumber - 1))
                Next i
                ReDim MyStatTIerror(0 To nqStat - 1, 0 To nUbins - 1)
                ReDim NumberOfData(0 To nUbins - 1)
                ' main call to std_U_bin.DLL dll
                std_U_bin(wrk(0), np, nUbins, numUbin(0), MyStatTIerror(0, 0), NumberOfData(0), 6, DirOK(0))
                ' Results are in: MyStatTIerror(ivar=0 to nqStat-1, iUbin=0 to Ubins.count-1)

                ' write results to cells
                For i = 0 To nUbins - 1
                    ' Only the bin mean (statistic row 0) is kept, and only for bins with at least
                    ' 6 data, the same threshold as the box-plot columns.
                    If NumberOfData(i) >= 6 Then
                        .Cells(i + 2, 1) = MyStatTIerror(0, i)
                    End If
                Next i
                Erase wrk
                Erase MyStatTIerror
                Erase NumberOfData

                ' ------------------------------------------------------------
                ReDim wrk(0 To np - 1)
                For i = 0 To np - 1
                    ' Raw lidar standard deviation for column 2.
                    wrk(i) = CSng(MyData(i, UsdvRefLidarColNumber - 1))
                Next i
                ReDim MyStatTIerror(0 To nqStat - 1, 0 To nUbins - 1)
                ReDim NumberOfData(0 To nUbins - 1)
                ' main call to std_U_bin.DLL dll
                std_U_bin(wrk(0), np, nUbins, numUbin(0), MyStatTIerror(0, 0), NumberOfData(0), 6, DirOK(0))
                ' Results are in: MyStatTIerror(ivar=0 to nqStat-1, iUbin=0 to Ubins.count-1)

                ' write results to cells
                For i = 0 To nUbins - 1
                    If NumberOfData(i) >= 6 Then
                        .Cells(i + 2, 2) = MyStatTIerror(0, i)
                    End If
                Next i
                Erase wrk
                Erase MyStatTIerror
                Erase NumberOfData

                ' ------------------------------------------------------------
                ReDim wrk(0 To np - 1)
                For i = 0 To np - 1
                    ' Cup TI in percent, e.g. 0.8/8*100 = 10.
                    wrk(i) = CSng(MyData(i, UsdvRefCupColNumber - 1) / MyData(i, UrefColNumber - 1) * 100)
                Next i
                ReDim MyStatTIerror(0 To nqStat - 1, 0 To nUbins - 1)
                ReDim NumberOfData(0 To nUbins - 1)
                ' main call to std_U_bin.DLL dll
                std_U_bin(wrk(0), np, nUbins, numUbin(0), MyStatTIerror(0, 0), NumberOfData(0), 6, DirOK(0))
                ' Results are in: MyStatTIerror(ivar=0 to nqStat-1, iUbin=0 to Ubins.count-1)

                ' write results to cells
                For i = 0 To nUbins - 1
                    If NumberOfData(i) >= 6 Then
                        .Cells(i + 2, 3) = MyStatTIerror(0, i)
                    End If
                Next i
                Erase wrk
                Erase MyStatTIerror
                Erase NumberOfData

                ' ------------------------------------------------------------
                ReDim wrk(0 To np - 1)
                For i = 0 To np - 1
                    ' Lidar TI in percent, using the lidar's own mean speed column rather than the
                    ' cup's.
                    wrk(i) = CSng(MyData(i, UsdvRefLidarColNumber - 1) / MyData(i, UrefLidarColNumber - 1) * 100)
                Next i
                ReDim MyStatTIerror(0 To nqStat - 1, 0 To nUbins - 1)
                ReDim NumberOfData(0 To nUbins - 1)
                ' main call to std_U_bin.DLL dll
                std_U_bin(wrk(0), np, nUbins, numUbin(0), MyStatTIerror(0, 0), NumberOfData(0), 6, DirOK(0))
                ' Results are in: MyStatTIerror(ivar=0 to nqStat-1, iUbin=0 to Ubins.count-1)

                ' write results to cells
                For i = 0 To nUbins - 1
                    If NumberOfData(i) >= 6 Then
                        .Cells(i + 2, 4) = MyStatTIerror(0, i)
                    End If
                Next i
                ' Leaves wrk released on exit, as after every other series.
                Erase wrk
                Erase MyStatTIerror
                Erase NumberOfData

            End With
        End With
        ' ----------------------------------------------------------------------------

    End Sub

End Module
