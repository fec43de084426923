''' <summary>J7 to J12, and the mistakes that the filing code checks.</summary>
Public Class FilingTests
    ''' <summary>
    ''' Written anew in the constructor, which xUnit runs for each test;
    ''' ReplyThatIsNotOkIsShownAndEndsTheTransfer also uses this file's path as the client's
    ''' repository.
    ''' </summary>
    Private ReadOnly attachment As String = Path.Combine(Path.GetTempPath(), "notes.txt")

    Public Sub New()
        File.WriteAllText(attachment, "attached text")
    End Sub

    ''' <summary>
    ''' Each row runs one transfer button on two mails, the first with an attachment: flag "8"
    ''' leaves the Inbox empty after filing, while "0" leaves both mails there with "[A]" in front
    ''' of the subject, and saveAsEml picks the .msg or the converted .eml item file.
    ''' </summary>
    <Theory>
    <InlineData("ArchivTransfer", "archive", "0", "0")>
    <InlineData("IntrayTransfer", "intray", "8", "0")>
    <InlineData("AutoTransfer", "autosave", "8", "1")>
    Public Sub TransferFilesEachSelectedItem(ByVal button As String, ByVal mode As String, ByVal flag As String, ByVal saveAsEml As String)
        Using host As New Host(flag, "[A]")
            Registry.SetValue(Host.Macros, "Outlook_SaveAsEml", saveAsEml)
            host.Connect()
            host.Mail("Offer", attachment)
            host.Mail("Invoice")
            CallByName(host.Addin, button, CallType.Method, New RibbonControl("button"))

            ' filed(0) holds Offer, whose attachment comes out as ObsalinMailAttachment_1.dat with
            ' the content and a .json naming notes.txt; filed(1), Invoice, has no attachment file.
            Dim filed As String() = host.Filed(mode)
            Assert.Equal(2, filed.Length)
            Dim item As String = Path.Combine(filed(0), If(saveAsEml = "1", "OutlookItem.eml", "OutlookItem.msg"))
            Assert.Contains("Subject: Offer", File.ReadAllText(item))
            If saveAsEml = "1" Then Assert.Contains("Content-Type: text/plain", File.ReadAllText(item))
            Assert.Equal("attached text", File.ReadAllText(Path.Combine(filed(0), "ObsalinMailAttachment_1.dat")))
            Assert.Contains("""fileName"": ""notes.txt""", File.ReadAllText(Path.Combine(filed(0), "ObsalinMailAttachment_1.json")))
            Assert.False(File.Exists(Path.Combine(filed(1), "ObsalinMailAttachment_1.dat")))
            Dim subjects As String() = host.Folder("Inbox").Items.Cast(Of Outlook.MailItem)().Select(Function(m) m.Subject).ToArray()
            Assert.Equal(If(flag = "8", {}, {"[A] Offer", "[A] Invoice"}), subjects)
            Assert.True(host.Served("activate: Inbox - Mailbox - Outlook | outlook | " & mode))
        End Using
    End Sub

    ''' <summary>
    ''' A 150-character reading pane selection is cut to its first 100 characters as the term; a
    ''' one-character selection gives an empty term instead, and with Offer and Invoice selected,
    ''' the EntryID of Offer, the first, is sent.
    ''' </summary>
    <Fact>
    Public Sub SearchTakesTheReadingPaneTextAndTheFirstEntryID()
        Using host As New Host()
            host.Connect()
            Dim first As Outlook.MailItem = host.Mail("Offer")
            host.App.ActiveExplorer().SelectedText = New String("x"c, 150)
            host.Addin.StartSearch(New RibbonControl("ButtonSearch"))
            Assert.True(host.Served("search """ & New String("x"c, 100) & """: "))
            host.Mail("Invoice")
            host.App.ActiveExplorer().SelectedText = "x"
            host.Addin.StartSearch(New RibbonControl("ButtonSearch"))
            Assert.True(host.Served("search """" with EntryID " & first.EntryID & ": "))
        End Using
    End Sub

    ''' <summary>
    ''' Flag "72" in the configuration reply sets Outlook_SaveSentMail to "1" and leaves the filed
    ''' mail with no Parent folder; once flag "0" is read through the dialog button, the setting
    ''' drops to "0" and the next filed mail gets "[P]" in front of its subject.
    ''' </summary>
    <Fact>
    Public Sub ConfigurationIsShownAndReadBeforeTheNextTransfer()
        Using host As New Host("72", "[P]")
            host.Connect()
            host.Addin.ShowConfigDlg(New RibbonControl("ButtonCfg"))
            Assert.True(host.Served("configuration: opens the configuration dialog"))
            Dim first As Outlook.MailItem = host.Mail("Offer")
            host.Addin.ArchivTransfer(New RibbonControl("ButtonTransfer"))
            Assert.Equal("1", Registry.GetValue(Host.Macros, "Outlook_SaveSentMail", ""))
            Assert.Null(first.Parent)

            host.Client.Flag = "0"
            host.Addin.ShowConfigDlg(New RibbonControl("ButtonCfg"))
            ' The stub's selection still holds Offer after it left its folder, so the selection is
            ' cleared and the second transfer takes only Invoice.
            host.App.ActiveExplorer().ClearSelection()
            Dim second As Outlook.MailItem = host.Mail("Invoice")
            host.Addin.ArchivTransfer(New RibbonControl("ButtonTransfer"))
            Assert.Equal("0", Registry.GetValue(Host.Macros, "Outlook_SaveSentMail", ""))
            Assert.Equal("[P] Invoice", second.Subject)
        End Using
    End Sub

    <Fact>
    Public Sub SentMailIsFiledFromSentItemsAndAdditionalFolders()
        Using host As New Host("64", "[S]")
            host.App.GetNamespace("MAPI").Folders("Mailbox").Folders.Add("Sent Archive")
            Registry.SetValue(Host.Macros, "Outlook_SaveSentMail", "1")
            Registry.SetValue(Host.Macros, "AdditionalSentMail_FolderPath", "\\Mailbox\Sent Archive")
            host.Connect()
            ' Send files through Sent Items and Move through the added folder; the client logs
            ' each as "(folderSentMail), item 1 of 1" from the folder, position and count
            ' parameters, and both land under autosave.
            host.NewMail("Offer").Send()
            host.NewMail("Invoice").Move(host.Folder("Sent Archive"))
            Assert.Equal(2, host.Filed("autosave").Length)
            Assert.Equal(2, host.Log.ToString().Split(ChrW(10)).Count(Function(line) line.Contains("(folderSentMail), item 1 of 1")))
            Assert.True(host.Served("activate: Inbox - Mailbox - Outlook | outlook | autosavesentmail"))

            Registry.SetValue(Host.Macros, "Outlook_SaveSentMail", "0")
            ' With Outlook_SaveSentMail back at "0" the sent mail is not filed, so the count stays
            ' at 2.
            host.NewMail("Reminder").Send()
            Assert.Equal(2, host.Filed("autosave").Length)

            ' The first ping gets no answer within its 20 s; No on the busy prompt goes on with the filing.
            Registry.SetValue(Host.Macros, "Outlook_SaveSentMail", "1")
            ' Port 0 lets the system pick a free port; this listener takes the first connection
            ' and never answers it, and as soon as it has that connection the port in the
            ' preferences goes back to the real client, so later requests reach the client.
            Dim held As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            held.Start()
            Registry.SetValue(Host.Prefs, "socketserverport", CStr(CType(held.LocalEndpoint, Net.IPEndPoint).Port))
            Dim ping As Threading.Tasks.Task(Of Net.Sockets.TcpClient) = Threading.Tasks.Task.Run(
                Function()
                    Dim first As Net.Sockets.TcpClient = held.AcceptTcpClient()
                    Registry.SetValue(Host.Prefs, "socketserverport", CStr(host.Client.Port))
                    Return first
                End Function)
            host.Dialogs.Answer = "No"
            Dim late As Outlook.MailItem = host.NewMail("Late")
            late.Send()
            ping.Result.Close()
            held.Stop()
            Assert.Contains("The OBSALIN client is busy", host.Dialogs.Shown)
            Assert.Equal(3, host.Filed("autosave").Length)
            Assert.Equal("[S] Late", late.Subject)
        End Using
    End Sub

    <Theory>
    <InlineData("", "Please activate the OBSALIN HTTP Automation Interface")>
    <InlineData("0", "Please start the Java Client")>
    <InlineData("nothing answers", "Please start the Java Client")>
    Public Sub TransferStopsWhenTheClientCannotBeReached(ByVal port As String, ByVal message As String)
        Using host As New Host()
            host.Connect()
            host.Mail("Offer")
            Registry.SetValue(Host.Prefs, "socketserverport", If(port = "nothing answers", CStr(Host.FreePort()), port))
            host.Addin.ArchivTransfer(New RibbonControl("ButtonTransfer"))
            Assert.Contains(message, host.Dialogs.Shown)
            Assert.Empty(host.Filed("archive"))
        End Using
    End Sub

    <Fact>
    Public Sub ReplyThatIsNotOkIsShownAndEndsTheTransfer()
        Using host As New Host()
            host.Client.Repository = attachment
            host.Connect()
            host.Mail("Offer")
            host.Mail("Invoice")
            host.Addin.ArchivTransfer(New RibbonControl("ButtonTransfer"))
            Assert.Contains("Error filing to the archive, return value = ERROR|cannot file into the repository", host.Dialogs.Shown)
            Assert.Equal(1, host.Log.ToString().Split(ChrW(10)).Count(Function(line) line.StartsWith("archive: cannot file")))
        End Using
    End Sub

    <Fact>
    Public Sub TransferEndsWhenTheUserStopsWaitingForTheFiling()
        Using host As New Host()
            host.Connect()
            host.Mail("Offer")
            host.Addin.ArchivTransfer(New RibbonControl("ButtonTransfer"))
            ' After one normal transfer, the port moves to a listener that accepts but never
            ' replies, so the next filing gets no answer; with HttpWaitTime "1" and No on the
            ' prompt, the message "E-mail filing has not finished" is shown.
            Dim silent As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            silent.Start()
            Registry.SetValue(Host.Prefs, "socketserverport", CStr(CType(silent.LocalEndpoint, Net.IPEndPoint).Port))
            Registry.SetValue(Host.Macros, "HttpWaitTime", "1")
            host.Dialogs.Answer = "No"
            host.Addin.ArchivTransfer(New RibbonControl("ButtonTransfer"))
            silent.Stop()
            Assert.Contains("E-mail filing has not finished", host.Dialogs.Shown)
        End Using
    End Sub

    <Fact>
    Public Sub SelectionChecks()
        Using host As New Host("0", "[A]")
            host.Connect()
            ' 201 selected mails exceed the 200 that the message names, and nothing is filed.
            For i As Integer = 1 To 201
                host.Mail("Mail " & i)
            Next
            host.Addin.ArchivTransfer(New RibbonControl("ButtonTransfer"))
            Assert.Contains("(200)", host.Dialogs.Shown)
            Assert.Contains(" 201", host.Dialogs.Shown)
            Assert.Empty(host.Filed("archive"))

            host.App.ActiveExplorer().ClearSelection()
            host.Addin.ArchivTransfer(New RibbonControl("ButtonTransfer"))
            ' With Outlook_DoNotSavePrefixMails "1", "[A] Offer" already carries the prefix and is
            ' passed over, and the Inbox folder in the selection draws the 'Folder' message, so
            ' only Invoice is filed.
            Registry.SetValue(Host.Macros, "Outlook_DoNotSavePrefixMails", "1")
            host.Mail("[A] Offer")
            host.App.ActiveExplorer().AddToSelection(host.Folder("Inbox"))
            host.Mail("Invoice")
            host.Addin.ArchivTransfer(New RibbonControl("ButtonTransfer"))
            Assert.Contains("Archive Transfer: The transfer of the document 'Folder' will not supported", host.Dialogs.Shown)
            Assert.Single(host.Filed("archive"))
            Assert.Contains("Subject: Invoice", File.ReadAllText(Path.Combine(host.Filed("archive")(0), "OutlookItem.msg")))
        End Using
    End Sub
End Class
