Imports AddinExpress.MSO
Imports Microsoft.Win32
Imports Excel = Microsoft.Office.Interop.Excel

' Test helper: does the example host's part. It starts the Excel stand-in with a workbook, loads
' the add-in into it as Excel's loader would, and finds the ribbon's controls by caption.
Public Class Host
    Public Shared ReadOnly Bin As String = IO.Path.GetDirectoryName(GetType(Host).Assembly.Location)
    Public ReadOnly App As New Excel.Application()
    Public ReadOnly Addin As New WindRose.AddinModule()

    Public Sub New(Optional workbook As String = Nothing, Optional registryCode As String = Nothing)
        Registry.CurrentUser.DeleteSubKeyTree("Software\WindRose", False)
        If registryCode IsNot Nothing Then
            Registry.SetValue("HKEY_CURRENT_USER\Software\WindRose", "Code", registryCode)
        End If
        ' The code looks for its native library in %APPDATA%\WindRose, where the set-up puts it.
        Dim appData = IO.Path.Combine(Environ("APPDATA"), "WindRose")
        IO.Directory.CreateDirectory(appData)
        IO.File.Copy(IO.Path.Combine(Bin, "WindRose2.dll"), IO.Path.Combine(appData, "WindRose2.dll"), True)
        If workbook Is Nothing Then App.Workbooks.Add() Else App.Workbooks.Open(workbook)
        Addin.Connect(App)
    End Sub

    Public Function Control(caption As String) As ADXRibbonControl
        Return Addin.GetContainer().Components.OfType(Of ADXRibbonControl)().First(Function(c) c.Caption IsNot Nothing AndAlso c.Caption.StartsWith(caption))
    End Function

    Public Sub Click(caption As String)
        CType(Control(caption), ADXRibbonButton).PerformClick()
    End Sub
End Class
