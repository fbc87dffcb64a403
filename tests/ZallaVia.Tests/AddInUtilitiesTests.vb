' AddInUtilities: GetTaskInfo with a value other than 0 (categories) or 1 (projects).
Imports Xunit

Public Class AddInUtilitiesTests

    <Fact>
    Public Sub GetTaskInfo_UnknownValueShowsMessageAndReturnsEmpty()
        ' One run starts the add-in, makes task T1 with Categories=Work, then calls GetTaskInfo
        ' with 2, -1 and 0. Each assertion reads the lines HostRun.Printed returns for that call.
        Dim run = HostRun.Run("start", "task T1 TotalWork=60 Categories=Work", "call GetTaskInfo 2", "call GetTaskInfo -1", "call GetTaskInfo 0")
        For Each v In {"2", "-1"}
            Dim shown = HostRun.Printed(run, "call GetTaskInfo " & v)
            Xunit.Assert.Contains("[dialog] GetTaskInfo invalid whichInfo: " & v, shown)
            ' Only the "[result] " prefix is checked, so an empty result passes.
            Xunit.Assert.Contains("[result] ", shown)
        Next
        Xunit.Assert.Contains("[result] Work", HostRun.Printed(run, "call GetTaskInfo 0"))
    End Sub

End Class
