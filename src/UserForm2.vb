' Renders a series of polar wind charts with the ProEssentials control Pepso1 and exports each one
' as a PNG file. PE_Graphs first reads per-direction tower-shadow records from TowerShadow.bin. It
' then reads turbulence-intensity records from TI_polar.bin, and for each chart it resets the
' control, fills in data, styles it and exports it. The byte offset into TI_polar.bin carries over
' from one TI chart section to the next, so the sections must consume records in the same order
' the file stores them, and a final check compares the offset with the file length. Form-level
' state (nInstr, RefInstr, Hagl, GR, IsMe, EraseFiles, MinNumOfData, NT and the shared tempVar
' fields) decides which charts run, their labels, and whether the input files are deleted. The
' method ends by calling the other PE_* chart routines and clearing the status label.
Imports Gigasoft.ProEssentials

Partial Public Class UserForm2
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' temps is not touched in the body; it is handed on unchanged to PE_UminUmaxUsdvUave as the
    ''' last chart call.
    ''' </summary>
    Sub PE_Graphs(ByRef temps() As Date)
        ' j keeps the number of complete tower-shadow records read. Both the tube charts and the
        ' optional branch of the ti_ratio loop use it as the point count.
        Dim j As Integer
        ' DirTS, Umean, ws and tem1 are indexed by tower-shadow record. They are erased only near
        ' the end because the ti_ratio section can still read DirTS and tem1.
        Dim DirTS() As Single, Umean(,) As Single, SE As Single, tem1(,) As Single, ws() As Single, m As Integer, In1 As Integer,
        id As Integer, l As Integer, dd As Single, pp As Integer
        Dim a As Single
        ' MinV_Ti and MaxV_Ti collect the smallest and largest plotted value for one chart's y
        ' range. Before each chart they are set to 999 and -999, so the first real value replaces
        ' both.
        Dim MaxV_Ti As Single, MinV_Ti As Single, MinWS As Single, MaxWS As Single, MinWS1 As Single, MaxWS1 As Single
        ' These two arrays carry subset 1 of the first TI chart over to the single-range chart
        ' drawn right after it.
        Dim DirSub1() As Single, TISub1() As Single

        ' GR selects Greek instead of English texts everywhere in this method. PolarLabels lists
        ' the eight compass points at 45° steps, in the order that the axis orientation set for
        ' each polar chart expects.
        If Not GR Then
            PolarLabels = {" N ", " NW", " W ", " SW", " S ", " SE", " E ", " NE"}
            TrigPolarLabels = {" E ", " NE", " N ", " NW", " W ", " SW", " S ", " SE"}
        Else
            PolarLabels = {" Β ", " ΒΔ", " Δ ", " ΝΔ", " Ν ", " ΝΑ", " Α ", " ΒΑ"}
            TrigPolarLabels = {" Α ", " ΒΑ", " Β ", " ΒΔ", " Δ ", " ΝΔ", " Ν ", " ΝΑ"}
        End If

        '''''''''''TOWER SHADOW GRAPH'''''''''''
        If nInstr(1) < 2 Then GoTo 10
        ' A tower-shadow chart compares one instrument of group 1 with the reference, so at least
        ' two are needed. With fewer, execution jumps past the whole section to label 10.
        Dim binread As System.IO.BinaryReader
        ' With IsMe the label names the file being produced; otherwise a dot is appended as a
        ' progress tick. Refresh repaints immediately because this long routine runs on the UI
        ' thread without yielding.
        StatusLabel.Text = IIf(IsMe, "tube*.png", StatusLabel.Text + ".")
        StatusLabel.Refresh()
        ' NP is the upper bound on record count; the file may hold fewer records, so only the
        ' first j entries are valid.
        ReDim DirTS(NP - 1)
        ReDim Umean(nInstr(1) - 1, NP - 1)
        ReDim ws(NP - 1)
        ReDim tem1(nInstr(1) - 1, NP - 1)

        ' The file starts with one single, followed by records that each hold: direction, one
        ' value read into SE and not used, a wind speed, nInstr(1) Umean values, and the tem1
        ' values when the condition below holds. Every field is a 4-byte single.
        binread = New System.IO.BinaryReader(System.IO.File.Open("TowerShadow.bin", System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read))
        ' a is shown in each tube chart subtitle as the lower speed limit, e.g. " U > 4 m/s ".
        a = binread.ReadSingle 'minws

        l = 0
        ' Reading stops after NP records or when ReadSingle fails at the end of the stream; that
        ' exception is swallowed. l is incremented only after the last field of a record, so a
        ' truncated final record is not counted.
        Try
            Do Until l = NP
                DirTS(l) = binread.ReadSingle
                SE = binread.ReadSingle
                ws(l) = binread.ReadSingle
                For m = 1 To nInstr(1)
                    Umean(m - 1, l) = binread.ReadSingle
                Next
                ' tem1 values are present only under this condition. Applying the same test here
                ' keeps the fields of every later record aligned.
                If qUsdv > 0 And nInstr(3) >= 2 Then
                    For m = 1 To nInstr(3)
                        tem1(m - 1, l) = binread.ReadSingle
                    Next
                End If

                l += 1
            Loop

        Catch ex As Exception

        End Try
        ' The reader is closed in all cases because the exception is caught inside the Try rather
        ' than propagating.
        binread.Close()
        j = l
