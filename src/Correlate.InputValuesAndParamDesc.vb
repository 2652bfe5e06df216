' Reads a semicolon-separated parameter string from the current user's registry and unpacks it,
' field by field, into numbered slots of the module-level zz array. It also builds the
' advanced-options description table in ParamID and DescParameters, and counts that table's blank
' labels into nv_blanks. The two routines do not call each other. ConnectStringWithInputValues
' shares tempChar and StrArr as module-level scratch state, and it depends entirely on the stored
' fields coming in the exact order of its assignments. AdvOptionsParamDesc depends only on its own
' row list and on the final loop bound matching the number of rows.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System
Imports AddinExpress.MSO
Imports AddinExpress.XL
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports Microsoft.Office.Core.MsoTriState
Imports Microsoft.Office.Interop.Excel
Imports WindRose.TCBF2020Config


Partial Module Correlate

    ''' <summary>
    ''' Unpacks the registry string by position. The cursor n starts at -1 and is advanced before
    ''' every read, so the k-th field (counting from 0) feeds the k-th read below. The field order
    ''' is the whole contract: adding or removing a field in the stored string shifts every later
    ''' value into the wrong zz slot. A string with too few fields raises an index-out-of-range
    ''' error at the first missing position, and zz is left partly updated.
    ''' </summary>
    Public Sub ConnectStringWithInputValues()
        Dim i, n As Integer
        Dim zzText As String
        n = -1

        ' The third argument is the default that GetValue returns when the value name is absent
        ' from the WindRose key.
        tempChar = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WindRose", "ControlParameters", "")

        ' Consecutive semicolons produce empty fields rather than being merged, so positions stay
        ' aligned; an empty field then makes the matching CDbl throw.
        StrArr = Split(tempChar, ";", , CompareMethod.Text)
        i = UBound(StrArr) + 1
        n += 1
        ' Text fields are read into zzText and then overwritten by later text reads, so they only
        ' move the cursor past non-numeric positions.
        zzText = StrArr(n)
        n += 1
        ' CDbl parses with the current culture's number format, so the decimal separator in the
        ' stored string has to match the machine's regional settings. The zz targets are not
        ' consecutive; the mapping from field position to zz slot exists only in this sequence of
        ' statements.
        zz(366) = CDbl(StrArr(n))
        n += 1
        zz(220) = CDbl(StrArr(n))
        n += 1
        zz(221) = CDbl(StrArr(n))
        n += 1
        zz(222) = CDbl(StrArr(n))
        n += 1
        zz(223) = CDbl(StrArr(n))
        n += 1
        zz(287) = CDbl(StrArr(n))
        n += 1
        zz(224) = CDbl(StrArr(n))
        n += 1
        zz(225) = CDbl(StrArr(n))
        n += 1
        zz(226) = CDbl(StrArr(n))
        n += 1
        zz(227) = CDbl(StrArr(n))
        n += 1
        zz(228) = CDbl(StrArr(n))
        n += 1
        zz(61) = CDbl(StrArr(n))
        n += 1
        zz(288) = CDbl(StrArr(n))
        n += 1
        zz(352) = CDbl(StrArr(n))
        n += 1
        zz(333) = CDbl(StrArr(n))
        n += 1
        zz(334) = CDbl(StrArr(n))
        n += 1
        zz(229) = CDbl(StrArr(n))
        n += 1
        zz(230) = CDbl(StrArr(n))
        n += 1
        zz(293) = CDbl(StrArr(n))
        n += 1
        zz(294) = CDbl(StrArr(n))
        n += 1
        zz(296) = CDbl(StrArr(n))
        n += 1
        zz(297) = CDbl(StrArr(n))
        n += 1
        zz(298) = CDbl(StrArr(n))
        n += 1
        zz(299) = CDbl(StrArr(n))
        n += 1
        ' Two adjacent text fields are skipped here, so the next numeric field lands in zz(65).
        zzText = StrArr(n)
        n += 1
        zzText = StrArr(n)
        n += 1
        zz(65) = CDbl(StrArr(n))

        n += 1
        zz(185) = CDbl(StrArr(n))
        n += 1
        zz(186) = CDbl(StrArr(n))
        n += 1
        zz(50) = CDbl(StrArr(n))
        n += 1
        ' Another pair of text fields is skipped before the reads resume at zz(295).
        zzText = StrArr(n)
        n += 1
        zzText = StrArr(n)

        n += 1
        zz(295) = CDbl(StrArr(n))
        n += 1
        zz(235) = CDbl(StrArr(n))
        n += 1
        zz(236) = CDbl(StrArr(n))
        n += 1
        zz(237) = CDbl(StrArr(n))
        n += 1
        zz(238) = CDbl(StrArr(n))
        n += 1
        zz(239) = CDbl(StrArr(n))
        n += 1
        zz(240) = CDbl(StrArr(n))
        n += 1
        zz(241) = CDbl(StrArr(n))
        n += 1
        zz(242) = CDbl(StrArr(n))
        ' Copies zz(239)–zz(242) into zz(243)–zz(246) without advancing n. Those four slots get no
        ' fields of their own from the string, and they always equal the four values just read.
        zz(243) = zz(239) : zz(244) = zz(240) : zz(245) = zz(241) : zz(246) = zz(242)
        n += 1
        zz(247) = CDbl(StrArr(n))
        n += 1
        zz(248) = CDbl(StrArr(n))
        n += 1
        zz(356) = CDbl(StrArr(n))
        n += 1
        zz(357) = CDbl(StrArr(n))
        n += 1
        ' Two more text fields are skipped; the field after them goes to zz(46).
        zzText = StrArr(n)
        n += 1
        zzText = StrArr(n)
        n += 1
        zz(46) = CDbl(StrArr(n))
        n += 1
        zz(60) = CDbl(StrArr(n))

        n += 1
        zz(249) = CDbl(StrArr(n))

        n += 1
        zz(218) = CDbl(StrArr(n))

        n += 1
        zz(291) = CDbl(StrArr(n))
        n += 1
        zz(292) = CDbl(StrArr(n))

        'CONTROL Signals
        '------------------------
        n += 1
        ' The increment just above this line belongs to this read, matching the
        ' increment-then-read pattern used everywhere else in the routine.
        zz(346) = CDbl(StrArr(n))
        n += 1
        zz(323) = CDbl(StrArr(n))
        n += 1
        zz(324) = CDbl(StrArr(n))
        n += 1
        zz(359) = CDbl(StrArr(n))
        n += 1
        ' The last pair of skipped text fields. The increment left dangling after them feeds
        ' zz(300) below.
        zzText = StrArr(n)
        n += 1
        zzText = StrArr(n)
        n += 1

        zz(300) = CDbl(StrArr(n))
        n += 1
        zz(301) = CDbl(StrArr(n))
        n += 1
        zz(302) = CDbl(StrArr(n))
        n += 1
        zz(303) = CDbl(StrArr(n))
        n += 1
        zz(304) = CDbl(StrArr(n))
        n += 1
        zz(305) = CDbl(StrArr(n))
        n += 1
        ' zz(306) is the last field read. Any extra trailing fields in the stored string are
        ' ignored.
        zz(306) = CDbl(StrArr(n))
        '------------------------------
        StrArr = Nothing
    End Sub

    ''' <summary>
    ''' Fills a table of 67 rows, indices 0 through 66. Each row pairs a parameter number ParamID(i)
    ''' with its label in DescParameters(i). The ParamID values 0 through 66 each appear exactly
    ''' once, but not in ascending order, so finding a label by parameter number means searching
    ''' ParamID rather than indexing with it. Labels that begin with a space are the upper-case
    ''' group titles.
    ''' </summary>
    Public Sub AdvOptionsParamDesc()
        Dim i As Integer
        ' Each row pre-increments i, so starting at -1 puts the first row at index 0.
        i = -1

        i += 1 : ParamID(i) = 0 : DescParameters(i) = " GENERAL CHECKS"
        i += 1 : ParamID(i) = 60 : DescParameters(i) = "Enable General checks (0=no, 1=yes):"
        i += 1 : ParamID(i) = 1 : DescParameters(i) = "Reject Wind Speed data, if less than [m/s]:"
        i += 1 : ParamID(i) = 2 : DescParameters(i) = "Reject Wind Speed data, if greater than [m/s]:"
        i += 1 : ParamID(i) = 3 : DescParameters(i) = "Reject Wind Direction data, if less than [deg]:"
        i += 1 : ParamID(i) = 4 : DescParameters(i) = "Reject Wind Direction data, if greater than [deg]:"
        i += 1 : ParamID(i) = 5 : DescParameters(i) = "Reject identical Wind Dir. data for 3 successive time steps (0=no, 1=yes)"
        i += 1 : ParamID(i) = 6 : DescParameters(i) = "Reject Gust Wind Speed data, if less than [m/s]:"
        i += 1 : ParamID(i) = 7 : DescParameters(i) = "Reject Gust Wind Speed data, if greater than [m/s]:"
        i += 1 : ParamID(i) = 8 : DescParameters(i) = "Check if Gust is greater than Average Wind Speed (0=no, 1=yes)"
        i += 1 : ParamID(i) = 9 : DescParameters(i) = "Reject Usdv data, if Turb.Intensity is less than [%]:"
        i += 1 : ParamID(i) = 10 : DescParameters(i) = "Reject Usdv data, if Turb.Intensity is greater than [%]:"
        ' Parameter numbers 52 to 66 are slotted into the groups they belong to, out of sequence;
        ' the row order here decides display order, not ParamID.
        i += 1 : ParamID(i) = 64 : DescParameters(i) = "Detect icing conditions according Measnet: temp<2° while RelHum>80% (0=no, 1=yes):"
        i += 1 : ParamID(i) = 11 : DescParameters(i) = "Reject successive data with identical wind speeds and Usdv=0 (0=no, 1=yes):"
        i += 1 : ParamID(i) = 53 : DescParameters(i) = "If temperature is measured, then enable the above option only above [degC]:"
        i += 1 : ParamID(i) = 54 : DescParameters(i) = "Reject wind speed data above calms, if (Umax-Umin) / Usdv is less than:"
        i += 1 : ParamID(i) = 55 : DescParameters(i) = "Reject wind speed data above calms, if (Umax-Umin) / Usdv is greater than:"
        i += 1 : ParamID(i) = 12 : DescParameters(i) = "Reject Temperature data, if less than [degC]:"
        i += 1 : ParamID(i) = 13 : DescParameters(i) = "Reject Temperature data, if greater than [degC]:"
        i += 1 : ParamID(i) = 14 : DescParameters(i) = "Reject Control Signal A data, if less than :"
        i += 1 : ParamID(i) = 15 : DescParameters(i) = "Reject Control Signal A data, if greater than :"
        i += 1 : ParamID(i) = 16 : DescParameters(i) = "Reject Control Signal B data, if less than :"
        i += 1 : ParamID(i) = 17 : DescParameters(i) = "Reject Control Signal B data, if greater than :"
        i += 1 : ParamID(i) = 18 : DescParameters(i) = "Reject Control Signal C data, if less than :"
        i += 1 : ParamID(i) = 19 : DescParameters(i) = "Reject Control Signal C data, if greater than :"
        ' A row with an empty label closes a group. These rows are what the count at the end of
        ' the routine picks up.
        i += 1 : ParamID(i) = 20 : DescParameters(i) = ""

        ' Group titles keep their own ParamID, like ordinary rows, so every one of the 67
        ' parameter numbers has a row.
        i += 1 : ParamID(i) = 21 : DescParameters(i) = " SPIKE DETECTION"
        i += 1 : ParamID(i) = 66 : DescParameters(i) = "Enable all spike checks (0=no, 1=yes):"
        i += 1 : ParamID(i) = 22 : DescParameters(i) = "Successive Mean Wind Speed 'peaks' greater than [m/s]:"
        i += 1 : ParamID(i) = 23 : DescParameters(i) = "Successive Gust Wind Speed 'peaks' greater than [m/s]:"
        i += 1 : ParamID(i) = 62 : DescParameters(i) = "Successive Wind Direction 'peaks' greater than [deg]:"
        i += 1 : ParamID(i) = 24 : DescParameters(i) = ""

        i += 1 : ParamID(i) = 25 : DescParameters(i) = " VERTICAL PROFILE CHECKS"
        i += 1 : ParamID(i) = 26 : DescParameters(i) = "Enable Verical Profile checks (0=no, 1=yes):"
        i += 1 : ParamID(i) = 27 : DescParameters(i) = "Warn if Mean Wind Speed ratio U2/U1 is greater than :"
        i += 1 : ParamID(i) = 28 : DescParameters(i) = "Reject if Mean Wind Speed ratio U2/U1 is greater than :"
        i += 1 : ParamID(i) = 29 : DescParameters(i) = "Warn if Gust Wind Speed ratio U2/U1 is greater than :"
        i += 1 : ParamID(i) = 30 : DescParameters(i) = "Reject if Gust Wind Speed ratio U2/U1 is greater than :"
        i += 1 : ParamID(i) = 31 : DescParameters(i) = "For 0<U<5 multiply the above ratios by:"
        i += 1 : ParamID(i) = 32 : DescParameters(i) = "For 5<U<10 multiply the above ratios by:"
        i += 1 : ParamID(i) = 33 : DescParameters(i) = "For 10<U<15 multiply the above ratios by:"
        i += 1 : ParamID(i) = 34 : DescParameters(i) = "For 15<U multiply the above ratios by:"
        i += 1 : ParamID(i) = 35 : DescParameters(i) = "Warn if Mean Wind Direction diff. is greater than [deg]:"
        i += 1 : ParamID(i) = 36 : DescParameters(i) = "Reject if Mean Wind Direction diff. is greater than [deg]:"
        i += 1 : ParamID(i) = 56 : DescParameters(i) = "Reject wind dir. data above calms, if σDIR-σDIRref > αU^β (coef. α):"
        i += 1 : ParamID(i) = 57 : DescParameters(i) = "Reject wind dir. data above calms, if σDIR-σDIRref > αU^β (coef. β):"
        i += 1 : ParamID(i) = 37 : DescParameters(i) = ""

        i += 1 : ParamID(i) = 38 : DescParameters(i) = " MISCALLENEOUS"
        i += 1 : ParamID(i) = 61 : DescParameters(i) = "Remove Seasonal Bias (0=no, 1=yes):"
        i += 1 : ParamID(i) = 63 : DescParameters(i) = "Minimum hours of data, when binning data [h]:"
        i += 1 : ParamID(i) = 39 : DescParameters(i) = "Min. monthly completeness when using the 12 monthly distributions [%]:"
        i += 1 : ParamID(i) = 40 : DescParameters(i) = "Wind Shear: Reject values of á (power law coef.), if R2 is less than:"
        i += 1 : ParamID(i) = 41 : DescParameters(i) = "Segment Length for calc. of Spectra and Autocorrelations [days]:"
        i += 1 : ParamID(i) = 42 : DescParameters(i) = "Allow the time interval between consecutive time steps to differ up to [%]:"
        i += 1 : ParamID(i) = 58 : DescParameters(i) = "Reject data if less than one time step separates them from the previous ones (0=no, 1=yes):"
        i += 1 : ParamID(i) = 43 : DescParameters(i) = "Assume that Control Signal A holds wind Dir. SDV values (0=no, 1=yes):"
        i += 1 : ParamID(i) = 52 : DescParameters(i) = "Assume that Control Signal B holds Min.wind speed values (0=no, 1=yes):"
        i += 1 : ParamID(i) = 59 : DescParameters(i) = "Enable detrending for TIs (0=no, 1=yes):"
        i += 1 : ParamID(i) = 44 : DescParameters(i) = ""

        ' The last group has no closing empty row, so the final row is index 66, which holds
        ' ParamID 65.
        i += 1 : ParamID(i) = 45 : DescParameters(i) = " IN-SITU COMPARISON OF ANEMOMETERS"
        i += 1 : ParamID(i) = 46 : DescParameters(i) = "Min. wind speed bin [m/s] :"
        i += 1 : ParamID(i) = 47 : DescParameters(i) = "Max. wind speed bin [m/s] :"
        i += 1 : ParamID(i) = 48 : DescParameters(i) = "Automatically use the privailed sector (0=no, 1=yes)"
        i += 1 : ParamID(i) = 49 : DescParameters(i) = "If NOT automatic, then Min. direction [deg]:"
        i += 1 : ParamID(i) = 50 : DescParameters(i) = "If NOT automatic, then Max. direction [deg]:"
        i += 1 : ParamID(i) = 51 : DescParameters(i) = "Number of days (evaluation period):"
        i += 1 : ParamID(i) = 65 : DescParameters(i) = "Number of days (application period):"
        ' Counts the empty labels across indices 0 to 66. In this table those are the four
        ' separator rows with ParamID 20, 24, 37 and 44, so nv_blanks ends at 4.
        nv_blanks = 0
        ' The bound 66 is the index of the last row. It must change together with any row that is
        ' added or removed, or rows will be missed or stale entries counted.
        For i = 0 To 66
            If DescParameters(i) = "" Then nv_blanks += 1
        Next i
    End Sub
End Module
