' Exposes the add-in's settings as module properties that read their registry values lazily
' through RegistryUtils and cache them in private fields. Each cache has a "not yet read"
' sentinel: "?" for strings, a negative number for integers and enums, and a separate Invalid flag
' for Booleans. StringSetting, PositiveIntegerSetting and BoolSetting each do the check, read and
' store step. InvalidateSettingsCache puts the option caches back to their sentinels so that the
' next get rereads the registry. The few setters update the cache and save to the registry at
' once, and the executable and help file paths come from App Paths entries, not from the options
' key.
Option Explicit On
Option Strict On

Imports Microsoft.Win32

Public Module TalnenoSetting

    ''' <summary>
    ''' TP_INVALID is negative so PositiveIntegerSetting treats it as unread; TP_TASK_IF_NOTES is 1
    ''' and TP_TALNENO 2, and these numbers are what the registry holds.
    ''' </summary>
    Public Enum INITIAL_TOP_PAGE
        TP_INVALID = -1
        TP_TASK = 0
        TP_TASK_IF_NOTES
        TP_TALNENO
    End Enum

    ''' <summary>
    ''' Stored as a DWORD under Stage, where REG_STAGE_STARTED is 1; a missing value reads as
    ''' REG_STAGE_NONE.
    ''' </summary>
    Public Enum REG_STAGE
        REG_STAGE_NONE = 0
        REG_STAGE_STARTED
        REG_STAGE_DONE = 9
    End Enum

    Public Enum WKING_HRS_MATCH ' must match Ribbon's ToolStripItemsWorkHrsMatches
        ''' <summary>
        ''' The values 0 to 5 are what MatchHours holds; the cache's "not yet read" sentinel is -1,
        ''' not MATCH_INVALID.
        ''' </summary>
        MATCH_INVALID = 0
        MATCH_NONE
        MATCH_PROJ_ONLY
        MATCH_CAT_ONLY
        MATCH_CAT_PROJ
        MATCH_PROJ_CAT
    End Enum

