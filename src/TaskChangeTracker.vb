Imports System.Windows.Forms

Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Interop.Outlook

Imports System.Runtime.InteropServices

''' <summary>
''' Watches one task folder through its Items collection and updates the tasks and their calendar
''' task entries (CTEs) when items are added or changed.
''' </summary>
Public Class TaskChangeTracker
    ''' <summary>
    ''' Held in a field so the event source stays referenced for as long as this tracker lives.
    ''' </summary>
    Private WithEvents m_taskItems As Outlook.Items

    Private m_tasksFolder As Outlook.Folder
    Private m_thisFolderEntryID, m_cachedDeletedItemsFolderEntryID As String

    ' entry ID of the deleted items folder of the store that holds 'task'
    Private ReadOnly Property deletedItemsFolderEntryID(ByVal task As Outlook.TaskItem) As String
        Get
            ' Cached per tracker. It is worked out from the first task whose parent folder can be
            ' read, and later calls return it whatever task is passed. If the parent is Nothing it
            ' stays empty and is retried on the next call.
            If String.IsNullOrEmpty(m_cachedDeletedItemsFolderEntryID) Then
                Dim parentFolder As Outlook.Folder = OutlookObjLib.GetParent(task)
                If parentFolder IsNot Nothing Then
                    m_cachedDeletedItemsFolderEntryID = OutlookLib.GetDeletedItemsFolderEntryID(parentFolder)
                End If
            End If
            Return m_cachedDeletedItemsFolderEntryID
        End Get
    End Property

    Sub New(ByVal tasksFolder As Outlook.Folder)
        DB.DBX.debugOutln("New TaskChangeTracker: " + OutlookLib.SafeName(tasksFolder))

        m_tasksFolder = tasksFolder

        m_taskItems = tasksFolder.Items
        m_thisFolderEntryID = tasksFolder.EntryID
    End Sub

    Function EntryIDEquals(ByRef folderID As String) As Boolean
        ' The comparison ignores case.
        Return (String.Compare(m_thisFolderEntryID, folderID, True) = 0)
    End Function

#Region "itemAdd"
    ''' <summary>
    ''' Unlike ItemChange, this handler does not check TaskProcessingIsOn, so new tasks are always
    ''' initialised.
    ''' </summary>
    Private Sub m_taskItems_ItemAdd(ByVal Item As Object) Handles m_taskItems.ItemAdd
        DB.DBX.debugOutln("m_taskItems_ItemAdd entry: " + OutlookObjLib.SafeSubject(Item))

        ' if the task is added to the folder by MS Outlook (in response to a request) then it will
        ' have the following attributes set:
        '   IsMarkedAsTask is true
        '   The task folder is known to Outlook and not "Dav:///<hostname>/<folder-name>/"
        '   SystemUserProperties is Nothing

        ' On the other hand, if the task has been added to the folder by accepting a 'task request'
        ' in the inbox, then it will have the following attributes set:
        '   IsMarkedAsTask is true
        '   The task folder is known to Outlook and not "Dav:///<hostname>/<folder-name>/"
        '   SystemUserProperties is populated (i.e. it is not Nothing)

        ' get the task, even if we have previously marked it as read for Talneno purposes
        Dim taskItem As Outlook.TaskItem = OpenTaskList.TaskOfInterest(Item, OpenTaskList.TOI_CALLER_ID.TOI_5,
                m_tasksFolder)

        ' if the item is not a task then 'taskItem' should be null (note that if both IsMarkedAsTask and
        ' the $ are false then the function returns null)
        If taskItem IsNot Nothing Then
            Dim openTask As OpenTask
            Dim taskProps As TalnenoTask

            ' create an open task for this new task. It will handle all the logic for processing the new
            ' task
            openTask = New OpenTask(taskItem, Nothing, taskItem.EntryID, True)
            taskProps = openTask.taskProps

            ' if IGNORE_DONE is set then return immediately
            If Not taskProps.TaskInit.HasFlag(TalnenoTask.TASK_INIT.TI_IGNORE_DONE) Then
                ' if the assigned total work is not 0 then mark the task as 
                ' 'not to be ignored'. This ensures that a task that has a UDF called
                ' "IgnoreTask" = true and is assigned won't be ignored when the user
                ' accepts the request / assignment

                If taskItem.TotalWork > 0 Then
                    ' This runs only on the first pass. TI_IGNORE_DONE is set below, so later adds
                    ' or opens of the same task skip this block.
                    taskProps.SetIgnoreTask(False, SetUDFcaller.SetUDF_91)
                End If
                ' if it is a new task then set flag to show that initialization is done
                taskProps.SetTaskInit(TalnenoTask.TASK_INIT.TI_IGNORE_DONE, SetUDFcaller.SetUDF_90)
            End If

            ' Saved even when the init flags were already set, so any work done by the OpenTask
            ' constructor is written.
            openTask.Save()
            ' The open task is not used after this point.
            openTask.Destruct()
        End If

        DB.DBX.debugOutln("m_taskItems_ItemAdd exit")
    End Sub
#End Region

#Region "itemChange"
    ''' <summary>
    ''' Skipped entirely while task processing is off. Unlike ItemAdd, no folder is passed to the
    ''' task filter here.
    ''' </summary>
    Private Sub m_taskItems_ItemChange(ByVal Item As Object) Handles m_taskItems.ItemChange
        DB.DBX.debugOutln("m_taskItems_ItemChange entry: " + OutlookObjLib.SafeSubject(Item))

        If Globals.ThisAddIn.TaskProcessingIsOn() Then
            Dim taskItem As Outlook.TaskItem = OpenTaskList.TaskOfInterestDontCheckForTalnenoTasksFolder(Item,
                        OpenTaskList.TOI_CALLER_ID.TOI_6)
            If taskItem IsNot Nothing Then

                ' convert 'Item' into a task
                Dim taskProps As New TalnenoTask(taskItem)

                ' process the 'task change' for Talneno
                ProcessTalnenoTaskChange(taskProps)

                ' Released once processing is finished. Every path through
                ' ProcessTalnenoTaskChange has returned by now.
                taskProps.Destruct(7)
            End If
        End If

        DB.DBX.debugOutln("m_taskItems_ItemChange exit")
    End Sub


    ' there are 3 UDFs to decide before appropriate changes can be made to a CTE
    ' 1. outputAppointments                         : on/off switch which determines whether task progress is
    '                                                 shown in the Outlook calendar
    ' 2. CTEsConsolidatedByTalneno (IF outputAppointments is on)
    '                                               : if on then each task has at most 3 AppointmentItems (CTEs),
    '                                                 if off then each days work gets its own AppointmentItem (CTE),
    '                                                 and the user changes the number of hours of work done and
    '                                                 and the extent to which the CTEs are marked complete.
    ' 3. createdByTalneno (IF CTEsConsolidatedByTalneno is on)    
    '                                               : true if CTE was created by talneno, else it was created
    '                                                 manually
    Private Sub ProcessTalnenoTaskChange(ByVal taskProps As TalnenoTask)
        ' The steps are: first clean up deferred, waiting or ignored tasks. Then, for tasks that
        ' are not ignored, either process a progress change or reset a recurring task that is not
        ' started. The last save runs only if a step asked for it and no earlier save already
        ' covered it.
        DB.DBX.debugOutln("ProcessTalnenoTaskChange entry")

        Dim s_text As String = ""
        Dim taskItem As Outlook.TaskItem, taskStatus As Outlook.OlTaskStatus
        Dim prevAW, prevPC, newTW, taskAW As Integer
        Dim taskComplete, userWantsToSaveItem, taskWasNotStarted As Boolean
        Dim nextOpenTask As OpenTask
        Dim taskEntryID, newTaskEntryID As String
        Dim prefix As String
        Dim taskIgnored As Boolean
        Dim pcComplete As Integer
        Dim plannedStart As Date

        taskItem = taskProps.Task

        ' has user has explicitly changed the task status to 'complete'?
        userWantsToSaveItem = False

        taskStatus = taskItem.Status
        ' Deferred and waiting tasks take this cleanup branch, but only IgnoreTask skips the
        ' progress handling further down.
        taskIgnored = taskProps.IgnoreTask
        ' it's been cancelled, so it is being ignored
        If taskStatus = Outlook.OlTaskStatus.olTaskDeferred OrElse
            taskStatus = Outlook.OlTaskStatus.olTaskWaiting OrElse taskIgnored Then

            prefix = taskProps.Prefix
            If StringLib.IsNotBlank(prefix) Then
                ' The prefix UDF is cleared and MissedCon reset only when a prefix was actually
                ' present.
                taskItem.Subject = StringLib.RemovePrefix(taskItem.Subject, prefix)

                ' clear prefix and indicate that subject includes DM
                taskProps.SetPrefix("", SetUDFcaller.SetUDF_95)

                taskProps.SetMissedCon(0, SetUDFcaller.SetUDF_96)
                userWantsToSaveItem = True
            End If

            If TalnenoSetting.clearSchedDatesIfIgnored Then
                ' All three clears run before the test, so each one happens even when an earlier
                ' one reports a change. Their results only decide whether a save is needed.
                Dim bw As Boolean = taskProps.ClearWeekCommencing(SetUDFcaller.SetUDF_92)
                Dim bs As Boolean = taskProps.ClearScheduledStart(SetUDFcaller.SetUDF_93)
                Dim be As Boolean = taskProps.ClearScheduledEnd(SetUDFcaller.SetUDF_94)

                If (bw = True) Or (bs = True) Or (be = True) Then
                    userWantsToSaveItem = True
                End If
            End If
        End If
        ' The previous values must be read before SetPrevPC and SetPrevActualWork overwrite them
        ' further down.
        prevPC = taskProps.PrevPC
        prevAW = taskProps.PrevActualWork

        pcComplete = taskItem.PercentComplete
        taskAW = taskItem.ActualWork
        newTW = taskItem.TotalWork

        ' if user is ignoring the task then there is nothing to consolidate
        If Not taskIgnored Then
            ' task progress may have changed
            DB.DBX.debugOutln("taskActualWork, prevAW, taskPCcomplete, prevPC: " + taskAW.ToString + " " + prevAW.ToString + " " + pcComplete.ToString + " " + prevPC.ToString)


            ' make sure that everything is in its correct state
            ' if there is a % complete inconsistency then save the task item
            If pcComplete <> prevPC Then
                ' If AddTask returns Nothing, taskAW keeps the value read before the call.
                nextOpenTask = GlobalLists.g_openTaskList.AddTask(taskItem, Nothing)
                If nextOpenTask IsNot Nothing Then
                    ' If the user has deleted the work start date / time then we don't know when the task progress
                    ' was started, so we record only the fact that it has been made. Here we amend the action log
                    ' and record that a progress change has been made, but we can't see the part progress changes that
                    ' may have preceeded this progress change (those should have been found by CheckTask() ).
                    nextOpenTask.UnknownProgressRelatedChange()
                    ' the AW may also have changed
                    taskAW = taskItem.ActualWork
                End If
            End If

            ' A difference in either value counts as a progress change. For example, prevPC 40 and
            ' pcComplete 40 with prevAW 120 and taskAW 180 still takes this branch.
            If Not taskAW = prevAW Or Not pcComplete = prevPC Then

                s_text = "Task change affects progress"

                ' entry ID of the task if it has changed (set for recurring tasks below)
                newTaskEntryID = ""
                ' Work remaining is worked out first because CalculatedActualWork takes it as its
                ' last argument. The results are in minutes, like the Outlook work fields.
                Dim newWR As Integer = OutlookLib.CalculatedWorkRemaining(newTW, taskAW, pcComplete)
                Dim iWorkDone As Integer = OutlookLib.CalculatedActualWork(newTW, taskAW, pcComplete, newWR)
                Dim cteFormat As TalnenoTask.CTE_FORM

                cteFormat = taskProps.CTEs
                ' This is the entry ID stored in the UDF, which can differ from taskItem.EntryID
                ' for a recurring task.
                taskEntryID = taskProps.TaskEntryID

                ' the date that the task was first accessed this change session if the user
                ' has NOT deleted the value from the UDF (signified by it being unset)
                Dim udfActualStart As Date = taskProps.ActualStart

                ' if the user has not invalidated the saved start value then check for start time
                ' the task may need a new 'actualStart' value (maybe they have deleted the UDF value, or
                ' they started a task outside of Talneno control and we have accessed it)
                ' the flags below must be evaluated before 'actualStart' is updated

                If OutlookLib.DateNotInRange(udfActualStart) AndAlso (prevPC = 0 And prevAW = 0) Then

                    ' start and end date / time not yet set for this task, so see if there are any appointments
                    ' in the calendar that can be used to set them
                    If cteFormat = TalnenoTask.CTE_FORM.AS_INVALID Then
                        ' we have to assign something to the start date / time
                        ' so we use the plan date / time initially
                        plannedStart = taskProps.ScheduledStart
                        ' Used only locally. SetActualStart is not called in this branch, so the
                        ' UDF stays unset.
                        udfActualStart = plannedStart
                    Else
                        ' Get a good start date / time from a CTE if there is one
                        Dim CTElist As New List(Of AppointmentItem)
                        ' The list is sorted ascending, so First() below is the CTE with the
                        ' earliest start. This call can show dialogs if no entries are found.
                        GetCTElist(taskEntryID, taskProps, CTElist, INCLUDE_ADE.INCLUDE_ALL_DAY_EVENTS, CTE_LIST_SORT.CTE_SORT_ASCENDING, iWorkDone)

                        If CTElist.Count > 0 Then
                            Dim firstCTE As AppointmentItem = CTElist.First()

                            ' grab the information we need from this CTE
                            udfActualStart = firstCTE.Start
                            ' get rid of all the copies to this CTE because we have the info we need
                            CTElist.Clear()
                        End If

                        ' If no CTE was found, udfActualStart is still out of range and nothing is
                        ' stored.
                        If OutlookLib.DateInRange(udfActualStart) Then
                            ' Set the actual start date to be that scheduled date / time
                            taskProps.SetActualStart(udfActualStart, SetUDFcaller.SetUDF_44)
                        End If
                    End If
                End If


                ' is the 'ActualWork' and 'PercentComplete' both 0 then the task was probably not started at the
                ' time it was saved (unless user deleted the CTE)
                taskWasNotStarted = (prevAW <= 0) And (prevPC <= 0)

                ' set flag to show that the task is 100% complete
                taskComplete = pcComplete >= 100

                ' save progress info
                taskProps.SetPrevPC(pcComplete, SetUDFcaller.SetUDF_45)
                ' Stored before the save below, so a later change event for this item sees
                ' matching values and does not reprocess the progress.
                taskProps.SetPrevActualWork(taskAW, SetUDFcaller.SetUDF_46)

                If taskComplete Then
                    ' All the work has been done for this task

                    If OutlookLib.DateInRange(udfActualStart) Then
                        ' plannedStart is set only in the AS_INVALID branch above, so it is read
                        ' here when still unset.
                        If OutlookLib.DateIsUnset(plannedStart) Then
                            plannedStart = taskProps.ScheduledStart
                        End If
                        ' only update if they are different
                        If Not udfActualStart = plannedStart Then
                            ' Update the planned start date
                            taskProps.SetScheduledStart(udfActualStart, SetUDFcaller.SetUDF_47)
                        End If
                    End If

                    ' updated 8.5.6
                    If taskItem.IsRecurring Then
                        ' The item's current entry ID is stored and passed to UpdateCTEsFromTask,
                        ' which relinks every CTE to it.
                        newTaskEntryID = taskItem.EntryID
                        taskProps.SetTaskEntryID(newTaskEntryID, SetUDFcaller.SetUDF_48)
                    End If
                End If

                ' The task is saved before the CTEs are rewritten. This save also covers any dates
                ' cleared earlier, so the flag is reset to avoid a second save at the end.
                ChangeTrackerHelperLib.SaveTask(taskItem)
                userWantsToSaveItem = False

                ' now rewrite the CTEs if appropriate

                If Not cteFormat = TalnenoTask.CTE_FORM.AS_INVALID Then

                    If cteFormat = TalnenoTask.CTE_FORM.AS_APPOINTMENTS Then

                        Dim tempCalc As Integer = OutlookLib.CalculatedWorkRemaining(newTW, prevAW, prevPC)
                        Dim prevWorkDone As Integer = OutlookLib.CalculatedActualWork(newTW, prevAW, prevPC, tempCalc)

                        ' With AS_APPOINTMENTS the actual work done in minutes is spread across
                        ' the CTEs.
                        UpdateCTEsFromTask(taskProps, taskEntryID, newTaskEntryID, iWorkDone, udfActualStart,
                                    taskComplete, taskWasNotStarted)
                    ElseIf taskComplete Then
                        ' For the other formats only two extremes are written. One minute with
                        ' taskComplete marks every CTE complete, and zero work with the task not
                        ' started clears completion. An in-progress status leaves the CTEs
                        ' unchanged.
                        UpdateCTEsFromTask(taskProps, taskEntryID, newTaskEntryID, 1, udfActualStart, taskComplete,
                                    taskWasNotStarted)
                    ElseIf taskItem.Status = Outlook.OlTaskStatus.olTaskNotStarted Then
                        UpdateCTEsFromTask(taskProps, taskEntryID, newTaskEntryID, 0, udfActualStart, taskComplete,
                                    taskWasNotStarted)
                    End If
                End If
            Else
                ' task progress unchanged
                s_text = "Task change does not affect task progress"

                ' special case is when the user marks an 'in progress' calendar entry as
                ' 'not started' i.e. changes an in progress (or complete) task to 'not started' and
                ' wants to recommence the task at a later date
                If taskItem.IsRecurring And taskItem.Status = Outlook.OlTaskStatus.olTaskNotStarted Then


                    ' This is reached only when progress is unchanged, so the stored start is left
                    ' over from an earlier run.
                    Dim udfActualStart As Date = taskProps.ActualStart

                    If OutlookLib.DateInRange(udfActualStart) Then
                        ' Remove the actual start date or else reschedule may think that the task is started
                        taskProps.ClearActualStart(SetUDFcaller.SetUDF_49)

                        ' mark that save is necessary
                        userWantsToSaveItem = True
                    End If

                    ' if the task total time has been set to 0, but prevTW is available then
                    ' use it to set 'newTW'. Note that this is very exceptional and should only happen
                    ' if Talneno is *interrupted* part way through restoring a recurring 24x7 task
                    ' so that it's total time is legitimately 0, so we have lost the info, but can
                    ' resurrect it here from the PrevTotal saved in the UDF
                    If newTW = 0 Then
                        ' This restores the total work only when the item now has 0 and a positive
                        ' previous total was kept.
                        Dim prevTotalWork As Integer = taskProps.PrevTotalWork
                        If prevTotalWork > 0 Then
                            ' make it the task total time
                            taskItem.TotalWork = prevTotalWork
                            newTW = prevTotalWork
                            ' also save the work remaining in the UDF
                            Dim newWR As Integer = OutlookLib.CalculatedWorkRemaining(newTW, taskAW, pcComplete)
                            ' The remaining work is recomputed from the restored total so the UDF
                            ' matches the item.
                            taskProps.SetWorkRemaining(newWR, SetUDFcaller.SetUDF_50)

                            userWantsToSaveItem = True
                        End If
                    End If

                End If
            End If
        End If
        If userWantsToSaveItem = True Then
            ' A single save covers the ignored-task clears and the recurring-task reset.
            ChangeTrackerHelperLib.SaveTask(taskItem)
        End If
        DB.DBX.debugOutln("ProcessTalnenoTaskChange exit: " + s_text)
    End Sub
#End Region

#Region "Consolidated Task Entries (CTEs)"
    ' get calendar entries which relate to a task

    Private Function GetCTElist(ByVal taskEntryID As String, ByVal taskProps As TalnenoTask,
                ByVal CTElist As List(Of AppointmentItem), ByVal includeAllDayEvents As INCLUDE_ADE,
                ByVal sort As CTE_LIST_SORT, ByVal workDone As Integer) As Folder
        ' set by GetCTElist() if it fails to find a CTE for the task, so that the alert is not repeated
        Static recentJobEntryID As String
        ' The search stops at the first source that yields entries. The order is the configured
        ' output calendar, then the default calendar, then each saved moved folder, then folders
        ' the user picks. The list passed in is filled in place. The returned folder is the last
        ' one searched and may be Nothing or hold no matches. recentJobEntryID is a Static local
        ' of an instance method, so it is kept per tracker.
        Dim s_movedFolders, s_alertStr, s_Mess As String
        Dim folderNamesArray() As String
        Dim ix, ixN As Integer
        Dim dt_statusAlert As Long
        Dim calFolder As Folder
        Dim oCTE As AppointmentItem

        s_movedFolders = ""
        ' Later sources are tried only while the list is still empty.
        calFolder = OutlookLib.FolderFromFolderIDs(TalnenoSetting.outputCalFolder, OlDefaultFolders.olFolderCalendar)
        If calFolder IsNot Nothing Then
            ChangeTrackerHelperLib.GetCTElistFromFolder(CTElist, calFolder, taskEntryID, includeAllDayEvents, sort)
        End If
        If CTElist.Count = 0 Then
            ' use the default folder
            calFolder = OutlookLib.DefaultFolder(OlDefaultFolders.olFolderCalendar)
            If calFolder IsNot Nothing Then
                ChangeTrackerHelperLib.GetCTElistFromFolder(CTElist, calFolder, taskEntryID, includeAllDayEvents, sort)
            End If
        End If
        If CTElist.Count = 0 Then
            ' then try the folders that we have previously been told have been moved the current folder
            s_movedFolders = TalnenoSetting.movedCalendarFolders
            If StringLib.IsNotNullOrEmpty(s_movedFolders) Then
                ' add more folders to look at
                folderNamesArray = TalnenoSetting.movedCalendarFolders.Split(";"c)
                ' The moved-folder setting is a list separated by semicolons. The loop stops at
                ' the first folder that gives any entries.
                ixN = folderNamesArray.Count
                ix = 0
                While ix < ixN And CTElist.Count = 0
                    calFolder = OutlookLib.FolderFromFolderIDs(folderNamesArray(ix),
                                OlDefaultFolders.olFolderCalendar)
                    If calFolder IsNot Nothing Then
                        ChangeTrackerHelperLib.GetCTElistFromFolder(CTElist, calFolder, taskEntryID,
                            includeAllDayEvents, sort)
                    End If
                    ix = ix + 1
                End While
            End If
        End If
        If CTElist.Count = 0 Then

            ' user may have moved the calendar task entries (CTE) to some other folder. Ask them to help.

            ' first check that the error hasn't already been notified during this RS run
            s_alertStr = ""

            ' No entries were found anywhere, so decide whether to alert the user. At
            ' REG_STAGE_NONE there is never an alert.
            Select Case TalnenoSetting.stage
                Case TalnenoSetting.REG_STAGE.REG_STAGE_NONE
                    ' this means that we haven't commenced trying to reschedule (or these registry
                    '   keys are corrupt or couldn't be accessed, so just ignore the error in this case
                Case TalnenoSetting.REG_STAGE.REG_STAGE_DONE

                    ' Get the status alert UDF / Registry value so that we don't re-report this Alert
                    ' if the user has already been through it
                    dt_statusAlert = TalnenoSetting.alertStatus
                    ' The AS_CANT_FIND_CTEs bit in alertStatus records that this alert was shown. It is set
                    ' before the dialog, so the alert is not shown again even if the user answers
                    ' No.
                    If (dt_statusAlert And TalnenoSetting.DONT_TELL_ME.AS_CANT_FIND_CTEs) = 0 Then
                        ' user has not been alerted to this state before
                        ' set flag so we don't report this error again
                        TalnenoSetting.alertStatus = dt_statusAlert Or TalnenoSetting.DONT_TELL_ME.AS_CANT_FIND_CTEs
                        s_alertStr = "Talneno is unable to locate this task's calendar task entries, so it can't " +
                            "update their progress. This is probably because Talneno stopped part way through the " +
                            "reschedule process the last time it was run. However, if it is because the calendar task" +
                            " entries have been moved to a different folder, would you like to select that folder now," +
                            " so that the Talneno can update them?"
                    End If
                ' At any other stage the alert can show every time, subject to the checks below.
                Case Else
                    s_alertStr = "Talneno is unable to locate this task's calendar task entries, " +
                                "so it can't update their progress. If they have been moved to a different folder, " +
                                "would you like to select that folder now, so that the Talneno can update the calendar " +
                                "task entries?"
            End Select

            ' Check to see if the last CTE not found is the same as this one. If so then there 
            ' is likely to be more than one repeating instance so don't do the error report
            If StringLib.IsNotNullOrEmpty(recentJobEntryID) Then
                ' The alert is suppressed when the previous failed lookup was for the same task.
                ' The comparison ignores case.
                If StrComp(recentJobEntryID, taskEntryID, CompareMethod.Text) = 0 Then
                    s_alertStr = ""
                End If
            End If

            If StringLib.IsNotNullOrEmpty(s_alertStr) Then

                ' one last chance to see if we need to display this message
                ' if a task has had no previous AW record and all calendar entries deleted
                ' then it is likely that these entries were never created because the user was
                ' not saving progress information, so in this case don't even post the alert
                If workDone = 0 AndAlso Not TalnenoSetting.keepProgressRecord Then
                    ' No work done and no progress record kept means the entries were probably
                    ' never created.
                    s_alertStr = ""
                End If

                If StringLib.IsNotNullOrEmpty(s_alertStr) Then
                    ' On Yes, the user keeps picking folders until entries are found or they
                    ' decline to look further. A cancelled pick (Nothing) still leads to the "look
                    ' in another folder" question.
                    If MsgBoxFuncs.MsgBox(s_alertStr, MessageBoxButtons.YesNo, MessageBoxIcon.Question) =
                                DialogResult.Yes Then
                        ' Find the new folder
                        Do
                            calFolder = OutlookLib.PickFolder(OlItemType.olAppointmentItem,
                                        "Please choose a calendar folder.")
                            If calFolder IsNot Nothing Then
                                ' All-day events are always included here, whatever
                                ' includeAllDayEvents was passed.
                                ChangeTrackerHelperLib.GetCTElistFromFolder(CTElist, calFolder, taskEntryID,
                                                INCLUDE_ADE.INCLUDE_ALL_DAY_EVENTS, sort)
                            End If
                        Loop While CTElist.Count = 0 AndAlso
                                    MsgBoxFuncs.MsgBox("The calendar task entries are not in that folder. " +
                                "Would you like to look in another folder?", MessageBoxButtons.YesNo,
                                        MessageBoxIcon.Information) = DialogResult.Yes

                        ' if valid folder only
                        If CTElist.Count > 0 Then

                            ' don't ask about this folder again because we have found it
                            ' so remember the folder for the future
                            ChangeTrackerHelperLib.SaveMovedFolderList(calFolder, s_movedFolders,
                                        OlItemType.olAppointmentItem)

                        End If
                    End If

                End If
            End If
        End If

        ' used to decide if this recentJobEntryID error should be repeated next time
        If workDone = 0 Then
            ' don't repeat this particular task error next time
            recentJobEntryID = ""
        Else
            ' This is set whenever work is non-zero, whether or not entries were found. A
            ' following lookup for the same task that finds nothing therefore shows no alert.
            recentJobEntryID = taskEntryID

        End If

        ' Write out to the debug log
        s_Mess = ""
        For Each oCTE In CTElist
            If s_Mess.Length > 0 Then s_Mess = s_Mess & ", "
            s_Mess = s_Mess & oCTE.Subject
        Next oCTE


        If s_Mess.Length > 0 Then
            ' calFolder is the last folder tried, which may be one the user picked.
            If calFolder IsNot Nothing Then s_Mess = calFolder.Name & ": " & s_Mess
            DB.DBX.debugOutln(s_Mess)
        End If

        Return calFolder
    End Function

    ''' <summary>
    ''' Moves a CTE so it starts at newStart and keeps its work length. For example, actual times of
    ''' 09:00–10:30 moved to 13:00 become 13:00–14:30. Unsnapped times go into the UDFs and snapped
    ''' times onto the appointment. The item is changed in memory only; Save is not called here.
    ''' </summary>
    Private Sub moveCTEto(ByVal CTEprops As TalnenoApp, ByVal newStart As Date, ByVal snapMinutes As Integer)
        Dim aiCTE As AppointmentItem
        Dim newEnd, newSnapStart, newSnapEnd As Date
        Dim actualStart, actualEnd As Date
        Dim workTime As TimeSpan
        Dim bAllDayEvent As Boolean

        ' get the object that we want to modify
        aiCTE = CTEprops.Appointment
        bAllDayEvent = aiCTE.AllDayEvent

        actualStart = CTEprops.ActualStart
        actualEnd = CTEprops.ActualEnd
        If bAllDayEvent = True Then
            ' An all-day event has no meaningful span, so its length comes from AppWork in
            ' minutes.
            workTime = TimeSpan.FromMinutes(Convert.ToDouble(CTEprops.AppWork))
        Else
            workTime = actualEnd - actualStart
        End If
        newEnd = newStart + workTime

        ' work out when plan should start and end
        ChangeTrackerHelperLib.SnapStartEnd(newStart, newEnd, workTime, snapMinutes, newSnapStart, newSnapEnd)

        If bAllDayEvent Then
            ' can only set the date (not the time) of all day events
            newSnapStart = newSnapStart.Date
            ' Only the date is set for an all-day event. Outlook sets End, which is read back so
            ' the SnapEnd UDF matches it.
            aiCTE.Start = newSnapStart

            ' if the event is an all day event then we let Outlook calculate the end date
            ' finally get it's end date
            newSnapEnd = aiCTE.End
        Else
            aiCTE.Start = newSnapStart
            aiCTE.End = newSnapEnd
        End If


        ' write changes to CTE UDFs
        CTEprops.SetActualStart(newStart, SetUDFcaller.SetUDF_51)
        ' The actual times are the unsnapped ones, so a later move or split can compute exact
        ' lengths.
        CTEprops.SetActualEnd(newEnd, SetUDFcaller.SetUDF_52)

        CTEprops.SetSnapStart(newSnapStart, SetUDFcaller.SetUDF_53)
        CTEprops.SetSnapEnd(newSnapEnd, SetUDFcaller.SetUDF_54)

    End Sub
    '   Update all CTEs with information from the task
    '   Called by itemChange
    '   Used to change % complete, the task entry ID and the CTE duration
    '   Low-level part of processing the task
    Private Sub UpdateCTEsFromTask(ByVal taskProps As TalnenoTask, ByVal taskEntryID As String,
            ByVal newTaskEntryID As String, ByVal iWorkDone As Integer, ByVal actualStart As Date,
            ByVal taskComplete As Boolean, ByVal taskWasNotStarted As Boolean)
        ' Hands out the work done, in start order, across the task's CTEs. CTEs fully covered are
        ' marked complete, the one that straddles the boundary is split, and the rest are marked
        ' not complete. For example, 150 minutes over three 60-minute CTEs gives complete,
        ' complete, then a split into 30 done and 30 remaining. All-day CTEs take no time, so they
        ' are marked complete while any work remains to hand out.
        Dim aiCTE As AppointmentItem
        Dim CTEworkTime, totalWorkTimeSpent, taskWorkTimeDone As TimeSpan

        Dim partiallyCompleteCTEwork As TimeSpan = New TimeSpan(0)

        ' amount of the work done that has been assigned to the CTEs so far
        totalWorkTimeSpent = New TimeSpan(0)
        ' total work time of all the (timed) CTEs
        CTEworkTime = New TimeSpan(0)

        ' work done by the task
        taskWorkTimeDone = TimeSpan.FromMinutes(iWorkDone)

        Try
            Dim ctelist As New List(Of AppointmentItem)
            Dim nextCTEindex As Integer
            Dim folder As Folder

            ' create a list of all the CTEs that go with this task
            Dim iSnapMins As Integer = ChangeTrackerHelperLib.GetSnapMins()
            folder = GetCTElist(taskEntryID, taskProps, ctelist, INCLUDE_ADE.INCLUDE_ALL_DAY_EVENTS,
                        CTE_LIST_SORT.CTE_SORT_ASCENDING, iWorkDone)
            ' This count is taken before any split adds entries.
            nextCTEindex = ctelist.Count

            ' if we have received a request to save the start time in the task
            ' then save it by modifying the start time of the first CTE
            If nextCTEindex > 0 And taskWasNotStarted _
                        And OutlookLib.DateInRange(actualStart) Then

                ' This is the earliest CTE, and it is moved only when the task had no earlier
                ' progress and a valid actual start is known.
                aiCTE = ctelist.First()

                Dim CTEprops1 As TalnenoApp
                CTEprops1 = New TalnenoApp(aiCTE)

                Dim actStart As Date
                actStart = CTEprops1.ActualStart
                If Not actualStart = actStart Then
                    ' the actual start date / time of the CTE must be modified
                    moveCTEto(CTEprops1, actualStart, iSnapMins)
                    ChangeTrackerHelperLib.SaveCTE(aiCTE)
                End If
                ' This wrapper is separate from the one the loop below creates for the same item.
                CTEprops1.Destruct()
            End If

            ' progress calendar entries
            ' if the task is marked complete then all CTEs should be changed into the 
            ' 'completed' category
            For Each aiCTE In ctelist

                Dim subject As String
                subject = aiCTE.Subject

                Dim saveCTE As Boolean
                saveCTE = False
                Dim CTEworkTimeSpent As TimeSpan
                ' work time of the current CTE
                CTEworkTimeSpent = New TimeSpan(0)

                Dim cteCompleted As Boolean
                Dim CTEprops As TalnenoApp = New TalnenoApp(aiCTE)
                cteCompleted = CTEprops.Completed

                If StringLib.IsNotNullOrEmpty(newTaskEntryID) Then
                    ' the task has a new entry ID, so write it to the CTE
                    CTEprops.SetTaskEntryID(newTaskEntryID, SetUDFcaller.SetUDF_55)
                    ' This is saved by the explicit Save below only if no completion change clears
                    ' saveCTE.
                    saveCTE = True
                End If

                ' work done that is not yet accounted for by the previous CTEs
                If totalWorkTimeSpent >= taskWorkTimeDone Then
                    ' This is the part of the work done not yet handed out to earlier CTEs. It is
                    ' zero once they cover it all.
                    partiallyCompleteCTEwork = New TimeSpan(0)
                Else
                    partiallyCompleteCTEwork = taskWorkTimeDone - totalWorkTimeSpent
                End If

                ' all day events don't count towards the work time
                If Not aiCTE.AllDayEvent Then
                    ' The UDF actual times are used rather than the appointment Start/End, which
                    ' may be snapped.
                    CTEworkTimeSpent = CTEprops.ActualEnd - CTEprops.ActualStart
                    CTEworkTime += CTEworkTimeSpent
                End If

                ' When the task is complete, the next branch runs for every CTE, so all are marked
                ' complete.
                If partiallyCompleteCTEwork.Ticks = 0 And Not taskComplete Then
                    ' there is no work time to be scheduled in this CTE, so just ensure that the
                    ' current CTE is not marked as complete

                    If cteCompleted = True Then

                        ' force the CTE into an indeterminate state
                        ' i.e. that it is not complete or not started
                        SetCTEasCompleteOrNotStartedAndSave(taskProps, CTEprops, False, False)
                        ' Clearing saveCTE skips the Save below on this path, even when the entry
                        ' ID was changed above.
                        saveCTE = False
                    End If

                ElseIf taskComplete Or CTEworkTimeSpent <= partiallyCompleteCTEwork Then
                    ' the task is complete OR the work done covers the whole of this CTE
                    ' so mark this CTE as 'complete'
                    If cteCompleted = False Then

                        ' mark this CTE as complete
                        SetCTEasCompleteOrNotStartedAndSave(taskProps, CTEprops, True, False)
                        saveCTE = False
                    End If
                    ' All-day CTEs add nothing here.
                    totalWorkTimeSpent += CTEworkTimeSpent
                Else
                    ' this CTE contains more time than the amount of work done
                    ' and the task is partially complete.
                    ' split the CTE into a completed one and one with the remaining work
                    SplitCTE(taskProps, CTEprops, partiallyCompleteCTEwork, CTEworkTimeSpent - partiallyCompleteCTEwork, iSnapMins)
                    totalWorkTimeSpent += partiallyCompleteCTEwork
                    saveCTE = False
                End If
                If saveCTE Then
                    aiCTE.Save()
                End If

                CTEprops.Destruct()
                aiCTE = Nothing
            Next

            ' If "nextCTEindex > 1" then consolidate the CTEs where appropriate
            If nextCTEindex > 1 Then
                ' This runs only when more than one CTE was found. In that case folder is the one
                ' they were found in.
                ChangeTrackerHelperLib.MergeTouchingEntries(folder, taskProps)
            End If

            ' (i) if total time of CTEs is more than the work time of the task by more than 5 minutes then
            '     possibly the user forgot to update 'actual work' in MS Outlook, in which case tell the user
            ' (ii) if total work time of all the task CTEs is less than the total work time of the task
            '      then tell the user how the CTEs may be fixed
            If nextCTEindex > 0 Then

                Dim s_deltaWork As TimeSpan
                Dim s_disMess As String

                s_disMess = ""
                ' CTEworkTime is the full length of every timed CTE, including any CTE before it
                ' was split.
                s_deltaWork = CTEworkTime - taskWorkTimeDone

                If s_deltaWork.Ticks < 0 Then
                    s_deltaWork = s_deltaWork.Negate()
                End If

                ' The user is warned only when the difference is over 5 minutes. For example, CTEs
                ' totalling 3h10 against 3h of work done gives 10 minutes, so a warning is shown.
                If s_deltaWork.TotalMinutes > 5 Then

                    ' If work done on the CTEs is greater than the work done by the Task and
                    ' the user has marked the task as complete
                    If taskComplete And CTEworkTime > taskWorkTimeDone Then
                        If taskProps.CTEeditedAW = False Then

                            s_disMess =
                                "Task '<name>' has <AW> of Actual Work but its task entries in the " +
                                "calendar add up to more than this (<cte-sum>). This may be because you " +
                                "forgot to update task Actual Work, in which case you can simply update it now. " +
                                "But if the task took less work than expected, and you want to keep an accurate " +
                                "progress record in the calendar, you may want to manually edit one or more of " +
                                "the task entries in the calendar to account for this."
                        End If
                    ElseIf totalWorkTimeSpent < taskWorkTimeDone AndAlso TalnenoSetting.keepProgressRecord Then

                        ' the task has more Actual Work than the CTEs account for, in the case where we are
                        ' keeping the record of progress in the calendar
                        s_disMess = "Task '<name>' has <AW> of Actual Work but its task entries in " +
                            "the calendar only add up to <cte-sum>. "

                        ' Both sides are minutes. This checks whether the work done is more than
                        ' the task's planned total.
                        If taskWorkTimeDone.TotalMinutes > taskProps.Task.TotalWork Then
                            s_disMess = s_disMess +
                                "If the task took longer than expected, and you want to keep an accurate " +
                                "progress record in the calendar, you may want to manually edit one or more " +
                                "of the task entries in the calendar to account for this extra work."

                        Else
                            s_disMess = s_disMess + "This may be because:" +
                                vbCrLf + vbCrLf + "1. Some previous completed calendar task entries have been archived " +
                                "into a different folder." +
                                vbCrLf + "2. Some calendar task entries have been deleted." +
                                vbCrLf + "3. Talneno was stopped before it had a chance to finish writing all " +
                                "the calendar task entries." +
                                vbCrLf + "4. You only recently enabled the ""Keep a record of completed work""" +
                                " Talneno option." +
                                vbCrLf + "5. Or, the task simply took longer than expected. In this case, you may " +
                                "want to manually edit one or more of the task entries in the calendar " +
                                "to account for the extra work."
                        End If
                    End If
                End If

                If StringLib.IsNotNullOrEmpty(s_disMess) Then
                    s_disMess = s_disMess.Replace("<name>", taskProps.Task.Subject)
                    s_disMess = s_disMess.Replace("<AW>", GlobalFuncs.StrHoursAndMins(taskWorkTimeDone, False, False))
                    s_disMess = s_disMess.Replace("<cte-sum>", GlobalFuncs.StrHoursAndMins(totalWorkTimeSpent, False, False))

                    MsgBoxFuncs.MsgBoxOK(s_disMess, MessageBoxIcon.Information)
                End If
            End If

        Catch Ex As System.Exception
            ' An exception stops the remaining CTEs from being processed and is only reported, not
            ' rethrown.
            MsgBoxFuncs.MsgBoxEx("UpdateCTEsFromTask", "", Ex)
        End Try

    End Sub
    ' write a calendar entry
    '   Called by UpdateCTEsFromTask() and SplitCTE()
    '   Higher level procedure to save the CTE because called a lot
    Private Sub SetCTEasCompleteOrNotStartedAndSave(ByVal taskProps As TalnenoTask,
        ByVal CTEprops As TalnenoApp, ByVal nowComplete As Boolean, ByVal newTask As Boolean)
        ' Sets the completion state of one CTE along with its subject and label. Any exception is
        ' reported, not rethrown, so callers continue.
        Try

            Dim CTEItem As AppointmentItem
            Dim s_ID As String
            Dim createdByTalneno As Integer

            CTEItem = CTEprops.Appointment
            s_ID = CTEItem.EntryID

            ' 23.3.2007. UDF renamed to 'Completed'
            CTEprops.SetCompleted(nowComplete, SetUDFcaller.SetUDF_63)

            ' also set the prevCompleted flag accordingly so we don't try to set it again
            CTEprops.SetPrevCompleted(nowComplete, SetUDFcaller.SetUDF_64)

            ' if we mark the CTE as 'complete' then we are writing a progress info. (now != 0 => save progress info)
            createdByTalneno = 0
            ' Assigning True to this Integer stores -1, so the UDF receives 0 or -1. It is
            ' non-zero only for a complete CTE while a progress record is kept.
            If nowComplete And TalnenoSetting.keepProgressRecord Then
                createdByTalneno = True
            End If
            CTEprops.SetCreatedByTalneno(createdByTalneno, SetUDFcaller.SetUDF_65)

            ' set the subject and category of the calendar item
            ChangeTrackerHelperLib.UpdateSubjectAndLabel(taskProps, CTEprops, nowComplete, newTask)

        Catch Ex As System.Exception
            MsgBoxFuncs.MsgBoxEx("SetCTEasCompleteOrNotStartedAndSave", "", Ex)
        End Try

    End Sub

    ' split the work into two appointments completely complete and completely remaining
    ' and assign the remaining work to a new CTE
    ' It sets all the necessary UDFs and titles and labels in the CTEs

    Private Sub SplitCTE(ByVal taskProps As TalnenoTask, ByVal CTEprops As TalnenoApp,
            ByVal workDone As TimeSpan, ByVal workRemaining As TimeSpan, ByVal snapMinutes As Integer)
        ' Splits one CTE at its done point. The original keeps the completed part and a copy takes
        ' the rest. For example, actual times of 09:00–11:00 with 45 minutes done give 09:00–09:45
        ' complete and a copy at 09:45–11:00 not started. The preconditions are that both parts
        ' are positive and that they add up to the actual length.
        Dim midpoint, actualStart, actualEnd, snapStart, snapEnd As Date
        Dim aiCTE, aiCTE2 As AppointmentItem

        DB.DBX.debugOutln(CTEprops.Subject + ": Done, Remain " + workDone.ToString + " " + workRemaining.ToString)

        ' both should be non-zero, otherwise we wouldn't have called split
        Assert.AssertTrue(workDone.Ticks > 0, Assert.AssertIDs.ASSERT_732)
        Assert.AssertTrue(workRemaining.Ticks > 0, Assert.AssertIDs.ASSERT_733)


        ' Change the time and length of the current CTE so that it contains only completed 
        ' work time and mark the CTE as 'complete'
        actualStart = CTEprops.ActualStart
        ' The UDF actual times are used, not the snapped appointment times, so the assertion below
        ' can hold.
        actualEnd = CTEprops.ActualEnd

        ' get the time when the work is completed - this'll be the actualEnd of the completed work
        midpoint = actualStart + workDone

        Assert.AssertTrue(workDone + workRemaining = actualEnd - actualStart, Assert.AssertIDs.ASSERT_735)

        ' work out the snapped start and end time due to snap setting
        ChangeTrackerHelperLib.SnapStartEnd(actualStart, midpoint, workDone, snapMinutes, snapStart, snapEnd)

        Assert.AssertTrue(midpoint < actualEnd, Assert.AssertIDs.ASSERT_737)

        aiCTE = CTEprops.Appointment
        ' The original is shortened and marked complete before it is copied. The copy therefore
        ' starts with the same UDFs, such as the task entry ID, and only its times and completion
        ' are then overwritten.
        aiCTE.Start = snapStart
        aiCTE.End = snapEnd

        CTEprops.SetSnapStart(snapStart, SetUDFcaller.SetUDF_56)
        CTEprops.SetSnapEnd(snapEnd, SetUDFcaller.SetUDF_57)
        CTEprops.SetActualEnd(midpoint, SetUDFcaller.SetUDF_58)


        SetCTEasCompleteOrNotStartedAndSave(taskProps, CTEprops, True, False)

        ' copy the first CTE to make the second CTE
        aiCTE2 = aiCTE.Copy()
        ' From here on, CTEprops refers only to the copy.
        aiCTE = Nothing

        ' turn 'CTEprops' into the second CTE properties
        CTEprops.SetAppointment(aiCTE2)

        ' work out when plan should start and end
        ChangeTrackerHelperLib.SnapStartEnd(midpoint, actualEnd, workRemaining, snapMinutes, snapStart, snapEnd)
        aiCTE2.Start = snapStart
        aiCTE2.End = snapEnd

        CTEprops.SetSnapStart(snapStart, SetUDFcaller.SetUDF_59)
        CTEprops.SetSnapEnd(snapEnd, SetUDFcaller.SetUDF_60)
        ' The copy runs from the done point to the original actual end.
        CTEprops.SetActualStart(midpoint, SetUDFcaller.SetUDF_61)
        ' here we leave actualEnd to be the original end of the CTE

        CTEprops.SetActualEnd(actualEnd, SetUDFcaller.SetUDF_62)
        ' newTask is True only for the newly created second entry.
        SetCTEasCompleteOrNotStartedAndSave(taskProps, CTEprops, False, True)
    End Sub
#End Region

End Class
