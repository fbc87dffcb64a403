Imports System.Globalization
Imports Xunit
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports TC = ZallaVia.OutlookLib.TASK_CONSTRAINT

''' <summary>
''' Tests the OutlookLib helpers with table-driven cases. The cases cover parsing and tidying a
''' task's Constraint field, the work-remaining and actual-work arithmetic, the date validity
''' limits, and converting between a folder and its "entry/store" ID string. Most cases compare a
''' single return value. The constraint and folder-ID cases also check what the helper wrote back,
''' through the task field or the ByRef arguments. The folder test points the shared
''' GlobalLists.g_nameSpace at a fresh session and restores it in Finally, so later tests see the
''' original namespace.
''' </summary>
Public Class OutlookLibTests
    ' Blank or "none" is no constraint; tidying expands abbreviations and "end ", capitalises and
    ' writes the text back; anything else is invalid.
    <Theory>
    <InlineData("", True, TC.NO_CONSTRAINT, "")>
    <InlineData("  ", False, TC.NO_CONSTRAINT, "  ")>
    <InlineData(" None ", True, TC.NO_CONSTRAINT, "")>
    <InlineData("none", False, TC.NO_CONSTRAINT, "none")>
    <InlineData("so", True, TC.START_ON, "Start on")>
    <InlineData("sooa", True, TC.START_ON_OR_AFTER, "Start on or after")>
    <InlineData("fo", True, TC.FINISH_ON, "Finish on")>
    <InlineData("foob", True, TC.FINISH_ON_OR_BEFORE, "Finish on or before")>
    <InlineData("wb", True, TC.WORK_BETWEEN, "Work between")>
    <InlineData("end on", True, TC.FINISH_ON, "Finish on")>
    <InlineData(" START ON OR AFTER ", False, TC.START_ON_OR_AFTER, " START ON OR AFTER ")>
    <InlineData("so", False, TC.INVALID_CONSTRAINT, "so")>
    <InlineData("xyz", True, TC.INVALID_CONSTRAINT, "Xyz")>
    Public Sub CurrentConstraintReadsAndTidies(text As String, tidy As Boolean, expected As TC, stored As String)
        ' Each case builds a new application and task, so a Constraint written by one case cannot
        ' carry into the next.
        Dim task = NewTask(New OutlookStub.OutlookApp())
        task.SetField("Constraint", text)
        ' With tidy True, CurrentConstraint also rewrites the field, e.g. "sooa" becomes "Start on
        ' or after" and " None " becomes empty, so the next assertion sees the rewritten text.
        Xunit.Assert.Equal(expected, OutlookLib.CurrentConstraint(New TalnenoTask(task), tidy))
        ' With tidy False the field keeps its exact text even when it parses, as " START ON OR
        ' AFTER " shows, and "so" is then invalid because abbreviations are expanded only while
        ' tidying.
        Xunit.Assert.Equal(stored, task.GetField("Constraint"))
    End Sub

    ' Within 1% of the percentage estimate total minus actual is kept, otherwise the smaller;
    ' 33% and 67% are exact thirds; complete, zero total or over 100% gives 0.
    <Theory>
    <InlineData(600, 0, 0, 600)>
    <InlineData(600, 100, 50, 300)>
    <InlineData(1000, 597, 60, 403)>
    <InlineData(600, 700, 50, 0)>
    <InlineData(300, 0, 33, 200)>
    <InlineData(300, 0, 67, 100)>
    <InlineData(5, 0, 50, 2)>
    <InlineData(600, 100, 100, 0)>
    <InlineData(600, 0, 110, 0)>
    Public Sub CalculatedWorkRemainingRules(total As Integer, actual As Integer, percent As Integer, expected As Integer)
        ' Worked: 1000 total, 597 actual and 60% give an estimate of 400 against 403 left, within
        ' 10 minutes (1%), so 403 is kept. 600, 100 and 50% give 300 against 500, so the smaller
        ' 300 wins. The 5-minute case expects 2, so the half minute is not rounded up.
        Xunit.Assert.Equal(expected, OutlookLib.CalculatedWorkRemaining(total, actual, percent))
    End Sub

    ' An overrun or a completed task's recorded actual is kept; otherwise total minus remaining.
    <Theory>
    <InlineData(600, 700, 50, 0, 700)>
    <InlineData(600, 200, 100, 0, 200)>
    <InlineData(600, 0, 100, 0, 600)>
    <InlineData(600, 100, 50, 240, 360)>
    Public Sub CalculatedActualWorkRules(total As Integer, actual As Integer, percent As Integer, remaining As Integer, expected As Integer)
        ' Worked: 600, 100, 50% and 240 remaining is neither overrun nor complete, so 600 minus
        ' 240 gives 360. An actual of 700 exceeds the 600 total and is kept. A complete task with
        ' 200 recorded keeps 200, but one with 0 recorded expects the full 600.
        Xunit.Assert.Equal(expected, OutlookLib.CalculatedActualWork(total, actual, percent, remaining))
    End Sub

    ' MinValue and 1/1/4501 are unset; the range is 1/1/1901 to 12/31/2099 midnight inclusive.
    <Theory>
    <InlineData("0001-01-01T00:00", False, False)>
    <InlineData("4501-01-01T00:00", False, False)>
    <InlineData("1901-01-01T00:00", True, True)>
    <InlineData("1900-12-31T23:59", True, False)>
    <InlineData("2099-12-31T00:00", True, True)>
    <InlineData("2099-12-31T00:01", True, False)>
    Public Sub DateSetAndRange(text As String, isSet As Boolean, inRange As Boolean)
        ' The invariant culture makes these ISO-style strings parse the same under any regional
        ' date format.
        Dim d = Date.Parse(text, CultureInfo.InvariantCulture)
        ' Comparing both predicates as one array reports the pair on failure. 1900-12-31 23:59 is
        ' set but out of range, and 2099-12-31 00:01 shows the upper bound is that midnight, not
        ' the end of the day.
        Xunit.Assert.Equal({isSet, inRange}, {OutlookLib.DateIsSet(d), OutlookLib.DateInRange(d)})
    End Sub

    ' Exactly one "/" with text on both sides; the parts are assigned whenever there are two.
    <Theory>
    <InlineData("E1/S1", True, "E1", "S1")>
    <InlineData("E1/", False, "E1", "")>
    <InlineData(" /S1", False, " ", "S1")>
    <InlineData("E1", False, "-", "-")>
    <InlineData("a/b/c", False, "-", "-")>
    <InlineData("", False, "-", "-")>
    Public Sub FolderIDsFromStringNeedsTwoParts(ids As String, ok As Boolean, entry As String, store As String)
        ' Both parts start as "-" so the cases show when FolderIDsFromString leaves them
        ' untouched: no slash or two slashes assign nothing.
        Dim e = "-", s = "-"
        Xunit.Assert.Equal(ok, OutlookLib.FolderIDsFromString(ids, e, s))
        ' A two-part split assigns both parts even when it returns False, e.g. "E1/" gives "E1"
        ' and "", and a whitespace-only side such as " " also counts as missing text.
        Xunit.Assert.Equal({entry, store}, {e, s})
    End Sub

    <Fact>
    Public Sub FolderFromFolderIDsRoundTripsOrFallsBack()
        Dim app As New OutlookStub.OutlookApp()
        ' g_nameSpace is shared state that the folder helpers read, so the original is saved and
        ' put back in Finally even when an assertion throws.
        Dim saved = GlobalLists.g_nameSpace
        GlobalLists.g_nameSpace = app.Session
        Try
            Dim tasks = OutlookLib.DefaultFolder(Outlook.OlDefaultFolders.olFolderTasks)
            ' The ID string built from the Tasks folder must resolve back to the very same folder
            ' instance.
            Xunit.Assert.Same(tasks, OutlookLib.FolderFromFolderIDs(OutlookLib.FolderAsIDsString(tasks)))
            ' Without a default-folder argument, an unknown entry ID on a valid store and a string
            ' with no slash both give Nothing.
            Xunit.Assert.Null(OutlookLib.FolderFromFolderIDs("unknown/" & tasks.StoreID))
            Xunit.Assert.Null(OutlookLib.FolderFromFolderIDs("no ids"))
            ' Given a default-folder kind, an unresolvable ID falls back to that default folder
            ' instead of Nothing.
            Xunit.Assert.Same(OutlookLib.DefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar),
                              OutlookLib.FolderFromFolderIDs("unknown/" & tasks.StoreID, Outlook.OlDefaultFolders.olFolderCalendar))
        Finally
            GlobalLists.g_nameSpace = saved
        End Try
    End Sub
End Class
