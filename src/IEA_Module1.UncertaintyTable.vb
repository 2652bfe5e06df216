' Builds the "UncertTable" worksheet, which compares lidar (RSD) wind speed with the reference cup
' speed, bin by bin. Reference speeds, lidar speeds and relative deviations are each copied into
' the shared wrk array and binned by std_U_bin. Summary statistics of the deviations go to the
' IEC1 chart text box. Each bin with enough samples then gets a table row: some values are
' computed here and some are Excel formulas. The code relies on module-level MyData, np, nUbins,
' nqStat, numUbin and DirOK, and on the column numbers being set before the call.
Option Strict Off
Option Explicit On
Imports AddinExpress.MSO

Partial Module IEA_Module1

    Sub UncertaintyTable(ByVal oxl As Excel.Application)
        Dim Tbl1 As Excel.Worksheet
        ' The code reads row 0 of these per-bin tables as the bin average, row 1 as the standard
        ' deviation, row 2 as the minimum and row 3 as the maximum, as the sheet headers label
        ' them.
        Dim TCup(nqStat - 1, nUbins - 1), TLidar(,), RSDdev(,) As Single
        Dim I, J As Integer
        Dim NA(nUbins - 1), NLidar(), NDev() As Integer, TotDevAve, TotDevStD As Single ' average & std of deviations between lidar and ref wind speed
        Dim DevCup(), DevRSD() As Single
        Dim Uref, Ulidar As Single
        Dim Tmp As String
        Dim Sq1, Sq2, Sq3, Sq4, Sq5, Sq6, Sq7, Sq8, Sq9, Sq10, StatUnc, CupUnc As Single

        ReDim wrk(np - 1)
        For I = 0 To np - 1
            wrk(I) = MyData(I, UrefColNumber - 1)
        Next I
        ' Bins the reference cup speeds into TCup, with the sample count of each bin in NA. NA
        ' alone later decides which bins are written.
        Call std_U_bin(wrk(0), np, nUbins, numUbin(0), TCup(0, 0), NA(0), 6, DirOK(0))
        wrk = Nothing
        ReDim TLidar(nqStat - 1, nUbins - 1)
        ReDim NLidar(nUbins - 1)
        ReDim wrk(np - 1)
        For I = 0 To np - 1
            wrk(I) = MyData(I, UrefLidarColNumber - 1)
        Next I
        ' Bins the lidar speeds the same way into TLidar, so its bin columns line up with those of
        ' TCup.
        Call std_U_bin(wrk(0), np, nUbins, numUbin(0), TLidar(0, 0), NLidar(0), 6, DirOK(0))
        wrk = Nothing

        ReDim DevCup(np - 1)
        ReDim DevRSD(np - 1)
        jj = 0
        ReDim RSDdev(nqStat - 1, nUbins - 1)
        ReDim NDev(nUbins - 1)

        ReDim wrk(np - 1)
        For I = 0 To np - 1
            Uref = MyData(I, UrefColNumber - 1)
            Ulidar = MyData(I, UrefLidarColNumber - 1)
            ' Relative deviation for every sample. Uref = 8 and Ulidar = 8.2 give 0.025. With
            ' Single arithmetic, Uref = 0 gives Infinity or NaN rather than an exception.
            wrk(I) = (Ulidar - Uref) / Uref
            ' Only valid-direction samples with Uref from 4 to 16 m/s inclusive feed the text-box
            ' statistics. jj packs them at the front of DevCup and DevRSD.
            If IsValidDir(I) And Uref >= 4 And Uref <= 16 Then
                DevRSD(jj) = Ulidar - Uref
                DevCup(jj) = wrk(I)
                jj = jj + 1
            End If
        Next I

        ' Only the first jj entries are used. tmp3 takes the outputs that are not needed.
        Call basicstats(DevCup(0), jj, tmp1, tmp2, tmp3, tmp3, tmp3)
        tmp1 = tmp1 * 100.0
        tmp2 = tmp2 * 100.0
        Call basicstats(DevRSD(0), jj, tmp4, tmp5, tmp3, tmp3, tmp3)
        DevRSD = Nothing
        DevCup = Nothing
        ' Percent values come from DevCup and m/s values from DevRSD; the example above would add
        ' 2.50% and 0.20m/s to the means.
        Tmp = "Mean deviation: " & Format(tmp1, "#0.00") & "%  " & Format(tmp4, "#0.00") & "m/s" & vbCrLf & "SDV of deviations: " & Format(tmp2, "#0.00") & "%  " & Format(tmp5, "#0.00") & "m/s"
        oxl.Worksheets("Graphs").ChartObjects("IEC1").Chart.TextBoxes("IEC1txtbox").text = Tmp

        ' This binning uses every sample's relative deviation, not only the 4 to 16 m/s subset,
        ' and fills the AveDev column.
        Call std_U_bin(wrk(0), np, nUbins, numUbin(0), RSDdev(0, 0), NDev(0), 6, DirOK(0))
        wrk = Nothing

        ' The rename runs first so that an existing Sheet4 is reused; the create call then
        ' guarantees the sheet exists.
        Call RenameSheet(oxl, "Sheet4", "UncertTable")
        Call CreateSheetIfNotExist(oxl, "UncertTable")

        Tbl1Row = 1
        Tbl1Col = 1

        Tbl1 = oxl.Worksheets("UncertTable")
        With Tbl1
            .Cells.Clear()

            .Activate()
            rng = oxl.Range(.Cells(Tbl1Row, Tbl1Col), .Cells(Tbl1Row + nUbins, Tbl1Col + 21))  'One extra for the header, one for 0-based arrays
            With rng
                .Cells(1, 1) = "UcupAve[m/s]"
                .Cells(1, 2) = "URsdAve[m/s]"
                .Cells(1, 3) = "NumberOfData"
                .Cells(1, 4) = "URsdMax[m/s]"
                .Cells(1, 5) = "URsdMin[m/s]"
                .Cells(1, 6) = "σURsd[m/s]"
                .Cells(1, 7) = "σURsd/√n[m/s]"
                .Cells(1, 8) = "σURsd/√n/Uref[%]"
                .Cells(1, 9) = "AveDev[%]"
                .Cells(1, 10) = "UcupUncert[%]"
                .Cells(1, 11) = "RSDMountUncert[%]"
                .Cells(1, 12) = "SiteUncert[%]"
                .Cells(1, 13) = "UrsdUncert[%]"
                .Cells(1, 14) = "FreqDistr[%]"
                .Cells(1, 15) = "WeightedTotUncert[%]"
                .Cells(1, 17) = "+Uncert-AveDev[%]"
                .Cells(1, 18) = "-Uncert-AveDev[%]"

                'That is not very efficient, and it was designed just to make the lines
                'following shorter and more legible
                Dim A1 As Single = WTunc
                Dim A2 As Single = ClassK
                Dim A3 As Single = cup_mnt_unc
                Dim A4 As Single = finial_unc
                Dim A5 As Single = 0 'value for cup over-speeding factor, meaningless
                Dim A6 As Single = 0 'value for calibration factor uncertainty, meaningless
                Dim A7 As Single = 0 'value for calibration factor correction slope, meaningless
                Dim A8 As Single = daq_unc
                Dim A11 As Single = 16 'logger number of bits
                Dim A12 As Single = 20 ' logger full scale

                Dim A13 As Single = 0.05 'cup diameter given in m
                Dim A14 As Single = 0.05 ' PT100 diameter given in m

                For I = 0 To nUbins - 1
                    ' Bins with fewer than 3 reference samples are skipped and their rows stay
                    ' blank, which the SUM ranges below tolerate.
                    If NA(I) < 3 Then GoTo 10
                    .Cells(I + 2, 1) = TCup(0, I)
                    Uref = TCup(0, I)
                    .Cells(I + 2, 2) = TLidar(0, I)
                    Ulidar = TLidar(0, I)
                    .Cells(I + 2, 3) = NA(I)
                    .Cells(I + 2, 4) = TLidar(3, I)
                    .Cells(I + 2, 5) = TLidar(2, I)
                    .Cells(I + 2, 6) = TLidar(1, I)
                    ' Standard error of the lidar mean. σ = 0.3 m/s with 9 samples gives 0.1 m/s;
                    ' at a 8 m/s bin average, the next column shows 1.25%.
                    .Cells(I + 2, 7) = TLidar(1, I) / Math.Sqrt(NA(I))
                    .Cells(I + 2, 8) = (TLidar(1, I) / Math.Sqrt(NA(I))) * 100 / TCup(0, I)
                    .Cells(I + 2, 9) = RSDdev(0, I) * 100.0

                    ' Each Sq term is a squared uncertainty in m/s. They are combined by
                    ' root-sum-square at the CupUnc line and turned into a percentage of Uref.
                    Sq1 = A1 ^ 2
                    Sq2 = ((0.05 + 0.005 * Uref) * A2 / Math.Sqrt(3)) ^ 2
                    Sq3 = ((A3 / 100.0 * Uref)) ^ 2
                    Sq4 = ((A4 / 100.0 * Uref)) ^ 2
                    Sq5 = ((A5 / 100.0 * Uref) / Math.Sqrt(3)) ^ 2
                    Sq6 = ((A6 / 100.0 * Uref) / Math.Sqrt(3)) ^ 2
                    Sq7 = (A7 * A13 / Math.Sqrt(3)) ^ 2
                    Sq8 = ((A8 / 100.0 * Uref) / Math.Sqrt(3)) ^ 2
                    Sq8 = ((A8) ^ 2) ' the data acquisition uncertainty doesn't depend on the measured wind speed value
                    Sq9 = ((A12 / (2 ^ A11) / Math.Sqrt(3)) * A14) ^ 2
                    Sq9 = 0 ' abandoned because it has been proven in the past that the overall effect is negligible
                    ' The floating-mast term is added only when IsFloatMast is set; otherwise it
                    ' contributes nothing.
                    If IsFloatMast Then Sq10 = (((0.005 * Uref) + 0.08) / Math.Sqrt(3)) ^ 2 Else Sq10 = 0
                    CupUnc = Math.Sqrt(Sq1 + Sq2 + Sq3 + Sq4 + Sq5 + Sq6 + Sq7 + Sq8 + Sq9 + Sq10) / Uref * 100 'uncertainty in percentage
                    ' Statistical uncertainty of the reference mean, in percent, computed like
                    ' column 8 but from the cup spread.
                    StatUnc = (TCup(1, I) / Math.Sqrt(NA(I))) * 100 / TCup(0, I)
                    .Cells(I + 2, 10) = Math.Sqrt((StatUnc ^ 2) + (CupUnc ^ 2))
                    ' A cosine term with a fixed angle, scaled by Ulidar/Uref, expressed in
                    ' percent.
                    .Cells(I + 2, 11) = Ulidar * (1 - Math.Cos(0.01570875)) / Uref * 100
                    .Cells(I + 2, 12) = 0.01 * DistRsdMast / MeasHeight
                    ' Its arguments point at sheet columns 8 to 12 of the same row, so the RSD
                    ' uncertainty is the root-sum-square of those five percentages.
                    .Cells(I + 2, 13).formula = "=SQRT(SUMSQ(" & NR(Tbl1Row + I + 1, Tbl1Col + 7, Tbl1Row + I + 1, Tbl1Col + 11) & "))"
                    ' Bin count over the total count written below the table, times 100.
                    .Cells(I + 2, 14).formula = "=" & NumRC(Tbl1Row + I + 1, Tbl1Col + 2) & "/" & NumRC(Tbl1Row + nUbins + 1, Tbl1Col + 2) & "*100.0"
                    ' Column 13 times column 14 over 100, so these cells sum to the
                    ' frequency-weighted uncertainty.
                    .Cells(I + 2, 15).formula = "=" & NumRC(Tbl1Row + I + 1, Tbl1Col + 12) & "*" & NumRC(Tbl1Row + I + 1, Tbl1Col + 13) & "/100.0" 'percentage variant
                    ' Column 17 is sqrt(col13² − col9²)/100 and column 18 is its negative. Excel
                    ' shows an error where AveDev exceeds the total.
                    .Cells(I + 2, 17).formula = "=SQRT(" & NumRC(Tbl1Row + I + 1, Tbl1Col + 12) & "^2 - " & NumRC(Tbl1Row + I + 1, Tbl1Col + 8) & "^2)/100"
                    .Cells(I + 2, 18).formula = "=-" & NumRC(Tbl1Row + I + 1, Tbl1Col + 16)
