' Runs the task region's form code. It binds the controls of the imported layout to fields, and
' when the region is showing it wraps the task in a TalnenoTask. It then fills the project,
' working-hours and constraint lists from settings, and sets which controls are enabled or
' visible. The task's PropertyChange and CustomPropertyChange events keep the duration legends,
' top comment and constraint controls in step with edits. On each save, the Write handler copies
' the task list's selections onto the listed tasks as a shared sequence ID. m_task, m_taskProps,
' m_thisSeqID, m_origConstraint and the two selection flags are shared by all these paths, and
' every handler relies on the fields that InitializeControls fills.
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Tools.Outlook
Imports Microsoft.Vbe.Interop

Partial Public Class Talneno_Form_Region
    Inherits Microsoft.Office.Tools.Outlook.ImportedFormRegionBase


    ''' <summary>
    ''' These fields are declared WithEvents so that the Handles clauses below bind to them. Each
    ''' one is filled by name in InitializeControls.
    ''' </summary>
    Private WithEvents fmTxtSchedStart As Microsoft.Office.Interop.Outlook.OlkTextBox
    Private WithEvents lblSchedStart As Microsoft.Office.Interop.Outlook.OlkLabel
    Private WithEvents fmTxtSchedEnd As Microsoft.Office.Interop.Outlook.OlkTextBox
    Private WithEvents lblSchedEnd As Microsoft.Office.Interop.Outlook.OlkLabel
    Private WithEvents fmTxtTotalWork As Microsoft.Office.Interop.Outlook.OlkTextBox
    Private WithEvents lblTotalWork As Microsoft.Office.Interop.Outlook.OlkLabel
    Private WithEvents fmLabelTW As Microsoft.Office.Interop.Outlook.OlkLabel
    Private WithEvents fmHelpBtn As Microsoft.Vbe.Interop.Forms.Image

    Private WithEvents lblActualStart As Microsoft.Office.Interop.Outlook.OlkLabel
    Private WithEvents fmCboStatus As Microsoft.Office.Interop.Outlook.OlkComboBox
    Private WithEvents lblStatus As Microsoft.Office.Interop.Outlook.OlkLabel
    Private WithEvents fmTxtActualWork As Microsoft.Office.Interop.Outlook.OlkTextBox
    Private WithEvents lblActualWork As Microsoft.Office.Interop.Outlook.OlkLabel
    Private WithEvents fmLabelAW As Microsoft.Office.Interop.Outlook.OlkLabel
    Private WithEvents lblPC As Microsoft.Office.Interop.Outlook.OlkLabel
    Private WithEvents fmCboPcComplete As Microsoft.Office.Interop.Outlook.OlkComboBox
    Private WithEvents fmTxtWorkRem As Microsoft.Office.Interop.Outlook.OlkTextBox
    Private WithEvents lblWorkRem As Microsoft.Office.Interop.Outlook.OlkLabel
    Private WithEvents fmChkReminder As Microsoft.Office.Interop.Outlook.OlkCheckBox
    Private WithEvents lblWkTimeComment As Microsoft.Office.Interop.Outlook.OlkLabel
    Private WithEvents fmCboRemindMinutes As Microsoft.Office.Interop.Outlook.OlkComboBox
    Private WithEvents fmChkIgnore As Microsoft.Office.Interop.Outlook.OlkCheckBox
    Private WithEvents lblProj As Microsoft.Office.Interop.Outlook.OlkLabel
    Private WithEvents fmCboProject As Microsoft.Office.Interop.Outlook.OlkComboBox
    Private WithEvents fmLabel_WkHrs As Microsoft.Office.Interop.Outlook.OlkLabel
    Private WithEvents fmCboWkingHours As Microsoft.Office.Interop.Outlook.OlkComboBox
    Private WithEvents fmTxtMinSplit As Microsoft.Office.Interop.Outlook.OlkTextBox
    Private WithEvents lblMinSplit As Microsoft.Office.Interop.Outlook.OlkLabel
    Private WithEvents fmTxtA1 As Microsoft.Office.Interop.Outlook.OlkTextBox
    Private WithEvents lblA1 As Microsoft.Office.Interop.Outlook.OlkLabel
    Private WithEvents olkLabelShould As Microsoft.Office.Interop.Outlook.OlkLabel
    Private WithEvents fmCboConstraint As Microsoft.Office.Interop.Outlook.OlkComboBox
    Private WithEvents fmChkShowProject As Microsoft.Office.Interop.Outlook.OlkCheckBox

    Private WithEvents fmLstTasks As Microsoft.Office.Interop.Outlook.OlkListBox

    Private WithEvents fmTxtComment As Microsoft.Office.Interop.Outlook.OlkLabel

    Private WithEvents fmActualStartDateDTP As Microsoft.Office.Interop.Outlook.OlkDateControl

    Private WithEvents fmConstraintDateDTP As Microsoft.Office.Interop.Outlook.OlkDateControl
    Private WithEvents actualStartTP As Microsoft.Office.Interop.Outlook.OlkTimeControl

    Private WithEvents fmChkSelectTasks As Microsoft.Office.Interop.Outlook.OlkCheckBox
    Private WithEvents lstDebug As Microsoft.Office.Interop.Outlook.OlkListBox
    Private WithEvents fmTxtConTime As Microsoft.Office.Interop.Outlook.OlkTimeControl
    Private WithEvents fmLabelWR As Microsoft.Office.Interop.Outlook.OlkLabel
    Private WithEvents fmTxtMaxHrs As Microsoft.Office.Interop.Outlook.OlkTextBox
    Private WithEvents labelMxHrs As Microsoft.Office.Interop.Outlook.OlkLabel
    Private WithEvents fmCboShowAs As Microsoft.Office.Interop.Outlook.OlkComboBox
    Private WithEvents fmLabelAnd As Microsoft.Office.Interop.Outlook.OlkLabel
    Private WithEvents fmWorkToDate As Microsoft.Office.Interop.Outlook.OlkDateControl
    Private WithEvents fmWorkToTime As Microsoft.Office.Interop.Outlook.OlkTimeControl

    Private WithEvents fmTxtMaxWeek As Microsoft.Office.Interop.Outlook.OlkTextBox
    Private WithEvents labelMxWeek As Microsoft.Office.Interop.Outlook.OlkLabel
    Private WithEvents lblShowAs As Microsoft.Office.Interop.Outlook.OlkLabel
    Private WithEvents fmChkSplit As Microsoft.Office.Interop.Outlook.OlkCheckBox
    Private WithEvents olkFrameDatesAndDur As Microsoft.Office.Interop.Outlook.OlkFrameHeader
    Private WithEvents olkFrameProgress As Microsoft.Office.Interop.Outlook.OlkFrameHeader
    Private WithEvents olkFrameReminder As Microsoft.Office.Interop.Outlook.OlkFrameHeader
    Private WithEvents olkFrameHeader4 As Microsoft.Office.Interop.Outlook.OlkFrameHeader
    Private WithEvents olkFrameConstraint As Microsoft.Office.Interop.Outlook.OlkFrameHeader

    ' Control names in the Talneno41 layout.
    Private Const ctlTotalWork As String = "fmTxtTotalWork"
    Private Const ctlTotalWorkLabel As String = "fmLabelTW"
    Private Const ctlActualWork As String = "fmTxtActualWork"
    Private Const ctlActualWorkLabel As String = "fmLabelAW"
    Private Const ctlWorkRem As String = "fmTxtWorkRem"
    Private Const ctlWorkRemLabel As String = "fmLabelWR"
    Private Const ctlReminder As String = "fmChkReminder"
    Private Const ctlRemindMinutes As String = "fmCboRemindMinutes"
    Private Const ctlIgnoreTask As String = "fmChkIgnore"
    Private Const ctlWorkingHours As String = "fmCboWkingHours"
    Private Const ctlConType As String = "fmCboConstraint"
    Private Const ctlShowProj As String = "fmChkShowProject"
    Private Const ctlTaskList As String = "fmLstTasks"
    Private Const ctlConDate As String = "fmConstraintDateDTP"
    Private Const ctlSelectTasks As String = "fmChkSelectTasks"
    Private Const ctlConTime As String = "fmTxtConTime"
    Private Const ctlMaxTimePerDay As String = "fmTxtMaxHrs"
    Private Const ctlMaxTimePerWeek As String = "fmTxtMaxWeek"

    ''' <summary>
    ''' Subjects are single-line, so a tab never occurs in one. strSortFudge goes in front of the
    ''' subjects of tasks without a project while projects are shown; it sorts before letters and
    ''' digits, so those tasks come first.
    ''' </summary>
    Private Const taskListClmSep As String = vbTab
    Private Const strSortFudge As String = "_"
    ''' <summary>
    ''' A single double-quote character. Project names are stored wrapped in it, and any quote
    ''' inside a name is doubled.
    ''' </summary>
    Private Const chr34 As String = """"

    ''' <summary>
    ''' The wrapper for the shown task's custom properties. It is created when the region is showing
    ''' and destructed when it closes.
    ''' </summary>
    Private m_taskProps As TalnenoTask
    ''' <summary>
    ''' The region's form, kept as Object so that GetControl can look controls up by name through
    ''' Controls.Item, late bound.
    ''' </summary>
    Private m_form As Object
    Private m_Outlook As Microsoft.Office.Interop.Outlook.Application
    ''' <summary>
    ''' The MAPI namespace that TaskFromID uses to reopen listed tasks by entry ID.
    ''' </summary>
    Private m_MAPI As Microsoft.Office.Interop.Outlook.NameSpace
    ''' <summary>
    ''' The task's raw constraint as it was at load or at the last write. UpdateTaskSequence uses
    ''' its blankness to decide whether to create a new sequence ID and whether to clear this task's
    ''' ID.
    ''' </summary>
    Private m_origConstraint As String
    ''' <summary>
    ''' This task's sequence ID. Listed tasks that carry the same non-blank value are preselected,
    ''' and a save copies it onto newly selected tasks.
    ''' </summary>
    Private m_thisSeqID As String
    Private m_showProject As Boolean
    Private m_selectTasks As Boolean
    ''' <summary>
    ''' Holds ";"-joined names of controls whose lookup failure has already been reported, so
    ''' GetControl shows the message only once per name.
    ''' </summary>
    Private m_errorMsgDone As String
    ''' <summary>
    ''' A comma list of quoted project names, each followed by the field 3. The names sit at even
    ''' positions, which is the layout popComboPair reads.
    ''' </summary>
    Private m_projects As String
    ' Set while m_task_Write saves the task, so the Write that this save raises returns at once.
    Private m_savingInWrite As Boolean

    Public Sub New(ByVal formRegion As Microsoft.Office.Interop.Outlook.FormRegion)
        MyBase.New(Globals.Factory, formRegion)
        m_errorMsgDone = ""
    End Sub
    ''' <summary>
    ''' Binds each field to the layout control with the same name. The ctl constants are reused here
    ''' so that GetControl lookups elsewhere reach the same controls. A name missing from the layout
    ''' leaves its field Nothing.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Protected Overrides Sub InitializeControls()
        Me.olkFrameDatesAndDur = CType(GetFormRegionControl("OlkFrameDatesAndDur"), Microsoft.Office.Interop.Outlook.OlkFrameHeader)
        Me.fmTxtSchedStart = CType(GetFormRegionControl("fmTxtSchedStart"), Microsoft.Office.Interop.Outlook.OlkTextBox)
        Me.lblSchedStart = CType(GetFormRegionControl("lblSchedStart"), Microsoft.Office.Interop.Outlook.OlkLabel)
        Me.fmTxtSchedEnd = CType(GetFormRegionControl("fmTxtSchedEnd"), Microsoft.Office.Interop.Outlook.OlkTextBox)
        Me.lblSchedEnd = CType(GetFormRegionControl("lblSchedEnd"), Microsoft.Office.Interop.Outlook.OlkLabel)
        Me.fmTxtTotalWork = CType(GetFormRegionControl(ctlTotalWork), Microsoft.Office.Interop.Outlook.OlkTextBox)
        Me.lblTotalWork = CType(GetFormRegionControl("lblTotalWork"), Microsoft.Office.Interop.Outlook.OlkLabel)
        Me.fmLabelTW = CType(GetFormRegionControl(ctlTotalWorkLabel), Microsoft.Office.Interop.Outlook.OlkLabel)
        Me.olkFrameProgress = CType(GetFormRegionControl("OlkFrameProgress"), Microsoft.Office.Interop.Outlook.OlkFrameHeader)
        Me.fmHelpBtn = CType(GetFormRegionControl("fmHelpBtn"), Microsoft.Vbe.Interop.Forms.Image)
        Me.lblActualStart = CType(GetFormRegionControl("lblActualStart"), Microsoft.Office.Interop.Outlook.OlkLabel)
        Me.fmCboStatus = CType(GetFormRegionControl("fmCboStatus"), Microsoft.Office.Interop.Outlook.OlkComboBox)
        Me.lblStatus = CType(GetFormRegionControl("lblStatus"), Microsoft.Office.Interop.Outlook.OlkLabel)
        Me.fmTxtActualWork = CType(GetFormRegionControl(ctlActualWork), Microsoft.Office.Interop.Outlook.OlkTextBox)
        Me.lblActualWork = CType(GetFormRegionControl("lblActualWork"), Microsoft.Office.Interop.Outlook.OlkLabel)
        Me.fmLabelAW = CType(GetFormRegionControl(ctlActualWorkLabel), Microsoft.Office.Interop.Outlook.OlkLabel)
        Me.lblPC = CType(GetFormRegionControl("lblPC"), Microsoft.Office.Interop.Outlook.OlkLabel)
        Me.fmCboPcComplete = CType(GetFormRegionControl("fmCboPcComplete"), Microsoft.Office.Interop.Outlook.OlkComboBox)
        Me.fmTxtWorkRem = CType(GetFormRegionControl(ctlWorkRem), Microsoft.Office.Interop.Outlook.OlkTextBox)
        Me.lblWorkRem = CType(GetFormRegionControl("lblWorkRem"), Microsoft.Office.Interop.Outlook.OlkLabel)
        Me.olkFrameReminder = CType(GetFormRegionControl("OlkFrameReminder"), Microsoft.Office.Interop.Outlook.OlkFrameHeader)
        Me.fmChkReminder = CType(GetFormRegionControl(ctlReminder), Microsoft.Office.Interop.Outlook.OlkCheckBox)
        Me.lblWkTimeComment = CType(GetFormRegionControl("lblWkTimeComment"), Microsoft.Office.Interop.Outlook.OlkLabel)
        Me.fmCboRemindMinutes = CType(GetFormRegionControl(ctlRemindMinutes), Microsoft.Office.Interop.Outlook.OlkComboBox)
        Me.olkFrameHeader4 = CType(GetFormRegionControl("OlkFrameHeader4"), Microsoft.Office.Interop.Outlook.OlkFrameHeader)
        Me.fmChkIgnore = CType(GetFormRegionControl(ctlIgnoreTask), Microsoft.Office.Interop.Outlook.OlkCheckBox)
        Me.lblProj = CType(GetFormRegionControl("lblProj"), Microsoft.Office.Interop.Outlook.OlkLabel)
        Me.fmCboProject = CType(GetFormRegionControl("fmCboProject"), Microsoft.Office.Interop.Outlook.OlkComboBox)
        Me.fmLabel_WkHrs = CType(GetFormRegionControl("fmLabel_WkHrs"), Microsoft.Office.Interop.Outlook.OlkLabel)
        Me.fmCboWkingHours = CType(GetFormRegionControl(ctlWorkingHours), Microsoft.Office.Interop.Outlook.OlkComboBox)
        Me.fmTxtMinSplit = CType(GetFormRegionControl("fmTxtMinSplit"), Microsoft.Office.Interop.Outlook.OlkTextBox)
        Me.lblMinSplit = CType(GetFormRegionControl("lblMinSplit"), Microsoft.Office.Interop.Outlook.OlkLabel)
        Me.fmTxtA1 = CType(GetFormRegionControl("fmTxtA1"), Microsoft.Office.Interop.Outlook.OlkTextBox)
        Me.lblA1 = CType(GetFormRegionControl("lblA1"), Microsoft.Office.Interop.Outlook.OlkLabel)
        Me.olkFrameConstraint = CType(GetFormRegionControl("OlkFrameConstraint"), Microsoft.Office.Interop.Outlook.OlkFrameHeader)
        Me.olkLabelShould = CType(GetFormRegionControl("OlkLabelShould"), Microsoft.Office.Interop.Outlook.OlkLabel)
        Me.fmCboConstraint = CType(GetFormRegionControl(ctlConType), Microsoft.Office.Interop.Outlook.OlkComboBox)
        Me.fmChkShowProject = CType(GetFormRegionControl(ctlShowProj), Microsoft.Office.Interop.Outlook.OlkCheckBox)
        Me.fmLstTasks = CType(GetFormRegionControl(ctlTaskList), Microsoft.Office.Interop.Outlook.OlkListBox)
        Me.fmTxtComment = CType(GetFormRegionControl("fmTxtComment"), Microsoft.Office.Interop.Outlook.OlkLabel)
        Me.fmActualStartDateDTP = CType(GetFormRegionControl("fmActualStartDateDTP"), Microsoft.Office.Interop.Outlook.OlkDateControl)
        Me.fmConstraintDateDTP = CType(GetFormRegionControl(ctlConDate), Microsoft.Office.Interop.Outlook.OlkDateControl)
        Me.actualStartTP = CType(GetFormRegionControl("ActualStartTP"), Microsoft.Office.Interop.Outlook.OlkTimeControl)
        Me.fmChkSelectTasks = CType(GetFormRegionControl(ctlSelectTasks), Microsoft.Office.Interop.Outlook.OlkCheckBox)
        Me.lstDebug = CType(GetFormRegionControl("lstDebug"), Microsoft.Office.Interop.Outlook.OlkListBox)
        Me.fmTxtConTime = CType(GetFormRegionControl(ctlConTime), Microsoft.Office.Interop.Outlook.OlkTimeControl)
        Me.fmLabelWR = CType(GetFormRegionControl(ctlWorkRemLabel), Microsoft.Office.Interop.Outlook.OlkLabel)
        Me.fmTxtMaxHrs = CType(GetFormRegionControl(ctlMaxTimePerDay), Microsoft.Office.Interop.Outlook.OlkTextBox)
        Me.labelMxHrs = CType(GetFormRegionControl("labelMxHrs"), Microsoft.Office.Interop.Outlook.OlkLabel)
        Me.fmCboShowAs = CType(GetFormRegionControl("fmCboShowAs"), Microsoft.Office.Interop.Outlook.OlkComboBox)
        Me.fmLabelAnd = CType(GetFormRegionControl("fmLabelAnd"), Microsoft.Office.Interop.Outlook.OlkLabel)
        Me.fmWorkToDate = CType(GetFormRegionControl("fmWorkToDate"), Microsoft.Office.Interop.Outlook.OlkDateControl)
        Me.fmWorkToTime = CType(GetFormRegionControl("fmWorkToTime"), Microsoft.Office.Interop.Outlook.OlkTimeControl)
        Me.fmTxtMaxWeek = CType(GetFormRegionControl(ctlMaxTimePerWeek), Microsoft.Office.Interop.Outlook.OlkTextBox)
        Me.labelMxWeek = CType(GetFormRegionControl("labelMxWeek"), Microsoft.Office.Interop.Outlook.OlkLabel)
        Me.lblShowAs = CType(GetFormRegionControl("lblShowAs"), Microsoft.Office.Interop.Outlook.OlkLabel)
        Me.fmChkSplit = CType(GetFormRegionControl("fmChkSplit"), Microsoft.Office.Interop.Outlook.OlkCheckBox)
    End Sub

    ''' <summary>
    ''' Declared WithEvents so the Write, PropertyChange and CustomPropertyChange handlers below run
    ''' for the shown task. It is set when the region is showing and cleared when it closes.
    ''' </summary>
    Private WithEvents m_task As TaskItem

    '***************
    '*   Form load *
    '***************
    Private Sub Talneno_Form_Region_FormRegionShowing(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.FormRegionShowing

        DB.DBX.debugOutln("FormRegionShowing entry")
        Try
            ' Assigning the WithEvents field is what hooks the task's events from this point on.
            m_task = Me.OutlookItem

            m_taskProps = New TalnenoTask(m_task)
            DB.DBX.debugOutln("FormRegionShowing m_taskProps OK")

            Dim formRegion As Microsoft.Office.Interop.Outlook.FormRegion = Me.OutlookFormRegion
            m_form = formRegion.Form
            m_Outlook = formRegion.Application
            m_MAPI = m_Outlook.GetNamespace("MAPI")
            ' Captured at load so the first save can tell whether the task already had a
            ' constraint.
            m_origConstraint = GetRawConstraint(m_taskProps)

            m_thisSeqID = m_taskProps.SeqID

            m_showProject = False
            ' The show-project checkbox starts from the stored setting, and the click handler
            ' writes changes back to it.
            If TalnenoSetting.showProjects Then m_showProject = True
            Me.fmChkShowProject.Value = m_showProject

            ' Work remaining is only displayed here, and its legend follows the "Work Remaining"
            ' custom property.
            fmTxtWorkRem.Enabled = False

            PopulateProjects()

            PopulateWorkingHours()

            ' The leading comma makes the first entry blank. quotes is False, so a plain Split is
            ' used, and sort is False, so the entries keep this order.
            PopulateCombo(Me.fmCboConstraint, ",Start on,Start on or after,Finish on,Finish on or before,Work between", False, False)

            ' Without the Pro setting, the per-day and per-week limit boxes are hidden and their
            ' labels are blanked and made transparent, so nothing of them shows.
            If TalnenoSetting.TalnenoPro = False Then
                SetControlVisible(ctlMaxTimePerDay, False)
                SetControlVisible(ctlMaxTimePerWeek, False)
                Me.labelMxHrs.Caption = ""
                Me.labelMxWeek.Caption = ""
                Me.labelMxHrs.BackStyle = OlBackStyle.olBackStyleTransparent
                Me.labelMxWeek.BackStyle = OlBackStyle.olBackStyleTransparent
            End If

            ' SetFormState runs before SetConstraintState, which sets the constraint combo's
            ' enabled state again. PopulateTaskList comes last because, in OnlyIfSelections mode,
            ' it may tick Select tasks and rerun the constraint and comment setup.
            SetFormState()

            SetConstraintState(False)

            PopulateTaskList(POPULATE_LIST.OnlyIfSelections)

            ' Registers the task in the global list of open regions. The close handler removes it.
            g_openFormRegionList.Add(m_task)
        Catch ex As System.Exception
            ' Any failure is reported and the rest of the setup is skipped, leaving the region
            ' partly set up.
            MsgBoxEx("FormRegionShowing", "", ex)
        End Try
        DB.DBX.debugOutln("FormRegionShowing exit")

    End Sub
    '***************
    '*  Form close *
    '***************
    Private Sub Talneno_Form_Region_FormRegionClosed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.FormRegionClosed
        DB.DBX.debugOutln("FormRegionClosed entry")

        ' TryCast yields Nothing for a missing or non-task item, and in that case the list removal
        ' and project update are skipped.
        Dim task As TaskItem = TryCast(Me.OutlookItem, TaskItem)
        If task IsNot Nothing Then
            g_openFormRegionList.Remove(Me.OutlookItem)
            ' Adds this task's project to the stored list if it is new. This picks up a project
            ' that was entered while the region was open.
            UpdateProjects()
        End If

        If m_taskProps IsNot Nothing Then m_taskProps.Destruct(1)

        m_form = Nothing
        m_task = Nothing
        m_Outlook = Nothing
        ' The Outlook references were cleared just above, and a collection is forced so those
        ' objects can be reclaimed now.
        GC.Collect()

        DB.DBX.debugOutln("FormRegionClosed exit")

    End Sub


    '***************
    '*    Helpers  *
    '***************

    Private Sub fmHelpBtn_Click() Handles fmHelpBtn.Click
        ShowHelp("Task Form.htm")
    End Sub


    '************************
    '*  Sort an array       *
    '************************
    Private Sub bubbleSort(ByVal strArray() As String)
        Dim iLoop As Integer
        Dim iUpper As Integer
        Dim bSwapped As Boolean
        Dim sTemp As String

        ' The sort works in place on the caller's array, since arrays are references, and compares
        ' without regard to case. iUpper is -1 for an empty array, so the inner loop never runs.
        ' For example, {"b","A","c"} becomes {"A","b","c"} after one swapping pass, and the next
        ' pass makes no swaps and ends the loop.
        iUpper = UBound(strArray)

        ' Keep making passes through the array until you can perform
        ' a full pass with no swaps
        '
        Do

            bSwapped = False

            ' Loop once for each number in the array (less 1!)
            '
            For iLoop = iUpper To 1 Step -1

                ' Compare two consecutive numbers
                '
                If StrComp(strArray(iLoop - 1), strArray(iLoop), CompareMethod.Text) > 0 _
Then

                    ' If they are not in order then swap them around
                    '
                    sTemp = strArray(iLoop)
                    strArray(iLoop) = strArray(iLoop - 1)
                    strArray(iLoop - 1) = sTemp
                    bSwapped = True

                End If
            Next
        Loop Until bSwapped = False
    End Sub


    ''' <summary>
    ''' Looks a control up by its layout name and returns Nothing if the lookup fails or throws. The
    ''' first failure for a given name shows a message that includes any exception text.
    ''' </summary>
    Private Function GetControl(ByVal controlName As String) As OlkControl
        Dim result As Object = Nothing
        Dim errMsg As String = ""
        Try
            result = m_form.Controls.Item(controlName)
        Catch ex As System.Exception
            errMsg = ex.ToString
        End Try
        If (result Is Nothing) AndAlso (InStr(1, m_errorMsgDone, controlName) = 0) Then
            m_errorMsgDone &= (";" & controlName)
            MsgBox("There was an error loading control '" & controlName & "'." & vbCrLf & errMsg & vbCrLf & "Please reinstall Talneno to fix this problem.", _
                        Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation)
        End If
        Return result
    End Function

    ''' <summary>
    ''' These typed wrappers only narrow GetControl's result, so a failed lookup comes back as
    ''' Nothing.
    ''' </summary>
    Private Function GetCheck(ByVal controlName As String) As OlkCheckBox
        Return GetControl(controlName)
    End Function

    Private Function GetCombo(ByVal controlName As String) As OlkComboBox
        Return GetControl(controlName)
    End Function

    Private Function GetTextBox(ByVal controlName As String) As OlkTextBox
        Return GetControl(controlName)
    End Function

    Private Function GetLabel(ByVal controlName As String) As OlkLabel
        Return GetControl(controlName)
    End Function

    Private Function GetListBox(ByVal controlName As String) As OlkListBox
        Return GetControl(controlName)
    End Function

    ''' <summary>
    ''' Visible is reached through the Forms Control view of the control, so the Olk control is cast
    ''' to it before being shown or hidden.
    ''' </summary>
    Private Sub SetControlVisible(ByVal olkCtrlName As String, ByVal visible As Boolean)
        Dim ctrl As OlkControl = GetControl(olkCtrlName)
        Dim ctrl2 As Microsoft.Vbe.Interop.Forms.Control = ctrl
        ctrl2.Visible = visible
    End Sub

    Private Sub SetControlVisible(ByVal olkLabel As OlkLabel, ByVal visible As Boolean)
        Dim ctrl2 As Microsoft.Vbe.Interop.Forms.Control = olkLabel
        ctrl2.Visible = visible
    End Sub
    '*******************************************************
    'popuate a multi-value olkComboBox with the values in text
    '   the values are assumed to be enclosed in .quotes.. as
    '   and separated by commas   
    '*******************************************************
    Private Sub PopulateCombo(ByVal combo As OlkComboBox, ByVal values As String, ByVal sort As Boolean, ByVal quotes As Boolean)
        ' With quotes, CSVparse keeps commas that sit inside quoted values. Without it, a plain
        ' Split cuts at every comma, so ",Start on" gives {"", "Start on"}.
        Dim munged As String()
        If quotes Then
            munged = CSVparse(values, ","c)
        Else
            munged = Split(values, ",")
        End If
        If munged IsNot Nothing Then popComboFromArray(combo, munged, sort)
    End Sub

    ''' <summary>
    ''' Items are appended and the combo is not cleared first. With sort set, the caller's array is
    ''' reordered in place.
    ''' </summary>
    Private Sub popComboFromArray(ByVal combo As OlkComboBox, ByVal values() As String, ByVal sort As Boolean)
        Dim numValues As Integer
        numValues = values.Length
        If numValues > 0 Then
            If sort Then bubbleSort(values)
            For nxt As Integer = 0 To UBound(values)
                combo.AddItem(values(nxt))
            Next
        End If
    End Sub
    ''' <summary>
    ''' Only the entries at positions 0, 2, 4 and so on, the names of name/value pairs, are added.
    ''' For example, "A",3,"B",3 parses to four entries, numVals is 3, and the combo gets A and B. A
    ''' single entry gives numVals 0 and adds nothing.
    ''' </summary>
    Private Sub popComboPair(ByVal combo As OlkComboBox, ByVal values As String, ByVal sort As Boolean)
        Dim munged As String()
        Dim numVals As Integer
        munged = CSVparse(values, ","c)
        If munged IsNot Nothing Then
            numVals = munged.Length - 1
            If numVals > 0 Then
                Dim comboVals(numVals \ 2) As String
                For nxt As Integer = 0 To numVals Step 2
                    comboVals(nxt \ 2) = munged(nxt)
                Next
                popComboFromArray(combo, comboVals, sort)
            End If
        End If
    End Sub

    '*******************************************************
    '*******************************************************
    '*******************************************************
    '*******************************************************
    'PROJECT ROUTINES
    '*******************************************************
    '*******************************************************
    '*******************************************************
    '*******************************************************

    '*******************************************************
    'initialise the list of projects
    '*******************************************************
    Private Sub InitProjectList()
        ' Reloads the stored list each time, then merges in this task's project so the combo can
        ' show it.
        m_projects = TalnenoSetting.projects
        UpdateProjects()
    End Sub

    '*******************************************************
    'quickly check if a project name is in the list. We check
    '   using the quoted form of the project name, so that we can
    '   safely find null or empty project names etc .
    '*******************************************************
    Function ProjInList(ByVal proj As String) As Boolean

        Dim result As Boolean = False
        ' A blank name counts as already present, so it is never added to the list.
        If String.IsNullOrWhiteSpace(proj) Then
            result = True
        Else
            ' Commas are placed around both the list and the quoted name so only whole entries
            ' match, and the match ignores case. For example, with m_projects = "Alpha",3 the
            ' search finds ,"Alpha", inside ,"Alpha",3, for proj alpha.
            Dim projList As String = "," & m_projects & ","
            Dim projStr As String = Replace(proj, chr34, chr34 & chr34)
            If InStr(1, projList, ("," & chr34 & projStr & chr34 & ","), CompareMethod.Text) > 0 Then result = True

        End If

        Return result


    End Function
    '*******************************************************
    'add a project name to the global list if it is not already
    '   in the list.
    '*******************************************************
    Function AddProjIfNotInList(ByVal proj As String) As Boolean

        Dim result As Boolean = False
        If Not ProjInList(proj) Then

            ' Quotes are doubled in the same way ProjInList does, so a name that was added here is
            ' found there next time.
            Dim projStr As String = Replace(proj, chr34, chr34 & chr34)
            result = True
            If IsNotBlank(m_projects) Then m_projects &= ","
            ' The name is followed by ",3" so the list keeps the name/value pairing that
            ' popComboPair expects. The result is True only when something was appended.
            m_projects &= chr34 & projStr & chr34 & ",3"

        End If

        Return result
    End Function
    '*******************************************************
    'update the list of projects from the task properties projects
    '*******************************************************
    Sub UpdateProjects()
        Assert.AssertTrue(m_taskProps IsNot Nothing, Assert.AssertIDs.ASSERT_752)
        Dim proj As String = m_taskProps.TaskProject
        ' The settings are written only when the project was new, so an unchanged list is not
        ' saved again.
        If AddProjIfNotInList(proj) Then TalnenoSetting.projects = m_projects
    End Sub
    '*******************************************************
    'populate the list of projects from the settings file.
    '*******************************************************
    Private Sub PopulateProjects()
        InitProjectList()
        ' The sort flag orders project names alphabetically, ignoring case.
        popComboPair(Me.fmCboProject, m_projects, True)
    End Sub

    Private Function NotIgnoringTask() As Boolean
        Return Not m_taskProps.IgnoreTask
    End Function
    '*******************************************************
    'populate the list of working hours from the settings file.
    '*******************************************************
    Private Sub PopulateWorkingHours()
        ' Only Pro users get the working-hours choice. Otherwise the combo is hidden and its label
        ' is blanked.
        If TalnenoSetting.TalnenoPro Then
            Dim hoursList As String = TalnenoSetting.hoursList
            popComboPair(Me.fmCboWkingHours, hoursList, True)
        Else
            SetControlVisible(ctlWorkingHours, False)
            Me.fmLabel_WkHrs.Caption = ""
        End If

    End Sub
    '********************************************************
    'Set visibility of some of the main form Controls.
    '********************************************************
    Private Sub SetFormState()
        ' Controls are disabled while the task is ignored. SetSplitState and SetRemindState then
        ' reset the reminder, split, minimum-split and max-hours controls, so their final state
        ' also depends on the split and remind properties.
        Dim notIgnoreTask As Boolean = NotIgnoringTask()

        Me.fmChkReminder.Enabled = notIgnoreTask
        Me.fmChkSplit.Enabled = notIgnoreTask
        Me.fmTxtMinSplit.Enabled = notIgnoreTask
        Me.fmCboShowAs.Enabled = notIgnoreTask
        Me.fmTxtMaxHrs.Enabled = notIgnoreTask
        Me.fmCboConstraint.Enabled = notIgnoreTask

        SetSplitState()
        SetRemindState()
        ProcessComment()
    End Sub
    '********************************************************
    'Set visibility of reminder minutes choice
    '********************************************************
    Sub SetRemindState()
        ' The minutes choice is enabled only when the task is not ignored and its reminder is on.
        Dim remind As Boolean = False
        If m_taskProps.IgnoreTask Then
            Me.fmChkReminder.Enabled = False
        Else
            Me.fmChkReminder.Enabled = True
            remind = m_taskProps.Reminder
        End If
        Me.fmCboRemindMinutes.Enabled = remind
    End Sub
    '********************************************************
    'Sets visibility of minimum split choice
    '********************************************************
    Sub SetSplitState()
        Dim splitting As Boolean
        If m_taskProps.IgnoreTask Then
            Me.fmChkSplit.Enabled = False
            splitting = False
        Else
            Me.fmChkSplit.Enabled = True
            splitting = m_taskProps.CanSplit
        End If
        ' The minimum split and the per-day and per-week limits are editable only when splitting
        ' is on and the task is not ignored.
        Me.fmTxtMinSplit.Enabled = splitting
        Me.fmTxtMaxHrs.Enabled = splitting
        Me.fmTxtMaxWeek.Enabled = splitting
    End Sub
    '********************************************************
    'Set optional legend giving duration in hours
    '********************************************************
    Private Sub SetDurLabel(ByVal value As Integer, ByVal controlName As String, ByVal labelName As String)
        ' value is in minutes. The legend is hidden when the entry already carries a unit, for
        ' example "2 h" or "30 min", and is shown otherwise. If the label lookup fails, nothing
        ' happens.
        Dim lab As OlkLabel = GetLabel(labelName)
        If lab IsNot Nothing Then
            Dim entry As String = GetTextBox(controlName).Text
            Dim showLegend As Boolean
            Dim hyph As String = Strings.Right(entry, 2)
            Dim hyphdot As String = Strings.Right(entry, 3)
            If hyph = " m" Or hyph = " h" Or hyph = " t" Or hyph = " u" _
                          Or InStr(1, entry, " hour", CompareMethod.Text) > 0 _
                          Or InStr(1, entry, " stunde", CompareMethod.Text) > 0 _
                          Or hyphdot = " m." Or hyphdot = " h." Or hyphdot = " t." Or hyphdot = " u." _
                          Or InStr(1, entry, " min", CompareMethod.Text) > 0 _
                          Or InStr(1, entry, " mn", CompareMethod.Text) > 0 _
                          Or InStr(1, entry, " std", CompareMethod.Text) > 0 _
                          Or InStr(1, entry, " tim", CompareMethod.Text) > 0 _
                          Or Strings.Right(entry, 3) = " h." Then
                showLegend = False
            Else
                If value = 60 Then
                    lab.Caption = "(1 hour)"
                Else
                    Dim hoursOrig As Double = value / 60
                    Dim hours As String = hoursOrig
                    ' Long decimal expansions are cut to two places. For example, 90 gives "(1.5
                    ' hours)", while 100 gives 1.6666666666666667, which is longer than 8
                    ' characters and is shown as "(1.67 hours)".
                    If Len(hours) > 8 Then hours = FormatNumber(value / 60, 2, TriState.True, TriState.False, TriState.True)
                    lab.Caption = "(" & hours & " hours)"
                End If
                showLegend = True
            End If
            SetControlVisible(lab, showLegend)
            lab = Nothing
        End If
    End Sub

    '********************************************************
    'Set optional comment at top of form
    '********************************************************
    Private Sub SetComment(ByVal comment As String, ByVal colour As Long)
        ' If the comment label was not found in the layout, the call does nothing.
        If fmTxtComment IsNot Nothing Then
            fmTxtComment.Caption = comment
            fmTxtComment.ForeColor = colour
            SetControlVisible(fmTxtComment, True)
        End If
    End Sub
    '********************************************************
    'Clear optional comment at top of form
    '********************************************************
    Private Sub ClearComment()
        If fmTxtComment IsNot Nothing Then SetControlVisible(fmTxtComment, False)
    End Sub
    '********************************************************
    'Set or clear optional comment at top of form
    '********************************************************
    Private Sub ProcessComment()
        ' A recurring task takes priority over the task-order note, and an ignored task gets no
        ' comment. The note is shown in grey, and the recurring warning keeps the default dark
        ' red.
        Dim comment As String = ""
        Dim colour As Long = RGB(128, 0, 0) 'red

        If NotIgnoringTask() Then
            If m_task.IsRecurring Then
                comment = "External constraints are not supported on recurring tasks."
            ElseIf m_selectTasks Then
                comment = "Note: To define task order, use ""Schedule tasks in the following order"" on the Tasks tab of Talneno's main dialog."
                colour = RGB(64, 64, 64)
            End If
        End If
        If comment.Length = 0 Then
            ClearComment()
        Else
            SetComment(comment, colour)
        End If
    End Sub
    '********************************************************
    'What is the current constraint?
    '   - get right index from convertor for GUI string
    '********************************************************
    Public Function CurrentConstraint(ByVal tidyConstraintString As Boolean) As Integer
        ' The index comes from OutlookLib for the constraint held in m_taskProps, and a negative
        ' value means there is no usable constraint. tidyConstraintString is passed through
        ' unchanged.
        Return OutlookLib.CurrentConstraint(m_taskProps, tidyConstraintString)
    End Function
    '********************************************************
    'Link Constraint combobox choice with constraint date control
    '********************************************************
    Private Sub ProcessConstraintChange()
        ' When the constraint type changes, the constraint controls are tidied before the comment
        ' is recomputed.
        SetConstraintState(True)
        ProcessComment()
    End Sub
    '********************************************************
    Private Sub ProcessConstraintDateChange()
        ProcessComment()
    End Sub
    '********************************************************
    'Set constraint-related controls
    '   Toggle date and time controls if asap, missing or recurring
    '   Enable select tasks checkbox and task list if a valid constraint
    '   If a valid constraint, adjust "Select any other task..." message
    '   Show "work until" fields if constraint is "Work between"
    '********************************************************
    Private Sub SetConstraintState(ByVal TidyConstraintString As Boolean)
        '**********************************
        Dim conEnabled As Boolean = True
        Dim ignoreTask As Boolean
        Dim isRecurring As Boolean


        Dim dateControl As OlkDateControl = Me.fmConstraintDateDTP
        Dim timeControl As OlkTimeControl = Me.fmTxtConTime
        Dim lstControl As OlkListBox = Me.fmLstTasks
        Dim selControl As OlkCheckBox = Me.fmChkSelectTasks

        ' The work-until fields stay hidden unless the constraint index is 4 or more.
        Dim show_Work_Until As Boolean = False
        Dim currConIndex As Integer = CurrentConstraint(TidyConstraintString)
        isRecurring = m_task.IsRecurring
        ' Ignored and recurring tasks are treated as having no constraint, so the index is forced
        ' to -1 and the date control is disabled.
        ignoreTask = m_taskProps.IgnoreTask Or isRecurring
        If ignoreTask Then currConIndex = -1
        If currConIndex < 0 Then conEnabled = False

        dateControl.Enabled = conEnabled
        ' The time control stays enabled for a recurring task even though its constraint is
        ' disabled.
        timeControl.Enabled = conEnabled Or isRecurring
        Me.fmCboConstraint.Enabled = Not ignoreTask
        ' Before the placeholder is written, the control's own empty text is saved once in
        ' g_NoneLocale. This lets the text be put back when the control is disabled later.
        If dateControl.Enabled And (String.IsNullOrWhiteSpace(dateControl.Text) Or Not DateIsSet(m_taskProps.ConstraintDate)) Then
            If Len(g_NoneLocale) = 0 Then g_NoneLocale = dateControl.Text
            dateControl.Text = "<Enter Date>"
        ElseIf Not dateControl.Enabled And dateControl.Text = "<Enter Date>" Then
            dateControl.Text = g_NoneLocale
        End If
        If currConIndex < 0 Then
            selControl.Enabled = False
            selControl.Caption = "Select any tasks that should finish before this one"
            lstControl.Enabled = False
        Else
            selControl.Enabled = True
            lstControl.Enabled = m_selectTasks
            ' Indexes 0 and 1 ask for tasks that start after this one, 2 and 3 for tasks that
            ' finish before it, and any higher index for other affected tasks, which also shows
            ' the work-until fields.
            If currConIndex = 0 Or currConIndex = 1 Then
                selControl.Caption = "Select any tasks that should start after this one"
            ElseIf currConIndex = 2 Or currConIndex = 3 Then
                selControl.Caption = "Select any tasks that should finish before this one"
            Else
                selControl.Caption = "Select any other tasks also affected by this constraint"
                show_Work_Until = True
            End If
        End If

        SetControlVisible("fmLabelAnd", show_Work_Until)
        SetControlVisible("fmWorkToDate", show_Work_Until)
        SetControlVisible("fmWorkToTime", show_Work_Until)

        ' Showing projects only matters for the task list, so the show-project checkbox follows
        ' the Select tasks checkbox.
        Me.fmChkShowProject.Enabled = selControl.Enabled


        lstControl = Nothing
        dateControl = Nothing
        timeControl = Nothing

    End Sub

    Private Sub fmChkShowProject_Click() Handles fmChkShowProject.Click
        m_showProject = Not CBool(Me.fmChkShowProject.Value)
        If m_selectTasks Then PopulateTaskList(POPULATE_LIST.EvenIfNoSelections)
        ' The stored setting is written only when it differs, so a click that leaves it unchanged
        ' does not write it.
        If TalnenoSetting.showProjects <> m_showProject Then TalnenoSetting.showProjects = m_showProject
    End Sub

    Private Sub fmChkSelectTasks_Click() Handles fmChkSelectTasks.Click
        m_selectTasks = Not CBool(Me.fmChkSelectTasks.Value)
        ' The list is refilled when selecting is switched on, even if no tasks are linked yet.
        ' SetConstraintState then enables the list according to m_selectTasks.
        If m_selectTasks Then PopulateTaskList(POPULATE_LIST.EvenIfNoSelections)
        SetConstraintState(True)
        ProcessComment()
    End Sub

    ''' <summary>
    ''' This sets whether PopulateTaskList replaces the list and ticks Select tasks only when some
    ''' task is already linked, or always replaces the list.
    ''' </summary>
    Private Enum POPULATE_LIST
        OnlyIfSelections
        EvenIfNoSelections
    End Enum

    ''' <summary>
    ''' Lists the other tasks of this task's folder that can be linked, sorted by subject, and selects
    ''' those that carry this task's sequence ID. Tasks that cannot be linked are left out, as the
    ''' strTaskListEmpty lines say; when none is left, those lines are listed instead, as rows that
    ''' UpdateTaskSequence reads and skips. OnlyIfSelections fills the list, and ticks Select tasks,
    ''' only when some task is already linked.
    ''' </summary>
    Private Sub PopulateTaskList(ByVal mode As POPULATE_LIST)
        Dim parentFolder As Folder = OutlookObjLib.GetParent(m_task)
        If parentFolder Is Nothing Then Return
        Dim items As Items = parentFolder.Items
        ' The array has items.Count + 1 rows by 3 columns (subject, entry ID, selected flag), and
        ' only the first nRows rows are filled.
        Dim taskInfo(items.Count, 2) As String
        Dim nRows As Integer = 0
        Dim numSelected As Integer = 0
        Dim checkTask As TalnenoTask

        For Each taskBase As TaskItem In items
            checkTask = New TalnenoTask(taskBase)
            ' Keeps only tasks other than this one that are open, not recurring, not delegated,
            ' deferred or waiting, not ignored, and without a constraint of their own.
            If taskBase.EntryID <> m_task.EntryID AndAlso taskBase.Status <> OlTaskStatus.olTaskComplete _
                    AndAlso Not taskBase.IsRecurring AndAlso taskBase.Ownership <> OlTaskOwnership.olDelegatedTask _
                    AndAlso taskBase.Status <> OlTaskStatus.olTaskDeferred AndAlso taskBase.Status <> OlTaskStatus.olTaskWaiting _
                    AndAlso Not checkTask.IgnoreTask AndAlso NoConstraint(checkTask.Constraint) Then
                Dim subj As String = taskBase.Subject
                If m_showProject Then
                    ' When projects are shown, the subject gets a "Project - " prefix. Tasks
                    ' without a project get the sort prefix instead, so they sort first.
                    If IsNotBlank(checkTask.TaskProject) Then subj = checkTask.TaskProject & " - " & subj Else subj = strSortFudge & subj
                End If
                ' This requires a non-blank ID, so tasks without a sequence ID are never
                ' preselected just because this task has none either.
                Dim sel As Boolean = IsNotBlank(m_thisSeqID) AndAlso checkTask.SeqID = m_thisSeqID
                If sel Then numSelected += 1
                taskInfo(nRows, 0) = subj
                taskInfo(nRows, 1) = taskBase.EntryID
                taskInfo(nRows, 2) = BoolToStr(sel)
                nRows += 1
            End If
            checkTask.Destruct(12)
            taskBase = Nothing
        Next

        ' When nothing is linked in OnlyIfSelections mode, the list is left as it was.
        If mode = POPULATE_LIST.EvenIfNoSelections Or numSelected > 0 Then
            fmLstTasks.Clear()
            If nRows = 0 Then
                Dim emptyLines() As String = {strTaskListEmpty1, strTaskListEmpty2, strTaskListEmpty3, strTaskListEmpty4, strTaskListEmpty5, _
                                              strTaskListEmpty6, strTaskListEmpty7, strTaskListEmpty8, strTaskListEmpty9}
                For Each line As String In emptyLines
                    ' The placeholder rows carry a blank entry ID and an unselected flag.
                    fmLstTasks.AddItem(TaskInfoAsString(line, "", BoolToStr(False)))
                Next
            Else
                ' The list was cleared just above, so row indexes line up with the sorted array
                ' when selections are restored.
                SortTaskInfo(taskInfo, nRows)
                For row As Integer = 0 To nRows - 1
                    fmLstTasks.AddItem(TaskInfoAsString(taskInfo(row, 0), taskInfo(row, 1), taskInfo(row, 2)))
                    fmLstTasks.SetSelected(row, StrToBool(taskInfo(row, 2)))
                Next
            End If
            ' Only the OnlyIfSelections path ticks Select tasks itself, because it reached here
            ' only when some task is already linked.
            If mode = POPULATE_LIST.OnlyIfSelections Then
                m_selectTasks = True
                Me.fmChkSelectTasks.Value = True
                SetConstraintState(False)
                ProcessComment()
            End If
        End If
    End Sub

    Private Function BoolToStr(ByVal b As Boolean) As String
        Dim s As String = "0"
        If b Then s = "1"
        Return s
    End Function
    ''' <summary>
    ''' Anything other than "0" reads as True.
    ''' </summary>
    Private Function StrToBool(ByVal s As String) As Boolean
        Dim b As Boolean = True
        If s = "0" Then b = False
        Return b
    End Function
    ''' <summary>
    ''' The sort prefix is removed here, after sorting has used it, so rows never show it. Each row
    ''' is subject, tab, entry ID, tab, flag, and UpdateTaskSequence splits on the tab to get the
    ''' flag at index 2.
    ''' </summary>
    Private Function TaskInfoAsString(ByVal subj As String, ByRef entryID As String, ByRef sel As String) As String
        If subj.StartsWith(strSortFudge) Then subj = subj.Substring(strSortFudge.Length)
        Return subj & taskListClmSep & entryID & taskListClmSep & sel
    End Function
    Private Function HasConstraint(ByVal constraint As String) As Boolean
        Dim hasCon As Boolean = False
        If constraint IsNot Nothing Then
            Dim lc As String = constraint.Trim.ToLower
            ' Nothing, blanks and "none" in any case and with surrounding spaces, such as " None
            ' ", all count as having no constraint.
            If lc = "none" Then lc = ""
            If lc.Length > 0 Then hasCon = True
        End If
        Return hasCon
    End Function
    Private Function NoConstraint(ByVal constraint As String) As Boolean
        Return Not HasConstraint(constraint)
    End Function

    ''' <summary>
    ''' Bubble-sorts the first nRows rows by subject, using the current culture and ignoring case.
    ''' All three columns are moved together so each entry ID stays with its subject. With 0 or 1
    ''' rows, no comparison is made.
    ''' </summary>
    Sub SortTaskInfo(ByVal taskInfo As String(,), ByVal nRows As Integer)
        Dim iLoop As Integer
        Dim bSwapped As Boolean
        Dim sTask As String
        Dim sEntryID As String
        Dim sSelected As String


        ' Keep making passes through the array until you can perform
        ' a full pass with no swaps
        '
        Do

            bSwapped = False

            ' Loop once for each number in the array (less 1!)
            '
            For iLoop = nRows - 1 To 1 Step -1

                ' Compare two consecutive numbers
                '
                If String.Compare(taskInfo(iLoop - 1, 0), taskInfo(iLoop, 0), StringComparison.CurrentCultureIgnoreCase) > 0 Then

                    ' If they are not in order then swap them around
                    '
                    sTask = taskInfo(iLoop, 0)
                    sEntryID = taskInfo(iLoop, 1)
                    sSelected = taskInfo(iLoop, 2)
                    taskInfo(iLoop, 0) = taskInfo(iLoop - 1, 0)
                    taskInfo(iLoop, 1) = taskInfo(iLoop - 1, 1)
                    taskInfo(iLoop, 2) = taskInfo(iLoop - 1, 2)
                    taskInfo(iLoop - 1, 0) = sTask
                    taskInfo(iLoop - 1, 1) = sEntryID
                    taskInfo(iLoop - 1, 2) = sSelected
                    bSwapped = True

                End If
            Next
        Loop Until bSwapped = False
    End Sub

    ''' <summary>
    ''' Returns Nothing after showing a message if the entry ID can no longer be opened, for example
    ''' when the task has been deleted.
    ''' </summary>
    Function TaskFromID(ByVal tSubject As String, ByVal tEntryID As String) As TaskItem

        Dim task As TaskItem = Nothing
        Try
            task = CType(m_MAPI.GetItemFromID(tEntryID), TaskItem)
        Catch ex As System.Exception
            MsgBoxOK("TaskFromID: Unable to get task " & tSubject & vbCrLf & ex.ToString, Windows.Forms.MessageBoxIcon.Information)
        End Try

        Return task
    End Function


    Private Sub fmLstTasks_Change() Handles fmLstTasks.Change
        'use this to indicate to user that they need to confirm their choices
        m_task.Subject = m_task.Subject
    End Sub


    ''' <summary>
    ''' Applies list edits on save. For each row whose selection differs from its stored flag, the
    ''' listed task gets this task's sequence ID, or has its ID cleared, and is saved. The row is
    ''' then rewritten with the new flag. The result is False if any changed row failed.
    ''' </summary>
    Function UpdateTaskSequence(ByVal taskCon As Integer) As Boolean
        ' If tasks are no longer selected we restore default info

        Dim tInfo As String()
        Dim isOK As Boolean = True
        Dim madeChange As Boolean = False
        Dim numTasks As Integer = fmLstTasks.ListCount
        Dim skipTasks As Boolean
        Dim numSelectedTsks As Integer
        Dim thisTask_TI As TaskItem

        ' A missing constraint, a recurring task or a completed task unlinks everything.
        If taskCon < 0 Or m_task.IsRecurring Or m_task.Status = OlTaskStatus.olTaskComplete Then
            skipTasks = True
            numSelectedTsks = 0
        Else
            skipTasks = False
            numSelectedTsks = TaskListSelectedCount()

        End If

        If (numSelectedTsks >= 1) And (skipTasks = False) Then
            ' A new sequence ID is made only when some task is selected and this task had no ID or
            ' no constraint at its last load or save.
            If String.IsNullOrWhiteSpace(m_thisSeqID) Or String.IsNullOrWhiteSpace(m_origConstraint) Then
                m_thisSeqID = NewSequenceID(m_task)
                m_taskProps.SetSeqID(m_thisSeqID, SetUDFcaller.SetUDF_20)  'SET COMMENT FIELD
            End If
        End If

        For thisTask As Integer = 0 To numTasks - 1
            ' When skipping, every row is deselected first, so every row that was stored as
            ' selected now differs and gets its ID cleared.
            If skipTasks Then fmLstTasks.SetSelected(thisTask, False)
            tInfo = Split(fmLstTasks.GetItem(thisTask), taskListClmSep)
            Dim origSelected As Boolean = StrToBool(tInfo(2))
            If fmLstTasks.GetSelected(thisTask) <> origSelected Then
                Dim tSubject As String, tEntryID As String
                Dim thisSelected As Boolean
                Dim thisSeqID As String
                Dim thisTaskProps As TalnenoTask
                Dim errStr As String

                Try
                    errStr = ""
                    ' madeChange is reset for each row, so a failure on one row is reported on its
                    ' own.
                    madeChange = False
                    tSubject = tInfo(0)
                    tEntryID = tInfo(1)
                    thisTask_TI = TaskFromID(tSubject, tEntryID)
                    If thisTask_TI Is Nothing Then
                        errStr = " (Task_FromID)."
                    Else
                        thisSelected = fmLstTasks.GetSelected(thisTask)
                        thisSeqID = ""
                        thisTaskProps = New TalnenoTask(thisTask_TI)
                        If thisSelected Then thisSeqID = m_thisSeqID
                        ' The listed task is saved only when SetSeqID returns True.
                        If thisTaskProps.SetSeqID(thisSeqID, SetUDFcaller.SetUDF_21) Then SaveTask(thisTask_TI)
                        thisTask_TI = Nothing
                        thisTaskProps.Destruct(8)
                        ' Writing the new flag into the row stops the next save from applying the
                        ' same change again.
                        fmLstTasks.SetItem(thisTask, TaskInfoAsString(tSubject, tEntryID, BoolToStr(thisSelected)))
                        fmLstTasks.SetSelected(thisTask, thisSelected)
                        madeChange = True
                    End If
                Catch ex As System.Exception
                    errStr = " (UpdateTaskSequence: "
                    errStr &= ex.ToString & ")."
                    errStr &= vbCrLf & ex.Source
                End Try
                If Not madeChange Then
                    Dim msg As String = "There was an error trying to update the constraint information on task ""<subj>""<Rtn>Has this task been moved or deleted, or is it currently being edited in a form or in Outlook's task table view?"
                    msg = msg.Replace("<Rtn>", errStr & vbCrLf)
                    msg = msg.Replace("<subj>", tInfo(0))
                    MsgBoxOK(msg, Windows.Forms.MessageBoxIcon.Exclamation)
                    isOK = False
                End If
            End If

        Next
        ' With no constraint now and none at the last load or save, the ID is left alone.
        ' Otherwise, having no selected tasks under a constraint, or skipping, clears this task's
        ' sequence ID. For example, removing a constraint that existed at load gives taskCon -1
        ' and sets skipTasks, so the ID is cleared.
        If (taskCon < 0) And String.IsNullOrWhiteSpace(m_origConstraint) Then
        ElseIf ((numSelectedTsks = 0) And (taskCon >= 0)) Or skipTasks Then
            m_taskProps.SetSeqID("", SetUDFcaller.SetUDF_22)  'SET COMMENT FIELD
        End If
        thisTask_TI = Nothing
        Return isOK
    End Function

    Function TaskListSelectedCount() As Integer
        Dim numSelected As Integer = 0
        Dim numTasks As Integer = fmLstTasks.ListCount
        For thisTask As Integer = 0 To numTasks - 1
            If fmLstTasks.GetSelected(thisTask) = True Then numSelected = numSelected + 1
        Next
        Return numSelected

    End Function
    ''' <summary>
    ''' The task's own Save raises Write again, and the flag makes that second call return at once.
    ''' The task is saved only when every changed row succeeded. m_origConstraint is refreshed in
    ''' either case so the next save compares against the current constraint.
    ''' </summary>
    Private Sub m_task_Write(ByRef Cancel As Boolean) Handles m_task.Write
        If m_savingInWrite Then Return
        Dim currConIndex As Integer = CurrentConstraint(False)
        If UpdateTaskSequence(currConIndex) Then
            ' The ID is read back because UpdateTaskSequence may have just created it or cleared
            ' it.
            m_thisSeqID = m_taskProps.SeqID
            m_savingInWrite = True
            m_task.Save()
            m_savingInWrite = False
        End If
        m_origConstraint = GetRawConstraint(m_taskProps)
    End Sub

    Private Sub m_task_PropertyChange(ByVal Name As String) Handles m_task.PropertyChange
        DB.DBX.debugOutln("FormRgn:  PropertyChange entry: " & Name)

        Select Case Name
            ' These are Outlook task properties. TotalWork and ActualWork are given to SetDurLabel
            ' as minutes.
            Case "TotalWork"
                SetDurLabel(m_task.TotalWork, ctlTotalWork, ctlTotalWorkLabel)
            Case "ActualWork"
                SetDurLabel(m_task.ActualWork, ctlActualWork, ctlActualWorkLabel)
            Case "IsRecurring"
                SetConstraintState(False)
                ProcessComment()
            Case "StartDate"
                ProcessComment()
            Case "DueDate"
                ProcessComment()
        End Select

        DB.DBX.debugOutln("FormRgn:  PropertyChange exit: " & Name)

    End Sub

    Private Sub m_task_CustomPropertyChange(ByVal Name As String) Handles m_task.CustomPropertyChange
        DB.DBX.debugOutln("FormRgn:  CustomPropertyChange entry: " & Name)

        ' These are the task's custom property names, and each one refreshes only the controls
        ' that depend on it.
        Select Case Name
            Case "Work Remaining"
                SetDurLabel(m_taskProps.WorkRemaining, ctlWorkRem, ctlWorkRemLabel)
            Case "Remind"
                SetRemindState()
            Case "Constraint"
                ProcessConstraintChange()
            Case "Constraint Date"
                ProcessConstraintDateChange()
            Case "Split"
                SetSplitState()
            ' Ignoring a task changes both the general enabled state and the constraint controls.
            Case "Ignore Task"
                SetFormState()
                SetConstraintState(True)
        End Select

        DB.DBX.debugOutln("FormRgn:  CustomPropertyChange exit: " & Name)
    End Sub

    ''' <summary>
    ''' Only #1/1/2000#'s time of day is used, which is 0:00. The question is asked only when the
    ''' time is exactly 0:00, and the result is True only when the user answers Yes.
    ''' </summary>
    Private Function checkIfNone(ByVal taskName As String, ByVal theTime As DateTime, ByVal fieldName As String) As Boolean
        Dim thatMidnight As DateTime = #1/1/2000#
        Dim none As Boolean = False
        If theTime.TimeOfDay = thatMidnight.TimeOfDay Then
            Dim msg As String = Replace("Set time for '<field>' on task ""<tname>"" to 'None'?\nOr click 'No' to leave the time as 0:00", "<tname>", taskName)
            msg = Replace(msg, "<field>", fieldName)
            If MsgBoxYesNo(msg, Windows.Forms.MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                none = True
            End If
        End If

        Return none
    End Function


    ''' <summary>
    ''' A constraint time of 0:00 can be turned into no time, and this applies only while a
    ''' constraint is set.
    ''' </summary>
    Private Sub fmTxtConTime_AfterUpdate() Handles fmTxtConTime.AfterUpdate
        If HasConstraint(m_taskProps.Constraint) Then
            If checkIfNone(m_task.Subject, m_taskProps.ConstraintTime, "Constraint time") Then m_taskProps.ClearConstraintTime(SetUDFcaller.SetUDF_87)
        End If
    End Sub

    ''' <summary>
    ''' "No time" for the work-until field is stored as InvalidDateValue, and this also applies only
    ''' while a constraint is set.
    ''' </summary>
    Private Sub fmWorkToTime_AfterUpdate() Handles fmWorkToTime.AfterUpdate
        If HasConstraint(m_taskProps.Constraint) Then
            If checkIfNone(m_task.Subject, m_taskProps.WorkToTime, "Work between time") Then m_taskProps.SetWorkToTime(InvalidDateValue, SetUDFcaller.SetUDF_88)
        End If
    End Sub


End Class
