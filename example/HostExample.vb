' Example host program: it plays the host's part for the AppStudio add-in, on top of the host
' stand-in (../stubs), and no more. It creates the host application, connects the add-in as the host
' does at startup, then reads one command per line from standard input, does what the host does for
' it, lets the host go idle once (so queued work runs) and prints the result (or "error: ..."):
' one line, except ribbon / map / macros / menu MENU, which print one line per item. Like the host,
' it shows the built-in tabs Home, Insert, Design, Review and View; add-in dialogs are modal on the X
' display (run under xvfb-run). The run's base folders come from the add-in's own code: with backslash
' paths it needs MONO_IOMAP=all.
'
'   mono HostExample.exe --home DIR [--version 26.0.140] [--language en-US]
'
' Everything a run writes stays under DIR: host folders (DIR/Local, DIR/MyMaps, ...), and, because
' HOME, XDG_DATA_HOME, XDG_CONFIG_HOME and TMPDIR are pointed into DIR before the add-in loads, also
' Mono's emulated registry (HOME/.mono/registry), the add-in's user settings (My.Settings:
' XDG_DATA_HOME/HostExample/HostExample.exe_Url_*/user.config) and temporary files. Mono reads HOME
' once at start-up, so under Mono the program runs itself again with HOME=DIR (the second process
' ends when the first one does). LOCALAPPDATA/APPDATA are set for the add-in's %VARIABLE% expansions.
'
' Commands (captions are the displayed ones: first line, without "&"):
'   ribbon                          every tab / group / button / child: "Tab/Group/Button [enabled|disabled, checked]"
'   click Tab/Group/Button[/Child]  click a ribbon button (UpdateState is asked first; disabled ones are not clicked)
'   menu MENU [Caption]             click a context-menu command (MENU: MmDynamicMenu name, short name or number);
'                                   without Caption, list the commands in that menu
'   new | open PATH [PASSWORD] | save [PATH] | close | activate NAME
'   select TEXT[|TEXT...]           select topics of the active map by text (the first one is primary)
'   link TARGET                     click a hyperlink (address) or attachment (file name) of the active map,
'                                   else a plain URL; prints whether the add-in cancelled it
'   idle [N] | wait SECONDS | map | macros | quit          (quotes "..." allowed around PATH/PASSWORD)
'   email ADDRESS                   set the host user's e-mail address (host options)
'   reply ok|fail [STATUS]          what each macro run from now on does: it reads the add-in's
'                                   GetMacroParameters and answers SetMacroResponse(ok, STATUS)
Imports System.Diagnostics
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mindjet.MindManager.Interop
Imports Extensibility

