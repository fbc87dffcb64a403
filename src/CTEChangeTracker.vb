Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' Watches the Items collection of one calendar folder. Changes to linked entries there become
''' updates to the linked task's progress and status. EntryIDEquals lets callers find the tracker
''' that belongs to a given folder.
''' </summary>
Public Class CTEChangeTracker
    ''' <summary>
    ''' Items collection for the calendar.
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents m_calendarItems As Outlook.Items
    ''' <summary>
    ''' Kept so that the store's deleted-items folder can be looked up later, and only when first
    ''' needed.
    ''' </summary>
    Private m_calFolder As Outlook.Folder
    ''' <summary>
    ''' EntryID of the calendar Folder which contains this CTEChangeTracker instance.
    ''' </summary>
    ''' <remarks>Needed for comparison with CTE's folder, to check the CTE is in this folder.</remarks>
    Private m_thisFolderEntryID As String
    ''' <summary>
    ''' Cache for the deleted-items folder EntryID. Read it only through deletedItemsFolderEntryID
    ''' so the lookup runs once.
    ''' </summary>
    Private m_deletedItemsFolderEntryID_useAccessor As String

    Private ReadOnly Property deletedItemsFolderEntryID() As String
        Get
            Assert.AssertTrue(m_calFolder IsNot Nothing, Assert.AssertIDs.ASSERT_753)
            ' An empty string means not yet looked up. An empty result is therefore fetched again
            ' on the next read.
            If String.IsNullOrEmpty(m_deletedItemsFolderEntryID_useAccessor) Then
                m_deletedItemsFolderEntryID_useAccessor = OutlookLib.GetDeletedItemsFolderEntryID(m_calFolder)
            End If
            Return m_deletedItemsFolderEntryID_useAccessor
        End Get
    End Property

    ''' <summary>
    ''' Holding the Items object in a WithEvents field keeps the ItemChange subscription alive for
    ''' as long as this instance lives.
    ''' </summary>
    Public Sub New(ByVal calFolder As Outlook.Folder)
        DB.DBX.debugOutln("New CTEChangeTracker: " & OutlookLib.SafeName(calFolder))

        m_calFolder = calFolder
        m_calendarItems = calFolder.Items
        m_thisFolderEntryID = calFolder.EntryID
    End Sub

    ''' <summary>
    ''' Folder EntryIDs are compared without regard to case.
    ''' </summary>
    Public Function EntryIDEquals(ByRef folderID As String) As Boolean
        Return String.Compare(m_thisFolderEntryID, folderID, True) = 0
    End Function


    '##############################################################################
    ' Outlook event trap procedures, for calendar event.
    '##############################################################################

    ''' <summary>
    ''' Respond to the CTE item changing.
    ''' </summary>
    ''' <param name="Item"></param>
    ''' <remarks>Test: Drop a recurring appointment from changeTest cal to trash.
    ''' Restore from deleted items.</remarks>
    Private Sub m_calendarItems_ItemChange(ByVal Item As Object) Handles m_calendarItems.ItemChange
        Const PROC_NAME As String = "m_calendarItems_ItemChange"

        DB.DBX.debugOutln("m_calendarItems_ItemChange entry: " & OutlookObjLib.SafeSubject(Item))
        ' Records the last step reached. It is reported with any error to show where the failure
        ' happened.
        Dim stage As Integer = 1

        Try
            ' While processing is switched off, changes pass through untouched and no snapshot is
            ' updated.
            If Globals.ThisAddIn.CTEProcessingIsOn Then
                ' Items that are not appointments give Nothing here and are ignored.
                Dim apptItem As Outlook.AppointmentItem = TryCast(Item, Outlook.AppointmentItem)
                stage = 2
                If apptItem IsNot Nothing Then

                    '...This was a CTE
                    'New Task may be linked even if the item that changed is a CTE in the Deleted Items
                    'folder. If CTE was moved between folders in Outlook Classic, then the destination folder 
                    'object needs to remain in memory until here.
                    'Note: If the entire calendar folder is moved to the trash, multiple deletion events are fired
                    '(one for each item) and the Folder object, which calls this procedure, is not deleted.
                    stage = 3
                    ' Entries sitting in Deleted Items are skipped, so deleting an entry never
                    ' alters its task here.
                    If OutlookObjLib.ItemNotInDeletedItemsFolder(apptItem, deletedItemsFolderEntryID) Then
                        Dim CTEprops = New TalnenoApp(apptItem)
                        stage = 4
                        If CTEprops.IsCTE() Then

                            stage = 5
                            ' Merging runs only when ProcessCTEchange returns True. That happens
                            ' after a completion toggle with a linked task, or a resize of a
                            ' completed timed entry.
                            If ProcessCTEchange(CTEprops) Then

                                stage = 6
                                Dim taskItem As Outlook.TaskItem = ChangeTrackerHelperLib.GetTask(CTEprops, ChangeTrackerHelperLib.FindTaskID.FT1)
                                stage = 7
                                If taskItem IsNot Nothing Then

                                    stage = 8
                                    Dim taskProps As New TalnenoTask(taskItem)
                                    stage = 9
                                    ChangeTrackerHelperLib.MergeTouchingEntries(OutlookObjLib.GetParent(apptItem), taskProps)
                                    stage = 10
                                    taskProps.Destruct(3)
                                End If
                                taskItem = Nothing
                            End If

                            stage = 11
                            ' Released whether or not a change was processed. This only happens on
                            ' the non-exception path.
                            CTEprops.Destruct()
                            stage = 12
                        End If
                    End If
                End If
            End If


        Catch ex As COMException
            ' Handle error that arises from accessing a deleted Outlook item.
            If Not OutlookLib.ObjectNotFound(ex) Then
                ' Reached only for COM errors other than object-not-found. Errors from an item
                ' that vanished mid-handler are dropped silently.
                Dim info As String = OutlookObjLib.SafeSubject(Item) & ": Stage " & stage.ToString
                MsgBoxEx(PROC_NAME, info, ex)
            End If

        Catch ex As Exception
            ' Every error is reported, never rethrown, so no exception leaves the event handler.
            Dim info As String = OutlookObjLib.SafeSubject(Item) & ": Stage " & stage.ToString
            MsgBoxEx(PROC_NAME, info, ex)
        End Try

        ' The exit trace runs whether or not an error was caught.
        DB.DBX.debugOutln("m_calendarItems_ItemChange exit")
    End Sub

    '****************************** shared functions *************************************

    ''' <summary>
    ''' Process the detected change to a CTE.
    ''' </summary>
    ''' <param name="CTEprops"></param>
    ''' <returns></returns>
    ''' <remarks>CTE is the Changed Talneno Entry.
    ''' Called by the calendar folder change tracker's event handler when a CTE changes, 
    ''' by the ItemChecker when updating all CTEs (and tasks), and called by the ManualEntry 
    ''' function when the user moves a manually entered appointment in the calendar.</remarks>
    Public Shared Function ProcessCTEchange(ByVal CTEprops As TalnenoApp) As Boolean
        DB.DBX.debugOutln("ProcessCTEchange entry " & CTEprops.Subject)
        ' True only when a completion toggle or a resize was applied. A plain move is saved but
        ' still returns False.
        Dim retVal As Boolean = False

        Dim taskProps As New TalnenoTask

        Dim taskItem As Outlook.TaskItem = Nothing
        Dim CTE As Outlook.AppointmentItem = CTEprops.Appointment
        ' Entries with bad user-defined fields skip straight to cleanup and list regeneration.
        If Not CTEprops.UDFsOK() Then
            GoTo GetOut
        End If

        Dim newSubj As String = ""

        '=========== current values =============
        Dim CTEstart As Date = CTE.Start
        Dim CTEend As Date = CTE.End
        Dim IsComplete As Boolean = CTEprops.Completed()

        '=========== old values =============

        Dim prevStart, prevEnd As Date
        Dim prevIsComplete As Boolean

        prevIsComplete = CTEprops.PrevCompleted

        With CTEprops
            'previous start and end time
            prevStart = .SnapStart
            prevEnd = .SnapEnd
        End With
        ' Previous values come from the stored snapshot, not from Outlook. For example, a snapshot
        ' of 09:00-10:00 and a current 09:30-11:00 give 1h against 1h30, so durationChanged is
        ' True.
        Dim prevDuration As System.TimeSpan = prevEnd - prevStart

        Dim duration As System.TimeSpan = CTEend - CTEstart 'current duration
        Dim AllDayEvent As Boolean = CTE.AllDayEvent

        ' A pure move keeps the same duration, so only a resize sets this.
        Dim durationChanged As Boolean = (prevDuration <> duration)
        Dim movedNotResized As Boolean = False

        '============ check what has changed ==================

        If IsComplete <> prevIsComplete Then

            'This is a test to see of the CTE still exists, without creating a new one.
            'GetTask does not have side effects.
            taskItem = ChangeTrackerHelperLib.GetTask(CTEprops, ChangeTrackerHelperLib.FindTaskID.FT2)

            ' If no task is linked, retVal stays False, PrevCompleted is not updated, and the
            ' change is only checked as a move below.
            If taskItem IsNot Nothing Then ' A task is already linked.
                taskProps.SetTask(taskItem)

                'Add to list if not already present.
                GlobalLists.g_openTaskList.AddTask(taskItem, Nothing)


                'The Completed check box for the CTE changed, so set the task in the proper way.
                If AllDayEvent Then
                    ' All Day is main way of treating a CTE, but PercentComplete and Actual Work
                    ' can also be modified  ...use CTE.Start as ActualStart
                    ' all-day events never change duration, and can't be resized when in all-day events wk or week

                    'Find current status of task even though task info not being updated, see callback
                    'tasklist.TaskModify().
                    'Status of task is determined by whether all-day CTE complete is checked and also on
                    'the current status of the task. For non-all-day events, the logic is different.
                    'That separate logic is in RecalcTaskWRTCalEntries().
                    Dim newStatus As Outlook.OlTaskStatus = Outlook.OlTaskStatus.olTaskNotStarted '(this val is changed in the code below)

                    'reset PercentComplete
                    Dim newPC As Integer = 0

                    ' For all-day entries the checkbox sets exactly 100% and Complete, or 0% and
                    ' Not Started. Any earlier partial progress is ignored.
                    If IsComplete Then 'check or clear the Complete checkbox
                        Dim actualStart As Date

                        'Check the Complete checkbox.
                        actualStart = taskProps.ActualStart()
                        ' The actual start is taken only from the first entry completed while it
                        ' is unset.
                        If OutlookLib.DateIsUnset(actualStart) Then
                            taskProps.SetActualStart(CTEstart, SetUDFcaller.SetUDF_25)
                        End If

                        newPC = 100
                        newStatus = Outlook.OlTaskStatus.olTaskComplete
                    End If
                    taskProps.SetPrevPC(newPC, SetUDFcaller.SetUDF_26)

                    ' save new task data
                    taskItem.Status = newStatus

                    ChangeTrackerHelperLib.SaveTask(taskItem)
                Else
                    'Change PercentComplete and ActualWork.

                    Dim workDone As System.TimeSpan

                    'Only adjust progress due to duration change if TalnenoTask is visible in the
                    'Outlook Tasks pane. Duration of CTE must have changed in this case.
                    If durationChanged Then
                        workDone = duration
                    Else
                        ' Without a resize, the work counted is the stored ActualStart to
                        ' ActualEnd span, not the visible times.
                        workDone = CTEprops.ActualEnd - CTEprops.ActualStart
                    End If

                    'Invert it if the Complete checkbox was cleared.
                    If Not IsComplete Then
                        ' Clearing the checkbox removes the same amount of work that ticking it
                        ' added.
                        workDone = -workDone
                    End If

                    AdjustTaskProgress(taskProps, CTEprops, workDone)
                End If

                'Mark the CTE as having been edited by Talneno. Otherwise it would be
                'rejected by implied user edit test in TalnenoApp.HandleUserEdit().

                'UDFCreatedByTalneno is also used as a timestamp marker which tells the item
                'checker when the CTE 'should have been' moved or deleted in order to reflect
                'a change in time allocated or completed for the task.
                Dim newUDFCreatedByTalneno As Integer = 0
                ' When the entry is cleared, or keepProgressRecord is off, 0 is stored.
                If IsComplete And TalnenoSetting.keepProgressRecord Then
                    'Force move/delete at next item-check
                    newUDFCreatedByTalneno = -1
                End If
                CTEprops.SetCreatedByTalneno(newUDFCreatedByTalneno, SetUDFcaller.SetUDF_27)

                'Make sure the CTE appears as complete/incomplete in the calendar.
                'Otherwise, you have to wait until next item check or OL restart for the looks to change.
                CTEprops.SetPrevCompleted(IsComplete, SetUDFcaller.SetUDF_28)


                movedNotResized = True

                retVal = True
            End If  'taskItem IsNot Nothing

        ElseIf IsComplete And durationChanged And Not AllDayEvent Then
            'This change means CTE was moved, or its duration was changed in the
            'Outlook Calendar pane.

            retVal = True

            'Only adjust progress due to duration change if TalnenoTask is visible in the
            'Outlook Tasks pane.
            'duration difference is based on current value

            'This is a test to see of the task still exists, but does not create a new task.
            'GetTask does not have side effects.
            taskItem = ChangeTrackerHelperLib.GetTask(CTEprops, ChangeTrackerHelperLib.FindTaskID.FT3)
            ' Only the change in length counts here. For example, resizing 60 to 90 minutes adds
            ' 30 minutes of work, and shrinking gives a negative amount. retVal is already True,
            ' so a missing task leads to the error check below.
            If taskItem IsNot Nothing Then ' A task is already linked.

                'Add to list if not already present.
                GlobalLists.g_openTaskList.AddTask(taskItem, Nothing)

                taskProps.SetTask(taskItem)

                'Adjust PercentComplete and ActualWork.
                'Don't need to adjust Actual start date or Date completed, etc.
                AdjustTaskProgress(taskProps, CTEprops, duration - prevDuration)
            End If
        End If


        ' Snapshots are refreshed only on a resize. After a completion toggle without a resize,
        ' the old snapshot stays.
        If retVal Then
            If durationChanged Then

                '##################################################################
                ' store new snap shot versions of the CTEs attributes
                '##################################################################

                CTEprops.SetSnapStart(CTEstart, SetUDFcaller.SetUDF_29)
                CTEprops.SetSnapEnd(CTEend, SetUDFcaller.SetUDF_30)

                'These properties are defaulted to the CTE date-times at the
                'start of the code in ItemCheckerCoreLib.RecalcTaskWRTCalEntries().
                CTEprops.SetActualStart(CTEstart, SetUDFcaller.SetUDF_31)
                ' Actual times are replaced by the current visible times, dropping any earlier
                ' offset.
                CTEprops.SetActualEnd(CTEend, SetUDFcaller.SetUDF_32)
                movedNotResized = True
            End If ' durationChanged
            If taskItem Is Nothing Then

                Dim bReportError As Boolean = True ' Default to telling user a problem has been detected

                'If the CTE's task's EntryID is blank, we know the user has deleted the linked TalnenoTask.
                'Just update the CTE. The task is now an independent VTask
                Dim parentEntryID As String = CTEprops.TaskEntryID
                ' The warning appears only when TaskEntryID is set but no task was found for it.
                If String.IsNullOrEmpty(parentEntryID) Then

                    'The link was removed with the task, so don't report any error.
                    bReportError = False
                End If
                If bReportError = True Then
                    MsgBoxOK("Unable to update the task. Progress on the task may now be incorrect.", MessageBoxIcon.Exclamation)
                End If
            Else
                'taskItem exists
                Dim headerCTE As New TokenProcessor()
                taskProps.SetTaskIfNecessary(taskItem)

                ' The subject is rewritten only when CalcCTEsubject produces a new one.
                If headerCTE.CalcCTEsubject(taskProps, CTEprops, newSubj) Then
                    CTE.Subject = newSubj
                End If
                headerCTE.Destruct()
            End If 'taskItem is Nothing

            ' The label follows completion on both the toggle and the resize paths.
            ChangeTrackerHelperLib.SetLabel(taskProps, CTE, IsComplete)

            ' One save covers the snapshot, actual-time, subject and label changes.
            ChangeTrackerHelperLib.SaveCTE(CTE)

        Else
            'Not a change to CTE complete or a resize, so just check for move/dragdrop
            If (prevStart <> CTEstart) Or (prevEnd <> CTEend) Then
                '...dragdrop
                'moving the CTE
                MoveCTE(CTEprops, CTEstart, CTEend, prevStart, prevEnd, AllDayEvent)
                If taskItem Is Nothing Then
                    'This is done when checking if has been moved by work week resizing (when checkitem() from timer).
                    taskItem = ChangeTrackerHelperLib.GetTask(CTEprops, ChangeTrackerHelperLib.FindTaskID.FT4)
                End If
                If taskItem IsNot Nothing Then

                    Dim headerCTE As New TokenProcessor()

                    taskProps.SetTaskIfNecessary(taskItem)

                    If headerCTE.CalcCTEsubject(taskProps, CTEprops, newSubj) Then
                        CTE.Subject = newSubj
                    End If
                    headerCTE.Destruct()
                End If

                ' A move is saved even with no linked task, so the shifted actual times and the
                ' pin persist.
                ChangeTrackerHelperLib.SaveCTE(CTE)
            End If  'prev strt and end not = CTE strt and end
        End If ' cteCompleted <> prevCompleted

' Cleanup and list regeneration run on every path, including the early exit for bad fields.
GetOut:
        taskProps.Destruct(4)
        taskItem = Nothing
        CTE = Nothing

        GlobalLists.g_openTaskList.RegenerateList(GlobalLists.g_Outlook)

        DB.DBX.debugOutln("ProcessCTEchange exit: " & retVal.ToString)
        Return retVal
    End Function

    ''' <summary>
    ''' Shifts each actual edge by how far the visible edge moved, then re-snapshots and pins the
    ''' entry. For example, dragging 09:00-10:00 to 11:00-12:30 adds 2h to ActualStart and 2h30 to
    ''' ActualEnd.
    ''' </summary>
    Private Shared Sub MoveCTE(ByVal CTEprops As TalnenoApp, _
                               ByVal CTEstart As Date, ByVal CTEend As Date, _
                               ByVal prevStart As Date, ByVal prevEnd As Date, _
                              ByVal allDayEvent As Boolean)
        Dim offsetStart As TimeSpan = CTEstart - prevStart
        Dim offsetEnd As TimeSpan = CTEend - prevEnd

        CTEprops.SetActualStart(CTEprops.ActualStart() + offsetStart, SetUDFcaller.SetUDF_37)
        CTEprops.SetActualEnd(CTEprops.ActualEnd() + offsetEnd, SetUDFcaller.SetUDF_38)

        CTEprops.SetSnapStart(CTEstart, SetUDFcaller.SetUDF_39)
        CTEprops.SetSnapEnd(CTEend, SetUDFcaller.SetUDF_40)

        'set that pinned now that user has manually dragged this element of a CTE
        CTEprops.SetPinned(True, SetUDFcaller.SetUDF_86)
    End Sub

    ''' <summary>
    ''' Adjust the progress on the linked task by the work done time
    ''' </summary>
    ''' <param name="taskProps"></param>
    ''' <param name="CTEprops"></param>
    ''' <param name="workDone">+ve for work done, -ve for removal of work or undo of work done.</param>
    ''' <remarks>
    ''' If timestamp of the task is newer than that of the CTE, 
    ''' then the task is not over-written with values from the CTE.</remarks>
    Private Shared Sub AdjustTaskProgress(ByVal taskProps As TalnenoTask, _
                    ByVal CTEprops As TalnenoApp, ByVal workDone As TimeSpan)
        DB.DBX.debugOutln("AdjustTaskProgress entry """ & taskProps.Subject & """ workDone " & workDone.ToString)


        Dim thisTask As Outlook.TaskItem = taskProps.Task()
        Dim CTE As Outlook.AppointmentItem = CTEprops.Appointment()

        Dim oldAW As Integer = thisTask.ActualWork
        Dim oldTW As Integer = thisTask.TotalWork
        Dim oldPC As Integer = thisTask.PercentComplete

        Dim newStatus As Outlook.OlTaskStatus?

        ' Work is in minutes. For example, 30 minutes done on a 600-minute task gives deltaPC 5.
        ' Convert.ToInt32 rounds halves to even. A task with no total work gets no percentage.
        Dim deltaPC As Double = If(oldTW <> 0, 100 * workDone.TotalMinutes / Convert.ToDouble(oldTW), 0)
        Dim newPC As Integer = Convert.ToInt32(Convert.ToDouble(oldPC) + deltaPC)

        'Assume that both PercentComplete and ActualWork values will be updated to newPC and newAW
        Dim bSaveNewPC As Boolean = True
        Dim bSaveNewAW As Boolean = True
        'bSaveNewPC, bSaveNewAW indicate whether the PC or AW value needs to be updated in the Task Pane at the end of this procedure

        '----------------check if progress is being done for the first time, or if undoing when last progress entry removed...
        If (oldPC <= 0) And (oldAW <= 0) Then '
            'No progress has been entered by user on this task previously.

            Dim actualStart As Date = taskProps.ActualStart()
            ' A task with no progress yet takes its actual start from this entry's start, but only
            ' if that start is unset.
            If OutlookLib.DateIsUnset(actualStart) Then
                taskProps.SetActualStart(CTE.Start(), SetUDFcaller.SetUDF_33)
            End If
        Else
            ' Once some progress exists, a field that is still zero is left alone. For example, a
            ' task tracked only by ActualWork keeps PercentComplete at 0.
            If oldPC <= 0 Then
                bSaveNewPC = False
            End If
            If oldAW <= 0 Then
                bSaveNewAW = False
            End If
        End If

        '-------------update AW and PC values----------------
        'Ensure that the values do not exceed allowed limits
        If newPC < 0 Then
            ' Clamped to 0-100 before it is saved and before the status tests.
            newPC = 0
        ElseIf newPC > 100 Then
            newPC = 100
        End If

        '...AW value is in minutes
        'Outlook "ActualWork" field in Task Info pane is changed in .Update callback,
        'so that callback needs to be disabled while setting this value locally.
        Dim newAW As Integer = oldAW + Convert.ToInt32(workDone.TotalMinutes)
        ' Removing more work than was recorded leaves zero, never a negative value.
        If newAW < 0 Then
            newAW = 0
        End If

        '-------------save new values back to task----------------

        If bSaveNewPC Then
            thisTask.PercentComplete = newPC
            'Save a copy in the snapshot properties, for the TaskModify handler.
            taskProps.SetPrevPC(newPC, SetUDFcaller.SetUDF_34)
        End If
        If bSaveNewAW Then
            thisTask.ActualWork = newAW
            'Save a copy in the snapshot properties, for the TaskModify handler
            taskProps.SetPrevActualWork(newAW, SetUDFcaller.SetUDF_35)
            'After setting CTEeditedAW True, the recalc due to changes in ActualWork in the Properties pane
            'is ignored, but the change itself is not ignored.
            taskProps.SetCTEeditedAW(True, SetUDFcaller.SetUDF_36)
        End If

        ' Read before any change, because it decides below whether the status may be overwritten.
        Dim currentStatus As Outlook.OlTaskStatus = thisTask.Status
        ' The order matters: no progress first, then removals, then completion thresholds, then
        ' the question to the user.
        If (newAW <= 0) And (newPC <= 0) Then
            'Status can not be complete.
            newStatus = Outlook.OlTaskStatus.olTaskNotStarted
        ElseIf workDone.Ticks < 0 Then
            'If the progress entry is being removed, or the last CTE being changed to
            'incomplete status, then status can not be complete.
            If (oldTW <> 0) AndAlso ((Convert.ToDouble(newAW) / Convert.ToDouble(oldTW)) <= 0.01) And (newPC <= 2) Then
                ' A removal gives Not Started only when at most 1% of total work and at most 2%
                ' progress remain. For example, 5 of 600 minutes at 1%.
                newStatus = Outlook.OlTaskStatus.olTaskNotStarted
            Else
                ' Otherwise a removal keeps the current status, so a completed task stays
                ' complete.
                newStatus = currentStatus
            End If
        ElseIf (newAW >= oldTW) Or (newPC = 100) Then
            'task got 100% complete progress due to this CTE changing.
            newStatus = Outlook.OlTaskStatus.olTaskComplete
        ElseIf (oldTW <> 0) And (((Convert.ToDouble(newAW) / Convert.ToDouble(oldTW)) >= 0.99) Or (newPC >= 99)) Then
            'If AW has greater than 99% of TW, or PC>=99, then set the status to complete.
            newStatus = Outlook.OlTaskStatus.olTaskComplete
        ElseIf workDone.Ticks > 0 Then
            'Its plausible the user hasn't finished yet, but has ticked the "Completed" checkbox
            'in the Outlook calendar in order to get the task off his mind.
            Dim notStartedDuration As TimeSpan = ChangeTrackerHelperLib.DurationOfRemainingNotStartedCTEs(taskProps, CTEprops)

            ' The user is asked only when no not-started entries for this task remain. Answering
            ' No falls through to the In Progress default.
            If (notStartedDuration.Ticks = 0) Then
                Const DLG_TEXT As String = "Is task ""<subj>"" now complete?"
                Dim dlgMsg As String = DLG_TEXT.Replace("<subj>", OutlookObjLib.SafeSubject(thisTask))
                Dim answer As DialogResult = MsgBox(dlgMsg, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If answer = Windows.Forms.DialogResult.Yes Then
                    newStatus = Outlook.OlTaskStatus.olTaskComplete
                End If
            End If
        Else
            'Status will be set in the default line after this If block
        End If

        'Make sure status is reset if not set above
        'Test by defining a change could be in any direction.
        If Not newStatus.HasValue Then

            If (newAW > 0) Or (newPC > 0) Then
                newStatus = Outlook.OlTaskStatus.olTaskInProgress
            Else
                newStatus = Outlook.OlTaskStatus.olTaskNotStarted
            End If
        End If

        'Don't change task status to In Progress or Not Started if it's currently Waiting or Deferred.
        'Then just rely on the task Progress%, but don't show it in the taskpane.
        If (currentStatus <> Outlook.OlTaskStatus.olTaskWaiting) And (currentStatus <> Outlook.OlTaskStatus.olTaskDeferred) Then
            ' Waiting and Deferred are kept, though PercentComplete and ActualWork may still have
            ' changed above.
            thisTask.Status = newStatus.Value
        End If

        ' The task is saved even when its status was left unchanged.
        ChangeTrackerHelperLib.SaveTask(thisTask)
        DB.DBX.debugOutln("AdjustTaskProgress exit")
    End Sub

End Class
