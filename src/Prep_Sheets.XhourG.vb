Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.Strings
Imports Microsoft.VisualBasic.Interaction
Imports Microsoft.VisualBasic.Information

Partial Module Prep_Sheets
#Region "Prep Sheets"
  Sub Prep_XhourG(ByVal qX As Long, ByVal mX As Long, ByVal XhourG As String, ByVal xcol As Long, ByVal AfterSheet As String)
    'qX:q index, mX:m index, xcol:index of DateTime column, XhourG="XhourG" or "InclhourG" variable name with X="Mean" or "Mean2" for wind speed or InclhourG is Mean resultant inclination
    Dim Top, Left As Double, sparea() As Object, s1, chtbase, ws1 As Excel.Worksheet, i1, i2, im, jm, k As Integer
    Dim TitleText As String, cht, sc, Title As Object
    'Αφαιρώ το ομώνυμο worksheet είναι υπαρκτό
    k = 0
    ' Delete any existing sheet with this name so the rebuilt one can take the name. Alerts are
    ' off only around Delete, to suppress Excel's confirmation prompt.
    Do While k < oxl.ActiveWorkbook.Worksheets.Count
      k += 1
      If oxl.ActiveWorkbook.Worksheets(k).Name = XhourG Then
        oxl.ActiveWorkbook.Worksheets(k).Activate()
        oxl.DisplayAlerts = False
        oxl.ActiveWorkbook.Worksheets(k).Delete()
        oxl.DisplayAlerts = True
      End If
    Loop
    ' The old sheet is already gone at this point, so a False result leaves no sheet with this
    ' name.
    If Not ReadInstr(mX) Then Exit Sub
    s1 = oxl.ActiveWorkbook.Worksheets.Add(After:=oxl.Worksheets(AfterSheet))
    s1.Name = XhourG
    ' DateDiff counts month boundaries, so add 1 to cover both end months. For example, January to
    ' March gives 2 + 1 = 3. Charts use indexes from 1 upward.
    ReDim sparea(DateDiff("m", DateOf1stData, DateOfLastData) + 1)

    'Περιοχή όπου τοποθετείται η γραφική παράσταση
    sparea(1) = oxl.Sheets(XhourG).ChartObjects.Add(5, 10, 420, 150)
    chtbase = oxl.ActiveWorkbook.Worksheets("TempData")

    ' Only sparea(1) is formatted. Later months are duplicates of it, so any styling change here
    ' applies to every chart.
    sparea(1).Chart.SeriesCollection.NewSeries()

    'Τίτλος γραφικής παράστασης
    With s1.Cells(1, 3)
      If GR Then
        TitleText = "Μέση τιμή " & ColDesc(mX) & " ανά ώρα και ανά ημέρα"
      Else
        TitleText = "Mean " & ColDesc(mX) & " per hour and per day"
      End If
      .Value = TitleText
      With .Font
        .Bold = True
        .Color = ColorTranslator.ToOle(Drawing.Color.Blue)
        .Name = "Arial"
        .Size = 12
      End With
    End With

    sparea(1).Top = 25

    With sparea(1).Chart
      .ChartType = Excel.XlChartType.xlLineMarkers
      .HasTitle = True
      'Ορισμός χρήσης υπομνήματος
      .HasLegend = False
      'Ορίζω το χρώμα φόντου και το πλαίσιο για το σύνολο του διαγράμματος
      .ChartArea.Border.LineStyle = Excel.XlLineStyle.xlLineStyleNone
      .ChartArea.AutoScaleFont = False
      Dim ChartHeight As Double = .ChartArea.Height, ChartWidth As Double = .ChartArea.Width
      With .PlotArea
        'Ορίζω το χρώμα φόντου για την περιοχή υπαγραφής του διαγράμματος
        .Interior.color = ColorTranslator.ToOle(Drawing.Color.Gainsboro)
        .Top = Top + 10 : .Left = Left + 10
        .Width = ChartWidth
        .Height = 0.9 * ChartHeight
      End With
      .DisplayBlanksAs = Excel.XlDisplayBlanksAs.xlNotPlotted
      'Διαμόρφωση τίτλου του διαγράμματος
      With .ChartTitle
        .Font.Name = "Verdana"
        .Font.Bold = True
        .Font.Size = 8
      End With
      With .Axes(Excel.XlAxisType.xlCategory)
        .HasTitle = True
        .CrossesAt = 1
        ' Ticks every 24 rows mark one day of hourly rows, and labels appear every 2nd day.
        .TickMarkSpacing = 24
        .TickLabelSpacing = 48
        .AxisBetweenCategories = False
        With .AxisTitle
          .Caption = IIf(Not GR, "Day", "Ημέρα")
          .VerticalAlignment = (Excel.XlVAlign.xlVAlignBottom)
          With .Font
            .Name = "Verdana"
            .Bold = False
            .Size = 7
          End With
        End With
        'Διαμόρφωση καταχωρήσεων ετικετών αξόνα χ
        With .TickLabels
          .NumberFormat = "0"
          With .Font
            .Name = "Verdana"
            .Bold = False
            .Size = 7
          End With
        End With
        'Διαμόρφωση υποδιαιρέσεων του άξονα χ
        .HasMajorGridlines = True
        .MajorGridlines.Border.Color = ColorTranslator.ToOle(Drawing.Color.White)
        .MajorGridlines.Border.LineStyle = Excel.XlLineStyle.xlContinuous
        .HasMinorGridlines = True
        .MinorGridlines.Border.Color = ColorTranslator.ToOle(Drawing.Color.White)
        .MinorGridlines.Border.LineStyle = Excel.XlLineStyle.xlContinuous
      End With
      'Διαμόρφωση τίτλων των αξόνων
      With .Axes(Excel.XlAxisType.xlValue)
        .HasTitle = True
        'Ορισμός κλίμακας άξονα 
        .MinimumScaleIsAuto = True
        .MaximumScaleIsAuto = True
        'Ορισμός Τίτλου άξονα
        With .AxisTitle
          .Caption = ColDesc(mX) & " [" & ColUnits(mX) & "]"
          With .Font
            .Name = "Verdana"
            .Bold = False
            .Size = 7
          End With
        End With
        'Διαμόρφωση καταχωρήσεων ετικετών αξόνα y
        With .TickLabels
          With .Font
            .Name = "Verdana"
            .Bold = False
            .Size = 7
          End With
        End With
        'Διαμόρφωση υποδιαιρέσεων του άξονα y
        .HasMajorGridlines = True
        .MajorGridlines.Border.Color = ColorTranslator.ToOle(Drawing.Color.White)
        .MajorGridlines.Border.LineStyle = Excel.XlLineStyle.xlContinuous
      End With
      'Ορίσμός ιδιοτήτων SERIES στο Διάγραμμα
      With .SeriesCollection(1)
        .Name = ""
        'Αν έχω 1ωριαίο βήμα μετρήσεων ορίζω όος για την SERIE του διαγράμματος ORIGIN   
        If (qX = qTemp Or qX = qSR Or qX = qU) And TimeStep <= 3600 Then
          .Border.LineStyle = Excel.XlLineStyle.xlContinuous
          .Border.Weight = Excel.XlBorderWeight.xlThin
          .MarkerStyle = Excel.XlMarkerStyle.xlMarkerStyleNone
          'Διαφορετικά ορίζω κύκλους για την SERIE του διαγράμματος POINTS
        Else
          .MarkerSize = 3
          .MarkerStyle = Excel.XlMarkerStyle.xlMarkerStyleCircle
          If qX = qIncl Then
            .MarkerBackgroundColor = RGB(0, 153, 255)
            .MarkerForegroundColor = RGB(51, 102, 255)
          Else
            .MarkerBackgroundColorIndex = 11
            .MarkerForegroundColorIndex = 11
          End If
          .Border.LineStyle = Excel.XlLineStyle.xlLineStyleNone
        End If
      End With
    End With
    'Με k μετρώ τους μήνες
    k = 0
    'Με im διατρέχω τα έτη από το έτος της πρώτης έως το έτος της τελευταίας εγγραφής δεδομένων
    For im = Year(DateOf1stData) To Year(DateOfLastData)
      'Με jm εντοπίζω τον μήνα στον οποίο βρίσκομαι
      For jm = 1 To 12
        'Αν βρίσκομαι στην πρώτη ημερομηνία δεδομένων ή αν βρίσκομαι στο τελευταίο έτος αλλά στομήνα μετά την τελευταία ημερομηνία δεδομένων
        'επαναλαμβάνω την διαδικασία με επόμενο μήνα.
        If im = Year(DateOf1stData) And jm < Month(DateOf1stData) Then
        ElseIf im = Year(DateOfLastData) And jm > Month(DateOfLastData) Then
          ' In the last year, months after the last data month end the month loop, and the year
          ' loop ends with it.
          Exit For
        Else
          'Αν δεν υπάρχουν δεδομένα για τον αντίστοιχο μήνα
          If nqm(qX, RefInstr(mX), jm, im - ifd1) = 0 Then GoTo NTnx
          'Προσθέτω μία στήλη μετρήσεων
          k += 1
          'Αντιγράφω το sparea(1) κάτω από το προηγούμενο διάγραμμα
          If k >= 2 Then
            ' Each later month is a copy of the template, placed 5 points below the previous
            ' chart.
            sparea(k) = sparea(1).Duplicate
            sparea(k).Top = sparea(k - 1).Top + sparea(k - 1).Height + 5
          End If

          cht = sparea(k).Chart
          sc = cht.SeriesCollection(1)

          'Ορίζω το εύρος των δεδομένων προς γραφική απεικόνιση
          i1 = 1 + (k - 1) * 745 + 2
          ' Each month is a 745-row block in TempData: a header row at i1-1, then 744 rows (31
          ' days × 24 hours). For example, k=1 gives rows 3–746 and k=2 gives rows 748–1491.
          ' Months with no data were skipped without advancing k, so the blocks must be laid out
          ' in the same order with those months left out.
          i2 = i1 + 744 - 1
          ' If the block runs past the sheet, the copied chart is removed and no later months are
          ' charted.
          If i2 <= MaxSheetRows Then
            sc.Name = "=TempData!" & IndexToString(i1 - 1, xcol)
            sc.XValues = "TempData!" & NR(i1, xcol, i2, xcol)
            sc.Values = "TempData!" & NR(i1, xcol + 1, i2, xcol + 1)
          Else
            sparea(k).Delete()
            GoTo Lrow
          End If
          sc = Nothing
          'Ορίζω Τίτλο χάρτη
          Title = cht.ChartTitle
          tempVar1 = DateSerial(im, jm, 1)
          tempVar2 = DateAdd(DateInterval.Month, 1, tempVar1)
          ' Completeness is records present divided by records possible in the month. For example,
          ' a 30-day month at a 600 s step allows 4320 records, so 2160 records gives 50%.
          PerCentPossibleData = 100.0 * nqm(qX, RefInstr(mX), jm, im - ifd1) / ((tempVar2.toOAdate - tempVar1.toOAdate) * 24.0 * 3600.0 / TimeStep)
          If GR Then
            TitleText = chtbase.Cells(i1 - 1, xcol).value & " Μέση τιμή: " & Format(qm(qX, RefInstr(mX), 1, jm, im - ifd1), "0.0") & ColUnits(mX) & Space(1) & "Πληρότητα δεδομένων:" & Format(PerCentPossibleData, "0.0") & "%"
            Title.Text = TitleText
            ' Characters with only a start position unbolds from the mean text to the end, which
            ' leaves the header prefix bold.
            tempVar = InStr(1, TitleText, "Μέση", CompareMethod.Text)
            Title.Characters(tempVar).Font.Bold = False
          Else
            TitleText = chtbase.Cells(i1 - 1, xcol).value & Space(4) & "Mean Value: " & Format(qm(qX, RefInstr(mX), 1, jm, im - ifd1), "0.0") & ColUnits(mX) & Space(1) & "Data completeness:" & Format(PerCentPossibleData, "0.0") & "%"
            Title.Text = TitleText
            tempVar = InStr(1, TitleText, "Mean", CompareMethod.Text)
            Title.Characters(tempVar).Font.Bold = False
          End If
          Title = Nothing
          cht = Nothing
NTnx:
        End If
      Next
    Next

Lrow:
    s1.Cells(1, 1).Activate()
    With s1
      If XhourG = "InclhourG" Then
        ' Hide every column to the right of the chart area so the printout shows only the charts.
        rng = .Range(.Cells(1, 26), .Cells(1, MaxSheetCols))
      Else
        rng = .Range(.Cells(1, 11), .Cells(1, MaxSheetCols))
      End If
      rng.EntireColumn.Hidden = True
      With .PageSetup
        .Zoom = False
        .FitToPagesWide = 1
        ' Print 1 page wide and up to 4 pages tall.
        .FitToPagesTall = 4
        .CenterHorizontally = True
        .Orientation = Excel.XlPageOrientation.xlPortrait
      End With
      .Activate()
      oxl.ActiveWindow.DisplayGridlines = False
    End With
    ws1 = Nothing
    s1 = Nothing
    chtbase = Nothing
    sparea = Nothing
  End Sub
#End Region

End Module
