' TaskChangeTracker: a saved progress change spreads the work done over the task's CTEs; ignored tasks are cleaned up.
Imports Xunit

Public Class TaskChangeTrackerTests

    ' 90 of 180 minutes done over three 60-minute CTEs (C3 wrongly ticked), then the task is completed.
    ' With the templates "todo" / "done", the split-off rest of C2 is the last "todo" (and after C2 is purged, the last "done").
    <Fact>
    Public Sub ProgressChange_SpreadsWorkDoneOverCtesInStartOrder()
        Dim run = HostRun.Run("option SubjectTemplate todo", "option CompletedTemplate done", "start",
                              CteScript.LinkedTask("T1", 180),
                              CteScript.Cte("C1", "T1", "2024-03-04T09:00", "2024-03-04T10:00"),
                              CteScript.Cte("C2", "T1", "2024-03-05T09:00", "2024-03-05T10:00"),
                              CteScript.Cte("C3", "T1", "2024-03-06T09:00", "2024-03-06T10:00", completed:=True),
                              "set T1 ActualWork=90", "save T1",
                              "show T1", "show C1", "show C2", "show todo", "show C3",
                              "set T1 Status=olTaskComplete", "save T1", "show T1", "list Calendar", "delete C2", "show done")
        Dim t1 = HostRun.Printed(run, "show T1", 1)
        Xunit.Assert.Contains("Actual Start=2024-03-04T09:00", t1)
        Xunit.Assert.Contains("@PrevAW=90", t1)
        ' First 60 minutes: C1 complete.
        Xunit.Assert.Contains("Completed=True", HostRun.Printed(run, "show C1"))
        ' Next 30: C2 split into a complete 09:00-09:30 and a not complete 09:30-10:00.
        Dim c2 = HostRun.Printed(run, "show C2")
        Xunit.Assert.Contains("End=2024-03-05T09:30", c2)
        Xunit.Assert.Contains("@End=2024-03-05T09:30", c2)
        Xunit.Assert.Contains("Completed=True", c2)
        Dim rest = HostRun.Printed(run, "show todo")
        Xunit.Assert.Contains("Start=2024-03-05T09:30", rest)
        Xunit.Assert.Contains("End=2024-03-05T10:00", rest)
        Xunit.Assert.Contains("@Start=2024-03-05T09:30", rest)
        Xunit.Assert.Contains("Completed=False", rest)
        ' No work left for C3: not complete.
        Xunit.Assert.Contains("Completed=False", HostRun.Printed(run, "show C3"))

        ' Task complete: every CTE complete, the touching halves of C2 merged again, the scheduled start set to the actual start,
        ' and the user told that the CTEs add up to more than the actual work (save 1 was LinkedTask's).
        Xunit.Assert.Contains(HostRun.Printed(run, "save T1", 3), Function(l) l.StartsWith("[dialog] Task 'T1' has ") AndAlso l.Contains(" of Actual Work but its task entries in the calendar add up to more than this ("))
        Xunit.Assert.Contains("Scheduled Start=2024-03-04T09:00", HostRun.Printed(run, "show T1", 2))
        Dim cal = HostRun.Printed(run, "list Calendar").Where(Function(l) l <> "").ToList()
        Xunit.Assert.Equal(3, cal.Count)
        Xunit.Assert.All(cal, Sub(l) Xunit.Assert.StartsWith("done" & vbTab, l))
        Dim merged = HostRun.Printed(run, "show done")
        Xunit.Assert.Contains("Start=2024-03-05T09:00", merged)
        Xunit.Assert.Contains("End=2024-03-05T10:00", merged)
        Xunit.Assert.Contains("@Start=2024-03-05T09:00", merged)
    End Sub

    ' Deferred, waiting and ignored tasks lose the subject prefix and missed-constraint mark, and (clearSchedDatesIfIgnored) their
    ' scheduled dates, and are saved; an in-progress task keeps them.
    <Theory>
    <InlineData(1, "4501-01-01T00:00")>
    <InlineData(0, "2024-03-04T09:00")>
    Public Sub DeferredWaitingOrIgnoredTask_LosesPrefixAndScheduledDates(ByVal clear As Integer, ByVal scheduledStart As String)
        Dim lines As New List(Of String) From {"option clearSchedDatesIfIgnored " & clear, "start"}
        Dim cases = {"D|Status=olTaskDeferred", "W|Status=olTaskWaiting", "I|""Ignore Task""=True", "N|Status=olTaskInProgress"}
        For Each c In cases
            Dim p = c.Split("|"c)
            lines.AddRange({"task " & p(0) & " TotalWork=60",
                            "set " & p(0) & " Subject=""! " & p(0) & """ @Prefix=""! "" ""Missed Constraint""=30 ""Scheduled Start""=2024-03-04T09:00 " & p(1),
                            "save " & p(0), "show " & p(0)})
        Next
        Dim run = HostRun.Run(lines.ToArray())
        For Each name In {"D", "W", "I"}
            Dim shown = HostRun.Printed(run, "show " & name)
            Xunit.Assert.Contains("Subject=" & name, shown)
            Xunit.Assert.Contains("@Prefix=", shown)
            Xunit.Assert.Contains("Missed Constraint=0", shown)
            Xunit.Assert.Contains("Scheduled Start=" & scheduledStart, shown)
            Xunit.Assert.DoesNotContain("Saved=False", shown)
        Next
        Dim n = HostRun.Printed(run, "show N")
        Xunit.Assert.Contains("Subject=! N", n)
        Xunit.Assert.Contains("Missed Constraint=30", n)
        Xunit.Assert.Contains("Scheduled Start=2024-03-04T09:00", n)
    End Sub

    ' First progress on a task whose actual start was entered earlier: its first CTE, already complete, moves there and is saved.
    <Fact>
    Public Sub FirstProgress_MovesTheFirstCteToTheActualStart()
        Dim run = HostRun.Run("start", CteScript.LinkedTask("M", 120), "set M ""Actual Start""=2024-03-04T08:30", "save M",
                              CteScript.Cte("M1", "M", "2024-03-04T09:00", "2024-03-04T10:00", completed:=True),
                              CteScript.Cte("M2", "M", "2024-03-05T09:00", "2024-03-05T10:00"),
                              "set M ActualWork=60", "save M", "show M1")
        Dim m1 = HostRun.Printed(run, "show M1")
        Xunit.Assert.Contains("Start=2024-03-04T08:30", m1)
        Xunit.Assert.Contains("End=2024-03-04T09:30", m1)
        Xunit.Assert.DoesNotContain("Saved=False", m1)
    End Sub

    ' After a finished reschedule (Stage 9) a task whose CTEs are missing alerts once: the alert is recorded in AlertStatus64.
    <Fact>
    Public Sub CtesMissingAfterFinishedReschedule_AlertOnce()
        Dim run = HostRun.Run("option Stage 9", "start", CteScript.LinkedTask("N", 120), CteScript.LinkedTask("N2", 120),
                              "answer No", "set N ActualWork=60", "save N", "set N2 ActualWork=60", "save N2")
        Xunit.Assert.Contains(HostRun.Printed(run, "save N", 2), Function(l) l.StartsWith("[dialog] Talneno is unable to locate this task's calendar task entries") AndAlso l.Contains("reschedule process"))
        Xunit.Assert.DoesNotContain(HostRun.Printed(run, "save N2", 2), Function(l) l.StartsWith("[dialog]"))
    End Sub

End Class
