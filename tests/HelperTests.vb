''' <summary>J13: Connect's public helper calls.</summary>
Public Class HelperTests
    ''' <summary>
    ''' A Connect that is never connected to an application; its helpers are called directly.
    ''' </summary>
    Private ReadOnly addin As New Connect()

    <Fact>
    Public Sub IniRegistryAndLogHelpers()
        Host.ClearRegistry()
        Dim ini As String = Path.Combine(Path.GetTempPath(), "ZalteVexHelper.ini")
        ' The file holds a key with spaces around "=", a literal backslash-n and an empty value.
        File.WriteAllText(ini, "[english]" & vbLf & "Saved = Saved %s items\nDone" & vbLf & "Empty=" & vbLf)
        ' Section and key match regardless of case, spaces around "=" are trimmed, and the literal
        ' \n becomes a line break.
        Assert.Equal("Saved %s items" & vbCrLf & "Done", addin.OBSALINGetIniEntry(ini, "ENGLISH", "SAVED", "x"))
        ' An empty value yields the given default.
        Assert.Equal("fallback", addin.OBSALINGetIniEntry(ini, "ENGLISH", "Empty", "fallback"))
        Assert.Equal("Saved 3 items" & vbCrLf & "Done", addin.OBSALINGetIniEntry1(ini, "ENGLISH", "Saved", "", "3"))
        Assert.Equal("Saved 3 items" & vbCrLf & "Done", addin.OBSALINGetIniEntry1W(ini, "english", "saved", "", "3"))
        ' A missing section falls back to the default, which is still formatted with the argument.
        Assert.Equal("Missing 3", addin.OBSALINGetIniEntry1W(ini, "GERMAN", "Saved", "Missing %s", "3"))

        ' With the registry cleared, the language defaults to GERMAN.
        Assert.Equal("GERMAN", addin.ObsalinGetMacroLanguage())
        Registry.SetValue(Host.Macros, "Language", "ENGLISH")
        Assert.Equal("ENGLISH", addin.ObsalinGetMacroLanguage())
        Assert.Equal("ENGLISH", addin.ObsalinReadRegistry(&H80000001, "Software\OBSALIN Digital\Macros", "Language"))
        Assert.Equal("NoRegistryEntry", addin.ObsalinReadRegistry(&H80000001, "Software\OBSALIN Digital\Macros", "Missing"))
        Assert.Equal("NoRegistryEntry", addin.ObsalinReadRegistry(&H80000003, "Software\OBSALIN Digital\Macros", "Language"))

        addin.WriteLogfile("first")
        addin.WriteLogfile("second")
        ' Only the last line remains, so each WriteLogfile call replaces the file's content.
        Assert.Equal("second" & Environment.NewLine, File.ReadAllText(Path.Combine(Path.GetTempPath(), "ZalteVex.log")))
    End Sub
End Class