#Region "Tower Shadow Diagrams"
        ' Draws one chart per non-reference instrument. pp numbers the files consecutively without
        ' the reference, e.g. nInstr(1)=3 with RefInstr(1)=2 writes tube1.png for m=1 and
        ' tube2.png for m=3.
        With Pepso1
            ' Reset runs once before the loop, so grid, font and axis settings made in the first
            ' pass stay in force. Later passes only replace the data and titles.
            .peFunction.Reset()
            pp = 0
            For m = 1 To nInstr(1)
                ' The reference instrument is skipped by jumping straight to Next at label 153.
                If m = RefInstr(1) Then GoTo 153
                pp += 1
                With .peData
                    .Points = j
                    For l = 0 To j - 1
                        ' Each point is one tower-shadow record: X is its direction in degrees and
                        ' Y is that record's Umean for instrument m.
                        .X(0, l) = DirTS(l)
                        .Y(0, l) = Umean(m - 1, l)
                    Next
                End With
                ' The Point method draws unconnected markers, which suits records that are not
                ' ordered by direction.
                .pePlot.Method = Enums.PSGraphPlottingMethod.Point
                'egrid------------------------------------------------------------
                With .peGrid.Configure
                    .ManualXAxisTicknLine = True
                    ' Major grid lines every 45° match the eight PolarLabels; minor ticks are
                    ' every 3°.
                    .ManualXAxisLine = 45 'degrees
                    .ManualXAxisTick = 3 'degrees

                    .ManualScaleControlY = Enums.ManualScaleControl.MinMax
                    ' Every tube chart uses the same fixed 0.4–1.2 radial range, with lines every
                    ' 0.2 and ticks every 0.05, so the charts can be compared directly.
                    .ManualMinY = 0.4
                    .ManualMaxY = 1.2
                    .ManualYAxisTicknLine = True
                    .ManualYAxisLine = 0.2
                    .ManualYAxisTick = 0.05
                End With
                'efont------------------------------------------------------------
                With .peFont
                    .FontSize = Enums.FontSize.Large
                    .SizeGlobalCntl = 1.2

                    .MainTitle.Font = "Verdana"
                    .SubTitle.Bold = False
                    .SubTitle.Font = "Arial"
                End With
                'eString-------------------------------------------------
                With .peString
                    If Not GR Then
                        ' Hagl is indexed by instrument number, so the title gives the heights of
                        ' instrument m and of the reference.
                        .MainTitle = "Anemometer at " & Hagl(m) & "m vs Anemometer at " & Hagl(RefInstr(1)) & "m"
                    Else
                        .MainTitle = "Ανεμόμετρο στα " & Hagl(m) & "μ ως προς Ανεμόμετρο στα " & Hagl(RefInstr(1)) & "μ"
                    End If
                    .SubTitle = " U >" & Str(a) & "m/s "
                End With
                .peConfigure.BorderTypes = Enums.TABorder.SingleLine
                ' This pair of settings is repeated for every polar chart in the method. Together
                ' they fix the orientation and direction of the angular axis that PolarLabels is
                ' ordered for.
                .peGrid.Option.InvertedXAxis = True
                .peGrid.Configure.ZeroDegreeOffset = 90
                ' PointLabels 0 to 7 receive the eight compass labels, one for each 45° grid line.
                For l = 0 To 7
                    .peString.PointLabels(l) = PolarLabels(l)
                Next
                .peConfigure.RenderEngine = Enums.RenderEngine.GdiPlus
                .peFunction.Image.ExportImageDpi = 200
                ' The control is refreshed before PngToFile so the export includes the data and
                ' settings just assigned.
                .Refresh()

                ' Exported at 600×600 pixels using the 200 dpi set above.
                .peFunction.Image.PngToFile(600, 600,
             "tube" & Format(pp, "0") & ".png")
153:        Next
        End With
        ' The input file is deleted only after all tube charts are written, and only when
        ' EraseFiles is set.
        If EraseFiles Then Kill("TowerShadow.bin")
10:
#End Region

        '''''''''''''''''''''REF FOR 4TI IN BINS'''''''''''''''

