' Builds the "Shear" worksheet of the active Excel workbook from wind statistics held in
' module-level arrays and in the text files Uhub_d.txt, PowerLaw.txt, TurbHigh.txt and rose.bar.
' Prep_Shear removes any old sheet and reads the hub-height file. It then writes formatted tables
' down the sheet: speed statistics, shear exponent per speed bin and direction, power-law fit
' percentages, mean and max speed, turbulence intensity, data distribution, Weibull parameters and
' speed-up ratio. Each table's top row is derived from the previous one through rStart, so
' resizing one table shifts every table below it. A closing chart compares measured mean speeds
' with a power-law profile.
Partial Module Prep_Sheets

    Public Sub Prep_Shear()
        ' ReadInstr(1) gates the whole routine: when it is False nothing on the workbook is
        ' touched, not even an existing Shear sheet.
        If ReadInstr(1) = False Then Exit Sub

        'Delete shear sheet if exists
        Dim i As Integer = 0
        ' The counter is 1-based like the Worksheets collection, so it is incremented before use.
        ' Excel sheet names are unique, so at most one sheet can match.
        While i < oxl.ActiveWorkbook.Worksheets.Count
            i = i + 1
            If oxl.ActiveWorkbook.Worksheets(i).Name = "Shear" Then
                oxl.ActiveWorkbook.Worksheets(i).Activate()
                ' Alerts are switched off only around Delete so Excel does not stop to ask for
                ' confirmation, and restored right after so later prompts still appear.
                oxl.DisplayAlerts = False
                oxl.ActiveWorkbook.Worksheets(i).Delete()
                oxl.DisplayAlerts = True
            End If
        End While
        ' With a single instrument the old sheet is removed but no new one is built, so the
        ' workbook never keeps shear results from an earlier run.
        If nInstr(1) = 1 Then Exit Sub

        'Active sheet for charting
        Dim WORK As Excel.Worksheet = oxl.ActiveWorkbook.Worksheets.Add
        ' The fixed name matters: the deletion loop above, the chart code and the chart series
        ' references all find this sheet by the text "Shear".
        WORK.Name = "Shear"
        ' The Move needs a sheet named "Tables" to exist; the Worksheets lookup raises an error
        ' otherwise.
        WORK.Move(After:=oxl.ActiveWorkbook.Worksheets("Tables"))
        WORK.Activate()
        ' Gridlines are hidden because every table draws its own borders and fills.
        oxl.ActiveWindow.DisplayGridlines = False

        oxl.StatusBar = "Reading Hub height calculated values..."

        Dim j As Integer, v As Integer
        Dim cStart As Long, rStart As Long
        Dim qS_U_ALL As Double, qS_Ugust_ALL As Double, qSU_bin As Double
        ' Direction index j must stay within 64 and height index v within 12, or an index error is
        ' raised. Only slots 1 and 4 are filled; the mean and max table later shows slot 1 as
        ' "Ave" and slot 4 as "Max".
        Dim qUstat(5, 64) As Single, qN(64) As Integer
        ' Uhub_d.txt is read strictly in three consecutive sections, so the loops must keep this
        ' order: NT lines for the hub height per direction, then NT lines for each of ni heights,
        ' then nbin lines per wind speed bin. Every line is fixed-width: characters 9-16 hold a
        ' count and the value fields start at 17, 29 or 53.
        FileOpen(1, "Uhub_d.txt", OpenMode.Input)
        For j = 1 To NT
            ligne = LineInput(1)
            qN(j) = Val(Mid(ligne, 9, 8))  'The Number of data used for the Calculations at hub height, for each Direction
            qUstat(1, j) = Val(Mid(ligne, 17, 12))
            ' Characters 53-64 go into slot 4; in the direction sections, characters 29-52 are not
            ' used here.
            qUstat(4, j) = Val(Mid(ligne, 53, 12))
        Next
        Dim Ustat(5, 12, 64) As Single, qN_U(12, 64) As Integer
        ' Same field layout as the hub section, one block of NT lines per height, read in height
        ' order.
        For v = 1 To ni   'sorting per height
            For j = 1 To NT
                ligne = LineInput(1)
                qN_U(v, j) = Val(Mid(ligne, 9, 8))
                Ustat(1, v, j) = Val(Mid(ligne, 17, 12))
                Ustat(4, v, j) = Val(Mid(ligne, 53, 12))
            Next
        Next
        Dim SL_wbl(nbin) As Single, CONS_wbl(nbin) As Single, Nwbl(nbin) As Integer
        ' Each bin line gives a count and two values; the speed-up table later shows CONS_wbl
        ' divided by SL_wbl for bins whose count reaches MinNumOfData.
        For i = 1 To nbin
            ligne = LineInput(1)
            Nwbl(i) = Val(Mid(ligne, 9, 8))
            SL_wbl(i) = Val(Mid(ligne, 17, 12))
            CONS_wbl(i) = Val(Mid(ligne, 29, 12))
        Next
        FileClose(1)
        ' The file is deleted only after FileClose; with EraseFiles set, a rerun needs the earlier
        ' step to write it again.
        If EraseFiles = True Then Kill("Uhub_d.txt")
        ' The zz entries are addressed as index minus one. These two fill the hub-height row:
        ' qS_U_ALL as its mean, qS_Ugust_ALL in its Max column, and both again in the "All Dirs"
        ' cells of the mean and max table.
        qS_U_ALL = zz(142 - 1)
        qS_Ugust_ALL = zz(201 - 1)

        oxl.StatusBar = "Preparing 1st Table with the Stat. values / anemometer..."

        'For Uhub_d.txt
        Dim Umean(nInstr(1)) As Double
        With WORK
            .Columns.ColumnWidth = 5.1
            ' The statistics table starts at K11, with its title one row above.
            cStart = 11 : rStart = 11
            With .Cells(rStart - 1, cStart)
                .Font.Bold = True
                .Font.Color = RGB(0, 128, 128)
                If GR = False Then .Value = "Wind Speed Statistics" Else .Value = "Στατιστικές τιμές ταχύτητας ανέμου"
            End With
            ' The range spans a header row, one row per instrument and one hub-height row, plus a
            ' fifth column for the measured/calculated notes.
            rng = .Range(.Cells(rStart, cStart), .Cells(rStart + nInstr(1) + 1, cStart + 4))
            With rng
                If GR = False Then
                    .Cells(1, 1).Value = "Height"
                    .Cells(1, 2).Value = "Mean"
                    ' TimeStep is divided by 60 for the minutes label; for example, 600 gives "Max
                    ' (10min ave)".
                    .Cells(1, 3).Value = "Max (" & Format(TimeStep / 60, "#") & "min ave)"
                    ' Characters(5) starts at the "(", so the rest of the header is set to normal
                    ' weight and only "Max" keeps the bold style.
                    .Cells(1, 3).Characters(5).Font.Bold = False
                    .Cells(1, 4).Value = "Max. Gust"
                Else
                    .Cells(1, 1).Value = "Ύψος"
                    .Cells(1, 2).Value = "Μέση τιμή"
                    .Cells(1, 3).Value = "Μέγιστη (μ.ο. " & Format(TimeStep / 60, "#") & "min)"
                    ' In the Greek header, position 8 is the space after the first word, which
                    ' gives the same split as in the English header.
                    .Cells(1, 3).Characters(8).Font.Bold = False
                    .Cells(1, 4).Value = "Ριπή"
                End If

                ' Row 1+i of the range belongs to instrument i; q12y slot 1 is written as the mean
                ' and slot 4 as the max, matching the header columns.
                For i = 1 To nInstr(1)
                    .Cells(1 + i, 1).Value = Hagl(i)
                    .Cells(1 + i, 2).Value = q12y(qU, i, 1)
                    .Cells(1 + i, 3).Value = q12y(qU, i, 4)
                    ' The gust column is filled only when instrument type 6 is read; otherwise it
                    ' stays blank.
                    If ReadInstr(6) = True Then .Cells(1 + i, 4).Value = q12y(qUgust, i, 4)
                    Umean(i) = q12y(qU, i, 1)
                Next
                ' Row nInstr(1)+2 of the range is the hub-height row. Its values come from zz
                ' rather than from an instrument, hence the gray font and the "(calculated)" note.
                .Cells(nInstr(1) + 2, 1).Value = HubHeight
                .Cells(nInstr(1) + 2, 1).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Gray)
                .Cells(nInstr(1) + 2, 2).Value = qS_U_ALL
                .Cells(nInstr(1) + 2, 2).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Gray)
                .Cells(nInstr(1) + 2, 3).Value = qS_Ugust_ALL
                .Cells(nInstr(1) + 2, 3).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Gray)
                ' Cell (2,5) sits beside the first instrument row, so one "(measured)" note covers
                ' all measured rows.
                .Cells(2, 5).Value = IIf(GR = False, "   (measured)", "   (μετρήσεις)")
                .Cells(2, 5).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Gray)
                .Cells(2, 5).Font.Size = 8
                .Cells(nInstr(1) + 2, 5).Value = IIf(GR = False, "   (calculated)", "   (εκτίμηση)")
                .Cells(nInstr(1) + 2, 5).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Gray)
                .Cells(nInstr(1) + 2, 5).Font.Size = 8
                ' Columns(n) is relative to the range, so only this table's three value columns
                ' get two decimals, not whole sheet columns.
                .Columns(2).NumberFormat = "0.00"
                .Columns(3).NumberFormat = "0.00"
                .Columns(4).NumberFormat = "0.00"
            End With
            ' This range drops the note column, so the fills and borders below cover only the four
            ' table columns.
            rng = .Range(.Cells(rStart, cStart), .Cells(rStart + nInstr(1) + 1, cStart + 3))
            With rng
                With .Columns(1)
                    .Font.Bold = True
                    .Interior.color = ColorTranslator.ToOle(System.Drawing.Color.Gainsboro)
                    .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                End With
                With .Rows(1)
                    .Font.Bold = True
                    .Font.Size = 8
                    .Font.Color = ColorTranslator.ToOle(System.Drawing.Color.White)
                    .WrapText = True
                    .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                    .VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                    .Interior.Color = RGB(0, 128, 128)
                    .RowHeight = 36
                End With
                ' The numbers match the named Excel constants used in the later tables. They draw
                ' a double, thick border around and inside the range, then remove the inside
                ' horizontal (12) and inside vertical (11) lines, which leaves only the outline.
                .Borders.LineStyle = -4119
                .Borders.Weight = 4
                .Borders(12).LineStyle = -4142
                .Borders(11).LineStyle = -4142
            End With
            ' Because this range ends at the last instrument row, its medium bottom edge (index 9)
            ' separates measured rows from the hub-height row.
            rng = .Range(.Cells(rStart, cStart), .Cells(rStart + nInstr(1), cStart + 3))
            With rng.Borders(9)
                .LineStyle = 1
                .Weight = -4138
            End With

            ' From here on, every table is placed by setting cStart and rStart. Each new rStart is
            ' derived from the previous table's rStart, so the tables never overlap.
            oxl.StatusBar = "Preparing the wind shear table..."

            ' Umin is a wind speed threshold in m/s. The loop stops at the first bin whose lower
            ' edge Ubin(j) is at least 3. With Ubin = 0,1,2,3,… this gives qbin = 4.
            Dim Umin As Single = 3
            Dim qbin As Integer
            j = 1
            ' The loop has no upper bound, so Ubin must reach Umin within its range. qbin then
            ' sets which rows feed the averages and which rows are hidden below.
            While Ubin(j) < Umin
                j = j + 1
            End While
            qbin = j       'qbin = the wind speed bin from which the shear averages are calculated

            ' The shear table starts at C31. Row rStart holds the direction headers, rows rStart+1
            ' to rStart+nbin hold one speed bin each, and an average row and an sdv row follow.
            cStart = 3 : rStart = 31
            With .Cells(rStart - 1, cStart)
                If GR Then
                    .Value = "Εκθετικός συντελεστής α"
                Else
                    .Value = "Wind Shear exp. coef. α"
                End If
                .Font.Color = RGB(51, 102, 204) : .Font.Bold = True
            End With
            With .Cells(rStart - 1, cStart + NT + 2)
                ' The note depends on the instrument count. With more than two instruments it
                ' quotes the R² threshold and the percentage from zz; with exactly two it reports
                ' the share of valid exponents. With one instrument the routine has already
                ' exited.
                If (nInstr(1) > 2) Then
                    If GR Then
                        .Value = "Ποσοστό δεδομένων με R2>" & Format(zz(219 - 1), "0.00#") & " : " & Format(zz(220 - 1) * 100, "0.00") & "%"
                    Else
                        .Value = "Data percentage with R2>" & Format(zz(219 - 1), "0.00#") & " : " & Format(zz(220 - 1) * 100, "0.00") & "%"
                    End If
                    ' Position 23 is the "2" after "R" in both the English and the Greek text, so
                    ' it is raised to read R².
                    .Characters(23, 1).Font.Superscript = True
                ElseIf (nInstr(1) = 2) Then
                    If GR Then
                        .Value = "Ποσοστό δεδομένων με αποδεκτό α : " & Format(zz(220 - 1) * 100, "0.00") & "%"
                    Else
                        .Value = "Data percentage with valid α : " & Format(zz(220 - 1) * 100, "0.00") & "%"
                    End If
                End If
                .HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
                With .Font
                    .Color = ColorTranslator.ToOle(System.Drawing.Color.Gray)
                    .Bold = False
                    .Size = 8
                End With
            End With
            .Cells(rStart, cStart).Value = "m/s"
            ' These are weighted means over bins qbin..nbin: each direction-bin cell adds its
            ' value times its data count, and the sums are divided by the total count. Cells below
            ' MinNumOfData are skipped entirely. Example: 0.20 from 100 records and 0.30 from 300
            ' give (20+90)/400 = 0.275.
            qSU_bin = 0
            Dim qSSdv_u_bin As Double = 0, qN_all4bins As Integer = 0
            For j = qbin To nbin
                For i = 1 To NT
                    If nwsbin_ud(i, j) >= MinNumOfData Then
                        qSU_bin = qSU_bin + wsbin_ud(i, j, 1) * nwsbin_ud(i, j)
                        qSSdv_u_bin = qSSdv_u_bin + wsbin_ud(i, j, 2) * nwsbin_ud(i, j)
                        qN_all4bins = qN_all4bins + nwsbin_ud(i, j)
                    End If
                Next
            Next
            ' With no qualifying cell, both results stay 0 instead of dividing by zero; the chart
            ' then takes its qSU_bin <= 0 path.
            If qN_all4bins > 0 Then
                qSU_bin = qSU_bin / qN_all4bins
                qSSdv_u_bin = qSSdv_u_bin / qN_all4bins
            End If
            ' This cell is where the average row meets the average column. The sdv goes to the
            ' opposite corner, one row down and one column right.
            With .Cells(rStart + nbin + 1, cStart + NT + 1)
                .Value = qSU_bin
                If GR Then
                    .NoteText("Σταθμισμένη μέση τιμή για U >" & Umin.ToString & "m/s, αναλογικά με την αριθμό των δεδομένων ανά ταχύτητα και διεύθυνση")
                Else
                    .NoteText("Weighted mean value, for U >" & Umin.ToString & "m/s, according to the number of data of each wind speed & direction bin")
                End If
            End With
            With .Cells(rStart + nbin + 2, cStart + NT + 2)
                .Value = qSSdv_u_bin
                If GR Then
                    .NoteText("Σταθμισμένος μ.ο. των τυπικών αποκλίσεων για U >" & Umin.ToString & "m/s, αναλογικά με την αριθμό των δεδομένων ανά ταχύτητα και διεύθυνση")
                Else
                    .NoteText("Weighted average of the SDV values, for U >" & Umin.ToString & "m/s, according to the number of data of each wind speed & direction bin")
                End If
            End With
            ' Cells with too few data are left empty, which also keeps them out of the AVERAGE
            ' formulas written below.
            For j = 1 To nbin
                For i = 1 To NT
                    If nwsbin_ud(i, j) >= MinNumOfData Then
                        .Cells(rStart + j, cStart + i).Value = wsbin_ud(i, j, 1)
                    End If
                Next
            Next
            For j = 1 To nbin
                ' The leading apostrophe stores the label as text, so Excel does not read "3-4" as
                ' a date. The last bin has no upper edge and reads, for example, "20-   ".
                .Cells(rStart + j, cStart).Value = "'" & Format(Ubin(j), "0") & "-" & _
                                                        IIf(j <> nbin, Format(Ubin(j + 1), "0"), "   ")
                ' The right-hand columns come from wsbin_u over all directions, slot 1 for the
                ' mean and slot 2 for the sdv, left blank under MinNumOfData. IIf evaluates both
                ' branches, so wsbin_u is read even when the cell stays empty.
                .Cells(rStart + j, cStart + NT + 1).Value = IIf(nwsbin_u(j) >= MinNumOfData, wsbin_u(j, 1), "")
                .Cells(rStart + j, cStart + NT + 2).Value = IIf(nwsbin_u(j) >= MinNumOfData, wsbin_u(j, 2), "")
            Next
            For i = 1 To NT
                .Cells(rStart, cStart + i).Value = IIf(GR, GRdirs(i), Dirs(i))
                ' The per-direction average uses only rows from qbin onwards, like the weighted
                ' mean. IFERROR turns the error from averaging an all-empty column into an empty
                ' string.
                .Cells(rStart + nbin + 1, cStart + i).Formula = "=iferror(Average(" & IndexToString(rStart + qbin, cStart + i) & ":" & _
                            IndexToString(rStart + nbin, cStart + i) & "),"""")"
                ' The sdv row is filled only when the formula just written gives a non-empty
                ' result, so directions with no usable bins show neither value.
                If Trim(.Cells(rStart + nbin + 1, cStart + i).Value) <> "" Then _
                    .Cells(rStart + nbin + 2, cStart + i).Value = IIf(nwsbin_d(i) >= MinNumOfData, wsbin_d(i, 2), "")
            Next
            .Cells(rStart, cStart + NT + 1).Value = IIf(GR, "μέση τιμή", "average")
            .Cells(rStart + nbin + 1, cStart).Value = IIf(GR, "μέση τιμή", "average")
            .Cells(rStart, cStart + NT + 2).Value = IIf(GR, "τυπική απόκλιση", "sdv")
            .Cells(rStart + nbin + 2, cStart).Value = IIf(GR, "τυπική απόκλιση", "sdv")

            ' Three decimals cover every value cell, including the average and sdv rows and
            ' columns.
            .Range(.Cells(rStart + 1, cStart + 1), .Cells(rStart + nbin + 2, cStart + NT + 2)).NumberFormat = "0.000"
            ' Inside this range, indices are relative: row 1 is the header and row k is speed bin
            ' k-1. Rows nbin+2 and nbin+3 are the average and sdv rows, and columns NT+2 and NT+3
            ' are the average and sdv columns.
            rng = .Range(.Cells(rStart, cStart), .Cells(rStart + nbin + 2, cStart + NT + 2))
            With rng
                .Font.Size = 8
                .RowHeight = 10.5 'measured in points
                With .Columns(1)
                    .Borders(10).LineStyle = 1 : .Borders(10).Weight = 2
                    .HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
                    .Font.Color = RGB(51, 102, 204) : .Font.Bold = True
                End With
                .Rows(1).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                .Rows(1).Font.Bold = True
                .Rows(1).Font.Color = RGB(255, 255, 204)
                .Rows(1).Interior.Color = RGB(51, 102, 204)
                .Borders.LineStyle = Excel.XlLineStyle.xlDouble 'all borders
                .Borders.Weight = Excel.XlBorderWeight.xlThick
                .Borders(12).LineStyle = Excel.XlLineStyle.xlLineStyleNone : .Borders(11).LineStyle = Excel.XlLineStyle.xlLineStyleNone
                ' Bins are shaded in pairs, starting two bins after the first visible one. With
                ' qbin = 4, j takes 7, 11 and so on, which shades bins 6-7 and 10-11 while bins
                ' 4-5 and 8-9 stay white.
                For j = qbin + 3 To nbin Step 4
                    .Rows(j).Interior.color = ColorTranslator.ToOle(System.Drawing.Color.Gainsboro)
                    .Rows(j + 1).Interior.color = ColorTranslator.ToOle(System.Drawing.Color.Gainsboro)
                Next j
                .Columns(NT + 2).Interior.color = ColorTranslator.ToOle(System.Drawing.Color.Silver)
                .Columns(NT + 2).Font.Bold = True
                .Columns(NT + 3).Interior.color = ColorTranslator.ToOle(System.Drawing.Color.Silver)
                .Columns(NT + 3).Font.Bold = False
                .Columns(NT + 3).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Gray)
                ' The average row is drawn like the average column, so the weighted mean at their
                ' crossing stands out only by its own font colour set next.
                .Rows(nbin + 2).Interior.color = ColorTranslator.ToOle(System.Drawing.Color.Silver)
                .Rows(nbin + 2).Font.Bold = True
                .Rows(nbin + 2).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Black)
                .Rows(nbin + 3).Interior.color = ColorTranslator.ToOle(System.Drawing.Color.Silver)
                .Rows(nbin + 3).Font.Bold = False
                .Rows(nbin + 3).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Gray)
                ' This cell holds the weighted mean of all qualifying cells and gets its own dark
                ' colour over the row and column formatting.
                With .Cells(nbin + 2, NT + 2).Font
                    .Bold = True
                    .Color = RGB(0, 32, 96) 'Color of the wind shear average value
                End With
                With .Cells(nbin + 3, NT + 3).Font
                    .Bold = False
                    .Color = RGB(32, 64, 96) 'Color of the wind shear sdv value
                End With
                .Cells(1, NT + 2).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Black)
                With .Cells(1, NT + 3).Font
                    .Color = ColorTranslator.ToOle(System.Drawing.Color.Black) : .Bold = False
                End With
            End With
            ' Bins below qbin are hidden rather than deleted, so all row arithmetic stays the
            ' same. With rStart = 31 and qbin = 4, rows "32:34" are hidden.
            .Rows(rStart + 1 & ":" & rStart + qbin - 1).EntireRow.Hidden = True
            With .Cells(rStart + nbin + 3, cStart + NT + 2)
                If GR Then
                    ' Str puts a leading space before positive numbers, which separates the number
                    ' from the word before it. The plural ending depends on MinHoursOfData.
                    .Value = "Για την αναγραφή, απαιτούνται δεδομένα τουλάχιστον" & Str(MinHoursOfData) & IIf(MinHoursOfData <= 1, " ώρας", " ωρών") & " ανά κελί"
                Else
                    .Value = "Each cell must contain at least" & Str(MinHoursOfData) & " hour" & IIf(MinHoursOfData >= 2, "s", "") & " of data to be displayed"
                End If
                With .Font
                    .Color = ColorTranslator.ToOle(System.Drawing.Color.Silver)
                    .Bold = False
                    .Size = 8
                End With
                .HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
            End With
            With .Cells(rStart + nbin + 3, cStart)
                If GR Then
                    ' SameNumUDIRHeights decides whether the note also says that direction sectors
                    ' refer to the reference instrument's height, Hagl(RefInstr(1)).
                    If SameNumUDIRHeights Then
                        .Value = "Τα διαστήματα ταχυτήτων και οι τομείς διευθύνσεων αφορούν το ύψος των" & Str(Hagl(RefInstr(1))) & "μ."
                    Else
                        .Value = "Τα διαστήματα ταχυτήτων αφορούν το ύψος των" & Str(Hagl(RefInstr(1))) & "μ."
                    End If
                Else
                    If SameNumUDIRHeights Then
                        .Value = "Wind speed bins & dir.sectors refer to" & Str(Hagl(RefInstr(1))) & "m height"
                    Else
                        .Value = "Wind speed bins refer to" & Str(Hagl(RefInstr(1))) & "m height"
                    End If
                End If
                With .Font
                    .Color = ColorTranslator.ToOle(System.Drawing.Color.Silver)
                    .Bold = False
                    .Size = 8
                End With
            End With

            'Power Law validity
            oxl.StatusBar = "Preparing the Power Law verification table..."
            ' The next table starts in column D, with its title two rows below the footnote row at
            ' rStart+nbin+3.
            cStart = 4 : rStart = rStart + nbin + 6
            With .Cells(rStart - 1, cStart)
                .Font.Color = RGB(51, 102, 204) : .Font.Bold = True
                If nInstr(1) > 2 Then
                    If GR Then
                        .Value = "Επαλήθευση του Εκθετικού Νόμου  ( Ποσοστό δεδομένων ανά διεύθυνση με R2>" & Format(zz(219 - 1), "General Number") & ", κατά τον υπολογισμό του α )"
                        ' In the Greek title, position 71 is the "2" after "R". Weight is reset
                        ' from position 31, the space after the title words, so only the heading
                        ' before the bracket stays bold.
                        .Characters(71, 1).Font.Superscript = True
                        .Characters(31, 112).Font.Bold = False
                    Else
                        .Value = "Power Law validity  ( Data percentage with goodness of fit R2>" & Format(zz(219 - 1), "General Number") & " when calculating α )"
                        ' Position 61 is the "2" after "R" in the English title. Weight is reset
                        ' from position 19, the space after "validity", so "Power Law validity"
                        ' stays bold.
                        .Characters(61, 1).Font.Superscript = True
                        .Characters(19, 106).Font.Bold = False
                    End If
                ElseIf nInstr(1) = 2 Then
                    If GR Then .Value = "Ποσοστό δεδομένων ανά διεύθυνση με αποδεκτό εκθετικό συντελεστή α" Else .Value = "Data percentage per direction with valid wind shear exp. α"
                End If
            End With

            For i = 1 To NT
                ' This table has no label column, so direction i goes to column cStart+i-1 and the
                ' total follows at cStart+NT.
                .Cells(rStart, cStart + i - 1).Value = IIf(GR, GRdirs(i), Dirs(i))
            Next
            .Cells(rStart, cStart + NT).Value = IIf(GR, "Σύνολο", "Total")
            ' The total comes from zz as a fraction; the percentage format applied below displays
            ' it.
            .Cells(rStart + 1, cStart + NT).Value = zz(220 - 1)
            If GR Then
                .Cells(rStart + 1, cStart + NT).NoteText("Η τιμή λαμβάνει υπόψη όλες τις ταχύτητες, ενώ οι" & Str(NT) & " αριστερές, τις μεγαλύτερες από 5m/s")
            Else
                .Cells(rStart + 1, cStart + NT).NoteText("This value takes into account all wind speeds, while the left" & Str(NT) & " values are calculated for U>5m/s")
            End If
            'Retrieve PowerLaw values
            FileOpen(1, "PowerLaw.txt", OpenMode.Input)
            For i = 1 To NT
                Input(1, tempInt1) : Input(1, tempVar1) : Input(1, tempVar2)
                With .Cells(rStart + 1, cStart + i - 1)
                    ' The second value is shown only when the third is positive; otherwise the
                    ' cell is set empty instead of showing a zero.
                    If tempVar2 > 0 Then
                        .Value = tempVar1
                    Else
                        .Value = ""
                    End If
                End With
            Next
            FileClose(1)
            If EraseFiles = True Then Kill("PowerLaw.txt")
            ' The values are fractions; "0.#%" shows 0.853 as 85.3%.
            .Range(.Cells(rStart + 1, cStart), .Cells(rStart + 1, cStart + NT)).NumberFormat = "0.#%"
            rng = .Range(.Cells(rStart, cStart), .Cells(rStart + 1, cStart + NT))
            With rng
                .Font.Size = 8
                .RowHeight = 10.5 'measured in points
                .Rows(1).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                .Rows(1).Font.Bold = True
                .Rows(1).Font.Color = RGB(255, 255, 204)
                .Rows(1).Interior.Color = RGB(51, 102, 204)
                .Borders.LineStyle = Excel.XlLineStyle.xlDouble 'all borders
                .Borders.Weight = Excel.XlBorderWeight.xlThick
                .Borders(12).LineStyle = Excel.XlLineStyle.xlLineStyleNone : .Borders(11).LineStyle = Excel.XlLineStyle.xlLineStyleNone
                .Columns(NT + 1).Interior.color = ColorTranslator.ToOle(System.Drawing.Color.Silver)
                .Columns(NT + 1).Font.Bold = False
                .Cells(2, NT + 1).Font.Bold = True
                .Cells(1, NT + 1).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Black)
            End With

            'Mean & Max wind speeds per direction
            oxl.StatusBar = "Preparing the Mean & Max wind speeds per direction..."

            ' This table starts four rows below the power-law table. Every height takes two rows,
            ' the mean on rStart+2v-1 and the max on rStart+2v, so height 1 uses rows rStart+1 and
            ' rStart+2.
            cStart = 2 : rStart = rStart + 4
            With .Cells(rStart - 1, cStart)
                If GR Then
                    ' Uses the same TimeStep/60 minutes label as the statistics table, here with
                    ' format "0".
                    .Value = "Μέση και Μέγιστη (" & Format(TimeStep / 60, "0") & "λεπτου) ταχύτητα ανά διεύθυνση"
                Else
                    .Value = "Average and Max (" & Format(TimeStep / 60, "0") & "min) wind speed per direction"
                End If
                .Font.Color = RGB(0, 128, 128)
                .Font.Bold = True
            End With
            'Titles
            If GR = False Then
                .Cells(rStart, cStart).Value = "Height"
                .Cells(rStart, cStart + 1).Value = "U"
                For j = 1 To NT
                    .Cells(rStart, cStart + j + 1).Value = Dirs(j)
                Next
                .Cells(rStart, cStart + NT + 2).Value = "All Dirs"
            Else
                .Cells(rStart, cStart).Value = "Ύψος"
                .Cells(rStart, cStart + 1).Value = "U"
                For j = 1 To NT
                    .Cells(rStart, cStart + j + 1).Value = GRdirs(j)
                Next
                .Cells(rStart, cStart + NT + 2).Value = "Σύνολο"
            End If

            'Wind speeds
            For v = 1 To (ni + 1)
                'write heights and titles, for each of the NI instruments and the calculated height
                If v <= ni Then
                    .Cells(rStart + 2 * v - 1, cStart).Value = Hagl(v)
                Else
                    .Cells(rStart + 2 * v - 1, cStart).Value = HubHeight
                End If
                .Cells(rStart + 2 * v - 1, cStart + 1).Value = IIf(GR = False, "Ave", "μέση")
                .Cells(rStart + 2 * v, cStart + 1).Value = IIf(GR = False, "Max", "μέγιστη")

                ' The extra pass v = ni+1 is the hub height. Its per-direction values come from
                ' the first section of Uhub_d.txt and its totals from zz.
                If v <= ni Then
                    For j = 1 To NT
                        ' Directions without data keep empty cells instead of zeros.
                        If qN_U(v, j) > 0 Then
                            .Cells(rStart + 2 * v - 1, cStart + j + 1).Value = Ustat(1, v, j)
                            .Cells(rStart + 2 * v, cStart + j + 1).Value = Ustat(4, v, j)
                        End If
                    Next
                    .Cells(rStart + 2 * v - 1, cStart + NT + 2).Value = q12y(qU, v, 1)
                    .Cells(rStart + 2 * v, cStart + NT + 2).Value = q12y(qU, v, 4)
                Else
                    For j = 1 To NT
                        If qN(j) > 0 Then
                            .Cells(rStart + 2 * v - 1, cStart + j + 1).Value = qUstat(1, j)
                            .Cells(rStart + 2 * v, cStart + j + 1).Value = qUstat(4, j)
                        End If
                    Next
                    .Cells(rStart + 2 * v - 1, cStart + NT + 2).Value = qS_U_ALL
                    .Cells(rStart + 2 * v, cStart + NT + 2).Value = qS_Ugust_ALL
                End If
            Next v
            With .Cells(rStart + 1, cStart + NT + 3)
                .Value = IIf(GR = False, "   (measured)", "   (μετρήσεις)")
                .Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Gray)
                .Font.Size = 8
            End With
            ' Row rStart+2(ni+1)-1 is the hub-height mean row, so the "(calculated)" note sits
            ' beside it.
            With .Cells(rStart + 2 * (ni + 1) - 1, cStart + NT + 3)
                .Value = IIf(GR = False, "   (calculated)", "   (εκτίμηση)")
                .Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Gray)
                .Font.Size = 8
            End With

            .Range(.Cells(rStart, cStart), .Cells(rStart, cStart + NT + 3)).NumberFormat = "0.000"
            .Cells(rStart, cStart).Interior.Color = ColorTranslator.ToOle(System.Drawing.Color.White)
            .Cells(rStart, cStart).Font.Color = RGB(153, 51, 102)
            .Cells(rStart, cStart + 1).Interior.Color = ColorTranslator.ToOle(System.Drawing.Color.White)
            .Cells(rStart, cStart + 1).Font.Color = RGB(153, 51, 102)
            .Cells(rStart, cStart + NT + 2).Interior.Color = ColorTranslator.ToOle(System.Drawing.Color.White)
            .Cells(rStart, cStart + NT + 2).Font.Color = RGB(153, 51, 102)

            ' The range covers the header row, two rows per instrument and the two hub rows.
            rng = .Range(.Cells(rStart, cStart), .Cells(rStart + 2 * nInstr(1) + 2, cStart + NT + 2))
            With rng
                .Font.Size = 8
                .RowHeight = 13
                ' Within the range, row j is a mean row and j+1 the max row below it. For
                ' nInstr(1) = 2, j takes 2, 4 and 6, and max rows 3, 5 and 7 turn light gray.
                For j = 2 To 2 * (nInstr(1) + 1) Step 2
                    .Rows(j).NumberFormat = "0.00"
                    .Rows(j + 1).NumberFormat = "0.00"
                    .Rows(j + 1).Font.Color = RGB(153, 153, 153)    'LightGray
                Next
                ' Every second height is shaded as a pair: j = 4 shades both rows of height 2, and
                ' j = 8 those of height 4.
                For j = 4 To 2 * (nInstr(1) + 1) Step 4
                    .Rows(j).Interior.color = ColorTranslator.ToOle(System.Drawing.Color.Gainsboro)
                    .Rows(j + 1).Interior.color = ColorTranslator.ToOle(System.Drawing.Color.Gainsboro)
                Next
                With .Rows(1)  'For all NT directions
                    .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                    .Interior.Color = RGB(0, 128, 128)
                    .Font.Color = ColorTranslator.ToOle(System.Drawing.Color.White)
                    .Font.Bold = True
                End With
                .Borders.LineStyle = Excel.XlLineStyle.xlDouble     'all borders
                .Borders.Weight = Excel.XlBorderWeight.xlThick
                .Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = Excel.XlLineStyle.xlLineStyleNone
                .Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = Excel.XlLineStyle.xlLineStyleNone
                .Columns(NT + 3).Interior.Color = ColorTranslator.ToOle(System.Drawing.Color.Silver)
                .Columns(NT + 3).Font.Bold = True
                .Columns(1).Font.Bold = True
                .Columns(1).NumberFormat = "General"
                With .Columns(2)
                    .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                    .Borders(10).LineStyle = 1 : .Borders(10).Weight = -4138
                End With
                ' Row 2*nInstr(1)+1 is the max row of the last measured height, so its bottom edge
                ' separates measured heights from the hub rows.
                With .Rows(2 * nInstr(1) + 1)
                    .Borders(9).LineStyle = 1 : .Borders(9).Weight = -4138
                End With
            End With

            oxl.StatusBar = "Preparing the Turbulence Intensity results per Height..."

            'Turbulence Intensity results per Height
            If qUsdv > 0 Then
                cStart = 2 : rStart = rStart + 2 * (nInstr(1) + 1) + 4
                With .Cells(rStart - 1, cStart)
                    If GR Then
                        ' Str adds a leading space before u10 and du10, so the title reads, for
                        ' example, "at 10m/s ± 1m/s" without spaces being added by hand.
                        tempChar1 = "Ένσταση της τύρβης ανά ύψος  (υπολογισμένη στα" & Str(u10) & "m/s ±" & Str(du10) & "m/s)"
                    Else
                        tempChar1 = "Turbulence Intensity per Height  (calculated at" & Str(u10) & "m/s ±" & Str(du10) & "m/s)"
                    End If
                    ' The bracket positions mark the span given normal weight below, from "(" to
                    ' ")" inclusive, hence the length tempVar2-tempVar1+1.
                    tempVar1 = InStr(1, tempChar1, "(", CompareMethod.Text) : tempVar2 = InStr(1, tempChar1, ")", CompareMethod.Text)
                    .Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Olive) : .Font.Bold = True
                    .Value = tempChar1
                    .Characters(tempVar1, tempVar2 - tempVar1 + 1).Font.Bold = False
                End With
                If GR = False Then
                    .Cells(rStart, cStart).Value = "Height"
                    .Cells(rStart, cStart + 1).Value = "T.I."
                    For j = 1 To NT
                        .Cells(rStart, cStart + j + 1).Value = Dirs(j)
                    Next
                    .Cells(rStart, cStart + NT + 2).Value = "All Dirs"
                Else
                    .Cells(rStart, cStart).Value = "Ύψος"
                    .Cells(rStart, cStart + 1).Value = "T.I."
                    For j = 1 To NT
                        .Cells(rStart, cStart + j + 1).Value = GRdirs(j)
                    Next
                    .Cells(rStart, cStart + NT + 2).Value = "Σύνολο"
                End If
                'Opens the File with the Turbulence values per Height
                FileOpen(4, "TurbHigh.txt", OpenMode.Input)
                ' When this zz entry equals 1, the file holds one more block for the hub height,
                ' read as block nInstr(1)+1.
                Dim nn As Integer = IIf(zz(60 - 1) = 1, nInstr(1) + 1, nInstr(1))
                For v = 1 To nn
                    ligne = LineInput(4)
                    ligne = LineInput(4)
                    ' Percent values are divided by 100 for the "0.0%" format, so 12.5 becomes
                    ' 0.125 and shows as 12.5%. CDbl needs a numeric count field, whereas Val
                    ' would give 0 for text.
                    .Cells(rStart + 2 * v - 1, cStart + NT + 2).Value = IIf(CDbl(Mid(ligne, 4, 9)) >= MinNumOfData, Val(Mid(ligne, 13, 8)) / 100, "")
                    .Cells(rStart + 2 * v, cStart + NT + 2).Value = IIf(CDbl(Mid(ligne, 4, 9)) >= MinNumOfData, Val(Mid(ligne, 37, 8)) / 100, "")
                    ' A block numbered beyond nInstr(1) is labelled with HubHeight.
                    .Cells(rStart + 2 * v - 1, cStart).Value = IIf(v <= nInstr(1), Hagl(v), HubHeight)
                    .Cells(rStart + 2 * v - 1, cStart + 1).Value = "Ave" : .Cells(rStart + 2 * v, cStart + 1).Value = "Max"

                    For j = 1 To NT
                        ligne = LineInput(4)
                        ' A direction whose count is below MinNumOfData leaves both of its cells
                        ' empty, but its line is still consumed so the next direction reads the
                        ' right line.
                        If CDbl(Mid(ligne, 4, 9)) >= MinNumOfData Then
                            .Cells(rStart + 2 * v - 1, cStart + j + 1).Value = Val(Mid(ligne, 13, 8)) / 100
                            .Cells(rStart + 2 * v, cStart + j + 1).Value = Val(Mid(ligne, 37, 8)) / 100
                        End If
                    Next j
                Next v
                FileClose(4)
                If EraseFiles = True Then Kill("TurbHigh.txt")
                .Cells(rStart, cStart).Interior.Color = ColorTranslator.ToOle(System.Drawing.Color.White)
                .Cells(rStart, cStart).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Olive)
                .Cells(rStart, cStart + 1).Interior.Color = ColorTranslator.ToOle(System.Drawing.Color.White)
                .Cells(rStart, cStart + 1).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Olive)
                .Cells(rStart, cStart + NT + 2).Interior.Color = ColorTranslator.ToOle(System.Drawing.Color.White)
                .Cells(rStart, cStart + NT + 2).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Olive)
                ' The range size follows nn, so the table gains one pair of rows when the hub
                ' block is present.
                rng = .Range(.Cells(rStart, cStart), .Cells(rStart + 2 * nn, cStart + NT + 2))
                With rng
                    .Font.Size = 8
                    .RowHeight = 13
                    ' Both rows of each height get the percent format; only the max row gets the
                    ' gray font.
                    For j = 2 To 2 * nn Step 2
                        .Rows(j).NumberFormat = "0.0%" : .Rows(j + 1).NumberFormat = "0.0%"
                        .Rows(j + 1).Font.Color = RGB(153, 153, 153)    'LightGray
                    Next
                    For j = 4 To 2 * nn Step 4
                        .Rows(j).Interior.color = ColorTranslator.ToOle(System.Drawing.Color.Gainsboro)
                        .Rows(j + 1).Interior.color = ColorTranslator.ToOle(System.Drawing.Color.Gainsboro)
                    Next
                    With .Rows(1)  'For all NT directions
                        .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                        .Interior.Color = ColorTranslator.ToOle(System.Drawing.Color.Olive) : .Font.Color = ColorTranslator.ToOle(System.Drawing.Color.White) : .Font.Bold = True
                    End With
                    .Borders.LineStyle = Excel.XlLineStyle.xlDouble     'all borders
                    .Borders.Weight = Excel.XlBorderWeight.xlThick
                    .Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = Excel.XlLineStyle.xlLineStyleNone
                    .Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = Excel.XlLineStyle.xlLineStyleNone
                    .Columns(NT + 3).Interior.Color = ColorTranslator.ToOle(System.Drawing.Color.Silver)
                    .Columns(NT + 3).Font.Bold = True
                    .Columns(1).Font.Bold = True
                    .Columns(1).NumberFormat = "General"
                    With .Columns(2)
                        .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                        .Borders(10).LineStyle = 1 : .Borders(10).Weight = -4138
                    End With
                    ' The separator under the last measured max row is drawn only when hub rows
                    ' follow it.
                    If zz(60 - 1) = 1 Then
                        With .Rows(2 * nInstr(1) + 1)
                            .Borders(9).LineStyle = 1 : .Borders(9).Weight = -4138
                        End With
                    End If
                End With

                If zz(60 - 1) = 1 Then
                    ' The measured and calculated notes are added only when a hub block exists,
                    ' because otherwise every row is measured.
                    With .Cells(rStart + 1, cStart + NT + 3)
                        .Value = IIf(GR = False, "   (measured)", "   (μετρήσεις)")
                        .Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Gray)
                        .Font.Size = 8
                    End With
                    With .Cells(rStart + 2 * nn - 1, cStart + NT + 3)
                        .Value = IIf(GR = False, "   (calculated)", "   (εκτίμηση)")
                        .Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Gray)
                        .Font.Size = 8
                    End With
                End If

                'Footnote about minimum data in each cell
                With .Cells(rStart + 2 * nn + 1, cStart + NT + 2)
                    If GR Then
                        .Value = "Για την αναγραφή, απαιτούνται δεδομένα τουλάχιστον" & Str(MinHoursOfData) & IIf(MinHoursOfData <= 1, " ώρας", " ωρών") & " ανά κελί"
                    Else
                        .Value = "Each cell must contain at least" & Str(MinHoursOfData) & " hour" & IIf(MinHoursOfData >= 2, "s", "") & " of data to be displayed"
                    End If
                    .HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
                    With .Font
                        .Color = ColorTranslator.ToOle(System.Drawing.Color.Silver)
                        .Bold = False
                        .Size = 8
                    End With
                End With
                'Footnote about the wind speed bin's height
                With .Cells(rStart + 2 * nn + 1, cStart)
                    If GR Then
                        .Value = "Το διάστημα ταχύτητας αφορά το εκάστοτε ύψος"
                    Else
                        .Value = "The wind speed bin refers to each height"
                    End If
                    With .Font
                        .Color = ColorTranslator.ToOle(System.Drawing.Color.Silver)
                        .Bold = False
                        .Size = 8
                    End With
                End With

            End If

            'Data Distribution Table
            oxl.StatusBar = "Preparing the Data Distribution table..."

            ' When the turbulence table was skipped, rStart still points at the mean and max
            ' table, whose last row is rStart+2*nInstr(1)+2, so the title lands just below it. Two
            ' rows are added when the hub block exists.
            cStart = 4 : rStart = rStart + 2 * nInstr(1) + 4
            If zz(60 - 1) = 1 Then rStart = rStart + 2

            With .Cells(rStart - 1, cStart)
                .Font.Color = RGB(51, 102, 153) : .Font.Bold = True
                If GR Then .Value = "Κατανομή δεδομένων στον Χρόνο" Else .Value = "Data Distribution in time"
            End With
            ' rose.bar gives one line per direction. Characters 31-40 hold the share written into
            ' the second row, and a SUM formula adds the shares into the total column.
            FileOpen(5, "rose.bar", OpenMode.Input)
            For i = 1 To NT
                ligne = LineInput(5)
                ' Assigning to the cell itself sets its default property, the value.
                .Cells(rStart + 1, cStart + i - 1) = Val(Mid(ligne, 31, 10))
                .Cells(rStart, cStart + i - 1).Value = IIf(GR, GRdirs(i), Dirs(i))
            Next
            FileClose(5)
            If EraseFiles = True Then Kill("rose.bar")
            .Cells(rStart, cStart + NT).Value = IIf(GR, "Σύνολο", "Total")
            ' The total is a live SUM over the NT direction cells, so it follows any later edits
            ' to them.
            .Cells(rStart + 1, cStart + NT).Formula = "=SUM(" & _
                        IndexToString(rStart + 1, cStart) & ":" & _
                        IndexToString(rStart + 1, cStart + NT - 1) & ")"
            .Range(.Cells(rStart + 1, cStart), .Cells(rStart + 1, cStart + NT)).NumberFormat = "0.#%"

            rng = .Range(.Cells(rStart, cStart), .Cells(rStart + 1, cStart + NT))
            With rng
                .Font.Size = 8
                .RowHeight = 10.5 'measured in points
                .Rows(1).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                .Rows(1).Font.Bold = True
                .Rows(1).Font.Color = RGB(255, 255, 204) : .Rows(1).Interior.Color = RGB(51, 102, 153)
                .Borders.LineStyle = Excel.XlLineStyle.xlDouble 'all borders
                .Borders.Weight = Excel.XlBorderWeight.xlThick
                .Borders(12).LineStyle = Excel.XlLineStyle.xlLineStyleNone : .Borders(11).LineStyle = Excel.XlLineStyle.xlLineStyleNone
                .Columns(NT + 1).Interior.color = ColorTranslator.ToOle(System.Drawing.Color.Silver)
                .Columns(NT + 1).Font.Bold = False
                .Cells(2, NT + 1).Font.Bold = True
                .Cells(1, NT + 1).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Black)
            End With

            '------------------------------------------
            'Weibull parameters
            '------------------------------------------

            oxl.StatusBar = "Preparing the Weibull parameters per anemometer..."

            ' The Weibull table starts five rows below the distribution table. It uses the same
            ' two-rows-per-height layout as the mean and max table, with k on the upper row and C
            ' on the lower.
            cStart = 2 : rStart = rStart + 5
            With .Cells(rStart - 1, cStart)
                If GR Then
                    .Value = "Συντελεστές κατανομής Weibull ανά ύψος"
                Else
                    .Value = "Weibull parameters per Height"
                End If
                .Font.Color = RGB(153, 51, 102) : .Font.Bold = True
            End With

            If GR = False Then
                .Cells(rStart, cStart).Value = "Height"
                .Cells(rStart, cStart + 1).Value = "Const"
                For j = 1 To NT
                    .Cells(rStart, cStart + j + 1).Value = Dirs(j)
                Next
                .Cells(rStart, cStart + NT + 2).Value = "All Dirs"
            Else
                .Cells(rStart, cStart).Value = "Ύψος"
                .Cells(rStart, cStart + 1).Value = "Συντελ."
                For j = 1 To NT
                    .Cells(rStart, cStart + j + 1).Value = GRdirs(j)
                Next
                .Cells(rStart, cStart + NT + 2).Value = "Σύνολο"
            End If

            For v = 1 To (nInstr(1) + 1)
                'write heights and titles, for each of the instruments and the calculated height
                If v <= nInstr(1) Then
                    .Cells(rStart + 2 * v - 1, cStart).Value = Hagl(v)
                Else
                    .Cells(rStart + 2 * v - 1, cStart).Value = HubHeight
                End If
                .Cells(rStart + 2 * v - 1, cStart + 1).Value = "k" : .Cells(rStart + 2 * v, cStart + 1).Value = "C"
                ' Column j = NT+1 is the "All Dirs" column. Parameters of 0.00001 or less count as
                ' missing and leave both cells empty.
                For j = 1 To (NT + 1)
                    If wbl(j, 0, v, 1) > 0.00001 Then
                        .Cells(rStart + 2 * v - 1, cStart + j + 1).Value = wbl(j, 0, v, 1)
                        .Cells(rStart + 2 * v, cStart + j + 1).Value = wbl(j, 0, v, 2)
                    End If
                Next
            Next

            .Cells(rStart, cStart).Interior.Color = ColorTranslator.ToOle(System.Drawing.Color.White)
            .Cells(rStart, cStart).Font.Color = RGB(153, 51, 102)
            .Cells(rStart, cStart + 1).Interior.Color = ColorTranslator.ToOle(System.Drawing.Color.White)
            .Cells(rStart, cStart + 1).Font.Color = RGB(153, 51, 102)
            .Cells(rStart, cStart + NT + 2).Interior.Color = ColorTranslator.ToOle(System.Drawing.Color.White)
            .Cells(rStart, cStart + NT + 2).Font.Color = RGB(153, 51, 102)
            rng = .Range(.Cells(rStart, cStart), .Cells(rStart + 2 * nInstr(1) + 2, cStart + NT + 2))
            With rng
                .Font.Size = 8
                .RowHeight = 13
                For j = 2 To 2 * (nInstr(1) + 1) Step 2
                    .Rows(j).NumberFormat = "0.00"
                    ' k gets two decimals and C gets one.
                    .Rows(j + 1).NumberFormat = "0.0"
                Next
                For j = 4 To 2 * (nInstr(1) + 1) Step 4
                    .Rows(j).Interior.color = ColorTranslator.ToOle(System.Drawing.Color.Gainsboro)
                    .Rows(j + 1).Interior.color = ColorTranslator.ToOle(System.Drawing.Color.Gainsboro)
                Next
                With .Rows(1)
                    .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                    .Interior.Color = RGB(153, 51, 102)
                    .Font.Color = ColorTranslator.ToOle(System.Drawing.Color.White)
                    .Font.Bold = True
                End With
                .Borders.LineStyle = Excel.XlLineStyle.xlDouble     'all borders
                .Borders.Weight = Excel.XlBorderWeight.xlThick
                .Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = Excel.XlLineStyle.xlLineStyleNone
                .Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = Excel.XlLineStyle.xlLineStyleNone

                .Columns(NT + 3).Interior.Color = ColorTranslator.ToOle(System.Drawing.Color.Silver)
                .Columns(NT + 3).Font.Bold = True
                .Columns(1).Font.Bold = True
                .Columns(1).NumberFormat = "General"
                With .Columns(2)
                    .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                    .Borders(10).LineStyle = 1 : .Borders(10).Weight = -4138
                End With
                With .Rows(2 * nInstr(1) + 1)
                    .Borders(9).LineStyle = 1 : .Borders(9).Weight = -4138
                End With
            End With
            '------------------------------
            'Weibull parameters table ends
            '------------------------------

            oxl.StatusBar = "Preparing the Speed-up table..."

            ' The speed-up table uses the same bin layout as the shear table, with its title three
            ' rows below the last Weibull row.
            cStart = 3 : rStart = rStart + 2 * nInstr(1) + 6
            With .Cells(rStart - 1, cStart)
                .Font.Color = RGB(102, 102, 153) : .Font.Bold = True
                If GR Then
                    .Value = "Συντελεστής υπερτάχυνσης " & " ( λόγος ταχυτήτων U" & Format(HubHeight, "0") & "μ / U" & Format(Hagl(RefInstr(1)), "0") & "μ )"
                Else
                    .Value = "Speed-up ratio " & " ( wind speed at hub height vs ref.anemometer: U" & Format(HubHeight, "0") & "m / U" & Format(Hagl(RefInstr(1)), "0") & "m )"
                End If
                ' Weight is reset from the "(" to the end; Len(.Value) is at least the length of
                ' the remaining text.
                .Characters(InStr(1, .Value, "(", CompareMethod.Text), Len(.Value)).Font.Bold = False
            End With

            .Cells(rStart, cStart).Value = "m/s"
            For j = 1 To nbin
                For i = 1 To NT
                    ' A direction cell appears only when ispeedup holds at least MinNumOfData
                    ' records for that cell.
                    If ispeedup(i, j) >= MinNumOfData Then .Cells(rStart + j, cStart + i).Value = speedup(i, j, 1)
                Next
            Next
            For j = 1 To nbin
                .Cells(rStart + j, cStart).Value = "'" & Format(Ubin(j), "0") & "-" & _
                 IIf(j <> nbin, Format(Ubin(j + 1), "0"), "   ")
                ' The per-bin ratio comes from the bin section of Uhub_d.txt: CONS_wbl over
                ' SL_wbl, for example 7.2 / 6.0 = 1.2.
                .Cells(rStart + j, cStart + NT + 1).Value = IIf(Nwbl(j) >= MinNumOfData, CONS_wbl(j) / SL_wbl(j), "")
            Next
            For i = 1 To NT
                .Cells(rStart, cStart + i).Value = IIf(GR, GRdirs(i), Dirs(i))
                ' As in the shear table, each direction average covers only the bins from qbin
                ' onwards.
                .Cells(rStart + nbin + 1, cStart + i).Formula = "=iferror(Average(" & IndexToString(rStart + qbin, cStart + i) & ":" & _
                IndexToString(rStart + nbin, cStart + i) & "),"""")"
                ' Reads back the formula result and clears the cell if Excel still reports an
                ' error value.
                If IsError(.Cells(rStart + nbin + 1, cStart + i).Value) Then .Cells(rStart + nbin + 1, cStart + i).Value = ""
            Next
            .Cells(rStart, cStart + NT + 1).Value = IIf(GR, "μέση τιμή", "average")
            .Cells(rStart + nbin + 1, cStart).Value = IIf(GR, "μέση τιμή", "average")
            ' The overall ratio is the hub mean over the reference instrument's mean, for example
            ' 7.8 / 6.5 = 1.2.
            .Cells(rStart + nbin + 1, cStart + NT + 1).Value = qS_U_ALL / q12y(qU, RefInstr(1), 1)

            .Range(.Cells(rStart + 1, cStart + 1), .Cells(rStart + nbin + 1, cStart + NT + 1)).NumberFormat = "0.0000"
            ' The relative indices follow the shear table, but there is no sdv row or column, so
            ' the range ends at the average row and the average column.
            rng = .Range(.Cells(rStart, cStart), .Cells(rStart + nbin + 1, cStart + NT + 1))
            With rng
                .Font.Size = 8
                .RowHeight = 10.5 'measured in points
                With .Columns(1)
                    .Borders(10).LineStyle = 1 : .Borders(10).Weight = 2
                    .HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
                    .Font.Color = RGB(102, 102, 153) : .Font.Bold = True
                End With
                .Rows(1).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                .Rows(1).Font.Bold = True
                .Rows(1).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.White)
                .Rows(1).Interior.Color = RGB(102, 102, 153)

                .Borders.LineStyle = Excel.XlLineStyle.xlDouble 'all borders
                .Borders.Weight = Excel.XlBorderWeight.xlThick
                .Borders(12).LineStyle = Excel.XlLineStyle.xlLineStyleNone : .Borders(11).LineStyle = Excel.XlLineStyle.xlLineStyleNone
                ' Same pairwise banding as in the shear table, starting two bins after qbin.
                For j = qbin + 3 To nbin Step 4
                    .Rows(j).Interior.color = ColorTranslator.ToOle(System.Drawing.Color.Gainsboro)
                    .Rows(j + 1).Interior.color = ColorTranslator.ToOle(System.Drawing.Color.Gainsboro)
                Next j
                .Columns(NT + 2).Interior.color = ColorTranslator.ToOle(System.Drawing.Color.Silver)
                .Columns(NT + 2).Font.Bold = False
                .Rows(nbin + 2).Interior.color = ColorTranslator.ToOle(System.Drawing.Color.Silver)
                .Rows(nbin + 2).Font.Bold = False
                .Rows(nbin + 2).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Black)
                .Cells(nbin + 2, NT + 2).Font.Bold = True
                .Cells(1, NT + 2).Font.Color = ColorTranslator.ToOle(System.Drawing.Color.Black)
            End With
            ' Bins below qbin are hidden here too, so both bin tables show the same visible rows.
            .Rows(rStart + 1 & ":" & rStart + qbin - 1).EntireRow.Hidden = True

            With .Cells(rStart + nbin + 2, cStart + NT + 1)
                If GR Then
                    .Value = "Για την αναγραφή, απαιτούνται δεδομένα τουλάχιστον" & Str(MinHoursOfData) & IIf(MinHoursOfData <= 1, " ώρας", " ωρών") & " ανά κελί"
                Else
                    .Value = "Each cell must contain at least" & Str(MinHoursOfData) & " hour" & IIf(MinHoursOfData >= 2, "s", "") & " of data to be displayed"
                End If
                .HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
                With .Font
                    .Color = ColorTranslator.ToOle(System.Drawing.Color.Silver)
                    .Bold = False
                    .Size = 8
                End With
            End With
            With .Cells(rStart + nbin + 2, cStart)
                If GR Then
                    .Value = "Τα διαστήματα ταχυτήτων αφορούν το ύψος των" & Str(Hagl(RefInstr(1))) & "μ."
                Else
                    .Value = "Wind speed bins refer to" & Str(Hagl(RefInstr(1))) & "m height"
                End If
                With .Font
                    .Color = ColorTranslator.ToOle(System.Drawing.Color.Silver)
                    .Bold = False
                    .Size = 8
                End With
            End With

            ' Records the first row below the last table, rStart+nbin+4, one row past its
            ' footnote.
            PNGrow_Shear = rStart + nbin + 3 + 1
        End With

        '---------------  Charts  ---------------------
        'Mean vertical wind profile
        Dim qONE As Object = oxl.Sheets("Shear").ChartObjects.Add(20, 20, 240, 360)
        Dim UP2 As Excel.Worksheet = oxl.ActiveWorkbook.Worksheets("Shear")
        qONE.Chart.SeriesCollection.NewSeries()
        qONE.Chart.SeriesCollection.NewSeries()

        'Chart data are written far below the tables
        rStart = 1000 : cStart = 1

        ' The chart's source data go to rows from 1000 onwards, starting in column A, well below
        ' every table.
        qONE.top = 25
        With qONE.Chart
            .HasTitle = True
            .HasLegend = False
            .ChartArea.Border.LineStyle = Excel.XlLineStyle.xlLineStyleNone
            .ChartArea.AutoScaleFont = False

            ' The plot area is inset by 5% on each side of the chart area. With a 360-point-high
            ' area, it starts at 18 and is 324 high.
            Dim qH As Double = .ChartArea.Height
            Dim qW As Double = .ChartArea.Width

            With .PlotArea
                .Interior.color = ColorTranslator.ToOle(System.Drawing.Color.Gainsboro)
                .Top = 0.05 * qH
                .Left = 0.05 * qW
                .Width = (1 - 2 * 0.05) * qW
                .Height = (1 - 2 * 0.05) * qH
            End With
            ' Blank cells are not plotted, which lets the power-law loop skip low heights.
            .DisplayBlanksAs = Excel.XlDisplayBlanksAs.xlNotPlotted
            'Power law profile
            With .SeriesCollection(1)
                .ChartType = Excel.XlChartType.xlXYScatterLinesNoMarkers
                With .Border
                    .Color = ColorTranslator.ToOle(System.Drawing.Color.Red)
                    .Weight = -4138
                    .LineStyle = Excel.XlLineStyle.xlContinuous
                End With

                ' Row 1000 holds the point (0,0), so the curve starts at the origin.
                UP2.Cells(rStart, cStart + 2).Value = 0
                UP2.Cells(rStart, cStart + 3).Value = 0
                For i = 1 To HighestHeight
                    ' When the exponent is not positive, heights below LowestHeight stay blank and
                    ' are left out of the curve.
                    If qSU_bin <= 0 And i < LowestHeight Then Continue For
                    UP2.Cells(i + rStart, cStart + 2).Value = i
                    ' Power law: the speed at height i is the last instrument's mean times (i /
                    ' its height)^α, with α = qSU_bin. Example: 7 m/s at 40 m and α = 0.2 give 7 ×
                    ' 2^0.2 ≈ 8.04 m/s at 80 m. Heights run in 1 m steps from row 1001.
                    UP2.Cells(i + rStart, cStart + 3).Value = Umean(nInstr(1)) * (i / Hagl(nInstr(1))) ^ qSU_bin
                Next

                ' Values take the heights in column C and XValues the speeds in column D, so
                ' height is on the vertical axis and speed on the horizontal one.
                .Values = "Shear" & "!" & NR(rStart, cStart + 2, rStart + HighestHeight, cStart + 2)
                .XValues = "Shear" & "!" & NR(rStart, cStart + 3, rStart + HighestHeight, cStart + 3)
            End With

            'Measured mean wind speeds at the anemometer heights
            With .SeriesCollection(2)
                ' Markers only, with no connecting line, so the measured points stand apart from
                ' the red power-law curve.
                .ChartType = Excel.XlChartType.xlXYScatter
                .MarkerSize = 7
                .MarkerStyle = Excel.XlMarkerStyle.xlMarkerStyleCircle
                .MarkerBackgroundColor = ColorTranslator.ToOle(System.Drawing.Color.White)
                .MarkerForegroundColor = ColorTranslator.ToOle(System.Drawing.Color.Blue)
                .Border.LineStyle = Excel.XlLineStyle.xlLineStyleNone

                ' Measured points go into columns A and B from row 1001; row 1000 of these columns
                ' stays empty.
                For i = 1 To nInstr(1)
                    UP2.Cells(i + rStart, cStart).Value = Hagl(i)
                    UP2.Cells(i + rStart, cStart + 1).Value = Umean(i)
                Next
                .Values = "Shear" & "!" & NR(rStart, cStart, rStart + nInstr(1), cStart)
                .XValues = "Shear" & "!" & NR(rStart, cStart + 1, rStart + nInstr(1), cStart + 1)
                .HasDataLabels = True
                .DataLabels.Font.Size = 7

                ' Because the series range starts at the empty row 1000, instrument i is point i+1
                ' of the series.
                For i = 1 To nInstr(1)
                    .Points(i + 1).DataLabel.Text = _
                    Format((UP2.Cells(i + rStart, cStart + 1).Value), "0.00") & " m/s"
                Next
            End With
            With .ChartTitle
                .Font.Size = 10
                If GR Then
                    .Text = "Καθ΄ύψος μεταβολή της μέσης ταχύτητας"
                Else
                    .Text = "Mean vertical wind profile"
                End If
            End With

            ' In this scatter chart the category axis is the horizontal speed axis, crossing at 0
            ' with a tick every 2 m/s.
            With .Axes(Excel.XlAxisType.xlCategory)
                .HasTitle = True
                .CrossesAt = 0 : .MajorUnit = 2 : .MinorUnit = 1
                With .AxisTitle
                    If GR Then .Caption = "Ταχύτητα  [m/s]" Else .Caption = "Wind Speed  [m/s]"
                    .VerticalAlignment = Excel.XlVAlign.xlVAlignBottom
                End With
                With .TickLabels
                    .NumberFormat = "0"
                End With
                .HasMajorGridlines = True
                .MajorGridlines.Border.Color = ColorTranslator.ToOle(System.Drawing.Color.White)
                .HasMinorGridlines = False
            End With
            ' Axis 2 is the value axis, here the vertical height axis, fixed to start at 0.
            With .Axes(2)
                .HasTitle = True
                .CrossesAt = 0
                .MinimumScale = 0
                With .AxisTitle
                    If GR Then .Caption = "Ύψος  [m]" Else .Caption = "Height  [m]"
                End With
                With .TickLabels
                    .NumberFormat = "0"
                End With
                .HasMajorGridlines = True : .MajorGridlines.Border.Color = ColorTranslator.ToOle(System.Drawing.Color.White)
                .MajorGridlines.Border.LineStyle = 1
            End With
        End With

        ' Selecting A1 leaves the sheet scrolled to its top when the user opens it.
        WORK.Cells(1, 1).Activate()

        ' Releases the Excel object references held by this routine.
        WORK = Nothing
        UP2 = Nothing
        qONE = Nothing
        Umean = Nothing
    End Sub


End Module
