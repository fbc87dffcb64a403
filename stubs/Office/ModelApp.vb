' Stands in for Outlook's object model: the application, namespace, store, categories, inspectors, explorers and selection.
Namespace OutlookStub

    Public Class OutlookApp
        Implements Microsoft.Office.Interop.Outlook.Application
        Private ReadOnly m_inspectors As New OutlookInspectors(Me)
        Private ReadOnly m_explorers As New OutlookExplorers(Me)
        Private m_active As OutlookExplorer

        Public Event ItemContextMenuDisplay(CommandBar As Microsoft.Office.Core.CommandBar, Selection As Microsoft.Office.Interop.Outlook.Selection) Implements Microsoft.Office.Interop.Outlook.Application.ItemContextMenuDisplay
        Public Event ContextMenuClose(ContextMenu As Microsoft.Office.Interop.Outlook.OlContextMenu) Implements Microsoft.Office.Interop.Outlook.Application.ContextMenuClose
        Public Event InspectorOpened(insp As OutlookInspector)
        Public Event InspectorClosed(insp As OutlookInspector)

        Public Sub New()
            Session = New OutlookNameSpace(Me)
        End Sub

        ''' <summary>
        ''' Version is a fixed string that tests may overwrite; Outlook reports the build that is
        ''' actually installed.
        ''' </summary>
        Public Property Version As String = "14.0.0.7012"
        Public ReadOnly Property Session As OutlookNameSpace
        Public ReadOnly Property OpenInspectors As New List(Of OutlookInspector)
        Friend ReadOnly Property OpenExplorers As New List(Of OutlookExplorer)

        Private ReadOnly Property VersionRO As String Implements Microsoft.Office.Interop.Outlook.Application.Version
            Get
                Return Version
            End Get
        End Property

        ''' <summary>
        ''' The Type argument is ignored here and the one session is always returned, while Outlook
        ''' accepts only "MAPI".
        ''' </summary>
        Public Function GetNamespace(Type As String) As Microsoft.Office.Interop.Outlook.NameSpace Implements Microsoft.Office.Interop.Outlook.Application.GetNamespace
            Return Session
        End Function

        Public Function ActiveExplorer() As Microsoft.Office.Interop.Outlook.Explorer Implements Microsoft.Office.Interop.Outlook.Application.ActiveExplorer
            Return m_active
        End Function

        Public ReadOnly Property Inspectors As Microsoft.Office.Interop.Outlook.Inspectors Implements Microsoft.Office.Interop.Outlook.Application.Inspectors
            Get
                Return m_inspectors
            End Get
        End Property

        Public ReadOnly Property Explorers As Microsoft.Office.Interop.Outlook.Explorers Implements Microsoft.Office.Interop.Outlook.Application.Explorers
            Get
                Return m_explorers
            End Get
        End Property

        Public Function OpenInspector(item As Object) As OutlookInspector
            Dim insp = InspectorFor(item)
            If insp Is Nothing Then
                insp = New OutlookInspector(Me, item)
                OpenInspectors.Add(insp)
                m_inspectors.RaiseNew(insp)
                RaiseEvent InspectorOpened(insp)
            End If
            insp.Activate()
            Return insp
        End Function

        Public Sub CloseInspector(insp As OutlookInspector)
            insp.RaiseClose()
            RaiseEvent InspectorClosed(insp)
            OpenInspectors.Remove(insp)
        End Sub

        Public Function InspectorFor(item As Object) As OutlookInspector
            Return OpenInspectors.FirstOrDefault(Function(i) i.CurrentItem Is item)
        End Function

        Public Function OpenExplorer(folder As Microsoft.Office.Interop.Outlook.MAPIFolder) As OutlookExplorer
            Dim exp As New OutlookExplorer(folder)
            OpenExplorers.Add(exp)
            m_explorers.RaiseNew(exp)
            m_active = exp
            Return exp
        End Function

        Public Sub CloseExplorer(exp As OutlookExplorer)
            exp.RaiseClose()
            OpenExplorers.Remove(exp)
            If m_active Is exp Then m_active = OpenExplorers.LastOrDefault()
        End Sub

        Public Function ShowContextMenu(items As IEnumerable(Of Object)) As OutlookCommandBar
            Dim bar As New OutlookCommandBar("Context Menu")
            RaiseEvent ItemContextMenuDisplay(bar, New OutlookSelection(items))
            Return bar
        End Function

        Public Sub CloseContextMenu()
            RaiseEvent ContextMenuClose(Microsoft.Office.Interop.Outlook.OlContextMenu.olItemContextMenu)
        End Sub
    End Class

    Public Class OutlookNameSpace
        Implements Microsoft.Office.Interop.Outlook.NameSpace

        Friend Sub New(app As OutlookApp)
            Store = New OutlookStore(app)
        End Sub

        Public ReadOnly Property Store As OutlookStore
        Public Property PickFolderAnswer As Microsoft.Office.Interop.Outlook.MAPIFolder
        Public ReadOnly Property CategoryNames As New List(Of String)

        Public Function GetFolder(name As String) As OutlookFolder
            Return Store.Folders.FirstOrDefault(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function AddFolder(name As String, itemType As Microsoft.Office.Interop.Outlook.OlItemType) As OutlookFolder
            Return Store.AddFolder(name, itemType)
        End Function

        Public Function GetDefaultFolder(FolderType As Microsoft.Office.Interop.Outlook.OlDefaultFolders) As Microsoft.Office.Interop.Outlook.MAPIFolder Implements Microsoft.Office.Interop.Outlook.NameSpace.GetDefaultFolder
            Return Store.GetDefaultFolder(FolderType)
        End Function

        Public Function GetItemFromID(EntryIDItem As String, Optional EntryIDStore As Object = Nothing) As Object Implements Microsoft.Office.Interop.Outlook.NameSpace.GetItemFromID
            Dim item As OutlookItem = Nothing
            If Not InStore(EntryIDStore) OrElse EntryIDItem Is Nothing OrElse Not Store.ByID.TryGetValue(EntryIDItem, item) Then
                Throw NotFound("The operation failed. An object could not be found.")
            End If
            Return item
        End Function

        Public Function GetFolderFromID(EntryIDFolder As String, Optional EntryIDStore As Object = Nothing) As Microsoft.Office.Interop.Outlook.MAPIFolder Implements Microsoft.Office.Interop.Outlook.NameSpace.GetFolderFromID
            Dim f = Store.Folders.FirstOrDefault(Function(x) CompareEntryIDs(x.EntryID, EntryIDFolder))
            If f Is Nothing OrElse Not InStore(EntryIDStore) Then Throw NotFound("The operation failed. An object could not be found.")
            Return f
        End Function

        Private Function InStore(storeID As Object) As Boolean
            Return storeID Is Nothing OrElse CStr(storeID) = "" OrElse CompareEntryIDs(CStr(storeID), Store.StoreID)
        End Function

        ''' <summary>
        ''' No dialog is shown: the preset PickFolderAnswer is returned once and then cleared, so a
        ''' second call gives Nothing, as Outlook does when the user cancels the dialog.
        ''' </summary>
        Public Function PickFolder() As Microsoft.Office.Interop.Outlook.MAPIFolder Implements Microsoft.Office.Interop.Outlook.NameSpace.PickFolder
            Dim f = PickFolderAnswer
            PickFolderAnswer = Nothing
            Return f
        End Function

        ''' <summary>
        ''' Plain case-insensitive string equality here; Outlook asks the store provider, which can
        ''' report two different ID strings as the same object.
        ''' </summary>
        Public Function CompareEntryIDs(FirstEntryID As String, SecondEntryID As String) As Boolean Implements Microsoft.Office.Interop.Outlook.NameSpace.CompareEntryIDs
            Return String.Equals(FirstEntryID, SecondEntryID, StringComparison.OrdinalIgnoreCase)
        End Function

        Public ReadOnly Property Categories As Microsoft.Office.Interop.Outlook.Categories Implements Microsoft.Office.Interop.Outlook.NameSpace.Categories
            Get
                ' Each read builds a new collection from CategoryNames that offers only Count and
                ' enumeration, where Outlook's Categories can also add, remove and look up
                ' categories.
                Return New OutlookCategories(CategoryNames)
            End Get
        End Property
    End Class

    Public Class OutlookStore
        Implements Microsoft.Office.Interop.Outlook.Store
        Friend ReadOnly App As OutlookApp
        Friend ReadOnly Folders As New List(Of OutlookFolder)
        Friend ReadOnly ByID As New Dictionary(Of String, OutlookItem)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly StoreID As String = "0000000038A1BB1005E5101AA1BB08002B2A56C200006D737073742E646C6C00000000"
        Private m_lastID As Integer
        Private ReadOnly m_calendar, m_tasks As OutlookFolder
        Friend ReadOnly DeletedItems As OutlookFolder

        Friend Sub New(app As OutlookApp)
            Me.App = app
            m_calendar = AddFolder("Calendar", Microsoft.Office.Interop.Outlook.OlItemType.olAppointmentItem)
            m_tasks = AddFolder("Tasks", Microsoft.Office.Interop.Outlook.OlItemType.olTaskItem)
            DeletedItems = AddFolder("Deleted Items", CType(0, Microsoft.Office.Interop.Outlook.OlItemType))
        End Sub

        Friend Function NewID() As String
            m_lastID += 1
            Return "00000000A1C0E2D4B3F5C9874E6D8A1B" & m_lastID.ToString("X8")
        End Function

        Friend Function AddFolder(name As String, itemType As Microsoft.Office.Interop.Outlook.OlItemType) As OutlookFolder
            Dim f As New OutlookFolder(Me, name, itemType)
            Folders.Add(f)
            Return f
        End Function

        ''' <summary>
        ''' Only Calendar, Tasks and Deleted Items exist in this stub, and any other default folder
        ''' type throws, where Outlook also returns folders such as the Inbox or Contacts.
        ''' </summary>
        Public Function GetDefaultFolder(FolderType As Microsoft.Office.Interop.Outlook.OlDefaultFolders) As Microsoft.Office.Interop.Outlook.Folder
            Select Case FolderType
                Case Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar : Return m_calendar
                Case Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderTasks : Return m_tasks
                Case Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems : Return DeletedItems
                Case Else : Throw NotFound("No such default folder.")
            End Select
        End Function
    End Class

    Public Class OutlookCategories
        Implements Microsoft.Office.Interop.Outlook.Categories
        Private ReadOnly m_names As List(Of String)

        Friend Sub New(names As List(Of String))
            m_names = names
        End Sub

        Public ReadOnly Property Count As Integer Implements Microsoft.Office.Interop.Outlook.Categories.Count
            Get
                Return m_names.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_names.Select(Function(n) New OutlookCategory(n)).ToList().GetEnumerator()
        End Function
    End Class

    Public Class OutlookCategory
        Implements Microsoft.Office.Interop.Outlook.Category

        Friend Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String Implements Microsoft.Office.Interop.Outlook.Category.Name
    End Class

    Public Class OutlookInspector
        Implements Microsoft.Office.Interop.Outlook.Inspector
        Private ReadOnly m_app As OutlookApp

        Public Event Close() Implements Microsoft.Office.Interop.Outlook.Inspector.Close
        Public Event Activated() Implements Microsoft.Office.Interop.Outlook.Inspector.Activate

        Friend Sub New(app As OutlookApp, item As Object)
            m_app = app
            CurrentItem = item
        End Sub

        Public ReadOnly Property CurrentItem As Object Implements Microsoft.Office.Interop.Outlook.Inspector.CurrentItem
        Public ReadOnly Property CurrentFormPage As String = ""

        Public ReadOnly Property Application As Microsoft.Office.Interop.Outlook.Application Implements Microsoft.Office.Interop.Outlook.Inspector.Application
            Get
                Return m_app
            End Get
        End Property

        Public Sub SetCurrentFormPage(PageName As String) Implements Microsoft.Office.Interop.Outlook.Inspector.SetCurrentFormPage
            _CurrentFormPage = PageName
        End Sub

        Public Sub Activate()
            RaiseEvent Activated()
        End Sub

        Friend Sub RaiseClose()
            RaiseEvent Close()
        End Sub
    End Class

    Public Class OutlookInspectors
        Implements Microsoft.Office.Interop.Outlook.Inspectors
        Private ReadOnly m_app As OutlookApp

        Public Event NewInspector(Inspector As Microsoft.Office.Interop.Outlook.Inspector) Implements Microsoft.Office.Interop.Outlook.Inspectors.NewInspector

        Friend Sub New(app As OutlookApp)
            m_app = app
        End Sub

        Friend Sub RaiseNew(insp As OutlookInspector)
            RaiseEvent NewInspector(insp)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_app.OpenInspectors.ToList().GetEnumerator()
        End Function
    End Class

    Public Class OutlookExplorer
        Implements Microsoft.Office.Interop.Outlook.Explorer
        Private m_folder As Microsoft.Office.Interop.Outlook.MAPIFolder
        Private m_selected As New List(Of Object)

        Public Event Close() Implements Microsoft.Office.Interop.Outlook.Explorer.Close
        Public Event FolderSwitch() Implements Microsoft.Office.Interop.Outlook.Explorer.FolderSwitch
        Public Event SelectionChange() Implements Microsoft.Office.Interop.Outlook.Explorer.SelectionChange

        Friend Sub New(folder As Microsoft.Office.Interop.Outlook.MAPIFolder)
            m_folder = folder
        End Sub

        Public ReadOnly Property Bars As New OutlookCommandBars

        Public ReadOnly Property CurrentFolder As Microsoft.Office.Interop.Outlook.MAPIFolder Implements Microsoft.Office.Interop.Outlook.Explorer.CurrentFolder
            Get
                Return m_folder
            End Get
        End Property

        Public ReadOnly Property Selection As Microsoft.Office.Interop.Outlook.Selection Implements Microsoft.Office.Interop.Outlook.Explorer.Selection
            Get
                Return New OutlookSelection(m_selected)
            End Get
        End Property

        Public ReadOnly Property CommandBars As Microsoft.Office.Core.CommandBars Implements Microsoft.Office.Interop.Outlook.Explorer.CommandBars
            Get
                Return Bars
            End Get
        End Property

        Public Sub SwitchFolder(folder As Microsoft.Office.Interop.Outlook.MAPIFolder)
            m_folder = folder
            m_selected = New List(Of Object)
            RaiseEvent FolderSwitch()
        End Sub

        Public Sub SelectItems(items As IEnumerable(Of Object))
            m_selected = items.ToList()
            RaiseEvent SelectionChange()
        End Sub

        Friend Sub RaiseClose()
            RaiseEvent Close()
        End Sub
    End Class

    Public Class OutlookExplorers
        Implements Microsoft.Office.Interop.Outlook.Explorers
        Private ReadOnly m_app As OutlookApp

        Public Event NewExplorer(Explorer As Microsoft.Office.Interop.Outlook.Explorer) Implements Microsoft.Office.Interop.Outlook.Explorers.NewExplorer

        Friend Sub New(app As OutlookApp)
            m_app = app
        End Sub

        Friend Sub RaiseNew(exp As OutlookExplorer)
            RaiseEvent NewExplorer(exp)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_app.OpenExplorers.ToList().GetEnumerator()
        End Function
    End Class

    Public Class OutlookSelection
        Implements Microsoft.Office.Interop.Outlook.Selection
        Private ReadOnly m_items As List(Of Object)

        Friend Sub New(items As IEnumerable(Of Object))
            m_items = items.ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_items.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_items.GetEnumerator()
        End Function
    End Class

End Namespace
