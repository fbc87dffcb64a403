' Reads and writes Outlook's per-user task and calendar options in the registry under the key for
' the running Outlook version. Init stores the application's version string, and OutlookVersionNo
' parses the leading integer on first use. The registry root built from it is then cached, for
' example "Software\Microsoft\Office\14.0\Outlook" for version 14, so Init must run before any
' registry access. Reads fall back to built-in defaults when a key or value is missing.
Option Explicit On
Option Strict On

Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Microsoft.Win32

Module OutlookSetting
    Public Const OUTLOOK_2007 As Integer = 12
    Public Const OUTLOOK_2010 As Integer = 14
    Public Const OUTLOOK_2013 As Integer = 15

    Dim m_OutlookRegKey As String
    Dim m_strVersion As String
    Dim m_version As Integer

    Sub New()
    End Sub

    Public Sub Init(OL As Outlook.Application)
        m_strVersion = OL.Version
        ' -1 marks the version as not yet parsed, which makes OutlookVersionNo read the new
        ' string. The cached registry root is not cleared.
        m_version = -1
    End Sub

    Public ReadOnly Property OutlookVersionNo As Integer
        Get
            If (m_version = -1) Then
                Assert.AssertTrue(IsNotNullOrEmpty(m_strVersion), Assert.AssertIDs.ASSERT_919)
                m_version = CInt(IntegerStartOfString(m_strVersion))
            End If
            Assert.AssertTrue((m_version >= OUTLOOK_2007), Assert.AssertIDs.ASSERT_920)
            Return m_version
        End Get
    End Property

    Private ReadOnly Property regKeyStringRoot As String
        Get
            If String.IsNullOrEmpty(m_OutlookRegKey) Then
                m_OutlookRegKey = "Software\Microsoft\Office\" + OutlookVersionNo.ToString() + ".0\Outlook"
            End If
            Return m_OutlookRegKey
        End Get
    End Property

    Private ReadOnly Property taskOptionsRegKey As String
        Get
            Return regKeyStringRoot + "\Options\Tasks"
        End Get
    End Property

    Private ReadOnly Property calOptionsRegKey As String
        Get
            Return regKeyStringRoot + "\Options\Calendar"
        End Get
    End Property

    Public Sub GetMinsPerDayWeek(ByRef minsPerDay As Integer, ByRef minsPerWeek As Integer)
        Dim regKey As RegistryKey = Registry.CurrentUser.OpenSubKey(taskOptionsRegKey)
        ' Defaults of 480 and 2400 minutes, that is 8 and 40 hours, apply when the key or either
        ' value is missing. They also replace the fixed sentinel value tested below.
        minsPerDay = 480    ' defaults
        minsPerWeek = 2400

        If (regKey IsNot Nothing) Then
            minsPerDay = CInt(regKey.GetValue("UnitsPerDay", 480))
            minsPerWeek = CInt(regKey.GetValue("UnitsPerWeek", 2400))

            If (minsPerDay = -858993460) Then
                minsPerDay = 480    ' guard against bad data
            End If
            If (minsPerWeek = -858993460) Then
                minsPerWeek = 2400  ' guard against bad data
            End If

            regKey.Close()
        End If

    End Sub

    Public Function GetCalRemindDefault() As Integer
        Dim regKey As RegistryKey
        Dim default_remind As Integer = 15    ' default is 15 minutes
        Dim remind As Integer = default_remind

        regKey = Registry.CurrentUser.OpenSubKey(calOptionsRegKey)
        If (regKey IsNot Nothing) Then
            remind = CInt(regKey.GetValue("RemindDefault", default_remind))

            If (remind = -858993460) Then
                remind = default_remind     ' guard against bad data
            End If

            regKey.Close()
        End If

        Return remind
    End Function

    Public Sub SaveSetting(name As String, data As Long)
        ' The Calendar options key is opened for writing and the value is stored as a DWORD.
        ' Nothing is written when the key doesn't exist.
        Dim regKey As RegistryKey = Registry.CurrentUser.OpenSubKey(calOptionsRegKey, True)
        If (regKey IsNot Nothing) Then
            regKey.SetValue(name, data, Microsoft.Win32.RegistryValueKind.DWord)
            regKey.Close()
        End If
    End Sub

End Module
