Imports System.Windows.Forms
Imports AppStudio

''' <summary>Helpers of the authoring tests: answers to the add-in's dialogs, maps and apps.</summary>
Public MustInherit Class AuthoringSteps

    ''' <summary>
    ''' Answers the add-in's dialogs in turn. A step is {text the dialog shows, [value,] button}: the value
    ''' is typed into the input box or file dialog, or picked in the list. Answered dialogs are read into
    ''' Host.Dialogs too; the others are closed by Host.
    ''' </summary>
    Protected Shared Function Steps(ParamArray s As String()()) As Func(Of Form, Boolean)
        Dim q As New Queue(Of String())(s)
        Return Function(f)
                   Dim text As String = Host.FormText(f)
                   If q.Count = 0 OrElse Not text.Contains(q.Peek()(0)) Then Return False
                   Host.Dialogs.Add(text)
                   Dim st As String() = q.Dequeue(), cs As List(Of Control) = Controls(f)
                   Dim list As ListBox = cs.OfType(Of ListBox).FirstOrDefault()
                   Dim box As Control = cs.FirstOrDefault(Function(c) TypeOf c Is TextBox OrElse (TypeOf c Is ComboBox AndAlso CType(c, ComboBox).DropDownStyle <> ComboBoxStyle.DropDownList))
                   If st.Length > 2 AndAlso list IsNot Nothing Then
                       list.SelectedIndex = Enumerable.Range(0, list.Items.Count).First(Function(i) (list.GetItemText(list.Items(i)).Trim & " (").StartsWith(st(1) & " ("))
                   ElseIf st.Length > 2 Then
                       box.Text = st(1)
                   End If
                   cs.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = st(st.Length - 1)).PerformClick()
                   Return True
               End Function
    End Function

    Private Shared Function Controls(c As Control) As List(Of Control)
        Dim all As New List(Of Control)
        For Each x As Control In c.Controls
            all.Add(x)
            all.AddRange(Controls(x))
        Next
        Return all
    End Function

    ''' <summary>Clicks a button with the answers given, then lets the host go idle until queued work (reloads) is done.</summary>
    Protected Shared Sub Press(h As Host, button As String, ParamArray s As String()())
        Host.Answer = Steps(s)
        Assert.True(h.Click(button), button)
        For i As Integer = 1 To 40
            If Not Host.Run(Function() Commons.o__AdminActionQueue.HasQueuedActions) Then Exit For
            h.Idle()
        Next
    End Sub

    Protected Shared Function Said(part As String) As Boolean
        Return Host.Dialogs.Any(Function(d) d.Contains(part))
    End Function

    Protected Shared Function Active(h As Host) As Document
        Return Host.Run(Function() h.App.ActiveDocument)
    End Function

    Protected Shared Function Node(d As Document, text As String) As Topic
        Return Host.Run(Function() d.Range(MmRange.mmRangeAllTopics, True).Cast(Of Topic).FirstOrDefault(Function(t) t.Text = text))
    End Function

    Protected Shared Function Prop(d As Document, text As String, name As String) As String
        Dim t As Topic = Node(d, text)
        Return Host.Run(Function() Utilities.TopicGetConfigPropertyAsString(t, name))
    End Function

    Protected Shared Function Under(t As Topic) As String
        Return Host.Run(Function() String.Join(",", t.AllSubTopics.Cast(Of Topic).Select(Function(x) x.Text)))
    End Function

    Protected Shared Sub SelectNode(d As Document, text As String)
        Dim t As Topic = Node(d, text)
        Host.Run(Sub() d.Selection.SetTo(New DocumentObject() {t}))
    End Sub

    ''' <summary>A map file in the host's format whose central topic reads text.</summary>
    Protected Shared Sub WriteMap(file As String, text As String)
        IO.File.WriteAllText(file, $"<map><topic text=""{text}""/></map>")
    End Sub

    ''' <summary>The app "Inst" as an install leaves it (no block file), with a file in a subfolder.</summary>
    Protected Shared Sub WriteInst(apps As String)
        Host.WriteApp(apps, "Inst", Host.OneButton("Inst", "MessageBox|hi"))
        Directory.CreateDirectory(Path.Combine(apps, "Inst", "sub"))
        File.WriteAllText(Path.Combine(apps, "Inst", "sub", "a.txt"), "a")
        File.WriteAllText(Path.Combine(apps, "Inst", "b.txt"), "b")
    End Sub

    ''' <summary>A host with the app "Inst" and its App Sharing Map, built by Add Installer and left active.</summary>
    Protected Shared Function InstWithSharingMap() As Host
        Dim h As New Host(prepare:=AddressOf WriteInst)
        Press(h, "AppStudio/Installer/Add Installer", {"Choose", "Inst", "OK"})
        Return h
    End Function

    ''' <summary>A host whose apps folder holds the app with its right hash (the app is loaded once to learn it).</summary>
    Protected Shared Function HostWithValidApp(name As String, body As String, files As Action(Of String)) As Host
        Dim home As String
        Using h As New Host(prepare:=Sub(f)
                                         Host.WriteApp(f, name, body)
                                         files(Path.Combine(f, name))
                                     End Sub)
            home = h.Home
            Host.WriteApp(h.AppsFolder, name, body, Host.Run(Function() Host.HashOf(name)))
        End Using
        Return New Host(home:=home)
    End Function

    ''' <summary>
    ''' The state behind the signing licence check, as a commercial developer's valid licence leaves it
    ''' (no key is made): the tests of what signing does begin here.
    ''' </summary>
    Protected Shared Sub BehindTheLicenceCheck(h As Host, m_Map As Document)
        Host.Run(Sub()
                     Dim o_Licence As New Licence(Commons.T_BaseAppFLA, "")
                     o_Licence.LFeatureLevel = Licence.enumFeatureLevel.flv_CommercialDeveloper
                     GetType(Licence).GetField("e__Status", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(o_Licence, Licence.EnumLStatus.lst_Valid)
                     Commons.o__Licences.LicenceItems(Commons.T_BaseAppFLA) = o_Licence
                     h.App.Options.UserName = "Tester"
                     m_Map.Properties.CompanyName = "Tests Ltd"
                     m_Map.Save()
                 End Sub)
    End Sub
End Class

''' <summary>J23: app maintenance from the base app's Apps group (and an app's own buttons).</summary>
Public Class AppAuthoringTests
    Inherits AuthoringSteps

    <Fact>
    Public Sub J23_AddAppMakesAnAppThatLoadsAfterReload()
        Dim home As String
        Using h As New Host()
            Press(h, "AppStudio/Apps/Add App", {"Name of the App", "Demo", "OK"})
            Assert.True(Host.Run(Function() Commons.o__BaseApp.Apps.HasItemByCaption("Demo")))
            Dim demo As String = Path.Combine(h.AppsFolder, "Demo")
            Assert.Equal({"-Demo configuration.mmap", "-block install.txt", "Demo App Sharing Map.mmap", "Demo configuration.xml"},
                         Directory.GetFiles(demo).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))
            ' Unlicensed, the XML has no publishing level nor hash: write what a licensed export writes.
            Dim xml As New Xml.XmlDocument
            xml.Load(Path.Combine(demo, "Demo configuration.xml"))
            xml.DocumentElement.SetAttribute("pubLevel", "11")
            xml.Save(Path.Combine(demo, "Demo configuration.xml"))
            Press(h, "AppStudio/Maintenance/Reload")
            xml.DocumentElement.SetAttribute("hash", Host.Run(Function() Host.HashOf("Demo")))
            xml.Save(Path.Combine(demo, "Demo configuration.xml"))
            home = h.Home
        End Using
        Using h As New Host(home:=home)
            Assert.True(Host.Dialogs.Count = 0, String.Join("|", Host.Dialogs))
            Assert.True(Host.Run(Function() Commons.o__BaseApp.Apps("Demo").IsValid))
        End Using
    End Sub

    <Fact>
    Public Sub J23_ConvertAppMakesAnInstalledAppReadWriteWithItsConfigurationMap()
        Using h As New Host(prepare:=AddressOf WriteInst)
            Press(h, "AppStudio/Apps/Convert App", {"Choose", "Inst", "OK"}, {"Convert App ""Inst""", "OK"})
            Assert.True(File.Exists(Path.Combine(h.AppsFolder, "Inst", "-block install.txt")))
            Assert.Equal(Path.Combine(h.AppsFolder, "Inst", "-Inst configuration.mmap"), Active(h).FullName)
        End Using
    End Sub

    <Fact>
    Public Sub J23_CopyAppMakesANewAppWithANewGuidAndNoSharingMap()
        Using h As New Host(prepare:=Sub(f)
                                         WriteInst(f)
                                         WriteMap(Path.Combine(f, "Inst", "-Inst project.mmap"), "P")
                                         WriteMap(Path.Combine(f, "Inst", "Inst App Sharing Map.mmap"), "S")
                                     End Sub)
            Press(h, "AppStudio/Apps/Copy App", {"Choose", "Inst", "OK"}, {"Name of the App", "Copy", "OK"})
            Dim copy As String = Path.Combine(h.AppsFolder, "Copy")
            Assert.True(File.Exists(Path.Combine(copy, "-Copy project.mmap")) AndAlso File.Exists(Path.Combine(copy, "sub", "a.txt")))
            Assert.False(File.Exists(Path.Combine(copy, "Copy App Sharing Map.mmap")) OrElse File.Exists(Path.Combine(copy, "Inst App Sharing Map.mmap")))
            Assert.True(Host.Run(Function() Commons.o__BaseApp.Apps.HasItemByCaption("Copy")))
            Assert.NotEqual(Host.Run(Function() Commons.o__BaseApp.Apps("Inst").Guid), Host.Run(Function() Commons.o__BaseApp.Apps("Copy").Guid))
        End Using
    End Sub

    <Fact>
    Public Sub J23_RenameAppWaitsForItsMapsToCloseThenMovesTheApp()
        Using h As New Host(prepare:=Sub(f)
                                         WriteInst(f)
                                         File.WriteAllText(Path.Combine(f, "Inst", "-block install.txt"), "")
                                         WriteMap(Path.Combine(f, "Inst", "-Inst project.mmap"), "P")
                                     End Sub)
            Host.Run(Sub() h.App.Documents.Open(Path.Combine(h.AppsFolder, "Inst", "-Inst project.mmap"), "", True))
            Press(h, "AppStudio/Apps/Rename App", {"Choose", "Inst", "OK"})
            Assert.True(Said("Close -Inst project.mmap first."))
            Host.Run(Sub() h.App.ActiveDocument.Close())
            Press(h, "AppStudio/Apps/Rename App", {"Choose", "Inst", "OK"}, {"Name of the App", "Tool", "OK"})
            Assert.False(Directory.Exists(Path.Combine(h.AppsFolder, "Inst")))
            Assert.True(File.Exists(Path.Combine(h.AppsFolder, "Tool", "-Tool project.mmap")))
            Assert.Contains("name=""Tool""", File.ReadAllText(Path.Combine(h.AppsFolder, "Tool", "Tool configuration.xml")))
            Assert.True(Host.Run(Function() Commons.o__BaseApp.Apps.HasItemByCaption("Tool")))
        End Using
    End Sub

    ' The macro template comes from the app's file.macrotemplate token.
    Private Const ToolsBody As String = "<textToken name=""file.macrotemplate"" value=""tmpl.mmbas""/><ribbonTab caption=""Tools"" guid=""t-t""><ribbonGroup caption=""G"" guid=""t-g"" image=""g.png"">" &
        "<ribbonButton caption=""File"" guid=""t-f"" image=""b.png"" enabled=""Always"" action=""admin.AddAppFile|page.mmap|Maps""/>" &
        "<ribbonButton caption=""Macro"" guid=""t-m"" image=""b.png"" enabled=""Always"" action=""admin.AddAppMacro|Tools""/></ribbonGroup></ribbonTab>"

    <Fact>
    Public Sub J23_AddAppFileCopiesTheTemplateIntoTheChosenAppAndOpensIt()
        Using h As Host = HostWithValidApp("Tools", ToolsBody, Sub(d) WriteMap(Path.Combine(d, "page.mmap"), "Page"))
            Dim target As String = Path.Combine(h.AppsFolder, "Tools", "notes.mmap")
            Press(h, "Tools/G/File", {"Choose", "Tools", "OK"}, {"Save as type:", target, "Save"})
            Assert.Equal(File.ReadAllText(Path.Combine(h.AppsFolder, "Tools", "page.mmap")), File.ReadAllText(target))
            Assert.Equal(target, Active(h).FullName)
        End Using
    End Sub

    <Fact>
    Public Sub J23_AddAppMacroWritesTheMacroFromItsTemplate()
        Using h As Host = HostWithValidApp("Tools", ToolsBody, Sub(d) File.WriteAllText(Path.Combine(d, "tmpl.mmbas"), "Sub Main" & vbLf & "End Sub"))
            Press(h, "Tools/G/Macro")
            ' Opening it for editing goes through the shell, which has no editor for macros here.
            Assert.Equal("Sub Main" & vbLf & "End Sub", File.ReadAllText(Path.Combine(h.AppsFolder, "Tools", "Tools Macro.mmbas")))
        End Using
        Using h As New Host(prepare:=AddressOf WriteInst)
            ' From the base app's button the base app's own template is used.
            Press(h, "AppStudio/Apps/Add App Macro", {"Choose", "Inst", "OK"})
            Assert.True(File.Exists(Path.Combine(h.AppsFolder, "Inst", "Inst Macro.mmbas")))
        End Using
    End Sub

    <Fact>
    Public Sub J23_EditAppOpensTheFilePickedInTheAppFolder()
        Using h As New Host(prepare:=Sub(f)
                                         WriteInst(f)
                                         WriteMap(Path.Combine(f, "Inst", "notes.mmap"), "Notes")
                                     End Sub)
            Dim notes As String = Path.Combine(h.AppsFolder, "Inst", "notes.mmap")
            Press(h, "AppStudio/Apps/Edit App", {"Choose", "Inst", "OK"}, {"Edit App - Inst", notes, "Open"})
            Assert.Equal(notes, Active(h).FullName)
        End Using
    End Sub

    <Fact>
    Public Sub J23_AddProjectMapMakesItAndEditProjectMapOpensIt()
        Using h As New Host(prepare:=AddressOf WriteInst)
            Dim project As String = Path.Combine(h.AppsFolder, "Inst", "-Inst project.mmap")
            Press(h, "AppStudio/Apps/Add Project Map", {"Choose", "Inst", "OK"})
            Assert.Equal(project, Active(h).FullName)
            Host.Run(Sub() h.App.ActiveDocument.Close())
            Press(h, "AppStudio/Apps/Edit Project Map", {"Choose", "Inst", "OK"})
            Assert.Equal("Inst project", Host.Run(Function() h.App.ActiveDocument.CentralTopic.Text))
            Assert.Equal(project, Active(h).FullName)
        End Using
    End Sub

    <Fact>
    Public Sub J23_AddConfigMapWritesTheAppIntoItAndEditConfigMapOpensIt()
        Using h As New Host(prepare:=AddressOf WriteInst)
            Dim config As String = Path.Combine(h.AppsFolder, "Inst", "-Inst configuration.mmap")
            Press(h, "AppStudio/Apps/Add Config Map", {"Choose", "Inst", "OK"})
            Assert.True(Host.Run(Function() Utilities.DocumentIsConfigurationMap(h.App.ActiveDocument)))
            Assert.NotNull(Node(Active(h), "B"))
            Host.Run(Sub() h.App.ActiveDocument.Close())
            Press(h, "AppStudio/Apps/Edit Config Map", {"Choose", "Inst", "OK"})
            Assert.Equal(config, Active(h).FullName)
        End Using
    End Sub

    <Fact>
    Public Sub J23_ACancelledOrRefusedActionTellsNoMore()
        Using h As New Host()
            Press(h, "AppStudio/Apps/Edit Config Map", {"Choose", "Cancel"})
            Press(h, "AppStudio/Apps/Add App", {"Name of the App", "AppStudio", "OK"})
            Assert.True(Said("""AppStudio"" cannot be used as an App name."))
            Assert.False(Said("Cannot find or execute"))
        End Using
    End Sub
End Class

''' <summary>J24: App Sharing Maps from the base app's Installer group; signing behind its licence check.</summary>
Public Class InstallerAuthoringTests
    Inherits AuthoringSteps

    <Fact>
    Public Sub J24_AddInstallerBuildsTheSharingMapWithTheFolderTree()
        Using h As Host = InstWithSharingMap()
            Dim map As Document = Active(h)
            Assert.Equal(Path.Combine(h.AppsFolder, "Inst", "Inst App Sharing Map.mmap"), map.FullName)
            Assert.True(Host.Run(Function() Utilities.DocumentIsInstallerMap(map)))
            Assert.Equal("Inst", Under(Node(map, "Apps")))
            Assert.Equal("sub,b.txt,Inst configuration.xml", Under(Node(map, "Inst")))
            Assert.Equal("a.txt", Under(Node(map, "sub")))
            Assert.True(Said("Files removed: 0"))
        End Using
    End Sub

    <Fact>
    Public Sub J24_AddInstallerArchivesThePresentMapOutOfTheNewOne()
        Using h As Host = InstWithSharingMap()
            Host.Run(Sub() h.App.ActiveDocument.Close())
            Press(h, "AppStudio/Installer/Add Installer", {"Choose", "Inst", "OK"}, {"Replace the App Sharing Map", "OK"})
            Assert.Single(Directory.GetFiles(Path.Combine(h.AppsFolder, "Inst"), "-Inst App Sharing Map (*).mmap"))
            Assert.Equal("sub,b.txt,Inst configuration.xml", Under(Node(Active(h), "Inst")))
        End Using
    End Sub

    <Fact>
    Public Sub J24_EditInstallerAddsTheMapWhenMissingThenOpensIt()
        Using h As New Host(prepare:=AddressOf WriteInst)
            Press(h, "AppStudio/Installer/Edit Installer", {"Choose", "Inst", "OK"})
            Assert.True(File.Exists(Path.Combine(h.AppsFolder, "Inst", "Inst App Sharing Map.mmap")))
            Host.Run(Sub() h.App.ActiveDocument.Close())
            Press(h, "AppStudio/Installer/Edit Installer", {"Choose", "Inst", "OK"})
            Assert.Equal(Path.Combine(h.AppsFolder, "Inst", "Inst App Sharing Map.mmap"), Active(h).FullName)
        End Using
    End Sub

    <Fact>
    Public Sub J24_ExportOfANewAppWritesAnUnsignedMapThatInstallsItsFilesInAFreshHome()
        Dim copied As String
        Using h As New Host()
            Press(h, "AppStudio/Apps/Add App", {"Name of the App", "Demo", "OK"})
            Directory.CreateDirectory(Path.Combine(h.AppsFolder, "Demo", "sub"))
            File.WriteAllText(Path.Combine(h.AppsFolder, "Demo", "sub", "a.txt"), "a")
            File.WriteAllText(Path.Combine(h.AppsFolder, "Demo", "b.txt"), "b")
            Press(h, "AppStudio/Installer/Export Installer", {"Choose", "Demo", "OK"}, {"Export the files of App ""Demo""", "OK"})
            Dim map As Document = Active(h)
            Assert.Equal("Demo configuration.xml,sub,b.txt", Under(Node(map, "Demo")))
            Assert.Equal("a.txt", Under(Node(map, "sub")))
            Press(h, "AppStudio/Installer/Check Installer")
            Assert.True(Said("Installer Map is not signed"))
            copied = Path.Combine(h.Home, "shared.mmap")
            File.Copy(map.FullName, copied)
        End Using
        Using h As New Host()
            Host.Run(Sub() h.App.Documents.Open(copied, "", True))
            Press(h, "AppStudio/AppStudio/Install App", {"Install the app ""Demo""", "OK"})
            Assert.Equal("a", File.ReadAllText(Path.Combine(h.AppsFolder, "Demo", "sub", "a.txt")))
            Assert.Equal("b", File.ReadAllText(Path.Combine(h.AppsFolder, "Demo", "b.txt")))
            Assert.True(File.Exists(Path.Combine(h.AppsFolder, "Demo", "Demo configuration.xml")))
        End Using
    End Sub

    <Fact>
    Public Sub J24_RefreshInstallerKeepsThePickedMapInStepWithTheFolder()
        Using h As Host = InstWithSharingMap()
            Dim map As Document = Active(h)
            File.WriteAllText(Path.Combine(h.AppsFolder, "Inst", "sub", "c.txt"), "c")
            File.Delete(Path.Combine(h.AppsFolder, "Inst", "b.txt"))
            Host.Run(Sub() h.App.Documents.Add(True))
            Press(h, "AppStudio/Installer/Refresh Installer", {"Select an app sharing map", map.FullName, "Open"})
            Assert.Equal("sub,Inst configuration.xml", Under(Node(map, "Inst")))
            Assert.Equal("a.txt,c.txt", Under(Node(map, "sub")))
            Assert.False(Host.Run(Function() map.IsModified))
        End Using
    End Sub

    <Fact>
    Public Sub J24_InsertFolderNodeUnderTheAppsNodeLeavesTheAppFolderToExport()
        Using h As Host = InstWithSharingMap()
            Dim map As Document = Active(h)
            SelectNode(map, "Apps")
            Press(h, "AppStudio/Installer/Insert Folder Node", {"Folder name:", "Other", "OK"})
            Assert.Equal("Inst,Other", Under(Node(map, "Apps")))
            Assert.Equal("Other", Prop(map, "Other", "location"))
            ' An export afterwards keeps the app folder's files.
            Press(h, "AppStudio/Installer/Export Installer", {"Export the files", "OK"})
            Assert.Equal("sub,b.txt,Inst configuration.xml", Under(Node(map, "Inst")))
        End Using
    End Sub

    <Fact>
    Public Sub J24_InsertFileNodeAttachesThePickedFileUnderTheSelectedFolder()
        Using h As Host = InstWithSharingMap()
            Dim map As Document = Active(h), extra As String = Path.Combine(h.Home, "extra.txt")
            File.WriteAllText(extra, "x")
            Press(h, "AppStudio/Installer/Insert File Node")
            Assert.True(Said("Select the topic under which to insert the File Install Node"))
            SelectNode(map, "sub")
            Press(h, "AppStudio/Installer/Insert File Node", {"New File Install Node", extra, "Open"})
            Assert.Equal("a.txt,extra.txt", Under(Node(map, "sub")))
            Dim inserted As Topic = Node(map, "extra.txt")
            Assert.Equal("extra.txt", Host.Run(Function() inserted.Attachments(1).FileName))
            Assert.Equal(File.GetLastWriteTimeUtc(extra).ToString("s"), Host.Run(Function() InstallerUtilities.AttachmentTimestampRead(inserted, "extra.txt").ToString("s")))
        End Using
    End Sub

    <Fact>
    Public Sub J24_InsertUninstallNodeNamesTheFileUnderTheSelectedFolder()
        Using h As Host = InstWithSharingMap()
            Dim map As Document = Active(h)
            SelectNode(map, "sub")
            Press(h, "AppStudio/Installer/Insert Uninstall Node", {"Name of the file to uninstall:", "old.txt", "OK"})
            Assert.Equal("a.txt,old.txt", Under(Node(map, "sub")))
            Dim inserted As Topic = Node(map, "old.txt")
            Assert.Equal(EnumConfigElementType.cet_FileUninstallNode, Host.Run(Function() Utilities.TopicGetConfigElementType(inserted)))
            Assert.Equal("old.txt", Prop(map, "old.txt", "name"))
            Assert.False(Said("ElementEditorForm"))   ' the editor offers installer nodes only to a corporate developer
        End Using
    End Sub

    <Fact>
    Public Sub J24_SignAndUnsignRefuseWithoutALicence()
        Using h As Host = InstWithSharingMap()
            Press(h, "AppStudio/Installer/Sign Installer")
            Press(h, "AppStudio/Installer/Unsign Installer")
            Assert.Equal(2, Host.Dialogs.Where(Function(d) d.Contains("Invalid AppStudio licence key for this action")).Count)
            Assert.False(Host.Run(Function() AppSigning.DocumentIsSigned(h.App.ActiveDocument)))
        End Using
    End Sub

    <Fact>
    Public Sub J24_BehindTheLicenceCheck_SignedMapChangedAfterSigningReadsInvalid()
        Using h As Host = InstWithSharingMap()
            Dim map As Document = Active(h)
            BehindTheLicenceCheck(h, map)
            Press(h, "AppStudio/Installer/Sign Installer")
            Assert.True(Said("App Sharing Map is signed"))
            Assert.False(Host.Run(Function() map.IsModified))
            Host.Dialogs.Clear()
            Press(h, "AppStudio/Installer/Check Installer")
            Assert.True(Said("App Sharing Map is signed"))
            Host.Run(Sub() Utilities.TopicSetConfigPropertyAsString(map.CentralTopic, "version", "2.0"))
            Press(h, "AppStudio/Installer/Check Installer")
            Assert.True(Said("App Sharing Map signature is invalid"))
        End Using
    End Sub

    <Fact>
    Public Sub J24_BehindTheLicenceCheck_UnsignLeavesTheMapUnsigned()
        Using h As Host = InstWithSharingMap()
            Dim map As Document = Active(h)
            BehindTheLicenceCheck(h, map)
            Press(h, "AppStudio/Installer/Sign Installer")
            Press(h, "AppStudio/Installer/Unsign Installer")
            Assert.False(Host.Run(Function() AppSigning.DocumentIsSigned(map)))
            Assert.False(Host.Run(Function() map.IsModified))
            Host.Dialogs.Clear()
            Press(h, "AppStudio/Installer/Check Installer")
            Assert.True(Said("Installer Map is not signed"))
        End Using
    End Sub

    <Fact>
    Public Sub J24_BehindTheLicenceCheck_TheSigningLogCountsTheAttachments()
        Using h As Host = InstWithSharingMap()
            Dim map As Document = Active(h)
            BehindTheLicenceCheck(h, map)
            Host.Run(Sub() AppStudio.My.MySettings.Default.LoggingLevel = 5)
            Host.Run(Sub() Commons.o__SessionLog.Reset())
            Press(h, "AppStudio/Installer/Sign Installer")
            Assert.Contains("3 Attachment(s)", Host.Run(Function() File.ReadAllText(Commons.o__SessionLog.Filename)))
        End Using
    End Sub
End Class
