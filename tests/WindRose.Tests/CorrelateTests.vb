Imports System.Globalization
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Runs the "Calculate Correlations" button on a copy of WindRose.xlsx in a temp folder. The
''' constructor only points WindCorr column A at the two data files, so each test must call Series
''' before clicking. Result then reads the result rows back by their label, and Nothing there shows
''' that a run stopped before writing its fit.
''' </summary>
Public Class CorrelateTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own random folder; the
    ''' initializer runs before New, which uses it.
    ''' </summary>
    ReadOnly Dir As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
    ReadOnly H As Host
    ReadOnly Ws As Object

    ' Hourly series: the reference over January and February 2020 with its direction turning through
    ' every sector; the target from 16 January to 15 February, U2 = 1.1 U1 + 0.3 ± 0.02, its clock
    ' lagging by lagMinutes. A demo run keeps January of the reference: 384 concurrent records.
    Public Sub New()
        Dim wb = IO.Path.Combine(Dir, "WindRose.xlsx")
        IO.File.Copy(IO.Path.Combine(Host.Bin, "..", "..", "..", "..", "..", "src", "WindRose.xlsx"), wb)
        H = New Host(wb)
        Ws = H.App.Worksheets("WindCorr")
        Ws.Cells(1, 1).Value = IO.Path.Combine(Dir, "ref.txt")
        Ws.Cells(2, 1).Value = "3 4 0 0 2 1"
        Ws.Cells(3, 1).Value = 1
        Ws.Cells(4, 1).Value = IO.Path.Combine(Dir, "target.txt")
        Ws.Cells(5, 1).Value = "4,3,0,0,2,1"
    End Sub

    Private Sub Series(lagMinutes As Integer)
        Dim ref As New List(Of String) From {"Date Time U Dir"}, tgt As New List(Of String)
        For k = 0 To 60 * 24 - 1
            ' u stays within 1..9; d steps 37° and, as 37 and 360 share no factor, reaches every
            ' whole degree within 360 hours.
            Dim t = New Date(2020, 1, 1).AddHours(k), u = 5 + 4 * Math.Sin(k * 0.37), d = (k * 37) Mod 360
            ref.Add(String.Format(CultureInfo.InvariantCulture, "{0:dd/MM/yyyy HH:mm} {1:0.000} {2}", t, u, d))
            ' k from 360 to 1103 gives 744 target hours, 16 Jan 00:00 to 15 Feb 23:00; the noise
            ' alternates +0.02 and -0.02, and the invariant culture keeps '.' as the decimal
            ' point.
            If k >= 15 * 24 And k < 46 * 24 Then tgt.Add(String.Format(CultureInfo.InvariantCulture, "{0:dd/MM/yyyy HH:mm} {1} {2:0.000}", t.AddMinutes(-lagMinutes), d, 1.1 * u + 0.3 + 0.02 * (-1) ^ k))
        Next
        IO.File.WriteAllLines(IO.Path.Combine(Dir, "ref.txt"), ref)
        IO.File.WriteAllLines(IO.Path.Combine(Dir, "target.txt"), tgt)
    End Sub

    ' The value in column col of the result row labelled label (rows below 18).
    Private Function Result(label As String, col As Integer) As Object
        For r = 19 To 200
            If CStr(Ws.Cells(r, 1).Value) = label Then Return Ws.Cells(r, col).Value
        Next
        Return Nothing
    End Function

    Private Sub AssertFit()
        ' Assert.Equal with a precision rounds both sides, so the slope must match 1.1 to two
        ' decimals and the intercept 0.3 to one.
        Assert.Equal(1.1, CDbl(Result("All", 7)), 2)
        Assert.Equal(0.3, CDbl(Result("All", 8)), 1)
        Assert.True(CDbl(Result("All", 6)) > 0.999)
    End Sub

    <Fact>
    Public Sub CalculateCorrelationsSynchronisesAndPredictsInDemoMode()
        Series(0)
        Using d As New Dialogs()
            H.Click("Calculate Correlations")
            Assert.Contains("DEMO", d.Seen(0))
            Assert.Single(d.Seen)
        End Using
        ' Demo: the reference's first month only.
        Assert.Equal(744, CInt(Result("Series 1 records", 2)))
        Assert.Equal(384, CInt(Result("Concurrent records", 2)))
        AssertFit()
        ' Direction plays no part in the target's speed, so each sector's own fit gives the same
        ' slope.
        For s = 1 To 12
            Assert.Equal(1.1, CDbl(Result(CStr(s), 7)), 2)
        Next
        Dim file = Environ("TEMP") & "\WindRose\WindCorr.txt"
        Assert.Equal(385, IO.File.ReadAllLines(file).Length)
        Assert.Equal("Date Time U1 Dir1 U2 Dir2", IO.File.ReadAllLines(file)(0))

        Ws.Cells(7, 1).Value = 2
        Using d As New Dialogs()
            H.Click("Calculate Correlations")
        End Using
        AssertFit()
        ' The regression applied to every record of the reference's month.
        Dim lt = CDbl(Result("Long-term mean U1", 2))
        Assert.Equal(1.1 * lt + 0.3, CDbl(Result("Predicted long-term mean U2", 2)), 2)
        Assert.Equal(745, IO.File.ReadAllLines(file).Length)
        ' Host deleted the key, so this value exists only because the run wrote it.
        Assert.NotNull(Registry.GetValue("HKEY_CURRENT_USER\Software\WindRose", "ControlParameters", Nothing))
    End Sub

    <Fact>
    Public Sub HourShiftPairsTheRecordsAndNoCommonRecordsEndInAMessage()
        Series(30)
        Ws.Cells(8, 1).Value = 0.5
        ' With A9 later than A12 no record is common: the second dialog reports zero and no fit is
        ' written.
        Ws.Cells(9, 1).Value = New Date(2020, 2, 1)
        Ws.Cells(12, 1).Value = New Date(2020, 1, 31)
        Using d As New Dialogs()
            H.Click("Calculate Correlations")
            Assert.Contains("concurrent: 0", d.Seen(1))
        End Using
        Assert.Null(Result("All", 7))

        Ws.Range("A9:A12").Value = ""
        Using d As New Dialogs()
            H.Click("Calculate Correlations")
        End Using
        ' With the dates cleared, the 30-minute lag and 0.5 in A8 still pair all 384 records.
        Assert.Equal(384, CInt(Result("Concurrent records", 2)))
        AssertFit()
    End Sub

    <Fact>
    Public Sub WrongDecimalSeparatorInTheAdvancedOptionsStopsTheRun()
        Series(0)
        ' Input!BC53 holds the text "0,95", whose comma stops the run before any result or
        ' registry value is written.
        H.App.Worksheets("Input").Cells(53, 55).Value = "0,95"
        Using d As New Dialogs()
            H.Click("Calculate Correlations")
            Assert.Equal("Invalid parameter (wrong decimal separator)", d.Seen(1))
        End Using
        Assert.Null(Result("All", 7))
        Assert.Null(Registry.GetValue("HKEY_CURRENT_USER\Software\WindRose", "ControlParameters", Nothing))
    End Sub

    <Fact>
    Public Sub ValueReadsNumbersUnderACommaDecimalCulture()
        Dim was = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            WindRose.DecSeparator = "," : WindRose.BadDecSeparator = "."
            ' A number passes through unchanged, while a string using the bad separator '.' gives
            ' 0.
            Assert.Equal(2.5, WindRose.Value(2.5))
            Assert.Equal(0.0, WindRose.Value("2.5"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = was
        End Try
    End Sub
End Class
