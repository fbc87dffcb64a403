' Declares the factory that Outlook uses to decide whether this task region appears and to build
' it. The factory is nested in the region class. The constructor creates the manifest and fills it
' from the class's resources. Because Kind is Ofs, Outlook reads the layout bytes from
' GetFormRegionStorage. For each item, IsDisplayedForItem raises FormRegionInitializing, and the
' factory's own handler cancels it when OpenTaskList.TaskOfInterest returns Nothing. When the
' region is shown, CreateFormRegion builds a Talneno_Form_Region around Outlook's region and gives
' it a back-reference to this factory.
Option Strict On
Option Explicit On


Partial Public Class Talneno_Form_Region

#Region "Form Region Factory"

    ''' <summary>
    ''' The attributes tie the factory to items of message class IPM.Task and give the name under
    ''' which Outlook knows the region.
    ''' </summary>
    <Microsoft.Office.Tools.Outlook.FormRegionMessageClassAttribute("IPM.Task"), _
        Microsoft.Office.Tools.Outlook.FormRegionNameAttribute("Talneno AddIn 2007.Talneno Form Region")> _
    Public Class Talneno_Form_RegionFactory
        Implements Microsoft.Office.Tools.Outlook.IFormRegionFactory

        ''' <summary>
        ''' Handlers can set Cancel on the arguments to keep the region off a given item. It is
        ''' raised only from IsDisplayedForItem, and the handler further down in this class is one
        ''' of its listeners.
        ''' </summary>
        Public Event FormRegionInitializing As Microsoft.Office.Tools.Outlook.FormRegionInitializingEventHandler

        ''' <summary>
        ''' Read-only, so it is created once in the constructor and is only filled in after that, by
        ''' InitializeManifest through the Manifest property.
        ''' </summary>
        Private ReadOnly _Manifest As Microsoft.Office.Tools.Outlook.FormRegionManifest

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Sub New()
            MyBase.New()
            ' The manifest must exist before InitializeManifest runs, because that method writes
            ' every setting through Me.Manifest.
            Me._Manifest = Globals.Factory.CreateFormRegionManifest()
            Me.InitializeManifest()
        End Sub

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property Manifest() As Microsoft.Office.Tools.Outlook.FormRegionManifest Implements Microsoft.Office.Tools.Outlook.IFormRegionFactory.Manifest
            Get
                Return Me._Manifest
            End Get
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Function CreateFormRegion(ByVal formRegion As Microsoft.Office.Interop.Outlook.FormRegion) As Microsoft.Office.Tools.Outlook.IFormRegion Implements Microsoft.Office.Tools.Outlook.IFormRegionFactory.CreateFormRegion

            DB.DBX.debugOutln("IFormRegionFactory.CreateFormRegion entry")
            ' Each call makes a fresh region object for the given Outlook region. The Factory
            ' back-reference links the region to the factory that created it.
            Dim form As New Talneno_Form_Region(formRegion)
            form.Factory = Me

            DB.DBX.debugOutln("IFormRegionFactory.CreateFormRegion exit")

            Return form
        End Function

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Function GetFormRegionStorage(ByVal outlookItem As Object, _
            ByVal formRegionMode As Microsoft.Office.Interop.Outlook.OlFormRegionMode, _
            ByVal formRegionSize As Microsoft.Office.Interop.Outlook.OlFormRegionSize) As Byte() _
            Implements Microsoft.Office.Tools.Outlook.IFormRegionFactory.GetFormRegionStorage

            ' Kind is Ofs, so the layout comes from these bytes. The resource Talneno41 is
            ' returned the same way for every item, mode and size.
            Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Talneno_Form_Region))
            Return CType(resources.GetObject("Talneno41"), Byte())

        End Function

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Function IsDisplayedForItem( _
                            ByVal outlookItem As Object, _
                            ByVal formRegionMode As Microsoft.Office.Interop.Outlook.OlFormRegionMode, _
                            ByVal formRegionSize As Microsoft.Office.Interop.Outlook.OlFormRegionSize) _
                                As Boolean Implements Microsoft.Office.Tools.Outlook.IFormRegionFactory.IsDisplayedForItem

            DB.DBX.debugOutln("IFormRegionFactory.IsDisplayedForItem entry")
            ' Cancel is cleared just after this, so the region is displayed unless a handler sets
            ' it.
            Dim eventArgs As Microsoft.Office.Tools.Outlook.FormRegionInitializingEventArgs = Globals.Factory.CreateFormRegionInitializingEventArgs( _
            outlookItem, formRegionMode, formRegionSize, False)
            eventArgs.Cancel = False
            RaiseEvent FormRegionInitializing(Me, eventArgs)
            DB.DBX.debugOutln("IFormRegionFactory.IsDisplayedForItem exit")
            ' The result is the inverse of Cancel. For example, when the handler below finds no
            ' task of interest, it sets Cancel to True and this returns False, so the region is
            ' not shown for that item.
            Return Not eventArgs.Cancel
        End Function

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public ReadOnly Property Kind() As Microsoft.Office.Tools.Outlook.FormRegionKindConstants Implements Microsoft.Office.Tools.Outlook.IFormRegionFactory.Kind
            Get
                Return Microsoft.Office.Tools.Outlook.FormRegionKindConstants.Ofs
            End Get
        End Property

        Private Sub InitializeManifest()
            Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Talneno_Form_Region))
            ' The region is adjoining and appears when composing and reading in an inspector, but
            ' never in the reading pane. Title, name and description come from the region class's
            ' resources.
            Me.Manifest.FormRegionType = Microsoft.Office.Tools.Outlook.FormRegionType.Adjoining
            Me.Manifest.Title = resources.GetString("Title")
            Me.Manifest.FormRegionName = resources.GetString("FormRegionName")
            Me.Manifest.Description = resources.GetString("Description")
            Me.Manifest.ShowInspectorCompose = True
            Me.Manifest.ShowInspectorRead = True
            Me.Manifest.ShowReadingPane = False
            Me.Manifest.Icons.Page = CType(My.Resources.Talneno_AddIn.Talneno32, System.Drawing.Image)
        End Sub

        Private Sub Talneno_Form_RegionFactory_FormRegionInitializing(ByVal sender As Object, ByVal e As Microsoft.Office.Tools.Outlook.FormRegionInitializingEventArgs) Handles Me.FormRegionInitializing

            DB.DBX.debugOutln("FormRegionInitializing entry")
            ' The item, a fixed caller ID and the active explorer's folder are passed in. A
            ' Nothing result is the only case that hides the region.
            If (OpenTaskList.TaskOfInterest(e.OutlookItem, OpenTaskList.TOI_CALLER_ID.TOI_7, OutlookLib.ActiveExplorerFolder()) Is Nothing) Then e.Cancel = True

            DB.DBX.debugOutln("FormRegionInitializing exit")

        End Sub

    End Class
#End Region

End Class