#Region "ref_4ti_in_bins.png + ref_ti_in_bins.png + bin_ti_per_height.png + ti_ratio*.png"
        ' All turbulence charts depend on qUsdv > 0. TI_polar.bin is loaded whole, and k is the
        ' running byte offset shared by every later read in this region.
        If qUsdv > 0 Then
            Dim k As Integer, Dir1() As Single, N1() As Integer, TIbin() As Single, Mi() As Single, Uave() As Single,
        Usdv1() As Single, NH As Integer, Subset As Integer, NT As Integer
            StatusLabel.Text = IIf(IsMe, "ref_4ti_in_bins.png", StatusLabel.Text + ".")
            StatusLabel.Refresh()
            k = 0
            Dim TI As Byte()
            ' Each record is six 4-byte header fields (id, NH, NT, MinWS, MaxWS, In1) followed by
            ' six arrays of NT values: directions, Int32 counts, TI, Mi, Uave and Usdv. A record
            ' is 24 + 24·NT bytes, e.g. 888 bytes for NT=36.
            TI = System.IO.File.ReadAllBytes("TI_polar.bin")
            With Pepso1
                .peFunction.Reset()
                .peGrid.Option.InvertedXAxis = True
                .peGrid.Configure.ZeroDegreeOffset = 90
                ' -999 marks a missing point in X and Y; with NullDataGaps the line breaks there
                ' instead of joining through it.
                .peData.NullDataValueX = -999
                .peData.NullDataValue = -999
                .pePlot.Option.NullDataGaps = True

                ' The first five records in the file are read as five wind-speed ranges, one
                ' subset each.
                .peData.Subsets = 5
                MinV_Ti = 999
                MaxV_Ti = -999
                For Subset = 0 To 4
                    ' id, In1, Mi, Uave and Usdv are not plotted in this chart but must still be
                    ' read so that k lands on the next record.
                    id = BitConverter.ToInt32(TI, k)
                    k += 4
                    NH = BitConverter.ToInt32(TI, k)
                    k += 4
                    NT = BitConverter.ToInt32(TI, k)
                    k += 4
                    MinWS = System.BitConverter.ToSingle(TI, k)
                    k += 4
                    MaxWS = System.BitConverter.ToSingle(TI, k)
                    k += 4
                    In1 = BitConverter.ToInt32(TI, k)
                    k += 4
                    ' NT+1 points: the extra last point repeats point 0 so the polar line closes
                    ' on itself.
                    .peData.Points = NT + 1
                    ReDim Dir1(NT - 1)
                    ReDim N1(NT - 1), TIbin(NT - 1), Mi(NT - 1), Uave(NT - 1), Usdv1(NT - 1)
                    For l = 0 To NT - 1
                        Dir1(l) = System.BitConverter.ToSingle(TI, k)
                        k += 4
                    Next
                    For l = 0 To NT - 1
                        N1(l) = BitConverter.ToInt32(TI, k)
                        k += 4
                    Next
                    For l = 0 To NT - 1
                        TIbin(l) = System.BitConverter.ToSingle(TI, k)
                        k += 4
                    Next
                    For l = 0 To NT - 1
                        Mi(l) = System.BitConverter.ToSingle(TI, k)
                        k += 4
                    Next
                    For l = 0 To NT - 1
                        Uave(l) = System.BitConverter.ToSingle(TI, k)
                        k += 4
                    Next
                    For l = 0 To NT - 1
                        Usdv1(l) = System.BitConverter.ToSingle(TI, k)
                        k += 4
                    Next

                    For l = 0 To NT - 1
                        ' A bin with fewer than half of MinNumOfData samples becomes a -999 gap
                        ' and is left out of the min/max. Valid TI is multiplied by 100 to give
                        ' percent, e.g. 0.123 becomes 12.3.
                        If N1(l) < 0.5 * MinNumOfData Then 'exagoume auto to ( N>0.5*N1_min) GIATI META thetou N>0.5Nmin PERILAMVANONTAI PERISSOTERA DATA APO OSA POSTOTIMA THN STATHERA
                            .peData.X(Subset, l) = -999
                            .peData.Y(Subset, l) = -999
                        Else
                            .peData.X(Subset, l) = Dir1(l)
                            .peData.Y(Subset, l) = TIbin(l) * 100
                            If .peData.Y(Subset, l) > MaxV_Ti Then MaxV_Ti = .peData.Y(Subset, l)
                            If .peData.Y(Subset, l) < MinV_Ti Then MinV_Ti = .peData.Y(Subset, l)
                        End If
                        ' This is inside the bin loop, so it runs NT times, but every pass copies
                        ' point 0, which was set at l=0. If bin 0 is a gap, the closing point is a
                        ' gap too.
                        .peData.X(Subset, NT) = .peData.X(Subset, 0)
                        .peData.Y(Subset, NT) = .peData.Y(Subset, 0)

                        ' Subset 1's plotted points and speed limits are kept for the single-range
                        ' chart ref_ti_in_bins.png. DirSub1 holds the directions and TISub1
                        ' the TI %, already -999 where a bin was nulled.
                        If Subset = 1 Then
                            ' At the first bin of subset 1 the arrays are sized and the speed
                            ' limits saved, because the following records overwrite MinWS and
                            ' MaxWS.
                            If l = 0 Then
                                ReDim DirSub1(NT - 1), TISub1(NT - 1)
                                MinWS1 = MinWS
                                MaxWS1 = MaxWS
                            End If
                            DirSub1(l) = .peData.X(Subset, l)
                            TISub1(l) = .peData.Y(Subset, l)
                        End If
                    Next
                    ' The legend label gives each subset's speed range, e.g. "4-8m/s".
                    .peString.SubsetLabels(Subset) = MinWS & "-" & MaxWS & "m/s"
                    .pePlot.SubsetLineTypes(Subset) = Enums.LineType.ThinSolid
                    .pePlot.SubsetPointTypes(Subset) = Enums.PointType.DotSolid
                    Select Case Subset
                        Case 0
                            .peColor.SubsetColors(Subset) = System.Drawing.Color.FromArgb(255, 0, 176, 80) 'anemometer sgrad +
                        Case 1
                            .peColor.SubsetColors(Subset) = System.Drawing.Color.FromArgb(255, 155, 187, 89) 'anemometer sgrad -
                        Case 2
                            .peColor.SubsetColors(Subset) = System.Drawing.Color.FromArgb(255, 128, 100, 162)
                        Case 3
                            .peColor.SubsetColors(Subset) = System.Drawing.Color.FromArgb(255, 153, 0, 0)
                        Case 4
                            .peColor.SubsetColors(Subset) = System.Drawing.Color.FromArgb(255, 204, 102, 0)
                    End Select
                Next
                ' The per-record arrays are released here; each record re-creates them with its
                ' own NT.
                Erase Dir1, N1, TIbin, Mi, Uave, Usdv1

                .pePlot.Method = Enums.PSGraphPlottingMethod.PointsPlusLine
                .pePlot.PointSize = Enums.PointSize.Large
                .peLegend.Location = Enums.LegendLocation.Bottom
                .peLegend.Style = Enums.SimpleLegendStyle.OneLine
                .peLegend.SimplePoint = True

                .peGrid.Configure.ManualXAxisTicknLine = True
                .peGrid.Configure.ManualXAxisLine = 45 'degrees
                ' Minor ticks fall at the bin width, e.g. NT=36 gives 10°. NT is the value from
                ' the last of the five records.
                .peGrid.Configure.ManualXAxisTick = 360 / NT 'degrees
                'efont------------------------------------------------------------
                .peFont.FontSize = Enums.FontSize.Large
                .peFont.SizeGlobalCntl = 1.2

                .peFont.MainTitle.Font = "Verdana"
                If Not GR Then
                    .peString.MainTitle = "Turbulence Intensity (%) per direction"
                    ' NH from the last record picks the height from Hagl, so all five ranges are
                    ' treated as one height.
                    .peString.SubTitle = "Various wind speed ranges, " & Hagl(NH) & "m agl, in" & Str(360 / NT) & "°wide bins"
                Else
                    .peString.MainTitle = "Ένταση τύρβης (%) ανά διεύθυνση"
                    .peString.SubTitle = "Πολλαπλά εύρη ταχυτήτων, σε ύψος " & Hagl(NH) & "μ, με ανάλυση" & Str(360 / NT) & "°"
                End If
                .peFont.SubTitle.Bold = False
                .peFont.SubTitle.Font = "Arial"
                .peConfigure.BorderTypes = Enums.TABorder.SingleLine

                For l = 0 To 7
                    .peString.PointLabels(l) = PolarLabels(l)
                Next
                'egrid------------------------------------------------------------

                .peGrid.Configure.ManualScaleControlY = Enums.ManualScaleControl.MinMax
                ' The lower limit is the rounded minimum less 15, but not below 0; the upper limit
                ' is the rounded maximum plus 1. E.g. a range of 24.3–31.6 gives 9 and 33; with a
                ' minimum of 8.4 the lower limit becomes 0.
                .peGrid.Configure.ManualMinY = IIf((Math.Round(MinV_Ti, 0) - 15) < 0, 0, Math.Round(MinV_Ti, 0) - 15)
                .peGrid.Configure.ManualMaxY = Math.Round(MaxV_Ti, 0) + 1
                .peGrid.Configure.ManualYAxisTicknLine = True
                .peGrid.Configure.ManualYAxisLine = 5
                .peGrid.Configure.ManualYAxisTick = 1

                .peFunction.Image.ExportImageDpi = 200
                .peConfigure.RenderEngine = Enums.RenderEngine.GdiPlus
                .peFunction.Image.PngToFile(800, 800,
             "ref_4ti_in_bins.png")
                StatusLabel.Text = IIf(IsMe, "ref_ti_in_bins.png", StatusLabel.Text + ".")
                StatusLabel.Refresh()
                ' Second chart: subset 1 alone, redrawn from DirSub1/TISub1 with annotation
                ' markers on its points.
                .peFunction.Reset() 'For making a new graph (clear previous properties)
                .peGrid.Option.InvertedXAxis = True
                .peGrid.Configure.ZeroDegreeOffset = 90
                .peData.NullDataValueX = -999
                .peData.NullDataValue = -999
                .pePlot.Option.NullDataGaps = True
                .peData.Subsets = 1
                .peData.Points = NT + 1
                MinV_Ti = 999
                MaxV_Ti = -999
                ' tempVar3 is a shared field. It stays True only if no bin of subset 1 is a -999
                ' gap, and it chooses the drawing style further down.
                tempVar3 = True
                For l = 0 To NT - 1
                    .peData.X(0, l) = DirSub1(l)
                    .peData.Y(0, l) = TISub1(l)
                    If .peData.X(0, l) = -999 Or .peData.Y(0, l) = -999 Then tempVar3 = False
                    If .peData.Y(0, l) > MaxV_Ti Then MaxV_Ti = .peData.Y(0, l)
                    If .peData.Y(0, l) < MinV_Ti Then MinV_Ti = .peData.Y(0, l)
                    .pePlot.PointTypes(0, l) = Enums.PointType.SquareSolid
                    ' Every point also gets a graph annotation at the same coordinates. The first
                    ' uses type 74 and the rest type 75; the closing point at index NT gets type
                    ' 76 and a semi-transparent grey colour.
                    .peAnnotation.Graph.X(l) = .peData.X(0, l)
                    .peAnnotation.Graph.Y(l) = .peData.Y(0, l)

                    If l = 0 Then
                        .peAnnotation.Graph.Type(l) = 74
                    Else
                        .peAnnotation.Graph.Type(l) = 75
                    End If
                Next
                ' The closing point copies point 0, the same as in the five-range chart.
                .peData.X(0, NT) = .peData.X(0, 0)
                .peData.Y(0, NT) = .peData.Y(0, 0)
                .pePlot.PointTypes(0, NT) = Enums.PointType.SquareSolid
                .peAnnotation.Graph.X(NT) = .peData.X(0, NT)
                .peAnnotation.Graph.Y(NT) = .peData.Y(0, NT)
                .peAnnotation.Graph.Type(NT) = 76
                .peAnnotation.Graph.Color(NT) = System.Drawing.Color.FromArgb(125, 221, 221, 221)
                ' The annotation-based style is used only when the series has no gaps. Otherwise
                ' the chart falls back to points plus line, with gaps where bins are missing.
                If tempVar3 = True Then
                    .peAnnotation.Show = True
                    .peAnnotation.InFront = False
                    .pePlot.MarkDataPoints = True
                    .peColor.SubsetColors(0) = System.Drawing.Color.FromArgb(255, 153, 0, 0)
                    .pePlot.Method = Enums.PSGraphPlottingMethod.Line
                Else
                    .peAnnotation.Show = False
                    .peColor.SubsetColors(0) = System.Drawing.Color.FromArgb(255, 153, 0, 0)
                    .pePlot.Method = Enums.PSGraphPlottingMethod.PointsPlusLine
                    .pePlot.PointSize = Enums.PointSize.Large
                    .pePlot.SubsetLineTypes(0) = Enums.LineType.ThinSolid
                    .pePlot.SubsetPointTypes(0) = Enums.PointType.DotSolid
                End If
                .peGrid.Configure.ManualXAxisTicknLine = True
                .peGrid.Configure.ManualXAxisLine = 45 'degrees
                .peGrid.Configure.ManualXAxisTick = 360 / NT 'degrees
                'efont------------------------------------------------------------
                .peFont.FontSize = Enums.FontSize.Large
                .peFont.SizeGlobalCntl = 1.2
                .peFont.MainTitle.Font = "Verdana"
                If Not GR Then
                    .peString.MainTitle = "Turbulence Intensity (%) per direction"
                    .peString.SubTitle = Hagl(NH) & "m agl, only for" & Str(MinWS1) & "m/s < U <" & Str(MaxWS1) & "m/s, in" & Str(360 / NT) & "°wide bins"
                Else
                    .peString.MainTitle = "Ένταση τύρβης (%) ανά διεύθυνση"
                    .peString.SubTitle = "Ύψος " & Hagl(NH) & "μ, μόνο για" & Str(MinWS1) & "m/s < U <" & Str(MaxWS1) & "m/s, με ανάλυση" & Str(360 / NT) & "° στην διεύθυνση"
                End If
                .peFont.SubTitle.Bold = False
                .peFont.SubTitle.Font = "Arial"
                .peConfigure.BorderTypes = Enums.TABorder.SingleLine
                For l = 0 To 7
                    .peString.PointLabels(l) = PolarLabels(l)
                Next
                'egrid------------------------------------------------------------

                .peGrid.Configure.ManualScaleControlY = Enums.ManualScaleControl.MinMax
                ' Same scale rule as the five-range chart, but MinV_Ti and MaxV_Ti now cover
                ' subset 1 only.
                .peGrid.Configure.ManualMinY = IIf((Math.Round(MinV_Ti, 0) - 15) < 0, 0, Math.Round(MinV_Ti, 0) - 15)
                .peGrid.Configure.ManualMaxY = Math.Round(MaxV_Ti, 0) + 1
                .peGrid.Configure.ManualYAxisTicknLine = True
                .peGrid.Configure.ManualYAxisLine = 5
                .peGrid.Configure.ManualYAxisTick = 1

                .peConfigure.RenderEngine = Enums.RenderEngine.GdiPlus
                .peFunction.Image.ExportImageDpi = 200
                .peFunction.Image.PngToFile(800, 800,
             "ref_ti_in_bins.png")
                .Refresh()
            End With

            ' Subset 1 is no longer needed once ref_ti_in_bins.png is written.
            Erase DirSub1, TISub1

            ' With two or more instruments of group 3, the next nInstr(3) records in TI_polar.bin
            ' hold one height each. k continues right after the five speed-range records.
            If qUsdv > 0 And nInstr(3) >= 2 Then 'if more than 1 sonic anem
                StatusLabel.Text = IIf(IsMe, "bin_ti_per_height.png", StatusLabel.Text + ".")
                StatusLabel.Refresh()
                With Pepso1
                    .peFunction.Reset() 'For making a new graph (clear previous properties)
                    .peGrid.Option.InvertedXAxis = True
                    .peGrid.Configure.ZeroDegreeOffset = 90
                    .peData.NullDataValueX = -999
                    .peData.NullDataValue = -999
                    .pePlot.Option.NullDataGaps = True
                    ' One subset per height, indexed m-1, labelled with Hagl(m).
                    .peData.Subsets = nInstr(3)
                    MinV_Ti = 999
                    MaxV_Ti = -999
                    For m = 1 To nInstr(3)
                        id = BitConverter.ToInt32(TI, k)
                        k += 4
                        NH = BitConverter.ToInt32(TI, k)
                        k += 4
                        NT = BitConverter.ToInt32(TI, k)
                        k += 4
                        MinWS = System.BitConverter.ToSingle(TI, k)
                        k += 4
                        MaxWS = System.BitConverter.ToSingle(TI, k)
                        k += 4
                        In1 = BitConverter.ToInt32(TI, k)
                        k += 4
                        .peData.Points = NT + 1
                        ReDim Dir1(NT - 1)
                        ReDim N1(NT - 1), TIbin(NT - 1), Mi(NT - 1), Uave(NT - 1), Usdv1(NT - 1)
                        For l = 0 To NT - 1
                            Dir1(l) = System.BitConverter.ToSingle(TI, k)
                            k += 4
                        Next
                        For l = 0 To NT - 1
                            N1(l) = BitConverter.ToInt32(TI, k)
                            k += 4
                        Next
                        For l = 0 To NT - 1
                            TIbin(l) = System.BitConverter.ToSingle(TI, k)
                            k += 4
                        Next
                        For l = 0 To NT - 1
                            Mi(l) = System.BitConverter.ToSingle(TI, k)
                            k += 4
                        Next
                        For l = 0 To NT - 1
                            Uave(l) = System.BitConverter.ToSingle(TI, k)
                            k += 4
                        Next
                        For l = 0 To NT - 1
                            Usdv1(l) = System.BitConverter.ToSingle(TI, k)
                            k += 4
                        Next

                        For l = 0 To NT - 1
                            ' The gap rule and the percent scaling are the same as in the
                            ' five-range chart.
                            If N1(l) < 0.5 * MinNumOfData Then 'exagoume auto to ( N>0.5*N1_min) GIATI META thetou N>0.5Nmin PERILAMVANONTAI PERISSOTERA DATA APO OSA POSTOTIMA THN STATHERA
                                .peData.X(m - 1, l) = -999
                                .peData.Y(m - 1, l) = -999
                            Else
                                .peData.X(m - 1, l) = Dir1(l)
                                .peData.Y(m - 1, l) = TIbin(l) * 100
                                If .peData.Y(m - 1, l) > MaxV_Ti Then MaxV_Ti = .peData.Y(m - 1, l)
                                If .peData.Y(m - 1, l) < MinV_Ti Then MinV_Ti = .peData.Y(m - 1, l)
                            End If
                            .peData.X(m - 1, NT) = .peData.X(m - 1, 0)
                            .peData.Y(m - 1, NT) = .peData.Y(m - 1, 0)
                        Next
                        .peString.SubsetLabels(m - 1) = Hagl(m) & "m"
                        ' Colours are set only for subsets 0 to 11; more heights than that fall
                        ' through the Select without a colour being assigned.
                        Select Case m - 1
                            Case 0
                                .peColor.SubsetColors(m - 1) = System.Drawing.Color.FromArgb(255, 51, 153, 51)
                            Case 1
                                .peColor.SubsetColors(m - 1) = System.Drawing.Color.FromArgb(255, 192, 80, 77)
                            Case 2
                                .peColor.SubsetColors(m - 1) = System.Drawing.Color.FromArgb(255, 155, 187, 89)
                            Case 3
                                .peColor.SubsetColors(m - 1) = System.Drawing.Color.FromArgb(255, 128, 100, 162)
                            Case 4
                                .peColor.SubsetColors(m - 1) = System.Drawing.Color.FromArgb(255, 255, 192, 0)
                            Case 5
                                .peColor.SubsetColors(m - 1) = System.Drawing.Color.FromArgb(255, 75, 172, 198)
                            Case 6
                                .peColor.SubsetColors(m - 1) = System.Drawing.Color.FromArgb(255, 247, 150, 70)
                            Case 7
                                .peColor.SubsetColors(m - 1) = System.Drawing.Color.FromArgb(255, 148, 138, 84)
                            Case 8
                                .peColor.SubsetColors(m - 1) = System.Drawing.Color.FromArgb(255, 150, 150, 150)
                            Case 9
                                .peColor.SubsetColors(m - 1) = System.Drawing.Color.FromArgb(255, 204, 204, 204)
                            Case 10
                                .peColor.SubsetColors(m - 1) = System.Drawing.Color.FromArgb(255, 51, 51, 255)
                            Case 11
                                .peColor.SubsetColors(m - 1) = System.Drawing.Color.FromArgb(255, 153, 255, 51)
                        End Select
                        .pePlot.SubsetLineTypes(m - 1) = Enums.LineType.MediumDash
                        .pePlot.SubsetPointTypes(m - 1) = Enums.PointType.DotSolid
                    Next
                    Erase Dir1, N1, TIbin, Mi, Uave, Usdv1

                    .peLegend.Location = Enums.LegendLocation.Bottom
                    .peLegend.Style = Enums.SimpleLegendStyle.OneLine
                    .peLegend.SimplePoint = True 'Simple Text Legend as well

                    .pePlot.Method = Enums.PSGraphPlottingMethod.PointsPlusLine
                    .pePlot.PointSize = Enums.PointSize.Large

                    .peGrid.Configure.ManualXAxisTicknLine = True
                    .peGrid.Configure.ManualXAxisLine = 45 'degrees
                    ' Minor ticks here are fixed at 3° rather than the bin width used by the other
                    ' TI charts.
                    .peGrid.Configure.ManualXAxisTick = 3 'degrees
                    'efont------------------------------------------------------------
                    .peFont.FontSize = Enums.FontSize.Large
                    .peFont.SizeGlobalCntl = 1.1
                    .peFont.MainTitle.Font = "Verdana"
                    If Not GR Then
                        .peString.MainTitle = "T.I.(%) per direction for each height"
                        ' MinWS, MaxWS and NT come from the last height record, so the subtitle
                        ' stands for all heights.
                        .peString.SubTitle = Str(MinWS) & "m/s < U <" & Str(MaxWS) & "m/s, in" & Str(360 / NT) & "°wide bins"
                    Else
                        .peString.MainTitle = "Ένταση τύρβης (%) ανά διεύθυνση για κάθε ύψος"
                        .peString.SubTitle = Str(MinWS) & "m/s < U <" & Str(MaxWS) & "m/s, σε διαστήματα εύρους" & Str(360 / NT) & "°"
                    End If
                    .peFont.SubTitle.Bold = False
                    .peFont.SubTitle.Font = "Arial"
                    .peConfigure.BorderTypes = Enums.TABorder.SingleLine
                    For l = 0 To 7
                        .peString.PointLabels(l) = PolarLabels(l)
                    Next
                    .peGrid.Configure.ManualScaleControlY = Enums.ManualScaleControl.MinMax
                    .peGrid.Configure.ManualMinY = IIf((Math.Round(MinV_Ti, 0) - 15) < 0, 0, Math.Round(MinV_Ti, 0) - 15)
                    .peGrid.Configure.ManualMaxY = Math.Round(MaxV_Ti, 0) + 1
                    .peGrid.Configure.ManualYAxisTicknLine = True
                    .peGrid.Configure.ManualYAxisLine = 5
                    .peGrid.Configure.ManualYAxisTick = 1
                    .peConfigure.RenderEngine = Enums.RenderEngine.GdiPlus
                    .peFunction.Image.ExportImageDpi = 200
                    .peFunction.Image.PngToFile(800, 800,
                 "bin_ti_per_height.png")
                    .Refresh()
                End With
                ' One chart per non-reference height. Only non-reference heights consume a record,
                ' so this part of the file holds nInstr(3)-1 records in ascending order of m.
                If qUsdv > 0 And nInstr(3) >= 2 Then 'if more than 1 sonic anem
                    StatusLabel.Text = IIf(IsMe, "ti_ratio*.png", StatusLabel.Text + ".")
                    StatusLabel.Refresh()
                    Dim KK As Boolean
                    KK = False
                    With Pepso1
                        .peFunction.Reset() 'For making a new graph (clear previous properties)
                        .peGrid.Option.InvertedXAxis = True
                        .peGrid.Configure.ZeroDegreeOffset = 90
                        pp = 0
                        For m = 1 To nInstr(3)
                            If m = RefInstr(3) Then GoTo 154
                            pp = pp + 1
                            ' KK is set to False just above, and in that case each chart reads its
                            ' data from the next record. When KK is True, the chart plots
                            ' tower-shadow records DirTS and tem1 instead.
                            If KK Then
                                .peData.Points = j
                                For l = 0 To j - 1
                                    .peData.X(0, l) = DirTS(l)
                                    .peData.Y(0, l) = tem1(m - 1, l)
                                Next
                                .peString.SubTitle = Str(j) & " points,  U >" & Str(a) & "m/s "
                            Else
                                id = BitConverter.ToInt32(TI, k)
                                k += 4
                                NH = BitConverter.ToInt32(TI, k)
                                k += 4
                                NT = BitConverter.ToInt32(TI, k)
                                k += 4
                                MinWS = System.BitConverter.ToSingle(TI, k)
                                k += 4
                                MaxWS = System.BitConverter.ToSingle(TI, k)
                                k += 4
                                In1 = BitConverter.ToInt32(TI, k)
                                k += 4
                                ' The record's id is compared with the instrument number to check
                                ' it against the loop. On a mismatch a message box appears, and
                                ' the record is still plotted.
                                If id <> m Then
                                    MsgBox("l<>j !!!")
                                End If
                                ReDim Dir1(NT - 1), N1(NT - 1), TIbin(NT - 1), Mi(NT - 1), Uave(NT - 1), Usdv1(NT - 1)

                                MinV_Ti = 999
                                MaxV_Ti = -999

                                For l = 0 To NT - 1
                                    Dir1(l) = System.BitConverter.ToSingle(TI, k)
                                    k += 4
                                Next
                                For l = 0 To NT - 1
                                    N1(l) = BitConverter.ToInt32(TI, k)
                                    k += 4
                                Next
                                For l = 0 To NT - 1
                                    TIbin(l) = System.BitConverter.ToSingle(TI, k)
                                    k += 4
                                Next
                                For l = 0 To NT - 1
                                    Mi(l) = System.BitConverter.ToSingle(TI, k)
                                    k += 4
                                Next
                                For l = 0 To NT - 1
                                    Uave(l) = System.BitConverter.ToSingle(TI, k)
                                    k += 4
                                Next
                                For l = 0 To NT - 1
                                    Usdv1(l) = System.BitConverter.ToSingle(TI, k)
                                    k += 4
                                Next
                                ' dd is half the spacing between directions 1 and 2, and each
                                ' point is shifted by it. E.g. directions 0, 10, 20 give dd=5 and
                                ' points at 5, 15, 25. At least three bins are needed here.
                                dd = (Dir1(2) - Dir1(1)) / 2
                                .peData.Points = NT + 1
                                .peData.NullDataValueX = -999
                                .peData.NullDataValue = -999
                                .pePlot.Option.NullDataGaps = True
                                For l = 0 To NT - 1
                                    If N1(l) < 0.5 * MinNumOfData Then 'if half of the nominal data are not valid
                                        .peData.X(0, l) = -999
                                        .peData.Y(0, l) = -999
                                    Else
                                        .peData.X(0, l) = Dir1(l) + dd
                                        ' These values are plotted as read, not multiplied by 100,
                                        ' so the scale below works in steps of 0.1.
                                        .peData.Y(0, l) = TIbin(l)
                                        If .peData.Y(0, l) > MaxV_Ti Then MaxV_Ti = .peData.Y(0, l)
                                        If .peData.Y(0, l) < MinV_Ti Then MinV_Ti = .peData.Y(0, l)
                                    End If
                                Next
                                .peData.X(0, NT) = .peData.X(0, 0)
                                .peData.Y(0, NT) = .peData.Y(0, 0)
                                Erase Dir1, N1, TIbin, Mi, Uave, Usdv1
                                .peString.SubTitle = Str(In1) & " " & IIf(TimeStep >= 3600, Str(TimeStep / 3600.0) & "h", Str(TimeStep / 60.0) & "min") & "-data, with" & Str(MinWS) & "m/s < U <" & Str(MaxWS) & "m/s, in" & Str(360 / NT) & "°wide bins"
                            End If
                            .pePlot.Method = Enums.PSGraphPlottingMethod.PointsPlusLine
                            .pePlot.PointSize = Enums.PointSize.Large
                            .peColor.SubsetColors(0) = System.Drawing.Color.FromArgb(255, 153, 0, 0)
                            .peGrid.Configure.ManualXAxisTicknLine = True
                            .peGrid.Configure.ManualXAxisLine = 45 'degrees
                            .peGrid.Configure.ManualXAxisTick = 360 / NT 'degrees
                            .peGrid.Configure.ManualScaleControlY = Enums.ManualScaleControl.MinMax
                            ' The lower limit is the minimum rounded to 0.1 less 0.3, but not
                            ' below 0. The upper limit is the maximum rounded up to 0.1. E.g.
                            ' 0.87 and 1.23 give 0.6 and 1.3.
                            .peGrid.Configure.ManualMinY = IIf((Math.Round(MinV_Ti, 1) - 0.3) < 0, 0, Math.Round(MinV_Ti, 1) - 0.3)
                            ' Math.Ceiling on tenths rounds any fraction upward, e.g. 1.21 becomes
                            ' 1.3.
                            .peGrid.Configure.ManualMaxY = Math.Ceiling(MaxV_Ti * 10) / 10
                            .peGrid.Configure.ManualYAxisTicknLine = True
                            'change the size of the linear scaling y-axis measurement tickmarks automatically
                            With .peGrid.Configure
                                ' The span chooses the grid spacing, and the order of the cases
                                ' matters. Spans of 3 or more, and spans from 1 to 3, also move
                                ' the lower limit to 0; spans below 0.4 get a finer grid. E.g.
                                ' limits 0.6 and 1.3 give a span of 0.7, so Case Else applies:
                                ' lines every 0.2, ticks every 0.1.
                                Select Case (.ManualMaxY - .ManualMinY)
                                    Case Is >= 3
                                        .ManualYAxisLine = 1
                                        .ManualYAxisTick = 0.5
                                        .ManualMinY = 0
                                    Case 1 To 3
                                        .ManualYAxisLine = 0.5
                                        .ManualYAxisTick = 0.1
                                        .ManualMinY = 0
                                    Case Is < 0.4
                                        .ManualYAxisLine = 0.1
                                        .ManualYAxisTick = 0.02
                                    Case Else
                                        .ManualYAxisLine = 0.2
                                        .ManualYAxisTick = 0.1
                                End Select
                            End With
                            .peFont.FontSize = Enums.FontSize.Large
                            .peFont.MainTitle.Font = "Verdana"
                            If Not GR Then
                                .peString.MainTitle = "T.I. ratio: " & Hagl(m) & "m vs " & Hagl(RefInstr(1)) & "m"
                                ' The TimeStep text is in hours from 3600 s upward and in minutes
                                ' below that, e.g. 600 gives " 10min" and 3600 gives " 1h".
                                .peString.SubTitle = Str(In1) & " " & IIf(TimeStep >= 3600, Str(TimeStep / 3600.0) & "h", Str(TimeStep / 60.0) & "min") & "-data, with" & Str(MinWS) & "m/s < U <" & Str(MaxWS) & "m/s, in" & Str(360 / NT) & "°wide bins"
                            Else
                                .peString.MainTitle = "Λόγος εντάσεων τύρβης: " & Hagl(m) & "μ ως προς " & Hagl(RefInstr(1)) & "μ"
                                .peString.SubTitle = Str(In1) & " " & IIf(TimeStep >= 3600, Str(TimeStep / 3600.0) & "ωρα", Str(TimeStep / 60.0) & "λεπτα") & "-δεδομένα, με" & Str(MinWS) & "m/s < U <" & Str(MaxWS) & "m/s, σε διαστήματα εύρους" & Str(360 / NT) & "°"
                            End If
                            .peFont.SubTitle.Bold = False
                            .peFont.SubTitle.Font = "Arial"

                            .peConfigure.BorderTypes = Enums.TABorder.SingleLine

                            For l = 0 To 7
                                .peString.PointLabels(l) = PolarLabels(l)
                            Next

                            .peConfigure.RenderEngine = Enums.RenderEngine.GdiPlus
                            .peFunction.Image.ExportImageDpi = 200
                            ' Files are numbered by pp, so the reference height leaves no gap:
                            ' ti_ratio1.png, ti_ratio2.png, and so on.
                            .peFunction.Image.PngToFile(600, 600, "ti_ratio" & Format(pp, "0") & ".png")
                            .Refresh()
