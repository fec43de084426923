' Builds a fresh test environment per Host: it clears the add-in's and the client's registry
' trees, creates an archive client on a free loopback port with its own temp repository, and
' starts it unless asked not to. Connect wires the add-in to the in-memory application; Mail,
' NewMail, Filed and Served create input and observe the client's repository and log. Dispose
' undoes only what was started or connected. Dialogs runs a background thread that records and
' answers every message box. Tests run one at a time because they all share the current-user
' registry, temp files and the process's open forms.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The in-memory Outlook with ZalteVex connected as Outlook connects it, and the archive client
''' stand-in on a free port with a fresh repository. Each host starts from an empty registry.
''' </summary>
Public Class Host
    Implements IDisposable

    ''' <summary>
    ''' Full root-qualified path, as Registry.SetValue needs; tests write the add-in's Language and
    ''' IsVisible switches here.
    ''' </summary>
    Public Const Macros As String = "HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros"
    Public Const Prefs As String = "HKEY_CURRENT_USER\" & ArchiveClient.Client.PrefsKey
    Public ReadOnly App As New Outlook.Application()
    Public ReadOnly Addin As New Connect()
    ''' <summary>
    ''' The client writes its log into this writer, and Served polls it.
    ''' </summary>
    Public ReadOnly Log As New StringWriter()
    Public ReadOnly Client As ArchiveClient.Client
    Public ReadOnly Dialogs As New Dialogs()
    ''' <summary>
    ''' Kept in a field so OnConnection and OnDisconnection get the same empty array.
    ''' </summary>
    Private custom As Array = New Object() {}
    ''' <summary>
    ''' Record what Dispose must undo, so a host that never connected or started skips those calls.
    ''' </summary>
    Private started, connected As Boolean

    Public Sub New(Optional ByVal flag As String = "0", Optional ByVal prefix As String = "", Optional ByVal startClient As Boolean = True)
        ' Cleared first so settings from an earlier test never leak into this one.
        ClearRegistry()
        ' Format "N" gives 32 hex digits with no dashes, so each host gets its own repository
        ' folder.
        Dim repository As String = Path.Combine(Path.GetTempPath(), "ZalteVexTests", Guid.NewGuid().ToString("N"))
        Client = New ArchiveClient.Client With {.Port = FreePort(), .Repository = repository, .Flag = flag, .Prefix = prefix, .Log = Log}
        If startClient Then Client.Start()
        ' Dispose stops the client only if this constructor started it.
        started = startClient
    End Sub

    Public Shared Sub ClearRegistry()
        ' False means a missing tree is not an error, so clearing an already empty registry works.
        Registry.CurrentUser.DeleteSubKeyTree("Software\OBSALIN Digital", False)
        ' The ribbon tests rely on this removing a language written through Prefs.
        Registry.CurrentUser.DeleteSubKeyTree("Software\JavaSoft\Prefs\obsalin digital office", False)
    End Sub

    Public Shared Function FreePort() As Integer
        ' Port 0 lets the system pick any free port on loopback; it is read back, then the
        ' listener is released for the client.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
    End Function

    ''' <summary>Connects the add-in and waits for its start-up, 500 ms later.</summary>
    Public Sub Connect()
        Addin.OnConnection(App, ext_ConnectMode.ext_cm_Startup, Nothing, custom)
        connected = True
        ' 1200 ms leaves margin over the 500 ms start-up delay.
        Threading.Thread.Sleep(1200)
    End Sub

    Public Function Folder(ByVal name As String) As Outlook.Folder
        Return App.GetNamespace("MAPI").Folders("Mailbox").Folders(name)
    End Function

    ''' <summary>A mail in the Inbox, selected in the explorer.</summary>
    Public Function Mail(ByVal subject As String, Optional ByVal attachment As String = Nothing) As Outlook.MailItem
        Dim item As Outlook.MailItem = NewMail(subject, attachment)
        item.Move(Folder("Inbox"))
        ' AddToSelection adds to the current selection, so several Mail calls build a
        ' multi-selection.
        App.ActiveExplorer().AddToSelection(item)
        Return item
    End Function

    Public Function NewMail(ByVal subject As String, Optional ByVal attachment As String = Nothing) As Outlook.MailItem
        NewMail = App.CreateItem(Outlook.OlItemType.olMailItem)
        NewMail.Subject = subject
        NewMail.Body = "Body of " & subject
        ' The attachment is a file path; Nothing leaves the mail without one.
        If attachment IsNot Nothing Then NewMail.Attachments.Add(attachment)
    End Function

    ''' <summary>The folders the client filed into under that mode, in order.</summary>
    Public Function Filed(ByVal mode As String) As String()
        Dim folder As String = Path.Combine(Client.Repository, mode)
        ' A mode folder that does not exist yields an empty array instead of an exception; the
        ' sort makes the order follow the paths, not enumeration order.
        Filed = If(Directory.Exists(folder), Directory.GetDirectories(folder), New String() {})
        Array.Sort(Filed)
    End Function

    ''' <summary>Waits up to 10 s for the client to log a line holding the text.</summary>
    Public Function Served(ByVal text As String) As Boolean
        ' 100 passes of 100 ms give about 10 s; the whole log is searched each pass, so a line
        ' logged before the call also counts.
        For i As Integer = 1 To 100
            If Log.ToString().Contains(text) Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If connected Then Addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, custom)
        If started Then Client.Stop()
        Dialogs.Dispose()
    End Sub
End Class

''' <summary>
''' Answers every message box, with its first button or the one named Answer, and notes every form
''' that opens (under Xvfb each MsgBox is a form in Application.OpenForms): "caption: text" for each.
''' </summary>
Public Class Dialogs
    Implements IDisposable

    Public Answer As String

    Private ReadOnly seen As New List(Of String)
    ''' <summary>
    ''' Forms already recorded, so each is noted once while it stays visible.
    ''' </summary>
    Private ReadOnly handled As New HashSet(Of Form)
    Private running As Boolean = True

    Public Sub New()
        ' A background thread does not keep the test process alive; every Host gets one.
        Dim watcher As New Threading.Thread(AddressOf Watch) With {.IsBackground = True}
        watcher.Start()
    End Sub

    Public ReadOnly Property Shown As String
        Get
            ' Locked because the watcher thread appends while the test reads.
            SyncLock seen
                Return String.Join(vbLf, seen)
            End SyncLock
        End Get
    End Property

    Private Sub Watch()
        While running
            Dim forms As List(Of Form)
            Try
                ' OpenForms can change during enumeration from another thread and throw; the pass
                ' is retried at once.
                forms = Application.OpenForms.Cast(Of Form)().ToList()
            Catch ex As InvalidOperationException
                Continue While
            End Try
            For Each form As Form In forms
                If Not form.Visible OrElse handled.Contains(form) Then Continue For
                handled.Add(form)
                ' Only message box forms carry this private field, so its presence tells them
                ' apart; other forms are described by their controls' texts.
                Dim message As Reflection.FieldInfo = form.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                Dim text As String = If(message Is Nothing, String.Join(" ", form.Controls.Cast(Of Windows.Forms.Control)().Select(Function(c) c.Text)), CStr(message.GetValue(form)))
                SyncLock seen
                    seen.Add(form.Text & ": " & text)
                End SyncLock
                If message IsNot Nothing Then
                    ' The key is False for the button matching Answer after removing the "&"
                    ' accelerator, and False sorts first; for Answer "No" with "&Yes" and "&No",
                    ' "&No" is clicked, otherwise the first button.
                    Dim button As Button = form.Controls.OfType(Of Button)().OrderBy(Function(b) b.Text.Replace("&", "") <> Answer).First()
                    ' The click runs on the form's own thread, and the watcher does not wait for
                    ' it.
                    form.BeginInvoke(New Action(AddressOf button.PerformClick))
                End If
            Next
            ' Dropping hidden forms lets a form that is shown again be recorded again.
            handled.RemoveWhere(Function(f) Not f.Visible)
            Threading.Thread.Sleep(50)
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The loop stops at its next check; the thread is not joined.
        running = False
    End Sub
End Class
