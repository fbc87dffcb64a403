' Stand-in for Office's shared library (Microsoft.Office.Core): command bars and the ribbon hook.
Namespace Microsoft.Office.Core

    Public Enum MsoControlType
        msoControlButton = 1
    End Enum

    Public Enum MsoButtonStyle
        msoButtonCaption = 2
        msoButtonIconAndCaption = 3
    End Enum

    Public Enum MsoBarPosition
        msoBarTop = 1
    End Enum

    Public Interface CommandBars
        Function FindControl(Optional ByVal Type As Object = Nothing, Optional ByVal Id As Object = Nothing, Optional ByVal Tag As Object = Nothing, Optional ByVal Visible As Object = Nothing) As CommandBarControl
        Default ReadOnly Property Item(ByVal Index As Object) As CommandBar
        Function Add(Optional ByVal Name As Object = Nothing, Optional ByVal Position As Object = Nothing, Optional ByVal MenuBar As Object = Nothing, Optional ByVal Temporary As Object = Nothing) As CommandBar
    End Interface

    Public Interface CommandBar
        Function FindControl(Optional ByVal Type As Object = Nothing, Optional ByVal Id As Object = Nothing, Optional ByVal Tag As Object = Nothing, Optional ByVal Visible As Object = Nothing, Optional ByVal Recursive As Object = Nothing) As CommandBarControl
        ReadOnly Property Controls As CommandBarControls
        Property Visible As Boolean
    End Interface

    Public Interface CommandBarControls
        Function Add(Optional ByVal Type As Object = Nothing, Optional ByVal Id As Object = Nothing, Optional ByVal Parameter As Object = Nothing, Optional ByVal Before As Object = Nothing, Optional ByVal Temporary As Object = Nothing) As CommandBarControl
    End Interface

    Public Interface CommandBarControl
    End Interface

    Public Interface CommandBarButton
        Inherits CommandBarControl
        Property Style As MsoButtonStyle
        Property Caption As String
        Property Tag As String
        Property BeginGroup As Boolean
        Property TooltipText As String
        Property Picture As stdole.IPictureDisp
        Property Mask As stdole.IPictureDisp
        Property Parameter As String
        Event Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)
    End Interface

    ''' <summary>
    ''' IRibbonExtensibility declares no members in this stub, whereas Office's interface has
    ''' GetCustomUI, which returns the ribbon XML for a given ribbon ID.
    ''' </summary>
    Public Interface IRibbonExtensibility
    End Interface

End Namespace
