Imports System.Runtime.InteropServices
' Implemented this class by looking at code here:
' http://social.msdn.microsoft.com/forums/en/csharpgeneral/thread/00b80fbc-2c2a-4c45-9272-c7ab87f653d8

''' <summary>
''' Declarations for user32 window functions.
''' </summary>
Friend Module Win32
  ''' <summary>
  ''' With GW_CHILD this returns the first child window, or zero if there is none.
  ''' </summary>
  <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
  Public Function GetWindow(hWnd As IntPtr, uCmd As UInteger) As IntPtr : End Function

  ''' <summary>
  ''' A zero handle.
  ''' </summary>
  Public NULL As New IntPtr
  ''' <summary>
  ''' The classic Windows path length limit in characters.
  ''' </summary>
  Public Const MAX_PATH As Integer = 260

  ' Get child window control interface.
  Public Const GW_CHILD As Integer = 5

  ''' <summary>
  ''' Returns nonzero on success. Windows can refuse the request when the calling process is not in
  ''' the foreground.
  ''' </summary>
  <DllImport("user32", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
  Public Function SetForegroundWindow(ByVal hWnd As IntPtr) As Integer
  End Function

  <DllImport("user32.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
  Public Function SetFocus(ByVal hWnd As IntPtr) As Integer
  End Function

  <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
  Public Function FindWindow(ByVal lpClassName As String, ByVal lpWinName As String) As IntPtr
  End Function

  <DllImport("user32.dll", EntryPoint:="FindWindow", CharSet:=CharSet.Auto, SetLastError:=True)>
  Public Function FindWindowByClass(ByVal lpClassName As String, ByVal lpWinName As IntPtr) As IntPtr
  End Function

  ''' <summary>
  ''' Passes a zero window-name pointer so that any window title matches. Returns zero when no
  ''' window of the class exists.
  ''' </summary>
  Public Function FindWindowByClass(ByVal lpClassName As String) As IntPtr
    Return FindWindowByClass(lpClassName, NULL)
  End Function

  'Retrieves the class name of the specified window
  ' ** To Use GetClassname, initialize the string passed as the system will copy the name
  ' ** of the window class, as specified at window creation using the WNDCLASS structure
  ' ** being passed to RegisterClass, into the strClassName variable. It's length must be
  ' ** validated as the text could exceed the assigned string length. If this occurs, the
  ' ** string can be truncated.
  <DllImport("user32.dll", CharSet:=CharSet.Auto)>
  Public Sub GetClassName(ByVal hWnd As IntPtr, ByVal lpClassName As System.Text.StringBuilder,
                                                                  ByVal nMaxCount As Integer)
  End Sub


  'When a character is to be added to the stream, use the WM_CHAR message in a SendMessage to send
  'each of the characters to the control in order to process each character separately. When
  'using the SendMessage function, use a string (and NOT the field from Outlook) - this is a legacy
  'parameter within the function; must be translated to BSTR (PCWSTR in PInvoke.Net)
  <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
  Public Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As UInt32,
                                ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
  End Function

  ''' <summary>
  ''' The string is marshalled as a pointer to null-terminated text, for use with messages such as
  ''' WM_SETTEXT.
  ''' </summary>
  <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
  Public Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As UInt32,
                                ByVal wParam As IntPtr, ByVal lParam As String) As IntPtr
  End Function

  ''' <summary>
  ''' WM_SETTEXT is 0x000C and WM_VSCROLL is 0x0115.
  ''' </summary>
  Public Const WM_SETTEXT As Integer = 12
  Public Const WM_VSCROLL As Integer = 277
  ''' <summary>
  ''' SB_TOP and SB_BOTTOM are wParam values for WM_VSCROLL.
  ''' </summary>
  Public Const SB_TOP As Integer = 6
  Public Const SB_BOTTOM As Integer = 7

End Module
