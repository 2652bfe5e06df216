' Builds, through Excel interop, the turbine picker on the Input sheet and the power-curve chart
' it drives. listbox_prep first writes formulas that list the turbine headers, then defines
' workbook names over that list, binds the drop-down to it, and rebuilds the PowerCurve helper
' columns the chart reads. The drop-down's linked cell, named WTNum, is the shared state: every
' OFFSET and INDEX formula written later keys off it. IsInIDE reports whether a debugger is
' attached.
Imports Microsoft.Office.Interop.Excel
Partial Module WindRose



#Region "WTs ListBox Preparations"

    Public Sub listbox_prep()
        Dim x, y As Integer
        Dim strListSep As String
        Dim startchartrow As Integer = 21
        Dim startchartcol As Integer = 257
        arow = startchartrow
        acol = WindRose.InputHiddenCol  '49
        Try
            With oxl.ActiveWorkbook.Worksheets("Input")

                ' Row x of the hidden column mirrors PowerCurve row 1 at column 2x-1, e.g. x=3
                ' reads R1C5, so the 128 rows cover the odd columns 1 to 255; a header that is
                ' blank after TRIM yields "".
                For x = 1 To 128  'Works' Identities and Rated Outputs
                    y = x * 2 - 1
                    tempChar = "PowerCurve!R1C" + Format(y, "#")
                    tempChar1 = "=IF(TRIM(" + tempChar + ")<>" + Chr(34) + Chr(34) + "," + tempChar + "," + Chr(34) + Chr(34) + ")"
                    .Cells(arow, acol).FormulaR1C1 = tempChar1
                    arow += 1
                Next x

            End With
        Catch er As Exception
            MsgBox("Failed to update the Input's sheet wind turbines list box")
        End Try
        ' The OFFSET formula for WTlist below is joined with the list separator from Excel's
        ' international settings.
        strListSep = oxl.International(Excel.XlApplicationInternational.xlListSeparator)

        Try
            With oxl.ActiveWorkbook
                ' Spans rows 21 to 148, exactly the 128 rows filled above.
                .Names.Add("AllWTs", "=Input!" & NR1(startchartrow, WindRose.InputHiddenCol, startchartrow + 127, WindRose.InputHiddenCol))
            End With
        Catch er As Exception
            MsgBox("Failed to create the Named list: AllWTs")
        End Try

        Try
            With oxl.ActiveWorkbook

                ' Formulas returning "" count in both COUNTA and COUNTBLANK, so the height is the
                ' number of non-empty names. For example, 5 names give 128-123 = 5, and WTlist is
                ' then the first 5 rows of AllWTs.
                .Names.Add("WTlist", "=OFFSET(AllWTs" & strListSep & " 0" & strListSep & " 0" & strListSep & " COUNTA(AllWTs)-COUNTBLANK(AllWTs)" & strListSep & " 1)")
            End With
        Catch er As Exception
            MsgBox("Failed to create the Named list: WTlist")
        End Try


        Try
            With oxl.ActiveWorkbook

                ' This is the cell the drop-down is linked to below, so WTNum holds the 1-based
                ' position of the selected turbine.
                .Names.Add("WTNum", "=Input!" & NumRC1(startchartrow - 1, WindRose.InputHiddenCol))
            End With
        Catch er As Exception
            MsgBox("Failed to create the Named cell: WTNum")
        End Try


        Try
            With oxl.ActiveWorkbook

                ' The Input value at row 16, column 52 is divided by 1000. Method2 below uses the
                ' result.
                .Names.Add("GammaRate", "=Input!" & NumRC1(16, 52) & " / 1000")
            End With
        Catch er As Exception
            MsgBox("Failed to create the Named cell: GammaRate")
        End Try


        With oxl.Worksheets("Input").DropDowns("SelectPC")
            .ListFillRange = "WTlist"
            .LinkedCell = NumRC(startchartrow - 1, WindRose.InputHiddenCol)
            .OnAction = ""
        End With

        x = CInt(oxl.Worksheets("Input").cells(startchartrow - 1, WindRose.InputHiddenCol).value)


        oxl.Worksheets("Input").cells(18, WindRose.InputHiddenCol).formula = "=INDEX(AllWTs," & NumRC(startchartrow - 1, WindRose.InputHiddenCol) & ")"
        ' For WTNum=k the offsets 2k-2 and 2k-1 reach the turbine's column pair 2k-1 and 2k. For
        ' example, k=3 reads columns E and F, rows 2 and 3, appended to the name.
        oxl.Worksheets("Input").cells(19, WindRose.InputHiddenCol).formula = "=INDEX(AllWTs," & NumRC(startchartrow - 1, WindRose.InputHiddenCol) & ") & ""  "" & OFFSET(PowerCurve!A1,1,2*WTNum-2) & OFFSET(PowerCurve!A1,1,2*WTNum-1) & ""  "" & OFFSET(PowerCurve!A1,2,2*WTNum-2) & OFFSET(PowerCurve!A1,2,2*WTNum-1)"
        With oxl.Worksheets("Input").ChartObjects("Chart 1").Chart
            ' The title is linked to the cell two rows above the linked cell. The first two series
            ' plot the mirrored curve and the corrected curve.
            .ChartTitle.Text = "=Input!" & NumRC(startchartrow - 2, WindRose.InputHiddenCol)
            .SeriesCollection(1).XValues = "PowerCurve!" & NR(DataStartRow, startchartcol, DataStopRow, startchartcol)
            .SeriesCollection(1).Values = "PowerCurve!" & NR(DataStartRow, startchartcol + 1, DataStopRow, startchartcol + 1)
            .SeriesCollection(2).XValues = "PowerCurve!" & NR(DataStartRow, startchartcol + 2, DataStopRow, startchartcol + 2)
            .SeriesCollection(2).Values = "PowerCurve!" & NR(DataStartRow, startchartcol + 3, DataStopRow, startchartcol + 3)
            .Axes(XlAxisType.xlCategory).AxisTitle.Caption = "=PowerCurve!" & NumRC(5, startchartcol)
            .Axes(XlAxisType.xlValue).AxisTitle.Caption = "=PowerCurve!" & NumRC(5, startchartcol + 1)
        End With


        With oxl.Worksheets("PowerCurve")
            tempInt1 = 2 * oxl.Worksheets("Input").cells(startchartrow - 1, WindRose.InputHiddenCol).value - 2

            ' Copies the selected turbine's column pair row by row. Blank cells become NA() so the
            ' chart leaves gaps rather than plotting zeros.
            For x = 1 To DataStopRow
                tempChar1 = "OFFSET( PowerCurve!A" + Format(x, "0") + ", 0, 2*WTNum-2)"
                .cells(x, startchartcol).formula = "=IF( ISBLANK(" & tempChar1 & "), NA(), " & tempChar1 & ")"
                tempChar2 = "OFFSET( PowerCurve!A" + Format(x, "0") + ", 0, 2*WTNum-1)"
                .cells(x, startchartcol + 1).formula = "=IF( ISBLANK(" & tempChar2 & "), NA(), " & tempChar2 & ")"
            Next

            'Method1:
            .cells(1, startchartcol + 4).formula = "=1.226 * EXP(-0.0000310898 * Input!" & NumRC(15, 21) & ") / 1.225"
            .cells(1, startchartcol + 5).value = "Method1"

            'Method2:
            .cells(2, startchartcol + 4).formula = "=((273+15) / (273+Input!" & NumRC(17, 52) & ")) * (1 - GammaRate * Input!" & NumRC(15, 21) & " / (273 + 15)) ^ (9.81 / GammaRate / 287.05)"
            .cells(2, startchartcol + 5).value = "Method2"

            'Method3:
            .cells(3, startchartcol + 4).formula = "=AVERAGE(Input!" & NR(3, 52, 14, 52) & ") / 1.225"
            .cells(3, startchartcol + 5).value = "Method3"

            ' The Input cell at row 11 chooses one of the three ratios by its position, 1 to 3.
            ' Column +5 then holds that ratio to the power -1/3.
            .cells(4, startchartcol + 4).formula = "=INDEX(" & NR(1, startchartcol + 4, 3, startchartcol + 4) & ", Input!" & NumRC(11, WindRose.InputHiddenCol) & ")"
            .cells(4, startchartcol + 5).formula = "=" & NumRC(4, startchartcol + 4) & "^-0.33333333"

            .cells(5, startchartcol + 2).value = "UdensCorr [m/s]"
            .cells(5, startchartcol + 3).value = "PdensCorr [kW]"

            ' When row 4 of the mirrored power column reads "stall" (case-insensitive), speed is
            ' kept and power is scaled by the ratio. Otherwise power is kept and speed is scaled
            ' by ratio^-1/3, e.g. a ratio of 0.9 gives about 1.036.
            For x = DataStartRow To DataStopRow
                Dim temp2 As String = NumRC(x, startchartcol) & " * " & NumRC1(4, startchartcol + 5)
                Dim temp3 As String = NumRC(x, startchartcol + 1) & " * " & NumRC1(4, startchartcol + 4)
                .cells(x, startchartcol + 2).formula = "=IF(LOWER(" & NumRC1(4, startchartcol + 1) & ")=""stall"", " & NumRC(x, startchartcol) & ", " & temp2 & ")"
                .cells(x, startchartcol + 3).formula = "=IF(LOWER(" & NumRC1(4, startchartcol + 1) & ")=""stall"", " & temp3 & ", " & NumRC(x, startchartcol + 1) & ")"
            Next x

        End With

    End Sub

    ''' <summary>
    ''' Reports only whether a debugger is attached to the process.
    ''' </summary>
    Public Function IsInIDE() As Boolean
        'If Debugger is attached to program then this must be development mode
        If Debugger.IsAttached Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

End Module