154:                    Next
                    End With
                End If

            End If

            ' After all the TI sections have run, k should equal the file size. Otherwise a
            ' critical message reports both figures. E.g. NT=36 with five ranges, three heights
            ' and two ratio records expects 10×888 = 8880 bytes.
            If Not TI.Length = k Then MsgBox("Ooops! The TI_polar.bin file was not read correctly" & vbCrLf & "Byte array length=" & TI.Length.ToString & vbCrLf & "Bytes read=" & k.ToString, MsgBoxStyle.Critical)
            TI = Nothing
            ' Dir returns an empty string when the file does not exist, so Kill is attempted only
            ' on a file that is present.
            If EraseFiles And Dir("TI_polar.bin") <> "" Then Kill("TI_polar.bin")
        End If
#End Region

        ' The tower-shadow arrays are released here; the ti_ratio branch above was the last code
        ' that could read them.
        Erase DirTS, Umean, tem1, ws
        ' The wind-shear chart and the calls after label 20 need at least two instruments of group
        ' 1.
        If nInstr(1) < 2 Then GoTo 20
        StatusLabel.Text = IIf(IsMe, "ws4.png", StatusLabel.Text + ".")
        StatusLabel.Refresh()
        'egrid------------------------------------------------------------
        With Pepso1
            .peFunction.Reset() 'For making a new graph (clear previous properties)
            .peGrid.Option.InvertedXAxis = True
            .peGrid.Configure.ZeroDegreeOffset = 90
            .peGrid.Configure.ManualXAxisTicknLine = True
            .peGrid.Configure.ManualXAxisLine = 45 'degrees
            .peGrid.Configure.ManualXAxisTick = 3 'degrees

            'efont------------------------------------------------------------
            .peFont.FontSize = Enums.FontSize.Large
            .peFont.SizeGlobalCntl = 1.2
            .peFont.MainTitle.Font = "Verdana"
            If Not GR Then
                .peString.MainTitle = "Wind shear vs Direction"
            Else
                .peString.MainTitle = "Μεταβολή του εκθέτη α με την διεύθυνση"
            End If
            .peFont.SubTitle.Bold = False
            .peFont.SubTitle.Font = "Arial"
            ' zz(377) and zz(378) are the speed window; it appears in the subtitle and also
            ' filters the speed bins below.
            .peString.SubTitle = Str(zz(377)) & "m/s < U <" & Str(zz(378)) & "m/s"
            .peConfigure.BorderTypes = Enums.TABorder.SingleLine
            Dim NoSectorData As Boolean
            .peData.NullDataValueX = -999
            .peData.NullDataValue = -999
            .pePlot.Option.NullDataGaps = True
            ' NT is the sector count carried over from the last TI record read earlier, giving NT
            ' sectors plus one closing point.
            .peData.Points = NT + 1

            tempVar3 = True
            NoSectorData = True
            ' For each sector, this takes the count-weighted mean of wsbin_ud(m,id,1) over the
            ' speed bins that lie inside the window. E.g. values 0.2 (n=10) and 0.3 (n=30) give
            ' (2+9)/40 = 0.275.
            For m = 1 To NT
                tempVar1 = 0 'int16
                tempVar2 = 0 'double
                For id = 1 To nbin
                    ' A bin qualifies when its lower edge Ubin(id) is at or above zz(377) and its
                    ' upper edge Ubin(id+1) is below zz(378), so Ubin needs nbin+1 entries.
                    If Ubin(id) >= zz(377) And Ubin(id + 1) < zz(378) And nwsbin_ud(m, id) > 0 Then
                        tempVar2 += wsbin_ud(m, id, 1) * nwsbin_ud(m, id)
                        tempVar1 += nwsbin_ud(m, id)
                    End If
                Next
                ' X is the sector's start angle, e.g. NT=12 gives 0, 30, …, 330°.
                .peData.X(0, m - 1) = (m - 1) * 360 / NT
                If tempVar1 >= MinNumOfData Then
                    .peData.Y(0, m - 1) =
             tempVar2 / tempVar1
                    ' NoSectorData stays True only if every sector is null. The axis then uses a
                    ' fixed -1 to 1.
                    NoSectorData = False
                Else
                    ' A sector with fewer than MinNumOfData samples becomes a gap and also clears
                    ' tempVar3.
                    .peData.X(0, m - 1) = -999
                    .peData.Y(0, m - 1) = -999
                    tempVar3 = False
                End If
                .pePlot.PointTypes(0, m - 1) = Enums.PointType.SquareSolid
                ' The annotation scheme is the same as in ref_ti_in_bins.png: type 74 for the
                ' first point, 75 for the rest, 76 in grey for the closing point.
                .peAnnotation.Graph.X(m - 1) = .peData.X(0, m - 1)
                .peAnnotation.Graph.Y(m - 1) = .peData.Y(0, m - 1)
                If m = 1 Then
                    .peAnnotation.Graph.Type(m - 1) = 74
                Else
                    .peAnnotation.Graph.Type(m - 1) = 75
                End If
            Next
            .peData.X(0, NT) = .peData.X(0, 0)
            .peData.Y(0, NT) = .peData.Y(0, 0)
            .pePlot.PointTypes(0, NT) = Enums.PointType.SquareSolid
            .peAnnotation.Graph.X(NT) = .peData.X(0, NT)
            .peAnnotation.Graph.Y(NT) = .peData.Y(0, NT)
            .peAnnotation.Graph.Type(NT) = 76
            .peAnnotation.Graph.Color(NT) = System.Drawing.Color.FromArgb(125, 221, 221, 221)

            ' With every sector valid, the chart draws a line with annotations; otherwise it draws
            ' small red points only.
            If tempVar3 = True Then
                .peAnnotation.Show = True
                .peAnnotation.InFront = False
                .pePlot.MarkDataPoints = True
                .peColor.SubsetColors(0) = System.Drawing.Color.FromArgb(255, 0, 128, 128)
                .pePlot.Method = Enums.PSGraphPlottingMethod.Line
            Else
                .peAnnotation.Show = False
                .peColor.SubsetColors(0) = System.Drawing.Color.FromArgb(255, 255, 0, 0)
                .pePlot.PointSize = Enums.PointSize.Small
                .pePlot.Method = Enums.PSGraphPlottingMethod.Point
            End If

            'egrid------------------------------------------------------------
            For l = 0 To 7
                .peString.PointLabels(l) = PolarLabels(l)
            Next
            ' Automatic scaling is switched on before Reinitialize. The code then reads
            ' ManualMinY/ManualMaxY back as the base for its own limits.
            .peGrid.Configure.ManualScaleControlY = Enums.ManualScaleControl.None
            .peFunction.Reinitialize()

            If NoSectorData Then
                .peGrid.Configure.ManualMinY = -1
                .peGrid.Configure.ManualMaxY = 1
                .peGrid.Configure.ManualYAxisTicknLine = True
                .peGrid.Configure.ManualYAxisLine = 0.5
                .peGrid.Configure.ManualYAxisTick = 0.1
            Else
                Dim Miny As Double, Maxy As Double
                Miny = .peGrid.Configure.ManualMinY
                Maxy = .peGrid.Configure.ManualMaxY
                .PeGrid.Configure.ManualScaleControlY =
        Enums.ManualScaleControl.MinMax
                ' The limits are rounded to tenths, away from zero, and widened by 0.1 on each
                ' side. If the span is still under 0.3, the top gains 0.05 and the bottom loses
                ' 0.25. E.g. 0.18 and 0.21 give 0.1 and 0.3, which then become -0.15 and 0.35.
                .PeGrid.Configure.ManualMinY = Math.Round(Miny, 1, MidpointRounding.AwayFromZero) - 0.1
                .PeGrid.Configure.ManualMaxY = Math.Round(Maxy, 1, MidpointRounding.AwayFromZero) + 0.1
                If .PeGrid.Configure.ManualMaxY - .PeGrid.Configure.ManualMinY < 0.3 Then
                    .peGrid.Configure.ManualMaxY = .peGrid.Configure.ManualMaxY +
            0.05
                    .peGrid.Configure.ManualMinY = .peGrid.Configure.ManualMinY - 0.25
                End If
                .peGrid.Configure.ManualYAxisTicknLine = False
            End If

            .peConfigure.RenderEngine = Enums.RenderEngine.GdiPlus
            .peFunction.Image.ExportImageDpi = 200
            ' Exported at 760×500 pixels, wider than the square polar charts above.
            .peFunction.Image.PngToFile(760, 500, "ws4.png")

            .Refresh()
        End With
20:     If nInstr(1) >= 2 Then

            ' These routines run only with at least two instruments of group 1, the same condition
            ' that guards the tube and ws4 charts.
            PE_Anem_Calibr_Graphs()
            PE_All_Shear_Exp()
            PE_Temperature_and_Shear_Exp()
            PE_Diurnal_Shear_Exp()
            PE_Vane_Calibr_Graphs()
            PE_TIvsShear()
            PE_BinnedShearVsDir()
            PE_NormUprofiles()
        End If

        ' These charts are produced whatever the instrument count.
        PE_UsdvVsUave()
        PE_UaveVsDIRave()
        PE_DirSDVvsU()
        PE_InclAngleVsDir()
        PE_DirSDVvsDir()
        PE_UminUmaxUsdvUave(temps) 'returns temps
        ' With IsMe the vertical-profile chart is drawn; otherwise VertProf.txt is deleted when
        ' EraseFiles is set and the file exists.
        If IsMe Then
            PE_VerticalProfile()
        Else
            If EraseFiles And Dir("VertProf.txt") <> "" Then Kill("VertProf.txt")
        End If

        ' Clearing the label marks the end of chart generation.
        StatusLabel.Text = ""
    End Sub

End Class
