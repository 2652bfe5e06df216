Imports Microsoft.Win32
Imports Xunit

Public Class RegistrationTests
    Private Const Key As String = "HKEY_CURRENT_USER\Software\WindRose"

    <Fact>
    Public Sub UnlicensedCodeIsRefusedAndNotStored()
        Dim h As New Host()
        Using d As New Dialogs("Someone <12345678901234567890>")
            h.Click("Enter Registration Code")
            Assert.Equal("Enter Registration Code : ", d.Seen(0))
            Assert.StartsWith("Necessary registry key (VD1) is missing!", d.Seen(1))
            Assert.StartsWith("Invalid code.", d.Seen(2))
            Assert.Contains("DEMO version limited to analysis of 1 month data", d.Seen(2))
        End Using
        Assert.Null(Registry.GetValue(Key, "Code", Nothing))
        Assert.True(WindRose.demo)
        Assert.True(WindRose.demo_corr)
    End Sub

    <Fact>
    Public Sub EmptyAnswerChangesNothingAndMalformedStoredCodeShowsNoRegistration()
        Dim h As New Host(registryCode:="Someone 1234567890")
        Using d As New Dialogs("")
            h.Click("Enter Registration Code")
            Assert.Equal(1, d.Seen.Count)
            Assert.Equal("Enter Registration Code : ", d.Seen(0))
        End Using
        Assert.Equal("Someone 1234567890", Registry.GetValue(Key, "Code", Nothing))
    End Sub

    <Fact>
    Public Sub MissingNativeLibraryKeepsDemo()
        Dim h As New Host()
        IO.File.Delete(IO.Path.Combine(Environ("APPDATA"), "WindRose", "WindRose2.dll"))
        Using d As New Dialogs("Someone <12345678901234567890>")
            h.Click("Enter Registration Code")
            Assert.StartsWith("A critical file is missing (WindRose2.dll)", d.Seen(1))
            Assert.StartsWith("Invalid code.", d.Seen(2))
        End Using
        Assert.True(WindRose.demo)
    End Sub
End Class
