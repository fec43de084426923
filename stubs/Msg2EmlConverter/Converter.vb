' Stand-in for Msg2EmlConverterX64.exe: turns an item that the in-memory Outlook saved (its header
' lines, an empty line, the body) into an .eml file with those headers and the body as plain text.
' Outladdin starts it as: Msg2EmlConverterX64.exe "<msg>" "<eml>" ""

Module Converter

    Function Main(ByVal args As String()) As Integer
        If args.Length < 2 OrElse Not File.Exists(args(0)) Then
            Console.Error.WriteLine("usage: Msg2EmlConverterX64 <item file> <eml file>")
            Return 1
        End If
        Dim text As String = File.ReadAllText(args(0)).Replace(vbCrLf, vbLf)
        Dim split As Integer = text.IndexOf(vbLf & vbLf)
        Dim headers As String = If(split < 0, text, text.Substring(0, split))
        Dim body As String = If(split < 0, "", text.Substring(split + 2))
        Dim eml As New Text.StringBuilder()
        For Each header As String In headers.Split(ChrW(10))
            If header <> "" Then eml.Append(header).Append(vbCrLf)
        Next
        eml.Append("MIME-Version: 1.0" & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf & vbCrLf)
        eml.Append(body.Replace(vbLf, vbCrLf))
        File.WriteAllText(args(1), eml.ToString())
        Return 0
    End Function

End Module
