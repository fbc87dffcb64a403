Partial Class RibbonCTE
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If (container IsNot Nothing) Then
            container.Add(Me)
        End If

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New(Globals.Factory.GetRibbonFactory())

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TabAppointment = Me.Factory.CreateRibbonTab
        Me.TalnenoGroup = Me.Factory.CreateRibbonGroup
        Me.rbnOpenTask = Me.Factory.CreateRibbonButton
        Me.rbnCTEcomplete = Me.Factory.CreateRibbonCheckBox
        Me.rbnCTEpinned = Me.Factory.CreateRibbonButton
        Me.TabAppointment.SuspendLayout()
        Me.TalnenoGroup.SuspendLayout()
        '
        'TabAppointment
        '
        Me.TabAppointment.ControlId.ControlIdType = Microsoft.Office.Tools.Ribbon.RibbonControlIdType.Office
        Me.TabAppointment.ControlId.OfficeId = "TabAppointment"
        Me.TabAppointment.Groups.Add(Me.TalnenoGroup)
        Me.TabAppointment.Label = "TabAppointment"
        Me.TabAppointment.Name = "TabAppointment"
        '
        'TalnenoGroup
        '
        Me.TalnenoGroup.Items.Add(Me.rbnOpenTask)
        Me.TalnenoGroup.Items.Add(Me.rbnCTEcomplete)
        Me.TalnenoGroup.Items.Add(Me.rbnCTEpinned)
        Me.TalnenoGroup.Label = "Talneno"
        Me.TalnenoGroup.Name = "TalnenoGroup"
        Me.TalnenoGroup.Position = Me.Factory.RibbonPosition.BeforeOfficeId("GroupZoom")
        Me.TalnenoGroup.Visible = False
        '
        'rbnOpenTask
        '
        Me.rbnOpenTask.Image = My.Resources.Talneno_AddIn.openTask1
        Me.rbnOpenTask.KeyTip = "K"
        Me.rbnOpenTask.Label = "Open Task"
        Me.rbnOpenTask.Name = "rbnOpenTask"
        Me.rbnOpenTask.Position = Me.Factory.RibbonPosition.BeforeOfficeId("GroupAppointmentOptions")
        Me.rbnOpenTask.ShowImage = True
        Me.rbnOpenTask.SuperTip = "Open the task associated with this calendar entry"
        '
        'rbnCTEcomplete
        '
        Me.rbnCTEcomplete.KeyTip = "C"
        Me.rbnCTEcomplete.Label = "Complete"
        Me.rbnCTEcomplete.Name = "rbnCTEcomplete"
        Me.rbnCTEcomplete.SuperTip = "Mark this part of the task as Complete or Not Started"
        '
        'rbnCTEpinned
        '
        Me.rbnCTEpinned.Image = My.Resources.Resources.pin
        Me.rbnCTEpinned.Label = "Pin"
        Me.rbnCTEpinned.Name = "rbnCTEpinned"
        Me.rbnCTEpinned.ShowImage = True
        '
        'RibbonCTE
        '
        Me.Name = "RibbonCTE"
        Me.RibbonType = "Microsoft.Outlook.Appointment"
        Me.Tabs.Add(Me.TabAppointment)
        Me.TabAppointment.ResumeLayout(False)
        Me.TabAppointment.PerformLayout()
        Me.TalnenoGroup.ResumeLayout(False)
        Me.TalnenoGroup.PerformLayout()

    End Sub

    Friend WithEvents TabAppointment As Microsoft.Office.Tools.Ribbon.RibbonTab
    Friend WithEvents TalnenoGroup As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents rbnOpenTask As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents rbnCTEcomplete As Microsoft.Office.Tools.Ribbon.RibbonCheckBox
    Friend WithEvents rbnCTEpinned As Microsoft.Office.Tools.Ribbon.RibbonButton
End Class

<System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0"), _
 System.Diagnostics.DebuggerNonUserCode()> _
Friend NotInheritable Class ThisRibbonCollection
    Inherits Microsoft.Office.Tools.Ribbon.RibbonCollectionBase

    <System.Diagnostics.DebuggerNonUserCode()> _
    Friend ReadOnly Property RibbonCTE() As RibbonCTE
        Get
            Return Me.GetRibbon(Of RibbonCTE)()
        End Get
    End Property

    Friend Sub New(ByVal factory As Microsoft.Office.Tools.Ribbon.RibbonFactory)
        MyBase.New(factory)
    End Sub

    Default Friend ReadOnly Property Item(ByVal inspector As Microsoft.Office.Interop.Outlook.Inspector) As ThisRibbonCollection
        Get
            Return Me.GetRibbonContextCollection(Of ThisRibbonCollection)(inspector)
        End Get
    End Property

    Default Friend ReadOnly Property Item(ByVal explorer As Microsoft.Office.Interop.Outlook.Explorer) As ThisRibbonCollection
        Get
            Return Me.GetRibbonContextCollection(Of ThisRibbonCollection)(explorer)
        End Get
    End Property
End Class
