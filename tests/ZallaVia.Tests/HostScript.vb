Imports System.Diagnostics

' Host runs share no registry (each has its own HOME), but the tests that start WinForms dialogs in-process do not run in parallel.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the add-in's start, the host (OutlookHost.exe), on a script in a child process with a
''' registry of its own, and returns what it printed; what hh.exe and Talneno.exe were asked goes
''' to StubLog.
''' </summary>
Public Class HostScript
    Public ReadOnly Property Output As String
    Public ReadOnly Property StubLog As String = ""

    Public Sub New(ByVal script As String)
        Dim home = IO.Path.Combine(IO.Path.GetTempPath(), "talneno-test-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(home)
        Dim logPath = IO.Path.Combine(home, "stubs.log")
        Dim hostExe = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OutlookHost.exe")
        Dim psi As New ProcessStartInfo("mono", """" & hostExe & """ -") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("HOME") = home
        psi.EnvironmentVariables("STUB_LOG") = logPath
        Using p = Process.Start(psi)
            p.StandardInput.Write(script)
            p.StandardInput.Close()
            Output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
        End Using
        If IO.File.Exists(logPath) Then StubLog = IO.File.ReadAllText(logPath)
        IO.Directory.Delete(home, True)
    End Sub
End Class

' Runs host scripts and picks out what one command printed.
Friend Module HostRun

    Function Run(ParamArray lines As String()) As HostScript
        Return New HostScript(String.Join(vbLf, lines) & vbLf & "quit" & vbLf)
    End Function

    ' The lines printed by the nth command echoed exactly as command (without the echo).
    Function Printed(ByVal run As HostScript, ByVal command As String, Optional ByVal nth As Integer = 1) As String()
        Dim parts = (vbLf & run.Output.Replace(vbCr, "")).Split({vbLf & "> "}, StringSplitOptions.None)
        Dim hits = parts.Where(Function(p) p.Split(CChar(vbLf))(0) = command).ToList()
        Xunit.Assert.True(hits.Count >= nth, "no " & nth & ". '" & command & "' in:" & vbLf & run.Output)
        Return hits(nth - 1).Split(CChar(vbLf)).Skip(1).ToArray()
    End Function

End Module

' Script lines for tasks and the CTEs the scheduler writes for them.
Friend Module CteScript

    ' A task linked to its CTEs as the scheduler leaves it (@TaskEntryID = its EntryID, CTEs as appointments).
    Function LinkedTask(ByVal name As String, ByVal totalWork As Integer) As String
        Return "task " & name & " TotalWork=" & totalWork & vbLf & "set " & name & " @TaskEntryID={" & name & "} @CTEs=1" & vbLf & "save " & name
    End Function

    ' A timed CTE of task in the output calendar, snapped to start..end.
    Function Cte(ByVal name As String, ByVal task As String, ByVal start As String, ByVal [end] As String,
                 Optional ByVal completed As Boolean = False, Optional ByVal actualStart As String = Nothing) As String
        Dim minutes = CInt((Date.Parse([end]) - Date.Parse(start)).TotalMinutes)
        Return $"appointment {name} Start={start} End={[end]} @TaskEntryID={{{task}}} @TaskStoreID={{store}} @Start={If(actualStart, start)} @End={[end]} " &
               $"@SnapStart={start} @SnapEnd={[end]} Completed={completed} @Completed={completed} Work={minutes} @CreatedByTalneno=0 @Pinned=False"
    End Function

End Module
