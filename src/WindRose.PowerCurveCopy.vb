' Reads the selected power curve from the PowerCurve sheet, checks it, and writes an
' air-density-corrected copy to TempData columns AH (speed) and AI (power). The curve number is
' stored in the hidden column of the Input sheet at row 20. The control type in row 4 decides
' whether speeds or powers are scaled. The density factor comes from one of three methods chosen
' by Input row 11. Each failed check shows a message, usually selects the offending cell, and
' exits before any corrected values are written.
Imports Microsoft.VisualBasic.ControlChars
Imports System.Drawing.Color
Imports System.Diagnostics.FileVersionInfo
Imports System.Windows.Forms
Imports AddinExpress.MSO
Imports semVersion = System.Version
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.Environment
Imports Excel = Microsoft.Office.Interop.Excel
Partial Module WindRose


    Sub PowerCurveCopy()
        Dim iPC As Integer
        Dim Wsheet_sce As Excel.Worksheet
        Dim PCcol As Integer
        Dim iType As Integer

        Dim tmpU, tmpP, fact As Single

        Call listbox_prep()

        Wsheet_sce = oxl.ActiveWorkbook.Worksheets("PowerCurve")
        curSheet = oxl.ActiveWorkbook.Worksheets("Input")

        iPC = curSheet.Cells(20, InputHiddenCol).Value
        ' If the stored curve number points at a blank row of the hidden column, curve 1 is used
        ' and saved back.
        If curSheet.Cells(20 + iPC, InputHiddenCol).Value = "" Then
            iPC = 1
            curSheet.Cells(20, InputHiddenCol).Value = iPC
        End If
        ' Each curve takes two columns: speed in PCcol and power in PCcol + 1. Curve 3 uses
        ' columns 5 and 6.
        PCcol = iPC * 2 - 1

        tempVar = oxl.Worksheets("PowerCurve").Cells(4, PCcol + 1).Value
        ' "stall" is tested first, so a label containing both words counts as stall.
        If InStr(1, LCase(tempVar), "stall", CompareMethod.Text) <> 0 Then
            tempChar = "stall"
            iType = 1
        ElseIf InStr(1, LCase(tempVar), "pitch", CompareMethod.Text) <> 0 Then
            tempChar = "pitch"
            iType = 2
        Else
            MsgBox("Unexpected type of control." & CrLf & CrLf & _
                   "Two types are expected: STALL or PITCH" & CrLf & CrLf & _
                   "It will be used to apply the correction of the Power Curve due to air-density", MsgBoxStyle.Critical)
            oxl.Worksheets("PowerCurve").Activate()
            oxl.Cells(4, PCcol + 1).Select()
            Exit Sub
        End If

        iPC = curSheet.Cells(20, InputHiddenCol).Value
        PCcol = iPC * 2 - 1

        HubHeight = Wsheet_sce.Cells(2, PCcol + 1).Value
        ' The hub height in row 2 of the power column must lie in (0, 300].
        If HubHeight <= 0 Or HubHeight > 300 Then    'Hub Height falls out of the normal range
            MsgBox("Tower height is beyond the set limits. Value=" & HubHeight, MsgBoxStyle.Critical)
            Wsheet_sce.Activate()
            oxl.Cells(2, PCcol + 1).Select()
            Exit Sub
        End If

        'Check/read the Power Curve values
        npc = 0 : PCpMax = -9999
        ' The arrays are 1-based and read from DataStartRow down to the first blank speed cell,
        ' while PCpMax tracks the largest power.
        arow = DataStartRow
        tempVar = Trim(Wsheet_sce.Cells(arow, PCcol).Value)
        Do While tempVar <> ""
            npc = npc + 1
            PCu(npc) = tempVar
            PCp(npc) = Wsheet_sce.Cells(arow, PCcol + 1).Value
            If PCpMax < PCp(npc) Then
                PCpMax = PCp(npc)
            End If
            arow = arow + 1
            tempVar = Trim(Wsheet_sce.Cells(arow, PCcol).Value)
        Loop

        WTname = Trim(Wsheet_sce.Cells(1, PCcol).Value)

        ' At least four points are required.
        If npc <= 3 Then
            MsgBox("Problem with Power Curve !  (insufficient number of points)", MsgBoxStyle.Critical)
            Exit Sub
        End If
        'First checks
        For iPC = 2 To npc
            ' Speeds must strictly increase, so a repeated speed also fails; the selected cell is
            ' the earlier point of the pair.
            If PCu(iPC) <= PCu(iPC - 1) Then
                MsgBox("Problem with Power Curve !  (Velocities not in ascending order)", MsgBoxStyle.Critical)
                Wsheet_sce.Activate()
                oxl.Cells(iPC + DataStartRow - 2, PCcol).Select()
                Exit Sub
            End If
        Next iPC

        'NOW START PREPARING THE Power CURVES WITH/WITHOUT Density DEFICIT
        arow = 15 : acol = 21
        ' The site elevation is read from Input cell U15.
        Hasl = Correlate.Value(curSheet.Cells(arow, acol).Value)
        ' Clearing AH1:AI105 stops a shorter curve from leaving rows of an earlier one; the range
        ' holds a header and up to 104 points.
        oxl.Worksheets("TempData").Range("AH1..AI105").ClearContents()
        oxl.Worksheets("TempData").Cells(1, 34).Value = "Dens. Corr. U[m/s]"
        oxl.Worksheets("TempData").Cells(1, 35).Value = "Dens. Corr. P[kW]"

        acol = 52
        arow = 3
        Density_method = curSheet.Cells(11, InputHiddenCol).Value
        ' Method 1 scales density exponentially with elevation, e.g. Hasl = 1000 gives
        ' exp(-0.0311) × 1.226 / 1.225 ≈ 0.970.
        If Density_method = 1 Then
            fact = 1.226 * Math.Exp(-0.0000310898 * Hasl) / 1.225
        ElseIf Density_method = 2 Then
            ' Method 2 reads a lapse rate per 1000 m from AZ16 and a mean temperature in °C from
            ' AZ17, converted to kelvin with 273.
            GammaRate = curSheet.Cells(16, acol).Value
            GammaRate = GammaRate / 1000
            TemperMean = curSheet.Cells(17, acol).Value
            TemperMean = 273 + TemperMean
            fact = 288 / TemperMean * (1 - GammaRate * Hasl / 288) ^ (9.81 / GammaRate / 287.05)
        Else
            ' Otherwise twelve densities in AZ3:AZ14 must each lie in 0.8–1.4, and their mean over
            ' 1.225 is the factor.
            tempVar1 = 0
            For iPC = 1 To 12
                tempVar = curSheet.Cells(arow + iPC - 1, acol).Value
                tempVar1 += tempVar
                If tempVar < 0.8 Or tempVar > 1.4 Then
                    MsgBox("The Power Curve is adjusted to the Site's elevation Air Density." & CrLf & _
                           "However, The Air Density value is beyond the (normal) limits !", MsgBoxStyle.Critical)
                    curSheet.Activate()
                    oxl.Cells(arow + iPC - 1, acol).Select()
                    Exit Sub
                End If
            Next iPC
            fact = tempVar1 / 12 / 1.225
        End If

        For iPC = 1 To npc
            tmpU = PCu(iPC)
            tmpP = PCp(iPC)
            ' Pitch curves scale speed by fact^(-1/3), so fact 0.970 stretches speeds by about
            ' 1.010; stall curves scale power by fact.
            If iType = 2 Then tmpU = PCu(iPC) * fact ^ (-0.33333333)
            If iType = 1 Then tmpP = PCp(iPC) * fact
            oxl.Worksheets("TempData").Cells(iPC + 1, 34).Value = tmpU
            oxl.Worksheets("TempData").Cells(iPC + 1, 35).Value = tmpP
        Next iPC

        '34 = AH
        '35 = AI

        Wsheet_sce = Nothing : curSheet = Nothing

    End Sub

End Module
