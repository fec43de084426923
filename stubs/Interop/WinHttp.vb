' Stand-in for WinHTTP's COM request object (WinHttp.WinHttpRequest): real HTTP through .NET's own
' HttpWebRequest. Send starts the request; WaitForResponse waits for it, gives False on a time-out
' and raises the connection's error, as the COM object does.

Namespace WinHttp

    Public Class WinHttpRequest
        Private request As HttpWebRequest
        Private pending As Task(Of String)

        Public Sub SetTimeouts(ByVal ResolveTimeout As Integer, ByVal ConnectTimeout As Integer, ByVal SendTimeout As Integer, ByVal ReceiveTimeout As Integer)
            ' WaitForResponse bounds every wait, so the request itself never times out.
        End Sub

        Public Sub Open(ByVal Method As String, ByVal Url As String, Optional ByVal Async As Boolean = False)
            request = CType(WebRequest.Create(Url), HttpWebRequest)
            request.Method = Method
            request.Proxy = Nothing
            request.Timeout = System.Threading.Timeout.Infinite
            pending = Nothing
        End Sub

        Public Sub Send()
            Dim req As HttpWebRequest = request
            pending = Task.Run(Function() Fetch(req))
        End Sub

        Private Shared Function Fetch(ByVal req As HttpWebRequest) As String
            Dim response As WebResponse
            Try
                response = req.GetResponse()
            Catch ex As WebException When ex.Response IsNot Nothing
                response = ex.Response
            End Try
            Using reader As New StreamReader(response.GetResponseStream())
                Return reader.ReadToEnd()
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

        Public ReadOnly Property ResponseText As String
            Get
                Return If(pending IsNot Nothing AndAlso pending.Status = TaskStatus.RanToCompletion, pending.Result, "")
            End Get
        End Property

        Public Sub Abort()
            If request IsNot Nothing Then request.Abort()
        End Sub
    End Class

End Namespace
