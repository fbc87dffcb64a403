' Wraps one Outlook task that is open for editing, watches its standard and user-defined property
' changes and its save, and keeps the task's scheduling fields consistent with each other. The
' constructor captures baseline values (dates, total work, constraint, categories, sequence ID,
' priority string) that the change handlers compare against. m_task_Write validates the task, can
' cancel the save, and refreshes those baselines after a save that goes ahead outside a form
' region. The property-change handlers dispatch to Process* methods, which set task or
' user-defined properties and so may raise further change events; guard fields such as
' m_insideProcessConstraintDateChange and m_skipOccurrenceDetected limit that re-entry. When the
' inspector closes, the object removes itself from the global open-task list.
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class OpenTask
  ''' <summary>
  ''' Declared WithEvents so that PropertyChange, CustomPropertyChange and Write on this task reach
  ''' the handlers at the end of the class.
  ''' </summary>
  Private WithEvents m_task As Outlook.TaskItem
  ''' <summary>
  ''' Only its Close event is handled; the Inspector property setter can swap it for another
  ''' inspector.
  ''' </summary>
  Private WithEvents m_inspector As Outlook.Inspector
  ''' <summary>
  ''' Wrapper over the user-defined fields of m_task; every custom field read or write in this class
  ''' goes through it.
  ''' </summary>
  Private m_taskProps As TalnenoTask
  ''' <summary>
  ''' True when the caller flagged the task as new or it had no EntryID yet; CategoryIsOK uses it to
  ''' decide whether an empty category list needs a prompt.
  ''' </summary>
  Private m_newItem As Boolean = False
  Private m_taskID As String
  ''' <summary>
  ''' Set in m_task_Write when the caller-supplied ID begins with an asterisk.
  ''' </summary>
  Private m_inconsistentID As Boolean = False
  ''' <summary>
  ''' TotalWork at construction or at the last save that went ahead. A change from 0 to a positive
  ''' value clears Ignore Task, after which this is set to 1 so that the clearing happens once per
  ''' save cycle.
  ''' </summary>
  Private m_origTotalWork As Integer
  ''' <summary>
  ''' True once an in-range constraint date is known; m_prevConDate holds that date without its
  ''' time, and ProcessConstraintDateChange compares task dates against it.
  ''' </summary>
  Private m_conDateSet As Boolean
  Private m_prevConDate As DateTime
  ''' <summary>
  ''' Constraint codes as returned by OutlookLib.CurrentConstraint, where negative means no
  ''' constraint; m_prevCons starts at -1 until the first constraint change.
  ''' </summary>
  Private m_currCons As Integer
  Private m_prevCons As Integer
  ''' <summary>
  ''' Due date at construction or last save; a later due date sets m_DueDateAdvanced.
  ''' </summary>
  Private m_originalDue As DateTime
  ''' <summary>
  ''' Last seen start and due dates, passed ByRef to ProcessStartDueChange and updated there on each
  ''' change.
  ''' </summary>
  Private m_prevStart As DateTime
  Private m_prevDue As DateTime
  ''' <summary>
  ''' Raw constraint and sequence ID as of construction or last save; m_task_Write clears the
  ''' sequence when a task that had both loses its constraint or its sequence ID.
  ''' </summary>
  Private m_origConstraint As String
  Private m_thisSeqID As String
  ''' <summary>
  ''' InvalidDateValue (1/1/4501) means no timestamp is held. This also applies to m_ignoreUnset.
  ''' </summary>
  Private m_TotalWorkRestored As DateTime
  ''' <summary>
  ''' Stamped when the TotalWork handler clears Ignore Task and read by the Ignore Task custom-field
  ''' handler.
  ''' </summary>
  Private m_ignoreUnset As DateTime
  Private m_matchOption As TalnenoSetting.WKING_HRS_MATCH
  ''' <summary>
  ''' Project and categories last used to match working hours; SetWorkingHours compares the current
  ''' working-hours name against them to decide which one to rematch.
  ''' </summary>
  Private m_prevProj As String
  Private m_prevCats As String
  Private m_origCategories As String
  ''' <summary>
  ''' Flat array parsed from TalnenoSetting.hoursList and searched as key/value pairs; GetCalInfo
  ''' fills it once per object.
  ''' </summary>
  Private m_calInfo() As String
  Private m_calInfoInit As Boolean = False
  ''' <summary>
  ''' Cached tri-state: -1 means not yet computed, 0 false and 1 true. m_FCinstalled uses the same
  ''' scheme, so setting or registry changes after the first query are not seen by this object.
  ''' </summary>
  Private m_syncImportanceAndA1 As Integer = -1
  Private m_FCinstalled As Integer = -1
  ''' <summary>
  ''' Priority string at construction or last save, so that ValidateA1 only checks a value that was
  ''' edited.
  ''' </summary>
  Private m_origA1 As String
  '=======================================================
  Private m_UserCheckedReminder As Boolean = False
  ''' <summary>
  ''' Ensures the dual-reminder notice is shown at most once for this open task, whichever handler
  ''' shows it.
  ''' </summary>
  Private m_ReminderAlertGiven As Boolean = False
  ''' <summary>
  ''' True while ProcessConstraintDateChange moves task dates, so any reminder changes raised by
  ''' those writes give no alert.
  ''' </summary>
  Private m_insideProcessConstraintDateChange As Boolean = False
  Private m_DueDateAdvanced As Boolean = False
  ''' <summary>
  ''' Set when a recurring task's due date has moved later and PercentComplete falls to 0. Once True
  ''' it stays True for this object: every event handler returns at once, and the reset in
  ''' m_task_Write sits after that handler's own early return on this flag.
  ''' </summary>
  Private m_skipOccurrenceDetected As Boolean = False
  '=======================================================

  Public Enum InspOpenResult
    ''' <summary>
    ''' Result of TaskIsOpenInInspector; IsUnknown arises only when the task has no EntryID and more
    ''' than one unsaved task is open.
    ''' </summary>
    IsOpen = 1
    IsNotOpen = 2
    IsUnknown = 3
  End Enum

  '====================================================================================================
  Public ReadOnly Property taskProps() As TalnenoTask
    Get
      Return Me.m_taskProps
    End Get
  End Property
  '====================================================================================================
  Public Sub New(ByVal task As Outlook.TaskItem, ByVal inspector As Outlook.Inspector, ByVal taskID As String, ByVal newTask As Boolean)
    ' Order matters here. The user-defined fields must exist before any are read or set, so
    ' CheckOrAddUDFs runs first; on failure it drops both COM references and throws
    ' ArgumentException, leaving the caller to discard the object. Baselines are captured before
    ' GetCalInfo and SetWorkingHours, and the recurring-task restore comes last because writing
    ' TotalWork can raise PropertyChange, whose handler reads those baselines.
    Dim origTotalWork As Integer

    m_task = task
    m_taskProps = New TalnenoTask(task)
    DB.DBX.debugOutln("OpenTask::New - " & SafeSubject())
    m_taskID = taskID
    m_inspector = inspector
    m_newItem = False
    ' A blank EntryID means the item has never been saved, so it counts as new even when the
    ' caller passed False.
    If (newTask) Then
      m_newItem = True
    ElseIf (StringLib.IsBlank(m_task.EntryID)) Then
      m_newItem = True
    End If

    If (Not m_taskProps.CheckOrAddUDFs(True)) Then
      DB.DBX.debugOutln("OpenTask New UDF error ****")
      m_task = Nothing
      m_inspector = Nothing
      Throw New ArgumentException("UDF conflict on task")
    End If

    If (m_newItem) Then
      DB.DBX.debugOutln("This is a new task...")

      ' Set default IgnoreTask for a new task
      If (Not TalnenoSetting.defaultIgnoreTask) Then
        Me.m_taskProps.SetIgnoreTask(False, SetUDFcaller.SetUDF_78)
      End If
      ' TI_SPLIT_DONE makes the CanSplit default a one-time step per task, so a later open does
      ' not set it again.
      If (Not Me.m_taskProps.TaskInit.HasFlag(TalnenoTask.TASK_INIT.TI_SPLIT_DONE)) Then
        ' Set CanSplit for a new task
        Me.m_taskProps.SetCanSplit(True, SetUDFcaller.SetUDF_79)
        Me.m_taskProps.SetTaskInit(TalnenoTask.TASK_INIT.TI_SPLIT_DONE, SetUDFcaller.SetUDF_80)
      End If
    End If

    m_origTotalWork = m_task.TotalWork
    m_originalDue = m_task.DueDate
    m_prevStart = m_task.StartDate
    m_prevDue = m_task.DueDate
    m_prevCons = -1
    m_currCons = OutlookLib.CurrentConstraint(m_taskProps, False)
    m_conDateSet = False

    Dim checkConDate As DateTime = m_taskProps.ConstraintDate
    ' Only a constraint code of 0 or more with an in-range date counts as a known constraint date;
    ' otherwise m_prevConDate keeps its default value.
    If (m_currCons >= 0) Then
      m_conDateSet = OutlookLib.DateInRange(checkConDate)
    End If
    If (m_conDateSet) Then
      m_prevConDate = checkConDate.Date
    End If
    m_origConstraint = OutlookLib.GetRawConstraint(m_taskProps)
    m_thisSeqID = Me.m_taskProps.SeqID
    ' Both time stamps start as InvalidDateValue, meaning nothing is pending.
    m_TotalWorkRestored = InvalidDateValue
    m_ignoreUnset = InvalidDateValue

    m_prevProj = m_taskProps.TaskProject
    m_origCategories = m_task.Categories
    m_prevCats = m_origCategories
    m_origA1 = m_taskProps.A1

    GetCalInfo()
    SetWorkingHours(True)

    If (m_task.IsRecurring And m_task.Status = Outlook.OlTaskStatus.olTaskNotStarted) Then
      ' Only for a recurring task that has not been started. A TotalWork of 0 with a different
      ' stored previous value is replaced by that value, and the time stamp lets the TotalWork
      ' handler recognise this write within the following second and skip clearing Ignore Task.
      ' Example: stored 120 and current 0 give TotalWork 120.
      origTotalWork = m_task.TotalWork
      If (origTotalWork = 0) Then
        Dim previousTotalWork As Integer = Me.m_taskProps.PrevTotalWork
        If (previousTotalWork <> origTotalWork) Then
          ' This is the first Save event for this recurring task and TotalWork is zero, suggesting a settings issue such as "Don't keep a record of completed work in the calendar"
          m_TotalWorkRestored = Now()
          m_task.TotalWork = previousTotalWork
        End If
      End If
      If (Me.m_taskProps.WorkRemaining = 0) Then
        ' This is the first Save event for this recurring task and WorkRemaining is zero, suggesting a settings issue such as "Don't keep a record of completed work in the calendar"
        SetWorkRemaining()
      End If
    End If
    DB.DBX.debugOutln("OpenTask New exit")
  End Sub
  '====================================================================================================
  Public Sub Save()
    ChangeTrackerHelperLib.SaveTask(m_task)
  End Sub
  '====================================================================================================
  Public Sub Destruct()
    ' Drops the wrapper and both COM references; after this every member that reads m_task would
    ' fail, so the object must not be used. GC.Collect forces a collection so the released
    ' wrappers can be finalised.
    Me.m_taskProps.Destruct(2)
    m_task = Nothing
    m_inspector = Nothing
    GC.Collect()
  End Sub
  '====================================================================================================
  Public WriteOnly Property Inspector() As Outlook.Inspector
    Set(ByVal value As Outlook.Inspector)
      ' Reassigning the WithEvents field rewires the Close handler to the new inspector; the check
      ' skips that step when the same object is passed.
      If (m_inspector IsNot value) Then
        Me.m_inspector = value
      End If
      Return
    End Set
  End Property
  '====================================================================================================
  Public ReadOnly Property TaskID() As String
    Get
      Return m_taskID
    End Get
  End Property
  '====================================================================================================
  Public ReadOnly Property EntryIDFromTask() As String
    Get
      Return m_task.EntryID
    End Get
  End Property
  '====================================================================================================
  Public Function SafeSubject() As String
    Return OutlookObjLib.SafeSubject(m_task)
  End Function
  '====================================================================================================
  Public Function DblEqZero(ByVal x As Double) As Boolean
    ' Values within ±0.00000005 of zero count as zero, e.g. 0.00000004 returns True and 0.0000001
    ' returns False.
    Const delta As Double = 0.00000005
    Return (x >= -delta And x <= delta)
  End Function
  '====================================================================================================
  Public Function SetWorkRemaining() As Integer
    ' Recomputes remaining work in minutes from TotalWork, ActualWork and PercentComplete, then
    ' writes both the minutes field and an hours field. Example: 90 minutes remaining stores 90
    ' and 1.5. Any progress, meaning remaining work below the total, turns the custom Remind field
    ' off, the same rule ProcessTalnenoReminderChange enforces.
    Dim workRemaining As Integer

    DB.DBX.debugOutln("SetWorkRemaining")
    workRemaining = OutlookLib.CalculatedWorkRemaining(m_task.TotalWork, m_task.ActualWork, m_task.PercentComplete)
    m_taskProps.SetWorkRemaining(workRemaining, SetUDFcaller.SetUDF_1)
    m_taskProps.SetHoursRemaining(workRemaining / 60, SetUDFcaller.SetUDF_2)

    'Do not check here whether Reminder is True; just set it false
    If (workRemaining < m_task.TotalWork) Then
      m_taskProps.SetReminder(False, SetUDFcaller.SetUDF_3)
    End If
    Return workRemaining
  End Function
  '====================================================================================================
  Public Function ClearSequence() As Boolean
    ' Walks every item in the task's folder, wraps each one, and clears the sequence ID on those
    ' whose ID equals m_thisSeqID, this task included. Each other matching item is saved at once,
    ' while this task is left to the save already under way in m_task_Write. A failed save shows a
    ' warning and makes the result False, but the loop continues. With a blank m_thisSeqID or no
    ' parent folder, nothing happens and True is returned.
    Dim seqID As String
    Dim updateOK As Boolean = True
    Dim taskBase As Outlook.TaskItem
    Dim msg As String
    Dim items As Outlook.Items
    Dim checkTask As TalnenoTask
    Dim msgFmt As String
    Dim id As String
    Dim parentFolder As Outlook.Folder

    If (StringLib.IsNotBlank(m_thisSeqID)) Then
      id = m_task.EntryID
      parentFolder = OutlookObjLib.GetParent(m_task)
      If (parentFolder IsNot Nothing) Then
        items = parentFolder.Items
        For Each taskBase In items
          checkTask = New TalnenoTask(taskBase)

          If (checkTask.SeqIDexists) Then
            seqID = checkTask.SeqID
            If (seqID = m_thisSeqID) Then
              'Clear SeqID for base
              checkTask.SetSeqID("", SetUDFcaller.SetUDF_4)

              Try
                If (taskBase.EntryID <> id) Then
                  ChangeTrackerHelperLib.SaveTask(taskBase)
                End If
              Catch ex As Exception
                updateOK = False
                msgFmt = "There was an error trying to update the constraint information on task ""<subj>""<Rtn>Has this task been moved or deleted, or is it currently being edited in a form or in Outlook's task table view?"
                msg = Replace(msgFmt, "<Rtn>", vbNewLine)
                msg = Replace(msg, "<subj>", taskBase.Subject) & vbNewLine
                msg &= ex.ToString()
                MsgBoxOK(msg, MessageBoxIcon.Warning)
              End Try
            End If
          End If
          ' The wrapper is destructed for every item, whether or not it matched.
          checkTask.Destruct(6)
          taskBase = Nothing
        Next
      End If
    End If
    Return updateOK
  End Function
  '====================================================================================================
  Private Sub ProcessConstraintChange()
    ' The current code is shifted into m_prevCons before being reread, so
    ' ProcessConstraintDateChange can fall back on the previous kind once the constraint is
    ' removed. If the new constraint has no in-range date, one is taken from the task without its
    ' time: codes 0 and 1 use the start date and higher codes use the due date. Example: switching
    ' to code 2 with a due date of 12 Mar 17:00 sets the constraint date to 12 Mar.
    m_prevCons = m_currCons
    m_currCons = OutlookLib.CurrentConstraint(m_taskProps, True)
    If (m_currCons >= 0) Then
      If (Not OutlookLib.DateInRange(m_taskProps.ConstraintDate)) Then
        Dim newDate As DateTime
        If (m_currCons <= 1) Then
          newDate = m_task.StartDate
        Else
          newDate = m_task.DueDate
        End If
        newDate = newDate.Date
        m_taskProps.SetConstraintDate(newDate, SetUDFcaller.SetUDF_5)
      End If
      ' m_conDateSet can only turn True here; ProcessConstraintDateChange is where it can become
      ' False.
      If (OutlookLib.DateInRange(m_taskProps.ConstraintDate)) Then
        m_conDateSet = True
      End If
    End If
  End Sub
  '====================================================================================================
  Private Sub ProcessConstraintDateChange()
    Dim conDate As DateTime
    Dim setDue As Boolean
    Dim setStart As Boolean
    Dim updateStartAndDue As Boolean
    Dim currCon As Integer

    ' Runs when the Constraint Date custom field changes. The flag stays set until the end, so
    ' reminder events raised while dates are moved skip their alert.
    m_insideProcessConstraintDateChange = True
    conDate = m_taskProps.ConstraintDate
    If (OutlookLib.DateIsSet(conDate)) Then
      setStart = False
      setDue = False
      updateStartAndDue = TalnenoSetting.updateStartAndDue
      If (updateStartAndDue) Then
        currCon = OutlookLib.CurrentConstraint(m_taskProps, False)

        ' Constraint codes 0 and 1 are handled as start constraints and higher codes as finish
        ' constraints; with none, the previous constraint decides. A task date moves only if it
        ' still equals the previous constraint date, so dates the user set apart are kept.
        If (currCon >= 0 And currCon <= 1) Then
          ' check constraint start
          If (DateTime.Compare(m_task.StartDate, m_prevConDate) = 0) Then
            setStart = True
          End If
        ElseIf (currCon >= 2) Then
          ' check constraint due
          If (DateTime.Compare(m_task.DueDate, m_prevConDate) = 0) Then
            setDue = True
          End If
        ElseIf (m_prevCons <= 1) Then
          ' Only updating dates if previous constraint was a start constraint
          If (DateTime.Compare(m_task.StartDate, m_prevConDate) = 0) Then
            setStart = True
          End If
        ElseIf (m_prevCons >= 2) Then
          ' Only updating dates if previous constraint was a due constraint
          If (DateTime.Compare(m_task.DueDate, m_prevConDate) = 0) Then
            setDue = True
          End If
        End If

        'If the constraint is not set, make sure the start or due date is set otherwise set will not give a result.
        If (Not m_conDateSet) Then
          ' With no known constraint date, a missing start or due date is filled from the new
          ' constraint date whatever the earlier match test found; a negative currCon counts as a
          ' start constraint here.
          If (currCon <= 1) Then
            If (Not OutlookLib.DateIsSet(m_task.StartDate)) Then
              setStart = True
            End If
          ElseIf (currCon >= 2) Then
            If Not (OutlookLib.DateIsSet(m_task.DueDate)) Then
              setDue = True
            End If
          End If
        End If

        If (setStart) Then
          SetStartDate(conDate)
        End If
        If (setDue) Then
          SetDueDate(conDate)
        End If
      End If
    End If
    ' Updated even when the date is unset or updateStartAndDue is off, so the next change compares
    ' against this date.
    m_conDateSet = OutlookLib.DateInRange(conDate)
    m_prevConDate = conDate.Date()
    m_insideProcessConstraintDateChange = False

    Return
  End Sub
  '====================================================================================================
  Private Sub SetStartDate(ByVal Start As DateTime)
    ' Only the date part of Start is compared with the stored start, and the write is skipped when
    ' they are equal, so an unchanged date raises no further StartDate event from here. When the
    ' write happens, Start's time of day goes with it.
    If (DateTime.Compare(Start.Date, m_task.StartDate) <> 0) Then
      m_task.StartDate = Start
    End If
    Return
  End Sub
  '====================================================================================================
  Private Sub SetDueDate(ByVal Due As DateTime)
    Dim TimeDiff As TimeSpan

    'Bug 367
    'Set start date accordingly if start and due dates are set or if Due is set and start is unset
    If (OutlookLib.DateIsSet(m_task.StartDate)) Then
      If (OutlookLib.DateIsUnset(Due)) Then
        SetStartDate(Due)
      Else
        TimeDiff = m_task.DueDate - m_task.StartDate
        SetStartDate(Due - TimeDiff)
      End If
    End If

    If (DateTime.Compare(Due.Date, m_task.DueDate) <> 0) Then
      m_task.DueDate = Due
    End If
    Return
  End Sub
  '====================================================================================================
  Public Sub ProcessStartDueChange( _
        ByVal con1 As OutlookLib.TASK_CONSTRAINT, _
        ByVal con2 As OutlookLib.TASK_CONSTRAINT, _
        ByRef prevDate As DateTime, _
        ByVal newDate As DateTime)
    Dim currCon As Integer
    Dim currConDate As DateTime
    Dim updateStartAndDue As Boolean

    ' Makes the constraint date follow a start or due date edit, but only when the current
    ' constraint is one of the two given kinds and its date without time equalled the previous
    ' task date. Example: a Start on constraint dated 4 Mar, previous start 4 Mar and new start 6
    ' Mar give a constraint date of 6 Mar when updateStartAndDue is on. An unset new date never
    ' clears the constraint date.
    currCon = OutlookLib.CurrentConstraint(m_taskProps, False)
    If (currCon = con1 Or currCon = con2) Then
      currConDate = m_taskProps.ConstraintDate.Date
      If (DateTime.Compare(prevDate, currConDate) = 0) Then
        If (DateTime.Compare(currConDate, newDate) <> 0) Then
          If (OutlookLib.DateIsSet(newDate)) Then
            updateStartAndDue = TalnenoSetting.updateStartAndDue
            If (updateStartAndDue) Then
              m_taskProps.SetConstraintDate(newDate, SetUDFcaller.SetUDF_6)
            End If
          End If
        End If
      End If
    End If
    ' The previous date is always advanced, even when no constraint was touched, so the next edit
    ' compares with this one.
    prevDate = newDate
  End Sub
  '====================================================================================================
  Public Sub ProcessStartDateChange()
    ' Start dates pair with the two start constraints and due dates with the two finish
    ' constraints.
    ProcessStartDueChange(OutlookLib.TASK_CONSTRAINT.START_ON, OutlookLib.TASK_CONSTRAINT.START_ON_OR_AFTER, m_prevStart, m_task.StartDate)
  End Sub
  '====================================================================================================
  Public Sub ProcessDueDateChange()
    ProcessStartDueChange(OutlookLib.TASK_CONSTRAINT.FINISH_ON, OutlookLib.TASK_CONSTRAINT.FINISH_ON_OR_BEFORE, m_prevDue, m_task.DueDate)
  End Sub
  '====================================================================================================
  Public Sub ProcessStatusChange()
    ' Moving back to Not Started wipes recorded progress: ActualWork is zeroed, the
    ' edited-actual-work flag and the actual start are cleared, and the ActualWork handler is
    ' called directly, so remaining work is recomputed even when ActualWork was already 0 and no
    ' event fires.
    If (m_task.Status = Outlook.OlTaskStatus.olTaskNotStarted) Then
      If (m_task.ActualWork > 0) Then
        m_task.ActualWork = 0
      End If
      Me.m_taskProps.SetCTEeditedAW(False, SetUDFcaller.SetUDF_66)
      Me.m_taskProps.ClearActualStart(SetUDFcaller.SetUDF_67)
      m_task_PropertyChange("ActualWork")
    End If
  End Sub
  '====================================================================================================
  Public Sub SetStatusReActuals()
    ' The other direction: any actual work or an in-range actual start moves a Not Started task to
    ' In Progress, and other statuses are left alone.
    If (m_task.ActualWork > 0 OrElse OutlookLib.DateInRange(m_taskProps.ActualStart)) Then
      If (m_task.Status = Outlook.OlTaskStatus.olTaskNotStarted) Then
        m_task.Status = Outlook.OlTaskStatus.olTaskInProgress
      End If
    End If
  End Sub
  '====================================================================================================
  Public Sub CheckCompletedCTE()
    ' Warns on each call when progress was added to a scheduled, non-ignored task whose CTEs state
    ' is AS_INVALID while keepProgressRecord is on; a task with zero TotalWork is exempt unless
    ' MSforADEs is set. Progress means ActualWork or PercentComplete above the stored previous
    ' values. The message is informational only and does not cancel anything.
    Dim doCheck As Boolean
    If (OutlookLib.DateInRange(m_taskProps.ScheduledStart)) Then
      doCheck = False
      If ((m_task.ActualWork > m_taskProps.PrevActualWork Or m_task.PercentComplete > m_taskProps.PrevPC) AndAlso m_taskProps.DontIgnoreTask AndAlso m_taskProps.CTEs = TalnenoTask.CTE_FORM.AS_INVALID) Then
        If (TalnenoSetting.keepProgressRecord) Then
          doCheck = True
          If (m_task.TotalWork = 0 AndAlso Not TalnenoSetting.MSforADEs) Then
            doCheck = False
          End If
        End If
      End If

      If (doCheck) Then
        MsgBoxOK(Replace("You have instructed Talneno to keep a record of completed work in the calendar. However, no calendar task entries have been created for task ""<subj>"". This means that there are no appointments to mark as Complete and consequently no work record will be created for this task. If you want to keep a work record in the calendar for this task, abandon your task changes now. Then run Talneno to create calendar task entries. Finally, add progress to your task.", "<subj>", SafeSubject()), MessageBoxIcon.Information)
      End If
    End If
  End Sub
  '====================================================================================================
  Private Sub m_inspector_Close() Handles m_inspector.Close
    Dim app As Outlook.Application

    ' Removes this object from the global open-task list when its inspector closes, then logs the
    ' list state.
    app = m_task.Application
    DB.DBX.debugOutln("m_inspector_Close: " & SafeSubject())
    GlobalLists.g_openTaskList.RemoveTask(Me)
    GlobalLists.g_openTaskList.DebugOut(app, "after m_inspector_Close")
    Return
  End Sub
  '====================================================================================================
  Public Function FCinstalledV5() As Boolean
    ' Reads LoadBehavior for an Outlook add-in's registry key under HKLM, defaulting to 0; any
    ' positive value counts as installed.
    Dim loadBehavior As Integer

    ' PlanPlus uses this so check to see if it is installed
    loadBehavior = CInt(GlobalFuncs.GetRegistryValueLM("HKLM\Software\Microsoft\Office\Outlook\Addins\PlanPlusOutlookCOMAddInShim.ConnectProxy", "LoadBehavior", 0))
    Return (loadBehavior > 0)
  End Function
  '====================================================================================================
  Public Function FCinstalledV6() As Boolean
    Dim loadBehavior As Integer

    ' PlanPlus suite V2 uses this so check to see if it is installed
    loadBehavior = CInt(GlobalFuncs.GetRegistryValueLM("HKLM\Software\Microsoft\Office\Outlook\Addins\PlanPlusSuiteCOMAddInShim.ConnectProxy", "LoadBehavior", 0))
    Return (loadBehavior > 0)
  End Function
  '====================================================================================================
  Public Function FCinstalled() As Boolean
    ' Computed once and cached in m_FCinstalled; the V6 key is checked first and the V5 key only
    ' if that check fails.
    If (m_FCinstalled < 0) Then
      If (FCinstalledV6() OrElse FCinstalledV5()) Then
        m_FCinstalled = 1
      Else
        m_FCinstalled = 0
      End If
    End If
    Return (m_FCinstalled > 0)
  End Function
  '====================================================================================================
  Public Function CategoryIsOK() As Boolean
    ' Returns False only when a prompt was shown and the user cancelled or chose nothing, and
    ' m_task_Write then cancels the save. An existing task saved without categories is never
    ' prompted, and an exception is reported and treated as OK.
    Dim catSelected As Boolean = True
    Dim possCategory As String
    Dim selCategory As String
    Dim combo As CategoryCombo
    Dim catStrings() As String
    Dim I As Integer
    Dim outlookCategories As Outlook.Categories
    Dim cat As Outlook.Category

    Try
      If (Not m_newItem And StringLib.IsBlank(m_origCategories)) Then
        ' It must be false due to lack of experience with categories rather than the user removing them
        Exit Try
      End If
      ' A prompt needs an empty category list, forceCategory on, the FCinstalled add-in absent and
      ' a non-blank subject; the subject replaces <name> in the dialog label.
      If (StringLib.IsBlank(m_task.Categories) AndAlso TalnenoSetting.forceCategory AndAlso Not FCinstalled()) Then
        possCategory = m_task.Subject
        If (StringLib.IsNotBlank(possCategory)) Then
          combo = New CategoryCombo
          selCategory = ""
          outlookCategories = GlobalLists.g_nameSpace.Categories
          ' The array is sized from Count before enumeration; an empty Outlook category list gives
          ' a zero-length array.
          ReDim catStrings(outlookCategories.Count - 1)
          I = 0
          For Each cat In outlookCategories
            catStrings(I) = cat.Name
            I = I + 1
          Next
          combo.lblCatCombo.Text = combo.lblCatCombo.Text.Replace("<name>", possCategory)
          combo.cboCategories.Items.AddRange(catStrings)
          combo.ShowDialog()
          If (combo.cboCategories.SelectedIndex >= 0) Then
            selCategory = combo.cboCategories.SelectedItem.ToString
          End If
          ' No selection or Cancel refuses the save, while a selection confirmed with OK replaces
          ' the categories with that single name.
          If (StringLib.IsBlank(selCategory) OrElse combo.DialogResult = DialogResult.Cancel) Then
            catSelected = False
          Else
            m_task.Categories = selCategory
          End If
          combo.Dispose()
        End If
      End If

    Catch ex As Exception
      MsgBoxEx("CategoryIsOK", "", ex)
    End Try
    Return catSelected
  End Function
  '====================================================================================================
  Public Sub ProcessTalnenoReminderChange()
    ' Handles the custom Remind field. Turning it on inside a form region may show the
    ' dual-reminder notice once and, if work has already progressed, refuses the reminder and
    ' turns it back off. A reminder left on with RemindMinutes 0 gets the Outlook calendar
    ' default.
    Dim msg As String
    Dim defRemMins As Integer
    Dim minsPerDay As Integer
    Dim minsPerWeek As Integer

    If (m_taskProps.Reminder) Then
      If (TaskOpenInFormRegion()) Then
        If (m_task.ReminderSet AndAlso Not m_ReminderAlertGiven) Then
          msg = Replace("Task ""<tname>"" has both a standard Outlook reminder and a Talneno reminder set. The Talneno reminder works by automatically setting up the standard Outlook reminder during the scheduling process. Thus be aware that the current standard Outlook reminder settings will be overwritten when you run Talneno. <just1>", "<tname>", m_task.Subject)
          msg = Replace(msg, "<just1>", "It's best to set just one of the reminders, either the Talneno reminder, which is on the Talneno tab, or the standard Outlook reminder, which is on the Task tab.")
          MsgBox(msg, MessageBoxButtons.OK, MessageBoxIcon.Information)
          m_ReminderAlertGiven = True
        End If

        ' Now check that there's some remaining work because Outlook would not display the reminder
        If (m_taskProps.WorkRemaining < m_task.TotalWork) Then
          MsgBox("Reminders are not supported on tasks that are In Progress or Completed.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
          Me.m_taskProps.SetReminder(False, SetUDFcaller.SetUDF_76)
        End If
      End If
      ' Check that if a reminder time is not set, use the current Outlook default.
      If (m_taskProps.Reminder) Then
        If (m_taskProps.RemindMinutes = 0) Then
          Call OutlookSetting.GetMinsPerDayWeek(minsPerDay, minsPerWeek)
          defRemMins = OutlookSetting.GetCalRemindDefault()
          ' A default of one working day or more is read as 1440-minute days and converted to
          ' working-day minutes. Example: a default of 2880 with 480 working minutes per day gives
          ' (2880 / 1440) * 480 = 960.
          If (defRemMins >= minsPerDay) Then
            defRemMins = Convert.ToInt32((defRemMins / 1440) * minsPerDay)
          End If
          Me.m_taskProps.SetRemindMinutes(defRemMins, SetUDFcaller.SetUDF_77)
        End If
      End If
    Else
      ' With the Talneno reminder off on a scheduled task, the Outlook reminder is cleared unless
      ' the user ticked it since the last successful save.
      If (OutlookLib.DateIsSet(m_taskProps.ScheduledStart) AndAlso Not m_UserCheckedReminder) Then
        If (m_task.ReminderSet) Then
          m_task.ReminderSet = False
        End If
      End If
    End If
  End Sub
  '====================================================================================================
  Public Sub ProcessOutlookReminderChange()
    Dim msg As String
    ' Setting ReminderSet to True only comes through this path. It should only be true after the first
    ' save of an Outlook form.
    If (TaskOpenInFormRegion()) Then
      ' No notice appears while ProcessConstraintDateChange is moving dates, and at most one
      ' appears per object, shared with ProcessTalnenoReminderChange through m_ReminderAlertGiven.
      ' The wording depends on whether the Outlook reminder is now on or off.
      If (Not m_insideProcessConstraintDateChange) Then
        If (m_taskProps.Reminder) Then
          If (Not m_ReminderAlertGiven) Then
            If (m_task.ReminderSet) Then
              msg = Replace("Task ""<tname>"" also has a Talneno reminder set. <msg> <just1>", "<tname>", m_task.Subject)
              msg = Replace(msg, "<just1>", "It's best to set just one of the reminders, either the Talneno reminder, which is on the Talneno tab, or the standard Outlook reminder, which is on the Task tab.")
            Else
              msg = Replace("Task ""<tname>"" has a Talneno reminder set. <msg>", "<tname>", m_task.Subject)
            End If
            msg = Replace(msg, "<msg>", "The Talneno reminder works by automatically setting up the standard Outlook reminder during the scheduling process. Thus be aware that any changes you make now to the standard Outlook reminder will be overwritten when you run Talneno.")
            MsgBox(msg, MessageBoxButtons.OK, MessageBoxIcon.Information)
            m_ReminderAlertGiven = True
          End If
        End If

      End If
    End If
    ' Ticking the Outlook reminder marks it as the user's choice, so the Talneno reminder handler
    ' will not clear it.
    If m_task.ReminderSet Then
      Me.m_UserCheckedReminder = True
    End If
  End Sub
  '====================================================================================================
  Public Function SearchPair_Array(ByVal pairArray() As String, ByVal key As String) As Integer
    ' Scans only even indexes, treating the array as key/value pairs, and compares
    ' case-insensitively. It returns the key's index, or -1 for a Nothing array or no match.
    ' Example: ("Home","x","Work","y") with key "work" returns 2.
    Dim I As Integer

    If (pairArray IsNot Nothing) Then
      For I = 0 To UBound(pairArray) Step 2
        If (StrComp(pairArray(I), key, CompareMethod.Text) = 0) Then
          Return I
        End If
      Next
    End If
    Return -1
  End Function
  '====================================================================================================
  Public Sub GetCalInfo()
    ' Parses the hours list once per object; later changes to TalnenoSetting.hoursList are not
    ' seen by this instance.
    If Not m_calInfoInit Then
      m_calInfo = StringLib.CSVparse(TalnenoSetting.hoursList, ","c)
      m_calInfoInit = True
    End If
    Return
  End Sub
  '====================================================================================================
  Public Function SetIfValidCal(ByVal possibleCalName As String) As Boolean
    ' Stores the matched key from m_calInfo, spelled as it is in the list rather than as the
    ' caller passed it, as the task's working hours; the paired entry that follows it is not read
    ' here.
    Dim I As Integer
    Dim isValidCal As Boolean = False

    GetCalInfo()
    I = SearchPair_Array(m_calInfo, possibleCalName)

    If (I >= 0) Then
      m_taskProps.SetWorkingHours(m_calInfo(I), SetUDFcaller.SetUDF_69)
      isValidCal = True
    End If

    Return isValidCal
  End Function
  '====================================================================================================
  Public Function MatchHoursOnProject() As Boolean
    ' Uses the whole project string as one key and records it in m_prevProj only on a match.
    Dim projects As String
    Dim hoursSet As Boolean = False

    projects = m_taskProps.TaskProject
    If (SetIfValidCal(projects)) Then
      hoursSet = True
      m_prevProj = projects
    End If
    Return hoursSet
  End Function
  '====================================================================================================
  Public Function MatchHoursOnCategory() As Boolean
    Dim categories As String
    Dim catArray() As String
    Dim catName As String
    Dim I As Integer
    Dim hoursSet As Boolean = False

    ' Splits the categories on the regional list separator and takes the first trimmed name that
    ' matches; m_prevCats records the full string only when one matches.
    categories = m_task.Categories
    catArray = Split(categories, RegionalSettings.g_listSep)
    For I = LBound(catArray) To UBound(catArray)
      catName = Trim(catArray(I))
      If (SetIfValidCal(catName)) Then
        hoursSet = True
        m_prevCats = categories
        Exit For
      End If
    Next

    Return hoursSet
  End Function
  '====================================================================================================
  Public Sub MatchWorkingHours()
    ' The setting picks project, category or both in either order; in the combined modes the
    ' second is tried only when the first finds no match.
    Select Case TalnenoSetting.matchHours
      Case TalnenoSetting.WKING_HRS_MATCH.MATCH_NONE
        ' Do nothing
        Return
      Case TalnenoSetting.WKING_HRS_MATCH.MATCH_PROJ_ONLY
        MatchHoursOnProject()
      Case TalnenoSetting.WKING_HRS_MATCH.MATCH_CAT_ONLY
        MatchHoursOnCategory()
      Case TalnenoSetting.WKING_HRS_MATCH.MATCH_PROJ_CAT
        If Not MatchHoursOnProject() Then
          MatchHoursOnCategory()
        End If
      Case TalnenoSetting.WKING_HRS_MATCH.MATCH_CAT_PROJ
        If Not MatchHoursOnCategory() Then
          MatchHoursOnProject()
        End If
    End Select

    Return
  End Sub
  '====================================================================================================
  Public Sub SetWorkingHours(ByVal onlyIfBlank As Boolean)

    Dim calName As String
    Dim matchOption As TalnenoSetting.WKING_HRS_MATCH
    Dim catString As String
    Dim listSepWS As String

    ' Acts only when TalnenoSetting.TalnenoPro is set. A blank working-hours field is always
    ' rematched. Otherwise, when onlyIfBlank is False, the current value is rematched only if it
    ' equals the previous project or appears in the previous categories, and a value matching
    ' neither is kept.
    If (TalnenoSetting.TalnenoPro) Then
      calName = m_taskProps.WorkingHours
      If (StringLib.IsBlank(calName)) Then
        ' Enforcing this independent of OnlyIfBlank because it is easy for the user to clear the the current working hours on the first iteration of the form; they then save and so are entering the form a second time and it would be expected that the working hours would then be set
        MatchWorkingHours()
      Else
        If (Not onlyIfBlank) Then
          ' Now also handle the case where the project or categories have been changed, effectively by the user
          ' and so the working hours associated with either property can then be altered
          matchOption = TalnenoSetting.matchHours
          If (StrComp(calName, m_prevProj, CompareMethod.Text) = 0) Then
            If (matchOption <> TalnenoSetting.WKING_HRS_MATCH.MATCH_NONE And matchOption <> TalnenoSetting.WKING_HRS_MATCH.MATCH_CAT_ONLY) Then
              MatchHoursOnProject()
            End If
          Else
            ' The categories are padded with separator and space at both ends. Example: "Home,
            ' Work" with separator "," becomes ", Home, Work, ", a current value of "Work" is
            ' found there, and categories are rematched if the match mode allows it.
            listSepWS = RegionalSettings.g_listSep & " "
            catString = listSepWS & m_prevCats & listSepWS
            If (InStr(1, catString, calName, CompareMethod.Text) > 0) Then
              If (matchOption <> TalnenoSetting.WKING_HRS_MATCH.MATCH_NONE And matchOption <> TalnenoSetting.WKING_HRS_MATCH.MATCH_PROJ_ONLY) Then
                MatchHoursOnCategory()
              End If
            End If
          End If
        End If
      End If
    End If
    Return
  End Sub
  '====================================================================================================
  Public Sub SetA1(ByVal letter As String, ByVal iNum As Integer)
    Dim sA1 As String

    ' Builds the letter plus a two-digit number: 5 gives "05", 42 gives "42", and a number outside
    ' 0 to 99 gives the letter alone. Example: ("B", 7) stores "B07" and ("A", -1) stores "A".
    If (iNum < 0 Or iNum > 99) Then
      sA1 = ""
    Else
      sA1 = iNum.ToString()
    End If
    If (Len(sA1) = 1) Then
      sA1 = "0" & sA1
    End If
    m_taskProps.SetA1(letter & sA1, SetUDFcaller.SetUDF_71)
  End Sub
  '====================================================================================================
  Public Sub SetA1(ByVal letter As String, ByVal sNum As String)
    Dim iNum As Integer

    ' Convert.ToInt32 throws on non-numeric text and turns Nothing into 0.
    iNum = Convert.ToInt32(sNum)
    SetA1(letter, iNum)
  End Sub
  '====================================================================================================
  Public Function SplitA1(ByRef letter As String, ByRef number As Integer) As Boolean
    ' A1 must be a string starting with a character in the range A-Z followed by a string that constitutes a positive integer
    Dim sA1 As String
    Dim sNum As String
    Dim isOK As Boolean = True

    ' Uppercases the priority string and splits it into its first character and a number from the
    ' rest; on success it also rewrites the string in normal form through SetA1. Examples: "b7"
    ' gives B and 7 and stores "B07"; "A" gives A and -1 and stores "A"; "AX" and "B150" fail; "7"
    ' fails but still reports letter "" and number 7. A blank value returns True with letter ""
    ' and number -1.
    letter = ""
    number = -1
    sA1 = m_taskProps.A1
    If (StringLib.IsNotBlank(sA1)) Then
      sA1 = sA1.ToUpper()
      letter = Left(sA1, 1)
      If (Asc(letter) < 65 Or Asc(letter) > 90) Then
        isOK = False
        If (IsNumeric(sA1)) Then
          letter = ""
          If Not Integer.TryParse(sA1, number) Then number = -1
        End If
      Else
        If (Len(sA1) >= 2) Then
          sNum = Trim(Mid(sA1, 2))
          If (Len(sNum) > 0 And Not IsNumeric(sNum)) Then
            isOK = False
          Else
            If Not Integer.TryParse(sNum, number) Then number = -1
            If (number < 0 Or number > 99) Then
              isOK = False
            End If
          End If
        End If
      End If
      If isOK Then
        SetA1(letter, number)
      End If
    End If
    Return isOK
  End Function
  '====================================================================================================
  Public Sub Process99Change()
    Dim char1 As String
    Dim num99 As Integer

    ' Rebuilds the priority string from its current letter and the number field, discarding the
    ' number SplitA1 reports. Example: "B07" with the number field set to 12 gives "B12".
    char1 = ""
    SplitA1(char1, num99)
    num99 = m_taskProps.A99
    SetA1(char1, num99)
    Return
  End Sub
  '====================================================================================================
  Public Sub ProcessABCChange()
    Dim char1 As String
    Dim digit9 As Integer
    Dim char1Str As String

    ' Uppercases the letter field, writes it back, and rebuilds the priority string from it and
    ' whatever number SplitA1 reports, where -1 leaves the letter alone. Example: letter "c" with
    ' "B12" gives letter "C" and "C12".
    char1 = ""
    SplitA1(char1, digit9)
    char1Str = m_taskProps.ABC.ToUpper()
    m_taskProps.SetABC(char1Str, SetUDFcaller.SetUDF_75)
    SetA1(char1Str, digit9)

    Return
  End Sub
  '====================================================================================================
  Public Function SyncImportanceAndA1() As Boolean
    ' Sync is on when syncPriA1 is set or the FCinstalled add-in is present; the answer is
    ' computed once and cached.
    If (m_syncImportanceAndA1 < 0) Then
      If (TalnenoSetting.syncPriA1 OrElse FCinstalled()) Then
        m_syncImportanceAndA1 = 1
      Else
        m_syncImportanceAndA1 = 0
      End If
    End If
    Return (m_syncImportanceAndA1 = 1)
  End Function
  '====================================================================================================
  Public Sub ProcessA1Change()
    Dim char1 As String
    Dim digit9 As Integer
    Dim impVal As Integer

    char1 = ""
    ' Only a well-formed value is passed on. Letters A, B and C map to Importance 2, 1 and 0
    ' (High, Normal and Low in OlImportance) through 2 - (Asc - 65), e.g. B gives 2 - 1 = 1. The
    ' letter and number fields are then written, with a missing number stored as 0, so "C" gives
    ' letter C and number 0.
    If (SplitA1(char1, digit9)) Then
      If (SyncImportanceAndA1() AndAlso (char1 = "A" Or char1 = "B" Or char1 = "C")) Then
        impVal = 2 - (Asc(char1) - 65)
        If (m_task.Importance <> impVal) Then
          m_task.Importance = impVal
        End If
      End If
      If (Len(char1) > 0) Then
        If (digit9 < 0) Then digit9 = 0
        'These can be set to the normalized string.
        m_taskProps.SetABC(char1, SetUDFcaller.SetUDF_72)
        m_taskProps.Set99(digit9, SetUDFcaller.SetUDF_74)
      End If
    End If
  End Sub
  '====================================================================================================
  Public Function ValidateA1() As Boolean
    Dim char1 As String
    Dim digit9 As Integer
    Dim isOK As Boolean = True

    char1 = ""

    ' Only do the check if the string was changed, so it's not done
    ' on the second iteration.
    If (m_origA1 <> m_taskProps.A1) AndAlso (Not SplitA1(char1, digit9)) Then
      ' Returning False makes m_task_Write cancel the save, so the user can correct the value
      ' before saving again.
      MsgBox("Please check the value you have entered for 'Priority (A1)'. This must start with a letter, A-Z, optionally followed by a number in the range 0 to 99. For example, A05, B52, P45 etc", MessageBoxButtons.OK, MessageBoxIcon.Warning)
      isOK = False
    End If

    Return isOK
  End Function
  '====================================================================================================
  Public Sub ProcessImportanceChange()
    Dim char1 As String
    Dim digit9 As Integer
    Dim sA1 As String

    ' The reverse of ProcessA1Change: Importance 2, 1 and 0 give A, B and C through Chr(2 -
    ' Importance + 65), and the number is kept. It applies only when the current letter is A, B, C
    ' or empty, so a letter such as P is never overwritten. Example: Importance 0 with "A05" gives
    ' "C05". m_task_Write also calls it after each save.
    If (SyncImportanceAndA1()) Then
      char1 = ""
      If (SplitA1(char1, digit9)) Then
        If (char1 = "A" Or char1 = "B" Or char1 = "C" Or char1 = "") Then
          sA1 = Chr(2 - m_task.Importance + 65)
          SetA1(sA1, digit9)
        End If
      End If
    End If
  End Sub
  '====================================================================================================
  Private Function TaskOpenInFormRegion() As Boolean
    Dim seqID As String
    Dim saveSeqID As String
    Dim savedEntryID As String
    Dim isInList As Boolean = False

    ' Looks the task up in the global form-region list, by EntryID once it is saved and by
    ' sequence ID before that. An unsaved task without a sequence ID is given a new one for the
    ' lookup, and the ID is blanked again afterwards so the lookup leaves none behind; an existing
    ' ID is kept.
    savedEntryID = m_task.EntryID
    If (String.IsNullOrEmpty(savedEntryID)) Then
      seqID = Me.m_taskProps.SeqID
      saveSeqID = seqID
      If (StringLib.IsBlank(saveSeqID)) Then
        saveSeqID = OutlookLib.NewSequenceID(m_task)

        'Make sure that if there is already a saveSeqID, it is not replaced
        Me.m_taskProps.SetSeqID(saveSeqID, SetUDFcaller.SetUDF_7)
      End If
      isInList = GlobalLists.g_openFormRegionList.TaskInList(OpenFormRegionList.FindByIDType.USE_SEQ_ID, saveSeqID)

      If (StringLib.IsBlank(seqID)) Then
        Me.m_taskProps.SetSeqID("", SetUDFcaller.SetUDF_8)
      End If
    Else
      isInList = GlobalLists.g_openFormRegionList.TaskInList(OpenFormRegionList.FindByIDType.USE_ENTRY_ID, savedEntryID)
    End If

    Return isInList
  End Function
  '====================================================================================================
  Private Sub m_task_PropertyChange(ByVal Name As String) Handles m_task.PropertyChange
    Dim recalc As Boolean
    Dim totWk As Integer

    If (m_skipOccurrenceDetected) Then
      Return
    End If

    DB.DBX.debugOutln("OpenTask::PropertyChange entry:       " & Name)
    recalc = False
    ' Dispatches on the standard property name; changes to work, percent complete or status end in
    ' SetWorkRemaining through recalc.
    Select Case Name
      Case "TotalWork"
        recalc = True
        totWk = m_task.TotalWork
        ' A non-zero TotalWork is remembered as the previous value that the constructor restores
        ' on a recurring task. Zero is remembered only when the task is open in an inspector and
        ' ignored.
        If (totWk <> 0) Then
          m_taskProps.SetPrevTotalWork(totWk, SetUDFcaller.SetUDF_16)
        ElseIf (Me.TaskIsOpenInInspector(m_task.EntryID) = OpenTask.InspOpenResult.IsOpen) AndAlso m_taskProps.IgnoreTask Then
          m_taskProps.SetPrevTotalWork(totWk, SetUDFcaller.SetUDF_17)
        End If
        ' This runs the first time TotalWork rises from 0 since construction or the last save: the
        ' task stops being ignored, TI_IGNORE_DONE is recorded and m_ignoreUnset is stamped. If
        ' the constructor restored TotalWork within the last second, this change is that restore,
        ' so Ignore Task is left alone and m_TotalWorkRestored stays set.
        If (m_task.TotalWork > 0 And m_origTotalWork = 0) Then
          ' Disable TotalWork change because we have just set it in write event
          m_origTotalWork = 1
          If (m_TotalWorkRestored <> InvalidDateValue And (Now - m_TotalWorkRestored).TotalSeconds <= 1) Then
            Exit Select
          End If
          m_ignoreUnset = Now()
          m_taskProps.SetIgnoreTask(False, SetUDFcaller.SetUDF_18)
          m_taskProps.SetTaskInit(TalnenoTask.TASK_INIT.TI_IGNORE_DONE, SetUDFcaller.SetUDF_89)
          m_TotalWorkRestored = InvalidDateValue
        End If
      Case "ActualWork"
        recalc = True
        SetStatusReActuals()
        CheckCompletedCTE()
      Case "PercentComplete"
        ' A recurring task whose due date was moved past its original and whose percent complete
        ' drops to 0 is treated as a skipped occurrence, after which the handlers stop. Otherwise
        ' the change triggers recalculation and the calendar-entry check.
        If (m_DueDateAdvanced And m_task.IsRecurring And m_task.PercentComplete = 0) Then
          m_skipOccurrenceDetected = True
        Else
          recalc = True
          CheckCompletedCTE()
        End If
      Case "ReminderSet"
        ProcessOutlookReminderChange()
      Case "ReminderTime"
        ProcessOutlookReminderChange()
      Case "StartDate"
        ProcessStartDateChange()
      Case "DueDate"
        ' Only a later due date marks it as advanced; moving it earlier leaves the flag unchanged.
        If (DateTime.Compare(m_task.DueDate, m_originalDue) > 0) Then
          m_DueDateAdvanced = True
        End If
        ProcessDueDateChange()
      Case "Status"
        ProcessStatusChange()
        recalc = True
      Case "Importance"
        ProcessImportanceChange()
      Case "Categories"
        ' Categories may select working hours, and with copyCatsToProject above 0 the project
        ' field is overwritten with the whole category string.
        SetWorkingHours(False)
        If TalnenoSetting.copyCatsToProject > 0 Then
          ' copying categories to project
          m_taskProps.SetProject(m_task.Categories, SetUDFcaller.SetUDF_70)
        End If
      Case Else
    End Select

    If (recalc) Then
      SetWorkRemaining()
    End If
    DB.DBX.debugOutln("OpenTask::PropertyChange exit:        " & Name)
  End Sub
  '====================================================================================================
  Private Sub m_task_CustomPropertyChange(ByVal Name As String) Handles m_task.CustomPropertyChange
    If (m_skipOccurrenceDetected) Then
      Return
    End If

    ' While user-defined fields are being added to a new task, their change events are ignored
    ' globally.
    If (GlobalLists.g_addingUDFsToNewTask) Then
      DB.DBX.debugOutln("CustomPropertyChange ignoring: " & Name)
      Exit Sub
    End If
    DB.DBX.debugOutln("OpenTask::CustomPropertyChange entry: " & Name)
    Select Case Name
      ' An edit to either remaining-work field is overwritten by the value computed from total
      ' work, actual work and percent complete.
      Case "Work Remaining"
        SetWorkRemaining()
      Case "Hours Remaining"
        SetWorkRemaining()
      Case "Remind"
        ProcessTalnenoReminderChange()
      Case "Constraint"
        ProcessConstraintChange()
      Case "Constraint Date"
        ProcessConstraintDateChange()
      Case "Ignore Task"
        ' Sets Ignore Task back to False only while the task is ignored, m_ignoreUnset is stamped
        ' and Now minus that stamp is at most zero seconds; the stamp is then cleared, so this
        ' happens once.
        If (m_ignoreUnset <> InvalidDateValue And m_taskProps.IgnoreTask And (Now - m_ignoreUnset).TotalSeconds <= 0) Then
          m_ignoreUnset = InvalidDateValue
          Me.m_taskProps.SetIgnoreTask(False, SetUDFcaller.SetUDF_15)
        End If
      Case "A1"
        ProcessA1Change()
      Case "ABC"
        ProcessABCChange()
      Case "@99"
        Process99Change()
      Case "Project"
        SetWorkingHours(False)
      Case Else
    End Select
    DB.DBX.debugOutln("OpenTask::CustomPropertyChange exit:  " & Name)
  End Sub
  '====================================================================================================
  Public Sub UnknownProgressRelatedChange()
    DB.DBX.debugOutln("OpenTask::UnknownProgressRelatedChange entry")
    ' For progress changes reported without a property name. DoEvents first lets pending window
    ' messages be processed. Status, actuals, the calendar-entry check and remaining work are then
    ' recomputed in that order, so the status rules see the latest ActualWork before remaining
    ' work is derived.
    System.Windows.Forms.Application.DoEvents()
    ProcessStatusChange()
    SetStatusReActuals()
    CheckCompletedCTE()
    SetWorkRemaining()
    DB.DBX.debugOutln("OpenTask::UnknownProgressRelatedChange exit")
  End Sub
  '====================================================================================================
  Private Function MergeDateTime(ByVal dateValue As DateTime, ByVal timeValue As DateTime) As DateTime
    ' Keeps the date of dateValue and takes the hour and minute from timeValue, dropping seconds.
    ' Example: 5 Mar 09:00 with a time of 14:30:45 gives 5 Mar 14:30, and an unset time gives
    ' midnight.
    dateValue = dateValue.Date
    If OutlookLib.DateIsSet(timeValue) Then
      dateValue = dateValue.AddHours(timeValue.Hour)
      dateValue = dateValue.AddMinutes(timeValue.Minute)
    End If
    Return dateValue
  End Function
  '====================================================================================================
  Private Sub m_task_Write(ByRef Cancel As Boolean) Handles m_task.Write
    Dim conType As OutlookLib.TASK_CONSTRAINT
    Dim isRecurring As Boolean
    Dim origIgnoreTask As Boolean
    Dim saveIsOK As Boolean
    Dim conDate As DateTime
    Dim workTo As DateTime
    Dim currCon As String
    Dim cause As String
    Dim isInFormRegion As Boolean
    Dim maxTimeMsg As String


    ' Runs before Outlook writes the item, and setting Cancel to True stops the save. Checks run
    ' in order, each only while saveIsOK is still True: constraint dates, max time against minimum
    ' split, categories, then the priority string. Ignored tasks skip the constraint, max-time and
    ' priority checks but not the category check.
    If (m_skipOccurrenceDetected) Then
      Return
    End If

    DB.DBX.debugOutln("OpenTask::m_task_Write entry: " & SafeSubject())
    cause = ""
    saveIsOK = True
    conType = OutlookLib.CurrentConstraint(m_taskProps, False)
    isRecurring = m_task.IsRecurring
    origIgnoreTask = m_taskProps.IgnoreTask
    ' With no constraint, or on a recurring task, all constraint and work-to dates and times are
    ' cleared instead of validated.
    If (conType = OutlookLib.TASK_CONSTRAINT.NO_CONSTRAINT Or isRecurring) Then
      'Set SetUDF methods to effect change
      'this assures that no rogue scheduler code will modify ConstraintDate and ConstraintTime
      m_taskProps.ClearConstraintDate(SetUDFcaller.SetUDF_9)
      m_taskProps.ClearConstraintTime(SetUDFcaller.SetUDF_10)
      m_taskProps.SetWorkTo(InvalidDateValue, SetUDFcaller.SetUDF_11)
      m_taskProps.SetWorkToTime(InvalidDateValue, SetUDFcaller.SetUDF_12)
      If Not isRecurring Then
        m_taskProps.ClearConstraintTime(SetUDFcaller.SetUDF_13)
      End If
    Else
      If (Not origIgnoreTask) Then
        ' Work between needs both its From and To dates set and in range, and other constraints
        ' need the constraint date set and in range. The first failing rule supplies the message,
        ' with <ConType> replaced by the raw constraint text.
        If (conType = OutlookLib.TASK_CONSTRAINT.INVALID_CONSTRAINT) Then
          cause = "The scheduling constraint ""<ConType>"" is not recognized.\nPlease enter one of the following supported constraints:\n - Start on\n - Start on or after\n - Finish on\n - Finish on or before\n - Work between"
        Else
          conDate = m_taskProps.ConstraintDate
          If (conType = OutlookLib.TASK_CONSTRAINT.WORK_BETWEEN) Then
            workTo = m_taskProps.WorkTo
            If (Not OutlookLib.DateIsSet(conDate)) Then
              cause = "Please enter a valid 'From' date for the Work Between constraint."
            ElseIf (Not OutlookLib.DateIsSet(workTo)) Then
              cause = "Please enter a valid 'To' date for the Work Between constraint."
            ElseIf (Not OutlookLib.DateInRange(conDate)) Then
              cause = "Please correct the Work Between 'From' date. Only dates in the range 1/1/1901 to 31/12/2099 are supported."
            ElseIf (Not OutlookLib.DateInRange(workTo)) Then
              cause = "Please correct the Work Between 'To' date. Only dates in the range 1/1/1901 to 31/12/2099 are supported."
            End If
          Else
            If (Not OutlookLib.DateIsSet(conDate)) Then
              cause = "Please enter a valid Constraint Date for the ""<ConType>"" constraint."
            ElseIf (Not OutlookLib.DateInRange(conDate)) Then
              cause = "Please correct the ""<ConType>"" date. Only dates in the range 1/1/1901 to 31/12/2099 are supported."
            End If
          End If
        End If
          If (Len(cause) > 0) Then
            currCon = m_taskProps.Constraint()
            cause = cause & vbNewLine & "Task """ & SafeSubject() & """."
            MsgBox(Replace(cause, "<ConType>", currCon), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            saveIsOK = False
          Else
            ' On success the separate time field is folded into the constraint date, e.g. a date
            ' of 5 Mar and a time of 14:30 give 5 Mar 14:30; for work between, the To date gets
            ' its time the same way.
            m_taskProps.SetConstraintDate(MergeDateTime(conDate, m_taskProps.ConstraintTime), SetUDFcaller.SetUDF_81)

            If (conType = OutlookLib.TASK_CONSTRAINT.WORK_BETWEEN) Then
              m_taskProps.SetWorkTo(MergeDateTime(workTo, m_taskProps.WorkToTime), SetUDFcaller.SetUDF_82)
            End If
          End If
      End If
    End If
    ' ====================================================================================
    ' Bug 408 - (beta 2.8.0 item)
    'Check max time per day and week against minimum split.
    If (Not origIgnoreTask) Then
      If (saveIsOK AndAlso m_taskProps.MaxTimePerDay > 0) Then
        maxTimeMsg = ""
        ' Example: MaxTimePerDay 30 with MinSplit 60 refuses the save. The weekly limit is
        ' compared only when it is above 0.
        If (m_taskProps.MaxTimePerDay < m_taskProps.MinSplit) Then
          maxTimeMsg = "Task ""<subj>"": Max time per day must be greater than or equal to Minimum split."
        ElseIf (m_taskProps.MaxTimePerWeek > 0 AndAlso m_taskProps.MaxTimePerWeek < m_taskProps.MinSplit) Then
          maxTimeMsg = "Task ""<subj>"": Max time per week must be greater than or equal to Minimum split."
        End If
        If StringLib.IsNotNullOrEmpty(maxTimeMsg) Then
          MsgBox(maxTimeMsg.Replace("<subj>", SafeSubject()), MessageBoxButtons.OK, MessageBoxIcon.Error)
          saveIsOK = False
        End If
      End If
    End If
    ' ====================================================================================

    If (saveIsOK) Then
      saveIsOK = CategoryIsOK()
    End If

    ' Bug 596. This requirement isn't needed for an ignored task anyway.
    If (saveIsOK And Not origIgnoreTask) Then
      saveIsOK = ValidateA1()
    End If

    If (saveIsOK) Then
      ' If the user ticked the reminder checkbox and it is just saved but the reminder isn't set in Outlook, this prevents the traditional outlook reminder alert.
      m_UserCheckedReminder = False

      ' Check reminder alert iteration
      isInFormRegion = TaskOpenInFormRegion()
      If (Not isInFormRegion) Then
        ' A task that had both a constraint and a sequence ID when last saved, and now has no
        ' constraint or no sequence ID, has its sequence cleared across the folder; any failure
        ' there cancels the save.
        If (StringLib.IsNotBlank(m_origConstraint) AndAlso StringLib.IsNotBlank(m_thisSeqID)) Then
          If (conType = OutlookLib.TASK_CONSTRAINT.NO_CONSTRAINT Or StringLib.IsBlank(m_taskProps.SeqID)) Then
            ' Bug 387 - the base recur base doesn't hold the constraint date/time and so copyConstraints doesn't put them in the recur occurrences
            saveIsOK = ClearSequence()
          End If
        End If

        If (saveIsOK) Then
          ' ========================================================================
          If (Left(m_taskID, 1) = "*") Then
            m_inconsistentID = True
          End If
          ' ========================================================================

          ' Bug 392 - Do not do any more event suppression so that all property change events are processed
          m_origCategories = m_task.Categories
          m_origConstraint = OutlookLib.GetRawConstraint(m_taskProps)
          m_thisSeqID = Me.m_taskProps.SeqID
          m_origTotalWork = m_task.TotalWork
          m_origA1 = m_taskProps.A1
          ProcessImportanceChange()
          m_skipOccurrenceDetected = False
          m_originalDue = m_task.DueDate
          m_DueDateAdvanced = False
        End If
      End If
    End If
    Cancel = Not saveIsOK

    DB.DBX.debugOutln("OpenTask::m_task_Write exit")
  End Sub
  '====================================================================================================
  Private Function TaskIsOpenInInspector(ByRef taskID As String) As InspOpenResult
    ' Scans every open inspector holding a task and compares EntryIDs case-insensitively, counting
    ' the tasks that have no EntryID. When taskID itself is empty, that count decides: none gives
    ' IsNotOpen and trips an assertion, exactly one is taken to be this task (IsOpen), and more
    ' than one gives IsUnknown.
    Dim inspItem As Outlook.Inspector
    Dim inspectors As Outlook.Inspectors
    Dim taskItem As Outlook.TaskItem
    Dim entryID As String
    Dim countNew As Integer
    Dim app As Outlook.Application

    TaskIsOpenInInspector = InspOpenResult.IsNotOpen
    app = m_task.Application
    inspectors = app.Inspectors
    countNew = 0
    For Each inspItem In inspectors
      taskItem = TryCast(inspItem.CurrentItem, Outlook.TaskItem)
      If (taskItem IsNot Nothing) Then
        entryID = taskItem.EntryID
        If (String.IsNullOrEmpty(entryID)) Then
          countNew = countNew + 1
        ElseIf (String.Compare(taskID, entryID, True) = 0) Then
          TaskIsOpenInInspector = InspOpenResult.IsOpen
          Exit For
        End If
      End If
    Next
    If (String.IsNullOrEmpty(taskID) And TaskIsOpenInInspector = InspOpenResult.IsNotOpen) Then
      'we cannot find an EntyID so this is probably a new item
      Select Case countNew
        Case 0
          TaskIsOpenInInspector = InspOpenResult.IsNotOpen
          Assert.Unreachable(Assert.AssertIDs.ASSERT_706)

        Case 1
          TaskIsOpenInInspector = InspOpenResult.IsOpen

        Case Else
          TaskIsOpenInInspector = InspOpenResult.IsUnknown
      End Select
    End If
    Return TaskIsOpenInInspector
  End Function
  '====================================================================================================
End Class
