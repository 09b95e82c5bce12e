''' <summary>J1-J3: start and stop, app loading, a ribbon button's click.</summary>
Public Class StartTests

    <Fact>
    Public Sub J1_StartBuildsTheBaseAppAndStopRemovesIt()
        Dim h As New Host()
        Assert.NotNull(h.Tab("AppStudio"))
        Assert.True(Host.Run(Function() h.Button("AppStudio/AppStudio/Options").RaiseUpdateState().Enabled))
        ' Actions that take their file or languages from the app whose button runs them are no base app buttons.
        Assert.All({"AppStudio/App Language", "Maintenance/Delete File", "Apps/Add App File"}, Sub(b) Assert.Null(h.Button("AppStudio/" & b)))
        h.Dispose()
        Assert.Null(h.Tab("AppStudio"))
        Assert.Null(AppStudio.Commons.o__BaseApp)
    End Sub

    <Fact>
    Public Sub J1_WrongHostVersionShowsTheErrorAndLoadsNothing()
        Using h As New Host(version:="25.0.200")
            Assert.Null(h.Tab("AppStudio"))
            Assert.Contains(Host.Dialogs, Function(d) d.Contains("v26") AndAlso d.Contains("v25"))
        End Using
    End Sub

    <Fact>
    Public Sub J2_J3_AppWithItsHashLoadsAndItsButtonRunsItsAction()
        Dim hash As String = Nothing, home As String
        Using h As New Host(prepare:=Sub(f) Host.WriteApp(f, "Hello", Host.OneButton("Hello", "MessageBox|Hello from my app|Greeting")))
            ' A wrong hash: loaded with the invalid-config warning, its button disabled.
            Assert.Contains(Host.Dialogs, Function(d) d.Contains("""Hello"""))
            Assert.False(h.Click("Hello/G/B"))
            hash = Host.Run(Function() Host.HashOf("Hello"))
            home = h.Home
            Host.WriteApp(h.AppsFolder, "Hello", Host.OneButton("Hello", "MessageBox|Hello from my app|Greeting"), hash)
        End Using
        Using h As New Host(home:=home)
            Assert.Empty(Host.Dialogs)
            Assert.True(h.Click("Hello/G/B"))
            Assert.Contains(Host.Dialogs, Function(d) d.Contains("Hello from my app"))
        End Using
    End Sub

    <Fact>
    Public Sub J2_DisabledAppIsSkipped()
        Using h As New Host(prepare:=Sub(f)
                                         Host.WriteApp(f, "Off", Host.OneButton("Off", "MessageBox|x"))
                                         File.WriteAllText(Path.Combine(f, "Disabled Apps.txt"), "Off" & vbLf)
                                     End Sub)
            Assert.Null(h.Tab("Off"))
            Assert.True(Host.Dialogs.Count = 0, String.Join(" ", Host.Dialogs).Replace(vbLf, " ").Replace(vbCr, " "))
        End Using
    End Sub

    <Fact>
    Public Sub J2_GatewayEnableMacroThatReportsFailureIsFollowedByTheDisableMacro()
        Using h As New Host(prepare:=Sub(f)
                                         Host.WriteApp(f, "Gate", "")
                                         File.WriteAllText(Path.Combine(f, "Gate", "AppsMenu_Enable.mmbas"), "Sub Main" & vbLf & "End Sub")
                                         File.WriteAllText(Path.Combine(f, "Gate", "AppsMenu_Disable.mmbas"), "Sub Main" & vbLf & "End Sub")
                                     End Sub)
            Dim macro As New AppStudio.Connect()
            AddHandler h.App.MacroRunning, Sub(file) macro.SetMacroResponse(macro.GetMacroParameters().Split("|"c)(0), False, "")
            h.App.MacrosRun.Clear()
            h.Click("AppStudio/Maintenance/Reload")
            h.Idle()
            Assert.Equal({"AppsMenu_Enable.mmbas", "AppsMenu_Disable.mmbas"}, h.App.MacrosRun.Select(Function(m) Path.GetFileName(m)))
        End Using
    End Sub
End Class
