' Stand-in for the user at Outlook's dialogs: answers the add-in's modal WinForms boxes from a queue.
''' <summary>
''' While a command runs (Start .. Stop), a WinForms timer on the script's thread looks for an open
''' form, prints its text ("[dialog] ...") and presses a button ("[answer] ..."): the queued answer's
''' button, or for a form with a combo box the queued item then OK; with no answer queued, OK or Yes,
''' else the first button.
''' </summary>
Public Class DialogAnswerer

    Private ReadOnly m_out As IO.TextWriter
    Private ReadOnly m_answers As New Queue(Of String)
    Private ReadOnly m_done As New HashSet(Of Form)
    Private WithEvents m_timer As New Timer With {.Interval = 50}

    Public Sub New(ByVal output As IO.TextWriter)
        m_out = output
    End Sub

    Public Sub Queue(ByVal answer As String)
        m_answers.Enqueue(answer)
    End Sub

    ' Answers queued but not yet used.
    Public ReadOnly Property Pending As Integer
        Get
            Return m_answers.Count
        End Get
    End Property

    Public Sub Start()
        m_timer.Start()
    End Sub

    Public Sub [Stop]()
        m_timer.Stop()
        m_done.Clear()
    End Sub

    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_timer.Tick
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            If f.Visible AndAlso Not m_done.Contains(f) Then
                m_done.Add(f)
                Answer(f)
            End If
        Next
    End Sub

    Private Sub Answer(ByVal f As Form)
        Dim controls = AllControls(f).ToList()
        Dim buttons = controls.OfType(Of Button)().Where(Function(b) b.Visible).ToList()
        Dim combo = controls.OfType(Of ComboBox)().FirstOrDefault()
        m_out.WriteLine("[dialog] " & DialogText(f, controls))

        Dim btn As Button = Nothing
        Dim said As String = Nothing
        If m_answers.Count > 0 Then
            Dim wanted = m_answers.Dequeue()
            btn = buttons.FirstOrDefault(Function(b) AddInHost.SameCaption(b.Text, wanted))
            If btn Is Nothing AndAlso combo IsNot Nothing Then
                Dim i = combo.FindStringExact(wanted)
                If i >= 0 Then combo.SelectedIndex = i Else combo.Text = wanted
                btn = buttons.FirstOrDefault(Function(b) AddInHost.SameCaption(b.Text, "OK"))
                said = wanted & " + "
            ElseIf btn Is Nothing Then
                said = "(no button '" & wanted & "') "
            End If
        End If
        If btn Is Nothing Then btn = If(buttons.FirstOrDefault(Function(b) AddInHost.SameCaption(b.Text, "OK") OrElse AddInHost.SameCaption(b.Text, "Yes")), buttons.FirstOrDefault())
        If btn Is Nothing Then
            m_out.WriteLine("[answer] (no button) closed")
            f.Close()
            Return
        End If
        m_out.WriteLine("[answer] " & said & btn.Text.Replace("&", ""))
        btn.PerformClick()
        If f.DialogResult = DialogResult.None AndAlso btn.DialogResult <> DialogResult.None Then f.DialogResult = btn.DialogResult
    End Sub

    ' A message box's message (Mono draws it, so it is read from the form), else the labels' text, else the caption.
    Private Shared Function DialogText(ByVal f As Form, ByVal controls As List(Of Control)) As String
        Dim fld = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        If fld IsNot Nothing Then Return CStr(fld.GetValue(f))
        Dim labels = String.Join(" ", controls.OfType(Of Label)().Select(Function(l) l.Text))
        Return If(labels.Trim() = "", f.Text, labels)
    End Function

    Private Shared Iterator Function AllControls(ByVal parent As Control) As IEnumerable(Of Control)
        For Each c As Control In parent.Controls
            Yield c
            For Each d In AllControls(c)
                Yield d
            Next
        Next
    End Function

End Class
