' Rebuilds the Tables worksheet from text files written by earlier steps, then points the 3D
' chart's series at the first table. Prep_Tables fills U_bin_stats.txt counts into arrays and lays
' out, top to bottom, a speed-by-direction count table, a monthly crane-days table and, only when
' 12dd.txt exists, the 12-month and hub-height speed distributions, two WaSP.tab listings and one
' count table per month, then the vane rotation counts. Each section is placed by moving the row
' cursor i down, mostly by fixed steps built from nbin. Handle 1 stays open on 12dd.txt from the
' 12-month table until the per-month tables finish reading it, so the sections in between use
' other handles. GR True selects Greek captions, and erasefiles True deletes the read files other
' than the two .tab files.
Imports System.Drawing
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Excel = Microsoft.Office.Interop.Excel

Partial Module WindRose
    Sub Prep_Tables()
        ' When ReadInstr(1) returns False, nothing on the sheet or chart is touched.
        If Not ReadInstr(1) Then Exit Sub
        oXL.StatusBar = "Preparing the Tables Sheet..."

        ' i and j are the row and column of the current section's top-left cell; m and n loop over
        ' direction sectors and speed bins.
        Dim i As Integer, j As Integer, k As Integer, m As Integer, n As Integer, o As Integer
        Dim TablesSheet As Object, aCell As Object
        ' The arrays are sized with NT and nbin as upper bounds and filled from index 1, so index
        ' 0 is never written.
        Dim events(NT, nbin, 5) As Single, DDvsUF(NT, nbin) As Integer, tot(nbin, 5) As Single, ntot(nbin) As Integer
        Dim totUF(NT, 5) As Single, ntotUF(NT) As Integer, l As Integer
        Dim iMonth As Integer, ndd(,) As Integer
        Dim z As Integer, Ndx As Integer, Ndy As Integer, CompletePeriod As Integer, RDw As Single

        ' Requires a worksheet named "Tables" in the active workbook.
        TablesSheet = oXL.ActiveWorkbook.Worksheets("Tables")
        TablesSheet.Activate()
        oXL.ActiveWindow.DisplayGridlines = False

        With TablesSheet
            ' The whole sheet is wiped, so a rerun starts from an empty sheet with the default row
            ' height, font size and column width set below.
            .Cells.Clear()
            .Cells.ClearContents()
            .Rows.RowHeight = 12
            .Cells.Font.Size = 8 'TABLES Data Font Size
            .Columns.ColumnWidth = 5.5
        End With

        ' The file holds NT*nbin lines ordered sector by sector, then nbin per-bin total lines,
        ' then NT per-sector total lines. Each line has three 10-character fields, parsed with
        ' Val.
        FileOpen(1, "U_bin_stats.txt", OpenMode.Input)
        For m = 1 To NT 'events
            For n = 1 To nbin
                ligne = LineInput(1)
                events(m, n, 1) = Val(Mid(ligne, 1, 10))
                events(m, n, 2) = Val(Mid(ligne, 11, 10))
                ' The third field is the count written into the first table.
                DDvsUF(m, n) = Val(Mid(ligne, 21, 10))
            Next n
        Next m
        For n = 1 To nbin
            ligne = LineInput(1)
            ' Per-bin totals; ntot(n) fills the Total column of the first table.
            tot(n, 1) = Val(Mid(ligne, 1, 10))
            tot(n, 2) = Val(Mid(ligne, 11, 10))
            ntot(n) = Val(Mid(ligne, 21, 10))
        Next n
        For m = 1 To NT
            ligne = LineInput(1)
            ' Per-sector totals; ntotUF(m) fills the Total row of the first table.
            totUF(m, 1) = Val(Mid(ligne, 1, 10))
            totUF(m, 2) = Val(Mid(ligne, 11, 10))
            ntotUF(m) = Val(Mid(ligne, 21, 10))
        Next m
        FileClose(1)
        ' The file is closed before deletion because Kill would fail on an open file.
        If erasefiles = True Then Kill("U_bin_stats.txt")

        oXL.StatusBar = "Preparing the Tables Sheet...(events/Ubin/DirSector)"

        i = 1
        j = 1
        ' k and l keep the first table's origin (1,1); they are restored into i and j before the
        ' chart series are linked to that table.
        k = i
        l = j
        m = 1
        Do While Ubin(m) < 5
            m = m + 1
        Loop
        o = m
        ' 1_Total distribution
        With TablesSheet
            aCell = .Cells(i, j)
            If GR = True Then
                ' Title row i; the table itself starts on row i+1, where column j holds "m/s" and
                ' columns j+1..j+NT hold the sector names.
                aCell.Value = "Αριθμός δεδομένων ανά διεύθυνση και ταχύτητα ανέμου"
            Else
                aCell.Value = "Number of data vs wind speed & direction"
            End If
            aCell.Font.Color = RGB(128, 0, 0)
            aCell.Font.Bold = True
            aCell.Font.Size = 11
            aCell = Nothing

            .Rows(i).RowHeight = 20 'defaults= 10.5
            aCell = .Cells(i + 1, j)
            aCell.Value = "m/s"
            For m = 1 To NT ' total # of direction sectors
                For n = 1 To nbin
                    ' Zero counts are left blank instead of being written as 0.
                    If DDvsUF(m, n) > 0 Then .Cells(i + 1 + n, j + m).Value = DDvsUF(m, n)
                Next n
            Next m
            For n = 1 To nbin
                aCell = .Cells(i + 1 + n, j)
                ' The leading apostrophe stores the label as text, so Excel doesn't turn it into a
                ' date. With Ubin(3)=2 and Ubin(4)=3 the label is '2-3, and the last bin shows
                ' only its lower edge followed by spaces, e.g. "20-   ".
                aCell.Value = "'" & Format(Ubin(n), "0") & "-" & IIf(n <> nbin, Format(Ubin(n + 1), "0"), "   ")
                ' Column j+NT+1 is the per-bin Total column.
                .Cells(i + 1 + n, j + NT + 1).Value = IIf(ntot(n) > 0, ntot(n), "")
            Next n
            For m = 1 To NT
                .Cells(i + 1, j + m).Value = IIf(GR = True, GRdirs(m), Dirs(m))
                ' Row i+nbin+2 is the per-sector Total row, just below the last bin row i+nbin+1.
                .Cells(i + 1 + nbin + 1, j + m).Value = IIf(ntotUF(m) > 0, ntotUF(m), "")
            Next m

            .Cells(i + 1, j + NT + 1).Value = IIf(GR = True, "Σύνολο", "Total")
            aCell = .Cells(i + nbin + 2, j)
            aCell.Value = IIf(GR = True, "Σύνολο", "Total")
            ' NP fills the grand-total cell at the Total row and Total column crossing.
            .Cells(i + nbin + 2, j + NT + 1).Value = NP
            .Range(.Cells(i + 2, j + 1), .Cells(i + nbin + 2, j + NT + 1)).NumberFormat = "0"

            ' Inside rng, row 1 is the header, rows 2..nbin+1 are bins, row nbin+2 is the Total
            ' row, column 1 holds speed labels and column NT+2 is the Total column.
            rng = .Range(.Cells(i + 1, j), .Cells(i + nbin + 2, j + NT + 1))
            With rng 'Total distribution table
                .RowHeight = 10.5 'The default is 10.5
                With .Columns(1) 'wind speed column
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlMedium
                    .HorizontalAlignment = Excel.Constants.xlRight
                    .Font.Color = RGB(128, 0, 0)
                    .Font.Bold = True
                End With
                .Rows(1).HorizontalAlignment = Excel.Constants.xlRight
                .Rows(1).Font.Bold = True
                ' ColorTranslator.ToOle turns a .NET Color into the OLE colour integer Excel
                ' expects, the same kind of value RGB() returns.
                .Rows(1).Font.Color = ColorTranslator.ToOle(Color.White)
                .Rows(1).Interior.Color = RGB(128, 0, 0)
                .Borders.LineStyle = Excel.XlLineStyle.xlDouble
                .Borders.Weight = Excel.XlBorderWeight.xlThick
                .Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = Excel.XlLineStyle.xlLineStyleNone
                .Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = Excel.XlLineStyle.xlLineStyleNone
                ' Shades rng rows in pairs: for nbin=20 rows 2-3, 6-7, 10-11, 14-15 and 18-19 get
                ' the band colour, so pairs of bins alternate with unshaded pairs.
                For n = 2 To nbin Step 4
                    .Rows(n).Interior.Color = RGB(255, 255, 204)
                    .Rows(n + 1).Interior.Color = RGB(255, 255, 204)
                Next n
                ' Set after the header colour, so the Total column's header cell also turns
                ' silver. That is why its font is made black at the end of this block.
                .Columns(NT + 2).Interior.color = ColorTranslator.ToOle(Color.Silver)
                .Columns(NT + 2).Font.Bold = False
                .Rows(nbin + 2).Interior.color = ColorTranslator.ToOle(Color.Silver)
                .Rows(nbin + 2).Font.Bold = False
                .Rows(nbin + 2).Font.Color = ColorTranslator.ToOle(Color.Black)
                ' The grand-total cell is set bold again after its row and column were made
                ' non-bold.
                .Cells(nbin + 2, NT + 2).Font.Bold = True
                .Cells(1, NT + 2).Font.Color = ColorTranslator.ToOle(Color.Black)
            End With
            rng = Nothing

            aCell = .Cells(i + nbin + 3, j)
            If GR = True Then
                ' Str puts a leading space before a positive number, which supplies the space
                ' before the height value. The vane number is added only when nInstr(2) > 1.
                If SameNumUDIRHeights = True Then
                    aCell.Value = "Τα διαστήματα ταχυτήτων και οι τομείς διευθύνσεων αφορούν το ύψος των" & Str(Hagl(RefInstr(1))) & "μ."
                Else
                    aCell.Value = "Τα διαστήματα ταχυτήτων αφορούν το ύψος των" & Str(Hagl(RefInstr(1))) & "μ." & IIf(nInstr(2) > 1, "  (η διεύθυνση δίδεται από τον ανεμοδείκτη n°" & Str(RefInstr(2)) & ").", "")
                End If
            Else
                If SameNumUDIRHeights = True Then
                    aCell.Value = "Wind speed bins and dir.sectors refer to" & Str(Hagl(RefInstr(1))) & "m height"
                Else
                    aCell.Value = "Wind speed bins refer to" & Str(Hagl(RefInstr(1))) & "m height" & IIf(nInstr(2) > 1, ".  Direction sectors are based to vane n°" & Str(RefInstr(2)) & ".", ".")
                End If
            End If
            With aCell.Font
                .Color = ColorTranslator.ToOle(Color.Silver)
                .Bold = False
            End With
            aCell = Nothing
            ' Suitable days for crane works
            oXL.StatusBar = "Preparing the Tables Sheet...(Suitable days for O&M)"
            ' The crane table starts at row nbin+6, two rows below the footnote that sits on row
            ' nbin+4 when i is 1.
            j = 2
            i = nbin + 6
            aCell = .Cells(i, j)
            aCell.Font.Color = RGB(64, 49, 81) 'Colour of title row
            aCell.Font.Bold = True '-title row font
            aCell.Font.Size = 11
            If GR = True Then
                aCell.Value = "Αριθμός κατάλληλων ημερών για εργασίες με γερανό ( Uhub < 4bft συνεχώς, μεταξύ 7:00-17:00 )"
            Else
                aCell.Value = "Number of suitable days for crane works ( Uhub < 4bft non-stop, between 7:00-17:00 )"
            End If
            tempVar = InStr(1, aCell.Value, "(", CompareMethod.Text)
            ' Characters with only a start position runs to the end of the text, so everything
            ' from "(" on is shown not bold.
            aCell.Characters(tempVar).Font.Bold = False
            aCell = Nothing
            .Rows(i).RowHeight = 20 'defaults= 10.5

            ' Header row i+1 fills columns j..j+11 from rows 14 to 25 of TempData column 26.
            For m = 1 To 12
                ' Month headers come from column 26 of TempData, starting after row 13.
                .Cells(i + 1, j + m - 1).Value = oXL.Worksheets("TempData").Cells(m + 13, 26).value
            Next m
            .Cells(i + 1, j + 12).Value = IIf(GR = True, "Σύνολο", "Total")
            ' A live SUM over the twelve monthly cells, built from NR's result for the row's first
            ' and last month cells; blank months add nothing.
            .Cells(i + 2, j + 12).Formula = "=SUM(" & NR(i + 2, j, i + 2, j + 11) & ")"
            FileOpen(1, "monthly_days_for_crane_works.txt", OpenMode.Input)
            For m = 1 To 12
                ' Each month's record has five comma-separated values. All five are read so that
                ' the next month starts at the right value.
                Input(1, z) : Input(1, Ndx) : Input(1, Ndy) : Input(1, CompletePeriod) : Input(1, RDw)
                With .Cells(i + 2, j + m - 1)
                    ' Ndx is shown only when CompletePeriod is positive; other months stay blank
                    ' and drop out of the SUM.
                    If CompletePeriod > 0 Then
                        .Value = Ndx
                    Else
                        .Value = ""
                    End If
                End With
            Next m
            FileClose(1)
            If erasefiles = True Then Kill("monthly_days_for_crane_works.txt")

            ' Two rows by 13 columns; relative column 13 is the Total column.
            rng = .Range(.Cells(i + 1, j), .Cells(i + 2, j + 12))
            With rng 'Crane table
                .Font.Size = 8
                .RowHeight = 10.5 'The default is 10.5
                .Rows.HorizontalAlignment = Excel.Constants.xlCenter
                .Rows(1).Font.Bold = True
                ' Near-white header text on the dark title colour.
                .Rows(1).Font.Color = RGB(253, 253, 253)
                .Rows(1).Interior.Color = RGB(64, 49, 81) 'title row colour
                .Borders.LineStyle = Excel.XlLineStyle.xlDouble
                .Borders.Weight = Excel.XlBorderWeight.xlThick
                .Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = Excel.XlLineStyle.xlLineStyleNone
                .Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = Excel.XlLineStyle.xlLineStyleNone
                .Columns(13).Interior.color = ColorTranslator.ToOle(Color.Silver)
                .Columns(13).Font.Bold = False
                .Cells(2, 13).Font.Bold = True
                .Cells(1, 13).Font.Color = ColorTranslator.ToOle(Color.Black)
            End With
            rng = Nothing

            ' Monthly distribution
            oXL.StatusBar = "Preparing the Tables Sheet...(Monthly Data distributions/Ubin)"
            ' Row nbin+10 leaves one empty row below the crane data row at nbin+8.
            i = nbin + 10
            j = 1
            If Dir("12dd.txt", vbNormal) <> "" Then 'only when all 12 months are available
                aCell = .Cells(i, j)
                If GR = True Then
                    aCell.Value = "Κατανομή ταχυτήτων - Συνολικά και ανά μήνα"
                Else
                    aCell.Value = "Total and Monthly wind speed distributions"
                End If
                aCell.Font.Color = RGB(83, 141, 213)
                aCell.Font.Bold = True '-bold
                aCell.Font.Size = 11
                aCell = Nothing

                .Rows(i).RowHeight = 20 'defaults= 10.5
                aCell = .Cells(i + 1, j)
                aCell.Value = "m/s"
                'reads monthly data
                FileOpen(1, "12dd.txt", OpenMode.Input)
                ' Skips the header line.
                ligne = LineInput(1)
                For n = 1 To nbin + 4
                    ligne = LineInput(1)
                    For m = 1 To 14
                        ' Field m is 9 characters wide starting at column 5+(m-1)*9: m=1 takes
                        ' columns 5-13, m=2 takes 14-22, m=14 takes 122-130. Zero values are
                        ' written as blanks.
                        tempVar = Mid(ligne, 5 + (m - 1) * 9, 9)
                        .Cells(i + 1 + n, j + m).Value = IIf(tempVar <> 0.0, tempVar, "")
                    Next m
                    ' After the last bin line, two more lines are read and dropped so the next
                    ' read lands on the first summary line.
                    If n = nbin Then ligne = LineInput(1) : ligne = LineInput(1)
                    ' When Ok12mois is False, the 12-month column (j+2) is blanked for the four
                    ' summary rows only; its bin percentages stay.
                    If n > nbin And Ok12mois = False Then .Cells(i + 1 + n, j + 2).Value = ""
                Next n
                For n = 1 To nbin
                    aCell = .Cells(i + 1 + n, j)
                    aCell.Value = "'" & Format(Ubin(n), "0") & "-" & IIf(n <> nbin, Format(Ubin(n + 1), "0"), "   ")
                Next n
                .Cells(i + 1, j + 1).Value = IIf(GR = True, "Σύνολο", "Total")
                ' Column layout: j+1 Total, j+2 12-month, j+3..j+14 the calendar months from
                ' NamesOfMonths.
                .Cells(i + 1, j + 2).Value = IIf(GR = True, "12μ μ.ο.", "12month")

                For m = 1 To 12
                    .Cells(i + 1, j + 2 + m).Value = NamesOfMonths(m)
                Next m
                aCell = .Cells(i + nbin + 2, j)
                aCell.Value = "Umean"
                aCell = .Cells(i + nbin + 3, j)
                aCell.Value = "Weibull k"
                aCell = .Cells(i + nbin + 4, j)
                aCell.Value = "Weibull C"
                aCell = .Cells(i + nbin + 5, j)
                aCell.Value = "Avail."
                ' Bin rows are formatted as percentages, Umean and k as two decimals, C and
                ' availability as one decimal.
                .Range(.Cells(i + 2, j + 1), .Cells(i + nbin + 1, j + 14)).NumberFormat = "0.0%"
                .Range(.Cells(i + nbin + 2, j + 1), .Cells(i + nbin + 3, j + 14)).NumberFormat = "0.00"
                .Range(.Cells(i + nbin + 4, j + 1), .Cells(i + nbin + 5, j + 14)).NumberFormat = "0.0"
                rng = .Range(.Cells(i + 1, j), .Cells(i + nbin + 5, j + 14))
                With rng
                    .RowHeight = 10.5 'The default is 10.5
                    With .Columns(1) 'wind speed column
                        .Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                        .Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlMedium
                        .HorizontalAlignment = Excel.Constants.xlRight
                        .Font.Color = RGB(83, 141, 213)
                        .Font.Bold = True
                    End With
                    .Rows(1).HorizontalAlignment = Excel.Constants.xlCenter
                    .Rows(1).Font.Bold = True
                    .Rows(1).Font.Color = ColorTranslator.ToOle(Color.White)
                    .Rows(1).Interior.Color = RGB(83, 141, 213)
                    .Borders.LineStyle = Excel.XlLineStyle.xlDouble
                    .Borders.Weight = Excel.XlBorderWeight.xlThick
                    .Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = Excel.XlLineStyle.xlLineStyleNone
                    .Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = Excel.XlLineStyle.xlLineStyleNone
                    For n = 2 To nbin Step 4
                        .Rows(n).Interior.Color = RGB(242, 242, 242)
                        .Rows(n + 1).Interior.Color = RGB(242, 242, 242)
                    Next n
                    ' A string row address like "21:24" inside rng picks the four summary rows
                    ' relative to the table.
                    .Rows((nbin + 2) & ":" & (nbin + 5)).Interior.Color = RGB(221, 221, 221)
                    .Rows((nbin + 2) & ":" & (nbin + 5)).Font.Bold = True
                    .Rows((nbin + 2) & ":" & (nbin + 5)).Font.Color = ColorTranslator.ToOle(Color.Black)
                    .Columns(1).Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                    ' A vertical line after the 12-month column separates the overall columns from
                    ' the monthly ones.
                    .Columns(3).Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                End With
                rng = Nothing

                aCell = .Cells(i + nbin + 6, j)
                If GR = True Then
                    If SameNumUDIRHeights = True Then
                        aCell.Value = "Τα διαστήματα ταχυτήτων και οι τομείς διευθύνσεων αφορούν το ύψος των" & Str(Hagl(RefInstr(1))) & "μ."
                    Else
                        aCell.Value = "Τα διαστήματα ταχυτήτων αφορούν το ύψος των" & Str(Hagl(RefInstr(1))) & "μ." & IIf(nInstr(2) > 1, "  (η διεύθυνση δίδεται από τον ανεμοδείκτη n°" & Str(RefInstr(2)) & ").", "")
                    End If
                Else
                    If SameNumUDIRHeights = True Then
                        aCell.Value = "Wind speed bins and dir.sectors refer to" & Str(Hagl(RefInstr(1))) & "m height"
                    Else
                        aCell.Value = "Wind speed bins refer to" & Str(Hagl(RefInstr(1))) & "m height" & IIf(nInstr(2) > 1, ".  Direction sectors are based to vane n°" & Str(RefInstr(2)) & ".", ".")
                    End If
                End If
                With aCell.Font
                    .Color = ColorTranslator.ToOle(Color.Silver)
                    .Bold = False
                End With
                aCell = Nothing

                ' Monthly distribution at hub height
                j = 1
                ' The table spans rows i..i+nbin+6 including its footnote, so adding nbin+8 leaves
                ' one blank row. This advance happens even when no hub-height file exists.
                i = i + nbin + 8
                If Dir("12dd-hub.txt", vbNormal) <> "" Then
                    aCell = .Cells(i, j)
                    If GR = True Then
                        aCell.Value = "Κατανομή ταχυτήτων - Συνολικά και ανά μήνα στο ύψος των" & Str(HubHeight) & "μ"
                    Else
                        aCell.Value = "Total and Monthly wind speed distributions calculated at hub-height (" & Str(HubHeight) & "m )"
                    End If
                    aCell.Font.Color = ColorTranslator.ToOle(Color.Gray)
                    aCell.Font.Bold = True
                    aCell.Font.Size = 11
                    aCell = Nothing

                    .Rows(i).RowHeight = 20 'defaults= 10.5
                    aCell = .Cells(i + 1, j)
                    aCell.Value = "m/s"
                    ' Handle 2 is used because handle 1 is still reading 12dd.txt.
                    FileOpen(2, "12dd-hub.txt", OpenMode.Input)
                    ligne = LineInput(2)
                    For n = 1 To nbin + 4
                        ligne = LineInput(2)
                        For m = 1 To 14
                            tempVar = Mid(ligne, 5 + (m - 1) * 9, 9)
                            .Cells(i + 1 + n, j + m).Value = IIf(tempVar <> 0.0, tempVar, "")
                        Next m
                        ' Same layout as 12dd.txt: two lines are skipped between the bin rows and
                        ' the four summary rows.
                        If n = nbin Then ligne = LineInput(2) : ligne = LineInput(2)
                        If n > nbin And Ok12mois = False Then .Cells(i + 1 + n, j + 2).Value = ""
                    Next n
                    FileClose(2)
                    If erasefiles = True Then Kill("12dd-hub.txt")
                    For n = 1 To nbin
                        aCell = .Cells(i + 1 + n, j)
                        aCell.Value = "'" & Format(Ubin(n), "0") & "-" & IIf(n <> nbin, Format(Ubin(n + 1), "0"), "   ")
                    Next n
                    .Cells(i + 1, j + 1).Value = IIf(GR = True, "Σύνολο", "Total")
                    .Cells(i + 1, j + 2).Value = IIf(GR = True, "12μ μ.ο.", "12month")

                    For m = 1 To 12
                        .Cells(i + 1, j + 2 + m).Value = NamesOfMonths(m)
                    Next m
                    aCell = .Cells(i + nbin + 2, j)
                    aCell.Value = "Umean"
                    aCell = .Cells(i + nbin + 3, j)
                    aCell.Value = "Weibull k"
                    aCell = .Cells(i + nbin + 4, j)
                    aCell.Value = "Weibull C"
                    aCell = .Cells(i + nbin + 5, j)
                    aCell.Value = "Avail."
                    .Range(.Cells(i + 2, j + 1), .Cells(i + nbin + 1, j + 14)).NumberFormat = "0.0%"
                    .Range(.Cells(i + nbin + 2, j + 1), .Cells(i + nbin + 3, j + 14)).NumberFormat = "0.00"
                    .Range(.Cells(i + nbin + 4, j + 1), .Cells(i + nbin + 5, j + 14)).NumberFormat = "0.0"
                    rng = .Range(.Cells(i + 1, j), .Cells(i + nbin + 5, j + 14))
                    With rng
                        .RowHeight = 10.5 'The default is 10.5
                        With .Columns(1) 'wind speed column
                            .Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                            .Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlMedium
                            .HorizontalAlignment = Excel.Constants.xlRight
                            .Font.Color = ColorTranslator.ToOle(Color.Gray)
                            .Font.Bold = True
                        End With
                        .Rows(1).HorizontalAlignment = Excel.Constants.xlCenter
                        .Rows(1).Font.Bold = True
                        .Rows(1).Font.Color = ColorTranslator.ToOle(Color.White)
                        .Rows(1).Interior.Color = ColorTranslator.ToOle(Color.Gray)
                        .Borders.LineStyle = Excel.XlLineStyle.xlDouble
                        .Borders.Weight = Excel.XlBorderWeight.xlThick
                        .Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = Excel.XlLineStyle.xlLineStyleNone
                        .Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = Excel.XlLineStyle.xlLineStyleNone
                        For n = 2 To nbin Step 4
                            .Rows(n).Interior.Color = RGB(242, 242, 242)
                            .Rows(n + 1).Interior.Color = RGB(242, 242, 242)
                        Next n
                        .Rows((nbin + 2) & ":" & (nbin + 5)).Interior.Color = RGB(221, 221, 221)
                        .Rows((nbin + 2) & ":" & (nbin + 5)).Font.Bold = True
                        .Rows((nbin + 2) & ":" & (nbin + 5)).Font.Color = ColorTranslator.ToOle(Color.Black)
                        .Columns(1).Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                        .Columns(3).Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                    End With
                    rng = Nothing
                End If

                ' WaSP.tab
                oXL.StatusBar = "Preparing the Tables Sheet...(WaSP.tab measured)"
                j = 1
                ' The cursor advances by a fixed nbin+8 whether or not the hub-height table was
                ' written.
                i = i + nbin + 8

                If Dir("Wasp.tab", vbNormal) <> "" Then
                    aCell = .Cells(i, j)
                    aCell.Value = IIf(GR = True, "Πίνακας κατανομής δεδομένων σε format WASP.TAB", "Data distribution - format WASP.TAB")
                    aCell.Font.Color = RGB(79, 98, 40)
                    aCell.Font.Bold = True
                    aCell.Font.Size = 11
                    aCell = Nothing

                    .Rows(i).RowHeight = 20 'defaults= 10.5
                    ' Every line of the file is trimmed and written as text into column j, one row
                    ' per line, starting below the title. The file is not deleted.
                    FileOpen(11, "Wasp.tab", OpenMode.Input)
                    n = 0
                    Do Until EOF(11)
                        ligne = LineInput(11)
                        n = n + 1
                        aCell = .Cells(i + n, j)
                        aCell.Value = Trim(ligne)
                    Loop
                    FileClose(11)
                End If
                ' WaSP.tab at hubheight
                oXL.StatusBar = "Preparing the Tables Sheet...(WaSP.tab at hub height)"
                j = 1
                ' Fixed advance of nbin+6 rows, regardless of how many lines Wasp.tab had or
                ' whether it existed.
                i = i + nbin + 6

                If Dir("Wasp-hh.tab", vbNormal) <> "" Then 'file created only at hub height
                    aCell = .Cells(i, j)
                    aCell.Value = IIf(GR = True, "Πίνακας κατανομής δεδομένων στο ύψος πλήμνης σε format WASP.TAB", "Data distribution at hub-height - format WASP.TAB") & " "
                    aCell.Font.Color = RGB(79, 98, 40)
                    aCell.Font.Bold = True
                    aCell.Font.Size = 11
                    aCell = Nothing

                    .Rows(i).RowHeight = 20 'defaults= 10.5
                    ' Same line-by-line copy, using handle 12.
                    FileOpen(12, "Wasp-hh.tab", OpenMode.Input)
                    n = 0
                    Do Until EOF(12)
                        ligne = LineInput(12)
                        n = n + 1
                        aCell = .Cells(i + n, j)
                        aCell.Value = Trim(ligne)
                    Loop
                    FileClose(12)
                End If

                '---------Wind speed UheightUDIRbin distributions----------12 sectors
                ReDim ndd(NT + 1, nbin + 1)
                j = 1
                i = i + nbin + 6
                'Monthly distrib. headings
                aCell = .Cells(i, j)
                If GR = True Then
                    aCell.Value = "Κατανομές δεδομένων ανά μήνα"
                Else
                    aCell.Value = "Data distributions per Month"
                End If
                aCell.Font.Color = RGB(128, 0, 0)
                aCell.Font.Bold = True
                aCell.Font.Size = 11
                aCell = Nothing

                .Rows(i).RowHeight = 20 'defaults= 10.5
                ' Leaves one empty row under the section title before the first month.
                i = i + 2
                For iMonth = 1 To 12
                    oXL.StatusBar = "Preparing the Tables Sheet...(events/Ubin/DirSector for " & MonthName(iMonth)
                    ' Each month block in 12dd.txt starts with three lines that carry no counts,
                    ' followed by nbin+1 lines of counts.
                    ligne = LineInput(1) : ligne = LineInput(1) : tempVar = Mid(ligne, 7, 3)
                    ligne = LineInput(1)
                    For n = 1 To nbin + 1
                        ligne = LineInput(1)
                        For m = 1 To NT + 1
                            ' Fields are 6 characters wide from column 5: with NT=12, m=1 takes
                            ' columns 5-10 and m=13, the bin total, takes 77-82. The last line,
                            ' n=nbin+1, holds the sector totals.
                            ndd(m, n) = Mid(ligne, 5 + (m - 1) * 6, 6)
                        Next m
                    Next n
                    aCell = .Cells(i, j)
                    'month name and title
                    aCell.Value = oXL.Worksheets("Tempdata").Cells(iMonth + 1, 26).value & IIf(GR = True, ": Αριθμός δεδομένων ανά διεύθυνση και ταχύτητα ανέμου", ": Number of data vs wind speed & direction")
                    aCell.Font.Color = RGB(128, 0, 0)
                    aCell.Font.Bold = True
                    aCell.Font.Size = 11
                    aCell = Nothing

                    .Rows(i).RowHeight = 20 'defaults= 10.5
                    ' Months with a zero grand total get only their title row and a count note.
                    If ndd(NT + 1, nbin + 1) <> 0 Then
                        aCell = .Cells(i + 1, j)
                        aCell.Value = "m/s"
                        For m = 1 To NT
                            For n = 1 To nbin
                                If ndd(m, n) > 0 Then .Cells(i + 1 + n, j + m).Value = ndd(m, n)
                            Next n
                        Next m
                        For n = 1 To nbin
                            aCell = .Cells(i + 1 + n, j)
                            aCell.Value = "'" & Format(Ubin(n), "0") & "-" & IIf(n <> nbin, Format(Ubin(n + 1), "0"), "   ")
                            ' Per-bin totals go into the Total column, blank when zero, as in the
                            ' first table.
                            .Cells(i + 1 + n, j + NT + 1).Value = IIf(ndd(NT + 1, n) > 0, ndd(NT + 1, n), "")
                        Next n
                        For m = 1 To NT
                            .Cells(i + 1, j + m).Value = IIf(GR = True, GRdirs(m), Dirs(m))
                            ' Per-sector totals go into the Total row below the last bin.
                            .Cells(i + 1 + nbin + 1, j + m).Value = IIf(ndd(m, nbin + 1) > 0, ndd(m, nbin + 1), "")
                        Next m
                        .Cells(i + 1, j + NT + 1).Value = IIf(GR = True, "Σύνολο", "Total")
                        aCell = .Cells(i + nbin + 2, j)
                        aCell.Value = IIf(GR = True, "Σύνολο", "Total")
                        ' Same formatting as the first table, so the yearly and monthly tables
                        ' look alike.
                        .Cells(i + nbin + 2, j + NT + 1).Value = ndd(NT + 1, nbin + 1)
                        .Range(.Cells(i + 2, j + 1), .Cells(i + nbin + 2, j + NT + 1)).NumberFormat = "0"
                        rng = .Range(.Cells(i + 1, j), .Cells(i + nbin + 2, j + NT + 1))
                        With rng
                            .RowHeight = 10.5 'The default is 10.5
                            With .Columns(1) 'wind speed column
                                .Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                                .Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlMedium
                                .HorizontalAlignment = Excel.Constants.xlRight
                                .Font.Color = RGB(128, 0, 0)
                                .Font.Bold = True
                            End With
                            .Rows(1).HorizontalAlignment = Excel.Constants.xlRight
                            .Rows(1).Font.Bold = True
                            .Rows(1).Font.Color = ColorTranslator.ToOle(Color.White)
                            .Rows(1).Interior.Color = RGB(128, 0, 0)
                            .Borders.LineStyle = Excel.XlLineStyle.xlDouble
                            .Borders.Weight = Excel.XlBorderWeight.xlThick
                            .Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = Excel.XlLineStyle.xlLineStyleNone
                            .Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = Excel.XlLineStyle.xlLineStyleNone
                            For n = 2 To nbin Step 4
                                .Rows(n).Interior.Color = RGB(255, 255, 204)
                                .Rows(n + 1).Interior.Color = RGB(255, 255, 204)
                            Next n
                            .Columns(NT + 2).Interior.color = ColorTranslator.ToOle(Color.Silver)
                            .Columns(NT + 2).Font.Bold = False
                            .Rows(nbin + 2).Interior.color = ColorTranslator.ToOle(Color.Silver)
                            .Rows(nbin + 2).Font.Bold = False
                            .Rows(nbin + 2).Font.Color = ColorTranslator.ToOle(Color.Black)
                            .Cells(nbin + 2, NT + 2).Font.Bold = True
                            .Cells(1, NT + 2).Font.Color = ColorTranslator.ToOle(Color.Black)
                        End With
                        rng = Nothing
                        aCell = .Cells(i + nbin + 3, j)
                        If GR = True Then
                            If SameNumUDIRHeights = True Then
                                aCell.Value = "Τα διαστήματα ταχυτήτων και οι τομείς διευθύνσεων αφορούν το ύψος των" & Str(Hagl(RefInstr(1))) & "μ."
                            Else
                                aCell.Value = "Τα διαστήματα ταχυτήτων αφορούν το ύψος των" & Str(Hagl(RefInstr(1))) & "μ." & IIf(nInstr(2) > 1, "  (η διεύθυνση δίδεται από τον ανεμοδείκτη n°" & Str(RefInstr(2)) & ").", "")
                            End If
                        Else
                            If SameNumUDIRHeights = True Then
                                aCell.Value = "Wind speed bins and dir.sectors refer to" & Str(Hagl(RefInstr(1))) & "m height"
                            Else
                                aCell.Value = "Wind speed bins refer to" & Str(Hagl(RefInstr(1))) & "m height" & IIf(nInstr(2) > 1, ".  Direction sectors are based to vane n°" & Str(RefInstr(2)) & ".", ".")
                            End If
                        End If
                        With aCell.Font
                            .Color = ColorTranslator.ToOle(Color.Silver)
                            .Bold = False
                        End With
                        aCell = Nothing
                        ' Title at i, table at i+1..i+nbin+2, footnote at i+nbin+3, so the next
                        ' month's title sits directly below the footnote.
                        i = i + nbin + 4
                    Else
                        aCell = .Cells(i, j + 2)
                        ' Written on the title row in column j+2; Str gives a leading space, as in
                        ' " 0 data".
                        aCell.Value = Str(ndd(NT + 1, nbin + 1)) & " data"
                        aCell = Nothing
                        ' Only one row is used for an empty month.
                        i = i + 1
                    End If
                Next iMonth
                ' Closes the handle opened on 12dd.txt for the 12-month table, once all twelve
                ' month blocks have been read.
                FileClose(1)
                If erasefiles = True Then Kill("12dd.txt")
            End If
            '------------End of wind speed distributions for each month
            j = 1
            ' When 12dd.txt is absent, i is still nbin+10 here, so this block lands on row
            ' nbin+14.
            i = i + 4
            aCell = .Cells(i, j)
            aCell.Font.Color = RGB(51, 102, 255)
            aCell.Font.Bold = True
            aCell.Font.Size = 11
            aCell.Value = IIf(GR = True, "Μέγ. αριθμός διαδοχικών περιστροφών ανεμοδείκτη", "Max. successive wind vane rotations")
            aCell = Nothing
            aCell = .Cells(i + 1, j)
            aCell.Value = IIf(GR = True, "αριστερόστροφα (Α-Β-Δ)", "counter-clockwise (E-N-W)")
            aCell = .Cells(i + 2, j)
            aCell.Value = IIf(GR = True, "δεξιόστροφα (Δ-Β-Α)", "clockwise (W-N-E)")
            ' rot_minus is written with its sign flipped and rot_plus as is, both in column j+6.
            .Cells(i + 1, j + 6).Value = -rot_minus
            .Cells(i + 2, j + 6).Value = rot_plus
        End With '#####   With TablesSheet    " ######
        Erase ndd, events, DDvsUF, tot, ntot, totUF, ntotUF

        oXL.StatusBar = "Preparing Tables & 3D Sheet..."
        ' Leaves the first table's grand-total cell selected.
        TablesSheet.Cells(k + nbin + 2, l + NT + 1).Activate()
        ' Restores the first table's origin so the chart series below point at the overall counts,
        ' not at the last section written.
        i = k : j = l
        '-----------------3D DATA ROSE-----------------------------------------
        With oXL.Worksheets("3D").ChartObjects("Chart 2").Chart
            Dim b As Integer
            ' The chart must end up with exactly NT series, one per sector.
            b = .SeriesCollection.Count
            If b > NT Then
                ' Deletes from the highest index down so the remaining series keep their indexes
                ' while the loop runs.
                For l = b To NT + 1 Step -1
                    .SeriesCollection(l).Delete()
                Next l
            End If
            For m = 1 To NT
                If m > b Then
                    ' A new series copies fill and border colour from the one before it, so with 8
                    ' series and NT=12, series 9 to 12 all take series 8's colours.
                    .SeriesCollection.NewSeries()
                    .SeriesCollection(m).Interior.Color = .SeriesCollection(m - 1).Interior.Color
                    .SeriesCollection(m).Border.Color = .SeriesCollection(m - 1).Border.Color
                End If
                ' The series name is a formula link to the sector's header cell, so it follows the
                ' Greek or English caption on the sheet.
                .SeriesCollection(m).Name = "=Tables!" & Correlate.IndexToString(i + 1, j + m)
                ' X values are the speed-bin labels in rows i+2..i+nbin+1 and values are the
                ' sector's column. The Total row is left out, and blank cells mark zero counts.
                .SeriesCollection(m).XValues = "Tables!" & NR(i + 2, j, i + nbin + 1, j)
                .SeriesCollection(m).Values = "Tables!" & NR(i + 2, j + m, i + nbin + 1, j + m)
            Next m
            ' The chart title follows the GR language setting.
            .ChartTitle.Text = IIf(GR = True, "Κατανομή δεδομένων ανά διεύθυνση και ταχύτητα ανέμου", "Data distribution vs Wind Speed & Wind Direction")
        End With
        aCell = Nothing
        TablesSheet = Nothing
    End Sub

End Module
