''' <summary>
''' Holds user-facing English text as compile-time constants: error and confirmation messages,
''' dialog prompts, list items and menu captions. Many values carry angle-bracket tokens such as
''' &lt;subj&gt;, &lt;tname&gt; or &lt;ConType&gt;, which stay in the text as written. Some values
''' carry \n sequences. VB does not treat a backslash as an escape, so each \n stays in the constant
''' as two literal characters. Several constants are fragments that end in a space or a bracket so
''' they can be joined with other text. A few hold comma- or semicolon-separated lists whose entry
''' order matters.
''' </summary>
Module TranslatableStrings

    Public Const strMAPIerr As String = "Unable to open MAPI namespace. Talneno Add-In initialisation failure."

    ' Error messages for dealing with clashing UDFs on a Task that relate to VB Form Region interface
    Public Const IDS_UDF_CLASH1 As String = "Talneno cannot process task ""<subj>"". This is because there is a clash with the user defined field ""<udf>"". "
    ''' <summary>
    ''' Reads as a continuation of IDS_UDF_CLASH1, which ends in a space. This variant covers a
    ''' clash on the task itself and names both the existing type and the required one.
    ''' </summary>
    Public Const IDS_UDF_CLASH2 As String = "This field name is used by Talneno, but it is already in use on this task, with a type of <existingType>. Talneno requires this field to be of type <TLtype>."
    ''' <summary>
    ''' Alternative to IDS_UDF_CLASH2 for a clash found at folder level rather than on the task, so
    ''' it names only the required type and has no &lt;existingType&gt; token.
    ''' </summary>
    Public Const IDS_UDF_CLASH3 As String = "Talneno requires this field to be of type <TLtype>, but a field of the same name and a different type already exists in this folder."
    ''' <summary>
    ''' The constant only states that repeat alerts are held back; nothing in this module enforces
    ''' it.
    ''' </summary>
    Public Const IDS_UDF_CLASH4 As String = "To avoid a mass of alerts, this message will not be redisplayed if other tasks cannot be converted for the same reason."

    ''' <summary>
    ''' Complete phrase with both brackets, for a count of exactly one.
    ''' </summary>
    Public Const str1Hour As String = "(1 hour)"
    ''' <summary>
    ''' Has a leading space and only the closing bracket, so the opening bracket and the number must
    ''' come first: "(3" followed by this gives "(3 hours)".
    ''' </summary>
    Public Const strHours As String = " hours)"

    ''' <summary>
    ''' Ends inside an open single quote, so the control name and a closing quote must be appended
    ''' before the text reads as a sentence.
    ''' </summary>
    Public Const strLoadControl1 As String = "There was an error loading control '"
    Public Const strLoadControl2 As String = "Please reinstall Talneno to fix this problem."

    ' Task Windows
    ' This string needs to stay here to ensure backward compatibility with legacy custom views
    Public Const strNone As String = "none"

    ''' <summary>
    ''' This value and the next hold the same word with and without square brackets. They are
    ''' different values, so comparing text against one will not match the other.
    ''' </summary>
    Public Const strUntitled As String = "Untitled"
    Public Const strUntitledB As String = "[Untitled]"

    Public Const strTaskListEmpty1 As String = "No suitable Talneno tasks!"
    Public Const strTaskListEmpty2 As String = "The following types of tasks cannot be made dependant upon"
    Public Const strTaskListEmpty3 As String = "other tasks and hence will not be displayed in this list:"
    Public Const strTaskListEmpty4 As String = "   * Completed tasks"
    Public Const strTaskListEmpty5 As String = "   * Recurring tasks"
    Public Const strTaskListEmpty6 As String = "   * Delegated tasks"
    Public Const strTaskListEmpty7 As String = "   * Tasks with their Status set to Deferred or Waiting"
    Public Const strTaskListEmpty8 As String = "   * Tasks with the Ignore check box checked"
    Public Const strTaskListEmpty9 As String = "   * Tasks with constraints"
    Public Const strRecurrCmt As String = "External constraints are not supported on recurring tasks."
    Public Const strOrderMsg As String = "Note: To define task order, use ""Schedule tasks in the following order"" on the Tasks tab of Talneno's main dialog."
    ''' <summary>
    ''' &lt;Rtn&gt; is a token, not a line break; the text itself contains no newline character.
    ''' </summary>
    Public Const strTaskSeqErr As String = "There was an error trying to update the constraint information on task ""<subj>""<Rtn>Has this task been moved or deleted, or is it currently being edited in a form or in Outlook's task table view?"
    Public Const strMissingReg As String = "Talneno's settings in the Windows registry are missing.  Talneno may need to be reinstalled."

    ' Constraint form

    Public Const strConTypes As String = "Start on,Start on or after,Finish on,Finish on or before,Work between"
    Public Const strEnd As String = "end "                     ' because it immediately precedes a datetime field in the language
    Public Const strFinish As String = "finish "                   ' because it immediately precedes a datetime field in the language
    ''' <summary>
    ''' Five abbreviations in the same order as the five names in strConTypes. Split on commas,
    ''' index 1 gives "Start on or after" and "sooa", and index 4 gives "Work between" and "wb".
    ''' Reordering one list without the other breaks that pairing.
    ''' </summary>
    Public Const strConAbbrevs As String = "so,sooa,fo,foob,wb"
    Public Const strDateReqd As String = "<Enter Date>"
    ''' <summary>
    ''' The doubled quote is VB's escape, so the value is Task, a space and one double quote, which
    ''' opens a quotation it does not close.
    ''' </summary>
    Public Const strTask As String = "Task """
    Public Const strFinishBefore As String = "Select any tasks that should finish before this one"
    Public Const strStartAfter As String = "Select any tasks that should start after this one"
    Public Const strWorkBetween As String = "Select any other tasks also affected by this constraint"

    ' Relating to error message when constraint is set to WORK_BETWEEN and a date is not entered or is not within the specified range

    Public Const strBadWBFromDate As String = "Please enter a valid 'From' date for the Work Between constraint."
    Public Const strBadWBToDate As String = "Please enter a valid 'To' date for the Work Between constraint."

    ''' <summary>
    ''' Message text only; nothing in this module checks dates against the range it names.
    ''' </summary>
    Public Const strBadDateRange As String = "Only dates in the range 1/1/1901 to 31/12/2099 are supported."

    ' Making the resulting txt appropriate for the con date type
    Public Const strBadConDate As String = "Please enter a valid Constraint Date for the ""<ConType>"" constraint."
    ''' <summary>
    ''' Like the two lines below, ends with a period and a space, so further text can be joined
    ''' directly after it.
    ''' </summary>
    Public Const strConDateRange As String = "Please correct the ""<ConType>"" date. "
    Public Const strWBFromRange As String = "Please correct the Work Between 'From' date. "
    Public Const strWBToRange As String = "Please correct the Work Between 'To' date. "

    ''' <summary>
    ''' Each \n here is a backslash and an n, not a newline, because VB string literals have no
    ''' escape sequences. The five names it lists match the entries of strConTypes.
    ''' </summary>
    Public Const strBadConstraint As String = "The scheduling constraint ""<ConType>"" is not recognized.\nPlease enter one of the following supported constraints:\n - Start on\n - Start on or after\n - Finish on\n - Finish on or before\n - Work between"

    ' User feedback when Progress cannot be updated
    Public Const strCantFind As String = "Talneno is unable to locate the task. If it has been moved to a different folder, would you like to select that folder now, so that the Talneno can find it? [<FTID>]"

    ' Errors from Folder Chooser
    Public Const strPickTasksFolder As String = "Please choose a folder that contains tasks."
    Public Const strPickCalFolder As String = "Please choose a calendar folder."

    ' User feedback if task is not in folder they nominate
    Public Const strLookAgain As String = "The task is not in that folder. Would you like to look in another folder?"

    ' Progress cannot be updated after folder has been nominated and search performed
    Public Const strTaskWrong As String = "Unable to update the task. Progress on the task may now be incorrect."

    ' Confirmation that they want Talneno to asume that a task is 100% complete
    Public Const strIsTaskComplete As String = "Is task ""<subj>"" now complete?"

    ' Labels on recurrence control
    Public Const strTokenError As String = "Error!"

    ' Priority (A1) Control

    Public Const strBadA1 As String = "Please check the value you have entered for 'Priority (A1)'. This must start with a letter, A-Z, optionally followed by a number in the range 0 to 99. For example, A05, B52, P45 etc"

    'Task form
    Public Const strBadMTPD As String = "Task ""<subj>"": Max time per day must be greater than or equal to Minimum split."
    ''' <summary>
    ''' Same wording as strBadMTPD with week in place of day; both messages ask for the maximum to
    ''' be at least the minimum split.
    ''' </summary>
    Public Const strBadMTPW As String = "Task ""<subj>"": Max time per week must be greater than or equal to Minimum split."

    Public Const strGetCatsErr As String = "Unable to read task Category information."
    Public Const strGetProjectsErr As String = "Unable to read task Project information."

    ''' <summary>
    ''' Each of these three prefixes ends in a space, so following text needs no extra separator.
    ''' Any test for a prefix must include that space.
    ''' </summary>
    Public Const strCatPrefix As String = "[Cat] "
    Public Const strHoursPrefix As String = "[Hours] "
    Public Const strProjPrefix As String = "[Proj] "

    'View Designer

    Public Const strLabelAtts As String = "<Not Started Tasks>;<Completed Tasks>;<Low Priority>;<Normal Priority>;<High Priority>;<Milestones>"

    ''' <summary>
    ''' Its two quoted labels match the first two entries of strLabelAtts, giving the value "&lt;Not
    ''' Started Tasks&gt;",&lt;ns&gt;,"&lt;Completed Tasks&gt;",&lt;co&gt;.
    ''' </summary>
    Public Const strDefaultLabelMap As String = """<Not Started Tasks>"",<ns>,""<Completed Tasks>"",<co>"  ' "" used to escape " in fmt string

    ' Complete Task Dialog & related strings
    Public Const strCantFindCTEs As String = "Talneno is unable to locate this task's calendar task entries, so it can't update their progress. If they have been moved to a different folder, would you like to select that folder now, so that the Talneno can update the calendar task entries?"
    ''' <summary>
    ''' Longer form of strCantFindCTEs that adds an interrupted reschedule as a likely cause; both
    ''' end with the same yes/no question about choosing a folder.
    ''' </summary>
    Public Const strCantFindCTEsStopped As String = "Talneno is unable to locate this task's calendar task entries, so it can't update their progress. This is probably because Talneno stopped part way through the reschedule process the last time it was run. However, if it is because the calendar task entries have been moved to a different folder, would you like to select that folder now, so that the Talneno can update them?"
    Public Const strLookAgainCTEs As String = "The calendar task entries are not in that folder. Would you like to look in another folder?"

    ' On MarkComplete. If Actual Work is less than the sum of all CTE work, then we warn the user.
    Public Const strWorkWarnExtra As String = "Task '<name>' has <AW> of Actual Work but its task entries in the calendar add up to more than this (<cte-sum>). This may be because you forgot to update task Actual Work, in which case you can simply update it now. But if the task took less work than expected, and you want to keep an accurate progress record in the calendar, you may want to manually edit one or more of the task entries in the calendar to account for this."

    ' On MarkComplete. If Actual Work is greater than the sum of all CTE work, then we warn the user.
    Public Const strWorkWarn As String = "Task '<name>' has <AW> of Actual Work but its task entries in the calendar only add up to <cte-sum>. "

    ''' <summary>
    ''' strWorkWarn above ends in a space, so this sentence, or strArchived, reads correctly when
    ''' joined directly after it.
    ''' </summary>
    Public Const strTookLonger As String = "If the task took longer than expected, and you want to keep an accurate progress record in the calendar, you may want to manually edit one or more of the task entries in the calendar to account for this extra work."
    ''' <summary>
    ''' Built from several literals joined with &amp; and line continuations, which VB allows in a
    ''' Const because every part is constant. The \n pairs remain literal backslash-n text.
    ''' </summary>
    Public Const strArchived As String = "This may be because:\n\n" & _
                                         "1. Some previous completed calendar task entries have been archived into a different folder.\n" & _
                                         "2. Some calendar task entries have been deleted.\n" & _
                                         "3. Talneno was stopped before it had a chance to finish writing all the calendar task entries.\n" & _
                                         "4. You only recently enabled the ""Keep a record of completed work"" Talneno option.\n" & _
                                         "5. Or, the task simply took longer than expected. In this case, you may want to manually edit one or more of the task entries in the calendar to account for the extra work."

    Public Const strNoCTEs As String = "You have instructed Talneno to keep a record of completed work in the calendar. However, no calendar task entries have been created for task ""<subj>"". This means that there are no appointments to mark as Complete and consequently no work record will be created for this task. If you want to keep a work record in the calendar for this task, abandon your task changes now. Then run Talneno to create calendar task entries. Finally, add progress to your task."

    ' Command On Outlook Toolbar
    Public Const strTalnenoToolbarBtn As String = "Tas&kline"
    Public Const strTalnenoBtnTip As String = "Start Talneno and show main dialog."
    ''' <summary>
    ''' &lt;msg&gt; follows a \n that, like every \n in this module, is two literal characters
    ''' rather than a line break.
    ''' </summary>
    Public Const strCantStartTalneno As String = "Unable to start Talneno scheduler.\n" & _
                                                  "<msg>"
    Public Const strRegExeMissing As String = "The registry entry for the Talneno EXE is missing.\n" & _
                                              "Talneno may need re-installing."

    ''' <summary>
    ''' The &lt;exe&gt; token is framed by a pair of \n sequences on each side, all kept as literal
    ''' text.
    ''' </summary>
    Public Const strRegExeWrong As String = "The registry indicates that Talneno should be located at:\n\n" & _
                                            "<exe>\n\n" & _
                                            "But either the registry is set incorrectly, or the Talneno EXE is missing.\n" & _
                                            "Talneno may need re-installing."

    ' Reminders
    Public Const strReminderMsg As String = "The Talneno reminder works by automatically setting up the standard Outlook reminder during the scheduling process. Thus be aware that any changes you make now to the standard Outlook reminder will be overwritten when you run Talneno."
    Public Const strRemindJustOne As String = "It's best to set just one of the reminders, either the Talneno reminder, which is on the Talneno tab, or the standard Outlook reminder, which is on the Task tab."

    ''' <summary>
    ''' This message and the next two share the &lt;tname&gt; token, and the second and third also
    ''' carry &lt;just1&gt;. None of the three holds the text that replaces &lt;msg&gt; or
    ''' &lt;just1&gt;.
    ''' </summary>
    Public Const strReminderOffConflict As String = "Task ""<tname>"" has a Talneno reminder set. <msg>"

    Public Const strReminderOnConflict As String = "Task ""<tname>"" also has a Talneno reminder set. <msg> <just1>"

    Public Const strRemindOnConflict As String = "Task ""<tname>"" has both a standard Outlook reminder and a Talneno reminder set. The Talneno reminder works by automatically setting up the standard Outlook reminder during the scheduling process. Thus be aware that the current standard Outlook reminder settings will be overwritten when you run Talneno. <just1>"

    Public Const strRemInProg As String = "Reminders are not supported on tasks that are In Progress or Completed."

    ''' <summary>
    ''' The \n separates two sentences. The question is phrased for a yes/no answer, where No keeps
    ''' the time as 0:00.
    ''' </summary>
    Public Const strSetToNone As String = "Set time for '<field>' on task ""<tname>"" to 'None'?\nOr click 'No' to leave the time as 0:00"

    ''' <summary>
    ''' Ends in a space so further detail can follow directly.
    ''' </summary>
    Public Const strTaskReadError As String = "Outlook reported an error reading this task. "

    ' OpenFormList additions

    Public Const strConTime As String = "Constraint time"
    Public Const strWorkToTime As String = "Work between time"

    ' Task Command Bars

    Public Const strComplete As String = "&Complete"
    ''' <summary>
    ''' The &amp; marks the next letter as the access key in a menu or button caption and is not
    ''' displayed, so this caption shows as "Whole Task is Complete" with m as its key.
    ''' </summary>
    Public Const strTaskComplete As String = "Whole Task is Co&mplete"
    Public Const strOpenTask As String = "Open Tas&k"


    ' Pinned tasks.
    Public Const strPinned As String = "Pinned"
    ''' <summary>
    ''' The trailing spaces are part of the value, so trimming it or comparing it with "Pin" gives a
    ''' different result.
    ''' </summary>
    Public Const strPin As String = "Pin     "
    Public Const strSuperTipPin As String = "Pin this calendar task entry to its current position"
    Public Const strSuperTipPinned As String = "Unpin this calendar task entry and allow Talneno to schedule this work"

End Module
