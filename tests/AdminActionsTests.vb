Imports System.Windows.Forms
Imports Settings = AppStudio.My.MySettings

''' <summary>J19-J20: the diagnostics and maintenance buttons of the base app, and quit.</summary>
Public Class AdminActionsTests

    Private Const Demo As String = "<textToken name=""Greeting"" value=""Hello demo""/><appEvent eventType=""Manual"" action=""MessageBox|Manual event ran|Demo""/>"

    ''' <summary>A host with the app loaded under its own hash, as a published app is.</summary>
    Private Shared Function Start(name As String, body As String) As Host
        Dim home As String
        Using h As New Host(prepare:=Sub(f) Host.WriteApp(f, name, body))
            home = h.Home
            Host.WriteApp(h.AppsFolder, name, body, Host.Run(Function() Host.HashOf(name)))
        End Using
        Return New Host(home:=home)
    End Function

    ''' <summary>Answers the dialog whose text has s_Text: types the value (if any) and clicks the button.</summary>
    Private Shared Function Reply(f As Form, s_Text As String, button As String, Optional value As String = Nothing) As Boolean
        If Not Host.FormText(f).Contains(s_Text) Then Return False
        Dim all = f.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(c.Controls.Cast(Of Control))).ToList()
        If value IsNot Nothing Then all.OfType(Of TextBox).First().Text = value
        all.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = button).PerformClick()
        Return True
    End Function

    Private Shared Function Report(caption As String) As String
        Return Host.Dialogs.LastOrDefault(Function(d) d.StartsWith("InfoForm" & vbLf & caption))
    End Function

    <Fact>
    Public Sub J19_ControlsListsTheAppsElementsAndTheHostTabs()
        Using h As New Host(prepare:=Sub(f) Host.WriteApp(f, "Demo", Host.OneButton("Demo", "MessageBox|x")))
            h.Click("AppStudio/Diagnostics/Controls")
            Assert.Contains("App ""Demo"" has 1 Ribbon Tab(s)", Report("Controls"))
            Assert.Contains("Ribbon Tab ""Demo""" & vbLf & "    Ribbon Group ""G""", Report("Controls").Replace(vbCr, ""))
        End Using
    End Sub

    <Fact>
    Public Sub J19_CommandsListsTheCommandsOfThisSession()
        Using h As New Host(prepare:=Sub(f) Host.WriteApp(f, "Demo", Host.OneButton("Demo", "MessageBox|x")))
            Dim n As Integer = h.App.Commands.Count
            h.Click("AppStudio/Diagnostics/Commands")
            Assert.Contains($"{n} active command(s)", Report("Commands"))
            Directory.Delete(Path.Combine(h.AppsFolder, "Demo"), True)
            h.Click("AppStudio/Maintenance/Reload")
            h.Idle()
            h.Click("AppStudio/Diagnostics/Commands")
            Assert.Contains($"{n - 1} active command(s)", Report("Commands"))
        End Using
    End Sub

    <Fact>
    Public Sub J19_TokensListsEachAppsTokensWithTheirValues()
        Using h As New Host(prepare:=Sub(f) Host.WriteApp(f, "Demo", Demo))
            h.Click("AppStudio/Diagnostics/Tokens")
            Assert.Contains("Demo: Greeting = ""Hello demo""", Report("Tokens"))
            Assert.Contains("AppStudio: this.app.name = ""AppStudio""", Report("Tokens"))
        End Using
    End Sub

    <Fact>
    Public Sub J19_AppsMenuTokensListsTheGatewayAndTheAppsMenuTokens()
        Using h As New Host(prepare:=Sub(f)
                                         Host.WriteApp(f, "Demo", "<textToken name=""AppsMenu_HelpFile"" value=""help.txt""/>")
                                         File.WriteAllText(Path.Combine(f, "Demo", "AppsMenu_Enable.txt"), "")
                                     End Sub)
            h.Click("AppStudio/Diagnostics/Apps Menu Tokens")
            Assert.Contains("Gateway App: ""Demo""", Report("Apps Menu Tokens"))
            Assert.Contains("1 AppsMenu_ Token(s) found", Report("Apps Menu Tokens"))
            Assert.Contains("Demo: AppsMenu_HelpFile = ""help.txt""", Report("Apps Menu Tokens"))
        End Using
    End Sub

    <Fact>
    Public Sub J19_UrisListsTheUrisOfTheLoadedTabsGroupsAndButtons()
        Dim body As String = "<ribbonTab caption=""U"" guid=""u-t"" uri=""urn:tab""><ribbonGroup caption=""G"" guid=""u-g"" image=""g.png"" uri=""urn:group""><ribbonButton caption=""B"" guid=""u-b"" image=""b.png"" uri=""urn:button"" action=""MessageBox|x""/></ribbonGroup></ribbonTab>"
        Using h As New Host(prepare:=Sub(f) Host.WriteApp(f, "Demo", body))
            h.Click("AppStudio/Diagnostics/URIs")
            Assert.Contains("Ribbon Tab ""U"" URI: ""urn:tab""", Report("URIs"))
            Assert.Contains("Ribbon Group ""G"" URI: ""urn:group""", Report("URIs"))
            Assert.Contains("Ribbon Button ""B"" URI: ""urn:button""", Report("URIs"))
        End Using
    End Sub

    <Fact>
    Public Sub J19_DebugChecksTheSignatureOfTheActiveMap()
        Using h As New Host()
            Dim asked As Integer = 0
            Host.Answer = Function(f)
                              If asked > 0 OrElse Not Reply(f, "C:check", "OK", "c") Then Return False
                              asked += 1
                              Return True
                          End Function
            Host.Run(Sub() h.App.Documents.Add(True))
            h.Click("AppStudio/Diagnostics/Debug")
            Assert.Equal(1, asked)
            Assert.Contains(Host.Dialogs, Function(d) d.Contains("not App Sharing Map"))
        End Using
    End Sub

    <Fact>
    Public Sub J19_ToggleIconTogglesTheBlockIconOnTheSelectedTopics()
        Using h As New Host()
            Dim t As Topic = Host.Run(Function() h.App.Documents.Add(True).CentralTopic)
            Host.Run(Sub() h.App.ActiveDocument.Selection.SetTo({t}))
            h.Click("AppStudio/Diagnostics/Toggle Icon")
            Assert.Equal(MmStockIcon.mmStockIconNoEntry, Assert.Single(t.Icons.Stock))
            h.Click("AppStudio/Diagnostics/Toggle Icon")
            Assert.Empty(t.Icons.Stock)
        End Using
    End Sub

    <Fact>
    Public Sub J20_ReloadLoadsTheAppsFolderAgain()
        Using h As New Host()
            Host.WriteApp(h.AppsFolder, "Later", Host.OneButton("Later", "MessageBox|x"))
            h.Click("AppStudio/Maintenance/Reload")
            h.Idle()
            Assert.NotNull(h.Tab("Later"))
            Assert.Single(h.App.Ribbon.Tabs, Function(t) t.DisplayName = "AppStudio")
        End Using
    End Sub

    <Fact>
    Public Sub J20_RebuildWithoutAConfigurationMapReloadsInItsForm()
        Using h As New Host()
            Host.WriteApp(h.AppsFolder, "Later", Host.OneButton("Later", "MessageBox|x"))
            h.Click("AppStudio/Maintenance/Rebuild")
            Assert.NotNull(h.Tab("Later"))
            Assert.Contains("Reloading the apps", Report("Rebuild"))
        End Using
    End Sub

    <Fact>
    Public Sub J20_FactoryResetLeavesTheDefaultsTheNextStartReads()
        Dim home As String
        Using h As New Host()
            home = h.Home
            Host.WriteApp(Path.Combine(home, "Other"), "Old", Host.OneButton("Old", "MessageBox|x"))
            Host.Run(Sub()
                         Settings.Default.UserAppsFolder = Path.Combine(home, "Other")
                         Settings.Default.LoadRate = 3
                         Settings.Default.PeriodicEvents = False
                         Settings.Default.Save()
                     End Sub)
        End Using
        Using h As New Host(home:=home)
            Assert.NotNull(h.Tab("Old"))
            Host.Answer = Function(f) Reply(f, "factory reset restores", "Cancel")
            h.Click("AppStudio/Maintenance/Factory Reset")
            Assert.Equal(3, Settings.Default.LoadRate)
            Assert.DoesNotContain(Host.Dialogs, Function(d) d.Contains("Cannot find or execute"))
            Host.Answer = Function(f) Reply(f, "factory reset restores", "OK")
            h.Click("AppStudio/Maintenance/Factory Reset")
            Assert.Contains("The factory reset is complete.", Report("Factory reset"))
            Assert.Null(h.Tab("Old"))
        End Using
        Host.Run(Sub() Settings.Default.Reload())
        Using h As New Host(home:=home)
            Assert.Null(h.Tab("Old"))
            Assert.Equal(h.AppsFolder, Settings.Default.UserAppsFolder.TrimEnd("/"c, "\"c))
            Assert.Equal(9, Settings.Default.LoadRate)
            Assert.True(Settings.Default.PeriodicEvents)
        End Using
    End Sub

    <Fact>
    Public Sub J20_RaiseEventRunsTheManualEventsOfTheChosenApp()
        Using h As Host = Start("Demo", Demo)
            Host.Answer = Function(f)
                              If Not TypeOf f Is AppStudio.AppChooserForm Then Return False
                              Dim c = DirectCast(f, AppStudio.AppChooserForm)
                              c.listApps.SelectedItem = c.listApps.Items.Cast(Of AppStudio.AppInfo).First(Function(i) i.Caption = "Demo")
                              c.btnOK.PerformClick()
                              Return True
                          End Function
            h.Click("AppStudio/Maintenance/Raise Event")
            Assert.Contains(Host.Dialogs, Function(d) d.Contains("Manual event ran"))
        End Using
    End Sub

    <Fact>
    Public Sub J20_DeleteFileDeletesTheNamedFileAfterAsking()
        Using h As Host = Start("Del", Host.OneButton("Del", "admin.DeleteFile|notes.txt"))
            Dim notes As String = Path.Combine(h.AppsFolder, "Del", "notes.txt")
            File.WriteAllText(notes, "x")
            Host.Answer = Function(f) Reply(f, "notes.txt", "Cancel")
            h.Click("Del/G/B")
            Assert.True(File.Exists(notes))
            Host.Answer = Function(f) Reply(f, "notes.txt", "OK")
            h.Click("Del/G/B")
            Assert.False(File.Exists(notes))
        End Using
    End Sub

    <Fact>
    Public Sub J1_QuitAfterAReloadRemovesEveryTabAndAConnectAgainHearsTheHost()
        Dim h As New Host(prepare:=Sub(f) Host.WriteApp(f, "Demo", Host.OneButton("Demo", "MessageBox|x")))
        h.Click("AppStudio/Maintenance/Reload")
        h.Idle()
        h.Dispose()
        Assert.Empty(h.App.Ribbon.Tabs)
        Using again As New Host(home:=h.Home)
            Host.WriteApp(again.AppsFolder, "Later", Host.OneButton("Later", "MessageBox|x"))
            again.Click("AppStudio/Maintenance/Reload")
            again.Idle()
            Assert.NotNull(again.Tab("Later"))
        End Using
    End Sub
End Class
