Imports Xunit

''' <summary>
''' xUnit creates a new instance for each test, so each test gets its own application object and
''' task with 720 total minutes, 50% complete and 240 minutes remaining.
''' </summary>
Public Class TokenProcessorTests
    ''' <summary>
    ''' S to E is a 90-minute entry, which the work token shows as "1.5 h".
    ''' </summary>
    Private Shared ReadOnly S As Date = #3/4/2024 9:00:00 AM#
    Private Shared ReadOnly E As Date = #3/4/2024 10:30:00 AM#
    Private ReadOnly m_app As New OutlookStub.OutlookApp()
    Private ReadOnly m_task As OutlookStub.OutlookTaskItem

    Public Sub New()
        OutlookSetting.Init(m_app)
        m_task = NewTask(m_app)
        ' The subject carries the "T: " prefix recorded in @Prefix, yet the expected output of
        ' <TaskSubject> is "Plan", so the token strips that prefix.
        m_task.SetField("Subject", "T: Plan")
        m_task.SetField("@Prefix", "T: ")
        m_task.SetField("TotalWork", 720)
        m_task.SetField("PercentComplete", 50)
        m_task.SetField("Work Remaining", 240)
    End Sub

    ''' <summary>
    ''' The computed subject comes back through the ByRef result, and CalcCTEsubject's Boolean is
    ''' passed back through changed.
    ''' </summary>
    Private Function Calc(cte As OutlookStub.OutlookAppointmentItem, Optional ByRef changed As Boolean = False) As String
        Dim result As String = Nothing
        changed = New TokenProcessor().CalcCTEsubject(New TalnenoTask(m_task), New TalnenoApp(cte), result)
        Return result
    End Function

    ''' <summary>
    ''' Both the normal and the ms template are set to the same text, so the result does not depend
    ''' on which one the entry selects. Both are removed afterwards.
    ''' </summary>
    Private Function Subject(template As String, Optional cte As OutlookStub.OutlookAppointmentItem = Nothing) As String
        Dim result As String = Nothing
        WithOptions(Sub() result = Calc(If(cte, NewCTE(m_app, S, E))), "SubjectTemplate", template, "SubjectMsTemplate", template)
        Return result
    End Function

    ' Completion and zero total work pick the template; a pinned entry gets a leading caret.
    <Theory>
    <InlineData(False, 720, False, "{0}Plan [1.5 h]")>
    <InlineData(True, 720, False, "[X] {0}Plan [1 d]")>
    <InlineData(False, 0, False, "Plan")>
    <InlineData(True, 0, False, "[X] Plan")>
    <InlineData(False, 720, True, "^{0}Plan [1.5 h]")>
    <InlineData(True, 0, True, "^[X] Plan")>
    Public Sub DefaultTemplates(complete As Boolean, totalWork As Integer, pinned As Boolean, expected As String)
        ' Clearing the cache lets the default templates apply rather than options cached by
        ' another test.
        TalnenoSetting.InvalidateSettingsCache()
        m_task.SetField("TotalWork", totalWork)
        Dim cte = NewCTE(m_app, S, E)
        cte.SetField("Completed", complete)
        cte.SetField("@Pinned", pinned)
        ' <AlignStartEndTime> expands to the start and end in the short time format plus a space.
        ' The expected text inserts it at {0}, and the zero-total-work rows have no {0}, so
        ' nothing is inserted there.
        Dim align = S.ToString("t") & "-" & E.ToString("t") & " "
        ' The expected decimal point is swapped for the regional separator, so "1.5 h" also
        ' matches where the separator is a comma.
        Xunit.Assert.Equal(String.Format(expected.Replace(".", RegionalSettings.g_decimalSeparator), align), Calc(cte))
    End Sub

    ' Every token; values are not expanded again and an unknown token stays.
    <Fact>
    Public Sub TokensAreReplaced()
        Dim schedStart = #3/5/2024 8:00:00 AM#, schedEnd = #3/6/2024 5:00:00 PM#, actStart = #3/1/2024 1:15:00 PM#
        m_task.SetField("Scheduled Start", schedStart)
        m_task.SetField("Scheduled End", schedEnd)
        m_task.SetField("Actual Start", actStart)
        ' Project holds "<Work>", and the expected output keeps it literally, so inserted values
        ' are not expanded a second time.
        m_task.SetField("Project", "<Work>")
        m_task.SetField("A1", "A1x")
        m_task.SetField("Categories", "Home")
        m_task.SetField("Working Hours", "Office")
        m_task.SetField("Body", "note")
        Dim h = "1" & RegionalSettings.g_decimalSeparator & "5"
        ' The expected values imply a 480-minute day: 720 total shows as 1.5 d, 720 minus 240
        ' remaining shows as 1 d done, and 240 shows as 4 h.
        Dim expected = {"Plan", h & " h", S.ToString("d"), S.ToString("t"), E.ToString("d"), E.ToString("t"),
            h & " d", "1 d", "4 h", schedStart.ToString("d"), schedStart.ToString("t"), schedEnd.ToString("d"),
            schedEnd.ToString("t"), actStart.ToString("g"), "", "", "<Work>", "<Bogus>", "", "A1x", "Home", "", "", "[N]", ""}
        Dim actual = Subject("<TaskSubject>|<Work>|<StartDate>|<StartTime>|<EndDate>|<EndTime>|<TaskTotalWork>|" &
            "<TaskWorkDone>|<TaskWorkRem>|<TaskStartDate>|<TaskStartTime>|<TaskEndDate>|<TaskEndTime>|" &
            "<TaskActualStart>|<AlignStartTime>|<TaskRole>|<TaskProject>|<Bogus>|<TaskCompanies>|<TaskA1>|" &
            "<TaskCategories>|<TaskHours>|<TaskContacts>|<TaskNotes>|<TaskAttach>")
        ' Splitting on "|" pairs each token with its expected value, which relies on no value
        ' containing "|".
        Xunit.Assert.Equal(expected, actual.Split("|"c))
    End Sub

    ' Percent done is derived work over total work, rounded half to even; zero total work uses PercentComplete.
    <Theory>
    <InlineData(720, 50, 240, "67%|33%")>
    <InlineData(800, 50, 500, "38%|62%")>
    <InlineData(0, 50, 0, "|100%")>
    <InlineData(0, 100, 0, "100%|0%")>
    Public Sub PercentTokens(totalWork As Integer, percent As Integer, remaining As Integer, expected As String)
        m_task.SetField("TotalWork", totalWork)
        m_task.SetField("PercentComplete", percent)
        m_task.SetField("Work Remaining", remaining)
        ' Worked: 720 total with 240 remaining is 480 done, so 66.7% becomes 67% and the rest 33%.
        ' 800 with 500 remaining gives 37.5%, rounded half to even to 38%, with 62% left. With
        ' zero total, 50% leaves <Task%Complete> empty.
        Xunit.Assert.Equal(expected, Subject("<Task%Complete>|<Task%Rem>"))
    End Sub

    ' An all-day entry takes its duration from the Work field.
    <Fact>
    Public Sub AllDayEntryWorkComesFromField()
        Dim cte = NewCTE(m_app, S, E)
        ' An all-day entry takes its length from Work, so 120 minutes shows as 2 h whatever its
        ' start and end.
        cte.AllDayEvent = True
        cte.SetField("Work", 120)
        Xunit.Assert.Equal("2 h", Subject("<Work>", cte))
    End Sub

    <Fact>
    Public Sub AlignStartEndTimeNeedsValidTimesAndSetting()
        Xunit.Assert.Equal(S.ToString("t") & "-" & E.ToString("t") & " ", Subject("<AlignStartEndTime>"))
        ' A start equal to the end is not a usable time range, so the token expands to "Error!".
        Xunit.Assert.Equal("Error!", Subject("<AlignStartEndTime>", NewCTE(m_app, S, S)))
        Dim result As String = Nothing
        ' With enableTimesTokens set to 0, the token expands to an empty string even with valid
        ' times.
        WithOptions(Sub() result = Calc(NewCTE(m_app, S, E)), "SubjectTemplate", "<AlignStartEndTime>", "enableTimesTokens", 0)
        Xunit.Assert.Equal("", result)
    End Sub

    ' True only when the new subject differs from the entry's current subject.
    <Fact>
    Public Sub CalcCTEsubjectReportsChange()
        TalnenoSetting.InvalidateSettingsCache()
        Dim cte = NewCTE(m_app, S, E)
        Dim changed As Boolean
        ' A fresh entry's subject differs from the computed one, so changed is True. Storing the
        ' result as the subject makes the second call report False.
        cte.Subject = Calc(cte, changed)
        Xunit.Assert.True(changed)
        Calc(cte, changed)
        Xunit.Assert.False(changed)
    End Sub
End Class
