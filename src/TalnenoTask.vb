' Wraps a single Outlook task so the rest of the program can read and write the Talneno
' user-defined fields on it as typed properties. A task is attached through the constructor,
' SetTask or SetTaskIfNecessary. Attaching first makes sure the containing folder defines the
' field set, and CheckOrAddUDFs then checks or creates the same set on the task itself. The field
' getters and setters all go through a lazily cached UserProperties collection and shared helpers
' such as CheckOrAddUDF and WriteUDF from OutlookUDF, tagging each call with a caller ID. A type
' clash is shown to the user once per field name across all instances and then surfaces as a False
' result from CheckOrAddUDFs; Destruct drops the task references and marks the instance as
' finished.
Imports Microsoft.Office.Interop
Imports System.Windows.Forms

''' <summary>
''' Wraps one Outlook TaskItem and reads and writes the Talneno fields on it through the OutlookUDF
''' helpers.
''' </summary>
Public Class TalnenoTask
    Inherits OutlookUDF

    Public Enum CTE_FORM
        ''' <summary>
        ''' Only produced by CTEs, when the stored value falls outside the range below.
        ''' </summary>
        AS_INVALID = -1

        ''' <summary>
        ''' AS_APPOINTMENTS is 0 and the members after it count up to AS_ADE_DUE_CON at 5. CTEs uses
        ''' this first member and the last one as its range bounds, so a new member must go between
        ''' them or the bounds in CTEs must move.
        ''' </summary>
        AS_APPOINTMENTS = 0
        AS_ADE_BOTH
        AS_ADE_START
        AS_ADE_DUE
        AS_ADE_START_CON
        AS_ADE_DUE_CON
    End Enum

    <Flags()>
    Public Enum TASK_INIT
        TI_SPLIT_DONE = 1
        TI_IGNORE_DONE = 2
    End Enum

    Private m_task As Outlook.TaskItem = Nothing          ' The task itself
    ''' <summary>
    ''' Filled on first use by the UDFs property and cleared by SetTask and Destruct, so it always
    ''' belongs to the current m_task.
    ''' </summary>
    Private m_UDFs As Outlook.UserProperties = Nothing    ' The user defined fields
    ''' <summary>
    ''' Set by CheckOrAddUDF2 when a field was actually created on the task; CheckOrAddUDFs clears
    ''' it at the start of each pass.
    ''' </summary>
    Private m_UDFadded As Boolean = False
    ''' <summary>
    ''' Set by UDFErrMsgBox on any type clash and never cleared in this class, so once a clash has
    ''' been seen, every later CheckOrAddUDFs call on this instance returns False.
    ''' </summary>
    Private m_dodgyUDFs As Boolean = False
    ''' <summary>
    ''' Set by Destruct and checked by assertions in Task and UDFs. Nothing in this class resets it,
    ''' so it stays True for the life of the instance.
    ''' </summary>
    Private m_destructed As Boolean = False
    ''' <summary>
    ''' Entries are stored back to back as ";name;", e.g. ";Split;;Project;", so a Contains test on
    ''' ";name;" matches whole names only.
    ''' </summary>
    Private Shared sm_UDFsAlerted As String = "" ' List of UDFs for which we've already told the user.

    ''' <summary>
    ''' Leaves the instance without a task; IsInitialised returns False until SetTask or
    ''' SetTaskIfNecessary is called.
    ''' </summary>
    Public Sub New()
        DBX.debugOutln("TalnenoTask::New(NULL)")
    End Sub

    Public Sub New(ByVal task As Outlook.TaskItem)
        DBX.debugOutln("TalnenoTask::New(task)")
        SetTask(task)
    End Sub

    ''' <summary>
    ''' Attaching a task also makes sure its folder defines the Talneno fields; the fields on the
    ''' task itself are left to CheckOrAddUDFs.
    ''' </summary>
    Public Sub SetTask(ByVal task As Outlook.TaskItem)
        DBX.debugOutln("TalnenoTask::SetTask entry. Task size " & task.Size.ToString)
        Assert.AssertTrue(task IsNot Nothing, Assert.AssertIDs.ASSERT_707)

        ' Clearing the cache forces the UDFs property to fetch the newly attached task's
        ' collection instead of returning the previous task's one.
        m_UDFs = Nothing    'Does not appear to be necessary, but is probably a good idea and was present in the original code.
        m_task = task
        ' addUDFsToFolder finds the folder through m_task, so it must run after m_task is
        ' assigned.
        addUDFsToFolder()
        DBX.debugOutln("TalnenoTask::SetTask exit")
    End Sub

    ''' <summary>
    ''' Attaches only when no task is held; a task that is already attached is kept even if a
    ''' different one is passed.
    ''' </summary>
    Public Sub SetTaskIfNecessary(ByVal task As Outlook.TaskItem)
        If (IsInitialised() = False) Then
            SetTask(task)
        End If
    End Sub

    ''' <summary>
    ''' callerID is only written to the debug output, identifying which call site released the task.
    ''' </summary>
    Public Sub Destruct(ByVal callerID As Integer)
        Dim wasInitialised As Boolean = (m_task IsNot Nothing)

        DBX.debugOutln("TalnenoTask::Destruct " & callerID.ToString & " " & wasInitialised.ToString)

        ' Both references are dropped together so that no cached field collection outlives its
        ' task.
        m_UDFs = Nothing
        m_task = Nothing
        ' From here on, Task and UDFs fail their assertions, while IsInitialised simply returns
        ' False.
        m_destructed = True
        ' Asks the runtime to collect straight away, so the released Outlook objects need not wait
        ' for a later collection.
        GC.Collect()
    End Sub

    Public ReadOnly Property Task() As Outlook.TaskItem
        Get
            ' Asserts on m_destructed, not on m_task, so before any task is set this returns
            ' Nothing without complaint.
            Assert.AssertTrue(m_destructed = False, Assert.AssertIDs.ASSERT_743)
            Return m_task
        End Get
    End Property

    Public Function IsInitialised() As Boolean
        ' Checks only m_task, so a destructed instance also reports False here.
        Return (m_task IsNot Nothing)
    End Function

    Public ReadOnly Property Subject() As String
        Get
            ' Goes through Task, so reading Subject after Destruct trips the same assertion.
            Return OutlookObjLib.SafeSubject(Task)
        End Get
    End Property

    '=================================
    ' Properties relating to User Defined Fields (UDFs)
    '=================================

    Private ReadOnly Property UDFs() As Outlook.UserProperties
        Get
            Assert.AssertTrue(m_task IsNot Nothing, Assert.AssertIDs.ASSERT_709)
            Assert.AssertTrue(m_destructed = False, Assert.AssertIDs.ASSERT_744)

            ' Fetches the collection once per attached task and reuses it on later calls, until
            ' SetTask or Destruct clears it.
            If (m_task IsNot Nothing AndAlso m_UDFs Is Nothing) Then
                m_UDFs = m_task.UserProperties
            End If

            ' Fires when m_task is Nothing, because then nothing was fetched above.
            Assert.AssertTrue(m_UDFs IsNot Nothing, Assert.AssertIDs.ASSERT_751)
            Return m_UDFs
        End Get
    End Property

    ''' <summary>
    ''' This function is called when one of our property fields has the same name but different type as an existing UDF.  If we have not
    ''' already alerted the user about this field, we display the required error message and add the field name to the list so that we
    ''' know not to display it again.  In either case an ArgumentException is thrown.
    ''' </summary>
    Private Sub UDFErrMsgBox(ByRef baseMsg As String, ByRef UDFname As String, ByVal UDFtype As Outlook.OlUserPropertyType, Optional ByVal existingUDFtype As Outlook.OlUserPropertyType = Outlook.OlUserPropertyType.olText)
        ' The semicolons keep a name apart from longer names that contain it. With ";Min Split;"
        ' already listed, a clash on Split searches for ";Split;", which is not found, so Split is
        ' still reported.
        Dim entryName As String = ";" & UDFname & ";"
        Dim msg As String
        ' sm_UDFsAlerted is Shared, so each clashing field is reported once for all TalnenoTask
        ' instances in the process, not once per task.
        Dim errMsgNeeded As Boolean = sm_UDFsAlerted.Contains(entryName) = False

        ' The instance is flagged on every clash, whether or not a message is shown, so
        ' CheckOrAddUDFs returns False even when the alert is suppressed.
        m_dodgyUDFs = True
        If errMsgNeeded Then
            ' The template holds the <subj> and <udf> placeholders, and baseMsg can add
            ' <existingType> and <TLtype>. All four are filled below, and a Replace for a
            ' placeholder that baseMsg does not contain changes nothing.
            msg = "Talneno cannot process task """ & "<subj>" & """. This is because there is a clash with the user defined field """ & "<udf>" & """. " & baseMsg
            msg = msg.Replace("<subj>", OutlookObjLib.SafeSubject(m_task))
            msg = msg.Replace("<udf>", UDFname)
            ' existingUDFtype defaults to olText, so it names the task's real field type only when
            ' the caller passes prop.Type, as the task-level message in CheckOrAddUDF2 does.
            msg = msg.Replace("<existingType>", existingUDFtype.ToString)
            msg = msg.Replace("<TLtype>", UDFtype.ToString)
            msg &= vbCrLf & ""
            msg &= vbCrLf & "To avoid a mass of alerts, this message will not be redisplayed if other tasks cannot be converted for the same reason."
            MsgBoxOK(msg, MessageBoxIcon.Exclamation)

            ' Recorded after the message is shown, so later clashes on this name, from any task,
            ' go straight to the throw.
            sm_UDFsAlerted &= entryName
        End If

        ' Always reached. The exception, whose message is the field name, aborts the caller's run
        ' of CheckOrAddUDF2 calls and is caught in CheckOrAddUDFs, which turns it into a False
        ' result.
        Throw New ArgumentException(UDFname)
    End Sub

    ''' <summary>
    ''' Runs the OutlookUDF check for one field and turns its result into this class's state. An
    ''' added field sets m_UDFadded, and either kind of type clash goes to UDFErrMsgBox, which
    ''' throws. Any other result leaves the state alone and returns normally.
    ''' </summary>
    Private Sub CheckOrAddUDF2(ByRef UDFs As Outlook.UserProperties, ByRef UDFname As String, ByVal UDFtype As Outlook.OlUserPropertyType,
                               ByVal addUDF As Boolean, Optional ByVal defaultValue As Object = Nothing, Optional ByVal integerOK As Boolean = False)
        Dim res As CheckOrAddUDFresult
        Dim prop As Outlook.UserProperty

        ' res is filled through the first argument. prop is tested for Nothing below to choose
        ' between the folder-level and the task-level message.
        prop = CheckOrAddUDF(res, UDFs, UDFname, UDFtype, addUDF, defaultValue, integerOK)       ' Defined in OutlookUDF

        Select Case res
            Case CheckOrAddUDFresult.UDFadded
                m_UDFadded = True

            Case CheckOrAddUDFresult.UDFaddError
                UDFErrMsgBox("Talneno requires this field to be of type <TLtype>, but a field of the same name and a different type already exists in this folder.", UDFname, UDFtype)

            Case CheckOrAddUDFresult.UDFtypeError
                ' Without a task field to inspect, the same folder-level wording as an add error
                ' is used.
                If prop Is Nothing Then
                    UDFErrMsgBox("Talneno requires this field to be of type <TLtype>, but a field of the same name and a different type already exists in this folder.", UDFname, UDFtype)
                Else
                    ' The task already has a field of this name, so its actual type is passed for
                    ' the <existingType> placeholder.
                    UDFErrMsgBox("This field name is used by Talneno, but it is already in use on this task, with a type of <existingType>. Talneno requires this field to be of type <TLtype>.", UDFname, UDFtype, prop.Type)
                End If
        End Select
    End Sub

    '================================================
    ' Storing Talneno UDFs in the Task Folder
    '================================================

    Public Sub addUDFsToFolder()
        ' Makes sure the folder holding the task defines every Talneno field. The names and types
        ' here mirror the per-task list in CheckOrAddUDFs.
        Dim fldr As Outlook.Folder = OutlookObjLib.GetParent(m_task)
        Dim udfs As Outlook.UserDefinedProperties

        ' GetParent can give Nothing, in which case the default Tasks folder from the global
        ' namespace is used instead.
        If fldr Is Nothing Then
            ' For newly-created tasks, TaskFolder.Folder seems to give null, so we have to do it this way.
            fldr = TryCast(g_nameSpace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderTasks), Outlook.Folder)
        End If

        ' If neither the task's parent nor the default Tasks folder is available, no folder fields
        ' are added.
        If fldr IsNot Nothing Then
            udfs = fldr.UserDefinedProperties()
            ' See if they are already defined by the folder.  If they are then we assume
            ' that they were created correctly and are left alone.
            If ((udfs.Item("@Sequence") Is Nothing) Or (udfs.Item("Constraint") Is Nothing) Or (udfs.Item("Ignore Task") Is Nothing)) Then

                ' Any one of the three probe fields being missing causes the whole list to be
                ' added. With all three present the rest are not checked, so a name appended here
                ' only reaches folders where one of the probes is missing. Each failed add is
                ' shown by AddFolderUDF and the list carries on.
                AddFolderUDF(udfs, "Week Commencing", Outlook.OlUserPropertyType.olDateTime)
                AddFolderUDF(udfs, "Scheduled Start", Outlook.OlUserPropertyType.olDateTime)
                AddFolderUDF(udfs, "Scheduled End", Outlook.OlUserPropertyType.olDateTime)
                AddFolderUDF(udfs, "Constraint", Outlook.OlUserPropertyType.olText)
                AddFolderUDF(udfs, "Constraint Date", Outlook.OlUserPropertyType.olDateTime)
                AddFolderUDF(udfs, "Missed Constraint", Outlook.OlUserPropertyType.olDuration)
                AddFolderUDF(udfs, "@ConTime", Outlook.OlUserPropertyType.olDateTime)
                AddFolderUDF(udfs, "@Prefix", Outlook.OlUserPropertyType.olText)
                AddFolderUDF(udfs, "Actual Start", Outlook.OlUserPropertyType.olDateTime)
                AddFolderUDF(udfs, "Work Remaining", Outlook.OlUserPropertyType.olDuration)
                AddFolderUDF(udfs, "Hours Remaining", Outlook.OlUserPropertyType.olNumber)
                AddFolderUDF(udfs, "Remind", Outlook.OlUserPropertyType.olYesNo)
                AddFolderUDF(udfs, "Remind Minutes", Outlook.OlUserPropertyType.olDuration)
                AddFolderUDF(udfs, "@PrevTotalWork", Outlook.OlUserPropertyType.olDuration)
                AddFolderUDF(udfs, "@Sequence", Outlook.OlUserPropertyType.olText)
                AddFolderUDF(udfs, "Ignore Task", Outlook.OlUserPropertyType.olYesNo)
                AddFolderUDF(udfs, "@Version", Outlook.OlUserPropertyType.olNumber)
                AddFolderUDF(udfs, "@DontWarnZeroWork", Outlook.OlUserPropertyType.olYesNo)
                AddFolderUDF(udfs, "Split", Outlook.OlUserPropertyType.olYesNo)
                AddFolderUDF(udfs, "Min Split", Outlook.OlUserPropertyType.olDuration)

                AddFolderUDF(udfs, "A1", Outlook.OlUserPropertyType.olText)
                AddFolderUDF(udfs, "ABC", Outlook.OlUserPropertyType.olText)

                AddFolderUDF(udfs, "@99", Outlook.OlUserPropertyType.olNumber)
                AddFolderUDF(udfs, "Project", Outlook.OlUserPropertyType.olText)
                AddFolderUDF(udfs, "Working Hours", Outlook.OlUserPropertyType.olText)

                AddFolderUDF(udfs, "@PrevAW", Outlook.OlUserPropertyType.olDuration)
                AddFolderUDF(udfs, "@PrevPC", Outlook.OlUserPropertyType.olDuration)
                AddFolderUDF(udfs, "@CTEs", Outlook.OlUserPropertyType.olInteger)
                AddFolderUDF(udfs, "@AWviaCTE", Outlook.OlUserPropertyType.olYesNo)

                AddFolderUDF(udfs, "Show as", Outlook.OlUserPropertyType.olText)

                AddFolderUDF(udfs, "Task Priority", Outlook.OlUserPropertyType.olNumber)

                AddFolderUDF(udfs, "@InitialStart", Outlook.OlUserPropertyType.olNumber)
                AddFolderUDF(udfs, "@InitialDue", Outlook.OlUserPropertyType.olNumber)

                AddFolderUDF(udfs, "@Precedence", Outlook.OlUserPropertyType.olText)

                ' Version 0.2.0.17: Add UDFs for Task Limits
                AddFolderUDF(udfs, "Max Time Per Day", Outlook.OlUserPropertyType.olDuration)
                AddFolderUDF(udfs, "Max Time Per Week", Outlook.OlUserPropertyType.olDuration)

                ' Version 0.2.0.25: Add UDFs for Work-To goals
                AddFolderUDF(udfs, "Work To", Outlook.OlUserPropertyType.olDateTime)
                AddFolderUDF(udfs, "@WorkToTime", Outlook.OlUserPropertyType.olDateTime)

                AddFolderUDF(udfs, "@TaskEntryID", Outlook.OlUserPropertyType.olText)

                AddFolderUDF(udfs, "@Init", Outlook.OlUserPropertyType.olNumber)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks each Talneno field on the task, and creates missing ones when addUDFs is True. The
    ''' result is True only if every check in this pass passed and no clash has ever been recorded
    ''' on this instance.
    ''' </summary>
    Public Function CheckOrAddUDFs(ByVal addUDFs As Boolean) As Boolean
        Dim currentUDFs As Outlook.UserProperties
        Dim ok As Boolean = True

        Try
            ' Takes the collection straight from m_task rather than through the cached UDFs
            ' property, so those assertions are skipped; a Nothing task raises here and is caught
            ' below as a general exception, giving False.
            currentUDFs = m_task.UserProperties
            ' The global flag is raised for the duration of the checks and lowered after the Try
            ' in every outcome, because both catches swallow the exception.
            g_addingUDFsToNewTask = True
            m_UDFadded = False

            ' Create or check for standard/"user-visible" UDFs
            ' =================================================

            CheckOrAddUDF2(currentUDFs, "Week Commencing", Outlook.OlUserPropertyType.olDateTime, addUDFs)
            CheckOrAddUDF2(currentUDFs, "Scheduled Start", Outlook.OlUserPropertyType.olDateTime, addUDFs)
            CheckOrAddUDF2(currentUDFs, "Scheduled End", Outlook.OlUserPropertyType.olDateTime, addUDFs)
            CheckOrAddUDF2(currentUDFs, "Constraint", Outlook.OlUserPropertyType.olText, addUDFs)
            CheckOrAddUDF2(currentUDFs, "Constraint Date", Outlook.OlUserPropertyType.olDateTime, addUDFs)
            CheckOrAddUDF2(currentUDFs, "Missed Constraint", Outlook.OlUserPropertyType.olDuration, addUDFs)
            CheckOrAddUDF2(currentUDFs, "@ConTime", Outlook.OlUserPropertyType.olDateTime, addUDFs)
            CheckOrAddUDF2(currentUDFs, "@Prefix", Outlook.OlUserPropertyType.olText, addUDFs)
            CheckOrAddUDF2(currentUDFs, "Actual Start", Outlook.OlUserPropertyType.olDateTime, addUDFs)
            CheckOrAddUDF2(currentUDFs, "Work Remaining", Outlook.OlUserPropertyType.olDuration, addUDFs)
            CheckOrAddUDF2(currentUDFs, "Hours Remaining", Outlook.OlUserPropertyType.olNumber, addUDFs)
            CheckOrAddUDF2(currentUDFs, "Remind", Outlook.OlUserPropertyType.olYesNo, addUDFs)
            CheckOrAddUDF2(currentUDFs, "Remind Minutes", Outlook.OlUserPropertyType.olDuration, addUDFs)
            CheckOrAddUDF2(currentUDFs, "@PrevTotalWork", Outlook.OlUserPropertyType.olDuration, addUDFs)
            CheckOrAddUDF2(currentUDFs, "@Sequence", Outlook.OlUserPropertyType.olText, addUDFs)
            ' True is passed as defaultValue for Ignore Task; every other field leaves that
            ' argument at Nothing.
            CheckOrAddUDF2(currentUDFs, "Ignore Task", Outlook.OlUserPropertyType.olYesNo, addUDFs, True)
            CheckOrAddUDF2(currentUDFs, "@Version", Outlook.OlUserPropertyType.olNumber, addUDFs)
            CheckOrAddUDF2(currentUDFs, "@DontWarnZeroWork", Outlook.OlUserPropertyType.olYesNo, addUDFs)
            CheckOrAddUDF2(currentUDFs, "Split", Outlook.OlUserPropertyType.olYesNo, addUDFs)
            CheckOrAddUDF2(currentUDFs, "Min Split", Outlook.OlUserPropertyType.olDuration, addUDFs)

            CheckOrAddUDF2(currentUDFs, "A1", Outlook.OlUserPropertyType.olText, addUDFs)
            CheckOrAddUDF2(currentUDFs, "ABC", Outlook.OlUserPropertyType.olText, addUDFs)

            ' integerOK is True here and for @PrevPC only; every other field uses the False
            ' default.
            CheckOrAddUDF2(currentUDFs, "@99", Outlook.OlUserPropertyType.olNumber, addUDFs, , True)
            CheckOrAddUDF2(currentUDFs, "Project", Outlook.OlUserPropertyType.olText, addUDFs)
            CheckOrAddUDF2(currentUDFs, "Working Hours", Outlook.OlUserPropertyType.olText, addUDFs)

            CheckOrAddUDF2(currentUDFs, "@PrevAW", Outlook.OlUserPropertyType.olDuration, addUDFs)
            CheckOrAddUDF2(currentUDFs, "@PrevPC", Outlook.OlUserPropertyType.olDuration, addUDFs, , True)
            CheckOrAddUDF2(currentUDFs, "@CTEs", Outlook.OlUserPropertyType.olInteger, addUDFs)
            CheckOrAddUDF2(currentUDFs, "@AWviaCTE", Outlook.OlUserPropertyType.olYesNo, addUDFs)

            CheckOrAddUDF2(currentUDFs, "Show as", Outlook.OlUserPropertyType.olText, addUDFs)
            CheckOrAddUDF2(currentUDFs, "Task Priority", Outlook.OlUserPropertyType.olNumber, addUDFs)

            ' @InitialStart and @InitialDue are used in this order.
            CheckOrAddUDF2(currentUDFs, "@InitialStart", Outlook.OlUserPropertyType.olNumber, addUDFs)
            CheckOrAddUDF2(currentUDFs, "@InitialDue", Outlook.OlUserPropertyType.olNumber, addUDFs)

            CheckOrAddUDF2(currentUDFs, "@Precedence", Outlook.OlUserPropertyType.olText, addUDFs)

            ' Version 0.2.0.17: Add UDFs for Task Limits
            CheckOrAddUDF2(currentUDFs, "Max Time Per Day", Outlook.OlUserPropertyType.olDuration, addUDFs)
            CheckOrAddUDF2(currentUDFs, "Max Time Per Week", Outlook.OlUserPropertyType.olDuration, addUDFs)

            ' Version 0.2.0.25: Add UDFs for Work-To goals
            CheckOrAddUDF2(currentUDFs, "Work To", Outlook.OlUserPropertyType.olDateTime, addUDFs)
            CheckOrAddUDF2(currentUDFs, "@WorkToTime", Outlook.OlUserPropertyType.olDateTime, addUDFs)

            ' Version 0.2.0.31: Add UDF for Task Entry ID
            CheckOrAddUDF2(currentUDFs, "@TaskEntryID", Outlook.OlUserPropertyType.olText, addUDFs)

            CheckOrAddUDF2(currentUDFs, "@Init", Outlook.OlUserPropertyType.olNumber, addUDFs)
        Catch ex As ArgumentException
            ok = False
        Catch ex As Exception
            ' Any other exception also gives False, with no message from this method.
            ok = False
        End Try

        g_addingUDFsToNewTask = False

        ' m_dodgyUDFs carries over between calls, so a clash from an earlier call still fails this
        ' one.
        If (m_dodgyUDFs) Then
            ok = False
        End If

        Return ok
    End Function

    ''' <summary>
    ''' Adds one folder field. A failure is shown with the full exception text and swallowed, so
    ''' addUDFsToFolder carries on with the next name.
    ''' </summary>
    Private Sub AddFolderUDF(ByVal UDFs As Outlook.UserDefinedProperties, ByRef UDFname As String, ByVal UDFtype As Outlook.OlUserPropertyType)
        Try
            ' When creating a folder UDF, the "Formula" (should be "Default Value"?) and
            ' "Add to Folders in all Views" options are not available so we just use the
            ' default values.
            UDFs.Add(UDFname, UDFtype)
        Catch ex As Exception
            MsgBoxOK("AddFolderUDF: " & UDFname & vbCrLf & ex.ToString, MessageBoxIcon.Asterisk)
        End Try
    End Sub

    Private Function GetTextUDF(ByVal fieldName As String, ByVal caller As GetUDFcaller) As String
        ' These readers all go through the cached UDFs property, so they assert if no task is
        ' attached or after Destruct; the caller tag is passed on to the shared reader.
        Return ReadTextUDF(UDFs, fieldName, caller)
    End Function

    Private Function GetDateUDF(ByVal fieldName As String, ByVal caller As GetUDFcaller) As DateTime
        Return ReadDateUDF(UDFs, fieldName, caller)
    End Function

    Private Function GetIntegerUDF(ByVal fieldName As String, ByVal caller As GetUDFcaller) As Integer
        Return ReadIntegerUDF(UDFs, fieldName, caller)
    End Function

    Private Function GetBoolUDF(ByVal fieldName As String, ByVal caller As GetUDFcaller) As Boolean
        Return ReadBoolUDF(UDFs, fieldName, caller)
    End Function

    Private Function GetDblUDF(ByVal fieldName As String, ByVal caller As GetUDFcaller) As Double
        Return ReadDblUDF(UDFs, fieldName, caller)
    End Function

    ''' <summary>
    ''' Writes one field, passing addUDF on to WriteUDF; every setter in this class passes True.
    ''' Returns WriteUDF's result, or False when it throws, in which case the error is shown to the
    ''' user instead of propagating.
    ''' </summary>
    Private Function SetUDF(ByVal UDFname As String, ByVal UDFtype As Outlook.OlUserPropertyType, ByVal newValue As Object, ByVal addUDF As Boolean, ByVal caller As SetUDFcaller) As Boolean
        Dim ret As Boolean = False
        Dim res As CheckOrAddUDFresult
        Try
            ret = WriteUDF(res, UDFs, UDFname, UDFtype, newValue, addUDF, caller)       ' res (1st parameter) is not meaningful here as WriteUDF is in OutlookUDF and hence gets its definition from there
            If ret Then
                ' Logged only when the write reported success.
                DBX.debugOutln("SetUDF /" & m_task.Subject & "/ " & UDFname & ": " & newValue.ToString & " " & caller.ToString)
            End If
        Catch ex As Exception
            ' The message is built from the task, the exception, the field name and the caller
            ' tag, so the user can tell which write failed.
            MsgBoxOK("Task: " & UDFerrMsg(m_task, ex, UDFname, caller), MessageBoxIcon.Exclamation)
        End Try
        Return ret
    End Function

    Public ReadOnly Property Constraint() As String
        Get
            Return GetTextUDF("Constraint", GetUDFcaller.GetUDF_10)
        End Get
    End Property

    Public Sub SetConstraint(ByVal value As String, ByVal caller As SetUDFcaller)
        SetUDF("Constraint", Outlook.OlUserPropertyType.olText, value, True, caller)
    End Sub

    Public ReadOnly Property SeqID() As String
        Get
            Return GetTextUDF("@Sequence", GetUDFcaller.GetUDF_11)
        End Get
    End Property

    Public Function SetSeqID(ByVal value As String, ByVal caller As SetUDFcaller) As Boolean
        Return SetUDF("@Sequence", Outlook.OlUserPropertyType.olText, value, True, caller)
    End Function

    ''' <summary>
    ''' Returns True if the task already has a SeqID.
    ''' </summary>
    Public Function SeqIDexists() As Boolean
        ' Unlike SeqID, this does not read the text. It only tests whether GetUDF returns
        ' something for the name.
        Return GetUDF(UDFs, "@Sequence") IsNot Nothing
    End Function

    Public ReadOnly Property Prefix() As String
        Get
            Return GetTextUDF("@Prefix", GetUDFcaller.GetUDF_42)
        End Get
    End Property

    Public Sub SetPrefix(ByVal value As String, ByVal caller As SetUDFcaller)
        SetUDF("@Prefix", Outlook.OlUserPropertyType.olText, value, True, caller)
    End Sub

    Public ReadOnly Property MissedCon() As Integer
        Get
            ' Missed Constraint is a duration field on the folder and is read here as an Integer.
            Return GetIntegerUDF("Missed Constraint", GetUDFcaller.GetUDF_44)
        End Get
    End Property

    Public Sub SetMissedCon(ByVal value As Integer, caller As SetUDFcaller)
        SetUDF("Missed Constraint", Outlook.OlUserPropertyType.olInteger, value, True, caller)
    End Sub

    Public ReadOnly Property TaskProject() As String
        Get
            Return GetTextUDF("Project", GetUDFcaller.GetUDF_12)
        End Get
    End Property

    Public Sub SetProject(ByVal value As String, caller As SetUDFcaller)
        SetUDF("Project", Outlook.OlUserPropertyType.olText, value, True, caller)
    End Sub

    Public ReadOnly Property WorkingHours() As String
        Get
            Return GetTextUDF("Working Hours", GetUDFcaller.GetUDF_29)
        End Get
    End Property

    Public Sub SetWorkingHours(ByVal value As String, caller As SetUDFcaller)
        SetUDF("Working Hours", Outlook.OlUserPropertyType.olText, value, True, caller)
    End Sub

    Public ReadOnly Property TaskEntryID() As String
        Get
            Return GetTextUDF("@TaskEntryID", GetUDFcaller.GetUDF_31)
        End Get
    End Property

    Public Sub SetTaskEntryID(ByVal value As String, caller As SetUDFcaller)
        SetUDF("@TaskEntryID", Outlook.OlUserPropertyType.olText, value, True, caller)
    End Sub

    Public ReadOnly Property A1() As String
        Get
            Return GetTextUDF("A1", GetUDFcaller.GetUDF_25)
        End Get
    End Property

    Public Sub SetA1(ByVal value As String, caller As SetUDFcaller)
        SetUDF("A1", Outlook.OlUserPropertyType.olText, value, True, caller)
    End Sub

    Public ReadOnly Property ABC() As String
        Get
            Return GetTextUDF("ABC", GetUDFcaller.GetUDF_32)
        End Get
    End Property

    Public Sub SetABC(ByVal value As String, caller As SetUDFcaller)
        SetUDF("ABC", Outlook.OlUserPropertyType.olText, value, True, caller)
    End Sub

    Public ReadOnly Property A99() As Integer
        Get
            Return GetIntegerUDF("@99", GetUDFcaller.GetUDF_33)
        End Get
    End Property

    Public Sub Set99(ByVal value As Integer, caller As SetUDFcaller)
        SetUDF("@99", Outlook.OlUserPropertyType.olNumber, value, True, caller)
    End Sub

    ''' <summary>When the task was actually started.</summary>
    Public ReadOnly Property ActualStart() As DateTime
        Get
            DBX.debugOutln("GetActualStart " & GetDateUDF("Actual Start", GetUDFcaller.GetUDF_13).ToString)
            ' The field is read twice, once for the debug line above and once for this result.
            Return GetDateUDF("Actual Start", GetUDFcaller.GetUDF_13)
        End Get
    End Property

    Public Function SetActualStart(ByVal value As DateTime, caller As SetUDFcaller) As Boolean
        DBX.debugOutln("SetActualStart " & value.ToString)
        Return SetUDF("Actual Start", Outlook.OlUserPropertyType.olDateTime, value, True, caller)
    End Function

    Public Function ClearActualStart(ByVal caller As SetUDFcaller) As Boolean
        ' Clearing writes InvalidDateValue into the field rather than removing it, so the field
        ' stays on the task; the other Clear methods below do the same.
        Return SetActualStart(InvalidDateValue, caller)
    End Function

    Public ReadOnly Property ScheduledStart() As DateTime
        Get
            Return GetDateUDF("Scheduled Start", GetUDFcaller.GetUDF_27)
        End Get
    End Property

    Public Function SetScheduledStart(ByVal value As DateTime, caller As SetUDFcaller) As Boolean
        Return SetUDF("Scheduled Start", Outlook.OlUserPropertyType.olDateTime, value, True, caller)
    End Function

    Public Function ClearScheduledStart(ByVal caller As SetUDFcaller) As Boolean
        Return SetScheduledStart(InvalidDateValue, caller)
    End Function

    Public ReadOnly Property ScheduledEnd() As DateTime
        Get
            Return GetDateUDF("Scheduled End", GetUDFcaller.GetUDF_28)
        End Get
    End Property

    Public Function SetScheduledEnd(ByVal value As DateTime, caller As SetUDFcaller) As Boolean
        Return SetUDF("Scheduled End", Outlook.OlUserPropertyType.olDateTime, value, True, caller)
    End Function

    Public Function ClearScheduledEnd(ByVal caller As SetUDFcaller) As Boolean
        Return SetScheduledEnd(InvalidDateValue, caller)
    End Function

    Public ReadOnly Property WeekCommencing() As DateTime
        Get
            Return GetDateUDF("Week Commencing", GetUDFcaller.GetUDF_43)
        End Get
    End Property

    Public Function SetWeekCommencing(ByVal value As DateTime, caller As SetUDFcaller) As Boolean
        Return SetUDF("Week Commencing", Outlook.OlUserPropertyType.olDateTime, value, True, caller)
    End Function

    Public Function ClearWeekCommencing(ByVal caller As SetUDFcaller) As Boolean
        Return SetWeekCommencing(InvalidDateValue, caller)
    End Function

    Public ReadOnly Property ConstraintDate() As DateTime
        Get
            Return GetDateUDF("Constraint Date", GetUDFcaller.GetUDF_14)
        End Get
    End Property

    Public Function SetConstraintDate(ByVal value As DateTime, caller As SetUDFcaller) As Boolean
        Return SetUDF("Constraint Date", Outlook.OlUserPropertyType.olDateTime, value, True, caller)
    End Function

    Public Function ClearConstraintDate(ByVal caller As SetUDFcaller) As Boolean
        Return SetConstraintDate(InvalidDateValue, caller)
    End Function

    Public ReadOnly Property ConstraintTime() As DateTime
        Get
            Return GetDateUDF("@ConTime", GetUDFcaller.GetUDF_15)
        End Get
    End Property

    Public Function SetConstraintTime(ByVal value As DateTime, caller As SetUDFcaller) As Boolean
        Return SetUDF("@ConTime", Outlook.OlUserPropertyType.olDateTime, value, True, caller)
    End Function

    Public Function ClearConstraintTime(ByVal caller As SetUDFcaller) As Boolean
        Return SetConstraintTime(InvalidDateValue, caller)
    End Function

    Public ReadOnly Property WorkTo() As DateTime
        Get
            Return GetDateUDF("Work To", GetUDFcaller.GetUDF_16)
        End Get
    End Property

    Public Sub SetWorkTo(ByVal value As DateTime, caller As SetUDFcaller)
        SetUDF("Work To", Outlook.OlUserPropertyType.olDateTime, value, True, caller)
    End Sub

    Public ReadOnly Property WorkToTime() As DateTime
        Get
            Return GetDateUDF("@WorkToTime", GetUDFcaller.GetUDF_17)
        End Get
    End Property

    Public Sub SetWorkToTime(ByVal value As DateTime, caller As SetUDFcaller)
        SetUDF("@WorkToTime", Outlook.OlUserPropertyType.olDateTime, value, True, caller)
    End Sub

    Public ReadOnly Property PrevPC() As Integer
        Get
            Return GetIntegerUDF("@PrevPC", GetUDFcaller.GetUDF_18)
        End Get
    End Property

    Public Sub SetPrevPC(ByVal value As Integer, caller As SetUDFcaller)
        SetUDF("@PrevPC", Outlook.OlUserPropertyType.olInteger, value, True, caller)
    End Sub

    Public ReadOnly Property CTEs() As CTE_FORM
        Get
            ' The stored value is one above the enum value. Stored 1 gives v = 0, AS_APPOINTMENTS,
            ' and stored 6 gives v = 5, AS_ADE_DUE_CON. Stored 0 gives v = -1 and stored 7 gives v
            ' = 6, both outside the test below, so AS_INVALID is returned.
            Dim v As Integer = GetIntegerUDF("@CTEs", GetUDFcaller.GetUDF_30) - 1
            Dim form As CTE_FORM = CTE_FORM.AS_INVALID

            If (v >= CTE_FORM.AS_APPOINTMENTS And v <= CTE_FORM.AS_ADE_DUE_CON) Then
                form = CType(v, CTE_FORM)
            End If

            Return form
        End Get
    End Property

    ''' <summary>The amount of work to be carried out on this task.</summary>
    Public ReadOnly Property WorkRemaining() As Integer
        Get
            ' Work Remaining is a duration field read as an Integer, while Hours Remaining below
            ' is a number field read as a Double.
            Return GetIntegerUDF("Work Remaining", GetUDFcaller.GetUDF_19)
        End Get
    End Property

    Public Sub SetWorkRemaining(ByVal value As Integer, caller As SetUDFcaller)
        SetUDF("Work Remaining", Outlook.OlUserPropertyType.olInteger, value, True, caller)
    End Sub

    Public ReadOnly Property MaxTimePerDay() As Integer
        Get
            Return GetIntegerUDF("Max Time Per Day", GetUDFcaller.GetUDF_38)
        End Get
    End Property

    Public Sub SetMaxTimePerDay(ByVal value As Integer, caller As SetUDFcaller)
        SetUDF("Max Time Per Day", Outlook.OlUserPropertyType.olInteger, value, True, caller)
    End Sub

    Public ReadOnly Property MaxTimePerWeek() As Integer
        Get
            Return GetIntegerUDF("Max Time Per Week", GetUDFcaller.GetUDF_37)
        End Get
    End Property

    Public Sub SetMaxTimePerWeek(ByVal value As Integer, caller As SetUDFcaller)
        SetUDF("Max Time Per Week", Outlook.OlUserPropertyType.olInteger, value, True, caller)
    End Sub

    ''' <summary>The amount of work remaining in hours.</summary>
    Public ReadOnly Property HoursRemaining() As Double
        Get
            ' Read as a Double because the field is an olNumber, so fractional hours such as 1.5
            ' are kept.
            Return GetDblUDF("Hours Remaining", GetUDFcaller.GetUDF_20)
        End Get
    End Property

    Public Sub SetHoursRemaining(ByVal value As Double, caller As SetUDFcaller)
        SetUDF("Hours Remaining", Outlook.OlUserPropertyType.olNumber, value, True, caller)
    End Sub

    Public ReadOnly Property PrevTotalWork() As Integer
        Get
            Return GetIntegerUDF("@PrevTotalWork", GetUDFcaller.GetUDF_21)
        End Get
    End Property

    Public Sub SetPrevTotalWork(ByVal value As Integer, caller As SetUDFcaller)
        SetUDF("@PrevTotalWork", Outlook.OlUserPropertyType.olInteger, value, True, caller)
    End Sub

    Public ReadOnly Property PrevActualWork() As Integer
        Get
            Return GetIntegerUDF("@PrevAW", GetUDFcaller.GetUDF_21)
        End Get
    End Property

    Public Sub SetPrevActualWork(ByVal value As Integer, caller As SetUDFcaller)
        SetUDF("@PrevAW", Outlook.OlUserPropertyType.olInteger, value, True, caller)
    End Sub

    ''' <summary>A flag to indicate that the user has chosen not to apply the Talneno algorithm to this task.</summary>
    Public ReadOnly Property IgnoreTask() As Boolean
        Get
            Return GetBoolUDF("Ignore Task", GetUDFcaller.GetUDF_22)
        End Get
    End Property

    ''' <summary>The negation of the Ignore Task flag. Read only.</summary>
    Public ReadOnly Property DontIgnoreTask() As Boolean
        Get
            ' Reads the field again on each access rather than holding a copy.
            Return IgnoreTask = False
        End Get
    End Property

    Public Sub SetIgnoreTask(ByVal value As Boolean, ByVal caller As SetUDFcaller)
        SetUDF("Ignore Task", Outlook.OlUserPropertyType.olYesNo, value, True, caller)
    End Sub

    Public ReadOnly Property CanSplit() As Boolean
        Get
            Return GetBoolUDF("Split", GetUDFcaller.GetUDF_34)
        End Get
    End Property

    Public Sub SetCanSplit(ByVal value As Boolean, ByVal caller As SetUDFcaller)
        SetUDF("Split", Outlook.OlUserPropertyType.olYesNo, value, True, caller)
    End Sub

    Public ReadOnly Property MinSplit() As Integer
        Get
            Return GetIntegerUDF("Min Split", GetUDFcaller.GetUDF_35)
        End Get
    End Property

    Public Sub SetMinSplit(ByVal value As Integer, ByVal caller As SetUDFcaller)
        SetUDF("Min Split", Outlook.OlUserPropertyType.olInteger, value, True, caller)
    End Sub

    Public ReadOnly Property Reminder() As Boolean
        Get
            Return GetBoolUDF("Remind", GetUDFcaller.GetUDF_23)
        End Get
    End Property

    Public Sub SetReminder(ByVal value As Boolean, ByVal caller As SetUDFcaller)
        SetUDF("Remind", Outlook.OlUserPropertyType.olYesNo, value, True, caller)
    End Sub

    Public ReadOnly Property RemindMinutes() As Integer
        Get
            Return GetIntegerUDF("Remind Minutes", GetUDFcaller.GetUDF_36)
        End Get
    End Property

    Public Sub SetRemindMinutes(ByVal value As Integer, ByVal caller As SetUDFcaller)
        SetUDF("Remind Minutes", Outlook.OlUserPropertyType.olInteger, value, True, caller)
    End Sub

    Public ReadOnly Property CTEeditedAW() As Boolean
        Get
            Return GetBoolUDF("@AWviaCTE", GetUDFcaller.GetUDF_24)
        End Get
    End Property

    Public Sub SetCTEeditedAW(ByVal value As Boolean, ByVal caller As SetUDFcaller)
        SetUDF("@AWviaCTE", Outlook.OlUserPropertyType.olYesNo, value, True, caller)
    End Sub

    Public ReadOnly Property TaskInit() As TASK_INIT
        Get
            ' The field is an olNumber, so it is read as a Double. CInt rounds it to the nearest
            ' integer before the cast to the flags type.
            TaskInit = CType(CInt(GetDblUDF("@Init", GetUDFcaller.GetUDF_39)), TASK_INIT)
        End Get
    End Property

    Public Sub SetTaskInit(ByVal bit As TASK_INIT, ByVal caller As SetUDFcaller)
        ' Read, modify and write: a current 1 (TI_SPLIT_DONE) with bit 2 gives 3, and passing a
        ' bit that is already set leaves the value unchanged. Nothing in this class clears a bit.
        Dim tskInit As TASK_INIT = TaskInit()

        tskInit = tskInit Or bit
        ' SetUDF's success flag is discarded, so a failed write shows only through the message
        ' that SetUDF displays.
        Call SetUDF("@Init", Outlook.OlUserPropertyType.olNumber, tskInit, True, caller)
    End Sub
End Class
