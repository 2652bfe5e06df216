Partial Module WindRose

    ''' <summary>
    ''' The files of the Shear, AnnexK, TI and FlowIncl sheets, each written when Start makes the
    ''' sheet that reads it: Uhub_d.txt, PowerLaw.txt, TurbHigh.txt (with Usdv) and AnnexK.txt
    ''' for several anemometers, TI_bin_stats.txt and TIhub_bin_stats.txt (hub height) with Usdv,
    ''' FI_bin_stats.txt with an inclination. Also the hub-height results zz(59) (1 when there is
    ''' a hub height), zz(141) mean and zz(200) max speed, the highest and lowest anemometer and
    ''' the window u10 ± du10 (the speed bin around 10 m/s) of the TI per height.
    ''' </summary>
    Private Sub ShearTIAnnexKFiles()
        Dim rU As Integer = RefInstr(mU), rD As Integer = RefInstr(mDir), nU As Integer = nInstr(mU), r, s, b, v, nv As Integer, u, d, x As Single
        Dim HubD(NT)(), HubAll(), HgtD(ni, NT)(), SL(nbin)(), CONS(nbin)(), TH(nU + 1, NT)() As Double, PLn(NT), PLa(NT) As Integer
        zz(59) = If(HubHeight > 0, 1, 0)
        HighestHeight = Enumerable.Range(1, nU).Max(Function(i) Hagl(i))
        LowestHeight = Enumerable.Range(1, nU).Min(Function(i) Hagl(i))
        u10 = 10 : du10 = dubin / 2
        For r = 1 To RecN
            u = RecUhub(r) : d = RecVal(mDir, rD, r) : x = RecVal(mU, rU, r)
            If Not Single.IsNaN(u) Then StatAdd(HubAll, u, False)
            If Not Single.IsNaN(u) And Not Single.IsNaN(x) Then StatAdd(SL(BinOf(x)), x, False) : StatAdd(CONS(BinOf(x)), u, False)
            ' TI per height in the window, height nU+1 the hub (the reference Usdv over the hub speed).
            For v = 1 To nU + 1
                u = If(v > nU, RecUhub(r), RecVal(mU, v, r))
                x = TIof(RecVal(mUsdv, If(v > nU, rU, v), r), u)
                If Single.IsNaN(x) OrElse Math.Abs(u - u10) > du10 Then Continue For
                StatAdd(TH(v, 0), x, False)
                If Not Single.IsNaN(d) Then StatAdd(TH(v, SectorOf(d, NT)), x, False)
            Next
            If Single.IsNaN(d) Then Continue For
            s = SectorOf(d, NT)
            If Not Single.IsNaN(RecUhub(r)) Then StatAdd(HubD(s), RecUhub(r), False)
            For v = 1 To ni
                If Not Single.IsNaN(RecVal(mU, v, r)) Then StatAdd(HgtD(v, s), RecVal(mU, v, r), False)
            Next
            ' Share of the records above 5 m/s with two anemometers whose α passed the R² limit.
            nv = Enumerable.Range(1, nU).Count(Function(i) RecVal(mU, i, r) > 0 And Hagl(i) > 0)
            If nv >= 2 And RecVal(mU, rU, r) > 5 Then
                PLn(s) += 1
                If Not Single.IsNaN(RecAlpha(r)) Then PLa(s) += 1
            End If
        Next
        zz(141) = StatOf(HubAll, 1, False) : zz(200) = StatOf(HubAll, 4, False)

        If nU > 1 Then
            ' Per sector at hub height, per height and sector, then per bin the mean reference and hub speeds.
            Using f As New IO.StreamWriter("Uhub_d.txt")
                For s = 1 To NT : f.WriteLine(Fx(s, 8, 0) & Stat4(HubD(s))) : Next
                For v = 1 To ni
                    For s = 1 To NT : f.WriteLine(Fx(s, 8, 0) & Stat4(HgtD(v, s))) : Next
                Next
                For b = 1 To nbin
                    f.WriteLine(Fx(b, 8, 0) & Fx(StatCount(SL(b)), 8, 0) & Fx(StatOf(SL(b), 1, False), 12, 4) & Fx(StatOf(CONS(b), 1, False), 12, 4))
                Next
            End Using
            Using f As New IO.StreamWriter("PowerLaw.txt")
                For s = 1 To NT
                    f.WriteLine(s & "," & Fx(PLa(s) / Math.Max(1, PLn(s)), 0, 5) & "," & PLn(s))
                Next
            End Using
            If qUsdv > 0 Then
                Using f As New IO.StreamWriter("TurbHigh.txt")
                    For v = 1 To nU + CInt(zz(59))
                        f.WriteLine("Height" & Fx(If(v > nU, HubHeight, Hagl(v)), 8, 1) & " m, TI [%] at" & Fx(u10, 6, 1) & " +/-" & Fx(du10, 5, 2) & " m/s")
                        For s = 0 To NT
                            f.WriteLine(Fx(s, 3, 0) & Fx(StatCount(TH(v, s)), 9, 0) & String.Concat({1, 2, 3, 4}.Select(Function(k) Fx(StatOf(TH(v, s), k, False), 8, 2))))
                        Next
                    Next
                End Using
            End If
            AnnexKFile()
        End If
        If qUsdv > 0 Then
            BinStatsFile("TI_bin_stats.txt", Function(k) TIof(RecVal(mUsdv, rU, k), RecVal(mU, rU, k)), Function(k) RecVal(mU, rU, k), True)
            If zz(59) = 1 Then BinStatsFile("TIhub_bin_stats.txt", Function(k) TIof(RecVal(mUsdv, rU, k), RecUhub(k)), Function(k) RecUhub(k), True)
        End If
        If qIncl > 0 Then BinStatsFile("FI_bin_stats.txt", Function(k) RecVal(mIncl, RefInstr(mIncl), k), Function(k) RecVal(mU, rU, k), False)
    End Sub

    ' Turbulence intensity [%] of a speed sdv and its speed; NaN without a positive speed.
    Private Function TIof(ByVal sd As Single, ByVal u As Single) As Single
        Return If(u > 0, 100 * sd / u, Single.NaN)
    End Function

    ' N, mean, sdv, min and max in the columns 9-16, 17-28, 29-40, 41-52 and 53-64 of Uhub_d.txt.
    Private Function Stat4(ByVal a() As Double) As String
        Return Fx(StatCount(a), 8, 0) & String.Concat({1, 2, 3, 4}.Select(Function(k) Fx(StatOf(a, k, False), 12, 4)))
    End Function

    ''' <summary>
    ''' A file of the quantity At(r) by sector (reference vane) and speed bin of Spd(r), in
    ''' 10-character fields: NT·nbin lines of mean, sdv and count; nbin lines over all sectors
    ''' (led by the bin's mean speed when WithSpeed); NT lines over all bins.
    ''' </summary>
    Private Sub BinStatsFile(ByVal FileName As String, ByVal At As Func(Of Integer, Single), ByVal Spd As Func(Of Integer, Single), ByVal WithSpeed As Boolean)
        Dim A(NT, nbin)(), B(nbin)(), C(NT)(), Ub(nbin)() As Double, x, u, d As Single, s, n As Integer
        For r = 1 To RecN
            x = At(r) : u = Spd(r) : d = RecVal(mDir, RefInstr(mDir), r)
            If Single.IsNaN(x) Or Single.IsNaN(u) Or Single.IsNaN(d) Then Continue For
            s = SectorOf(d, NT) : n = BinOf(u)
            StatAdd(A(s, n), x, False) : StatAdd(B(n), x, False) : StatAdd(C(s), x, False) : StatAdd(Ub(n), u, False)
        Next
        Using f As New IO.StreamWriter(FileName)
            For s = 1 To NT
                For n = 1 To nbin : f.WriteLine(Stat3(A(s, n))) : Next
            Next
            For n = 1 To nbin : f.WriteLine(If(WithSpeed, Fx(StatOf(Ub(n), 1, False), 10, 3), "") & Stat3(B(n))) : Next
            For s = 1 To NT : f.WriteLine(Stat3(C(s))) : Next
        End Using
    End Sub

    Private Function Stat3(ByVal a() As Double) As String
        Return Fx(StatOf(a, 1, False), 10, 3) & Fx(StatOf(a, 2, False), 10, 3) & Fx(StatCount(a), 10, 0)
    End Function

    ''' <summary>
    ''' AnnexK.txt, the in-situ comparison of each control anemometer with the reference (IEC
    ''' 61400-12-1 Annex K) on the records of the prevailing sector (or the options' directions)
    ''' binned by the control speed in 1 m/s bins from zz(300) to zz(301): over the first zz(305)
    ''' days the bin means of both give the regression of the reference on the control speed
    ''' (bins with 30 minutes of data); over the last zz(306) days each bin gets the systematic
    ''' deviation γ of the reference from its prediction, its standard uncertainty σ (sdv/√N) and
    ''' δ = √(γ²+σ²).
    ''' </summary>
    Private Sub AnnexKFile()
        Dim rU As Integer = RefInstr(mU), rD As Integer = RefInstr(mDir), nb As Integer = CInt(Math.Ceiling(zz(301) - zz(300)))
        Dim d1, d2 As Single, r, i, j, s As Integer
        If zz(302) = 1 Then
            Dim Cnt(NT) As Integer
            For r = 1 To RecN
                If Not Single.IsNaN(RecVal(mDir, rD, r)) Then Cnt(SectorOf(RecVal(mDir, rD, r), NT)) += 1
            Next
            s = Array.IndexOf(Cnt, Cnt.Max())
            d1 = ((s - 1.5) * 360 / NT + 360) Mod 360 : d2 = ((s - 0.5) * 360 / NT) Mod 360
        Else
            d1 = zz(303) : d2 = zz(304)
        End If
        Dim E0 As Date = DateOf1stData, E1 As Date = DateOf1stData.AddDays(zz(305))
        Dim A0 As Date = DateOfLastData.AddDays(-zz(306)), A1 As Date = DateOfLastData
        If E1 > DateOfLastData Then E1 = DateOfLastData
        If A0 < DateOf1stData Then A0 = DateOf1stData
        Using f As New IO.StreamWriter("AnnexK.txt")
            f.WriteLine(Fx(d1, 10, 1) & Fx(d2, 10, 1) & Fx(zz(300), 10, 1) & Fx(zz(301), 10, 1) & Fx(zz(302), 10, 0) & Fx(rU, 10, 0) & Fx(nb, 10, 0))
            f.WriteLine(" " & E0.ToString("dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & E1.ToString("dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture))
            f.WriteLine("Evaluation period")
            f.WriteLine(" " & A0.ToString("dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & A1.ToString("dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture))
            f.WriteLine("Application period")
            For i = 1 To nInstr(mU)
                If i = rU Then Continue For
                ' The records of a period in the sector with both speeds, by bin of the control speed.
                Dim Pick = Function(App As Boolean) Enumerable.Range(1, RecN).Where(
                    Function(k) RecTime(k) >= If(App, A0, E0) AndAlso RecTime(k) <= If(App, A1, E1) AndAlso InSector(RecVal(mDir, rD, k), d1, d2) AndAlso
                                Not Single.IsNaN(RecVal(mU, rU, k)) AndAlso RecVal(mU, i, k) >= zz(300) AndAlso RecVal(mU, i, k) < zz(300) + nb).
                    ToLookup(Function(k) CInt(Math.Floor(RecVal(mU, i, k) - zz(300))) + 1)
                Dim Ev = Pick(False), Ap = Pick(True)
                f.WriteLine(Fx(Ev.Sum(Function(g) g.Count()), 10, 0))
                If Ev.Sum(Function(g) g.Count()) <= 2 Then Continue For
                Dim Xc(nb), Yr(nb) As Double, Good As New List(Of Integer)
                For j = 1 To nb
                    Dim g = Ev(j)
                    If g.Any() Then Xc(j) = g.Average(Function(k) RecVal(mU, i, k)) : Yr(j) = g.Average(Function(k) RecVal(mU, rU, k))
                    If g.Count() >= 1800 / TimeStep Then Good.Add(j)
                    f.WriteLine(Fx(j, 10, 0) & Fx(zz(300) + j - 1, 10, 1) & Fx(zz(300) + j, 10, 1) & Fx(g.Count(), 10, 0) & Fx(Xc(j), 10, 3) & Fx(Yr(j), 10, 3))
                Next
                ' Least squares of the reference bin means on the control bin means.
                Dim n As Integer = Good.Count, sx, sy, sxx, sxy, syy, den, sl, off, r2 As Double
                sx = 0 : sy = 0 : sxx = 0 : sxy = 0 : syy = 0
                For Each j In Good
                    sx += Xc(j) : sy += Yr(j) : sxx += Xc(j) ^ 2 : sxy += Xc(j) * Yr(j) : syy += Yr(j) ^ 2
                Next
                den = n * sxx - sx * sx
                sl = If(den > 0, (n * sxy - sx * sy) / den, 1)
                off = (sy - sl * sx) / Math.Max(1, n)
                r2 = If(den > 0 And n * syy - sy * sy > 0, (n * sxy - sx * sy) ^ 2 / (den * (n * syy - sy * sy)), 0)
                f.WriteLine(Fx(0, 10, 0) & Fx(sl, 10, 5) & Fx(off, 10, 5) & Fx(r2, 10, 5))
                f.WriteLine(Fx(Ap.Sum(Function(g) g.Count()), 10, 0))
                For j = 1 To nb
                    Dim g = Ap(j), Dev = g.Select(Function(k) RecVal(mU, rU, k) - (sl * RecVal(mU, i, k) + off)).ToList()
                    Dim gam As Double = If(Dev.Any(), Dev.Average(), 0)
                    Dim sig As Double = If(Dev.Count > 1, Math.Sqrt(Dev.Sum(Function(z) (z - gam) ^ 2) / (Dev.Count - 1) / Dev.Count), 0)
                    f.WriteLine(Fx(j, 10, 0) & Fx(zz(300) + j - 1, 10, 1) & Fx(zz(300) + j, 10, 1) & Fx(g.Count(), 10, 0) &
                                Fx(If(g.Any(), g.Average(Function(k) RecVal(mU, i, k)), 0), 10, 3) & Fx(gam, 10, 4) & Fx(sig, 10, 4) & Fx(Math.Sqrt(gam * gam + sig * sig), 10, 4))
                Next
                f.WriteLine(New String("-"c, 80))
            Next
        End Using
    End Sub

    ' Direction d from d1 up to d2 (across north when d1 > d2); any record when there is no vane.
    Private Function InSector(ByVal d As Single, ByVal d1 As Single, ByVal d2 As Single) As Boolean
        If Not ReadInstr(mDir) Then Return True
        If Single.IsNaN(d) Then Return False
        Return If(d1 <= d2, d >= d1 And d < d2, d >= d1 Or d < d2)
    End Function
End Module
