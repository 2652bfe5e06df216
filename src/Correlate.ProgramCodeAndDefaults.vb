Partial Module Correlate

    ''' <summary>
    ''' Builds an A1-style cell name from a 1-based row and column. It gives one letter for columns
    ''' 1 to 26 and two letters for 27 to 702 ("ZZ"); the row number is appended unpadded.
    ''' </summary>
    Function IndexToString(ByVal row As Integer, ByVal col As Integer) As String
        ' Given the row and column numbers of a spreadsheet cell, return
        ' that cell's name.
        Dim result As String

        result = ""
        ' The "/" gives a Double and Int floors it, so the first letter is the number of whole
        ' 26-column blocks before this column. For example, col 28 gives Int(27/26) = 1, so "A";
        ' then 27 Mod 26 = 1 gives "B", so the name is "AB".
        If col > 26 Then result = Chr(65 + Int((col - 1) / 26) - 1)
        result = result & Chr(65 + (col - 1) Mod 26)
        result = result & row

        Return result
    End Function

    Public Sub ProgramCode()
        Dim txt1 As String = ""
        Dim txt2 As String = ""
        Dim tmpDate As String
        Dim registry_VALUE As String
        Dim RKey As String = "VD1"
        ' Both demo flags start set. Every Exit Sub below, and every branch that does not clear
        ' them, therefore leaves the program in demo mode.
        WindRose.demo = True : WindRose.demo_corr = True


        PathChangeToAppData()
        Dim registry_KEY As String
        ' Dir resolves the bare file name against the current directory, so this check depends on
        ' the folder chosen by the call just before it.
        If Dir("WindRose2.dll") = "" Then
            MsgBox("A critical file is missing (WindRose2.dll). Re-install the program", MsgBoxStyle.Critical, "WindRose: Critical error")
        Else

            ' This branch issues keys rather than checking them. It prompts for a buyer name and a
            ' purchase date, then shows the key and the registry value in InputBoxes so they can
            ' be copied from the default text.
            If IsCodeWanted Then

                tempChar1 = ""
                tempChar1 = InputBox("Δώσε το όνομα", "", "", -1, -1)
                BresKleidia(tempChar1, tempChar3, tempChar4, tempChar5, tempChar6)

                Do

                    tmpDate = InputBox("Δώσε ημερομηνία αγοράς (*ΜΟΝΟ* σε dd/mm/yyyy)", "", Format(Now, "dd/MM/yyyy"), -1, -1)
                    ' Day, month and year are cut from fixed positions 1-2, 4-5 and 7-10. Any
                    ' answer shorter than 10 characters, such as "1/2/2020", is asked for again.
                    If Len(tmpDate) < 10 Then Continue Do
                    i2y = Mid(tmpDate, 7, 4)
                    i2m = Mid(tmpDate, 4, 2)
                    i2d = Mid(tmpDate, 1, 2)
                    i2h = 0
                    i2n = 0
                    i2s = 0

                    If IsDate(DateSerial(i2y, i2m, i2d)) Then Exit Do

                Loop

                PathChangeToAppData()
                Call timepack(nsecs, i2y, i2m, i2d, i2h, i2n, i2s, ier)
                PathChangeToWrkDir()
                ' The packed date is zero-padded to exactly 10 digits. The check branch later
                ' relies on this when it reads Mid(txt2, 1, 10) as the licence date.
                tmpDate = Format(nsecs, "0000000000")
                BresKleidia(tmpDate, tempChar9, tempChar10, tempChar11, tempChar12)
                ' The key has the form "name <date code>": the 10-digit date followed by the
                ' 10-character fourth output of BresKleidia on the name. Together these are the 20
                ' characters the check branch expects between the brackets.
                tmpStr1 = InputBox("Key1: Full", "NEW WindRose-key1", tempChar1 & " <" & tmpDate & tempChar6 & ">", -1, -1)
                registry_KEY = RKey & tmpDate
                BresKleidia(registry_KEY, tempChar3, tempChar4, tempChar5, tempChar6)
                tmpStr1 = InputBox("Κωδικός της Ημερομηνίας " & Format(DateSerial(i2y, i2m, i2d), "dd/MM/yyyy") & " για το HKLM " & RKey, "Version Date", tmpDate & " <" & tempChar3 & ">", -1, -1)

            Else
                buyer = ""
                ' kleidi must contain both "<" and ">". The name before "<" is trimmed, and the
                ' bracketed part decides the outcome by its length: 10 exits in demo mode, 20 is
                ' checked further, and any other length stays demo.
                If kleidi <> "" Then
                    tmpInt1 = InStr(1, kleidi, "<", CompareMethod.Text)
                    tmpInt2 = InStr(1, kleidi, ">", CompareMethod.Text)
                    If (tmpInt1 = 0) Or (tmpInt2 = 0) Then Exit Sub
                    txt1 = Trim(Mid(kleidi, 1, tmpInt1 - 1))
                    txt2 = Mid(kleidi, tmpInt1 + 1, tmpInt2 - tmpInt1 - 1)
                    BresKleidia(txt1, tempChar3, tempChar4, tempChar5, tempChar6)
                    buyer = txt1
                    If Len(txt2) = 10 Then
                        Exit Sub
                    ElseIf Len(txt2) = 20 Then
                        ' A missing registry value becomes an empty string, which contains no
                        ' brackets. That case therefore ends at the message below instead of
                        ' failing on Mid.
                        registry_VALUE = CStr(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WindRose", RKey, Nothing))
                        tmpInt1 = InStr(1, registry_VALUE, "<", CompareMethod.Text)
                        tmpInt2 = InStr(1, registry_VALUE, ">", CompareMethod.Text)
                        If (tmpInt1 = 0) Or (tmpInt2 = 0) Then
                            MsgBox("Necessary registry key (" & RKey & ") is missing!  Re-install WindRose.", MsgBoxStyle.Critical)
                            Exit Sub
                        End If
                        tempChar7 = RKey & Trim(Mid(registry_VALUE, 1, tmpInt1 - 1))
                        tempChar8 = Mid(registry_VALUE, tmpInt1 + 1, tmpInt2 - tmpInt1 - 1)
                        BresKleidia(tempChar7, tempChar9, tempChar10, tempChar11, tempChar12)
                        ' The first BresKleidia output of RKey plus the stored digits must equal
                        ' the bracketed code. If it does not, both demo flags are set again and
                        ' the check stops.
                        If (tempChar8 <> tempChar9) Then
                            WindRose.demo = True : WindRose.demo_corr = True
                            MsgBox("A modification in the WindRose registration settings was attempted !  Repeat installation.", MsgBoxStyle.Critical)
                            Exit Sub
                        End If
                        ' The digits after the RKey prefix are the packed version date.
                        tmpInt1 = Mid(tempChar7, Len(RKey) + 1)     'Μεγάλος Version...
                        PathChangeToAppData()
                        Call timeunpack(tmpInt1, i2y, i2m, i2d, i2h, i2n, i2s)
                        PathChangeToWrkDir()
                        VersionDate = DateSerial(i2y, i2m, i2d)
                        tmpDate = Mid(txt2, 1, 10)      'License Date
                        tmpInt1 = CInt(tmpDate)      'License Number
                        PathChangeToAppData()
                        Call timeunpack(tmpInt1, i2y, i2m, i2d, i2h, i2n, i2s)
                        PathChangeToWrkDir()
                        LicenceDate = DateSerial(i2y, i2m, i2d)
                        'WindRose:    Δεν πρέπει να έχει περάσει > 2 years από το License Date
                        '=====================================================================
                        If DateDiff("d", LicenceDate, VersionDate) <= 730 Then 'για versions του '2016 χρησιμοποιείς 2 years (= 730 days)
                            'Το License από το registry είναι για το ΤΩΡΙΝΟ version
                            If tempChar6 = Mid(txt2, 11, 10) Then
                                WindRose.demo = False : WindRose.demo_corr = False
                                Exit Sub
                            ElseIf tempChar5 = Mid(txt2, 11, 10) Then
                                ' A match on the third output unlocks only the analysis. demo_corr
                                ' stays set, and that flag still limits the correlation in Start.
                                WindRose.demo = False
                            Else
                                'demo remains
                            End If
                        Else
                            'Gratis version
                            WindRose.demo = False : WindRose.demo_corr = False
                        End If

                    Else
                        'demo remains
                    End If

                Else
                    'demo remains
                End If
            End If

        End If

        Dim nextCl As Boolean
        Dim RKeyOnce As Boolean

    End Sub

    'Subroutine to encrypt/decrypt a maximum of 10 characters via 2x 4 keys
    Sub BresKleidia(ByRef InChar1 As String, ByRef OutChar1 As String, ByRef OutChar2 As String, ByRef OutChar3 As String, ByRef OutChar4 As String)
        ' Charr has slots 0 to 40. The input fills from slot 1 and needs one more slot for the 0
        ' terminator, so an input longer than 39 characters overruns the array.
        Dim Charr(40) As Single
        Dim i, ii As Integer
        ii = Len(InChar1)
        For i = 1 To ii
            Charr(i) = Asc(Mid(InChar1, i, 1))
        Next
        ' The 0 after the last character marks the end of the input for kodikos. It must follow
        ' the loop, because it overwrites whatever slot comes after the input.
        Charr(Len(InChar1) + 1) = 0
        PathChangeToAppData()
        Call kodikos(Charr(0), UBound(Charr))
        PathChangeToWrkDir()
        OutChar1 = Space(10)
        OutChar2 = Space(10)
        OutChar3 = Space(10)
        OutChar4 = Space(10)
        ' Slots 1-10, 11-20, 21-30 and 31-40 feed the four outputs. The Mid statement keeps only
        ' the first character of each CStr, so a value of 12 contributes "1".
        For i = 1 To 10
            Mid(OutChar1, i, 1) = CStr(Charr(i))
            Mid(OutChar2, i, 1) = CStr(Charr(i + 10))
            Mid(OutChar3, i, 1) = CStr(Charr(i + 20))
            Mid(OutChar4, i, 1) = CStr(Charr(i + 30))
        Next i
    End Sub

    'Function to check whether you are using a 32- or 64-bit version of Windows
    Public Function Is64bit() As Boolean
        ' Windows sets ProgramW6432 only on 64-bit systems, for 32- and 64-bit processes alike, so
        ' its presence alone decides the result.
        Is64bit = Len(Environ("ProgramW6432")) > 0
    End Function

    'Function to translate strings to doubles. Dots/commas can be interchanged
    Function Value(ByRef OneVariant As Object) As Double
        Dim tInt As Integer
        Dim tmpBool As Boolean
        Dim tStr As String
        Dim tDbl As Double
        ' The result is tDbl only when the text parses in the current culture and contains no
        ' BadDecSeparator. Any other input, such as "1,5" when "," is the bad separator, returns
        ' 0, which cannot be told apart from a typed 0.
        tInt = InStr(CStr(OneVariant), BadDecSeparator, CompareMethod.Text)
        tmpBool = Double.TryParse(CStr(OneVariant), tDbl)
        If tmpBool And tInt = 0 And DecSeparator = "." Then
            Value = tDbl
        ElseIf tmpBool And tInt = 0 And DecSeparator = "," Then
            Value = tDbl
        Else
            Value = 0
        End If
    End Function

    ''' <summary>
    ''' Writes 67 default fields, indices 0 to 66, in the order ConnectStringWithInputValues reads
    ''' them. Fields 0, 25, 26, 31, 32, 46, 47, 58 and 59 are left empty, which are the positions
    ''' that reader skips without CDbl. Fields 1 to 4 (1, 0, 90, -360) become zz(366), zz(220),
    ''' zz(221) and zz(222), so general checks are on and wind speeds from 0 to 90 are accepted.
    ''' </summary>
    Sub CreateStringWithDefaultControlParameters()
        Dim i As Integer
        i = -1
        i = i + 1 : DefValues(i) = "" 'TextBox1
        ' CStr formats each number in the current culture, so the stored text, for example "1.2"
        ' or "1,2", depends on the settings in effect when it is written.
        i = i + 1 : DefValues(i) = CStr(1.0) 'TextBox2
        i = i + 1 : DefValues(i) = CStr(0.0) 'TextBox3
        i = i + 1 : DefValues(i) = CStr(90.0) 'TextBox4
        i = i + 1 : DefValues(i) = CStr(-360.0) 'TextBox5
        i = i + 1 : DefValues(i) = CStr(720.0) 'TextBox6
        i = i + 1 : DefValues(i) = CStr(1) 'TextBox7
        i = i + 1 : DefValues(i) = CStr(0.0) 'TextBox8
        i = i + 1 : DefValues(i) = CStr(90.0) 'TextBox9
        i = i + 1 : DefValues(i) = CStr(1) 'TextBox10
        i = i + 1 : DefValues(i) = CStr(0.0) 'TextBox11
        i = i + 1 : DefValues(i) = CStr(100) 'TextBox12
        i = i + 1 : DefValues(i) = CStr(1) 'TextBox13
        i = i + 1 : DefValues(i) = CStr(1) 'TextBox14
        i = i + 1 : DefValues(i) = CStr(8) 'TextBox15
        i = i + 1 : DefValues(i) = CStr(3) 'TextBox16
        i = i + 1 : DefValues(i) = CStr(9) 'TextBox17
        i = i + 1 : DefValues(i) = CStr(-40) 'TextBox18
        i = i + 1 : DefValues(i) = CStr(60) 'TextBox19
        i = i + 1 : DefValues(i) = CStr(0.1) 'TextBox20
        i = i + 1 : DefValues(i) = CStr(999) 'TextBox21
        i = i + 1 : DefValues(i) = CStr(0) 'TextBox22
        i = i + 1 : DefValues(i) = CStr(99) 'TextBox23
        i = i + 1 : DefValues(i) = CStr(-0.4) 'TextBox24
        i = i + 1 : DefValues(i) = CStr(0.4) 'TextBox25
        i = i + 1 : DefValues(i) = "" 'TextBox26
        i = i + 1 : DefValues(i) = "" 'TextBox27
        i = i + 1 : DefValues(i) = CStr(1) 'TextBox28
        i = i + 1 : DefValues(i) = CStr(10) 'TextBox29
        i = i + 1 : DefValues(i) = CStr(13) 'TextBox30
        i = i + 1 : DefValues(i) = CStr(45) 'TextBox31
        i = i + 1 : DefValues(i) = "" 'TextBox32
        i = i + 1 : DefValues(i) = "" 'TextBox33
        i = i + 1 : DefValues(i) = CStr(1) 'TextBox34
        i = i + 1 : DefValues(i) = CStr(1.2) 'TextBox35
        i = i + 1 : DefValues(i) = CStr(1.5) 'TextBox36
        i = i + 1 : DefValues(i) = CStr(1.8) 'TextBox37
        i = i + 1 : DefValues(i) = CStr(2.0) 'TextBox38
        i = i + 1 : DefValues(i) = CStr(2.5) 'TextBox39
        i = i + 1 : DefValues(i) = CStr(2.0) 'TextBox40
        i = i + 1 : DefValues(i) = CStr(1.5) 'TextBox41
        i = i + 1 : DefValues(i) = CStr(1.0) 'TextBox42
        i = i + 1 : DefValues(i) = CStr(25.0) 'TextBox43
        i = i + 1 : DefValues(i) = CStr(45.0) 'TextBox44
        i = i + 1 : DefValues(i) = CStr(60.0) 'TextBox45
        i = i + 1 : DefValues(i) = CStr(-0.5) 'TextBox46
        i = i + 1 : DefValues(i) = "" 'TextBox47
        i = i + 1 : DefValues(i) = "" 'TextBox48
        i = i + 1 : DefValues(i) = CStr(1.0) 'TextBox49
        i = i + 1 : DefValues(i) = CStr(1.0) 'TextBox50
        i = i + 1 : DefValues(i) = CStr(30.0) 'TextBox51
        i = i + 1 : DefValues(i) = CStr(0.95) 'TextBox52
        i = i + 1 : DefValues(i) = CStr(15) 'TextBox53
        i = i + 1 : DefValues(i) = CStr(6.0) 'TextBox54
        i = i + 1 : DefValues(i) = CStr(1.0) 'TextBox55
        i = i + 1 : DefValues(i) = CStr(1.0) 'TextBox56
        i = i + 1 : DefValues(i) = CStr(1.0) 'TextBox57
        i = i + 1 : DefValues(i) = CStr(0.0) 'TextBox58
        i = i + 1 : DefValues(i) = "" 'TextBox59
        i = i + 1 : DefValues(i) = "" 'TextBox60
        i = i + 1 : DefValues(i) = CStr(4) 'TextBox61
        i = i + 1 : DefValues(i) = CStr(12) 'TextBox62
        i = i + 1 : DefValues(i) = CStr(1) 'TextBox63
        i = i + 1 : DefValues(i) = CStr(0) 'TextBox64
        i = i + 1 : DefValues(i) = CStr(360) 'TextBox65
        i = i + 1 : DefValues(i) = CStr(56) 'TextBox66
        i = i + 1 : DefValues(i) = CStr(56) 'TextBox67

        TmpString = ""
        ' The separator is added only while i < 66, so 67 values give 66 semicolons. The string
        ' then splits back into exactly 67 fields, with no empty trailing field.
        For i = 0 To 66
            TmpString = TmpString & DefValues(i) & IIf(i < 66, ";", "")
        Next
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WindRose", "DefControlParameters", TmpString) ' Created a value.

    End Sub

End Module
