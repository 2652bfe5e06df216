Imports AddinExpress.MSO
Imports System.Runtime.InteropServices

Partial Module IEA_Module1

    '===========================================================
    'constants for Windographer_NoExpectedPower+special approach
    '===========================================================
    'Constant for IEA-Task31-WakeMeteo-1
    '10 minute data

    ''' <summary>
    ''' Writes the absolute-error table (lidar minus reference, m/s), binned by direction, at Sheet2
    ''' row 180, column 16. It reads module state (np, MyData, the column numbers, wd, DirOK and the
    ''' bin arrays), which must be set before the call.
    ''' </summary>
    Sub UerrorVsDir(ByVal oxl As Object)

        ' -------------------Wake meteo task in general terms, April 2014-----
        '	1.	Input is 10-minute averages of wind speeds (hub-height and reference-
        'tower-height) and direction from reference tower
        '	2.	Compute: 
        '				the hub-height error as function of both direction and wind speed 
        '				ASSUME for now that the reference tower measurements are correct
        'Note: If data is not supplied (there is no hub height u error or the reference
        'wind direction is missing, then the output should state the
        '               hub-height wind speed error
        '				created; it will need to match the reference tower direction
        '				Assume that the hub-height error will only vary as f(U), f(Z), f(D),
        '				but we will let this level of difficulty increase as the metering
        '				becomes more complicated

        '-------------------Wake meteo task in redux, adjusted for IEA-Task31-WakeMeteo-1, July 2015
        '	1.	Input is 10-minute averages of wind speeds (hub-height and reference-
        '       tower-height) and direction from reference tower
        '	2.	Compute: 
        '				the hub-height error as function of both direction and wind speed 
        '				ASSUME for now that the reference tower measurements are correct
        'Note: If data is not supplied (there is no hub height u error or the reference
        'wind direction is missing, then the output should state the
        '               hub-height wind speed error
        '				created; it will need to match the reference tower direction
        '       Assume that the hub-height error will be calculated in m/s
        '       To add this information to the reporting guidelines requires knowledge
        '       of binning by reference wind speed.

        ' If DIR_ref is not present exit this subroutine
        If Not DIRrefColNumber > 0 Then
            ' Without a reference direction column nothing is written, and any earlier table stays
            ' on the sheet.
            Exit Sub
        End If

        'Compute errors in U, Uerror = Lidar U - ref U
        ReDim wrk(np - 1)
        ' Column numbers are 1-based and MyData is 0-based, hence the -1. Example: lidar 8.2 and
        ' reference 8.0 give 0.2 m/s. np must be at least 1, because wrk(0) is passed below.
        For i As Integer = 0 To np - 1
            wrk(i) = CSng(MyData(i, UrefLidarColNumber - 1) - _
                          MyData(i, UrefColNumber - 1))
        Next i

        'Get standard deviation stuff
        Dim xbin(,) As Single
        Dim nhrs() As Integer
        ' The table reads xbin row 0 as mean, 1 as sdv, 2 as min, 3 as max, 5 as median, 6 as P5,
        ' 7 as P25, 8 as P75 and 9 as P95.
        ReDim xbin(nqStat - 1, WindRose.NT - 1)
        ReDim nhrs(WindRose.NT - 1)
        ' Only the first element of each array is passed, so the arrays must be sized as above
        ' before the call.
        std_DIR_bin(wrk(0), np, WindRose.NT, numDIRbin(0), _
                                xbin(0, 0), nhrs(0), 6, DirOK(0), numUbin(0))

        'output table
        Tbl4Row = 180
        ' Table 5 starts at row 260 and this table takes NT+2 rows (header, bins, sum). NT can
        ' therefore be at most 78 without the two overlapping.
        Tbl4Col = 16
        With oxl.Worksheets("Sheet2")
            ' The block is NT+1 rows by 22 columns, one per header. The Cells below count from its
            ' top-left corner.
            rng = oxl.Range(.Cells(Tbl4Row, Tbl4Col), _
                            .Cells(Tbl4Row + WindRose.NT, Tbl4Col + 21))
            With rng
                ' Clearing first matters because bins with fewer than 6 records skip columns
                ' 16-19, which would otherwise keep old values.
                .Cells.Clear()

                .Cells(1, 1) = "DIRfrom"
                .Cells(1, 2) = "DIRto"
                .Cells(1, 3) = "NumberOfData"
                .Cells(1, 4) = "ΔUave"
                .Cells(1, 5) = "ΔUsdv"
                .Cells(1, 6) = "ΔUmin"
                .Cells(1, 7) = "ΔUmax"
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

                For i As Integer = 0 To WindRose.NT - 1
                    .Cells(i + 2, 1) = wd(i)
                    .Cells(i + 2, 2) = wd(i + 1)
                    .Cells(i + 2, 3) = nhrs(i)
                    .Cells(i + 2, 4) = xbin(0, i)
                    .Cells(i + 2, 5) = xbin(1, i)
                    .Cells(i + 2, 6) = xbin(2, i)
                    .Cells(i + 2, 7) = xbin(3, i)
                    ' Each record is 600/3600 = 1/6 hour, so 36 records give 6 hours.
                    .Cells(i + 2, 8) = nhrs(i) * TimeStep / 3600  '600 = 10 minute data in seconds
                    .Cells(i + 2, 9) = xbin(6, i)      'P5
                    .Cells(i + 2, 10) = xbin(7, i) 'P25
                    .Cells(i + 2, 11) = xbin(5, i)     'Median
                    .Cells(i + 2, 12) = xbin(8, i)     'P75
                    .Cells(i + 2, 13) = xbin(9, i)     'P95
                    ' This assumes equal-width bins with NT+1 edges in wd. With a 30 degree width,
                    ' the bin 0 to 30 is placed at 15.
                    .Cells(i + 2, 14) = wd(i + 1) - DirWidth / 2  'We track the WS from wd(i) to wd(i+1) but it should be represented at the bin center.
                    ' Six records make one hour. Smaller bins get no box or whisker lengths, and
                    ' those cells stay empty.
                    If nhrs(i) >= 6 Then
                        .Cells(i + 2, 16) = xbin(5, i) - xbin(7, i) 'Median-P25
                        .Cells(i + 2, 17) = xbin(8, i) - xbin(5, i) 'P75-Median
                        .Cells(i + 2, 18) = xbin(7, i) - xbin(6, i) '25-5(-) whisker
                        .Cells(i + 2, 19) = xbin(9, i) - xbin(8, i) '95-75(+) whisker
                    End If
                    ' Column 22 holds the same offset, so it marks zero error on the shifted
                    ' scale. Change both together.
                    .Cells(i + 2, 21) = xbin(6, i) + 100.0 'P5 + offset for graphs
                    .Cells(i + 2, 22) = 100.0
                Next i

                ' Only the first and last data rows get this value.
                .Cells(2, 20) = -99.99
                .Cells(WindRose.NT + 1, 20) = -99.99

                Dim nall As Integer = 0
                For i As Integer = 0 To WindRose.NT - 1
                    nall = nall + nhrs(i)
                Next i
                ' The running share starts at bin 0 (north), as nall does.
                ' Each row adds to the value read back from the row above, so rows must be filled
                ' in order. Example: nhrs = 10, 20, 30 gives 16.67%, 50%, 100%. With no
                ' records nall is 0, and the division gives NaN instead of raising an error.
                For i As Integer = 0 To WindRose.NT - 1
                    If i = 0 Then
                        .Cells(2 + i, 15).value = CDbl(nhrs(i)) / CDbl(nall)
                    Else
                        .Cells(2 + i, 15).value = .Cells(1 + i, 15).value + CDbl(nhrs(i)) / CDbl(nall)
                    End If
                Next i
                .Columns(15).NumberFormat = "0.00%"
            End With

            ' This totals the NumberOfData column in the row just below the table, which lies
            ' outside the cleared block.
            .Cells(Tbl4Row + WindRose.NT + 1, Tbl4Col + 2).formula = "=SUM(" & WindRose.NR(Tbl4Row + 1, Tbl4Col + 2, Tbl4Row + WindRose.NT, Tbl4Col + 2) & ")"
            .Cells(Tbl4Row + WindRose.NT + 1, Tbl4Col + 2).font.bold = True
        End With
        ' wrk is module-level, so this releases it between runs.
        wrk = Nothing
        xbin = Nothing
        nhrs = Nothing
    End Sub


    ''' <summary>
    ''' This works like UerrorVsDir but for relative error. It writes at row 260, uses percent
    ''' formats and a chart offset of 5.
    ''' </summary>
    Sub URelerrorVsDir(ByVal oxl As Object)

        ' -------------------Wake meteo task in general terms, April 2014-----
        '	1.	Input is 10-minute averages of wind speeds (hub-height and reference-
        'tower-height) and direction from reference tower
        '	2.	Compute: 
        '				the hub-height error as function of both direction and wind speed 
        '				ASSUME for now that the reference tower measurements are correct
        'Note: If data is not supplied (there is no hub height u error or the reference
        'wind direction is missing, then the output should state the
        '               hub-height wind speed error
        '				created; it will need to match the reference tower direction
        '				Assume that the hub-height error will only vary as f(U), f(Z), f(D),
        '				but we will let this level of difficulty increase as the metering
        '				becomes more complicated

        '-------------------Wake meteo task in redux, adjusted for IEA-Task31-WakeMeteo-1, July 2015
        '	1.	Input is 10-minute averages of wind speeds (hub-height and reference-
        '       tower-height) and direction from reference tower
        '	2.	Compute: 
        '				the hub-height error as function of both direction and wind speed 
        '				ASSUME for now that the reference tower measurements are correct
        'Note: If data is not supplied (there is no hub height u error or the reference
        'wind direction is missing, then the output should state the
        '               hub-height wind speed error
        '				created; it will need to match the reference tower direction
        '       Assume that the hub-height error will be calculated in m/s
        '       To add this information to the reporting guidelines requires knowledge
        '       of binning by reference wind speed.

        ' If DIR_ref is not present exit this subroutine
        If Not DIRrefColNumber > 0 Then
            Exit Sub
        End If

        'Compute errors in U, Uerror = (Lidar U - ref U)/ref U
        ReDim wrk(np - 1)
        For i As Integer = 0 To np - 1
            ' The relative error is a fraction: (8.2 - 8.0) / 8.0 = 0.025, shown as 2.50%. A zero
            ' reference speed gives infinity or NaN, not an exception.
            wrk(i) = CSng((MyData(i, UrefLidarColNumber - 1) - _
                          MyData(i, UrefColNumber - 1)) / _
                          MyData(i, UrefColNumber - 1))
        Next i

        Dim xbin(,) As Single
        Dim nhrs() As Integer
        ReDim xbin(nqStat - 1, WindRose.NT - 1)
        ReDim nhrs(WindRose.NT - 1)
        std_DIR_bin(wrk(0), np, WindRose.NT, numDIRbin(0), _
                                xbin(0, 0), nhrs(0), 6, DirOK(0), numUbin(0))

        'output table
        Tbl5Row = 260
        ' Table 4 ends at row 181+NT, so this anchor must stay below it.
        Tbl5Col = 16
        With oxl.Worksheets("Sheet2")
            rng = oxl.Range(.Cells(Tbl5Row, Tbl5Col), _
                            .Cells(Tbl5Row + WindRose.NT, Tbl5Col + 20))
            With rng
                .Cells.Clear()

                .Cells(1, 1) = "DIRfrom"
                .Cells(1, 2) = "DIRto"
                .Cells(1, 3) = "NumberOfData"
                .Cells(1, 4) = "ΔUave"
                .Cells(1, 5) = "ΔUsdv"
                .Cells(1, 6) = "ΔUmin"
                .Cells(1, 7) = "ΔUmax"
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

                For i As Integer = 0 To WindRose.NT - 1
                    .Cells(i + 2, 1) = wd(i)
                    .Cells(i + 2, 2) = wd(i + 1)
                    .Cells(i + 2, 3) = nhrs(i)
                    .Cells(i + 2, 4) = xbin(0, i)
                    .Cells(i + 2, 5) = xbin(1, i)
                    .Cells(i + 2, 6) = xbin(2, i)
                    .Cells(i + 2, 7) = xbin(3, i)
                    .Cells(i + 2, 8) = nhrs(i) * TimeStep / 3600  '600 = 10 minute data in seconds
                    .Cells(i + 2, 9) = xbin(6, i)      'P5
                    .Cells(i + 2, 10) = xbin(7, i) 'P25
                    .Cells(i + 2, 11) = xbin(5, i)     'Median
                    .Cells(i + 2, 12) = xbin(8, i)     'P75
                    .Cells(i + 2, 13) = xbin(9, i)     'P95
                    .Cells(i + 2, 14) = wd(i + 1) - DirWidth / 2  'We track the WS from wd(i) to wd(i+1) but it should be represented at the bin center.
                    If nhrs(i) >= 6 Then
                        .Cells(i + 2, 16) = xbin(5, i) - xbin(7, i) 'Median-P25
                        .Cells(i + 2, 17) = xbin(8, i) - xbin(5, i) 'P75-Median
                        .Cells(i + 2, 18) = xbin(7, i) - xbin(6, i) '25-5(-) whisker
                        .Cells(i + 2, 19) = xbin(9, i) - xbin(8, i) '95-75(+) whisker
                    End If
                    ' The offset of 5 matches column 22. Keep the two in step.
                    .Cells(i + 2, 21) = xbin(6, i) + 5.0 'P5 + offset for graphs
                    .Cells(i + 2, 22) = 5.0
                Next i

                .Cells(2, 20) = -99.99
                .Cells(WindRose.NT + 1, 20) = -99.99

                Dim nall As Integer = 0
                For i As Integer = 0 To WindRose.NT - 1
                    nall = nall + nhrs(i)
                Next i
                For i As Integer = 0 To WindRose.NT - 1
                    If i = 0 Then
                        ' In VB, / on Integers returns Double, so the shares are not truncated to
                        ' 0.
                        .Cells(2 + i, 15).value = nhrs(i) / nall
                    Else
                        .Cells(2 + i, 15).value = .Cells(1 + i, 15).value + nhrs(i) / nall
                    End If
                Next i
                ' The values are fractions, so these formats show 0.025 as 2.50%.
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

            .Cells(Tbl5Row + WindRose.NT + 1, Tbl5Col + 2).formula = "=SUM(" & WindRose.NR(Tbl5Row + 1, Tbl5Col + 2, Tbl5Row + WindRose.NT, Tbl5Col + 2) & ")"
            .Cells(Tbl5Row + WindRose.NT + 1, Tbl5Col + 2).font.bold = True
        End With
        wrk = Nothing
        xbin = Nothing
        nhrs = Nothing
    End Sub
End Module
