Imports Microsoft.Win32
Imports Xunit
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' Shared by the test classes: builds unsaved items in the default folders and runs code with
''' temporary option values stored in the registry.
''' </summary>
Friend Module TestSupport
    ''' <summary>An unsaved task in the stand-in's Tasks folder carrying all the Talneno fields.</summary>
    Function NewTask(app As OutlookStub.OutlookApp) As OutlookStub.OutlookTaskItem
        ' Items.Add on the default Tasks folder is cast to the concrete task type so tests can
        ' call SetField and GetField directly.
        Dim task = CType(app.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderTasks).Items.Add(), OutlookStub.OutlookTaskItem)
        ' CheckOrAddUDFs must report success, so any test built on NewTask fails here, at setup,
        ' if the user fields cannot be added.
        Xunit.Assert.True(New TalnenoTask(task).CheckOrAddUDFs(True))
        Return task
    End Function

    ''' <summary>An unsaved calendar entry with its @Start and @End fields.</summary>
    Function NewCTE(app As OutlookStub.OutlookApp, start As Date, finish As Date) As OutlookStub.OutlookAppointmentItem
        Dim cte = CType(app.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar).Items.Add(), OutlookStub.OutlookAppointmentItem)
        ' The token tests pass their 9:00 and 10:30 times here and expect those times in the
        ' computed subjects.
        cte.SetField("@Start", start)
        cte.SetField("@End", finish)
        Return cte
    End Function

    ''' <summary>Runs with the option values (name, String or Integer value, ...) stored, then deletes them.</summary>
    Sub WithOptions(run As Action, ParamArray nameValues As Object())
        ' Arguments are consumed in name/value pairs, so nameValues needs an even length: an odd
        ' count throws IndexOutOfRangeException on the last name.
        Try
            For i = 0 To nameValues.Length - 1 Step 2
                ' The value's runtime type picks the storage. A String is saved as text, and
                ' anything else goes through CInt to a DWORD, so booleans are passed as 0 or -1.
                If TypeOf nameValues(i + 1) Is String Then
                    RegistryUtils.SaveTalnenoOptionString(CStr(nameValues(i)), CStr(nameValues(i + 1)))
                Else
                    RegistryUtils.SaveTalnenoOptionIDWORD(CStr(nameValues(i)), CInt(nameValues(i + 1)))
                End If
            Next
            ' Settings are cached, so the cache is cleared after writing. Otherwise run could see
            ' values read before these options were stored.
            TalnenoSetting.InvalidateSettingsCache()
            run()
        Finally
            ' Cleanup deletes every named value even when run or the save loop threw. DeleteValue
            ' with False does not throw for a value that was never written.
            For i = 0 To nameValues.Length - 1 Step 2
                RegistryUtils.TalnenoOptionsRegKey.DeleteValue(CStr(nameValues(i)), False)
            Next
            ' Clearing the cache again keeps the temporary values from reaching tests that run
            ' later.
            TalnenoSetting.InvalidateSettingsCache()
        End Try
    End Sub
End Module

Public Class SettingsTests
    <Fact>
    Public Sub AbsentValuesGiveDefaults()
        ' Clearing the cache first makes these defaults come from the registry, not from values
        ' cached by an earlier test. It assumes none of these options are stored for the current
        ' user.
        TalnenoSetting.InvalidateSettingsCache()
        Xunit.Assert.False(TalnenoSetting.TalnenoPro)
        ' The booleans are compared as one array, so the expected order must match the settings
        ' listed below, item by item.
        Xunit.Assert.Equal({False, True, False, False, True, True, False, False, True, False, True, False, False},
            {TalnenoSetting.keepProgressRecord, TalnenoSetting.closeCTE, TalnenoSetting.showProjects,
             TalnenoSetting.updateStartAndDue, TalnenoSetting.enableTimesTokens, TalnenoSetting.snap,
             TalnenoSetting.MSforADEs, TalnenoSetting.syncPriA1, TalnenoSetting.defaultIgnoreTask,
             TalnenoSetting.forceCategory, TalnenoSetting.clearSchedDatesIfIgnored,
             TalnenoSetting.TalnenoTabAllFolders, TalnenoSetting.moveCompletedTasks})
        Xunit.Assert.Equal(30, TalnenoSetting.snapMinutes)
        Xunit.Assert.Equal(0, TalnenoSetting.copyCatsToProject)
        Xunit.Assert.Equal(TalnenoSetting.INITIAL_TOP_PAGE.TP_TALNENO, TalnenoSetting.initialPage)
        ' Joining the seven string settings checks they are all empty in one assertion, since any
        ' non-empty one makes the result non-empty.
        Xunit.Assert.Equal("", TalnenoSetting.tasksFolder & TalnenoSetting.compTasksFolder & TalnenoSetting.outputCalFolder &
                           TalnenoSetting.projects & TalnenoSetting.hoursList & TalnenoSetting.LabelMap & TalnenoSetting.movedTaskFolders)
        ' These four template defaults are what the token tests rely on when they only clear the
        ' cache.
        Xunit.Assert.Equal("<AlignStartEndTime><TaskSubject> [<Work>]", TalnenoSetting.SubjectTemplate)
        Xunit.Assert.Equal("[X] <AlignStartEndTime><TaskSubject> [<TaskWorkDone>]", TalnenoSetting.CompletedTemplate)
        Xunit.Assert.Equal("<TaskSubject>", TalnenoSetting.SubjectMsTemplate)
        Xunit.Assert.Equal("[X] <TaskSubject>", TalnenoSetting.CompletedMsTemplate)
    End Sub

    <Fact>
    Public Sub StoredValuesAreReadOnceUntilInvalidated()
        ' Every option listed after the lambda is written before it runs and deleted afterwards.
        WithOptions(
            Sub()
                Xunit.Assert.False(TalnenoSetting.closeCTE)
                Xunit.Assert.True(TalnenoSetting.keepProgressRecord)      ' True is saved as -1
                Xunit.Assert.True(TalnenoSetting.MSforADEs)               ' any nonzero is True
                Xunit.Assert.False(TalnenoSetting.syncPriA1)              ' -5001 marks an absent value
                Xunit.Assert.Equal(0, TalnenoSetting.snapMinutes)         ' zero is a valid value
                Xunit.Assert.Equal(TalnenoSetting.INITIAL_TOP_PAGE.TP_TASK, TalnenoSetting.initialPage)
                ' Stored integers map straight to the enums: InitialPage 0 gives TP_TASK, Stage 9
                ' gives REG_STAGE_DONE and MatchHours 2 gives MATCH_PROJ_ONLY.
                Xunit.Assert.Equal(TalnenoSetting.REG_STAGE.REG_STAGE_DONE, TalnenoSetting.stage)
                Xunit.Assert.Equal(TalnenoSetting.WKING_HRS_MATCH.MATCH_PROJ_ONLY, TalnenoSetting.matchHours)
                ' Projects3 is stored as "  A,B  " and read back trimmed through the projects
                ' setting.
                Xunit.Assert.Equal("A,B", TalnenoSetting.projects)
                Xunit.Assert.Equal("E/S", TalnenoSetting.tasksFolder)
                Xunit.Assert.Equal("", TalnenoSetting.SubjectTemplate)    ' empty is not absent
                Xunit.Assert.Equal("[Done] <TaskSubject>", TalnenoSetting.CompletedTemplate)

                ' A direct registry write after the first read stays unseen until
                ' InvalidateSettingsCache, which shows values are read once and then cached.
                RegistryUtils.SaveTalnenoOptionBool("closeCTE", True)
                Xunit.Assert.False(TalnenoSetting.closeCTE)
                TalnenoSetting.InvalidateSettingsCache()
                Xunit.Assert.True(TalnenoSetting.closeCTE)
            End Sub,
            "closeCTE", 0, "KeepProgressRecord", -1, "MSallDayEvents", 2, "SyncPriA1", -5001, "SnapMinutes", 0,
            "InitialPage", 0, "Stage", 9, "MatchHours", 2, "Projects3", "  A,B  ", "TasksFolder", "E/S", "SubjectTemplate", "",
            "CompletedTemplate", "[Done] <TaskSubject>")
    End Sub

    ' Outlook's working day and week come from its Tasks options key, 480 and 2400 when absent or bad.
    <Fact>
    Public Sub MinsPerDayWeekFromOutlookOptions()
        Const officeKey = "Software\Microsoft\Office"
        Const tasksKey = officeKey & "\14.0\Outlook\Options\Tasks"
        OutlookSetting.Init(New OutlookStub.OutlookApp())
        Dim day, week As Integer
        ' Whether the Office key existed beforehand decides the cleanup: only the Tasks subkey is
        ' removed if it did, otherwise the whole Office key that CreateSubKey created.
        Dim hadOffice = Registry.CurrentUser.OpenSubKey(officeKey) IsNot Nothing
        ' The Tasks options key must be absent at the start, or the default-value checks below
        ' would read real user values.
        Xunit.Assert.Null(Registry.CurrentUser.OpenSubKey(tasksKey))
        OutlookSetting.GetMinsPerDayWeek(day, week)
        ' With no key, the defaults are 480 minutes per day and 2400 per week.
        Xunit.Assert.Equal({480, 2400}, {day, week})
        Xunit.Assert.Equal(15, OutlookSetting.GetCalRemindDefault())
        Try
            Dim key = Registry.CurrentUser.CreateSubKey(tasksKey)
            ' A valid day value and a rejected week value are stored together, showing each value
            ' falls back on its own: the result is 420 and 2400.
            key.SetValue("UnitsPerDay", 420, RegistryValueKind.DWord)
            key.SetValue("UnitsPerWeek", -858993460, RegistryValueKind.DWord)
            key.Close()
            OutlookSetting.GetMinsPerDayWeek(day, week)
            Xunit.Assert.Equal({420, 2400}, {day, week})
        Finally
            ' Cleanup runs even if an assertion fails, so the test leaves the registry as it found
            ' it.
            If hadOffice Then Registry.CurrentUser.DeleteSubKeyTree(tasksKey) Else Registry.CurrentUser.DeleteSubKeyTree(officeKey)
        End Try
    End Sub
End Class
