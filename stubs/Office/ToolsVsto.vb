' Stand-in for the VSTO runtime (Microsoft.Office.Tools, Microsoft.Office.Tools.Outlook and the StartupObject attribute).
Namespace Microsoft.VisualStudio.Tools.Applications.Runtime

    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class StartupObjectAttribute
        Inherits Attribute

        Public Sub New(ByVal order As Integer)
            Me.Order = order
        End Sub

        Public ReadOnly Property Order As Integer
    End Class

End Namespace

Namespace Microsoft.Office.Tools

    Public Interface Factory
        Function GetRibbonFactory() As Ribbon.RibbonFactory
        Function CreateCustomTaskPaneCollection(ByVal serviceProvider As IServiceProvider, ByVal hostItemProvider As IHostItemProvider, ByVal primaryCookie As String, ByVal identifier As String, ByVal containerComponent As Object) As CustomTaskPaneCollection
    End Interface

    Public Interface IHostItemProvider
    End Interface

    Public Interface ICachedDataProvider
        ReadOnly Property IsCacheInitialized As Boolean
        Sub FillCachedData(ByVal hostItem As Object)
        Sub StartCaching(ByVal hostItem As Object, ByVal memberName As String)
        Sub StopCaching(ByVal hostItem As Object, ByVal memberName As String)
        Function IsCached(ByVal hostItem As Object, ByVal memberName As String) As Boolean
        Function NeedsFill(ByVal hostItem As Object, ByVal memberName As String) As Boolean
    End Interface

    ' No task panes are shown here; the collection only has to exist.
    Public NotInheritable Class CustomTaskPaneCollection
        Implements IDisposable

        Friend Sub New()
        End Sub

        Public Sub BeginInit()
        End Sub

        Public Sub EndInit()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public MustInherit Class AddInBase

        Private ReadOnly m_factory As Factory

        Protected Sub New(ByVal factory As Factory, ByVal serviceProvider As IServiceProvider, ByVal primaryCookie As String, ByVal identifier As String)
            ' The service provider, cookie and identifier are ignored in this stub, while VSTO's
            ' AddInBase uses the service provider to reach the host.
            m_factory = factory
        End Sub

        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        Protected Overridable Sub Initialize()
        End Sub

        Protected Overridable Sub InitializeDataBindings()
        End Sub

        Protected Overridable Sub FinishInitialization()
        End Sub

        Protected Overridable Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Sub OnShutdown()
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Function RequestComAddInAutomationService() As Object
            Return Nothing
        End Function

        Protected Overridable Function CreateRibbonExtensibilityObject() As Microsoft.Office.Core.IRibbonExtensibility
            Return Nothing
        End Function

        ' The one host item is Outlook's Application.
        Protected Function GetHostItem(Of T)(ByVal type As Type, ByVal primaryCookie As String) As T
            ' Both arguments are ignored and the host's App is cast to T, whereas VSTO looks the
            ' host item up through its host item provider by cookie.
            Return CType(CObj(Host.App), T)
        End Function

        Protected Sub BeginInit()
        End Sub

        Protected Sub EndInit()
        End Sub

        Protected ReadOnly Property DataHost As ICachedDataProvider
            Get
                Return Nothing
            End Get
        End Property

        Friend ReadOnly Property Host As Global.OutlookStub.AddInHost
            Get
                Return DirectCast(m_factory, Global.OutlookStub.VstoFactory).Host
            End Get
        End Property

        ' The loader's calls, in VSTO's order (see OutlookStub.AddInHost.Load).
        Friend Sub HostInitialize()
            Initialize()
            InitializeDataBindings()
        End Sub

        Friend Function HostCreateRibbon() As Microsoft.Office.Core.IRibbonExtensibility
            Return CreateRibbonExtensibilityObject()
        End Function

        Friend Function HostAutomation() As Object
            Return RequestComAddInAutomationService()
        End Function

        Friend Sub HostFinish()
            FinishInitialization()
        End Sub

        Friend Sub HostShutdown()
            OnShutdown()
        End Sub
    End Class

End Namespace

