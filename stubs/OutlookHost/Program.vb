' Stand-in for Outlook itself: runs a script of a user's actions against the add-in (OutlookHost.exe SCRIPT, or - for standard input).
Public Module Program

    <STAThread>
    Public Function Main(ByVal args As String()) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("usage: OutlookHost.exe SCRIPT|-")
            Return 2
        End If
        Dim lines As IEnumerable(Of String)
        If args(0) = "-" Then
            lines = Console.In.ReadToEnd().Split({vbLf}, StringSplitOptions.None)
        Else
            lines = IO.File.ReadAllLines(args(0))
        End If
        Dim runner As New ScriptRunner(Console.Out)
        runner.Run(lines)
        Console.Out.Flush()
        Return 0
    End Function

End Module
