Imports System.Diagnostics
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports outlk = Microsoft.Office.Interop.Outlook

''' <summary>
''' One debug window wrapper shared by the whole add-in.
''' </summary>
Friend Module DB
    Public DBX As New DBWin
End Module

Public Module GlobalFuncs

#Region "Constants & globals"

    ''' <summary>
    ''' The class and title together identify a running Talneno scheduler window.
    ''' </summary>
    Private Const TALNENO_WND_CLASS As String = "STATIC" 'class name of the Windows.Forms window
    Private Const TALNENO_WND_TITLE As String = "@Talneno@"

#End Region ' Constants & globals

#Region "Double compare to zero"
    'Check if double val == 0
    Public Function DblEqZero(ByVal x As Double) As Boolean
        ' Values within plus or minus 5e-11 count as zero.
        Const EPSILON As Double = 0.00000000005
        Return (x >= -EPSILON) And (x <= EPSILON)
    End Function

    Public Function DblNotEqZero(ByVal x As Double) As Boolean
        Return Not DblEqZero(x)
    End Function

    Public Function DblEqZero(ByVal val1 As Object, ByVal val2 As Object) As Boolean
        Return DblEqZero(CDbl(val1) - CDbl(val2))
    End Function
#End Region

#Region "Int math funcs"

    'return true if x is odd
    Public Function IsOdd(ByVal x As Integer) As Boolean
        Return (x Mod 2) <> 0
    End Function

    'return true if x is even
    Public Function IsEven(ByVal x As Integer) As Boolean
        Return (x Mod 2) = 0
    End Function

    ''' <summary>
    ''' Only minutes are rounded; seconds are kept. For example, with 15, 10:37 becomes 10:30 and
    ''' 10:53 becomes 11:00.
    ''' </summary>
    Public Function RoundToNearest(ByVal dateToRound As Date, ByVal minutes As Integer) As Date
        Assert.AssertTrue((minutes > 0) And (minutes <= 60), Assert.AssertIDs.ASSERT_534)

        Dim minutesToClear As Integer = dateToRound.Minute()
        dateToRound = dateToRound.AddMinutes(-minutesToClear)
        dateToRound = dateToRound.AddMinutes(minutes * DivRound(minutesToClear, minutes))

        Return dateToRound
    End Function

    'Return operand / divisor with rounding
    Public Function DivRound(ByVal operand As Integer, ByVal divisor As Integer) As Integer
        ' Rounds halves up for positive operands. For example, DivRound(45, 60) = 1 and
        ' DivRound(29, 60) = 0.
        Return (operand + (divisor \ 2)) \ divisor
    End Function
#End Region

