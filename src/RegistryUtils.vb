' Reads and writes the add-in's options as values under one registry key, which is opened lazily
' and kept open for the session. TalnenoOptionsRegKey tries the current user's key as writable,
' then the local machine key as read-only, then creates the current user key. When no key is
' found, the getters fall back to their defaults. The savers catch exceptions and show them in a
' message box. Typed wrappers convert between .NET types and DWORD, string and 8-byte binary
' values. CloseRegKey drops the cached key so that the lookup runs again.
Option Explicit On
Option Strict On

Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Core
Imports Microsoft.Win32
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal

''' <summary>
''' Holds one shared options key for the session; every read and save below goes through
''' TalnenoOptionsRegKey.
''' </summary>
Public Module RegistryUtils

    ''' <summary>
    ''' The path is relative to a hive, and the same path is tried under both HKEY_CURRENT_USER and
    ''' HKEY_LOCAL_MACHINE.
    ''' </summary>
    Public Const TALNENO_OPTIONS_REG_KEY = "Software\DalreTo\Talneno\1.0"
    ''' <summary>
    ''' This cached key is shared by every read and save here; it is Nothing until first use and
    ''' again after CloseRegKey.
    ''' </summary>
    Private m_TalnenoOptionsKey As Microsoft.Win32.RegistryKey = Nothing
    ''' <summary>
    ''' Keeps the missing-settings warning to at most one per session, because CloseRegKey does not
    ''' reset it.
    ''' </summary>
    Private m_missingRegMsgDone As Boolean = False

    ''' <summary>
    ''' When no key is found, the cache stays Nothing, so each later call repeats the whole lookup,
    ''' including the create attempt, but without a second warning.
    ''' </summary>
    Public Function TalnenoOptionsRegKey() As Microsoft.Win32.RegistryKey
        If (m_TalnenoOptionsKey Is Nothing) Then
            m_TalnenoOptionsKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(TALNENO_OPTIONS_REG_KEY, True)
            If (m_TalnenoOptionsKey Is Nothing) Then ' if user settings not available, look at Local Machine
                ' This key is opened without the writable flag, so it is read-only; the save
                ' methods' SetValue calls then throw, and their catch blocks report it.
                m_TalnenoOptionsKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(TALNENO_OPTIONS_REG_KEY)
            End If
            If (m_TalnenoOptionsKey Is Nothing) Then ' if neither Option setting key exists, try create user key (needed Vista and up)
                ' The ?. skips Close when CreateSubKey returns Nothing; the key is then reopened
                ' writable into the cache.
                Microsoft.Win32.Registry.CurrentUser.CreateSubKey(TALNENO_OPTIONS_REG_KEY)?.Close()
                m_TalnenoOptionsKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(TALNENO_OPTIONS_REG_KEY, True)
            End If
        End If
        If ((m_TalnenoOptionsKey Is Nothing) AndAlso Not m_missingRegMsgDone) Then ' if both Options setting keys are missing, warn the user
            m_missingRegMsgDone = True
            MsgBoxFuncs.MsgBoxOK("Talneno's settings in the Windows registry are missing.  Talneno may need to be reinstalled.", System.Windows.Forms.MessageBoxIcon.Error)
        End If
        Return m_TalnenoOptionsKey
    End Function

    ''' <summary>
    ''' A missing key and a missing value both give defaultVal; otherwise the object GetValue
    ''' produces is returned for the caller's conversion.
    ''' </summary>
    Public Function GetTalnenoOption(ByVal valueName As String, ByVal defaultVal As Object) As Object
        Dim optionsKey As Microsoft.Win32.RegistryKey
        optionsKey = RegistryUtils.TalnenoOptionsRegKey
        If (optionsKey Is Nothing) Then
            Return defaultVal
        End If
        Return optionsKey.GetValue(valueName, defaultVal)
    End Function

    ''' <summary>
    ''' CStr turns a DWORD stored under this name into its decimal text.
    ''' </summary>
    Public Function GetTalnenoOptionString(ByVal valueName As String, ByVal defaultVal As String) As String
        Return CStr(RegistryUtils.GetTalnenoOption(valueName, defaultVal))
    End Function

    ''' <summary>
    ''' CInt converts whatever GetValue returned, so numeric text also converts, while non-numeric
    ''' text throws.
    ''' </summary>
    Public Function GetTalnenoOptionIDWORD(ByVal valueName As String, ByVal defaultVal As Integer) As Integer
        Return CInt(RegistryUtils.GetTalnenoOption(valueName, defaultVal))
    End Function

    ''' <summary>
    ''' A DWORD is read back as a signed Integer, so a stored value above Int32.MaxValue arrives
    ''' negative and its bits are taken as they are.
    ''' </summary>
    Public Function GetTalnenoOptionUDWORD(ByVal valueName As String, ByVal defaultVal As Integer) As UInteger
        ' For example, a stored 0xFFFFFFFF reads as -1, and its bytes FF FF FF FF reinterpret as
        ' 4294967295.
        Return BitConverter.ToUInt32(BitConverter.GetBytes(CInt(RegistryUtils.GetTalnenoOption(valueName, defaultVal))), 0)
    End Function

    ''' <summary>
    ''' Expects the 8-byte REG_BINARY written by SaveTalnenoOptionInt64; a shorter array makes
    ''' ToInt64 throw. A value not saved yet gives defaultVal.
    ''' </summary>
    Public Function GetTalnenoOptionInt64(ByVal valueName As String, ByVal defaultVal As Integer) As Int64
        Dim bytes As Byte()
        bytes = TryCast(RegistryUtils.GetTalnenoOption(valueName, defaultVal), Byte())
        If (bytes Is Nothing) Then Return defaultVal
        Return BitConverter.ToInt64(bytes, 0)
    End Function

    Public Function GetTalnenoOptionBool(ByVal valueName As String, ByVal defaultVal As Boolean) As Boolean
        Dim retVal As Int64
        ' -5001 marks a missing value; a stored -5001 looks the same and also yields defaultVal.
        retVal = RegistryUtils.GetTalnenoOptionIDWORD(valueName, -5001)
        If (retVal = -5001) Then
            Return defaultVal
        End If
        Return (retVal <> 0)
    End Function

    ''' <summary>
    ''' If the options key is Nothing, SetValue's NullReferenceException lands in the catch, and the
    ''' message shows an empty key name.
    ''' </summary>
    Public Sub SaveTalnenoOptionIDWORD(ByVal valueName As String, ByVal newValue As Integer)
        Dim optionsKey As Microsoft.Win32.RegistryKey
        optionsKey = RegistryUtils.TalnenoOptionsRegKey
        Try
            optionsKey.SetValue(valueName, newValue, Microsoft.Win32.RegistryValueKind.DWord)
        Catch ex As System.Exception
            MsgBoxFuncs.MsgBox(ex.Message & Environment.NewLine & optionsKey?.ToString() & Environment.NewLine & valueName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
        End Try
    End Sub

    Public Sub SaveTalnenoOptionUDWORD(ByVal valueName As String, ByVal newValue As UInteger)
        Dim optionsKey As Microsoft.Win32.RegistryKey
        optionsKey = RegistryUtils.TalnenoOptionsRegKey
        Try
            ' SetValue with the DWord kind needs an Int32, so the UInteger's bits are
            ' reinterpreted: 4294967295 is stored as -1, and 2147483648 as -2147483648.
            optionsKey.SetValue(valueName, BitConverter.ToInt32(BitConverter.GetBytes(newValue), 0), Microsoft.Win32.RegistryValueKind.DWord)
        Catch ex As System.Exception
            MsgBoxFuncs.MsgBox(ex.Message & Environment.NewLine & optionsKey?.ToString() & Environment.NewLine & valueName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
        End Try
    End Sub

    Public Sub SaveTalnenoOptionInt64(ByVal valueName As String, ByVal newValue As Int64)
        Dim optionsKey As Microsoft.Win32.RegistryKey
        optionsKey = RegistryUtils.TalnenoOptionsRegKey
        Try
            Dim bytes As Byte()
            bytes = BitConverter.GetBytes(newValue)
            ' The bytes are in BitConverter's machine byte order, the same order
            ' GetTalnenoOptionInt64 uses to read them back on the same machine.
            optionsKey.SetValue(valueName, bytes, Microsoft.Win32.RegistryValueKind.Binary)
        Catch ex As System.Exception
            MsgBoxFuncs.MsgBox(ex.Message & Environment.NewLine & optionsKey?.ToString() & Environment.NewLine & valueName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
        End Try
    End Sub

    Public Sub SaveTalnenoOptionBool(ByVal valueName As String, ByVal newValue As Boolean)
        ' CInt(True) is -1 in Visual Basic, so True is stored as DWORD 0xFFFFFFFF and False as 0;
        ' GetTalnenoOptionBool reads any nonzero value as True.
        RegistryUtils.SaveTalnenoOptionIDWORD(valueName, CInt(newValue))
    End Sub

    Public Sub SaveTalnenoOptionString(ByVal valueName As String, ByVal newValue As String)
        Dim optionsKey As Microsoft.Win32.RegistryKey
        optionsKey = RegistryUtils.TalnenoOptionsRegKey
        Try
            optionsKey.SetValue(valueName, newValue, Microsoft.Win32.RegistryValueKind.String)
        Catch ex As System.Exception
            MsgBoxFuncs.MsgBox(ex.Message & Environment.NewLine & optionsKey?.ToString() & Environment.NewLine & valueName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
        End Try
    End Sub


    ''' <summary>
    ''' Writes into an existing child of the options key and does not create it, so when it is
    ''' missing the assert fires and nothing is written; the child is opened and closed on each
    ''' call.
    ''' </summary>
    Public Sub SaveTalnenoOptionString(ByVal subKey As String, ByVal valueName As String, ByVal newValue As String)
        Dim optionsKey As Microsoft.Win32.RegistryKey
        Dim regKey As Microsoft.Win32.RegistryKey = Nothing
        optionsKey = RegistryUtils.TalnenoOptionsRegKey
        Try
            regKey = optionsKey.OpenSubKey(subKey, True)
            Assert.AssertTrue(regKey IsNot Nothing, Assert.AssertIDs.ASSERT_549)
            If (regKey IsNot Nothing) Then
                regKey.SetValue(valueName, newValue, Microsoft.Win32.RegistryValueKind.String)
            End If
        Catch ex As System.Exception
            MsgBoxFuncs.MsgBox(ex.Message & Environment.NewLine & regKey?.ToString() & Environment.NewLine & valueName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
        Finally
            ' Only the child key is closed; the cached options key belongs to the module and is
            ' closed by CloseRegKey.
            If (regKey IsNot Nothing) Then regKey.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same flow as the subkey string overload but stores a DWORD.
    ''' </summary>
    Public Sub SaveTalnenoOptionDWORD(ByVal subKey As String, ByVal valueName As String, ByVal newValue As Integer)
        Dim optionsKey As Microsoft.Win32.RegistryKey
        Dim regKey As Microsoft.Win32.RegistryKey = Nothing
        optionsKey = RegistryUtils.TalnenoOptionsRegKey
        Try
            regKey = optionsKey.OpenSubKey(subKey, True)
            Assert.AssertTrue(regKey IsNot Nothing, Assert.AssertIDs.ASSERT_550)
            If (regKey IsNot Nothing) Then
                regKey.SetValue(valueName, newValue, Microsoft.Win32.RegistryValueKind.DWord)
            End If
        Catch ex As System.Exception
            MsgBoxFuncs.MsgBox(ex.Message & Environment.NewLine & regKey?.ToString() & Environment.NewLine & valueName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
        Finally
            If (regKey IsNot Nothing) Then regKey.Close()
        End Try
    End Sub

    ''' <summary>
    ''' After this, the next TalnenoOptionsRegKey call reopens the key, repeating the
    ''' current-user-first lookup.
    ''' </summary>
    Public Sub CloseRegKey()
        If (m_TalnenoOptionsKey IsNot Nothing) Then
            m_TalnenoOptionsKey.Close()
            ' Clearing the field is what makes TalnenoOptionsRegKey reopen the key; the one-time
            ' warning flag is not reset.
            m_TalnenoOptionsKey = Nothing
        End If
    End Sub

End Module
