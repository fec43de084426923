' Stand-in for Outlook and its type library (Microsoft.Office.Interop.Outlook): a plain in-memory
' Outlook with one mailbox ("Mailbox", holding Inbox and Sent Items) and one explorer. It has the
' members that ZalteVex calls, and what a host needs to make mails and move them: CreateItem,
' MailItem.Send and Move, Folders.Add, Attachments.Add, and the explorer's selection and reading
' pane text.

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlDefaultFolders
        olFolderSentMail = 5
        olFolderInbox = 6
    End Enum

    Public Enum OlAttachmentType
        olByValue = 1
        olOLE = 6
    End Enum

    Public Enum OlPane
        olPreview = 3
    End Enum

    Public Enum OlItemType
        olMailItem = 0
    End Enum

    Public Class Application
        Public Event ItemSend(ByVal Item As Object, ByRef Cancel As Boolean)
        Public Event MAPILogonComplete()

        Private ReadOnly mapi As New [NameSpace]()
        Private ReadOnly explorer As New Explorer()

        Public ReadOnly Property Version As String = "16.0.0.0"
        Public ReadOnly Property Explorers As New Explorers()

        Public Function ActiveExplorer() As Explorer
            Return explorer
        End Function

        Public Function GetNamespace(ByVal Type As String) As [NameSpace]
            Return mapi
        End Function

        ''' <summary>
        ''' ItemType is ignored and each call gives a new MailItem, where Outlook makes the kind of
        ''' item that was asked for.
        ''' </summary>
        Public Function CreateItem(ByVal ItemType As OlItemType) As Object
            Return New MailItem(Me)
        End Function

        ''' <summary>Raises ItemSend and tells whether a handler cancelled the send.</summary>
        Friend Function Sending(ByVal Item As Object) As Boolean
            Dim cancel As Boolean = False
            RaiseEvent ItemSend(Item, cancel)
            Return cancel
        End Function
    End Class

    Public Class Explorers
        Public ReadOnly Property Count As Integer = 1
    End Class

    Public Class [NameSpace]
        Private ReadOnly defaults As New Dictionary(Of OlDefaultFolders, Folder)

        Public ReadOnly Property Type As String = "MAPI"
        Public ReadOnly Property CurrentProfileName As String = "Outlook"
        Public ReadOnly Property Folders As Folders

        Friend Sub New()
            Folders = New Folders(Me)
            Dim store As Folder = Folders.Add("Mailbox")
            defaults(OlDefaultFolders.olFolderInbox) = store.Folders.Add("Inbox")
            defaults(OlDefaultFolders.olFolderSentMail) = store.Folders.Add("Sent Items")
        End Sub

        Public Function GetDefaultFolder(ByVal FolderType As OlDefaultFolders) As Folder
            ' Only Inbox and Sent Items are known here, so any other default folder raises
            ' KeyNotFoundException, where Outlook gives that folder.
            Return defaults(FolderType)
        End Function
    End Class

    Public Class Folder
        Public ReadOnly Property Name As String
        Public ReadOnly Property Parent As Object
        Public ReadOnly Property Items As New Items()
        Public ReadOnly Property Folders As Folders

        Friend Sub New(ByVal name As String, ByVal parent As Object)
            Me.Name = name
            Me.Parent = parent
            Folders = New Folders(Me)
        End Sub
    End Class

    Public Class Folders
        Implements IEnumerable

        Private ReadOnly list As New List(Of Folder)
        Private ReadOnly owner As Object

        Friend Sub New(ByVal owner As Object)
            Me.owner = owner
        End Sub

        ''' <summary>The folder of that name; as in Outlook, a name that is not there raises an error.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Folder
            Get
                ' Index is always taken as a folder name here, while Outlook also takes a number
                ' counted from 1.
                Dim found As Folder = list.Find(Function(f) String.Equals(f.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                If found Is Nothing Then Throw New System.Runtime.InteropServices.COMException("The attempted operation failed. An object could not be found.")
                Return found
            End Get
        End Property

        ''' <summary>
        ''' A second folder of the same name is simply added here, where Outlook raises an error.
        ''' </summary>
        Public Function Add(ByVal Name As String) As Folder
            Dim folder As New Folder(Name, owner)
            list.Add(folder)
            Return folder
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Items
        Implements IEnumerable

        ''' <summary>Raised when an item lands in the folder.</summary>
        Public Event ItemAdd(ByVal Item As Object)

        Private ReadOnly list As New List(Of Object)

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        Friend Sub Add(ByVal item As Object)
            list.Add(item)
            RaiseEvent ItemAdd(item)
        End Sub

        Friend Sub Remove(ByVal item As Object)
            list.Remove(item)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Explorer
        Public Event SelectionChange()

        Private ReadOnly chosen As New List(Of Object)

        Public ReadOnly Property Caption As String = "Inbox - Mailbox - Outlook"
        ''' <summary>The text selected in the reading pane.</summary>
        Public Property SelectedText As String = ""

        Public ReadOnly Property Selection As Selection
            Get
                Return New Selection(chosen.ToArray())
            End Get
        End Property

        ''' <summary>The reading pane, as far as it is read: PreviewPane.WordEditor.Application.Selection.Text.</summary>
        Public ReadOnly Property PreviewPane As Object
            Get
                Return New With {.WordEditor = New With {.Application = New With {.Selection = New With {.Text = SelectedText}}}}
            End Get
        End Property

        Public Function IsPaneVisible(ByVal Pane As OlPane) As Boolean
            ' Always True, whatever the pane, unlike Outlook.
            Return True
        End Function

        Public Sub AddToSelection(ByVal Item As Object)
            chosen.Add(Item)
            RaiseEvent SelectionChange()
        End Sub

        Public Sub ClearSelection()
            chosen.Clear()
            RaiseEvent SelectionChange()
        End Sub
    End Class

    Public Class Selection
        Private ReadOnly chosen As Object()

        Friend Sub New(ByVal chosen As Object())
            Me.chosen = chosen
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return chosen.Length
            End Get
        End Property

        ''' <summary>Counted from 1, as in Outlook.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Object
            Get
                Return chosen(CInt(Index) - 1)
            End Get
        End Property
    End Class

    Public Class MailItem
        Private ReadOnly app As Application

        Public Property Subject As String = ""
        Public Property Body As String = ""
        ''' <summary>
        ''' Set when the item is made, where Outlook gives an empty EntryID until the item is first
        ''' saved.
        ''' </summary>
        Public ReadOnly Property EntryID As String = Guid.NewGuid().ToString("N").ToUpperInvariant()
        Public Property Parent As Object
        Public ReadOnly Property Attachments As New Attachments()

        Friend Sub New(ByVal app As Application)
            Me.app = app
        End Sub

        ''' <summary>Writes the item to the file: its headers, an empty line and the body.</summary>
        Public Sub SaveAs(ByVal Path As String, Optional ByVal Type As Object = Nothing)
            ' Type is ignored and the file is plain text, not the .msg or other format that
            ' Outlook writes for Type.
            File.WriteAllText(Path, "Subject: " & Subject & vbCrLf & "EntryID: " & EntryID & vbCrLf & vbCrLf & Body)
        End Sub

        Public Sub Save()
            ' The item lives in memory; its changes are already in place.
        End Sub

        ''' <summary>
        ''' Only takes the item out of its folder, where Outlook moves it to Deleted Items.
        ''' </summary>
        Public Sub Delete()
            If Parent IsNot Nothing Then CType(Parent, Folder).Items.Remove(Me)
            Parent = Nothing
        End Sub

        ''' <summary>Raises ItemSend; unless a handler cancels, the mail lands in Sent Items.</summary>
        Public Sub Send()
            ' Goes straight to Sent Items, without checking recipients or passing through the
            ' Outbox as Outlook does.
            If Not app.Sending(Me) Then Move(app.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderSentMail))
        End Sub

        Public Function Move(ByVal DestFldr As Folder) As Object
            Delete()
            Parent = DestFldr
            DestFldr.Items.Add(Me)
            Return Me
        End Function
    End Class

    Public Class Attachments
        Implements IEnumerable

        Private ReadOnly list As New List(Of Attachment)

        ''' <summary>Attaches a copy of the file at Source.</summary>
        Public Function Add(ByVal Source As Object) As Attachment
            Dim attachment As New Attachment(File.ReadAllBytes(CStr(Source)), Path.GetFileName(CStr(Source)))
            list.Add(attachment)
            Return attachment
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class

    Public Class Attachment
        Private ReadOnly content As Byte()

        Public ReadOnly Property Type As OlAttachmentType = OlAttachmentType.olByValue
        Public ReadOnly Property FileName As String
        Public ReadOnly Property DisplayName As String
        Public ReadOnly Property PropertyAccessor As PropertyAccessor

        Friend Sub New(ByVal content As Byte(), ByVal fileName As String)
            Me.content = content
            Me.FileName = fileName
            DisplayName = fileName
            PropertyAccessor = New PropertyAccessor(False)
        End Sub

        Public Sub SaveAsFile(ByVal Path As String)
            File.WriteAllBytes(Path, content)
        End Sub
    End Class

    Public Class PropertyAccessor
        Private Const AttachmentHidden As String = "http://schemas.microsoft.com/mapi/proptag/0x7FFE000B"
        Private ReadOnly hidden As Boolean

        Friend Sub New(ByVal hidden As Boolean)
            Me.hidden = hidden
        End Sub

        ''' <summary>Knows the attachment's hidden flag; any other property raises, as one that is not set does in Outlook.</summary>
        Public Function GetProperty(ByVal SchemaName As String) As Object
            If SchemaName = AttachmentHidden Then Return hidden
            Throw New System.Runtime.InteropServices.COMException("The property """ & SchemaName & """ is unknown or cannot be found.")
        End Function
    End Class

End Namespace
