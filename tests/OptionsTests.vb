Imports System.Reflection
Imports System.Windows.Forms
Imports AppStudio

''' <summary>J18: the options form (admin.EditOptions from the base app's Options button).</summary>
Public Class OptionsTests

    ''' <summary>Alt+X as the form sees it: its KeyUp (KeyPreview) with the Alt modifier.</summary>
    Private Shared Sub AltX(o As OptionsForm)
        GetType(Control).GetMethod("OnKeyUp", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(o, {New KeyEventArgs(Keys.X Or Keys.Alt)})
    End Sub

    ''' <summary>Answers the options form once with <paramref name="act"/>, which ends with OK.</summary>
    Friend Shared Sub OnOptions(act As Action(Of OptionsForm))
        Dim done As Boolean = False
        Host.Answer = Function(f)
                          Dim o = TryCast(f, OptionsForm)
                          If o IsNot Nothing AndAlso Not done Then
                              done = True
                              o.BeginInvoke(act, o)   ' after this tick, so that its own dialogs are answered too
                          End If
                          Return o IsNot Nothing
                      End Function
    End Sub

    <Fact>
    Public Sub J18_OptionsSavesWhatTheNextStartReadsAndResetRestoresTheDefaults()
        Dim home As String, seen As String = Nothing, hash As String = InstallTests.DemoHash()
        Using h As New Host(prepare:=Sub(f) InstallTests.WriteDemo(f, hash))
            home = h.Home
            Assert.NotNull(h.Tab("Demo"))
            OnOptions(Sub(o)
                          o.lstApps.SetItemChecked(0, False)
                          o.chkInstallUnsignedApps.Checked = True
                          AltX(o)
                          o.chkPeriodicEvents.Checked = False
                          o.btnAbout.PerformClick()
                          o.BtnOK.PerformClick()
                      End Sub)
            h.Click("AppStudio/AppStudio/Options")
            h.Idle()
            Assert.Null(h.Tab("Demo"))
            Assert.Contains(Host.Dialogs, Function(d) d.StartsWith("InfoForm"))
        End Using
        AppStudio.My.MySettings.Default.Reload()
        Assert.False(AppStudio.My.MySettings.Default.PeriodicEvents)
        Using h As New Host(home:=home)
            Assert.Null(h.Tab("Demo"))
            OnOptions(Sub(o)
                          AltX(o)
                          seen = $"{o.chkInstallUnsignedApps.Checked} {o.chkPeriodicEvents.Checked}"
                          o.btnReset.PerformClick()
                          o.linkMyAppsFolder.Text = Path.Combine(home, "Other apps")
                          o.BtnOK.PerformClick()
                      End Sub)
            h.Click("AppStudio/AppStudio/Options")
            Assert.Equal("True False", seen)
            Assert.Equal(Path.Combine(home, "Other apps"), AppStudio.My.MySettings.Default.UserAppsFolder)
            Assert.False(AppStudio.My.MySettings.Default.InstallUnsignedApps)
            Assert.True(AppStudio.My.MySettings.Default.PeriodicEvents)
        End Using
    End Sub

    <Fact>
    Public Sub J18_EnableAllLeavesAnAppWithoutConfigurationDisabled()
        Using h As New Host(prepare:=Sub(f) Directory.CreateDirectory(Path.Combine(f, "Empty")))
            OnOptions(Sub(o)
                          o.chkEnableAll.Checked = False
                          o.chkEnableAll.Checked = True
                          o.BtnOK.PerformClick()
                      End Sub)
            h.Click("AppStudio/AppStudio/Options")
            Assert.Contains("Empty", File.ReadAllLines(Path.Combine(h.AppsFolder, "Disabled Apps.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub Options_CancelAsksOnceBeforeDiscardingUnderMono()
        Dim prompts As Integer = 0
        Using h As New Host()
            OnOptions(Sub(o)
                          o.chkAppLoadEvents.Checked = False
                          o.BtnCancel.PerformClick()
                          o.BtnOK.PerformClick()
                      End Sub)
            Dim options = Host.Answer
            Host.Answer = Function(f)
                              If f.GetType.Namespace <> "System.Windows.Forms" Then Return options(f)
                              prompts += 1
                              f.Controls.OfType(Of Button).First(Function(x) x.Text = "Cancel").PerformClick()
                              Return True
                          End Function
            h.Click("AppStudio/AppStudio/Options")
            Assert.Equal(1, prompts)
            Assert.False(AppStudio.My.MySettings.Default.AppLoadEvents)
        End Using
    End Sub
End Class
