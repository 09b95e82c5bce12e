Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Extensibility

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The host's part in the tests, as the example plays it: the host stand-in in a home folder of its
''' own, the add-in made from its ProgId and connected, all on one UI thread. Dialogs the add-in shows
''' are read into Dialogs and closed, unless the test's Answer handles them.
''' </summary>
Public Class Host
    Implements IDisposable

    Private Shared ReadOnly Work As New BlockingCollection(Of Action)
    Private Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "appstudio-tests-" & Guid.NewGuid.ToString("N"))
    Private Shared Worker As Thread
    Public Shared ReadOnly Dialogs As New List(Of String)
    Public Shared Answer As Func(Of Form, Boolean)

    Public App As Mindjet.MindManager.Interop.Application
    Public ReadOnly Home As String
    Private AddIn As IDTExtensibility2

    ''' <summary>
    ''' Connects the add-in to a new host of the given version, with the apps written into its apps
    ''' folder first; a new home is a new user, the same home a restart.
    ''' </summary>
    Public Sub New(Optional version As String = "26.0.140", Optional prepare As Action(Of String) = Nothing, Optional home As String = Nothing,
                   Optional mode As ext_ConnectMode = ext_ConnectMode.ext_cm_Startup)
        Me.Home = If(home, Path.Combine(Root, Guid.NewGuid.ToString("N")))
        Directory.CreateDirectory(Me.Home)
        Dialogs.Clear()
        FreshProcess()
        If home Is Nothing Then Run(Sub() AppStudio.My.MySettings.Default.Reset())
        If prepare IsNot Nothing Then prepare(AppsFolder)
        Run(Sub()
                App = New Mindjet.MindManager.Interop.Application(version, "en-US", Me.Home)
                AddIn = DirectCast(CreateObject("AppStudio.26.Connect"), IDTExtensibility2)
                AddIn.OnConnection(App, mode, Nothing, New Object() {})
                If mode = ext_ConnectMode.ext_cm_Startup Then AddIn.OnStartupComplete(New Object() {})   ' only then, as the host does
                App.FireIdle()
            End Sub)
    End Sub

    ''' <summary>
    ''' Each host is a new host process: the add-in's Static locals (values it reads from the host
    ''' once per process) start again.
    ''' </summary>
    Private Shared Sub FreshProcess()
        For Each t As Type In GetType(AppStudio.Connect).Assembly.GetTypes()
            For Each fi As FieldInfo In t.GetFields(BindingFlags.Static Or BindingFlags.NonPublic)
                If Not fi.Name.StartsWith("$STATIC$") Then Continue For
                fi.SetValue(Nothing, If(fi.FieldType Is GetType(CompilerServices.StaticLocalInitFlag), New CompilerServices.StaticLocalInitFlag(), Nothing))
            Next
        Next
    End Sub

    ''' <summary>The default apps folder of this host (host local folder, resource T_Apps).</summary>
    Public ReadOnly Property AppsFolder As String
        Get
            Return Path.Combine(Home, "Local", "Apps")
        End Get
    End Property

    ''' <summary>Runs the work on the UI thread, lets the host go idle once, and rethrows what it threw.</summary>
    Public Shared Sub Run(a As Action)
        If Worker Is Nothing Then
            Worker = New Thread(AddressOf Pump) With {.IsBackground = True}
            Worker.SetApartmentState(ApartmentState.STA)
            Worker.Start()
        End If
        Dim failure As Exception = Nothing
        Using done As New ManualResetEventSlim()
            Work.Add(Sub()
                         Try
                             a()
                         Catch ex As Exception
                             failure = ex
                         Finally
                             done.Set()
                         End Try
                     End Sub)
            If Not done.Wait(TimeSpan.FromMinutes(2)) Then Throw New TimeoutException("UI work did not end")
        End Using
        If failure IsNot Nothing Then Throw New TargetInvocationException(failure)
    End Sub

    Public Shared Function Run(Of T)(f As Func(Of T)) As T
        Dim result As T
        Run(Sub() result = f())
        Return result
    End Function

    Public Sub Idle()
        Run(Sub() App.FireIdle())
    End Sub

    Private Shared Sub Pump()
        For Each v In {("HOME", ""), ("XDG_DATA_HOME", ".local/share"), ("XDG_CONFIG_HOME", ".config")}
            Directory.CreateDirectory(Path.Combine(Root, v.Item2))
            Environment.SetEnvironmentVariable(v.Item1, Path.Combine(Root, v.Item2))
        Next
        Dim unused = GetType(AppStudio.Connect).Assembly
        Dim closer As New System.Windows.Forms.Timer() With {.Interval = 200}
        AddHandler closer.Tick, AddressOf CloseDialogs
        closer.Start()
        For Each a As Action In Work.GetConsumingEnumerable()
            a()
        Next
    End Sub

    Private Shared Sub CloseDialogs(sender As Object, e As EventArgs)
        For Each f As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form).ToList()
            If Not f.Visible Then Continue For
            If Answer IsNot Nothing AndAlso Answer(f) Then Continue For
            Dialogs.Add(FormText(f))
            f.Close()
        Next
    End Sub

    ''' <summary>A form's title, its controls' text and, for a message box, its message.</summary>
    Public Shared Function FormText(f As Form) As String
        Dim parts As New List(Of String) From {f.GetType.Name, f.Text}
        For Each fi As FieldInfo In f.GetType.GetFields(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
            If fi.FieldType Is GetType(String) AndAlso f.GetType.Namespace = "System.Windows.Forms" Then parts.Add(CStr(fi.GetValue(f)))
        Next
        AddText(f, parts)
        Return String.Join(vbLf, parts.Where(Function(s) Not String.IsNullOrEmpty(s)))
    End Function

    Private Shared Sub AddText(c As System.Windows.Forms.Control, parts As List(Of String))
        For Each child As System.Windows.Forms.Control In c.Controls
            parts.Add(child.Text)
            AddText(child, parts)
        Next
    End Sub

    Public Function Tab(caption As String) As Mindjet.MindManager.Interop.RibbonTab
        Return App.Ribbon.Tabs.FirstOrDefault(Function(t) t.DisplayName = caption)
    End Function

    ''' <summary>The command of a ribbon button found by its captions: Tab/Group/Button.</summary>
    Public Function Button(pathText As String) As Mindjet.MindManager.Interop.Command
        Dim parts As String() = pathText.Split("/"c)
        Dim g = Tab(parts(0))?.Groups.FirstOrDefault(Function(x) x.DisplayName = parts(1))
        Dim c = g?.GroupControls.FirstOrDefault(Function(x) x.Caption.Replace("&", "") = parts(2))
        Return c?.Command
    End Function

    ''' <summary>Clicks a ribbon button as the host does: UpdateState first, Click when enabled, then idle.</summary>
    Public Function Click(pathText As String) As Boolean
        Dim enabled As Boolean
        Run(Sub()
                Dim c = Button(pathText)
                enabled = c.RaiseUpdateState().Enabled
                If enabled Then c.RaiseClick()
                App.FireIdle()
            End Sub)
        Return enabled
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Run(Sub()
                AddIn.OnBeginShutdown(New Object() {})
                AddIn.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, New Object() {})
            End Sub)
        Answer = Nothing
    End Sub

    ''' <summary>Writes an app folder with its configuration (the hash attribute left for the program to check).</summary>
    Public Shared Sub WriteApp(appsFolder As String, name As String, body As String, Optional hash As String = "", Optional pubLevel As Integer = 11)
        Directory.CreateDirectory(Path.Combine(appsFolder, name))
        File.WriteAllText(Path.Combine(appsFolder, name, name & " configuration.xml"),
            $"<?xml version=""1.0"" encoding=""utf-8""?>{vbLf}<extendedUI name=""{name}"" FLA=""TEST"" productCode=""1"" version=""1.0.0"" publisher=""Tests"" readSchema=""1"" pubLevel=""{pubLevel}"" pubEmail="""" hash=""{hash}"">{vbLf}{body}{vbLf}</extendedUI>")
    End Sub

    ''' <summary>One tab, group and button whose action is given.</summary>
    Public Shared Function OneButton(name As String, action As String, Optional extra As String = "") As String
        Return $"{extra}<ribbonTab caption=""{name}"" guid=""{name}-t""><ribbonGroup caption=""G"" guid=""{name}-g"" image=""g.png""><ribbonButton caption=""B"" guid=""{name}-b"" image=""b.png"" enabled=""Always"" action=""{action}""/></ribbonGroup></ribbonTab>"
    End Function

    ''' <summary>The hash the program computes for a loaded app.</summary>
    Public Shared Function HashOf(name As String) As String
        Return AppStudio.Commons.o__BaseApp.Apps(name).Hash
    End Function
End Class
