' Builds the "TI" worksheet of turbulence-intensity tables from fixed-width statistics files and
' links charts to the cells it writes. Prep_TI removes any earlier TI sheet and reads
' TI_bin_stats.txt into per-sector, per-bin arrays. It then writes three tables stacked down the
' sheet, each starting nbin + 6 rows below the previous one: average, representative (mean +
' 1.28·sdv) and characteristic (mean + sdv). The representative table gets a class-curve table
' beside it and a scatter chart that reads both. When zz(59) is 1, the same arrays are refilled
' from TIhub_bin_stats.txt and two more tables and a chart follow. The first table's anchor, saved
' in s1, s2 and s3, then drives the series of the existing chart on the "3D" sheet.
Imports Microsoft.Office.Interop

Partial Module Prep_Sheets

    ''' <summary>
    ''' Expects sheets named "Tables" and "3D" in the active workbook, the latter holding a chart
    ''' object "Chart 1", plus the module-level NT, nbin, Ubin, MinNumOfData, GR and label arrays
    ''' already set. Every array is addressed from index 1 upward.
    ''' </summary>
    Public Sub Prep_TI()

        ' Within this routine, k is first a worksheet index and later the header row of the table
        ' being written. j is that table's label column, i loops over direction sectors, n over
        ' speed bins, MOS is the first bin shown, and ns counts down chart series.
        Dim k, i, j, n, MOS, ns As Integer

        'Delete previous 'TI' exists
        k = 0
        ' k is incremented before it is used, so indices run from 1 to Count as Excel's 1-based
        ' Worksheets collection requires. DisplayAlerts is switched off only around Delete, so
        ' Excel's confirmation prompt does not block the automated run, and is restored straight
        ' after.
        Do While k < oxl.ActiveWorkbook.Worksheets.Count
            k = k + 1
            If oxl.ActiveWorkbook.Worksheets(k).Name = "TI" Then
                oxl.ActiveWorkbook.Worksheets(k).Activate()
                oxl.DisplayAlerts = False
                oxl.ActiveWorkbook.Worksheets(k).Delete()
                oxl.DisplayAlerts = True
            End If
        Loop

        ' The old TI sheet is already gone at this point, so when ReadInstr(3) returns False the
        ' workbook is left with no TI sheet at all.
        If ReadInstr(3) = False Then Exit Sub

        'Create Parameter Sheet for Turbulence Intensity
        Dim ws2, ws, wsGR As Excel.Worksheet
        ' Worksheets.Add inserts the new sheet before the active one. Move then relocates it: its
        ' first (Before) argument is left empty, so the second argument places it directly after
        ' "Tables". Setting the name must succeed here because any sheet already called "TI" was
        ' removed above.
        ws2 = oxl.ActiveWorkbook.Worksheets.Add()
        ws2.Name = "TI"
        ws2.Move(, oxl.ActiveWorkbook.Worksheets("Tables"))
        ws2.Activate()
        oxl.ActiveWindow.DisplayGridlines = False
        oxl.StatusBar = "Preparing the TI Sheet..."

        Dim min As Single
        ' Arrays filled from the file: z(sector, bin, 1) is the cell mean TI and z(sector, bin, 2)
        ' the value combined as its standard deviation, ccc the sample count per cell, uuu the bin
        ' speed used as chart x values. GRMeanVal and GRcc hold the per-bin values shown in the
        ' right-hand columns, NTMeanVal and NTcc the per-sector values.
        Dim z(NT, nbin, 5) As Single, ccc(NT, nbin) As Integer, GRMeanVal(nbin, 5) As Single, GRcc(nbin) As Integer, NTMeanVal(NT, 5) As Single, NTcc(NT) As Integer, uuu(nbin) As Single
        Dim cc, s1, s2, s3, s4, s5, topp As Integer
        Dim sum1, sum2 As Single
        Dim line As String

        ' Fixed-width layout, 10 characters per field. First NT·nbin lines run sector by sector,
        ' each holding all bins of that sector; then nbin per-bin lines; then NT per-sector lines.
        ' For example, "      12.3       2.1        45" gives mean 12.3, sdv 2.1, count 45. Val
        ' yields 0 for a blank field, and reading past the end of a short file raises an error.
        FileOpen(1, "TI_bin_stats.txt", OpenMode.Input)
        For i = 1 To NT
            For n = 1 To nbin
                line = LineInput(1)
                z(i, n, 1) = Val(Mid(line, 1, 10))
                z(i, n, 2) = Val(Mid(line, 11, 10))
                ccc(i, n) = Val(Mid(line, 21, 10))
            Next n
        Next i
        ' Each per-bin line carries four fields (bin speed, mean, sdv, count), so its count starts
        ' at column 31 instead of 21.
        For n = 1 To nbin
            line = LineInput(1)
            uuu(n) = Val(Mid(line, 1, 10))
            GRMeanVal(n, 1) = Val(Mid(line, 11, 10))
            GRMeanVal(n, 2) = Val(Mid(line, 21, 10))
            GRcc(n) = Val(Mid(line, 31, 10))
        Next n
        ' Per-sector lines: the second field and the count feed the sdv row written under each
        ' sector column.
        For i = 1 To NT
            line = LineInput(1)
            NTMeanVal(i, 1) = Val(Mid(line, 1, 10))
            NTMeanVal(i, 2) = Val(Mid(line, 11, 10))
            NTcc(i) = Val(Mid(line, 21, 10))
        Next i
        FileClose(1)
        ' The Kill comes after FileClose because a file still open under file number 1 cannot be
        ' deleted.
        If EraseFiles = True Then Call Kill("TI_bin_stats.txt")

        'Create Tables with the TI information
        ws = ws2 : ws.Cells.Clear() : ws.Cells.ClearContents() : ws.Rows.RowHeight = 12
        ' Narrower columns for more sectors keep all NT sector columns plus the summary columns on
        ' screen. An NT outside 4–8, 12 and 16–64 keeps Excel's default column width.
        Select Case NT
            Case 16 To 64
                ws.Columns.ColumnWidth = 4.1
            Case 12
                ws.Columns.ColumnWidth = 5.1
            Case 4 To 8
                ws.Columns.ColumnWidth = 6.1
        End Select
        ' The first table's title goes in row k-1 = 28 and its header in row 29, so speed bin n
        ' lands in row 29 + n and sector i in column 1 + i.
        j = 1 '      ---> table starts here
        k = 29 '     ---> table starts here

        ' s1, s2 and s3 keep the first table's anchor and MOS so the 3D chart at the end can point
        ' back at it after j, k and MOS have moved on. min is the speed, in m/s, below which bins
        ' are hidden and left out of the means.
        s1 = j : s2 = k : min = 5
        i = 1
        ' Finds the first bin whose lower bound Ubin is at least min. With Ubin = 0, 1, 2, … this
        ' stops at i = 6, because Ubin(6) = 5. Some Ubin value must reach min, or the loop indexes
        ' past the end of Ubin.
        Do While Ubin(i) < min
            i = i + 1
        Loop
        MOS = i : s3 = MOS
        ' GR picks Greek or English text here and in every later label, note and chart title.
        ws.Cells(k - 1, j).Value = If(GR = True, "Μέση Ένταση τύρβης [%] ανά διεύθυνση και ταχύτητα ανέμου", "Average Turbulence Intensity [%] vs wind speed & direction")
        ws.Cells(k - 1, j).Font.Color = RGB(0, 128, 128)
        ws.Cells(k - 1, j).Font.Bold = True
        ws.Cells(k - 1, j).Font.Size = 11
        ws.Rows(k - 1).RowHeight = 20
        ws.Cells(k, j).Value = "m/s"

        ' Count-weighted mean over all sector/bin cells from MOS up that have at least
        ' MinNumOfData samples. Example: cells with mean 10 over 100 samples and mean 14 over 300
        ' give (1000 + 4200) / 400 = 13. The sdv is weighted the same way in sum2.
        sum1 = 0 : sum2 = 0 : cc = 0
        For i = 1 To NT
            For n = MOS To nbin
                If ccc(i, n) >= MinNumOfData Then
                    sum1 = sum1 + z(i, n, 1) * ccc(i, n)
                    sum2 = sum2 + z(i, n, 2) * ccc(i, n)
                    cc = cc + ccc(i, n)
                End If
            Next n
        Next i
        ' With no qualifying cell, cc stays 0 and the division is skipped, so 0 is written into
        ' both weighted-mean cells.
        If cc > 0 Then
            sum1 = sum1 / cc
            sum2 = sum2 / cc
        End If
        ' Cells under MinNumOfData stay empty rather than 0, so AVERAGE skips them and charts
        ' leave gaps. Bins below MOS are still written but end up in hidden rows.
        For i = 1 To NT
            For n = 1 To nbin
                If ccc(i, n) >= MinNumOfData Then ws.Cells(k + n, j + i).Value = z(i, n, 1)
            Next n
        Next i
        For n = 1 To nbin
            ' The leading apostrophe stores the label as text, so Excel does not convert a label
            ' such as "5-6" into a date. The last bin has no upper bound, so its label ends after
            ' the dash.
            ws.Cells(k + n, j).Value = "'" & Format(Ubin(n), "0") & "-" & IIf(n <> nbin, Format(Ubin(n + 1), "0"), "   ")
            ' The per-bin mean and sdv columns use the per-bin count GRcc against the same
            ' MinNumOfData threshold as the sector cells.
            ws.Cells(k + n, j + NT + 1).Value = IIf(GRcc(n) >= MinNumOfData, GRMeanVal(n, 1), "")
            ws.Cells(k + n, j + NT + 2).Value = IIf(GRcc(n) >= MinNumOfData, GRMeanVal(n, 2), "")
        Next n
        For i = 1 To NT
            ws.Cells(k, j + i).Value = IIf(GR, GRdirs(i), Dirs(i))
            ' A live, unweighted AVERAGE over bins MOS..nbin of this sector, skipping blank cells;
            ' IFERROR shows "" when the column has no data. It can differ from the weighted corner
            ' value: cells 10 and 14 average 12 here, against 13 weighted in the example above.
            ws.Cells(k + nbin + 1, j + i).Formula = "=iferror(Average(" & IndexToString(k + MOS, j + i) & ":" & IndexToString(k + nbin, j + i) & "),"""")"
            ' Reads back the value just produced by the formula, so the sdv row below is filled
            ' only under sectors whose average is non-blank.
            If Trim(ws.Cells(k + nbin + 1, j + i).Value) <> "" Then ws.Cells(k + nbin + 2, j + i).Value = IIf(NTcc(i) >= MinNumOfData, NTMeanVal(i, 2), "")
        Next i
        ws.Cells(k, j + NT + 1).Value = IIf(GR, "μέση τιμή", "mean")
        ws.Cells(k + nbin + 1, j).Value = IIf(GR, "μέση τιμή", "mean")
        ws.Cells(k, j + NT + 2).Value = IIf(GR, "τυπική απόκλιση", "sdv")
        ws.Cells(k + nbin + 2, j).Value = IIf(GR, "τυπική απόκλιση", "sdv")
        ' The weighted mean sits in the mean row under the mean column, and the weighted sdv one
        ' row down under the sdv column, so the two form a diagonal at the table's bottom-right.
        ' NoteText attaches the explanatory cell note to each.
        ws.Cells(k + nbin + 1, j + NT + 1).Value = sum1
        ws.Cells(k + nbin + 2, j + NT + 2).Value = sum2
        If GR = True Then
            ws.Cells(k + nbin + 1, j + NT + 1).NoteText("Σταθμισμένη μέση τιμή για U >" & min.ToString & "m/s, αναλογικά με την αριθμό των δεδομένων ανά ταχύτητα και διεύθυνση")
            ws.Cells(k + nbin + 2, j + NT + 2).NoteText("Σταθμισμένη μέση τιμή για U >" & min.ToString & "m/s, αναλογικά με την αριθμό των δεδομένων ανά ταχύτητα και διεύθυνση")
        Else
            ws.Cells(k + nbin + 1, j + NT + 1).NoteText("Weighted mean value, for U >" & min.ToString & "m/s, according to the number of data of each wind speed bin & dir. sector")
            ws.Cells(k + nbin + 2, j + NT + 2).NoteText("Weighted mean value, for U >" & min.ToString & "m/s, according to the number of data of each wind speed bin & dir. sector")
        End If
        ' Covers the data cells plus the mean and sdv rows and columns, but not the label column
        ' or the header row.
        ws.Range(ws.Cells(k + 1, j + 1), ws.Cells(k + nbin + 2, j + NT + 2)).NumberFormat = "0.0"

        ' Indices inside this With are relative to rng, so .Rows(r) is sheet row k + r - 1.
        ' .Rows(1) is the header, .Columns(1) the bin labels, .Columns(NT + 2) and NT + 3 the mean
        ' and sdv columns, and .Rows(nbin + 2) and nbin + 3 the mean and sdv rows.
        rng = ws.Range(ws.Cells(k, j), ws.Cells(k + nbin + 2, j + NT + 2))
        With rng
            .Font.Size = 8 : .RowHeight = 10.5
            With .Columns(1)
                .Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                .Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlThin
                .HorizontalAlignment = Excel.Constants.xlRight
                .Font.Color = RGB(49, 134, 155)
                .Font.Bold = True
            End With
            .Rows(1).HorizontalAlignment = Excel.Constants.xlRight
            .Rows(1).Font.Bold = True : .Rows(1).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.White) : .Rows(1).Interior.Color = RGB(0, 128, 128)
            ' Thick double borders are applied to every edge first, then the inside horizontal and
            ' vertical lines are removed, leaving only a frame around the table.
            .Borders.LineStyle = Excel.XlLineStyle.xlDouble : .Borders.Weight = Excel.XlBorderWeight.xlThick
            .Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = Excel.XlLineStyle.xlLineStyleNone
            .Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = Excel.XlLineStyle.xlLineStyleNone
            ' Shades two rows, skips two, starting just after the first visible bins. With MOS =
            ' 6, relative rows 9–10 (bins 8–9) and 13–14 (bins 12–13) are shaded. The last step
            ' can shade the row just past the bins.
            For i = MOS + 3 To nbin Step 4
                .Rows(i).Interior.color = ColorTranslator.ToOle(Drawing.Color.Gainsboro)
                .Rows(i + 1).Interior.color = ColorTranslator.ToOle(Drawing.Color.Gainsboro)
            Next i
            .Columns(NT + 2).Interior.color = ColorTranslator.ToOle(Drawing.Color.Silver) : .Columns(NT + 2).Font.Bold = True
            .Columns(NT + 3).Interior.color = ColorTranslator.ToOle(Drawing.Color.Silver) : .Columns(NT + 3).Font.Bold = False
            .Rows(nbin + 2).Interior.color = ColorTranslator.ToOle(Drawing.Color.Silver) : .Rows(nbin + 2).Font.Bold = True : .Rows(nbin + 2).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Black)
            .Rows(nbin + 3).Interior.color = ColorTranslator.ToOle(Drawing.Color.Silver) : .Rows(nbin + 3).Font.Bold = False : .Rows(nbin + 3).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Black)
            ' The corner holding the weighted mean is bold, and the mean and sdv header cells get
            ' black text on their silver columns instead of the header row's white.
            .Cells(nbin + 2, NT + 2).Font.Bold = True : .Cells(1, NT + 2).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Black)
            .Cells(nbin + 3, NT + 3).Font.Bold = True : .Cells(1, NT + 3).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Black)
        End With
        rng = Nothing

        ' Hides the rows of bins below min; their values stay in the sheet. With k = 29 and MOS =
        ' 6, rows 30:34 are hidden. The AVERAGE formulas and the 3D chart start at row k + MOS, so
        ' they skip these rows.
        ws.Rows(CStr(k + 1) & ":" & CStr(k + MOS - 1)).EntireRow.Hidden = True

        ' The Greek text switches between singular and plural on MinHoursOfData; the English text
        ' does not. The note sits under the sdv column, right-aligned so it runs leftward.
        ws.Cells(k + nbin + 3, j + NT + 2).Value = If(GR = True, "Για την αναγραφή, απαιτούνται δεδομένα τουλάχιστον" & Str(MinHoursOfData) & IIf(MinHoursOfData <= 1, " ώρας", " ωρών") & " ανά κελί", "Each cell must contain at least" & Str(MinHoursOfData) & " hour of data to be displayed")
        With ws.Cells(k + nbin + 3, j + NT + 2).Font
            .Color = ColorTranslator.ToOle(Drawing.Color.Silver) : .Bold = False : .Size = 8
        End With
        ws.Cells(k + nbin + 3, j + NT + 2).HorizontalAlignment = Excel.Constants.xlRight

        ' States the height whose speeds define the bins, taken from Hagl(RefInstr(1)).
        ws.Cells(k + nbin + 3, j).Value = If(GR = True, "Τα διαστήματα ταχυτήτων αφορούν το ύψος των" & Str(Hagl(RefInstr(1))) & "μ.", "Wind speed bins refer to" & Str(Hagl(RefInstr(1))) & "m height")
        With ws.Cells(k + nbin + 3, j).Font
            .Color = ColorTranslator.ToOle(Drawing.Color.Silver) : .Bold = False : .Size = 8
        End With

        ' The previous table used rows k-1 to k+nbin+3, so adding nbin + 6 leaves two blank rows
        ' before the next title. With k = 29 and nbin = 20, the next header is row 55.
        j = 1 : k = k + nbin + 6
        i = 1
        ' min has not changed, so this yields the same MOS as before.
        Do While Ubin(i) < min
            i = i + 1
        Loop
        MOS = i

        ws.Cells(k - 1, j).Value = If(GR = True, "Αντιπροσωπευτική Ένταση τύρβης [%] ανά διεύθυνση και ταχύτητα ανέμου", "Representative Turbulence Intensity [%] vs wind speed & direction")
        ws.Cells(k - 1, j).Font.Color = RGB(0, 128, 128)
        ws.Cells(k - 1, j).Font.Bold = True
        ws.Cells(k - 1, j).Font.Size = 11
        ws.Rows(k - 1).RowHeight = 20
        ws.Cells(k, j).Value = "m/s"

        sum1 = 0 : cc = 0
        For i = 1 To NT
            For n = MOS To nbin
                If ccc(i, n) >= MinNumOfData Then
                    ' Representative TI is mean + 1.28·sdv per cell, weighted by count as above.
                    ' Example: mean 12 and sdv 3 give 15.84.
                    sum1 = sum1 + (z(i, n, 1) + 1.28 * z(i, n, 2)) * ccc(i, n)
                    cc = cc + ccc(i, n)
                End If
            Next n
        Next i
        If cc > 0 Then sum1 = sum1 / cc
        For i = 1 To NT
            For n = 1 To nbin
                If ccc(i, n) >= MinNumOfData Then ws.Cells(k + n, j + i).Value = z(i, n, 1) + 1.28 * z(i, n, 2)
            Next n
        Next i
        For n = 1 To nbin
            ws.Cells(k + n, j).Value = "'" & Format(Ubin(n), "0") & "-" & IIf(n <> nbin, Format(Ubin(n + 1), "0"), "   ")
            ' This per-bin column becomes the y values of the chart's "Data" series below.
            ws.Cells(k + n, j + NT + 1).Value = IIf(GRcc(n) >= MinNumOfData, GRMeanVal(n, 1) + 1.28 * GRMeanVal(n, 2), "")
        Next n

        ' Column offset of the class-curve table from the sector columns, varying with NT as the
        ' column widths do. For any other NT, topp keeps its earlier value, which is 0 on first
        ' use.
        Select Case NT
            Case 16 To 64
                topp = 18
            Case 12
                topp = 15
            Case 4 To 8
                topp = 14
        End Select
        ' The class table's header row equals this table's header row, so class row s4 + n lines
        ' up with bin row k + n. That match is what lets the Data series reuse the BinAve column
        ' as its x values.
        s4 = k : s5 = j + NT + topp
        ws.Cells(s4, s5).Value = "BinAve"
        ws.Cells(s4, s5 + 1).Value = "A+"
        ws.Cells(s4, s5 + 2).Value = "A"
        ws.Cells(s4, s5 + 3).Value = "B"
        ws.Cells(s4, s5 + 4).Value = "C"
        ws.Range(ws.Cells(s4, s5), ws.Cells(s4, s5 + 4)).HorizontalAlignment = Excel.Constants.xlRight

        For n = 1 To nbin
            ' Rows are filled when GRcc is above 0, a lower bar than MinNumOfData, so class curves
            ' can have points where the Data column is blank.
            If GRcc(n) > 0 Then
                ws.Cells(s4 + n, s5).Value = uuu(n)
                ' Each class curve is Iref·(0.75 + 5.6/V)·100, with Iref 0.18, 0.16, 0.14 and 0.12
                ' for A+, A, B and C, referencing the BinAve cell. At V = 10 this gives 23.58,
                ' 20.96, 18.34 and 15.72; editing BinAve recalculates all four.
                ws.Cells(s4 + n, s5 + 1).Formula = "=0.18 * (0.75 + 5.6/" & IndexToString(s4 + n, s5) & ") * 100"
                ws.Cells(s4 + n, s5 + 2).Formula = "=0.16 * (0.75 + 5.6/" & IndexToString(s4 + n, s5) & ") * 100"
                ws.Cells(s4 + n, s5 + 3).Formula = "=0.14 * (0.75 + 5.6/" & IndexToString(s4 + n, s5) & ") * 100"
                ws.Cells(s4 + n, s5 + 4).Formula = "=0.12 * (0.75 + 5.6/" & IndexToString(s4 + n, s5) & ") * 100"
            End If
        Next n

        For i = 1 To NT
            ws.Cells(k, j + i).Value = IIf(GR, GRdirs(i), Dirs(i))
            ws.Cells(k + nbin + 1, j + i).Formula = "=iferror(Average(" & IndexToString(k + MOS, j + i) & ":" & IndexToString(k + nbin, j + i) & "),"""")"
            ' A fallback that blanks the cell if Excel still reports an error value despite the
            ' IFERROR wrapper.
            If IsError(ws.Cells(k + nbin + 1, j + i).Value) = True Then ws.Cells(k + nbin + 1, j + i).Value = ""
        Next i
        ws.Cells(k, j + NT + 1).Value = IIf(GR, "μέση τιμή", "mean")
        ws.Cells(k + nbin + 1, j).Value = IIf(GR, "μέση τιμή", "mean")
        ' This table carries only a mean row and a mean column, no sdv. It is therefore one row
        ' shorter, and its footnotes sit at k + nbin + 2 and + 3.
        ws.Cells(k + nbin + 1, j + NT + 1).Value = sum1
        If GR = True Then
            ws.Cells(k + nbin + 1, j + NT + 1).NoteText("Σταθμισμένη μέση τιμή για U >" & min.ToString & "m/s, αναλογικά με την αριθμό των δεδομένων ανά ταχύτητα και διεύθυνση")
        Else
            ws.Cells(k + nbin + 1, j + NT + 1).NoteText("Weighted mean value, for U >" & min.ToString & "m/s, according to the number of data of each wind speed bin & dir. sector")
        End If
        ws.Range(ws.Cells(k + 1, j + 1), ws.Cells(k + nbin + 1, j + NT + 1)).NumberFormat = "0.0"

        ' The formatting range is one row and one column smaller than the first table's, matching
        ' the missing sdv row and column.
        rng = ws.Range(ws.Cells(k, j), ws.Cells(k + nbin + 1, j + NT + 1))
        With rng
            .Font.Size = 8 : .RowHeight = 10.5
            With .Columns(1)
                .Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                .Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlThin
                .HorizontalAlignment = Excel.Constants.xlRight
                .Font.Color = RGB(49, 134, 155)
                .Font.Bold = True
            End With
            ' Headers are centered here, while the first table right-aligns them.
            .Rows(1).HorizontalAlignment = Excel.Constants.xlCenter
            .Rows(1).Font.Bold = True : .Rows(1).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.White) : .Rows(1).Interior.Color = RGB(0, 128, 128)
            .Borders.LineStyle = Excel.XlLineStyle.xlDouble : .Borders.Weight = Excel.XlBorderWeight.xlThick
            .Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = Excel.XlLineStyle.xlLineStyleNone
            .Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = Excel.XlLineStyle.xlLineStyleNone
            For i = MOS + 3 To nbin Step 4
                .Rows(i).Interior.color = ColorTranslator.ToOle(Drawing.Color.Gainsboro)
                .Rows(i + 1).Interior.color = ColorTranslator.ToOle(Drawing.Color.Gainsboro)
            Next i
            .Columns(NT + 2).Interior.color = ColorTranslator.ToOle(Drawing.Color.Silver) : .Columns(NT + 2).Font.Bold = False
            .Rows(nbin + 2).Interior.color = ColorTranslator.ToOle(Drawing.Color.Silver) : .Rows(nbin + 2).Font.Bold = False : .Rows(nbin + 2).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Black)
            .Cells(nbin + 2, NT + 2).Font.Bold = True : .Cells(1, NT + 2).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Black)
        End With
        rng = Nothing

        ws.Rows(CStr(k + 1) & ":" & CStr(k + MOS - 1)).EntireRow.Hidden = True

        ws.Cells(k + nbin + 2, j + NT + 1).Value = If(GR = True, "Για την αναγραφή, απαιτούνται δεδομένα τουλάχιστον" & Str(MinHoursOfData) & IIf(MinHoursOfData <= 1, " ώρας", " ωρών") & " ανά κελί", "Each cell must contain at least" & Str(MinHoursOfData) & " hour of data to be displayed")
        With ws.Cells(k + nbin + 2, j + NT + 1).Font
            .Color = ColorTranslator.ToOle(Drawing.Color.Silver) : .Bold = False : .Size = 8
        End With
        ws.Cells(k + nbin + 2, j + NT + 1).HorizontalAlignment = Excel.Constants.xlRight

        ws.Cells(k + nbin + 2, j).Value = If(GR = True, "Τα διαστήματα ταχυτήτων αφορούν το ύψος των" & Str(Hagl(RefInstr(1))) & "μ.", "Wind speed bins refer to" & Str(Hagl(RefInstr(1))) & "m height")
        With ws.Cells(k + nbin + 2, j).Font
            .Color = ColorTranslator.ToOle(Drawing.Color.Silver) : .Bold = False : .Size = 8
        End With

        ' The same text is used whichever language GR selects.
        ws.Cells(k + nbin + 3, j).Value = If(GR = True, "IEC61400-1 edition 3: Representative TI = AverageΤΙ + 1.28*σΤΙ (value not exceeded by 90% of the data)", "IEC61400-1 edition 3: Representative TI = AverageΤΙ + 1.28*σΤΙ (value not exceeded by 90% of the data)")
        With ws.Cells(k + nbin + 3, j).Font
            .Color = ColorTranslator.ToOle(Drawing.Color.Silver) : .Bold = False : .Size = 8
        End With

#Region "Create Line chart for a reference height"
        Dim cht As Object
        cht = Nothing
        ' The chart is created at 360×240 points, then moved so its top-left corner sits on this
        ' table's header row. It starts at column j + NT + 3, one empty column right of the mean
        ' column, leaving the class table further right.
        cht = oxl.Sheets("TI").ChartObjects.Add(20, 20, 360, 240)
        cht.top = ws2.Cells(s4, j + NT + 3).top
        cht.left = ws2.Cells(s4, j + NT + 3).left
        With cht.Chart
            ' Five empty series are created first and then configured by index: series 1–4 are the
            ' class curves and series 5 is the measured data. Their order fixes the legend order.
            .SeriesCollection.NewSeries
            .SeriesCollection.NewSeries
            .SeriesCollection.NewSeries
            .SeriesCollection.NewSeries
            .SeriesCollection.NewSeries
            .HasTitle = True
            With .ChartTitle
                .Font.Size = 11
                .Text = If(GR = True, "Κλάση Α/Γ κατά IEC 61400-1 Ed.4   (ύψος=" & Str(Hagl(RefInstr(1))) & "μ)", "IEC 61400-1 Ed.4: WT classes, Measurements height=" & Str(Hagl(RefInstr(1))) & "m")
            End With
            .ChartArea.Border.LineStyle = Excel.XlLineStyle.xlLineStyleNone
            .ChartArea.AutoScaleFont = False
            Dim ChH, ChW As Double
            ' The plot area is sized from the chart area: a 5% margin top and left and 90% of the
            ' width and height.
            ChH = .ChartArea.Height : ChW = .ChartArea.Width
            With .PlotArea
                .Interior.color = ColorTranslator.ToOle(Drawing.Color.Gainsboro)
                .Top = 0.05 * ChH
                .Left = 0.05 * ChW
                .Width = 0.9 * ChW
                .Height = 0.9 * ChH
            End With
            ' Blank cells are not plotted, so bins without data give gaps instead of points at
            ' zero.
            .DisplayBlanksAs = Excel.XlDisplayBlanksAs.xlNotPlotted
            With .SeriesCollection(1)
                .name = "Class A+"
                .ChartType = Excel.XlChartType.xlXYScatterLinesNoMarkers
                With .Border
                    .Color = ColorTranslator.ToOle(Drawing.Color.Brown)
                    ' -4138 and 1 are the numeric values of Excel's xlMedium border weight and
                    ' xlContinuous line style.
                    .Weight = -4138
                    .LineStyle = 1
                End With
                ' Each class series takes its y values from its class column and its x values from
                ' the BinAve column, over rows s4 + 1 to s4 + nbin, using the reference text NR
                ' builds from those bounds.
                .Values = "TI!" & NR(s4 + 1, s5 + 1, s4 + nbin, s5 + 1)
                .XValues = "TI!" & NR(s4 + 1, s5, s4 + nbin, s5)
            End With
            With .SeriesCollection(2)
                .name = "Class A"
                .ChartType = Excel.XlChartType.xlXYScatterLinesNoMarkers
                With .Border
                    .Color = ColorTranslator.ToOle(Drawing.Color.Salmon)
                    .Weight = -4138
                    .LineStyle = 1
                End With
                .Values = "TI!" & NR(s4 + 1, s5 + 2, s4 + nbin, s5 + 2)
                .XValues = "TI!" & NR(s4 + 1, s5, s4 + nbin, s5)
            End With
            With .SeriesCollection(3)
                .name = "Class B"
                .ChartType = Excel.XlChartType.xlXYScatterLinesNoMarkers
                With .Border
                    .Color = ColorTranslator.ToOle(Drawing.Color.DodgerBlue)
                    .Weight = -4138
                    .LineStyle = 1
                End With
                .Values = "TI!" & NR(s4 + 1, s5 + 3, s4 + nbin, s5 + 3)
                .XValues = "TI!" & NR(s4 + 1, s5, s4 + nbin, s5)
            End With
            With .SeriesCollection(4)
                .name = "Class C"
                .ChartType = Excel.XlChartType.xlXYScatterLinesNoMarkers
                With .Border
                    .Color = ColorTranslator.ToOle(Drawing.Color.ForestGreen)
                    .Weight = -4138
                    .LineStyle = 1
                End With
                .Values = "TI!" & NR(s4 + 1, s5 + 4, s4 + nbin, s5 + 4)
                .XValues = "TI!" & NR(s4 + 1, s5, s4 + nbin, s5)
            End With
            With .SeriesCollection(5)
                .name = "Data"
                .ChartType = Excel.XlChartType.xlXYScatter
                .MarkerSize = 7
                .MarkerStyle = Excel.XlMarkerStyle.xlMarkerStyleCircle
                .MarkerBackgroundColor = ColorTranslator.ToOle(System.Drawing.Color.White)
                .MarkerForegroundColor = ColorTranslator.ToOle(System.Drawing.Color.Blue)
                ' -4142 is Excel's xlLineStyleNone, so the data points show as markers without
                ' connecting lines.
                .Border.LineStyle = -4142
                ' The y values come from this table's per-bin representative column, which shares
                ' rows with the BinAve x values because s4 = k.
                .Values = "TI!" & NR(k + 1, j + NT + 1, k + nbin, j + NT + 1)
                .XValues = "TI!" & NR(s4 + 1, s5, s4 + nbin, s5)
            End With
            ' Axes(1) is the x (speed) axis, starting at 4 m/s with major ticks every 2. Axes(2)
            ' below is the TI axis, starting at 0.
            With .Axes(1)
                .HasTitle = True
                .CrossesAt = 0 : .MajorUnit = 2 : .MinorUnit = 1
                .MinimumScale = 4
                With .AxisTitle
                    .Caption = If(GR, "Ταχύτητα ανέμου  [m/s]", "Wind Speed  [m/s]")
                    .VerticalAlignment = Excel.XlVAlign.xlVAlignBottom
                    With .Font
                        .Size = 11
                    End With
                End With
                With .TickLabels
                    .NumberFormat = "0"
                End With
                .HasMajorGridlines = True
                With .MajorGridlines.Border
                    .Color = ColorTranslator.ToOle(Drawing.Color.White)
                End With
                .HasMinorGridlines = False
            End With
            With .Axes(2)
                .HasTitle = True
                .CrossesAt = 0
                .MinimumScale = 0
                With .AxisTitle
                    .Caption = If(GR, "rTI  [%]", "rTI  [%]")
                    With .Font
                        .Size = 11
                    End With
                End With
                With .TickLabels
                    .NumberFormat = "0"
                End With
                .HasMajorGridlines = True
                With .MajorGridlines.Border
                    .Color = ColorTranslator.ToOle(Drawing.Color.White)
                    .LineStyle = 1
                End With
            End With
            .HasLegend = True
            ' The legend is placed in the chart's corner, with a fixed height and a light fill.
            With .legend
                .Position = Excel.XlLegendPosition.xlLegendPositionCorner
                .height = 62
                .Font.Size = 10
                .Interior.color = ColorTranslator.ToOle(Drawing.Color.WhiteSmoke)
            End With
        End With
#End Region

        ' The third table starts another nbin + 6 rows down, below the representative table's
        ' notes.
        j = 1 : k = k + nbin + 6
        i = 1
        Do While Ubin(i) < min
            i = i + 1
        Loop
        MOS = i

        ws.Cells(k - 1, j).Value = If(GR = True, "Χαρακτηριστική Ένταση τύρβης [%] ανά διεύθυνση και ταχύτητα ανέμου", "Characteristic Turbulence Intensity [%] vs wind speed & direction")
        ws.Cells(k - 1, j).Font.Color = RGB(0, 128, 128)
        ws.Cells(k - 1, j).Font.Bold = True
        ws.Cells(k - 1, j).Font.Size = 11
        ws.Rows(k - 1).RowHeight = 20
        ws.Cells(k, j).Value = "m/s"

        sum1 = 0 : cc = 0
        For i = 1 To NT
            For n = MOS To nbin
                If ccc(i, n) >= MinNumOfData Then
                    ' Characteristic TI is mean + 1.0·sdv, weighted by count as before. Example:
                    ' mean 12 and sdv 3 give 15.
                    sum1 = sum1 + (z(i, n, 1) + z(i, n, 2)) * ccc(i, n)
                    cc = cc + ccc(i, n)
                End If
            Next n
        Next i
        If cc > 0 Then sum1 = sum1 / cc
        For i = 1 To NT
            For n = 1 To nbin
                If ccc(i, n) >= MinNumOfData Then ws.Cells(k + n, j + i).Value = z(i, n, 1) + z(i, n, 2)
            Next n
        Next i
        For n = 1 To nbin
            ws.Cells(k + n, j).Value = "'" & Format(Ubin(n), "0") & "-" & IIf(n <> nbin, Format(Ubin(n + 1), "0"), "   ")
            ' Per-bin characteristic value from the same per-bin fields, blank under MinNumOfData.
            ws.Cells(k + n, j + NT + 1).Value = IIf(GRcc(n) >= MinNumOfData, GRMeanVal(n, 1) + GRMeanVal(n, 2), "")
        Next n
        For i = 1 To NT
            ws.Cells(k, j + i).Value = IIf(GR, GRdirs(i), Dirs(i))
            ws.Cells(k + nbin + 1, j + i).Formula = "=iferror(Average(" & IndexToString(k + MOS, j + i) & ":" & IndexToString(k + nbin, j + i) & "),"""")"
            If IsError(ws.Cells(k + nbin + 1, j + i).Value) = True Then ws.Cells(k + nbin + 1, j + i).Value = ""
        Next i
        ws.Cells(k, j + NT + 1).Value = IIf(GR, "μέση τιμή", "mean")
        ws.Cells(k + nbin + 1, j).Value = IIf(GR, "μέση τιμή", "mean")
        ws.Cells(k + nbin + 1, j + NT + 1).Value = sum1
        If GR = True Then
            ws.Cells(k + nbin + 1, j + NT + 1).NoteText("Σταθμισμένη μέση τιμή για U >" & min.ToString & "m/s, αναλογικά με την αριθμό των δεδομένων ανά ταχύτητα και διεύθυνση")
        Else
            ws.Cells(k + nbin + 1, j + NT + 1).NoteText("Weighted mean value, for U >" & min.ToString & "m/s, according to the number of data of each wind speed bin & dir. sector")
        End If
        ws.Range(ws.Cells(k + 1, j + 1), ws.Cells(k + nbin + 1, j + NT + 1)).NumberFormat = "0.0"

        rng = ws.Range(ws.Cells(k, j), ws.Cells(k + nbin + 1, j + NT + 1))
        With rng
            .Font.Size = 8 : .RowHeight = 10.5
            With .Columns(1)
                .Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                .Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlThin
                .HorizontalAlignment = Excel.Constants.xlRight
                .Font.Color = RGB(49, 134, 155)
                .Font.Bold = True
            End With
            .Rows(1).HorizontalAlignment = Excel.Constants.xlCenter
            .Rows(1).Font.Bold = True : .Rows(1).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.White) : .Rows(1).Interior.Color = RGB(0, 128, 128)
            .Borders.LineStyle = Excel.XlLineStyle.xlDouble : .Borders.Weight = Excel.XlBorderWeight.xlThick
            .Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = Excel.XlLineStyle.xlLineStyleNone
            .Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = Excel.XlLineStyle.xlLineStyleNone
            For i = MOS + 3 To nbin Step 4
                .Rows(i).Interior.color = ColorTranslator.ToOle(Drawing.Color.Gainsboro)
                .Rows(i + 1).Interior.color = ColorTranslator.ToOle(Drawing.Color.Gainsboro)
            Next i
            .Columns(NT + 2).Interior.color = ColorTranslator.ToOle(Drawing.Color.Silver) : .Columns(NT + 2).Font.Bold = False
            .Rows(nbin + 2).Interior.color = ColorTranslator.ToOle(Drawing.Color.Silver) : .Rows(nbin + 2).Font.Bold = False : .Rows(nbin + 2).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Black)
            .Cells(nbin + 2, NT + 2).Font.Bold = True : .Cells(1, NT + 2).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Black)
        End With
        rng = Nothing

        ws.Rows(CStr(k + 1) & ":" & CStr(k + MOS - 1)).EntireRow.Hidden = True

        ws.Cells(k + nbin + 2, j + NT + 1).Value = If(GR = True, "Για την αναγραφή, απαιτούνται δεδομένα τουλάχιστον" & Str(MinHoursOfData) & IIf(MinHoursOfData <= 1, " ώρας", " ωρών") & " ανά κελί", "Each cell must contain at least" & Str(MinHoursOfData) & " hour of data to be displayed")
        With ws.Cells(k + nbin + 2, j + NT + 1).Font
            .Color = ColorTranslator.ToOle(Drawing.Color.Silver) : .Bold = False : .Size = 8
        End With
        ws.Cells(k + nbin + 2, j + NT + 1).HorizontalAlignment = Excel.Constants.xlRight

        ws.Cells(k + nbin + 2, j).Value = If(GR = True, "Τα διαστήματα ταχυτήτων αφορούν το ύψος των" & Str(Hagl(RefInstr(1))) & "μ.", "Wind speed bins refer to" & Str(Hagl(RefInstr(1))) & "m height")
        With ws.Cells(k + nbin + 2, j).Font
            .Color = ColorTranslator.ToOle(Drawing.Color.Silver) : .Bold = False : .Size = 8
        End With

        ' Footnote naming the 1.00·σ formula used for this table.
        ws.Cells(k + nbin + 3, j).Value = If(GR = True, "IEC61400-1 edition 2: Characteristic TI = AverageΤΙ + 1.00*σΤΙ (value not exceeded by 84% of the data)", "IEC61400-1 edition 2: Characteristic TI = AverageΤΙ + 1.00*σΤΙ (value not exceeded by 84% of the data)")
        With ws.Cells(k + nbin + 3, j).Font
            .Color = ColorTranslator.ToOle(Drawing.Color.Silver) : .Bold = False : .Size = 8
        End With

        ' The hub-height tables and chart are produced only when zz(59) equals 1. Otherwise the
        ' sheet ends with the three reference-height tables.
        If zz(59) = 1 Then
            ' Erase followed by ReDim with the same bounds gives zeroed arrays of the same shape
            ' before the hub file is read into them.
            Erase z, ccc, GRMeanVal, GRcc, NTMeanVal, NTcc, uuu

            ReDim z(NT, nbin, 5), ccc(NT, nbin), GRMeanVal(nbin, 5), GRcc(nbin), NTMeanVal(NT, 5), NTcc(NT), uuu(nbin)

            ' Hub-height statistics in exactly the layout of TI_bin_stats.txt.
            FileOpen(1, "TIhub_bin_stats.txt", OpenMode.Input)
            For i = 1 To NT
                For n = 1 To nbin
                    line = LineInput(1)
                    z(i, n, 1) = Val(Mid(line, 1, 10))
                    z(i, n, 2) = Val(Mid(line, 11, 10))
                    ccc(i, n) = Val(Mid(line, 21, 10))
                Next n
            Next i
            For n = 1 To nbin
                line = LineInput(1)
                uuu(n) = Val(Mid(line, 1, 10))
                GRMeanVal(n, 1) = Val(Mid(line, 11, 10))
                GRMeanVal(n, 2) = Val(Mid(line, 21, 10))
                GRcc(n) = Val(Mid(line, 31, 10))
            Next n
            For i = 1 To NT
                line = LineInput(1)
                NTMeanVal(i, 1) = Val(Mid(line, 1, 10))
                NTMeanVal(i, 2) = Val(Mid(line, 11, 10))
                NTcc(i) = Val(Mid(line, 21, 10))
            Next i
            FileClose(1)
            If EraseFiles = True Then Call Kill("TIhub_bin_stats.txt")

            ' Continues below the characteristic table, whose last note row is k + nbin + 3, so
            ' the same nbin + 6 step leaves two blank rows.
            j = 1 : k = k + nbin + 6
            i = 1
            Do While Ubin(i) < min
                i = i + 1
            Loop
            MOS = i

            ' The title includes HubHeight, and OliveDrab replaces the teal used above, setting
            ' the hub tables apart.
            ws.Cells(k - 1, j).Value = If(GR = True, "Μέση Ένταση τύρβης [%] στα" & Str(HubHeight) & "μ ανά διεύθυνση και ταχύτητα ανέμου", "Average Turbulence Intensity [%] at" & Str(HubHeight) & "m vs wind speed & direction")
            ws.Cells(k - 1, j).Font.Color = ColorTranslator.ToOle(Drawing.Color.OliveDrab)
            ws.Cells(k - 1, j).Font.Bold = True
            ws.Cells(k - 1, j).Font.Size = 11
            ws.Rows(k - 1).RowHeight = 20
            ws.Cells(k, j).Value = "m/s"

            sum1 = 0 : sum2 = 0 : cc = 0
            For i = 1 To NT
                For n = MOS To nbin
                    If ccc(i, n) >= MinNumOfData Then
                        sum1 = sum1 + z(i, n, 1) * ccc(i, n)
                        sum2 = sum2 + z(i, n, 2) * ccc(i, n)
                        cc = cc + ccc(i, n)
                    End If
                Next n
            Next i
            If cc > 0 Then
                sum1 = sum1 / cc
                sum2 = sum2 / cc
            End If
            For i = 1 To NT
                For n = 1 To nbin
                    If ccc(i, n) >= MinNumOfData Then ws.Cells(k + n, j + i).Value = z(i, n, 1)
                Next n
            Next i
            For n = 1 To nbin
                ws.Cells(k + n, j).Value = "'" & Format(Ubin(n), "0") & "-" & IIf(n <> nbin, Format(Ubin(n + 1), "0"), "   ")
                ws.Cells(k + n, j + NT + 1).Value = IIf(GRcc(n) >= MinNumOfData, GRMeanVal(n, 1), "")
                ws.Cells(k + n, j + NT + 2).Value = IIf(GRcc(n) >= MinNumOfData, GRMeanVal(n, 2), "")
            Next n
            For i = 1 To NT
                ws.Cells(k, j + i).Value = IIf(GR, GRdirs(i), Dirs(i))
                ws.Cells(k + nbin + 1, j + i).Formula = "=iferror(Average(" & IndexToString(k + MOS, j + i) & ":" & IndexToString(k + nbin, j + i) & "),"""")"
                If IsError(ws.Cells(k + nbin + 1, j + i).Value) = True Then ws.Cells(k + nbin + 1, j + i).Value = ""
                ' As in the first table, the sector sdv is written only where the sector's average
                ' cell is non-blank.
                If Trim(ws.Cells(k + nbin + 1, j + i).Value) <> "" Then ws.Cells(k + nbin + 2, j + i).Value = IIf(NTcc(i) >= MinNumOfData, NTMeanVal(i, 2), "")
            Next i
            ws.Cells(k, j + NT + 1).Value = IIf(GR, "μέση τιμή", "mean")
            ws.Cells(k + nbin + 1, j).Value = IIf(GR, "μέση τιμή", "mean")
            ws.Cells(k, j + NT + 2).Value = IIf(GR, "τυπική απόκλιση", "sdv")
            ws.Cells(k + nbin + 2, j).Value = IIf(GR, "τυπική απόκλιση", "sdv")
            ws.Cells(k + nbin + 1, j + NT + 1).Value = sum1
            ws.Cells(k + nbin + 2, j + NT + 2).Value = sum2
            If GR = True Then
                ws.Cells(k + nbin + 1, j + NT + 1).NoteText("Σταθμισμένη μέση τιμή για U >" & min.ToString & "m/s, αναλογικά με την αριθμό των δεδομένων ανά ταχύτητα και διεύθυνση")
                ws.Cells(k + nbin + 2, j + NT + 2).NoteText("Σταθμισμένη μέση τιμή για U >" & min.ToString & "m/s, αναλογικά με την αριθμό των δεδομένων ανά ταχύτητα και διεύθυνση")
            Else
                ws.Cells(k + nbin + 1, j + NT + 1).NoteText("Weighted mean value, for U >" & min.ToString & "m/s, according to the number of data of each wind speed bin & dir. sector")
                ws.Cells(k + nbin + 2, j + NT + 2).NoteText("Weighted mean value, for U >" & min.ToString & "m/s, according to the number of data of each wind speed bin & dir. sector")
            End If
            ' The formatting and note placement below mirror the first table, with olive header
            ' and label colors.
            ws.Range(ws.Cells(k + 1, j + 1), ws.Cells(k + nbin + 2, j + NT + 2)).NumberFormat = "0.0"

            rng = ws.Range(ws.Cells(k, j), ws.Cells(k + nbin + 2, j + NT + 2))
            With rng
                .Font.Size = 8 : .RowHeight = 10.5
                With .Columns(1)
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlThin
                    .HorizontalAlignment = Excel.Constants.xlRight
                    .Font.Color = ColorTranslator.ToOle(Drawing.Color.OliveDrab)
                    .Font.Bold = True
                End With
                .Rows(1).HorizontalAlignment = Excel.Constants.xlCenter
                .Rows(1).Font.Bold = True : .Rows(1).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.White) : .Rows(1).Interior.Color = ColorTranslator.ToOle(Drawing.Color.OliveDrab)
                .Borders.LineStyle = Excel.XlLineStyle.xlDouble : .Borders.Weight = Excel.XlBorderWeight.xlThick
                .Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = Excel.XlLineStyle.xlLineStyleNone
                .Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = Excel.XlLineStyle.xlLineStyleNone
                For i = MOS + 3 To nbin Step 4
                    .Rows(i).Interior.color = ColorTranslator.ToOle(Drawing.Color.Gainsboro)
                    .Rows(i + 1).Interior.color = ColorTranslator.ToOle(Drawing.Color.Gainsboro)
                Next i
                .Columns(NT + 2).Interior.color = ColorTranslator.ToOle(Drawing.Color.Silver) : .Columns(NT + 2).Font.Bold = True
                .Columns(NT + 3).Interior.color = ColorTranslator.ToOle(Drawing.Color.Silver) : .Columns(NT + 3).Font.Bold = False
                .Rows(nbin + 2).Interior.color = ColorTranslator.ToOle(Drawing.Color.Silver) : .Rows(nbin + 2).Font.Bold = True : .Rows(nbin + 2).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Black)
                .Rows(nbin + 3).Interior.color = ColorTranslator.ToOle(Drawing.Color.Silver) : .Rows(nbin + 3).Font.Bold = False : .Rows(nbin + 3).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Black)
                .Cells(nbin + 2, NT + 2).Font.Bold = True : .Cells(1, NT + 2).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Black)
                .Cells(nbin + 3, NT + 3).Font.Bold = True : .Cells(1, NT + 3).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Black)
            End With
            rng = Nothing

            ws.Rows(CStr(k + 1) & ":" & CStr(k + MOS - 1)).EntireRow.Hidden = True

            ws.Cells(k + nbin + 3, j + NT + 2).Value = If(GR = True, "Για την αναγραφή, απαιτούνται δεδομένα τουλάχιστον" & Str(MinHoursOfData) & IIf(MinHoursOfData <= 1, " ώρας", " ωρών") & " ανά κελί", "Each cell must contain at least" & Str(MinHoursOfData) & " hour of data to be displayed")
            With ws.Cells(k + nbin + 3, j + NT + 2).Font
                .Color = ColorTranslator.ToOle(Drawing.Color.Silver) : .Bold = False : .Size = 8
            End With
            ws.Cells(k + nbin + 3, j + NT + 2).HorizontalAlignment = Excel.Constants.xlRight

            ' Bins here are labelled as referring to HubHeight instead of the reference instrument
            ' height.
            ws.Cells(k + nbin + 3, j).Value = If(GR = True, "Τα διαστήματα ταχυτήτων αφορούν το ύψος των" & Str(HubHeight) & "μ.", "Wind speed bins refer to" & Str(HubHeight) & "m height")
            With ws.Cells(k + nbin + 3, j).Font
                .Color = ColorTranslator.ToOle(Drawing.Color.Silver) : .Bold = False : .Size = 8
            End With

            j = 1 : k = k + nbin + 6
            i = 1
            Do While Ubin(i) < min
                i = i + 1
            Loop
            MOS = i

            ws.Cells(k - 1, j).Value = If(GR = True, "Αντιπροσωπευτική Ένταση τύρβης [%] στα" & Str(HubHeight) & "μ ανά διεύθυνση και ταχύτητα ανέμου", "Representative Turbulence Intensity [%] at" & Str(HubHeight) & "m vs wind speed & direction")
            ws.Cells(k - 1, j).Font.Color = ColorTranslator.ToOle(Drawing.Color.OliveDrab)
            ws.Cells(k - 1, j).Font.Bold = True
            ws.Cells(k - 1, j).Font.Size = 11
            ws.Rows(k - 1).RowHeight = 20
            ws.Cells(k, j).Value = "m/s"

            sum1 = 0 : sum2 = 0 : cc = 0
            For i = 1 To NT
                For n = MOS To nbin
                    If ccc(i, n) >= MinNumOfData Then
                        sum1 = sum1 + (z(i, n, 1) + 1.28 * z(i, n, 2)) * ccc(i, n)
                        cc = cc + ccc(i, n)
                    End If
                Next n
            Next i
            If cc > 0 Then sum1 = sum1 / cc
            For i = 1 To NT
                For n = 1 To nbin
                    If ccc(i, n) >= MinNumOfData Then ws.Cells(k + n, j + i).Value = z(i, n, 1) + 1.28 * z(i, n, 2)
                Next n
            Next i
            For n = 1 To nbin
                ws.Cells(k + n, j).Value = "'" & Format(Ubin(n), "0") & "-" & IIf(n <> nbin, Format(Ubin(n + 1), "0"), "   ")
                ws.Cells(k + n, j + NT + 1).Value = IIf(GRcc(n) >= MinNumOfData, GRMeanVal(n, 1) + 1.28 * GRMeanVal(n, 2), "")
            Next n

            Select Case NT
                Case 16 To 64
                    topp = 18
                Case 12
                    topp = 15
                Case 4 To 8
                    topp = 14
            End Select
            ' s4 and s5 are reassigned to this hub table, so the chart built below reads the hub
            ' class table and hub data column.
            s4 = k : s5 = j + NT + topp
            ws.Cells(s4, s5).Value = "BinAve"
            ws.Cells(s4, s5 + 1).Value = "A+"
            ws.Cells(s4, s5 + 2).Value = "A"
            ws.Cells(s4, s5 + 3).Value = "B"
            ws.Cells(s4, s5 + 4).Value = "C"
            ws.Range(ws.Cells(s4, s5), ws.Cells(s4, s5 + 4)).HorizontalAlignment = Excel.Constants.xlRight

            For n = 1 To nbin
                If GRcc(n) > 0 Then
                    ws.Cells(s4 + n, s5).Value = uuu(n)
                    ws.Cells(s4 + n, s5 + 1).Formula = "=0.18 * (0.75 + 5.6/" & IndexToString(s4 + n, s5) & ") * 100"
                    ws.Cells(s4 + n, s5 + 2).Formula = "=0.16 * (0.75 + 5.6/" & IndexToString(s4 + n, s5) & ") * 100"
                    ws.Cells(s4 + n, s5 + 3).Formula = "=0.14 * (0.75 + 5.6/" & IndexToString(s4 + n, s5) & ") * 100"
                    ws.Cells(s4 + n, s5 + 4).Formula = "=0.12 * (0.75 + 5.6/" & IndexToString(s4 + n, s5) & ") * 100"
                End If
            Next n

            For i = 1 To NT
                ws.Cells(k, j + i).Value = IIf(GR, GRdirs(i), Dirs(i))
                ws.Cells(k + nbin + 1, j + i).Formula = "=iferror(Average(" & IndexToString(k + MOS, j + i) & ":" & IndexToString(k + nbin, j + i) & "),"""")"
                If IsError(ws.Cells(k + nbin + 1, j + i).Value) = True Then ws.Cells(k + nbin + 1, j + i).Value = ""
            Next i
            ws.Cells(k, j + NT + 1).Value = IIf(GR, "μέση τιμή", "mean")
            ws.Cells(k + nbin + 1, j).Value = IIf(GR, "μέση τιμή", "mean")
            ws.Cells(k + nbin + 1, j + NT + 1).Value = sum1
            If GR = True Then
                ws.Cells(k + nbin + 1, j + NT + 1).NoteText("Σταθμισμένη μέση τιμή για U >" & min.ToString & "m/s, αναλογικά με την αριθμό των δεδομένων ανά ταχύτητα και διεύθυνση")
            Else
                ws.Cells(k + nbin + 1, j + NT + 1).NoteText("Weighted mean value, for U >" & min.ToString & "m/s, according to the number of data of each wind speed bin & dir. sector")
            End If
            ' Number format for the hub representative table's data, mean row and mean column.
            ws.Range(ws.Cells(k + 1, j + 1), ws.Cells(k + nbin + 2, j + NT + 1)).NumberFormat = "0.0"

            rng = ws.Range(ws.Cells(k, j), ws.Cells(k + nbin + 1, j + NT + 1))
            With rng
                .Font.Size = 8 : .RowHeight = 10.5
                With .Columns(1)
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlThin
                    .HorizontalAlignment = Excel.Constants.xlRight
                    .Font.Color = ColorTranslator.ToOle(Drawing.Color.OliveDrab)
                    .Font.Bold = True
                End With
                .Rows(1).HorizontalAlignment = Excel.Constants.xlCenter
                .Rows(1).Font.Bold = True : .Rows(1).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.White) : .Rows(1).Interior.Color = ColorTranslator.ToOle(Drawing.Color.OliveDrab)
                .Borders.LineStyle = Excel.XlLineStyle.xlDouble : .Borders.Weight = Excel.XlBorderWeight.xlThick
                .Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = Excel.XlLineStyle.xlLineStyleNone
                .Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = Excel.XlLineStyle.xlLineStyleNone
                For i = MOS + 3 To nbin Step 4
                    .Rows(i).Interior.color = ColorTranslator.ToOle(Drawing.Color.Gainsboro)
                    .Rows(i + 1).Interior.color = ColorTranslator.ToOle(Drawing.Color.Gainsboro)
                Next i
                .Columns(NT + 2).Interior.color = ColorTranslator.ToOle(Drawing.Color.Silver) : .Columns(NT + 2).Font.Bold = True
                .Rows(nbin + 2).Interior.color = ColorTranslator.ToOle(Drawing.Color.Silver) : .Rows(nbin + 2).Font.Bold = True : .Rows(nbin + 2).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Black)
                .Cells(nbin + 2, NT + 2).Font.Bold = True : .Cells(1, NT + 2).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Black)
            End With
            rng = Nothing

            ' Hides the hub representative table's bins below min, as in the tables above.
            ws.Rows(CStr(k + 1) & ":" & CStr(k + MOS - 1)).EntireRow.Hidden = True

            ws.Cells(k + nbin + 2, j + NT + 1).Value = If(GR = True, "Για την αναγραφή, απαιτούνται δεδομένα τουλάχιστον" & Str(MinHoursOfData) & IIf(MinHoursOfData <= 1, " ώρας", " ωρών") & " ανά κελί", "Each cell must contain at least" & Str(MinHoursOfData) & " hour of data to be displayed")
            With ws.Cells(k + nbin + 2, j + NT + 1).Font
                .Color = ColorTranslator.ToOle(Drawing.Color.Silver) : .Bold = False : .Size = 8
            End With
            ws.Cells(k + nbin + 2, j + NT + 1).HorizontalAlignment = Excel.Constants.xlRight

            ws.Cells(k + nbin + 2, j).Value = If(GR = True, "Τα διαστήματα ταχυτήτων αφορούν το ύψος των" & Str(HubHeight) & "μ.", "Wind speed bins refer to" & Str(HubHeight) & "m height")
            With ws.Cells(k + nbin + 2, j).Font
                .Color = ColorTranslator.ToOle(Drawing.Color.Silver) : .Bold = False : .Size = 8
            End With

            ' Footnote naming the 1.28·σ formula for the hub representative table.
            ws.Cells(k + nbin + 3, j).Value = If(GR = True, "IEC61400-1 edition 3: Representative TI = AverageΤΙ + 1.28*σΤΙ (value not exceeded by 90% of the data)", "IEC61400-1 edition 3: Representative TI = AverageΤΙ + 1.28*σΤΙ (value not exceeded by 90% of the data)")
            With ws.Cells(k + nbin + 3, j).Font
                .Color = ColorTranslator.ToOle(Drawing.Color.Silver) : .Bold = False : .Size = 8
            End With

#Region "Create Line chart for the Hub height"
            ' Same chart layout as the reference-height chart, anchored at this table's header row
            ' with the hub height in its title.
            cht = Nothing
            cht = oxl.Sheets("TI").ChartObjects.Add(20, 20, 360, 240)
            cht.top = ws2.Cells(s4, j + NT + 3).top
            cht.left = ws2.Cells(s4, j + NT + 3).left
            With cht.Chart
                .SeriesCollection.NewSeries
                .SeriesCollection.NewSeries
                .SeriesCollection.NewSeries
                .SeriesCollection.NewSeries
                .SeriesCollection.NewSeries
                .HasTitle = True
                With .ChartTitle
                    .Font.Size = 11
                    .Text = If(GR = True, "Κλάση Α/Γ κατά IEC 61400-1 Ed.4   (ύψος=" & Str(HubHeight) & "μ)", "IEC 61400-1 Ed.4: WT classes, Hub height=" & Str(HubHeight) & "m")
                End With
                .ChartArea.Border.LineStyle = Excel.XlLineStyle.xlLineStyleNone
                .ChartArea.AutoScaleFont = False
                Dim ChH, ChW As Double
                ChH = .ChartArea.Height : ChW = .ChartArea.Width
                With .PlotArea
                    .Interior.color = ColorTranslator.ToOle(Drawing.Color.Gainsboro)
                    .Top = 0.05 * ChH
                    .Left = 0.05 * ChW
                    .Width = 0.9 * ChW
                    .Height = 0.9 * ChH
                End With
                .DisplayBlanksAs = Excel.XlDisplayBlanksAs.xlNotPlotted
                With .SeriesCollection(1)
                    .name = "Class A+"
                    .ChartType = Excel.XlChartType.xlXYScatterLinesNoMarkers
                    With .Border
                        .Color = ColorTranslator.ToOle(Drawing.Color.Brown)
                        .Weight = -4138
                        .LineStyle = 1
                    End With
                    .Values = "TI!" & NR(s4 + 1, s5 + 1, s4 + nbin, s5 + 1)
                    .XValues = "TI!" & NR(s4 + 1, s5, s4 + nbin, s5)
                End With
                With .SeriesCollection(2)
                    .name = "Class A"
                    .ChartType = Excel.XlChartType.xlXYScatterLinesNoMarkers
                    With .Border
                        .Color = ColorTranslator.ToOle(Drawing.Color.Salmon)
                        .Weight = -4138
                        .LineStyle = 1
                    End With
                    .Values = "TI!" & NR(s4 + 1, s5 + 2, s4 + nbin, s5 + 2)
                    .XValues = "TI!" & NR(s4 + 1, s5, s4 + nbin, s5)
                End With
                With .SeriesCollection(3)
                    .name = "Class B"
                    .ChartType = Excel.XlChartType.xlXYScatterLinesNoMarkers
                    With .Border
                        .Color = ColorTranslator.ToOle(Drawing.Color.DodgerBlue)
                        .Weight = -4138
                        .LineStyle = 1
                    End With
                    .Values = "TI!" & NR(s4 + 1, s5 + 3, s4 + nbin, s5 + 3)
                    .XValues = "TI!" & NR(s4 + 1, s5, s4 + nbin, s5)
                End With
                With .SeriesCollection(4)
                    .name = "Class C"
                    .ChartType = Excel.XlChartType.xlXYScatterLinesNoMarkers
                    With .Border
                        .Color = ColorTranslator.ToOle(Drawing.Color.ForestGreen)
                        .Weight = -4138
                        .LineStyle = 1
                    End With
                    .Values = "TI!" & NR(s4 + 1, s5 + 4, s4 + nbin, s5 + 4)
                    .XValues = "TI!" & NR(s4 + 1, s5, s4 + nbin, s5)
                End With
                With .SeriesCollection(5)
                    .name = "Data"
                    .ChartType = Excel.XlChartType.xlXYScatter
                    .MarkerSize = 7
                    .MarkerStyle = Excel.XlMarkerStyle.xlMarkerStyleCircle
                    .MarkerBackgroundColor = ColorTranslator.ToOle(System.Drawing.Color.White)
                    .MarkerForegroundColor = ColorTranslator.ToOle(System.Drawing.Color.Blue)
                    .Border.LineStyle = -4142
                    .Values = "TI!" & NR(k + 1, j + NT + 1, k + nbin, j + NT + 1)
                    .XValues = "TI!" & NR(s4 + 1, s5, s4 + nbin, s5)
                End With
                With .Axes(1)
                    .HasTitle = True
                    .CrossesAt = 0 : .MajorUnit = 2 : .MinorUnit = 1
                    .MinimumScale = 4
                    With .AxisTitle
                        .Caption = If(GR, "Ταχύτητα ανέμου  [m/s]", "Wind Speed  [m/s]")
                        .VerticalAlignment = Excel.XlVAlign.xlVAlignBottom
                        With .Font
                            .Size = 11
                        End With
                    End With
                    With .TickLabels
                        .NumberFormat = "0"
                    End With
                    .HasMajorGridlines = True
                    With .MajorGridlines.Border
                        .Color = ColorTranslator.ToOle(Drawing.Color.White)
                    End With
                    .HasMinorGridlines = False
                End With
                With .Axes(2)
                    .HasTitle = True
                    .CrossesAt = 0
                    .MinimumScale = 0
                    With .AxisTitle
                        .Caption = If(GR, "rTI  [%]", "rTI  [%]")
                        With .Font
                            .Size = 11
                        End With
                    End With
                    With .TickLabels
                        .NumberFormat = "0"
                    End With
                    .HasMajorGridlines = True
                    With .MajorGridlines.Border
                        .Color = ColorTranslator.ToOle(Drawing.Color.White)
                        .LineStyle = 1
                    End With
                End With
                .HasLegend = True
                With .legend
                    .Position = Excel.XlLegendPosition.xlLegendPositionCorner
                    .height = 62
                    .Font.Size = 10
                    .Interior.color = ColorTranslator.ToOle(Drawing.Color.WhiteSmoke)
                End With
            End With
#End Region
        End If
        ' Array storage is released before the 3D chart update, which reads only sheet cells.
        ws = Nothing
        Erase z, ccc, GRMeanVal, GRcc, NTMeanVal, NTcc

        oxl.StatusBar = "Preparing Tables & 3D Sheet..."
        wsGR = oxl.ActiveWorkbook.Worksheets("TI")
        ' Restores the first table's anchor and MOS, so the 3D chart is fed from the average TI at
        ' reference height, not from whichever table was written last.
        j = s1 : k = s2 : MOS = s3

#Region "Create xyz chart for TI (3D Sheet)"
        ' Fails unless the workbook has a sheet "3D" holding a chart object named "Chart 1".
        With oxl.Worksheets("3D").ChartObjects("Chart 1").Chart
            With .SeriesCollection
                cc = .Count
            End With
            ' Series are deleted from the highest index down, since each Delete renumbers the
            ' remaining series and a forward loop would run past the shrinking count.
            For ns = cc To 1 Step -1
                .SeriesCollection(ns).Delete()
            Next ns
            ' One series per sector, named from that sector's header cell. The x values are the
            ' bin label column and the y values the sector's column, over visible rows k + MOS to
            ' k + nbin only.
            For i = 1 To NT
                .SeriesCollection.NewSeries
                With .SeriesCollection(i)
                    .Interior.Color = RGB(255, 128, 128)
                    .Border.Color = RGB(51, 51, 51)
                    .Name = wsGR.Cells(k, j + i).Value
                    .XValues = "TI!" & NR(k + MOS, j, k + nbin, j)
                    .Values = "TI!" & NR(k + MOS, j + i, k + nbin, j + i)
                End With
            Next i
            .ChartTitle.Text = IIf(GR, "Ένταση τύρβης (%) ανά διεύθυνση και ταχύτητα ανέμου", "Turbulence Intensity (%) vs Wind Speed & Wind Direction")
        End With
#End Region

        ' Leaves the weighted-mean cell of the first table selected on the TI sheet.
        ws2.Cells(s2 + nbin + 1, s1 + NT + 1).Activate()
        ' Clears the worksheet and chart references held by this routine.
        ws = Nothing
        ws2 = Nothing
        wsGR = Nothing
        cht = Nothing
    End Sub

End Module
