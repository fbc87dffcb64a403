' Outlook add-in class for Talneno. At startup it stores the Outlook application and MAPI
' namespace in GlobalLists, creates the explorer, open-task and form-region lists, and attaches
' change trackers to the calendar and task folders. When the item context menu opens on a
' selection holding Talneno calendar entries, it adds four buttons and keeps those entries in
' m_CTElist. The click handlers work on that list until ContextMenuClose destructs and clears it.
' Two update-in-progress flags let event handlers skip events, and task windows opened for tasks
' of interest can switch to the Talneno form page when first activated.
Option Strict Off

Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Outlook
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' Add-in entry class. OutlookAddInBase supplies the Startup and Shutdown events and the host-item,
''' data-host and factory members that the initialization methods below call.
''' </summary>
<Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute(0)> _
<System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
Public NotInheritable Class ThisAddIn
    Inherits Microsoft.Office.Tools.Outlook.OutlookAddInBase

#Region "handlers for Explorer and Inspectors"

    ''' <summary>
    ''' These are held in fields declared WithEvents so that the NewInspector and NewExplorer
    ''' handlers stay bound for the life of the add-in, rather than depending on a temporary
    ''' collection reference.
    ''' </summary>
    Private WithEvents m_Inspectors As Outlook.Inspectors
    Private WithEvents m_Explorers As Outlook.Explorers

    ''' <summary>
    ''' Set together by m_Inspectors_NewInspector and read and cleared by
    ''' m_currentTaskInspector_Activate. Only the latest new task window is remembered, so a second
    ''' one opened before the first activates replaces it.
    ''' </summary>
    Dim m_currentTask As Outlook.TaskItem
    Private WithEvents m_currentTaskInspector As Outlook.Inspector