Namespace Microsoft.Office.Tools.Outlook

    Public Interface Factory
        Inherits Global.Microsoft.Office.Tools.Factory
        Function CreateFormRegionManifest() As FormRegionManifest
        Function CreateFormRegionInitializingEventArgs(ByVal outlookItem As Object, ByVal formRegionMode As Global.Microsoft.Office.Interop.Outlook.OlFormRegionMode, ByVal formRegionSize As Global.Microsoft.Office.Interop.Outlook.OlFormRegionSize, ByVal cancel As Boolean) As FormRegionInitializingEventArgs
    End Interface

    Public MustInherit Class OutlookAddInBase
        Inherits Global.Microsoft.Office.Tools.AddInBase

        Protected Sub New(ByVal factory As Global.Microsoft.Office.Tools.Outlook.Factory, ByVal serviceProvider As IServiceProvider, ByVal primaryCookie As String, ByVal identifier As String)
            MyBase.New(factory, serviceProvider, primaryCookie, identifier)
        End Sub

        ' The host's own list of open regions, so a caller holding it sees later ones too.
        Public Function GetFormRegions() As IList(Of IFormRegion)
            Return Host.OpenRegions
        End Function

        ' Regions are not shown in the reading pane, so an explorer has none.
        Public Function GetFormRegions(ByVal explorer As Global.Microsoft.Office.Interop.Outlook.Explorer, ByVal formRegionCollectionType As Type) As IList(Of IFormRegion)
            Return MakeCollection(New List(Of IFormRegion), formRegionCollectionType)
        End Function

        Public Function GetFormRegions(ByVal inspector As Global.Microsoft.Office.Interop.Outlook.Inspector, ByVal formRegionCollectionType As Type) As IList(Of IFormRegion)
            Return MakeCollection(Host.RegionsOf(inspector), formRegionCollectionType)
        End Function

        Private Shared Function MakeCollection(ByVal list As IList(Of IFormRegion), ByVal collectionType As Type) As IList(Of IFormRegion)
            Return CType(Activator.CreateInstance(collectionType, Global.System.Reflection.BindingFlags.Instance Or Global.System.Reflection.BindingFlags.Public Or Global.System.Reflection.BindingFlags.NonPublic, Nothing, New Object() {list}, Nothing), IList(Of IFormRegion))
        End Function
    End Class

    Public Interface IFormRegion
    End Interface

    Public Interface IFormRegionFactory
        ReadOnly Property Manifest As FormRegionManifest
        Function CreateFormRegion(ByVal formRegion As Global.Microsoft.Office.Interop.Outlook.FormRegion) As IFormRegion
        Function GetFormRegionStorage(ByVal outlookItem As Object, ByVal formRegionMode As Global.Microsoft.Office.Interop.Outlook.OlFormRegionMode, ByVal formRegionSize As Global.Microsoft.Office.Interop.Outlook.OlFormRegionSize) As Byte()
        Function IsDisplayedForItem(ByVal outlookItem As Object, ByVal formRegionMode As Global.Microsoft.Office.Interop.Outlook.OlFormRegionMode, ByVal formRegionSize As Global.Microsoft.Office.Interop.Outlook.OlFormRegionSize) As Boolean
        ReadOnly Property Kind As FormRegionKindConstants
    End Interface

    Public MustInherit Class ImportedFormRegionBase
        Implements IFormRegion

        Private ReadOnly m_formRegion As Global.Microsoft.Office.Interop.Outlook.FormRegion

        Protected Sub New(ByVal factory As Global.Microsoft.Office.Tools.Outlook.Factory, ByVal formRegion As Global.Microsoft.Office.Interop.Outlook.FormRegion)
            ' The VSTO factory argument is ignored in this stub, and Factory is left for the
            ' caller to set.
            m_formRegion = formRegion
        End Sub

        Public Event FormRegionShowing As EventHandler
        Public Event FormRegionClosed As EventHandler

        Protected MustOverride Sub InitializeControls()

        ' Nothing when the layout has no control of that name.
        Protected Function GetFormRegionControl(ByVal name As String) As Object
            Return DirectCast(m_formRegion.Form, Global.OutlookStub.OlkPage).Controls.Item(name)
        End Function

        Public ReadOnly Property OutlookItem As Object
            Get
                Return DirectCast(m_formRegion, Global.OutlookStub.OlkFormRegion).Item
            End Get
        End Property

        Public ReadOnly Property OutlookFormRegion As Global.Microsoft.Office.Interop.Outlook.FormRegion
            Get
                Return m_formRegion
            End Get
        End Property

        Public Property Factory As IFormRegionFactory

        Friend Sub HostShow()
            InitializeControls()
            RaiseEvent FormRegionShowing(Me, EventArgs.Empty)
        End Sub

        Friend Sub HostClose()
            RaiseEvent FormRegionClosed(Me, EventArgs.Empty)
        End Sub
    End Class

    Public MustInherit Class FormRegionCollectionBase
        Implements IList(Of IFormRegion)

        Private ReadOnly m_list As IList(Of IFormRegion)

        Protected Sub New(ByVal list As IList(Of IFormRegion))
            m_list = list
        End Sub

        Default Public Property Item(ByVal index As Integer) As IFormRegion Implements IList(Of IFormRegion).Item
            Get
                Return m_list(index)
            End Get
            Set(ByVal value As IFormRegion)
                m_list(index) = value
            End Set
        End Property

        Public ReadOnly Property Count As Integer Implements ICollection(Of IFormRegion).Count
            Get
                Return m_list.Count
            End Get
        End Property

        Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of IFormRegion).IsReadOnly
            Get
                Return m_list.IsReadOnly
            End Get
        End Property

        Public Function IndexOf(ByVal item As IFormRegion) As Integer Implements IList(Of IFormRegion).IndexOf
            Return m_list.IndexOf(item)
        End Function

        Public Sub Insert(ByVal index As Integer, ByVal item As IFormRegion) Implements IList(Of IFormRegion).Insert
            m_list.Insert(index, item)
        End Sub

        Public Sub RemoveAt(ByVal index As Integer) Implements IList(Of IFormRegion).RemoveAt
            m_list.RemoveAt(index)
        End Sub

        Public Sub Add(ByVal item As IFormRegion) Implements ICollection(Of IFormRegion).Add
            m_list.Add(item)
        End Sub

        Public Sub Clear() Implements ICollection(Of IFormRegion).Clear
            m_list.Clear()
        End Sub

        Public Function Contains(ByVal item As IFormRegion) As Boolean Implements ICollection(Of IFormRegion).Contains
            Return m_list.Contains(item)
        End Function

        Public Sub CopyTo(ByVal array() As IFormRegion, ByVal arrayIndex As Integer) Implements ICollection(Of IFormRegion).CopyTo
            m_list.CopyTo(array, arrayIndex)
        End Sub

        Public Function Remove(ByVal item As IFormRegion) As Boolean Implements ICollection(Of IFormRegion).Remove
            Return m_list.Remove(item)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of IFormRegion) Implements IEnumerable(Of IFormRegion).GetEnumerator
            Return m_list.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_list.GetEnumerator()
        End Function
    End Class

    Public Class FormRegionManifest
        Public Property FormRegionType As FormRegionType
        Public Property Title As String
        Public Property FormRegionName As String
        Public Property Description As String
        Public Property ShowInspectorCompose As Boolean
        Public Property ShowInspectorRead As Boolean
        Public Property ShowReadingPane As Boolean
        Public ReadOnly Property Icons As New FormRegionManifestIcons
    End Class

    Public Class FormRegionManifestIcons
        Public Property Page As System.Drawing.Image
    End Class

    Public Class FormRegionInitializingEventArgs
        Inherits System.ComponentModel.CancelEventArgs

        Public Sub New(ByVal outlookItem As Object, ByVal formRegionMode As Global.Microsoft.Office.Interop.Outlook.OlFormRegionMode, ByVal formRegionSize As Global.Microsoft.Office.Interop.Outlook.OlFormRegionSize, ByVal cancel As Boolean)
            MyBase.New(cancel)
            Me.OutlookItem = outlookItem
            Me.FormRegionMode = formRegionMode
            Me.FormRegionSize = formRegionSize
        End Sub

        Public ReadOnly Property OutlookItem As Object
        Public ReadOnly Property FormRegionMode As Global.Microsoft.Office.Interop.Outlook.OlFormRegionMode
        Public ReadOnly Property FormRegionSize As Global.Microsoft.Office.Interop.Outlook.OlFormRegionSize
    End Class

    Public Delegate Sub FormRegionInitializingEventHandler(ByVal sender As Object, ByVal e As FormRegionInitializingEventArgs)

    Public Enum FormRegionKindConstants
        WindowsForms = 0
        Ofs = 1
    End Enum

    Public Enum FormRegionType
        Separate = 0
        Adjoining = 1
        Replacement = 2
        ReplaceAll = 3
    End Enum

    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=True)>
    Public NotInheritable Class FormRegionMessageClassAttribute
        Inherits Attribute

        Public Sub New(ByVal messageClass As String)
            Me.MessageClass = messageClass
        End Sub

        Public ReadOnly Property MessageClass As String
    End Class

    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class FormRegionNameAttribute
        Inherits Attribute

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
    End Class

End Namespace
