' Stand-in for Outlook's user: plays the script commands (README, "Start") on the Outlook stand-in and the loaded add-in.
''' <summary>
''' Makes the store and one explorer on Tasks, registers the scheduler's App Paths entry, then runs
''' commands one a line, echoing each ("> cmd") and printing dialogs, show/list/call results and
''' errors ("[error] ..."). Run it on an STA thread; the add-in can be started once per process.
''' </summary>
Public Class ScriptRunner

    Private ReadOnly m_out As IO.TextWriter
    Private ReadOnly m_items As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly m_folders As New List(Of String) From {"Tasks", "Calendar", "Deleted Items"}
    Private m_selection As New List(Of Object)
    Private m_menu As OutlookCommandBar
    Private m_window As OutlookInspector
    ' The running scheduler's hidden marker window ("scheduler start").
    Private m_scheduler As Form

    Public Sub New(ByVal output As IO.TextWriter)
        m_out = output
        App = New OutlookApp()
        Dialogs = New DialogAnswerer(output)
        RegisterAppPaths()
        Explorer = App.OpenExplorer(Folder("Tasks"))
    End Sub

    Public ReadOnly Property App As OutlookApp
    Public ReadOnly Property Explorer As OutlookExplorer
    Public ReadOnly Property Dialogs As DialogAnswerer
    ' Set by "start".
    Public Property Host As AddInHost
    ' Set by "quit".
    Public Property Finished As Boolean

    Public Sub Run(ByVal lines As IEnumerable(Of String))
        For Each line In lines
            If Finished Then Exit For
            RunLine(line)
        Next
    End Sub

    Public Sub RunLine(ByVal line As String)
        line = line.Trim()
        If line = "" OrElse line.StartsWith("#") Then Return
        m_out.WriteLine("> " & line)
        Dialogs.Start()
        Try
            Dim words = Tokens(System.Text.RegularExpressions.Regex.Replace(line, "\{([^{}]+)\}", Function(m) Placeholder(m.Groups(1).Value)))
            Execute(words(0).ToLowerInvariant(), words.Skip(1).ToList())
        Catch ex As ScriptError
            m_out.WriteLine("[error] " & ex.Message)
        Catch ex As Exception
            m_out.WriteLine("[error] " & If(ex.InnerException, ex).ToString())
        Finally
            Dialogs.Stop()
        End Try
    End Sub

    Private Sub Execute(ByVal cmd As String, ByVal args As List(Of String))
        Select Case cmd
            Case "version"
                ' The script sets the version here, whereas Outlook's Application.Version is
                ' read-only and reports the installed build.
                App.Version = args(0)
            Case "option"
                SetOption(args(0), args(1))
            Case "start"
                ' The add-in assembly is loaded by name from this process at whatever point the
                ' script says "start", unlike Outlook, which loads COM add-ins through their
                ' registry registration when it starts.
                Host = AddInHost.Load(App, Reflection.Assembly.Load("ZallaVia"))
                Host.Log = m_out
            Case "quit"
                For Each insp In App.OpenInspectors.ToList()
                    App.CloseInspector(insp)
                Next
                If Host IsNot Nothing Then Host.Shutdown()
                Finished = True
            Case "folder"
                Dim type = If(args(1).ToLowerInvariant() = "calendar", Microsoft.Office.Interop.Outlook.OlItemType.olAppointmentItem, Microsoft.Office.Interop.Outlook.OlItemType.olTaskItem)
                App.Session.AddFolder(args(0), type)
                m_folders.Add(args(0))
            Case "task", "appointment"
                Dim where = If(cmd = "task", "Tasks", "Calendar")
                If args.Count >= 3 AndAlso args(args.Count - 2) = "in" Then
                    where = args(args.Count - 1)
                    args.RemoveRange(args.Count - 2, 2)
                End If
                Dim item = Folder(where).Items.Add()
                item.SetField("Subject", args(0))
                SetFields(item, args.Skip(1))
                m_items(args(0)) = item
                item.Save()
            Case "set"
                SetFields(Item(args(0)), args.Skip(1))
            Case "save"
                Item(args(0)).Save()
            Case "delete"
                Item(args(0)).Delete()
            Case "show"
                m_out.WriteLine(CStr(Item(args(0)).Dump()).TrimEnd())
                Dim shown = App.InspectorFor(Item(args(0)))
                If shown IsNot Nothing Then m_out.WriteLine("[window] page=" & shown.CurrentFormPage)
            Case "list"
                For Each it In Folder(args(0)).Contents()
                    m_out.WriteLine(it.Subject & vbTab & it.EntryID)
                Next
            Case "open"
                m_window = App.OpenInspector(Item(args(0)))
            Case "close"
                ' With no name: the explorer window.
                If args.Count = 0 Then
                    App.CloseExplorer(Explorer)
                    Return
                End If
                Dim insp = App.InspectorFor(Item(args(0)))
                If insp Is Nothing Then Throw New ScriptError("no open window on " & args(0))
                App.CloseInspector(insp)
            Case "select"
                m_selection = args.Select(Function(n) Item(n)).ToList()
                Explorer.SelectItems(m_selection)
            Case "switch"
                Explorer.SwitchFolder(Folder(args(0)))
            Case "menu"
                If args.Count > 0 AndAlso args(0).ToLowerInvariant() = "close" Then
                    App.CloseContextMenu()
                    m_menu = Nothing
                Else
                    m_menu = App.ShowContextMenu(m_selection)
                    m_out.WriteLine("[menu] " & String.Join(" | ", m_menu.Buttons.Select(Function(b) b.Caption)))
                End If
            Case "click"
                Click(String.Join(" ", args))
            Case "control"
                SetControl(args(0), If(args.Count > 1, String.Join(" ", args.Skip(1)), Nothing))
            Case "answer"
                Dialogs.Queue(String.Join(" ", args))
            Case "pick"
                App.Session.PickFolderAnswer = Folder(args(0))
            Case "call"
                CallAutomation(args(0), args.Skip(1).ToArray())
            Case "category"
                App.Session.CategoryNames.AddRange(args)
            Case "scheduler"
                ' Stop (or start again): the window goes, once the message loop has sent that to X11.
                If m_scheduler IsNot Nothing Then m_scheduler.Dispose()
                m_scheduler = Nothing
                Application.DoEvents()
                If args(0).ToLowerInvariant() = "start" Then
                    ' As the scheduler does: a hidden window whose title the add-in looks for; asking for its handle makes the X11 window.
                    m_scheduler = New Form With {.Text = "@Talneno@", .ShowInTaskbar = False}
                    If m_scheduler.Handle = IntPtr.Zero Then Throw New ScriptError("no scheduler window")
                End If
            Case Else
                Throw New ScriptError("unknown command " & cmd)
        End Select
    End Sub

    ' Writes a Talneno option; never the licensed edition value.
    Private Sub SetOption(ByVal name As String, ByVal value As String)
        If String.Equals(name, "Interface", StringComparison.OrdinalIgnoreCase) Then
            m_out.WriteLine("[option] refused: Interface is the licensed edition's value")
            Return
        End If
        ' Left open: under Mono, closing a key also cuts off the add-in's own open handle on it.
        Dim key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\DalreTo\Talneno\1.0")
        Dim n As Integer
        If Integer.TryParse(value, n) Then key.SetValue(name, n, Microsoft.Win32.RegistryValueKind.DWord) Else key.SetValue(name, value)
    End Sub

    Private Sub RegisterAppPaths()
        ' As an install would: hh.exe on PATH, Talneno.exe and its help file under App Paths.
        Dim hostDir = IO.Path.GetDirectoryName(GetType(ScriptRunner).Assembly.Location)
        Dim config = IO.Path.GetFileName(IO.Path.GetDirectoryName(hostDir))
        Dim top = hostDir
        Do Until IO.Directory.Exists(IO.Path.Combine(top, "stubs", "Talneno"))
            top = IO.Path.GetDirectoryName(top)
        Loop
        Dim stubs = IO.Path.Combine(top, "stubs")
        Dim exe = IO.Path.Combine(stubs, "Talneno", "bin", config, "net48", "Talneno.exe")
        Environment.SetEnvironmentVariable("PATH", IO.Path.Combine(stubs, "hh", "bin", config, "net48", "path") & IO.Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\App Paths\Talneno.exe")
            key.SetValue("", exe)
            key.SetValue("HelpFile", IO.Path.Combine(IO.Path.GetDirectoryName(exe), "Talneno.chm"))
        End Using
    End Sub

    Public Function Folder(ByVal name As String) As OutlookFolder
        Dim f = App.Session.GetFolder(name)
        If f Is Nothing Then Throw New ScriptError("no folder " & name)
        Return f
    End Function

    ' The item the script made under that name (the latest), else the latest item with that subject.
    Public Function Item(ByVal name As String) As Object
        Dim found As Object = Nothing
        If m_items.TryGetValue(name, found) Then Return found
        For Each f In m_folders
            Dim fo = App.Session.GetFolder(f)
            If fo Is Nothing Then Continue For
            For Each it In fo.Contents()
                If String.Equals(CStr(it.Subject), name, StringComparison.OrdinalIgnoreCase) Then found = it
            Next
        Next
        If found Is Nothing Then Throw New ScriptError("no item " & name)
        Return found
    End Function

    Private Function Placeholder(ByVal name As String) As String
        If name = "store" Then Return App.Session.Store.StoreID
        ' A folder's name gives the folder's EntryID (for the folder options).
        Dim f = App.Session.GetFolder(name)
        If f IsNot Nothing Then Return f.EntryID
        Return CStr(Item(name).EntryID)
    End Function

    Private Shared Sub SetFields(ByVal item As Object, ByVal pairs As IEnumerable(Of String))
        For Each p In pairs
            Dim eq = p.IndexOf("="c)
            If eq <= 0 Then Throw New ScriptError("expected Field=Value: " & p)
            item.SetField(p.Substring(0, eq), p.Substring(eq + 1))
        Next
    End Sub

    ' The open context menu's button, else the current window's ribbon control, else an explorer toolbar button.
    Private Sub Click(ByVal caption As String)
        If m_menu IsNot Nothing Then
            Dim b = m_menu.Buttons.FirstOrDefault(Function(x) AddInHost.SameCaption(x.Caption, caption))
            If b IsNot Nothing Then
                b.PerformClick()
                App.CloseContextMenu()
                m_menu = Nothing
                Return
            End If
        End If
        If Host IsNot Nothing Then
            For Each insp In OpenWindows()
                Dim c = Host.FindRibbonControl(insp, caption)
                If c IsNot Nothing Then
                    c.PerformClick()
                    Return
                End If
            Next
        End If
        For Each bar In Explorer.Bars.Bars
            Dim b = bar.Buttons.FirstOrDefault(Function(x) AddInHost.SameCaption(x.Caption, caption))
            If b IsNot Nothing Then
                b.PerformClick()
                Return
            End If
        Next
        Throw New ScriptError("no button " & caption)
    End Sub

    ' The open windows, the one opened last first.
    Private Function OpenWindows() As List(Of OutlookInspector)
        Dim list = App.OpenInspectors.ToList()
        If m_window IsNot Nothing AndAlso list.Remove(m_window) Then list.Insert(0, m_window)
        Return list
    End Function

    ' Sets (or, with no value, clicks) a control of the Talneno page of the open task window.
    Private Sub SetControl(ByVal name As String, ByVal value As String)
        Dim page As OlkPage = Nothing
        For Each insp In OpenWindows()
            page = Host.PageOf(insp)
            If page IsNot Nothing Then Exit For
        Next
        If page Is Nothing Then Throw New ScriptError("no open window shows the Talneno page")
        Dim c = TryCast(page.Controls(name), OlkFormControl)
        If c Is Nothing Then Throw New ScriptError("no control " & name)
        If Not c.IsEnabled OrElse Not c.Visible Then
            m_out.WriteLine("[control] " & name & " is " & If(c.Visible, "disabled", "hidden"))
            Return
        End If
        If value Is Nothing Then c.UserClick() Else c.UserSet(value)
        m_out.WriteLine("[control] " & name & " = " & c.Display)
        ' Clicking a combo box drops its list down.
        Dim combo = TryCast(c, OlkComboBoxControl)
        If value Is Nothing AndAlso combo IsNot Nothing Then m_out.WriteLine("[control] " & name & " list: " & String.Join(" | ", combo.List))
    End Sub

    Private Sub CallAutomation(ByVal name As String, ByVal args As String())
        Dim obj = Host.AutomationObject
        Dim m = obj.GetType().GetMethods().FirstOrDefault(Function(x) (String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(x.Name, "get_" & name, StringComparison.OrdinalIgnoreCase)) AndAlso x.GetParameters().Length = args.Length)
        If m Is Nothing Then Throw New ScriptError("the automation object has no " & name & " taking " & args.Length & " argument(s)")
        Dim values = m.GetParameters().Select(Function(p, i) Convert.ChangeType(args(i), p.ParameterType, Globalization.CultureInfo.InvariantCulture)).ToArray()
        Dim result = m.Invoke(obj, values)
        If m.ReturnType IsNot GetType(Void) Then m_out.WriteLine("[result] " & Convert.ToString(result, Globalization.CultureInfo.InvariantCulture))
    End Sub

    ' A mistake in the script (reported without a stack trace).
    Private Class ScriptError
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ' Words split at blanks; double quotes group blanks into a word and are dropped.
    Private Shared Function Tokens(ByVal line As String) As List(Of String)
        Dim words As New List(Of String)
        Dim word As New System.Text.StringBuilder
        Dim quoted = False, any = False
        For Each ch In line
            If ch = """"c Then
                quoted = Not quoted
                any = True
            ElseIf Char.IsWhiteSpace(ch) AndAlso Not quoted Then
                If any Then words.Add(word.ToString())
                word.Clear()
                any = False
            Else
                word.Append(ch)
                any = True
            End If
        Next
        If any Then words.Add(word.ToString())
        Return words
    End Function

End Class
