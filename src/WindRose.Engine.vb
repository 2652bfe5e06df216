Imports System.Globalization

Partial Module WindRose

    ''' <summary>
    ''' The engine's records, kept for what is computed from them after the run: RecN records in
    ''' time order; RecTime(r) their time stamps; RecVal(m, i, r) the value of quantity m (mU to
    ''' mCtrlC) of instrument i (1 to ni) after its multiplier/offset and the rejections, NaN when
    ''' missing or rejected (index 0 is always NaN); RecAlpha(r) the shear exponent of the
    ''' anemometers, RecUhub(r) the hub-height speed and RecWTE(r) the turbine energy [kWh] of the
    ''' record (NaN where there is none).
    ''' </summary>
    Public RecN As Integer, RecTime() As Date, RecVal(,,) As Single, RecAlpha(), RecUhub(), RecWTE() As Single
    ' The quantity m of each q index (0 for qWTE).
    Private QtyOfQ(nqMax + 1) As Integer

    ''' <summary>
    ''' Adds v to the running sums S of one statistics cell: 0 count, 1 sum, 2 sum of squares,
    ''' 3 min, 4 max and, for directions, 5 and 6 the sums of their cosines and sines. A cell is
    ''' Nothing until its first value.
    ''' </summary>
    Private Sub StatAdd(ByRef S() As Double, ByVal v As Double, ByVal IsDir As Boolean)
        If S Is Nothing Then ReDim S(6)
        If S(0) = 0 OrElse v < S(3) Then S(3) = v
        If S(0) = 0 OrElse v > S(4) Then S(4) = v
        S(0) += 1 : S(1) += v : S(2) += v * v
        If IsDir Then S(5) += Math.Cos(v * Math.PI / 180) : S(6) += Math.Sin(v * Math.PI / 180)
    End Sub

    Private Function StatCount(ByVal S() As Double) As Integer
        If S Is Nothing Then Return 0
        Return CInt(S(0))
    End Function

    ''' <summary>
    ''' Statistic k of a cell: 1 ave, 2 sdv, 3 min, 4 max, 5 sum; 0 for an empty cell. Directions
    ''' are averaged as unit vectors and their sdv is Yamartino's.
    ''' </summary>
    Private Function StatOf(ByVal S() As Double, ByVal k As Integer, ByVal IsDir As Boolean) As Single
        Dim n As Integer = StatCount(S)
        If n = 0 Then Return 0
        Dim e As Double = Math.Sqrt(Math.Max(0, 1 - (S(5) * S(5) + S(6) * S(6)) / n / n))
        Select Case k
            Case 1 : Return If(IsDir, (Math.Atan2(S(6), S(5)) * 180 / Math.PI + 360) Mod 360, S(1) / n)
            Case 2 : Return If(IsDir, Math.Asin(e) * (1 + 0.1547 * e ^ 3) * 180 / Math.PI, Math.Sqrt(Math.Max(0, S(2) / n - (S(1) / n) ^ 2)))
            Case 3 : Return S(3)
            Case 4 : Return S(4)
        End Select
        Return S(1)
    End Function

    ''' <summary>
    ''' The analysis engine: reads the data files of Table 1, keeps the records of the analysis
    ''' period, applies the rejections, computes the statistics and writes the result files and
    ''' DLLcall.bin to the current (working) folder. Returns an erreur code, 0 when all went well.
    ''' </summary>
    Public Function WindRoseEngine() As Integer
        Dim e As Integer
        If TimeStep <= 0 Then Return 4
        MinNumOfData = CInt(MinHoursOfData * 3600 / TimeStep)
        e = ReadRecords() : If e <> 0 Then Return e
        RejectRecords()
        AssignQuantities()
        e = RecordDerivates() : If e <> 0 Then Return e
        QuantityStatistics()
        SectorStatistics()
        ShearTIAnnexKFiles()
        WriteDLLcall()
        Return 0
    End Function

    ''' <summary>
    ''' Reads every data file into records: Table 2's period, the periods to exclude and, in the
    ''' demo, the first month only are kept; a record closer than one time step (less the
    ''' tolerance) to the previous one is rejected or, if that option is off, stops the run.
    ''' </summary>
    Private Function ReadRecords() As Integer
        Dim T(0) As Date, Vals(0)(,) As Single, nT As Integer, ExclFrom(0), ExclTo(0) As Date, nExcl As Integer
        Dim f, ln, m, i, c, e, r, k, j, nIdx, nKeep As Integer, lines(), fl(), p() As String, t1 As Date, x As Single, first As Boolean
        ni = 1
        For m = 1 To mCtrlC : ni = Math.Max(ni, nInstr(m)) : Next
        If toDate < fromDate Then Return 2
        For f = 1 To numfiles
            zz(2) = f : zz(1) = 0
            Try
                lines = IO.File.ReadAllLines(fname(f))
            Catch ex As Exception
                Return 19
            End Try
            ' Room for every line of the file; T(1..nT) and Vals(1..nT) hold the records read.
            ReDim Preserve T(nT + lines.Length), Vals(nT + lines.Length)
            first = True
            For ln = skiplines(f) To lines.Length - 1
                zz(1) = ln + 1
                If Trim(lines(ln)) = "" Then Continue For
                fl = SplitFields(lines(ln))
                e = ParseStamp(fl, f, t1) : If e <> 0 Then Return e
                Dim v(mCtrlC, ni) As Single
                For m = 0 To mCtrlC
                    For i = 0 To ni
                        c = sCols(m, mCol, i, f)
                        If first And c > fl.Length Then Return 13
                        v(m, i) = If(c >= 1 AndAlso c <= fl.Length AndAlso Single.TryParse(fl(c - 1), NumberStyles.Float, CultureInfo.InvariantCulture, x), x * sCols(m, mMult, i, f) + sCols(m, mOff, i, f), Single.NaN)
                    Next
                Next
                nT += 1 : T(nT) = t1 : Vals(nT) = v : first = False
            Next
        Next
        If nT = 0 Then Return 5
        If fromDate = Date.MinValue Then
            fromDate = T(1)
            For k = 2 To nT
                If T(k) < fromDate Then fromDate = T(k)
            Next
        End If
        If toDate = Date.MaxValue Then
            toDate = T(1)
            For k = 2 To nT
                If T(k) > toDate Then toDate = T(k)
            Next
        End If

        ' Lines 3 on of the file ReadTableWithPeriodsToExclude writes: "FROM - TO", both included.
        If Dir(WrkDir & "PeriodsToExclude.txt") <> "" Then
            lines = IO.File.ReadAllLines(WrkDir & "PeriodsToExclude.txt")
            ReDim ExclFrom(lines.Length), ExclTo(lines.Length)
            For ln = 2 To lines.Length - 1
                p = lines(ln).Trim(""""c).Split(New String() {" - "}, StringSplitOptions.None)
                If p.Length = 2 Then
                    nExcl += 1
                    ExclFrom(nExcl) = Date.ParseExact(p(0), "dd/MM/yyyy HH:mm:ss", CultureInfo.CurrentCulture)
                    ExclTo(nExcl) = Date.ParseExact(p(1), "dd/MM/yyyy HH:mm:ss", CultureInfo.CurrentCulture)
                End If
            Next
        End If
        ' The records of the analysis period outside the excluded ones, in time order.
        Dim Idx(nT) As Integer, IdxTime(nT) As Date
        For k = 1 To nT
            If T(k) >= fromDate AndAlso T(k) <= toDate AndAlso Not InPeriods(T(k), ExclFrom, ExclTo, nExcl) Then
                nIdx += 1 : Idx(nIdx) = k : IdxTime(nIdx) = T(k)
            End If
        Next
        SortRecordsByTime(IdxTime, Idx, nIdx)
        If demo AndAlso nIdx > 0 Then
            Dim Lim As Date = T(Idx(1)).AddMonths(1)
            j = 0
            For k = 1 To nIdx
                If T(Idx(k)) < Lim Then j += 1 : Idx(j) = Idx(k)
            Next
            nIdx = j
        End If
        Dim Keep(nIdx) As Integer
        For j = 1 To nIdx
            k = Idx(j)
            If nKeep > 0 AndAlso (T(k) - T(Keep(nKeep))).TotalSeconds < TimeStep * (1 - zz(292) / 100) Then
                If zz(346) = 1 Then Continue For
                StampToZZ(T(k), 145) : StampToZZ(T(Keep(nKeep)), 150)
                Return 21
            End If
            nKeep += 1 : Keep(nKeep) = k
        Next
        If nKeep < 2 Then Return 5

        RecN = nKeep
        ReDim RecTime(RecN), RecVal(mCtrlC, ni, RecN)
        For m = 0 To mCtrlC
            For i = 0 To ni
                RecVal(m, i, 0) = Single.NaN
            Next
        Next
        For r = 1 To RecN
            RecTime(r) = T(Keep(r))
            For m = 0 To mCtrlC
                For i = 0 To ni
                    RecVal(m, i, r) = Vals(Keep(r))(m, i)
                Next
            Next
        Next
        Return 0
    End Function

    ' Time t within one of the n periods PFrom(k) to PTo(k), both included.
    Private Function InPeriods(ByVal t As Date, ByVal PFrom() As Date, ByVal PTo() As Date, ByVal n As Integer) As Boolean
        For k = 1 To n
            If t >= PFrom(k) AndAlso t <= PTo(k) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Sorts the record numbers Rec(1..n) by their times Tm(1..n); records of the same time keep
    ''' the order in which they were read (ascending number).
    ''' </summary>
    Private Sub SortRecordsByTime(ByVal Tm() As Date, ByVal Rec() As Integer, ByVal n As Integer)
        Dim a, b As Integer
        Array.Sort(Tm, Rec, 1, n)
        a = 1
        Do While a <= n
            b = a
            Do While b < n AndAlso Tm(b + 1) = Tm(a)
                b += 1
            Loop
            If b > a Then Array.Sort(Rec, a, b - a + 1)
            a = b + 1
        Loop
    End Sub

    Private Sub StampToZZ(ByVal t As Date, ByVal k As Integer)
        zz(k) = t.Year : zz(k + 1) = t.Month : zz(k + 2) = t.Day : zz(k + 3) = t.Hour : zz(k + 4) = t.Minute
    End Sub

    ''' <summary>
    ''' Fields of a data line: tab-, semicolon- or comma-separated, else separated by spaces.
    ''' </summary>
    Private Function SplitFields(ByVal s As String) As String()
        Dim fl() As String
        For Each sep In {vbTab, ";", ","}
            If s.Contains(sep) Then
                fl = s.Split(sep(0))
                For k = 0 To fl.Length - 1 : fl(k) = fl(k).Trim() : Next
                Return fl
            End If
        Next
        Return s.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>
    ''' The time stamp from the date and time columns of Table 1 (they may be one column holding
    ''' "date time"). Dates: d/m/y, y-m-d (four-digit year first) or digits yyyymmdd / yymmdd;
    ''' times: h:m[:s] or digits hhmm / hhmmss.
    ''' </summary>
    Private Function ParseStamp(ByVal fl() As String, ByVal f As Integer, ByRef t As Date) As Integer
        Dim dc As Integer = sCols(mDate, mCol, 1, f), tc As Integer = sCols(mTime, mCol, 1, f)
        Dim y, mo, d, h, mi, s As Integer, sd, st, p() As String
        If dc < 1 Or dc > fl.Length Then Return 9
        If tc < 1 Or tc > fl.Length Then Return 14
        sd = fl(dc - 1) : st = fl(tc - 1)
        If dc = tc Then
            p = sd.Split(New Char() {" "c, "T"c}, StringSplitOptions.RemoveEmptyEntries)
            sd = If(p.Length > 0, p(0), "") : st = If(p.Length > 1, p(1), "")
        End If
        p = sd.Split("/"c, "-"c, "."c)
        If p.Length = 3 AndAlso AllNumeric(p) Then
            If p(0).Length = 4 Then y = p(0) : mo = p(1) : d = p(2) Else d = p(0) : mo = p(1) : y = p(2)
            If y < 100 Then y += 2000
        ElseIf sd.Length >= 6 And AllDigits(sd) Then
            If sd.Length = 8 Then
                y = Mid(sd, 1, 4) : mo = Mid(sd, 5, 2) : d = Mid(sd, 7, 2)
            ElseIf sd.Length = 6 Then
                y = 2000 + CInt(Mid(sd, 1, 2)) : mo = Mid(sd, 3, 2) : d = Mid(sd, 5, 2)
            Else
                Return 9
            End If
        Else
            Return 9
        End If
        If mo < 1 Or mo > 12 Then Return 6
        If y < 1970 Then Return 15
        If d < 1 Or d > Date.DaysInMonth(y, mo) Then Return 16
        p = st.Split(":"c)
        If p.Length >= 2 AndAlso AllNumeric(p) Then
            h = p(0) : mi = p(1) : s = If(p.Length > 2, Int(Val(p(2))), 0)
        ElseIf st <> "" And st.Length <= 6 And AllDigits(st) Then
            st = st.PadLeft(If(st.Length > 4, 6, 4), "0"c)
            h = Mid(st, 1, 2) : mi = Mid(st, 3, 2) : s = If(st.Length = 6, CInt(Mid(st, 5, 2)), 0)
        Else
            Return 14
        End If
        If h < 0 Or h > 23 Then Return 7
        If mi < 0 Or mi > 59 Then Return 17
        If s < 0 Or s > 59 Then Return 18
        t = New Date(y, mo, d, h, mi, s)
        Return 0
    End Function

    ' True when every part is a number (and none is empty).
    Private Function AllNumeric(ByVal p() As String) As Boolean
        For k = 0 To p.Length - 1
            If p(k) = "" Or Not IsNumeric(p(k)) Then Return False
        Next
        Return True
    End Function

    ' True when every character of s is a digit.
    Private Function AllDigits(ByVal s As String) As Boolean
        For k = 0 To s.Length - 1
            If Not Char.IsDigit(s(k)) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' The Advanced Options rejections (zz slots of ConnectStringWithInputValues), each as its
    ''' description reads: a rejected value becomes NaN. "Successive" and "peak" compare a record
    ''' with its neighbours in time order; a peak rises above both neighbours by more than the
    ''' limit. Profile checks compare each instrument with the reference one. The warn-only levels
    ''' have nowhere to report to and are not used.
    ''' </summary>
    Private Sub RejectRecords()
        Dim r, i As Integer, u, u0, g, sd, x, fr As Single, rU As Integer = RefInstr(mU), rD As Integer = RefInstr(mDir)
        ' Values to reject at the end of a pass, so that its checks see them all.
        Dim Bad(mCtrlC, ni, RecN) As Boolean
        If zz(366) = 1 Then
            RejectOutside(mU, zz(220), zz(221)) : RejectOutside(mDir, zz(222), zz(223)) : RejectOutside(mUgust, zz(224), zz(225))
            RejectOutside(mTemp, zz(229), zz(230)) : RejectOutside(mCtrlA, zz(293), zz(294)) : RejectOutside(mCtrlB, zz(296), zz(297)) : RejectOutside(mCtrlC, zz(298), zz(299))
            For r = 1 To RecN
                For i = 1 To ni
                    u = RecVal(mU, i, r) : g = RecVal(mUgust, i, r) : sd = RecVal(mUsdv, i, r)
                    If zz(226) = 1 And g < u Then RecVal(mUgust, i, r) = Single.NaN
                    ' Turbulence intensity 100·Usdv/U.
                    If u > 0 AndAlso (100 * sd / u < zz(227) Or 100 * sd / u > zz(228)) Then RecVal(mUsdv, i, r) = Single.NaN
                    ' Identical to the previous speed with Usdv = 0; with a temperature, only above the given one.
                    If zz(288) = 1 And r > 1 AndAlso u = RecVal(mU, i, r - 1) And sd = 0 And Not RecVal(mTemp, RefInstr(mTemp), r) <= zz(352) Then Bad(mU, i, r) = True
                    ' (Umax-Umin)/Usdv above calms: Umax is the gust, Umin Control Signal B when it holds it.
                    If Is_CtrlB_Umin And u > Ucalm And sd > 0 Then
                        x = (g - RecVal(mCtrlB, i, r)) / sd
                        If x < zz(333) Or x > zz(334) Then Bad(mU, i, r) = True
                    End If
                    ' The same direction in 3 successive records: all three.
                    If zz(287) = 1 And r > 2 AndAlso RecVal(mDir, i, r) = RecVal(mDir, i, r - 1) AndAlso RecVal(mDir, i, r) = RecVal(mDir, i, r - 2) Then
                        Bad(mDir, i, r) = True : Bad(mDir, i, r - 1) = True : Bad(mDir, i, r - 2) = True
                    End If
                Next
                ' Icing after Measnet: temperature below 2 °C while the humidity is above 80 %.
                If zz(61) = 1 AndAlso RecVal(mTemp, RefInstr(mTemp), r) < 2 And RecVal(mHum, RefInstr(mHum), r) > 80 Then
                    For i = 1 To ni
                        RecVal(mU, i, r) = Single.NaN : RecVal(mDir, i, r) = Single.NaN
                    Next
                End If
            Next
            RejectMarked(Bad)
        End If
        If zz(65) = 1 Then
            For r = 2 To RecN - 1
                For i = 1 To ni
                    If PeakRise(mU, i, r) > zz(185) Then Bad(mU, i, r) = True
                    If PeakRise(mUgust, i, r) > zz(186) Then Bad(mUgust, i, r) = True
                    If Math.Min(AngleDifference(RecVal(mDir, i, r), RecVal(mDir, i, r - 1)), AngleDifference(RecVal(mDir, i, r), RecVal(mDir, i, r + 1))) > zz(50) Then Bad(mDir, i, r) = True
                Next
            Next
            RejectMarked(Bad)
        End If
        If zz(295) = 1 Then
            For r = 1 To RecN
                u0 = RecVal(mU, rU, r)
                ' The ratio limits are multiplied by the factor of the reference speed's range.
                fr = zz(If(u0 < 5, 243, If(u0 < 10, 244, If(u0 < 15, 245, 246))))
                For i = 1 To ni
                    u = RecVal(mU, i, r) : g = RecVal(mUgust, i, r)
                    If i <> rU And u > 0 And u0 > 0 AndAlso Math.Max(u / u0, u0 / u) > zz(236) * fr Then Bad(mU, i, r) = True
                    If i <> rU And g > 0 And RecVal(mUgust, rU, r) > 0 AndAlso Math.Max(g / RecVal(mUgust, rU, r), RecVal(mUgust, rU, r) / g) > zz(238) * fr Then Bad(mUgust, i, r) = True
                    If i <> rD And AngleDifference(RecVal(mDir, i, r), RecVal(mDir, rD, r)) > zz(248) Then Bad(mDir, i, r) = True
                    ' σDIR rule: Control Signal A holds each vane's direction sdv.
                    If i <> rD And Is_CtrlA_DIRsdv And u0 > Ucalm AndAlso RecVal(mCtrlA, i, r) - RecVal(mCtrlA, rD, r) > zz(356) * u0 ^ zz(357) Then Bad(mDir, i, r) = True
                Next
            Next
            RejectMarked(Bad)
        End If
        For r = 1 To RecN
            For i = 1 To ni
                x = RecVal(mDir, i, r) Mod 360
                RecVal(mDir, i, r) = If(x < 0, x + 360, x)
            Next
        Next
    End Sub

    ' Rejects the values of quantity m below lo or above hi.
    Private Sub RejectOutside(ByVal m As Integer, ByVal lo As Single, ByVal hi As Single)
        For r = 1 To RecN
            For i = 1 To ni
                If RecVal(m, i, r) < lo Or RecVal(m, i, r) > hi Then RecVal(m, i, r) = Single.NaN
            Next
        Next
    End Sub

    ' Rejects the values marked in Bad and clears the marks.
    Private Sub RejectMarked(ByVal Bad(,,) As Boolean)
        For m = 0 To mCtrlC
            For i = 0 To ni
                For r = 0 To RecN
                    If Bad(m, i, r) Then RecVal(m, i, r) = Single.NaN : Bad(m, i, r) = False
                Next
            Next
        Next
    End Sub

    ' How far the value of record r rises above both its neighbours.
    Private Function PeakRise(ByVal m As Integer, ByVal i As Integer, ByVal r As Integer) As Single
        Return Math.Min(RecVal(m, i, r) - RecVal(m, i, r - 1), RecVal(m, i, r) - RecVal(m, i, r + 1))
    End Function

    ' The angle between directions a and b, 0 to 180.
    Private Function AngleDifference(ByVal a As Single, ByVal b As Single) As Single
        Return Math.Abs(((a - b) Mod 360 + 540) Mod 360 - 180)
    End Function

    ''' <summary>
    ''' q indices of the quantities read, in m order, then qWTE when a power curve was read.
    ''' </summary>
    Private Sub AssignQuantities()
        Dim qOf(mCtrlC) As Integer
        nq = 0
        Array.Clear(QtyOfQ, 0, QtyOfQ.Length)
        For m = 1 To mCtrlC
            If ReadInstr(m) Then nq += 1 : qOf(m) = nq : QtyOfQ(nq) = m
        Next
        qU = qOf(mU) : qDir = qOf(mDir) : qUsdv = qOf(mUsdv) : qTemp = qOf(mTemp) : qSR = qOf(mSR) : qUgust = qOf(mUgust)
        qPress = qOf(mPress) : qHum = qOf(mHum) : qIncl = qOf(mIncl) : qPow = qOf(mPow) : qRPM = qOf(mRPM)
        qCtrlA = qOf(mCtrlA) : qCtrlB = qOf(mCtrlB) : qCtrlC = qOf(mCtrlC) : qUhub = 0 : qWTE = 0
        If ReadInstr(mU) And npc >= 4 Then nq += 1 : qWTE = nq
    End Sub

    ''' <summary>
    ''' Per record: the shear exponent (least squares of ln U on ln height over the anemometers,
    ''' rejected if R² is below the option's limit), the hub-height speed (reference speed by the
    ''' power law, with the measured exponent or else Table 2's coefficient) and the turbine energy
    ''' from PowerCurveCopy's density-corrected curve (TempData AH:AI).
    ''' </summary>
    Private Function RecordDerivates() As Integer
        Dim r, i, nv, nS, nA, nU As Integer, x, y, sx, sy, sxx, sxy, syy, a, R2, E3 As Double, u0 As Single, rU As Integer = RefInstr(mU)
        ReDim RecAlpha(RecN), RecUhub(RecN), RecWTE(RecN)
        If qWTE > 0 Then
            For i = 1 To npc
                PCu(i) = oxl.Worksheets("TempData").Cells(i + 1, 34).Value
                PCp(i) = oxl.Worksheets("TempData").Cells(i + 1, 35).Value
            Next
        End If
        For r = 1 To RecN
            nv = 0 : sx = 0 : sy = 0 : sxx = 0 : sxy = 0 : syy = 0
            For i = 1 To nInstr(mU)
                If RecVal(mU, i, r) > 0 And Hagl(i) > 0 Then
                    x = Math.Log(Hagl(i)) : y = Math.Log(RecVal(mU, i, r))
                    nv += 1 : sx += x : sy += y : sxx += x * x : sxy += x * y : syy += y * y
                End If
            Next
            RecAlpha(r) = Single.NaN
            If nv >= 2 Then
                nS += 1
                a = (nv * sxy - sx * sy) / (nv * sxx - sx * sx)
                R2 = If(nv = 2, 1, (nv * sxy - sx * sy) ^ 2 / ((nv * sxx - sx * sx) * (nv * syy - sy * sy)))
                If R2 >= zz(218) Then RecAlpha(r) = a : nA += 1
            End If
            u0 = RecVal(mU, rU, r)
            RecUhub(r) = If(HubHeight > 0 And Hagl(rU) > 0, u0 * (HubHeight / Hagl(rU)) ^ If(Single.IsNaN(RecAlpha(r)), Coeffa, RecAlpha(r)), u0)
            RecWTE(r) = If(qWTE > 0, PowerAt(RecUhub(r)) * TimeStep / 3600, Single.NaN)
            If Not Single.IsNaN(u0) Then nU += 1 : E3 += u0 ^ 3
        Next
        zz(219) = If(nS > 0, nA / nS, 0)
        If nU < 2 Then Return 23
        If E3 = 0 Then Return 20
        Return 0
    End Function

    ''' <summary>
    ''' Power [kW] of the curve at speed u, linear between its points, 0 outside it.
    ''' </summary>
    Private Function PowerAt(ByVal u As Single) As Single
        If Single.IsNaN(u) Then Return Single.NaN
        If u < PCu(1) Or u > PCu(npc) Then Return 0
        For i = 2 To npc
            If u <= PCu(i) Then Return PCp(i - 1) + (PCp(i) - PCp(i - 1)) * (u - PCu(i - 1)) / (PCu(i) - PCu(i - 1))
        Next
        Return 0
    End Function

    ''' <summary>
    ''' The statistics arrays in the sizes the engine gives them (also those DLLread fills).
    ''' </summary>
    Public Sub ReDimStatistics()
        Dim Y As Integer = ifd2 - ifd1
        ReDim nqy(nq, ni, Y), nqm(nq, ni, 12, Y), nqd(nq, ni, 31, 12, Y), nqh(nq, ni, 23, 31, 12, Y)
        ReDim qy(nq, ni, 5, Y), qm(nq, ni, 5, 12, Y), qd(nq, ni, 5, 31, 12, Y), qh(nq, ni, 5, 23, 31, 12, Y)
        ReDim nq12y(nq, ni), nq12m(nq, ni, 12), nq12d(nq, ni, 31, 12), nq12h(nq, ni, 23, 31, 12)
        ReDim q12y(nq, ni, 5), q12m(nq, ni, 5, 12), q12d(nq, ni, 5, 31, 12), q12h(nq, ni, 5, 23, 31, 12)
        ReDim nwsbin_udhm(NT, nbin, 23, 12), wsbin_udhm(NT, nbin, 23, 12, 5), nwsbin_udh(NT, nbin, 23), wsbin_udh(NT, nbin, 23, 5)
        ReDim nwsbin_ud(NT, nbin), wsbin_ud(NT, nbin, 5), ispeedup(NT, nbin), speedup(NT, nbin, 5)
        ReDim nwsbin_d(NT), wsbin_d(NT, 5), nwsbin_u(nbin), wsbin_u(nbin, 5), wbl(NT + 1, 13, ni + 1, 2)
    End Sub

    ''' <summary>
    ''' Per quantity and instrument, the statistics by hour, day, month and year (index year -
    ''' ifd1) and of the composite year (each calendar hour/day/month over all years, and all
    ''' data). With Remove Seasonal Bias, the composite year's mean is that of the 12 monthly
    ''' means when every month has data.
    ''' </summary>
    Private Sub QuantityStatistics()
        Dim q, m, i, r, k, h, d, mo, yi, Y As Integer, v As Single, IsDir As Boolean, t As Date
        DateOf1stData = RecTime(1) : DateOfLastData = RecTime(RecN)
        ifd1 = DateOf1stData.Year : ifd2 = DateOfLastData.Year : Y = ifd2 - ifd1
        ReDimStatistics()
        For q = 1 To nq
            m = QtyOfQ(q) : IsDir = (q = qDir)
            For i = 1 To If(q = qWTE, 1, nInstr(m))
                Dim A(23, 31, 12, Y)(), D1(31, 12, Y)(), M1(12, Y)(), Y1(Y)(), A12(23, 31, 12)(), D12(31, 12)(), M12(12)(), Y12(0)() As Double
                For r = 1 To RecN
                    v = If(q = qWTE, RecWTE(r), RecVal(m, i, r))
                    If Single.IsNaN(v) Then Continue For
                    t = RecTime(r) : h = t.Hour : d = t.Day : mo = t.Month : yi = t.Year - ifd1
                    StatAdd(A(h, d, mo, yi), v, IsDir) : StatAdd(D1(d, mo, yi), v, IsDir) : StatAdd(M1(mo, yi), v, IsDir) : StatAdd(Y1(yi), v, IsDir)
                    StatAdd(A12(h, d, mo), v, IsDir) : StatAdd(D12(d, mo), v, IsDir) : StatAdd(M12(mo), v, IsDir) : StatAdd(Y12(0), v, IsDir)
                Next
                nq12y(q, i) = StatCount(Y12(0))
                For k = 1 To 5 : q12y(q, i, k) = StatOf(Y12(0), k, IsDir) : Next
                For yi = 0 To Y
                    nqy(q, i, yi) = StatCount(Y1(yi))
                    For k = 1 To 5 : qy(q, i, k, yi) = StatOf(Y1(yi), k, IsDir) : Next
                Next
                For mo = 1 To 12
                    nq12m(q, i, mo) = StatCount(M12(mo))
                    For k = 1 To 5 : q12m(q, i, k, mo) = StatOf(M12(mo), k, IsDir) : Next
                    For yi = 0 To Y
                        nqm(q, i, mo, yi) = StatCount(M1(mo, yi))
                        For k = 1 To 5 : qm(q, i, k, mo, yi) = StatOf(M1(mo, yi), k, IsDir) : Next
                    Next
                    For d = 1 To 31
                        nq12d(q, i, d, mo) = StatCount(D12(d, mo))
                        For k = 1 To 5 : q12d(q, i, k, d, mo) = StatOf(D12(d, mo), k, IsDir) : Next
                        For yi = 0 To Y
                            nqd(q, i, d, mo, yi) = StatCount(D1(d, mo, yi))
                            For k = 1 To 5 : qd(q, i, k, d, mo, yi) = StatOf(D1(d, mo, yi), k, IsDir) : Next
                        Next
                        For h = 0 To 23
                            nq12h(q, i, h, d, mo) = StatCount(A12(h, d, mo))
                            For k = 1 To 5 : q12h(q, i, k, h, d, mo) = StatOf(A12(h, d, mo), k, IsDir) : Next
                            For yi = 0 To Y
                                nqh(q, i, h, d, mo, yi) = StatCount(A(h, d, mo, yi))
                                For k = 1 To 5 : qh(q, i, k, h, d, mo, yi) = StatOf(A(h, d, mo, yi), k, IsDir) : Next
                            Next
                        Next
                    Next
                Next
                If RemSeasBias And Not IsDir Then
                    Dim nMonths As Integer = 0, SumOfMeans As Double = 0
                    For mo = 1 To 12
                        If StatCount(M12(mo)) > 0 Then nMonths += 1
                    Next
                    If nMonths = 12 Then
                        For mo = 1 To 12 : SumOfMeans += StatOf(M12(mo), 1, False) : Next
                        q12y(q, i, 1) = CSng(SumOfMeans / 12)
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' DLLcall.bin in the layout DLLread parses: 4-byte fields, arrays first index fastest.
    ''' </summary>
    Private Sub WriteDLLcall()
        Using w As New IO.BinaryWriter(IO.File.Create("DLLcall.bin"))
            w.Write(UBound(zz)) : WriteArray(w, zz, 0)
            w.Write(NT) : w.Write(nbin) : w.Write(NT64)
            WriteArray(w, wd64, 1)
            WriteArray(w, St64, 0, 1) : WriteArray(w, Se64, 0, 1) : WriteArray(w, Umean64, 0, 1) : WriteArray(w, Umax64, 0, 1) : WriteArray(w, Ugust64, 0, 1)
            w.Write(npc) : WriteArray(w, PCu, 1) : WriteArray(w, PCp, 1)
            w.Write(ni) : w.Write(nq) : w.Write(5) : w.Write(ifd1) : w.Write(ifd2)
            WriteArray(w, nqy, 1, 1, 0) : WriteArray(w, nqm, 1, 1, 1, 0) : WriteArray(w, nqd, 1, 1, 1, 1, 0) : WriteArray(w, nqh, 1, 1, 0, 1, 1, 0)
            WriteArray(w, qy, 1, 1, 1, 0) : WriteArray(w, qm, 1, 1, 1, 1, 0) : WriteArray(w, qd, 1, 1, 1, 1, 1, 0) : WriteArray(w, qh, 1, 1, 1, 0, 1, 1, 0)
            WriteArray(w, nq12y, 1, 1) : WriteArray(w, nq12m, 1, 1, 1) : WriteArray(w, nq12d, 1, 1, 1, 1) : WriteArray(w, nq12h, 1, 1, 0, 1, 1)
            WriteArray(w, q12y, 1, 1, 1) : WriteArray(w, q12m, 1, 1, 1, 1) : WriteArray(w, q12d, 1, 1, 1, 1, 1) : WriteArray(w, q12h, 1, 1, 1, 0, 1, 1)
            WriteArray(w, nwsbin_udhm, 1, 1, 0, 1) : WriteArray(w, wsbin_udhm, 1, 1, 0, 1, 1) : WriteArray(w, nwsbin_udh, 1, 1, 0) : WriteArray(w, wsbin_udh, 1, 1, 0, 1)
            WriteArray(w, nwsbin_ud, 1, 1) : WriteArray(w, wsbin_ud, 1, 1, 1) : WriteArray(w, ispeedup, 1, 1) : WriteArray(w, speedup, 1, 1, 1)
            WriteArray(w, nwsbin_d, 1) : WriteArray(w, wsbin_d, 1, 1) : WriteArray(w, nwsbin_u, 1) : WriteArray(w, wsbin_u, 1, 1)
            WriteArray(w, wbl, 1, 0, 1, 1)
        End Using
    End Sub

    ''' <summary>
    ''' Writes array a from the lower indices lo to its upper bounds, first index fastest.
    ''' </summary>
    Private Sub WriteArray(ByVal w As IO.BinaryWriter, ByVal a As Array, ByVal ParamArray lo() As Integer)
        Dim ix(a.Rank - 1) As Integer, d As Integer
        Array.Copy(lo, ix, a.Rank)
        Do
            Dim v = a.GetValue(ix)
            If TypeOf v Is Integer Then w.Write(CInt(v)) Else w.Write(CSng(v))
            d = 0
            Do
                ix(d) += 1
                If ix(d) <= a.GetUpperBound(d) Then Exit Do
                ix(d) = lo(d) : d += 1
                If d = a.Rank Then Return
            Loop
        Loop
    End Sub
End Module
