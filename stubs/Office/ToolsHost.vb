' Stand-in for the VSTO loader: loads an add-in into the Outlook stand-in and shows its form regions and ribbons.
Namespace OutlookStub

    Public Class VstoFactory
        Implements Microsoft.Office.Tools.Outlook.Factory

        Private ReadOnly m_ribbonFactory As VstoRibbonFactory

        Public Sub New(ByVal host As AddInHost)
            Me.Host = host
            m_ribbonFactory = New VstoRibbonFactory(host)
        End Sub

        Public ReadOnly Property Host As AddInHost

        Public Function GetRibbonFactory() As Microsoft.Office.Tools.Ribbon.RibbonFactory Implements Microsoft.Office.Tools.Factory.GetRibbonFactory
            Return m_ribbonFactory
        End Function

        Public Function CreateCustomTaskPaneCollection(ByVal serviceProvider As IServiceProvider, ByVal hostItemProvider As Microsoft.Office.Tools.IHostItemProvider, ByVal primaryCookie As String, ByVal identifier As String, ByVal containerComponent As Object) As Microsoft.Office.Tools.CustomTaskPaneCollection Implements Microsoft.Office.Tools.Factory.CreateCustomTaskPaneCollection
            ' Every argument is ignored and a fresh, empty collection is returned on each call,
            ' unlike VSTO, whose collection is bound to the host item and shows task panes.
            Return New Microsoft.Office.Tools.CustomTaskPaneCollection()
        End Function

        Public Function CreateFormRegionManifest() As Microsoft.Office.Tools.Outlook.FormRegionManifest Implements Microsoft.Office.Tools.Outlook.Factory.CreateFormRegionManifest
            Return New Microsoft.Office.Tools.Outlook.FormRegionManifest()
        End Function

        Public Function CreateFormRegionInitializingEventArgs(ByVal outlookItem As Object, ByVal formRegionMode As Microsoft.Office.Interop.Outlook.OlFormRegionMode, ByVal formRegionSize As Microsoft.Office.Interop.Outlook.OlFormRegionSize, ByVal cancel As Boolean) As Microsoft.Office.Tools.Outlook.FormRegionInitializingEventArgs Implements Microsoft.Office.Tools.Outlook.Factory.CreateFormRegionInitializingEventArgs
            Return New Microsoft.Office.Tools.Outlook.FormRegionInitializingEventArgs(outlookItem, formRegionMode, formRegionSize, cancel)
        End Function
    End Class

    Public Class VstoRibbonFactory
        Implements Microsoft.Office.Tools.Ribbon.RibbonFactory

        Public Sub New(ByVal host As AddInHost)
            Me.Host = host
        End Sub

        Public ReadOnly Property Host As AddInHost

        Public Function CreateRibbonTab() As Microsoft.Office.Tools.Ribbon.RibbonTab Implements Microsoft.Office.Tools.Ribbon.RibbonFactory.CreateRibbonTab
            Return New Microsoft.Office.Tools.Ribbon.RibbonTab()
        End Function

        Public Function CreateRibbonGroup() As Microsoft.Office.Tools.Ribbon.RibbonGroup Implements Microsoft.Office.Tools.Ribbon.RibbonFactory.CreateRibbonGroup
            Return New Microsoft.Office.Tools.Ribbon.RibbonGroup()
        End Function

        Public Function CreateRibbonButton() As Microsoft.Office.Tools.Ribbon.RibbonButton Implements Microsoft.Office.Tools.Ribbon.RibbonFactory.CreateRibbonButton
            Return New Microsoft.Office.Tools.Ribbon.RibbonButton()
        End Function

        Public Function CreateRibbonCheckBox() As Microsoft.Office.Tools.Ribbon.RibbonCheckBox Implements Microsoft.Office.Tools.Ribbon.RibbonFactory.CreateRibbonCheckBox
            Return New Microsoft.Office.Tools.Ribbon.RibbonCheckBox()
        End Function

        Public ReadOnly Property RibbonPosition As Microsoft.Office.Tools.Ribbon.RibbonPositionStatics Implements Microsoft.Office.Tools.Ribbon.RibbonFactory.RibbonPosition
            Get
                Return New Microsoft.Office.Tools.Ribbon.RibbonPositionStatics()
            End Get
        End Property

        ' Keeps each ribbon's type and RibbonType; the host makes an instance of it for every matching window.
        Public Function CreateRibbonManager(ByVal ribbons() As Microsoft.Office.Tools.Ribbon.IRibbonExtension) As Microsoft.Office.Core.IRibbonExtensibility Implements Microsoft.Office.Tools.Ribbon.RibbonFactory.CreateRibbonManager
            For Each r In ribbons
                Host.RibbonTypes(r.GetType()) = DirectCast(r, Microsoft.Office.Tools.Ribbon.RibbonBase).RibbonType
            Next
            ' The manager returned here has no members, unlike VSTO's, which hands the ribbons'
            ' markup to Office through GetCustomUI. In this stub, the RibbonType recorded just
            ' above decides which windows get a ribbon, in OnInspectorOpened.
            Return New RibbonManager()
        End Function

        Private Class RibbonManager
            Implements Microsoft.Office.Core.IRibbonExtensibility
        End Class
    End Class

    ''' <summary>
    ''' Loads an Outlook add-in as VSTO does and plays Outlook's part for its form regions and ribbons:
    ''' a task opened in an inspector gets the regions whose message class matches, an appointment
    ''' gets a new instance of each "Microsoft.Outlook.Appointment" ribbon. Load once per process.
    ''' </summary>
    Public Class AddInHost

        Private ReadOnly m_factories As New Dictionary(Of Type, Microsoft.Office.Tools.Outlook.IFormRegionFactory)

        Private Sub New(ByVal app As OutlookApp)
            Me.App = app
        End Sub

        Public ReadOnly Property App As OutlookApp
        Public Property AddIn As Microsoft.Office.Tools.Outlook.OutlookAddInBase
        Public Property AutomationObject As Object
        ' Where the host reports errors the add-in's event handlers let through.
        Public Property Log As IO.TextWriter = Console.Out
        Public ReadOnly Property RibbonTypes As New Dictionary(Of Type, String)
        Public ReadOnly Property FormRegionFactoryTypes As New List(Of Type)
        Public ReadOnly Property Ribbons As New List(Of Microsoft.Office.Tools.Ribbon.RibbonBase)
        Public ReadOnly Property OpenRegions As New List(Of Microsoft.Office.Tools.Outlook.IFormRegion)

        Public Shared Function Load(ByVal app As OutlookApp, ByVal addInAssembly As Reflection.Assembly) As AddInHost
            Dim h As New AddInHost(app)
            Dim types As Type()
            Try
                types = addInAssembly.GetTypes()
            Catch ex As Reflection.ReflectionTypeLoadException
                types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
            End Try
            Dim addInType = types.First(Function(t) GetType(Microsoft.Office.Tools.Outlook.OutlookAddInBase).IsAssignableFrom(t) AndAlso Not t.IsAbstract)
            For Each t In types
                If GetType(Microsoft.Office.Tools.Outlook.IFormRegionFactory).IsAssignableFrom(t) AndAlso
                   t.GetCustomAttributes(GetType(Microsoft.Office.Tools.Outlook.FormRegionMessageClassAttribute), False).Length > 0 Then
                    h.FormRegionFactoryTypes.Add(t)
                End If
            Next

            ' The add-in's constructor gets Nothing as its service provider, where the VSTO
            ' runtime passes a real one.
            h.AddIn = DirectCast(Activator.CreateInstance(addInType, New Object() {New VstoFactory(h), Nothing}), Microsoft.Office.Tools.Outlook.OutlookAddInBase)
            h.AddIn.HostInitialize()
            h.AddIn.HostCreateRibbon()
            h.AutomationObject = h.AddIn.HostAutomation()
            AddHandler app.InspectorOpened, AddressOf h.OnInspectorOpened
            AddHandler app.InspectorClosed, AddressOf h.OnInspectorClosed
            h.AddIn.HostFinish()
            Return h
        End Function

        Public Sub Shutdown()
            RemoveHandler App.InspectorOpened, AddressOf OnInspectorOpened
            RemoveHandler App.InspectorClosed, AddressOf OnInspectorClosed
            AddIn.HostShutdown()
        End Sub

        Public Function RegionsOf(ByVal insp As Microsoft.Office.Interop.Outlook.Inspector) As List(Of Microsoft.Office.Tools.Outlook.IFormRegion)
            Return OpenRegions.Where(Function(r) NativeOf(r).Inspector Is insp).ToList()
        End Function

        ' The Talneno page (or any region's page) of an inspector; Nothing when it shows none.
        Public Function PageOf(ByVal insp As Microsoft.Office.Interop.Outlook.Inspector) As OlkPage
            Dim r = RegionsOf(insp).FirstOrDefault()
            Return If(r Is Nothing, Nothing, NativeOf(r).Page)
        End Function

        ' A visible ribbon control of the inspector's ribbons, by label ("&" and outer blanks ignored, any case).
        Public Function FindRibbonControl(ByVal insp As Microsoft.Office.Interop.Outlook.Inspector, ByVal label As String) As Microsoft.Office.Tools.Ribbon.RibbonControl
            For Each r In Ribbons.Where(Function(x) x.Context Is insp)
                For Each rt In r.Tabs
                    For Each g In rt.Groups.Where(Function(x) x.Visible)
                        For Each c In g.Items
                            If c.Visible AndAlso SameCaption(c.Label, label) Then Return c
                        Next
                    Next
                Next
            Next
            Return Nothing
        End Function

        Public Shared Function SameCaption(ByVal a As String, ByVal b As String) As Boolean
            Return String.Equals((If(a, "")).Replace("&", "").Trim(), (If(b, "")).Replace("&", "").Trim(), StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function NativeOf(ByVal region As Microsoft.Office.Tools.Outlook.IFormRegion) As OlkFormRegion
            Return DirectCast(DirectCast(region, Microsoft.Office.Tools.Outlook.ImportedFormRegionBase).OutlookFormRegion, OlkFormRegion)
        End Function

        Private Sub OnInspectorOpened(ByVal insp As OutlookInspector)
            Try
                Dim item = insp.CurrentItem
                ' Only task items get form regions here, whereas Outlook offers regions for any
                ' item whose message class matches.
                If TypeOf item Is Microsoft.Office.Interop.Outlook.TaskItem Then
                    Dim messageClass = DirectCast(item, Microsoft.Office.Interop.Outlook.TaskItem).MessageClass
                    For Each t In FormRegionFactoryTypes
                        For Each a As Microsoft.Office.Tools.Outlook.FormRegionMessageClassAttribute In t.GetCustomAttributes(GetType(Microsoft.Office.Tools.Outlook.FormRegionMessageClassAttribute), False)
                            If String.Equals(messageClass, a.MessageClass, StringComparison.OrdinalIgnoreCase) OrElse
                               messageClass.StartsWith(a.MessageClass & ".", StringComparison.OrdinalIgnoreCase) Then
                                ShowRegion(t, insp, item)
                                Exit For
                            End If
                        Next
                    Next
                ElseIf TypeOf item Is Microsoft.Office.Interop.Outlook.AppointmentItem Then
                    ' Only appointment windows get ribbons here, and only ribbons whose RibbonType
                    ' lists "Microsoft.Outlook.Appointment". Outlook also loads ribbons for its
                    ' other inspector and explorer ribbon types.
                    For Each kv In RibbonTypes
                        If kv.Value IsNot Nothing AndAlso kv.Value.Split(","c).Any(Function(s) s.Trim() = "Microsoft.Outlook.Appointment") Then
                            Dim r = DirectCast(Activator.CreateInstance(kv.Key), Microsoft.Office.Tools.Ribbon.RibbonBase)
                            Ribbons.Add(r)
                            r.HostLoad(insp)
                        End If
                    Next
                End If
            Catch ex As Exception
                Log.WriteLine("[host error] opening window: " & ex.ToString())
            End Try
        End Sub

        Private Sub ShowRegion(ByVal factoryType As Type, ByVal insp As OutlookInspector, ByVal item As Object)
            Dim factory As Microsoft.Office.Tools.Outlook.IFormRegionFactory = Nothing
            If Not m_factories.TryGetValue(factoryType, factory) Then
                factory = DirectCast(Activator.CreateInstance(factoryType), Microsoft.Office.Tools.Outlook.IFormRegionFactory)
                m_factories(factoryType) = factory
            End If
            Dim mode = Microsoft.Office.Interop.Outlook.OlFormRegionMode.olFormRegionRead
            If String.IsNullOrEmpty(DirectCast(item, Microsoft.Office.Interop.Outlook.TaskItem).EntryID) Then mode = Microsoft.Office.Interop.Outlook.OlFormRegionMode.olFormRegionCompose
            ' The size is always adjoining, even for a region whose manifest says Separate,
            ' whereas Outlook passes the size of the region it is about to show.
            Dim size = Microsoft.Office.Interop.Outlook.OlFormRegionSize.olFormRegionTypeAdjoining
            If Not factory.IsDisplayedForItem(item, mode, size) Then Return

            Dim page = OlkPage.Build(factory.GetFormRegionStorage(item, mode, size), item)
            Dim region = factory.CreateFormRegion(New OlkFormRegion(App, insp, item, page))
            OpenRegions.Add(region)
            Dim imported = TryCast(region, Microsoft.Office.Tools.Outlook.ImportedFormRegionBase)
            If imported IsNot Nothing Then imported.HostShow()
        End Sub

        Private Sub OnInspectorClosed(ByVal insp As OutlookInspector)
            For Each region In RegionsOf(insp)
                Try
                    DirectCast(region, Microsoft.Office.Tools.Outlook.ImportedFormRegionBase).HostClose()
                Catch ex As Exception
                    Log.WriteLine("[host error] closing region: " & ex.ToString())
                End Try
                NativeOf(region).Page.Detach()
                OpenRegions.Remove(region)
            Next
            For Each r In Ribbons.Where(Function(x) x.Context Is insp).ToList()
                Ribbons.Remove(r)
                r.Dispose()
            Next
        End Sub
    End Class

End Namespace
