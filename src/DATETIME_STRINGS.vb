''' <summary>
''' Splits one semicolon-separated constant into eleven parts and assigns them in order to public
''' fields: short unit labels, singular phrases and a null-date marker. The module's constructor
''' runs this before the fields are first used. Field order must match token order, so adding or
''' removing a token shifts every later field.
''' </summary>
Public Module DATETIME_STRINGS
    Private Const m_dateStrings As String = "m;h;m;h;d;w;1 m;1 h;1 d;1 w;[Null Date]"

    Public m_m As String
    Public m_h As String
    Public m_mins As String
    Public m_hrs As String
    Public m_days As String
    Public m_weeks As String
    Public m_1min As String
    Public m_1hr As String
    Public m_1day As String
    Public m_1week As String
    Public m_nullDate As String

    Sub New()
        init_DATETIME_STRINGS()
    End Sub

    Private Sub init_DATETIME_STRINGS()
        Dim strs() As String = m_dateStrings.Split(";")

        m_m = strs(0)
        m_h = strs(1)
        m_mins = strs(2)
        m_hrs = strs(3)
        m_days = strs(4)
        m_weeks = strs(5)
        m_1min = strs(6)
        m_1hr = strs(7)
        m_1day = strs(8)
        m_1week = strs(9)
        m_nullDate = strs(10)
    End Sub

End Module
