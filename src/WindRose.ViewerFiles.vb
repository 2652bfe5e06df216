Partial Module WindRose

    ''' <summary>
    ''' Writes the files the time-series viewer (UserForm2) reads, from the engine's records, in the
    ''' layouts its readers parse (4-byte little-endian fields, -999 for a missing value):
    ''' WindRose.tsv always, TowerShadow.bin with two anemometers or more, TI_polar.bin with a speed
    ''' SDV, SigmaDir.txt when Control Signal A holds the SDV of direction and VertProf.txt when IsMe.
    ''' From here on NP is the viewer's: the records in WindRose.tsv (all kept records); the
    ''' engine's NP, the records with reference speed and direction, has served the sheets by now.
    ''' </summary>
    Public Sub WriteViewerFiles()
        NP = RecN
        WriteTsv()
        If nInstr(mU) >= 2 Then WriteTowerShadow()
        If qUsdv > 0 Then WriteTIpolar()
        If qU <> 0 And qDir <> 0 And qCtrlA <> 0 And Is_CtrlA_DIRsdv Then WriteSigmaDir()
        If IsMe Then
            ' VertProf.txt: the number of anemometers, then per anemometer its height and mean speed.
            Dim Lines(nInstr(mU)) As String, i, r, n As Integer, Usum As Double, Umean As Single
            Lines(0) = CStr(nInstr(mU))
            For i = 1 To nInstr(mU)
                Usum = 0 : n = 0
                For r = 1 To RecN
                    If Not Single.IsNaN(RecVal(mU, i, r)) Then Usum += RecVal(mU, i, r) : n += 1
                Next
                ' the mean of the records with a speed, summed as Double and kept as Single; 0 without any
                If n > 0 Then Umean = CSng(Usum / n) Else Umean = 0
                Lines(i) = FormatField(Hagl(i), 0, 2) & ", " & FormatField(Umean, 0, 3)
            Next
            IO.File.WriteAllLines("VertProf.txt", Lines)
        End If
    End Sub

    ''' <summary>
    ''' WindRose.tsv: a Single -999 (the missing-value mark); Int32 records, series, time step [s]
    ''' and nq; Single calm speed and hub height; per q its quantity m (0 for the turbine energy),
    ''' then its number of series; the anemometer heights; the records' times from timepack; then
    ''' every series (quantities 1 to 14, instruments 1 to nInstr), one value per record.
    ''' </summary>
    Private Sub WriteTsv()
        Dim t(RecN) As Integer, ier, q, m, i, r, nSeries As Integer
        PathChangeToAppData()
        For r = 1 To RecN
            With RecTime(r)
                timepack(t(r), .Year, .Month, .Day, .Hour, .Minute, .Second, ier)
            End With
        Next
        PathChangeToWrkDir()
        ' the series: the instruments of quantities 1 to mCtrlC
        nSeries = 0
        For m = 1 To mCtrlC : nSeries += nInstr(m) : Next
        Using w As New IO.BinaryWriter(IO.File.Create("WindRose.tsv"))
            w.Write(-999.0F) : w.Write(RecN) : w.Write(nSeries) : w.Write(TimeStep) : w.Write(nq)
            w.Write(Ucalm) : w.Write(HubHeight)
            For q = 1 To nq : w.Write(QtyOfQ(q)) : Next
            For q = 1 To nq : w.Write(If(QtyOfQ(q) = 0, 1, nInstr(QtyOfQ(q)))) : Next
            For i = 1 To nInstr(mU) : w.Write(Hagl(i)) : Next
            For r = 1 To RecN : w.Write(t(r)) : Next
            For m = 1 To mCtrlC
                For i = 1 To nInstr(m)
                    For r = 1 To RecN : w.Write(RatioOrMissing(RecVal(m, i, r), 1)) : Next
                Next
            Next
        End Using
    End Sub

    ''' <summary>
    ''' TowerShadow.bin: the minimum speed (the in-situ comparison's lowest speed, zz(300)), then per
    ''' record with a reference direction and a reference speed above it: the direction, its sector,
    ''' the speed, each anemometer's speed over the reference one and, with two speed SDVs or more,
    ''' each one's turbulence intensity over the reference one's.
    ''' </summary>
    Private Sub WriteTowerShadow()
        Dim rU As Integer = RefInstr(mU), u, d As Single
        Using w As New IO.BinaryWriter(IO.File.Create("TowerShadow.bin"))
            w.Write(zz(300))
            For r = 1 To RecN
                u = RecVal(mU, rU, r) : d = RecVal(mDir, RefInstr(mDir), r)
                If Single.IsNaN(d) Or Not u > zz(300) Then Continue For
                w.Write(d) : w.Write(CSng(SectorOf(d, NT))) : w.Write(u)
                For i = 1 To nInstr(mU) : w.Write(RatioOrMissing(RecVal(mU, i, r), u)) : Next
                If qUsdv > 0 And nInstr(mUsdv) >= 2 Then
                    For i = 1 To nInstr(mUsdv) : w.Write(RatioOrMissing(TIratio(i, r), TIratio(RefInstr(mUsdv), r))) : Next
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' TI_polar.bin: turbulence intensity per direction sector of the reference speed's five
    ''' ranges (calm to 5, 5-10, 10-15, 15-20 and 20-25 m/s) at the reference height; with two
    ''' speed SDVs or more, that of each height, then that of each height over the reference one,
    ''' both for reference speeds in the in-situ comparison's range zz(300) to zz(301).
    ''' </summary>
    Private Sub WriteTIpolar()
        Dim lim() As Single = {Ucalm, 5, 10, 15, 20, 25}, m As Integer
        Using w As New IO.BinaryWriter(IO.File.Create("TI_polar.bin"))
            For m = 1 To 5 : TIBlock(w, m, RefInstr(mU), lim(m - 1), lim(m), RefInstr(mU), False) : Next
            If nInstr(mUsdv) < 2 Then Exit Sub
            For m = 1 To nInstr(mUsdv) : TIBlock(w, m, m, zz(300), zz(301), m, False) : Next
            For m = 1 To nInstr(mUsdv)
                If m <> RefInstr(mUsdv) Then TIBlock(w, m, m, zz(300), zz(301), m, True)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' One TI_polar.bin block of instrument i for the records whose reference speed lies in lo to
    ''' hi: id, height index NH, NT, lo, hi and the records used; then per sector (of the reference
    ''' vane) its direction, records, TI (mean SDV over mean speed), Mi (mean of the records' TIs),
    ''' mean speed and mean SDV. A ratio block holds TI and Mi over the reference instrument's and
    ''' gives each sector's start, as its reader adds half a sector.
    ''' </summary>
    Private Sub TIBlock(ByVal w As IO.BinaryWriter, ByVal id As Integer, ByVal NH As Integer, ByVal lo As Single, ByVal hi As Single, ByVal i As Integer, ByVal ratio As Boolean)
        Dim n(NT), su(NT), ss(NT), ru(NT), rs(NT), mi(NT), nUsed As Double, s, rR As Integer, u, x, y As Single
        rR = RefInstr(mUsdv)
        For r = 1 To RecN
            u = RecVal(mU, RefInstr(mU), r) : x = TIratio(i, r) : y = If(ratio, TIratio(rR, r), 1)
            If Single.IsNaN(RecVal(mDir, RefInstr(mDir), r)) Or Not (u >= lo And u < hi) Or Single.IsNaN(x) Or Not y > 0 Then Continue For
            s = SectorOf(RecVal(mDir, RefInstr(mDir), r), NT)
            n(s) += 1 : su(s) += RecVal(mU, i, r) : ss(s) += RecVal(mUsdv, i, r) : mi(s) += x / y
            If ratio Then ru(s) += RecVal(mU, rR, r) : rs(s) += RecVal(mUsdv, rR, r)
        Next
        ' the records used, all sectors' (from 0) in a Double sum
        nUsed = 0
        For s = 0 To NT : nUsed += n(s) : Next
        w.Write(id) : w.Write(NH) : w.Write(NT) : w.Write(lo) : w.Write(hi) : w.Write(CInt(nUsed))
        For s = 1 To NT : w.Write(CSng((s - 1) * 360 / NT - If(ratio, 180 / NT, 0))) : Next
        For s = 1 To NT : w.Write(CInt(n(s))) : Next
        For s = 1 To NT : w.Write(CSng(If(n(s) = 0, 0, ss(s) / su(s) / If(ratio, rs(s) / ru(s), 1)))) : Next
        For s = 1 To NT : w.Write(CSng(mi(s) / Math.Max(1, n(s)))) : Next
        For s = 1 To NT : w.Write(CSng(su(s) / Math.Max(1, n(s)))) : Next
        For s = 1 To NT : w.Write(CSng(ss(s) / Math.Max(1, n(s)))) : Next
    End Sub

    ''' <summary>
    ''' SigmaDir.txt: "records, NT, 1, speed bins, bin width"; two lines; the records per sector;
    ''' two lines; then per Control Signal A instrument k and speed bin (reference anemometer and
    ''' vane): "records, NT, low, high speed", then per sector the records with k's SDV of
    ''' direction, its mean (SDV1) and the reference one's (SDV2), and the mean direction of vane k
    ''' (Mean1) and of the reference vane (Mean2).
    ''' </summary>
    Private Sub WriteSigmaDir()
        Dim k, b, s, r, nTot, nRec As Integer, u, d As Single, Tot(NT) As Integer, v(NT) As Double
        Dim S1(nInstr(mCtrlA), nbin, NT)(), S2(nInstr(mCtrlA), nbin, NT)(), M1(nInstr(mCtrlA), nbin, NT)(), M2(nInstr(mCtrlA), nbin, NT)() As Double
        For r = 1 To RecN
            u = RecVal(mU, RefInstr(mU), r) : d = RecVal(mDir, RefInstr(mDir), r)
            If Single.IsNaN(u) Or Single.IsNaN(d) Then Continue For
            s = SectorOf(d, NT) : b = BinOf(u) : Tot(s) += 1
            For k = 1 To nInstr(mCtrlA)
                If Single.IsNaN(RecVal(mCtrlA, k, r)) Then Continue For
                StatAdd(S1(k, b, s), RecVal(mCtrlA, k, r), False)
                If Not Single.IsNaN(RecVal(mCtrlA, RefInstr(mCtrlA), r)) Then StatAdd(S2(k, b, s), RecVal(mCtrlA, RefInstr(mCtrlA), r), False)
                If Not Single.IsNaN(RecVal(mDir, k, r)) Then StatAdd(M1(k, b, s), RecVal(mDir, k, r), True)
                StatAdd(M2(k, b, s), d, True)
            Next
        Next
        ' the records, all sectors' (from 0) in an Integer sum
        nTot = 0
        For s = 0 To NT : nTot += Tot(s) : Next
        Using o As New IO.StreamWriter("SigmaDir.txt")
            o.WriteLine(nTot & "," & NT & ",1," & nbin & "," & FormatField(dubin, 0, 3))
            o.WriteLine("Records per direction sector") : o.WriteLine("")
            For s = 1 To NT : v(s) = Tot(s) : Next
            o.WriteLine(SectorValuesCsv(v))
            o.WriteLine("Per Control Signal A instrument and speed bin: records, SDV1, SDV2, Mean1, Mean2 per sector") : o.WriteLine("")
            For k = 1 To nInstr(mCtrlA)
                For b = 1 To nbin
                    nRec = 0
                    For s = 1 To NT : nRec += StatCount(S1(k, b, s)) : Next
                    o.WriteLine(nRec & "," & NT & "," & FormatField(Ubin(b), 0, 3) & "," & FormatField(Ubin(b + 1), 0, 3))
                    For s = 1 To NT : v(s) = StatCount(S1(k, b, s)) : Next
                    o.WriteLine(SectorValuesCsv(v))
                    For s = 1 To NT : v(s) = StatOf(S1(k, b, s), 1, False) : Next
                    o.WriteLine(SectorValuesCsv(v))
                    For s = 1 To NT : v(s) = StatOf(S2(k, b, s), 1, False) : Next
                    o.WriteLine(SectorValuesCsv(v))
                    For s = 1 To NT : v(s) = StatOf(M1(k, b, s), 1, True) : Next
                    o.WriteLine(SectorValuesCsv(v))
                    For s = 1 To NT : v(s) = StatOf(M2(k, b, s), 1, True) : Next
                    o.WriteLine(SectorValuesCsv(v))
                Next
            Next
        End Using
    End Sub

    ' The values v(1) to v(NT) as one line of comma-separated fields with 3 decimals.
    Private Function SectorValuesCsv(ByVal v() As Double) As String
        Dim Fields(NT - 1) As String, s As Integer
        For s = 1 To NT : Fields(s - 1) = FormatField(v(s), 0, 3) : Next
        Return String.Join(",", Fields)
    End Function

    ' Turbulence intensity as a ratio Usdv/U of instrument i in record r; NaN unless U > 0.
    Private Function TIratio(ByVal i As Integer, ByVal r As Integer) As Single
        Return If(RecVal(mU, i, r) > 0, RecVal(mUsdv, i, r) / RecVal(mU, i, r), Single.NaN)
    End Function

    ' a / b, or -999 (the missing-value mark) when a is missing or b not positive.
    Private Function RatioOrMissing(ByVal a As Single, ByVal b As Single) As Single
        Return If(Single.IsNaN(a) Or Not b > 0, -999, a / b)
    End Function
End Module
