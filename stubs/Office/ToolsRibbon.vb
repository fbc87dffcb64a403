' Stand-in for the VSTO ribbon designer runtime (Microsoft.Office.Tools.Ribbon): plain ribbon objects the host shows per window.
Namespace Microsoft.Office.Tools.Ribbon

    Public Interface IRibbonExtension
    End Interface

    ''' <summary>
    ''' Only tabs, groups, buttons and check boxes can be made here, while the library's factory
    ''' also creates menus, galleries, drop-downs and the other ribbon controls.
    ''' </summary>
    Public Interface RibbonFactory
        Function CreateRibbonTab() As RibbonTab
        Function CreateRibbonGroup() As RibbonGroup
        Function CreateRibbonButton() As RibbonButton
        Function CreateRibbonCheckBox() As RibbonCheckBox
        ReadOnly Property RibbonPosition As RibbonPositionStatics
        Function CreateRibbonManager(ByVal ribbons As IRibbonExtension()) As Global.Microsoft.Office.Core.IRibbonExtensibility
    End Interface

    Public MustInherit Class RibbonBase
        Inherits System.ComponentModel.Component
        Implements IRibbonExtension

        Private m_context As Object

        Protected Sub New(ByVal factory As RibbonFactory)
            Me.Factory = factory
        End Sub

        Public Event Load(ByVal sender As Object, ByVal e As RibbonUIEventArgs)

        Public ReadOnly Property Factory As RibbonFactory

        ' The window (inspector) this ribbon instance belongs to.
        Public ReadOnly Property Context As Object
            Get
                Return m_context
            End Get
        End Property

        Public Property Name As String
        Public Property RibbonType As String
        Public ReadOnly Property Tabs As New List(Of RibbonTab)

        Friend Sub HostLoad(ByVal context As Object)
            m_context = context
            RaiseEvent Load(Me, New RibbonUIEventArgs())
        End Sub
    End Class

    ' What tabs, groups and controls have in common; layout is a no-op here.
    Public MustInherit Class RibbonComponent
        Public Property Label As String
        Public Property Name As String

        Public Sub SuspendLayout()
        End Sub

        Public Sub ResumeLayout(ByVal performLayout As Boolean)
        End Sub

        Public Sub PerformLayout()
        End Sub
    End Class

    Public Class RibbonTab
        Inherits RibbonComponent
        Public ReadOnly Property ControlId As New RibbonControlId
        Public ReadOnly Property Groups As New List(Of RibbonGroup)
    End Class

    Public Class RibbonGroup
        Inherits RibbonComponent
        Public ReadOnly Property Items As New List(Of RibbonControl)
        Public Property Position As RibbonPosition
        Public Property Visible As Boolean = True
    End Class

    Public Class RibbonControl
        Inherits RibbonComponent
        Public Property KeyTip As String
        Public Property SuperTip As String
        Public Property Position As RibbonPosition
        Public Property Visible As Boolean = True
        Public Property Enabled As Boolean = True

        Public Event Click(ByVal sender As Object, ByVal e As RibbonControlEventArgs)

        ' The user presses the control.
        Public Overridable Sub PerformClick()
            RaiseEvent Click(Me, New RibbonControlEventArgs(Me))
        End Sub
    End Class

    Public Class RibbonButton
        Inherits RibbonControl
        Public Property Image As System.Drawing.Image
        Public Property ShowImage As Boolean
    End Class

    Public Class RibbonCheckBox
        Inherits RibbonControl
        Public Property Checked As Boolean

        ' Office ticks the box, then raises Click.
        Public Overrides Sub PerformClick()
            Checked = Not Checked
            MyBase.PerformClick()
        End Sub
    End Class

    Public Enum RibbonControlIdType
        Custom = 0
        Office = 1
    End Enum

    Public Class RibbonControlId
        Public Property ControlIdType As RibbonControlIdType
        Public Property OfficeId As String
    End Class

    Public Class RibbonPosition
        Public Property OfficeId As String
        Public Property Before As Boolean
    End Class

    Public Class RibbonPositionStatics
        ''' <summary>
        ''' There is no AfterOfficeId here, unlike the library's RibbonPositionStatics.
        ''' </summary>
        Public Function BeforeOfficeId(ByVal officeId As String) As RibbonPosition
            Return New RibbonPosition With {.OfficeId = officeId, .Before = True}
        End Function
    End Class

    Public Class RibbonUIEventArgs
        Inherits EventArgs
    End Class

    Public Class RibbonControlEventArgs
        Inherits EventArgs

        Public Sub New(ByVal control As RibbonControl)
            Me.Control = control
        End Sub

        Public ReadOnly Property Control As RibbonControl
    End Class

    Public MustInherit Class RibbonCollectionBase

        Private ReadOnly m_factory As RibbonFactory
        Private m_context As Object

        Protected Sub New(ByVal factory As RibbonFactory)
            m_factory = factory
        End Sub

        ' The ribbon of type T open in this collection's window (any window for the add-in's own collection).
        Protected Function GetRibbon(Of T As {Class, IRibbonExtension})() As T
            For Each r In DirectCast(m_factory, Global.OutlookStub.VstoRibbonFactory).Host.Ribbons
                If TypeOf r Is T AndAlso (m_context Is Nothing OrElse r.Context Is m_context) Then Return TryCast(CObj(r), T)
            Next
            Return Nothing
        End Function

        Protected Function GetRibbonContextCollection(Of T As RibbonCollectionBase)(ByVal context As Object) As T
            Dim c = DirectCast(Activator.CreateInstance(GetType(T), Global.System.Reflection.BindingFlags.Instance Or Global.System.Reflection.BindingFlags.Public Or Global.System.Reflection.BindingFlags.NonPublic, Nothing, New Object() {m_factory}, Nothing), T)
            c.m_context = context
            Return c
        End Function
    End Class

End Namespace
