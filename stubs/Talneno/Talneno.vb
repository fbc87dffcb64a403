' Stand-in for the Talneno scheduler (Talneno.exe), a separate licensed program: logs how it was started.
Module Talneno
    Sub Main(ByVal args As String())
        StubLog.Write("Talneno", args)
    End Sub
End Module
