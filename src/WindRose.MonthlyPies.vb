' Fills twelve monthly pie charts on the "12pie" worksheet from the text file rose.12s, which
' holds one block of NT lines per month. For each month, every line's direction label and two
' values are copied into TempData. A single pass also keeps the largest and second-largest of each
' value, along with the line positions where they occur. The extremes go into a summary table near
' row 77 of "12pie", and the positions decide which pie slices are recoloured and pulled out.
Imports Microsoft.Office.Interop
Partial Module WindRose
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   PREPARE SEASONAL WINDROSE CHART FOR EXCEL 97 +
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Sub Prep_12pie()
        Dim g_pHE As Object
        Dim g_pWI As Object, g_pLE As Object, g_pTO As Object
        Dim g_pCH As Object
        Dim sheet97 As Object
        Dim sheetCh As Object
        Dim chartCh As String = ""
        ' MAV goes under the Time headings. MXNAV and NAV hold its top two values, mTime and nTime
        ' their labels, and t1hi and t2hi their line positions.
        Dim NAV, MAX, MXNAV, MAV, TMxV As Single
        ' MAX goes under the Energy headings. MXNMN, NMN, mDi, nDi, hi and hi2 track its top two
        ' in the same way.
        Dim NMN, MIN, MXNMN, MIV, TMnV As Single
        Dim nTime, mTime As String
        Dim nDi, mDi As String
        Dim hi, hi2, t2hi, t1hi As Integer
        Dim i, j, k As Integer

        Dim nDele As Integer, chartNo As Integer

        sheet97 = oxl.Worksheets("TempData")
        sheetCh = oxl.Worksheets("12pie")

        ' File 4 stays open for all twelve months and each month reads the next NT lines, so
        ' LineInput raises an error if the file holds fewer than 12 × NT lines.
        FileOpen(4, "rose.12s", OpenMode.Input)
        For n = 1 To 12

            ' Resetting to zero means a month whose values are all zero or negative keeps every
            ' position at 0, and none of its slices is highlighted.
            MXNAV = 0
            NAV = 0
            MXNMN = 0
            NMN = 0
            mTime = ""
            nTime = ""
            mDi = ""
            nDi = ""
            hi = 0
            hi2 = 0
            t2hi = 0
            t1hi = 0
            chartCh = "Pie" & Format(n, "0")

            For i = 1 To NT

                ligne = LineInput(4)

                ' Characters 5–7 give the direction label, 8–21 the time value and 23–36 the
                ' energy value. Val turns unparsable text into 0.
                tempChar = Mid(ligne, 5, 3)
                MAV = Val(Mid(ligne, 8, 14))
                MAX = Val(Mid(ligne, 23, 14))

                ' Each month owns NT+1 rows in column 16: the label row n*(NT+1)+1, then the
                ' direction rows. With NT = 16 and n = 1, the label is at row 18 and the
                ' directions at rows 19–34.
                jj = n * (NT + 1) + i
                If i = 1 Then
                    tempVar1 = Val(Mid(ligne, 1, 3))
                    tempChar1 = sheet97.Cells(tempVar1 + 1, 26).Value
                    sheet97.Cells(jj, 16).Value = tempChar1
                End If
                sheet97.Cells(jj + 1, 16).Value = Trim(IIf(GR, GRdirs(i), Dirs(i)))
                sheet97.Cells(jj + 1, 17).Value = MAV
                sheet97.Cells(jj + 1, 18).Value = MAX

                If MAV > MXNAV Then
                    NAV = MXNAV 'Second Highest Velocity
                    nTime = mTime            'Second Highest Times
                    t2hi = t1hi
                    MXNAV = MAV
                    mTime = tempChar       'Highest Times
                    t1hi = i
                End If
                ' A value equal to the maximum is never taken as second, so ties leave second
                ' place unchanged.
                If MAV > NAV And MAV <> MXNAV Then
                    NAV = MAV
                    nTime = tempChar
                    t2hi = i
                End If
                If MAX > MXNMN Then
                    NMN = MXNMN     'Second Highest ARF
                    nDi = mDi
                    hi2 = hi
                    MXNMN = MAX
                    mDi = tempChar
                    hi = i
                End If
                If MAX > NMN And MAX <> MXNMN Then
                    NMN = MAX
                    nDi = tempChar
                    hi2 = i
                End If
            Next i

            nDele = 77
            ' Headings sit on rows 76–77 and month n writes row 77+n, filling rows 78–89.
            chartNo = nDele + (n)
            If GR Then
                'Pinakas gia ENERGIAKA GULA (GREEK)
                sheetCh.Cells(nDele, 1).Value = "Μήνας"
                sheetCh.Cells(nDele - 1, 2).Value = "Ενέργεια"
                sheetCh.Cells(nDele - 1, 6).Value = "Χρόνος"
                sheetCh.Cells(nDele, 2).Value = "Κύρια διεύθυνση"
                sheetCh.Cells(nDele, 4).Value = "2η κύρια διεύθυνση"
                sheetCh.Cells(nDele, 6).Value = "Κύρια διεύθυνση"
                sheetCh.Cells(nDele, 8).Value = "2η κύρια διεύθυνση"
            Else
                'Pinakas gia ENERGIAKA GULA (ENGLISH)
                sheetCh.Cells(nDele, 1).Value = "Month"
                sheetCh.Cells(nDele - 1, 2).Value = "Energy"
                sheetCh.Cells(nDele - 1, 6).Value = "Time"
                sheetCh.Cells(nDele, 2).Value = "Best direction"
                sheetCh.Cells(nDele, 4).Value = "2nd best direction"
                sheetCh.Cells(nDele, 6).Value = "Best direction"
                sheetCh.Cells(nDele, 8).Value = "2nd best direction"
            End If
            'Megistes times gia ENERGIAKA GULA
            sheetCh.Cells(chartNo, 1).Value = tempChar1
            sheetCh.Cells(chartNo, 2).Value = mDi
            sheetCh.Cells(chartNo, 3).Value = MXNMN
            sheetCh.Cells(chartNo, 4).Value = nDi
            sheetCh.Cells(chartNo, 5).Value = NMN
            sheetCh.Cells(chartNo, 6).Value = mTime
            sheetCh.Cells(chartNo, 7).Value = MXNAV
            sheetCh.Cells(chartNo, 8).Value = nTime
            sheetCh.Cells(chartNo, 9).Value = NAV

            If IsExcel95 = True Then
                ' Restore the Plot area size for Excel v7 (95)
                sheetCh.PlotArea.Top = g_pTO
                sheetCh.PlotArea.Left = g_pLE
                sheetCh.PlotArea.Width = g_pWI
                sheetCh.PlotArea.Height = g_pHE
            End If
            ' Charts are looked up by name, Pie1 to Pie12.
            g_pCH = sheetCh.ChartObjects(chartCh).Chart
            ' The title formula links to that month's label cell.
            g_pCH.ChartTitle.Text = "=TempData!R" & Format(n * (NT + 1) + 1, "#") & "C16"
            g_pCH.SeriesCollection(1).Interior.ColorIndex = 37
            g_pCH.SeriesCollection(1).Explosion = 0
            ' Rotates the first slice back by half of 360/NT. With NT = 16 this gives 360 − 11.25
            ' = 348.75 degrees.
            g_pCH.ChartGroups(1).FirstSliceAngle = 360 - 360 / NT / 2
            g_pCH.SeriesCollection(1).XValues = "TempData!" & NR(2, 4, NT + 1, 4)  'Gia to ΄pie chart' 8eloume stoixeia apo th 4 sthlh (xronia dieuthunshs)
            g_pCH.SeriesCollection(1).Values = "TempData!" & NR(2, 5, NT + 1, 5)
            If hi = 0 And hi2 = 0 And t1hi = 0 And t2hi = 0 Then
            Else
                If hi <> 0 Then
                    g_pCH.SeriesCollection(1).Points(hi).Interior.ColorIndex = 31
                    g_pCH.SeriesCollection(1).Points(hi).Explosion = 40
                End If
                If hi2 <> 0 Then
                    g_pCH.SeriesCollection(1).Points(hi2).Interior.ColorIndex = 31
                    g_pCH.SeriesCollection(1).Points(hi2).Explosion = 40
                End If
                ' A time slice gets colour 41 only if it is not already marked as an energy slice,
                ' so a slice that leads both keeps colour 31.
                If t1hi <> 0 And t1hi <> hi And t1hi <> hi2 Then
                    g_pCH.SeriesCollection(1).Points(t1hi).Interior.ColorIndex = 41
                    g_pCH.SeriesCollection(1).Points(t1hi).Explosion = 40
                End If

                If t2hi <> 0 And t2hi <> hi And t2hi <> hi2 Then
                    g_pCH.SeriesCollection(1).Points(t2hi).Interior.ColorIndex = 41
                    g_pCH.SeriesCollection(1).Points(t2hi).Explosion = 40
                End If
                g_pCH = Nothing
            End If
        Next n
        FileClose(4)
        ' When EraseFiles is set, the input file is deleted after it has been read.
        If EraseFiles Then
            Kill("rose.12s")
        End If

        sheetCh = Nothing
        sheet97 = Nothing
    End Sub

End Module