#Region "Global"
    ''' <summary>
    ''' Leaves TalnenoExePath, HelpFilePathname and the open registry key untouched; alertStatus has
    ''' no cache to reset.
    ''' </summary>
    Public Sub InvalidateSettingsCache()
        m_TalnenoPro = -1

        m_keepProgressRecordInvalid = True
        m_closeCTEinvalid = True
        m_showProjectsInvalid = True
        m_updateStartAndDueInvalid = True
        m_snapInvalid = True
        m_enableTimesTokensInvalid = True
        m_MS_ADEsInvalid = True
        m_syncPriA1Invalid = True
        m_defIgnoreTaskInvalid = True
        m_forceCategoryInvalid = True
        m_moveCompTasksInvalid = True
        m_clearSchedDatesIfIgnoredInvalid = True
        m_TalnenoTabAllFoldersInvalid = True

        m_tasksFolder = UNSET_STRING
        m_compTasksFolder = UNSET_STRING
        m_outputCalFolder = UNSET_STRING
        m_projects = UNSET_STRING
        m_hoursList = UNSET_STRING
        m_movedTaskFolders = UNSET_STRING
        m_movedCalendarFolders = UNSET_STRING
        m_labelMap = UNSET_STRING
        m_subjectTemplate = UNSET_STRING
        m_completedTemplate = UNSET_STRING
        m_subjectMsTemplate = UNSET_STRING
        m_completedMsTemplate = UNSET_STRING

        m_initialPage = INITIAL_TOP_PAGE.TP_INVALID
        ' -1 has no enum name; it only serves as the negative sentinel that PositiveIntegerSetting
        ' checks.
        m_regStage = CType(-1, REG_STAGE)
        m_matchHours = CType(-1, WKING_HRS_MATCH)
        m_snapMinutes = -1
        m_copyCatsToProject = -1
    End Sub

    ''' <summary>
    ''' Looks under App Paths for Talneno.exe, local machine first then current user, the reverse
    ''' of the options key order. With valueName Nothing the key's default value is read. Returns
    ''' Nothing or an empty string when neither entry exists.
    ''' </summary>
    Private Function GetAppPathValue(Optional ByVal valueName As String = Nothing) As String
        ' For example HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\App
        ' Paths\Talneno.exe; regAppPaths carries both backslashes.
        Const fullRegAppPaths = "HKEY_LOCAL_MACHINE" & regAppPaths & regExe
        ' Registry.GetValue returns Nothing when the key is absent and the "" default when only
        ' the value is absent, so CStr yields Nothing or ""; IsNullOrWhiteSpace catches both.
        Dim val = CStr(Registry.GetValue(fullRegAppPaths, valueName, ""))
        If String.IsNullOrWhiteSpace(val) Then
            Const fullRegAppPathsHKCU = "HKEY_CURRENT_USER" & regAppPaths & regExe
            val = CStr(Registry.GetValue(fullRegAppPathsHKCU, valueName, ""))
        End If
        Return val
    End Function

    ''' <summary>
    ''' An empty lookup result leaves the field empty, so each get retries App Paths until an entry
    ''' appears.
    ''' </summary>
    Public ReadOnly Property TalnenoExePath() As String
        Get
            If String.IsNullOrEmpty(m_TalnenoEXE) Then
                m_TalnenoEXE = GetAppPathValue()
            End If
            Return m_TalnenoEXE
        End Get
    End Property
    Private Const regAppPaths = "\Software\Microsoft\Windows\CurrentVersion\App Paths\"
    Private Const regExe = "Talneno.exe"
    Private m_TalnenoEXE As String
    ''' <summary>
    ''' Reads the DWORD named by regEdition once and uses 7 when it is missing; only the value 4
    ''' counts as Pro, so the default and every other number mean Std.
    ''' </summary>
    Public ReadOnly Property TalnenoPro() As Boolean
        Get
            ' A stored negative number is never cached, so it is reread on each get.
            If (m_TalnenoPro < 0) Then
                m_TalnenoPro = RegistryUtils.GetTalnenoOptionIDWORD(regEdition, 7)
            End If
            Return (m_TalnenoPro = 4)
        End Get
    End Property
    Public ReadOnly Property TalnenoStd() As Boolean
        Get
            Return Not TalnenoPro
        End Get
    End Property
    ''' <summary>
    ''' Reads the HelpFile value of the same App Paths key, retrying like TalnenoExePath while the
    ''' result is empty.
    ''' </summary>
    Public ReadOnly Property HelpFilePathname() As String
        Get
            If String.IsNullOrEmpty(m_TalnenoCHM) Then
                m_TalnenoCHM = GetAppPathValue(regCHM)
            End If
            Return m_TalnenoCHM
        End Get
    End Property
    Private Const regCHM = "HelpFile"
    Private m_TalnenoCHM As String

    ''' <summary>
    ''' Holds the DWORD read as an Int64; -1 means not read yet.
    ''' </summary>
    Private m_TalnenoPro As Int64 = -1
    Private Const regStage = "Stage"
    Private m_regStage As REG_STAGE = CType(-1, REG_STAGE)
    Public Enum DONT_TELL_ME As Long
        AS_CANT_FIND_CTEs = 262144
    End Enum
