' Stand-in for Windows HTML Help (hh.exe): logs the help file and topic it was asked to open.
Module hh
    Sub Main(ByVal args As String())
        StubLog.Write("hh", args)
    End Sub
End Module
