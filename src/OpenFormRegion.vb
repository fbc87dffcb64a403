' Holds an Outlook task together with the entry ID it was opened under, and reads the task's
' subject in a form that never throws to the caller.
Imports VB = Microsoft.VisualBasic

Imports Outlook = Microsoft.Office.Interop.Outlook


Public Class OpenFormRegion

    Private m_taskEntryID As String
    Private m_task As Outlook.TaskItem

    Sub New(ByVal task As Outlook.TaskItem, ByVal entryID As String)

        m_task = task
        m_taskEntryID = entryID

    End Sub

    ''' <summary>
    ''' Only the task reference is dropped; TaskEntryID keeps its value, and SafeSubject then
    ''' returns the placeholder text.
    ''' </summary>
    Sub Destruct()
        m_task = Nothing
    End Sub

    Public ReadOnly Property TaskEntryID As String
        Get
            Return m_taskEntryID
        End Get
    End Property
    Public ReadOnly Property Task As Outlook.TaskItem
        Get
            Return m_task
        End Get
    End Property

    Public ReadOnly Property SafeSubject As String
        Get
            Dim s_title As String = "<Task Is Nothing>"

            If Task IsNot Nothing Then
                Try
                    s_title = Task.Subject
                Catch ex As Exception
                    ' Any exception from reading Subject becomes the returned text, prefixed with
                    ' "!! ", instead of propagating.
                    s_title = "!! " + ex.ToString
                End Try
            End If

            Return s_title
        End Get
    End Property
End Class
