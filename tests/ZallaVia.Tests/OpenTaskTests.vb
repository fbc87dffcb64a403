' OpenTask on a task open in a window: what Write refuses, A1 / ABC / @99 / Importance, constraint date <-> start / due.
' Every run is the Standard edition. None of Write's checks is Pro-only (the page hides the max-time fields in Standard,
' but stored values are still checked); working-hours matching is Pro-only, so Standard leaves Working Hours blank.
Imports Xunit

Public Class OpenTaskTests

    <Fact>
    Public Sub Write_UnrecognisedConstraintShowsMessageAndCancelsSave()
        Dim run = HostRun.Run("start", "task Bad TotalWork=60", "open Bad",
                              "set Bad ActualWork=30 Constraint=Bogus", "save Bad", "show Bad")
        Xunit.Assert.Contains(HostRun.Printed(run, "save Bad"), Function(l) l.StartsWith("[dialog] The scheduling constraint ""Bogus"" is not recognized."))
        ' A save that goes through lets the task tracker store @PrevAW.
        Xunit.Assert.Contains("@PrevAW=0", HostRun.Printed(run, "show Bad"))
    End Sub

    ' Each task gets ActualWork 30 and one bad field; a cancelled save leaves @PrevAW at 0.
    <Fact>
    Public Sub Write_EachBadFieldShowsItsMessageAndCancelsSave()
        Dim cases = {
            "WB|Constraint=""Work between"" ""Constraint Date""=2024-03-04T00:00",
            "SO|Constraint=""Start on"" ""Constraint Date""=2100-01-04T00:00",
            "Day|""Min Split""=60 ""Max Time Per Day""=30",
            "Week|""Min Split""=60 ""Max Time Per Day""=120 ""Max Time Per Week""=30",
            "Pri|A1=1X", "Dec|A1=A1.5", "Num|A1=1.5",
            "Day0|""Min Split""=60 ""Max Time Per Week""=30",
            "Ign|""Ignore Task""=True ""Scheduled Start""=2024-03-04T09:00 A1=1X ""Min Split""=60 ""Max Time Per Day""=30 Constraint=""Work between"""}
        Dim lines As New List(Of String) From {"start"}
        For Each c In cases
            Dim p = c.Split("|"c)
            lines.AddRange({"task " & p(0) & " TotalWork=60", "open " & p(0), "set " & p(0) & " ActualWork=30 " & p(1), "save " & p(0), "close " & p(0), "show " & p(0)})
        Next
        Dim run = HostRun.Run(lines.ToArray())

        Xunit.Assert.Contains("[dialog] Please enter a valid 'To' date for the Work Between constraint.", HostRun.Printed(run, "save WB"))
        Xunit.Assert.Contains("[dialog] Please correct the ""Start on"" date. Only dates in the range 1/1/1901 to 31/12/2099 are supported.", HostRun.Printed(run, "save SO"))
        Xunit.Assert.Contains("[dialog] Task ""Day"": Max time per day must be greater than or equal to Minimum split.", HostRun.Printed(run, "save Day"))
        Xunit.Assert.Contains("[dialog] Task ""Week"": Max time per week must be greater than or equal to Minimum split.", HostRun.Printed(run, "save Week"))
        For Each t In {"Pri", "Dec", "Num"}
            Xunit.Assert.Contains("[dialog] Please check the value you have entered for 'Priority (A1)'. This must start with a letter, A-Z, optionally followed by a number in the range 0 to 99. For example, A05, B52, P45 etc", HostRun.Printed(run, "save " & t))
        Next
        For Each t In {"WB", "SO", "Day", "Week", "Pri", "Dec", "Num"}
            Xunit.Assert.Contains("@PrevAW=0", HostRun.Printed(run, "show " & t))
        Next
        ' No per-day limit: the per-week limit is not checked either, and the save goes through.
        Xunit.Assert.DoesNotContain(HostRun.Printed(run, "save Day0"), Function(l) l.StartsWith("[dialog]"))
        Xunit.Assert.Contains("@PrevAW=30", HostRun.Printed(run, "show Day0"))
        ' An ignored task skips the constraint, limit and A1 checks; its save clears the scheduled start.
        Xunit.Assert.DoesNotContain(HostRun.Printed(run, "save Ign"), Function(l) l.StartsWith("[dialog]"))
        Xunit.Assert.Contains("Scheduled Start=4501-01-01T00:00", HostRun.Printed(run, "show Ign"))
    End Sub

    <Fact>
    Public Sub Write_ForceCategoryAsksForNewTasksAndClearedCategoriesOnly()
        Dim run = HostRun.Run("option ForceCategory 1", "category Home Garden", "start", "answer Garden", "task Fence TotalWork=30", "show Fence",
                              "task Cat TotalWork=60 Categories=Work", "answer Cancel", "task New TotalWork=60",
                              "open Cat", "answer Cancel", "set Cat Categories="""" ActualWork=30", "save Cat", "close Cat", "show Cat",
                              "open New", "set New ActualWork=30", "save New", "close New", "show New")
        ' A new task (ItemAdd's save) without categories is asked for one from Outlook's list.
        Xunit.Assert.Contains("[answer] Garden + OK", HostRun.Printed(run, "task Fence TotalWork=30"))
        Xunit.Assert.Contains("Categories=Garden", HostRun.Printed(run, "show Fence"))
        Xunit.Assert.Contains("[dialog] Please enter a Category for task ""New"" ", HostRun.Printed(run, "task New TotalWork=60"))
        Xunit.Assert.DoesNotContain(HostRun.Printed(run, "task Cat TotalWork=60 Categories=Work"), Function(l) l.StartsWith("[dialog]"))
        ' An existing task whose categories were cleared is asked; Cancel refuses the save.
        Xunit.Assert.Contains("[dialog] Please enter a Category for task ""Cat"" ", HostRun.Printed(run, "save Cat"))
        Xunit.Assert.Contains("@PrevAW=0", HostRun.Printed(run, "show Cat"))
        ' An existing task opened without categories is never asked.
        Xunit.Assert.DoesNotContain(HostRun.Printed(run, "save New"), Function(l) l.StartsWith("[dialog]"))
        Xunit.Assert.Contains("@PrevAW=30", HostRun.Printed(run, "show New"))
    End Sub

    <Theory>
    <InlineData(1, "olImportanceHigh", "olImportanceLow", "A42")>
    <InlineData(0, "olImportanceNormal", "olImportanceNormal", "C42")>
    Public Sub SyncPriA1_KeepsA1AbcAnd99InStepAndImportanceOnlyWhenSet(ByVal sync As Integer, ByVal importanceAfterA1 As String, ByVal importanceAfterAbc As String, ByVal a1AfterImportance As String)
        Dim run = HostRun.Run("option SyncPriA1 " & sync, "option HoursList ""Office,9-5""", "option MatchHours 2", "start",
                              "task Q TotalWork=60", "open Q",
                              "set Q A1=a5", "show Q", "set Q ABC=c", "show Q", "set Q @99=42", "show Q",
                              "set Q Importance=olImportanceHigh", "show Q", "set Q Project=Office", "show Q")
        Dim shown = Function(n As Integer) HostRun.Printed(run, "show Q", n)
        Xunit.Assert.Contains("A1=A05", shown(1))
        Xunit.Assert.Contains("ABC=A", shown(1))
        Xunit.Assert.Contains("@99=5", shown(1))
        Xunit.Assert.Contains("Importance=" & importanceAfterA1, shown(1))
        Xunit.Assert.Contains("A1=C05", shown(2))
        Xunit.Assert.Contains("Importance=" & importanceAfterAbc, shown(2))
        Xunit.Assert.Contains("A1=C42", shown(3))
        Xunit.Assert.Contains("@99=42", shown(3))
        Xunit.Assert.Contains("A1=" & a1AfterImportance, shown(4))
        ' Matching working hours to the project is Pro-only.
        Xunit.Assert.Contains("Working Hours=", shown(5))
    End Sub

    <Fact>
    Public Sub UpdateStartAndDue_ConstraintDateAndTaskDatesFollowEachOther()
        Dim run = HostRun.Run("option UpdateStartAndDue 1", "start",
                              "task S TotalWork=60 StartDate=2024-03-04 DueDate=2024-03-08", "open S",
                              "set S Constraint=""Start on""", "show S",
                              "set S ""Constraint Date""=2024-03-11", "show S",
                              "set S StartDate=2024-03-13", "show S",
                              "set S @ConTime=2024-01-01T14:30", "save S", "show S", "close S",
                              "task F TotalWork=60 StartDate=2024-03-01 DueDate=2024-03-04", "open F",
                              "set F Constraint=""Finish on""", "show F",
                              "set F ""Constraint Date""=2024-03-10", "show F")
        ' A start constraint takes the start date, a finish constraint the due date.
        Xunit.Assert.Contains("Constraint Date=2024-03-04T00:00", HostRun.Printed(run, "show S", 1))
        Xunit.Assert.Contains("Constraint Date=2024-03-04T00:00", HostRun.Printed(run, "show F", 1))
        ' Start follows the constraint date, and the constraint date follows start.
        Xunit.Assert.Contains("StartDate=2024-03-11T00:00", HostRun.Printed(run, "show S", 2))
        Xunit.Assert.Contains("Constraint Date=2024-03-13T00:00", HostRun.Printed(run, "show S", 3))
        ' Saving adds the constraint time to the constraint date.
        Xunit.Assert.Contains("Constraint Date=2024-03-13T14:30", HostRun.Printed(run, "show S", 4))
        ' Due follows a finish constraint date and start keeps the task's length.
        Dim f = HostRun.Printed(run, "show F", 2)
        Xunit.Assert.Contains("DueDate=2024-03-10T00:00", f)
        Xunit.Assert.Contains("StartDate=2024-03-07T00:00", f)
    End Sub

End Class
