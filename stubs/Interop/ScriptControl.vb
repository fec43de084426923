' Stand-in for the Script Control (MSScriptControl.ScriptControl): only the JScript function
' encodeURIComponent, which Outladdin.URLEncode runs on a 32-bit system.
Namespace MSScriptControl

    Public Class ScriptControl
        Public Property Language As String

        Public Function Run(ByVal ProcedureName As String, ByVal ParamArray Parameters() As Object) As Object
            If ProcedureName <> "encodeURIComponent" Then
                Throw New MissingMethodException(Language, ProcedureName)
            End If
            ' encodeURIComponent leaves ! ' ( ) * as they are; EscapeDataString escapes them.
            Dim s As String = System.Uri.EscapeDataString(CStr(Parameters(0)))
            For Each c As Char In "!'()*"
                s = s.Replace("%" & Hex(AscW(c)), c)
            Next
            Return s
        End Function
    End Class

End Namespace
