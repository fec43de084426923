''' <summary>J1 and J2: start and stop as Outlook drives them, and the debug log.</summary>
Public Class LifecycleTests

    <Fact>
    Public Sub StartAndStopWithoutDebugLog()
        ' No client is started; only connection and disconnection are exercised.
        Dim host As New Host(startClient:=False)
        host.Connect()
        Assert.Null(Record.Exception(Sub() host.Dispose()))
        Assert.Equal("", host.Dialogs.Shown)
    End Sub

    <Fact>
    Public Sub DebugLogRunsUntilDisconnection()
        ' The add-in reads language.ini beside its assembly; the test switches Debug on and
        ' restores the file in Finally.
        Dim ini As String = Path.Combine(Path.GetDirectoryName(GetType(Connect).Assembly.Location), "language.ini")
        Dim log As String = Path.Combine(Path.GetTempPath(), "ObsalinAddinJC.log")
        Dim original As String = File.ReadAllText(ini)
        ' Removed so the checked lines come only from this run.
        File.Delete(log)
        File.WriteAllText(ini, original.Replace("Debug=0", "Debug=1"))
        Try
            Dim host As New Host(startClient:=False)
            host.Connect()
            host.Dispose()
            Assert.Contains("Debug mode, log file name: " & log, host.Dialogs.Shown)
            Dim lines As String() = File.ReadAllLines(log)
            Assert.Contains(lines, Function(line) line.EndsWith(" Start function startfinished"))
            Assert.Contains(lines, Function(line) line.EndsWith(" End function startfinished"))
            Assert.EndsWith(" Close log file", lines.Last())
            ' Opening with FileShare.None throws if the add-in still holds the file, so this shows
            ' the handle was released on disconnection.
            File.Open(log, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()
        Finally
            File.WriteAllText(ini, original)
        End Try
    End Sub
End Class