#Region "Numeric functions"
    ' Convert a duration in minutes to a string in minutes, hours, days or weeks.
    Public Function DurationAsWorkingString(ByVal duration As Integer, _
                                            ByVal roundToWholeHours As Boolean, _
                                            ByVal minsPerDay As Integer, _
                                            ByVal minsPerWeek As Integer) As String
        Dim retVal As String = ""

        If duration = 1 Then
            retVal = DATETIME_STRINGS.m_1min
        ElseIf duration < 60 Then
            retVal = duration.ToString() & " " & DATETIME_STRINGS.m_mins
        ElseIf duration = 60 Then
            retVal = DATETIME_STRINGS.m_1hr
        Else
            If roundToWholeHours Then
                ' For example, 150 minutes becomes 180 before the unit checks.
                duration = DivRound(duration, 60) * 60
            End If
            ' Weeks are tried before days, then hours. AndAlso stops at the first unit that fits.
            If Not CheckTimeUnit(retVal, duration, minsPerWeek, DATETIME_STRINGS.m_1week, DATETIME_STRINGS.m_weeks) AndAlso _
               Not CheckTimeUnit(retVal, duration, minsPerDay, DATETIME_STRINGS.m_1day, DATETIME_STRINGS.m_days) Then
                retVal = StrMinsAsHours(duration) & " " & DATETIME_STRINGS.m_hrs
            End If
        End If

        Return retVal
    End Function

    ' Express the duration in whole or half units, if possible.
    Private Function CheckTimeUnit(ByRef strResult As String, _
                                   ByVal duration As Integer, _
                                   ByVal minsPerUnit As Integer, _
                                   ByVal strOneUnit As String, _
                                   ByVal strUnits As String) As Boolean
        Dim retVal As Boolean = False

        ' Fits only whole or half multiples. With 480 minutes per day, 720 gives "1.5 days", while
        ' 600 fails and falls through to the next unit.
        If (duration >= minsPerUnit) And ((duration * 2) Mod minsPerUnit = 0) Then
            Dim nUnits As Integer = duration \ minsPerUnit
            retVal = True
            If (nUnits = 1) And (duration Mod minsPerUnit = 0) Then
                strResult = strOneUnit
            Else
                Dim strHalf As String = ""
                If duration Mod minsPerUnit <> 0 Then
                    strHalf = RegionalSettings.g_decimalSeparator & "5"
                End If
                strResult = nUnits.ToString() & strHalf & " " & strUnits
            End If
        End If

        Return retVal
    End Function

    ' Convert minutes to hours as a decimal string.
    Private Function StrMinsAsHours(ByVal nMinutes As Integer) As String
        Dim nHours As Integer = nMinutes \ 60
        Dim nMins As Integer = nMinutes Mod 60
        Dim retVal As String

        If nMins = 0 Then
            retVal = nHours.ToString()
        Else
            ' For example, 36 minutes gives 60, shown as "1.6". 20 minutes gives 33, shown as
            ' "1.33".
            Dim nMinsPercent As Integer = DivRound(nMins * 100, 60)
            retVal = nHours.ToString() & RegionalSettings.g_decimalSeparator
            If (nMinsPercent Mod 10) = 0 Then
                retVal &= (nMinsPercent \ 10).ToString()
            Else
                retVal &= nMinsPercent.ToString("d2")
            End If
        End If

        Return retVal
    End Function

    ' Convert a duration to a string. Just gives the hours and/or minutes.
    ' Hours or minutes may be rounded to the nearest whole unit; crossing a day boundary if necessary.
    Public Function StrHoursAndMins(ByVal nMinutes As Integer, _
                                    ByVal roundToWholeHours As Boolean, _
                                    ByVal oddHoursFractionsAsAllMinutes As Boolean) As String
        Assert.AssertTrue(StringLib.IsNotNullOrEmpty(DATETIME_STRINGS.m_m), Assert.AssertIDs.ASSERT_528)
        Assert.AssertTrue(StringLib.IsNotNullOrEmpty(RegionalSettings.g_decimalSeparator), Assert.AssertIDs.ASSERT_531)

        Dim retVal As String

        Dim nHours As Integer = (nMinutes \ 60)
        Dim nMins As Integer = nMinutes Mod 60

        If nMins = 0 Then
            retVal = nHours.ToString & " " & DATETIME_STRINGS.m_h
        ElseIf nHours = 0 Then
            retVal = nMins.ToString & " " & DATETIME_STRINGS.m_m
        Else
            Dim nMinsPercent As Integer
            If roundToWholeHours Then
                retVal = DivRound(nMinutes, 60).ToString() & " " & DATETIME_STRINGS.m_h
            Else

                nMinsPercent = DivRound(nMins * 100, 60)

                If (nMinsPercent Mod 10) = 0 Then
                    ' Fraction is unnecessary, so don't show it
                    ' e.g. 1 hr, 36 mins -> "1.6 hr"
                    retVal = nHours.ToString & RegionalSettings.g_decimalSeparator & (nMinsPercent \ 10).ToString & " " & DATETIME_STRINGS.m_h
                Else
                    ' Quarter hours keep two decimals, e.g. 1h45 shows as "1.75". Other odd
                    ' minutes show either as total minutes or as hours plus minutes.
                    If (nMins = 15) Or (nMins = 30) Or (nMins = 45) Then
                        retVal = nHours.ToString & RegionalSettings.g_decimalSeparator & nMinsPercent.ToString("d2") & " " & DATETIME_STRINGS.m_h
                    Else
                        If oddHoursFractionsAsAllMinutes Then
                            retVal = nMinutes.ToString() & " " & DATETIME_STRINGS.m_m
                        Else
                            retVal = nHours.ToString() & DATETIME_STRINGS.m_h & " " & nMins.ToString() & DATETIME_STRINGS.m_m
                        End If
                    End If
                End If
            End If
        End If

        Return retVal
    End Function

    Public Function StrHoursAndMins(ByVal duration As TimeSpan, _
                                    ByVal roundToWholeHours As Boolean, _
                                    ByVal oddHoursFractionsAsAllMinutes As Boolean) As String
        ' The TimeSpan is rounded to whole minutes, with halves going to even.
        Return StrHoursAndMins(Convert.ToInt32(duration.TotalMinutes), _
                               roundToWholeHours, oddHoursFractionsAsAllMinutes)
    End Function
