' Wraps the list of form regions passed to the base collection and adds a typed lookup that scans
' them in list order for a Talneno_Form_Region.
Imports System
Imports System.Collections.Generic

Imports Microsoft.Office.Tools.Outlook

<System.Diagnostics.DebuggerNonUserCode()> _
Friend NotInheritable Class WindowFormRegionCollection
    Inherits Microsoft.Office.Tools.Outlook.FormRegionCollectionBase

    Public Sub New(ByVal list As System.Collections.Generic.IList(Of Microsoft.Office.Tools.Outlook.IFormRegion))
        ' The base class keeps the list; this class adds no state of its own.
        MyBase.New(list)
    End Sub

    ''' <summary>
    ''' Returns the first region that is a Talneno_Form_Region, or Nothing when none is open.
    ''' </summary>
    Friend ReadOnly Property Talneno_Form_Region() As Talneno_Form_Region
        Get
            Dim formRegion As Microsoft.Office.Tools.Outlook.IFormRegion
            ' If several regions match, only the earliest in the list is returned.
            For Each formRegion In Me
                If TypeOf formRegion Is Talneno_Form_Region Then
                    Return CType(formRegion, Talneno_Form_Region)
                End If
            Next
            Return Nothing
        End Get
    End Property
End Class
