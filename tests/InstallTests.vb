Imports System.Windows.Forms
Imports AppStudio

''' <summary>
''' J15-J17: install an app from its App Sharing Map (AppInstall, AppWizard), uninstall it
''' (AppUninstall), the wizard's update and refresh; the overwrite, keep-on-uninstall and
''' signature-state rules.
''' </summary>
Public Class InstallTests

    Private Const Body As String = "<appEvent name=""Opened"" eventType=""InstallerMapOpen"" enabled=""Always"" action=""MessageBox|A sharing map was opened"" guid=""Demo-e""/>"
    Private Shared ReadOnly Hash As New Lazy(Of String)(Function()
                                                             Using h As New Host(prepare:=Sub(f) WriteDemo(f, ""))
                                                                 Return Host.Run(Function() Host.HashOf("Demo"))
                                                             End Using
                                                         End Function)

    ''' <summary>Writes app Demo (a tab and an InstallerMapOpen event) with the given hash.</summary>
    Friend Shared Sub WriteDemo(folder As String, hash As String)
        Host.WriteApp(folder, "Demo", Host.OneButton("Demo", "MessageBox|Hi", Body), hash)
    End Sub

    ''' <summary>The real hash of Demo, found by a host of its own: ask before starting another host.</summary>
    Friend Shared Function DemoHash() As String
        Return Hash.Value
    End Function

    ''' <summary>
    ''' Writes an App Sharing Map of app Demo (as notes/jobs-installer.md §1.5): the app folder
    ''' node holds its configuration and docs/a.txt, docs/b.txt, all stamped as given.
    ''' </summary>
    Private Shared Function WriteMap(Optional stamp As String = "2026-01-01T10:00:00", Optional a As String = "first", Optional b As String = "second",
                                     Optional canUninstall As Boolean = True, Optional aProps As String = "", Optional mapAttr As String = "") As String
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "as-maps-" & Guid.NewGuid.ToString("N"))).FullName
        WriteDemo(dir, DemoHash())
        Dim config As String = File.ReadAllText(Path.Combine(dir, "Demo", "Demo configuration.xml"))
        Dim docs As String = Node("docs", 8192, Prop("location", "docs") & Prop("canUninstall", "True", "Boolean"), FileNode("a.txt", a, stamp, aProps) & FileNode("b.txt", b, stamp))
        Dim app As String = Node("Demo", 8192, Prop("location", "Demo") & Prop("canUninstall", canUninstall.ToString, "Boolean"), FileNode("Demo configuration.xml", config, stamp) & docs)
        Dim map As String = Path.Combine(dir, "Demo map.mmap")
        File.WriteAllText(map, $"<map>{mapAttr}" & Node("Demo App Sharing Map", 4096, Prop("name", "Demo"),
                               Node("Apps", 8192, Prop("location", "{my.apps}") & Prop("canUninstall", "False", "Boolean"), app)) & "</map>")
        Return map
    End Function

    Private Shared Function Node(text As String, type As Integer, props As String, Optional children As String = "") As String
        Return $"<topic text=""{text}""><attributes ns=""{Commons.T_AttrNameSpace}""><attribute name=""UIElementType"" value=""{type}""/></attributes>{props}{children}</topic>"
    End Function

    Private Shared Function Prop(name As String, value As String, Optional format As String = "Text") As String
        Return $"<property name=""{name}"" format=""{format}"" value=""{value}""/>"
    End Function

    Private Shared Function FileNode(name As String, content As String, stamp As String, Optional props As String = "") As String
        Return Node(name, 16384, Prop(name, stamp, "DateAndTime") & props, $"<attachment name=""{name}"">{Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(content))}</attachment>")
    End Function

    ''' <summary>Message boxes are answered OK, the other forms go to <paramref name="other"/> (else closed).</summary>
    Private Shared Sub Answer(Optional other As Func(Of Form, Boolean) = Nothing)
        Host.Answer = Function(f)
                          If f.GetType.Namespace = "System.Windows.Forms" Then
                              Host.Dialogs.Add(Host.FormText(f))
                              f.Controls.OfType(Of Button).First(Function(x) x.Text = "OK").PerformClick()
                              Return True
                          End If
                          Return other IsNot Nothing AndAlso other(f)
                      End Function
    End Sub

    Private Shared Sub Open(h As Host, map As String)
        Host.Run(Sub() h.App.Documents.Open(map, "", True))
    End Sub

    Private Shared Sub CloseMaps(h As Host)
        Host.Run(Sub()
                     For Each d In h.App.Documents.ToList()
                         d.Close()
                     Next
                 End Sub)
    End Sub

    Private Shared Function Installed(h As Host, ParamArray parts As String()) As String
        Return Path.Combine({h.AppsFolder, "Demo"}.Concat(parts).ToArray())
    End Function

    ''' <summary>As if Demo had been installed a minute ago: the time of its files and of its last install.</summary>
    Private Shared Sub InstalledAMinuteAgo(h As Host)
        Dim t As Date = Date.UtcNow.AddMinutes(-1)
        For Each f As String In Directory.GetFiles(Installed(h), "*", SearchOption.AllDirectories)
            File.SetLastWriteTimeUtc(f, t)
        Next
        Dim stamp As String = Installed(h, "-last updated.xml")
        File.WriteAllText(stamp, System.Text.RegularExpressions.Regex.Replace(File.ReadAllText(stamp), "lastInstall=""[^""]*""", $"lastInstall=""{t:s}"""))
    End Sub

    <Fact>
    Public Sub J15_InstallAppInstallsTheMapAndOpeningAMapThenRaisesInstallerMapOpen()
        Dim map As String = WriteMap()
        Using h As New Host()
            Answer()
            Open(h, map)
            Assert.True(h.Click("AppStudio/AppStudio/Install App"))
            Assert.Equal("first", File.ReadAllText(Installed(h, "docs", "a.txt")))
            Assert.True(File.Exists(Installed(h, "docs", "b.txt")) AndAlso File.Exists(Installed(h, "Demo App Sharing Map.mmap")))
            Assert.Contains("lastInstall=", File.ReadAllText(Installed(h, "-last updated.xml")))
            Assert.NotNull(h.Tab("Demo"))
            Assert.DoesNotContain(Host.Dialogs, Function(d) d.Contains("A sharing map was opened"))
            Open(h, map)
            For i As Integer = 1 To 5
                h.Idle()
            Next
            Assert.True(Host.Dialogs.Any(Function(d) d.Contains("A sharing map was opened")), String.Join("|", Host.Dialogs))
        End Using
    End Sub

    <Fact>
    Public Sub J15_WizardInstallsAnUnsignedMapOnlyWhenUnsignedAppsAreAllowed()
        Dim map As String = WriteMap()
        Dim seen As New List(Of String)
        Using h As New Host()
            Answer(Function(f)
                       Dim w = TryCast(f, AppWizardForm)
                       If w Is Nothing Then Return False
                       seen.Add(w.radInstall.Enabled & " " & w.lblSigInfo.Text)
                       If w.btnOK.Enabled Then w.btnOK.PerformClick() Else w.btnCancel.PerformClick()
                       Return True
                   End Function)
            Open(h, map)
            h.Click("AppStudio/AppStudio/App Wizard")
            Assert.False(Directory.Exists(Installed(h)))
            AppStudio.My.MySettings.Default.InstallUnsignedApps = True
            h.Click("AppStudio/AppStudio/App Wizard")
            Assert.StartsWith("False This app is not signed.", seen(0))
            Assert.Contains("turned off", seen(0))
            Assert.StartsWith("True This app is not signed.", seen(1))
            Assert.NotNull(h.Tab("Demo"))
        End Using
    End Sub

    <Fact>
    Public Sub Signature_AnInvalidSignatureBlocksTheWizardsInstall()
        Dim map As String = WriteMap(mapAttr:=$"<attributes ns=""{Commons.T_AttrNameSpace}""><attribute name=""AppSignature"" value=""12345""/></attributes>")
        Dim seen As String = Nothing
        Using h As New Host()
            AppStudio.My.MySettings.Default.InstallUnsignedApps = True
            Answer(Function(f)
                       Dim w = TryCast(f, AppWizardForm)
                       If w Is Nothing Then Return False
                       seen = w.btnOK.Enabled & " " & w.lblSigInfo.Text
                       w.btnCancel.PerformClick()
                       Return True
                   End Function)
            Open(h, map)
            h.Click("AppStudio/AppStudio/App Wizard")
            Assert.StartsWith("False The signature is invalid.", seen)
            Assert.False(Directory.Exists(Installed(h)))
        End Using
    End Sub

    <Fact>
    Public Sub Overwrite_AnEditedFileIsAskedForAndTheUpdateExistingRuleIsFollowed()
        Dim v1 As String = WriteMap()
        Dim v2 As String = WriteMap(stamp:="2026-02-01T10:00:00", a:="a v2", b:="b v2")
        Dim v3 As String = WriteMap(stamp:="2026-03-01T10:00:00", a:="a v3", aProps:=Prop("updateExisting", "Always"))
        Using h As New Host()
            Answer()
            Open(h, v1)
            h.Click("AppStudio/AppStudio/Install App")
            InstalledAMinuteAgo(h)
            File.WriteAllText(Installed(h, "docs", "a.txt"), "mine")
            Open(h, v2)
            h.Click("AppStudio/AppStudio/Install App")
            ' the edited file is asked for (the form closed: No) and kept, the other one is newer: replaced
            Assert.Contains(Host.Dialogs, Function(d) d.StartsWith("YesNoForm") AndAlso d.Contains("a.txt"))
            Assert.Equal("mine", File.ReadAllText(Installed(h, "docs", "a.txt")))
            Assert.Equal("b v2", File.ReadAllText(Installed(h, "docs", "b.txt")))
            Host.Dialogs.Clear()
            Open(h, v3)
            h.Click("AppStudio/AppStudio/Install App")
            Assert.DoesNotContain(Host.Dialogs, Function(d) d.StartsWith("YesNoForm"))
            Assert.Equal("a v3", File.ReadAllText(Installed(h, "docs", "a.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub Install_AnExceptionIsReportedAsAFailure()
        ' installed under another app's name, the map's backup copy has no folder to go to
        Dim map As String = WriteMap()
        Using h As New Host()
            Open(h, map)
            Assert.False(Host.Run(Function() InstallerModule.DocumentInstall(h.App.ActiveDocument, "Other")))
            Assert.Contains(Host.Dialogs, Function(d) d.Contains("DocumentInstall"))
        End Using
    End Sub

    <Fact>
    Public Sub J16_UninstallAppRemovesTheAppAndItsTab()
        Dim map As String = WriteMap()
        Using h As New Host()
            Answer(Function(f)
                       Dim c = TryCast(f, AppChooserForm)
                       If c IsNot Nothing Then c.btnOK.PerformClick()
                       Return c IsNot Nothing
                   End Function)
            Open(h, map)
            h.Click("AppStudio/AppStudio/Install App")
            CloseMaps(h)
            Assert.True(h.Click("AppStudio/AppStudio/Uninstall App"))
            Assert.False(Directory.Exists(Installed(h)))
            Assert.Null(h.Tab("Demo"))
        End Using
    End Sub

    <Fact>
    Public Sub KeepOnUninstall_AKeptFileAndFolderLeaveTheAppDisabledByName()
        Dim map As String = WriteMap(canUninstall:=False)
        Using h As New Host()
            Answer(Function(f)
                       Dim c = TryCast(f, AppChooserForm)
                       If c IsNot Nothing Then c.btnOK.PerformClick()
                       Return c IsNot Nothing
                   End Function)
            Open(h, map)
            h.Click("AppStudio/AppStudio/Install App")
            CloseMaps(h)
            InstalledAMinuteAgo(h)
            File.WriteAllText(Installed(h, "Demo configuration.xml"), File.ReadAllText(Installed(h, "Demo configuration.xml")))
            h.Click("AppStudio/AppStudio/Uninstall App")
            ' the edited configuration is asked for (No: kept), the folder is kept: the app stays, disabled
            Assert.True(File.Exists(Installed(h, "Demo configuration.xml")))
            Assert.False(Directory.Exists(Installed(h, "docs")))
            Assert.Contains("Demo", File.ReadAllLines(Path.Combine(h.AppsFolder, "Disabled Apps.txt")))
            Assert.Null(h.Tab("Demo"))
        End Using
    End Sub

    <Fact>
    Public Sub J17_WizardUpdateInstallsTheNewerFilesAndRefreshStaysBehindItsLicence()
        Dim v1 As String = WriteMap()
        Dim v2 As String = WriteMap(stamp:="2026-02-01T10:00:00", b:="b v2")
        Dim seen As String = Nothing
        Using h As New Host()
            AppStudio.My.MySettings.Default.InstallUnsignedApps = True
            Answer(Function(f)
                       Dim w = TryCast(f, AppWizardForm)
                       If w Is Nothing Then Return False
                       seen = $"{w.radUpdate.Checked} {w.radRefresh.Visible}"
                       w.btnOK.PerformClick()
                       Return True
                   End Function)
            Open(h, v1)
            h.Click("AppStudio/AppStudio/App Wizard")
            Open(h, v2)
            h.Click("AppStudio/AppStudio/App Wizard")
            Assert.Equal("True False", seen)
            Assert.Equal("b v2", File.ReadAllText(Installed(h, "docs", "b.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub J17_RefreshWritesAMapThatInstallsTheSameApp()
        Dim map As String = WriteMap()
        Dim refreshed As String = Path.Combine(Path.GetDirectoryName(map), "refreshed.mmap")
        Using h As New Host()
            Answer()
            Open(h, map)
            h.Click("AppStudio/AppStudio/Install App")
            File.WriteAllText(Installed(h, "docs", "b.txt"), "b refreshed")
            ' the wizard's Refresh, behind its licence check: the active (installed) map is exported again
            Assert.True(Host.Run(Function() AdminActions.AdminActionExportAppInstaller(Nothing, True)))
            File.Copy(Installed(h, "Demo App Sharing Map.mmap"), refreshed)
        End Using
        Using h As New Host()
            Answer()
            Open(h, refreshed)
            h.Click("AppStudio/AppStudio/Install App")
            Assert.Equal("first", File.ReadAllText(Installed(h, "docs", "a.txt")))
            Assert.Equal("b refreshed", File.ReadAllText(Installed(h, "docs", "b.txt")))
            Assert.NotNull(h.Tab("Demo"))
        End Using
    End Sub
End Class