#End Region

#Region "Talneno is alive functions"
    Public Function TalnenoIsAlive() As Boolean
        Dim retVal As Boolean = True
        Dim hWnd As IntPtr = Win32.FindWindow(TALNENO_WND_CLASS, TALNENO_WND_TITLE)
        If hWnd = IntPtr.Zero Then
            retVal = False
        End If
        Return retVal
    End Function

    Public Sub StartTalneno(Optional ByVal cmdLineParams As String = "")
        Dim hWnd As IntPtr = Win32.FindWindow(TALNENO_WND_CLASS, TALNENO_WND_TITLE)
        ' Starts the executable only when no scheduler window is found. Otherwise the existing
        ' window is brought to the front.
        If hWnd = IntPtr.Zero Then
            StartTalnenoExe(cmdLineParams)
        Else
            'set as foreground window
            Win32.SetForegroundWindow(hWnd)

            'tell user it is already running
            MsgBoxOK("Talneno is already running.", _
                     MessageBoxIcon.Information)

        End If
    End Sub

    Public Sub StartTalnenoExe(Optional ByVal cmdLineParams As String = "")

        Dim sTalnenoScheduler As String = ""

        Try

            'get the talneno scheduler pathname
            sTalnenoScheduler = TalnenoSetting.TalnenoExePath

            ' A path that is only whitespace counts as missing.
            If String.IsNullOrWhiteSpace(sTalnenoScheduler) Then
                MsgBoxOK("The registry entry for the Talneno EXE is missing.\nTalneno may need re-installing.", MessageBoxIcon.Error)
                Exit Sub
            ElseIf Not System.IO.File.Exists(sTalnenoScheduler) Then
                ' The "\n" sequences here are literal text. MsgBoxOK turns them into line breaks.
                MsgBoxOK("The registry indicates that Talneno should be located at:\n\n<exe>\n\n" & _
                         "But either the registry is set incorrectly, or the Talneno EXE is missing.\n" & _
                         "Talneno may need re-installing.", _
                         "<exe>", sTalnenoScheduler, MessageBoxIcon.Error)
                Exit Sub
            Else
                Dim errMsg As String = ""
                Dim proc As Process = Nothing
                Try
                    ' An exception and a Nothing result both end in the same message. errMsg stays
                    ' empty when no exception was thrown.
                    proc = Process.Start(sTalnenoScheduler, cmdLineParams)

                Catch exc As Exception
                    errMsg = exc.ToString
                End Try
                If proc Is Nothing Then
                    MsgBoxOK("Unable to start Talneno scheduler.\n<msg>", "<msg>", errMsg, MessageBoxIcon.Error)
                Else
                    proc.Dispose()
                End If
            End If

        Catch ex As Exception
            Dim procname As String = "StartTalneno"
            MsgBoxEx(procname, sTalnenoScheduler, ex)
        End Try

    End Sub

#End Region ' Talneno is alive functions


    ''' <summary>
    ''' With a topic, hh.exe opens that page of the configured help file. Without one, it opens
    ''' the help file itself.
    ''' </summary>
    Public Sub ShowHelp(Optional ByVal topic As String = "")

        '-------- do we want a particular topic -------------
        If Len(topic) > 0 Then
            ' launch particular Help file's topic
            Process.Start("hh.exe", _
                          TalnenoSetting.HelpFilePathname & "::/" & topic)

        Else
            ' no topic specified, launch help file's Contents page
            Process.Start("hh.exe", TalnenoSetting.HelpFilePathname)
            Return
        End If

    End Sub


#Region "Registry Functions"
    'Note: Ensure there is only one such function in the whole program
    ''' <summary>
    ''' Get the value of a regisrty key from HKLM
    ''' </summary>
    ''' <param name="subKey"></param>
    ''' <param name="valueName"></param>
    ''' <returns>Requested value or nothing if key or value not in the registry.</returns>
    ''' <remarks></remarks>
    Public Function GetRegistryValueLM(ByVal subKey As String, _
                                       ByVal valueName As String, ByVal defaultVal As Object) As Object
        ' Returns defaultVal when the key or the value is missing. A stored value is returned
        ' as-is, whatever its registry type.
        Dim retVal As Object = Nothing

        Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey(subKey)
        If key IsNot Nothing Then
            retVal = key.GetValue(valueName)
            key.Close()
        End If
        If retVal Is Nothing Then
            retVal = defaultVal
        End If

        Return retVal
    End Function
#End Region ' Registry Functions

End Module
