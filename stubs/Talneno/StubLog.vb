' Log of the stand-in programs (hh.exe, Talneno.exe): one line a start, in STUB_LOG or <temp>/talneno-stubs.log.
Module StubLog
    Sub Write(ByVal program As String, ByVal args As String())
        Dim logPath = Environment.GetEnvironmentVariable("STUB_LOG")
        If String.IsNullOrEmpty(logPath) Then logPath = IO.Path.Combine(IO.Path.GetTempPath(), "talneno-stubs.log")
        IO.File.AppendAllText(logPath, program & " " & String.Join(" ", args) & Environment.NewLine)
    End Sub
End Module
