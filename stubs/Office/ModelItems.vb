' Stands in for Outlook's object model: task and appointment items, their user properties, attachments and property accessor.
Namespace OutlookStub

    ' State and behaviour shared by task and appointment items; the subclasses map the interfaces onto it.
    Public MustInherit Class OutlookItem
        Friend Folder As OutlookFolder
        Friend ID As String = ""
        Friend Dirty As Boolean
        Friend Gone As Boolean
        Friend ReadOnly Values As New Dictionary(Of String, Object)
        Friend ReadOnly Props As OutlookUserProperties
        Private ReadOnly m_fields As String()
        Private m_inWrite As Boolean

        Protected Sub New(folder As OutlookFolder, fields As String(), objectClass As Microsoft.Office.Interop.Outlook.OlObjectClass)
            Me.Folder = folder
            m_fields = fields
            [Class] = objectClass
            Props = New OutlookUserProperties(Me)
        End Sub

        Public ReadOnly Property [Class] As Microsoft.Office.Interop.Outlook.OlObjectClass

        Protected MustOverride Sub OnWrite(ByRef cancel As Boolean)
        Protected Friend MustOverride Sub OnPropertyChange(name As String)
        Protected Friend MustOverride Sub OnCustomPropertyChange(name As String)

        Friend ReadOnly Property App As OutlookApp
            Get
                Return Folder.Owner.App
            End Get
        End Property

        Protected Sub Init(ParamArray pairs As Object())
            For i = 0 To pairs.Length - 1 Step 2
                Values(CStr(pairs(i))) = pairs(i + 1)
            Next
        End Sub

        Protected Sub Put(name As String, value As Object)
            Dirty = True
            If Not Equals(Values(name), value) Then
                Values(name) = value
                OnPropertyChange(name)
            End If
        End Sub

        ' Write (Cancel vetoes), then ItemAdd on the first save or ItemChange; a Save from a Write handler joins the outer one.
        Protected Sub SaveItem()
            If Gone Then Throw NotFound("The item has been deleted.")
            If m_inWrite OrElse (ID <> "" AndAlso Not Dirty) Then Return
            Dim cancel As Boolean
            m_inWrite = True
            Try
                OnWrite(cancel)
            Finally
                m_inWrite = False
            End Try
            If cancel Then Return
            Dirty = False
            If ID = "" Then Folder.AddItem(Me) Else Folder.RaiseChange(Me)
        End Sub

        ' Moves a saved item to Deleted Items; one already there (or never saved) is gone for good.
        Protected Sub DeleteItem()
            If Gone Then Throw NotFound("The item has been deleted.")
            Dim insp = App.InspectorFor(Me)
            If insp IsNot Nothing Then App.CloseInspector(insp)
            Dim bin = Folder.Owner.DeletedItems
            If ID <> "" Then Folder.Saved.Remove(Me)
            If ID = "" OrElse Folder Is bin Then
                Folder.Owner.ByID.Remove(ID)
                Gone = True
            Else
                bin.AddItem(Me)
            End If
        End Sub

        Public ReadOnly Property Parent As Object
            Get
                Return If(Gone, Nothing, Folder)
            End Get
        End Property

        Friend Function BuiltIn(name As String) As Reflection.PropertyInfo
            Dim f = m_fields.FirstOrDefault(Function(x) String.Equals(x, name, StringComparison.OrdinalIgnoreCase))
            Return If(f Is Nothing, Nothing, [GetType]().GetProperty(f))
        End Function

        Public Function GetField(name As String) As Object
            Dim p = BuiltIn(name)
            If p IsNot Nothing Then Return p.GetValue(Me, Nothing)
            Dim u = Props.Find(name)
            Return If(u Is Nothing, Nothing, u.Value)
        End Function

        Public Sub SetField(name As String, value As Object)
            Dim p = BuiltIn(name)
            If p IsNot Nothing Then
                p.SetValue(Me, ConvertTo(value, p.PropertyType), Nothing)
                Return
            End If
            Dim u = Props.Find(name)
            If u Is Nothing Then
                If TypeOf value Is String Then value = Loose(CStr(value))
                u = Props.Add(name, GuessType(value))
            End If
            u.Value = value
        End Sub

        Public Function Dump() As String
            Dim sb As New Text.StringBuilder
            For Each f In m_fields.Except({"EntryID", "MessageClass"})
                sb.Append(f).Append("="c).AppendLine(Show(GetField(f)))
            Next
            For Each u In Props.List
                sb.Append(u.Name).Append("="c).AppendLine(Show(u.Value))
            Next
            ' Like Outlook's Saved property, shown only for changes made since the last save.
            If Dirty Then sb.AppendLine("Saved=False")
            Return sb.ToString()
        End Function
    End Class

    Public Class OutlookTaskItem
        Inherits OutlookItem
        Implements Microsoft.Office.Interop.Outlook.TaskItem

        Friend Shared ReadOnly FieldNames As String() = {"Subject", "TotalWork", "ActualWork", "PercentComplete", "Status", "StartDate", "DueDate",
            "Complete", "Importance", "Categories", "ReminderSet", "IsRecurring", "Ownership", "Body", "EntryID", "MessageClass"}

        Public Event Write(ByRef Cancel As Boolean) Implements Microsoft.Office.Interop.Outlook.TaskItem.Write
        Public Event PropertyChange(Name As String) Implements Microsoft.Office.Interop.Outlook.TaskItem.PropertyChange
        Public Event CustomPropertyChange(Name As String) Implements Microsoft.Office.Interop.Outlook.TaskItem.CustomPropertyChange

        Friend Sub New(folder As OutlookFolder)
            MyBase.New(folder, FieldNames, Microsoft.Office.Interop.Outlook.OlObjectClass.olTask)
            Init("Subject", "", "TotalWork", 0, "ActualWork", 0, "PercentComplete", 0,
                 "Status", Microsoft.Office.Interop.Outlook.OlTaskStatus.olTaskNotStarted, "StartDate", NoDate, "DueDate", NoDate,
                 "Importance", Microsoft.Office.Interop.Outlook.OlImportance.olImportanceNormal, "Categories", "", "ReminderSet", False,
                 "IsRecurring", False, "Ownership", Microsoft.Office.Interop.Outlook.OlTaskOwnership.olNewTask, "Body", "")
        End Sub

        Protected Overrides Sub OnWrite(ByRef cancel As Boolean)
            RaiseEvent Write(cancel)
        End Sub

        Protected Friend Overrides Sub OnPropertyChange(name As String)
            RaiseEvent PropertyChange(name)
        End Sub

        Protected Friend Overrides Sub OnCustomPropertyChange(name As String)
            RaiseEvent CustomPropertyChange(name)
        End Sub

        Public Property Subject As String Implements Microsoft.Office.Interop.Outlook.TaskItem.Subject
            Get
                Return CStr(Values("Subject"))
            End Get
            Set(value As String)
                Put("Subject", value)
            End Set
        End Property

        Public ReadOnly Property EntryID As String Implements Microsoft.Office.Interop.Outlook.TaskItem.EntryID
            Get
                Return ID
            End Get
        End Property

        Public Property TotalWork As Integer Implements Microsoft.Office.Interop.Outlook.TaskItem.TotalWork
            Get
                Return CInt(Values("TotalWork"))
            End Get
            Set(value As Integer)
                Put("TotalWork", value)
            End Set
        End Property

        Public Property ActualWork As Integer Implements Microsoft.Office.Interop.Outlook.TaskItem.ActualWork
            Get
                Return CInt(Values("ActualWork"))
            End Get
            Set(value As Integer)
                Put("ActualWork", value)
            End Set
        End Property

        ' Status and PercentComplete move together as in Outlook: complete is 100%, not started is 0%.
        Public Property PercentComplete As Integer Implements Microsoft.Office.Interop.Outlook.TaskItem.PercentComplete
            Get
                Return CInt(Values("PercentComplete"))
            End Get
            Set(value As Integer)
                Dim st = Status
                If value >= 100 Then
                    st = Microsoft.Office.Interop.Outlook.OlTaskStatus.olTaskComplete
                ElseIf value <= 0 Then
                    If st = Microsoft.Office.Interop.Outlook.OlTaskStatus.olTaskInProgress OrElse st = Microsoft.Office.Interop.Outlook.OlTaskStatus.olTaskComplete Then st = Microsoft.Office.Interop.Outlook.OlTaskStatus.olTaskNotStarted
                ElseIf st = Microsoft.Office.Interop.Outlook.OlTaskStatus.olTaskNotStarted OrElse st = Microsoft.Office.Interop.Outlook.OlTaskStatus.olTaskComplete Then
                    st = Microsoft.Office.Interop.Outlook.OlTaskStatus.olTaskInProgress
                End If
                SetProgress(st, value)
            End Set
        End Property

        Public Property Status As Microsoft.Office.Interop.Outlook.OlTaskStatus Implements Microsoft.Office.Interop.Outlook.TaskItem.Status
            Get
                Return CType(Values("Status"), Microsoft.Office.Interop.Outlook.OlTaskStatus)
            End Get
            Set(value As Microsoft.Office.Interop.Outlook.OlTaskStatus)
                Dim pc = PercentComplete
                If value = Microsoft.Office.Interop.Outlook.OlTaskStatus.olTaskComplete Then
                    pc = 100
                ElseIf value = Microsoft.Office.Interop.Outlook.OlTaskStatus.olTaskNotStarted OrElse pc = 100 Then
                    pc = 0
                End If
                SetProgress(value, pc)
            End Set
        End Property

        Private Sub SetProgress(st As Microsoft.Office.Interop.Outlook.OlTaskStatus, pc As Integer)
            Dim was = Complete
            Put("Status", st)
            Put("PercentComplete", pc)
            If was <> Complete Then OnPropertyChange("Complete")
        End Sub

        Public Property Complete As Boolean Implements Microsoft.Office.Interop.Outlook.TaskItem.Complete
            Get
                Return Status = Microsoft.Office.Interop.Outlook.OlTaskStatus.olTaskComplete
            End Get
            Set(value As Boolean)
                If value Then
                    Status = Microsoft.Office.Interop.Outlook.OlTaskStatus.olTaskComplete
                ElseIf Complete Then
                    Status = Microsoft.Office.Interop.Outlook.OlTaskStatus.olTaskNotStarted
                Else
                    Dirty = True
                End If
            End Set
        End Property

        Public Property StartDate As Date Implements Microsoft.Office.Interop.Outlook.TaskItem.StartDate
            Get
                Return CDate(Values("StartDate"))
            End Get
            Set(value As Date)
                Put("StartDate", value.Date)
            End Set
        End Property

        Public Property DueDate As Date Implements Microsoft.Office.Interop.Outlook.TaskItem.DueDate
            Get
                Return CDate(Values("DueDate"))
            End Get
            Set(value As Date)
                Put("DueDate", value.Date)
            End Set
        End Property

        ' IsRecurring and Ownership are settable here (for the host); Outlook's are read-only.
        Public Property IsRecurring As Boolean
            Get
                Return CBool(Values("IsRecurring"))
            End Get
            Set(value As Boolean)
                Put("IsRecurring", value)
            End Set
        End Property

        Private ReadOnly Property IsRecurringRO As Boolean Implements Microsoft.Office.Interop.Outlook.TaskItem.IsRecurring
            Get
                Return IsRecurring
            End Get
        End Property

        Public Property Ownership As Microsoft.Office.Interop.Outlook.OlTaskOwnership
            Get
                Return CType(Values("Ownership"), Microsoft.Office.Interop.Outlook.OlTaskOwnership)
            End Get
            Set(value As Microsoft.Office.Interop.Outlook.OlTaskOwnership)
                Put("Ownership", value)
            End Set
        End Property

        Private ReadOnly Property OwnershipRO As Microsoft.Office.Interop.Outlook.OlTaskOwnership Implements Microsoft.Office.Interop.Outlook.TaskItem.Ownership
            Get
                Return Ownership
            End Get
        End Property

        Public Property Categories As String Implements Microsoft.Office.Interop.Outlook.TaskItem.Categories
            Get
                Return CStr(Values("Categories"))
            End Get
            Set(value As String)
                Put("Categories", value)
            End Set
        End Property

        Public Property Importance As Microsoft.Office.Interop.Outlook.OlImportance Implements Microsoft.Office.Interop.Outlook.TaskItem.Importance
            Get
                Return CType(Values("Importance"), Microsoft.Office.Interop.Outlook.OlImportance)
            End Get
            Set(value As Microsoft.Office.Interop.Outlook.OlImportance)
                Put("Importance", value)
            End Set
        End Property

        Public Property ReminderSet As Boolean Implements Microsoft.Office.Interop.Outlook.TaskItem.ReminderSet
            Get
                Return CBool(Values("ReminderSet"))
            End Get
            Set(value As Boolean)
                Put("ReminderSet", value)
            End Set
        End Property

        Public Property Body As String Implements Microsoft.Office.Interop.Outlook.TaskItem.Body
            Get
                Return CStr(Values("Body"))
            End Get
            Set(value As String)
                Put("Body", value)
            End Set
        End Property

        ''' <summary>
        ''' Role, Companies and ContactNames are fixed empty and read-only here, while Outlook's
        ''' TaskItem lets each of them be set.
        ''' </summary>
        Public ReadOnly Property Role As String = "" Implements Microsoft.Office.Interop.Outlook.TaskItem.Role
        Public ReadOnly Property Companies As String = "" Implements Microsoft.Office.Interop.Outlook.TaskItem.Companies
        Public ReadOnly Property ContactNames As String = "" Implements Microsoft.Office.Interop.Outlook.TaskItem.ContactNames

        Public ReadOnly Property Attachments As Microsoft.Office.Interop.Outlook.Attachments Implements Microsoft.Office.Interop.Outlook.TaskItem.Attachments
            Get
                ' Each call gives a new empty collection whose Count is always 0, so nothing can
                ' be attached, unlike Outlook.
                Return New OutlookAttachments()
            End Get
        End Property

        Public ReadOnly Property MessageClass As String Implements Microsoft.Office.Interop.Outlook.TaskItem.MessageClass
            Get
                Return "IPM.Task"
            End Get
        End Property

        Public ReadOnly Property Size As Integer Implements Microsoft.Office.Interop.Outlook.TaskItem.Size
            Get
                ' This is an estimate from Subject, Body and the user-property count, not the
                ' item's real size in bytes as Outlook reports it.
                Return 4096 + 2 * (Subject.Length + Body.Length) + 64 * Props.List.Count
            End Get
        End Property

        Public ReadOnly Property UserProperties As Microsoft.Office.Interop.Outlook.UserProperties Implements Microsoft.Office.Interop.Outlook.TaskItem.UserProperties
            Get
                Return Props
            End Get
        End Property

        Public ReadOnly Property Application As Microsoft.Office.Interop.Outlook.Application Implements Microsoft.Office.Interop.Outlook.TaskItem.Application
            Get
                Return App
            End Get
        End Property

        Public Sub Save() Implements Microsoft.Office.Interop.Outlook.TaskItem.Save
            SaveItem()
        End Sub

        Public Sub Delete()
            DeleteItem()
        End Sub

        Public Sub Display(Optional Modal As Object = Nothing) Implements Microsoft.Office.Interop.Outlook._TaskItem.Display
            ' Modal is ignored here, while Outlook shows a modal window when it is True.
            App.OpenInspector(Me)
        End Sub
    End Class

    Public Class OutlookAppointmentItem
        Inherits OutlookItem
        Implements Microsoft.Office.Interop.Outlook.AppointmentItem

        Friend Shared ReadOnly FieldNames As String() = {"Subject", "Start", "End", "AllDayEvent", "Body", "Label", "EntryID", "MessageClass"}
        Private Const LabelSchema As String = "http://schemas.microsoft.com/mapi/id/{00062002-0000-0000-C000-000000000046}/82140003"
        Private ReadOnly m_accessor As New OutlookPropertyAccessor(Me)

        Public Event CustomPropertyChange(Name As String) Implements Microsoft.Office.Interop.Outlook.AppointmentItem.CustomPropertyChange

        Friend Sub New(folder As OutlookFolder)
            MyBase.New(folder, FieldNames, Microsoft.Office.Interop.Outlook.OlObjectClass.olAppointment)
            Dim t = Date.Now
            t = t.Date.AddMinutes(30 * (Math.Floor(t.TimeOfDay.TotalMinutes / 30) + 1))
            Init("Subject", "", "Start", t, "End", t.AddMinutes(30), "AllDayEvent", False, "Body", "")
        End Sub

        ''' <summary>
        ''' This is empty, so appointments in this stub raise no Write event and a save cannot be
        ''' vetoed; Outlook's AppointmentItem raises Write before it saves.
        ''' </summary>
        Protected Overrides Sub OnWrite(ByRef cancel As Boolean)
        End Sub

        ''' <summary>
        ''' This is also empty, so no PropertyChange is raised for built-in appointment fields,
        ''' unlike Outlook.
        ''' </summary>
        Protected Friend Overrides Sub OnPropertyChange(name As String)
        End Sub

        Protected Friend Overrides Sub OnCustomPropertyChange(name As String)
            RaiseEvent CustomPropertyChange(name)
        End Sub

        Public Property Subject As String Implements Microsoft.Office.Interop.Outlook.AppointmentItem.Subject
            Get
                Return CStr(Values("Subject"))
            End Get
            Set(value As String)
                Put("Subject", value)
            End Set
        End Property

        ' Moving Start keeps the duration; an all-day event keeps its whole days from midnight.
        Public Property Start As Date Implements Microsoft.Office.Interop.Outlook.AppointmentItem.Start
            Get
                Return CDate(Values("Start"))
            End Get
            Set(value As Date)
                Dim length = [End] - Start
                If AllDayEvent Then
                    value = value.Date
                    length = TimeSpan.FromDays(Math.Max(1, Math.Round(length.TotalDays)))
                End If
                Put("Start", value)
                Put("End", value + length)
            End Set
        End Property

        Public Property [End] As Date Implements Microsoft.Office.Interop.Outlook.AppointmentItem.End
            Get
                Return CDate(Values("End"))
            End Get
            Set(value As Date)
                Put("End", If(AllDayEvent, value.Date, value))
            End Set
        End Property

        ' Settable here (for the host); Outlook's interface member used by the add-in is read-only.
        Public Property AllDayEvent As Boolean
            Get
                Return CBool(Values("AllDayEvent"))
            End Get
            Set(value As Boolean)
                Put("AllDayEvent", value)
                If value Then
                    Dim s = Start.Date, e = If([End].TimeOfDay = TimeSpan.Zero, [End].Date, [End].Date.AddDays(1))
                    Put("Start", s)
                    Put("End", If(e > s, e, s.AddDays(1)))
                End If
            End Set
        End Property

        Private ReadOnly Property AllDayEventRO As Boolean Implements Microsoft.Office.Interop.Outlook.AppointmentItem.AllDayEvent
            Get
                Return AllDayEvent
            End Get
        End Property

        Public Property Body As String Implements Microsoft.Office.Interop.Outlook.AppointmentItem.Body
            Get
                Return CStr(Values("Body"))
            End Get
            Set(value As String)
                Put("Body", value)
            End Set
        End Property

        ' The colour label the add-in writes through the PropertyAccessor (0 = none).
        Public ReadOnly Property Label As Integer
            Get
                Dim v As Object = Nothing
                Return If(m_accessor.Values.TryGetValue(LabelSchema, v), CInt(v), 0)
            End Get
        End Property

        Public ReadOnly Property Attachments As Microsoft.Office.Interop.Outlook.Attachments Implements Microsoft.Office.Interop.Outlook.AppointmentItem.Attachments
            Get
                Return New OutlookAttachments()
            End Get
        End Property

        Public ReadOnly Property EntryID As String Implements Microsoft.Office.Interop.Outlook.AppointmentItem.EntryID
            Get
                Return ID
            End Get
        End Property

        Public ReadOnly Property MessageClass As String
            Get
                Return "IPM.Appointment"
            End Get
        End Property

        Public ReadOnly Property UserProperties As Microsoft.Office.Interop.Outlook.UserProperties Implements Microsoft.Office.Interop.Outlook.AppointmentItem.UserProperties
            Get
                Return Props
            End Get
        End Property

        Public ReadOnly Property PropertyAccessor As Microsoft.Office.Interop.Outlook.PropertyAccessor Implements Microsoft.Office.Interop.Outlook.AppointmentItem.PropertyAccessor
            Get
                Return m_accessor
            End Get
        End Property

        Public Sub Save() Implements Microsoft.Office.Interop.Outlook.AppointmentItem.Save
            SaveItem()
        End Sub

        Public Sub Delete() Implements Microsoft.Office.Interop.Outlook.AppointmentItem.Delete
            DeleteItem()
        End Sub

        ' Like Outlook: the copy is a new item, saved at once in the same folder.
        Public Function Copy() As Object Implements Microsoft.Office.Interop.Outlook.AppointmentItem.Copy
            Dim c As New OutlookAppointmentItem(Folder)
            For Each kv In Values
                c.Values(kv.Key) = kv.Value
            Next
            For Each u In Props.List
                c.Props.List.Add(New OutlookUserProperty(c, u.Name, u.Type, u.Value))
            Next
            For Each kv In m_accessor.Values
                c.m_accessor.Values(kv.Key) = kv.Value
            Next
            c.Save()
            Return c
        End Function

        Public Sub Close(SaveMode As Microsoft.Office.Interop.Outlook.OlInspectorClose) Implements Microsoft.Office.Interop.Outlook.AppointmentItem.Close
            ' olPromptForSave and olDiscard both just close here, without saving and without
            ' reverting the unsaved values; Outlook asks the user for olPromptForSave and drops
            ' the changes for olDiscard.
            If SaveMode = Microsoft.Office.Interop.Outlook.OlInspectorClose.olSave Then Save()
            Dim insp = App.InspectorFor(Me)
            If insp IsNot Nothing Then App.CloseInspector(insp)
        End Sub
    End Class

    Public Class OutlookUserProperties
        Implements Microsoft.Office.Interop.Outlook.UserProperties
        Private ReadOnly m_item As OutlookItem
        Friend ReadOnly List As New List(Of OutlookUserProperty)

        Friend Sub New(item As OutlookItem)
            m_item = item
        End Sub

        Friend Function Find(name As String) As OutlookUserProperty
            Return List.FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Microsoft.Office.Interop.Outlook.UserProperty Implements Microsoft.Office.Interop.Outlook.UserProperties.Item
            Get
                ' Lookup is by name only; a 1-based number, which Outlook accepts, is turned into
                ' text here and finds nothing.
                Return Find(CStr(Index))
            End Get
        End Property

        ' A folder field of the same name but another type makes Outlook refuse the add.
        Public Function Add(Name As String, Type As Microsoft.Office.Interop.Outlook.OlUserPropertyType, Optional AddToFolderFields As Object = Nothing, Optional DisplayFormat As Object = Nothing) As Microsoft.Office.Interop.Outlook.UserProperty Implements Microsoft.Office.Interop.Outlook.UserProperties.Add
            Dim udf = m_item.Folder.UDFs.Find(Name)
            Dim p = Find(Name)
            If (udf IsNot Nothing AndAlso udf.Type <> Type) OrElse (p IsNot Nothing AndAlso p.Type <> Type) Then
                Throw New Runtime.InteropServices.COMException("The field """ & Name & """ already exists with another type.", E_FAIL)
            End If
            ' When AddToFolderFields is left out, no folder field is added here, but Outlook's
            ' default for it is True, so there an omitted argument does add one.
            If AddToFolderFields IsNot Nothing AndAlso CBool(AddToFolderFields) Then m_item.Folder.UDFs.Add(Name, Type)
            If p Is Nothing Then
                p = New OutlookUserProperty(m_item, Name, Type, DefaultOf(Type))
                List.Add(p)
                m_item.Dirty = True
            End If
            Return p
        End Function
    End Class

    Public Class OutlookUserProperty
        Implements Microsoft.Office.Interop.Outlook.UserProperty
        Private ReadOnly m_item As OutlookItem
        Private m_value As Object

        Friend Sub New(item As OutlookItem, name As String, type As Microsoft.Office.Interop.Outlook.OlUserPropertyType, value As Object)
            m_item = item
            Me.Name = name
            Me.Type = type
            m_value = value
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Type As Microsoft.Office.Interop.Outlook.OlUserPropertyType Implements Microsoft.Office.Interop.Outlook.UserProperty.Type

        ' Stored as the type's .NET value: String, Boolean, Date, Integer (olInteger, olDuration) or Double (olNumber).
        Public Property Value As Object Implements Microsoft.Office.Interop.Outlook.UserProperty.Value
            Get
                Return m_value
            End Get
            Set(value As Object)
                Dim v = If(value Is Nothing, DefaultOf(Type), ConvertTo(value, ClrTypeOf(Type)))
                m_item.Dirty = True
                If Not Equals(v, m_value) Then
                    m_value = v
                    m_item.OnCustomPropertyChange(Name)
                End If
            End Set
        End Property
    End Class

    Public Class OutlookAttachments
        Implements Microsoft.Office.Interop.Outlook.Attachments

        Public ReadOnly Property Count As Integer Implements Microsoft.Office.Interop.Outlook.Attachments.Count
            Get
                Return 0
            End Get
        End Property
    End Class

    Public Class OutlookPropertyAccessor
        Implements Microsoft.Office.Interop.Outlook.PropertyAccessor
        Private ReadOnly m_item As OutlookItem
        Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(item As OutlookItem)
            m_item = item
        End Sub

        Public Sub SetProperty(SchemaName As String, Value As Object) Implements Microsoft.Office.Interop.Outlook.PropertyAccessor.SetProperty
            ' Any schema name and value are stored here without checks, while Outlook rejects
            ' malformed names and read-only properties with an error.
            Values(SchemaName) = Value
            m_item.Dirty = True
        End Sub
    End Class

    ' Value conversions and errors shared by the model.
    Friend Module ModelValues
        Friend ReadOnly NoDate As Date = #1/1/4501#
        Friend Const E_FAIL As Integer = &H80004005
        Friend Const E_INVALIDARG As Integer = &H80070057

        Friend Function NotFound(message As String) As Runtime.InteropServices.COMException
            Return New Runtime.InteropServices.COMException(message, &H8004010F)
        End Function

        Friend Function ClrTypeOf(t As Microsoft.Office.Interop.Outlook.OlUserPropertyType) As Type
            Select Case t
                Case Microsoft.Office.Interop.Outlook.OlUserPropertyType.olYesNo : Return GetType(Boolean)
                Case Microsoft.Office.Interop.Outlook.OlUserPropertyType.olDateTime : Return GetType(Date)
                Case Microsoft.Office.Interop.Outlook.OlUserPropertyType.olInteger, Microsoft.Office.Interop.Outlook.OlUserPropertyType.olDuration : Return GetType(Integer)
                Case Microsoft.Office.Interop.Outlook.OlUserPropertyType.olNumber : Return GetType(Double)
                ' olCurrency and olPercent fall to String here, though Outlook holds them as
                ' numbers.
                Case Else : Return GetType(String)
            End Select
        End Function

        Friend Function DefaultOf(t As Microsoft.Office.Interop.Outlook.OlUserPropertyType) As Object
            Dim c = ClrTypeOf(t)
            If c Is GetType(String) Then Return ""
            If c Is GetType(Date) Then Return NoDate
            Return Activator.CreateInstance(c)
        End Function

        Friend Function ParseDate(s As String) As Date
            Dim d As Date
            If Date.TryParseExact(s, {"yyyy-MM-ddTHH:mm", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d
            Return Date.Parse(s, Globalization.CultureInfo.InvariantCulture)
        End Function

        ' A value (a String from the host or a form control, or any other value) as the given type.
        Friend Function ConvertTo(value As Object, t As Type) As Object
            Dim s = TryCast(value, String)
            If t.IsEnum Then Return If(s IsNot Nothing, [Enum].Parse(t, s, True), [Enum].ToObject(t, value))
            If t Is GetType(Date) AndAlso s IsNot Nothing Then Return ParseDate(s)
            If t Is GetType(Integer) AndAlso s Is Nothing Then Return CInt(value)
            Return Convert.ChangeType(value, t, Globalization.CultureInfo.InvariantCulture)
        End Function

        ' A String as the value it spells: True/False, an integer, a number, a date, else the text.
        Friend Function Loose(s As String) As Object
            Dim b As Boolean, i As Integer, d As Double
            If Boolean.TryParse(s, b) Then Return b
            If Integer.TryParse(s, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, i) Then Return i
            If Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return d
            Try
                Return ParseDate(s)
            Catch ex As FormatException
                Return s
            End Try
        End Function

        Friend Function GuessType(value As Object) As Microsoft.Office.Interop.Outlook.OlUserPropertyType
            If TypeOf value Is Boolean Then Return Microsoft.Office.Interop.Outlook.OlUserPropertyType.olYesNo
            If TypeOf value Is Date Then Return Microsoft.Office.Interop.Outlook.OlUserPropertyType.olDateTime
            If TypeOf value Is Integer OrElse TypeOf value Is Short OrElse TypeOf value Is Long Then Return Microsoft.Office.Interop.Outlook.OlUserPropertyType.olInteger
            If TypeOf value Is Double OrElse TypeOf value Is Single OrElse TypeOf value Is Decimal Then Return Microsoft.Office.Interop.Outlook.OlUserPropertyType.olNumber
            Return Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText
        End Function

        Friend Function Show(value As Object) As String
            If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-ddTHH:mm", Globalization.CultureInfo.InvariantCulture)
            Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        End Function
    End Module

End Namespace
