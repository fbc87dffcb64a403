Public Module MiscConstants
    ''' <summary>
    ''' Starts with the same text as AddIn2007ProgID, followed by "." and the region name, so the
    ''' two values should be changed together.
    ''' </summary>
    Public Const TaskFormRegionInternalName As String = "Talneno AddIn 2007.Talneno Form Region"
    Public Const AddIn2007ProgID As String = "Talneno AddIn 2007"
    Public Const AddIn2010ProgID As String = "Talneno AddIn 2010"
    Public Const AlertTitle As String = "Talneno Outlook Add-In"
    Public Const NOSTRING As String = "!%&#"            ' Random string that you hopefully would never use to start a string that you want listed in an Exchange dropdown

    ' For variables to hold dates that should be considered invalid
    ' For example, no desired start date specified can be construed to mean use the project start date or today's date (whichever is later) by the scheduling algorithm
    ' Or if a user attempts to specify an alarm date, but no time, they could be construed to mean that they want 9am on that date for the time.
    Public Const InvalidDateValue As Date = #1/1/4501 12:00:00 AM#

    Public Const startEndTokenSep As String = "-"
    Public Const pinnedPrefix As String = "^"
End Module
