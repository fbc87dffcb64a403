Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices


Public Class OpenTaskList

    ''' <summary>
    ''' Recorded only for diagnostics. It appears in the debug line and error text, while the
    ''' returned task is what callers act on.
    ''' </summary>
    Public Enum InterestLevel As Integer
        WrongMsgClass = 1
        NotTaskOfInterest = 2
        UsesTalnenoFolder = 3
        AnyTaskFolder = 4
        HasTalnenoFields = 5
        BeenDeleted = 6
    End Enum

    ''' <summary>
    ''' Shared by all instances and never reset, so each unsaved task gets a distinct temporary key
    ''' for the life of the process: "*1", then "*2", and so on.
    ''' </summary>
    Private Shared sm_ID As Long = 1

    Private m_openTaskList As Dictionary(Of String, OpenTask)
    ''' <summary>
    ''' Shared, so SetFolders on any instance changes what every TaskOfInterest call compares
    ''' against. While empty, the default Tasks folder stands in.
    ''' </summary>
    Private Shared m_TalnenoTaskFolderEntryID As String
    Private Shared m_CompletedTaskFolderEntryID As String


    Public Sub New()
        m_openTaskList = New Dictionary(Of String, OpenTask)
        SetFolders()
    End Sub

    ''' <summary>
    ''' Call again after the folder settings change, since the shared IDs are only read from
    ''' settings here and in the constructor.
    ''' </summary>
    Public Sub SetFolders()
        Dim storeID As String = ""
        OutlookLib.FolderIDsFromString(TalnenoSetting.tasksFolder, _
                                       m_TalnenoTaskFolderEntryID, storeID)
        OutlookLib.FolderIDsFromString(TalnenoSetting.compTasksFolder, _
                                       m_CompletedTaskFolderEntryID, storeID)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return m_openTaskList.Count
        End Get
    End Property
    Private Function AsString(OL As Outlook.Application) As String
        Dim text As String = ""

        Try
            Dim mapi As Outlook.NameSpace = OL.GetNamespace("MAPI")

            For Each kvp As KeyValuePair(Of String, OpenTask) In m_openTaskList
                Dim key As String = kvp.Key
                Dim openTask As OpenTask = kvp.Value
                text = text & "  " & key & "  " & openTask.SafeSubject() & vbCrLf
            Next

        Catch e As Exception
            MsgBoxFuncs.MsgBoxEx("OpenTaskList::AsString", "", e)
        End Try

        Return text
    End Function

    Public Sub DebugOut(OL As Outlook.Application, comment As String)

        DB.DBX.debugOutln(comment & " (" & m_openTaskList.Count.ToString & ")")
        DB.DBX.debugOut(AsString(OL))
    End Sub

    Private Sub ShowList(description As String, list As HashSet(Of String))
        Dim text As String = description & vbCrLf
        Dim entryID As String

        For Each entryID In list
            text = text & entryID & vbCrLf
        Next

        DB.DBX.debugOut(text)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the ID is not in the list.
    ''' </summary>
    Public Function LookupTask(taskEntryID As String) As OpenTask
        Dim openTask As OpenTask = Nothing

        m_openTaskList.TryGetValue(taskEntryID, openTask)
        Return openTask
    End Function

    ''' <summary>
    ''' Screens the item through TaskOfInterest first, so this returns Nothing for items that are
    ''' not of interest.
    ''' </summary>
    Public Function AddTask(OutlookItem As Object, _
                            explorerFolder As Microsoft.Office.Interop.Outlook.MAPIFolder, _
                            Optional inspector As Outlook.Inspector = Nothing) As OpenTask
        Dim openTask As OpenTask = Nothing
        Dim task As Outlook.TaskItem = TaskOfInterest(OutlookItem, _
                                                      OpenTaskList.TOI_CALLER_ID.TOI_2, _
                                                      explorerFolder)

        If (task IsNot Nothing) Then
            openTask = AddTask(task, inspector)
        End If
        task = Nothing
        Return openTask
    End Function

    ' return value may be NULL if task is not a "task of interest"
    Public Function AddTask(task As Outlook.TaskItem, _
                             Optional inspector As Outlook.Inspector = Nothing _
                            ) As OpenTask
        Dim openTask As OpenTask = Nothing

        Try
            Dim taskEntryID As String = task.EntryID

            If String.IsNullOrEmpty(taskEntryID) Then
                ' The "*" prefix marks a temporary key. RegenerateList uses it to keep these
                ' entries out of the diff and to drop them once the task has a real EntryID.
                taskEntryID = "*" & sm_ID.ToString
                sm_ID += 1
            End If

            ' An existing record is kept as is. Only its inspector is replaced, and only when the
            ' caller supplies one.
            openTask = LookupTask(taskEntryID)
            If (openTask IsNot Nothing) Then
                DB.DBX.debugOutln("addTask, task already in list: " & _
                                      openTask.SafeSubject())
                If (inspector IsNot Nothing) Then
                    ' When description or comments are first viewed, Outlook
                    ' replaces the inspector for an item with a bogus object
                    ' (d00d). We have a record for such and item, here is where
                    ' we replace the inspector with a good one.
                    openTask.Inspector = inspector
                End If
            Else
                openTask = New OpenTask(task, inspector, taskEntryID, False)
                ' Dictionary.Add throws ArgumentException on a duplicate key, which is caught
                ' below rather than reported.
                m_openTaskList.Add(taskEntryID, openTask)
                DB.DBX.debugOutln("addTask, task added: " & openTask.SafeSubject())
            End If

        Catch e As ArgumentException
            ' Egads! The task is not in the list but when we tried to add
            ' it we find it is there.
        Catch e As Exception
            MsgBoxFuncs.MsgBoxEx("OpenTaskList::AddTask", "", e)
        End Try

        Return openTask
    End Function

    Public Sub RemoveTask(openTask As OpenTask)


        Try
            DB.DBX.debugOutln("removeTask: " & openTask.SafeSubject())
            ' Destruct runs before the entry leaves the list, so it runs even when the key lookup
            ' fails.
            openTask.Destruct()
            ' Removal depends on TaskID matching the key the task was stored under. If nothing was
            ' removed, the assert below fires.
            Dim wasRemoved As Boolean = m_openTaskList.Remove(openTask.TaskID)
            Assert.AssertTrue(wasRemoved, Assert.AssertIDs.ASSERT_701)
        Catch e As Exception
            MsgBoxFuncs.MsgBoxEx("OpenTaskList::RemoveTask", "", e)
        End Try

    End Sub


    ' Subtract sets needs
    '  source and itemsToSubtract, and
    '  result is the difference between the two, source - itemsSubtract
    Public Sub SubtractSets(ByRef result As HashSet(Of String), _
                             ByRef source As HashSet(Of String), _
                             ByRef itemsToSubtract As HashSet(Of String))
        Dim entryID As String

        ' result is only added to, so entries it already holds stay. Example: source {A, B, C}
        ' minus {B} adds A and C to result.
        For Each entryID In source
            If Not itemsToSubtract.Contains(entryID) Then
                result.Add(entryID)
            End If
        Next
    End Sub

    ' Given two sets of task entryIDs, what were ADDED and what were
    ' DELETED between new and old?
    Public Sub DetermineNewAndDeleted(oldList As HashSet(Of String), _
                                      newList As HashSet(Of String), _
                                      IDsAdded As HashSet(Of String), _
                                      IDsDeleted As HashSet(Of String))
        ' The sets passed in are filled in place, so callers pass empty ones. Example: old {A, B},
        ' new {B, C} gives old_and_new {B}, added {C}, deleted {A}.
        Dim old_and_new As New HashSet(Of String)
        Dim entryID As String


        ' get old items still here.
        For Each entryID In oldList
            If newList.Contains(entryID) Then
                old_and_new.Add(entryID)
            End If
        Next
        ' get entries who are new (added)
        SubtractSets(IDsAdded, newList, old_and_new)
        ' get entries that were old and are no longer here (deleted)
        SubtractSets(IDsDeleted, oldList, old_and_new)
    End Sub

    ''' <summary>
    ''' Tasks without an EntryID (not yet saved) are skipped, so temporary-key entries never appear
    ''' in activeTasks.
    ''' </summary>
    Private Sub AddToListIfTaskHasEntryID(task As Outlook.TaskItem, _
                                        activeTasks As HashSet(Of String))
        If (task IsNot Nothing) Then
            Dim entryID As String = task.EntryID

            If (StringLib.IsNotBlank(entryID)) Then
                activeTasks.Add(entryID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the list by diffing what Outlook shows now against what is recorded. Records for
    ''' tasks still open are kept, so their OpenTask objects survive.
    ''' </summary>
    Public Sub RegenerateList(OL As Outlook.Application)
        DB.DBX.debugOutln("RegenerateList entry")

        ' *******************************************************************
        '
        '   Get WHAT I BELIEVE IS CURRENTLY in Outlook
        '
        ' *******************************************************************
        ' work out what tasks are OPEN currently.
        ' Look at all the explorers:
        '   for each explorer get all selected tasks
        ' Look at all inspectors:
        '   add to list
        Dim activeTasks As New HashSet(Of String)
        Dim currentItem As Object
        Dim currentExplorer As Outlook.Explorer
        Dim mapi As Outlook.NameSpace
        Dim inspectors As Outlook.Inspectors
        Dim explorers As Outlook.Explorers

        inspectors = OL.Inspectors
        explorers = OL.Explorers

        For Each currentExplorer In explorers
            ' add currently selected tasks to list we keep
            Dim currentFolder As Outlook.MAPIFolder = currentExplorer.CurrentFolder

            ' Only selections in folders whose default item type is task are considered. Other
            ' explorers contribute nothing.
            If (currentFolder.DefaultItemType = Outlook.OlItemType.olTaskItem) Then
                Dim itemsInExplorer As Outlook.Selection = currentExplorer.Selection
                Dim explorerTaskFolderHasBeenSet As Boolean = False

                For Each currentItem In itemsInExplorer
                    Dim task As Outlook.TaskItem = _
                       TaskOfInterest(currentItem, _
                                      OpenTaskList.TOI_CALLER_ID.TOI_3, _
                                      currentFolder)
                    If (task IsNot Nothing) Then
                        AddToListIfTaskHasEntryID(task, activeTasks)

                        ' AddTasksEventHandler runs at most once per explorer per pass, and only
                        ' if at least one selected item is of interest.
                        If (Not explorerTaskFolderHasBeenSet) Then
                            ' track that the current folder is actively being
                            ' used to show tasks.
                            explorerTaskFolderHasBeenSet = True
                            Call Globals.ThisAddIn.AddTasksEventHandler(currentFolder)
                        End If
                    End If
                Next
            End If
        Next ' for each explorer

        ' add task open in inspectors to list we keep
        Dim currentInspector As Outlook.Inspector
        Dim currentTask As Outlook.TaskItem

        ' For completeness could do the same thing for inspectors as we
        ' did for explorers. We did not because
        ' when task inspector first goes up, OL provides a "bogus" task to the
        ' inspector. When a user clicks on the notes or details tab, OL provides
        ' a good one. To avoid this, SetInspector (or whatever it is named)
        ' analyzes where the INSPECTOR comes from when an item is not in
        ' in our list, and adds it if appropriate.
        Dim mainFolder As Outlook.MAPIFolder = OutlookLib.ActiveExplorerFolder

        For Each currentInspector In inspectors
            currentTask = TaskOfInterest(currentInspector.CurrentItem, _
                                         OpenTaskList.TOI_CALLER_ID.TOI_4, _
                                         mainFolder)

            AddToListIfTaskHasEntryID(currentTask, activeTasks)
        Next

        ' *******************************************************************
        '
        '   Get WHAT I CURRENTLY BELIEVE IS IN Outlook
        '
        ' *******************************************************************
        ' What we think is open is what
        '       is in our OpenTaskList.
        ' Compare the two lists (old and new) to create a list of
        ' items added and deleted.
        Dim oldList As New HashSet(Of String)
        Dim entryID As String
        Dim taskEntryID As String
        Dim tempTasksToRemove As New List(Of OpenTask)

        For Each kvp As KeyValuePair(Of String, OpenTask) In m_openTaskList
            entryID = kvp.Key
            ' Temporary keys stay out of oldList, so they can never land in the deleted set. They
            ' are removed below only once their task has an EntryID. The real EntryID then shows
            ' up in activeTasks and not in oldList, so the task is added back under that key.
            If Left(entryID, 1) <> "*" Then
                oldList.Add(entryID)
            Else
                ' our TEMPID. The underlying task has not yet been committed to
                ' storage, but the user has taken some action to get it to
                ' edit mode. Once committed (or committed and saved to storage)
                ' an ENTRYID will get created so that the ID we really need
                ' to use will be revealed. at this point we have to get rid
                ' of the obsolete openTask object and possibly add a new one.
                '
                ' here we find the active tasks that have gotten an ENTRYID.
                '
                Dim openTask As OpenTask = kvp.Value

                taskEntryID = openTask.EntryIDFromTask
                If StringLib.IsNotBlank(taskEntryID) Then
                    tempTasksToRemove.Add(openTask)
                End If
            End If
        Next

        ' Removal happens after the loop because removing from a Dictionary while enumerating it
        ' throws InvalidOperationException.
        For Each tempTask As OpenTask In tempTasksToRemove
            RemoveTask(tempTask)
        Next

        Dim added As New HashSet(Of String)
        Dim deleted As New HashSet(Of String)
        Dim deletedEntryID As String
        Dim deletedTask As OpenTask

        DetermineNewAndDeleted(oldList, activeTasks, added, deleted)
        ' (deleted, items no longer in folder
        '       are no longer "open" tasks)
        For Each deletedEntryID In deleted
            ' Every deleted ID was taken from the dictionary's keys, and the removals above only
            ' drop "*" keys, so Item finds the entry.
            deletedTask = m_openTaskList.Item(deletedEntryID)
            RemoveTask(deletedTask)
        Next

        ' added= items in folder not in open task list

        mapi = OL.GetNamespace("MAPI")

        For Each entryID In added
            Try
                ' Returns Nothing when the task was deleted between gathering the IDs and this
                ' lookup. Other errors reach the asserts below, and the loop continues with the
                ' next ID.
                Dim item As Object = ItemFromIDignoreNotFound(mapi, _
                                                              entryID, _
                                                              "")
                If item IsNot Nothing Then
                    ' This overload does not recheck interest. The IDs were already screened by
                    ' TaskOfInterest when activeTasks was built.
                    AddTask(CType(item, Outlook.TaskItem), Nothing)
                End If
            Catch ex As COMException
                Assert.Unreachable(ex.ToString, Assert.AssertIDs.ASSERT_703)
            Catch ex As Exception
                Assert.Unreachable(ex.ToString, Assert.AssertIDs.ASSERT_704)
            End Try
        Next

        DB.DBX.debugOutln("RegenerateList exit")

    End Sub

    Public Sub ClearOpenTaskList()

        Dim openTask As OpenTask
        ' Each record is destructed before the single Clear, since entries cannot be removed while
        ' enumerating.
        For Each kvp As KeyValuePair(Of String, OpenTask) In m_openTaskList
            openTask = kvp.Value
            openTask.Destruct()
        Next

        m_openTaskList.Clear()
    End Sub

    ' Be careful if changing this function. This is called in EndAddin
    ' and there filings go wrong if Outlook is unavailable
    ' (unclear why call would fail since errors shouldn't occur).
    Public Function SafeItemFromID(MAPI As Outlook.NameSpace, _
                                    entryid As String, _
                                    Optional storeID As String = "") As Object
        ' Every failure is swallowed, so Nothing means either "not found" or "Outlook could not
        ' answer".
        Dim result As Object = Nothing

        Try
            ' With no store ID, the single-argument GetItemFromID is used, which searches the
            ' default store.
            If String.IsNullOrEmpty(storeID) Then
                result = MAPI.GetItemFromID(entryid)
            Else
                result = MAPI.GetItemFromID(entryid, storeID)
            End If

        Catch e As Exception
            ' OK. error returns
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Only not-found COM errors become Nothing. Other COM errors are rethrown, and non-COM
    ''' exceptions are not caught here.
    ''' </summary>
    Public Function ItemFromIDignoreNotFound(MAPI As Outlook.NameSpace, _
                                             entryid As String, _
                                             Optional storeID As String = "") As Object
        Dim result As Object = Nothing

        Try
            If String.IsNullOrEmpty(storeID) Then
                result = MAPI.GetItemFromID(entryid)
            Else
                result = MAPI.GetItemFromID(entryid, storeID)
            End If

        Catch e As COMException
            If OutlookLib.ObjectNotFound(e) Then
                ' ok. we expect this when a task has been deleted
            Else
                Throw
            End If
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Identifies the caller in TaskOfInterest's error message box. It has no effect on the result.
    ''' </summary>
    Public Enum TOI_CALLER_ID As Integer
        TOI_1 = 1
        TOI_2 = 2
        TOI_3 = 3
        TOI_4 = 4
        TOI_5 = 5
        TOI_6 = 6
        TOI_7 = 7
    End Enum

    ' Is the item passed in "a task of interest"
    ' Return NULL if the task is not.
    Public Shared Function TaskOfInterestDontCheckForTalnenoTasksFolder(ByVal OutlookItem As Object, _
                                                            ByVal CID As TOI_CALLER_ID _
                                                            ) As Outlook.TaskItem

        Dim msgClass As String = Nothing
        ' Passing True makes any task with a resolvable parent folder count as AnyTaskFolder. That
        ' skips the Talneno folder match, the Split field check and the Deleted Items check.
        Dim taskItem As Outlook.TaskItem = _
                 TaskOfInterest(OutlookItem, CID, Nothing, True, msgClass)

        Return taskItem
    End Function

    ' Is the item passed in "a task of interest"
    ' Return NULL if the task is not.
    Public Shared Function TaskOfInterest(ByVal OutlookItem As Object, _
                                          ByVal CID As TOI_CALLER_ID, _
                                          explorerFolder As Microsoft.Office.Interop.Outlook.MAPIFolder _
                                          ) As Outlook.TaskItem
        Dim msgClass As String = Nothing
        Dim taskItem As Outlook.TaskItem = _
            TaskOfInterest(OutlookItem, CID, explorerFolder, TalnenoSetting.TalnenoTabAllFolders, msgClass)

        Return taskItem
    End Function

    ' Is the item passed in "a task of interest"
    ' Return NULL if the task is not.
    '
    ' msgClass is an OUT parameter. It can be inspected AFTER
    ' calling the function for either a success or a failure.
    Public Shared Function TaskOfInterest(ByVal OutlookItem As Object, _
                                          ByVal CID As TOI_CALLER_ID, _
                                          explorerFolder As Microsoft.Office.Interop.Outlook.MAPIFolder, _
                                          ByRef msgClass As String _
                                        ) As Outlook.TaskItem
        Dim taskItem As Outlook.TaskItem = _
                TaskOfInterest(OutlookItem, CID, explorerFolder, _
                               TalnenoSetting.TalnenoTabAllFolders, _
                               msgClass)
        Return taskItem

    End Function

    ' Is the item passed in "a task of interest"
    ' Return NULL if the task is not.
    '
    ' msgClass is an OUT parameter. It can be inspected AFTER
    ' calling the function for either a success or a failure.
    Private Shared Function TaskOfInterest(OutlookItem As Object, _
                                           CID As TOI_CALLER_ID, _
                                           explorerFolder As Microsoft.Office.Interop.Outlook.MAPIFolder, _
                                           dontCheckUsesTalnenoFolder As Boolean, _
                                           ByRef msgClass As String _
                                        ) As Outlook.TaskItem
        Dim level As OpenTaskList.InterestLevel
        ' stage records how far the checks got. It is reported in the error message to locate the
        ' failing Outlook call.
        Dim stage As Integer = 0
        Dim text As String
        Dim taskItem As Outlook.TaskItem = Nothing
        ' level only moves off WrongMsgClass once the message class matches, so the error text
        ' shows whether the class check was passed.
        level = InterestLevel.WrongMsgClass

        Try
            stage = 1
            taskItem = TryCast(OutlookItem, Outlook.TaskItem)

            If Not (taskItem Is Nothing) Then
                stage = 2
                ' We believe that in latest version of OL, cannot be 
                ' messaing of one type (IPM.Task) coerced to be
                ' of a different type. So the messageClass member could
                ' be removed.
                msgClass = taskItem.MessageClass

                If ((msgClass = "IPM.Task") Or _
                   (msgClass = "IPM.Task.Talneno")) Then
                    ' IMPORTANT: There is a message class available that indicates
                    ' this task "has Talneno fields" but including
                    ' those fields causes Outlook to generate a script error
                    ' when forwarding the task.

                    Dim taskFolder As Outlook.Folder = Nothing

                    ' Baseline for a matching task. The folder check or the Split field can raise
                    ' it. Failing both, along with the Deleted Items check, marks the item as not
                    ' of interest.
                    level = InterestLevel.NotTaskOfInterest

                    ' Is the task item being operated on "of interest"
                    '   1. is the task in a "tasks folder"? Yes
                    '       Is has Talneno Fields? Yes /No?
                    '               Is it in the TALNENO FOLDER? Yes/No?
                    '   2. not in a tasks folder. Yes/No (frm)

                    ' PROB: Sometimes we don't know why we are being called
                    ' and sometimes we don't know if the call is coming from
                    ' an inspector or is talking to a task open in an inspector
                    ' All this is due to Outlook bug we can only read a TaskItem
                    ' and not write etc from VSTO-OL code. To write to a task
                    ' we must cast back to the native task type(careful here)
                    ' or use MAPI or perhaps casting "carefully" would work.
                    ' Or, save a handle to the native Task or use MAPI.

                    ' SomeTIMES: ASK for accurate parameters and don't guess
                    ' and sometimes guess parent doesn't work and then call
                    ' "work harder" latebound code.

                    stage = 3
                    Dim parent As Outlook.Folder = OutlookObjLib.GetParent(OutlookItem)

                    ' Parent lookup order: the item's own parent, then the caller's explorer
                    ' folder, then the default Tasks folder. parent stays Nothing only if all
                    ' three fail.
                    If (parent Is Nothing) Then
                        ' should be pass in where folder in which the
                        ' tasks were found.
                        parent = explorerFolder
                    End If

                    If (parent Is Nothing) Then
                        ' still haven't found a parent, this is a task not
                        ' yet see (just clicked and popped up the task),
                        ' use the default
                        stage = 4
                        taskFolder = GlobalLists.g_nameSpace.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderTasks)
                        stage = 5
                        parent = taskFolder
                    End If

                    If Not (parent Is Nothing) Then
                        If dontCheckUsesTalnenoFolder Then
                            ' real simple
                            level = InterestLevel.AnyTaskFolder
                        Else
                            ' check if Talneno folder is used.
                            Dim entryID As String
                            Dim talnenoFolderEntryID As String

                            stage = 7
                            entryID = parent.EntryID()
                            talnenoFolderEntryID = m_TalnenoTaskFolderEntryID
                            stage = 8
                            ' With no Talneno folder configured, the default Tasks folder is the
                            ' one that counts. The folder fetched at stage 4 is reused if present.
                            If String.IsNullOrEmpty(talnenoFolderEntryID) Then
                                stage = 10
                                If taskFolder Is Nothing Then
                                    taskFolder = GlobalLists.g_nameSpace.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderTasks)
                                End If
                                stage = 12
                                If Not (taskFolder Is Nothing) Then
                                    talnenoFolderEntryID = taskFolder.EntryID
                                End If
                                stage = 14
                            End If
                            ' StrComp with CompareMethod.Text compares the EntryID strings
                            ' case-insensitively. Either the Talneno folder or the
                            ' completed-tasks folder qualifies.
                            If ((0 = StrComp(entryID, talnenoFolderEntryID, CompareMethod.Text)) OrElse _
                                (0 = StrComp(entryID, m_CompletedTaskFolderEntryID, CompareMethod.Text))) Then
                                level = InterestLevel.UsesTalnenoFolder
                                stage = 16
                            End If
                        End If
                    End If

                    ' Reached only when the folder did not qualify. The task then counts only if
                    ' it carries the "Split" user property.
                    If level = InterestLevel.NotTaskOfInterest Then
                        stage = 20
                        Dim splitProperty As Outlook.UserProperty
                        Dim taskProperties As Outlook.UserProperties = Nothing
                        Try
                            taskProperties = taskItem.UserProperties
                        Catch e As COMException
                            If OutlookLib.ObjectNotFound(e) Then
                                ' OK. we expect this on the NEXT to the last
                                ' task to be completed. Not sure here. docs
                                ' say that userProperties will just be empty
                                ' if none exist on the task. Seriously, watch
                                ' for this!
                            Else
                                MsgBoxFuncs.MsgBoxEx("TaskOfInterest: " & _
                                                              "[" & CID.ToString & "] " & _
                                                              OutlookObjLib.SafeSubject(OutlookItem), _
                                                              "Outlook reported an error reading this task. ", _
                                                              e)
                            End If
                        End Try
                        ' Unreadable user properties, including the not-found case above, make the
                        ' task not of interest.
                        If (taskProperties Is Nothing) Then
                            stage = 22
                            taskItem = Nothing
                        Else
                            stage = 24
                            splitProperty = taskProperties.Item("Split")
                            stage = 25
                            If splitProperty Is Nothing Then
                                taskItem = Nothing
                            Else
                                stage = 27
                                level = InterestLevel.HasTalnenoFields
                            End If
                            stage = 29
                        End If
                        ' Ensure that the task COULD be an ok task.
                        stage = 30
                        ' Only tasks that qualified through the Split field get this check. One
                        ' sitting in its store's Deleted Items folder is rejected as BeenDeleted.
                        If Not (taskItem Is Nothing) Then
                            ' This is no a "task of interest" if the task is 
                            ' in the Deleted Items folder.
                            If Not (parent Is Nothing) Then
                                Dim deletedItems As Outlook.Folder
                                Dim store As Outlook.Store = parent.Store

                                stage = 32
                                If Not (store Is Nothing) Then
                                    deletedItems = OutlookLib.GetDeletedItemsFolder(store)
                                    stage = 34
                                    If Not (deletedItems Is Nothing) Then
                                        Dim folderEntryID As String = parent.EntryID()
                                        Dim entryID As String = deletedItems.EntryID

                                        ' CompareEntryIDs is used here because the same folder can
                                        ' have EntryID strings that differ yet still refer to it.
                                        If (GlobalLists.g_nameSpace.CompareEntryIDs(folderEntryID, entryID)) Then
                                            stage = 36
                                            taskItem = Nothing
                                            level = InterestLevel.BeenDeleted
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
                    ' Has wrong message class.
                    taskItem = Nothing
                End If
            End If


        Catch e As Exception
            ' The message carries the level and stage reached and the message class read, to show
            ' which step failed.
            text = level.ToString & " : stage " & _
                           stage.ToString & " [" & _
                           msgClass & _
                           "]"
            MsgBoxFuncs.MsgBoxEx("TaskOfInterest [" & CID.ToString & "]", text, e)
        End Try

        text = "TaskOfInterest: " & OutlookObjLib.SafeSubject(OutlookItem)
        If taskItem Is Nothing Then
            text = text & " NOT"
        End If
        text = text & " of interest - " & level.ToString

        DB.DBX.debugOutln(text)
        Return taskItem
    End Function
End Class
