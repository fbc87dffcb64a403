' Stands in for Outlook's object model: an explorer's command bars, the item context menu and their buttons.
Namespace OutlookStub

    Public Class OutlookCommandBars
        Implements Microsoft.Office.Core.CommandBars

        Public ReadOnly Property Bars As New List(Of OutlookCommandBar)

        Public Function FindControl(Optional Type As Object = Nothing, Optional Id As Object = Nothing, Optional Tag As Object = Nothing, Optional Visible As Object = Nothing) As Microsoft.Office.Core.CommandBarControl Implements Microsoft.Office.Core.CommandBars.FindControl
            ' Only Tag is matched, and only against buttons; Type, Id and Visible are ignored
            ' here, while Office filters on each one that is given.
            Return Bars.Select(Function(b) b.FindControl(Tag:=Tag)).FirstOrDefault(Function(c) c IsNot Nothing)
        End Function

        ' Like Office, a name no bar has is an error.
        Default Public ReadOnly Property Item(Index As Object) As Microsoft.Office.Core.CommandBar Implements Microsoft.Office.Core.CommandBars.Item
            Get
                Dim bar = If(TypeOf Index Is String, Bars.FirstOrDefault(Function(b) String.Equals(b.Name, CStr(Index), StringComparison.OrdinalIgnoreCase)), Bars.ElementAtOrDefault(CInt(Index) - 1))
                If bar Is Nothing Then Throw New ArgumentException("Value does not fall within the expected range.")
                Return bar
            End Get
        End Property

        Public Function Add(Optional Name As Object = Nothing, Optional Position As Object = Nothing, Optional MenuBar As Object = Nothing, Optional Temporary As Object = Nothing) As Microsoft.Office.Core.CommandBar Implements Microsoft.Office.Core.CommandBars.Add
            Dim bar As New OutlookCommandBar(CStr(Name))
            Bars.Add(bar)
            Return bar
        End Function
    End Class

    Public Class OutlookCommandBar
        Implements Microsoft.Office.Core.CommandBar
        Public Name As String

        Public Sub New(name As String)
            Me.Name = name
            Controls = New OutlookCommandBarControls(Me)
        End Sub

        Public ReadOnly Property Buttons As New List(Of OutlookCommandBarButton)
        Public ReadOnly Property Controls As Microsoft.Office.Core.CommandBarControls Implements Microsoft.Office.Core.CommandBar.Controls
        Public Property Visible As Boolean Implements Microsoft.Office.Core.CommandBar.Visible

        Public Function FindControl(Optional Type As Object = Nothing, Optional Id As Object = Nothing, Optional Tag As Object = Nothing, Optional Visible As Object = Nothing, Optional Recursive As Object = Nothing) As Microsoft.Office.Core.CommandBarControl Implements Microsoft.Office.Core.CommandBar.FindControl
            ' Type, Id, Visible and Recursive are ignored here, while Office also matches on them.
            Return Buttons.FirstOrDefault(Function(b) Tag Is Nothing OrElse b.Tag = CStr(Tag))
        End Function
    End Class

    Public Class OutlookCommandBarControls
        Implements Microsoft.Office.Core.CommandBarControls
        Private ReadOnly m_bar As OutlookCommandBar

        Friend Sub New(bar As OutlookCommandBar)
            m_bar = bar
        End Sub

        Public Function Add(Optional Type As Object = Nothing, Optional Id As Object = Nothing, Optional Parameter As Object = Nothing, Optional Before As Object = Nothing, Optional Temporary As Object = Nothing) As Microsoft.Office.Core.CommandBarControl Implements Microsoft.Office.Core.CommandBarControls.Add
            ' Every control added here is a button, whatever Type asks for, and Before is ignored;
            ' Office makes a popup or another kind of control from Type and inserts it at Before.
            Dim b As New OutlookCommandBarButton
            m_bar.Buttons.Add(b)
            Return b
        End Function
    End Class

    Public Class OutlookCommandBarButton
        Implements Microsoft.Office.Core.CommandBarButton

        Public Event Click(Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Implements Microsoft.Office.Core.CommandBarButton.Click

        Public Property Style As Microsoft.Office.Core.MsoButtonStyle Implements Microsoft.Office.Core.CommandBarButton.Style
        Public Property Caption As String = "" Implements Microsoft.Office.Core.CommandBarButton.Caption
        Public Property Tag As String = "" Implements Microsoft.Office.Core.CommandBarButton.Tag
        Public Property BeginGroup As Boolean Implements Microsoft.Office.Core.CommandBarButton.BeginGroup
        Public Property TooltipText As String = "" Implements Microsoft.Office.Core.CommandBarButton.TooltipText
        Public Property Picture As stdole.IPictureDisp Implements Microsoft.Office.Core.CommandBarButton.Picture
        Public Property Mask As stdole.IPictureDisp Implements Microsoft.Office.Core.CommandBarButton.Mask
        Public Property Parameter As String = "" Implements Microsoft.Office.Core.CommandBarButton.Parameter

        Public Sub PerformClick()
            Dim cancel As Boolean
            RaiseEvent Click(Me, cancel)
        End Sub
    End Class

End Namespace
