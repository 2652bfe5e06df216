' Builds the Excel output of the wind rose analysis and turns error codes into message boxes.
' Prep_WindRose_Sheet writes the chart titles. It then calls WindDirSectorNames to fill the sector
' centres (wdc64) and labels. Next it packs the module-level per-month, per-sector results (St64,
' Se64, Umean64, Umax64, Ugust64) into three 2-D arrays and writes each to the Tempdata sheet with
' a single Range assignment. The shared module state read here includes oxl, GR (Greek text),
' dir_names_as_letters and Ok12mois. NumRC and NumRC1 convert row and column numbers into A1-style
' references.
Option Strict Off
Option Explicit On

Partial Module WindRose



    ''' <summary>
    ''' The column letters come from base-26 arithmetic on col - 1; at most two letters are
    ''' produced.
    ''' </summary>
    Public Function NumRC(ByVal row As Integer, ByVal col As Integer) As String
        ' Convert row and column numbers to a cell reference (e.g. B3)
        Dim cellRef As String = ""
        ' With Option Strict Off, (col - 1) / 26 is a floating division that Int floors. For col =
        ' 28 this gives Int(1.04) = 1, so the first letter is "A" and the second is Chr(65 + 27
        ' Mod 26) = "B", which yields "AB".
        If col > 26 Then cellRef = Chr(65 + Int((col - 1) / 26) - 1)
        cellRef &= Chr(65 + (col - 1) Mod 26)
        cellRef &= CStr(row)
        Return cellRef
    End Function

    ''' <summary>
    ''' Uses the same letter arithmetic as NumRC, but the result is locked with dollar signs so it
    ''' stays fixed when copied into formulas.
    ''' </summary>
    Public Function NumRC1(ByVal row As Integer, ByVal col As Integer) As String
        ' Convert row and column numbers to an absolute cell reference (e.g. $B$3)
        Dim cellRef As String = ""
        If col > 26 Then cellRef = Chr(65 + Int((col - 1) / 26) - 1)
        ' The first "$" goes before both letters. Row 3, column 28 gives "$AB$3".
        cellRef = "$" & cellRef & Chr(65 + (col - 1) Mod 26) & "$" & CStr(row)
        Return cellRef
    End Function

    ''' <summary>
    ''' Each code is tested by its own If, so exactly one message appears for codes 1 to 24 and none
    ''' for any other value.
    ''' </summary>
    Public Sub erreur(ByVal ierr As Integer)
        ' Purpose : To show error messages after error occurs during the DLL call.

        On Error Resume Next
        Dim clinefile As String

        If (ierr = 1) Then MsgBox("Problem with Initialization File !", MsgBoxStyle.Critical)
        If (ierr = 2) Then MsgBox("Number of days <0 ! Check start & stop dates", MsgBoxStyle.Critical)
        If (ierr = 3) Then MsgBox("Not enough memory for the calculations !", MsgBoxStyle.Critical)
        If (ierr = 4) Then MsgBox("Probably Wrong Time interval between data ! (Number of points > Memory needed)", MsgBoxStyle.Critical)
        ' The dates shown come from the module-level fromDate and toDate.
        If (ierr = 5) Then MsgBox("The number of valid data found in the specified time interval is < 2 !" & ControlChars.NewLine & ControlChars.NewLine & "(from:" & Format(fromDate, "d-MMM-yyyy") & " to:" & Format(toDate, "d-MMM-yyyy") & ")" & ControlChars.NewLine & ControlChars.NewLine & "Check the Start & Stop dates at Table 2", MsgBoxStyle.Critical)

        ' This is built for every code because several messages append it; zz(2) indexes fname and
        ' zz(1) is the line number. If the lookup fails, Resume Next skips the assignment and the
        ' messages show without the file part.
        clinefile = ControlChars.NewLine & ControlChars.NewLine & "File : " & fname(zz(2)) & ControlChars.NewLine & ControlChars.NewLine & " Line Number:" & CStr(zz(1))
        If (ierr = 6) Then MsgBox("Month not in [1,12] ! Wrong Date format" & clinefile, MsgBoxStyle.Critical)
        If (ierr = 7) Then MsgBox("Hour of Day not in [0,23] ! Wrong Time format" & clinefile, MsgBoxStyle.Critical)
        If (ierr = 8) Then MsgBox("SDV is too high. Probably wrong column number !" & clinefile, MsgBoxStyle.Critical)
        If (ierr = 9) Then MsgBox("Date format NOT supported ! (<6 digits)" & clinefile, MsgBoxStyle.Critical)
        If (ierr = 10) Then MsgBox("The data were NOT sorted in time. The extra memory needed could not be allocated !", MsgBoxStyle.Critical)
        If (ierr = 11) Then MsgBox("Weibull distribution constants are OUT of range ! Something is wrong with the data OR try a different method", MsgBoxStyle.Critical)
        If (ierr = 12) Then MsgBox("The number of the date cannot be <1 or >366. Probably wrong column !" & clinefile, MsgBoxStyle.Critical)
        If (ierr = 13) Then MsgBox("Column number exceeds limits", MsgBoxStyle.Critical)
        If (ierr = 14) Then MsgBox("The time Column is not correct !" & clinefile, MsgBoxStyle.Critical)
        If (ierr = 15) Then MsgBox("Year < 1970 ! Wrong Date format" & clinefile, MsgBoxStyle.Critical)
        If (ierr = 16) Then MsgBox("Day not in [1,31] ! Wrong Date format" & clinefile, MsgBoxStyle.Critical)
        If (ierr = 17) Then MsgBox("Minutes not in [0,59] ! Wrong Time format" & clinefile, MsgBoxStyle.Critical)
        If (ierr = 18) Then MsgBox("Seconds not in [0,59] ! Wrong Time format" & clinefile, MsgBoxStyle.Critical)
        If (ierr = 19) Then MsgBox("A file could NOT be opened !" & ControlChars.NewLine & ControlChars.NewLine & "File : " & fname(zz(2)), MsgBoxStyle.Critical)
        If (ierr = 20) Then MsgBox("The total energy of the wind is 0.0 !! " & ControlChars.NewLine & ControlChars.NewLine & "Something is wrong with the data", MsgBoxStyle.Critical)
        If (ierr = 21) Then
            ' zz(150..154) and zz(145..149) are read as year, month, day, hour and minute, with
            ' seconds set to 0. d1 is shown first.
            Dim d1 As New Date(Int(zz(150)), Int(zz(151)), Int(zz(152)), Int(zz(153)), Int(zz(154)), 0)
            Dim d2 As New Date(Int(zz(145)), Int(zz(146)), Int(zz(147)), Int(zz(148)), Int(zz(149)), 0)
            tempChar = ControlChars.NewLine & ControlChars.NewLine & Format(d1, "dd/MM/yyyy HH:mm") & "  and  " & Format(d2, "dd/MM/yyyy HH:mm")
            ' The message quotes TimeStep divided by 60 as the minute limit.
            MsgBox("The interval between 2 data points is less than " & CStr(TimeStep / 60) & _
            "minutes !" & tempChar, MsgBoxStyle.Critical)
        End If
        If (ierr = 22) Then MsgBox("Calculation error during the per hour binning", MsgBoxStyle.Critical, "WindRose")

        If (ierr = 23) Then MsgBox("Valid data < 2 !!" & ControlChars.Lf & ControlChars.Lf & "Check log file (probably wrong column numbers).", MsgBoxStyle.Critical, "WindRose")
        If (ierr = 24) Then MsgBox("Fortran compiler does not match the one in VB", MsgBoxStyle.Critical, "WindRose")

        ' Restores normal error raising for the caller once the messages are shown.
        On Error GoTo 0

    End Sub
    ''' <summary>
    ''' Fills the WindRose sheet titles and the Tempdata tables behind the charts. All arrays are
    ''' built in memory first so that each table reaches Excel in one write.
    ''' </summary>
    Public Sub Prep_WindRose_Sheet()
        ' and prepare WindRose Sheet


        If GR Then
            ' Row 1 and row 26 title the time-based and energy-based roses; row 57 titles the
            ' monthly roses.
            oxl.Worksheets("WindRose").Cells(1, 4).Value = "Ροδόγραμμα ανέμου ως προς τον Χρόνο"
            oxl.Worksheets("WindRose").Cells(26, 4).Value = "Ροδόγραμμα ανέμου ως προς την Ενέργεια"
            oxl.Worksheets("WindRose").Cells(57, 2).Value = "Ροδογράμματα ανέμου ανά μήνα"
        Else
            oxl.Worksheets("WindRose").Cells(1, 4).Value = "Wind Rose based on Time"
            oxl.Worksheets("WindRose").Cells(26, 4).Value = "Wind Rose based on Energy"
            oxl.Worksheets("WindRose").Cells(57, 2).Value = "Monthly Wind Roses"
        End If

        Dim i, j As Integer

        ' Indices 0..64; only 1..NT64 are filled, through WindDirSectorNames.
        Dim DirNames(64) As String
        Dim GrDirs(64) As String


        ' Must run before the loop, which reads wdc64, DirNames and GrDirs. NT = 64 with 1-based
        ' indexing, so wd64 needs index 65.
        WindDirSectorNames(NT64, wd64, wdc64, DirNames, GrDirs, False)

        oxl.StatusBar = "Preparing the " & CStr(NT64) & " sectors Polar Charts..."
        curSheet = oxl.Worksheets("Tempdata")

        ' The layout uses blocks of 65 rows, one header row plus 64 sectors, for iMon 0 to 13. res
        ' holds all 14 blocks (910 rows, plus one spare). data and gustdat hold the blocks for
        ' iMon 0 to 12 only (845 rows, plus one spare).
        Dim res(910, 2)
        Dim data(845, 2)
        Dim gustdat(845, 0)
        Dim iMon, iSec As Integer

        For iMon = 0 To 13
            ' For example, iMon = 2 puts its header at row 130 and its sectors at rows 131 to 194.
            i = iMon * 65
            If iMon = 0 Then 'write titles
                If GR Then
                    res(i, 0) = "Διεύθυνση ανέμου"
                    res(i, 1) = "χρόνος %"
                    res(i, 2) = "ενέργεια %"

                    data(i, 0) = "Διεύθυνση ανέμου"
                    data(i, 1) = "Μέση ταχύτητα"
                    data(i, 2) = "Μέγιστη ταχύτητα"

                    gustdat(i, 0) = "Ριπή"
                Else
                    res(i, 0) = "Direction"
                    res(i, 1) = "% time"
                    res(i, 2) = "% energy"

                    data(i, 0) = "Direction"
                    data(i, 1) = "Mean Wind Speed"
                    data(i, 2) = "Max Wind Speed"

                    gustdat(i, 0) = "Gust"
                End If
            ElseIf iMon >= 1 And iMon <= 12 Then
                ' Month labels are read from Tempdata column 26, rows 2 to 13.
                res(i, 0) = curSheet.Cells(iMon + 1, 26).Value
                data(i, 0) = curSheet.Cells(iMon + 1, 26).Value
                gustdat(i, 0) = curSheet.Cells(iMon + 1, 26).Value
            ElseIf iMon = 13 And Ok12mois = False Then
                res(i, 0) = "Average of 12 months"
                If GR Then res(i, 0) = "12μηνος μ.o."
            ElseIf iMon = 13 And Ok12mois Then
                res(i, 0) = "Average of all data"
                If GR Then res(i, 0) = "Γενικός μ.ο."
            End If

            ' j picks the row of St64/Se64. When Ok12mois is True, block 0 shows row 13 and block
            ' 13 shows row 0; otherwise they are the other way round. Months 1 to 12 use their own
            ' row.
            If iMon = 0 Then
                If Ok12mois = True Then j = 13 Else j = 0
            ElseIf iMon = 13 Then
                If Ok12mois = True Then j = 0 Else j = 13
            Else : j = iMon
            End If

            For iSec = 1 To NT64
                i = i + 1


                If dir_names_as_letters Then
                    res(i, 0) = Trim(CStr(IIf(GR, GrDirs(iSec), DirNames(iSec))))
                Else
                    ' In degrees mode only centres on multiples of 45 are labelled, so the chart
                    ' axis is not crowded. Str adds a leading space.
                    res(i, 0) = IIf(wdc64(iSec) Mod 45 = 0, Str(wdc64(iSec)), "")
                End If

                res(i, 1) = St64(j, iSec)
                res(i, 2) = Se64(j, iSec)

                ' Blocks 0 to 12 rewrite the label, as a number rather than a string in degrees
                ' mode, and copy it into data. Only block 13 keeps the Str form.
                If iMon <= 12 Then


                    If dir_names_as_letters Then
                        res(i, 0) = Trim(CStr(IIf(GR, GrDirs(iSec), DirNames(iSec))))
                    Else
                        res(i, 0) = IIf(wdc64(iSec) Mod 45 = 0, wdc64(iSec), "")
                    End If
                    data(i, 0) = res(i, 0)


                    ' Speeds are indexed by iMon directly, not by the j chosen above.
                    data(i, 1) = Umean64(iMon, iSec)
                    data(i, 2) = Umax64(iMon, iSec)
                    ' Gust values are filled only when ReadInstr(6) is set; otherwise only the
                    ' header and month cells are written.
                    If ReadInstr(6) Then gustdat(i, 0) = Ugust64(iMon, iSec)
                End If
            Next

        Next

        ' 911 rows by 3 columns starting at A1, matching the bounds of res exactly.
        rng = curSheet.Range(curSheet.Cells(1, 1), curSheet.Cells(846 + 65, 3))
        rng.Value = res
        res = Nothing

        curSheet.Range(curSheet.Cells(1, 1), curSheet.Cells(846 + 65, 1)).NumberFormat = "General"
        ' The percent format means the St64/Se64 values are shown as fractions of 1; for example,
        ' 0.25 displays as 25.00%.
        curSheet.Range(curSheet.Cells(1, 2), curSheet.Cells(846 + 65, 3)).NumberFormat = "0.00%"

        ' Columns 37 to 39 over 846 rows, matching the bounds of data.
        rng = curSheet.Range(curSheet.Cells(1, 37), curSheet.Cells(846, 39))
        rng.NumberFormat = "General"
        rng.Value = data
        data = Nothing


        curSheet.Range(curSheet.Cells(1, 37), curSheet.Cells(846 + 65, 37)).NumberFormat = "General"


        ' The gust column is column 49, over the same 846 rows.
        rng = curSheet.Range(curSheet.Cells(1, 49), curSheet.Cells(846, 49))
        rng.Value = gustdat
        gustdat = Nothing
        curSheet = Nothing
        DirNames = Nothing
        GrDirs = Nothing
    End Sub
    ''' <summary>
    ''' Fills wd with sector edges and wdc with sector centres for NT equal sectors, plus a label
    ''' per sector. The arrays are references even when passed ByVal, so the caller's arrays receive
    ''' the values. When Is0based is False, sectors use indices 1..NT and wd also needs index NT +
    ''' 1.
    ''' </summary>
    Public Sub WindDirSectorNames(ByVal NT As Integer, ByVal wd() As Single, ByVal wdc() As Single, ByVal Dirs() As String, ByVal GrDirs() As String, ByVal Is0based As Boolean)
        ' Prepare Wind sectors names from 360 to NT -12-->30 degree
        Dim step1 As Single

        ' step1 is half a sector width. NT = 16 gives 11.25, and NT = 64 gives 2.8125.
        step1 = 180.0F / NT
        Dim k, iStart, iStop As Integer

        ' The first sector is centred on north, so its lower edge starts half a sector below 0.
        If Is0based Then
            wd(0) = -step1
            wdc(0) = 0.0#
            iStart = 1
            iStop = NT - 1
        Else
            wd(1) = -step1
            wdc(1) = 0.0#
            iStart = 2
            iStop = NT
        End If

        ' Each later edge and centre is one full sector further on. For NT = 16 (1-based) the
        ' centres run 0, 22.5, …, 337.5 and the edges run -11.25, 11.25, …, 326.25.
        For k = iStart To iStop
            wd(k) = wd(k - 1) + 2.0# * step1
            wdc(k) = wdc(k - 1) + 2.0# * step1
        Next k

        ' The negative first edge is wrapped into 0..360 (for example, -11.25 becomes 348.75) and
        ' copied to the slot after the last sector as the closing edge.
        If Is0based Then
            wd(0) = 360.0# + wd(0)
            wd(NT) = wd(0)
        Else
            wd(1) = 360.0# + wd(1)
            wd(NT + 1) = wd(1)
        End If

        ' Names are given only to centres equal to one of the 16 compass points, padded to three
        ' characters. With NT = 64, every fourth centre (22.5° apart) gets a name.
        If dir_names_as_letters Then
            For k = iStart - 1 To iStop
                If ((wdc(k) = 0.0#) Or (wdc(k) = 360.0#)) Then
                    Dirs(k) = " N "
                    GrDirs(k) = " Β "
                ElseIf (wdc(k) = 22.5#) Or ((NT = 12) And (wdc(k) = 30)) Then
                    Dirs(k) = "NNE"
                    GrDirs(k) = "ΒΒΑ"
                ElseIf (wdc(k) = 45.0#) Then
                    Dirs(k) = " NE"
                    GrDirs(k) = " ΒΑ"
                ElseIf (wdc(k) = 67.5#) Or ((NT = 12) And (wdc(k) = 60)) Then
                    Dirs(k) = "ENE"
                    GrDirs(k) = "ΑΒΑ"
                ElseIf (wdc(k) = 90.0#) Then
                    Dirs(k) = " E "
                    GrDirs(k) = " Α "
                ElseIf (wdc(k) = 112.5#) Or ((NT = 12) And (wdc(k) = 120)) Then
                    Dirs(k) = "ESE"
                    GrDirs(k) = "ΑΝΑ"
                ElseIf (wdc(k) = 135.0) Then
                    Dirs(k) = " SE"
                    GrDirs(k) = " ΝΑ"
                ElseIf (wdc(k) = 157.5) Or ((NT = 12) And (wdc(k) = 150)) Then
                    Dirs(k) = "SSE"
                    GrDirs(k) = "ΝΝΑ"
                ElseIf (wdc(k) = 180.0) Then
                    Dirs(k) = " S "
                    GrDirs(k) = " Ν "
                ElseIf (wdc(k) = 202.5) Or ((NT = 12) And (wdc(k) = 210)) Then
                    Dirs(k) = "SSW"
                    GrDirs(k) = "ΝΝΔ"
                ElseIf (wdc(k) = 225.0) Then
                    Dirs(k) = " SW"
                    GrDirs(k) = " ΝΔ"
                ElseIf (wdc(k) = 247.5) Or ((NT = 12) And (wdc(k) = 240)) Then
                    Dirs(k) = "WSW"
                    GrDirs(k) = "ΔΝΔ"
                ElseIf (wdc(k) = 270.0) Then
                    Dirs(k) = " W "
                    GrDirs(k) = " Δ "
                ElseIf (wdc(k) = 292.5) Or ((NT = 12) And (wdc(k) = 300)) Then
                    Dirs(k) = "WNW"
                    GrDirs(k) = "ΔΒΔ"
                ElseIf (wdc(k) = 315.0) Then
                    Dirs(k) = " NW"
                    GrDirs(k) = " ΒΔ"
                ElseIf (wdc(k) = 337.5) Or ((NT = 12) And (wdc(k) = 330)) Then
                    Dirs(k) = "NNW"
                    GrDirs(k) = "ΒΒΔ"
                Else
                    ' A centre matching none of the listed values gets a blank, three-space label.
                    Dirs(k) = "   "
                    GrDirs(k) = "   "
                End If
            Next k
        Else
            For k = iStart - 1 To iStop
                ' Str leaves a leading space, so a centre of 22.5 becomes " 22.5°"; the Greek
                ' label is the same text.
                Dirs(k) = Str(wdc(k)) & "°"
                GrDirs(k) = Dirs(k)
            Next k
        End If
    End Sub

End Module
