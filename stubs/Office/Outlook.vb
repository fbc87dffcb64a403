' Stand-in for Outlook's object model (Microsoft.Office.Interop.Outlook): the interfaces the add-in calls.
Namespace Microsoft.Office.Interop.Outlook

    ''' <summary>
    ''' Only two of Outlook's object-class values are named here, while the real OlObjectClass has
    ''' many more; a Class value from any other kind of item therefore shows up as an unnamed number
    ''' of this enum.
    ''' </summary>
    Public Enum OlObjectClass
        olAppointment = 26
        olTask = 48
    End Enum

    Public Enum OlInspectorClose
        olSave = 0
        olDiscard = 1
        olPromptForSave = 2
    End Enum

    Public Enum OlDefaultFolders
        olFolderDeletedItems = 3
        olFolderCalendar = 9
        olFolderTasks = 13
    End Enum

    Public Enum OlUserPropertyType
        olText = 1
        olNumber = 3
        olDateTime = 5
        olYesNo = 6
        olDuration = 7
        olInteger = 20
    End Enum

    Public Enum OlItemType
        olAppointmentItem = 1
        olTaskItem = 3
    End Enum

    Public Enum OlTaskStatus
        olTaskNotStarted = 0
        olTaskInProgress = 1
        olTaskComplete = 2
        olTaskWaiting = 3
        olTaskDeferred = 4
    End Enum

    Public Enum OlTaskOwnership
        olNewTask = 0
        olDelegatedTask = 1
        olOwnTask = 2
    End Enum

    Public Enum OlImportance
        olImportanceLow = 0
        olImportanceNormal = 1
        olImportanceHigh = 2
    End Enum

    Public Enum OlBackStyle
        olBackStyleTransparent = 0
        olBackStyleOpaque = 1
    End Enum

    Public Enum OlContextMenu
        olItemContextMenu = 0
    End Enum

    Public Enum OlFormRegionMode
        olFormRegionRead = 0
        olFormRegionCompose = 1
        olFormRegionPreview = 2
    End Enum

    Public Enum OlFormRegionSize
        olFormRegionTypeSeparate = 0
        olFormRegionTypeAdjoining = 1
    End Enum

    Public Interface Application
        Function GetNamespace(ByVal Type As String) As [NameSpace]
        Function ActiveExplorer() As Explorer
        ReadOnly Property Inspectors As Inspectors
        ReadOnly Property Explorers As Explorers
        ReadOnly Property Version As String
        Event ItemContextMenuDisplay(ByVal CommandBar As Microsoft.Office.Core.CommandBar, ByVal Selection As Selection)
        Event ContextMenuClose(ByVal ContextMenu As OlContextMenu)
    End Interface

    Public Interface [NameSpace]
        Function GetDefaultFolder(ByVal FolderType As OlDefaultFolders) As MAPIFolder
        Function GetItemFromID(ByVal EntryIDItem As String, Optional ByVal EntryIDStore As Object = Nothing) As Object
        Function GetFolderFromID(ByVal EntryIDFolder As String, Optional ByVal EntryIDStore As Object = Nothing) As MAPIFolder
        Function PickFolder() As MAPIFolder
        Function CompareEntryIDs(ByVal FirstEntryID As String, ByVal SecondEntryID As String) As Boolean
        ReadOnly Property Categories As Categories
    End Interface

    Public Interface Explorer
        ReadOnly Property CurrentFolder As MAPIFolder
        ReadOnly Property Selection As Selection
        ReadOnly Property CommandBars As Microsoft.Office.Core.CommandBars
        Event Close()
        Event FolderSwitch()
        Event SelectionChange()
    End Interface

    Public Interface Explorers
        Inherits System.Collections.IEnumerable
        Event NewExplorer(ByVal Explorer As Explorer)
    End Interface

    Public Interface Inspector
        ReadOnly Property CurrentItem As Object
        ReadOnly Property Application As Application
        Sub SetCurrentFormPage(ByVal PageName As String)
        Event Close()
        Event Activate()
    End Interface

    Public Interface Inspectors
        Inherits System.Collections.IEnumerable
        Event NewInspector(ByVal Inspector As Inspector)
    End Interface

    ''' <summary>
    ''' Here a selection can only be enumerated, whereas Outlook's Selection also offers Count and
    ''' an indexed Item, so code built against this stub reaches selected items only through For
    ''' Each.
    ''' </summary>
    Public Interface Selection
        Inherits System.Collections.IEnumerable
    End Interface

    Public Interface MAPIFolder
        ReadOnly Property Items As Items
        ReadOnly Property DefaultItemType As OlItemType
        ReadOnly Property Name As String
        Function GetTable(Optional ByVal Filter As Object = Nothing, Optional ByVal TableContents As Object = Nothing) As Table
        ReadOnly Property EntryID As String
        ReadOnly Property StoreID As String
        ReadOnly Property Store As Store
        ReadOnly Property UserDefinedProperties As UserDefinedProperties
    End Interface

    Public Interface Folder
        Inherits MAPIFolder
    End Interface

    ''' <summary>
    ''' This Store exposes no members at all, unlike Outlook's Store, which has properties such as
    ''' DisplayName and StoreID; here it can only be held and passed along.
    ''' </summary>
    Public Interface Store
    End Interface

    Public Interface Items
        Inherits System.Collections.IEnumerable
        Function Find(ByVal Filter As String) As Object
        Function FindNext() As Object
        Function Restrict(ByVal Filter As String) As Items
        Sub Sort(ByVal [Property] As String, Optional ByVal Descending As Object = Nothing)
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(ByVal Index As Object) As Object
        Function Add(Optional ByVal Type As Object = Nothing) As Object
        Event ItemAdd(ByVal Item As Object)
        Event ItemChange(ByVal Item As Object)
    End Interface

    Public Interface _TaskItem
        Sub Display(Optional ByVal Modal As Object = Nothing)
    End Interface

    Public Interface TaskItem
        Inherits _TaskItem
        Property Subject As String
        ReadOnly Property EntryID As String
        Property TotalWork As Integer
        Property ActualWork As Integer
        Property PercentComplete As Integer
        Property Status As OlTaskStatus
        Property StartDate As Date
        Property DueDate As Date
        ReadOnly Property IsRecurring As Boolean
        ReadOnly Property Ownership As OlTaskOwnership
        Property Categories As String
        Property Importance As OlImportance
        Property ReminderSet As Boolean
        Property Complete As Boolean
        Property Body As String
        ReadOnly Property Role As String
        ReadOnly Property Companies As String
        ReadOnly Property ContactNames As String
        ReadOnly Property Attachments As Attachments
        ReadOnly Property MessageClass As String
        ReadOnly Property Size As Integer
        ReadOnly Property UserProperties As UserProperties
        ReadOnly Property Application As Application
        Sub Save()
        Event Write(ByRef Cancel As Boolean)
        Event PropertyChange(ByVal Name As String)
        Event CustomPropertyChange(ByVal Name As String)
    End Interface

    Public Interface AppointmentItem
        Property Subject As String
        Property Start As Date
        Property [End] As Date
        ReadOnly Property AllDayEvent As Boolean
        Property Body As String
        ReadOnly Property Attachments As Attachments
        ReadOnly Property EntryID As String
        ReadOnly Property UserProperties As UserProperties
        ReadOnly Property PropertyAccessor As PropertyAccessor
        Sub Save()
        Sub Delete()
        Function Copy() As Object
        Sub Close(ByVal SaveMode As OlInspectorClose)
        Event CustomPropertyChange(ByVal Name As String)
    End Interface

    Public Interface UserProperties
        Default ReadOnly Property Item(ByVal Index As Object) As UserProperty
        Function Add(ByVal Name As String, ByVal Type As OlUserPropertyType, Optional ByVal AddToFolderFields As Object = Nothing, Optional ByVal DisplayFormat As Object = Nothing) As UserProperty
    End Interface

    Public Interface UserProperty
        Property Value As Object
        ReadOnly Property Type As OlUserPropertyType
    End Interface

    Public Interface UserDefinedProperties
        Default ReadOnly Property Item(ByVal Index As Object) As UserDefinedProperty
        Function Add(ByVal Name As String, ByVal Type As OlUserPropertyType, Optional ByVal DisplayFormat As Object = Nothing, Optional ByVal Formula As Object = Nothing) As UserDefinedProperty
    End Interface

    ''' <summary>
    ''' This UserDefinedProperty is empty, while Outlook's version has Name, Type and Delete; what
    ''' UserDefinedProperties.Add or the indexer returns can only be compared with Nothing here.
    ''' </summary>
    Public Interface UserDefinedProperty
    End Interface

    Public Interface PropertyAccessor
        Sub SetProperty(ByVal SchemaName As String, ByVal Value As Object)
    End Interface

    Public Interface Table
        ReadOnly Property Columns As Columns
        ReadOnly Property EndOfTable As Boolean
        Function GetNextRow() As Row
    End Interface

    Public Interface Columns
        Sub RemoveAll()
        Function Add(ByVal Name As String) As Object
    End Interface

    Public Interface Row
        Function GetValues() As Object
    End Interface

    Public Interface Categories
        Inherits System.Collections.IEnumerable
        ReadOnly Property Count As Integer
    End Interface

    Public Interface Category
        ReadOnly Property Name As String
    End Interface

    ''' <summary>
    ''' This Attachments offers only Count, while Outlook's collection also has Item, Add and
    ''' Remove, so here attachments can be counted but not read or changed.
    ''' </summary>
    Public Interface Attachments
        ReadOnly Property Count As Integer
    End Interface

    ' The native form region and its controls; the VSTO stand-in builds them from the region's layout.
    Public Interface FormRegion
        ReadOnly Property Form As Object
        ReadOnly Property Application As Application
    End Interface

    Public Interface OlkControl
    End Interface

    Public Interface OlkTextBox
        Property Enabled As Boolean
        Property Text As String
    End Interface

    Public Interface OlkLabel
        Property Caption As String
        Property BackStyle As OlBackStyle
        Property ForeColor As UInteger
    End Interface

    Public Interface _OlkComboBox
        Property Enabled As Boolean
        Sub AddItem(ByVal ItemText As String, Optional ByVal Index As Object = Nothing)
    End Interface

    Public Interface OlkComboBox
        Inherits _OlkComboBox
    End Interface

    Public Interface OlkCheckBox
        Property Enabled As Boolean
        Property Value As Object
        Property Caption As String
        Event Click()
    End Interface

    Public Interface OlkListBox
        ReadOnly Property ListCount As Integer
        Function GetItem(ByVal Index As Integer) As String
        Sub SetItem(ByVal Index As Integer, ByVal Item As String)
        Function GetSelected(ByVal Index As Integer) As Boolean
        Sub SetSelected(ByVal Index As Integer, ByVal Selected As Boolean)
        Sub AddItem(ByVal ItemText As String, Optional ByVal Index As Object = Nothing)
        Sub Clear()
        Property Enabled As Boolean
        Event Change()
    End Interface

    Public Interface OlkDateControl
        Property Enabled As Boolean
        Property Text As String
    End Interface

    Public Interface OlkTimeControl
        Property Enabled As Boolean
        Event AfterUpdate()
    End Interface

    Public Interface OlkFrameHeader
    End Interface

End Namespace

' Stand-in for the MSForms controls a form region holds.
Namespace Microsoft.Vbe.Interop.Forms

    Public Interface Control
        Property Visible As Boolean
    End Interface

    Public Interface Image
        Event Click()
    End Interface

End Namespace
