' Mirrors debug output into a separate window. The constructor finds a top-level window of class
' "DebugWindow" and takes its first child, keeping it only if that child is an Edit control. Each
' write appends to a buffer, sends the whole text to the control, then scrolls it to the bottom.
' Clearing empties both the buffer and the control.
Imports System.Text

Public Class DBWin
    Private m_hWnd As IntPtr
    Private m_windowText As StringBuilder

    Public ReadOnly Property hWnd() As IntPtr
        Get
            Return m_hWnd
        End Get
    End Property

    Public Sub New()
        m_hWnd = DBWinHWND()
        m_windowText = New StringBuilder(1000)
    End Sub

    Private Function DBWinHWND() As IntPtr
        Dim retVal As IntPtr = Win32.FindWindowByClass("DebugWindow")
        If retVal <> Win32.NULL Then
            retVal = Win32.GetWindow(retVal, Win32.GW_CHILD)
            If retVal <> Win32.NULL Then
                Dim className As New StringBuilder(260)
                Win32.GetClassName(retVal, className, className.Capacity)
                ' The class name is compared case-insensitively; any class other than Edit gives a
                ' null handle.
                If StrComp(className.ToString, "Edit", CompareMethod.Text) <> 0 Then retVal = Win32.NULL
            End If
        End If
        Return retVal
    End Function

    Public Sub debugOut(ByRef str As String)
        m_windowText.Append(str)
        ' WM_SETTEXT replaces the control's entire text, so the buffer keeps everything written
        ' since the last clear and is resent in full on every call.
        Win32.SendMessage(m_hWnd, Win32.WM_SETTEXT, Win32.NULL, m_windowText.ToString())

        Win32.SendMessage(m_hWnd, Win32.WM_VSCROLL, New IntPtr(Win32.SB_BOTTOM), Win32.NULL)
    End Sub

    Public Sub debugOutln(ByRef str As String)
        debugOut(str & Environment.NewLine)
    End Sub

    'clear text in the dbwin window and the string builder 
    Public Sub debugClear()
        m_windowText.Length = 0
        Win32.SendMessage(m_hWnd, Win32.WM_SETTEXT, Win32.NULL, m_windowText.ToString())
    End Sub
End Class
