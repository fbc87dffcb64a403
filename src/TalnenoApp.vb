Imports Microsoft.Office.Interop.Outlook
Imports System.Windows.Forms
Imports ZallaVia.Globals

''' <summary>
''' Wraps one calendar entry (CTE) and reads and writes its user-defined fields. One instance can be
''' pointed at other entries through SetAppointment. After Destruct it must not be used again.
''' </summary>
Public Class TalnenoApp
    Inherits OutlookUDF

    ''' <summary>
    ''' The wrapped entry. It is Nothing only after Destruct, because SetAppointment asserts a
    ''' non-null argument before storing it.
    ''' </summary>
    Private m_CTE As AppointmentItem
    ''' <summary>
    ''' Lazily filled cache of m_CTE's UserProperties. It has to be cleared whenever m_CTE changes,
    ''' or reads and writes would reach the previous entry's fields.
    ''' </summary>
    Private m_UDFs As UserProperties
    ''' <summary>
    ''' Set once by Destruct and never cleared, so the Appointment and UDFs asserts keep firing even
    ''' if SetAppointment is called on the wrapper afterwards.
    ''' </summary>
    Private m_destructed As Boolean = False

    Const fieldCreatedByTalneno As String = "@CreatedByTalneno"
    Const fieldCompleted As String = "Completed"
    Const fieldPrevCompleted As String = "@Completed"
    Const fieldAppSnapStart As String = "@SnapStart"
    Const fieldAppSnapEnd As String = "@SnapEnd"
    Const fieldAppActStart As String = "@Start"
    Const fieldAppActEnd As String = "@End"
    Const fieldTaskStoreID As String = "@TaskStoreID"
    Const fieldTaskEntryID As String = "@TaskEntryID"
    Const fieldAppWork As String = "Work" 
    Const fieldPinned As String = "@Pinned"

    Public Sub New(ByVal CTE As AppointmentItem)
        ' Routing through SetAppointment gives the constructor the same non-null assert and cache
        ' reset as a later re-point.
        SetAppointment(CTE)
    End Sub

    ''' <summary>
    ''' Clears the cached UserProperties so the next access reads this entry's fields; without this,
    ''' reads would hit the previous entry. m_destructed is not reset, so a destructed wrapper stays
    ''' unusable.
    ''' </summary>
    Public Sub SetAppointment(ByVal CTE As AppointmentItem)

        Assert.AssertTrue(CTE IsNot Nothing, Assert.AssertIDs.ASSERT_710)

        ' After the reset, UDFs refills the cache from the new m_CTE on its first use.
        m_UDFs = Nothing
        m_CTE = CTE

    End Sub

    ''' <summary>
    ''' Drops both references and forces a garbage collection. Appointment and UDFs assert after
    ''' this.
    ''' </summary>
    Public Sub Destruct()

        m_UDFs = Nothing
        m_CTE = Nothing
        m_destructed = True
        ' Both references are cleared before the collection so it can reclaim the objects they
        ' held. Collecting first would leave them reachable through this instance.
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Has no assert, so it can be called after Destruct. It then returns False because m_CTE has
    ''' been cleared.
    ''' </summary>
    Function Initialised() As Boolean
        Dim ok As Boolean = (m_CTE IsNot Nothing)
        Return ok
    End Function

    ''' <summary>
    ''' Goes through UDFs, so it loads and caches the collection as a side effect and hits the same
    ''' asserts as any field access.
    ''' </summary>
    Function UDFsOK() As Boolean
        Dim ok As Boolean = (UDFs IsNot Nothing)
        Return ok
    End Function


    ReadOnly Property Appointment() As AppointmentItem
        Get
            ' Without this assert a destructed wrapper would return Nothing without complaint,
            ' since Destruct clears m_CTE.
            Assert.AssertTrue(Not m_destructed, Assert.AssertIDs.ASSERT_745)
            Return m_CTE
        End Get
    End Property

    ''' <summary>
    ''' Fetched from the entry once and reused until SetAppointment or Destruct.
    ''' </summary>
    Private ReadOnly Property UDFs() As UserProperties
        Get
            ' After Destruct, m_CTE is Nothing, so ASSERT_711 fires here before ASSERT_742 below
            ' is reached.
            Assert.AssertTrue(m_CTE IsNot Nothing, Assert.AssertIDs.ASSERT_711)
            Assert.AssertTrue(Not m_destructed, Assert.AssertIDs.ASSERT_742)
            If m_UDFs Is Nothing Then
                m_UDFs = m_CTE.UserProperties
            End If
            Return m_UDFs
        End Get
    End Property


    Sub Save()
        ' Goes through the Appointment property rather than m_CTE, so saving a destructed wrapper
        ' trips ASSERT_745.
        Appointment.Save()

    End Sub

    ReadOnly Property Subject() As String
        Get
            ' Also goes through Appointment, so it carries the same destructed check as Save.
            Return SafeSubject(Appointment)
        End Get
    End Property

    Function IsCTE() As Boolean
        Dim UDF As UserProperty = Nothing

        ' Any exception during the lookup leaves UDF as Nothing, so an error counts as "not a CTE"
        ' instead of propagating to the caller.
        Try
            ' Only the presence of the "@Completed" field decides the result, not its value. The
            ' unprefixed "Completed" field read by Completed plays no part here.
            UDF = GetUDF(UDFs, fieldPrevCompleted)

        Catch ex As System.Exception
            ' Only return UDF if it exists...
        End Try

        Return UDF IsNot Nothing
    End Function

    Public Function IsNotCTE() As Boolean
        Return Not IsCTE()
    End Function

    ''' <summary>
    ''' The four Get helpers all read from the cached UDFs collection, so each depends on
    ''' SetAppointment having reset the cache for the current entry.
    ''' </summary>
    Private Function GetBoolUDF(ByVal fieldName As String, ByVal caller As GetUDFcaller) As Boolean
        Return ReadBoolUDF(UDFs, fieldName, caller)
    End Function

    Private Function GetDateUDF(ByVal fieldName As String, _
                                ByVal caller As GetUDFcaller) As Date
        Return ReadDateUDF(UDFs, fieldName, caller)
    End Function

    Private Function GetIntegerUDF(ByVal fieldName As String, _
                                   ByVal caller As GetUDFcaller) As Integer
        Return ReadIntegerUDF(UDFs, fieldName, caller)
    End Function

    Private Function GetTextUDF(ByVal fieldName As String, _
                               ByVal caller As GetUDFcaller) As String
        Return ReadTextUDF(UDFs, fieldName, caller)
    End Function

    ''' <summary>
    ''' Returns WriteUDF's result, or False after an error. The error is shown to the user, not
    ''' thrown. Only SetTaskEntryID and SetAppWork pass addUDF as True.
    ''' </summary>
    Private Function SetUDF(ByVal UDFname As String, ByVal UDFtype As Microsoft.Office.Interop.Outlook.OlUserPropertyType, _
                               ByVal newValue As Object, ByVal addUDF As Boolean, ByVal caller As SetUDFcaller) As Boolean
        Dim UDFwritten As Boolean = False

        Dim resultUDF As CheckOrAddUDFresult
        Try
            ' UDFwritten takes WriteUDF's result only when the call returns normally. If it
            ' throws, the value stays False.
            UDFwritten = WriteUDF(resultUDF, UDFs, UDFname, UDFtype, newValue, addUDF, caller)
        Catch ex As System.Exception
            ' Uses m_CTE directly rather than Appointment to build the message, so no destructed
            ' assert is raised while reporting the error.
            MsgBoxOK("CTE: " & UDFerrMsg(m_CTE, ex, UDFname, caller), MessageBoxIcon.Exclamation)
        End Try

        Return UDFwritten

    End Function

    ReadOnly Property Completed() As Boolean
        Get
            Return GetBoolUDF(fieldCompleted, GetUDFcaller.GetUDF_1)
        End Get
    End Property

    ''' <summary>
    ''' Any entry not marked Completed counts as not started, whatever its times.
    ''' </summary>
    ReadOnly Property NotStarted() As Boolean
        Get
            ' Invert completed value to get NotStarted Value
            NotStarted = Not Completed
        End Get
    End Property


    Sub SetCompleted(ByVal value As Boolean, ByVal caller As SetUDFcaller)
        ' The Boolean result of SetUDF is discarded here and in the other setters. A failed write
        ' therefore shows only as the message box raised inside SetUDF.
        SetUDF(fieldCompleted, Microsoft.Office.Interop.Outlook.OlUserPropertyType.olYesNo, _
                           value, False, caller)
    End Sub

    ReadOnly Property Pinned() As Boolean
        Get
            ' Reads "@Pinned" with its own caller value, as each getter passes a distinct
            ' GetUDFcaller.
            Return GetBoolUDF(fieldPinned, GetUDFcaller.GetUDF_40)
        End Get
    End Property

    Sub SetPinned(ByVal value As Boolean, ByVal caller As SetUDFcaller)
        SetUDF(fieldPinned, Microsoft.Office.Interop.Outlook.OlUserPropertyType.olYesNo, _
                           value, False, caller)
    End Sub

    ''' <summary>
    ''' Read and written as an Integer, not a Boolean.
    ''' </summary>
    ReadOnly Property CreatedByTalneno() As Integer
        Get
            Return GetIntegerUDF(fieldCreatedByTalneno, caller:=GetUDFcaller.GetUDF_2)
        End Get
    End Property

    Sub SetCreatedByTalneno(ByVal value As Integer, _
                  ByVal caller As SetUDFcaller)
        ' Written as olInteger to match the Integer getter above, so the value is not limited to
        ' True or False.
        SetUDF(fieldCreatedByTalneno, Microsoft.Office.Interop.Outlook.OlUserPropertyType.olInteger, _
                           value, False, caller)
    End Sub

    ReadOnly Property PrevCompleted() As Boolean
        Get
            ' Reads "@Completed", the same field whose presence IsCTE tests. It is unrelated to
            ' the Completed property, which reads "Completed".
            Return GetBoolUDF(fieldPrevCompleted, GetUDFcaller.GetUDF_3)
        End Get
    End Property

    Sub SetPrevCompleted(ByVal value As Boolean, _
                           ByVal caller As SetUDFcaller)
        SetUDF(fieldPrevCompleted, Microsoft.Office.Interop.Outlook.OlUserPropertyType.olYesNo, _
                           value, False, caller)
    End Sub

    ReadOnly Property SnapStart() As Date
        Get
            ' SnapStart and SnapEnd are stored under "@SnapStart" and "@SnapEnd". They are
            ' separate from both the entry's own times and the "@Start"/"@End" actual times.
            Return GetDateUDF(fieldAppSnapStart, GetUDFcaller.GetUDF_4)
        End Get
    End Property

    Sub SetSnapStart(ByVal value As Date, _
                       ByVal caller As SetUDFcaller)
        SetUDF(fieldAppSnapStart, Microsoft.Office.Interop.Outlook.OlUserPropertyType.olDateTime, _
                           value, False, caller)
    End Sub

    ReadOnly Property SnapEnd() As Date
        Get
            Return GetDateUDF(fieldAppSnapEnd, GetUDFcaller.GetUDF_5)
        End Get
    End Property

    Sub SetSnapEnd(ByVal value As Date, _
                       ByVal caller As SetUDFcaller)
        SetUDF(fieldAppSnapEnd, Microsoft.Office.Interop.Outlook.OlUserPropertyType.olDateTime, _
                           value, False, caller)
    End Sub

    ReadOnly Property ActualStart() As Date
        Get
            ' ActualStart reads "@Start" and ActualEnd reads "@End". These are user fields, not
            ' the appointment's built-in start and end.
            Return GetDateUDF(fieldAppActStart, GetUDFcaller.GetUDF_6)
        End Get
    End Property
    Sub SetActualStart(ByVal value As Date, _
                       ByVal caller As SetUDFcaller)
        SetUDF(fieldAppActStart, Microsoft.Office.Interop.Outlook.OlUserPropertyType.olDateTime, _
                           value, False, caller)
    End Sub

    ReadOnly Property ActualEnd() As Date
        Get
            Return GetDateUDF(fieldAppActEnd, GetUDFcaller.GetUDF_7)
        End Get
    End Property

    Sub SetActualEnd(ByVal value As Date, _
                       ByVal caller As SetUDFcaller)
        SetUDF(fieldAppActEnd, Microsoft.Office.Interop.Outlook.OlUserPropertyType.olDateTime, _
                           value, False, caller)
    End Sub

    ReadOnly Property TaskStoreID() As String
        Get
            ' Read-only in this class: no setter exists here for "@TaskStoreID", unlike
            ' TaskEntryID, which SetTaskEntryID writes.
            Return GetTextUDF(fieldTaskStoreID, GetUDFcaller.GetUDF_8)
        End Get
    End Property

    ReadOnly Property TaskEntryID() As String
        Get
            Return GetTextUDF(fieldTaskEntryID, GetUDFcaller.GetUDF_9)
        End Get
    End Property

    Sub SetTaskEntryID(ByVal value As String, _
            ByVal caller As SetUDFcaller)
        SetUDF(fieldTaskEntryID, Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText, _
                           value, True, caller)
    End Sub

    ReadOnly Property AppWork() As Integer
        Get
            ' Reads the unprefixed "Work" field as an Integer through the same cached UDFs
            ' collection.
            Return GetIntegerUDF(fieldAppWork, GetUDFcaller.GetUDF_26)
        End Get
    End Property

    Sub SetAppWork(ByVal value As Integer, _
            ByVal caller As SetUDFcaller)
        SetUDF(fieldAppWork, Microsoft.Office.Interop.Outlook.OlUserPropertyType.olInteger, _
                           value, True, caller)
    End Sub
End Class
