' Reads the filtered time-series file WindRose.tsv, shows every channel as a checkable list item
' and plots the channels on the Pesgo2 graph against a shared date-time axis. PE_fake_list fills
' the fl and invfl mappings, which reorder channels from file order into display order. The same
' mappings then place the data, the list labels and the graph subset labels, so list item i and
' subset i always refer to the same channel. Subsets are grouped into stacked y-axes by variable
' type, and then PE_Graphs and InsertShearPNGplots are called with the decoded dates.
Imports AddinExpress.MSO
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.Office.Interop
Imports Gigasoft.ProEssentials
Imports Gigasoft.ProEssentials.Enums
Imports Gigasoft.ProEssentials.Api

Partial Public Class UserForm2
    Inherits System.Windows.Forms.Form

    Friend WithEvents Pesgo2 As Gigasoft.ProEssentials.Pesgo
    Friend WithEvents List1 As System.Windows.Forms.CheckedListBox
    Friend WithEvents HorizOnly As System.Windows.Forms.RadioButton

    ''' <summary>
    ''' DefineMyColors writes indices 0 through 31, so this array needs at least 32 elements before
    ''' it is called.
    ''' </summary>
    Private MyColors() As Color
    ''' <summary>
    ''' One label per channel in file order, starting at index 0. It must already be dimensioned,
    ''' because TimeSeriesViewer calls UBound on it.
    ''' </summary>
    Private PlotDesc() As String
    ''' <summary>
    ''' fl maps a display position to a file-order channel index and invfl maps the other way.
    ''' PE_fake_list fills all three arrays, which are dimensioned to indices 0..204.
    ''' </summary>
    Private fl(), invfl(), tl() As Integer

