''' <summary>J3 to J5: the ribbon as Office asks Connect for it.</summary>
Public Class RibbonTests
    ''' <summary>
    ''' xUnit creates a new instance per test, so each test gets a fresh add-in and, through the
    ''' constructor, a cleared registry.
    ''' </summary>
    Private ReadOnly addin As New Connect()

    Public Sub New()
        Host.ClearRegistry()
    End Sub

    <Fact>
    Public Sub TabOnlyForTheExplorer()
        Dim ui As XElement = XElement.Parse(addin.GetCustomUI("Microsoft.Outlook.Explorer"))
        ' Pairs each element's id with its onAction, in document order.
        Dim actions As String() = ui.Descendants().Where(Function(e) e.Attribute("onAction") IsNot Nothing).Select(Function(e) e.Attribute("id").Value & "=" & e.Attribute("onAction").Value).ToArray()
        Assert.Equal({"ButtonTransfer=ArchivTransfer", "ButtonAutoTransfer=AutoTransfer", "ButtonIntray=IntrayTransfer", "ButtonSearch=StartSearch", "ButtonCfg=ShowConfigDlg"}, actions)
        ' Any other ribbon type gets an empty string.
        Assert.Equal("", addin.GetCustomUI("Microsoft.Outlook.Mail.Read"))
    End Sub

    <Fact>
    Public Sub LabelsFromTheClientsLanguage()
        ' The client's language preference, "de" here, selects German texts.
        Registry.SetValue(Host.Prefs, "language", "de")
        Assert.Equal("Ablage", addin.GetLabel(New RibbonControl("ButtonTransfer")))
        Assert.Equal("OBSALIN Suche", addin.GetScreentip(New RibbonControl("ButtonSearch")))
        Registry.SetValue(Host.Prefs, "language", "fr")
        ' A language without its own texts, "fr" here, falls back to English.
        Assert.Equal("Repository", addin.GetLabel(New RibbonControl("ButtonTransfer")))
        Assert.Equal("File to OBSALIN Mailbox", addin.GetScreentip(New RibbonControl("ButtonIntray")))
        Host.ClearRegistry()
        ' With no preference at all, the texts are English too.
        Assert.Equal("Auto Transfer", addin.GetLabel(New RibbonControl("ButtonAutoTransfer")))
        ' A separator has no label and gets an empty string.
        Assert.Equal("", addin.GetLabel(New RibbonControl("mySeparator1")))
    End Sub

    <Fact>
    Public Sub ButtonsShowUnlessSwitchedOff()
        ' Defaults with an empty registry: archive shown, intray and its separator hidden.
        Assert.True(addin.IsVisibleArchiveBtn(Nothing))
        Assert.False(addin.IsVisibleIntrayBtn(Nothing))
        Assert.False(addin.IsVisibleSep3(Nothing))
        ' Switches are strings, "1" to show and "0" to hide.
        Registry.SetValue(Host.Macros, "IsVisibleIntrayBtn", "1")
        Registry.SetValue(Host.Macros, "IsVisibleConfigBtn", "0")
        Assert.True(addin.IsVisibleIntrayBtn(Nothing))
        Assert.False(addin.IsVisibleConfigBtn(Nothing))
        ' Sep3 follows the intray button and Sep4 the config button.
        Assert.True(addin.IsVisibleSep3(Nothing))
        Assert.False(addin.IsVisibleSep4(Nothing))
        Registry.SetValue(Host.Macros, "IsVisibleArchiveBtn", "0")
        Assert.False(addin.IsVisibleArchiveBtn(Nothing))
        ' Sep1 follows the archive button, while Sep2 stays shown.
        Assert.False(addin.IsVisibleSep1(Nothing))
        Assert.True(addin.IsVisibleSep2(Nothing))
    End Sub
End Class
