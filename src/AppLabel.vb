Option Strict On
Option Explicit On

Imports Microsoft.Office.Interop

Module AppLabelProperty
    Private Const MAPI_NAMED_APP_PROP As String = "00062002-0000-0000-C000-000000000046" 'GUID for named Outlook app properties in MAPI
    Private Const MAPI_APP_LABEL As String = "8214"     'PropID for Appointment Category in MAPI
    Private Const MAPI_PT_LONG_TYPE As String = "0003"  'Data type of Appointment Category id as defined by MAPI
    Private Const PROPERTY_ID_SCHEMA_ROOT As String = "http://schemas.microsoft.com/mapi/id/{"     'cf. in Outlook object model, property accessor

    ''' <summary>
    ''' Returns the property-accessor name for a MAPI named property, with ID and type joined
    ''' without a separator. Example: ID "8214" and type "0003" give
    ''' ".../{00062002-0000-0000-C000-000000000046}/82140003".
    ''' </summary>
    Private Function PropertyIdSchema(ByVal GUID As String, ByVal propID As String, ByVal propType As String) As String
        'returns as string in the form "http://schemas.microsoft.com/mapi/id/{GUID}/propID propType"
        Return PROPERTY_ID_SCHEMA_ROOT & GUID & "}/" & propID & propType
    End Function

    ''' <summary>
    ''' Callers must pass 0..10. A failed check only shows a message box, so the value is still
    ''' written.
    ''' </summary>
    Public Sub SetAppLabel(ByVal app As Outlook.AppointmentItem, ByVal label As Integer)
        Assert.AssertTrue(label >= 0 And label <= 10, Assert.AssertIDs.ASSERT_726)
        ' The label is written as the named property typed by MAPI_PT_LONG_TYPE, so it must stay
        ' an Integer.
        Dim objPA As Outlook.PropertyAccessor = app.PropertyAccessor
        objPA.SetProperty( _
            PropertyIdSchema(MAPI_NAMED_APP_PROP, MAPI_APP_LABEL, MAPI_PT_LONG_TYPE), label)
    End Sub

End Module

''' <summary>
''' Parses the LabelMap setting once, when the object is built. GetLabel returns the label of the
''' first entry that matches, so the order of the setting decides precedence.
''' </summary>
Public Class AppLabel
    'Definitive representation of XML setting LabelMap:
    'A comma separated list of pairs: <task attribute or [Cat]/[Hours]/[Proj] prefixed name>, <Label#>
    'eg
    '"<Not Started Tasks>", 5, "<Completed Tasks>", 2, "<Low Priority>", 4, "<Milestones>", 3, "[Cat] <Outlook Category>", 3, ...

    'NOTE::LabelMap does not necessarily contain every task attribute.
    Private m_taskAtts() As String
    ''' <summary>
    ''' The prefixes are compared with CompareMethod.Text, so they still match the lowercased names
    ''' held in m_catMap.
    ''' </summary>
    Private m_catPrefix As String = "[Cat] "      'trailing space separates the prefix from the category name
    Private m_hrsPrefix As String = "[Hours] "    'trailing space separates the prefix from the working hours name
    Private m_projPrefix As String = "[Proj] "    'trailing space separates the prefix from the project name
    ''' <summary>
    ''' m_catMap and m_labelMap are parallel arrays of equal length: index i holds one name/label
    ''' pair. A pair whose label does not parse keeps Nothing and 0.
    ''' </summary>
    Private m_catMap() As String                'these arrays hold the matching pairs of category and label
    Private m_labelMap() As Integer             'Labels can be zero -> ten
    Private m_outputCalStoreID As String

    ''' <summary>
    ''' True when the setting gave no fields (array Nothing) or a single field (array of length 0).
    ''' </summary>
    Public Function IsEmpty() As Boolean
        Return (m_labelMap Is Nothing OrElse m_labelMap.Length = 0)
    End Function
    Public Function IsNotEmpty() As Boolean
        Return Not IsEmpty()
    End Function

    Public Sub New()
        ' Lowercased to match the names stored by ParseLabelMap. GetLabel relies on this order,
        ' indexes 0 to 5.
        m_taskAtts = ("<Not Started Tasks>;<Completed Tasks>;<Low Priority>;<Normal Priority>;<High Priority>;<Milestones>").ToLower.Split(";"c)
        ParseLabelMap(TalnenoSetting.LabelMap)
    End Sub

    Private Function StandardEditionLabelMap(ByVal strLabelMap As String) As String
        'The 'Talneno' free version supports only two mappings: NOT STARTED TASKS and COMPLETED TASKS
        Dim NstartLabel As Integer = 0
        'Define the fixed array that follows:
        ' <task Attribute Name>, <Label#>, <task Attribute Name>, <Label#>
        Dim thisMap As String = """<Not Started Tasks>"",<ns>,""<Completed Tasks>"",<co>" 'Fixed label map template
        Dim csv As String() = StringLib.CSVparse(strLabelMap, ","c)
        If csv IsNot Nothing AndAlso csv.Length >= 2 Then
            If Integer.TryParse(csv(1), NstartLabel) Then 'Outlook not started label
                Assert.AssertTrue(NstartLabel >= LabelConstants.MIN_LABEL And NstartLabel <= LabelConstants.MAX_LABEL, Assert.AssertIDs.ASSERT_727)
                If NstartLabel < LabelConstants.MIN_LABEL Or NstartLabel > LabelConstants.MAX_LABEL Then NstartLabel = LabelConstants.MIN_LABEL
            End If
        End If
        Return thisMap.Replace("<ns>", NstartLabel.ToString).Replace("<co>", NstartLabel.ToString)
    End Function

    ''' <summary>
    ''' An odd field count is asserted and the last field dropped. Example: 5 fields give 4, so two
    ''' pairs at indexes 0..1. One field gives 0, so ReDim to -1 leaves empty arrays.
    ''' </summary>
    Private Sub ParseLabelMap(ByVal strLabelMap As String)
        'Definitive representation of XML setting LabelMap is described in the variable above.
        Dim fieldCount As Integer = 0
        Dim csv As String() = StringLib.CSVparse(strLabelMap, ","c)
        If csv IsNot Nothing Then fieldCount = csv.Length
        If fieldCount > 0 Then
            Assert.AssertTrue(GlobalFuncs.IsEven(fieldCount), Assert.AssertIDs.ASSERT_721)
            If GlobalFuncs.IsOdd(fieldCount) Then fieldCount = fieldCount - 1

            ReDim m_catMap(fieldCount \ 2 - 1)
            ReDim m_labelMap(fieldCount \ 2 - 1)
            'Parse the 'label map' string into the arrays above
            For i As Integer = 0 To fieldCount - 2 Step 2
                Dim col As Integer
                If Integer.TryParse(csv(i + 1), col) Then    'Outlook category
                    ' An out-of-range label is still stored after the message.
                    Assert.AssertTrue(col >= LabelConstants.MIN_LABEL And col <= LabelConstants.MAX_LABEL, Assert.AssertIDs.ASSERT_723)
                    Dim label As String = csv(i).ToLower()  'Talneno label or task attribute
                    m_catMap(i \ 2) = label
                    m_labelMap(i \ 2) = col
                End If 'end if integer
            Next 'end for i

        End If 'end if fieldCount
    End Sub

    ''' <summary>
    ''' Returns -1 when there is no map or the map is empty, because the loop never runs. Returns 0
    ''' when no entry matches.
    ''' </summary>
    Public Function GetLabel(ByVal taskProps As TalnenoTask, ByVal CTEcomplete As Boolean) As Integer
        'This is the GetLabel() function that is invoked for an initialised task.
        Dim result As Integer = -1
        If m_labelMap IsNot Nothing Then
            Dim totmap As Integer = m_labelMap.Length
            Dim task As Outlook.TaskItem = taskProps.Task
            ' The appended separator lets the last category be found as name plus separator, the
            ' same as the others.
            Dim allCats As String = OutlookLib.GetTaskCategories(task).ToLower + RegionalSettings.g_listSep
            'Loop through the map and return the label of the first entry that matches the task
            For i As Integer = 0 To totmap - 1
                Dim label As String = m_catMap(i)             'the Talneno 'atttribute' or Outlook category name
                result = m_labelMap(i)                    'The task properties are matched, this colour is set
                ' Category names are matched on lowercased text. Hours and project are compared
                ' case-insensitively. "<Not Started Tasks>" matches any task for which CTEcomplete
                ' is False.
                If (StrComp(Left(label, m_catPrefix.Length), m_catPrefix, CompareMethod.Text) = 0 AndAlso allCats.IndexOf(label.Substring(m_catPrefix.Length) + RegionalSettings.g_listSep) >= 0) OrElse _
                        (StrComp(Left(label, m_hrsPrefix.Length), m_hrsPrefix, CompareMethod.Text) = 0 AndAlso StrComp(taskProps.WorkingHours, label.Substring(m_hrsPrefix.Length), CompareMethod.Text) = 0) OrElse _
                        (StrComp(Left(label, m_projPrefix.Length), m_projPrefix, CompareMethod.Text) = 0 AndAlso StrComp(taskProps.TaskProject, label.Substring(m_projPrefix.Length), CompareMethod.Text) = 0) OrElse _
                        (label = m_taskAtts(0) AndAlso Not CTEcomplete) OrElse (label = m_taskAtts(1) AndAlso CTEcomplete) OrElse _
                        (label = m_taskAtts(2) AndAlso task.Importance = Outlook.OlImportance.olImportanceLow) OrElse (label = m_taskAtts(3) AndAlso task.Importance = Outlook.OlImportance.olImportanceNormal) OrElse (label = m_taskAtts(4) AndAlso task.Importance = Outlook.OlImportance.olImportanceHigh) OrElse _
                        (label = m_taskAtts(5) AndAlso OutlookLib.IsMilestone(task)) Then Exit For
                result = 0                                  'Default colour:None is returned if the match doesn't succeed
            Next
            Assert.AssertTrue(result >= LabelConstants.MIN_LABEL And result <= LabelConstants.MAX_LABEL, Assert.AssertIDs.ASSERT_724)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Only the two completion entries can match; every other entry is skipped. The -1 and 0
    ''' results follow the other overload.
    ''' </summary>
    Public Function GetLabel(ByVal CTEcomplete As Boolean) As Integer
        'Get the label for the task attributes 'not started tasks' and 'completed tasks' only.
        'The user may reset the label map and label value for these attributes.
        Dim result As Integer = -1
        If m_labelMap IsNot Nothing Then
            Dim totmap As Integer = m_labelMap.Length
            'Match the completion state of the task to the label map
            For i As Integer = 0 To totmap - 1
                Dim label As String = m_catMap(i)             'the Talneno 'atttribute' or Outlook category name
                result = m_labelMap(i)               'The task properties are matched, this colour is set
                If (label = m_taskAtts(0) AndAlso Not CTEcomplete) OrElse (label = m_taskAtts(1) AndAlso CTEcomplete) Then Exit For
                result = 0                                  '0 = Null label::None
            Next
            Assert.AssertTrue(result >= LabelConstants.MIN_LABEL And result <= LabelConstants.MAX_LABEL, Assert.AssertIDs.ASSERT_725)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns False and writes nothing when GetLabel gives -1. A label of 0 is written, which sets
    ''' the colour to none.
    ''' </summary>
    Public Function SetAppLabel(ByVal taskProps As TalnenoTask, ByVal app As Outlook.AppointmentItem, ByVal CTEcomplete As Boolean) As Boolean
        'This is used to set an Appointment label.
        'This 'set' function simply retrieves the Label to be set and maps it into the Appointment calendar.
        SetAppLabel = False
        Dim setLabel As Integer
        ' A task that is not initialised can only take the not-started or completed labels.
        If taskProps.IsInitialised Then
            setLabel = GetLabel(taskProps, CTEcomplete)                      'Label retrieved from a TaskProperties
        Else
            setLabel = GetLabel(CTEcomplete)       'Label retrieved from a TaskItem, specifically 'notstarted'/'completed' tasks
        End If
        If setLabel >= 0 Then
            SetAppLabel = True
            AppLabelProperty.SetAppLabel(app, setLabel)                      'Set Appointment label.
        End If
    End Function

End Class
