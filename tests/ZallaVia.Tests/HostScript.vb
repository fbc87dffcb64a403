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
