Imports Xunit

' The host loads the add-in and plays a user's actions from a script.
Public Class HostTests

    <Fact>
    Public Sub StartupWatchesTheConfiguredFolders()
        ' The three folder options are set before "start", so the add-in watches Work Tasks, Done
        ' Tasks and Plan. T0 is made in the default tasks folder, which is not the configured one.
        ' C1 is a one-hour CTE of W1 in the Plan calendar; completing it should give W1 its 60
        ' minutes of actual work.
        Dim run = HostRun.Run("folder ""Work Tasks"" tasks", "folder ""Done Tasks"" tasks", "folder Plan calendar",
                       "option TasksFolder {Work Tasks}/{store}", "option CompletedTasksFolder {Done Tasks}/{store}",
                       "option MoveCompletedTasks 1", "option OutputCalFolder {Plan}/{store}", "start",
                       "task W1 TotalWork=60 in ""Work Tasks""", "task D1 TotalWork=60 in ""Done Tasks""", "task T0 TotalWork=60",
                       CteScript.Cte("C1", "W1", "2030-03-04T09:00", "2030-03-04T10:00") & " in Plan", "set C1 Completed=True", "save C1",
                       "show W1", "show D1", "show T0")
        Xunit.Assert.Contains("Split=True", HostRun.Printed(run, "show W1"))
        Xunit.Assert.Contains("ActualWork=60", HostRun.Printed(run, "show W1"))
        Xunit.Assert.Contains("Split=True", HostRun.Printed(run, "show D1"))
        ' T0 lies outside every watched folder, so it gets no Split field at all.
        Xunit.Assert.DoesNotContain(HostRun.Printed(run, "show T0"), Function(l) l.StartsWith("Split="))
    End Sub

    <Fact>
    Public Sub NewTaskGetsTheTalnenoFields()
        ' A task with TotalWork 0 gets Ignore Task=True, and a task with work gets the scheduling
        ' fields.
        Dim run = HostRun.Run("start", "task T0 TotalWork=0", "task T1 TotalWork=90", "show T0", "show T1")
        Dim t0 = HostRun.Printed(run, "show T0"), t1 = HostRun.Printed(run, "show T1")
        ' SkipWhile keeps the Body= line and everything after it; the minus one drops the Body=
        ' line, so this expects 40 printed lines after it.
        Xunit.Assert.Equal(40, t1.SkipWhile(Function(l) Not l.StartsWith("Body=")).Count() - 1)
        Xunit.Assert.Contains("Ignore Task=True", t0)
        Xunit.Assert.Contains("Ignore Task=False", t1)
        Xunit.Assert.Contains("Split=True", t1)
        Xunit.Assert.Contains("@Init=3", t1)
    End Sub

    <Fact>
    Public Sub ProgressSpreadsOverTheCTEs()
        ' T1 has three one-hour CTEs on consecutive days. LabelMap gives completed CTEs label 2.
        ' Setting ActualWork to 90 in the open window covers all 60 minutes of a and 30 minutes of
        ' b.
        Dim run = HostRun.Run("option LabelMap ""<Not Started Tasks>,5,<Completed Tasks>,2""", "start", "task T1 TotalWork=180",
                       "set T1 @TaskEntryID={T1} @CTEs=1", "save T1",
                       CteScript.Cte("a", "T1", "2030-03-04T09:00", "2030-03-04T10:00"), CteScript.Cte("b", "T1", "2030-03-05T09:00", "2030-03-05T10:00"),
                       CteScript.Cte("c", "T1", "2030-03-06T09:00", "2030-03-06T10:00"),
                       "open T1", "set T1 ActualWork=90", "save T1", "close T1", "show T1", "list Calendar", "show b",
                       "task ""!!T2"" TotalWork=60", "set ""!!T2"" @Prefix=!! ""Scheduled Start=2030-03-10T09:00""", "save ""!!T2""",
                       "set ""!!T2"" Status=olTaskDeferred", "save ""!!T2""", "show ""!!T2""")
        Xunit.Assert.Contains("Actual Start=2030-03-04T09:00", HostRun.Printed(run, "show T1"))
        Xunit.Assert.Contains("@PrevAW=90", HostRun.Printed(run, "show T1"))
        ' Only the first tab-separated field of each calendar line is compared.
        Dim cal = HostRun.Printed(run, "list Calendar").Select(Function(l) l.Split(ControlChars.Tab)(0)).ToArray()
        ' a is marked done. b is split into a done 09:00-09:30 part and a new open 09:30-10:00
        ' entry holding the remaining 30 minutes. c is left as it was. The done entries carry the
        ' 90 minutes as "[1.5 h]".
        Xunit.Assert.Equal({"[X] 09:00-10:00 T1 [1.5 h]", "[X] 09:00-09:30 T1 [1.5 h]", "c", "09:30-10:00 T1 [30 m]"}, cal)
        Xunit.Assert.Contains("Label=2", HostRun.Printed(run, "show b"))
        ' The !! prefix is stripped from the subject. Deferring the task moves its scheduled start
        ' to the same far date that an ignored task gets.
        Dim t2 = HostRun.Printed(run, "show ""!!T2""")
        Xunit.Assert.Contains("Subject=T2", t2)
        Xunit.Assert.Contains("Scheduled Start=4501-01-01T00:00", t2)
    End Sub

    <Fact>
    Public Sub CTEChangesUpdateTheTask()
        ' T1 needs 240 minutes and has three one-hour CTEs. The "answer" lines supply the replies
        ' to the completion question: No at the first save of c, and Yes at the later save that
        ' stretches c to 10:30.
        Dim run = HostRun.Run("start", "task T1 TotalWork=240", "set T1 @TaskEntryID={T1} @CTEs=1", "save T1",
                       CteScript.Cte("a", "T1", "2030-03-04T09:00", "2030-03-04T10:00"), CteScript.Cte("b", "T1", "2030-03-04T10:00", "2030-03-04T11:00"),
                       CteScript.Cte("c", "T1", "2030-03-05T09:00", "2030-03-05T10:00"),
                       "set a Completed=True", "save a", "show T1", "set b Completed=True", "save b", "list Calendar",
                       "answer No", "set c Completed=True", "save c", "answer Yes", "set c End=2030-03-05T10:30", "save c", "show T1",
                       "set c Start=2030-03-05T13:00", "save c", "show c")
        ' Completing a gives 60 of 240 minutes, which is 25 percent.
        Xunit.Assert.Contains("PercentComplete=25", HostRun.Printed(run, "show T1"))
        Xunit.Assert.Contains("ActualWork=60", HostRun.Printed(run, "show T1"))
        Xunit.Assert.Equal(2, HostRun.Printed(run, "list Calendar").Length)
        Xunit.Assert.Contains("[dialog] Is task ""T1"" now complete?", HostRun.Printed(run, "save c"))
        ' 60 for a plus 60 for b plus 90 for the lengthened c makes 210.
        Xunit.Assert.Contains("ActualWork=210", HostRun.Printed(run, "show T1", 2))
        Xunit.Assert.Contains("Status=olTaskComplete", HostRun.Printed(run, "show T1", 2))
        Xunit.Assert.Contains("@Pinned=True", HostRun.Printed(run, "show c"))
        ' Moving c by hand pins it; it keeps its 90-minute length (13:00-14:30), and "[3.5 h]" is
        ' the 210 minutes of actual work.
        Xunit.Assert.Contains("Subject=^[X] 13:00-14:30 T1 [3.5 h]", HostRun.Printed(run, "show c"))
    End Sub

    <Fact>
    Public Sub OpenTaskKeepsFieldsInStepAndChecksTheSave()
        ' The constraint combo and date are set on the page, and StartDate follows them. A later
        ' StartDate then moves the constraint date. With SyncPriA1 on, high importance turns the
        ' entered "c7" into A07. The four saves each carry one bad value: an unknown constraint, a
        ' daily limit below the minimum split, cleared categories under ForceCategory, and a
        ' malformed A1.
        Dim run = HostRun.Run("option UpdateStartAndDue 1", "option SyncPriA1 1", "option ForceCategory 1", "start",
                       "task T1 TotalWork=120 StartDate=2030-03-04 DueDate=2030-03-08 Categories=Work", "open T1",
                       "control fmCboConstraint ""Start on""", "control fmConstraintDateDTP 2030-03-06", "show T1",
                       "set T1 StartDate=2030-03-07", "control fmTxtA1 c7", "set T1 Importance=olImportanceHigh",
                       "set T1 ActualWork=30", "set T1 Status=olTaskNotStarted", "show T1",
                       "control fmCboConstraint Xyz", "save T1", "control fmCboConstraint ""Start on""",
                       "set T1 ""Max Time Per Day=30"" ""Min Split=60""", "save T1",
                       "set T1 ""Max Time Per Day=0"" Categories=", "save T1", "set T1 Categories=Work A1=9x", "save T1")
        Xunit.Assert.Contains("StartDate=2030-03-06T00:00", HostRun.Printed(run, "show T1"))
        Dim t1 = HostRun.Printed(run, "show T1", 2)
        Xunit.Assert.Contains("Constraint Date=2030-03-07T00:00", t1)
        Xunit.Assert.Contains("A1=A07", t1)
        Xunit.Assert.Contains("@99=7", t1)
        ' Setting the status back to not started resets the 30 minutes of actual work to 0.
        Xunit.Assert.Contains("ActualWork=0", t1)
        Xunit.Assert.StartsWith("[dialog] The scheduling constraint ""Xyz"" is not recognized.", HostRun.Printed(run, "save T1")(0))
        Xunit.Assert.Contains("[dialog] Task ""T1"": Max time per day must be greater than or equal to Minimum split.", HostRun.Printed(run, "save T1", 2))
        Xunit.Assert.Contains("[dialog] Please enter a Category for task ""T1"" ", HostRun.Printed(run, "save T1", 3))
        Xunit.Assert.StartsWith("[dialog] Please check the value you have entered for 'Priority (A1)'", HostRun.Printed(run, "save T1", 4)(0))
    End Sub

    <Fact>
    Public Sub FirstActivationShowsTheTalnenoPage()
        ' With InitialPage on, N1 (new, no notes) opens on the add-in page. N2 has notes and I1
        ' has no work, and the test expects both to open without it.
        Dim run = HostRun.Run("option InitialPage 1", "start", "task N1 TotalWork=60", "task N2 TotalWork=60 ""Body=some notes""",
                       "task I1 TotalWork=0", "open N1", "show N1", "open N2", "show N2", "open I1", "show I1")
        Xunit.Assert.Contains("[window] page=Talneno AddIn 2007.Talneno Form Region", HostRun.Printed(run, "show N1"))
        ' Contains on the string array needs an exact line, so this expects an empty page name,
        ' not just a prefix.
        Xunit.Assert.Contains("[window] page=", HostRun.Printed(run, "show N2"))
        Xunit.Assert.Contains("[window] page=", HostRun.Printed(run, "show I1"))
    End Sub

    <Fact>
    Public Sub TalnenoPage()
        ' Gamma comes from the tasks' Project fields and is added to the two configured projects.
        ' O1 is in a folder that is not watched. The help button is recorded in StubLog through
        ' the hh.exe stub. The second visit to T1 repeats the fmLstTasks action on T2 and then
        ' saves.
        Dim run = HostRun.Run("option Projects3 ""Alpha,3,Beta,3""", "start", "folder Other tasks",
                       "task T1 TotalWork=60 Project=Gamma StartDate=2030-03-04", "task T2 TotalWork=60 Project=Gamma",
                       "task T3 TotalWork=60", "task O1 TotalWork=60 in Other", "open T1", "control fmCboProject",
                       "control fmTxtMaxHrs 30", "control fmCboConstraint ""Start on""", "control fmChkShowProject",
                       "control fmChkSelectTasks", "control fmLstTasks ""Gamma - T2""", "answer Yes", "control fmTxtConTime 0:00",
                       "control fmHelpBtn", "save T1", "show T2", "control fmCboProject Delta", "close T1",
                       "open T3", "control fmCboProject", "close T3", "open T1", "control fmLstTasks ""Gamma - T2""", "save T1",
                       "close T1", "show T2", "open O1", "control fmHelpBtn")
        Xunit.Assert.Contains("[control] fmCboProject list: Alpha | Beta | Gamma", HostRun.Printed(run, "control fmCboProject"))
        Xunit.Assert.Contains("[control] fmTxtMaxHrs is hidden", HostRun.Printed(run, "control fmTxtMaxHrs 30"))
        ' The list offers the other tasks in the watched folder (T3 and T2, the latter under its
        ' project name), and leaves out T1 itself and O1.
        Xunit.Assert.Contains("[control] fmLstTasks = [ ] T3 | [x] Gamma - T2", HostRun.Printed(run, "control fmLstTasks ""Gamma - T2"""))
        Xunit.Assert.Contains("[control] fmTxtConTime = None", HostRun.Printed(run, "control fmTxtConTime 0:00"))
        Xunit.Assert.Contains("Talneno.chm::/Task Form.htm", run.StubLog)
        ' Linking T2 from T1's list gives it a sequence of the form number/word.
        Xunit.Assert.Matches("^@Sequence=\d+/\w+$", HostRun.Printed(run, "show T2").First(Function(l) l.StartsWith("@Sequence=")))
        ' Delta was typed into T1's combo before T1 was closed unsaved, yet T3's combo lists it.
        Xunit.Assert.Contains("[control] fmCboProject list: Alpha | Beta | Delta | Gamma", HostRun.Printed(run, "control fmCboProject", 2))
        ' An exact "@Sequence=" line means the repeated action on T2 leaves its sequence empty.
        Xunit.Assert.Contains("@Sequence=", HostRun.Printed(run, "show T2", 2))
        ' O1's window lacks the add-in page, so the help button has nothing to act on.
        Xunit.Assert.Contains("[error] no open window shows the Talneno page", HostRun.Printed(run, "control fmHelpBtn", 2))
    End Sub

    <Fact>
    Public Sub CTEWindowRibbon()
        ' Lunch is a plain appointment, not a CTE, so its window has no "Open Task" button. For
        ' CTE a, Complete and Pin update the item, and "Open Task" then opens T1.
        Dim run = HostRun.Run("start", "task T1 TotalWork=120", "set T1 @TaskEntryID={T1} @CTEs=1", "save T1",
                       CteScript.Cte("a", "T1", "2030-03-04T09:00", "2030-03-04T10:00"), "appointment Lunch Start=2030-03-04T12:00 End=2030-03-04T13:00",
                       "open Lunch", "click ""Open Task""", "close Lunch", "open a", "click Complete", "click Pin", "show a",
                       "click Pinned", "click Pin", "answer Yes", "click ""Open Task""", "show T1", "show a")
        Xunit.Assert.Contains("[error] no button Open Task", HostRun.Printed(run, "click ""Open Task"""))
        Dim a = HostRun.Printed(run, "show a")
        Xunit.Assert.Contains("Completed=True", a)
        Xunit.Assert.Contains("@Pinned=True", a)
        ' Pinning gives the subject a leading "^".
        Xunit.Assert.Contains("Subject=^a", a)
        Xunit.Assert.Empty(HostRun.Printed(run, "click Pinned"))
        ' Completing the one-hour a credits T1 with 60 minutes.
        Xunit.Assert.Contains("ActualWork=60", HostRun.Printed(run, "show T1"))
        Xunit.Assert.Contains("[window] page=Talneno AddIn 2007.Talneno Form Region", HostRun.Printed(run, "show T1"))
        Xunit.Assert.DoesNotContain(HostRun.Printed(run, "show a", 2), Function(l) l.StartsWith("[window]"))
    End Sub

    <Fact>
    Public Sub ContextMenuOpenTask()
        ' The menu is opened twice: first with only Lunch selected, then with CTE a and Lunch
        ' selected together.
        Dim run = HostRun.Run("start", "task T1 TotalWork=120", "set T1 @TaskEntryID={T1} @CTEs=1", "save T1",
                       CteScript.Cte("a", "T1", "2030-03-04T09:00", "2030-03-04T10:00"), "appointment Lunch Start=2030-03-04T12:00 End=2030-03-04T13:00",
                       "switch Calendar", "select Lunch", "menu", "menu close", "select a Lunch", "menu", "click ""Open Task""", "show T1")
        ' An exact "[menu] " line expects a menu with no add-in entry when only a plain
        ' appointment is selected.
        Xunit.Assert.Contains("[menu] ", HostRun.Printed(run, "menu"))
        Xunit.Assert.Contains("[menu] Open Tas&k", HostRun.Printed(run, "menu", 2))
        Xunit.Assert.Contains("[window] page=Talneno AddIn 2007.Talneno Form Region", HostRun.Printed(run, "show T1"))
    End Sub

    <Fact>
    Public Sub ExplorerTrackingAndToolbar()
        ' The host version is set before start. O1 is outside the configured tasks folder, but its
        ' Split field makes it tracked when selected. The toolbar button is clicked before and
        ' after the scheduler is started.
        Dim run = HostRun.Run("version 12.0.0.6680", "folder Other tasks", "start",
                       "task O1 TotalWork=60 Split=True ""Ignore Task=False"" in Other", "switch Other", "select O1",
                       "set O1 ActualWork=30", "save O1", "show O1", "click Tas&kline", "scheduler start", "click Tas&kline", "close")
        Dim o1 = HostRun.Printed(run, "show O1")
        Xunit.Assert.Contains("Status=olTaskInProgress", o1)
        ' 60 minutes of work minus 30 minutes of actual work leaves 30, and work done marks the
        ' task as in progress.
        Xunit.Assert.Contains("Work Remaining=30", o1)
        Xunit.Assert.Contains("@PrevAW=30", o1)
        ' Started once; pressed again while the scheduler's window is up, it says so and starts none.
        Xunit.Assert.Equal({"Talneno "}, run.StubLog.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries))
        ' Blank lines are filtered out so that only the dialog and its reply are compared.
        Xunit.Assert.Equal({"[dialog] Talneno is already running.", "[answer] OK"}, HostRun.Printed(run, "click Tas&kline", 2).Where(Function(l) l <> "").ToArray())
    End Sub

    <Fact>
    Public Sub AutomationService()
        ' TasksFolder and LabelMap change after start. O0 is made before ReloadOptions and O1
        ' after it. T1 stays open while ClearOpenTaskList and RegenerateList run. L is saved once
        ' between TaskUpdateStarted and TaskUpdateEnded, and once after.
        Dim run = HostRun.Run("folder Other tasks", "start", "task T1 TotalWork=60 ""Categories=Work, Home"" Project=Alpha",
                       "task T2 TotalWork=60 Categories=Work Project=Beta", "set T1 @TaskEntryID={T1}", "save T1",
                       CteScript.Cte("a", "T1", "2030-03-04T09:00", "2030-03-04T10:00"),
                       "call Version", "call GetTaskInfo 0", "call GetTaskInfo 1", "call GetTaskInfo 2",
                       "option TasksFolder {Other}/{store}", "option LabelMap ""<Not Started Tasks>,5,<Completed Tasks>,2""",
                       "task O0 TotalWork=60 in Other", "call ReloadOptions", "task O1 TotalWork=60 in Other", "show O0", "show O1",
                       "call UpdateCTElabels", "show a", "open T1", "call ClearOpenTaskList", "set T1 TotalWork=90", "show T1",
                       "call RegenerateList", "set T1 TotalWork=120", "show T1",
                       "task L TotalWork=60 in Other", "scheduler start", "call TaskUpdateStarted", "set L ActualWork=30", "save L", "show L",
                       "call TaskUpdateEnded", "set L ActualWork=40", "save L", "show L")
        Xunit.Assert.Contains("[result] 4.0", HostRun.Printed(run, "call Version"))
        ' Categories from all tasks are merged without duplicates, and the space after the comma
        ' is dropped.
        Xunit.Assert.Contains("[result] Work,Home", HostRun.Printed(run, "call GetTaskInfo 0"))
        Xunit.Assert.Contains("[result] ""Alpha"",""Beta""", HostRun.Printed(run, "call GetTaskInfo 1"))
        Xunit.Assert.Equal({"[dialog] GetTaskInfo invalid whichInfo: 2", "[answer] OK", "[result] "}, HostRun.Printed(run, "call GetTaskInfo 2"))
        ' O0 was added before ReloadOptions, so the new tasks folder was not yet watched and O0
        ' gets no Split field.
        Xunit.Assert.DoesNotContain(HostRun.Printed(run, "show O0"), Function(l) l.StartsWith("Split="))
        Xunit.Assert.Contains("Split=True", HostRun.Printed(run, "show O1"))
        ' UpdateCTElabels applies the reloaded LabelMap, giving the open CTE a the not-started
        ' label 5.
        Xunit.Assert.Contains("Label=5", HostRun.Printed(run, "show a"))
        ' After ClearOpenTaskList, the open T1 is no longer followed, so raising TotalWork to 90
        ' does not update Work Remaining.
        Xunit.Assert.Contains("Work Remaining=0", HostRun.Printed(run, "show T1"))
        ' RegenerateList puts T1 back in the list, so TotalWork 120 with no actual work gives Work
        ' Remaining 120.
        Xunit.Assert.Contains("Work Remaining=120", HostRun.Printed(run, "show T1", 2))
        ' While the scheduler runs and updates tasks, their changes are left alone; after TaskUpdateEnded they are processed.
        Xunit.Assert.Contains("@PrevAW=0", HostRun.Printed(run, "show L"))
        Xunit.Assert.Contains("@PrevAW=40", HostRun.Printed(run, "show L", 2))
    End Sub

    <Fact>
    Public Sub ClosedWindowsLeaveTheLists()
        ' T1 is changed once while open and once after its window closes, then reopened and
        ' changed again. The final "close" shuts the host.
        Dim run = HostRun.Run("start", "task T1 TotalWork=60", "open T1", "set T1 TotalWork=90", "close T1", "set T1 TotalWork=120", "show T1",
                       "open T1", "set T1 TotalWork=150", "close T1", "show T1", "close")
        ' The 120 set after closing is not picked up, so Work Remaining still reflects the 90 set
        ' while the window was open.
        Xunit.Assert.Contains("Work Remaining=90", HostRun.Printed(run, "show T1"))
        Xunit.Assert.Contains("Work Remaining=150", HostRun.Printed(run, "show T1", 2))
        ' No step, including the closes, should raise any dialog.
        Xunit.Assert.DoesNotContain("[dialog]", run.Output)
    End Sub

End Class
