' Wraps MessageBox.Show so every dialog has the same caption. Each wrapper turns the two-character
' sequence backslash-n into a real line break, because VB string literals have no escape
' sequences. One overload fills a placeholder before showing the message. MsgBoxEx builds an error
' report from a procedure name, optional info and the exception text.
Imports System.Windows.Forms

Public Module MsgBoxFuncs

    ''' <summary>
    ''' Returns the button that was pressed, so callers can pass Yes/No buttons through this wrapper
    ''' too.
    ''' </summary>
    Public Function MsgBox(ByVal msg As String, _
                        Optional ByVal buttons As MessageBoxButtons = MessageBoxButtons.OK, _
                        Optional ByVal icon As MessageBoxIcon = MessageBoxIcon.Information) As DialogResult

        Return MessageBox.Show(msg.Replace("\n", Environment.NewLine), _
                "Talneno Outlook Add-In", buttons, icon)
    End Function

    Public Function MsgBoxYesNo(ByVal msg As String, _
                        Optional ByVal icon As MessageBoxIcon = MessageBoxIcon.Question) As DialogResult
        Return MessageBox.Show(msg.Replace("\n", Environment.NewLine), _
                "Talneno Outlook Add-In", _
                MessageBoxButtons.YesNo, icon)
    End Function

    Public Sub MsgBoxOK(ByVal msg As String, _
                        Optional ByVal icon As MessageBoxIcon = MessageBoxIcon.Information)
        MessageBox.Show(msg.Replace("\n", Environment.NewLine), _
                "Talneno Outlook Add-In", _
                MessageBoxButtons.OK, icon)
    End Sub

    ''' <summary>
    ''' Every occurrence of replaceThis is replaced before the line-break conversion, so "located
    ''' at:\n\n&lt;exe&gt;" with "&lt;exe&gt;" set to a path shows the path after a blank line. A
    ''' substituted value that contains backslash-n is also split onto new lines.
    ''' </summary>
    Public Sub MsgBoxOK(ByVal msg As String, _
                        ByVal replaceThis As String, _
                        ByVal withThis As String, _
                        Optional ByVal icon As MessageBoxIcon = MessageBoxIcon.Information)
        MsgBoxOK(msg.Replace(replaceThis, withThis), icon)
    End Sub

    Public Sub MsgBoxEx(ByRef procName As String, Optional ByRef info As String = "", Optional ByVal ex As Exception = Nothing)
        Dim msg As String = procName
        ' Info goes on its own line only when it is not blank.
        If StringLib.IsNotBlank(info) Then
            msg &= Environment.NewLine & info
        End If
        msg &= Environment.NewLine & ex.ToString
        MsgBoxOK(msg, MessageBoxIcon.Error)
    End Sub
End Module
