' Holds names and state shared across the whole add-in. TaskUDFs lists the user-defined field
' names read and written on task items, and GlobalLists keeps the shared Outlook objects, tracking
' lists and flags. Globals gives set-once access to the add-in and its factory, and builds the
' ribbon and form-region collections lazily. ThisFormRegionCollection finds the form regions for a
' given explorer or inspector window. Globals.Factory must be assigned before Ribbons is first
' read, and Globals.ThisAddIn before FormRegions.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Tools.Outlook

Public Module TaskUDFs
    ' Constant names for UDFs on task items. 

    ' Re-use existing names to get backwards compatibility.

    Public Const UDFSeqID As String = "@Sequence"
    ''' <summary>
    ''' These strings are field names stored on the items, so changing one would stop the code
    ''' finding values already saved under the old name.
    ''' </summary>
    Public Const UDFConstraint As String = "Constraint"
    Public Const UDFConDate As String = "Constraint Date"
    Public Const UDFIgnore As String = "Ignore Task"
    Public Const UDFA1 As String = "A1"
    Public Const UDFABC As String = "ABC"
    Public Const UDF99 As String = "@99"

    Public Const UDFCanSplit As String = "Split"
    Public Const UDFReminder As String = "Remind"
    Public Const UDFWorkRem As String = "Work Remaining"
    Public Const UDFHoursRem As String = "Hours Remaining"
    Public Const UDFWeekComm As String = "Week Commencing"

    Public Const UDFSchedStart As String = "Scheduled Start"
    Public Const UDFSchedEnd As String = "Scheduled End"
    Public Const UDFMissedCon As String = "Missed Constraint"
    Public Const UDFConTime As String = "@ConTime"
    Public Const UDFPrefix As String = "@Prefix"

    Public Const UDFActualStart As String = "Actual Start"

    ' Minutes before reminder alert time that CTE reminder will be set.
    Public Const UDFRemindMinutes As String = "Remind Minutes"
    Public Const UDFPrevTotalWork As String = "@PrevTotalWork"
    Public Const UDFVersion As String = "@Version"
    Public Const UDFDontWarnZeroWork As String = "@DontWarnZeroWork"
    Public Const UDFMinSplit As String = "Min Split"
    Public Const UDFWorkingHours As String = "Working Hours"
    Public Const UDFPrevAW As String = "@PrevAW"
    Public Const UDFPrevPC As String = "@PrevPC"
    Public Const UDFCTEs As String = "@CTEs"
    Public Const UDFCTEeditedAW As String = "@AWviaCTE"
    Public Const UDFShowAs As String = "Show as"

    ' Task Priority 1-10, High 1-4, Medium 5, Low 6-10
    Public Const UDFTaskPriority As String = "Task Priority"
    Public Const UDFInitialStart As String = "@InitialStart"
    Public Const UDFInitialDue As String = "@InitialDue"
    Public Const UDFUsageCount As String = "@Precedence"
    Public Const UDFMaxTimePerDay As String = "Max Time Per Day"
    Public Const UDFMaxTimePerWeek As String = "Max Time Per Week"

    ' The acceptable end date of the work being planned. 
    Public Const UDFWorkTo As String = "Work To"

    ' The time the above work will be done.
    Public Const UDFWorkToTime As String = "@WorkToTime"

    ' Initial state.
    Public Const UDFInit As String = "@Init"

    ' The project that the task relates to
    Public Const UDFTaskProject As String = "Project"

    ' Don't want to define constants for UDFs that are strings because there isn't any reason to reference them per se.
    ' and there could be more than one - e.g. 'Remind 2', 'Remind 3'...

End Module

''' <summary>
''' Module members are shared by the whole add-in. g_openTaskList, g_explorerList and
''' g_openFormRegionList stay Nothing until assigned, which is why the explorer Close handler tests
''' for Nothing before using them.
''' </summary>
Friend Module GlobalLists
    Public g_openTaskList As OpenTaskList
    Public g_explorerList As ExplorerList
    Public g_openFormRegionList As OpenFormRegionList
    ''' <summary>
    ''' Starts False, so any check of it treats the add-in as unhealthy until code sets it.
    ''' </summary>
    Public g_AddInIsHealthy As Boolean = False
    Public g_addingUDFsToNewTask As Boolean = False
    Public g_Outlook As Outlook.Application = Nothing
    Public g_nameSpace As Outlook.NameSpace = Nothing
    Public g_ThisAddIn As ThisAddIn
    Public g_NoneLocale As String = ""
    Public g_rndGenerator As System.Random = New Random
