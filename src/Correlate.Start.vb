Imports System.Globalization

Partial Module Correlate

    ''' <summary>
    ''' Runs the correlation of the two series set in sheet WindCorr (the ribbon's Calculate
    ''' Correlations button). The settings are WindCorr!A1:A18 (labels in column B); the results go
    ''' below row 18 and the synchronised or predicted series to a file in WrkDir.
    ''' </summary>
    Public Sub Start(ByVal oxl As Excel.Application)
        Dim abort As Boolean, i, k, s As Integer
        Dim c(18) As Object, col1(5), col2(5) As Integer

        ' The working folder and separators, then the licence check as the analysis makes it.
        ' demo_corr stays set for a key that unlocks the analysis only, so it gates the correlation.
        SetWorkingFolder(oxl)
        CheckLicence()
        If demo_corr Then MsgBox("You are using the DEMO version: the correlation is limited to 1 month of data of each series.", MsgBoxStyle.Exclamation, "WindRose - DEMO")

        zz(16) = 0
        ReadStringWithUserControlParameters(abort, True)
        If abort Then Exit Sub
        ConnectStringWithInputValues()
        WaspTabAdjustment()

        ' The settings. The columns of a series are listed in one cell in the Input sheet's order:
        ' wind speed, direction, Usdv, gust, time, date (0 or missing = none).
        Dim ws As Object = oxl.Worksheets("WindCorr")
        For i = 1 To 18 : c(i) = ws.Cells(i, 1).Value : Next
        ColumnsOf(c(2), col1) : ColumnsOf(c(5), col2)
        SkipSDVs = Value(c(16) & "") = 1 : SkipGusts = Value(c(17) & "") = 1
        If SkipSDVs Then col1(2) = 0 : col2(2) = 0
        If SkipGusts Then col1(3) = 0 : col2(3) = 0
        qU1 = col1(0) : qDir1 = col1(1) : qUsdv1 = col1(2) : qUgust1 = col1(3)
        qU2 = col2(0) : qDir2 = col2(1) : qUsdv2 = col2(2) : qUgust2 = col2(3)
        SyncTimeSeries = Value(c(7) & "") = 1 : PredictTimeSeries = Value(c(7) & "") = 2
        Hour_shift = Value(c(8) & "")
        Ucalm = Value(c(13) & "")
        IsCupLidar = Value(c(15) & "") = 1
        Dim nsec As Integer = Math.Max(1, CInt(Value(c(14) & "")))
        Dim outFile As String = WrkDir & IIf(Trim(c(18) & "") = "", "WindCorr.txt", Trim(c(18) & ""))
        ' Empty period cells mean the first and the last data.
        Dim per() As Date = {Date.MinValue, Date.MaxValue, Date.MinValue, Date.MaxValue}
        For i = 0 To 3
            If Trim(c(9 + i) & "") <> "" Then
                If Not IsDate(c(9 + i)) Then
                    MsgBox("Invalid date at WindCorr!A" & (9 + i), MsgBoxStyle.Critical, "WindRose: Wrong input")
                    ws.Cells(9 + i, 1).Activate() : Exit Sub
                End If
                per(i) = CDate(c(9 + i))
            End If
        Next
        If Not (SyncTimeSeries Or PredictTimeSeries) Then
            MsgBox("WindCorr!A7 must be 1 (synchronise) or 2 (predict)", MsgBoxStyle.Critical, "WindRose: Wrong input")
            ws.Cells(7, 1).Activate() : Exit Sub
        End If
        For i = 1 To 4 Step 3
            If Trim(c(i) & "") = "" OrElse Dir(Trim(c(i) & "")) = "" Then
                MsgBox("File: " & c(i) & " does NOT exist !", MsgBoxStyle.Critical, "WindRose: Wrong input")
                ws.Cells(i, 1).Activate() : Exit Sub
            End If
        Next

        ' Series 1 (reference) as read; series 2 (target) shifted by Hour_shift.
        Dim t1(), t2() As Date, x1()(), x2()() As Single
        np1 = ReadCorrSeries(Trim(c(1) & ""), col1, Value(c(3) & ""), 0, per(0), per(1), t1, x1)
        np2 = ReadCorrSeries(Trim(c(4) & ""), col2, Value(c(6) & ""), Hour_shift, per(2), per(3), t2, x2)
        If np1 > 0 Then SeriesPeriod(t1, np1, from1, to1)
        If np2 > 0 Then SeriesPeriod(t2, np2, from2, to2)

        ' Pairs: records of the two series with the same time (after the shift); the common period
        ' is then the overlap of the two periods. Pair k is record p1(k) of series 1 and record p2(k)
        ' of series 2, in the order of series 2; a time found twice in series 1 pairs its first record.
        Dim idx As New Dictionary(Of Date, Integer), p1(np2), p2(np2), nPairs As Integer
        For i = 0 To np1 - 1
            If Not idx.ContainsKey(t1(i)) Then idx.Add(t1(i), i)
        Next
        nPairs = 0
        For k = 0 To np2 - 1
            If idx.TryGetValue(t2(k), i) Then p1(nPairs) = i : p2(nPairs) = k : nPairs += 1
        Next
        If nPairs < 3 Then
            MsgBox("Too few concurrent records of the two series in the WindCorr periods !" & vbCrLf & vbCrLf &
                   "Series 1: " & np1 & " records, series 2: " & np2 & " records, concurrent: " & nPairs, MsgBoxStyle.Critical, "WindRose")
            Exit Sub
        End If

        ' Least squares of U2 on U1 per direction sector of series 1 (sector 1 centred on north),
        ' and over all pairs (index 0). Calms (U1 < Ucalm) have no sector, and pairs beyond the last
        ' 1 m/s bin (U1 >= NUbinmax, or < 0) are left out as implausible.
        Dim n(nsec), ok(nsec) As Integer, sx(nsec), sy(nsec), sxx(nsec), syy(nsec), sxy(nsec) As Double
        Dim bn(NUbinmax - 1) As Integer, bx(NUbinmax - 1), by(NUbinmax - 1) As Double
        For k = 0 To nPairs - 1
            Dim u1 As Double = x1(p1(k))(0), u2 As Double = x2(p2(k))(0)
            If u1 < 0 Or u1 >= NUbinmax Then Continue For
            ' Every pair counts in the sums of all pairs, and in those of its sector if it has one.
            n(0) += 1 : sx(0) += u1 : sy(0) += u2 : sxx(0) += u1 * u1 : syy(0) += u2 * u2 : sxy(0) += u1 * u2
            s = RecordSector(x1(p1(k)), nsec)
            If s <> 0 Then
                n(s) += 1 : sx(s) += u1 : sy(s) += u2 : sxx(s) += u1 * u1 : syy(s) += u2 * u2 : sxy(s) += u1 * u2
            End If
            bn(Int(u1)) += 1 : bx(Int(u1)) += u1 : by(Int(u1)) += u2
        Next
        ' Central sums; slope a, offset b, correlation r, residual standard deviation e (n - 2
        ' degrees of freedom) and the standard errors of a and b. Three pairs at least per regression.
        Dim a(nsec), b(nsec), r(nsec), e(nsec), m1(nsec), m2(nsec) As Double
        For s = 0 To nsec
            If n(s) = 0 Then Continue For
            m1(s) = sx(s) / n(s) : m2(s) = sy(s) / n(s)
            sxx(s) -= n(s) * m1(s) ^ 2 : syy(s) -= n(s) * m2(s) ^ 2 : sxy(s) -= n(s) * m1(s) * m2(s)
            If n(s) < 3 Or sxx(s) <= 0 Or syy(s) <= 0 Then Continue For
            ok(s) = 1
            a(s) = sxy(s) / sxx(s) : b(s) = m2(s) - a(s) * m1(s)
            r(s) = sxy(s) / Math.Sqrt(sxx(s) * syy(s))
            e(s) = Math.Sqrt(Math.Max(0, syy(s) - a(s) * sxy(s)) / (n(s) - 2))
        Next
        If ok(0) = 0 Then
            MsgBox("The concurrent wind speeds do not vary: no regression is possible !", MsgBoxStyle.Critical, "WindRose")
            Exit Sub
        End If

        ' Results below row 18: counts and periods, the regression table, the mode's result, the bins.
        ws.Range(ws.Cells(19, 1), ws.Cells(300, 10)).ClearContents()
        Dim row As Integer = 20
        WriteResultRow(ws, row, {IIf(SyncTimeSeries, "Synchronisation of the two series", "Long-term prediction of series 2")})
        WriteResultRow(ws, row, {"Series 1 records", np1, from1, to1})
        WriteResultRow(ws, row, {"Series 2 records", np2, from2, to2})
        WriteResultRow(ws, row, {"Concurrent records", nPairs})
        WriteResultRow(ws, row, {"Sector", "Direction", "N", "Mean U1", "Mean U2", "R", "Slope", "Offset", "SE slope", "SE offset"})
        ' The sectors 1 to nsec when series 1 has directions, then all pairs (0).
        Dim nSectorRows As Integer = IIf(qDir1 > 0, nsec, 0)
        For k = 1 To nSectorRows + 1
            If k <= nSectorRows Then s = k Else s = 0
            Dim lbl As Object = IIf(s = 0, "All", s), dirc As Object = IIf(s = 0, "", (s - 1) * 360 / nsec)
            If ok(s) = 1 Then
                WriteResultRow(ws, row, {lbl, dirc, n(s), m1(s), m2(s), r(s), a(s), b(s), e(s) / Math.Sqrt(sxx(s)), e(s) * Math.Sqrt(1 / n(s) + m1(s) ^ 2 / sxx(s))})
            Else
                WriteResultRow(ws, row, {lbl, dirc, n(s)})
            End If
        Next
        row += 1

        Dim lines() As String, inv As CultureInfo = CultureInfo.InvariantCulture
        If SyncTimeSeries Then
            ' The standard error of the regression at the concurrent mean, in % of the mean of series 2.
            tot_uncert_sync = 100 * e(0) / Math.Sqrt(n(0)) / m2(0)
            WriteResultRow(ws, row, {"Total uncertainty [%]", tot_uncert_sync})
            ' The titles, then one line per pair.
            ReDim lines(nPairs)
            lines(0) = "Date Time" & ColumnNames(col1, "1") & ColumnNames(col2, "2")
            For k = 0 To nPairs - 1
                lines(k + 1) = t1(p1(k)).ToString("dd/MM/yyyy HH:mm:ss", inv) & RecordText(x1(p1(k))) & RecordText(x2(p2(k)))
            Next
        Else
            ' Each record of series 1 gets the regression of its sector (that of all pairs for calms
            ' and sectors without one); a negative prediction is a calm (0).
            Dim nl(nsec) As Integer, sl(nsec), u, su As Double
            ReDim lines(np1)
            lines(0) = "Date Time U2" & IIf(qDir1 > 0, " Dir1", "")
            For i = 0 To np1 - 1
                s = RecordSector(x1(i), nsec) : If ok(s) = 0 Then s = 0
                u = Math.Max(0, a(s) * x1(i)(0) + b(s))
                nl(s) += 1 : sl(s) += x1(i)(0) : su += u
                lines(i + 1) = t1(i).ToString("dd/MM/yyyy HH:mm:ss", inv) & " " & u.ToString("0.000", inv) & IIf(qDir1 > 0, " " & x1(i)(1).ToString("0.0", inv), "")
            Next
            ' The standard error of each sector's regression at that sector's long-term mean U1,
            ' weighted by its share of the records and added in quadrature, in % of the predicted mean.
            Dim v As Double = 0
            For s = 0 To nsec
                If nl(s) > 0 Then v += (nl(s) / np1 * e(s) * Math.Sqrt(1 / n(s) + (sl(s) / nl(s) - m1(s)) ^ 2 / sxx(s))) ^ 2
            Next
            tot_uncert_pred = 100 * Math.Sqrt(v) / (su / np1)
            ' The mean U1 of all records: summed in Double, given as Single.
            Dim sum1 As Double = 0
            For i = 0 To np1 - 1
                sum1 += x1(i)(0)
            Next
            WriteResultRow(ws, row, {"Long-term mean U1", CSng(sum1 / np1)})
            WriteResultRow(ws, row, {"Predicted long-term mean U2", su / np1})
            WriteResultRow(ws, row, {"Total uncertainty [%]", tot_uncert_pred})
        End If
        IO.File.WriteAllLines(outFile, lines)
        WriteResultRow(ws, row, {"Series file", outFile})
        row += 1

        WriteResultRow(ws, row, {"U1 bin [m/s]", "N", "Mean U1", "Mean U2"})
        For k = 0 To NUbinmax - 1
            If bn(k) > 0 Then WriteResultRow(ws, row, {k & "-" & (k + 1), bn(k), bx(k) / bn(k), by(k) / bn(k)})
        Next
        ws.Activate()
    End Sub

    ''' <summary>Writes the values v to row row of sheet ws from column A, and moves row to the next row.</summary>
    Private Sub WriteResultRow(ByVal ws As Object, ByRef row As Integer, ByVal v() As Object)
        ws.Range(ws.Cells(row, 1), ws.Cells(row, v.Length)).Value = v
        row += 1
    End Sub

    ''' <summary>The column numbers listed in a WindCorr cell (blanks, commas or semicolons between them).</summary>
    Private Sub ColumnsOf(ByVal cell As Object, ByVal col() As Integer)
        Dim f() As String = Split(Replace(Replace(cell & "", ",", " "), ";", " "))
        Dim j As Integer = 0
        For Each w As String In f
            If w <> "" And j <= UBound(col) Then col(j) = Val(w) : j += 1
        Next
    End Sub

    ''' <summary>
    ''' Reads one series: the lines of file f after its first skip lines whose date, time, speed
    ''' and other values parse (fields between blanks, tabs, commas or semicolons; '.' decimals; dates day
    ''' first or yyyy-mm-dd), shifted by shift hours and kept within [d1, d2]. Speed and direction
    ''' are checked against the Advanced Options' general limits. A demo run keeps the first month.
    ''' Each record is {U, Dir, Usdv, Gust}, NaN where the file has no such column. The times go to
    ''' t and the records to x, in the file's order; the function gives their number.
    ''' </summary>
    Private Function ReadCorrSeries(ByVal f As String, ByVal col() As Integer, ByVal skip As Integer, ByVal shift As Single,
                                    ByVal d1 As Date, ByVal d2 As Date, ByRef t() As Date, ByRef x()() As Single) As Integer
        Dim gb As New CultureInfo("en-GB"), ln, nrec, i As Integer
        Dim lignes() As String = IO.File.ReadAllLines(f)
        ReDim t(UBound(lignes)), x(UBound(lignes))
        nrec = 0
        For ln = 1 To lignes.Length
            If ln <= skip Then Continue For
            Dim ligne As String = lignes(ln - 1)
            Dim w() As String = ligne.Split(New Char() {" "c, vbTab, ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim v(3) As Single, d As Date, ds As String = "", good As Boolean = True
            If col(5) > 0 And col(5) <= w.Length Then ds = w(col(5) - 1)
            If col(4) > 0 And col(4) <= w.Length And col(4) <> col(5) Then ds = ds & " " & w(col(4) - 1)
            If Not Date.TryParse(ds, gb, DateTimeStyles.None, d) Then Continue For
            For j As Integer = 0 To 3
                v(j) = Single.NaN
                If col(j) > 0 Then good = good AndAlso col(j) <= w.Length AndAlso Single.TryParse(w(col(j) - 1), NumberStyles.Float, CultureInfo.InvariantCulture, v(j))
            Next
            If Not good Or Single.IsNaN(v(0)) Then Continue For
            If zz(366) = 1 And (v(0) < zz(220) Or v(0) > zz(221) Or v(1) < zz(222) Or v(1) > zz(223)) Then Continue For
            d = d.AddSeconds(Math.Round(shift * 3600))
            If d < d1 Or d > d2 Then Continue For
            t(nrec) = d : x(nrec) = v : nrec += 1
        Next
        If demo_corr And nrec > 0 Then
            ' The records before a month after the earliest one, in their order.
            Dim dFirst, dLast As Date, nkept As Integer = 0
            SeriesPeriod(t, nrec, dFirst, dLast)
            Dim dEnd As Date = dFirst.AddMonths(1)
            For i = 0 To nrec - 1
                If t(i) < dEnd Then t(nkept) = t(i) : x(nkept) = x(i) : nkept += 1
            Next
            nrec = nkept
        End If
        ReDim Preserve t(nrec - 1), x(nrec - 1)
        Return nrec
    End Function

    ''' <summary>The earliest (dFirst) and the latest (dLast) of the first n times t of a series, which may be in any order.</summary>
    Private Sub SeriesPeriod(ByVal t() As Date, ByVal n As Integer, ByRef dFirst As Date, ByRef dLast As Date)
        dFirst = t(0) : dLast = t(0)
        For i As Integer = 1 To n - 1
            If t(i) < dFirst Then dFirst = t(i)
            If t(i) > dLast Then dLast = t(i)
        Next
    End Sub

    ''' <summary>The direction sector (1 to nsec, sector 1 centred on north) of a record; 0 for a calm or no direction.</summary>
    Private Function RecordSector(ByVal v() As Single, ByVal nsec As Integer) As Integer
        If Single.IsNaN(v(1)) Or v(0) < Ucalm Then Return 0
        Return Int((((v(1) + 180 / nsec) Mod 360 + 360) Mod 360) / (360 / nsec)) Mod nsec + 1
    End Function

    ''' <summary>A record's values as text (" 5.120 270.000"), leaving out those it does not have (NaN).</summary>
    Private Function RecordText(ByVal v() As Single) As String
        Dim s As String = ""
        For j As Integer = 0 To 3
            If Not Single.IsNaN(v(j)) Then s &= " " & v(j).ToString("0.000", CultureInfo.InvariantCulture)
        Next
        Return s
    End Function

    ''' <summary>The names of the columns a series has (col, as ColumnsOf reads them), each ending in sfx (" U1 Dir1").</summary>
    Private Function ColumnNames(ByVal col() As Integer, ByVal sfx As String) As String
        Dim names() As String = {"U", "Dir", "Usdv", "Gust"}, s As String = ""
        For j As Integer = 0 To 3
            If col(j) > 0 Then s &= " " & names(j) & sfx
        Next
        Return s
    End Function

    ''' <summary>
    ''' Counts the wrong decimal separators in a value: more than zero means the value was typed
    ''' with the separator that the current settings do not use.
    ''' </summary>
    Function WrongDecSep(ByVal s As String) As Integer
        If BadDecSeparator = "" Then Return 0
        Return UBound(Split(s, BadDecSeparator))
    End Function
End Module
