' Starts the archive client stand-in until Ctrl+C or the end of its standard input.
' usage: ArchiveClient [--port N] [--repository folder] [--flag N] [--format F] [--prefix P] [--language xx]
Module Program

    Function Main(ByVal args As String()) As Integer
        Dim client As New Client()
        For i As Integer = 0 To args.Length - 2 Step 2
            Select Case args(i)
                Case "--port" : client.Port = CInt(args(i + 1))
                Case "--repository" : client.Repository = args(i + 1)
                Case "--flag" : client.Flag = args(i + 1)
                Case "--format" : client.Format = args(i + 1)
                Case "--prefix" : client.Prefix = args(i + 1)
                Case "--language" : client.Language = args(i + 1)
                Case Else
                    Console.Error.WriteLine("unknown option " & args(i))
                    Return 2
            End Select
        Next
        client.Start()
        Console.WriteLine("archive client on port " & client.Port & ", repository " & Path.GetFullPath(client.Repository))
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               client.Stop()
                                               Environment.Exit(0)
                                           End Sub
        While Console.ReadLine() IsNot Nothing
        End While
        client.Stop()
        Return 0
    End Function

End Module