#Region " Visualization of multiple time-series "

    ''' <summary>
    ''' Reads the header, time vector and channel blocks in file order, fills List1 and configures
    ''' Pesgo2. List1 must be filled before the graph, because SubsetsToShow copies each item's
    ''' checked state.
    ''' </summary>
    Sub TimeSeriesViewer()

        Dim Nall, i, j, tempInt, n2sk1, n2sk2, n As Integer
        Dim tempSi As Single
        Dim tempT(NP - 1) As Integer

        Me.Text = "WindRose - Filtered time-series viewer"

        Dim Reading() As Single
        Dim tempO() As Double : Dim Skip1() As Integer : Dim Skip2() As Boolean
        Dim dt() As DateTime
        Dim tempData() As Single

        StatusLabel.Text = "Reading filtered time-series..."
        StatusLabel.Refresh()

        FileOpen(1, "WindRose.tsv", OpenMode.Binary, OpenAccess.Read)
        Try
            ' Only the fourth integer is kept and checked against nq; the other header values are
            ' read just to advance the file position.
            FileGet(1, tempSi) : FileGet(1, tempInt) : FileGet(1, tempInt) : FileGet(1, tempInt) : FileGet(1, tempInt)
            If tempInt <> nq Then MsgBox("tempInt <> nq", MsgBoxStyle.Critical)
            FileGet(1, tempSi) : FileGet(1, tempSi)

            n = 0
            ' Nall is the total channel count over the 14 variable types, e.g. nInstr(1)=3,
            ' nInstr(2)=2 and all others 0 gives Nall=5.
            For i = 1 To 14 : For j = 1 To nInstr(i) : n = n + 1 : Next : Next : Nall = n

            ' Skips two blocks of nq integers and nInstr(1) singles so the next read starts at the
            ' time vector; FileGet reads sequentially, so this order must match the file.
            For i = 1 To nq : FileGet(1, tempInt) : Next
            For i = 1 To nq : FileGet(1, tempInt) : Next
            For i = 1 To nInstr(1) : FileGet(1, tempSi) : Next

            ' Skip1 and Skip2 are used from index 1 to Nall, and index 0 is unused. Skip1 carries
            ' each position's variable type for the axis grouping, and Skip2 marks subsets drawn
            ' as points.
            ReDim Skip1(Nall)
            For j = 1 To Nall : Skip1(j) = 0 : Next
            ReDim Skip2(Nall)
            For j = 1 To Nall : Skip2(j) = False : Next

            ReDim fl(204) : ReDim invfl(204) : ReDim tl(204)
            ' Besides the mappings, this returns the two positions n2sk1 and n2sk2, which are
            ' checked in the list and highlighted in colour.
            Call PE_fake_list(Nall, fl, invfl, tl, n2sk1, n2sk2, Skip1, Skip2)

            ' FileGet on an array reads as many elements as the array holds, so sizing these to NP
            ' sets how many values each read takes.
            ReDim Reading(NP - 1) : ReDim tempT(NP - 1) : ReDim dt(NP - 1)
            FileGet(1, tempT)

            'read time and create date-time vector 
            StatusLabel.Text = "Converting time..."
            StatusLabel.Refresh()

            ' The working directory is switched only around the timeunpack loop and restored right
            ' after it.
            PathChangeToAppData()
            For i = 0 To NP - 1
                ' Splits one packed integer time into year, month, day, hour, minute and second,
                ' which are then built into a DateTime.
                Call timeunpack(tempT(i), i2y, i2m, i2d, i2h, i2n, i2s)
                dt(i) = New DateTime(i2y, i2m, i2d, i2h, i2n, i2s)
            Next i
            PathChangeToWrkDir()

            'read time-series  
            ReDim tempData(Nall * NP - 1)
            ' Each block of NP values is one channel in file order, and invfl(j) moves it to its
            ' display slot. For example, invfl(0)=2 with NP=1000 stores the first block in
            ' tempData(2000..2999).
            For j = 0 To Nall - 1
                FileGet(1, Reading)
                For i = 0 To NP - 1
                    tempData(invfl(j) * NP + i) = Reading(i)
                Next i
            Next j

        Finally
            ' Closing in Finally frees file number 1 even when a read throws.
            FileClose(1)
        End Try

        'release memory 
        Erase Reading : Erase tempT

        StatusLabel.Text = "Finished reading time-series." : StatusLabel.Refresh()

        HorizOnly.Checked = True

        'without next lines also works - avoid duplicates in the Excel list 
        For i = 0 To UBound(PlotDesc, 1) : PlotDesc(i) = "" : Next i

        With List1
            .Items.Clear()
            .HorizontalScrollbar = True
            .CheckOnClick = True

            ' jj walks PlotDesc in file order; Hagl(j) supplies the height for wind speed labels
            ' and for the minimum-speed label.
            jj = 0
            For i = 1 To 14
                For j = 1 To nInstr(i)
                    Select Case i
                        Case 1, 3, 6
                            tempChar = ColDesc(i) & " at " & Hagl(j) & "m height"
                        Case 13 And Is_CtrlB_Umin
                            tempChar = "Min Wind Speed at " & Hagl(j) & "m height"
                        Case 12 And Is_CtrlA_DIRsdv
                            tempChar = "SDV of Direction" & IIf(nInstr(i) > 1, "-" & j, "")
                        Case Else
                            tempChar = ColDesc(i) & IIf(nInstr(i) > 1, CStr(j), "")
                    End Select
                    PlotDesc(jj) = tempChar : jj = jj + 1
                Next j
            Next i
            ' Both loops walk the same nInstr counts as the Nall loop, so a mismatch means the
            ' label list and data disagree.
            If jj <> Nall Then MsgBox("jj<>Nall", MsgBoxStyle.Critical)

            For i = 0 To Nall - 1
                ' Items are added in display order through fl, matching the subset order used on
                ' the graph.
                .Items.Add(PlotDesc(fl(i)))
                If i = n2sk1 Then .SetItemChecked(i, True)
                If i = n2sk2 Then .SetItemChecked(i, True)
            Next i
            .Refresh()
        End With

        Me.Refresh()

        Call DefineMyColors()

        StatusLabel.Text = "Loading data to the graph...." : StatusLabel.Refresh() 'load data section 

        With Pesgo2
            .PeFunction.Reset()
            With .PeData
                .Subsets = Nall : .Points = NP
                .DateTimeMode = True
                .UsingXDataii = True : .UsingYDataii = False
                ' Points equal to -999 are treated as missing and not drawn.
                .NullDataValueX = -999 : .NullDataValue = -999 'indicator all zeroes record
                For i = 0 To Nall - 1
                    ' Only subsets whose list item is checked are shown at start.
                    .SubsetsToShow(i) = IIf(List1.GetItemChecked(i), 1, 0)
                Next i
            End With

            'define x data 
            ReDim tempO(Nall * NP - 1)
            n = 0
            For i = 0 To Nall - 1
                For j = 0 To NP - 1
                    ' The x array repeats the date vector for every subset, subset-major: with
                    ' NP=1000, subset 2 point 5 lands at index 2005.
                    n = i * NP + j
                    tempO(n) = dt(j).ToOADate()
                Next j
            Next i

            'load values and their date-times 
            PEvsetW(Pesgo2.PeSpecial.HObject, 3013, tempO, Nall * NP)
            PEvsetW(Pesgo2.PeSpecial.HObject, 2140, tempData, Nall * NP)

            StatusLabel.Text = "Loading data to the graph....OK" : StatusLabel.Refresh()

            .Visible = True

            'Prepare graph view
            StatusLabel.Text = "Plotting...." : StatusLabel.Refresh()
            .PeGrid.Option.TimeLabelType = TimeLabelType.ShortTimeBest 'ensures short time labels in multi y-axes case 
            .PeGrid.Option.MultiAxisStyle = MultiAxisStyle.GroupAllAxes 'ensures that multiple y-axes are on top of each other 

            'determine how many different variables typologies are shown on the graph 
            Dim tSme(15) As Integer : Dim nStypes As Integer
            For i = 0 To 15 : tSme(i) = 0 : Next i
            For i = 1 To Nall
                ' Counts subsets per axis group: wind speed types 1, 3 and 6 share group 0,
                ' direction type 2 uses group 1, and each other type has its own group.
                Select Case Skip1(i)
                    Case 1, 3, 6, 13 And Is_CtrlB_Umin
                        tSme(0) += 1
                    Case 2, 12 And Is_CtrlA_DIRsdv
                        tSme(1) += 1
                    Case 4
                        tSme(2) += 1
                    Case 5
                        tSme(3) += 1
                    Case 7
                        tSme(4) += 1
                    Case 8
                        tSme(5) += 1
                    Case 9
                        tSme(6) += 1
                    Case 10
                        tSme(7) += 1
                    Case 11
                        tSme(8) += 1
                    Case 12
                        tSme(9) += 1
                    Case 13
                        tSme(10) += 1
                    Case 14
                        tSme(11) += 1
                End Select
            Next i

            nStypes = 15 : Dim tsmet(nStypes) As Integer
            'fills temporary array to find and remove the zero groups 
            For i = 0 To nStypes
                tsmet(i) = tSme(i) : tSme(i) = 0
            Next i : j = 0
            ' Compacts the counts by dropping empty groups while keeping their order, e.g.
            ' {3,2,0,1,0...} becomes {3,2,1} with j=3.
            For i = 0 To nStypes
                If tsmet(i) <> 0 Then
                    tSme(j) = tsmet(i) : j = j + 1
                End If
            Next i : Erase tsmet : nStypes = j
            For i = 0 To j - 1
                ' Each axis takes the next run of consecutive subsets. The display order must
                ' therefore list channels grouped by type in this same group order.
                .PeGrid.MultiAxesSubsets(i) = tSme(i)
            Next i
            ' Puts all j axes into one overlap group, so they share the plot area.
            .PeGrid.OverlapMultiAxes(0) = j

            'Prepare other options 
            .PeGrid.WorkingAxis = 0 : .PeString.YAxisLabel = "Wind Speed [m/s]"
            ' Axis indices advance in the same type order as the grouping above, so each label
            ' lands on the axis holding that type's subsets.
            j = 1
            If nInstr(2) <> 0 Or (nInstr(12) <> 0 And Is_CtrlA_DIRsdv) Then
                .PeGrid.WorkingAxis = 1 : .PeString.RYAxisLabel = "Wind Direction [deg]"
                .PeGrid.Configure.ManualRYAxisTicknLine = True
                ' Direction gridlines every 45 degrees, with minor ticks every 5.
                .PeGrid.Configure.ManualRYAxisLine = 45 : .PeGrid.Configure.ManualRYAxisTick = 5
                .PeGrid.Option.ForceGridLinesRY = ForceGridLines.Major
                j = 2
            End If
            If nInstr(4) <> 0 Then .PeGrid.WorkingAxis = j : j += 1 : .PeString.YAxisLabel = "Temperature [degC]"
            If nInstr(5) <> 0 Then .PeGrid.WorkingAxis = j : j += 1 : .PeString.YAxisLabel = "Solar Radiation [W/m2]"
            If nInstr(7) <> 0 Then .PeGrid.WorkingAxis = j : j += 1 : .PeString.YAxisLabel = "Atm.Pressure [hPa]"
            If nInstr(8) <> 0 Then .PeGrid.WorkingAxis = j : j += 1 : .PeString.YAxisLabel = "Rel.Humidity [%]"
            If nInstr(9) <> 0 Then .PeGrid.WorkingAxis = j : j += 1 : .PeString.YAxisLabel = "Flow Inclination [deg]"
            If nInstr(10) <> 0 Then .PeGrid.WorkingAxis = j : j += 1 : .PeString.YAxisLabel = "El.Power [kW]"
            If nInstr(11) <> 0 Then .PeGrid.WorkingAxis = j : j += 1 : .PeString.YAxisLabel = "RPM []"
            If (nInstr(12) <> 0 And Not Is_CtrlA_DIRsdv) Then .PeGrid.WorkingAxis = j : j += 1 : .PeString.YAxisLabel = "Ctrl.Signal-A []"
            If (nInstr(13) <> 0 And Not Is_CtrlB_Umin) Then .PeGrid.WorkingAxis = j : j += 1 : .PeString.YAxisLabel = "Ctrl.Signal-B []"
            If nInstr(14) <> 0 Then .PeGrid.WorkingAxis = j : j += 1 : .PeString.YAxisLabel = "Ctrl.Signal-C []"

            'Prepare general net options 
            .PeGrid.WorkingAxis = 0
            With .PePlot
                ' The threshold is in days. Two time steps of TimeStep seconds give
                ' 2*TimeStep/86400. For example, 10 minutes gives 0.0139 days, so gaps longer than
                ' 20 minutes break the line.
                .Option.NullDataGaps = True : .Option.LineGapThreshold = 2 * TimeStep * (1 / 86400)
                'Prepare specific subset options 
                For i = 0 To Nall - 1
                    ' Skip2 starts at index 1, so subset i reads entry i+1; flagged subsets are
                    ' drawn as solid squares, the rest as lines.
                    If Skip2(i + 1) Then
                        .Methods(i) = 1002 : .SubsetPointTypes(i) = PointType.SquareSolid
                    Else
                        .Methods(i) = 0 : .SubsetLineTypes(i) = 0
                    End If
                Next i
                .PointSize = 3 : .Option.MinimumPointSize = 1 : .DataShadows = DataShadows.None
            End With

            With .PeString
                .MainTitle = "Time-series viewer with zoom capability" : .SubTitle = "" : .XAxisLabel = "Time"
                ' Labels use the same fl mapping as List1, so legend text matches list items.
                For i = 0 To Nall - 1 : .SubsetLabels(i) = PlotDesc(fl(i)) : Next i
            End With

            With .PeUserInterface  'to define zooming options 
                .Allow.Zooming = AllowZooming.Horizontal : .Allow.ZoomStyle = ZoomStyle.Ro2Not
                .Scrollbar.ScrollingHorzZoom = True : .Scrollbar.ScrollingVertZoom = True
                .HotSpot.Data = False
            End With
            With .PeConfigure : .BorderTypes = TABorder.SingleLine : .RenderEngine = RenderEngine.GDI : End With
            With .PeGrid.Configure : .ManualScaleControlX = ManualScaleControl.None : .ManualYAxisTicknLine = False : End With
            'to remove the Negative Data (Lines) label from legend at the bottom left corner of the graph 
            With .PeLegend : .SubsetsToLegend(0) = -1
                ' The -1 written to slot 0 is overwritten whenever Nall is above zero, leaving
                ' every subset in the legend.
                jj = 0 : For i = 0 To Nall - 1 : .SubsetsToLegend(jj) = i : jj = jj + 1 : Next i
                .Location = LegendLocation.Top : .Style = LegendStyle.TwoLine
                .SimplePoint = True : .SimpleLine = True
            End With
            With .PeFont : .SizeGlobalCntl = 0.8 : .SizeLegendCntl = 0.9
                .MainTitle.Font = "Verdana" : .SubTitle.Bold = False : .SubTitle.Font = "Arial" : .FontSize = FontSize.Small
            End With
            With .PeColor
                For i = 0 To Nall - 1
                    ' The two preselected subsets get fixed colours; all others keep the graph's
                    ' defaults.
                    If i = n2sk1 Then .SubsetColors(i) = Color.DarkCyan
                    If i = n2sk2 Then .SubsetColors(i) = Color.MediumVioletRed
                Next i
                .GraphBackground = Color.Black
            End With
            .Refresh()
            StatusLabel.Text = "Plotting....OK" : StatusLabel.Refresh()
        End With

        StatusLabel.Text = "Creating the rest of PNG graphs"
        StatusLabel.Refresh()
        ' Receives dt before it is erased below.
        Call PE_Graphs(dt)
        Call InsertShearPNGplots()

        'release memory 
        Erase dt : Erase tempData : Erase Skip2 : Erase Skip1 : Erase tempO : Erase Reading

    End Sub

    ''' <summary>
    ''' Fills 32 fixed colours at indices 0 to 31; MyColors must already be dimensioned to hold
    ''' them.
    ''' </summary>
    Sub DefineMyColors()
        MyColors(0) = Color.GreenYellow : MyColors(8) = Color.MediumVioletRed
        MyColors(1) = Color.Magenta : MyColors(9) = Color.AliceBlue
        MyColors(2) = Color.LightSkyBlue : MyColors(10) = Color.Aquamarine
        MyColors(3) = Color.Azure : MyColors(11) = Color.Red
        MyColors(4) = Color.DodgerBlue : MyColors(12) = Color.Peru
        MyColors(5) = Color.OrangeRed : MyColors(13) = Color.PaleTurquoise
        MyColors(6) = Color.Olive : MyColors(14) = Color.Navy
        MyColors(7) = Color.BlanchedAlmond : MyColors(15) = Color.PaleGreen
        MyColors(16) = Color.LightCyan : MyColors(24) = Color.Orchid
        MyColors(17) = Color.LemonChiffon : MyColors(25) = Color.Khaki
        MyColors(18) = Color.Chartreuse : MyColors(26) = Color.LightCoral
        MyColors(19) = Color.BurlyWood : MyColors(27) = Color.DarkGoldenrod
        MyColors(20) = Color.Chocolate : MyColors(28) = Color.Crimson
        MyColors(21) = Color.ForestGreen : MyColors(29) = Color.WhiteSmoke
        MyColors(22) = Color.Tomato : MyColors(30) = Color.Turquoise
        MyColors(23) = Color.SteelBlue : MyColors(31) = Color.Yellow
    End Sub

#End Region

End Class