End Module

<Global.System.Diagnostics.DebuggerNonUserCode(), Global.System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0")>
Partial Friend NotInheritable Class Globals

    ''' <summary>
    ''' The private constructor means Globals is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    Private Shared _ThisAddIn As ThisAddIn
    Friend Shared Property ThisAddIn() As ThisAddIn
        Get
            Return _ThisAddIn
        End Get
        Set(ByVal value As ThisAddIn)
            ' This setter and the Factory setter each accept one assignment. A second assignment,
            ' even of the same value, throws NotSupportedException, so the references cannot be
            ' swapped once set.
            If _ThisAddIn Is Nothing Then
                _ThisAddIn = value
            Else
                Throw New System.NotSupportedException()
            End If
        End Set
    End Property

    Private Shared _factory As Global.Microsoft.Office.Tools.Outlook.Factory
    Friend Shared Property Factory() As Global.Microsoft.Office.Tools.Outlook.Factory
        Get
            Return _factory
        End Get
        Set(ByVal value As Global.Microsoft.Office.Tools.Outlook.Factory)
            If _factory Is Nothing Then
                _factory = value
            Else
                Throw New System.NotSupportedException()
            End If
        End Set
    End Property

    Private Shared _ThisRibbonCollection As ThisRibbonCollection
    Friend Shared ReadOnly Property Ribbons() As ThisRibbonCollection

        Get
            ' Built on first read from the factory and then cached, so every later read returns
            ' the same collection. _factory must already be set, or the GetRibbonFactory call
            ' fails on Nothing.
            If _ThisRibbonCollection Is Nothing Then
                _ThisRibbonCollection = New ThisRibbonCollection(CType(_factory, Global.Microsoft.Office.Tools.Factory).GetRibbonFactory())
            End If
            Return _ThisRibbonCollection
        End Get

    End Property

    Private Shared _ThisFormRegionCollection As ThisFormRegionCollection
    Friend Shared ReadOnly Property FormRegions() As ThisFormRegionCollection

        Get
            ' Like Ribbons, this is created once, on first read. It asks Globals.ThisAddIn for its
            ' form regions, so ThisAddIn must be assigned first.
            If _ThisFormRegionCollection Is Nothing Then _
               _ThisFormRegionCollection = New ThisFormRegionCollection(Globals.ThisAddIn.GetFormRegions())
            Return _ThisFormRegionCollection
        End Get

    End Property

End Class

<Global.System.Diagnostics.DebuggerNonUserCode()>
Friend NotInheritable Class ThisFormRegionCollection
    Inherits FormRegionCollectionBase
    ''' <summary>
    ''' Passes the add-in's form-region list to the base collection unchanged.
    ''' </summary>
    Public Sub New(list As System.Collections.Generic.IList(Of Microsoft.Office.Tools.Outlook.IFormRegion))
        MyBase.New(list)
    End Sub

    ''' <summary>
    ''' Unlike the list held by the base class, each read asks ThisAddIn again for this explorer
    ''' window's regions, so the result is not cached.
    ''' </summary>
    Friend Default ReadOnly Property Item(explorer As Microsoft.Office.Interop.Outlook.Explorer) As WindowFormRegionCollection

        Get
            Return CType(Globals.ThisAddIn.GetFormRegions(explorer, GetType(WindowFormRegionCollection)), WindowFormRegionCollection)
        End Get

    End Property

    ''' <summary>
    ''' The same lookup as the explorer overload, keyed by an inspector window instead.
    ''' </summary>
    Friend Default ReadOnly Property Item(inspector As Microsoft.Office.Interop.Outlook.Inspector) As WindowFormRegionCollection

        Get
            Return CType(Globals.ThisAddIn.GetFormRegions(inspector, GetType(WindowFormRegionCollection)), WindowFormRegionCollection)
        End Get

    End Property

End Class
