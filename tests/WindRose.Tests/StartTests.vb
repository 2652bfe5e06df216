Imports System.Globalization
Imports Xunit

Public Class StartTests
    Private ReadOnly Dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "StartTests" & Guid.NewGuid().ToString("N"))
    Private Const Demo As String = "DEMO version limited to analysis of 1 month data"

    ' Speed at 80 m of record k (the one at 60 m is 0.9 times it).
    Private Shared Function Speed(k As Integer) As Double
        Return 5 + k Mod 5
    End Function

    ' A direction in sector (day Mod 12) + 1 of 12 all day, with a few degrees of jitter.
    Private Shared Function DayDir(k As Integer) As Double
        Return (30 * ((k \ 144 + 1) Mod 12) + k Mod 7 - 3 + 360) Mod 360
    End Function

    ' n 10-minute records from 1 Jan 2024 in `files` tab-separated files after a header line:
    ' date, time, speed at 80 m and at 60 m, direction, temperature.
    Private Function DataFiles(n As Integer, files As Integer, Optional dirOf As Func(Of Integer, Double) = Nothing) As String()
        IO.Directory.CreateDirectory(Dir)
        dirOf = If(dirOf, AddressOf DayDir)
        Dim per = (n + files - 1) \ files, ic = CultureInfo.InvariantCulture
        Return Enumerable.Range(0, files).Select(
            Function(f)
                Dim p = IO.Path.Combine(Dir, "data" & f & ".txt")
                IO.File.WriteAllLines(p, {"date" & vbTab & "time" & vbTab & "U80" & vbTab & "U60" & vbTab & "Dir" & vbTab & "T"}.Concat(
                    Enumerable.Range(f * per, Math.Min(per, n - f * per)).Select(
                        Function(k) String.Join(vbTab, New Date(2024, 1, 1).AddMinutes(10 * k).ToString("yyyy-MM-dd HH:mm", ic).Split(" "c).Concat(
                            {Speed(k).ToString(ic), (0.9 * Speed(k)).ToString(ic), dirOf(k).ToString(ic), (10 + k Mod 24).ToString(ic)})))))
                Return p
            End Function).ToArray()
    End Function

    ' A copy of the shipped workbook in the host, Table 1 listing the files: speeds in columns 3
    ' and 4 (80 m and 60 m), direction 5, temperature 6, time 2, date 1, one header line.
    Private Function Workbook(files As String()) As Host
        Dim wb = IO.Path.Combine(Dir, "WindRose.xlsx")
        IO.Directory.CreateDirectory(Dir)
        IO.File.Copy(IO.Path.Combine(Host.Bin, "..", "..", "..", "..", "..", "src", "WindRose.xlsx"), wb, True)
        Dim h As New Host(wb)
        Dim ws = h.App.Worksheets("Input")
        For i = 0 To files.Length - 1
            ws.Range("A" & (3 + i) & ":F" & (3 + i)).Value = New Object() {files(i), "3;4", 5, Nothing, 6, Nothing}
            ws.Range("P" & (3 + i) & ":R" & (3 + i)).Value = New Object() {2, 1, 1}
        Next
        ws.Cells(14, 21).Value = "80;60"
        Return h
    End Function

    Friend Shared Function Run(h As Host, ParamArray answers As String()) As List(Of String)
        Using d As New Dialogs(answers)
            h.Click("Run wind data analysis")
            Return d.Seen
        End Using
    End Function

    Friend Shared Function Cell(h As Host, sheet As String, r As Integer, c As Integer) As Object
        Return h.App.ActiveWorkbook.Worksheets(sheet).Cells(r, c).Value
    End Function

    <Fact>
    Public Sub RunFillsTheResultSheetsFromTheDataFiles()
        Dim h = Workbook(DataFiles(31 * 144, 3))
        Assert.Equal({Demo}, Run(h))
        For Each s In {"UhourG", "DIRhourG", "WTprodG", "TemphourG", "12pie", "BarCharts"}
            Assert.NotEqual(0, h.App.ActiveWorkbook.Worksheets(s).ChartObjects().Count)
        Next
        Dim out = IO.Path.Combine(Dir, "out.xlsx")
        h.App.ActiveWorkbook.SaveAs(out)
        h.App.ActiveWorkbook.Close()
        h.App.Workbooks.Open(out)
        Dim all = Enumerable.Range(0, 31 * 144)
        ' Monthly and first day's mean speed, the hour-0 mean of the month and of 1 January.
        Assert.Equal(all.Average(AddressOf Speed), CDbl(Cell(h, "TempData", 2, 58)), 4)
        Assert.Equal(all.Take(144).Average(AddressOf Speed), CDbl(Cell(h, "TempData", 2, 101)), 4)
        Assert.Equal(all.Where(Function(k) k Mod 144 < 6).Average(AddressOf Speed), CDbl(Cell(h, "TempData", 2, 11)), 2)
        Assert.Equal(all.Take(6).Average(AddressOf Speed), CDbl(Cell(h, "UhourT", 4, 2)), 4)
        ' Counts: all records, and sector 1 (days 11 and 23) in total and in the 5-6 m/s bin.
        Assert.Equal(31 * 144.0, CDbl(Cell(h, "Tables", 28, 14)))
        Assert.Equal(288.0, CDbl(Cell(h, "Tables", 28, 2)))
        Assert.Equal(all.Where(Function(k) k \ 144 Mod 12 = 11 And Speed(k) = 5).Count(), CInt(Cell(h, "Tables", 8, 2)))
        ' Time share of sector 1 on the bar chart data and the Weibull sheet, then its Weibull k.
        Assert.Equal(288 / 4464, CDbl(Cell(h, "TempData", 2, 17)), 4)
        Assert.Equal(288 / 4464, CDbl(Cell(h, "Weibull", 20, 2)), 4)
        Assert.InRange(CDbl(Cell(h, "Weibull", 20, 6)), 5.5, 6)
        Assert.Equal("January", Cell(h, "12pie", 78, 1))
        For Each s In {"UhourT", "DIRhourT", "WTprodT", "TempT"}
            Assert.Equal("January 2024", Cell(h, s, 2, 1))
        Next
    End Sub

    <Fact>
    Public Sub MissingDataFileEndsWithTheEngineErrorMessage()
        IO.Directory.CreateDirectory(Dir)
        Dim h = Workbook({IO.Path.Combine(Dir, "nosuch.txt")})
        Assert.Equal({Demo, "A file could NOT be opened !" & vbCrLf & vbCrLf & "File : " & IO.Path.Combine(Dir, "nosuch.txt")}, Run(h))
        Assert.Null(Cell(h, "Tables", 1, 1))
    End Sub

    <Fact>
    Public Sub DemoRunCoversTheFirstMonthOnly()
        Dim h = Workbook(DataFiles(40 * 144, 1))
        Assert.Equal({Demo}, Run(h))
        Assert.Equal(31 * 144.0, CDbl(Cell(h, "Tables", 28, 14)))
        Assert.Equal(New Date(2024, 1, 1), Cell(h, "TempData", 2, 57))
        Assert.Null(Cell(h, "TempData", 3, 57))
    End Sub

    <Fact>
    Public Sub PeriodOfTable2AndExcludedPeriodsLimitTheRecords()
        Dim h = Workbook(DataFiles(3 * 144, 1))
        Dim ws = h.App.Worksheets("Input")
        ws.Cells(6, 21).Value = New Date(2024, 1, 2)
        ws.Cells(7, 21).Value = New Date(2024, 1, 3, 23, 50, 0)
        ws.Cells(3, 58).Value = New Date(2024, 1, 3)
        ws.Cells(3, 59).Value = New Date(2024, 1, 3, 11, 50, 0)
        Assert.Equal({Demo}, Run(h))
        Assert.Equal(144 + 72.0, CDbl(Cell(h, "Tables", 28, 14)))
        Assert.Equal(New Date(2024, 1, 2), Cell(h, "TempData", 2, 100))
        Assert.Equal(Enumerable.Range(144, 144).Average(AddressOf Speed), CDbl(Cell(h, "TempData", 2, 101)), 4)
        Assert.Equal(Enumerable.Range(360, 72).Average(AddressOf Speed), CDbl(Cell(h, "TempData", 3, 101)), 4)
    End Sub

    <Fact>
    Public Sub RejectionOptionDropsSpeedsAboveItsLimit()
        Dim h = Workbook(DataFiles(2 * 144, 1))
        h.App.Worksheets("Input").Cells(5, 55).Value = 8.5
        Dim seen = Run(h, "OK", "OK")
        Assert.Equal(2, seen.Count)
        Assert.StartsWith("The 'Input' sheet contains 1 parameters different that the default ones:", seen(1))
        Dim kept = Enumerable.Range(0, 288).Where(Function(k) Speed(k) <= 8.5)
        Assert.Equal(kept.Count(), CInt(Cell(h, "Tables", 28, 14)))
        Assert.Equal(kept.Average(AddressOf Speed), CDbl(Cell(h, "TempData", 2, 58)), 4)
        Assert.Equal(8.0, CDbl(Cell(h, "TempData", 2, 60)))
    End Sub

    ' An Input sheet whose options carry a name this version does not know, and no red value in
    ' TempData: the run takes this version's defaults without asking.
    <Fact>
    Public Sub UnknownOptionNameWithNoRedValueRunsWithTheDefaults()
        Dim h = Workbook(DataFiles(144, 1))
        h.App.Worksheets("Input").Cells(3, 54).Value = "Unknown option"
        Assert.Equal({Demo}, Run(h))
    End Sub

    ' The turbine drop-down's list (WTlist) is as long as COUNTA - COUNTBLANK of AllWTs: one row
    ' for each named PowerCurve turbine (row 1, odd columns).
    <Fact>
    Public Sub TurbineListHoldsEveryNamedTurbine()
        Dim h = Workbook(DataFiles(144, 1))
        Assert.Equal({Demo}, Run(h))
        Dim pc = h.App.Worksheets("PowerCurve"), named = 0
        For y = 1 To 255 Step 2
            If Trim(CStr(pc.Cells(1, y).Value)) <> "" Then named += 1
        Next
        h.App.Worksheets("Input").Range("A1").Formula = "=COUNTA(AllWTs)-COUNTBLANK(AllWTs)"
        Assert.Equal(named, CInt(Cell(h, "Input", 1, 1)))
    End Sub

    <Fact>
    Public Sub SectorBinningPutsEdgeDirectionsInTheSectorTheyStart()
        ' Four sectors: N from 315° up to 45°, E from 45°, S from 135°, W from 225°.
        Dim edges = {44.9, 45, 134.9, 135, 314.9, 315, 0}
        Dim h = Workbook(DataFiles(7 * 40, 1, Function(k) edges(k Mod 7)))
        h.App.Worksheets("Input").Cells(11, 21).Value = 4
        Assert.Equal({Demo}, Run(h))
        Assert.Equal({120.0, 80.0, 40.0, 40.0, 280.0}, Enumerable.Range(2, 5).Select(Function(c) CDbl(Cell(h, "Tables", 28, c))))
        Assert.Equal(120 / 280, CDbl(Cell(h, "TempData", 2, 17)), 4)
    End Sub
End Class
