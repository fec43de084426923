' Stand-in for the archive client and its HTTP interface on localhost: it files the items that
' ZalteVex hands it into a repository folder, answers the configuration for Outlook, searches what
' it filed, and writes one line on its log for each request it served. Like the client, it
' publishes its port and language in the Java preferences in the registry.
Public Class Client
    Public Const PrefsKey As String = "Software\JavaSoft\Prefs\obsalin digital office\eloenterprise"

    Public Property Port As Integer = 9090
    Public Property Repository As String = "repository"
    Public Property Flag As String = "0"
    Public Property Format As String = "1"
    Public Property Prefix As String = ""
    Public Property Language As String = "en"
    Public Property Log As TextWriter = Console.Out

    Private ReadOnly listener As New HttpListener()

    Public Sub Start()
        listener.Prefixes.Add("http://localhost:" & Port & "/")
        listener.Start()
        Publish(CStr(Port))
        Dim serving As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        serving.Start()
    End Sub

    Public Sub [Stop]()
        Publish("0")
        listener.Close()
    End Sub

    ''' <summary>Writes the port and language where the add-in reads them, at once for other processes.</summary>
    Private Sub Publish(ByVal socketPort As String)
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(PrefsKey)
            key.SetValue("socketserverport", socketPort)
            key.SetValue("language", Language)
            key.Flush()
        End Using
    End Sub

    Private Sub Serve()
        While listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Dim reply As Byte() = Text.Encoding.UTF8.GetBytes(Answer(context.Request.Url.AbsolutePath.TrimEnd("/"c), context.Request.QueryString))
            context.Response.ContentType = "text/plain; charset=utf-8"
            context.Response.OutputStream.Write(reply, 0, reply.Length)
            context.Response.Close()
        End While
    End Sub

    Private Function Answer(ByVal script As String, ByVal q As Specialized.NameValueCollection) As String
        Select Case script
            Case "/ping"
                Say("ping")
                Return "OK"
            Case "/script/httpOutlookMacro"
                Select Case q("param2")
                    Case "archive", "intray", "autosave"
                        Return File(q("param1"), q("param2"), q("param3"), q("param4"), q("param5"))
                    Case "configuration"
                        If q("param3") = "display" Then
                            Say("configuration: opens the configuration dialog for " & q("param1"))
                            Return "OK"
                        End If
                        Say("configuration read: flag " & Flag & ", format " & Format & ", prefix """ & Prefix & """")
                        Return "OK|" & Flag & "|" & Format & "|" & Prefix & "|"
                End Select
                Say("httpOutlookMacro: unknown command " & q("param2"))
                Return "ERROR|unknown command " & q("param2")
            Case "/script/httpActivateApp"
                Say("activate: " & q("param1") & " | " & q("param2") & " | " & q("param3"))
                Return "OK"
            Case "/script/httpSearchOutlookMacro"
                Return Search(q("param1"), q("param2"))
        End Select
        Say("unknown request " & script)
        Return "ERROR|unknown script " & script
    End Function

    ''' <summary>Copies the item and the attachment files beside it into repository/mode/nnnn.</summary>
    Private Function File(ByVal item As String, ByVal mode As String, ByVal folder As String, ByVal position As String, ByVal count As String) As String
        If Not IO.File.Exists(item) Then
            Say(mode & ": item file not found: " & item)
            Return "ERROR|item file not found: " & item
        End If
        Dim modeFolder As String = Path.Combine(Repository, mode)
        Dim target As String
        Try
            Directory.CreateDirectory(modeFolder)
            target = Path.Combine(modeFolder, (Directory.GetDirectories(modeFolder).Length + 1).ToString("0000"))
            Directory.CreateDirectory(target)
        Catch ex As IOException
            Say(mode & ": cannot file into " & modeFolder & ": " & ex.Message)
            Return "ERROR|cannot file into the repository: " & ex.Message
        End Try
        IO.File.Copy(item, Path.Combine(target, Path.GetFileName(item)))
        Dim attachments As String = Path.Combine(Path.GetDirectoryName(item), "ObsalinOutlAttFiles")
        Dim copied As Integer = 0
        If Directory.Exists(attachments) Then
            For Each attachment As String In Directory.GetFiles(attachments, "ObsalinMailAttachment_*")
                IO.File.Copy(attachment, Path.Combine(target, Path.GetFileName(attachment)))
                copied += 1
            Next
        End If
        Say(mode & ": filed " & item & If(folder = "", "", " (" & folder & ")") & ", item " & position & " of " & If(count, "1") & ", into " & target & " with " & copied & " attachment file(s)")
        Return "OK|1"
    End Function

    ''' <summary>Finds the filed items that hold the term and, when given, the EntryID.</summary>
    Private Function Search(ByVal term As String, ByVal entryId As String) As String
        Dim hits As New List(Of String)
        If Directory.Exists(Repository) Then
            For Each item As String In Directory.GetFiles(Repository, "OutlookItem.*", SearchOption.AllDirectories)
                Dim content As String = IO.File.ReadAllText(item)
                If content.IndexOf(If(term, ""), StringComparison.OrdinalIgnoreCase) >= 0 AndAlso content.Contains(If(entryId, "")) Then hits.Add(item)
            Next
        End If
        hits.Sort()
        Say("search """ & term & """" & If(entryId = "", "", " with EntryID " & entryId) & ": " & hits.Count & " hit(s)" & String.Concat(hits.Select(Function(hit) " " & hit)))
        Return "OK"
    End Function

    Private Sub Say(ByVal line As String)
        SyncLock Log
            Log.WriteLine(line)
            Log.Flush()
        End SyncLock
    End Sub
End Class
