Imports System.Security
Imports System.Windows.Forms
Imports AppStudio

''' <summary>J10-J14: the basic actions (types 1-27) from an app's ribbon buttons, and the rules they rest on.</summary>
Public Class BasicActionsTests

    ''' <summary>
    ''' Connects a host whose app "Try" (with its real hash) has one button B0, B1, ... per action, after
    ''' prepare has written the app's files into its folder.
    ''' </summary>
    Private Shared Function Start(actions As String(), Optional prepare As Action(Of String) = Nothing, Optional schema As Integer = 1,
                                  Optional tokens As String = "", Optional attributes As String = "") As Host
        Dim body As String = tokens & "<ribbonTab caption=""Try"" guid=""try-t""><ribbonGroup caption=""G"" guid=""try-g"" image=""g.png"">" &
            String.Concat(actions.Select(Function(a, i) $"<ribbonButton caption=""B{i}"" guid=""try-b{i}"" image=""b.png"" enabled=""Always"" {attributes} action=""{SecurityElement.Escape(a)}""/>")) &
            "</ribbonGroup></ribbonTab>"
        Dim write = Sub(appsFolder As String, appHash As String)
                        Host.WriteApp(appsFolder, "Try", body, appHash)
                        Dim config As String = Path.Combine(appsFolder, "Try", "Try configuration.xml")
                        File.WriteAllText(config, File.ReadAllText(config).Replace("readSchema=""1""", $"readSchema=""{schema}"""))
                        prepare?.Invoke(Path.Combine(appsFolder, "Try"))
                    End Sub
        Dim hash As String, home As String
        Using h As New Host(prepare:=Sub(f) write(f, ""))
            hash = Host.Run(Function() Host.HashOf("Try"))
            home = h.Home
            write(h.AppsFolder, hash)
        End Using
        Return New Host(home:=home)
    End Function

    Private Shared Function Map(text As String) As String
        Return $"<map><topic text=""{text}""><topic text=""{text} 1""/></topic></map>"
    End Function

    ''' <summary>The text of the active map's topics, one per line.</summary>
    Private Shared Function ActiveMap(h As Host) As String
        Return Host.Run(Function() If(h.App.ActiveDocument Is Nothing, "", String.Join(vbLf, h.App.ActiveDocument.Range(MmRange.mmRangeAll, True).Cast(Of Topic).Select(Function(t) t.Text))))
    End Function

    ''' <summary>Answers the add-in's file dialog: records its title, types the file (if any) and clicks Open/Save.</summary>
    Private Shared Function FileDialog(f As Form, file As String, titles As List(Of String)) As Boolean
        If Not f.GetType.FullName.EndsWith("DialogForm") Then Return False
        titles.Add(f.Text)
        If file IsNot Nothing Then f.Controls.OfType(Of ComboBox).Last(Function(c) c.GetType Is GetType(ComboBox)).Text = file
        f.Controls.OfType(Of Button).First(Function(b) b.Text = "Open" OrElse b.Text = "Save").PerformClick()
        Return True
    End Function

    <Fact>
    Public Sub J10_MessageAboutAndViewFileShowTheirTextWithCopyAndSave()
        Dim titles As New List(Of String), copied As String = "", state As Integer
        Using h = Start({"MessageBox|Hello from {this.app.name}&#10;line two|Greeting", "About", "ViewFile|readme.txt|Readme|resolvetokens", "ViewFile|readme.rtf", "RunMacro|hello.mmbas"},
                        Sub(f)
                            File.WriteAllText(Path.Combine(f, "readme.txt"), "Readme of {this.app.name}")
                            File.WriteAllText(Path.Combine(f, "readme.rtf"), "{\rtf1\ansi Rich {\b bold} text\par}")
                            File.WriteAllText(Path.Combine(f, "hello.mmbas"), "Const T_MacroTip = ""Says hello""")
                        End Sub, tokens:="<textToken name=""AppsMenu_Try"" value=""yes""/>")
            Assert.True(h.Click("Try/G/B0"))
            Assert.Contains(Host.Dialogs, Function(d) d.Contains("Greeting") AndAlso d.Contains("Hello from Try" & vbCrLf & "line two"))
            Dim saveAs As String = Path.Combine(h.Home, "about.txt")
            Host.Run(Sub() AppStudio.My.MySettings.Default.LoggingLevel = 1)
            Host.Answer = Function(f)
                              If FileDialog(f, saveAs, titles) Then Return True
                              If state = 2 Then Return False
                              If state = 0 Then
                                  state = 1
                                  Dim info = DirectCast(f, InfoForm)
                                  info.btnCopy.PerformClick()
                                  copied = Clipboard.GetText()
                                  info.BeginInvoke(Sub()
                                                       info.btnSave.PerformClick()
                                                       state = 2
                                                   End Sub)
                              End If
                              Return True
                          End Function
            Assert.True(h.Click("Try/G/B1"))
            Dim about As String = Host.Dialogs.Last
            Assert.Contains("1 AppsMenu_ Token(s) found", about)
            Assert.Contains("Try: AppsMenu_Try = ""yes""", about)
            Assert.Contains("hello.mmbas : Says hello", about)
            Assert.Contains("App ""Try"" (Publisher: Tests)", copied)
            Assert.Contains("hello.mmbas : Says hello", File.ReadAllText(saveAs))
            Host.Answer = Nothing
            Assert.True(h.Click("Try/G/B2"))
            Assert.StartsWith("InfoForm" & vbLf & "Readme" & vbLf, Host.Dialogs.Last)
            Assert.Contains("Readme of Try", Host.Dialogs.Last)
            Assert.True(h.Click("Try/G/B3"))
            Assert.Contains("Rich bold text", Host.Dialogs.Last)
        End Using
    End Sub

    <Fact>
    Public Sub J11_FileAndMapActionsCopyOpenAddAndArchive()
        Dim titles As New List(Of String)
        Using h = Start({"AssertFile|plan.mmap", "CopyFile|readme.txt|copies/readme.txt", "OpenFilefromToken|mapfile||tmpl.mmat|auto", "AddFile",
                         "AddFile|tmpl.mmat", "AddFile|part.mmmp", "ArchiveFile|old.txt", "BrowseFiles|docs|Maps|.mmap|Browse {later}", "NewFromFiles|docs|New one"},
                        Sub(f)
                            File.WriteAllText(Path.Combine(f, "plan.mmap"), Map("Plan"))
                            File.WriteAllText(Path.Combine(f, "tmpl.mmat"), Map("Template"))
                            File.WriteAllText(Path.Combine(f, "part.mmmp"), Map("Part"))
                            File.WriteAllText(Path.Combine(f, "readme.txt"), "read me")
                            File.WriteAllText(Path.Combine(f, "old.txt"), "old")
                            Directory.CreateDirectory(Path.Combine(f, "docs"))
                            File.WriteAllText(Path.Combine(f, "docs", "doc.mmap"), Map("Doc"))
                        End Sub, tokens:="<textToken name=""mapfile"" value="""" nonvolatile=""true""/>")
            Dim app As String = Path.Combine(h.AppsFolder, "Try"), myMaps As String = h.App.Path(MmDirectory.mmDirectoryMyMaps)
            Assert.True(h.Click("Try/G/B0"))
            Assert.True(File.Exists(Path.Combine(myMaps, "plan.mmap")))
            Assert.Equal(Path.Combine(myMaps, "plan.mmap"), Host.Run(Function() h.App.ActiveDocument.FullName))
            Assert.True(h.Click("Try/G/B1"))
            Assert.Equal("read me", File.ReadAllText(Path.Combine(app, "copies", "readme.txt")))
            Assert.True(h.Click("Try/G/B2"))
            Assert.True(File.Exists(Path.Combine(myMaps, "tmpl.mmap")))
            Assert.Equal("Template" & vbLf & "Template 1", ActiveMap(h))
            Assert.True(h.Click("Try/G/B3"))
            Assert.Equal("Central Topic", ActiveMap(h))
            Assert.True(h.Click("Try/G/B4"))
            Assert.Equal("Template" & vbLf & "Template 1", ActiveMap(h))
            Host.Run(Sub() h.App.ActiveDocument.Selection.SetTo(h.App.ActiveDocument.Range(MmRange.mmRangeAll, True).Cast(Of DocumentObject).ToArray()))
            Assert.True(h.Click("Try/G/B5"))
            Assert.Equal(2, ActiveMap(h).Split(ChrW(10)).Count(Function(t) t.EndsWith("part.mmmp")))
            Assert.True(h.Click("Try/G/B6"))
            Assert.False(File.Exists(Path.Combine(app, "old.txt")))
            Assert.Single(Directory.GetFiles(app, "old (*).txt"))
            Host.Answer = Function(f) FileDialog(f, Path.Combine(app, "docs", "doc.mmap"), titles)
            Assert.True(h.Click("Try/G/B7"))
            Assert.Equal(Path.Combine(app, "docs", "doc.mmap"), Host.Run(Function() h.App.ActiveDocument.FullName))
            ' The title's tokens are resolved when the action runs, e.g. one a macro registered since.
            Host.Run(Sub() Call New Connect().RegisterToken("later", "", "", "Try", False, "", "Try"))
            Assert.True(h.Click("Try/G/B7"))
            Assert.True(h.Click("Try/G/B8"))
            Assert.Equal("Doc" & vbLf & "Doc 1", ActiveMap(h))
            Assert.Equal({"Browse {later}", "Browse Try", "New one"}, titles)
            Assert.Empty(Host.Dialogs)
        End Using
    End Sub

    <Fact>
    Public Sub J11_PasswordMapAsksAndRefusesAWrongPassword()
        Dim password As String = "wrong"
        Using h = Start({"OpenFile|secret.mmap", "OpenFile|missing.mmap", "OpenFolder|docs", "AssertFile|secret.mmap|copy.mmap"},
                        Sub(f)
                            File.WriteAllText(Path.Combine(f, "secret.mmap"), "<map password=""pw""><topic text=""Secret""/></map>")
                            Directory.CreateDirectory(Path.Combine(f, "docs"))
                        End Sub)
            Host.Answer = Function(f)
                              If Not TypeOf f Is PasswordForm Then Return False
                              DirectCast(f, PasswordForm).txtPassword.Text = password
                              DirectCast(f, PasswordForm).btnOK.PerformClick()
                              Return True
                          End Function
            Assert.True(h.Click("Try/G/B0"))
            Assert.Equal("", ActiveMap(h))
            password = "pw"
            Assert.True(h.Click("Try/G/B0"))
            Assert.Equal("Secret", ActiveMap(h))
            Assert.Empty(Host.Dialogs)
            ' A missing file is the action's failure; a folder is handed to the shell (which has no opener here).
            Assert.True(h.Click("Try/G/B1"))
            Assert.Contains("Cannot find or execute B1 Action:  OpenFile missing.mmap", Host.Dialogs.Single)
            Assert.True(h.Click("Try/G/B2"))
            Assert.Contains("Exception opening " & Path.Combine(h.AppsFolder, "Try", "docs") & Path.DirectorySeparatorChar, Host.Dialogs.Last)
            ' a copy that does not open (wrong password) is left as it is, and the action succeeds
            password = "wrong"
            Host.Dialogs.Clear()
            Assert.True(h.Click("Try/G/B3"))
            Assert.Empty(Host.Dialogs)
        End Using
    End Sub

    <Fact>
    Public Sub J12_WebActionsReachTheBrowserPaneTheBrowserDialogAndTheShell()
        Dim marker As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N")), link As String = marker & ".sh"
        File.WriteAllText(link, $"#!/bin/sh{vbLf}touch {marker}{vbLf}")
        Diagnostics.Process.Start("chmod", "+x " & link).WaitForExit()
        Using h = Start({"BrowserPane|https://example.com/pane", "BrowserDialog|https://example.com/dialog|Web page", "OpenLink|" & link, "BrowserDialog| "})
            Assert.True(h.Click("Try/G/B0"))
            Assert.Contains("https://example.com/pane", BrowserAddIn.Viewed)
            Assert.True(BrowserAddIn.PaneOpen)
            Assert.True(h.Click("Try/G/B1"))
            Assert.Equal({"Web page", "https://example.com/dialog", "True"}, {h.App.BrowserDialog.Title, h.App.BrowserDialog.Url, h.App.BrowserDialog.IsVisible.ToString})
            Assert.True(h.Click("Try/G/B2"))
            Assert.True(Threading.SpinWait.SpinUntil(Function() File.Exists(marker), 3000))
            Assert.Empty(Host.Dialogs)
            Assert.True(h.Click("Try/G/B3"))
            Assert.Contains("Cannot find or execute B3", Host.Dialogs.Single)
        End Using
        File.Delete(link)
        File.Delete(marker)
    End Sub

    <Fact>
    Public Sub J13_MacrosRunWithTheirParametersAndShowTheMacroStatus()
        Dim parameters As New List(Of String)
        Using h = Start({"RunMacro|hello.mmbas|one|two", "RunAttachedMacro", "RunCentralTopicMacro", "RunFile|run.sh|a|b c", "RunMacro|missing.mmbas"},
                        Sub(f)
                            File.WriteAllText(Path.Combine(f, "hello.mmbas"), "Sub Main" & vbLf & "End Sub")
                            File.WriteAllText(Path.Combine(f, "run.sh"), $"#!/bin/sh{vbLf}echo ""$#:$@"" > ""$(dirname ""$0"")/ran.txt""{vbLf}")
                            Diagnostics.Process.Start("chmod", "+x " & Path.Combine(f, "run.sh")).WaitForExit()
                            Dim att As String = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("Sub Main" & vbLf & "End Sub"))
                            File.WriteAllText(Path.Combine(f, "macros.mmap"), $"<map><topic text=""C""><attachment name=""j13central.mmbas"">{att}</attachment><topic text=""Child""><attachment name=""j13child.mmbas"">{att}</attachment><attachment name=""../j13up.mmbas"">{att}</attachment></topic></topic></map>")
                        End Sub)
            Dim macro As New Connect()
            AddHandler h.App.MacroRunning, Sub(file)
                                               parameters.Add(macro.GetMacroParameters())
                                               macro.SetMacroResponse(parameters.Last.Split("|"c)(0), parameters.Count = 1, "Status " & parameters.Count)
                                           End Sub
            Assert.True(h.Click("Try/G/B0"))
            Assert.Equal(Path.Combine(h.AppsFolder, "Try", "hello.mmbas"), h.App.MacrosRun.Single)
            Assert.Matches("^[-0-9a-f]{36}\|0\|0\|0\|B0\|Try\|TEST\|\|\|\|RunMacro\|hello.mmbas\|one\|two$", parameters.Single)
            Assert.Contains(Host.Dialogs, Function(d) d.Contains("Completion status from Macro " & h.App.MacrosRun(0) & ":") AndAlso d.Contains("Status 1"))
            Host.Run(Sub()
                         h.App.Documents.Open(Path.Combine(h.AppsFolder, "Try", "macros.mmap"), "", True)
                         h.App.ActiveDocument.Selection.SetTo(h.App.ActiveDocument.Range(MmRange.mmRangeAll, True).Cast(Of Topic).Last())
                     End Sub)
            Assert.True(h.Click("Try/G/B1"))
            Assert.True(h.Click("Try/G/B2"))
            Assert.Equal({"j13child.mmbas", "j13central.mmbas"}, h.App.MacrosRun.Skip(1).Select(Function(m) Path.GetFileName(m)))
            Assert.True(h.App.MacrosRun.Skip(1).All(Function(m) File.Exists(m)))
            ' an attachment named with a parent folder is saved in the temp folder too, not above it
            Dim temp As String = Path.GetDirectoryName(h.App.MacrosRun(1))
            Assert.False(File.Exists(Path.Combine(temp, "..", "j13up.mmbas")))
            Assert.True(File.Exists(Path.Combine(temp, "j13up.mmbas")))
            File.Delete(Path.Combine(temp, "j13up.mmbas"))
            Assert.Contains(Host.Dialogs, Function(d) d.Contains("Runtime error from Macro attachment ""j13child.mmbas"" in ") AndAlso d.Contains("Status 2"))
            h.App.MacrosRun.Skip(1).ToList().ForEach(AddressOf File.Delete)
            Assert.True(h.Click("Try/G/B3"))
            Dim ran As String = Path.Combine(h.AppsFolder, "Try", "ran.txt")
            Assert.True(Threading.SpinWait.SpinUntil(Function() File.Exists(ran) AndAlso File.ReadAllText(ran).Trim = "2:a b c", 3000))
            Host.Dialogs.Clear()
            Assert.True(h.Click("Try/G/B4"))
            Assert.Equal(3, h.App.MacrosRun.Count)
            Assert.Contains("Cannot find or execute B4", Host.Dialogs.Single)
        End Using
    End Sub

    <Fact>
    Public Sub J14_EditLicenceRefusesATypedKeyCountsRetriesAndZeroDeletesAll()
        Dim typed As String = "me@example.com@5TEST01000000@abcdef", seen As New List(Of String), zero, busy, done As Boolean
        Using h = Start({"EditLicence", "EditLicence|Other|OTH1|3"}, Sub(f) Host.Run(Sub() AppStudio.My.MySettings.Default.Licence = "someone@example.com@5OTH103000000@aaaaaa"))
            h.App.Options.UserEmail = "me@example.com"
            Host.Answer = Function(f)
                              If Not TypeOf f Is LicenceForm Then
                                  Host.Dialogs.Add(Host.FormText(f))
                                  f.Controls.OfType(Of Button).First(Function(b) b.Text = "OK").PerformClick()
                                  Return True
                              End If
                              If busy Then Return Not done
                              busy = True
                              Dim l = DirectCast(f, LicenceForm)
                              seen.Add(l.lblAppName.Text & " / " & l.lblStatus.Text)
                              l.txtLicence.Text = If(zero, "0", typed)
                              l.BeginInvoke(Sub()
                                                For i As Integer = 1 To If(zero, 1, 11)
                                                    l.btnOK.PerformClick()
                                                Next
                                                seen.Add(l.lblStatus.Text & " / " & l.btnOK.Enabled.ToString)
                                                l.txtLicence.Text = ""
                                                l.btnCancel.PerformClick()
                                                done = True
                                            End Sub)
                              Return True
                          End Function
            Assert.True(h.Click("Try/G/B0"))
            Assert.Equal({"App: Try (TEST) / Status: No licence", "Status: The licence key is not valid / False"}, seen)
            Assert.Contains("10", Host.Dialogs.Single)
            Assert.Equal(11, Host.Run(Function() AppStudio.My.MySettings.Default.LicenceRetries))
            Assert.DoesNotContain(typed, Host.Run(Function() AppStudio.My.MySettings.Default.Licence))
            Host.Run(Sub() AppStudio.My.MySettings.Default.LicenceRetries = 0)
            zero = True
            busy = False
            done = False
            seen.Clear()
            Assert.True(h.Click("Try/G/B1"))
            Assert.StartsWith("App: Other (OTH1)", seen(0))
            Assert.Equal("", Host.Run(Function() AppStudio.My.MySettings.Default.Licence))
            Assert.Empty(Host.Run(Function() Commons.o__Licences.LicenceItems.Values.Where(Function(l) l.LValue <> "").ToList()))
        End Using
    End Sub

    <Fact>
    Public Sub ArgumentsAreSplitByEitherReadSchema()
        For Each schema In {1, 2}
            Dim actions As String() = If(schema = 1, {"MessageBox|Hello, world|The title", "CopyFile|read me.txt|sub dir/copy.txt"},
                                                     {"MessageBox ""Hello, world"", The title", "CopyFile ""read me.txt"", sub dir/copy.txt"})
            Using h = Start(actions, Sub(f) File.WriteAllText(Path.Combine(f, "read me.txt"), "x"), schema)
                Assert.True(h.Click("Try/G/B0"))
                Assert.Contains(Host.Dialogs, Function(d) d.Contains("The title" & vbLf) AndAlso d.Contains("Hello, world"))
                Assert.True(h.Click("Try/G/B1"))
                Assert.True(File.Exists(Path.Combine(h.AppsFolder, "Try", "sub dir", "copy.txt")))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub CopyAndAssertReplaceAnExistingCopyOnlyWithOverwriteAndANewerSource()
        Using h = Start({"CopyFile|a.txt|b.txt", "CopyFile|a.txt|b.txt|overwrite", "AssertFile|plan.mmap|copy.mmap", "AssertFile|plan.mmap|copy.mmap|overwrite"},
                        Sub(f)
                            File.WriteAllText(Path.Combine(f, "a.txt"), "source")
                            File.WriteAllText(Path.Combine(f, "plan.mmap"), Map("Source"))
                        End Sub)
            Dim app As String = Path.Combine(h.AppsFolder, "Try"), b As String = Path.Combine(app, "b.txt"), copy As String = Path.Combine(app, "copy.mmap")
            Dim older = Sub(file As String, text As String, newer As Boolean)
                            IO.File.WriteAllText(file, text)
                            IO.File.SetLastWriteTimeUtc(file, Date.UtcNow.AddDays(If(newer, 1, -1)))
                        End Sub
            older(b, "old", False)
            Assert.True(h.Click("Try/G/B0"))
            Assert.Equal("old", File.ReadAllText(b))
            older(b, "newer", True)
            Assert.True(h.Click("Try/G/B1"))
            Assert.Equal("newer", File.ReadAllText(b))
            older(b, "old", False)
            Assert.True(h.Click("Try/G/B1"))
            Assert.Equal("source", File.ReadAllText(b))
            older(copy, Map("Old copy"), False)
            Assert.True(h.Click("Try/G/B2"))
            Assert.StartsWith("Old copy", ActiveMap(h))
            Host.Run(Sub() h.App.ActiveDocument.Close())
            Assert.True(h.Click("Try/G/B3"))
            Assert.StartsWith("Source", ActiveMap(h))
            Assert.Empty(Host.Dialogs)
        End Using
    End Sub

    <Fact>
    Public Sub ButtonAboveTheLicenceLevelBecomesEditLicence()
        Using h = Start({"MessageBox|level five"}, attributes:="enableLevel=""5""")
            Dim button = Host.Run(Function() Commons.o__BaseApp.Apps("Try").RibbonTabs(0).RibbonGroups(0).RibbonButtons(0))
            Assert.Equal("EditLicence", button.Action)
            Assert.False(h.Click("Try/G/B0"))
        End Using
        Using h = Start({"MessageBox|level zero"}, attributes:="enableLevel=""0""")
            Assert.True(h.Click("Try/G/B0"))
            Assert.Contains("level zero", Host.Dialogs.Single)
        End Using
    End Sub
End Class