#End Region

    ''' <summary>
    ''' These are value names under the options key; renaming one leaves earlier saved values
    ''' unread.
    ''' </summary>
    Private Const regLabelMap = "LabelMap"
    Private Const regEdition = "Interface"
    Private Const regProgressRecord = "KeepProgressRecord"
    Private Const regCloseCTE = "closeCTE"
    Private Const regTasksFolder = "TasksFolder"
    Private Const regCompTasksFolder = "CompletedTasksFolder"
    Private Const regOutputCalFolder = "OutputCalFolder"
    Private Const regProjects = "Projects3"
    Private Const regHoursList = "HoursList"
    Private Const regShowProjects = "ShowProjects"
    Private Const regUpdateStartAndDue = "UpdateStartAndDue"
    Private Const regEnableTimesTokens = "enableTimesTokens"
    Private Const regSnap = "Snap"
    Private Const regSnapMinutes = "SnapMinutes"
    Private Const regSubjectTemplate = "SubjectTemplate"
    Private Const regCompletedTemplate = "CompletedTemplate"
    Private Const regSubjectMsTemplate = "SubjectMsTemplate"
    Private Const regCompletedMsTemplate = "CompletedMsTemplate"
    ''' <summary>
    ''' These defaults are returned only when the template value is missing from the registry.
    ''' </summary>
    Private Const defaultSubjectTemplate = "<AlignStartEndTime><TaskSubject> [<Work>]"
    Private Const defaultCompletedTemplate = "[X] <AlignStartEndTime><TaskSubject> [<TaskWorkDone>]"
    Private Const defaultSubjectMsTemplate = "<TaskSubject>"
    Private Const defaultCompletedMsTemplate = "[X] <TaskSubject>"

    ''' <summary>
    ''' A registry string that is exactly "?" can't be cached, so it is reread on every get.
    ''' </summary>
    Private Const UNSET_STRING As String = "?"


    Private Const regAlertStatus = "AlertStatus64"
    Private Const regMS_ADEs = "MSallDayEvents"
    Private Const regInitialPage = "InitialPage"
    Private Const regMatchHours = "MatchHours"
    Private Const regCopyCats = "copyCatsToProject"
    Private Const regSyncPriA1 = "SyncPriA1"
    Private Const regDefaultIgnore = "DefaultIgnore"
    Private Const regForceCategory = "ForceCategory"
    Private Const regMoveCompTasks = "MoveCompletedTasks"
    Private Const regClearSchedDatesIfIgnored = "clearSchedDatesIfIgnored"
    Private Const regTalnenoTabAllFolders = "TalnenoTabAllFolders"
    Private Const regMovedTaskFolders = "MovedTaskFolders"
    Private Const regMovedCalFolders = "MovedCalFolders"

    ''' <summary>
    ''' Each Boolean cache is paired with an Invalid flag, because every Boolean value is a real
    ''' setting and none can serve as a sentinel.
    ''' </summary>
    Private m_keepProgressRecordInvalid As Boolean = True
    Private m_keepProgressRecord As Boolean

    Private m_enableTimesTokens As Boolean
    Private m_enableTimesTokensInvalid As Boolean = True

    Private m_closeCTE As Boolean
    Private m_closeCTEinvalid As Boolean = True
    Private m_showProjects As Boolean
    Private m_showProjectsInvalid As Boolean = True
    Private m_updateStartAndDue As Boolean
    Private m_updateStartAndDueInvalid As Boolean = True
    Private m_snap As Boolean
    Private m_snapInvalid As Boolean = True
    Private m_snapMinutes As Integer = -1

    Private m_MS_ADEs As Boolean = False
    Private m_MS_ADEsInvalid As Boolean = True

    Private m_syncPriA1 As Boolean = False
    Private m_syncPriA1Invalid As Boolean = True
    ''' <summary>
    ''' This initial True is only a placeholder; with the Invalid flag set, the first get replaces
    ''' it with the registry value or the default.
    ''' </summary>
    Private m_defIgnoreTask As Boolean = True
    Private m_defIgnoreTaskInvalid As Boolean = True
    Private m_forceCategory As Boolean = False
    Private m_forceCategoryInvalid As Boolean = True
    Private m_moveCompTasks As Boolean = False
    Private m_moveCompTasksInvalid As Boolean = True
    Private m_clearSchedDatesIfIgnored As Boolean = False
    Private m_clearSchedDatesIfIgnoredInvalid As Boolean = True
    Private m_TalnenoTabAllFolders As Boolean = False
    Private m_TalnenoTabAllFoldersInvalid As Boolean = True

    Private m_initialPage As INITIAL_TOP_PAGE = INITIAL_TOP_PAGE.TP_INVALID
    Private m_matchHours As WKING_HRS_MATCH = CType(-1, WKING_HRS_MATCH)
    ''' <summary>
    ''' Negative means not read, as with the enum caches above.
    ''' </summary>
    Private m_copyCatsToProject As Integer = -1

    Private m_tasksFolder As String = UNSET_STRING
    Private m_compTasksFolder As String = UNSET_STRING
    Private m_outputCalFolder As String = UNSET_STRING
    Private m_projects As String = UNSET_STRING
    Private m_hoursList As String = UNSET_STRING
    Private m_movedTaskFolders As String = UNSET_STRING
    Private m_movedCalendarFolders As String = UNSET_STRING

    Private m_labelMap As String = UNSET_STRING
    Private m_subjectTemplate As String = UNSET_STRING
    Private m_completedTemplate As String = UNSET_STRING
    Private m_subjectMsTemplate As String = UNSET_STRING
    Private m_completedMsTemplate As String = UNSET_STRING

    ''' <summary>
    ''' setting is ByRef, so the read value lands straight in the caller's cache field; a missing
    ''' value caches defValue, so even the default is looked up only once.
    ''' </summary>
    Private Function StringSetting(ByRef setting As String, ByVal regName As String, ByVal defValue As String) As String
        If (setting = UNSET_STRING) Then
            setting = RegistryUtils.GetTalnenoOptionString(regName, defValue)
        End If
        Return setting
    End Function

    ''' <summary>
    ''' Any value of 0 or above is cached; for example, with m_snapMinutes at -1 and no SnapMinutes
    ''' value, 30 is read, stored and returned on later calls without a registry read.
    ''' </summary>
    Private Function PositiveIntegerSetting(ByRef setting As Integer, ByVal regName As String, ByVal defValue As Integer) As Integer
        If (setting < 0) Then
            setting = RegistryUtils.GetTalnenoOptionIDWORD(regName, defValue)
        End If
        Return setting
    End Function

    ''' <summary>
    ''' Clears the flag after one read, so later gets return the cache even when it came from
    ''' defValue.
    ''' </summary>
    Private Function BoolSetting(ByRef setting As Boolean, ByRef settingInvalid As Boolean, ByVal regName As String, ByVal defValue As Boolean) As Boolean
        If (settingInvalid = True) Then
            setting = RegistryUtils.GetTalnenoOptionBool(regName, defValue)
            settingInvalid = False
        End If
        Return setting
    End Function

#Region "Pro Settings"
    Public Property alertStatus() As Int64
        Get
            ' Not cached: every get reads the 8-byte binary value and returns 0 when it is
            ' missing.
            Return RegistryUtils.GetTalnenoOptionInt64(regAlertStatus, 0)
        End Get
        Set(value As Int64)
            RegistryUtils.SaveTalnenoOptionInt64(regAlertStatus, value)
        End Set
    End Property
    Public Property stage() As REG_STAGE
        Get
            ' PositiveIntegerSetting needs a ByRef Integer, so the enum is copied to a local and
            ' the result is cast back into the cache; matchHours and initialPage use the same
            ' pattern.
            Dim ps As Integer = CInt(m_regStage)
            ps = PositiveIntegerSetting(ps, regStage, 0)
            m_regStage = CType(ps, REG_STAGE)
            Return m_regStage
        End Get
        Set(value As REG_STAGE)
            ' The cache is set before the save, so the new value holds for this session even if
            ' the save reports an error.
            m_regStage = value
            RegistryUtils.SaveTalnenoOptionIDWORD(regStage, CInt(m_regStage))
        End Set
    End Property
    Public Property matchHours() As WKING_HRS_MATCH
        Get
            Dim ps As Integer = CInt(m_matchHours)
            ' A missing value gives MATCH_NONE (1).
            ps = PositiveIntegerSetting(ps, regMatchHours, WKING_HRS_MATCH.MATCH_NONE)
            m_matchHours = CType(ps, WKING_HRS_MATCH)
            Return m_matchHours
        End Get
        Set(value As WKING_HRS_MATCH)
            m_matchHours = value
            RegistryUtils.SaveTalnenoOptionIDWORD(regMatchHours, CInt(m_matchHours))
        End Set
    End Property
    Public ReadOnly Property copyCatsToProject() As Integer
        Get
            Return PositiveIntegerSetting(m_copyCatsToProject, regCopyCats, 0)
        End Get
    End Property
    Public ReadOnly Property initialPage() As INITIAL_TOP_PAGE
        Get
            Dim tp As Integer = CInt(m_initialPage)
            ' A missing value gives TP_TALNENO (2).
            tp = PositiveIntegerSetting(tp, regInitialPage, INITIAL_TOP_PAGE.TP_TALNENO)
            ' CType does no range check, so a stored number outside the enum, such as 7, comes
            ' back unchanged.
            m_initialPage = CType(tp, INITIAL_TOP_PAGE)
            Return m_initialPage
        End Get
    End Property
#End Region

    Public ReadOnly Property keepProgressRecord() As Boolean
        Get
            Return BoolSetting(m_keepProgressRecord, m_keepProgressRecordInvalid, regProgressRecord, False)
        End Get
    End Property
    Public ReadOnly Property closeCTE() As Boolean
        Get
            ' The default here is True, as for enableTimesTokens, snap, defaultIgnoreTask and
            ' clearSchedDatesIfIgnored; the other Boolean settings default to False.
            Return BoolSetting(m_closeCTE, m_closeCTEinvalid, regCloseCTE, True)
        End Get
    End Property
    Public Property showProjects() As Boolean
        Get
            Return BoolSetting(m_showProjects, m_showProjectsInvalid, regShowProjects, False)
        End Get
        Set(ByVal value As Boolean)
            ' The Invalid flag is left unchanged, so if showProjects was never read, the next get
            ' reads the registry instead of this field.
            m_showProjects = value
            RegistryUtils.SaveTalnenoOptionBool(regShowProjects, m_showProjects)
        End Set
    End Property
    Public ReadOnly Property updateStartAndDue() As Boolean
        Get
            Return BoolSetting(m_updateStartAndDue, m_updateStartAndDueInvalid, regUpdateStartAndDue, False)
        End Get
    End Property
    Public ReadOnly Property enableTimesTokens() As Boolean
        Get
            Return BoolSetting(m_enableTimesTokens, m_enableTimesTokensInvalid, regEnableTimesTokens, True)
        End Get
    End Property
    Public ReadOnly Property snap() As Boolean
        Get
            Return BoolSetting(m_snap, m_snapInvalid, regSnap, True)
        End Get
    End Property
    Public ReadOnly Property snapMinutes() As Integer
        Get
            ' A missing value gives 30; 0 is a valid cached value, and only negatives mean unread.
            Return PositiveIntegerSetting(m_snapMinutes, regSnapMinutes, 30)
        End Get
    End Property
    Public ReadOnly Property MSforADEs() As Boolean
        Get
            Return BoolSetting(m_MS_ADEs, m_MS_ADEsInvalid, regMS_ADEs, False)
        End Get
    End Property

    Public ReadOnly Property syncPriA1() As Boolean
        Get
            Return BoolSetting(m_syncPriA1, m_syncPriA1Invalid, regSyncPriA1, False)
        End Get
    End Property
    Public ReadOnly Property defaultIgnoreTask() As Boolean
        Get
            Return BoolSetting(m_defIgnoreTask, m_defIgnoreTaskInvalid, regDefaultIgnore, True)
        End Get
    End Property
    Public ReadOnly Property forceCategory() As Boolean
        Get
            Return BoolSetting(m_forceCategory, m_forceCategoryInvalid, regForceCategory, False)
        End Get
    End Property
    Public ReadOnly Property clearSchedDatesIfIgnored() As Boolean
        Get
            Return BoolSetting(m_clearSchedDatesIfIgnored, m_clearSchedDatesIfIgnoredInvalid, regClearSchedDatesIfIgnored, True)
        End Get
    End Property
    Public ReadOnly Property TalnenoTabAllFolders() As Boolean
        Get
            Return BoolSetting(m_TalnenoTabAllFolders, m_TalnenoTabAllFoldersInvalid, regTalnenoTabAllFolders, False)
        End Get
    End Property
    Public ReadOnly Property moveCompletedTasks() As Boolean
        Get
            Return BoolSetting(m_moveCompTasks, m_moveCompTasksInvalid, regMoveCompTasks, False)
        End Get
    End Property

    Public ReadOnly Property tasksFolder() As String
        Get
            ' A missing value gives an empty string, which is cached like any other value.
            Return StringSetting(m_tasksFolder, regTasksFolder, "")
        End Get
    End Property
    Public ReadOnly Property compTasksFolder() As String
        Get
            Return StringSetting(m_compTasksFolder, regCompTasksFolder, "")
        End Get
    End Property
    Public ReadOnly Property outputCalFolder() As String
        Get
            Return StringSetting(m_outputCalFolder, regOutputCalFolder, "")
        End Get
    End Property
    Public Property projects() As String
        Get
            ' The text is trimmed on each get; the cache and the registry keep the untrimmed text
            ' given to the setter.
            Return StringSetting(m_projects, regProjects, "").Trim()
        End Get
        Set(ByVal value As String)
            ' The cache is written before the save, so later gets skip the registry read unless
            ' the value is "?".
            m_projects = value
            RegistryUtils.SaveTalnenoOptionString(regProjects, m_projects)
        End Set
    End Property
    Public ReadOnly Property hoursList() As String
        Get
            ' Trimmed on each get, the same way as projects.
            Return StringSetting(m_hoursList, regHoursList, "").Trim()
        End Get
    End Property
    Public ReadOnly Property LabelMap() As String
        Get
            Return StringSetting(m_labelMap, regLabelMap, "")
        End Get
    End Property
    Public ReadOnly Property SubjectTemplate() As String
        Get
            ' Falls back to defaultSubjectTemplate only when the registry has no value; an empty
            ' stored string is returned as empty.
            Return StringSetting(m_subjectTemplate, regSubjectTemplate, defaultSubjectTemplate)
        End Get
    End Property
    Public ReadOnly Property CompletedTemplate() As String
        Get
            Return StringSetting(m_completedTemplate, regCompletedTemplate, defaultCompletedTemplate)
        End Get
    End Property
    Public ReadOnly Property SubjectMsTemplate() As String
        Get
            Return StringSetting(m_subjectMsTemplate, regSubjectMsTemplate, defaultSubjectMsTemplate)
        End Get
    End Property
    Public ReadOnly Property CompletedMsTemplate() As String
        Get
            Return StringSetting(m_completedMsTemplate, regCompletedMsTemplate, defaultCompletedMsTemplate)
        End Get
    End Property
    Public Property movedTaskFolders() As String
        Get
            Return StringSetting(m_movedTaskFolders, regMovedTaskFolders, "")
        End Get
        Set(value As String)
            ' The cache is written first and then saved, as with projects.
            m_movedTaskFolders = value
            RegistryUtils.SaveTalnenoOptionString(regMovedTaskFolders, m_movedTaskFolders)
        End Set
    End Property
    Public Property movedCalendarFolders() As String
        Get
            Return StringSetting(m_movedCalendarFolders, regMovedCalFolders, "")
        End Get
        Set(value As String)
            m_movedCalendarFolders = value
            ' The value is passed through the getter, which for any value other than "?" returns
            ' the field just set.
            RegistryUtils.SaveTalnenoOptionString(regMovedCalFolders, movedCalendarFolders)
        End Set
    End Property

End Module
