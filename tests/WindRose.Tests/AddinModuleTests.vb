Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Checks what loading the add-in into a fresh Host does to the ribbon captions, the per-user
''' WindRose registry key and the shared WindRose.GR flag, and that "Results in" toggles all three
''' together. Host's constructor deletes that key first, so each test starts with no stored
''' language.
''' </summary>
Public Class AddinModuleTests

    <Fact>
    Public Sub LoadShowsVersionWritesLanguageAndHidesInternalGroups()
        Dim h As New Host()
        Assert.Equal("WindRose components  (ver.4.42 - " & If(Environment.Is64BitProcess, "64", "32") & "bit)", h.Control("WindRose components").Caption)
        ' The -1 default comes back only when the value is missing, so 0 shows that loading wrote
        ' it.
        Assert.Equal(0, Registry.GetValue("HKEY_CURRENT_USER\Software\WindRose", "GreekLanguage", -1))
        Assert.Equal("Results in english", h.Control("Results in").Caption)
        Assert.False(WindRose.GR)
        ' Host is given no registry code here, and both groups stay hidden.
        Assert.False(h.Control("RSD Verification").Visible)
        Assert.False(h.Control("cFP & cRIO Analysis").Visible)
    End Sub

    <Fact>
    Public Sub ResultsInTogglesTheLanguage()
        Dim h As New Host()
        Using d As New Dialogs()
            h.Click("Results in")
            Assert.Equal(1, Registry.GetValue("HKEY_CURRENT_USER\Software\WindRose", "GreekLanguage", -1))
            Assert.Equal("Results in greek", h.Control("Results in").Caption)
            Assert.True(WindRose.GR)
            h.Click("Results in")
            Assert.Equal(0, Registry.GetValue("HKEY_CURRENT_USER\Software\WindRose", "GreekLanguage", -1))
            Assert.Equal("Results in english", h.Control("Results in").Caption)
            Assert.False(WindRose.GR)
            Assert.Equal(2, d.Seen.Count)
        End Using
    End Sub
End Class
