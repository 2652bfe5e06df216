Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' Drives the Import form that the "Import older version" button opens. Start copies WindRose.xlsx
''' into a fresh folder as Target.xlsx and returns the form. Source then builds an older workbook in
''' that same folder through a fill action, saves it and closes it. Import hands its path to the
''' form as Browse would, runs StartImporting and returns the dialog texts. The form's check boxes
''' choose what is copied, and the tests read the target's sheets afterwards.
''' </summary>
Public Class ImportTests
    ''' <summary>
    ''' These headers are matched by their text: the first test writes them reversed over E..R and
    ''' expects them back in this order.
    ''' </summary>
    Private Shared ReadOnly Heads As String() = {"Temp", "Solar rad.", "Gust", "Pressure", "Humidity", "Inclination", "Power", "RPM", "Signal A", "Signal B", "Signal C", "Time", "Date", "Lines to skip"}

    ' A copy of the shipped workbook in the host, and the Import form its ribbon button shows.
    Private Shared Function Start(ByRef h As Host) As WindRose.Import
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(dir)
        IO.File.Copy(IO.Path.Combine(Host.Bin, "../../../../../src/WindRose.xlsx"), IO.Path.Combine(dir, "Target.xlsx"))
        h = New Host(IO.Path.Combine(dir, "Target.xlsx"))
        h.Click("Import older version")
        ' Last() takes the newest Import form when more than one is listed.
        Return Application.OpenForms.OfType(Of WindRose.Import)().Last()
    End Function

    ' The older workbook: the sheets named, filled by fill, saved beside the target and closed.
    Private Shared Function Source(h As Host, fill As Action(Of Excel.Workbook), ParamArray sheets As String()) As String
        Dim b = h.App.Workbooks.Add()
        ' A new workbook has at least one sheet, which takes the first name; the rest are added
        ' after the last sheet, in the order given.
        DirectCast(b.Worksheets(1), Excel.Worksheet).Name = sheets(0)
        For Each s In sheets.Skip(1)
            DirectCast(b.Worksheets.Add(After:=b.Worksheets(b.Worksheets.Count)), Excel.Worksheet).Name = s
        Next
        fill(b)
        Dim path = IO.Path.Combine(IO.Path.GetDirectoryName(h.App.Workbooks(1).FullName), "Older.xlsx")
        ' Closing the source leaves the import to open the file itself; the tests then check that
        ' only the target stays open.
        b.SaveAs(path) : b.Close(False)
        Return path
    End Function

    ' What the Browse button does with the chosen file (the path as its dialog gives it here).
    Private Shared Function Import(f As WindRose.Import, path As String) As List(Of String)
        Using d As New Dialogs()
            f.TextBox1.Text = path
            ' Browse sets both the text box and the private WindRoseFile field, so both are set
            ' here, the field through reflection.
            GetType(WindRose.Import).GetField("WindRoseFile", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(f, path)
            f.StartImporting()
            f.Close()
            Return d.Seen
        End Using
    End Function

    <Fact>
    Public Sub ImportCopiesInputWindCorrAndPowerCurveAndCorrectsTheCurve()
        Dim h As Host = Nothing, f = Start(h)
        ' Three data files with the headers E..R in reverse order; densities where AD1 says so, method 3 in AB11.
        Dim src = Source(h, Sub(b)
                                Dim s As Excel.Worksheet = b.Worksheets("Input")
                                s.Cells(2, 1).Value = "Data file"
                                ' Header k goes to column 18 − k, so "Temp" sits in R and "Lines
                                ' to skip" in E.
                                For k = 0 To 13 : s.Cells(2, 18 - k).Value = Heads(k) : Next
                                For r = 3 To 5
                                    s.Cells(r, 1).Value = "C:\data\mast" & r & ".txt"
                                    ' Each cell holds 100 × row + column, so a value tells where
                                    ' it came from: Temp in row 4 is 418.
                                    For c = 2 To 18 : s.Cells(r, c).Value = 100 * r + c : Next
                                Next
                                s.Cells(11, 20).Value = "Number of sectors" : s.Cells(11, 21).Value = 16
                                s.Cells(15, 20).Value = "Height above Sea level [m]" : s.Cells(15, 21).Value = 500
                                ' AD1's label marks the densities in AE3:AE14, and AB11 holds the
                                ' method; the checks expect the method at AW11 and 1.1 at AZ14 of
                                ' the target.
                                s.Cells(1, 30).Value = "Air density" : s.Cells(11, 28).Value = 3
                                For r = 3 To 14 : s.Cells(r, 31).Value = 1.1 : Next
                                For r = 1 To 18 : b.Worksheets("WindCorr").Cells(r, 1).Value = r / 10 : Next
                                Dim p As Excel.Worksheet = b.Worksheets("PowerCurve")
                                p.Cells(1, 1).Value = "Older 1 MW" : p.Cells(2, 2).Value = 60 : p.Cells(4, 2).Value = "stall"
                                ' Five points: speeds of 4..8 m/s with powers of 100..500.
                                For r = 6 To 10 : p.Cells(r, 1).Value = r - 2 : p.Cells(r, 2).Value = 100 * (r - 5) : Next
                            End Sub, "Input", "WindCorr", "PowerCurve")
        f.CheckBox3.Checked = True
        Assert.StartsWith("Import Successful!", Import(f, src).Single())
        Assert.Equal(1, h.App.Workbooks.Count)
        Dim saved = IO.Path.Combine(IO.Path.GetDirectoryName(src), "Saved.xlsx")
        h.App.ActiveWorkbook.SaveAs(saved)
        ' A second Excel.Application reads the saved copy, so the checks see what went to disk.
        Dim t = New Excel.Application().Workbooks.Open(saved)
        Dim inp As Excel.Worksheet = t.Worksheets("Input"), tmp As Excel.Worksheet = t.Worksheets("TempData")
        Assert.Equal("C:\data\mast4.txt", inp.Cells(4, 1).Value)
        ' Source row 4 arrives in target row 4 with its headers in Heads order, so column E gets
        ' Temp's 418.
        For k = 0 To 13 : Assert.Equal(400.0 + 18 - k, inp.Cells(4, 5 + k).Value) : Next
        Assert.Equal({16.0, 500.0, 3.0, 1.1}, {inp.Cells(11, 21).Value, inp.Cells(15, 21).Value, inp.Cells(11, 49).Value, inp.Cells(14, 52).Value})
        Assert.Equal(1.8, t.Worksheets("WindCorr").Cells(18, 1).Value)
        Assert.Equal("Older 1 MW", inp.Cells(21, 49).Value)
        Assert.Equal("=IF(LOWER($IX$4)=""stall"", IX6 * $JA$4, IX6)", t.Worksheets("PowerCurve").Cells(6, 260).Formula)
        For r = 2 To 6
            ' The stall curve's powers are scaled by 1.1 / 1.225: the first point, 4 m/s at 100,
            ' becomes about 89.796. Row 7 stays empty after the five points.
            Assert.Equal(r + 2.0, tmp.Cells(r, 34).Value)
            Assert.Equal(100 * (r - 1) * 1.1 / 1.225, CDbl(tmp.Cells(r, 35).Value), 3)
        Next
        Assert.Null(tmp.Cells(7, 34).Value)
    End Sub

    <Fact>
    Public Sub FactorsAndSiteValuesAreFoundByTheirLabelsWhereverTheyStand()
        Dim h As Host = Nothing, f = Start(h)
        Dim inp As Excel.Worksheet = h.App.Workbooks(1).Worksheets("Input")
        ' These are stale values in the target: row 6 and W6 must be emptied and U3 overwritten.
        inp.Cells(6, 1).Value = "stale.txt" : inp.Cells(6, 23).Value = 9 : inp.Cells(3, 21).Value = "stale"
        Dim src = Source(h, Sub(b)
                                Dim s As Excel.Worksheet = b.Worksheets("Input")
                                For k = 0 To 13 : s.Cells(2, 5 + k).Value = Heads(k) : Next
                                s.Cells(3, 1).Value = "mast.txt"
                                Dim cal = {"dir offset", "OFFSET Dir", "MULT dir", "Speed MULT", "Temperature OFFSET"}
                                ' The five labels differ in case and word order. The expected row
                                ' takes the 0.5 under "dir offset" as Dir OFFSET, and the 1.5
                                ' under "OFFSET Dir" appears nowhere.
                                For k = 0 To 4 : s.Cells(2, 19 + k).Value = cal(k) : s.Cells(3, 19 + k).Value = k + 0.5 : Next
                                ' "Old site" stands beside the "Title1" label and is expected in
                                ' U3 of the target.
                                s.Cells(3, 10).Value = "Title1" : s.Cells(3, 11).Value = "Old site"
                                s.Cells(25, 12).Value = "Range low"
                            End Sub, "Input")
        f.CheckBox2.Checked = False
        Assert.StartsWith("Import Successful!", Import(f, src).Single())
        ' The source's row 3 replaces the target's, and the stale row 6 is emptied.
        Assert.Equal({"mast.txt", Nothing}, {inp.Cells(3, 1).Value, inp.Cells(6, 1).Value})
        ' W..AB: Speed MULT, Speed OFF, Dir MULT, Dir OFFSET, Temperature MULT, Temperature OFFSET.
        Assert.Equal({3.5, Nothing, 2.5, 0.5, Nothing, 4.5, Nothing}, CType(inp.Range("W3:AC3").Value, Object(,)).Cast(Of Object)())
        Assert.Null(inp.Cells(6, 23).Value)
        Assert.Equal({"Old site", 4.0}, {inp.Cells(3, 21).Value, inp.Cells(25, 21).Value})
    End Sub

    <Fact>
    Public Sub OlderPowerCurveLayoutWithControlInRow3GainsTheDiameterRow()
        Dim h As Host = Nothing, f = Start(h)
        Dim src = Source(h, Sub(b)
                                Dim p As Excel.Worksheet = b.Worksheets("PowerCurve")
                                ' Older layout: "Control:" in A3, the header U in A4 and the
                                ' points from row 5 on.
                                p.Cells(1, 1).Value = "Old pitch" : p.Cells(2, 2).Value = 50 : p.Cells(3, 1).Value = "Control:"
                                p.Cells(4, 1).Value = "U" : p.Cells(104, 1).Value = 2
                                For r = 5 To 8 : p.Cells(r, 1).Value = r : p.Cells(r, 2).Value = 10 * r : Next
                            End Sub, "Input", "PowerCurve")
        ' CheckBox3, which brings the power curve, is the one box set here.
        f.CheckBox1.Checked = False : f.CheckBox2.Checked = False : f.CheckBox3.Checked = True
        ' The site's elevation, with the separators unread as in a fresh Excel session.
        h.App.Workbooks(1).Worksheets("Input").Cells(15, 21).Value = 650
        WindRose.WindRose.DecSeparator = Nothing : WindRose.WindRose.BadDecSeparator = Nothing
        Assert.StartsWith("Import Successful!", Import(f, src).Single())
        Dim pc As Excel.Worksheet = h.App.ActiveWorkbook.Worksheets("PowerCurve")
        ' One row is inserted. A3 becomes "diameter(m):" and B4 takes "pitch". U moves to A5 and
        ' the points to rows 6..9, so B9 is 80 and A10 is empty.
        Assert.Equal({"Old pitch", 50.0, "diameter(m):", "pitch", "U", 5.0, 80.0, Nothing}, {pc.Cells(1, 1).Value, pc.Cells(2, 2).Value, pc.Cells(3, 1).Value, pc.Cells(4, 2).Value, pc.Cells(5, 1).Value, pc.Cells(6, 1).Value, pc.Cells(9, 2).Value, pc.Cells(10, 1).Value})
        Assert.Equal("diameter(m):", pc.Cells(3, 255).Value)
        ' Pitch: the speeds move by (density ratio)^(-1/3); Method 1 at 650 m gives 1.226 e^(-0.0000310898 * 650) / 1.225.
        Dim tmp As Excel.Worksheet = h.App.ActiveWorkbook.Worksheets("TempData")
        For r = 2 To 5
            ' At 650 m the density ratio is about 0.9808 and the factor about 1.0065, so the first
            ' point, 5 m/s, becomes about 5.032. The powers are unchanged.
            Assert.Equal((r + 3) * (1.226 * Math.Exp(-0.0000310898 * 650) / 1.225) ^ (-1 / 3), CDbl(tmp.Cells(r, 34).Value), 4)
            Assert.Equal(10.0 * (r + 3), tmp.Cells(r, 35).Value)
        Next
    End Sub

    <Fact>
    Public Sub SourceWithoutInputOrPowerCurveSheetIsClosedAndTheTargetKept()
        Dim h As Host = Nothing, f = Start(h)
        Dim inp As Excel.Worksheet = h.App.Workbooks(1).Worksheets("Input")
        inp.Cells(3, 1).Value = "keep.txt"
        Dim src = Source(h, Sub(b) b.Worksheets("Data").Cells(3, 1).Value = "other.txt", "Data", "WindCorr")
        ' Without an Input sheet nothing is copied: A3 keeps keep.txt and TempData!AH1 stays
        ' empty.
        Assert.StartsWith("The INPUT Sheet was NOT found !", Import(f, src).Single())
        Assert.Equal(1, h.App.Workbooks.Count)
        Assert.Equal("keep.txt", inp.Cells(3, 1).Value)
        Assert.Null(h.App.Workbooks(1).Worksheets("TempData").Cells(1, 34).Value)
        ' PowerCurve checked, and the source has none: closed in the same way.
        h.Click("Import older version")
        f = Application.OpenForms.OfType(Of WindRose.Import)().Last()
        f.CheckBox3.Checked = True
        src = Source(h, Sub(b) b.Worksheets("Input").Cells(3, 1).Value = "old.txt", "Input", "WindCorr")
        Assert.StartsWith("The PowerCurve Sheet was NOT found !", Import(f, src).Single())
        Assert.Equal(1, h.App.Workbooks.Count)
        ' A3 now holds old.txt: Input was copied even though the missing PowerCurve sheet ended
        ' the import.
        Assert.Equal("old.txt", inp.Cells(3, 1).Value)
    End Sub
End Class
