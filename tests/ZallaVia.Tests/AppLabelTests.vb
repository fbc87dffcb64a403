Imports Xunit
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class AppLabelTests
    ''' <summary>
    ''' Each entry is a quoted name and then its label number: category Work 7, project Alpha 6,
    ''' working hours Office 8, high priority 4, milestones 3, completed 2, not started 5.
    ''' </summary>
    Private Const FullMap = """[Cat] Work"",7,""[Proj] Alpha"",6,""[Hours] Office"",8,""<High Priority>"",4," &
                            """<Milestones>"",3,""<Completed Tasks>"",2,""<Not Started Tasks>"",5"
    Private ReadOnly m_app As New OutlookStub.OutlookApp()

    Private Shared Function Labels(map As String) As AppLabel
        Dim result As AppLabel = Nothing
        ' The AppLabel is built inside WithOptions, with the LabelMap option given as map.
        WithOptions(Sub() result = New AppLabel(), "LabelMap", map)
        Return result
    End Function

    ' The first entry that matches wins: categories (whole names), project and hours ignoring case,
    ' priority, milestone (no total work), then completion.
    <Theory>
    <InlineData("Home, Work", "", "", Outlook.OlImportance.olImportanceNormal, 60, False, 7)>
    <InlineData("Workshop", "", "", Outlook.OlImportance.olImportanceNormal, 60, False, 5)>
    <InlineData("", "alpha", "", Outlook.OlImportance.olImportanceHigh, 60, False, 6)>
    <InlineData("", "", "OFFICE", Outlook.OlImportance.olImportanceNormal, 60, True, 8)>
    <InlineData("", "", "", Outlook.OlImportance.olImportanceHigh, 0, True, 4)>
    <InlineData("", "", "", Outlook.OlImportance.olImportanceNormal, 0, True, 3)>
    <InlineData("", "", "", Outlook.OlImportance.olImportanceNormal, 60, True, 2)>
    Public Sub GetLabelFirstMatchWins(cats As String, project As String, hours As String, importance As Outlook.OlImportance,
                                      totalWork As Integer, complete As Boolean, expected As Integer)
        Dim task = NewTask(m_app)
        ' The list separator comes from RegionalSettings, so the comma in "Home, Work" is swapped
        ' for it before the field is set.
        task.SetField("Categories", cats.Replace(",", RegionalSettings.g_listSep))
        task.SetField("Project", project)
        task.SetField("Working Hours", hours)
        task.SetField("Importance", importance)
        task.SetField("TotalWork", totalWork)
        ' Traced through FullMap, "Workshop" is not the whole name Work, and TotalWork 60 is not a
        ' milestone, so an incomplete task falls through to not started, giving 5. High importance
        ' with TotalWork 0 gives 4, not 3, because priority is checked before milestone.
        Xunit.Assert.Equal(expected, Labels(FullMap).GetLabel(New TalnenoTask(task), complete))
    End Sub

    ' No matching entry gives 0; an empty map gives -1 and SetAppLabel then writes nothing.
    <Fact>
    Public Sub NoMatchOrNoMap()
        Dim task As New TalnenoTask(NewTask(m_app))
        ' A normal-importance task does not match the low-priority entry, and nothing else is in
        ' the map, so the result is 0.
        Xunit.Assert.Equal(0, Labels("""<Low Priority>"",9").GetLabel(task, False))
        Dim empty = Labels("")
        Xunit.Assert.True(empty.IsEmpty())
        Xunit.Assert.Equal(-1, empty.GetLabel(task, False))
        Dim cte = NewCTE(m_app, Date.Today, Date.Today.AddHours(1))
        AppLabelProperty.SetAppLabel(cte, 4)
        ' With an empty map, SetAppLabel returns False and the label 4 set on the entry beforehand
        ' stays.
        Xunit.Assert.False(empty.SetAppLabel(task, cte, True))
        Xunit.Assert.Equal(4, cte.Label)
    End Sub

    ' Without a task only the completion entries count, and the label is written to the entry.
    <Fact>
    Public Sub UninitialisedTaskUsesCompletionEntries()
        Dim map = Labels(FullMap)
        Dim cte = NewCTE(m_app, Date.Today, Date.Today.AddHours(1))
        ' A TalnenoTask made with no task passes complete True and gets 2 (completed), then passes
        ' False and gets 5 (not started).
        Xunit.Assert.True(map.SetAppLabel(New TalnenoTask(), cte, True))
        Xunit.Assert.Equal(2, cte.Label)
        Xunit.Assert.True(map.SetAppLabel(New TalnenoTask(), cte, False))
        Xunit.Assert.Equal(5, cte.Label)
    End Sub
End Class
