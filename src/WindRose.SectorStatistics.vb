Imports System.Globalization

Partial Module WindRose

    ''' <summary>
    ''' Statistics by direction sector (reference vane) and speed bin (reference anemometer): the
    ''' 64-sector shares and speeds, Weibull k and C, the shear exponent and speed-up tables, the
    ''' vane rotations, and the result files rose.hou, rose.12m, rose.bar, rose.12s,
    ''' U_bin_stats.txt, monthly_days_for_crane_works.txt, 12dd.txt (when all 12 months have
    ''' data) and Wasp.tab, each in the layout its reader parses.
    ''' </summary>
    Private Sub SectorStatistics()
        Dim rU As Integer = RefInstr(mU), rD As Integer = RefInstr(mDir), r, s, b, mo, h, v, k, s64 As Integer
        Dim u, d, x As Single, t As Date, cum, lo, hi, prev As Double, have As Boolean
        Dim Cnt(12, NT), En(12, NT), C64(12, NT64), E64(12, NT64), Cls(NT, 4) As Double, Cnt12(12, NT, nbin), Bd(12, nbin) As Integer
        Dim U64(12, NT64)(), UB(NT, nbin)(), UBb(nbin)(), UBs(NT)(), W(NT + 1, 12, ni + 1)(), UM(12)(), HU(12, 23)(), HE(12, 23)() As Double
        Dim WS(NT, nbin, 23, 12)(), WSh(NT, nbin, 23)(), WSud(NT, nbin)(), WSd(NT)(), WSu(nbin)(), SU(NT, nbin)() As Double
        Dim G64(12, NT64) As Single
        ' Per day from the first one (Day0): the hub-height speeds from 07:00 to 17:00 and those of 5.5 m/s or more.
        Dim Day0 As Date = RecTime(1).Date, nDays As Integer = (RecTime(RecN).Date - Day0).Days, DayN(nDays), DayWindy(nDays) As Integer
        Dim Dirs1(65), GrDirs1(65) As String
        WindDirSectorNames(NT64, wd64, wdc64, Dirs1, GrDirs1, False)
        NP = 0 : rot_plus = 0 : rot_minus = 0
        For r = 1 To RecN
            t = RecTime(r) : mo = t.Month : h = t.Hour
            u = RecVal(mU, rU, r) : d = RecVal(mDir, rD, r)
            ' Each anemometer, then the hub height as instrument ni+1.
            For k = 1 To nInstr(mU) + 1
                v = If(k > nInstr(mU), ni + 1, k)
                x = If(v > ni, RecUhub(r), RecVal(mU, v, r))
                If Single.IsNaN(x) Then Continue For
                StatAdd(W(NT + 1, 0, v), x, False) : StatAdd(W(NT + 1, mo, v), x, False)
                If Single.IsNaN(d) Then Continue For
                StatAdd(W(SectorOf(d, NT), 0, v), x, False) : StatAdd(W(SectorOf(d, NT), mo, v), x, False)
            Next
            If Not Single.IsNaN(u) Then
                b = BinOf(u)
                Bd(0, b) += 1 : Bd(mo, b) += 1 : StatAdd(UM(0), u, False) : StatAdd(UM(mo), u, False)
                StatAdd(HU(0, h), u, False) : StatAdd(HU(mo, h), u, False)
                If Not Single.IsNaN(RecWTE(r)) Then StatAdd(HE(0, h), RecWTE(r), False) : StatAdd(HE(mo, h), RecWTE(r), False)
            End If
            If Not Single.IsNaN(RecUhub(r)) AndAlso t.TimeOfDay >= TimeSpan.FromHours(7) AndAlso t.TimeOfDay <= TimeSpan.FromHours(17) Then
                DayN((t.Date - Day0).Days) += 1
                If RecUhub(r) >= 5.5 Then DayWindy((t.Date - Day0).Days) += 1
            End If
            If Not Single.IsNaN(d) Then
                ' Net turns of the vane: clockwise counts up.
                If have Then cum += ((d - prev) Mod 360 + 540) Mod 360 - 180
                prev = d : have = True : lo = Math.Min(lo, cum) : hi = Math.Max(hi, cum)
                rot_plus = Math.Max(rot_plus, Math.Floor((cum - lo) / 360)) : rot_minus = Math.Min(rot_minus, -Math.Floor((hi - cum) / 360))
            End If
            If Single.IsNaN(u) Or Single.IsNaN(d) Then Continue For
            NP += 1
            s = SectorOf(d, NT) : s64 = SectorOf(d, NT64) : b = BinOf(u)
            For Each z In {0, mo}
                Cnt(z, s) += 1 : En(z, s) += u ^ 3 : C64(z, s64) += 1 : E64(z, s64) += u ^ 3 : StatAdd(U64(z, s64), u, False)
                G64(z, s64) = Math.Max(G64(z, s64), If(Single.IsNaN(RecVal(mUgust, rU, r)), 0, RecVal(mUgust, rU, r)))
                Cnt12(z, s, b) += 1
            Next
            ' Shares of the sector's data from the calm threshold to 5, 5 to 10, 10 to 15 and above 15 m/s.
            If u >= Ucalm Then Cls(s, If(u < 5, 1, If(u < 10, 2, If(u < 15, 3, 4)))) += 1
            StatAdd(UB(s, b), u, False) : StatAdd(UBb(b), u, False) : StatAdd(UBs(s), u, False)
            If Not Single.IsNaN(RecAlpha(r)) Then
                x = RecAlpha(r)
                StatAdd(WS(s, b, h, mo), x, False) : StatAdd(WSh(s, b, h), x, False) : StatAdd(WSud(s, b), x, False) : StatAdd(WSd(s), x, False) : StatAdd(WSu(b), x, False)
            End If
            If u > 0 And Not Single.IsNaN(RecUhub(r)) Then StatAdd(SU(s, b), RecUhub(r) / u, False)
        Next

        ' 64 sectors: 0 all data, 1-12 months, 13 the average of the months with data.
        Dim nm As Integer = 0, MonthTotal As Double
        For mo = 1 To 12
            MonthTotal = 0
            For k = 1 To NT64 : MonthTotal += C64(mo, k) : Next
            If MonthTotal > 0 Then nm += 1
        Next
        For k = 1 To NT64
            St64(13, k) = 0 : Se64(13, k) = 0
            For mo = 0 To 12
                St64(mo, k) = Share(C64, mo, k, NT64) : Se64(mo, k) = Share(E64, mo, k, NT64)
                Umean64(mo, k) = StatOf(U64(mo, k), 1, False) : Umax64(mo, k) = StatOf(U64(mo, k), 4, False) : Ugust64(mo, k) = G64(mo, k)
                If mo > 0 Then St64(13, k) += St64(mo, k) / Math.Max(1, nm) : Se64(13, k) += Se64(mo, k) / Math.Max(1, nm)
            Next
        Next
        ' Weibull k and C by moments; 13 is the composite year (each month's moments weighted alike).
        For s = 1 To NT + 1
            For v = 1 To ni + 1
                Dim nmo, m1, m2 As Double
                nmo = 0 : m1 = 0 : m2 = 0
                For mo = 0 To 12
                    Dim a() As Double = W(s, mo, v), n As Integer = StatCount(a)
                    If a Is Nothing Then ReDim a(6)
                    WeibullFit(n, a(1) / Math.Max(1, n), a(2) / Math.Max(1, n), wbl(s, mo, v, 1), wbl(s, mo, v, 2))
                    If mo > 0 And n > 0 Then nmo += 1 : m1 += a(1) / n : m2 += a(2) / n
                Next
                If nmo > 0 Then WeibullFit(StatCount(W(s, 0, v)), m1 / nmo, m2 / nmo, wbl(s, 13, v, 1), wbl(s, 13, v, 2))
            Next
        Next
        For s = 1 To NT
            For b = 1 To nbin
                For h = 0 To 23
                    For mo = 1 To 12
                        nwsbin_udhm(s, b, h, mo) = StatCount(WS(s, b, h, mo))
                        For k = 1 To 5 : wsbin_udhm(s, b, h, mo, k) = StatOf(WS(s, b, h, mo), k, False) : Next
                    Next
                    nwsbin_udh(s, b, h) = StatCount(WSh(s, b, h))
                    For k = 1 To 5 : wsbin_udh(s, b, h, k) = StatOf(WSh(s, b, h), k, False) : Next
                Next
                nwsbin_ud(s, b) = StatCount(WSud(s, b)) : ispeedup(s, b) = StatCount(SU(s, b))
                For k = 1 To 5 : wsbin_ud(s, b, k) = StatOf(WSud(s, b), k, False) : speedup(s, b, k) = StatOf(SU(s, b), k, False) : Next
            Next
            nwsbin_d(s) = StatCount(WSd(s))
            For k = 1 To 5 : wsbin_d(s, k) = StatOf(WSd(s), k, False) : Next
        Next
        For b = 1 To nbin
            nwsbin_u(b) = StatCount(WSu(b))
            For k = 1 To 5 : wsbin_u(b, k) = StatOf(WSu(b), k, False) : Next
        Next

        Dim Avail(12) As Double, Complete As Boolean = True
        For mo = 1 To 12
            Avail(mo) = 100 * StatCount(UM(mo)) / Math.Max(1, Expected(mo))
            Complete = Complete And Avail(mo) >= zz(249)
        Next
        Avail(0) = 100 * StatCount(UM(0)) / ((DateOfLastData - DateOf1stData).TotalSeconds / TimeStep + 1)
        Ok12mois = Complete

        Using f As New IO.StreamWriter("rose.hou")
            For h = 0 To 23
                f.WriteLine(FormatField(h, 3, 0) & FormatField(StatOf(HU(0, h), 1, False), 8, 2) & " " & FormatField(StatOf(HE(0, h), 1, False) * 3600 / TimeStep, 14, 2))
            Next
        End Using
        Using f As New IO.StreamWriter("rose.12m")
            For mo = 1 To 12
                For h = 0 To 23
                    f.WriteLine(FormatField(mo, 3, 0) & FormatField(h, 3, 0) & FormatField(StatOf(HU(mo, h), 1, False), 8, 2) & FormatField(StatOf(HE(mo, h), 1, False) * 3600 / TimeStep, 14, 2))
                Next
            Next
        End Using
        Using f As New IO.StreamWriter("rose.bar")
            For s = 1 To NT
                Dim Line As String = FormatField(s, 4, 0) & "   " & SectorLabel(s) & FormatField((s - 1) * 360 / NT, 10, 1) & FormatField(Share(En, 0, s, NT), 10, 5) & FormatField(Share(Cnt, 0, s, NT), 10, 5)
                For k = 1 To 4 : Line &= FormatField(Cls(s, k) / Math.Max(1, Cnt(0, s)), 10, 5) : Next
                f.WriteLine(Line)
            Next
        End Using
        Using f As New IO.StreamWriter("rose.12s")
            For mo = 1 To 12
                For s = 1 To NT
                    f.WriteLine(FormatField(mo, 3, 0) & " " & SectorLabel(s) & FormatField(Share(Cnt, mo, s, NT), 14, 5) & " " & FormatField(Share(En, mo, s, NT), 14, 5))
                Next
            Next
        End Using
        Using f As New IO.StreamWriter("U_bin_stats.txt")
            For s = 1 To NT
                For b = 1 To nbin
                    f.WriteLine(FormatField(StatOf(UB(s, b), 1, False), 10, 3) & FormatField(StatOf(UB(s, b), 2, False), 10, 3) & FormatField(StatCount(UB(s, b)), 10, 0))
                Next
            Next
            For b = 1 To nbin
                f.WriteLine(FormatField(StatOf(UBb(b), 1, False), 10, 3) & FormatField(StatOf(UBb(b), 2, False), 10, 3) & FormatField(StatCount(UBb(b)), 10, 0))
            Next
            For s = 1 To NT
                f.WriteLine(FormatField(StatOf(UBs(s), 1, False), 10, 3) & FormatField(StatOf(UBs(s), 2, False), 10, 3) & FormatField(StatCount(UBs(s)), 10, 0))
            Next
        End Using
        ' A day suits crane works when all its hub-height speeds from 07:00 to 17:00 stay below
        ' Beaufort 4 (5.5 m/s); only days with that whole period measured are counted.
        Using f As New IO.StreamWriter("monthly_days_for_crane_works.txt")
            For mo = 1 To 12
                Dim nFull As Integer = 0, Ndx As Integer = 0
                For k = 0 To nDays
                    If DayN(k) > 0 AndAlso Day0.AddDays(k).Month = mo And DayN(k) >= 36000 \ TimeStep Then
                        nFull += 1
                        If DayWindy(k) = 0 Then Ndx += 1
                    End If
                Next
                f.WriteLine(mo & "," & Ndx & "," & nFull & "," & If(Avail(mo) >= zz(249), 1, 0) & "," & FormatField(Ndx / Math.Max(1, nFull), 0, 3))
            Next
        End Using
        Dim AllMonths As Boolean = True
        For mo = 1 To 12
            If StatCount(UM(mo)) = 0 Then AllMonths = False
        Next
        If AllMonths Then
            Using f As New IO.StreamWriter("12dd.txt")
                Dim Mn() As String = {"", "Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec"}
                Dim Head As String, fr(12), MeanSpeed(12) As Double
                Head = "m/s " & "All".PadLeft(9) & "12month".PadLeft(9)
                For mo = 1 To 12 : Head &= Mn(mo).PadLeft(9) : Next
                f.WriteLine(Head)
                ' Per bin its share of the data: all data, then each month.
                For b = 1 To nbin
                    For k = 0 To 12 : fr(k) = Bd(k, b) / Math.Max(1, StatCount(UM(k))) : Next
                    f.WriteLine(FormatField(Ubin(b), 4, 0) & MonthlyRowFields(fr, 4))
                Next
                f.WriteLine(New String("-"c, 130)) : f.WriteLine("")
                For k = 0 To 12 : MeanSpeed(k) = StatOf(UM(k), 1, False) : Next
                f.WriteLine("Um  " & MonthlyRowFields(MeanSpeed, 3))
                Head = "k   " & FormatField(wbl(NT + 1, 0, rU, 1), 9, 3) & FormatField(wbl(NT + 1, 13, rU, 1), 9, 3)
                For mo = 1 To 12 : Head &= FormatField(wbl(NT + 1, mo, rU, 1), 9, 3) : Next
                f.WriteLine(Head)
                Head = "C   " & FormatField(wbl(NT + 1, 0, rU, 2), 9, 2) & FormatField(wbl(NT + 1, 13, rU, 2), 9, 2)
                For mo = 1 To 12 : Head &= FormatField(wbl(NT + 1, mo, rU, 2), 9, 2) : Next
                f.WriteLine(Head)
                f.WriteLine("Av. " & MonthlyRowFields(Avail, 2))
                For mo = 1 To 12
                    f.WriteLine("") : f.WriteLine("Month " & Mn(mo))
                    Head = "m/s "
                    For s = 1 To NT : Head &= SectorLabel(s).PadLeft(6) : Next
                    f.WriteLine(Head & "   Tot")
                    ' Counts per bin and sector with the bin totals, then the sector totals.
                    For b = 1 To nbin + 1
                        Dim Row As String = If(b > nbin, "Tot ", FormatField(Ubin(b), 4, 0)), tot As Integer = 0
                        For s = 1 To NT
                            Dim c As Integer = 0
                            For y = If(b > nbin, 1, b) To If(b > nbin, nbin, b) : c += Cnt12(mo, s, y) : Next
                            Row &= FormatField(c, 6, 0) : tot += c
                        Next
                        f.WriteLine(Row & FormatField(tot, 6, 0))
                    Next
                Next
            End Using
        End If
        ' WAsP TAB: title; position and height; sectors, speed factor and direction offset;
        ' sector frequencies [%]; then per bin its upper speed and the per-mille of each sector.
        Using f As New IO.StreamWriter("Wasp.tab")
            f.WriteLine(SiteName & " - " & Trim(Str(Hagl(rU))) & " m")
            f.WriteLine(FormatField(0, 8, 2) & FormatField(0, 8, 2) & FormatField(Hagl(rU), 8, 1))
            f.WriteLine(FormatField(NT, 4, 0) & FormatField(1, 8, 2) & FormatField(0, 8, 2))
            Dim Line As String = New String(" "c, 6)
            For s = 1 To NT : Line &= FormatField(100 * Share(Cnt, 0, s, NT), 8, 2) : Next
            f.WriteLine(Line)
            For b = 1 To nbin
                Line = FormatField(Ubin(b + 1), 6, 1)
                For s = 1 To NT : Line &= FormatField(1000 * Cnt12(0, s, b) / Math.Max(1, Cnt(0, s)), 8, 1) : Next
                f.WriteLine(Line)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Sector 1..n of direction a, sector 1 centred on north (as SectorIndex with wd).
    ''' </summary>
    Private Function SectorOf(ByVal a As Single, ByVal n As Integer) As Integer
        Return CInt(Math.Floor((a + 180.0 / n) / (360.0 / n))) Mod n + 1
    End Function

    Private Function BinOf(ByVal u As Single) As Integer
        Return Math.Max(1, Math.Min(nbin, CInt(Math.Floor((u - Ubin(1)) / dubin)) + 1))
    End Function

    ' Share of sector k in row z of a count or energy table.
    Private Function Share(ByVal a(,) As Double, ByVal z As Integer, ByVal k As Integer, ByVal n As Integer) As Double
        Dim tot As Double = 0
        For j = 1 To n : tot += a(z, j) : Next
        Return If(tot > 0, a(z, k) / tot, 0)
    End Function

    ' Data expected in calendar month mo of the analysis period, at one per time step.
    Private Function Expected(ByVal mo As Integer) As Double
        For y = ifd1 To ifd2
            If New Date(y, mo, 1) <= DateOfLastData And New Date(y, mo, 1).AddMonths(1) > DateOf1stData Then Expected += Date.DaysInMonth(y, mo) * 86400.0 / TimeStep
        Next
    End Function

    ''' <summary>
    ''' Weibull k and C from the mean m1 and the mean square m2 of n speeds (method of moments).
    ''' </summary>
    Private Sub WeibullFit(ByVal n As Integer, ByVal m1 As Double, ByVal m2 As Double, ByRef k As Single, ByRef c As Single)
        Dim sd As Double = Math.Sqrt(Math.Max(0, m2 - m1 * m1))
        k = 0 : c = 0
        If n < 2 Or sd <= 0 Or m1 <= 0 Then Exit Sub
        k = (sd / m1) ^ -1.086
        c = m1 / GammaFn(1 + 1 / k)
    End Sub

    ' Gamma function (Lanczos, g = 7), for x >= 1.
    Private Function GammaFn(ByVal x As Double) As Double
        Dim g() As Double = {0.99999999999980993, 676.5203681218851, -1259.1392167224028, 771.32342877765313, -176.61502916214059, 12.507343278686905, -0.13857109526572012, 0.0000099843695780195716, 0.00000015056327351493116}
        Dim a As Double = g(0), t As Double = x - 1 + 7.5
        For i = 1 To 8 : a += g(i) / (x - 1 + i) : Next
        Return Math.Sqrt(2 * Math.PI) * t ^ (x - 0.5) * Math.Exp(-t) * a
    End Function

    ' The centre of sector s as a 3-character label.
    Private Function SectorLabel(ByVal s As Integer) As String
        Return Format((s - 1) * 360 / NT, "0").PadLeft(3)
    End Function

    ' v with dec decimals (invariant culture), right-aligned in w characters.
    Private Function FormatField(ByVal v As Double, ByVal w As Integer, ByVal dec As Integer) As String
        Return v.ToString("F" & dec, CultureInfo.InvariantCulture).PadLeft(w)
    End Function

    ' The 14 fields of a 12dd.txt line: all data, the 12-month average (of the months), Jan..Dec.
    Private Function MonthlyRowFields(ByVal a() As Double, ByVal dec As Integer) As String
        Dim Sum As Double = 0, Fields As String
        For mo = 1 To 12 : Sum += a(mo) : Next
        Fields = FormatField(a(0), 9, dec) & FormatField(Sum / 12, 9, dec)
        For mo = 1 To 12 : Fields &= FormatField(a(mo), 9, dec) : Next
        Return Fields
    End Function
End Module
