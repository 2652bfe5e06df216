' Reads a text file of wind-direction spread statistics, grouped by direction sector and
' wind-speed bin, and for each instrument saves an area chart of the first SDV array against wind
' speed as a PNG. Counters, flags and sizes such as qU, NT, nInstr(12), Ucalm and MinNumOfData
' come from shared state. All parsing finishes and file channel 1 is closed before any chart is
' drawn. The shared Pesgo1 control is reset and reconfigured once per instrument.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Gigasoft.ProEssentials.Enums
Partial Public Class UserForm2
    Inherits System.Windows.Forms.Form

    Friend WithEvents Pesgo1 As Gigasoft.ProEssentials.Pesgo
    Friend WithEvents StatusLabel As System.Windows.Forms.Label

#Region "Draw SDV of wind direction vs U"
    Public Sub PE_DirSDVvsU()

        ' Or does not short-circuit, so every operand is evaluated before the routine decides to
        ' exit.
        If qU = 0 Or qDir = 0 Or qCtrlA = 0 Or Not Is_CtrlA_DIRsdv Then Exit Sub

        Dim j, Usub, i, iNT, Nstates As Integer
        Dim inumreg, s1, s2 As Integer
        Dim buffer As String
        Dim DUB As Single
        Dim U() As Single
        Dim TotalNumberOfData1() As Single
        Dim NumberOfData1(,,) As Integer
        Dim SDV2(,,) As Single
        Dim SDV1(,,) As Single
        Dim Mean2(,,) As Single
        Dim Mean1(,,) As Single

        ' When IsMe is true the label shows the output file pattern. Otherwise a dot is appended
        ' to the existing text as a progress tick.
        StatusLabel.Text = IIf(IsMe, "SigDirVsU*.png", StatusLabel.Text + ".") : StatusLabel.Refresh()

        FileOpen(1, "SigmaDir.txt", OpenMode.Input)
        Try
            ' Header values. Nstates and iNT are later overwritten by each record, s2 sets the
            ' number of speed bins, and DUB is the bin width used to centre X values.
            Input(1, Nstates)
            Input(1, iNT)
            Input(1, s1)
            Input(1, s2)
            Input(1, DUB)

            ' Each bin record stores its lower and upper edge into U(Usub) and U(Usub + 1), so one
            ' extra slot is needed. The next bin then overwrites that upper edge with its own
            ' lower edge.
            ReDim U(s2 + 1)
            ReDim TotalNumberOfData1(NT)

            ' Arrays are sized by NT from shared state, not by the iNT read from the file, so the
            ' two must agree for the reads to stay aligned.
            ReDim NumberOfData1(NT, s2, nInstr(12))
            ReDim SDV1(NT, s2, nInstr(12))
            ReDim SDV2(NT, s2, nInstr(12))
            ReDim Mean1(NT, s2, nInstr(12))
            ReDim Mean2(NT, s2, nInstr(12))

            For j = 1 To 2
                buffer = LineInput(1)
            Next j

            For i = 1 To NT
                Input(1, TotalNumberOfData1(i))
            Next i

            For j = 1 To 2
                buffer = LineInput(1)
            Next j

            ' Every array is read in full, including those never plotted, because skipping any
            ' value would shift the sequential Input position.
            For inumreg = 1 To nInstr(12)
                For Usub = 1 To s2
                    Input(1, Nstates)
                    Input(1, iNT)
                    Input(1, U(Usub))
                    Input(1, U(Usub + 1))
                    For i = 1 To NT
                        Input(1, NumberOfData1(i, Usub, inumreg))
                    Next i
                    For i = 1 To NT
                        Input(1, SDV1(i, Usub, inumreg))
                    Next i
                    For i = 1 To NT
                        Input(1, SDV2(i, Usub, inumreg))
                    Next i
                    For i = 1 To NT
                        Input(1, Mean1(i, Usub, inumreg))
                    Next i
                    For i = 1 To NT
                        Input(1, Mean2(i, Usub, inumreg))
                    Next i
                Next Usub
            Next inumreg
        Finally
            ' Finally releases channel 1 even when a read fails. The exception still propagates,
            ' so the file is not deleted in that case.
            FileClose(1)
        End Try
        If EraseFiles Then Kill("SigmaDir.txt")

        For inumreg = 1 To nInstr(12)

            With Pesgo1
                .PeFunction.Reset()
                .PeData.Subsets = NT
                .PeData.Points = s2
                .PeData.NullDataValueX = -999.0#
                .PeData.NullDataValue = -999.0#
                For Usub = 1 To s2
                    For i = 1 To NT
                        ' Bins whose lower edge is below Ucalm get -999 for both X and Y, which
                        ' the null settings above treat as missing.
                        If U(Usub) >= Ucalm Then
                            ' X is the bin centre. For example, U = 3 and DUB = 1 give 3.5.
                            .PeData.X(i - 1, Usub - 1) = U(Usub) + DUB / 2
                            tempVar1 = NumberOfData1(i, Usub, inumreg)
                            ' Cells with too few samples become null rather than being plotted
                            ' from sparse data.
                            If tempVar1 = 0 Or tempVar1 < MinNumOfData Then
                                .PeData.Y(i - 1, Usub - 1) = -999
                            Else
                                .PeData.Y(i - 1, Usub - 1) = SDV1(i, Usub, inumreg)
                            End If
                        Else
                            .PeData.X(i - 1, Usub - 1) = -999
                            .PeData.Y(i - 1, Usub - 1) = -999
                        End If
                    Next i
                Next Usub

                ' Together with the -999 null values, this breaks the area fill at missing points
                ' instead of dropping the filled area to zero.
                .PePlot.Option.NullDataGaps = True
                .PePlot.Method = SGraphPlottingMethod.Area
                .PePlot.PointSize = PointSize.Small

                With .PeString
                    If Not GR Then
                        .MainTitle = "SDV of wind direction vs Wind speed"
                        .XAxisLabel = "Wind speed [m/s]"
                        .YAxisLabel = "σDIR"
                    Else
                        .MainTitle = "Τυπική απόκλιση της διευθύνσης ως προς ταχύτητα"
                        .XAxisLabel = "Ταχύτητα ανέμου [m/s]"
                        .YAxisLabel = "σDIR"
                    End If
                    ' For example, instrument 2 produces "Dir2", with " (Ref.)" appended when it
                    ' equals RefInstr(12).
                    .SubTitle = "Dir" & Format(inumreg, "0") & IIf(inumreg = RefInstr(12), " (Ref.)", "")
                    For i = 1 To NT
                        .SubsetLabels(i - 1) = IIf(GR, GRdirs(i), Dirs(i))
                    Next i
                End With

                With .PeFont
                    .FontSize = FontSize.Medium
                    .MainTitle.Font = "Verdana"
                    .SubTitle.Bold = False
                    .SubTitle.Font = "Arial"
                End With

                .PeConfigure.BorderTypes = TABorder.SingleLine

                With .PeLegend
                    .Location = LegendLocation.Bottom
                    .Style = LegendStyle.OneLine
                    .SimplePoint = True
                End With

                ' The X range is fixed at 0–25 m/s with lines every 5 and ticks every 1. Only the
                ' Y minimum is pinned at 0, so its maximum scales automatically.
                With .PeGrid.Configure
                    .ManualXAxisTicknLine = True
                    .ManualXAxisLine = 5
                    .ManualXAxisTick = 1
                    .ManualYAxisTicknLine = False
                    .ManualScaleControlY = ManualScaleControl.Min
                    .ManualMinY = 0
                    .ManualScaleControlX = ManualScaleControl.MinMax
                    .ManualMinX = 0.0#
                    .ManualMaxX = 25.0#
                End With

                .PeGrid.Option.AxisFormatY = "||°"

                .PeFunction.Image.ExportImageDpi = 200
                ' Each instrument overwrites its own file, such as SigDirVsU1.png, at 1100×500 and
                ' 200 dpi.
                .PeFunction.Image.PngToFile(1100, 500, "SigDirVsU" & Format(inumreg, "0") & ".png")
            End With
        Next inumreg
        ' Drops the array references so the data can be collected before the next call.
        U = Nothing
        TotalNumberOfData1 = Nothing
        NumberOfData1 = Nothing
        SDV2 = Nothing
        SDV1 = Nothing
        Mean2 = Nothing
        Mean1 = Nothing
    End Sub
#End Region

End Class