Module HostExample
    Private App As Application
    Private AddIn As IDTExtensibility2
    Private Custom As Array = New Object() {}
    Private Reply As String() = Nothing
    Private ReadOnly MacroParameters As New List(Of String)

    <STAThread>
    Function Main(args As String()) As Integer
        Dim home As String = Nothing, version As String = "26.0.140", language As String = "en-US"
        For i As Integer = 0 To args.Length - 2
            Select Case args(i)
                Case "--home" : home = args(i + 1)
                Case "--version" : version = args(i + 1)
                Case "--language" : language = args(i + 1)
            End Select
        Next
        If home Is Nothing Then Console.Error.WriteLine("usage: HostExample.exe --home DIR [--version V] [--language L]") : Return 2
        home = Path.GetFullPath(home)
        If Type.GetType("Mono.Runtime") IsNot Nothing AndAlso Environment.GetEnvironmentVariable("HOME") <> home Then
            ' Mono reads HOME (registry, settings) once at start: run again with HOME=DIR, same stdin/stdout.
            Dim psi As New ProcessStartInfo(Process.GetCurrentProcess().MainModule.FileName,
                String.Join(" ", {Reflection.Assembly.GetEntryAssembly().Location}.Concat(args).Select(Function(a) """" & a & """"))) With {.UseShellExecute = False}
            psi.EnvironmentVariables("HOME") = home
            psi.EnvironmentVariables("HOSTEXAMPLE_PARENT") = Process.GetCurrentProcess().Id.ToString()
            Using p As Process = Process.Start(psi)
                p.WaitForExit()
                Return p.ExitCode
            End Using
        End If
        Dim parent As String = Environment.GetEnvironmentVariable("HOSTEXAMPLE_PARENT")
        If parent IsNot Nothing Then   ' end with the first process (e.g. when it is killed)
            Dim watch As New Threading.Thread(Sub()
                                                  Try
                                                      While Not Process.GetProcessById(CInt(parent)).HasExited
                                                          Threading.Thread.Sleep(500)
                                                      End While
                                                  Catch
                                                  End Try
                                                  Environment.Exit(3)
                                              End Sub) With {.IsBackground = True}
            watch.Start()
        End If
        For Each v In {("HOME", ""), ("XDG_DATA_HOME", ".local/share"), ("XDG_CONFIG_HOME", ".config"), ("TMPDIR", "tmp")}
            Directory.CreateDirectory(Path.Combine(home, v.Item2))
            Environment.SetEnvironmentVariable(v.Item1, Path.Combine(home, v.Item2))
        Next
        Environment.SetEnvironmentVariable("LOCALAPPDATA", Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData))
        Environment.SetEnvironmentVariable("APPDATA", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))

        App = New Application(version, language, home)
        AddHandler App.MacroRunning, AddressOf MacroRunning
        For Each t As String In {"Home", "Insert", "Design", "Review", "View"}   ' the host's own tabs
            App.Ribbon.Tabs.Add(0, t, "host:" & t.ToLowerInvariant())
        Next
        Dim unused = GetType(AppStudio.Connect).Assembly   ' load the add-in so its ProgId is found
        AddIn = DirectCast(CreateObject("AppStudio.26.Connect"), IDTExtensibility2)
        AddIn.OnConnection(App, ext_ConnectMode.ext_cm_Startup, Nothing, Custom)
        AddIn.OnStartupComplete(Custom)
        App.FireIdle()
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing AndAlso line.Trim() <> "quit"
            If line.Trim() <> "" Then
                Dim result As String
                Try
                    result = Run(line.Trim())
                Catch ex As Exception
                    result = "error: " & ex.Message
                End Try
                App.FireIdle()
                Console.WriteLine(result)
            End If
            line = Console.ReadLine()
        End While
        AddIn.OnBeginShutdown(Custom)
        AddIn.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, Custom)
        Console.WriteLine("bye")
        Return 0
    End Function

    Private Function Run(line As String) As String
        Dim verb As String = line.Split(" "c)(0).ToLowerInvariant()
        Dim rest As String = line.Substring(verb.Length).Trim()
        Dim words As List(Of String) = Regex.Matches(rest, """([^""]*)""|(\S+)").Cast(Of Match)().
            Select(Function(m) If(m.Groups(1).Success, m.Groups(1).Value, m.Groups(2).Value)).ToList()
        Dim doc As Document = App.ActiveDocument
        Select Case verb
            Case "ribbon"
                Dim sb As New List(Of String)
                For Each t As RibbonTab In App.Ribbon.Tabs
                    sb.Add(Shown(t.DisplayName))
                    For Each g As RibbonGroup In t.Groups
                        sb.Add(Shown(t.DisplayName) & "/" & Shown(g.DisplayName))
                        ListControls(g.GroupControls, Shown(t.DisplayName) & "/" & Shown(g.DisplayName), sb)
                    Next
                Next
                Return String.Join(vbLf, sb)
            Case "click"
                Dim parts As String() = rest.Split("/"c)
                Dim t As RibbonTab = App.Ribbon.Tabs.FirstOrDefault(Function(x) Shown(x.DisplayName) = parts(0))
                Dim g As RibbonGroup = t?.Groups.FirstOrDefault(Function(x) Shown(x.DisplayName) = parts(1))
                If g Is Nothing OrElse parts.Length < 3 Then Return "error: no such group: " & rest
                Dim cs As Controls = g.GroupControls, c As Control = Nothing
                For Each p As String In parts.Skip(2)
                    c = cs?.FirstOrDefault(Function(x) Shown(x.Caption) = p)
                    cs = c?.Controls
                Next
                If c Is Nothing OrElse c.Command Is Nothing Then Return "error: no such button: " & rest
                Return Click(c.Command, rest)
            Case "menu"
                If words.Count = 0 Then Return "error: menu MENU [Caption]"
                Dim m As MmDynamicMenu = ParseMenu(words(0))
                Dim caption As String = rest.Substring(rest.IndexOf(words(0)) + words(0).Length).Trim().Trim(""""c)
                Dim cmds = App.Commands.Where(Function(x) x.VisibleInDynamicMenu AndAlso x.DynamicMenus.Contains(m)).ToList()
                If caption = "" Then Return String.Join(vbLf, cmds.Select(Function(x) m.ToString() & "/" & Shown(x.Caption) & State(x)))
                Dim cmd As Command = cmds.FirstOrDefault(Function(x) Shown(x.Caption) = caption)
                Return If(cmd Is Nothing, "error: no command """ & caption & """ in " & m.ToString(), Click(cmd, m.ToString() & "/" & caption))
            Case "new" : Return "new " & App.Documents.Add(True).Name
            Case "reply"
                Reply = {words(0), rest.Substring(words(0).Length).Trim()}
                Return "reply " & rest
            Case "email"
                App.Options.UserEmail = rest
                Return "email " & rest
            Case "open" : Return "opened " & App.Documents.Open(words(0), If(words.Count > 1, words(1), ""), True).FullName
            Case "save"
                If rest = "" Then doc.Save() Else doc.SaveAs(rest.Trim(""""c), False)
                Return "saved " & doc.FullName
            Case "close"
                doc.Close()
                Return "closed " & doc.Name & If(App.ActiveDocument Is Nothing, "", ", active " & App.ActiveDocument.Name)
            Case "activate"
                Dim d As Document = App.Documents.FirstOrDefault(Function(x) x.Name = rest OrElse x.FullName = rest)
                If d Is Nothing Then Return "error: no document " & rest
                d.Activate()
                Return "active " & d.Name
            Case "select"
                Dim all As Range = doc.Range(MmRange.mmRangeAll, True)
                Dim picked As New List(Of DocumentObject)
                For Each s As String In rest.Split("|"c)
                    Dim tp As Topic = all.FirstOrDefault(Function(x) x.Text = s.Trim())
                    If tp Is Nothing Then Return "error: no topic " & s
                    picked.Add(tp)
                Next
                doc.Selection.SetTo(picked.ToArray())
                Return "selected " & picked.Count
            Case "link"
                Dim target As String = rest.Trim(""""c)
                If doc IsNot Nothing Then
                    For Each tp As Topic In doc.Range(MmRange.mmRangeAll, True)
                        For Each h As Hyperlink In tp.Hyperlinks
                            If h.Address = target OrElse h.FullAddress = target Then
                                Return "hyperlink " & Cancelled(App.LinkManager.RaiseBeforeHyperlink(doc, tp, h))
                            End If
                        Next
                        For Each a As Attachment In tp.Attachments
                            If a.FileName = target Then Return "attachment " & Cancelled(App.LinkManager.RaiseBeforeAttachment(doc, tp, a))
                        Next
                    Next
                End If
                Return "url " & Cancelled(App.LinkManager.RaiseBeforeURL(target))
            Case "idle"
                For i As Integer = 2 To If(rest = "", 1, CInt(rest))   ' the last idle follows every command
                    App.FireIdle()
                Next
                Return "idle"
            Case "wait"
                Dim until As Date = Date.Now.AddSeconds(Val(rest))
                While Date.Now < until
                    System.Windows.Forms.Application.DoEvents()
                    Threading.Thread.Sleep(50)
                End While
                Return "waited " & rest
            Case "map"
                If doc Is Nothing Then Return "no map"
                Dim sb As New List(Of String) From {doc.FullName & If(doc.IsModified, " (modified)", "")}
                ListTopic(doc.CentralTopic, "", sb)
                For Each tp As Topic In doc.AllFloatingTopics
                    ListTopic(tp, "floating ", sb)
                Next
                Return String.Join(vbLf, sb)
            Case "macros"
                Dim sb As New List(Of String)
                sb.AddRange(App.MacrosRun.Select(Function(x) "macro " & x))
                sb.AddRange(MacroParameters.Select(Function(x) "parameters " & x))
                sb.AddRange(BrowserAddIn.Viewed.Select(Function(x) "browser " & x))
                sb.Add("browser pane " & If(BrowserAddIn.PaneOpen, "open", "closed"))
                If App.BrowserDialog.Url <> "" Then sb.Add($"dialog ""{App.BrowserDialog.Title}"" {App.BrowserDialog.Url} visible={App.BrowserDialog.IsVisible}")
                Return String.Join(vbLf, sb)
        End Select
        Return "error: unknown command " & verb
    End Function

    ''' <summary>A macro's part: it reads its parameters and, after a reply command, answers.</summary>
    Private Sub MacroRunning(fileName As String)
        Dim parameters As String = CStr(CallByName(AddIn, "GetMacroParameters", CallType.Method))
        MacroParameters.Add(parameters)
        If Reply IsNot Nothing Then CallByName(AddIn, "SetMacroResponse", CallType.Method, parameters.Split("|"c)(0), Reply(0) = "ok", Reply(1))
    End Sub

    ''' <summary>The caption as displayed: first line, "&amp;" mnemonics removed.</summary>
    Private Function Shown(caption As String) As String
        Return If(caption, "").Split(ChrW(10))(0).Replace("&&", ChrW(1)).Replace("&", "").Replace(ChrW(1), "&").Trim()
    End Function

    Private Function State(c As Command) As String
        Dim s = c.RaiseUpdateState()
        Return If(s.Enabled, " [enabled", " [disabled") & If(s.Checked, ", checked]", "]")
    End Function

    Private Function Click(c As Command, name As String) As String
        If Not c.RaiseUpdateState().Enabled Then Return "disabled " & name
        c.RaiseClick()
        Return "clicked " & name
    End Function

    Private Function Cancelled(b As Boolean) As String
        Return If(b, "cancelled", "not cancelled")
    End Function

    Private Function ParseMenu(s As String) As MmDynamicMenu
        Dim n As Integer
        If Integer.TryParse(s, n) Then Return CType(n, MmDynamicMenu)
        For Each m As MmDynamicMenu In [Enum].GetValues(GetType(MmDynamicMenu))
            If String.Equals(m.ToString(), s, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(m.ToString(), "mmDynamicMenu" & s, StringComparison.OrdinalIgnoreCase) Then Return m
        Next
        Throw New ArgumentException("unknown menu " & s)
    End Function

    Private Sub ListControls(cs As Controls, prefix As String, into As List(Of String))
        For Each c As Control In cs
            Dim p As String = prefix & "/" & Shown(c.Caption)
            into.Add(p & If(c.Command Is Nothing, " [menu]", State(c.Command)))
            ListControls(c.Controls, p, into)
        Next
    End Sub

    Private Sub ListTopic(t As Topic, prefix As String, into As List(Of String))
        Dim ind As String = New String(" "c, 2 * Depth(t))
        into.Add(ind & prefix & "- " & t.Text & If(t.IsSelected, "  (selected)", ""))
        ind &= "    "
        If Not t.Notes.IsEmpty Then into.Add(ind & "notes: " & t.Notes.Text.Replace(vbCrLf, "\n").Replace(vbLf, "\n"))
        For Each kv In t.AttributeSets
            For Each a In kv.Value.Values
                into.Add($"{ind}attribute {kv.Key} {a.Key} = {a.Value}")
            Next
        Next
        If t.DataContainer.DataContainerType = MmDataContainerType.mmDataContainerTypeCustomProperties Then
            For Each p As CustomProperty In t.DataContainer.CustomProperties.CustomPropertyCollection
                into.Add($"{ind}property {p.CustomPropertyName} = {p.DisplayValue}")
            Next
        End If
        For Each a As Attachment In t.Attachments
            into.Add($"{ind}attachment {a.FileName} ({a.FileSize} bytes)")
        Next
        For Each h As Hyperlink In t.Hyperlinks
            into.Add($"{ind}hyperlink {h.Address}" & If(h.Title = "", "", $" ""{h.Title}"""))
        Next
        If t.Icons.Stock.Count > 0 Then into.Add(ind & "icons " & String.Join(" ", t.Icons.Stock.Select(Function(i) If(i = MmStockIcon.mmStockIconNoEntry, "NoEntry", CInt(i).ToString()))))
        If t.TextLabels.Labels.Count > 0 Then into.Add(ind & "labels " & String.Join(", ", t.TextLabels.Labels))
        For Each c As Topic In t.AllSubTopics
            ListTopic(c, "", into)
        Next
    End Sub

    Private Function Depth(t As Topic) As Integer
        Return If(t.ParentTopic Is Nothing, 0, 1 + Depth(t.ParentTopic))
    End Function
End Module
