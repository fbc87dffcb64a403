' Stand-in for Outlook's native form region page and its Olk/MSForms controls, built from the region's layout text.
Namespace OutlookStub

    ' The native form region the host hands to IFormRegionFactory.CreateFormRegion.
    Public Class OlkFormRegion
        Implements Microsoft.Office.Interop.Outlook.FormRegion

        Public Sub New(ByVal app As Microsoft.Office.Interop.Outlook.Application, ByVal insp As Microsoft.Office.Interop.Outlook.Inspector, ByVal item As Object, ByVal page As OlkPage)
            m_app = app
            Me.Inspector = insp
            Me.Item = item
            Me.Page = page
        End Sub

        Private ReadOnly m_app As Microsoft.Office.Interop.Outlook.Application
        Public ReadOnly Property Inspector As Microsoft.Office.Interop.Outlook.Inspector
        Public ReadOnly Property Item As Object
        Public ReadOnly Property Page As OlkPage

        Public ReadOnly Property Form As Object Implements Microsoft.Office.Interop.Outlook.FormRegion.Form
            Get
                Return Page
            End Get
        End Property

        Public ReadOnly Property Application As Microsoft.Office.Interop.Outlook.Application Implements Microsoft.Office.Interop.Outlook.FormRegion.Application
            Get
                Return m_app
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The page: the controls of the layout (UTF-8 text, one control a line:
    ''' "OlkType controlName [bound field with blanks]"). A bound control shows its field when the
    ''' page is built and whenever the item raises PropertyChange / CustomPropertyChange for it.
    ''' </summary>
    Public Class OlkPage

        Private ReadOnly m_item As Object
        Private ReadOnly m_task As Microsoft.Office.Interop.Outlook.TaskItem

        Private Sub New(ByVal item As Object)
            m_item = item
            m_task = TryCast(item, Microsoft.Office.Interop.Outlook.TaskItem)
            ' Only a TaskItem's PropertyChange and CustomPropertyChange are followed here, so on
            ' any other item a bound control shows its field once, when the page is built. Outlook
            ' keeps bound controls current for every item type.
            If m_task IsNot Nothing Then
                AddHandler m_task.PropertyChange, AddressOf FieldChanged
                AddHandler m_task.CustomPropertyChange, AddressOf FieldChanged
            End If
        End Sub

        Public ReadOnly Property Controls As New OlkControls
        Public ReadOnly Property Item As Object
            Get
                Return m_item
            End Get
        End Property

        Public Shared Function Build(ByVal layout As Byte(), ByVal item As Object) As OlkPage
            Dim page As New OlkPage(item)
            Dim lines = System.Text.Encoding.UTF8.GetString(layout).TrimStart(ChrW(&HFEFF))
            For Each raw In lines.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim parts = raw.Trim().Split(New Char() {" "c}, 3, StringSplitOptions.RemoveEmptyEntries)
                If parts.Length < 2 Then Continue For
                Dim field = If(parts.Length > 2, parts(2).Trim(), "")
                Dim c As OlkFormControl
                Select Case parts(0)
                    Case "OlkTextBox" : c = New OlkTextBoxControl()
                    Case "OlkLabel" : c = New OlkLabelControl()
                    Case "OlkComboBox" : c = New OlkComboBoxControl()
                    Case "OlkCheckBox" : c = New OlkCheckBoxControl()
                    Case "OlkListBox" : c = New OlkListBoxControl()
                    Case "OlkDateControl" : c = New OlkDateControlControl()
                    Case "OlkTimeControl" : c = New OlkTimeControlControl()
                    Case "OlkFrameHeader" : c = New OlkFrameHeaderControl()
                    Case "Image" : c = New ImageControl()
                    Case Else : Throw New FormatException("unknown control type in the form layout: " & raw)
                End Select
                c.Setup(page, parts(1), field)
                page.Controls.Add(c)
                If field <> "" Then c.ShowField(page.GetField(field))
            Next
            Return page
        End Function

        Friend Function GetField(ByVal name As String) As Object
            Return m_item.GetField(name)
        End Function

        Friend Sub SetField(ByVal name As String, ByVal value As Object)
            m_item.SetField(name, value)
        End Sub

        Private Sub FieldChanged(ByVal name As String)
            For Each c In Controls
                If String.Equals(c.Field, name, StringComparison.OrdinalIgnoreCase) Then c.ShowField(GetField(name))
            Next
        End Sub

        ' The window closed: the page stops following the item.
        Friend Sub Detach()
            If m_task IsNot Nothing Then
                RemoveHandler m_task.PropertyChange, AddressOf FieldChanged
                RemoveHandler m_task.CustomPropertyChange, AddressOf FieldChanged
            End If
        End Sub
    End Class

    ' The page's Controls; Item(name) is Nothing for a name the layout lacks.
    Public Class OlkControls
        Implements IEnumerable(Of OlkFormControl)

        Private ReadOnly m_list As New List(Of OlkFormControl)

        Friend Sub Add(ByVal c As OlkFormControl)
            m_list.Add(c)
        End Sub

        ''' <summary>
        ''' A name the layout lacks gives Nothing here, whereas an MSForms Controls.Item raises an
        ''' error for an unknown name.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Object) As Object
            Get
                If TypeOf index Is Integer Then Return m_list(CInt(index))
                Return m_list.FirstOrDefault(Function(c) String.Equals(c.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of OlkFormControl) Implements IEnumerable(Of OlkFormControl).GetEnumerator
            Return m_list.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_list.GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' A control of the page. The host plays the user with UserSet (a new value: the control shows
    ''' it, writes its bound field, then raises its event) and UserClick.
    ''' </summary>
    Public MustInherit Class OlkFormControl
        Implements Microsoft.Office.Interop.Outlook.OlkControl, Microsoft.Vbe.Interop.Forms.Control

        Protected m_text As String = ""
        Protected m_enabled As Boolean = True
        Private m_visible As Boolean = True

        Public ReadOnly Property Page As OlkPage
        Public ReadOnly Property Name As String
        ' The bound field, "" when none.
        Public ReadOnly Property Field As String

        Friend Sub Setup(ByVal page As OlkPage, ByVal name As String, ByVal field As String)
            _Page = page
            _Name = name
            _Field = field
        End Sub

        Public Property Visible As Boolean Implements Microsoft.Vbe.Interop.Forms.Control.Visible
            Get
                Return m_visible
            End Get
            Set(ByVal value As Boolean)
                m_visible = value
            End Set
        End Property

        Public ReadOnly Property IsEnabled As Boolean
            Get
                Return m_enabled
            End Get
        End Property

        ' What the control shows (text, caption, value or selected rows).
        Public Overridable ReadOnly Property Display As String
            Get
                Return m_text
            End Get
        End Property

        Friend Overridable Sub ShowField(ByVal value As Object)
            m_text = FormatValue(value)
        End Sub

        Public Overridable Sub UserSet(ByVal value As String)
            m_text = value
            WriteField(value)
        End Sub

        Public Overridable Sub UserClick()
        End Sub

        Protected Sub WriteField(ByVal value As Object)
            If Field <> "" Then Page.SetField(Field, value)
        End Sub

        Protected Function FieldValue() As Object
            Return If(Field = "", Nothing, Page.GetField(Field))
        End Function

        ' Dates Outlook shows as "None" (4501-01-01) and after.
        Protected Shared Function IsNone(ByVal d As Date) As Boolean
            Return d.Year >= 4501
        End Function

        ''' <summary>
        ''' Dates come out in fixed invariant patterns here, whatever the user's locale, while
        ''' Outlook's own controls format dates by the Windows regional settings.
        ''' </summary>
        Protected Shared Function FormatValue(ByVal value As Object, Optional ByVal dateFormat As String = "yyyy-MM-dd HH:mm") As String
            If value Is Nothing Then Return ""
            If TypeOf value Is Date Then Return If(IsNone(CDate(value)), "None", CDate(value).ToString(dateFormat, Globalization.CultureInfo.InvariantCulture))
            Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class OlkTextBoxControl
        Inherits OlkFormControl
        Implements Microsoft.Office.Interop.Outlook.OlkTextBox

        Public Property Enabled As Boolean Implements Microsoft.Office.Interop.Outlook.OlkTextBox.Enabled
            Get
                Return m_enabled
            End Get
            Set(ByVal value As Boolean)
                m_enabled = value
            End Set
        End Property

        Public Property Text As String Implements Microsoft.Office.Interop.Outlook.OlkTextBox.Text
            Get
                Return m_text
            End Get
            Set(ByVal value As String)
                m_text = value
            End Set
        End Property
    End Class

    Public Class OlkLabelControl
        Inherits OlkFormControl
        Implements Microsoft.Office.Interop.Outlook.OlkLabel

        Public Property Caption As String Implements Microsoft.Office.Interop.Outlook.OlkLabel.Caption
            Get
                Return m_text
            End Get
            Set(ByVal value As String)
                m_text = value
            End Set
        End Property

        Public Property BackStyle As Microsoft.Office.Interop.Outlook.OlBackStyle Implements Microsoft.Office.Interop.Outlook.OlkLabel.BackStyle
        Public Property ForeColor As UInteger Implements Microsoft.Office.Interop.Outlook.OlkLabel.ForeColor
    End Class

    Public Class OlkComboBoxControl
        Inherits OlkFormControl
        Implements Microsoft.Office.Interop.Outlook.OlkComboBox

        Public ReadOnly Property List As New List(Of String)

        Public Property Enabled As Boolean Implements Microsoft.Office.Interop.Outlook._OlkComboBox.Enabled
            Get
                Return m_enabled
            End Get
            Set(ByVal value As Boolean)
                m_enabled = value
            End Set
        End Property

        Public Property Text As String
            Get
                Return m_text
            End Get
            Set(ByVal value As String)
                m_text = value
            End Set
        End Property

        ' The row showing, -1 when the text matches none.
        Public ReadOnly Property ListIndex As Integer
            Get
                ' ListIndex is only derived from the text and cannot be set in this stub, while
                ' Outlook's combo box also lets code pick a row by setting ListIndex.
                Return List.FindIndex(Function(s) String.Equals(s, m_text, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public Sub AddItem(ByVal ItemText As String, Optional ByVal Index As Object = Nothing) Implements Microsoft.Office.Interop.Outlook._OlkComboBox.AddItem
            If Index Is Nothing Then List.Add(ItemText) Else List.Insert(CInt(Index), ItemText)
        End Sub

        ' A row by its text, else by its index, else the text as typed.
        Public Overrides Sub UserSet(ByVal value As String)
            Dim row = List.FindIndex(Function(s) String.Equals(s, value, StringComparison.OrdinalIgnoreCase))
            Dim i As Integer
            If row < 0 AndAlso Integer.TryParse(value, i) AndAlso i >= 0 AndAlso i < List.Count Then row = i
            MyBase.UserSet(If(row >= 0, List(row), value))
        End Sub
    End Class

    ''' <summary>
    ''' Raises Click before its Value changes (the add-in's handlers read the old Value).
    ''' </summary>
    Public Class OlkCheckBoxControl
        Inherits OlkFormControl
        Implements Microsoft.Office.Interop.Outlook.OlkCheckBox

        Private m_value As Object = False

        Public Event Click() Implements Microsoft.Office.Interop.Outlook.OlkCheckBox.Click

        Public Property Enabled As Boolean Implements Microsoft.Office.Interop.Outlook.OlkCheckBox.Enabled
            Get
                Return m_enabled
            End Get
            Set(ByVal value As Boolean)
                m_enabled = value
            End Set
        End Property

        Public Property Value As Object Implements Microsoft.Office.Interop.Outlook.OlkCheckBox.Value
            Get
                Return m_value
            End Get
            Set(ByVal v As Object)
                ' Setting Value from code only stores it here and raises no Click, whereas an
                ' MSForms check box raises Click whenever its Value changes.
                m_value = v
            End Set
        End Property

        Public Property Caption As String Implements Microsoft.Office.Interop.Outlook.OlkCheckBox.Caption
            Get
                Return m_text
            End Get
            Set(ByVal v As String)
                m_text = v
            End Set
        End Property

        Public Overrides ReadOnly Property Display As String
            Get
                Return CStr(CBool(m_value))
            End Get
        End Property

        Friend Overrides Sub ShowField(ByVal v As Object)
            m_value = v IsNot Nothing AndAlso CBool(v)
        End Sub

        Public Overrides Sub UserClick()
            RaiseEvent Click()
            m_value = Not CBool(m_value)
            WriteField(m_value)
        End Sub

        ' Ticks or clears the box ("True"/"False", "1"/"0"); a click only when that changes it.
        Public Overrides Sub UserSet(ByVal v As String)
            Dim wanted = If(v = "1", True, If(v = "0", False, CBool(v)))
            If wanted <> CBool(m_value) Then UserClick()
        End Sub
    End Class

    ''' <summary>
    ''' A multi-select list. UserSet toggles the selection of a row, found by its text (or the text
    ''' before its first tab), else by its index, then raises Change.
    ''' </summary>
    Public Class OlkListBoxControl
        Inherits OlkFormControl
        Implements Microsoft.Office.Interop.Outlook.OlkListBox

        Public ReadOnly Property Rows As New List(Of String)
        Private ReadOnly m_selected As New List(Of Boolean)

        Public Event Change() Implements Microsoft.Office.Interop.Outlook.OlkListBox.Change

        Public ReadOnly Property ListCount As Integer Implements Microsoft.Office.Interop.Outlook.OlkListBox.ListCount
            Get
                Return Rows.Count
            End Get
        End Property

        Public Property Enabled As Boolean Implements Microsoft.Office.Interop.Outlook.OlkListBox.Enabled
            Get
                Return m_enabled
            End Get
            Set(ByVal value As Boolean)
                m_enabled = value
            End Set
        End Property

        Public Function GetItem(ByVal Index As Integer) As String Implements Microsoft.Office.Interop.Outlook.OlkListBox.GetItem
            Return Rows(Index)
        End Function

        Public Sub SetItem(ByVal Index As Integer, ByVal Item As String) Implements Microsoft.Office.Interop.Outlook.OlkListBox.SetItem
            Rows(Index) = Item
        End Sub

        Public Function GetSelected(ByVal Index As Integer) As Boolean Implements Microsoft.Office.Interop.Outlook.OlkListBox.GetSelected
            Return m_selected(Index)
        End Function

        Public Sub SetSelected(ByVal Index As Integer, ByVal Selected As Boolean) Implements Microsoft.Office.Interop.Outlook.OlkListBox.SetSelected
            m_selected(Index) = Selected
        End Sub

        Public Sub AddItem(ByVal ItemText As String, Optional ByVal Index As Object = Nothing) Implements Microsoft.Office.Interop.Outlook.OlkListBox.AddItem
            Dim i = If(Index Is Nothing, Rows.Count, CInt(Index))
            Rows.Insert(i, ItemText)
            m_selected.Insert(i, False)
        End Sub

        Public Sub Clear() Implements Microsoft.Office.Interop.Outlook.OlkListBox.Clear
            Rows.Clear()
            m_selected.Clear()
        End Sub

        Public Overrides ReadOnly Property Display As String
            Get
                Return String.Join(" | ", Rows.Select(Function(r, i) If(m_selected(i), "[x] ", "[ ] ") & r.Split(ControlChars.Tab)(0)))
            End Get
        End Property

        Public Overrides Sub UserSet(ByVal value As String)
            Dim row = Rows.FindIndex(Function(r) String.Equals(r, value, StringComparison.OrdinalIgnoreCase) OrElse
                                                 String.Equals(r.Split(ControlChars.Tab)(0), value, StringComparison.OrdinalIgnoreCase))
            If row < 0 AndAlso Not Integer.TryParse(value, row) Then Throw New ArgumentException("no row " & value & " in " & Name)
            m_selected(row) = Not m_selected(row)
            RaiseEvent Change()
        End Sub
    End Class

    ' Shows the date of its field; the user's date keeps the field's time of day.
    Public Class OlkDateControlControl
        Inherits OlkFormControl
        Implements Microsoft.Office.Interop.Outlook.OlkDateControl

        Public Property Enabled As Boolean Implements Microsoft.Office.Interop.Outlook.OlkDateControl.Enabled
            Get
                Return m_enabled
            End Get
            Set(ByVal value As Boolean)
                m_enabled = value
            End Set
        End Property

        Public Property Text As String Implements Microsoft.Office.Interop.Outlook.OlkDateControl.Text
            Get
                Return m_text
            End Get
            Set(ByVal value As String)
                m_text = value
            End Set
        End Property

        Friend Overrides Sub ShowField(ByVal value As Object)
            m_text = FormatValue(value, "yyyy-MM-dd")
        End Sub

        Public Overrides Sub UserSet(ByVal value As String)
            m_text = value
            Dim d As Date
            If String.Equals(value, "None", StringComparison.OrdinalIgnoreCase) Then
                WriteField(#1/1/4501#)
            ElseIf Date.TryParse(value, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then
                Dim old = FieldValue()
                If TypeOf old Is Date AndAlso Not IsNone(CDate(old)) Then d = d.Date + CDate(old).TimeOfDay
                WriteField(d)
            Else
                WriteField(value)
            End If
        End Sub
    End Class

    ' Shows the time of its field; the user's time keeps the field's date. Raises AfterUpdate.
    Public Class OlkTimeControlControl
        Inherits OlkFormControl
        Implements Microsoft.Office.Interop.Outlook.OlkTimeControl

        Public Event AfterUpdate() Implements Microsoft.Office.Interop.Outlook.OlkTimeControl.AfterUpdate

        Public Property Enabled As Boolean Implements Microsoft.Office.Interop.Outlook.OlkTimeControl.Enabled
            Get
                Return m_enabled
            End Get
            Set(ByVal value As Boolean)
                m_enabled = value
            End Set
        End Property

        Public Property Text As String
            Get
                Return m_text
            End Get
            Set(ByVal value As String)
                m_text = value
            End Set
        End Property

        Friend Overrides Sub ShowField(ByVal value As Object)
            m_text = FormatValue(value, "HH:mm")
        End Sub

        Public Overrides Sub UserSet(ByVal value As String)
            m_text = value
            Dim t As TimeSpan
            If TimeSpan.TryParse(value, Globalization.CultureInfo.InvariantCulture, t) Then
                Dim old = FieldValue()
                Dim day = If(TypeOf old Is Date AndAlso Not IsNone(CDate(old)), CDate(old).Date, Date.Today)
                WriteField(day + t)
            Else
                WriteField(value)
            End If
            RaiseEvent AfterUpdate()
        End Sub
    End Class

    Public Class OlkFrameHeaderControl
        Inherits OlkFormControl
        Implements Microsoft.Office.Interop.Outlook.OlkFrameHeader
    End Class

    ' The MSForms image the page uses as a button.
    Public Class ImageControl
        Inherits OlkFormControl
        Implements Microsoft.Vbe.Interop.Forms.Image

        Public Event Click() Implements Microsoft.Vbe.Interop.Forms.Image.Click

        Public Overrides Sub UserClick()
            RaiseEvent Click()
        End Sub
    End Class

End Namespace
