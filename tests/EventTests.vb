Imports System.Reflection
Imports System.Text.RegularExpressions
Imports AppStudio

''' <summary>J4-J5: context-menu buttons and app events.</summary>
Public Class EventTests

    ''' <summary>An appEvent whose action shows "m:TYPE".</summary>
    Friend Shared Function Evt(type As String, Optional enabled As String = "") As String
        Return $"<appEvent name=""{type}"" eventType=""{type}"" {enabled} action=""MessageBox|m:{type}""/>"
    End Function

    ''' <summary>The "m:TYPE" messages shown so far, in order.</summary>
    Friend Shared Function Shown() As String()
        Return Host.Dialogs.Select(Function(d) Regex.Match(d, "m:(\w+)").Groups(1).Value).Where(Function(s) s <> "").ToArray()
    End Function

    ''' <summary>Lets the host go idle, enough times to empty the queue (one item runs per tick).</summary>
    Friend Shared Sub Drain(h As Host, Optional ticks As Integer = 12)
        For i As Integer = 1 To ticks : h.Idle() : Next
    End Sub

    ''' <summary>A home whose apps folder holds the app with its real hash (loaded once to read it).</summary>
    Friend Shared Function HomeWith(name As String, body As String) As String
        Using h As New Host(prepare:=Sub(f) Host.WriteApp(f, name, body))
            Host.WriteApp(h.AppsFolder, name, body, Host.Run(Function() Host.HashOf(name)))
            Return h.Home
        End Using
    End Function

    Friend Shared Function Token(name As String, app As String) As String
        Return Host.Run(Function() New Connect().GetToken(name, app))
    End Function

    <Fact>
    Public Sub J4_MenuButtonCommandInItsParentsMenuRunsItsAction()
        Dim body As String = "<textToken name=""hit"" value=""0"" nonvolatile=""true""/><menuButton caption=""Tools"" menu=""mmDynamicMenuContextTopic"" guid=""m1"">" &
            "<menuButton caption=""Hit"" guid=""m2"" enabled=""Always"" action=""ToggleToken|hit""/></menuButton>"
        Using h As New Host(home:=HomeWith("Menu", body))
            Dim c As Command = Host.Run(Function() h.App.Commands.Single(Function(x) x.Caption = "Hit" AndAlso x.VisibleInDynamicMenu))
            Assert.Equal({MmDynamicMenu.mmDynamicMenuContextTopic}, c.DynamicMenus.ToArray())
            Assert.True(Host.Run(Function() c.RaiseUpdateState().Enabled))
            Host.Run(Sub() c.RaiseClick())
            Assert.Equal("1", Token("hit", "Menu"))
            ' disabled and reloaded, the app takes its nested command out of the menu
            File.WriteAllText(Path.Combine(h.AppsFolder, "Disabled Apps.txt"), "Menu")
            h.Click("AppStudio/Maintenance/Reload")
            Drain(h, 5)
            Assert.Empty(c.DynamicMenus)
        End Using
    End Sub

    <Fact>
    Public Sub J5_QueuedEventsWaitForIdleAndRunInTheOrderRaised()
        Dim body As String = String.Concat({"DocumentNew", "DocumentActivate", "DocumentInsert", "DocumentFirstSave", "DocumentAfterSave", "DocumentOpen", "FirstStartupComplete"}.Select(Function(t) Evt(t)))
        Using h As New Host(prepare:=Sub(f) Host.WriteApp(f, "Ev", body))
            Assert.Empty(Shown())   ' the first idle tick only queued FirstStartupComplete
            Dim file As String = Path.Combine(h.Home, "m.mmap")
            Host.Run(Sub()
                         Dim d As Document = h.App.Documents.Add(True)
                         d.CentralTopic.AddSubTopic("x")
                         d.SaveAs(file, False)
                         d.Close()
                         h.App.Documents.Open(file, "", True)
                     End Sub)
            Assert.Empty(Shown())
            Drain(h)
            Assert.Equal({"FirstStartupComplete", "DocumentNew", "DocumentActivate", "DocumentInsert", "DocumentFirstSave", "DocumentAfterSave", "DocumentOpen", "DocumentActivate"}, Shown())
        End Using
    End Sub

    <Fact>
    Public Sub J5_StartupCompleteFollowsTheFirstStartupOnARestart()
        Dim body As String = Evt("FirstStartupComplete") & Evt("StartupComplete")
        Dim home As String
        Using h As New Host(prepare:=Sub(f) Host.WriteApp(f, "Ev", body))
            Drain(h)
            Assert.Equal({"FirstStartupComplete"}, Shown())
            Host.WriteApp(h.AppsFolder, "Ev", body, Host.Run(Function() Host.HashOf("Ev")))   ' stays loaded after the restart
            home = h.Home
        End Using
        Using h As New Host(home:=home)
            Drain(h)
            Assert.Equal({"StartupComplete"}, Shown())
        End Using
    End Sub

    <Fact>
    Public Sub J5_ImmediateEventsRunAtOnce()
        Using h As New Host(prepare:=Sub(f) Host.WriteApp(f, "Ev", Evt("AppLoad") & Evt("Manual") & Evt("AppDisabled") & Evt("AppEnabled")))
            Assert.Equal({"AppLoad"}, Shown())
            Assert.True(Host.Run(Function() New Connect().RaiseManualEvent("Ev")))
            Assert.True(Host.Run(Function() New Connect().RaiseManualEvent("Ev", "MessageBox|m:Given")))
            Assert.False(Host.Run(Function() New Connect().RaiseManualEvent("NoSuchApp")))
            ' Disabled in the options, then enabled again: AppDisabled before the reload, AppEnabled once it has loaded the app.
            For Each enable As Boolean In {False, True}
                OptionsTests.OnOptions(Sub(o)
                                           o.lstApps.SetItemChecked(0, enable)
                                           o.BtnOK.PerformClick()
                                       End Sub)
                h.Click("AppStudio/AppStudio/Options")
                Drain(h)
            Next
            Assert.Equal({"AppLoad", "Manual", "Given", "AppDisabled", "AppLoad", "AppEnabled"}, Shown())
        End Using
    End Sub

    <Fact>
    Public Sub J5_PeriodicEventRunsOnIdleOnceItsPeriodHasPassed_AlsoAfterALateConnect()
        Using h As New Host(prepare:=Sub(f) Host.WriteApp(f, "Ev", Evt("30Seconds") & Evt("FirstStartupComplete")), mode:=Extensibility.ext_ConnectMode.ext_cm_AfterStartup)
            Drain(h)
            HalfMinutesPass(1)
            Drain(h)
            Assert.Equal({"FirstStartupComplete", "30Seconds"}, Shown().Distinct())
        End Using
    End Sub

    ''' <summary>Moves the start of the periodic timers back by the given number of 30-second steps.</summary>
    Private Shared Sub HalfMinutesPass(n As Integer)
        Host.Run(Sub()
                     Dim fi As FieldInfo = GetType(PeriodicTimers).GetField("i__HalfMinutesBase", BindingFlags.Instance Or BindingFlags.NonPublic)
                     fi.SetValue(Commons.o__PeriodicTimers, CLng(fi.GetValue(Commons.o__PeriodicTimers)) - n)
                 End Sub)
    End Sub

    <Fact>
    Public Sub J5_LinkEventsRunAtOnceAndCancelOnlyWhenTheLinkTokenIsCleared()
        Dim body As String = Evt("BeforeURL") & Evt("BeforeAttachment") & Evt("BeforeHyperlink", enabled:="enabled=""Token|linkmanager.event|Docs""")
        Using h As New Host(prepare:=Sub(f) Host.WriteApp(f, "Ev", body))
            Assert.False(Host.Run(Function() h.App.LinkManager.RaiseBeforeURL("http://a.example/")))
            ' The action's macro clears the link token through the macro API (the dialog's answer plays it).
            Host.Answer = Function(f) New Connect().SetToken("linkmanager.event", "") AndAlso False
            Assert.True(Host.Run(Function() h.App.LinkManager.RaiseBeforeURL("http://b.example/")))
            Host.Answer = Nothing
            ' A hyperlink event carries the link's title, which the event's condition reads.
            File.WriteAllText(Path.Combine(h.Home, "a.txt"), "a")
            Host.Run(Sub()
                         Dim d As Document = h.App.Documents.Add(True)
                         For Each title As String In {"Other", "Docs"}
                             Dim link As Hyperlink = d.CentralTopic.Hyperlinks.AddHyperlink("http://c.example/")
                             link.Title = title
                             h.App.LinkManager.RaiseBeforeHyperlink(d, d.CentralTopic, link)
                         Next
                         h.App.LinkManager.RaiseBeforeAttachment(d, d.CentralTopic, d.CentralTopic.Attachments.Add(Path.Combine(h.Home, "a.txt")))
                     End Sub)
            Assert.Equal({"BeforeURL", "BeforeURL", "BeforeHyperlink", "BeforeAttachment"}, Shown())
        End Using
    End Sub

    <Fact>
    Public Sub J5_IgnoreNextEventSkipsOneEventOfAListedType()
        Dim body As String = Evt("DocumentNew") & Evt("Manual") & Evt("2Minutes")
        Using h As New Host(prepare:=Sub(f) Host.WriteApp(f, "Ev", body))
            Drain(h)
            Dim c As New Connect()
            Host.Run(Sub()
                         c.IgnoreNextEvent(CULng(Commons.EnumEventType.evt_DocumentNew))
                         c.IgnoreNextEvent(CULng(Commons.EnumEventType.evt_Manual))   ' not a listed type
                         c.RaiseManualEvent("Ev")
                         h.App.Documents.Add(True)
                     End Sub)
            Drain(h)
            Host.Run(Sub() h.App.Documents.Add(True))
            Drain(h)
            Host.Run(Sub() c.IgnoreNextEvent(CULng(Commons.EnumEventType.evt_2Minutes)))
            HalfMinutesPass(4)
            Drain(h, 30)
            Assert.Equal({"Manual", "DocumentNew"}, Shown())
        End Using
    End Sub
End Class