#End Region
#Region "private members for ThisAddIn"

    'link to COM Automation
    Dim m_COMutils As AddInUtilities

    ''' <summary>
    ''' Each button is re-created every time the context menu is built and set to Nothing when it
    ''' closes. Declaring them WithEvents binds the Click handlers below to whichever instance is
    ''' current.
    ''' </summary>
    Private WithEvents btnComplete As CommandBarButton
    Private WithEvents btnTaskComplete As CommandBarButton
    Private WithEvents btnOpenTask As CommandBarButton

    Private WithEvents btnPinned As CommandBarButton

    ''' <summary>
    ''' Talneno entries from the current context-menu selection. Filled when the menu is displayed,
    ''' read by every click handler and destructed and cleared in Application_ContextMenuClose.
    ''' </summary>
    Private m_CTElist As New List(Of TalnenoApp)

    ''' <summary>
    ''' Builds the Talneno menu commands only when the selection holds at least one Talneno
    ''' calendar entry. The entries are kept in m_CTElist until the menu closes, because the click
    ''' handlers act on that list rather than on the selection.
    ''' </summary>
    Private Sub Application_ItemContextMenuDisplay(ByVal CommandBar As CommandBar, ByVal Selection As Outlook.Selection) Handles Application.ItemContextMenuDisplay


        Try

            ' Each pair of flags records whether the selection has entries on each side of a
            ' state. When both are set the button shows the mixed image with parameter "M". When
            ' only one is set it shows "A" for all or "N" for none.
            Dim anyOpen As Boolean = False
            Dim anyCompleted As Boolean = False
            Dim anyPinned As Boolean = False
            Dim anyNotPinned As Boolean = False

            ' The task flags use three buckets taken from PercentComplete instead of a pair, so a
            ' single partly done task already counts as mixed.
            Dim anyTaskOpen As Boolean = False
            Dim anyTaskCompleted As Boolean = False
            Dim anyTaskPartial As Boolean = False

            ' Only appointments are examined. Other selected items are ignored and never reach
            ' m_CTElist.
            For Each selOlk In Selection

                If OutlookObjLib.IsAppointment(selOlk) Then
                    Dim CTE As New TalnenoApp(selOlk)

                    ' Appointments that are not Talneno entries are released at once and do not
                    ' affect any button state.
                    If CTE.IsNotCTE Then
                        CTE.Destruct()
                        Continue For
                    End If

                    m_CTElist.Add(CTE)

                    If CTE.Completed Then
                        anyCompleted = True
                    Else
                        anyOpen = True
                    End If

                    If CTE.Pinned Then
                        anyPinned = True
                    Else
                        anyNotPinned = True
                    End If
                    ' An entry whose task cannot be found still counts for the Complete and Pin
                    ' buttons but sets none of the task flags.
                    Dim task = ChangeTrackerHelperLib.GetTask(CTE, ChangeTrackerHelperLib.FindTaskID.FT5)
                    If task IsNot Nothing Then

                        ' For example, 100 or more counts as completed, 0 or less as open, and 50
                        ' as partial.
                        Dim pcComp As Long = task.PercentComplete

                        If pcComp >= 100 Then
                            anyTaskCompleted = True
                        ElseIf pcComp <= 0 Then
                            anyTaskOpen = True
                        Else
                            anyTaskPartial = True
                        End If

                    End If
                    ' References are dropped at once so the COM objects for each selected item can
                    ' be released during the loop.
                    task = Nothing

                    CTE = Nothing
                End If
            Next

            ' With no Talneno entries in the selection, no buttons are added and the context menu
            ' stays as Outlook built it.
            If m_CTElist.Count > 0 Then

                Dim strParam As String = ""
                Dim imgCompleteDisplay As Bitmap = Nothing

                ' The last argument marks the control as temporary, so it is not saved with the
                ' command bar and has to be added again each time the menu opens.
                Me.btnOpenTask = CommandBar.Controls.Add(MsoControlType.msoControlButton, , , , True)

                btnOpenTask.BeginGroup = True
                btnOpenTask.Caption = "Open Tas&k"
                btnOpenTask.Picture = PictureConverter.ImageToPictureDisp(My.Resources.openTaskContext)
                btnOpenTask.Mask = PictureConverter.ImageToPictureDisp(My.Resources.openTaskMask)
                btnOpenTask.Style = MsoButtonStyle.msoButtonIconAndCaption

                ' m_CTElist is not empty here, so anyOpen or anyCompleted is set and this button
                ' always gets an image and a parameter.
                If anyOpen And anyCompleted Then
                    imgCompleteDisplay = My.Resources.Check_Box_Mixed
                    strParam = "M"
                ElseIf anyCompleted Then
                    imgCompleteDisplay = My.Resources.Check_Box_Selected
                    strParam = "A"
                ElseIf anyOpen Then
                    imgCompleteDisplay = My.Resources.Check_Box_Empty
                    strParam = "N"
                End If
                Me.btnComplete = CommandBar.Controls.Add(MsoControlType.msoControlButton, , , , True)
                btnComplete.Caption = "&Complete"

                ' The parameter carries the displayed state to btnComplete_Click. "A" there means
                ' clear completion, and any other value means mark complete.
                btnComplete.Parameter = strParam
                If imgCompleteDisplay Is Nothing Then
                    btnComplete.Style = MsoButtonStyle.msoButtonCaption
                Else
                    btnComplete.Picture = PictureConverter.ImageToPictureDisp(imgCompleteDisplay)
                    btnComplete.Mask = PictureConverter.ImageToPictureDisp(My.Resources.Check_Box_Mask)
                    btnComplete.Style = MsoButtonStyle.msoButtonIconAndCaption
                End If

                ' The image and parameter variables are reused for each following button, so they
                ' are reset before the task state is worked out.
                imgCompleteDisplay = Nothing
                strParam = ""

                ' And binds tighter than Or, so this reads as (completed and open) or partial. For
                ' example, one task at 100 and another at 0 gives "M", and one task at 30 alone
                ' also gives "M".
                If anyTaskCompleted And anyTaskOpen Or anyTaskPartial Then
                    imgCompleteDisplay = My.Resources.Check_Box_Mixed_Task
                    strParam = "M"
                ElseIf anyTaskCompleted Then
                    imgCompleteDisplay = My.Resources.Check_Box_Selected_Task
                    strParam = "A"
                ElseIf anyTaskOpen Then
                    imgCompleteDisplay = My.Resources.Check_Box_Empty_Task
                    strParam = "N"
                End If
                ' If no entry had a findable task, no flag is set: the button shows its caption
                ' only and has an empty parameter, which the click handler treats as mark
                ' complete.
                Me.btnTaskComplete = CommandBar.Controls.Add(MsoControlType.msoControlButton, , , , True)
                btnTaskComplete.Caption = "Whole Task is Co&mplete"
                btnTaskComplete.Parameter = strParam

                If imgCompleteDisplay Is Nothing Then
                    btnTaskComplete.Style = MsoButtonStyle.msoButtonCaption
                Else
                    btnTaskComplete.Picture = PictureConverter.ImageToPictureDisp(imgCompleteDisplay)
                    btnTaskComplete.Mask = PictureConverter.ImageToPictureDisp(My.Resources.Check_Box_Mask)
                    btnTaskComplete.Style = MsoButtonStyle.msoButtonIconAndCaption
                End If

                ' The caption and mask start with the values used for the mixed case. Only the
                ' all-pinned case changes the caption, and only the none-pinned case uses the
                ' other mask.
                Dim btnPinnedCaption = "Pin     "
                Dim imgPinnedMask = My.Resources.pinnedContextMask

                If anyPinned And anyNotPinned Then

                    imgCompleteDisplay = My.Resources.pinMixContext

                    strParam = "M"
                ElseIf anyPinned Then

                    imgCompleteDisplay = My.Resources.pinnedContext

                    strParam = "A"
                    btnPinnedCaption = "Pinned"
                ElseIf anyNotPinned Then

                    imgCompleteDisplay = My.Resources.pinContext
                    imgPinnedMask = My.Resources.pinContextMask

                    strParam = "N"
                End If
                ' As with the other buttons, the parameter passes the mixed, all or none pin state
                ' to btnPinned_Click.
                Me.btnPinned = CommandBar.Controls.Add(MsoControlType.msoControlButton, , , , True)

                btnPinned.Caption = btnPinnedCaption
                btnPinned.Parameter = strParam

                If imgCompleteDisplay Is Nothing Then
                    btnPinned.Style = MsoButtonStyle.msoButtonCaption
                Else
                    btnPinned.Picture = PictureConverter.ImageToPictureDisp(imgCompleteDisplay)
                    btnPinned.Mask = PictureConverter.ImageToPictureDisp(imgPinnedMask)
                    btnPinned.Style = MsoButtonStyle.msoButtonIconAndCaption
                End If
            End If

        Catch ex As System.Exception
            ' An exception is reported, but any buttons added before it stay in the menu and any
            ' entries already collected stay in m_CTElist until the menu closes.
            MsgBoxEx("Application_ItemContextMenuDisplay", , ex)
        End Try

    End Sub


    ''' <summary>
    ''' Releases everything collected while the menu was built. Each entry is destructed before the
    ''' list is cleared, and the forced collection lets the runtime wrappers of the dropped COM
    ''' objects be finalized promptly. When no entry was collected, nothing is done.
    ''' </summary>
    Private Sub Application_ContextMenuClose(ByVal ContextMenu As OlContextMenu) Handles Application.ContextMenuClose

        If m_CTElist.Count > 0 Then
            For Each CTE In m_CTElist
                CTE.Destruct()
            Next
            m_CTElist.Clear()

            Me.btnComplete = Nothing
            Me.btnTaskComplete = Nothing
            Me.btnOpenTask = Nothing
            Me.btnPinned = Nothing


            GC.Collect()
        End If

    End Sub

    ''' <summary>
    ''' Displays the task of each held entry in turn. Entries whose task is not found are skipped
    ''' without a message.
    ''' </summary>
    Private Sub btnOpenTask_Click(ByVal Ctrl As CommandBarButton, _
                                  ByRef CancelDefault As Boolean) Handles btnOpenTask.Click

        Try
            For Each CTE In m_CTElist
                Dim openTask = ChangeTrackerHelperLib.GetTask(CTE, ChangeTrackerHelperLib.FindTaskID.FT6)
                If openTask IsNot Nothing Then
                    DirectCast(openTask, _TaskItem).Display()
                End If
            Next

        Catch ex As System.Exception
            MsgBoxEx("btnOpenTask_Click", , ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sets one pin state on every held entry: "A" (all pinned) unpins, while "N", "M" or an empty
    ''' parameter pins. Each entry then gets its pinned prefix updated and is saved.
    ''' </summary>
    Private Sub btnPinned_Click(ByVal Ctrl As CommandBarButton, _
                                ByRef CancelDefault As Boolean) Handles btnPinned.Click


        Try
            Dim specifiedPin As Boolean = False
            If Ctrl.Parameter = "N" Or Ctrl.Parameter = "M" Or String.IsNullOrEmpty(Ctrl.Parameter) Then
                specifiedPin = True
            End If

            For Each CTE In m_CTElist
                CTE.SetPinned(specifiedPin, SetUDFcaller.SetUDF_85)
                ' The prefix is applied after SetPinned so that it reflects the pin state just
                ' set, and before Save so that both changes are written together.
                ChangeTrackerHelperLib.SetCtePinnedPrefix(CTE)
                CTE.Save()
            Next

        Catch ex As System.Exception
            MsgBoxEx("btnPinned_Click", , ex)
        End Try

    End Sub
    ''' <summary>
    ''' Sets one completion state on every held entry, using the same parameter rule as the pin
    ''' button: "A" clears completion and anything else marks complete. Each entry is saved
    ''' immediately.
    ''' </summary>
    Private Sub btnComplete_Click(ByVal Ctrl As CommandBarButton, _
                                  ByRef CancelDefault As Boolean) Handles btnComplete.Click

        DB.DBX.debugOutln("btnComplete_Click entry")

        Try
            ' The count is taken once, before the loop. It decides whether ProcessCTEchange is
            ' called for every entry: only when more than one entry was selected. A single entry
            ' is only saved here.
            Dim cteCount = m_CTElist.Count

            Dim specifiedComplete As Boolean = False
            If Ctrl.Parameter = "N" Or Ctrl.Parameter = "M" Or String.IsNullOrEmpty(Ctrl.Parameter) Then
                specifiedComplete = True
            End If


            For Each CTE In m_CTElist
                Dim statusmsg = ": make Not Started"
                If specifiedComplete Then
                    statusmsg = ": make Complete"
                End If

                DB.DBX.debugOutln(CTE.Subject & statusmsg)


                ' SetCompleted is passed a caller id, the same way SetPinned is, and the change is
                ' saved before any change processing for the entry.
                CTE.SetCompleted(specifiedComplete, SetUDFcaller.SetUDF_68)
                CTE.Save()

                If cteCount > 1 Then
                    CTEChangeTracker.ProcessCTEchange(CTE)
                End If
            Next

        Catch ex As System.Exception
            MsgBoxEx("btnComplete_Click", , ex)
        End Try
        DB.DBX.debugOutln("btnComplete_Click exit")
    End Sub


    ''' <summary>
    ''' Collects the distinct tasks behind the held entries, then sets each task's Complete flag and
    ''' adds the minutes of its remaining not-started entries to ActualWork.
    ''' </summary>
    Private Sub btnTaskComplete_Click(ByVal Ctrl As CommandBarButton, _
                                      ByRef CancelDefault As Boolean) Handles btnTaskComplete.Click


        Try
            Dim parent As Outlook.MAPIFolder = Nothing

            ' A set keyed on entry ID plus store ID, so a task referenced by several selected
            ' entries is updated only once.
            Dim taskList = New HashSet(Of String)

            Dim specifiedComplete As Boolean = False
            If Ctrl.Parameter = "N" Or Ctrl.Parameter = "M" Or String.IsNullOrEmpty(Ctrl.Parameter) Then
                specifiedComplete = True
            End If

            For Each CTE In m_CTElist
                ' The folder of the first entry is used for every task's remaining-duration lookup
                ' below.
                If parent Is Nothing Then
                    parent = OutlookObjLib.GetParent(CTE.Appointment)
                End If
                Dim taskEntryID As String = CTE.TaskEntryID

                ' Entries with no task entry ID do not contribute a task.
                If StringLib.IsNotNullOrEmpty(taskEntryID) Then
                    ' The two IDs are joined with "/" and split apart again at "/" in the next
                    ' loop, where the first two pieces are read as the entry ID and store ID.
                    taskEntryID = taskEntryID + "/" + CTE.TaskStoreID
                    If Not taskList.Contains(taskEntryID) Then
                        taskList.Add(taskEntryID)
                    End If
                End If
            Next

            For Each taskEntryID In taskList
                Dim parts = taskEntryID.Split("/"c)
                Dim entryID = parts(0)
                Dim storeID = parts(1)
                Dim task As Outlook.TaskItem = ChangeTrackerHelperLib.GetTask(entryID, storeID, ChangeTrackerHelperLib.FindTaskID.FT7)
                If task IsNot Nothing Then
                    Dim taskProps = New TalnenoTask(task)
                    ' The time of the task's remaining not-started entries is added to ActualWork
                    ' in minutes. For example, two remaining 45-minute entries add 90. This is
                    ' computed while taskProps is still alive, before it is destructed.
                    Dim notStartedDuration As TimeSpan = ChangeTrackerHelperLib.DurationOfRemainingNotStartedCTEs(taskProps, entryID, parent)
                    ' taskProps is destructed only after the duration has been computed from it,
                    ' and before the task itself is changed and saved.
                    taskProps.Destruct(5)
                    task.Complete = specifiedComplete
                    ' TotalMinutes is a Double, and Convert.ToInt32 rounds it to the nearest
                    ' integer, with halves going to the even neighbour. For example, 44.5 minutes
                    ' adds 44.
                    task.ActualWork += Convert.ToInt32(notStartedDuration.TotalMinutes)
                    task.Save()
                    task = Nothing
                End If
            Next
            ' Forces collection so that the task objects released in the loop are let go before
            ' the handler returns.
            GC.Collect()

        Catch ex As System.Exception
            MsgBoxEx("btnTaskComplete_Click", , ex)
        End Try
    End Sub


    ''' <summary>
    ''' Created in InitializeControls, wrapped in BeginInit and EndInit during data binding, and
    ''' disposed in OnShutdown.
    ''' </summary>
    Friend WithEvents CustomTaskPanes As Microsoft.Office.Tools.CustomTaskPaneCollection
