' Does Outlook's part for ZalteVex with the in-memory Outlook of stubs/: makes a mail for each mail
' file, loads the add-in as Outlook does, calls its ribbon callbacks by the names in its XML, then
' prints every folder and shuts the add-in down.
'
' usage: ZalteVex.Example <command> [--text "..."] <mail file>...
'   ribbon | archive | intray | autotransfer | search | config | send | move <folder>
' A mail file: "Subject: ..." first, any "Attachment: <path>" lines, an empty line, the body.

''' <summary>The ribbon control that Office hands to each callback.</summary>
Public Class RibbonControl
    Implements IRibbonControl
    Public ReadOnly Property Id As String Implements IRibbonControl.Id
    Public Sub New(ByVal id As String)
        Me.Id = id
    End Sub
End Class

Module Program

    Private ReadOnly Buttons As New Dictionary(Of String, String) From {
        {"archive", "ButtonTransfer"}, {"intray", "ButtonIntray"}, {"autotransfer", "ButtonAutoTransfer"},
        {"search", "ButtonSearch"}, {"config", "ButtonCfg"}}

    Function Main(ByVal args As String()) As Integer
        Dim rest As New List(Of String)(args.Skip(1))
        Dim command As String = If(args.Length > 0, args(0), "")
        If command <> "ribbon" AndAlso command <> "send" AndAlso command <> "move" AndAlso Not Buttons.ContainsKey(command) Then
            Console.Error.WriteLine("usage: ZalteVex.Example ribbon|archive|intray|autotransfer|search|config|send|move <folder> [--text ""...""] <mail file>...")
            Return 2
        End If
        Dim app As New Outlook.Application()
        Dim store As Outlook.Folder = app.GetNamespace("MAPI").Folders("Mailbox")
        Dim text As String = ""
        Dim at As Integer = rest.IndexOf("--text")
        If at >= 0 Then
            text = rest(at + 1)
            rest.RemoveRange(at, 2)
        End If
        Dim target As Outlook.Folder = Nothing
        If command = "move" Then
            target = If(store.Folders.Cast(Of Outlook.Folder)().FirstOrDefault(Function(f) f.Name = rest(0)), store.Folders.Add(rest(0)))
            rest.RemoveAt(0)
        End If
        Dim mails As List(Of Outlook.MailItem) = rest.Select(Function(file) ReadMail(app, file)).ToList()

        ' Outlook loads the registered DLL, creates the class of the ProgId and connects it.
        Reflection.Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ZalteVex.dll"))
        Dim addin As Object = CreateObject("ZalteVex.Connect")
        Dim custom As Array = New Object() {}
        DirectCast(addin, IDTExtensibility2).OnConnection(app, ext_ConnectMode.ext_cm_Startup, Nothing, custom)
        Threading.Thread.Sleep(1500)
        ' A notice of the start-up (Debug=1) holds startfinished until it is answered.
        If Windows.Forms.Application.OpenForms.Count > 0 Then
            Do While Windows.Forms.Application.OpenForms.Count > 0
                Threading.Thread.Sleep(100)
            Loop
            Threading.Thread.Sleep(1500)
        End If
        Dim ui As XElement = XElement.Parse(DirectCast(addin, IRibbonExtensibility).GetCustomUI("Microsoft.Outlook.Explorer"))

        Select Case command
            Case "ribbon"
                For Each element As XElement In ui.Descendants().Where(Function(e) e.Attribute("id") IsNot Nothing AndAlso e.Name.LocalName <> "tab")
                    Console.WriteLine(element.Name.LocalName & " " & element.Attribute("id").Value)
                    For Each member As String In {"getLabel", "getScreentip", "getVisible", "getImage"}
                        If element.Attribute(member) Is Nothing Then Continue For
                        Dim result As String
                        Try
                            result = """" & CStr(CallBack(addin, element, member)) & """"
                        Catch ex As Exception
                            result = "error: " & ex.GetBaseException().Message
                        End Try
                        Console.WriteLine("  " & member & " = " & result)
                    Next
                Next
            Case "send"
                mails.ForEach(Sub(mail) mail.Send())
            Case "move"
                mails.ForEach(Sub(mail) mail.Move(target))
            Case Else
                Dim explorer As Outlook.Explorer = app.ActiveExplorer()
                Dim inbox As Outlook.Folder = app.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
                mails.ForEach(Sub(mail) explorer.AddToSelection(mail.Move(inbox)))
                explorer.SelectedText = text
                CallBack(addin, ui.Descendants().First(Function(e) CStr(e.Attribute("id")) = Buttons(command)), "onAction")
        End Select

        PrintFolders(store, "")
        DirectCast(addin, IDTExtensibility2).OnBeginShutdown(custom)
        DirectCast(addin, IDTExtensibility2).OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, custom)
        Return 0
    End Function

    ''' <summary>Calls the add-in's member that the XML names for the callback, as Office does.</summary>
    Private Function CallBack(ByVal addin As Object, ByVal element As XElement, ByVal name As String) As Object
        Return CallByName(addin, element.Attribute(name).Value, CallType.Method, New RibbonControl(element.Attribute("id").Value))
    End Function

    Private Function ReadMail(ByVal app As Outlook.Application, ByVal file As String) As Outlook.MailItem
        Dim mail As Outlook.MailItem = app.CreateItem(Outlook.OlItemType.olMailItem)
        Dim lines As String() = System.IO.File.ReadAllLines(file)
        Dim i As Integer = 0
        While i < lines.Length AndAlso lines(i) <> ""
            If lines(i).StartsWith("Subject: ") Then mail.Subject = lines(i).Substring(9)
            If lines(i).StartsWith("Attachment: ") Then mail.Attachments.Add(lines(i).Substring(12))
            i += 1
        End While
        mail.Body = String.Join(vbCrLf, lines.Skip(i + 1))
        Return mail
    End Function

    Private Sub PrintFolders(ByVal folder As Outlook.Folder, ByVal path As String)
        path &= "\" & folder.Name
        Console.WriteLine(path & ": " & folder.Items.Count & " item(s)")
        For Each item As Outlook.MailItem In folder.Items
            Console.WriteLine("  " & item.Subject)
        Next
        For Each child As Outlook.Folder In folder.Folders
            PrintFolders(child, path)
        Next
    End Sub

End Module
