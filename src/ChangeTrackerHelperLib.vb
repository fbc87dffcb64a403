' Finds the Outlook task that a calendar entry is linked to, collects the calendar entries that
' belong to a task, and keeps those entries tidy by merging touching ones, snapping times and
' updating subjects and labels. A task lookup first tries the stored entry and store IDs. If that
' fails it searches a chain of folders by the "@TaskEntryID" user property, and it can end by
' asking the user to pick a folder. A folder found that way is added to the persisted moved-folder
' list. Entry lists come from a Restrict filter on the same property. Labels come from one
' AppLabel instance that is created lazily and shared across the module.
Imports Microsoft.Office.Interop.Outlook
Imports System.Windows.Forms

Module ChangeTrackerHelperLib

    ''' <summary>
    ''' The FT values are shown inside the "task not found" prompt. FT_NO_ALERT_IF_TASK_NOT_FOUND
    ''' (9, since FT1 starts at 1) suppresses that prompt and the folder picker.
    ''' </summary>
    Enum FindTaskID
        FT1 = 1
        FT2
        FT3
        FT4
        FT5
        FT6
        FT7
        FT8
        FT_NO_ALERT_IF_TASK_NOT_FOUND
    End Enum

    ''' <summary>
    ''' Decides whether GetCTElistFromFolder adds "[AllDayEvent] = False" to its filter.
    ''' </summary>
    Enum INCLUDE_ADE
        INCLUDE_ALL_DAY_EVENTS
        EXCLUDE_ALL_DAY_EVENTS
    End Enum

    Enum CTE_LIST_SORT
        CTE_SORT_NONE
        CTE_SORT_ASCENDING
        CTE_SORT_DESCENDING
    End Enum

    ''' <summary>
    ''' Shared by SetLabel and LabelsDefined. It stays Nothing until first use through
    ''' LabelProcessor.
    ''' </summary>
    Private m_labelProcessor As AppLabel = Nothing

    ''' <summary>
    ''' Replaces the cached instance, so later label calls use a freshly built AppLabel rather than
    ''' the earlier one.
    ''' </summary>
    Sub ReloadAppLabel()
        m_labelProcessor = New AppLabel()
    End Sub

    Private Function LabelProcessor() As AppLabel
        If m_labelProcessor Is Nothing Then ReloadAppLabel()
        Return m_labelProcessor
    End Function

    ''' <summary>
    ''' Needs both IDs from the entry's properties. If either is blank it returns Nothing at once,
    ''' with no folder search and no prompt.
    ''' </summary>
    Function GetTask( _
            ByVal CTEprops As TalnenoApp, _
            ByVal FTID As FindTaskID) As TaskItem

    ' Returns Nothing if TaskStoreID or TaskEntryID not specified

        Dim task As TaskItem = Nothing
        Dim taskEntryID As String = CTEprops.TaskEntryID

        If IsNotBlank(taskEntryID) Then

            Dim taskStoreID As String = CTEprops.TaskStoreID
            If IsNotBlank(taskStoreID) Then
                task = GetTask(taskEntryID, taskStoreID, FTID)
            End If
        End If

        Return task

    End Function

    ''' <summary>
    ''' The direct ID lookup is tried first. Only when it yields Nothing does the slower folder
    ''' search run, and that search may prompt the user.
    ''' </summary>
    Function GetTask( _
            ByVal taskEntryID As String, _
            ByVal taskStoreID As String, _
            ByVal FTID As FindTaskID) As TaskItem

        Dim task As TaskItem = TaskFromID(taskEntryID, taskStoreID)

        If task Is Nothing Then
            task = FindTask(taskEntryID, FTID)
        End If

        Return task

    End Function

    ''' <summary>
    ''' Any failure, such as an unknown ID or an item that is not a task, ends up in the Catch and
    ''' returns Nothing, so the caller falls back to FindTask.
    ''' </summary>
    Private Function TaskFromID(ByVal entryID As String, ByVal storeID As String) As TaskItem

        Dim task As TaskItem = Nothing

        Try
            Dim item = g_nameSpace.GetItemFromID(entryID, storeID)

            If item IsNot Nothing Then

                ' The parent folder's task events are registered before the cast. If the cast then
                ' fails, the handler stays registered and the result is still Nothing.
                Globals.ThisAddIn.AddTasksEventHandler(GetParent(item))

                task = DirectCast(item, TaskItem)

            End If
        Catch ex As System.Exception
            ' The exception is discarded on purpose; the Nothing result is the only signal of
            ' failure.
            Dim dummy As System.Exception = ex
        End Try
        Return task

    End Function

    Private Function FindTask( _
            ByVal taskEntryID As String, _
            ByVal FTID As FindTaskID _
    ) As TaskItem

        ' tasksFolderID and compTasksFolderID record the entry IDs of folders already searched, so
        ' the later stages skip them.
        Dim movedTaskFolders As String = "", tasksFolderID As String = "", compTasksFolderID As String = ""

        ' Need to find the task

        ' Try tasksFolder (NB: could already be the folder containing the task); 
        ' may not be tasksFolder now (move task with tasksFolder open, select task, 
        ' then delete task: selected folder will not be tasksFolder it was before) ...    

        Dim taskFolder As Folder = Nothing
        Dim task As TaskItem = Nothing

        ' Stage 1 searches the configured tasks folder.
        taskFolder = FolderFromFolderIDs(TalnenoSetting.tasksFolder, OlDefaultFolders.olFolderTasks)
        If taskFolder IsNot Nothing Then
            task = FindTaskInFolder(taskFolder, taskEntryID)
        End If

        If task Is Nothing Then
            ' Try compTasksFolder (NB: if it is also the tasksFolder) ...
            If taskFolder IsNot Nothing Then
                tasksFolderID = taskFolder.EntryID
            End If
            taskFolder = FolderFromFolderIDs(TalnenoSetting.compTasksFolder, OlDefaultFolders.olFolderTasks)
            If taskFolder IsNot Nothing Then
                compTasksFolderID = taskFolder.EntryID
                ' Compares case-insensitively, so a comp folder that is the same folder as the
                ' tasks folder is not searched twice.
                If StrComp(compTasksFolderID, tasksFolderID, vbTextCompare) <> 0 Then
                    task = FindTaskInFolder(taskFolder, taskEntryID)
                End If
            End If

        End If

        If task Is Nothing Then
            ' Try default Outlook task folder. But only if not checked previously...
            tasksFolderID &= ";" & compTasksFolderID
            ' Both checked IDs are now joined as "tasksID;compID". The substring test below then
            ' skips the default folder if it matches either one.
            taskFolder = g_nameSpace.GetDefaultFolder(OlDefaultFolders.olFolderTasks)
            If taskFolder IsNot Nothing Then
                compTasksFolderID = taskFolder.EntryID
                If tasksFolderID.IndexOf(compTasksFolderID) < 0 Then
                    task = FindTaskInFolder(taskFolder, taskEntryID)
                End If
            End If
        End If

        If task Is Nothing Then
            ' Try moved-to folders (may be in another App session or none)...
            movedTaskFolders = TalnenoSetting.movedTaskFolders
            If IsNotBlank(movedTaskFolders) Then

                ' Each ";"-separated ID is tried in order. The check on the next line ends the
                ' loop after the first folder that holds the task.
                For Each movedToFolderID As String In Split(movedTaskFolders, ";")
                    If task IsNot Nothing Then Exit For

                    taskFolder = FolderFromFolderIDs(movedToFolderID, OlDefaultFolders.olFolderTasks)
                    If taskFolder IsNot Nothing Then
                        task = FindTaskInFolder(taskFolder, taskEntryID)
                    End If
                Next
            End If
        End If

        ' Prompting happens only when every automatic stage failed and the caller did not pass the
        ' no-alert value.
        If FTID <> FindTaskID.FT_NO_ALERT_IF_TASK_NOT_FOUND AndAlso task Is Nothing Then

            If MsgBoxFuncs.MsgBox( _
                     ("Talneno is unable to locate the task. If it has " & _
                     "been moved to a different folder, would you like to " & _
                     "select that folder now, so that the Talneno can find it? " & _
                     "[<FTID>]").Replace("<FTID>", FTID.ToString), _
                     MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then

                ' Repeats until the task is found or the user declines another try. A cancelled
                ' picker leaves task Nothing, so the user is asked again.
                Do
                    taskFolder = PickFolder(OlItemType.olTaskItem, "Please choose a folder that contains tasks.")

                    If taskFolder IsNot Nothing Then
                        task = FindTaskInFolder(taskFolder, taskEntryID)
                    End If

                    If task Is Nothing AndAlso _
                        MsgBoxFuncs.MsgBox( _
                        ("The task is not in that folder. Would you " & _
                        "like to look in another folder?"), _
                         MessageBoxButtons.YesNo, MessageBoxIcon.Question _
                    ) = DialogResult.Yes _
                    Then Continue Do Else Exit Do
                Loop

            End If
            ' movedTaskFolders already holds the persisted list, because task was Nothing when the
            ' moved-folder stage ran. The picked folder is appended to it.
            If task IsNot Nothing Then
                SaveMovedFolderList(taskFolder, movedTaskFolders, OlItemType.olTaskItem)
            End If
        End If

        ' When a task was found, taskFolder is the folder it was found in (or the picked folder),
        ' so that folder's task events get registered.
        If Not task Is Nothing And Not taskFolder Is Nothing Then
            Globals.ThisAddIn.AddTasksEventHandler(taskFolder)
        End If

        Return task

    End Function

    Private Function FindTaskInFolder(ByVal folder As Folder, ByVal taskEntryID As String) As TaskItem

        ' Attempts to find the specifed task in the specified folder; returns task, if found, else Nothing
        Dim task As TaskItem = Nothing
        Dim filterStr As String = "?"

        Try
            If folder.UserDefinedProperties.Item("@TaskEntryID") Is Nothing Then folder.UserDefinedProperties.Add("@TaskEntryID", OlUserPropertyType.olText)
            ' Produces a filter such as [@TaskEntryID] = "00AB12"; the entry ID is wrapped in
            ' double quotes.
            filterStr = "[@TaskEntryID] = """ & taskEntryID & """"
            task = folder.Items.Find(filterStr)
        Catch ex As System.Exception
            MsgBoxEx("FindTaskInFolder", filterStr, ex)
        End Try

        Return task

    End Function

    ''' <summary>
    ''' movedFolderList is ByRef, so the caller's copy is updated as well as the setting. A folder
    ''' whose ID string is already a substring of the list is not added again, and its handler is
    ''' not registered twice.
    ''' </summary>
    Sub SaveMovedFolderList(ByVal folder As Folder, ByRef movedFolderList As String, ByVal itemType As OlItemType)

        ' NB: Ensure events for all Tasklnie-related folders are being processed

        Dim IDsString As String = FolderAsIDsString(folder)

        If movedFolderList.IndexOf(IDsString) < 0 Then

            If IsNotBlank(movedFolderList) Then
                movedFolderList &= ";"
            End If
            movedFolderList &= IDsString
            TalnenoSetting.movedTaskFolders = movedFolderList

            ' Add events for this Folder; store item Interop var to keep app running....
            Globals.ThisAddIn.AddItemsEventHandler(folder, itemType)
        End If

    End Sub

    ' Returns all the CTEs in a Folder
    ' (CTEs are linked to tasks by an FK in them which is the taskEntryID of the task).

    Sub GetCTElistFromFolder( _
            ByVal CTEList As List(Of AppointmentItem), _
            ByVal calFolder As MAPIFolder, _
            ByVal taskEntryID As String, _
            ByVal includeAllDayEvents As INCLUDE_ADE, _
            ByVal sort As CTE_LIST_SORT _
    )
        ' The caller must pass a folder whose default item type is appointments.
        Assert.AssertTrue(calFolder.DefaultItemType = OlItemType.olAppointmentItem, _
               calFolder.DefaultItemType.ToString & " " & OutlookLib.SafeName(calFolder), _
               Assert.AssertIDs.ASSERT_730)

        Try
            ' The list is emptied first. If an error occurs later it may hold only some of the
            ' matches.
            CTEList.Clear()

            AddTextUDFtoFolderIfNecessary(calFolder, "@TaskEntryID")
            Dim filterStr As String = "[@TaskEntryID] = """ & taskEntryID & """"
            If includeAllDayEvents = INCLUDE_ADE.EXCLUDE_ALL_DAY_EVENTS Then
                filterStr &= " And [AllDayEvent] = False"
            End If

            ' Restrict returns a filtered view of the folder. Items is 1-based, which is why the
            ' loop reads Item(i + 1).
            Dim CTEs As Items = calFolder.Items.Restrict(filterStr)
            Dim numCTEs As Integer = CTEs.Count()
            If numCTEs > 0 Then
                If sort = CTE_LIST_SORT.CTE_SORT_ASCENDING Then
                    CTEs.Sort("@End", False)
                ElseIf sort = CTE_LIST_SORT.CTE_SORT_DESCENDING Then
                    CTEs.Sort("@End", True)
                End If
                For i As Integer = 0 To numCTEs - 1
                    CTEList.Add(DirectCast(CTEs.Item(i + 1), AppointmentItem))
                Next
                ' Appointment events are registered only for folders that actually hold entries
                ' for this task.
                Globals.ThisAddIn.AddAppointmentsEventHandler(calFolder)
            End If

        Catch ex As System.Exception
            MsgBoxEx("GetCTElistFromFolder", "", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns 1 when snapping is off, and SnapStartEnd treats that as "no rounding".
    ''' </summary>
    Function GetSnapMins() As Integer

        Dim snapMinutes As Integer = 1
        If TalnenoSetting.snap Then snapMinutes = TalnenoSetting.snapMinutes
        Return snapMinutes

    End Function

    ''' <summary>
    ''' Rounds start and end separately. If a positive-length entry collapses to zero length, it is
    ''' widened by one step. For example, with 15-minute snapping, 10:01–10:06 snaps to 10:00–10:00.
    ''' The start moved 1 minute and the end moved 6, so the end becomes 10:15 and the result is
    ''' 10:00–10:15.
    ''' </summary>
    Sub SnapStartEnd( _
            ByVal CTEstart As Date, _
            ByVal CTEend As Date, _
            ByVal duration As TimeSpan, _
            ByVal snapMinutes As Integer, _
            ByRef snapStart As Date, _
            ByRef snapEnd As Date _
    )
        If snapMinutes <= 1 Then
            snapStart = CTEstart
            snapEnd = CTEend
        Else
            snapStart = RoundToNearest(CTEstart, snapMinutes)
            snapEnd = RoundToNearest(CTEend, snapMinutes)
            ' The collapse test uses the duration passed in, not CTEend − CTEstart, so a merged
            ' duration decides whether widening happens.
            If snapStart = snapEnd And duration.Ticks > 0 Then

                Dim diffStart As TimeSpan = snapStart - CTEstart

                If Math.Abs(diffStart.Ticks) < Math.Abs((snapEnd - CTEend).Ticks) Then
                    snapEnd = snapEnd.AddMinutes(snapMinutes)
                Else
                    snapStart = snapStart.AddMinutes(-snapMinutes)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Walks the task's timed entries in order of end time. When an entry starts exactly where the
    ''' previous one ends, and both have the same completion state, and the previous one has no body
    ''' and no attachments, the later entry is stretched back to the run's start (snapped) and the
    ''' earlier one is deleted.
    ''' </summary>
    Sub MergeTouchingEntries(ByVal calFolder As MAPIFolder, ByVal taskProps As TalnenoTask)

        If calFolder Is Nothing Then Exit Sub

        Assert.AssertTrue(calFolder.DefaultItemType = OlItemType.olAppointmentItem, _
               calFolder.DefaultItemType.ToString & " " & OutlookLib.SafeName(calFolder), _
               Assert.AssertIDs.ASSERT_738)

        Try
            Dim CTEs As List(Of AppointmentItem) = New List(Of AppointmentItem)()
            Dim task As TaskItem = taskProps.Task
            Dim taskEntryID As String = task.EntryID
            Dim snapMinutes As Integer = GetSnapMins()

            ' Select all non-all-day CTEs for the task, ordered
            ' by the end date/time...

            GetCTElistFromFolder( _
                    CTEs, calFolder, taskEntryID, _
                    INCLUDE_ADE.EXCLUDE_ALL_DAY_EVENTS, _
                    CTE_LIST_SORT.CTE_SORT_ASCENDING)

            Dim topCTEapp As TalnenoApp, topCTE As AppointmentItem, topCTEcomplete As Boolean

            Dim topCTEstart As Date, topCTEend As Date
            Dim isFirstMatch As Boolean
            Dim snapStart As Date, snapEnd As Date

            If CTEs.Count > 0 Then

                ' The first entry seeds the "top" values. deletedCTE always points at the previous
                ' entry, which is the candidate for deletion.
                topCTE = CTEs.First()
                Dim deletedCTE As AppointmentItem = topCTE

                ' This single wrapper is rebound to each later entry with SetAppointment and
                ' released once, after the loop.
                topCTEapp = New TalnenoApp(topCTE)
                topCTEstart = topCTEapp.ActualStart
                topCTEend = topCTEapp.ActualEnd
                topCTEcomplete = topCTEapp.Completed

                isFirstMatch = True

                ' The loop also visits the first entry, which isFirstMatch skips because it was
                ' already read as the top.
                For Each bottomCTE As AppointmentItem In CTEs
                    Dim bottomSubject As String = bottomCTE.Subject

                    If isFirstMatch Then

                        isFirstMatch = False
                    Else
                        ' From here on the wrapper refers to the bottom entry, so the Set calls
                        ' and UpdateSubjectAndLabel below act on the entry that survives.
                        topCTEapp.SetAppointment(bottomCTE)
                        Dim bottomCTEstart As Date = topCTEapp.ActualStart
                        Dim bottomCTEend As Date = topCTEapp.ActualEnd
                        Dim bottomCTEcomplete As Boolean = topCTEapp.Completed

                        ' Only an exact touch qualifies. A gap or overlap of even one second keeps
                        ' the entries apart.
                        If _
                                bottomCTEcomplete = topCTEcomplete And _
                                bottomCTEstart = topCTEend _
                            Then
                            ' 1st CTE may or may not be a pair (complete & non-complete).
                            ' All subsequent CTEs, if adjacent (contiguous) to the current CTE are pairs.

                            If IsBlank(deletedCTE.Body) AndAlso deletedCTE.Attachments.Count = 0 Then

                                ' Merge the two CTEs...
                                Dim newTopDuration As TimeSpan = topCTEend - topCTEstart + (bottomCTEend - bottomCTEstart)

                                ' The summed duration is used only for the collapse check. The
                                ' span runs from the run's start to the bottom entry's end; for
                                ' example, 9:00–10:00 plus 10:00–10:30 gives 9:00–10:30 before
                                ' snapping.
                                SnapStartEnd(topCTEstart, bottomCTEend, newTopDuration, _
                                             snapMinutes, snapStart, snapEnd)

                                ' The later entry takes the merged span, and the earlier one is
                                ' deleted only after the survivor has been saved through
                                ' UpdateSubjectAndLabel.
                                bottomCTE.Start = snapStart

                                bottomCTE.End = snapEnd
                                ' Stores the snapped times and the unsnapped run start in the
                                ' survivor's properties.
                                topCTEapp.SetSnapStart(snapStart, SetUDFcaller.SetUDF_41)
                                topCTEapp.SetSnapEnd(snapEnd, SetUDFcaller.SetUDF_42)
                                topCTEapp.SetActualStart(topCTEstart, SetUDFcaller.SetUDF_43)
                                UpdateSubjectAndLabel(taskProps, topCTEapp, bottomCTEcomplete, False)
                                deletedCTE.Delete()

                            Else
                                ' The earlier entry is kept, so a run merged later starts here.
                                topCTEstart = bottomCTEstart
                            End If
                        Else
                            ' Current CTE (which may be complete) is separated from the other CTE

                            ' Perhaps we now have a pair, but if we have then this must be the 1st of it...

                            topCTEstart = bottomCTEstart
                        End If

                        ' The bottom entry becomes the top for the next comparison. topCTEstart
                        ' keeps the run's start unless the entries were separated or not merged.
                        topCTEend = bottomCTEend
                        topCTEcomplete = bottomCTEcomplete
                        ' After a merge the survivor becomes the next deletion candidate. So 9–10,
                        ' 10–11 and 11–12 collapse step by step into the last entry, spanning
                        ' 9–12, provided the bodies are blank and snapping leaves the times
                        ' unchanged.
                        deletedCTE = bottomCTE
                    End If

                Next

                ' Released once, after every entry has been compared.
                topCTEapp.Destruct()
                topCTE = Nothing

            End If

            task = Nothing

        Catch ex As System.Exception
            MsgBoxEx("MergeTouchingEntries", "", ex)
        End Try

    End Sub


    ' Wrapper functions, so that we can intercept calls if desired...

    Sub SaveCTE(ByVal CTE As AppointmentItem)

        ' Every non-new entry save passes through here, so extra behaviour can be added in one
        ' place.
        CTE.Save()

    End Sub

    Sub SaveTask(ByVal task As TaskItem)
        task.Save()
    End Sub


    ''' <summary>
    ''' Adds up End − Start for entries whose NotStarted is true, all-day entries included and in no
    ''' particular order. A Nothing folder gives Zero. On an error the sum gathered so far is
    ''' returned.
    ''' </summary>
    Function DurationOfRemainingNotStartedCTEs(ByVal taskProps As TalnenoTask, ByVal taskEntryID As String, _
                                               ByVal calFolder As MAPIFolder) As TimeSpan

        Dim remaining As TimeSpan = TimeSpan.Zero

        Try
            If calFolder IsNot Nothing Then
                Dim CTElist As List(Of AppointmentItem) = New List(Of AppointmentItem)()
                GetCTElistFromFolder(CTElist, calFolder, taskEntryID, _
                                     INCLUDE_ADE.INCLUDE_ALL_DAY_EVENTS, CTE_LIST_SORT.CTE_SORT_NONE)
                For Each CTE As AppointmentItem In CTElist
                    Dim CTEapp As TalnenoApp = New TalnenoApp(CTE)
                    If CTEapp.NotStarted Then
                        remaining += CTE.End - CTE.Start
                    End If
                    CTEapp.Destruct()
                Next
            End If
        Catch ex As System.Exception
            MsgBoxEx("DurationOfRemainingNotStartedCTEsA", "", ex)
        End Try

        Return remaining

    End Function

    ''' <summary>
    ''' Finds the folder and task ID from the entry itself, then uses the folder-based overload.
    ''' </summary>
    Function DurationOfRemainingNotStartedCTEs( _
            ByVal taskProps As TalnenoTask, _
            ByVal CTE As TalnenoApp _
        ) As TimeSpan

        Dim remaining As TimeSpan = TimeSpan.Zero

        Try
            remaining = DurationOfRemainingNotStartedCTEs( _
                            taskProps, CTE.TaskEntryID, _
                            GetParent(CTE.Appointment))
        Catch ex As System.Exception
            MsgBoxEx("DurationOfRemainingNotStartedCTEsB", "", ex)
        End Try

        Return remaining

    End Function

    ''' <summary>
    ''' Only changes the subject in memory and does not save. The caller decides whether a True
    ''' result needs a save.
    ''' </summary>
    Function SetCtePinnedPrefix(ByVal CTE As TalnenoApp) As Boolean

        ' Sets ^ prefix to indicate pinning before start of subject, if pinned
        ' Removes if not pinned.

        ' Returns true if sibject of CTE was modified, else False

        Dim modified As Boolean = False

        Dim CTEappointment As AppointmentItem = CTE.Appointment
        Dim subject As String = CTEappointment.Subject
        Dim newSubject As String
        If CTE.Pinned Then
            newSubject = AddPrefix(subject, "^")
        Else
            newSubject = RemovePrefix(subject, "^")
        End If
        ' The subject is assigned only when the prefix actually changed, so the return value
        ' reports real edits only.
        If newSubject <> subject Then

            CTEappointment.Subject = newSubject
            modified = True
        End If


        Return modified

    End Function

    ''' <summary>
    ''' The subject is replaced only when CalcCTEsubject reports a new one. The label is always
    ''' applied and the entry is always saved, directly for new tasks and through SaveCTE otherwise.
    ''' </summary>
    Sub UpdateSubjectAndLabel( _
            ByVal taskProps As TalnenoTask, _
            ByVal CTEprops As TalnenoApp, _
            ByVal nowComplete As Boolean, _
            ByVal newTask As Boolean
    )

        ' Calculates new subject and applies subject & label to the CTE

        Dim subject As String = ""
        Dim subjectProcessor As TokenProcessor = New TokenProcessor()

        Dim CTE As AppointmentItem = CTEprops.Appointment

        If subjectProcessor.CalcCTEsubject(taskProps, CTEprops, subject) Then
            CTE.Subject = subject
        End If

        SetLabel(taskProps, CTE, nowComplete)

        ' Save the CTE if called from Move/Copy functions (newTask is True)
        ' In both cases, Save is being done by this call...

        If newTask Then
            CTE.Save()
        Else
            SaveCTE(CTE)
        End If

        subjectProcessor.Destruct()
    End Sub

    ''' <summary>
    ''' Hands off to the shared AppLabel and creates it on first use.
    ''' </summary>
    Function SetLabel(
            ByVal taskProps As TalnenoTask, _
            ByVal app As AppointmentItem, _
            ByVal CTEcomplete As Boolean
        ) As Boolean
        Return LabelProcessor().SetAppLabel(taskProps, app, CTEcomplete)
    End Function

    ''' <summary>
    ''' Reports whether the shared AppLabel holds any label definitions, creating it first if
    ''' needed.
    ''' </summary>
    Function LabelsDefined() As Boolean
        Dim defined As Boolean = LabelProcessor().IsNotEmpty()
        Return defined
    End Function

End Module
