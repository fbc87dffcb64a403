Imports Microsoft.Office.Interop

''' <summary>
''' Builds CTE subjects by replacing tokens written as &lt;Name&gt; in a template. Minutes per day
''' and week and the times-token setting are read once in the constructor, so later setting changes
''' do not reach an existing instance.
''' </summary>
Public Class TokenProcessor
  Private Const m_startToken As String = "<"
  Private Const m_endToken As String = ">"

  Private m_taskProps As TalnenoTask = Nothing
  Private m_task As Outlook.TaskItem = Nothing                  ' Task being updated.
  Private m_CTEprops As TalnenoApp = Nothing
  Private m_CTE As Outlook.AppointmentItem = Nothing            ' CTE used to update the Task.

  Private m_duration As Integer
  Private m_enableTimesTokens As Boolean
  Private m_minsPerDay As Integer
  Private m_minsPerWeek As Integer

  Private m_realStart As Date               ' Actual Start of task, local time.
  Private m_realEnd As Date                 ' Actual End of task, local time.

  Public Sub New()
    OutlookSetting.GetMinsPerDayWeek(m_minsPerDay, m_minsPerWeek)
    m_enableTimesTokens = TalnenoSetting.enableTimesTokens

  End Sub

  ''' <summary>
  ''' Drops the references to the task and appointment items; call it when the processor is finished
  ''' with.
  ''' </summary>
  Public Sub Destruct()
    m_taskProps = Nothing
    m_CTEprops = Nothing
    m_task = Nothing
    m_CTE = Nothing
  End Sub

  ' Calculate the required CTE subject using the appropriate template and tokens
  ' if necessary.
  Public Function CalcCTEsubject(ByVal taskProps As TalnenoTask,
                                 ByVal CTEprops As TalnenoApp, ByRef newSubject As String) As Boolean

    ' Set member variables.
    m_taskProps = taskProps
    m_task = taskProps.Task
    m_CTEprops = CTEprops
    m_CTE = CTEprops.Appointment

    Dim CTEcomplete As Boolean = m_CTEprops.Completed

    ' Need some CTE info - most likely updating a task from an instance of its CTE.
    ' Calc some basic info like duration, and meeting / total work. 
    m_realStart = m_CTEprops.ActualStart
    m_realEnd = m_CTEprops.ActualEnd

    ' For an all-day CTE the duration comes from AppWork. Otherwise it is the minutes from actual
    ' start to actual end, so 09:00 to 10:30 gives 90.
    If m_CTE.AllDayEvent Then
      m_duration = m_CTEprops.AppWork
    Else
      ' Calculate the difference between the start and the end of the task now.
      Dim ts As TimeSpan = m_realEnd - m_realStart
      m_duration = Convert.ToInt32(ts.TotalMinutes)
    End If

    ' At this point startCTE and endCTE are the current start and end of the CTE,
    ' in the case of a timed task this is the same as the real (planned) start and end,
    ' in the case of an untimed task this is the start and end of the working day.

    ' Establish which template needs to be used.
    Dim CTEsubjectTemplate As String = CTEtemplate(CTEcomplete, m_task.TotalWork)

    ' For pinned CTEs add a ^ to the start of template.
    If CTEprops.Pinned Then
      ' The caret is added before tokens are processed, so it is always the first character of the
      ' subject.
      CTEsubjectTemplate = "^" & CTEsubjectTemplate
    End If

    ProcessTokens(CTEsubjectTemplate, newSubject)

    Return (StrComp(newSubject,
                    m_CTE.Subject, CompareMethod.Binary) <> 0)
  End Function

  ''' <summary>
  ''' A total work of zero selects the Ms variants of the templates.
  ''' </summary>
  Private Function CTEtemplate(ByVal complete As Boolean, ByVal totalWork As Integer) As String
    ' Establish the correct template to use here and when tokens are being processed.

    If totalWork = 0 Then
      If complete Then
        CTEtemplate = TalnenoSetting.CompletedMsTemplate
      Else
        CTEtemplate = TalnenoSetting.SubjectMsTemplate
      End If
    Else
      If complete Then
        CTEtemplate = TalnenoSetting.CompletedTemplate
      Else
        CTEtemplate = TalnenoSetting.SubjectTemplate
      End If
    End If
  End Function

  ''' <summary>
  ''' Returns the number of tokens replaced. An unrecognised token stays in the text.
  ''' </summary>
  Private Function ProcessTokens(ByVal sourceTemplate As String, ByRef newSubject As String) As Integer

    ProcessTokens = 0

    Dim tokenStart As Integer
    Dim tokenLen As Integer

    Dim tokenValue As String = Nothing
    newSubject = sourceTemplate

    Dim bRet As Boolean = StringLib.StringBetween(newSubject, m_startToken, m_endToken,
                                                  tokenValue,
                                              tokenStart, tokenLen, 0)

    While (bRet)
      Dim resultStr As String = ""
      If ReplaceToken(tokenValue, resultStr) Then
        newSubject = StringLib.ReplaceString(newSubject, tokenStart, tokenLen, resultStr)
        ProcessTokens += 1
      Else
        tokenStart += 1
      End If

      ' The search resumes past the inserted value, so token text inside a value is never expanded
      ' again. After an unrecognised token, tokenStart has already moved one place on, so the loop
      ' always advances.
      bRet = StringLib.StringBetween(newSubject, m_startToken, m_endToken,
                                     tokenValue,
                                     tokenStart, tokenLen, tokenStart + resultStr.Length)

    End While


  End Function

  Private Function ReplaceToken(ByVal token As String, ByRef result As String) As Boolean
    ReplaceToken = True

    result = ""

    Select Case token
      Case "TaskSubject"
        result = StringLib.RemovePrefix(m_task.Subject, m_taskProps.Prefix)

      Case "Work"
        result = DurationAsWorkingString(m_duration)

      Case "StartDate"
        result = m_realStart.ToString("d")

      Case "StartTime"
        result = m_realStart.ToString("t")

      Case "EndDate"
        result = m_realEnd.ToString("d")

      Case "EndTime"
        result = m_realEnd.ToString("t")

      Case "Task%Complete"
        Dim percentComplete As Double = CalculatedPercentComplete()
        If GlobalFuncs.DblNotEqZero(percentComplete) Then
          result = Convert.ToInt32(percentComplete).ToString() & RegionalSettings.g_percentSymbol
        End If

      Case "TaskTotalWork"
        result = DurationAsWorkingString(m_task.TotalWork)

      Case "TaskStartDate"
        result = m_taskProps.ScheduledStart.ToString("d")

      Case "TaskStartTime"
        result = m_taskProps.ScheduledStart.ToString("t")

      Case "TaskEndDate"
        result = m_taskProps.ScheduledEnd.ToString("d")

      Case "TaskEndTime"
        result = m_taskProps.ScheduledEnd.ToString("t")

      Case "TaskWorkDone"
        result = DurationAsWorkingString(CalculatedActualWork())

      Case "TaskWorkRem"
        result = DurationAsWorkingString(m_taskProps.WorkRemaining)

      Case "TaskActualStart"
        result = m_taskProps.ActualStart.ToString("g")

      ' Always filled in. Convert.ToInt32 rounds halves to even, so 37.5% complete gives 62.5,
      ' which is shown as "62%".
      Case "Task%Rem"
        Dim remaining As Double = 100.0 - CalculatedPercentComplete()
        result = Convert.ToInt32(remaining).ToString() & RegionalSettings.g_percentSymbol


      ' Left empty when times tokens are disabled. It needs both dates set and the end after the
      ' start, otherwise it shows "Error!". The result carries a trailing space.
      Case "AlignStartEndTime"
        If (m_enableTimesTokens) Then
          Dim startCTE As Date
          Dim endCTE As Date

          ' Use the actual start and end of the CTE.
          startCTE = m_CTEprops.ActualStart
          endCTE = m_CTEprops.ActualEnd
          If OutlookLib.DateIsSet(startCTE) AndAlso OutlookLib.DateIsSet(endCTE) AndAlso (endCTE > startCTE) Then
            result = startCTE.ToString("t") & "-" & endCTE.ToString("t") & " "
          Else
            result = "Error!"
          End If
        End If

      Case "AlignStartTime"
      Case "TaskRole"
        Dim role As Object = m_task.Role
        If role IsNot Nothing Then
          result = CStr(role)
        End If

      Case "TaskProject"
        result = m_taskProps.TaskProject

      Case "TaskCompanies"
        Dim companies As Object = m_task.Companies
        If companies IsNot Nothing Then
          result = CStr(companies)
        End If

      Case "TaskA1"
        result = m_taskProps.A1

      Case "TaskCategories"
        result = OutlookLib.GetTaskCategories(m_task)

      ' Filled in only when the Pro setting is on.
      Case "TaskHours"
        If TalnenoSetting.TalnenoPro Then
          result = m_taskProps.WorkingHours
        End If

      Case "TaskContacts"
        Dim contacts As Object = m_task.ContactNames
        If contacts IsNot Nothing Then
          result = CStr(contacts)
        End If

      ' Only a marker is added for a non-blank body, never the note text.
      Case "TaskNotes"
        Dim notes As Object = m_task.Body
        If notes IsNot Nothing Then
          If CStr(notes).Trim().Length > 0 Then
            result = "[N]"
          End If
        End If

      ' Only a marker is added when there is at least one attachment.
      Case "TaskAttach"
        Dim attach As Outlook.Attachments = m_task.Attachments
        If attach IsNot Nothing Then
          If attach.Count > 0 Then
            result = "[A]"
          End If
        End If

      Case Else
        ReplaceToken = False

    End Select

    ' Recognised tokens always produce a non-Nothing result, because some item properties can
    ' return Nothing.
    If ReplaceToken AndAlso IsNothing(result) Then
      result = ""
    End If


  End Function

  Private Function DurationAsWorkingString(ByVal duration As Integer) As String

    DurationAsWorkingString = GlobalFuncs.DurationAsWorkingString(duration, False, m_minsPerDay, m_minsPerWeek)
  End Function

  ''' <summary>
  ''' With zero total work the result is 100 only if PercentComplete is at least 100, otherwise 0.
  ''' Otherwise it is actual work over total work times 100, floored at 0 but not capped: 90 of 120
  ''' minutes gives 75.
  ''' </summary>
  Private Function CalculatedPercentComplete() As Double
    ' This is a copy of code in the datagridview.

    Dim d As Double = 100.0 ' Default to 100%
    Dim percentComplete As Integer = m_task.PercentComplete
    Dim totalWork As Integer = m_task.TotalWork

    If totalWork = 0 Then
      If percentComplete < 100 Then
        d = 0.0
      End If
    Else

      d = Convert.ToDouble(CalculatedActualWork()) * 100 / Convert.ToDouble(totalWork)
      If d < 0.0 Then
        d = 0.0
      End If
    End If
    Return d
  End Function

  Private Function CalculatedActualWork() As Integer
    Return OutlookLib.CalculatedActualWork(m_task.TotalWork, m_task.ActualWork, m_task.PercentComplete,
                                        m_taskProps.WorkRemaining)
  End Function

End Class
