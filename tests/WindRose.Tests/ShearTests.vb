Imports WindRoseTests.StartTests
Imports System.Globalization
Imports Xunit

Public Class ShearTests
    Private ReadOnly Dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "ShearTests" & Guid.NewGuid().ToString("N"))

    ' Speed at 70 m of record k, 4 to 12 m/s.
    Private Shared Function U70(k As Integer) As Double
        Return 4 + k Mod 9
    End Function

    ' A direction in sector (day Mod 12) + 1 of 12 all day, with a few degrees of jitter.
    Private Shared Function DayDir(k As Integer) As Double
        Return (30 * (k \ 144 Mod 12) + k Mod 7 - 3 + 360) Mod 360
    End Function

    ' A copy of the shipped workbook reading one data file of n 10-minute records from 1 Jan 2024:
    ' date, time, then one column per function of cols; cells holds address/value pairs for Input
    ' (Table 1 row 3, heights, options).
    Private Function Workbook(n As Integer, cols As Func(Of Integer, Double)(), ParamArray cells As Object()) As Host
        IO.Directory.CreateDirectory(Dir)
        Dim ic = CultureInfo.InvariantCulture, p = IO.Path.Combine(Dir, "data.txt"), wb = IO.Path.Combine(Dir, "WindRose.xlsx")
        IO.File.WriteAllLines(p, {"date" & vbTab & "time"}.Concat(Enumerable.Range(0, n).Select(
            Function(k) New Date(2024, 1, 1).AddMinutes(10 * k).ToString("yyyy-MM-dd" & vbTab & "HH:mm", ic) & String.Concat(cols.Select(Function(c) vbTab & c(k).ToString("R", ic))))))
        IO.File.Copy(IO.Path.Combine(Host.Bin, "..", "..", "..", "..", "..", "src", "WindRose.xlsx"), wb, True)
        Dim h As New Host(wb), ws = h.App.Worksheets("Input")
        ws.Range("A3").Value = p
        ws.Range("P3:R3").Value = New Object() {2, 1, 1}
        For i = 0 To cells.Length - 1 Step 2
            ws.Range(cells(i)).Value = cells(i + 1)
        Next
        Return h
    End Function

    Private Shared Function Sheets(h As Host) As List(Of String)
        Dim l As New List(Of String)
        For Each s In h.App.ActiveWorkbook.Worksheets
            l.Add(s.Name)
        Next
        Return l
    End Function

    <Fact>
    Public Sub RunMakesShearTIFlowInclAndAnnexKSheetsFromTheData()
        ' Anemometers at 70, 50 and 30 m on a power law of exponent 0.2, Usdv 10 % of the speed,
        ' inclination 2.5°; the hub of the shipped turbine is at 80 m.
        Dim cols As Func(Of Integer, Double)() = {AddressOf U70, Function(k) U70(k) * (5 / 7) ^ 0.2, Function(k) U70(k) * (3 / 7) ^ 0.2, AddressOf DayDir,
                                                 Function(k) 0.1 * U70(k), Function(k) 0.1 * U70(k) * (5 / 7) ^ 0.2, Function(k) 0.1 * U70(k) * (3 / 7) ^ 0.2, Function(k) 2.5}
        Dim h = Workbook(31 * 144, cols, "B3", "3;4;5", "C3", 6, "D3", "7;8;9", "J3", 10, "U14", "70;50;30")
        Assert.Equal({"DEMO version limited to analysis of 1 month data"}, Run(h))
        Assert.Subset(Sheets(h).ToHashSet(), {"Shear", "AnnexK", "TI", "FlowIncl"}.ToHashSet())
        ' Shear: the exponent's weighted mean, all of it within the R² limit, the hub-height mean speed.
        Assert.Equal(0.2, CDbl(Cell(h, "Shear", 57, 16)), 4)
        Assert.Equal(1.0, CDbl(Cell(h, "Shear", 63, 16)), 4)
        Assert.Equal(Enumerable.Range(0, 31 * 144).Average(AddressOf U70) * (8 / 7) ^ 0.2, CDbl(Cell(h, "Shear", 15, 12)), 3)
        ' TI at the reference height and at the hub (the reference Usdv over the hub speed), flow inclination.
        Assert.Equal(10.0, CDbl(Cell(h, "TI", 55, 14)), 3)
        Assert.Equal(10 * (7 / 8) ^ 0.2, CDbl(Cell(h, "TI", 148, 14)), 3)
        Assert.Equal(2.5, CDbl(Cell(h, "FlowIncl", 28, 14)), 3)
        ' Annex K, 30 m against 70 m: the reference is (7/3)^0.2 times the control.
        Assert.Equal((7 / 3) ^ 0.2, CDbl(Cell(h, "AnnexK", 12, 10)), 4)
        Assert.Equal(1.0, CDbl(Cell(h, "AnnexK", 12, 14)), 4)
    End Sub

    <Fact>
    Public Sub OneAnemometerLeavesNoShearAnnexKOrFlowInclSheet()
        Dim cols As Func(Of Integer, Double)() = {AddressOf U70, AddressOf DayDir, Function(k) 0.1 * U70(k)}
        Dim h = Workbook(2 * 144, cols, "B3", 3, "C3", 4, "D3", 5, "U14", 70)
        ' The sheets an earlier run with more instruments left.
        For Each name In {"Shear", "AnnexK", "FlowIncl"}
            h.App.ActiveWorkbook.Worksheets.Add().Name = name
        Next
        Assert.Equal({"DEMO version limited to analysis of 1 month data"}, Run(h))
        Dim l = Sheets(h)
        Assert.Contains("TI", l)
        Assert.DoesNotContain("Shear", l)
        Assert.DoesNotContain("AnnexK", l)
        Assert.DoesNotContain("FlowIncl", l)
    End Sub

    <Fact>
    Public Sub ExponentsOfProfilesBelowTheR2LimitAreLeftOut()
        ' Odd records read the 70 m speed at 50 m too: a profile with R² 0.85, below the 0.95 of the options.
        Dim cols As Func(Of Integer, Double)() = {AddressOf U70, Function(k) U70(k) * If(k Mod 2 = 1, 1, (5 / 7) ^ 0.2), Function(k) U70(k) * (3 / 7) ^ 0.2, AddressOf DayDir}
        Dim h = Workbook(31 * 144, cols, "B3", "3;4;5", "C3", 6, "U14", "70;50;30")
        Assert.Equal({"DEMO version limited to analysis of 1 month data"}, Run(h))
        Assert.Equal(0.2, CDbl(Cell(h, "Shear", 57, 16)), 4)
        Assert.Equal(0.5, CDbl(Cell(h, "Shear", 63, 16)), 4)
        ' Sector 1 (every 12th day) above 5 m/s.
        Dim s1 = Enumerable.Range(0, 31 * 144).Where(Function(k) k \ 144 Mod 12 = 0 And U70(k) > 5)
        Assert.Equal(s1.Count(Function(k) k Mod 2 = 0) / s1.Count(), CDbl(Cell(h, "Shear", 63, 4)), 4)
    End Sub

    <Fact>
    Public Sub AnnexKComparesTheEvaluationAndApplicationPeriodsBinByBin()
        ' Control at 50 m = 0.9 × reference + 0.3; the reference reads 0.2 m/s more over the last 5 of
        ' 20 days; the direction is 10° or 190° by hour. Options: 0° to 180°, periods of 5 days.
        Dim n = 20 * 144, Dir10 = Function(k As Integer) (k \ 6) Mod 2 = 0
        Dim cols As Func(Of Integer, Double)() = {Function(k) U70(k) + If(k >= n - 720, 0.2, 0), Function(k) 0.9 * U70(k) + 0.3, Function(k) 10 + 180 * ((k \ 6) Mod 2) + k Mod 7}
        Dim h = Workbook(n, cols, "B3", "3;4", "C3", 5, "U14", "70;50", "BC64", 0, "BC65", 0, "BC66", 180, "BC67", 5, "BC68", 5)
        Assert.Equal(2, Run(h, "OK", "OK").Count)
        ' Bin j (j to j+1 m/s from 4) holds the records with k Mod 9 = j, of the first and of the last 5 days.
        Dim Ev = Enumerable.Range(1, 8).Select(Function(j) Enumerable.Range(0, 721).Count(Function(k) Dir10(k) And k Mod 9 = j))
        Dim Ap = Enumerable.Range(1, 8).Select(Function(j) Enumerable.Range(n - 721, 721).Count(Function(k) Dir10(k) And k Mod 9 = j))
        Assert.Equal(Ev.Select(Function(c) CDbl(c)), Enumerable.Range(4, 8).Select(Function(r) CDbl(Cell(h, "AnnexK", r, 11))))
        Assert.Equal(Ap.Select(Function(c) CDbl(c)), Enumerable.Range(17, 8).Select(Function(r) CDbl(Cell(h, "AnnexK", r, 11))))
        Assert.StartsWith(Str(Ev.Sum()) & " filtered data", CStr(Cell(h, "AnnexK", 2, 9)))
        ' Regression of the reference on the control; the drift is each bin's systematic deviation.
        Assert.Equal(1 / 0.9, CDbl(Cell(h, "AnnexK", 12, 10)), 4)
        Assert.Equal(-0.3 / 0.9, CDbl(Cell(h, "AnnexK", 12, 12)), 4)
        For r = 17 To 24
            Assert.Equal(0.2, CDbl(Cell(h, "AnnexK", r, 13)), 4)
            Assert.Equal(0.2, CDbl(Cell(h, "AnnexK", r, 15)), 4)
        Next
        ' The chart title is set to size 7 from its first word.
        Assert.Equal(7.0, CDbl(h.App.ActiveWorkbook.Worksheets("AnnexK").ChartObjects(1).Chart.ChartTitle.Characters(2).Font.Size))
    End Sub

    <Fact>
    Public Sub AnnexKTablesAndChartsOfEachControlAnemometerShowItsOwnData()
        ' As above with a second control at 30 m, in Greek; the one at 50 m reads only the first 5
        ' records, 4 of them in the bins, one in each: it has not enough data for a chart.
        Dim cols As Func(Of Integer, Double)() = {AddressOf U70, Function(k) If(k < 5, 0.9 * U70(k) + 0.3, Double.NaN), Function(k) 0.9 * U70(k) + 0.3, Function(k) 10 + 180 * ((k \ 6) Mod 2) + k Mod 7}
        Dim h = Workbook(20 * 144, cols, "B3", "3;4;5", "C3", 6, "U14", "70;50;30", "BC64", 0, "BC65", 0, "BC66", 180, "BC67", 5, "BC68", 5)
        WindRose.GR = True
        Assert.Equal(2, Run(h, "OK", "OK").Count)
        ' The tables of 30 m come first (rows 1 and 14), then those of 50 m (rows 26 and 39).
        Assert.StartsWith(Str(4) & " filtered data", CStr(Cell(h, "AnnexK", 27, 9)))
        Assert.StartsWith(Str(0) & " filtered data", CStr(Cell(h, "AnnexK", 40, 9)))
        Dim c = h.App.ActiveWorkbook.Worksheets("AnnexK").ChartObjects
        Assert.Equal(2, CInt(c.Count))
        Assert.Equal(7.0, CDbl(c(1).Chart.ChartTitle.Characters(2).Font.Size))
        Assert.StartsWith("Αδύνατη", CStr(c(2).Chart.ChartTitle.Text))
        Assert.IsNotType(Of String)(c(2).Chart.SeriesCollection(2).XValues)
    End Sub
End Class