#End Region


#Region "Add-in Startup"

    ''' <summary>
    ''' The factory is stored in Globals.Factory because InitializeControls and
    ''' CreateRibbonExtensibilityObject both cast it and use it later.
    ''' </summary>
    Public Sub New(ByVal factory As Microsoft.Office.Tools.Outlook.Factory, ByVal serviceProvider As System.IServiceProvider)
        MyBase.New(factory, serviceProvider, "AddIn", "ThisAddIn")
        Globals.Factory = factory
    End Sub

    ''' <summary>
    ''' Declared WithEvents, so the ItemContextMenuDisplay and ContextMenuClose handlers start
    ''' receiving events once Initialize assigns the host application.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0"), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Friend WithEvents Application As Microsoft.Office.Interop.Outlook.Application



    ''' <summary>
    ''' Globals.ThisAddIn and Application are assigned first so that the later steps, including
    ''' InitializeControls, can reach the add-in through Globals. The task-pane collection is
    ''' created here and is used by BeginInitialization.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0"), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub Initialize()
        MyBase.Initialize()
        Me.Application = Me.GetHostItem(Of Microsoft.Office.Interop.Outlook.Application)(GetType(Microsoft.Office.Interop.Outlook.Application), "Application")
        Globals.ThisAddIn = Me
        System.Windows.Forms.Application.EnableVisualStyles()
        Me.InitializeCachedData()
        Me.InitializeControls()
        Me.InitializeComponents()
        Me.InitializeData()
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0"), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub FinishInitialization()
        ' OnStartup raises the Startup event, which runs ThisAddIn_Startup.
        Me.OnStartup()
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0"), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub InitializeDataBindings()
        Me.BeginInitialization()
        Me.BindToData()
        Me.EndInitialization()
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0"), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeCachedData()
        ' Without a data host there is nothing to restore. With one, cached members are filled
        ' only after the cache has been initialized.
        If (Me.DataHost Is Nothing) Then
            Return
        End If

        If Me.DataHost.IsCacheInitialized Then
            Me.DataHost.FillCachedData(Me)
        End If
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0"), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeData()
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0"), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub BindToData()
    End Sub

    ''' <summary>
    ''' This and the following helpers pass the add-in itself and a member name straight to
    ''' DataHost. Each one needs a data host to exist.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Sub StartCaching(ByVal MemberName As String)
        Me.DataHost.StartCaching(Me, MemberName)
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Sub StopCaching(ByVal MemberName As String)
        Me.DataHost.StopCaching(Me, MemberName)
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Function IsCached(ByVal MemberName As String) As Boolean
        Return Me.DataHost.IsCached(Me, MemberName)
    End Function

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0"), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub BeginInitialization()
        Me.BeginInit()
        Me.CustomTaskPanes.BeginInit()
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0"), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub EndInitialization()
        Me.CustomTaskPanes.EndInit()
        Me.EndInit()
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0"), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeControls()
        Me.CustomTaskPanes = CType(Globals.Factory, Microsoft.Office.Tools.Factory).CreateCustomTaskPaneCollection(Nothing, Nothing, "CustomTaskPanes", "CustomTaskPanes", Me)
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0"), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeComponents()
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Function NeedsFill(ByVal MemberName As String) As Boolean
        Return Me.DataHost.NeedsFill(Me, MemberName)
    End Function

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0"), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub OnShutdown()
        ' The task panes are disposed before the base shutdown runs.
        Me.CustomTaskPanes.Dispose()
        MyBase.OnShutdown()
    End Sub

    ''' <summary>
    ''' Creates one AddInUtilities on first request and returns that same instance afterwards.
    ''' TaskProcessingIsOn and CTEProcessingIsOn also use it to end a stale update.
    ''' </summary>
    Protected Overrides Function RequestComAddInAutomationService() As Object
        DB.DBX.debugOutln("RequestComAddInAutomationService entry")
        If (m_COMutils Is Nothing) Then
            m_COMutils = New AddInUtilities(Me)
        End If
        Return m_COMutils
    End Function

    ''' <summary>
    ''' Startup publishes the add-in, the Outlook application and the MAPI namespace through
    ''' GlobalLists before creating the lists and trackers that depend on them.
    ''' </summary>
    Private Sub ThisAddIn_Startup(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Startup
        DB.DBX.debugOutln("ThisAddIn_Startup entry")
        Try

            GlobalLists.g_ThisAddIn = Me
            GlobalLists.g_Outlook = Application

            GlobalLists.g_nameSpace = GlobalLists.g_Outlook.GetNamespace("MAPI")

            ' Seeds the Visual Basic random number generator once for the session.
            Randomize()

            ' If the namespace is missing, the user is told and no lists, event fields or folder
            ' trackers are created.
            If GlobalLists.g_nameSpace Is Nothing Then
                MsgBox("Unable to open MAPI namespace. Talneno Add-In initialisation failure.", _
                        MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Else
                'create Outlook Settings object which is required by TalnenoSettings constructor
                OutlookSetting.Init(GlobalLists.g_Outlook)

                ' The explorer and open-task lists are created before the event fields are
                ' assigned, because the NewExplorer and NewInspector handlers add to these lists.
                GlobalLists.g_explorerList = New ExplorerList(GlobalLists.g_Outlook)
                GlobalLists.g_openTaskList = New OpenTaskList

                Me.m_Inspectors = GlobalLists.g_Outlook.Inspectors
                Me.m_Explorers = GlobalLists.g_Outlook.Explorers

                GlobalLists.g_openFormRegionList = New OpenFormRegionList()
                SetupItemsEventHandlers()
                ' The explorer already open at startup is added here, because NewExplorer only
                ' reports explorers opened later.
                If GlobalLists.g_Outlook.ActiveExplorer IsNot Nothing Then
                    GlobalLists.g_explorerList.Add(GlobalLists.g_Outlook.ActiveExplorer)
                End If
            End If

            'ribbon will be checking for this variable in its' load event handler which occurs during Inspector initialisation 
            GlobalLists.g_AddInIsHealthy = True

        Catch ex As System.Exception
            ' An exception anywhere above skips the assignment of g_AddInIsHealthy, because that
            ' assignment is the last step in the Try.
            MsgBoxEx("ThisAddIn_Startup 2007", , ex)
        End Try
        DB.DBX.debugOutln("ThisAddIn_Startup exit")
    End Sub

    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown

    End Sub

#End Region
#Region "Items Event Handlers"

    ''' <summary>
    ''' Attaches change trackers to the output calendar folder, the tasks folder and the
    ''' completed-tasks folder. The completed-tasks folder is resolved from settings only when
    ''' moveCompletedTasks is set, and otherwise falls back to the tasks folder.
    ''' </summary>
    Public Sub SetupItemsEventHandlers()

        Dim calFolder As Folder = OutlookLib.GetOutputCalFolder()
        Dim tasksFolder As Folder = OutlookLib.GetTasksFolder()

        Dim completedTasksFolder As Folder = Nothing

        If TalnenoSetting.moveCompletedTasks Then
            completedTasksFolder = OutlookLib.FolderFromFolderIDs(TalnenoSetting.compTasksFolder, OlDefaultFolders.olFolderTasks)
        End If
        ' When the setting is off or its folder cannot be resolved, the tasks folder is used.
        ' AddTasksEventHandler then finds that folder already tracked and adds nothing.
        If completedTasksFolder Is Nothing Then
            completedTasksFolder = tasksFolder
        End If

        AddAppointmentsEventHandler(calFolder)

        AddTasksEventHandler(tasksFolder)

        If Not OutlookLib.IsDeletedItemsFolder(completedTasksFolder) Then
            AddTasksEventHandler(completedTasksFolder)
        End If

        calFolder = Nothing
        tasksFolder = Nothing
        completedTasksFolder = Nothing

        ' Local folder references are cleared and a collection is forced so that the lookup
        ' objects are released. The trackers keep their own folder references.
        GC.Collect()
    End Sub

    ''' <summary>
    ''' At most one tracker per folder EntryID is kept in each list, and the trackers stay in these
    ''' lists for the life of the add-in.
    ''' </summary>
    Public m_taskChangeTrackerList As New List(Of TaskChangeTracker)
    Public m_CTEChangeTrackerList As New List(Of CTEChangeTracker)

    ''' <summary>
    ''' Adds a CTEChangeTracker for a calendar folder unless the folder is Nothing, is the
    ''' deleted-items folder, or already has a tracker with the same EntryID. The search is linear
    ''' over the existing trackers.
    ''' </summary>
    Public Sub AddAppointmentsEventHandler(ByVal calFolder As Folder)
        If calFolder Is Nothing Then
            Exit Sub
        End If

        If OutlookLib.IsDeletedItemsFolder(calFolder) Then
            Exit Sub
        End If

        ' The assertion checks that the folder holds appointments, reporting its item type and
        ' name when it does not. Execution continues to the tracker check after the assertion.
        Assert.AssertTrue(calFolder.DefaultItemType = OlItemType.olAppointmentItem, _
                            calFolder.DefaultItemType.ToString + " " + OutlookLib.SafeName(calFolder) _
                          , Assert.AssertIDs.ASSERT_739)

        Dim AppointmentsAlreadyMonitored As Boolean = False

        Dim appEntryID As String = calFolder.EntryID

        For Each ctet As CTEChangeTracker In m_CTEChangeTrackerList
            If ctet.EntryIDEquals(appEntryID) Then
                AppointmentsAlreadyMonitored = True
                Exit For
            End If
        Next
        If Not AppointmentsAlreadyMonitored Then
            m_CTEChangeTrackerList.Add(New CTEChangeTracker(calFolder))
        End If
    End Sub
    ''' <summary>
    ''' Task-folder counterpart of AddAppointmentsEventHandler, with the same Nothing, deleted-items
    ''' and duplicate-EntryID guards, adding a TaskChangeTracker instead.
    ''' </summary>
    Public Sub AddTasksEventHandler(ByVal tasksFolder As Folder)

        If tasksFolder Is Nothing Then
            Exit Sub
        End If

        If OutlookLib.IsDeletedItemsFolder(tasksFolder) Then
            Exit Sub
        End If

        Assert.AssertTrue(tasksFolder.DefaultItemType = OlItemType.olTaskItem, _
                            tasksFolder.DefaultItemType.ToString + " " + OutlookLib.SafeName(tasksFolder) _
                        , Assert.AssertIDs.ASSERT_741)

        Dim TasksAlreadyMonitored As Boolean = False

        Dim tasksEntryID As String = tasksFolder.EntryID

        For Each ctet As TaskChangeTracker In m_taskChangeTrackerList
            If ctet.EntryIDEquals(tasksEntryID) Then
                TasksAlreadyMonitored = True
                Exit For
            End If
        Next

        If Not TasksAlreadyMonitored Then
            m_taskChangeTrackerList.Add(New TaskChangeTracker(tasksFolder))
        End If

    End Sub

    ''' <summary>
    ''' Sends the folder to the handler for its item type. Only appointment and task types are
    ''' expected; any other type reaches the Unreachable assertion and adds nothing.
    ''' </summary>
    Public Sub AddItemsEventHandler(ByVal folder As Folder, ByVal itemType As OlItemType)

        Select Case itemType

            Case OlItemType.olAppointmentItem
                AddAppointmentsEventHandler(folder)

            Case OlItemType.olTaskItem
                AddTasksEventHandler(folder)

            Case Else
                Assert.Unreachable(Assert.AssertIDs.ASSERT_736)

        End Select
    End Sub
    ''' <summary>
    ''' While this is True, TaskProcessingIsOn tells event handlers to skip task events.
    ''' </summary>
    Private m_taskUpdateInProgress As Boolean = False
    Public Property TaskUpdateInProgress() As Boolean

        Get
            Return m_taskUpdateInProgress
        End Get

        'this is set by TaskItems_ItemChange
        Set(ByVal value As Boolean)
            m_taskUpdateInProgress = value
        End Set
    End Property

    ''' <summary>
    ''' Returns False only while a task update is flagged and TalnenoIsAlive is True. If the flag
    ''' is set but TalnenoIsAlive is False, TaskUpdateEnded is called and events are processed
    ''' again.
    ''' </summary>
    Public Function TaskProcessingIsOn(
                    ) As Boolean

        ' Defaults to True, so events are processed whenever no update is flagged.
        Dim taskProcessing As Boolean = True

        If TaskUpdateInProgress Then

            If GlobalFuncs.TalnenoIsAlive() Then
                DB.DBX.debugOutln("Event ignored - TaskUpdateInProgress")
                taskProcessing = False
            Else
                ' A flag left set while TalnenoIsAlive is False is treated as stale. The update is
                ' ended through m_COMutils and the event is processed.
                m_COMutils.TaskUpdateEnded()
            End If

        End If

        Return taskProcessing

    End Function

    ''' <summary>
    ''' While this is True, CTEProcessingIsOn tells event handlers to skip calendar-entry events.
    ''' </summary>
    Private m_CTEUpdateInProgress As Boolean = False
    Public Property CTEUpdateInProgress() As Boolean
        Get
            Return m_CTEUpdateInProgress
        End Get

        'this is set by CalendarItemChangeEvents and on the writing of AppointmentID values
        'but NOT anywhere in the AddInUtilities code which reads AppointmentID values
        Set(ByVal value As Boolean)
            m_CTEUpdateInProgress = value
        End Set
    End Property

    ''' <summary>
    ''' Appointment counterpart of TaskProcessingIsOn: it returns False only while a calendar-entry
    ''' update is flagged and TalnenoIsAlive is True, and otherwise ends a stale update through
    ''' CTEUpdateEnded.
    ''' </summary>
    Public Function CTEProcessingIsOn(
                    ) As Boolean

        Dim appointmentProcessing As Boolean = True

        If CTEUpdateInProgress Then

            If GlobalFuncs.TalnenoIsAlive() Then
                DB.DBX.debugOutln("Event ignored - CTEUpdateInProgress")
                appointmentProcessing = False
            Else
                m_COMutils.CTEUpdateEnded()
            End If

        End If

        Return appointmentProcessing
    End Function

    ''' <summary>
    ''' Refreshes the label of every entry carrying the CreatedByTalneno user property. An entry is
    ''' saved only when SetLabel reports a change.
    ''' </summary>
    Public Sub UpdateCTElabels()
        Try
            ' When no labels are defined, no entry is visited.
            If ChangeTrackerHelperLib.LabelsDefined() Then
                Dim calFolder As Folder = OutlookLib.GetOutputCalFolder()
                ' The Items collection is kept in a variable because FindNext continues the search
                ' of the Items object on which Find was called.
                Dim calItems As Outlook.Items = calFolder.Items
                Dim cteAppt As AppointmentItem = TryCast(calItems.Find("[@CreatedByTalneno] >= 0"), AppointmentItem)
                ' The loop ends when Find or FindNext returns nothing that casts to an
                ' AppointmentItem.
                Do Until cteAppt Is Nothing
                    Dim CTE As New TalnenoApp(cteAppt)
                    ' This lookup kind does not alert when the task is missing. Such entries are
                    ' only destructed and skipped.
                    Dim task = ChangeTrackerHelperLib.GetTask(CTE, ChangeTrackerHelperLib.FindTaskID.FT_NO_ALERT_IF_TASK_NOT_FOUND)
                    If task IsNot Nothing Then
                        Dim taskProps = New TalnenoTask(task)
                        If ChangeTrackerHelperLib.SetLabel(taskProps, cteAppt, CTE.Completed) Then
                            cteAppt.Save()
                        End If
                        taskProps.Destruct(10)
                    End If
                    CTE.Destruct()
                    cteAppt = TryCast(calItems.FindNext(), AppointmentItem)
                Loop
            End If

        Catch ex As System.Exception
            MsgBoxEx("UpdateCTElabels", , ex)
        End Try
    End Sub

#End Region
#Region "Test Explorers and Inspectors Handlers"

    ''' <summary>
    ''' Records task windows for tasks of interest so that the form page can be chosen on their
    ''' first activation. For an appointment window whose item is a Talneno entry, it makes sure the
    ''' appointment's folder has a change tracker.
    ''' </summary>
    Private Sub m_Inspectors_NewInspector(ByVal Inspector As Microsoft.Office.Interop.Outlook.Inspector) Handles m_Inspectors.NewInspector

        DB.DBX.debugOutln("m_Inspectors_NewInspector entry")
        Try
            Dim msgClass As String = Nothing
            Dim itemObj As Object = Inspector.CurrentItem
            ' msgClass is compared after this call, so the appointment branch below depends on
            ' TaskOfInterest setting it when no task is returned.
            Dim task As Outlook.TaskItem = OpenTaskList.TaskOfInterest(itemObj, OpenTaskList.TOI_CALLER_ID.TOI_1, OutlookLib.ActiveExplorerFolder, msgClass)

            If task IsNot Nothing Then
                GlobalLists.g_openTaskList.AddTask(task, Inspector)
                'test if it is safe to display the task window's form region
                'could be that the task's window was opened very soon after the task window was opened
                'test has to be deferred until the new task window is activated
                m_currentTask = task
                m_currentTaskInspector = Inspector

            ElseIf StrComp(msgClass, "IPM.Appointment", vbTextCompare) = 0 Then
                Dim appointment As Outlook.AppointmentItem = itemObj
                Dim cte As New TalnenoApp(appointment)
                If cte.IsCTE Then
                    'the calendar item windown is the window when Outlook activities, eg, sending a meeting request,
                    'are not complete
                    AddAppointmentsEventHandler(OutlookObjLib.GetParent(itemObj))
                End If
                cte.Destruct()
                appointment = Nothing

            End If

            itemObj = Nothing
            task = Nothing


            GlobalLists.g_openTaskList.DebugOut(GlobalLists.g_Outlook, "after m_Inspectors_NewInspector")

        Catch ex As System.Exception

            MsgBoxEx("m_Inspectors_NewInspector", , ex)

        End Try
        DB.DBX.debugOutln("m_Inspectors_NewInspector exit")
    End Sub

    ''' <summary>
    ''' Runs for the remembered task window only. Both fields are cleared at the end, which also
    ''' detaches this WithEvents handler, so the page is chosen at most once per window.
    ''' </summary>
    Private Sub m_currentTaskInspector_Activate() Handles m_currentTaskInspector.Activate

        If m_currentTask IsNot Nothing AndAlso m_currentTaskInspector IsNot Nothing Then
            Dim ignoreTask As Boolean = True
            'newly opened tasks which get their task window closed very soon after opening
            'generate a NewEntryID excpetion
            If m_currentTask IsNot Nothing Then
                ' If TalnenoTask throws, ignoreTask stays True and the page is left unchanged.
                Try
                    Dim taskProps As New TalnenoTask(m_currentTask)
                    ignoreTask = taskProps.IgnoreTask
                    taskProps.Destruct(11)
                Catch ex As System.Exception

                End Try

            End If

            If Not ignoreTask Then

                ' For a saved task, TP_TALNENO always opens the Talneno page, and TP_TASK_IF_NOTES
                ' opens it only when the body is blank or whitespace. For example, a saved task
                ' with an empty body under TP_TASK_IF_NOTES opens on the Talneno page.
                Dim topPage = TalnenoSetting.initialPage
                Dim open As Boolean = False
                Dim isUnsavedTask As Boolean = False

                ' A blank EntryID marks a task that has not been saved yet, and such a task is
                ' left on its default page.
                If String.IsNullOrWhiteSpace(m_currentTask.EntryID) Then
                    isUnsavedTask = True
                End If

                If Not isUnsavedTask Then
                    If topPage = TalnenoSetting.INITIAL_TOP_PAGE.TP_TALNENO Then
                        open = True
                    ElseIf topPage = TalnenoSetting.INITIAL_TOP_PAGE.TP_TASK_IF_NOTES Then
                        If String.IsNullOrWhiteSpace(m_currentTask.Body) Then
                            open = True
                        End If
                    End If
                End If

                If open Then
                    m_currentTaskInspector.SetCurrentFormPage("Talneno AddIn 2007.Talneno Form Region")
                End If
            End If
            m_currentTask = Nothing
            m_currentTaskInspector = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Adds every explorer opened after startup to the shared explorer list.
    ''' </summary>
    Private Sub m_Explorers_NewExplorer(ByVal Explorer As Microsoft.Office.Interop.Outlook.Explorer) Handles m_Explorers.NewExplorer
        DB.DBX.debugOutln("m_Explorers_NewExplorer entry")
        GlobalLists.g_explorerList.Add(Explorer)
        DB.DBX.debugOutln("m_Explorers_NewExplorer exit")
    End Sub

    ''' <summary>
    ''' The ribbon manager is built through the stored factory and holds a single RibbonCTE ribbon.
    ''' </summary>
    Protected Overrides Function CreateRibbonExtensibilityObject() As Microsoft.Office.Core.IRibbonExtensibility
        Return CType(Globals.Factory, Microsoft.Office.Tools.Factory).GetRibbonFactory().CreateRibbonManager(New Microsoft.Office.Tools.Ribbon.IRibbonExtension() {New RibbonCTE()})
    End Function
#End Region

End Class
