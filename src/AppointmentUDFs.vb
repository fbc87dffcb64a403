' String keys for custom appointment fields: the Talneno-created marker, project, end, source task
' entry ID and pinned flag.
Option Strict On
Option Explicit On

Public Module AppointmentUDFs
    Public Const UDFCreatedByTalneno As String = "@CreatedByTalneno"
    Public Const UDFAppProject As String = "Project"                  'Udf used to identify the project
    Public Const UDFAppActEnd As String = "@End"
    Public Const UDFTaskEntryID As String = "@TaskEntryID"
    Public Const UDFpinned As String = "@Pinned"
End Module
