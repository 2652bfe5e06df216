' Optionally records which WaSP tab file should be adjusted, then offers two helpers that move the
' current drive and directory into a WindRose folder. The adjustment runs only when a registry
' value is 1 and the buyer matches. The chosen path is written to WaspTabAdj.txt in WrkDir, and
' zz(16) is set to 1.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports System.Int32
Imports System.Math
Imports Excel = Microsoft.Office.Interop.Excel

Partial Module Correlate

    '  =========================
    Sub WaspTabAdjustment()
        '  =========================
        tempVar1 = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WindRose", "WaspTabAdjustment", 0)
        ' A missing registry value reads as 0, which skips the prompt.
        If tempVar1 = 1 And buyer = "jsmith" Then
            tempChar1 = InputBox("Target's site WaSP TAB file to adjust, according to Ref.time-series long-term variation:", "", "Wasp.tab")
            ' Cancelling the InputBox also returns "", so the early exit covers it.
            If tempChar1 = "" Then MsgBox("Continuing WITHOUT any WaSP.tab adjustment...") : Exit Sub
            If Dir(tempChar1) <> "" Then
                FileOpen(3, WrkDir & "WaspTabAdj.txt", OpenMode.Output)
                ' Writes the length, then the quoted path, for example 8,"C:\a.tab".
                WriteLine(3, Len(tempChar1), tempChar1)
                FileClose(3)
                zz(16) = 1
            Else
                MsgBox("File: " & tempChar1 & " does NOT exist !" & vbCrLf & vbCrLf & _
                "Continuing WITHOUT any WaSP.tab adjustment...", vbCritical)
            End If
        End If
    End Sub

    '  =============================
    Sub PathChangeToAppData()
        '  =============================
        Dim PathChangeTemp As String = Environ("APPDATA") & "\WindRose"
        ' ChDir does not switch drives, so the drive letter is taken from the first character and
        ' set first.
        ChDrive(Left(PathChangeTemp, 1))
        ChDir(PathChangeTemp)
    End Sub

    '  =============================
    Sub PathChangeToWrkDir()
        '  =============================
        Dim PathChangeTemp As String = Environ("TEMP") & "\WindRose"
        ChDrive(Left(PathChangeTemp, 1))
        ChDir(PathChangeTemp)
    End Sub

End Module
