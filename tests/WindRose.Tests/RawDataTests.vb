Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Xunit

' The "cFP & cRIO Analysis" jobs. The group shows only for a licensed code, so the tests call the
' handlers' targets under the handlers' en-US culture.
Public Class RawDataTests
    ''' <summary>A tab-delimited raw file: titles on line 1, then the en-US date and the channels.</summary>
    Private Shared Sub WriteRaw(path As String, titles As String, recs As IEnumerable(Of (t As Date, v As Double())))
        File.WriteAllLines(path, {titles}.Concat(recs.Select(Function(r) r.t.ToString("M/d/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & vbTab &
                                                                            String.Join(vbTab, r.v.Select(Function(x) x.ToString(CultureInfo.InvariantCulture))))))
    End Sub

    Friend Shared Function Run(job As Action, ParamArray answers As String()) As List(Of String)
        Dim old = Thread.CurrentThread.CurrentCulture
        Using d As New Dialogs(answers)
            Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
            Try
                job()
            Finally
                Thread.CurrentThread.CurrentCulture = old
            End Try
            Return d.Seen
        End Using
    End Function

    <Fact>
    Public Sub ProcessRawDataFillsSheet1FromTheMastFile()
        ' The code names c:\temp\krekeza\STA\WT120806.sta; on this machine that resolves under the
        ' current folder, so the file is made there in a temporary folder.
        Dim dir = Path.Combine(Path.GetTempPath(), "sta" & Guid.NewGuid().ToString("N")), old = Environment.CurrentDirectory
        Directory.CreateDirectory(Path.Combine(dir, "c:", "temp", "krekeza", "STA"))
        WriteRaw(Path.Combine(dir, "c:", "temp", "krekeza", "STA", "WT120806.sta"), "Date" & vbTab & "Ucup" & vbTab & "Dir",
                 Enumerable.Range(0, 50).Select(Function(j) (#8/6/2012#.AddMinutes(10 * j), New Double() {5 + j * 0.1, 7 * j})))
        Dim h As New Host()
        Environment.CurrentDirectory = dir
        Try
            Assert.Equal({"50 data (+ 1 title)"}, Run(Sub() WindRose.IEA_Module1.ProcessRAWfilesDev1(h.App)))
        Finally
            Environment.CurrentDirectory = old
        End Try
        Dim s1 = h.App.Worksheets("Sheet1")
        Assert.Equal({"Date", "Ucup", "Dir"}, {1, 2, 3}.Select(Function(c) CStr(s1.Cells(1, c).Value)))
        Assert.Equal(#8/6/2012 08:10:00#, CDate(s1.Cells(51, 1).Value))
        Assert.Equal(9.9, CDbl(s1.Cells(51, 2).Value), 6)
        Assert.Equal(343.0, CDbl(s1.Cells(51, 3).Value))
        Assert.Null(s1.Cells(52, 1).Value)
    End Sub

    <Fact>
    Public Sub SyncRawDataPairsMastAndTurbineForTheIEAJob()
        Dim h = IEATests.Open(Nothing)
        Dim dir = Path.GetDirectoryName(CStr(h.App.ActiveWorkbook.FullName))
        Dim mast = Path.Combine(dir, "mast.sta"), turbine = Path.Combine(dir, "turbine.sta")
        Dim seen = Run(Sub() WindRose.IEA_Module1.SyncRAWfiles(h.App), mast)
        Assert.Equal("File: " & mast & " does NOT exist !", seen.Last())

        ' Mast records 0..59 and turbine records 10..69 without 20 share 49 time stamps.
        WriteRaw(mast, String.Join(vbTab, {"Date", "Ucup", "Dir", "SDcup", "ShCup", "Temp"}),
                 Enumerable.Range(0, 60).Select(Function(j) (#8/6/2012#.AddMinutes(10 * j), New Double() {4 + j * 0.1, 7 * j, 0.5, 0.2, 12})))
        WriteRaw(turbine, String.Join(vbTab, {"Date", "Ulidar", "SDlidar", "ShLidar"}),
                 Enumerable.Range(10, 60).Where(Function(j) j <> 20).Select(Function(j) (#8/6/2012#.AddMinutes(10 * j), New Double() {4.1 + j * 0.1, 0.6, 0.25})))
        seen = Run(Sub() WindRose.IEA_Module1.SyncRAWfiles(h.App), mast, turbine)
        Assert.Equal("49 records paired in " & Path.Combine(dir, "mast_sync.txt"), seen.Last())

        ' Sync columns: DateTime1, Ucup, Dir, SDcup, ShCup, Temp, Ulidar, SDlidar, ShLidar, DateTime2.
        Dim cfg = h.App.Worksheets("Config")
        For Each c In {(1, CObj(Path.Combine(dir, "mast_sync.txt"))), (2, 2), (3, 7), (4, 3), (5, 4), (6, 8), (7, 1), (8, 10), (9, 5), (10, 9), (11, 6)}
            cfg.Cells(c.Item1, 2).Value = c.Item2
        Next
        Assert.Contains("49 data (+ 1 title)", IEATests.RunMain(h))
        Dim s1 = h.App.Worksheets("Sheet1")
        Assert.Equal(#8/6/2012 01:40:00#, CDate(s1.Cells(2, 1).Value))
        Assert.Equal({5.0, 5.1}, {2, 7}.Select(Function(c) CDbl(s1.Cells(2, c).Value)))
        Assert.Equal(#8/6/2012 09:50:00#, CDate(s1.Cells(50, 10).Value))
        Assert.Equal(49.0, IEATests.Col(h, 18, 2, 47).Sum())
    End Sub
End Class