10:
                Next
                .Columns(7).NumberFormat = "General"
                .Columns(8).NumberFormat = "General"
                .Columns(9).NumberFormat = "General"
                .Columns(10).NumberFormat = "General"
                .Columns(11).NumberFormat = "General"
                .Columns(12).NumberFormat = "General"
                .Columns(13).NumberFormat = "General"
                .Columns(14).NumberFormat = "General"
                .Columns(15).NumberFormat = "General"
                ' Row 2 holds the first bin, which the totals below leave out, so it is greyed.
                .Rows(2).font.color = ColorTranslator.ToOle(System.Drawing.Color.Silver)
            End With
            ' Sums the counts from sheet row 3 to row nUbins + 1, which skips the first bin.
            ' Column 14 is divided by this total.
            .Cells(Tbl1Row + nUbins + 1, Tbl1Col + 2).formulalocal = "=SUM(" & NR(Tbl1Row + 2, Tbl1Col + 2, Tbl1Row + nUbins, Tbl1Col + 2) & ")"
            .Cells(Tbl1Row + nUbins + 1, Tbl1Col + 2).font.bold = True
            ' Column 14 totals 100 when every bin from row 3 on is filled.
            .Cells(Tbl1Row + nUbins + 1, Tbl1Col + 13).formula = "=SUM(" & NR(Tbl1Row + 2, Tbl1Col + 13, Tbl1Row + nUbins, Tbl1Col + 13) & ")"
            ' The weighted total uncertainty is the table's main result. It is highlighted and
            ' left selected.
            .Cells(Tbl1Row + nUbins + 1, Tbl1Col + 14).formula = "=SUM(" & NR(Tbl1Row + 2, Tbl1Col + 14, Tbl1Row + nUbins, Tbl1Col + 14) & ")"
            .Cells(Tbl1Row + nUbins + 1, Tbl1Col + 14).font.bold = True
            .Cells(Tbl1Row + nUbins + 1, Tbl1Col + 14).Font.color = ColorTranslator.ToOle(System.Drawing.Color.Teal)
            .Cells(Tbl1Row + nUbins + 1, Tbl1Col + 14).numberformat = "0.00"
            .Cells(Tbl1Row + nUbins + 1, Tbl1Col + 14).select()
        End With
        ' Releases the local bin arrays; the shared wrk array was already cleared after each use.
        Erase TCup, NA, TLidar, NLidar, RSDdev, NDev
    End Sub

End Module
