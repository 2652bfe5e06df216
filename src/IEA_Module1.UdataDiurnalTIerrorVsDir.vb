Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.Office.Interop
Imports AddinExpress.MSO

Partial Module IEA_Module1

    '========== Local constants for Stat calculations ==============


    '
    Sub UdataDistr(ByVal oxl As Object)
        ' Calculates and presents main statistical values (mean, sdv, min, max)
        ' as function of wind speed.
        ' calculate the wind distributions arrays:
        ' DOESN'T CHANGE THE ACTUAL DATA 
        Dim i As Integer, j As Integer
        Dim k As Integer
        ' Sized from nUbins at call time, so nUbins must be set above zero first; with nUbins = 0
        ' the array is empty and Udist(0, 0) below throws.
        Dim Udist(nqStat - 1, nUbins - 1) As Single 'array containing basic stats and percentiles for each wind speed bin 
        Dim Udist_n(nUbins - 1) As Integer 'array of number of measurements for each wind speed bin 
        Dim SumData As Integer, SumHour As Integer

        ' np must be at least 1, or wrk(0) in the call below is out of range.
        ReDim wrk(np - 1)

        For i = 0 To np - 1
            'overall data distribution calc
            wrk(i) = MyData(i, UrefColNumber - 1)
        Next i

        ' Arrays are passed by their first element, so each must already hold at least np or
        ' nUbins entries.
        Call std_U_bin(wrk(0), np, nUbins, numUbin(0), Udist(0, 0), Udist_n(0), 1, wrk(0))

        Tbl1Row = 1
        Tbl1Col = 16

        ' ALTERNATIVE using LATE BINDING The object class is set to Object
        ' But actually we are just transferring a 2D array into an EXCEL sheet
        Dim XLSheet2 ' The object class is set to Object
        XLSheet2 = oxl.Worksheets("Sheet2")
        ' Only this routine clears the whole of Sheet2; the other two clear just their own range.
        ' Run it first, or it erases their tables.
        XLSheet2.cells.clear
        ' One header row plus nUbins data rows, 15 columns wide.
        rng = oxl.Range(XLSheet2.Cells(Tbl1Row, Tbl1Col), XLSheet2.Cells(Tbl1Row + nUbins, Tbl1Col + 14)) ' this takes longer 

        ' CHANGE NUMBERS INTO ASCII
        With rng
            .Cells(1, 1).Value = "Ufrom"
            .Cells(1, 2).Value = "Uto"
            .Cells(1, 3).Value = "NumberOfData"
            .Cells(1, 4).Value = "Average"
            .Cells(1, 5).Value = "SDV"
            .Cells(1, 6).Value = "Min"
            .Cells(1, 7).Value = "Max"
            .Cells(1, 8).Value = "NumberOfHours"
            .Cells(1, 9).Value = "P5"
            .Cells(1, 10).Value = "P25"
            .Cells(1, 11).Value = "Median"
            .Cells(1, 12).Value = "P75"
            .Cells(1, 13).Value = "P95"
            .Cells(1, 14).Value = "U"
            ' 20 Nov 2013 NEW COLUMN FOR cumulative value of wind speed distribution function
            .Cells(1, 15).Value = "CDFaboveUfrom"
            For i = 0 To nUbins - 1
                .Cells(i + 2, 1).Value = Ubins(i)
                ' Ubins must hold nUbins + 1 edges, because the upper edge of bin i is read from i
                ' + 1.
                .Cells(i + 2, 2).Value = Ubins(i + 1)
                .Cells(i + 2, 3).Value = Udist_n(i)
                .Cells(i + 2, 4).Value = Udist(0, i) 'Average 
                .Cells(i + 2, 5).Value = Udist(1, i) 'Standar Deviation
                .Cells(i + 2, 6).Value = Udist(2, i) 'Minimum 
                .Cells(i + 2, 7).Value = Udist(3, i) 'Maximum 
                .Cells(i + 2, 8).Value = (Udist_n(i)) * TimeStep / 3600.0# ' time in hours because TimeStep is in seconds
                .Cells(i + 2, 9).Value = Udist(6, i) 'P5
                .Cells(i + 2, 10).Value = Udist(7, i) 'P25
                .Cells(i + 2, 11).Value = Udist(5, i) 'Median
                .Cells(i + 2, 12).Value = Udist(8, i) 'P75
                .Cells(i + 2, 13).Value = Udist(9, i) 'P95
                ' This is a plotting column of the center of each bin for easy plotting
                .Cells(i + 2, 14).Value = Ubins(i) + du / 2.0!
            Next i
            ' number of values in Column 3:
            SumData = 0
            For i = 0 To nUbins - 1
                SumData = SumData + Udist_n(i)
            Next i
            ' number of values in column 8 from line 3 (the 2 empty bins separator is ignored)
            SumHour = 0
            ' Bin 0 is left out of this total, so the cumulative column is a share of bins 1
            ' onward.
            For i = 1 To nUbins - 1
                SumHour = SumHour + Udist_n(i)
            Next i
            'Cumulative value: start by 2 because the ref table has an extra empty line
            For i = 1 To nUbins - 1
                If i = 1 Then
                    ' Integer "/" gives a Double, so a zero SumHour yields NaN or infinity, not an
                    ' exception.
                    .Cells(i + 2, 15).value = Udist_n(i) / SumHour
                Else
                    ' Reads the value written for the previous row in the last pass, so the rows
                    ' must be filled in ascending order.
                    .Cells(i + 2, 15).value = .Cells(i + 1, 15).value + Udist_n(i) / SumHour
                End If
            Next i
            ' The column index is relative to rng, so this is sheet column Tbl1Col + 14, limited
            ' to the table rows.
            .Columns(15).NumberFormat = "0.00%"

        End With
        ' Total row sits just below the last bin and sums NumberOfData; it must stay above Tbl2Row
        ' (50), so nUbins can be at most 47.
        XLSheet2.Cells(Tbl1Row + nUbins + 1, Tbl1Col + 2).formula = "=SUM(" & NR(Tbl1Row + 1, Tbl1Col + 2, Tbl1Row + nUbins, Tbl1Col + 2) & ")"
        XLSheet2.Cells(Tbl1Row + nUbins + 1, Tbl1Col + 2).font.bold = True

        '
        rng = Nothing
        XLSheet2 = Nothing
        ' Clear arrays
        wrk = Nothing
        Udist = Nothing
        Udist_n = Nothing
    End Sub

    '-------------------------------------------------------------------------------
    Sub DiurnalCycle(ByVal oxl As Object)
        'Calculates stats for time of day based on instruction from ANNEX (in b/18 tower file)
        ' calculate the wind distributions arrays:
        Dim i As Integer, j As Integer, k As Integer, ts() As Single
        Dim Hdist(nqStat - 1, 23) As Single 'array containing basic stats and percentiles for each hour
        Dim Hdist_n(23) As Integer 'array of number of measurements for each hour
        Dim SumData As Integer


        ReDim wrk(np - 1)

        For i = 0 To np - 1
            'overall data distribution calc
            wrk(i) = MyData(i, UrefColNumber - 1)
        Next i

        ' The 3.75 threshold is repeated in the column 17 header text; change both together.
        Call HourBin(numHourbin(0), np, 3.75!, 99.0!, 1, wrk(0), wrk(0), Hdist(0, 0), Hdist_n(0))

        Tbl2Row = 50
        Tbl2Col = 16

        ' ALTERNATIVE using LATE BINDING The object class is set to Object
        ' But actually we are just transferring a 2D array into an EXCEL sheet
        Dim XLSheet2
        XLSheet2 = oxl.Worksheets("Sheet2") ' Late binding The object class is set to Object
        ' 24 hour rows plus a header, 17 columns wide.
        rng = oxl.Range(XLSheet2.Cells(Tbl2Row, Tbl2Col), XLSheet2.Cells(Tbl2Row + 24, Tbl2Col + 16)) ' this takes longer 

        ' CHANGE NUMBERS INTO ASCII
        With rng
            .Cells.Clear
            .Cells(1, 1).Value = "Hour"
            .Cells(1, 2).Value = "NumberOfData"
            .Cells(1, 3).Value = "Average"
            .Cells(1, 4).Value = "SDV"
            .Cells(1, 5).Value = "Min"
            .Cells(1, 6).Value = "Max"
            ' 20 Nov 2013 NEW COLUMN FOR cumulative value of hours distribution function
            .Cells(1, 7).Value = "HoursCDF"
            .Cells(1, 8).Value = "P5"
            .Cells(1, 9).Value = "P25"
            .Cells(1, 10).Value = "Median"
            .Cells(1, 11).Value = "P75"
            .Cells(1, 12).Value = "P95"
            .Cells(1, 10).Value = "Median"
            .Cells(1, 11).Value = "P75"
            .Cells(1, 12).Value = "P95"
            ' 21 Jan 2014 NEW COLUMNS median-p25, p75-median, p25-p5, p95-p75
            .Cells(1, 13).Value = "Median-P25"
            .Cells(1, 14).Value = "P75-Median"
            .Cells(1, 15).Value = "whisker-"
            .Cells(1, 16).Value = "whisker+"
            '
            .Cells(1, 17).Value = "Hours of data with U>3.75m/s"
            For i = 0 To 23
                .Cells(i + 2, 1).Value = i
                .Cells(i + 2, 2).Value = Hdist_n(i)
                .Cells(i + 2, 3).Value = Hdist(0, i)
                .Cells(i + 2, 4).Value = Hdist(1, i)
                .Cells(i + 2, 5).Value = Hdist(2, i)
                .Cells(i + 2, 6).Value = Hdist(3, i)
                ' Column 7 is overwritten below by the cumulative share, so the hours survive only
                ' in column 17.
                .Cells(i + 2, 7).Value = Hdist_n(i) * TimeStep / 3600.0#
                .Cells(i + 2, 17).Value = Hdist_n(i) * TimeStep / 3600.0#
                .Cells(i + 2, 8).Value = Hdist(6, i)
                .Cells(i + 2, 9).Value = Hdist(7, i)
                .Cells(i + 2, 10).Value = Hdist(5, i)
                .Cells(i + 2, 11).Value = Hdist(8, i)
                .Cells(i + 2, 12).Value = Hdist(9, i)
                '21 Jan 2014 NEW COLUMNS median-p25, p75-median, p25-p5, p95-p75
                .Cells(i + 2, 13).Value = Hdist(5, i) - Hdist(7, i)
                .Cells(i + 2, 14).Value = Hdist(8, i) - Hdist(5, i)
                .Cells(i + 2, 15).Value = Hdist(7, i) - Hdist(6, i)
                .Cells(i + 2, 16).Value = Hdist(9, i) - Hdist(8, i)

            Next i
            ' number of values in Column 2:
            SumData = 0
            For i = 0 To 23
                SumData = SumData + Hdist_n(i)
            Next i
            For i = 0 To 23
                If i = 0 Then
                    .Cells(i + 2, 7).value = Hdist_n(i) / SumData
                Else
                    .Cells(i + 2, 7).value = .Cells(i + 1, 7).value + Hdist_n(i) / SumData
                End If
            Next i
            .Columns(7).NumberFormat = "0.00%"

        End With

        ' Row Tbl2Row + 25 is the first row after the 24 hour rows (75 with Tbl2Row = 50).
        XLSheet2.Cells(Tbl2Row + 25, Tbl2Col + 1).formula = "=SUM(" & NR(Tbl2Row + 1, Tbl2Col + 1, Tbl2Row + 24, Tbl2Col + 1) & ")"
        XLSheet2.Cells(Tbl2Row + 25, Tbl2Col + 1).font.bold = True
        '
        rng = Nothing
        XLSheet2 = Nothing
        ' Clear data arrays
        wrk = Nothing
        Hdist = Nothing
        Hdist_n = Nothing

    End Sub

    '--------------------------------------------------------------------------------

    Sub TIerrorVsDir(ByVal oxl As Object)
        'Calculates the error in Turb Int as function of wind direction.
        ' calculate the wind distributions arrays:
        ' DOESN'T CHANGE THE ACTUAL DATA  
        Dim i As Integer, j As Integer, k As Integer
        Dim TIerr() As Double 'array containing absolute TI% errors to be binned vs wind direction

        'We don't proceed if we don't have at least TWO Sonic files variables: U from the cup/propeller and the lidar AND DIR     
        If UsdvRefCupColNumber <= 0 Or UsdvRefLidarColNumber <= 0 Or DIRrefColNumber <= 0 Then Exit Sub

        ReDim wrk(np - 1)

        Dim sonic_i As Double, lid_i As Double
        For i = 0 To np - 1
            'overall data distribution calc
            sonic_i = MyData(i, UsdvRefCupColNumber - 1) / MyData(i, UrefColNumber - 1) ' USDV over Uaverage for cup 

            lid_i = MyData(i, UsdvRefLidarColNumber - 1) / MyData(i, UrefLidarColNumber - 1) 'USDV over Uaverage for lidar 

            ' Lidar minus cup in percentage points: cup 0.8/8 = 0.10 and lidar 0.9/10 = 0.09 give
            ' -1. A positive value means the lidar TI is higher.
            wrk(i) = CSng((lid_i - sonic_i) * 100.0#)  ' BUG before 22 JAN 2007 which resulted in the flipping 
        Next i


        ReDim TIerr(np - 1)
        For i = 0 To np - 1
            TIerr(i) = CDbl(wrk(i))
        Next i

        Dim LowLimTIerr(NT) As Single
        For i = 0 To NT
            LowLimTIerr(i) = 100.0#
        Next i

        Dim DIST(nqStat - 1, NT - 1) As Single 'array containing basic stats and percentiles for each degree 
        Dim DIST_n(NT - 1) As Integer 'array of number of measurements for each degree 
        Dim SumData As Integer, SumHour As Integer


        ReDim wrk(np - 1)

        For i = 0 To np - 1
            wrk(i) = TIerr(i)
        Next i

        'External Sub std_DIR_bin(ByRef s1 As Single, ByRef l1 As Integer, ByRef l2 As Integer, ByRef b1 As SByte, ByRef s2 As Single, ByRef l3 As Integer, ByRef l4 As Integer, ByRef s3 As Single, ByRef b2 As SByte)
        std_DIR_bin(wrk(0), np, NT, numDIRbin(0), DIST(0, 0), DIST_n(0), 6, DirOK(0), numUbin(0))
        ' Tables are stacked down Sheet2; this one takes rows 490 to 490 + NT + 1.
        Tbl9Row = 490
        Tbl9Col = 16

        ' ALTERNATIVE using LATE BINDING The object class is set to Object
        ' But actually we are just transferring a 2D array into an EXCEL sheet
        Dim XLSheet2 ' The object class is set to Object
        XLSheet2 = oxl.Worksheets("Sheet2")
        ' NT + 1 rows and 22 columns; wd must hold NT + 1 sector edges.
        rng = oxl.Range(XLSheet2.Cells(Tbl9Row, Tbl9Col), XLSheet2.Cells(Tbl9Row + NT, Tbl9Col + 21)) ' this takes longer 

        ' CHANGE NUMBERS INTO ASCII
        With rng
            .Cells.Clear
            .Cells(1, 1).Value = "DIRfrom"
            .Cells(1, 2).Value = "DIRto"
            .Cells(1, 3).Value = "NumberOfData"
            .Cells(1, 4).Value = "ΔTIave"
            .Cells(1, 5).Value = "ΔTIsdv"
            .Cells(1, 6).Value = "ΔTImin"
            .Cells(1, 7).Value = "ΔTImax"
            .Cells(1, 8).Value = "NumberOfHours"
            .Cells(1, 9).Value = "P5"
            .Cells(1, 10).Value = "P25"
            .Cells(1, 11).Value = "Median"
            .Cells(1, 12).Value = "P75"
            .Cells(1, 13).Value = "P95"
            ' This is a plotting column of the center of each bin for easy plotting
            .Cells(1, 14).Value = "DIR"
            ' Cumulative value of wind direction distribution function
            .Cells(1, 15).Value = "CDFaboveDIRfrom"
            ' columns median-p25, p75-median, p25-p5, p95-p75
            .Cells(1, 16).Value = "Median-P25"
            .Cells(1, 17).Value = "P75-Median"
            .Cells(1, 18).Value = "whisker-"
            .Cells(1, 19).Value = "whisker+"
            'To get 0 line inside a clustered chart I add a couple values and will adjust the high/low in the chart
            .Cells(1, 20).Value = "fakeAxis"
            .Cells(1, 21).Value = "P5plusOffset"
            .Cells(1, 22).Value = "ZeroError"
            For i = 0 To NT - 1
                .Cells(i + 2, 1).Value = wd(i)
                .Cells(i + 2, 2).Value = wd(i + 1)
                .Cells(i + 2, 3).Value = DIST_n(i)
                .Cells(i + 2, 4).Value = DIST(0, i) 'Average Delta TI
                .Cells(i + 2, 5).Value = DIST(1, i) 'Standar Deviation
                .Cells(i + 2, 6).Value = DIST(2, i) 'Minimum
                .Cells(i + 2, 7).Value = DIST(3, i) 'Maximum
                .Cells(i + 2, 8).Value = (DIST_n(i)) * TimeStep / 3600.0# ' time in hours because TimeStep is in seconds
                .Cells(i + 2, 9).Value = DIST(6, i) 'P5
                .Cells(i + 2, 10).Value = DIST(7, i) 'P25
                .Cells(i + 2, 11).Value = DIST(5, i) 'Median
                .Cells(i + 2, 12).Value = DIST(8, i) 'P75
                .Cells(i + 2, 13).Value = DIST(9, i) 'P95
                ' This is a plotting column of the center of each bin for easy plotting
                .Cells(i + 2, 14).Value = wd(i + 1) - DirWidth / 2.0!
                'Stats for box and whiskers:
                If DIST_n(i) >= 6 Then
                    ' Box segments are written only for sectors with at least 6 records; other
                    ' rows stay blank after the Clear above.
                    .Cells(i + 2, 16).Value = DIST(5, i) - DIST(7, i) 'Median-P25
                    .Cells(i + 2, 17).Value = DIST(8, i) - DIST(5, i) 'P75-Median
                    .Cells(i + 2, 18).Value = DIST(7, i) - DIST(6, i) 'whisker below the box is from P5-P25
                    .Cells(i + 2, 19).Value = DIST(9, i) - DIST(8, i) 'whisker above the box is from P75-P95
                End If
                ' Values are shifted by 100 so that the ZeroError series at 100 marks zero error;
                ' a P5 of -2 plots at 98.
                .Cells(i + 2, 21).Value = DIST(6, i) + 100.0#
                .Cells(i + 2, 22).Value = 100.0#
            Next i
            'To get 0 line inside a clustered chart I add a couple values and will adjust the high/low in the chart
            .Cells(2, 20).Value = -99.99
            ' Only the first and last rows of fakeAxis get a value, which sets the two ends of the
            ' axis line.
            .Cells(NT + 1, 20).Value = -99.99
            ' number of values in Column 3:
            SumData = 0
            For i = 0 To NT - 1
                SumData = SumData + DIST_n(i)
            Next i
            ' The running total starts at sector 0 (north), as SumData does, so the last value
            ' is 100%.
            For i = 0 To NT - 1
                If i = 0 Then
                    .Cells(i + 2, 15).value = DIST_n(i) / SumData
                Else
                    .Cells(i + 2, 15).value = .Cells(i + 1, 15).value + DIST_n(i) / SumData
                End If
            Next i
            .Columns(15).NumberFormat = "0.00%"

        End With
        ' Total row directly under the NT sector rows, summing NumberOfData.
        XLSheet2.Cells(Tbl9Row + NT + 1, Tbl9Col + 2).formula = "=SUM(" & NR(Tbl9Row + 1, Tbl9Col + 2, Tbl9Row + NT, Tbl9Col + 2) & ")"
        XLSheet2.Cells(Tbl9Row + NT + 1, Tbl9Col + 2).font.bold = True

        rng = Nothing
        XLSheet2 = Nothing
        ' Clear arrays
        wrk = Nothing
        DIST = Nothing
        DIST_n = Nothing

    End Sub
    '-----------------------------------  


End Module
