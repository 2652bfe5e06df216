' Builds two summary tables on Sheet2 that show how the relative error (UrefLidar − Uref)/Uref is
' spread, binned once by turbulence intensity and once by temperature. Both subs filter the rows
' of MyData the same way and pack the kept values into the module array wrk plus a local companion
' array. bin_xy then fills a statistics table and per-bin counts, which are written as a 22-column
' block with box-plot helper columns, a cumulative share column and a SUM row. Each sub sets the
' shared Tbl7Row, Tbl7Col and rng before using them, so the subs can run in either order. TestDll
' averages the second MyData column through basicstats and shows the result in a message box.
Imports Microsoft.Office.Interop
Imports Gigasoft.ProEssentials.Enums
Imports System.Math
Imports Microsoft.VisualBasic.FileIO
Imports AddinExpress.MSO
Imports System.Drawing.Imaging

Partial Module IEA_Module1

#Region "Dll Excel"

#End Region

#Region "Error vs TI"

    ''' <summary>
    ''' Runs only when a cup standard deviation column is configured, because TI is that column
    ''' divided by Uref.
    ''' </summary>
    Public Sub UrelerrorVsTI(ByVal oxl As Object)
        If UsdvRefCupColNumber > 0 Then
            Dim jj As Integer
            ' wrk is module-level and sized for the case where every record passes the filter; it
            ' is trimmed to jj entries afterwards.
            ReDim wrk(np - 1)

            Dim ii As Integer
            Dim b2, b4 As Boolean
            Dim TIcup(np - 1) As Single

            jj = 0
            For iData = 0 To np - 1 Step 1
                ' Only records with Uref of at least 4.0 and a valid direction are kept; this
                ' floor also keeps the divisions below away from zero.
                b2 = MyData(iData, UrefColNumber - 1) >= 4.0
                b4 = IsValidDir(iData)
                If (b2 And b4) = True Then
                    ' Relative error: lidar 10.2 with reference 10.0 gives 0.02. jj packs kept
                    ' records at the front of both arrays, so wrk(k) and TIcup(k) stay paired.
                    wrk(jj) = (MyData(iData, UrefLidarColNumber - 1) - MyData(iData, UrefColNumber - 1)) / MyData(iData, UrefColNumber - 1)
                    ' TI as a fraction: an sdv of 0.8 at 10.0 gives 0.08.
                    TIcup(jj) = MyData(iData, UsdvRefCupColNumber - 1) / MyData(iData, UrefColNumber - 1)
                    jj = jj + 1
                End If
            Next
            ' At least one record must pass the filter. With jj = 0 the arrays would be zero length
            ' and wrk(0) in the bin_xy call out of range, so the table is left out.
            If jj = 0 Then Exit Sub
            ' Trim both arrays so their length matches the count jj passed to bin_xy.
            ReDim Preserve wrk(jj - 1)
            ReDim Preserve TIcup(jj - 1)




            ' Rows of tbl read below: 0 average, 1 sdv, 2 min, 3 max, 5 median, 6 P5, 7 P25, 8
            ' P75, 9 P95.
            Dim tbl(nqStat - 1, nTIbins - 1) As Single
            Dim numobs(nTIbins - 1) As Integer

            ' bin_xy gets the first element of each array, the count jj, the TIbins edges and
            ' nTIbins, and fills tbl and numobs. TIbins needs nTIbins+1 edges, because the loop
            ' below reads TIbins(ii+1).
            bin_xy(wrk(0), TIcup(0), jj, 0, TIbins(0), nTIbins, tbl(0, 0), numobs(0))
            ' The block starts at row 980, column 16. With its SUM row it ends at row 981+nTIbins,
            ' so nTIbins must stay at or below 48 to keep clear of the temperature block at row
            ' 1030.
            Tbl7Row = 980
            Tbl7Col = 16
            With oxl.Worksheets("Sheet2")
                ' Header row plus one row per bin, 22 columns wide; the Cells indexes below are
                ' relative to this range, so Cells(1,1) is its top-left cell.
                rng = oxl.Range(.Cells(Tbl7Row, Tbl7Col), .Cells(Tbl7Row + nTIbins, Tbl7Col + 21))
            End With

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
                .Cells(1, 14) = "TI"
                .Cells(1, 15) = "CDFaboveTIfrom"
                .Cells(1, 16) = "Median-P25"
                .Cells(1, 17) = "P75-Median"
                .Cells(1, 18) = "whisker-"
                .Cells(1, 19) = "whisker+"
                .Cells(1, 20) = "fakeAxis"
                .Cells(1, 21) = "P5plusOffset"
                .Cells(1, 22) = "ZeroError"

                For ii = 0 To nTIbins - 1
                    .Cells(ii + 2, 1) = TIbins(ii)
                    .Cells(ii + 2, 2) = TIbins(ii + 1)
                    .Cells(ii + 2, 3) = numobs(ii)
                    .Cells(ii + 2, 4) = tbl(0, ii)
                    .Cells(ii + 2, 5) = tbl(1, ii)
                    .Cells(ii + 2, 6) = tbl(2, ii)
                    .Cells(ii + 2, 7) = tbl(3, ii)
                    ' With a TimeStep of 600, 12 records give 2 hours.
                    .Cells(ii + 2, 8) = numobs(ii) * TimeStep / 3600.0 ' h
                    .Cells(ii + 2, 9) = tbl(6, ii)
                    .Cells(ii + 2, 10) = tbl(7, ii)
                    .Cells(ii + 2, 11) = tbl(5, ii)
                    .Cells(ii + 2, 12) = tbl(8, ii)
                    .Cells(ii + 2, 13) = tbl(9, ii)
                    ' Bin centre in percent: an edge of 0.10 with dTI 0.02 gives 11.
                    .Cells(ii + 2, 14) = (TIbins(ii) + dTI / 2) * 100.0
                    If numobs(ii) >= 6 Then   ' Statistics are calculated only when there are at least 6 data.
                        ' Box-plot segment lengths: with P5 -0.03, P25 -0.01, median 0.00, P75
                        ' 0.01 and P95 0.04, columns 16 to 19 get 0.01, 0.01, 0.02 and 0.03.
                        .Cells(ii + 2, 16) = tbl(5, ii) - tbl(7, ii)
                        .Cells(ii + 2, 17) = tbl(8, ii) - tbl(5, ii)
                        .Cells(ii + 2, 18) = tbl(7, ii) - tbl(6, ii)
                        .Cells(ii + 2, 19) = tbl(9, ii) - tbl(8, ii)
                    End If
                    ' A constant 100 is added to P5. Column 22 holds the same 100, so at this
                    ' offset it marks zero error.
                    .Cells(ii + 2, 21) = tbl(6, ii) + 100.0
                    .Cells(ii + 2, 22) = 100.0
                Next

                ' fakeAxis has values only in the first and last bin rows; the rows between stay
                ' empty.
                .Cells(2, 20) = -99.99
                .Cells(nTIbins + 1, 20) = -99.99


                Dim ntotata As Integer
                Dim ndataA As Integer

                ntotata = 0
                For ii = 0 To nTIbins - 1
                    ntotata = ntotata + numobs(ii)
                Next

                ndataA = 0
                ' ndataA counts bins 1 onward only, so bin 0 is left out of the cumulative share.
                For ii = 1 To nTIbins - 1
                    ndataA = ndataA + numobs(ii)
                Next

                ' Running share from bin 1: counts 5, 10, 30, 60 in bins 0 to 3 give an ndataA of
                ' 100 and write 0.10, 0.40 and 1.00 in rows 3 to 5, while row 2 stays blank. Each
                ' row adds to the cell above it, so the loop must run upward.
                For ii = 1 To nTIbins - 1
                    If ii = 1 Then
                        .Cells(ii + 2, 15).value = numobs(ii) / ndataA
                    Else
                        .Cells(ii + 2, 15).value = .Cells(ii + 1, 15).value + numobs(ii) / ndataA
                    End If
                Next

                ' Columns holding fractions of Uref are shown as percentages; counts, hours, bin
                ' edges, column 14 and the offset columns keep their plain format.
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

            With oxl.Worksheets("Sheet2")
                ' The total sits one row under the last bin in the NumberOfData column
                ' (Tbl7Col+2). That is outside rng, so it is addressed by absolute sheet
                ' coordinates.
                .Cells(Tbl7Row + nTIbins + 1, Tbl7Col + 2).formula = "=SUM(" & NR(Tbl7Row + 1, Tbl7Col + 2, Tbl7Row + nTIbins, Tbl7Col + 2) & ")"
                .Cells(Tbl7Row + nTIbins + 1, Tbl7Col + 2).font.bold = True     'bold => VİSİBLE

            End With

            ' wrk is also used by the temperature sub and TestDll, each of which ReDims it before
            ' use.
            wrk = Nothing
            TIcup = Nothing
            tbl = Nothing
            numobs = Nothing

        End If

    End Sub



    ''' <summary>
    ''' Same flow as UrelerrorVsTI with temperature as the binning variable; runs only when a
    ''' temperature column is configured.
    ''' </summary>
    Public Sub UrelerrorVsTemp(ByVal oxl As Object)
        If TemperColNumber > 0 Then
            Dim jj As Integer
            ReDim wrk(np - 1)

            Dim ii As Integer
            Dim b2, b4 As Boolean
            Dim Tmp(np - 1) As Single

            jj = 0
            For iData = 0 To np - 1 Step 1
                b2 = MyData(iData, UrefColNumber - 1) >= 4.0
                b4 = IsValidDir(iData)
                If (b2 And b4) = True Then
                    wrk(jj) = (MyData(iData, UrefLidarColNumber - 1) - MyData(iData, UrefColNumber - 1)) / MyData(iData, UrefColNumber - 1)
                    ' Temperature is binned as read, without dividing by Uref.
                    Tmp(jj) = MyData(iData, TemperColNumber - 1)
                    jj = jj + 1
                End If
            Next
            If jj = 0 Then Exit Sub ' no record kept: the table is left out
            ReDim Preserve wrk(jj - 1)
            ReDim Preserve Tmp(jj - 1)




            Dim tbl(nqStat - 1, nTempbins - 1) As Single
            Dim numobs(nTempbins - 1) As Integer

            ' Tempbins needs nTempbins+1 edges, because Tempbins(ii+1) is read below.
            bin_xy(wrk(0), Tmp(0), jj, 0, Tempbins(0), nTempbins, tbl(0, 0), numobs(0))
            ' Starts 50 rows below the TI block, in the same columns.
            Tbl7Row = 1030
            Tbl7Col = 16
            With oxl.Worksheets("Sheet2")
                rng = oxl.Range(.Cells(Tbl7Row, Tbl7Col), .Cells(Tbl7Row + nTempbins, Tbl7Col + 21))
            End With

            With rng

                .Cells.Clear()

                .Cells(1, 1) = "Tempfrom"
                .Cells(1, 2) = "Tempto"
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
                .Cells(1, 14) = "Temp"
                .Cells(1, 15) = "CDFaboveTempfrom"
                .Cells(1, 16) = "Median-P25"
                .Cells(1, 17) = "P75-Median"
                .Cells(1, 18) = "whisker-"
                .Cells(1, 19) = "whisker+"
                .Cells(1, 20) = "fakeAxis"
                .Cells(1, 21) = "P5plusOffset"
                .Cells(1, 22) = "ZeroError"

                For ii = 0 To nTempbins - 1
                    .Cells(ii + 2, 1) = Tempbins(ii)
                    .Cells(ii + 2, 2) = Tempbins(ii + 1)
                    .Cells(ii + 2, 3) = numobs(ii)
                    .Cells(ii + 2, 4) = tbl(0, ii)
                    .Cells(ii + 2, 5) = tbl(1, ii)
                    .Cells(ii + 2, 6) = tbl(2, ii)
                    .Cells(ii + 2, 7) = tbl(3, ii)
                    .Cells(ii + 2, 8) = numobs(ii) * TimeStep / 3600.0 ' h
                    .Cells(ii + 2, 9) = tbl(6, ii)
                    .Cells(ii + 2, 10) = tbl(7, ii)
                    .Cells(ii + 2, 11) = tbl(5, ii)
                    .Cells(ii + 2, 12) = tbl(8, ii)
                    .Cells(ii + 2, 13) = tbl(9, ii)
                    ' Bin centre in the units of Tempbins, not scaled by 100: an edge of 10 with
                    ' dTemp 2 gives 11.
                    .Cells(ii + 2, 14) = (Tempbins(ii) + dTemp / 2)
                    If numobs(ii) >= 6 Then   ' Statistics are calculated only when there are at least 6 data.
                        .Cells(ii + 2, 16) = tbl(5, ii) - tbl(7, ii)
                        .Cells(ii + 2, 17) = tbl(8, ii) - tbl(5, ii)
                        .Cells(ii + 2, 18) = tbl(7, ii) - tbl(6, ii)
                        .Cells(ii + 2, 19) = tbl(9, ii) - tbl(8, ii)
                    End If
                    .Cells(ii + 2, 21) = tbl(6, ii) + 100.0
                    .Cells(ii + 2, 22) = 100.0
                Next

                .Cells(2, 20) = -99.99
                .Cells(nTempbins + 1, 20) = -99.99


                Dim ntotata As Integer
                Dim ndataA As Integer

                ntotata = 0
                For ii = 0 To nTempbins - 1
                    ntotata = ntotata + numobs(ii)
                Next

                ndataA = 0
                For ii = 1 To nTempbins - 1
                    ndataA = ndataA + numobs(ii)
                Next

                ' Same running share as in the TI table, again leaving out bin 0.
                For ii = 1 To nTempbins - 1
                    If ii = 1 Then
                        .Cells(ii + 2, 15).value = numobs(ii) / ndataA
                    Else
                        .Cells(ii + 2, 15).value = .Cells(ii + 1, 15).value + numobs(ii) / ndataA
                    End If
                Next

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

            With oxl.Worksheets("Sheet2")
                .Cells(Tbl7Row + nTempbins + 1, Tbl7Col + 2).formula = "=SUM(" & NR(Tbl7Row + 1, Tbl7Col + 2, Tbl7Row + nTempbins, Tbl7Col + 2) & ")"
                .Cells(Tbl7Row + nTempbins + 1, Tbl7Col + 2).font.bold = True     'bold => VİSİBLE

            End With

            wrk = Nothing
            Tmp = Nothing
            tbl = Nothing
            numobs = Nothing

        End If

    End Sub
#End Region

#Region "test"

    ''' <summary>
    ''' Copies the second MyData column (index 1) into wrk as Single, passes its first element and
    ''' np to basicstats, and shows tmp1 labelled as the average.
    ''' </summary>
    Public Sub TestDll()
        Dim ii As Integer
        ReDim wrk(np - 1)
        For ii = 0 To np - 1
            wrk(ii) = CSng(MyData(ii, 1))
        Next
        basicstats(wrk(0), np, tmp1, tmp2, tmp3, tmp4, tmp5)
        MsgBox(tmp1.ToString + " = average of 2nd Column")
        wrk = Nothing
    End Sub


#End Region

End Module
