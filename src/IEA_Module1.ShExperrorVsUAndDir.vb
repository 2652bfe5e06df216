' Builds two box-plot style tables on Sheet2 that compare lidar and cup wind-shear exponents. The
' first bins the absolute difference by reference wind speed, and the second bins the relative
' difference by direction sector. Each routine reads rows from MyData and drops any row whose
' shear values are not below the 99.9 sentinel or that fails IsValidDir. It fills the shared wrk
' buffer, passes it to a binning routine that returns counts and a statistics array, and then
' writes headers, per-bin statistics, derived whisker columns and a running share column. Because
' wrk is module-level state, each routine re-dimensions it on entry and erases it on exit.
Option Strict Off
Option Explicit On
Imports System.Math
Imports Excel = Microsoft.Office.Interop.Excel

Partial Module IEA_Module1



    Public Sub ShExperrorVsU(oxl As Object)
        Dim i As Integer
        ' Column numbers are one-based, so a value of zero or less means the column is absent, and
        ' the reads below subtract 1.
        If ShExpCupColNumber <= 0 Or ShExpLidarColNumber <= 0 Then Exit Sub 'sub will exit if missing data for lidar or cup wind shear error


        ReDim wrk(np - 1)
        Dim cnt As Integer
        Dim CupShear, LidarShear As Double
        Dim U(np - 1) As Single
        cnt = 0
        ' A row is kept only when both shear values are below the 99.9 sentinel, the reference
        ' speed is at least 4 and IsValidDir accepts the row.
        For i = 0 To np - 1
            CupShear = MyData(i, ShExpCupColNumber - 1)
            LidarShear = MyData(i, ShExpLidarColNumber - 1)
            condition1 = CupShear < 99.9 ' was .lt.99.9
            condition2 = LidarShear < 99.9
            condition3 = MyData(i, UrefColNumber - 1) >= 4      'also want to avoid speeds (at site where data is being averaged) of lt 4 m/s.
            condition4 = IsValidDir(i)
            If condition1 And condition2 And condition3 And condition4 Then
                ' Accepted rows are packed at the front, so wrk(k) and U(k) stay paired. For
                ' example, lidar 0.18 and cup 0.14 give 0.04.
                wrk(cnt) = LidarShear - CupShear
                U(cnt) = MyData(i, UrefColNumber - 1)
                cnt += 1
            End If
        Next i

        ' Only the cnt accepted pairs are kept, compacted at the front; with none the table is
        ' left out.
        If cnt = 0 Then Exit Sub
        ' ReDim Preserve keeps the packed values and drops the unused tail.
        ReDim Preserve wrk(cnt - 1)
        ReDim Preserve U(cnt - 1)


        'dim binned results
        Dim stats(nqStat - 1, nUbins - 1) As Single
        Dim Nu(nUbins - 1) As Integer
        ' Each array is passed by its first element, with cnt as the number of pairs. Results
        ' arrive in stats, which is nqStat by nUbins, and in the per-bin counts Nu.
        bin_xy(wrk(0), U(0), cnt, 0, Ubins(0), nUbins, stats(0, 0), Nu(0))


        ' The table is anchored at row 800, column 16. Its range is one header row plus nUbins
        ' data rows.
        Tbl12Row = 800
        Tbl12Col = 16

        With oxl.Worksheets("Sheet2")
            rng = oxl.Range(.Cells(Tbl12Row, Tbl12Col), .Cells(Tbl12Row + nUbins, Tbl12Col + 21))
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
                ' Data rows start at range row 2, below the header. Ubins(i + 1) is read, so Ubins
                ' must hold nUbins + 1 edges.
                For i = 0 To nUbins - 1
                    .Cells(i + 2, 1) = Ubins(i)
                    .Cells(i + 2, 2) = Ubins(i + 1)
                    .Cells(i + 2, 3) = Nu(i)
                    ' Statistic rows map as 0 average, 1 SDV, 2 min, 3 max, 5 median, 6 P5, 7 P25,
                    ' 8 P75 and 9 P95. Row 4 is not written.
                    .Cells(i + 2, 4) = stats(0, i)
                    .Cells(i + 2, 5) = stats(1, i)
                    .Cells(i + 2, 6) = stats(2, i)
                    .Cells(i + 2, 7) = stats(3, i)
                    ' The sample count is converted to hours. For example, 6 samples with a
                    ' TimeStep of 600 s give 1 hour.
                    .Cells(i + 2, 8) = Nu(i) * TimeStep / 3600.0
                    .Cells(i + 2, 9) = stats(6, i)
                    .Cells(i + 2, 10) = stats(7, i)
                    .Cells(i + 2, 11) = stats(5, i)
                    .Cells(i + 2, 12) = stats(8, i)
                    .Cells(i + 2, 13) = stats(9, i)
                    ' This is the bin centre. For example, Ubins(i) = 4 and du = 1 give 4.5.
                    .Cells(i + 2, 14) = Ubins(i) + du / 2
                    ' Box and whisker lengths are written only for bins with at least 6 samples.
                    ' Other bins keep the blanks left by Clear.
                    If Nu(i) >= 6 Then
                        .Cells(i + 2, 16) = stats(5, i) - stats(7, i)
                        .Cells(i + 2, 17) = stats(8, i) - stats(5, i)
                        .Cells(i + 2, 18) = stats(7, i) - stats(6, i)
                        .Cells(i + 2, 19) = stats(9, i) - stats(8, i)
                    End If
                    ' P5 is shifted up by 5, and column 22 holds a constant 5 beside it.
                    .Cells(i + 2, 21) = stats(6, i) + 5.0
                    .Cells(i + 2, 22) = 5.0

                Next i
                ' fakeAxis gets only two points, the second data row and the last row.
                .Cells(3, 20) = -99.99
                .Cells(nUbins + 1, 20) = -99.99
                Dim totalNum As Integer = 0
                For i = 0 To nUbins - 1
                    totalNum += Nu(i)
                Next

                'Now calc probability of occurrence
                Dim total As Integer = 0
                ' The total starts at bin 1, so bin 0 is excluded and the running share begins in
                ' row 3. For example, counts 2, 3 and 5 give 20%, 50% and 100%.
                For i = 1 To nUbins - 1
                    total += Nu(i)
                Next
                For i = 1 To nUbins - 1
                    If i = 1 Then
                        .Cells(i + 2, 15).value = Nu(i) / total
                    Else
                        ' .Cells(i + 1, 15) is the previous data row, so each share adds to the
                        ' one above it.
                        .Cells(i + 2, 15).value = .Cells(i + 1, 15).value + Nu(i) / total
                    End If
                Next i
                .Columns(15).NumberFormat = "0.00%"

            End With

            ' A bold SUM of the NumberOfData column goes directly below the last data row.
            .Cells(Tbl12Row + nUbins + 1, Tbl12Col + 2).formula = "=SUM(" + NR(Tbl12Row + 1, Tbl12Col + 2, Tbl12Row + nUbins, Tbl12Col + 2) + ")"
            .Cells(Tbl12Row + nUbins + 1, Tbl12Col + 2).font.bold = True
        End With

        ' The module-level wrk is released so the next routine starts from a fresh ReDim.
        Erase wrk
        Erase U

        Erase stats
        Erase Nu
    End Sub

    Public Sub RelShExperrorVsDir(oxl As Object)
        Dim i, j As Integer
        Dim rLidarShear, rCupShear As Double
        If ShExpCupColNumber <= 0 Or ShExpLidarColNumber <= 0 Or DIRrefColNumber <= 0 Then Exit Sub 'sub will exit if missing data for lidar or cup wind shear error


        ' Unlike the speed table, rows are not compacted and there is no speed filter, so wrk(j)
        ' stays aligned with MyData row j.
        ReDim wrk(np - 1)
        Dim rLidarShearValid, rCupShearValid As Boolean
        For j = 0 To np - 1
            rCupShear = MyData(j, ShExpCupColNumber - 1)
            rLidarShear = MyData(j, ShExpLidarColNumber - 1)
            rLidarShearValid = rLidarShear < 99.9
            rCupShearValid = rCupShear < 99.9
            If rLidarShearValid And rCupShearValid And IsValidDir(j) Then
                ' This is the relative error against the cup value. For example, lidar 0.22 and
                ' cup 0.20 give 0.1, which is shown as 10.00%.
                wrk(j) = (rLidarShear - rCupShear) / rCupShear
            Else
                ' Rejected rows keep their slot, marked with 999.999.
                wrk(j) = 999.999 'hopefully this does not upset "std_DIR_bin".
            End If
        Next j
        'dim binned results
        Dim stats(nqStat - 1, NT - 1) As Single   'Lidar shear error
        Dim Nd(NT - 1) As Integer
        ' The whole np-row buffer is passed. Results return as stats, which is nqStat by NT, and
        ' counts per direction sector in Nd.
        std_DIR_bin(wrk(0), np, NT, numDIRbin(0), stats(0, 0), Nd(0), 5, wrk(0), numUbin(0))
        'put results into spreadsheet
        Tbl10Row = 1060
        Tbl10Col = 16

        With oxl.Worksheets("Sheet2")
            rng = oxl.Range(.Cells(Tbl10Row, Tbl10Col), .Cells(Tbl10Row + NT, Tbl10Col + 20))
            With rng
                .Cells.Clear()
                .Cells(1, 1) = "DIRfrom"
                .Cells(1, 2) = "DIRto"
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
                .Cells(1, 14) = "DIR"
                .Cells(1, 15) = "CDFaboveDIRfrom"
                .Cells(1, 16) = "Median-P25"
                .Cells(1, 17) = "P75-Median"
                .Cells(1, 18) = "whisker-"
                .Cells(1, 19) = "whisker+"
                .Cells(1, 20) = "fakeAxis"
                .Cells(1, 21) = "P5plusOffset"
                .Cells(1, 22) = "ZeroError"
                For i = 0 To NT - 1
                    .Cells(i + 2, 1) = wd(i)
                    .Cells(i + 2, 2) = wd(i + 1)
                    .Cells(i + 2, 3) = Nd(i)
                    .Cells(i + 2, 4) = stats(0, i)
                    .Cells(i + 2, 5) = stats(1, i)
                    .Cells(i + 2, 6) = stats(2, i)
                    .Cells(i + 2, 7) = stats(3, i)
                    .Cells(i + 2, 8) = Nd(i) * TimeStep / 3600.0
                    .Cells(i + 2, 9) = stats(6, i)
                    .Cells(i + 2, 10) = stats(7, i)
                    .Cells(i + 2, 11) = stats(5, i)
                    .Cells(i + 2, 12) = stats(8, i)
                    .Cells(i + 2, 13) = stats(9, i)
                    ' The sector centre is taken from the upper edge. For example, wd(i + 1) = 45
                    ' and DirWidth = 30 give 30.
                    .Cells(i + 2, 14) = wd(i + 1) - DirWidth / 2
                    If Nd(i) >= 6 Then
                        .Cells(i + 2, 16) = stats(5, i) - stats(7, i)
                        .Cells(i + 2, 17) = stats(8, i) - stats(5, i)
                        .Cells(i + 2, 18) = stats(7, i) - stats(6, i)
                        .Cells(i + 2, 19) = stats(9, i) - stats(8, i)
                    End If
                    .Cells(i + 2, 21) = stats(6, i) + 5.0
                    .Cells(i + 2, 22) = 5.0

                Next i
                ' Here fakeAxis starts in the first data row, unlike the speed table, which starts
                ' in the second.
                .Cells(2, 20) = -99.99
                .Cells(NT + 1, 20) = -99.99

                Dim totalNum As Integer = 0
                For i = 0 To NT - 1
                    totalNum += Nd(i)
                Next

                'Now calc probability of occurrence
                For i = 0 To NT - 1
                    If i = 0 Then
                        ' The running share starts at bin 0 (north), as totalNum does, so the
                        ' last share is 1. When totalNum is 0 the shares become NaN instead of
                        ' raising.
                        .Cells(i + 2, 15).value = Nd(i) / totalNum
                    Else
                        .Cells(i + 2, 15).value = .Cells(i + 1, 15).value + Nd(i) / totalNum
                    End If
                Next i
                .Columns(15).NumberFormat = "0.00%"
                ' Values are relative errors, so the statistic columns are shown as percentages.
                ' Counts and hours keep their own format.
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

            ' As in the speed table, a bold SUM of the sector counts goes below the last sector
            ' row.
            .Cells(Tbl10Row + NT + 1, Tbl10Col + 2).formula = "=SUM(" + NR(Tbl10Row + 1, Tbl10Col + 2, Tbl10Row + NT, Tbl10Col + 2) + ")"
            .Cells(Tbl10Row + NT + 1, Tbl10Col + 2).font.bold = True
        End With

        Erase wrk
        Erase stats
        Erase Nd
    End Sub

End Module
