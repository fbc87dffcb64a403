Imports Xunit

' One test per job of JOBS.md: the host runs the job's script (as in /work/notes/jobs/Jn.txt) from its start.
Public Class JobTests

    Private Shared Function Host(ParamArray lines As String()) As HostScript
        Return New HostScript(String.Join(vbLf, lines) & vbLf & "quit" & vbLf)
    End Function

    ' A calendar task entry as the scheduler writes it, not started, not pinned.
    Private Shared Function Cte(name As String, day As String, start As String, [end] As String, task As String) As String
        Dim s = day & "T" & start, e = day & "T" & [end]
        Dim work = CInt((TimeSpan.Parse([end]) - TimeSpan.Parse(start)).TotalMinutes)
        Return String.Format("appointment {0} Start={1} End={2} @Completed=False Completed=False @TaskEntryID={{{3}}} @TaskStoreID={{store}} " &
                             "@SnapStart={1} @SnapEnd={2} @Start={1} @End={2} Work={4} @CreatedByTalneno=0 @Pinned=False", name, s, e, task, work)
    End Function

    ' The lines a command printed (the n-th time the command ran).
    Private Shared Function Shown(run As HostScript, command As String, Optional n As Integer = 0) As String()
        Dim parts = run.Output.Replace(vbCr, "").Split({vbLf & "> "}, StringSplitOptions.None)
        Return parts.Where(Function(p) p.StartsWith(command & vbLf) OrElse p = command).ElementAt(n).Split(ChrW(10)).Skip(1).ToArray()
    End Function

    <Fact>
    Public Sub J1_StartupWatchesTheConfiguredFolders()
        Dim run = Host("folder ""Work Tasks"" tasks", "folder ""Done Tasks"" tasks", "folder Plan calendar",
                       "option TasksFolder {Work Tasks}/{store}", "option CompletedTasksFolder {Done Tasks}/{store}",
                       "option MoveCompletedTasks 1", "option OutputCalFolder {Plan}/{store}", "start",
                       "task W1 TotalWork=60 in ""Work Tasks""", "task D1 TotalWork=60 in ""Done Tasks""", "task T0 TotalWork=60",
                       Cte("C1", "2030-03-04", "09:00", "10:00", "W1") & " in Plan", "set C1 Completed=True", "save C1",
                       "show W1", "show D1", "show T0")
        Xunit.Assert.Contains("Split=True", Shown(run, "show W1"))
        Xunit.Assert.Contains("ActualWork=60", Shown(run, "show W1"))
        Xunit.Assert.Contains("Split=True", Shown(run, "show D1"))
        Xunit.Assert.DoesNotContain(Shown(run, "show T0"), Function(l) l.StartsWith("Split="))
    End Sub

    <Fact>
    Public Sub J2_NewTaskGetsTheTalnenoFields()
        Dim run = Host("start", "task T0 TotalWork=0", "task T1 TotalWork=90", "show T0", "show T1")
        Dim t0 = Shown(run, "show T0"), t1 = Shown(run, "show T1")
        Xunit.Assert.Equal(40, t1.SkipWhile(Function(l) Not l.StartsWith("Body=")).Count() - 1)
        Xunit.Assert.Contains("Ignore Task=True", t0)
        Xunit.Assert.Contains("Ignore Task=False", t1)
        Xunit.Assert.Contains("Split=True", t1)
        Xunit.Assert.Contains("@Init=3", t1)
    End Sub

    <Fact>
    Public Sub J3_ProgressSpreadsOverTheCTEs()
        Dim run = Host("option LabelMap ""<Not Started Tasks>,5,<Completed Tasks>,2""", "start", "task T1 TotalWork=180",
                       "set T1 @TaskEntryID={T1} @CTEs=1", "save T1",
                       Cte("a", "2030-03-04", "09:00", "10:00", "T1"), Cte("b", "2030-03-05", "09:00", "10:00", "T1"),
                       Cte("c", "2030-03-06", "09:00", "10:00", "T1"),
                       "open T1", "set T1 ActualWork=90", "save T1", "close T1", "show T1", "list Calendar", "show b",
                       "task ""!!T2"" TotalWork=60", "set ""!!T2"" @Prefix=!! ""Scheduled Start=2030-03-10T09:00""", "save ""!!T2""",
                       "set ""!!T2"" Status=olTaskDeferred", "save ""!!T2""", "show ""!!T2""")
        Xunit.Assert.Contains("Actual Start=2030-03-04T09:00", Shown(run, "show T1"))
        Xunit.Assert.Contains("@PrevAW=90", Shown(run, "show T1"))
        Dim cal = Shown(run, "list Calendar").Select(Function(l) l.Split(ControlChars.Tab)(0)).ToArray()
        Xunit.Assert.Equal({"[X] 09:00-10:00 T1 [1.5 h]", "[X] 09:00-09:30 T1 [1.5 h]", "c", "09:30-10:00 T1 [30 m]"}, cal)
        Xunit.Assert.Contains("Label=2", Shown(run, "show b"))
        Dim t2 = Shown(run, "show ""!!T2""")
        Xunit.Assert.Contains("Subject=T2", t2)
        Xunit.Assert.Contains("Scheduled Start=4501-01-01T00:00", t2)
    End Sub

    <Fact>
    Public Sub J4_CTEChangesUpdateTheTask()
        Dim run = Host("start", "task T1 TotalWork=240", "set T1 @TaskEntryID={T1} @CTEs=1", "save T1",
                       Cte("a", "2030-03-04", "09:00", "10:00", "T1"), Cte("b", "2030-03-04", "10:00", "11:00", "T1"),
                       Cte("c", "2030-03-05", "09:00", "10:00", "T1"),
                       "set a Completed=True", "save a", "show T1", "set b Completed=True", "save b", "list Calendar",
                       "answer No", "set c Completed=True", "save c", "answer Yes", "set c End=2030-03-05T10:30", "save c", "show T1",
                       "set c Start=2030-03-05T13:00", "save c", "show c")
        Xunit.Assert.Contains("PercentComplete=25", Shown(run, "show T1"))
        Xunit.Assert.Contains("ActualWork=60", Shown(run, "show T1"))
        Xunit.Assert.Equal(2, Shown(run, "list Calendar").Length)
        Xunit.Assert.Contains("[dialog] Is task ""T1"" now complete?", Shown(run, "save c"))
        Xunit.Assert.Contains("ActualWork=210", Shown(run, "show T1", 1))
        Xunit.Assert.Contains("Status=olTaskComplete", Shown(run, "show T1", 1))
        Xunit.Assert.Contains("@Pinned=True", Shown(run, "show c"))
        Xunit.Assert.Contains("Subject=^[X] 13:00-14:30 T1 [3.5 h]", Shown(run, "show c"))
    End Sub

    <Fact>
    Public Sub J5_OpenTaskKeepsFieldsInStepAndChecksTheSave()
        Dim run = Host("option UpdateStartAndDue 1", "option SyncPriA1 1", "option ForceCategory 1", "start",
                       "task T1 TotalWork=120 StartDate=2030-03-04 DueDate=2030-03-08 Categories=Work", "open T1",
                       "control fmCboConstraint ""Start on""", "control fmConstraintDateDTP 2030-03-06", "show T1",
                       "set T1 StartDate=2030-03-07", "control fmTxtA1 c7", "set T1 Importance=olImportanceHigh",
                       "set T1 ActualWork=30", "set T1 Status=olTaskNotStarted", "show T1",
                       "control fmCboConstraint Xyz", "save T1", "control fmCboConstraint ""Start on""",
                       "set T1 ""Max Time Per Day=30"" ""Min Split=60""", "save T1",
                       "set T1 ""Max Time Per Day=0"" Categories=", "save T1", "set T1 Categories=Work A1=9x", "save T1")
        Xunit.Assert.Contains("StartDate=2030-03-06T00:00", Shown(run, "show T1"))
        Dim t1 = Shown(run, "show T1", 1)
        Xunit.Assert.Contains("Constraint Date=2030-03-07T00:00", t1)
        Xunit.Assert.Contains("A1=A07", t1)
        Xunit.Assert.Contains("@99=7", t1)
        Xunit.Assert.Contains("ActualWork=0", t1)
        Xunit.Assert.StartsWith("[dialog] The scheduling constraint ""Xyz"" is not recognized.", Shown(run, "save T1")(0))
        Xunit.Assert.Contains("[dialog] Task ""T1"": Max time per day must be greater than or equal to Minimum split.", Shown(run, "save T1", 1))
        Xunit.Assert.Contains("[dialog] Please enter a Category for task ""T1"" ", Shown(run, "save T1", 2))
        Xunit.Assert.StartsWith("[dialog] Please check the value you have entered for 'Priority (A1)'", Shown(run, "save T1", 3)(0))
    End Sub

    <Fact>
    Public Sub J6_FirstActivationShowsTheTalnenoPage()
        Dim run = Host("option InitialPage 1", "start", "task N1 TotalWork=60", "task N2 TotalWork=60 ""Body=some notes""",
                       "task I1 TotalWork=0", "open N1", "show N1", "open N2", "show N2", "open I1", "show I1")
        Xunit.Assert.Contains("[window] page=Talneno AddIn 2007.Talneno Form Region", Shown(run, "show N1"))
        Xunit.Assert.Contains("[window] page=", Shown(run, "show N2"))
        Xunit.Assert.Contains("[window] page=", Shown(run, "show I1"))
    End Sub

    <Fact>
    Public Sub J7_TalnenoPage()
        Dim run = Host("option Projects3 ""Alpha,3,Beta,3""", "start", "folder Other tasks",
                       "task T1 TotalWork=60 Project=Gamma StartDate=2030-03-04", "task T2 TotalWork=60 Project=Gamma",
                       "task T3 TotalWork=60", "task O1 TotalWork=60 in Other", "open T1", "control fmCboProject",
                       "control fmTxtMaxHrs 30", "control fmCboConstraint ""Start on""", "control fmChkShowProject",
                       "control fmChkSelectTasks", "control fmLstTasks ""Gamma - T2""", "answer Yes", "control fmTxtConTime 0:00",
                       "control fmHelpBtn", "save T1", "show T2", "control fmCboProject Delta", "close T1",
                       "open T3", "control fmCboProject", "close T3", "open T1", "control fmLstTasks ""Gamma - T2""", "save T1",
                       "close T1", "show T2", "open O1", "control fmHelpBtn")
        Xunit.Assert.Contains("[control] fmCboProject list: Alpha | Beta | Gamma", Shown(run, "control fmCboProject"))
        Xunit.Assert.Contains("[control] fmTxtMaxHrs is hidden", Shown(run, "control fmTxtMaxHrs 30"))
        Xunit.Assert.Contains("[control] fmLstTasks = [ ] T3 | [x] Gamma - T2", Shown(run, "control fmLstTasks ""Gamma - T2"""))
        Xunit.Assert.Contains("[control] fmTxtConTime = None", Shown(run, "control fmTxtConTime 0:00"))
        Xunit.Assert.Contains("Talneno.chm::/Task Form.htm", run.StubLog)
        Xunit.Assert.Matches("^@Sequence=\d+/\w+$", Shown(run, "show T2").First(Function(l) l.StartsWith("@Sequence=")))
        Xunit.Assert.Contains("[control] fmCboProject list: Alpha | Beta | Delta | Gamma", Shown(run, "control fmCboProject", 1))
        Xunit.Assert.Contains("@Sequence=", Shown(run, "show T2", 1))
        Xunit.Assert.Contains("[error] no open window shows the Talneno page", Shown(run, "control fmHelpBtn", 1))
    End Sub

    <Fact>
    Public Sub J8_CTEWindowRibbon()
        Dim run = Host("start", "task T1 TotalWork=120", "set T1 @TaskEntryID={T1} @CTEs=1", "save T1",
                       Cte("a", "2030-03-04", "09:00", "10:00", "T1"), "appointment Lunch Start=2030-03-04T12:00 End=2030-03-04T13:00",
                       "open Lunch", "click ""Open Task""", "close Lunch", "open a", "click Complete", "click Pin", "show a",
                       "click Pinned", "click Pin", "answer Yes", "click ""Open Task""", "show T1", "show a")
        Xunit.Assert.Contains("[error] no button Open Task", Shown(run, "click ""Open Task"""))
        Dim a = Shown(run, "show a")
        Xunit.Assert.Contains("Completed=True", a)
        Xunit.Assert.Contains("@Pinned=True", a)
        Xunit.Assert.Contains("Subject=^a", a)
        Xunit.Assert.Empty(Shown(run, "click Pinned"))
        Xunit.Assert.Contains("ActualWork=60", Shown(run, "show T1"))
        Xunit.Assert.Contains("[window] page=Talneno AddIn 2007.Talneno Form Region", Shown(run, "show T1"))
        Xunit.Assert.DoesNotContain(Shown(run, "show a", 1), Function(l) l.StartsWith("[window]"))
    End Sub

    <Fact>
    Public Sub J9_ContextMenuOpenTask()
        Dim run = Host("start", "task T1 TotalWork=120", "set T1 @TaskEntryID={T1} @CTEs=1", "save T1",
                       Cte("a", "2030-03-04", "09:00", "10:00", "T1"), "appointment Lunch Start=2030-03-04T12:00 End=2030-03-04T13:00",
                       "switch Calendar", "select Lunch", "menu", "menu close", "select a Lunch", "menu", "click ""Open Task""", "show T1")
        Xunit.Assert.Contains("[menu] ", Shown(run, "menu"))
        Xunit.Assert.Contains("[menu] Open Tas&k", Shown(run, "menu", 1))
        Xunit.Assert.Contains("[window] page=Talneno AddIn 2007.Talneno Form Region", Shown(run, "show T1"))
    End Sub

    <Fact>
    Public Sub J10_ExplorerTrackingAndToolbar()
        Dim run = Host("version 12.0.0.6680", "folder Other tasks", "start",
                       "task O1 TotalWork=60 Split=True ""Ignore Task=False"" in Other", "switch Other", "select O1",
                       "set O1 ActualWork=30", "save O1", "show O1", "click Tas&kline", "close")
        Dim o1 = Shown(run, "show O1")
        Xunit.Assert.Contains("Status=olTaskInProgress", o1)
        Xunit.Assert.Contains("Work Remaining=30", o1)
        Xunit.Assert.Contains("@PrevAW=30", o1)
        Xunit.Assert.StartsWith("Talneno", run.StubLog)
    End Sub

    <Fact>
    Public Sub J11_AutomationService()
        Dim run = Host("folder Other tasks", "start", "task T1 TotalWork=60 ""Categories=Work, Home"" Project=Alpha",
                       "task T2 TotalWork=60 Categories=Work Project=Beta", "set T1 @TaskEntryID={T1}", "save T1",
                       Cte("a", "2030-03-04", "09:00", "10:00", "T1"),
                       "call Version", "call GetTaskInfo 0", "call GetTaskInfo 1", "call GetTaskInfo 2",
                       "option TasksFolder {Other}/{store}", "option LabelMap ""<Not Started Tasks>,5,<Completed Tasks>,2""",
                       "task O0 TotalWork=60 in Other", "call ReloadOptions", "task O1 TotalWork=60 in Other", "show O0", "show O1",
                       "call UpdateCTElabels", "show a", "open T1", "call ClearOpenTaskList", "set T1 TotalWork=90", "show T1",
                       "call RegenerateList", "set T1 TotalWork=120", "show T1")
        Xunit.Assert.Contains("[result] 4.0", Shown(run, "call Version"))
        Xunit.Assert.Contains("[result] Work,Home", Shown(run, "call GetTaskInfo 0"))
        Xunit.Assert.Contains("[result] ""Alpha"",""Beta""", Shown(run, "call GetTaskInfo 1"))
        Xunit.Assert.Equal({"[dialog] GetTaskInfo invalid whichInfo: 2", "[answer] OK", "[result] "}, Shown(run, "call GetTaskInfo 2"))
        Xunit.Assert.DoesNotContain(Shown(run, "show O0"), Function(l) l.StartsWith("Split="))
        Xunit.Assert.Contains("Split=True", Shown(run, "show O1"))
        Xunit.Assert.Contains("Label=5", Shown(run, "show a"))
        Xunit.Assert.Contains("Work Remaining=0", Shown(run, "show T1"))
        Xunit.Assert.Contains("Work Remaining=120", Shown(run, "show T1", 1))
    End Sub

    <Fact>
    Public Sub J12_ClosedWindowsLeaveTheLists()
        Dim run = Host("start", "task T1 TotalWork=60", "open T1", "set T1 TotalWork=90", "close T1", "set T1 TotalWork=120", "show T1",
                       "open T1", "set T1 TotalWork=150", "close T1", "show T1", "close")
        Xunit.Assert.Contains("Work Remaining=90", Shown(run, "show T1"))
        Xunit.Assert.Contains("Work Remaining=150", Shown(run, "show T1", 1))
        Xunit.Assert.DoesNotContain("[dialog]", run.Output)
    End Sub

End Class
