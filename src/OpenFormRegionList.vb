Imports System.Collections.Generic
Imports Outlook = Microsoft.Office.Interop.Outlook


''' <summary>
''' One entry per open task form region. Every lookup walks the whole list, so its cost grows with
''' the number of open forms.
''' </summary>
Public Class OpenFormRegionList
    ' ====================
    ' = Private Fields
    ' ====================

    Private m_formRegionList As List(Of OpenFormRegion)


    ' ==========================================
    ' = Construction/Initialisation/Destruction
    ' ==========================================

    Public Sub New()
        m_formRegionList = New List(Of OpenFormRegion)
    End Sub

    ''' <summary>
    ''' Duplicates are not checked, so adding the same task twice gives two entries. The entry id is
    ''' read once here, and a task that has never been saved gives an empty one.
    ''' </summary>
    Public Sub Add(ByVal task As Outlook.TaskItem)
        DBX.debugOutln("OpenFormRegionList::Add")

        Dim taskEntryID As String = task.EntryID
        m_formRegionList.Add(New OpenFormRegion(task, taskEntryID))
    End Sub

    ''' <summary>
    ''' Entries match by object reference, so the caller must pass the same TaskItem instance that
    ''' was added.
    ''' </summary>
    Public Sub Remove(ByVal task As Outlook.TaskItem)
        DBX.debugOutln("OpenFormRegionList::Remove")

        Dim retVal As Boolean = False
        Dim formReg As OpenFormRegion
        For Each formReg In m_formRegionList
            If formReg.Task Is task Then
                formReg.Destruct()
                ' The loop must end right after the removal, because continuing a For Each over a
                ' list that has just changed would throw.
                retVal = m_formRegionList.Remove(formReg)
                Exit For
            End If
        Next

        ' A task that is not in the list is reported only by this assertion, and the list is left
        ' unchanged.
        Assert.AssertTrue(retVal = True, Assert.AssertIDs.ASSERT_705)

    End Sub

    ' ==================
    ' = Enums/Constants
    ' ==================

    Public Enum FindByIDType
        USE_ENTRY_ID = 1
        USE_SEQ_ID
    End Enum

    ' =========================
    ' = Functions and Methods
    ' =========================

    Public Function TaskInList(ByVal findType As FindByIDType, ByRef ID As String) As Boolean
        Return (FindTask(findType, ID) >= 0)
    End Function

    ''' <summary>
    ''' Returns the zero-based index of the first match, or -1 when nothing matches, including on an
    ''' empty list. Any type other than USE_ENTRY_ID searches by seq id.
    ''' </summary>
    Public Function FindTask(ByVal findType As FindByIDType, ByRef ID As String) As Integer
        Dim bFound As Boolean = False
        Dim idx As Integer = -1
        Dim formReg As OpenFormRegion

        If findType = FindByIDType.USE_ENTRY_ID Then
            For Each formReg In m_formRegionList
                idx += 1
                If String.Compare(formReg.TaskEntryID, ID) = 0 Then
                    bFound = True
                    Exit For
                End If
            Next
        Else
            ' This is a pretty slow method of finding the task.
            For Each formReg In m_formRegionList
                idx += 1

                ' For a new task, the Entry ID isn't available yet - it isn't until the next write/save. 
                ' If the user saves a task and then opens it again via drag/drop, we will have had a 
                ' successful find by Entry ID. If, however, he presses a talneno button on a task that has 
                ' just been saved but never saved again, then we need to find it by its Seq ID.
                If String.IsNullOrEmpty(formReg.TaskEntryID) Then
                    Dim tsk As New TalnenoTask(formReg.Task)
                    If tsk.SeqID = ID Then
                        bFound = True
                        Exit For
                    End If

                    tsk.Destruct(9)
                End If
            Next
        End If

        ' Without this reset, a full pass with no match would return the last index, Count - 1.
        If (Not bFound) Then
            idx = -1
        End If

        Return idx
    End Function

    ''' <summary>
    ''' Writes one line per entry, each indented two spaces, and an empty list gives "". If an error
    ''' occurs, the lines built so far are returned.
    ''' </summary>
    Private Function AsString() As String
        Dim retStr As String = ""
        Dim formReg As OpenFormRegion

        Try
            For Each formReg In m_formRegionList
                retStr = retStr & "  " & formReg.SafeSubject & ControlChars.NewLine
            Next

        Catch ex As Exception
            MsgBoxEx("OpenFormRegionList::AsString", "", ex)
        End Try

        Return retStr
    End Function

    ''' <summary>
    ''' Writes, for example, "Closing (2)" and then the list.
    ''' </summary>
    Public Sub DebugOut(ByVal comment As String)
        DBX.debugOutln(comment & " (" & m_formRegionList.Count.ToString & ")")

        DBX.debugOut(AsString())
    End Sub

End Class
