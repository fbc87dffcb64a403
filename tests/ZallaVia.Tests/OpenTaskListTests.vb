' OpenTaskList: which tasks are of interest (TaskOfInterest) and how the open-task list follows the selection (RegenerateList).
' A task in the list has an OpenTask whose A1 handler normalises "b7" to "B07"; any other task keeps "b7".
Imports Xunit

Public Class OpenTaskListTests

    ' Made before start, so no tracker gives them Talneno fields. TasksFolder is Work.
    <Fact>
    Public Sub TaskOfInterest_ConfiguredFolderOrSplitFieldOutsideIt()
        Dim lines As New List(Of String) From {
            "folder Work tasks", "folder Other tasks", "option TasksFolder {Work}/{store}",
            "task InWork in Work", "task InTasks", "task Bare in Other", "task Marked Split=True in Other",
            "task Binned Split=True in Other", "delete Binned", "start"}
        Dim names = {"InWork", "InTasks", "Bare", "Marked", "Binned"}
        For Each n In names
            lines.AddRange({"open " & n, "set " & n & " A1=b7", "close " & n, "show " & n})
        Next
        Dim run = HostRun.Run(lines.ToArray())
        ' The configured tasks folder; outside it only tasks with a Split field, and not in Deleted Items.
        Dim expected = {"A1=B07", "A1=b7", "A1=b7", "A1=B07", "A1=b7"}
        For i = 0 To names.Length - 1
            Xunit.Assert.Contains(expected(i), HostRun.Printed(run, "show " & names(i)))
        Next
    End Sub

    ' Selection changes regenerate the list: T1 leaves it (deleted), T2 stays, T3 joins (added).
    <Fact>
    Public Sub RegenerateList_DropsDeselectedTasksAndAddsNewlySelectedOnes()
        Dim run = HostRun.Run("start", "task T1 TotalWork=60", "task T2 TotalWork=60", "task T3 TotalWork=60",
                              "select T1 T2", "set T1 A1=b7", "show T1",
                              "select T2 T3", "set T1 A1=c3", "set T2 A1=c3", "set T3 A1=c3", "show T1", "show T2", "show T3")
        Xunit.Assert.Contains("A1=B07", HostRun.Printed(run, "show T1", 1))
        Xunit.Assert.Contains("A1=c3", HostRun.Printed(run, "show T1", 2))
        Xunit.Assert.Contains("A1=C03", HostRun.Printed(run, "show T2"))
        Xunit.Assert.Contains("A1=C03", HostRun.Printed(run, "show T3"))
    End Sub

End Class
