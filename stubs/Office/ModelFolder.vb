' Stands in for Outlook's object model: folders, their Items collections, filters, tables and folder fields.
Namespace OutlookStub

    Public Class OutlookFolder
        Implements Microsoft.Office.Interop.Outlook.Folder
        Friend ReadOnly Owner As OutlookStore
        Friend ReadOnly Saved As New List(Of OutlookItem)
        Friend ReadOnly UDFs As New OutlookUserDefinedProperties
        Private ReadOnly m_views As New List(Of WeakReference)

        Friend Sub New(store As OutlookStore, name As String, itemType As Microsoft.Office.Interop.Outlook.OlItemType)
            Owner = store
            Me.Name = name
            DefaultItemType = itemType
            EntryID = store.NewID()
        End Sub

        Public ReadOnly Property Name As String Implements Microsoft.Office.Interop.Outlook.MAPIFolder.Name
        Public ReadOnly Property EntryID As String Implements Microsoft.Office.Interop.Outlook.MAPIFolder.EntryID
        Public ReadOnly Property DefaultItemType As Microsoft.Office.Interop.Outlook.OlItemType Implements Microsoft.Office.Interop.Outlook.MAPIFolder.DefaultItemType

        Public ReadOnly Property StoreID As String Implements Microsoft.Office.Interop.Outlook.MAPIFolder.StoreID
            Get
                Return Owner.StoreID
            End Get
        End Property

        Public ReadOnly Property Store As Microsoft.Office.Interop.Outlook.Store Implements Microsoft.Office.Interop.Outlook.MAPIFolder.Store
            Get
                Return Owner
            End Get
        End Property

        Public ReadOnly Property UserDefinedProperties As Microsoft.Office.Interop.Outlook.UserDefinedProperties Implements Microsoft.Office.Interop.Outlook.MAPIFolder.UserDefinedProperties
            Get
                Return UDFs
            End Get
        End Property

        ' A new collection each time, as in Outlook; those still referenced get ItemAdd / ItemChange.
        Public ReadOnly Property Items As Microsoft.Office.Interop.Outlook.Items Implements Microsoft.Office.Interop.Outlook.MAPIFolder.Items
            Get
                Dim it As New OutlookItems(Me, Nothing)
                m_views.RemoveAll(Function(w) Not w.IsAlive)
                m_views.Add(New WeakReference(it))
                Return it
            End Get
        End Property

        ''' <summary>
        ''' Filter and TableContents are ignored, so every saved item of the folder becomes a row;
        ''' Outlook's GetTable keeps only the rows that match the filter.
        ''' </summary>
        Public Function GetTable(Optional Filter As Object = Nothing, Optional TableContents As Object = Nothing) As Microsoft.Office.Interop.Outlook.Table Implements Microsoft.Office.Interop.Outlook.MAPIFolder.GetTable
            Return New OutlookTable(Saved)
        End Function

        Public Function Contents() As List(Of Object)
            Return New List(Of Object)(Saved)
        End Function

        Friend Function NewItem() As OutlookItem
            ' Only appointment folders make appointments here, and every other folder makes a
            ' task, while Outlook makes the folder's own default kind of item, such as mail,
            ' contact or note.
            If DefaultItemType = Microsoft.Office.Interop.Outlook.OlItemType.olAppointmentItem Then Return New OutlookAppointmentItem(Me)
            Return New OutlookTaskItem(Me)
        End Function

        ' Built-in for the folder's item type, a folder field, or a property some item in it has.
        Friend Function Defines(field As String) As Boolean
            Dim builtIns As IEnumerable(Of String)
            Select Case DefaultItemType
                Case Microsoft.Office.Interop.Outlook.OlItemType.olTaskItem : builtIns = OutlookTaskItem.FieldNames
                Case Microsoft.Office.Interop.Outlook.OlItemType.olAppointmentItem : builtIns = OutlookAppointmentItem.FieldNames
                Case Else : builtIns = OutlookTaskItem.FieldNames.Union(OutlookAppointmentItem.FieldNames)
            End Select
            Return builtIns.Contains(field, StringComparer.OrdinalIgnoreCase) OrElse UDFs.Find(field) IsNot Nothing OrElse
                Saved.Any(Function(i) i.Props.Find(field) IsNot Nothing)
        End Function

        Friend Sub AddItem(item As OutlookItem)
            If item.ID = "" Then item.ID = Owner.NewID()
            Owner.ByID(item.ID) = item
            item.Folder = Me
            Saved.Add(item)
            For Each it In LiveViews()
                it.RaiseAdd(item)
            Next
        End Sub

        Friend Sub RaiseChange(item As OutlookItem)
            For Each it In LiveViews()
                it.RaiseChange(item)
            Next
        End Sub

        Private Function LiveViews() As List(Of OutlookItems)
            Return m_views.Select(Function(w) TryCast(w.Target, OutlookItems)).Where(Function(it) it IsNot Nothing).ToList()
        End Function
    End Class

    Public Class OutlookItems
        Implements Microsoft.Office.Interop.Outlook.Items
        Private ReadOnly m_folder As OutlookFolder
        Private ReadOnly m_fixed As List(Of OutlookItem)
        Private m_sortKey As String
        Private m_descending As Boolean
        Private m_found As List(Of OutlookItem)
        Private m_next As Integer

        Public Event ItemAdd(Item As Object) Implements Microsoft.Office.Interop.Outlook.Items.ItemAdd
        Public Event ItemChange(Item As Object) Implements Microsoft.Office.Interop.Outlook.Items.ItemChange

        ' fixed: a Restrict result; Nothing: the folder's own (live) contents.
        Friend Sub New(folder As OutlookFolder, fixed As List(Of OutlookItem))
            m_folder = folder
            m_fixed = fixed
        End Sub

        Friend Sub RaiseAdd(item As OutlookItem)
            RaiseEvent ItemAdd(item)
        End Sub

        Friend Sub RaiseChange(item As OutlookItem)
            RaiseEvent ItemChange(item)
        End Sub

        Private Function List() As List(Of OutlookItem)
            Dim l = If(m_fixed, m_folder.Saved)
            If m_sortKey Is Nothing Then Return New List(Of OutlookItem)(l)
            Dim key As Func(Of OutlookItem, Object) = Function(i) i.GetField(m_sortKey)
            Return If(m_descending, l.OrderByDescending(key), l.OrderBy(key)).ToList()
        End Function

        Public Function Find(Filter As String) As Object Implements Microsoft.Office.Interop.Outlook.Items.Find
            Dim f As New ItemFilter(m_folder, Filter)
            m_found = List().Where(AddressOf f.Matches).ToList()
            m_next = 0
            Return FindNext()
        End Function

        Public Function FindNext() As Object Implements Microsoft.Office.Interop.Outlook.Items.FindNext
            If m_found Is Nothing OrElse m_next >= m_found.Count Then Return Nothing
            m_next += 1
            Return m_found(m_next - 1)
        End Function

        Public Function Restrict(Filter As String) As Microsoft.Office.Interop.Outlook.Items Implements Microsoft.Office.Interop.Outlook.Items.Restrict
            Dim f As New ItemFilter(m_folder, Filter)
            Return New OutlookItems(m_folder, List().Where(AddressOf f.Matches).ToList())
        End Function

        Public Sub Sort([Property] As String, Optional Descending As Object = Nothing) Implements Microsoft.Office.Interop.Outlook.Items.Sort
            Dim key = [Property].Trim("["c, "]"c)
            If Not m_folder.Defines(key) Then Throw New Runtime.InteropServices.COMException("Cannot sort by the property """ & key & """.", E_INVALIDARG)
            m_sortKey = key
            m_descending = Descending IsNot Nothing AndAlso CBool(Descending)
        End Sub

        Public ReadOnly Property Count As Integer Implements Microsoft.Office.Interop.Outlook.Items.Count
            Get
                Return If(m_fixed, m_folder.Saved).Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Object Implements Microsoft.Office.Interop.Outlook.Items.Item
            Get
                Dim l = List()
                Dim i = CInt(Index)
                If i < 1 OrElse i > l.Count Then Throw New Runtime.InteropServices.COMException("Array index out of bounds.", E_INVALIDARG)
                Return l(i - 1)
            End Get
        End Property

        ' An unsaved item of the folder's type; it joins the folder when saved.
        Public Function Add(Optional Type As Object = Nothing) As Object Implements Microsoft.Office.Interop.Outlook.Items.Add
            ' The Type argument is ignored, unlike Outlook, where it chooses the kind of item to
            ' create.
            Return m_folder.NewItem()
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List().GetEnumerator()
        End Function
    End Class

    ' The filter forms the add-in uses: [Field] op value, joined by And; value "text", a number or True/False.
    Friend Class ItemFilter
        Private ReadOnly m_terms As New List(Of String())
        Private Const Term As String = "\[(?<f>[^\]]+)\]\s*(?<o><>|>=|<=|=|>|<)\s*(?<v>""(?:[^""]|"""")*""|[^\s""]+)"

        Friend Sub New(folder As OutlookFolder, filter As String)
            ' Filters with Or, Not, parentheses or the @SQL= (DASL) form do not match this pattern
            ' and throw here, though Outlook accepts them.
            Dim m = Text.RegularExpressions.Regex.Match(filter, "^\s*" & Term & "(?:\s+And\s+" & Term & ")*\s*$", Text.RegularExpressions.RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New Runtime.InteropServices.COMException("Cannot parse condition. Error at """ & filter & """.", E_INVALIDARG)
            For i = 0 To m.Groups("f").Captures.Count - 1
                Dim f = m.Groups("f").Captures(i).Value, v = m.Groups("v").Captures(i).Value
                If Not folder.Defines(f) Then Throw New Runtime.InteropServices.COMException("The property """ & f & """ in the condition is not valid.", E_INVALIDARG)
                If v.StartsWith("""") Then v = v.Substring(1, v.Length - 2).Replace("""""", """")
                m_terms.Add({f, m.Groups("o").Captures(i).Value, v})
            Next
        End Sub

        Friend Function Matches(item As OutlookItem) As Boolean
            Return m_terms.All(Function(t) Test(item.GetField(t(0)), t(1), t(2)))
        End Function

        Private Shared Function Test(value As Object, op As String, literal As String) As Boolean
            If value Is Nothing Then Return False
            Dim c As Integer
            Try
                If TypeOf value Is String Then
                    c = String.Compare(CStr(value), literal, StringComparison.OrdinalIgnoreCase)
                ElseIf TypeOf value Is Boolean Then
                    c = CBool(value).CompareTo(CBool(literal))
                ElseIf TypeOf value Is Date Then
                    c = CDate(value).CompareTo(ParseDate(literal))
                Else
                    c = Convert.ToDouble(value).CompareTo(Double.Parse(literal, Globalization.CultureInfo.InvariantCulture))
                End If
            Catch ex As FormatException
                Return False
            Catch ex As InvalidCastException
                Return False
            End Try
            Select Case op
                Case "=" : Return c = 0
                Case "<>" : Return c <> 0
                Case ">=" : Return c >= 0
                Case "<=" : Return c <= 0
                Case ">" : Return c > 0
                Case Else : Return c < 0
            End Select
        End Function
    End Class

    Public Class OutlookTable
        Implements Microsoft.Office.Interop.Outlook.Table
        Private ReadOnly m_rows As List(Of OutlookItem)
        Private ReadOnly m_columns As New OutlookColumns
        Private m_next As Integer

        Friend Sub New(items As List(Of OutlookItem))
            m_rows = New List(Of OutlookItem)(items)
        End Sub

        Public ReadOnly Property Columns As Microsoft.Office.Interop.Outlook.Columns Implements Microsoft.Office.Interop.Outlook.Table.Columns
            Get
                Return m_columns
            End Get
        End Property

        Public ReadOnly Property EndOfTable As Boolean Implements Microsoft.Office.Interop.Outlook.Table.EndOfTable
            Get
                Return m_next >= m_rows.Count
            End Get
        End Property

        Public Function GetNextRow() As Microsoft.Office.Interop.Outlook.Row Implements Microsoft.Office.Interop.Outlook.Table.GetNextRow
            If EndOfTable Then Return Nothing
            Dim item = m_rows(m_next)
            m_next += 1
            Return New OutlookRow(m_columns.Names.Select(Function(n) item.GetField(n)).ToArray())
        End Function
    End Class

    Public Class OutlookColumns
        Implements Microsoft.Office.Interop.Outlook.Columns
        ''' <summary>
        ''' Outlook's default table columns also include CreationTime and LastModificationTime,
        ''' which this stub leaves out.
        ''' </summary>
        Friend ReadOnly Names As New List(Of String) From {"EntryID", "Subject", "MessageClass"}

        Public Sub RemoveAll() Implements Microsoft.Office.Interop.Outlook.Columns.RemoveAll
            Names.Clear()
        End Sub

        Public Function Add(Name As String) As Object Implements Microsoft.Office.Interop.Outlook.Columns.Add
            ' Any name is accepted here, and a field that no item has gives Nothing in every row;
            ' Outlook rejects properties a table cannot hold, such as Body.
            Names.Add(Name)
            Return Name
        End Function
    End Class

    Public Class OutlookRow
        Implements Microsoft.Office.Interop.Outlook.Row
        Private ReadOnly m_values As Object()

        Friend Sub New(values As Object())
            m_values = values
        End Sub

        Public Function GetValues() As Object Implements Microsoft.Office.Interop.Outlook.Row.GetValues
            Return m_values
        End Function
    End Class

    Public Class OutlookUserDefinedProperties
        Implements Microsoft.Office.Interop.Outlook.UserDefinedProperties
        Private ReadOnly m_list As New List(Of OutlookUserDefinedProperty)

        Friend Function Find(name As String) As OutlookUserDefinedProperty
            Return m_list.FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Microsoft.Office.Interop.Outlook.UserDefinedProperty Implements Microsoft.Office.Interop.Outlook.UserDefinedProperties.Item
            Get
                ' Only names work as the index here; Outlook also accepts a 1-based number, which
                ' this stub looks up as a name and so finds nothing.
                Return Find(CStr(Index))
            End Get
        End Property

        ' Re-adding a name is a no-op; Outlook refuses it only with another type.
        Public Function Add(Name As String, Type As Microsoft.Office.Interop.Outlook.OlUserPropertyType, Optional DisplayFormat As Object = Nothing, Optional Formula As Object = Nothing) As Microsoft.Office.Interop.Outlook.UserDefinedProperty Implements Microsoft.Office.Interop.Outlook.UserDefinedProperties.Add
            Dim p = Find(Name)
            If p Is Nothing Then
                p = New OutlookUserDefinedProperty(Name, Type)
                m_list.Add(p)
            ElseIf p.Type <> Type Then
                Throw New Runtime.InteropServices.COMException("The field """ & Name & """ already exists with another type.", E_FAIL)
            End If
            Return p
        End Function
    End Class

    Public Class OutlookUserDefinedProperty
        Implements Microsoft.Office.Interop.Outlook.UserDefinedProperty

        Friend Sub New(name As String, type As Microsoft.Office.Interop.Outlook.OlUserPropertyType)
            Me.Name = name
            Me.Type = type
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Type As Microsoft.Office.Interop.Outlook.OlUserPropertyType
    End Class

End Namespace
