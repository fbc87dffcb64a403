Imports Xunit

Public Class JobTests
    <Fact>
    Public Sub J7_HelpButtonOpensTaskFormTopic()
        Dim run As New HostScript("start" & vbLf & "task T1 TotalWork=60" & vbLf & "open T1" & vbLf & "control fmHelpBtn" & vbLf & "quit" & vbLf)
        Xunit.Assert.Contains("Talneno.chm::/Task Form.htm", run.StubLog)
    End Sub
End Class
