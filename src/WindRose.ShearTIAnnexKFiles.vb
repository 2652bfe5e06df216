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
        Dim rU As Integer = RefInstr(mU), rD As Integer = RefInstr(mDir), nU As Integer = nInstr(mU), r, s, b, v, nv, i As Integer, u, d, x As Single
        Dim HubD(NT)(), HubAll(), HgtD(ni, NT)(), SL(nbin)(), CONS(nbin)(), TH(nU + 1, NT)() As Double, PLn(NT), PLa(NT) As Integer
        zz(59) = If(HubHeight > 0, 1, 0)
        ' A missing (NaN) height gives way to any other as the highest and stays as the lowest.
        HighestHeight = Hagl(1)
        For i = 2 To nU
            If Hagl(i) > HighestHeight Or Single.IsNaN(HighestHeight) Then HighestHeight = Hagl(i)
        Next
        LowestHeight = Hagl(1)
        For i = 2 To nU
            If Hagl(i) < LowestHeight Or Single.IsNaN(Hagl(i)) Then LowestHeight = Hagl(i)
        Next
        u10 = 10 : du10 = dubin / 2
        For r = 1 To RecN
            u = RecUhub(r) : d = RecVal(mDir, rD, r) : x = RecVal(mU, rU, r)
            If Not Single.IsNaN(u) Then StatAdd(HubAll, u, False)
            If Not Single.IsNaN(u) And Not Single.IsNaN(x) Then StatAdd(SL(BinOf(x)), x, False) : StatAdd(CONS(BinOf(x)), u, False)
            ' TI per height in the window, height nU+1 the hub (the reference Usdv over the hub speed).
            For v = 1 To nU + 1
                u = If(v > nU, RecUhub(r), RecVal(mU, v, r))
                x = TIpercent(RecVal(mUsdv, If(v > nU, rU, v), r), u)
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
            nv = 0
            For i = 1 To nU
                If RecVal(mU, i, r) > 0 And Hagl(i) > 0 Then nv += 1
            Next
            If nv >= 2 And RecVal(mU, rU, r) > 5 Then
                PLn(s) += 1
                If Not Single.IsNaN(RecAlpha(r)) Then PLa(s) += 1
            End If
        Next
        zz(141) = StatOf(HubAll, 1, False) : zz(200) = StatOf(HubAll, 4, False)

        If nU > 1 Then
            ' Per sector at hub height, per height and sector, then per bin the mean reference and hub speeds.
            ' N, mean, sdv, min and max in the columns 9-16, 17-28, 29-40, 41-52 and 53-64.
            Using f As New IO.StreamWriter("Uhub_d.txt")
                For s = 1 To NT : f.WriteLine(FormatField(s, 8, 0) & FormatField(StatCount(HubD(s)), 8, 0) & MeanSdvMinMaxFields(HubD(s), 12, 4)) : Next
                For v = 1 To ni
                    For s = 1 To NT : f.WriteLine(FormatField(s, 8, 0) & FormatField(StatCount(HgtD(v, s)), 8, 0) & MeanSdvMinMaxFields(HgtD(v, s), 12, 4)) : Next
                Next
                For b = 1 To nbin
                    f.WriteLine(FormatField(b, 8, 0) & FormatField(StatCount(SL(b)), 8, 0) & FormatField(StatOf(SL(b), 1, False), 12, 4) & FormatField(StatOf(CONS(b), 1, False), 12, 4))
                Next
            End Using
            Using f As New IO.StreamWriter("PowerLaw.txt")
                For s = 1 To NT
                    f.WriteLine(s & "," & FormatField(PLa(s) / Math.Max(1, PLn(s)), 0, 5) & "," & PLn(s))
                Next
            End Using
            If qUsdv > 0 Then
                Using f As New IO.StreamWriter("TurbHigh.txt")
                    For v = 1 To nU + CInt(zz(59))
                        f.WriteLine("Height" & FormatField(If(v > nU, HubHeight, Hagl(v)), 8, 1) & " m, TI [%] at" & FormatField(u10, 6, 1) & " +/-" & FormatField(du10, 5, 2) & " m/s")
                        For s = 0 To NT
                            f.WriteLine(FormatField(s, 3, 0) & FormatField(StatCount(TH(v, s)), 9, 0) & MeanSdvMinMaxFields(TH(v, s), 8, 2))
                        Next
                    Next
                End Using
            End If
            AnnexKFile()
        End If
        ' The quantity and the speed of each record for the bin statistics files.
        Dim Qty(RecN), Spd(RecN) As Single
        If qUsdv > 0 Then
            For r = 1 To RecN
                Qty(r) = TIpercent(RecVal(mUsdv, rU, r), RecVal(mU, rU, r)) : Spd(r) = RecVal(mU, rU, r)
            Next
            BinStatsFile("TI_bin_stats.txt", Qty, Spd, True)
            If zz(59) = 1 Then
                For r = 1 To RecN
                    Qty(r) = TIpercent(RecVal(mUsdv, rU, r), RecUhub(r)) : Spd(r) = RecUhub(r)
                Next
                BinStatsFile("TIhub_bin_stats.txt", Qty, Spd, True)
            End If
        End If
        If qIncl > 0 Then
            For r = 1 To RecN
                Qty(r) = RecVal(mIncl, RefInstr(mIncl), r) : Spd(r) = RecVal(mU, rU, r)
            Next
            BinStatsFile("FI_bin_stats.txt", Qty, Spd, False)
        End If
    End Sub

    ' Turbulence intensity [%] of a speed sdv and its speed; NaN without a positive speed.
    Private Function TIpercent(ByVal sd As Single, ByVal u As Single) As Single
        Return If(u > 0, 100 * sd / u, Single.NaN)
    End Function

    ' The mean, sdv, min and max of a cell, each with dec decimals in w characters.
    Private Function MeanSdvMinMaxFields(ByVal a() As Double, ByVal w As Integer, ByVal dec As Integer) As String
        Dim Fields As String = ""
        For k = 1 To 4 : Fields &= FormatField(StatOf(a, k, False), w, dec) : Next
        Return Fields
    End Function

    ''' <summary>
    ''' A file of the quantity Qty(r) by sector (reference vane) and speed bin of Spd(r), in
    ''' 10-character fields: NT·nbin lines of mean, sdv and count; nbin lines over all sectors
    ''' (led by the bin's mean speed when WithSpeed); NT lines over all bins.
    ''' </summary>
    Private Sub BinStatsFile(ByVal FileName As String, ByVal Qty() As Single, ByVal Spd() As Single, ByVal WithSpeed As Boolean)
        Dim A(NT, nbin)(), B(nbin)(), C(NT)(), Ub(nbin)() As Double, x, u, d As Single, s, n As Integer
        For r = 1 To RecN
            x = Qty(r) : u = Spd(r) : d = RecVal(mDir, RefInstr(mDir), r)
            If Single.IsNaN(x) Or Single.IsNaN(u) Or Single.IsNaN(d) Then Continue For
            s = SectorOf(d, NT) : n = BinOf(u)
            StatAdd(A(s, n), x, False) : StatAdd(B(n), x, False) : StatAdd(C(s), x, False) : StatAdd(Ub(n), u, False)
        Next
        Using f As New IO.StreamWriter(FileName)
            For s = 1 To NT
                For n = 1 To nbin : f.WriteLine(MeanSdvCountFields(A(s, n))) : Next
            Next
            For n = 1 To nbin : f.WriteLine(If(WithSpeed, FormatField(StatOf(Ub(n), 1, False), 10, 3), "") & MeanSdvCountFields(B(n))) : Next
            For s = 1 To NT : f.WriteLine(MeanSdvCountFields(C(s))) : Next
        End Using
    End Sub

    ' The mean, sdv and count of a cell in 10-character fields.
    Private Function MeanSdvCountFields(ByVal a() As Double) As String
        Return FormatField(StatOf(a, 1, False), 10, 3) & FormatField(StatOf(a, 2, False), 10, 3) & FormatField(StatCount(a), 10, 0)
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
        Dim d1, d2 As Single, r, i, j, k, s, nEv, nAp, nj As Integer, EvRec(), EvBin(), ApRec(), ApBin() As Integer
        If zz(302) = 1 Then
            Dim Cnt(NT) As Integer
            For r = 1 To RecN
                If Not Single.IsNaN(RecVal(mDir, rD, r)) Then Cnt(SectorOf(RecVal(mDir, rD, r), NT)) += 1
            Next
            ' The prevailing sector: the first with the most records (0 when no record has a direction).
            s = 0
            For j = 1 To NT
                If Cnt(j) > Cnt(s) Then s = j
            Next
            d1 = ((s - 1.5) * 360 / NT + 360) Mod 360 : d2 = ((s - 0.5) * 360 / NT) Mod 360
        Else
            d1 = zz(303) : d2 = zz(304)
        End If
        Dim E0 As Date = DateOf1stData, E1 As Date = DateOf1stData.AddDays(zz(305))
        Dim A0 As Date = DateOfLastData.AddDays(-zz(306)), A1 As Date = DateOfLastData
        If E1 > DateOfLastData Then E1 = DateOfLastData
        If A0 < DateOf1stData Then A0 = DateOf1stData
        Using f As New IO.StreamWriter("AnnexK.txt")
            f.WriteLine(FormatField(d1, 10, 1) & FormatField(d2, 10, 1) & FormatField(zz(300), 10, 1) & FormatField(zz(301), 10, 1) & FormatField(zz(302), 10, 0) & FormatField(rU, 10, 0) & FormatField(nb, 10, 0))
            f.WriteLine(" " & E0.ToString("dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & E1.ToString("dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture))
            f.WriteLine("Evaluation period")
            f.WriteLine(" " & A0.ToString("dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & A1.ToString("dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture))
            f.WriteLine("Application period")
            For i = 1 To nInstr(mU)
                If i = rU Then Continue For
                nEv = AnnexKRecords(i, E0, E1, d1, d2, nb, EvRec, EvBin)
                nAp = AnnexKRecords(i, A0, A1, d1, d2, nb, ApRec, ApBin)
                f.WriteLine(FormatField(nEv, 10, 0))
                If nEv <= 2 Then Continue For
                ' Per bin the means of the control and the reference speeds (Singles, as the records).
                Dim Xc(nb), Yr(nb), SumX, SumY As Double, Good(nb) As Boolean
                For j = 1 To nb
                    nj = 0 : SumX = 0 : SumY = 0
                    For k = 1 To nEv
                        If EvBin(k) = j Then nj += 1 : SumX += RecVal(mU, i, EvRec(k)) : SumY += RecVal(mU, rU, EvRec(k))
                    Next
                    If nj > 0 Then Xc(j) = CSng(SumX / nj) : Yr(j) = CSng(SumY / nj)
                    Good(j) = nj >= 1800 / TimeStep
                    f.WriteLine(FormatField(j, 10, 0) & FormatField(zz(300) + j - 1, 10, 1) & FormatField(zz(300) + j, 10, 1) & FormatField(nj, 10, 0) & FormatField(Xc(j), 10, 3) & FormatField(Yr(j), 10, 3))
                Next
                ' Least squares of the reference bin means on the control bin means.
                Dim n As Integer, sx, sy, sxx, sxy, syy, den, sl, off, r2 As Double
                n = 0 : sx = 0 : sy = 0 : sxx = 0 : sxy = 0 : syy = 0
                For j = 1 To nb
                    If Good(j) Then
                        n += 1 : sx += Xc(j) : sy += Yr(j) : sxx += Xc(j) ^ 2 : sxy += Xc(j) * Yr(j) : syy += Yr(j) ^ 2
                    End If
                Next
                den = n * sxx - sx * sx
                sl = If(den > 0, (n * sxy - sx * sy) / den, 1)
                off = (sy - sl * sx) / Math.Max(1, n)
                r2 = If(den > 0 And n * syy - sy * sy > 0, (n * sxy - sx * sy) ^ 2 / (den * (n * syy - sy * sy)), 0)
                f.WriteLine(FormatField(0, 10, 0) & FormatField(sl, 10, 5) & FormatField(off, 10, 5) & FormatField(r2, 10, 5))
                f.WriteLine(FormatField(nAp, 10, 0))
                ' Per bin the deviations of the reference speed from its prediction by the control speed.
                Dim Dev, SumDev, SumSq, gam, sig As Double
                For j = 1 To nb
                    nj = 0 : SumX = 0 : SumDev = 0
                    For k = 1 To nAp
                        If ApBin(k) = j Then
                            Dev = RecVal(mU, rU, ApRec(k)) - (sl * RecVal(mU, i, ApRec(k)) + off)
                            nj += 1 : SumX += RecVal(mU, i, ApRec(k)) : SumDev += Dev
                        End If
                    Next
                    gam = If(nj > 0, SumDev / nj, 0)
                    SumSq = 0
                    For k = 1 To nAp
                        If ApBin(k) = j Then
                            Dev = RecVal(mU, rU, ApRec(k)) - (sl * RecVal(mU, i, ApRec(k)) + off)
                            SumSq += (Dev - gam) ^ 2
                        End If
                    Next
                    sig = If(nj > 1, Math.Sqrt(SumSq / (nj - 1) / nj), 0)
                    f.WriteLine(FormatField(j, 10, 0) & FormatField(zz(300) + j - 1, 10, 1) & FormatField(zz(300) + j, 10, 1) & FormatField(nj, 10, 0) &
                                FormatField(If(nj > 0, CSng(SumX / nj), 0), 10, 3) & FormatField(gam, 10, 4) & FormatField(sig, 10, 4) & FormatField(Math.Sqrt(gam * gam + sig * sig), 10, 4))
                Next
                f.WriteLine(New String("-"c, 80))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The records from P0 to P1 (both included) with a direction from d1 to d2, a reference speed
    ''' and a speed of control anemometer i in the nb 1 m/s bins from zz(300): their numbers in
    ''' Rec(1..n), in time order, and their bins in Bin(1..n). Returns n.
    ''' </summary>
    Private Function AnnexKRecords(ByVal i As Integer, ByVal P0 As Date, ByVal P1 As Date, ByVal d1 As Single, ByVal d2 As Single, ByVal nb As Integer, ByRef Rec() As Integer, ByRef Bin() As Integer) As Integer
        Dim rU As Integer = RefInstr(mU), rD As Integer = RefInstr(mDir), n, k As Integer
        ReDim Rec(RecN), Bin(RecN)
        For k = 1 To RecN
            If RecTime(k) >= P0 AndAlso RecTime(k) <= P1 AndAlso InSector(RecVal(mDir, rD, k), d1, d2) AndAlso
               Not Single.IsNaN(RecVal(mU, rU, k)) AndAlso RecVal(mU, i, k) >= zz(300) AndAlso RecVal(mU, i, k) < zz(300) + nb Then
                n += 1 : Rec(n) = k : Bin(n) = CInt(Math.Floor(RecVal(mU, i, k) - zz(300))) + 1
            End If
        Next
        Return n
    End Function

    ' Direction d from d1 up to d2 (across north when d1 > d2); any record when there is no vane.
    Private Function InSector(ByVal d As Single, ByVal d1 As Single, ByVal d2 As Single) As Boolean
        If Not ReadInstr(mDir) Then Return True
        If Single.IsNaN(d) Then Return False
        Return If(d1 <= d2, d >= d1 And d < d2, d >= d1 Or d < d2)
    End Function
End Module
