' Places pre-rendered PNG charts onto the "Shear" worksheet of the Excel instance held in oxl, and
' registers the program against a code kept in the current user's registry. InsertShearPNGplots
' walks down the sheet in blocks of rows, tracking the next free row in the module-level PNGrow
' and deleting each file after placing it when EraseFiles is set. CheckRegistration reads the
' stored code into kleidi, runs ProgramCode, prompts for a new code and stores it when ProgramCode
' leaves demo False. Both routines share the module-level buyer: CheckRegistration clears it
' before ProgramCode runs, and InsertShearPNGplots reads it to choose which images to place.
Option Explicit On
Imports System.Drawing.Imaging

Partial Module WindRose


    ''' <summary>
    ''' Images are named relative to the current directory, and each section moves PNGrow down by
    ''' 15, 18 or 24 rows to suit the image size; only the TIvsShear, ws_temp_dir and ti_ratio
    ''' deletions check with Dir first, so every other file is expected to exist when EraseFiles is
    ''' True.
    ''' </summary>
    Public Sub InsertShearPNGplots()
        Dim j As Integer, i As Integer

        ' With fewer than two entries in nInstr(1) nothing is placed, and the tube/bfl loop below
        ' needs at least two to run once.
        If nInstr(1) < 2 Then Exit Sub

        oxl.Worksheets("Shear").Activate()

        ' PNGrow is shared by the module and ends one row below the last image placed. Each pair
        ' of images sits in columns B and L, then moves down 15 rows, e.g. start 5 gives B5/L5,
        ' then row 20.
        PNGrow = PNGrow_Shear

        ' Pairs per-height images uh1, uh2, and so on, with Step 2; for example NT = 3 gives j = 1
        ' and 3, which also requests uh4.png.
        If buyer = "jsample" Then
            For j = 1 To NT Step 2
                InsertPictureInRange("Shear", "uh" & Format(j, "0") & ".png", oxl.Range("B" & Format(PNGrow, "0")), False)
                InsertPictureInRange("Shear", "uh" & Format(j + 1, "0") & ".png", oxl.Range("L" & Format(PNGrow, "0")), False)
                If EraseFiles = True Then Kill("uh" & Format(j, "0") & ".png")
                If EraseFiles = True Then Kill("uh" & Format(j + 1, "0") & ".png")
                PNGrow = PNGrow + 15
            Next j

            ' The dh set is placed only when nInstr(1) and nInstr(2) are equal.
            If nInstr(1) = nInstr(2) Then
                For j = 1 To NT Step 2
                    InsertPictureInRange("Shear", "dh" & Format(j, "0") & ".png", oxl.Range("B" & Format(PNGrow, "0")), False)
                    InsertPictureInRange("Shear", "dh" & Format(j + 1, "0") & ".png", oxl.Range("L" & Format(PNGrow, "0")), False)
                    If EraseFiles = True Then Kill("dh" & Format(j, "0") & ".png")
                    If EraseFiles = True Then Kill("dh" & Format(j + 1, "0") & ".png")
                    PNGrow = PNGrow + 15
                Next j
            End If
        End If

        ' The four ws images are always placed, on two rows of two.
        InsertPictureInRange("Shear", "ws1.png", oxl.Range("B" & Format(PNGrow, "0")), False)
        InsertPictureInRange("Shear", "ws4.png", oxl.Range("L" & Format(PNGrow, "0")), False)
        If EraseFiles = True Then Kill("ws1.png")
        If EraseFiles = True Then Kill("ws4.png")

        PNGrow = PNGrow + 15
        InsertPictureInRange("Shear", "ws2.png", oxl.Range("B" & Format(PNGrow, "0")), False)
        InsertPictureInRange("Shear", "ws3.png", oxl.Range("L" & Format(PNGrow, "0")), False)
        If EraseFiles = True Then Kill("ws2.png")
        If EraseFiles = True Then Kill("ws3.png")

        PNGrow = PNGrow + 15

        ' The TI images and bin_ti_per_height depend on qUsdv being positive.
        If qUsdv > 0 Then
            InsertPictureInRange("Shear", "TIvsShear1.png", oxl.Range("B" & Format(PNGrow, "0")), False)
            InsertPictureInRange("Shear", "TIvsShear2.png", oxl.Range("L" & Format(PNGrow, "0")), False)
            If EraseFiles And (Dir("TIvsShear1.png") <> "") Then Kill("TIvsShear1.png")
            If EraseFiles And (Dir("TIvsShear2.png") <> "") Then Kill("TIvsShear2.png")
            PNGrow = PNGrow + 15
        End If

        ' Each ws_temp_dir image is placed only if present, but the row still advances when
        ' neither exists.
        If nInstr(4) >= 1 Then
            If Dir("ws_temp_dir1.png") <> "" Then
                InsertPictureInRange("Shear", "ws_temp_dir1.png", oxl.Range("B" & Format(PNGrow, "0")), False)
                If EraseFiles = True Then Kill("ws_temp_dir1.png")
            End If
            If Dir("ws_temp_dir2.png") <> "" Then
                InsertPictureInRange("Shear", "ws_temp_dir2.png", oxl.Range("L" & Format(PNGrow, "0")), False)
                If EraseFiles = True Then Kill("ws_temp_dir2.png")
            End If
            PNGrow = PNGrow + 15
        End If

        If qUsdv > 0 Then
            If nInstr(3) >= 2 Then
                InsertPictureInRange("Shear", "bin_ti_per_height.png", oxl.Range("B" & Format(PNGrow, "0")), False)
            End If
        End If

        ' BinPolarWS shares the row with bin_ti_per_height and is followed by a 24-row gap rather
        ' than 15.
        InsertPictureInRange("Shear", "BinPolarWS.png", oxl.Range("L" & Format(PNGrow, "0")), False)
        PNGrow = PNGrow + 24
        If EraseFiles = True Then Kill("BinPolarWS.png")

        For i = 1 To nInstr(1) - 1
            InsertPictureInRange("Shear", "tube" & Format(i, "0") & ".png", oxl.Range("B" & Format(PNGrow, "0")), False)
            InsertPictureInRange("Shear", "bfl" & Format(i, "0") & ".png", oxl.Range("I" & Format(PNGrow, "0")), False)
            If qUsdv > 0 Then InsertPictureInRange("Shear", "ti_ratio" & Format(i, "0") & ".png", oxl.Range("P" & Format(PNGrow, "0")), False)
            PNGrow = PNGrow + 18

            If EraseFiles = True Then Kill("tube" & Format(i, "0") & ".png")
            If EraseFiles = True Then Kill("bfl" & Format(i, "0") & ".png")
            If qUsdv > 0 Then
                ' PE_Graphs draws ti_ratio files only with two speed SDVs or more, one per non-reference SDV.
                If EraseFiles And Dir("ti_ratio" & Format(i, "0") & ".png") <> "" Then Kill("ti_ratio" & Format(i, "0") & ".png")
            End If
        Next i

        ' In this branch each row holds vanes, SigmaDir and polar_DirSdvRatio for one i.
        If Is_CtrlA_DIRsdv = True And nInstr(2) > 1 Then
            For i = 1 To nInstr(2) - 1
                InsertPictureInRange("Shear", "vanes" & Format(i, "0") & ".png", oxl.Range("B" & Format(PNGrow, "0")), False)
                InsertPictureInRange("Shear", "SigmaDir" & Format(i, "0") & ".png", oxl.Range("I" & Format(PNGrow, "0")), False)
                InsertPictureInRange("Shear", "polar_DirSdvRatio" & Format(i, "0") & ".png", oxl.Range("P" & Format(PNGrow, "0")), False)
                PNGrow = PNGrow + 18

                If EraseFiles = True Then Kill("vanes" & Format(i, "0") & ".png")
                If EraseFiles = True Then Kill("SigmaDir" & Format(i, "0") & ".png")
                If EraseFiles = True Then Kill("polar_DirSdvRatio" & Format(i, "0") & ".png")
            Next i
        Else
            For i = 1 To nInstr(2) - 1
                If ((i - 1) Mod 3) = 0 Then
                    InsertPictureInRange("Shear", "vanes" & Format(i, "0") & ".png", oxl.Range("B" & Format(PNGrow, "0")), False)
                ElseIf ((i - 1) Mod 3) = 1 Then
                    InsertPictureInRange("Shear", "vanes" & Format(i, "0") & ".png", oxl.Range("I" & Format(PNGrow, "0")), False)
                Else
                    InsertPictureInRange("Shear", "vanes" & Format(i, "0") & ".png", oxl.Range("P" & Format(PNGrow, "0")), False)
                    PNGrow = PNGrow + 18
                End If

                If EraseFiles = True Then Kill("vanes" & Format(i, "0") & ".png")
            Next i
        End If

        If IsMe = True Then
            ' These extra 18 rows move past any row the vanes loop left partly filled.
            PNGrow = PNGrow + 18

            ' Places NT + 1 profiles four to a row in B, G, L and Q, with 24 rows between rows;
            ' for example NT = 5 fills one row and puts images 5 and 6 in B and G of the next.
            For i = 1 To NT + 1
                If ((i - 1) Mod 4) = 0 Then
                    InsertPictureInRange("Shear", "NormUprof" & Format(i, "0") & ".png", oxl.Range("B" & Format(PNGrow, "0")), False)
                ElseIf ((i - 1) Mod 4) = 1 Then
                    InsertPictureInRange("Shear", "NormUprof" & Format(i, "0") & ".png", oxl.Range("G" & Format(PNGrow, "0")), False)
                ElseIf ((i - 1) Mod 4) = 2 Then
                    InsertPictureInRange("Shear", "NormUprof" & Format(i, "0") & ".png", oxl.Range("L" & Format(PNGrow, "0")), False)
                Else
                    InsertPictureInRange("Shear", "NormUprof" & Format(i, "0") & ".png", oxl.Range("Q" & Format(PNGrow, "0")), False)
                    PNGrow = PNGrow + 24
                End If

                If EraseFiles = True Then Kill("NormUprof" & Format(i, "0") & ".png")
            Next i
        End If

        ' Reactivating the sheet and selecting A1 returns the view to the top after the
        ' insertions.
        oxl.Worksheets("Shear").Activate()
        oxl.Range("a1").Activate()
    End Sub

    Public Sub CheckRegistration(oxl As Excel.Application)
        Dim i As Integer, im As Integer

        ' Including vbHidden lets Dir find the folder even if it is hidden, so MkDir runs only
        ' when it is truly missing.
        If Dir(Environ("TEMP") & "\WindRose", vbHidden Or vbDirectory) = "" Then
            MkDir(Environ("TEMP") & "\WindRose")
        End If

        ' buyer is cleared first so that a missing code, or an exception from ProgramCode, shows
        ' no registered-user block.
        buyer = ""

        kleidi = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WindRose", "Code", "")

        If kleidi <> "" Then
            Try
                ProgramCode()
            Catch ex As Exception
                buyer = ""
            End Try
        End If

        tempChar = ""
        ' The prompt opens with user and date details only when the stored code yielded a buyer.
        If buyer <> "" Then
            tempChar = "Current Registered User : " & buyer & vbNewLine & vbNewLine &
                    "License acquired at : " & Format(LicenceDate, "Long Date") & vbNewLine & vbNewLine &
                    "Current WindRose" & vbNewLine &
                    "version released at : " & Format(VersionDate, "Long Date") & vbNewLine & vbNewLine & vbNewLine & vbNewLine
        End If

        kleidi = InputBox(tempChar & "Enter Registration Code : ", "WindRose Registration")
        ' A blank entry or Cancel leaves the stored code untouched.
        If kleidi = "" Then Exit Sub
        ' A fixed phrase sets IsCodeWanted instead of being treated as a licence code.
        IsCodeWanted = IIf(kleidi = "δώσε κωδικό", True, False)

        ' demo and demo_corr start True, so the entry counts as valid only if ProgramCode sets
        ' demo to False.
        demo = True
        demo_corr = True
        ProgramCode()

        ' After the phrase path, the flag is reset and nothing is written to the registry.
        If IsCodeWanted = True Then
            IsCodeWanted = False
            Exit Sub
        End If

        If demo = False Then
            ' The value is written and then read back, and success is reported only if the two
            ' match.
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WindRose", "Code", kleidi, Microsoft.Win32.RegistryValueKind.String)
            tempChar = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WindRose", "Code", "")

            If tempChar = kleidi Then
                MsgBox("WindRose code successfully created !", MsgBoxStyle.Information, "WindRose - Registration")
            Else
                MsgBox("Failed to install the code !", MsgBoxStyle.Critical, "WindRose - Registration")
            End If
        Else
            MsgBox("Invalid code." & vbNewLine & vbNewLine & "You may continue using the DEMO version limited to analysis of 1 month data", MsgBoxStyle.Exclamation, "Registration failed")
        End If

        ' kleidi is cleared once the outcome has been handled.
        kleidi = ""
    End Sub

End Module
