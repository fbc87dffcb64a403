' CTEChangeTracker: ticking Completed on a CTE moves its task's progress and status; a moved CTE is pinned.
Imports Xunit

Public Class CTEChangeTrackerTests

    ' One run for the class: tasks A..E each with their CTEs, ticked one after another; M1 (task A) is dragged.
    ' Z has no total work, G1 lacks @CreatedByTalneno, and X1..X3 touch (X1 has notes) when X4 is ticked.
    Private Shared ReadOnly Ticks As New Lazy(Of HostScript)(Function() HostRun.Run(
        "option SubjectTemplate todo", "option CompletedTemplate done", "start",
        CteScript.LinkedTask("A", 120), CteScript.LinkedTask("B", 240), CteScript.LinkedTask("C", 240),
        CteScript.LinkedTask("D", 100), CteScript.LinkedTask("E", 120), "set E Status=olTaskWaiting", "save E",
        CteScript.Cte("A1", "A", "2024-03-04T09:00", "2024-03-04T10:00"),
        CteScript.Cte("A2", "A", "2024-03-05T09:00", "2024-03-05T10:00"),
        CteScript.Cte("B1", "B", "2024-03-04T09:00", "2024-03-04T10:00"),
        CteScript.Cte("C1", "C", "2024-03-04T09:00", "2024-03-04T10:00"),
        CteScript.Cte("D1", "D", "2024-03-04T09:00", "2024-03-04T10:39"),
        CteScript.Cte("E1", "E", "2024-03-04T09:00", "2024-03-04T10:00"),
        CteScript.Cte("E2", "E", "2024-03-05T09:00", "2024-03-05T10:00"),
        CteScript.Cte("M1", "A", "2024-03-07T09:00", "2024-03-07T10:00", actualStart:="2024-03-07T09:10"),
        "set A1 Completed=True", "save A1", "show A",
        "set A2 Completed=True", "save A2", "show A",
        "answer No", "set B1 Completed=True", "save B1", "show B",
        "set B1 Completed=False", "save B1", "show B",
        "answer Yes", "set C1 Completed=True", "save C1", "show C",
        "set D1 Completed=True", "save D1", "show D",
        "set E1 Completed=True", "save E1", "show E",
        "set M1 Start=2024-03-07T11:00", "save M1", "show M1",
        CteScript.LinkedTask("Z", 0), CteScript.Cte("Z1", "Z", "2024-03-04T09:00", "2024-03-04T10:00"), "set Z1 Completed=True", "save Z1", "show Z",
        CteScript.LinkedTask("G", 120), CteScript.Cte("G1", "G", "2024-03-04T09:00", "2024-03-04T10:00").Replace(" @CreatedByTalneno=0", ""),
        CteScript.Cte("G2", "G", "2024-03-05T09:00", "2024-03-05T10:00"), "set G1 Completed=True", "save G1", "show G",
        CteScript.LinkedTask("X", 240), CteScript.Cte("X1", "X", "2024-03-04T09:00", "2024-03-04T10:00", completed:=True) & " Body=notes",
        CteScript.Cte("X2", "X", "2024-03-04T10:00", "2024-03-04T11:00", completed:=True),
        CteScript.Cte("X3", "X", "2024-03-04T11:00", "2024-03-04T12:00", completed:=True),
        CteScript.Cte("X4", "X", "2024-03-05T09:00", "2024-03-05T10:00"), "answer No", "set X4 Completed=True", "save X4",
        "show X1", "show X3", "list Calendar"))

    <Fact>
    Public Sub TickingCompleted_AddsTheCteWorkToTheTaskAndSetsItsStatus()
        Dim run = Ticks.Value
        ' First progress: half the work, In Progress (another CTE is still open), actual start from the CTE.
        Dim a = HostRun.Printed(run, "show A", 1)
        Xunit.Assert.Contains("ActualWork=60", a)
        Xunit.Assert.Contains("PercentComplete=50", a)
        Xunit.Assert.Contains("Status=olTaskInProgress", a)
        Xunit.Assert.Contains("Actual Start=2024-03-04T09:00", a)
        Xunit.Assert.Contains("@AWviaCTE=True", a)
        ' All the work done: complete.
        Dim a2 = HostRun.Printed(run, "show A", 2)
        Xunit.Assert.Contains("ActualWork=120", a2)
        Xunit.Assert.Contains("Status=olTaskComplete", a2)
        ' 99 of 100 minutes counts as complete without asking.
        Xunit.Assert.DoesNotContain(HostRun.Printed(run, "save D1"), Function(l) l.StartsWith("[dialog]"))
        Xunit.Assert.Contains("Status=olTaskComplete", HostRun.Printed(run, "show D"))
        ' A waiting task keeps its status but gets the progress.
        Dim e = HostRun.Printed(run, "show E")
        Xunit.Assert.Contains("Status=olTaskWaiting", e)
        Xunit.Assert.Contains("PercentComplete=50", e)
        ' No total work: the work is added and the task is complete; a CTE without a Talneno field is still ticked.
        Xunit.Assert.DoesNotContain(HostRun.Printed(run, "save Z1"), Function(l) l.StartsWith("[dialog]"))
        Xunit.Assert.Contains("Status=olTaskComplete", HostRun.Printed(run, "show Z"))
        Xunit.Assert.DoesNotContain(HostRun.Printed(run, "save G1"), Function(l) l.StartsWith("[dialog]"))
        Xunit.Assert.Contains("ActualWork=60", HostRun.Printed(run, "show G"))
    End Sub

    ' An entry with notes is never merged away; the blank entries after it merge from its end, not its start.
    <Fact>
    Public Sub TouchingCtes_MergeOnlyFromAnEntryWithoutNotes()
        Dim run = Ticks.Value
        Xunit.Assert.Contains("End=2024-03-04T10:00", HostRun.Printed(run, "show X1"))
        Dim x3 = HostRun.Printed(run, "show X3")
        Xunit.Assert.Contains("Start=2024-03-04T10:00", x3)
        Xunit.Assert.Contains("@Start=2024-03-04T10:00", x3)
        Xunit.Assert.Contains("End=2024-03-04T12:00", x3)
        Xunit.Assert.DoesNotContain(HostRun.Printed(run, "list Calendar"), Function(l) l.StartsWith("X2" & vbTab))
    End Sub

    <Fact>
    Public Sub TickingTheLastOpenCte_AsksWhetherTheTaskIsComplete()
        Dim run = Ticks.Value
        Xunit.Assert.Contains("[dialog] Is task ""B"" now complete?", HostRun.Printed(run, "save B1", 1))
        Dim b = HostRun.Printed(run, "show B", 1)
        Xunit.Assert.Contains("PercentComplete=25", b)
        Xunit.Assert.Contains("Status=olTaskInProgress", b)
        Xunit.Assert.Contains("[dialog] Is task ""C"" now complete?", HostRun.Printed(run, "save C1"))
        Xunit.Assert.Contains("Status=olTaskComplete", HostRun.Printed(run, "show C"))
    End Sub

    <Fact>
    Public Sub UntickingRemovesTheWorkAndNoProgressLeftIsNotStarted()
        Dim b = HostRun.Printed(Ticks.Value, "show B", 2)
        Xunit.Assert.Contains("ActualWork=0", b)
        Xunit.Assert.Contains("PercentComplete=0", b)
        Xunit.Assert.Contains("Status=olTaskNotStarted", b)
    End Sub

    ' A CTE ticked while the running scheduler updates CTEs is left alone; with the scheduler gone the add-in ends the update itself.
    <Fact>
    Public Sub CteUpdateInProgress_IgnoresChangesOnlyWhileTheSchedulerRuns()
        Dim run = HostRun.Run("start", CteScript.LinkedTask("S", 120),
                              CteScript.Cte("S1", "S", "2024-03-04T09:00", "2024-03-04T10:00"),
                              CteScript.Cte("S2", "S", "2024-03-05T09:00", "2024-03-05T10:00"),
                              "scheduler start", "call CTEUpdateStarted", "set S1 Completed=True", "save S1", "show S",
                              "scheduler stop", "set S2 Completed=True", "save S2", "show S")
        Xunit.Assert.Contains("ActualWork=0", HostRun.Printed(run, "show S"))
        Xunit.Assert.Contains("ActualWork=60", HostRun.Printed(run, "show S", 2))
    End Sub

    ' Dragged two hours later: the actual times shift by the same amount (keeping the 10-minute offset), the CTE is pinned and marked "^".
    <Fact>
    Public Sub MovedCte_ShiftsItsActualTimesAndIsPinned()
        Dim m = HostRun.Printed(Ticks.Value, "show M1")
        Xunit.Assert.Contains("@Start=2024-03-07T11:10", m)
        Xunit.Assert.Contains("@End=2024-03-07T12:00", m)
        Xunit.Assert.Contains("@SnapStart=2024-03-07T11:00", m)
        Xunit.Assert.Contains("@Pinned=True", m)
        Xunit.Assert.Contains("Subject=^todo", m)
    End Sub

End Class
