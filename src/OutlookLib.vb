' Shared Outlook helpers: they test MAPI error codes and dates, parse and tidy a task's text
' constraint into TASK_CONSTRAINT, find task, calendar and deleted-items folders from saved
' 'entryID/storeID' strings with fallbacks to Outlook defaults, derive work figures from totals
' and percentages, and collect the distinct categories and projects in the tasks folder. Every
' folder lookup goes through the shared g_nameSpace, so it must be set before any of them run.
' FolderAsIDsString and FolderIDsFromString are a matched pair for saving and restoring a folder
' reference. Most failures turn into Nothing or placeholder results instead of exceptions.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports Outlook = Microsoft.Office.Interop.Outlook


Public Module OutlookLib

    Public Enum MAPI_ERRORS
        MAPI_E_NOT_FOUND = &H8004010F '// Outlook item not found
    End Enum

    ''' <summary>
    ''' Values 0 to 4 are also the positions of the matching names in CurrentConstraint's list,
    ''' which is how a matched index becomes a constraint.
    ''' </summary>
    Public Enum TASK_CONSTRAINT  ' these values are fixed by the Outlook objects
        START_ON = 0
        START_ON_OR_AFTER = 1
        FINISH_ON = 2
        FINISH_ON_OR_BEFORE = 3
        WORK_BETWEEN = 4
        NO_CONSTRAINT = -1
        INVALID_CONSTRAINT = -2
    End Enum

    ''' <summary>
    ''' CurrentConstraint returns these values cast to TASK_CONSTRAINT (NO_CONSTRAINT and
    ''' INVALID_CONSTRAINT), so callers must test for them.
    ''' </summary>
    Public Const CON_NOT_SET As Long = -1L
    Public Const CON_INVALID As Long = -2L

    ''' <summary>
    ''' These name the Boolean argument of CurrentConstraint, so call sites read as tidy or don't
    ''' tidy.
    ''' </summary>
    Public Const TIDY_CON_STRING As Boolean = True
    Public Const DONT_TIDY_CON_STRING As Boolean = False

    ''' <summary>
    ''' This module-wide flag makes GetDeletedItemsFolder report its error at most once for the life
    ''' of the process; nothing resets it.
    ''' </summary>
    Dim m_msgDone As Boolean = False

    Public Function ObjectNotFound(ex As COMException) As Boolean
        Const NOT_FOUND As Integer = MAPI_ERRORS.MAPI_E_NOT_FOUND And Not (&HF0000000)    ' don't ask - see the MSDN article "When Am I Going to Reach MAPI_E_NOT_FOUND?" http://msdn.microsoft.com/en-us/library/office/gg619108(v=exchg.80).aspx
        Dim res As Integer = ex.ErrorCode

        ' The top four bits are cleared from the MAPI code, giving &H4010F, and only the low 20
        ' bits of the COM error are compared. Any HRESULT whose low 20 bits equal &H4010F
        ' therefore counts as not found, whatever its higher bits hold.
        Return ((res And &HFFFFF) = NOT_FOUND)
    End Function

    ''' <summary>
    ''' A date counts as set only when it is after Date.MinValue and differs from InvalidDateValue.
    ''' An unassigned Date, which defaults to MinValue, therefore reads as unset.
    ''' </summary>
    Function DateIsSet(theDate As Date) As Boolean
        Dim res As Boolean = False

        If theDate > Date.MinValue Then
            res = (theDate <> InvalidDateValue)
        End If

        Return (res)
    End Function

    Function DateIsUnset(theDate As Date) As Boolean
        Return Not DateIsSet(theDate)
    End Function

    ''' <summary>
    ''' Unset dates are never in range. The upper bound is midnight at the start of 31 Dec 2099, so
    ''' any later time on that day fails the test.
    ''' </summary>
    Function DateInRange(theDate As Date) As Boolean
        Dim res As Boolean = False
        If DateIsSet(theDate) Then
            res = (theDate >= #1/1/1901#) And
                  (theDate <= #12/31/2099#)
        End If
        Return res
    End Function

    Function DateNotInRange(theDate As Date) As Boolean
        Return Not DateInRange(theDate)
    End Function

    ''' <summary>
    ''' Any casing or padding of "none" becomes an empty string. Other text comes back untrimmed and
    ''' with its case unchanged, unlike CurrentConstraint, which works on the trimmed lower-case
    ''' form.
    ''' </summary>
    Public Function GetRawConstraint(taskProps As TalnenoTask) As String
        Dim rawCon As String = taskProps.Constraint
        If rawCon.Trim().ToLower = "none" Then
            rawCon = ""
        End If
        Return rawCon
    End Function

    'return the active constraint from the UDF, or CON_NOT_SET (-1L)
    '   if no constraint is set, or CON_INVALID (-2L) if the constraint is set but invalid
    '   to make life easier for the user, optionally change the right string
    '   to a standard form and update the constraint field

    Public Function CurrentConstraint(taskProps As TalnenoTask, TidyConstraintString As Boolean) As TASK_CONSTRAINT
        Dim res As Integer
        Dim curCons As String
        Dim conText As String = taskProps.Constraint
        curCons = conText.Trim().ToLower

        ' Blank text or "none" means no constraint. When tidying, only "none" is rewritten to
        ' blank, because blank is already the empty form.
        If (String.IsNullOrWhiteSpace(conText) Or (curCons = "none")) Then
            res = CInt(CON_NOT_SET)

            If TidyConstraintString Then
                If curCons = "none" Then
                    taskProps.SetConstraint("", SetUDFcaller.SetUDF_23)
                End If
            End If
        Else
            ' This order must match TASK_CONSTRAINT 0 to 4 and the codes list below, because the
            ' index of the match is returned as the enum value.
            Dim constraints() As String =
                              Split("Start on,Start on or after,Finish on,Finish on or before,Work between".ToLower(), ",")
            Dim ix As Integer
            Dim codes() As String
            Dim newCon As String

            ' TidyConstraintString is true -> make sure we're not showing an invalid string
            ' first option converts e.g. "So" to "Start on"
            ' second option converts e.g. "Start On" to "Start on"
            If TidyConstraintString Then
                newCon = StringLib.ReplaceStart(curCons, "end ", "finish ")
                ' The abbreviation codes line up one-to-one with constraints. For example, "FOOB"
                ' lower-cases to "foob", which is index 3 and gives "finish on or before".
                codes = Split("so,sooa,fo,foob,wb", ",")
                For ix = 0 To codes.GetUpperBound(0)
                    If curCons = codes(ix) Then
                        newCon = constraints(ix)
                        Exit For
                    End If
                Next ix
                ' Capitalising the first letter gives the stored form. Unrecognised text is
                ' capitalised and written back as well, but it still ends up invalid below.
                newCon = newCon.Substring(0, 1).ToUpper() + newCon.Substring(1)
                ' The comparison is with the original untrimmed text, so " start on" or "start on"
                ' is rewritten as "Start on". curCons is then refreshed so the lookup below sees
                ' the tidied value.
                If newCon <> conText Then
                    taskProps.SetConstraint(newCon, SetUDFcaller.SetUDF_24)
                    curCons = newCon.ToLower()
                End If
            End If

            ' The whole trimmed lower-case string must match. Without tidying, an abbreviation
            ' such as "so" gives INVALID_CONSTRAINT, while with tidying "FOOB" ends as
            ' FINISH_ON_OR_BEFORE.
            res = CInt(CON_INVALID)  ' assume the constraint string is invalid
            For ix = 0 To constraints.GetUpperBound(0)
                If curCons = constraints(ix) Then
                    res = ix
                    Exit For
                End If
            Next ix
        End If
        Return CType(res, TASK_CONSTRAINT)
    End Function

    ''' <summary>
    ''' A failure reading Name does not escape. On any exception the result is "?? " followed by the
    ''' exception message, so it can still be put into messages.
    ''' </summary>
    Function SafeName(folder As Outlook.MAPIFolder) As String
        Dim res As String = "?"
        Try
            res = folder.Name
        Catch ex As Exception
            res = "?? " + ex.Message
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Outlook's folder picker is shown again after a warning for each wrong choice. This goes on
    ''' until the user picks a folder whose default item type is itemType, or the picker yields
    ''' Nothing, which is then returned.
    ''' </summary>
    Function PickFolder(itemType As Outlook.OlItemType, strWrongFolderMsg As String) As Outlook.Folder
        Dim folder As Outlook.Folder = CType(g_nameSpace.PickFolder(), Outlook.Folder)

        While (folder IsNot Nothing)
            If (folder.DefaultItemType = itemType) Then
                Exit While
            End If

            MsgBoxFuncs.MsgBoxOK(strWrongFolderMsg, MessageBoxIcon.Exclamation)
            folder = CType(g_nameSpace.PickFolder(), Outlook.Folder)
        End While

        Return folder
    End Function

    ''' <summary>
    ''' This produces "entryID/storeID", the format that FolderIDsFromString parses back.
    ''' </summary>
    Function FolderAsIDsString(folder As Outlook.Folder) As String
        Return folder.EntryID + "/" + folder.StoreID
    End Function

    ''' <summary>
    ''' Any exception from GetFolderFromID, such as one for a folder that no longer resolves, gives
    ''' Nothing instead.
    ''' </summary>
    Function FolderFromFolderIDs(folderIDs As String) As Outlook.Folder
        Dim res As Outlook.Folder = Nothing
        Dim ent As String = ""   ' workaround for code analyser false alarm
        Dim sto As String = ""

        If FolderIDsFromString(folderIDs, ent, sto) Then
            Try
                res = CType(g_nameSpace.GetFolderFromID(ent, sto), Outlook.Folder)
            Catch ex As Exception
                'do nothing
            End Try
        End If

        Return res
    End Function

    ''' <summary>
    ''' The session's default folder of folderType is used when the saved IDs are blank, malformed
    ''' or don't resolve.
    ''' </summary>
    Function FolderFromFolderIDs(folderIDs As String, folderType As Outlook.OlDefaultFolders) As Outlook.Folder
        Dim res As Outlook.Folder = FolderFromFolderIDs(folderIDs)

        If (res Is Nothing) Then
            res = DefaultFolder(folderType)
        End If

        Return res
    End Function

    ''' <summary>
    ''' This succeeds only when the string splits on "/" into exactly two non-blank parts, so a
    ''' third part or an empty side fails. The ByRef outputs may already have been overwritten when
    ''' the result is False, so use them only on True.
    ''' </summary>
    Function FolderIDsFromString(folderIDs As String, ByRef entryID As String, ByRef storeID As String) As Boolean
        Dim res As Boolean = False

        If IsNotBlank(folderIDs) Then
            Dim ids() As String = folderIDs.Split("/"c)
            If ids.Length = 2 Then
                entryID = ids(0)
                storeID = ids(1)
                If (IsNotBlank(entryID)) And (IsNotBlank(storeID)) Then
                    res = True
                End If
            End If
        End If

        Return res
    End Function

    Function DefaultFolder(folderType As Outlook.OlDefaultFolders) As Outlook.Folder
        Return CType(g_nameSpace.GetDefaultFolder(folderType), Outlook.Folder)
    End Function


    ''' <summary>
    ''' This returns Nothing when there is no active explorer or reading its current folder throws.
    ''' </summary>
    Function ActiveExplorerFolder() As Outlook.MAPIFolder
        Dim res As Outlook.MAPIFolder = Nothing
        Dim explorer As Outlook.Explorer = g_Outlook.ActiveExplorer()
        Try
            If (explorer IsNot Nothing) Then
                res = explorer.CurrentFolder
            End If
        Catch ex As Exception
            'do nothing
        End Try

        Return res
    End Function

    ''' <summary>
    ''' The deleted-items folder of the given store is preferred, then the session default. An
    ''' exception ends the search and returns whatever was found so far, and m_msgDone limits the
    ''' message to the first such failure.
    ''' </summary>
    Public Function GetDeletedItemsFolder(folderStore As Outlook.Store) As Outlook.Folder
        Dim outputFolder As Outlook.Folder = Nothing

        Try

            If (folderStore IsNot Nothing) Then
                outputFolder = GetStoreDefaultFolder(folderStore, Outlook.OlDefaultFolders.olFolderDeletedItems)
            End If

            If (outputFolder Is Nothing) Then
                outputFolder = TryCast(g_nameSpace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderDeletedItems), Outlook.Folder)
            End If

        Catch ex As Exception
            If Not (m_msgDone) Then
                m_msgDone = True
                MsgBoxEx("GetDeletedItemsFolder", "", ex)
            End If
        End Try

        Return outputFolder
    End Function

    ''' <summary>
    ''' This overload resolves the folder's store and delegates to the store version.
    ''' </summary>
    Function GetDeletedItemsFolder(folder As Outlook.Folder) As Outlook.Folder
        Assert.AssertTrue(folder IsNot Nothing, Assert.AssertIDs.ASSERT_947)
        Return GetDeletedItemsFolder(folder.Store)
    End Function

    Function GetDeletedItemsFolderEntryID(folder As Outlook.Folder) As String
        Dim res As String = ""
        Dim outputFolder As Outlook.Folder = GetDeletedItemsFolder(folder)
        If (outputFolder IsNot Nothing) Then
            res = outputFolder.EntryID
        End If
        Return res
    End Function

    ''' <summary>
    ''' The result is False when the folder has neither a store object nor a store ID. When only the
    ''' store object is missing, the session default deleted-items folder is used instead. Entry IDs
    ''' are compared through CompareEntryIDs rather than as strings, so Outlook decides whether the
    ''' two IDs name the same folder.
    ''' </summary>
    Function IsDeletedItemsFolder(folder As Outlook.Folder) As Boolean
        Assert.AssertTrue(folder IsNot Nothing, Assert.AssertIDs.ASSERT_946)
        Dim res As Boolean = False

        If (folder IsNot Nothing) Then
            Dim folderStore As Outlook.Store = folder.Store
            Dim storeID As String = folder.StoreID
            If (folderStore Is Nothing) And (String.IsNullOrEmpty(storeID)) Then
                Exit Function
            End If

            Dim outputFolder As Outlook.Folder = GetDeletedItemsFolder(folderStore)
            If (outputFolder IsNot Nothing AndAlso
                g_nameSpace.CompareEntryIDs(folder.EntryID, outputFolder.EntryID)) Then
                res = True
            End If

        End If

        Return res
    End Function

    ''' <summary>
    ''' The saved calendar folder IDs are read from settings, and a blank or unresolved setting
    ''' yields the default Calendar folder through the fallback overload.
    ''' </summary>
    Function GetOutputCalFolder() As Outlook.Folder
        Dim res As Outlook.Folder = FolderFromFolderIDs(TalnenoSetting.outputCalFolder,
                                                        Outlook.OlDefaultFolders.olFolderCalendar)
        If (res Is Nothing) Then
            res = DefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar)
        End If

        Return res
    End Function

    ''' <summary>
    ''' This works like GetOutputCalFolder, but uses the saved tasks folder, with the default Tasks
    ''' folder as fallback.
    ''' </summary>
    Function GetTasksFolder() As Outlook.Folder
        Dim res As Outlook.Folder = FolderFromFolderIDs(TalnenoSetting.tasksFolder,
                                                        Outlook.OlDefaultFolders.olFolderTasks)
        If (res Is Nothing) Then
            res = DefaultFolder(Outlook.OlDefaultFolders.olFolderTasks)
        End If

        Return res
    End Function

    ''' <summary>
    ''' Actual work is chosen in priority order. Actual work above the total is kept. A task at 100%
    ''' or more that has recorded work keeps that work. Otherwise the result is total minus
    ''' remaining: for example, total 600 and remaining 200 give 400, while total 600 and actual 700
    ''' give 700.
    ''' </summary>
    Public Function CalculatedActualWork(totalWork As Integer, actualWork As Integer, percentComplete As Integer, workRemaining As Integer) As Integer
        Assert.AssertTrue(workRemaining <= totalWork, Assert.AssertIDs.ASSERT_908) ' workRemaining should be less than or equal to totalWork

        Dim res As Integer

        If (actualWork > totalWork) Then 'check constancy
            res = actualWork
        ElseIf (percentComplete >= 100 And actualWork > 0) Then
            res = actualWork
        Else
            res = totalWork - workRemaining
        End If

        Return res

    End Function

    ''' <summary>
    ''' The remaining work implied by the percentage acts as a cap. totalWork minus actualWork is
    ''' used when the two agree within 1 percent; otherwise the smaller of the two is returned. The
    ''' result is 0 when the percentage leaves nothing remaining, for example at 100% or above.
    ''' </summary>
    Public Function CalculatedWorkRemaining(totalWork As Integer, actualWork As Integer, percentComplete As Integer) As Integer
        Dim res As Integer = 0  ' don't touch if percent is bad, workRemainingField is blank, or 0

        Dim percentDone As Double
        Select Case percentComplete
            ' 33 and 67 stand for exact thirds. Total 600 at 67% gives 600 × 33.33/100 = 200
            ' instead of 198.
            Case 33
                percentDone = 33.333333333333336  ' better representation of 1/3
            Case 67
                percentDone = 66.66666666666667   ' better representation of 2/3
            Case Else
                percentDone = percentComplete
        End Select

        Dim remaining As Double = CDbl(totalWork) * (100 - percentDone) / 100

        If (remaining > 0.0001) Then
            Dim calculated As Integer = Math.Max((totalWork - actualWork), 0)
            ' For example, total 600 at 33% gives remaining 400. Actual 200 makes calculated 400,
            ' which is within 1%, so 400 is kept. Actual 100 makes calculated 500, which the cap
            ' cuts to 400. Actual above the total clamps calculated to 0.
            If Math.Abs(CDbl(calculated) / remaining - 1) <= 0.01 Then
                res = calculated
            Else
                res = Math.Min(calculated, CInt(remaining))
            End If
        End If

        Return res

    End Function

    ''' <summary>
    ''' Every row of the tasks folder table is scanned, and the distinct category names are returned
    ''' joined by commas. The list starts with a comma and each entry ends with one, so searching
    ''' for ",name," matches whole names only. Rows "Red, Blue" and "Blue" build ",Red,Blue," and
    ''' return "Red,Blue"; with no categories the result is an empty string.
    ''' </summary>
    Function GetTaskCategories() As String
        Dim res As String = ","

        Try
            Dim fldr As Outlook.MAPIFolder = GetTasksFolder()
            If (fldr IsNot Nothing) Then
                Dim table As Outlook.Table = fldr.GetTable(, )
                If (table IsNot Nothing) Then
                    Dim cols As Outlook.Columns = table.Columns
                    ' Clearing the default columns leaves Categories as the only column, so index
                    ' 0 of GetValues is that field.
                    cols.RemoveAll()
                    cols.Add("Categories")

                    While table.EndOfTable = False
                        Dim row As Outlook.Row = table.GetNextRow()
                        Dim catsArray() As Object = CType(row.GetValues(), Object())
                        Dim cats As String = CStr(catsArray(0))
                        If (IsNotNullOrEmpty(cats)) Then
                            Dim inner() As String = Split(cats, ", ")

                            For ix As Integer = 0 To inner.Length - 1
                                Dim cat As String = inner(ix) + ","
                                If (res.IndexOf("," + cat) < 0) Then
                                    res += cat
                                End If
                            Next
                        End If
                    End While
                End If
            End If
        Catch ex As Exception
            ' After the message, whatever was collected before the failure is still returned.
            MsgBoxEx("GetTaskCategories", "Unable to read task Category information.", ex)
        End Try

        If (res.Length > 1) Then
            Return res.Substring(1, res.Length - 2)
        End If

        Return res.Substring(1)
    End Function

    ''' <summary>
    ''' This is the same scan over the Project field, but each project stays one entry, wrapped in
    ''' double quotes with inner quotes doubled. My "X" becomes "My ""X""", so a name that contains
    ''' commas stays whole in the joined list.
    ''' </summary>
    Function GetTaskProjects() As String
        Dim res As String = ","

        Try
            Dim fldr As Outlook.MAPIFolder = GetTasksFolder()
            If (fldr IsNot Nothing) Then
                Dim table As Outlook.Table = fldr.GetTable(, )
                If (table IsNot Nothing) Then
                    Dim cols As Outlook.Columns = table.Columns
                    cols.RemoveAll()
                    cols.Add("Project")

                    While table.EndOfTable = False
                        Dim row As Outlook.Row = table.GetNextRow()
                        Dim projectsArray() As Object = CType(row.GetValues(), Object())
                        Dim project As String = CStr(projectsArray(0))
                        If (IsNotNullOrEmpty(project)) Then
                            project = """" + project.Replace("""", """""") + ""","    ' escape any " characters in the name by doubling them, and stick a comma on the end
                            If (res.IndexOf("," + project) < 0) Then
                                res += project
                            End If
                        End If
                    End While
                End If
            End If
        Catch ex As Exception
            MsgBoxEx("GetTaskProjects", "Unable to read task Project information.", ex)
        End Try

        If (res.Length > 1) Then
            Return res.Substring(1, res.Length - 2)
        End If

        Return res.Substring(1)
    End Function

    ''' <summary>
    ''' The ID is a random number, then "/", then the task's EntryID. The subject is used when the
    ''' EntryID is empty, as it is for an item not yet saved.
    ''' </summary>
    Function NewSequenceID(task As Outlook.TaskItem) As String
        Dim res As String = g_rndGenerator.Next().ToString()

        Dim tk As String = task.EntryID
        If (Len(tk) = 0) Then
            tk = task.Subject
        End If

        Return res + "/" + tk
    End Function

    ''' <summary>
    ''' This returns an empty string rather than Nothing when the task has no categories.
    ''' </summary>
    Function GetTaskCategories(task As Outlook.TaskItem) As String
        Dim res As String = ""
        Dim cats As Object = task.Categories

        If (cats IsNot Nothing) Then
            res = CStr(cats)
        End If

        Return res
    End Function

    ''' <summary>
    ''' A task with zero total work counts as a milestone.
    ''' </summary>
    Public Function IsMilestone(task As Outlook.TaskItem) As Boolean
        Return (task.TotalWork = 0)
    End Function

End Module
