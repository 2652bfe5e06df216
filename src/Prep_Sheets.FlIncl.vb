' Builds the "FlowIncl" worksheet, a table of flow inclination means by wind speed bin (rows) and
' direction sector (columns), from the fixed-width file FI_bin_stats.txt. Prep_FlIncl first
' deletes any old sheet. Only when ReadInstr(9) succeeds does it read per-cell, per-bin and
' per-direction statistics and write the cells whose count reaches MinNumOfData. It then adds
' column-average formulas and a count-weighted overall mean and sdv, and formats the block. It
' relies on module-wide NT, nbin, Ubin, MinNumOfData, GR and the shared range variable rng, and GR
' switches every label between Greek and English.
Option Strict Off
Option Explicit On

Imports System.Drawing

Partial Module Prep_Sheets

    Public Sub Prep_FlIncl()

        Dim i, j, k As Integer
        Dim FI_Temp As Excel.Worksheet
        Dim templine As String
        Dim WeightedMean, WeightedSdv, Umin As Single
        Dim NumOfData, FirstBin, ubin0 As Integer
        Dim Dir, Bin As Integer
        Dim DirUbinMean(,,) As Single
        Dim NumBin(,) As Integer
        Dim AllDirUbinMean(,) As Single
        Dim AllDirUbinNum() As Integer
        Dim DirMean(,) As Single
        Dim DirNum() As Integer

        k = 0
        ' The old sheet is removed before the ReadInstr check, so a failed read leaves no stale
        ' FlowIncl sheet behind. DisplayAlerts is turned off so Excel shows no delete
        ' confirmation.
        Do While k < oxl.ActiveWorkbook.Worksheets.Count
            k += 1
            If oxl.ActiveWorkbook.Worksheets(k).Name = "FlowIncl" Then
                oxl.ActiveWorkbook.Worksheets(k).Activate()
                oxl.DisplayAlerts = False
                oxl.ActiveWorkbook.Worksheets(k).Delete()
                oxl.DisplayAlerts = True
            End If
        Loop

        ' When ReadInstr(9) returns False, control jumps to the end and no new sheet is created.
        If ReadInstr(9) = False Then GoTo EndPrep_FlIncl

        FI_Temp = oxl.ActiveWorkbook.Worksheets.Add()
        FI_Temp.Name = "FlowIncl"
        ' Move with only the After argument places the new sheet right after the "Tables" sheet,
        ' which must exist.
        FI_Temp.Move(, oxl.ActiveWorkbook.Worksheets("Tables"))
        FI_Temp.Activate()
        oxl.ActiveWindow.DisplayGridlines = False

        oxl.StatusBar = "Preparing the FlowIncl Sheet..."

        ' Arrays run from 0, but all loops fill them from index 1. The last dimension has room for
        ' five statistics, and this code reads only slot 1 (mean) and slot 2 (sdv).
        ReDim DirUbinMean(NT, nbin, 5), NumBin(NT, nbin), AllDirUbinMean(nbin, 5), AllDirUbinNum(nbin), DirMean(NT, 5), DirNum(NT)

        ' File layout: NT*nbin lines, all bins of direction 1 first, then nbin all-direction
        ' lines, then NT per-direction lines. Each line has three 10-character fields: mean, sdv,
        ' count. Val turns a blank or short field into 0, so a missing count keeps that cell
        ' empty. LineInput raises an error if the file has fewer lines.
        FileOpen(1, "FI_bin_stats.txt", OpenMode.Input)
        For i = 1 To NT
            For j = 1 To nbin
                templine = LineInput(1)
                DirUbinMean(i, j, 1) = Val(Mid(templine, 1, 10))
                DirUbinMean(i, j, 2) = Val(Mid(templine, 11, 10))
                NumBin(i, j) = Val(Mid(templine, 21, 10))
            Next j
        Next i
        For j = 1 To nbin
            templine = LineInput(1)
            AllDirUbinMean(j, 1) = Val(Mid(templine, 1, 10))
            AllDirUbinMean(j, 2) = Val(Mid(templine, 11, 10))
            AllDirUbinNum(j) = Val(Mid(templine, 21, 10))
        Next j
        For i = 1 To NT
            templine = LineInput(1)
            DirMean(i, 1) = Val(Mid(templine, 1, 10))
            DirMean(i, 2) = Val(Mid(templine, 11, 10))
            DirNum(i) = Val(Mid(templine, 21, 10))
        Next i
        FileClose(1)
        ' The file is deleted only after every line has been read and the file closed.
        If EraseFiles = True Then Kill("FI_bin_stats.txt")

        With FI_Temp
            .Cells.Clear()
            .Cells.ClearContents()
            .Rows.RowHeight = 12

            .Columns.ColumnWidth = .StandardWidth
            ' These widths depend on NT, and other NT values keep StandardWidth. The table's own
            ' columns are set to 5.1 later through rng.ColumnWidth.
            Select Case NT
                Case 16 To 64
                    .Columns.ColumnWidth = 4
                Case 12
                    .Columns.ColumnWidth = 4.2
                Case 4 To 8
                    .Columns.ColumnWidth = .StandardWidth
            End Select

            ' Layout anchor: bin Bin goes to row j+Bin and direction Dir to column i+Dir. The mean
            ' and sdv rows are j+nbin+1 and j+nbin+2, and the mean and sdv columns are i+NT+1 and
            ' i+NT+2. For example, NT=12 puts the directions in columns 2-13, the mean in 14 and
            ' the sdv in 15.
            i = 1
            j = 2
            Umin = 5
            ubin0 = 1
            ' FirstBin becomes the first bin whose lower edge is at least Umin (5 m/s). Ubin must
            ' hold such a value, or the index runs past the array.
            Do While Ubin(ubin0) < Umin
                ubin0 += 1
            Loop
            FirstBin = ubin0

            With .Cells(j - 1, i)
                If GR = True Then
                    .Value = "Γωνία κλίσης ροής [°] ανά διεύθυνση και ταχύτητα ανέμου"
                Else
                    .Value = "Flow Inclination [deg] vs wind speed & direction"
                End If
                .Font.Color = ColorTranslator.ToOle(Color.SteelBlue)
                .Font.Bold = True
                .Font.Size = 11
            End With

            .Rows(j - 1).RowHeight = 20
            .Cells(j, i).Value = "m/s"

            WeightedMean = 0 : WeightedSdv = 0 : NumOfData = 0

            ' This is a count-weighted mean over qualifying cells at or above FirstBin. For example,
            ' cells 2.0 with 100 values and 4.0 with 300 give (200+1200)/400 = 3.5. WeightedSdv
            ' weights the sdv column the same way.
            For Dir = 1 To NT
                For Bin = FirstBin To nbin
                    If NumBin(Dir, Bin) >= MinNumOfData Then
                        WeightedMean += DirUbinMean(Dir, Bin, 1) * NumBin(Dir, Bin)
                        WeightedSdv += DirUbinMean(Dir, Bin, 2) * NumBin(Dir, Bin)
                        NumOfData += NumBin(Dir, Bin)
                    End If
                Next Bin
            Next Dir

            ' If no cell qualifies, NumOfData stays 0, the division is skipped, and 0 is written
            ' to both corner cells.
            If NumOfData > 0 Then
                WeightedMean /= NumOfData
                WeightedSdv /= NumOfData
            End If

            ' Every bin is written, including those below FirstBin, because those rows are only
            ' hidden. Cells under the threshold stay empty, so the AVERAGE formulas skip them.
            For Dir = 1 To NT
                For Bin = 1 To nbin
                    If NumBin(Dir, Bin) >= MinNumOfData Then
                        .Cells(j +
                        Bin, i + Dir).Value = DirUbinMean(Dir, Bin, 1)
                    End If
                Next Bin
            Next Dir

            ' The leading apostrophe stores the label as text so Excel cannot turn it into a date
            ' or number. If Ubin(4) were 5 and Ubin(5) were 6, bin 4 would read "5-6". The last
            ' bin has no upper edge and shows "edge-   ". The mean and sdv columns come from the
            ' all-direction lines and are blank when the count is under the threshold.
            For Bin = 1 To nbin
                .Cells(j +
                Bin, i).Value = "'" &
                Format(Ubin(Bin), "0") _
                & "-" & IIf(Bin <> nbin,
                Format(Ubin(Bin + 1), "0"), "   ")
                .Cells(j + Bin,
                i + NT + 1).Value = _
                IIf(AllDirUbinNum(Bin) >= MinNumOfData,
                AllDirUbinMean(Bin, 1), "")
                .Cells(j + Bin,
                i + NT + 2).Value = _
                IIf(AllDirUbinNum(Bin) >= MinNumOfData,
                AllDirUbinMean(Bin, 2), "")
            Next Bin
            For Dir = 1 To NT
                .Cells(j,
                i + Dir).Value = _
                IIf(GR = True, GRdirs(Dir), Dirs(Dir))
                ' The column mean covers only bins from FirstBin up, the same rows left visible.
                ' IFERROR gives "" when all of them are empty.
                .Cells(j +
                nbin + 1, i + Dir).Formula =
                "=iferror(Average(" & IndexToString(j + FirstBin, i + Dir) _
                & ":" & IndexToString(j + nbin, i + Dir) & "),"""")"
                ' This reads back the result of the AVERAGE formula just written. The direction's
                ' sdv from the per-direction lines is placed under it only when that result is
                ' non-blank and DirNum meets the threshold.
                If Trim(.Cells(j + nbin + 1, i + Dir).Value) <>
                "" Then .Cells(j + nbin + 2, i + Dir).Value =
                IIf(DirNum(Dir) >= MinNumOfData,
                DirMean(Dir, 2), "")
            Next Dir
            .Cells(j, i + NT + 1).Value = _
            IIf(GR = True, "μέση τιμή", "mean")
            .Cells(j + nbin + 1, i).Value = _
            IIf(GR = True, "μέση τιμή", "mean")
            .Cells(j, i + NT + 2).Value = _
            IIf(GR = True, "τυπική απόκλιση", "sdv")
            .Cells(j + nbin + 2, i).Value = _
            IIf(GR = True, "τυπική απόκλιση", "sdv")

            ' The corner cells hold the count-weighted values from the loop above, not an average
            ' of the row or column beside them. The notes added next say so.
            .Cells(j + nbin + 1, i + NT + 1).Value = WeightedMean
            .Cells(j + nbin + 2,
            i + NT + 2).Value = WeightedSdv

            If GR = True Then
                .Cells(j + nbin + 1, i + NT + 1). _
                NoteText("Σταθμισμένη μέση τιμή για U >" _
                & Umin.ToString() & _
                "m/s, αναλογικά με την αριθμό των δεδομένων ανά ταχύτητα και διεύθυνση")
                .Cells(j + nbin + 2,
                i + NT + 2). _
                NoteText("Σταθμισμένη μέση τιμή για U >" _
                & Umin.ToString() & _
                "m/s, αναλογικά με την αριθμό των δεδομένων ανά ταχύτητα και διεύθυνση")
            Else
                .Cells(j + nbin + 1, i + NT + 1). _
                NoteText("Weighted mean value, for U >" _
                & Umin.ToString() & _
                "m/s, according to the number of data of each wind speed bin & dir. sector")
                .Cells(j + nbin + 2,
                i + NT + 2). _
                NoteText("Weighted mean value, for U >" _
                & Umin.ToString() & _
                "m/s, according to the number of data of each wind speed bin & dir. sector")
            End If

            ' The number format covers the data area only, leaving out the header row and the
            ' label column.
            .Range(.Cells(j + 1,
            i + 1), .Cells(j + nbin + 2, i + NT + 2)).NumberFormat = "0.0"

            ' rng is a module-level variable, released again below. Inside this block, Rows(n) and
            ' Columns(n) count from rng's top-left, so rng row 1 is sheet row j and rng row Bin+1
            ' holds bin Bin.
            rng = .Range(.Cells(j, i), .Cells(j + nbin + 2, i + NT + 2))
            With rng
                .Font.Size = 8
                .RowHeight = 10.5
                .ColumnWidth = 5.1
                With .Columns(1)
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle =
                    Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).Weight =
                    Excel.XlBorderWeight.xlThin
                    .HorizontalAlignment =
                    Excel.Constants.xlRight
                    .Font.Color = ColorTranslator.ToOle(Color.SteelBlue)
                    .Font.Bold = True
                End With
                .Rows(1).HorizontalAlignment =
                Excel.Constants.xlRight
                .Rows(1).Font.Bold = True
                .Rows(1).Font.Color = ColorTranslator.ToOle(Color.SteelBlue)
                .Rows(1).Interior.Color = ColorTranslator.ToOle(Color.LightGray)

                .Borders.LineStyle =
                Excel.XlLineStyle.xlDouble
                .Borders.Weight =
                Excel.XlBorderWeight.xlThick
                .Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle =
                Excel.XlLineStyle.xlLineStyleNone
                .Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle =
                Excel.XlLineStyle.xlLineStyleNone

                ' Each step shades rng rows FirstBin+3 and FirstBin+4, which hold bins FirstBin+2
                ' and FirstBin+3. With FirstBin=4, bins 6-7 and then 10-11 are shaded, so visible
                ' rows alternate in pairs of two.
                For Bin = FirstBin + 3 To nbin Step 4
                    .Rows(Bin).Interior.color = ColorTranslator.ToOle(Color.WhiteSmoke)
                    .Rows(Bin + 1).Interior.color = ColorTranslator.ToOle(Color.WhiteSmoke)
                Next Bin
                ' Within rng, columns NT+2 and NT+3 are the mean and sdv columns, and rows nbin+2
                ' and nbin+3 are the mean and sdv rows. Cells(1, NT+2) and Cells(1, NT+3) are
                ' their headers.
                .Columns(NT + 2).interior.color =
                ColorTranslator.ToOle(Color.LightGray)
                .Columns(NT + 2).Font.Bold = True
                .Columns(NT + 3).Interior.color = ColorTranslator.ToOle(Color.LightGray)
                .Columns(NT + 3).Font.Bold = False
                .Rows(nbin + 2).Interior.color = ColorTranslator.ToOle(Color.LightGray)
                .Rows(nbin + 2).Font.Bold = True
                .Rows(nbin + 2).Font.Color = ColorTranslator.ToOle(Color.Black)
                .Rows(nbin + 3).Interior.color = ColorTranslator.ToOle(Color.LightGray)
                .Rows(nbin + 3).Font.Bold = False
                .Rows(nbin + 3).Font.Color = ColorTranslator.ToOle(Color.Black)
                .Cells(nbin + 2, NT + 2).Font.Bold = True
                .Cells(1, NT + 2).Font.Color = ColorTranslator.ToOle(Color.Black)
                .Cells(nbin + 3, NT + 3).Font.Bold = True
                .Cells(1, NT + 3).Font.Color = ColorTranslator.ToOle(Color.Black)
            End With
            rng = Nothing
            ' Rows for bins below Umin (bins 1 to FirstBin-1) are hidden. Their values stay in the
            ' sheet.
            .Rows(j + 1 &
            ":" & j + FirstBin - 1).EntireRow.Hidden = True
            ' Footnotes go in the row below the sdv row: this one is right-aligned under the sdv
            ' column. Str puts a leading space before a non-negative number, which separates it
            ' from the preceding word. The Greek text uses the singular form when MinHoursOfData
            ' is 1 or less.
            With .Cells(j + nbin + 3, i + NT + 2)
                If GR = True Then
                    .Value = "Για την αναγραφή, απαιτούνται δεδομένα τουλάχιστον" _
                    & Str(MinHoursOfData) & IIf(MinHoursOfData <= 1, " ώρας", " ωρών") & _
                    " ανά κελί"
                Else
                    .Value = "Each cell must contain at least" _
                    & Str(MinHoursOfData) & " hour of data to be displayed"
                End If
                With .Font
                    .Color = ColorTranslator.ToOle(Color.Silver)
                    .Bold = False
                    .Size = 8
                End With
                .HorizontalAlignment =
                Excel.Constants.xlRight
            End With
            ' The second footnote sits in the label column and gives the height from
            ' Hagl(RefInstr(1)) that the speed bins refer to.
            With .Cells(j + nbin + 3, i)
                If GR = True Then
                    .Value = "Τα διαστήματα ταχυτήτων αφορούν το ύψος των" _
                    & Str(Hagl(RefInstr(1))) & "μ."
                Else
                    .Value = "Wind speed bins refer to" & Str(Hagl(RefInstr(1))) & "m height"
                End If
                With .Font
                    .Color = ColorTranslator.ToOle(Color.Silver)
                    .Bold = False
                    .Size = 8
                End With
            End With
        End With

        ' Erase releases the arrays. The early exit jumps past this line, and on that path the
        ' arrays were never sized.
        Erase DirUbinMean, NumBin, AllDirUbinMean, AllDirUbinNum, DirMean, DirNum
        FI_Temp = Nothing

EndPrep_FlIncl:

    End Sub

End Module
