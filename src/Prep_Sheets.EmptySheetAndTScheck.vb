' Prepares worksheets in the active workbook through the shared oxl Excel application.
' Prep_EmptySheet recreates a blank sheet with a given name. Prep_TScheck rebuilds the TScheck
' sheet and fills it with PNG plot images. Both routines first delete any sheet that already has
' the target name, with Excel alerts suppressed so no prompt blocks the delete, and then add a
' fresh sheet. Prep_TScheck places images down the sheet using the shared PNGrow counter, and it
' can remove each image file after inserting it when EraseFiles is set. Both routines end by
' hiding the right-hand columns, setting fit-to-page printing and activating the sheet with
' gridlines turned off.
Imports System.Runtime.InteropServices.Marshal
Imports Microsoft.Office.Interop
Imports System.Reflection

Partial Module Prep_Sheets
    ''' <summary>
    ''' XhourG is both the name searched for and the name given to the new sheet; when
    ''' JustDeleteWithoutCreating is True, the routine only removes the existing sheet.
    ''' </summary>
    Public Sub Prep_EmptySheet(XhourG As String, JustDeleteWithoutCreating As Boolean)
        Dim i As Integer
        'Delete the sheet if it exists.
        i = 0
        ' Worksheet indices are 1-based and i is incremented before use, so the loop visits
        ' indices 1 to Count; Count is read again on every pass, so it reflects any sheet deleted
        ' earlier in the loop.
        Do While i < oxl.ActiveWorkbook.Worksheets.Count
            i = i + 1
            If oxl.ActiveWorkbook.Worksheets(i).Name = XhourG Then
                oxl.ActiveWorkbook.Worksheets(i).Activate
                ' Turning alerts off stops Delete from showing Excel's confirmation dialog; they
                ' are turned back on right after the delete.
                oxl.DisplayAlerts = False
                oxl.ActiveWorkbook.Worksheets(i).Delete
                oxl.DisplayAlerts = True
            End If
        Loop
        'If requested return now without creating the worksheet
        If JustDeleteWithoutCreating Then Return

        'Add Sheet
        On Error Resume Next
        ' Errors from adding, naming and activating the sheet are ignored here, for example a name
        ' Excel rejects; On Error GoTo 0 afterwards restores normal error handling for the layout
        ' code.
        Dim xNewPageG As Excel.Worksheet = oxl.ActiveWorkbook.Worksheets.Add
        xNewPageG.Name = XhourG
        xNewPageG.Cells(1, 1).Activate
        On Error GoTo 0
        With xNewPageG
            ' For "InclhourG", columns from N (14) up to MaxSheetCols are hidden, so A to M stay
            ' visible; for any other name the hiding starts at K (11), so A to J stay visible. The
            ' range is stored in the module-level rng.
            If XhourG = "InclhourG" Then
                rng = .Range(.Cells(1, 14), .Cells(1, MaxSheetCols))
            Else
                rng = .Range(.Cells(1, 11), .Cells(1, MaxSheetCols))
            End If
            rng.EntireColumn.Hidden = True
            With .PageSetup
                ' Zoom must be False for the FitToPages settings to apply; the sheet then prints
                ' one page wide and at most four pages tall, without centering.
                .Zoom = False
                .FitToPagesWide = 1
                .FitToPagesTall = 4
                .CenterVertically = False
                .CenterHorizontally = False
                .Orientation = Excel.XlPageOrientation.xlPortrait
            End With
            ' The sheet is activated first because DisplayGridlines acts on the active window.
            .Activate
            oxl.ActiveWindow.DisplayGridlines = False
        End With
    End Sub
    Public Sub Prep_TScheck()
        Dim ii As Integer
        Dim i As Integer
        'Delete the sheet TSCheck if it exists (it conflicts with the event handlers on row11 or 14).
        ii = 0
        Do While ii < oxl.ActiveWorkbook.Worksheets.Count
            ii = ii + 1
            If oxl.ActiveWorkbook.Worksheets(ii).Name = "TScheck" Then
                oxl.ActiveWorkbook.Worksheets(ii).Activate
                oxl.DisplayAlerts = False
                oxl.ActiveWorkbook.Worksheets(ii).Delete
                oxl.DisplayAlerts = True
            End If
        Loop

        ' The sheet is rebuilt only when ReadInstr(1) is True; otherwise the routine ends after
        ' the deletion above.
        If ReadInstr(1) Then
            'If requested Add Sheet TSCheck to the workbook right after the sheet "Results"
            Dim xNewPageTSc As Excel.Worksheet = oxl.ActiveWorkbook.Worksheets.Add
            xNewPageTSc.Name = "TScheck"
            ' Move with only the After argument places TScheck directly after the sheet named
            ' "Results", so that sheet has to exist.
            xNewPageTSc.Move(, oxl.ActiveWorkbook.Worksheets("Results"))

            ' Each row of images takes 18 rows. For example, with qUsdv > 0 and nInstr(1) = 2, the
            ' first pairs go at rows 1 and 19, and the next block starts at row 37.
            PNGrow = 1
            'create usdv_vs_u1.png, usdv_vs_u2.png and their zoom versions
            If qUsdv > 0 Then
                'Insert History plots of USdv versus U instruments 1..nInstr(1)
                For i = 1 To nInstr(1)
                    ' The full plot goes in column A and its zoom version in column F on the same
                    ' row, so the two sit side by side.
                    InsertPictureInRange(xNewPageTSc.Name, "usdv_vs_u" & Format(i, "0") & ".png", oxl.Range("A" & Format(PNGrow, "0")), False)
                    If EraseFiles Then Kill("usdv_vs_u" & Format(i, "0") & ".png")
                    InsertPictureInRange(xNewPageTSc.Name, "usdv_vs_u" & Format(i, "0") & "_zoom.png", oxl.Range("F" & Format(PNGrow, "0")), False)
                    If EraseFiles Then Kill("usdv_vs_u" & Format(i, "0") & "_zoom.png")
                    PNGrow = PNGrow + 18 'next pair of images one under the other
                Next
            End If

            ' In this block the full and zoom plots are stacked in column A, 18 rows apart,
            ' instead of side by side.
            For i = 1 To nInstr(1)
                InsertPictureInRange(xNewPageTSc.Name, "uave_vs_dirave" & Format(i, "0") & ".png", oxl.Range("A" & Format(PNGrow, "0")), False)
                If EraseFiles Then Kill("uave_vs_dirave" & Format(i, "0") & ".png")
                PNGrow = PNGrow + 18
                'create uave_vs_dirav1.png, uave_vs_dirav2.png and their zoom versions (next row)
                InsertPictureInRange(xNewPageTSc.Name, "uave_vs_dirave" & Format(i, "0") & "_zoom.png", oxl.Range("A" & Format(PNGrow, "0")), False)
                If EraseFiles Then Kill("uave_vs_dirave" & Format(i, "0") & "_zoom.png")
                PNGrow = PNGrow + 18
                ' When the two instrument counts differ, the loop stops after instrument 1, so
                ' only that instrument's plots are inserted.
                If nInstr(1) <> nInstr(2) Then Exit For
            Next

            ' The gust plots and the f1 plots are inserted only when Is_CtrlB_Umin is set and
            ' qUgust is positive; the f1 plots also need qUsdv > 0.
            If Is_CtrlB_Umin And qUgust > 0 Then
                'create umaxmin_vs_uave1.png, umaxmin_vs_uave2.png and their zoom versions (next row)
                For i = 1 To nInstr(1)
                    InsertPictureInRange(xNewPageTSc.Name, "umaxmin_vs_uave" & Format(i, "0") & ".png", oxl.Range("A" & Format(PNGrow, "0")), False)
                    If EraseFiles Then Kill("umaxmin_vs_uave" & Format(i, "0") & ".png")
                    InsertPictureInRange(xNewPageTSc.Name, "umaxmin_vs_uave" & Format(i, "0") & "_zoom.png", oxl.Range("F" & Format(PNGrow, "0")), False)
                    If EraseFiles Then Kill("umaxmin_vs_uave" & Format(i, "0") & "_zoom.png")
                    PNGrow = PNGrow + 18 'next pair of images one under the other
                Next

                If qUsdv > 0 Then
                    'create f1_vs_time1.png, f1_vs_time2.png
                    For i = 1 To nInstr(1)
                        InsertPictureInRange(xNewPageTSc.Name, "f1_vs_time" & Format(i, "0") & ".png", oxl.Range("A" & Format(PNGrow, "0")), False)
                        If EraseFiles Then Kill("f1_vs_time" & Format(i, "0") & ".png")
                        PNGrow = PNGrow + 18
                    Next
                    'create f1_vs_uave1.png, f1_vs_uave2.png and f1_vs_dir1 and f1_vs_dir2 (next row)
                    For i = 1 To nInstr(1)
                        InsertPictureInRange(xNewPageTSc.Name, "f1_vs_uave" & Format(i, "0") & ".png", oxl.Range("A" & Format(PNGrow, "0")), False)
                        If EraseFiles Then Kill("f1_vs_uave" & Format(i, "0") & ".png")
                        InsertPictureInRange(xNewPageTSc.Name, "f1_vs_dir" & Format(i, "0") & ".png", oxl.Range("F" & Format(PNGrow, "0")), False)
                        If EraseFiles Then Kill("f1_vs_dir" & Format(i, "0") & ".png")
                        PNGrow = PNGrow + 18
                    Next
                End If
            End If
            If qUsdv > 0 Then
                'create ti_vs_u1.png, ti_vs_u3.png, ti_vs_u5.png     ti_vs_u2.png, ti_vs_u4.png, ti_vs_u6.png
                For i = 1 To nInstr(1) Step 2
                    InsertPictureInRange(xNewPageTSc.Name, "ti_vs_u" & Format(i, "0") & ".png", oxl.Range("A" & Format(PNGrow, "0")), False)
                    If EraseFiles Then Kill("ti_vs_u" & Format(i, "0") & ".png")
                    If i < nInstr(1) Then
                        InsertPictureInRange(xNewPageTSc.Name, "ti_vs_u" & Format(i + 1, "0") & ".png", oxl.Range("F" & Format(PNGrow, "0")), False)
                        If EraseFiles Then Kill("ti_vs_u" & Format(i + 1, "0") & ".png")
                    End If
                    PNGrow = PNGrow + 18 'next pair of images one under the other
                Next
            End If

            If Is_CtrlA_DIRsdv Then
                ' The direction-spread plots are counted with nInstr(2) rather than nInstr(1).
                For i = 1 To nInstr(2)
                    InsertPictureInRange(xNewPageTSc.Name, "dirsdv_vs_dir" & Format(i, "0") & ".png", oxl.Range("A" & Format(PNGrow, "0")), False)
                    If EraseFiles Then Kill("dirsdv_vs_dir" & Format(i, "0") & ".png")
                    InsertPictureInRange(xNewPageTSc.Name, "dirsdv_vs_dir" & Format(i, "0") & "_zoom.png", oxl.Range("F" & Format(PNGrow, "0")), False)
                    If EraseFiles Then Kill("dirsdv_vs_dir" & Format(i, "0") & "_zoom.png")
                    PNGrow = PNGrow + 18 'next pair of images one under the other
                Next
                For i = 1 To nInstr(2)
                    InsertPictureInRange(xNewPageTSc.Name, "dirsdv_vs_u" & Format(i, "0") & ".png", oxl.Range("A" & Format(PNGrow, "0")), False)
                    If EraseFiles Then Kill("dirsdv_vs_u" & Format(i, "0") & ".png")
                    InsertPictureInRange(xNewPageTSc.Name, "dirsdv_vs_u" & Format(i, "0") & "_zoom.png", oxl.Range("F" & Format(PNGrow, "0")), False)
                    If EraseFiles Then Kill("dirsdv_vs_u" & Format(i, "0") & "_zoom.png")
                    PNGrow = PNGrow + 18 'next pair of images one under the other
                Next
                For i = 1 To nInstr(2) Step 2
                    ' Same odd/even pairing as the ti_vs_u plots, bounded by nInstr(2).
                    InsertPictureInRange(xNewPageTSc.Name, "polar_DirSdv" & Format(i, "0") & ".png", oxl.Range("A" & Format(PNGrow, "0")), False)
                    If EraseFiles Then Kill("polar_DirSdv" & Format(i, "0") & ".png")
                    If i < nInstr(2) Then
                        InsertPictureInRange(xNewPageTSc.Name, "polar_DirSdv" & Format(i + 1, "0") & ".png", oxl.Range("F" & Format(PNGrow, "0")), False)
                        If EraseFiles Then Kill("polar_DirSdv" & Format(i + 1, "0") & ".png")
                    End If
                    PNGrow = PNGrow + 18 'next pair of images one under the other
                Next
                ' PE_DirSDVvsU draws one per Control Signal A instrument, none without one.
                For i = 1 To nInstr(2)
                    ' These images go in column B, one per row block, rather than in A/F pairs.
                    InsertPictureInRange(xNewPageTSc.Name, "SigDirVsU" & Format(i, "0") & ".png", oxl.Range("B" & Format(PNGrow, "0")), False)
                    ' The Dir test deletes the file only when it exists, so Kill is not called on
                    ' a missing file.
                    If EraseFiles And Dir("SigDirVsU" & Format(i, "0") & ".png") <> "" Then Kill("SigDirVsU" & Format(i, "0") & ".png")
                    PNGrow = PNGrow + 16 'images are a little more than a row high
                Next
            End If

            'Setup Sheet TScheck
            With xNewPageTSc
                ' Columns from K onward are hidden, leaving A to J, which span both image columns.
                rng = .Range(.Cells(1, 11), .Cells(1, MaxSheetCols))
                rng.EntireColumn.Hidden = True
                With .PageSetup
                    .Zoom = False
                    .FitToPagesWide = 1
                    ' Unlike Prep_EmptySheet, this sheet prints on at most two pages tall and is
                    ' centered both ways.
                    .FitToPagesTall = 2
                    .CenterVertically = True
                    .CenterHorizontally = True
                    .Orientation = Excel.XlPageOrientation.xlPortrait
                End With
                .Activate
                oxl.ActiveWindow.DisplayGridlines = False
            End With
        End If
    End Sub

End Module
