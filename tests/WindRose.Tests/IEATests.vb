Imports System.Globalization
Imports System.IO
Imports Xunit

' The "IEA RP15" job (RSD Verification group). The group shows only for a licensed code, so the
' tests start behind it: TheMain with the handler's en-US culture, on a copy of "IEA RSD.xlsx".
Public Class IEATests
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    ''' <summary>"hh:mm:ss.00000 dd/MM/yyyy" in a 34-character field.</summary>
    Friend Shared Function Stamp(t As Date) As String
        Return (t.ToString("HH:mm:ss", Inv) & ".00000 " & t.ToString("dd/MM/yyyy", Inv)).PadRight(34)
    End Function

    ''' <summary>A sync file for the shipped Config columns: 10 lead lines, titles on line 11, then per
    ''' 10-minute record DateTime1, cup, lidar, dir, σcup, σlidar, αcup, αlidar, temperature,
    ''' DateTime2, four spare fields and a third time stamp.</summary>
    Friend Shared Sub WriteSync(path As String, recs As IList(Of Double()))
        Dim f = Function(s As String) s.PadRight(17)
        Dim lines = Enumerable.Range(1, 10).Select(Function(i) "lead line " & i).ToList()
        lines.Add("Time1".PadRight(34) & String.Concat({"Ucup", "Ulidar", "Dir", "SDcup", "SDlidar", "ShCup", "ShLidar", "Temp"}.Select(f)) &
                  "Time2".PadRight(34) & String.Concat({"a", "b", "c", "d"}.Select(f)) & "Time3".PadRight(34))
        For j = 0 To recs.Count - 1
            Dim t = Stamp(#7/25/2012#.AddMinutes(10 * j))
            lines.Add(t & String.Concat(recs(j).Select(Function(v) f(v.ToString("0.####", Inv)))) & t & String.Concat({"0", "0", "0", "0"}.Select(f)) & t)
        Next
        File.WriteAllLines(path, lines)
    End Sub

    ''' <summary>A record of cup speed u, lidar speed l and direction d.</summary>
    Private Shared Function Rec(u As Double, l As Double, d As Double) As Double()
        Return {u, l, d, 0.1 * u, 0.11 * u, 0.2, 0.22, 15}
    End Function

    ''' <summary>Opens a copy of the shipped workbook with Config!B1 at a sync file of recs.</summary>
    Friend Shared Function Open(recs As IList(Of Double())) As Host
        Dim dir = Path.Combine(Path.GetTempPath(), "iea" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        File.Copy(Path.Combine(Host.Bin, "..", "..", "..", "..", "..", "src", "IEA RSD.xlsx"), Path.Combine(dir, "IEA RSD.xlsx"))
        Dim h As New Host(Path.Combine(dir, "IEA RSD.xlsx"))
        If recs IsNot Nothing Then
            WriteSync(Path.Combine(dir, "site_sync.txt"), recs)
            h.App.Worksheets("Config").Cells(1, 2).Value = Path.Combine(dir, "site_sync.txt")
        End If
        Return h
    End Function

    ''' <summary>As the RSD Verification button calls it: TheMain under en-US, answering every dialog.</summary>
    Friend Shared Function RunMain(h As Host) As List(Of String)
        Return RawDataTests.Run(Sub() WindRose.IEA_Module1.TheMain(h.App))
    End Function

    ''' <summary>Sheet2 column c (P = 16) over rows r1..r2.</summary>
    Friend Shared Function Col(h As Host, c As Integer, r1 As Integer, r2 As Integer) As Double()
        Return Enumerable.Range(r1, r2 - r1 + 1).Select(Function(r) CDbl(If(h.App.Worksheets("Sheet2").Cells(r, c).Value, 0.0))).ToArray()
    End Function

    ''' <summary>0-based speed bin as DefNumXXXBin draws it: [0, 3.75), then 0.5 m/s wide, the last open.</summary>
    Private Shared Function UBin(u As Double) As Integer
        Return If(u < 3.75, 0, Math.Min(45, CInt(Math.Floor((u - 3.75) / 0.5)) + 1))
    End Function

    <Fact>
    Public Sub TheMainFillsDataTablesAndUncertainty()
        Dim recs = Enumerable.Range(0, 300).Select(Function(j) Rec(2 + (j * 37 Mod 300) * 0.05, (2 + (j * 37 Mod 300) * 0.05) * 1.02 + 0.05 * (j Mod 5 - 2), 7 * j Mod 360)).ToList()
        Dim h = Open(recs)
        Assert.Contains("300 data (+ 1 title)", RunMain(h))

        Dim s1 = h.App.Worksheets("Sheet1")
        Assert.Equal({"DateTime1", "Ucup", "Ulidar", "Dir", "DateTime2", "(Ulidar-Ucup)/Ucup"}, {1, 2, 3, 4, 10, 12}.Select(Function(c) CStr(s1.Cells(1, c).Value)))
        Assert.Equal(#7/27/2012 01:50:00#, CDate(s1.Cells(301, 1).Value))
        Assert.Equal(recs(299)(0), CDbl(s1.Cells(301, 2).Value), 6)
        Assert.Equal((recs(0)(1) - recs(0)(0)) / recs(0)(0), CDbl(s1.Cells(2, 12).Value), 6)

        ' Per speed bin: count, mean, SDV, min, max and median of the cup speed (UdataDistr, from P1),
        ' the mean lidar-cup difference (UerrorVsU, from P80) and the uncertainty table.
        Dim cnt = Col(h, 18, 2, 47), ave = Col(h, 19, 2, 47), sdv = Col(h, 20, 2, 47), mn = Col(h, 21, 2, 47), mx = Col(h, 22, 2, 47)
        Dim pcts = Enumerable.Range(24, 5).Select(Function(c) Col(h, c, 2, 47)).ToArray()
        Dim dU = Col(h, 19, 81, 126)
        Dim ut = h.App.Worksheets("UncertTable")
        For b = 0 To 45
            Dim bin = b
            Dim u = recs.Where(Function(r) UBin(r(0)) = bin).Select(Function(r) r(0)).OrderBy(Function(x) x).ToArray()
            Assert.Equal(u.Length, CInt(cnt(b)))
            If u.Length = 0 Then Continue For
            Assert.Equal(u.Average(), ave(b), 4)
            Assert.Equal(If(u.Length > 1, Math.Sqrt(u.Sum(Function(x) (x - u.Average()) ^ 2) / (u.Length - 1)), 0), sdv(b), 4)
            Assert.Equal(u.First(), mn(b), 4)
            Assert.Equal(u.Last(), mx(b), 4)
            For k = 0 To 4
                ' P5, P25, median, P75, P95 as Excel's PERCENTILE.INC.
                Dim r = {0.05, 0.25, 0.5, 0.75, 0.95}(k) * (u.Length - 1), i = CInt(Math.Floor(r))
                Assert.Equal(If(i + 1 < u.Length, u(i) + (r - i) * (u(i + 1) - u(i)), u(i)), pcts(k)(b), 4)
            Next
            Assert.Equal(recs.Where(Function(r) UBin(r(0)) = bin).Average(Function(r) r(1) - r(0)), dU(b), 4)
            Assert.Equal(u.Length, CInt(ut.Cells(b + 2, 3).Value))
            Assert.Equal(u.Average(), CDbl(ut.Cells(b + 2, 1).Value), 4)
        Next
        ' Hours of data above 3.75 m/s by hour of day (P50), and the direction table (P180) keeps
        ' the same records.
        Dim hours = Col(h, 17, 51, 74)
        For hr = 0 To 23
            Dim hh = hr
            Assert.Equal(Enumerable.Range(0, 300).Count(Function(j) (j \ 6) Mod 24 = hh AndAlso recs(j)(0) > 3.75), CInt(hours(hr)))
        Next
        Assert.Equal(recs.Where(Function(r) r(0) >= 3.75).Count(), CInt(Col(h, 18, 181, 252).Sum()))
        Assert.StartsWith("Mean deviation: ", CStr(h.App.Worksheets("Graphs").ChartObjects("IEC1").Chart.TextBoxes("IEC1txtbox").Text))
    End Sub

    <Fact>
    Public Sub SpeedBinEdgesAndNorthSector()
        ' Edges are closed below and open above, 26.25 m/s and over share the last bin, and the
        ' north sector [357.5, 2.5) wraps through 0.
        Dim recs = {Rec(3.7, 3.8, 0), Rec(3.75, 3.8, 357.5), Rec(4.2499, 4.3, 2.4), Rec(4.25, 4.3, 2.5), Rec(26.25, 26, 359.9), Rec(30, 29, 180)}
        Dim h = Open(recs)
        RunMain(h)
        Dim cnt = Col(h, 18, 2, 47)
        Assert.Equal({1.0, 2, 1}, cnt.Take(3))
        Assert.Equal(2.0, cnt(45))
        Assert.Equal(30.0, Col(h, 22, 47, 47)(0), 4)
        Dim sectors = Col(h, 18, 181, 252)
        Assert.Equal({3.0, 1}, sectors.Take(2))
        Assert.Equal(1.0, sectors(36))
        Assert.Equal(5.0, sectors.Sum())
        Assert.Equal(4.0, Col(h, 17, 51, 51)(0))
    End Sub

    <Fact>
    Public Sub DirectionRangesMaskTheErrorTables()
        Dim recs = Enumerable.Range(0, 200).Select(Function(j) Rec(5 + (j Mod 20) * 0.5, 5.1 + (j Mod 20) * 0.5, 7 * j Mod 360)).ToList()
        Dim h = Open(recs)
        Dim cfg = h.App.Worksheets("Config")
        cfg.Cells(12, 2).Value = "0 to 360"
        Assert.Equal({"Problem with Valid DIR ranges"}, RunMain(h))
        ' One numeric range: from B12 to B13.
        cfg.Cells(12, 2).Value = 90
        cfg.Cells(13, 2).Value = 180
        RunMain(h)
        Assert.Equal(200.0, Col(h, 18, 2, 47).Sum())
        Assert.Equal(recs.Where(Function(r) r(2) >= 90 AndAlso r(2) < 180).Count(), CInt(Col(h, 18, 81, 126).Sum()))
        Assert.Equal(0.0, Col(h, 18, 181, 198).Sum() + Col(h, 18, 218, 252).Sum())
        ' A "from - to" text range through north; a negative start is written back plus 360.
        cfg.Cells(12, 2).Value = "-30 - 30"
        cfg.Cells(13, 2).Value = ""
        RunMain(h)
        Assert.Equal(" 330 -  30", cfg.Cells(12, 2).Value)
        Assert.Equal(recs.Where(Function(r) r(2) >= 330 OrElse r(2) < 30).Count(), CInt(Col(h, 18, 81, 126).Sum()))
    End Sub

    <Fact>
    Public Sub NoDirectionColumnKeepsEveryRecord()
        Dim h = Open(Enumerable.Range(0, 400).Select(Function(j) Rec(5 + j * 0.01, 5.2 + j * 0.01, 0)).ToList())
        h.App.Worksheets("Config").Cells(4, 2).Value = 0
        RunMain(h)
        Assert.Equal(400.0, Col(h, 18, 81, 126).Sum())
        Assert.Null(h.App.Worksheets("Sheet2").Cells(180, 16).Value)
    End Sub

    <Fact>
    Public Sub TextBoxStatisticsTakeTheLastKeptRecord()
        ' Ten records in 4..16 m/s: nine 1 % over the cup, the last 20 % over: mean 2.90 %.
        Dim recs = Enumerable.Range(0, 10).Select(Function(j) Rec(5 + j, (5 + j) * If(j = 9, 1.2, 1.01), 180)).ToList()
        Dim h = Open(recs)
        RunMain(h)
        Assert.StartsWith("Mean deviation: 2.90%", CStr(h.App.Worksheets("Graphs").ChartObjects("IEC1").Chart.TextBoxes("IEC1txtbox").Text))
    End Sub

    <Fact>
    Public Sub MalformedSyncLineIsSkipped()
        Dim recs = Enumerable.Range(0, 20).Select(Function(j) Rec(5 + j * 0.5, 5.1 + j * 0.5, 180)).ToList()
        Dim h = Open(recs)
        Dim file = CStr(h.App.Worksheets("Config").Cells(1, 2).Value), lines = IO.File.ReadAllLines(file).ToList()
        lines(15) = "short line"
        IO.File.WriteAllLines(file, lines)
        Dim seen = RunMain(h)
        Assert.Contains("19 data (+ 1 title)", seen)
        Assert.Equal(recs(19)(0), CDbl(h.App.Worksheets("Sheet1").Cells(20, 2).Value), 6)
        Assert.Equal(19.0, Col(h, 18, 2, 47).Sum())
    End Sub

    <Fact>
    Public Sub RRDataKeepsBothStampsAndTheLastLine()
        ' Whitespace file: titles on line 14, each stamp a time and a date token.
        Dim recs = Enumerable.Range(0, 12).Select(Function(j) Rec(5 + j, 5.1 + j, 180)).ToList()
        Dim h = Open(Nothing), st = Function(t As Date) t.ToString("HH:mm:ss dd/MM/yyyy", Inv)
        Dim file = Path.Combine(Path.GetDirectoryName(CStr(h.App.ActiveWorkbook.FullName)), "site_rr.txt")
        IO.File.WriteAllLines(file, Enumerable.Range(1, 13).Select(Function(i) "lead " & i).Concat({"Time Date Ucup Ulidar Dir SDcup SDlidar ShCup ShLidar Temp Time2 Date2"}).
            Concat(recs.Select(Function(r, j) st(#7/25/2012#.AddMinutes(10 * j)) & " " & String.Join(" ", r.Select(Function(v) v.ToString(Inv))) & " " & st(#7/25/2012#.AddMinutes(10 * j + 5)))))
        h.App.Worksheets("Config").Cells(1, 2).Value = file
        Assert.Contains("12 data (+ 1 title)", RunMain(h))
        Dim s1 = h.App.Worksheets("Sheet1")
        Assert.Equal(#7/25/2012 01:50:00#, CDate(s1.Cells(13, 1).Value))
        Assert.Equal({16.0, 16.1, 15.0}, {2, 3, 9}.Select(Function(c) CDbl(s1.Cells(13, c).Value)))
        Assert.Equal(#7/25/2012 01:55:00#, CDate(s1.Cells(13, 10).Value))
    End Sub

    <Fact>
    Public Sub FilteredTablesSurviveNoKeptRecordOrNoSigma()
        ' Every cup speed under 4 m/s: the shear, TI and temperature tables keep no record and
        ' are left out; the direction table of the shear error is still written.
        Dim h = Open(Enumerable.Range(0, 20).Select(Function(j) Rec(3.8 + j * 0.01, 3.9, 180)).ToList())
        RunMain(h)
        Dim s2 = h.App.Worksheets("Sheet2")
        Assert.Equal({"DIRfrom", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing}, {1060, 700, 750, 800, 860, 920, 980, 1030}.Select(Function(r) s2.Cells(r, 16).Value))
        ' No cup σ column: the table by lidar shear is skipped, as the TI tables are.
        h = Open(Enumerable.Range(0, 20).Select(Function(j) Rec(5 + j * 0.1, 5.2 + j * 0.1, 180)).ToList())
        h.App.Worksheets("Config").Cells(5, 2).Value = 0
        RunMain(h)
        s2 = h.App.Worksheets("Sheet2")
        Assert.Null(s2.Cells(920, 16).Value)
        Assert.Equal("Tempfrom", s2.Cells(1030, 16).Value)
    End Sub

    <Fact>
    Public Sub BoxBaseIsP5AndDirectionSharesEndAtOne()
        Dim h = Open(Enumerable.Range(0, 200).Select(Function(j) New Double() {8 + (j Mod 3), 8.1 + (j Mod 4) * 0.1, 5 * j Mod 360, 0.8 + (j Mod 10) * 0.01, 0.85 + (j Mod 7) * 0.02, 0.2, 0.2 + (j Mod 9) * 0.01, 15}).ToList())
        RunMain(h)
        ' Column 21 of every box table is P5 (column 9) plus the offset of column 22.
        Dim s2 = h.App.Worksheets("Sheet2"), boxes = 0
        For r = 81 To 1132
            If TypeOf s2.Cells(r, 37).Value Is Double AndAlso CDbl(s2.Cells(r, 18).Value) > 0 Then
                Assert.Equal(CDbl(s2.Cells(r, 24).Value) + CDbl(s2.Cells(r, 37).Value), CDbl(s2.Cells(r, 36).Value), 4)
                boxes += 1
            End If
        Next
        Assert.True(boxes > 20)
        ' The five direction tables count the north sector in their cumulative share.
        For Each r In {252, 332, 562, 642, 1132}
            Assert.Equal(1.0, CDbl(s2.Cells(r, 30).Value), 5)
        Next
    End Sub

    <Fact>
    Public Sub EmptyDataPathEndsInMessage()
        Dim h = Open(Nothing)
        Dim seen = RunMain(h)
        Assert.Equal({" does NOT exists!"}, seen)
        Assert.Null(h.App.Worksheets("Sheet1").Cells(1, 1).Value)
    End Sub
End Class
