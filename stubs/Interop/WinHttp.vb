' Stand-in for WinHTTP's COM request object (WinHttp.WinHttpRequest): real HTTP/1.0 over .NET's own
' TcpClient. Send starts the request on a foreground thread, which keeps the process alive until
' the reply is in; WaitForResponse waits for it, gives False on a time-out and raises the
' connection's error, as the COM object does.

Namespace WinHttp

    Public Class WinHttpRequest
        Private method As String
        Private target As Uri
        Private connection As Sockets.TcpClient
        Private pending As Task(Of String)

        Public Sub SetTimeouts(ByVal ResolveTimeout As Integer, ByVal ConnectTimeout As Integer, ByVal SendTimeout As Integer, ByVal ReceiveTimeout As Integer)
            ' WaitForResponse bounds every wait, so the request itself never times out.
        End Sub

        Public Sub Open(ByVal Method As String, ByVal Url As String, Optional ByVal Async As Boolean = False)
            Me.method = Method
            target = New Uri(Url)
            pending = Nothing
        End Sub

        Public Sub Send()
            Dim client As New Sockets.TcpClient()
            connection = client
            Dim request As String = method & " " & target.PathAndQuery & " HTTP/1.0" & vbCrLf & "Host: " & target.Authority & vbCrLf & vbCrLf
            Dim reply As New TaskCompletionSource(Of String)()
            pending = reply.Task
            Dim url As Uri = target
            Call New Threading.Thread(Sub()
                                          Try
                                              reply.SetResult(Fetch(client, url, request))
                                          Catch ex As Exception
                                              reply.SetException(ex)
                                          End Try
                                      End Sub).Start()
        End Sub

        ''' <summary>
        ''' Blocking socket calls only: under Mono, HttpWebRequest's own continuations could be posted
        ''' to the Windows Forms context that a message box leaves on a pool thread, and never run.
        ''' </summary>
        Private Shared Function Fetch(ByVal client As Sockets.TcpClient, ByVal target As Uri, ByVal request As String) As String
            Using client
                client.Connect(target.Host, target.Port)
                Dim stream As Sockets.NetworkStream = client.GetStream()
                Dim bytes As Byte() = Text.Encoding.ASCII.GetBytes(request)
                stream.Write(bytes, 0, bytes.Length)
                Using received As New MemoryStream()
                    stream.CopyTo(received)
                    Dim response As String = Text.Encoding.UTF8.GetString(received.ToArray())
                    Return response.Substring(response.IndexOf(vbCrLf & vbCrLf) + 4)
                End Using
            End Using
        End Function

        ''' <summary>Waits up to Timeout seconds (-1: without limit).</summary>
        Public Function WaitForResponse(Optional ByVal Timeout As Integer = -1) As Boolean
            Try
                If Not pending.Wait(If(Timeout < 0, -1, Timeout * 1000)) Then Return False
            Catch ex As AggregateException
                Throw ex.InnerException
            End Try
            Return True
        End Function

        ''' <summary>Raises E_PENDING, as the COM object does, while the reply is not in.</summary>
        Public ReadOnly Property ResponseText As String
            Get
                If pending IsNot Nothing AndAlso Not pending.IsCompleted Then Throw New Runtime.InteropServices.COMException("The data necessary to complete this operation is not yet available.", &H8000000A)
                Return If(pending IsNot Nothing AndAlso pending.Status = TaskStatus.RanToCompletion, pending.Result, "")
            End Get
        End Property

        Public Sub Abort()
            If connection IsNot Nothing Then connection.Close()
        End Sub
    End Class

End Namespace
