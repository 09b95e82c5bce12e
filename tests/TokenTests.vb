Imports System.Windows.Forms
Imports AppStudio

''' <summary>J6-J7: text tokens and the Connect functions macros call.</summary>
Public Class TokenTests

    Private Const Tokens As String = "<textToken name=""who"" value=""World""/><textToken name=""nest"" value=""{who}!""/>" &
        "<textToken name=""flag"" value=""0"" nonvolatile=""true""/>"

    ''' <summary>A new user with app "Tok" (its tokens, a Manual event and a macro file).</summary>
    Private Shared Function TokHost() As Host
        Return New Host(prepare:=Sub(f)
                                     Host.WriteApp(f, "Tok", Tokens & EventTests.Evt("Manual"))
                                     File.WriteAllText(Path.Combine(f, "Tok", "m.mmbas"), "")
                                 End Sub)
    End Function

    <Fact>
    Public Sub J6_TokensInActionsAndConditions_FollowTheirCurrentValue_ToggledTokenIsKeptAcrossARestart()
        Dim body As String = Tokens & "<appEvent eventType=""Manual"" action=""MessageBox|Event {flag} {shade}""/>" &
            "<ribbonTab caption=""Tok"" guid=""t""><ribbonGroup caption=""G"" guid=""g"" image=""g.png"">" &
            "<ribbonButton caption=""Greet"" guid=""b1"" image=""b.png"" enabled=""AppToken|Tok|flag|1"" action=""MessageBox|Hello {nest} {flag} {shade} {nope}""/>" &
            "<ribbonButton caption=""Flip"" guid=""b2"" image=""b.png"" enabled=""Always"" action=""ToggleToken|flag""/></ribbonGroup></ribbonTab>"
        Dim home As String = EventTests.HomeWith("Tok", body)
        Using h As New Host(home:=home)
            Dim c As New Connect()
            Host.Run(Function() c.RegisterToken("shade", "", "", "dark", True, "text") AndAlso c.RaiseManualEvent("Tok"))   ' a base app token
            Assert.False(h.Click("Tok/G/Greet"))
            Assert.True(h.Click("Tok/G/Flip"))
            Host.Run(Function() c.SetToken("shade", "light") AndAlso c.RaiseManualEvent("Tok"))
            Assert.True(h.Click("Tok/G/Greet"))
            For Each said As String In {"Event 0 dark", "Event 1 light", "Hello World! 1 light {nope}"}
                Assert.Contains(Host.Dialogs, Function(d) d.Contains(said))
            Next
        End Using
        Using h As New Host(home:=home)
            Assert.True(h.Click("Tok/G/Greet"))
            Assert.Contains(Host.Dialogs, Function(d) d.Contains("Hello World! 1"))
        End Using
    End Sub

    <Fact>
    Public Sub J6_TokenFormats()
        Using h As Host = TokHost()
            Dim folder As String = Path.Combine(h.AppsFolder, "Tok")
            Dim given As String() = {"{who}", "{ WHO }", "{nest}", "{nope}", "{who", "{addin.name}", "{this.app.name} {this.app.publisher} {this.app.version}", "{this.app.folder}", "%HOME%"}
            Dim expected As String() = {"World", "World", "World!", "", "{who", "AppStudio", "Tok Tests 1.0.0", folder, Environment.GetEnvironmentVariable("HOME")}
            Assert.Equal(expected, Host.Run(Function() given.Select(Function(s) New Connect().ResolveTokens(s, "Tok")).ToArray()))
        End Using
    End Sub

    <Fact>
    Public Sub J7_TokenFunctions()
        Using h As Host = TokHost()
            Dim c As New Connect()
            Host.Run(Sub()
                         Assert.True(c.RegisterToken("Plain", "P", "tip", "a", False, "text", "Tok"))
                         Assert.True(c.RegisterToken("Plain", "P", "tip", "b", False, "text", "Tok"))
                         Assert.False(c.SetToken("Plain", "c", "Tok"))   ' a volatile token is not written
                         Assert.True(c.RegisterToken("Mode", "Mode", "Mode tip", "off", True, "boolean", "Tok"))
                         Assert.True(c.SetToken("Mode", "on", "Tok"))
                         Assert.Equal("a on", c.ResolveTokens("{plain} {mode}", "Tok"))
                         Assert.True(c.HasToken("mode", "Tok"))
                         Assert.False(c.HasToken("mode"))   ' the base app's tokens
                         Dim caption As String = "", tip As String = "", nv As Boolean, def As String = "", fmt As String = ""
                         Assert.True(c.GetTokenDetails("Mode", "Tok", caption, tip, nv, def, fmt))
                         Assert.Equal({"Mode", "Mode tip", "True", "off", "boolean"}, {caption, tip, nv.ToString, def, fmt})
                         Assert.Contains("Tok:mode", c.ItemiseNVTokens())
                         c.ResetToken("Mode", "Tok")
                         Assert.Equal("off", c.GetToken("Mode", "Tok"))
                         c.SetToken("Mode", "on", "Tok")
                         c.RemoveToken("Mode", "Tok")
                         Assert.Equal("off", c.GetToken("Mode", "Tok"))
                         Assert.DoesNotContain("Tok:mode", c.ItemiseNVTokens())
                     End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub J7_ResolveFileAndUnResolveFile()
        Using h As Host = TokHost()
            Dim c As New Connect()
            Dim macro As String = Path.Combine(h.AppsFolder, "Tok", "m.mmbas"), s As String = "m.mmbas", base As String = "AppStudio configuration.xml"
            Assert.True(Host.Run(Function() c.ResolveFile(s, "Tok")))
            Assert.Equal(macro, s)
            Assert.True(Host.Run(Function() c.UnResolveFile(s, "Tok")))
            Assert.Equal("m.mmbas", s)
            ' Found in the parent (base) app's folder: kept as a full path.
            Assert.True(Host.Run(Function() c.UnResolveFile(base, "Tok")))
            Assert.True(Path.IsPathRooted(base) AndAlso File.Exists(base))
            s = "none.txt"
            Assert.False(Host.Run(Function() c.ResolveFile(s, "Tok")))
        End Using
    End Sub

    <Fact>
    Public Sub J7_MacroRunContextAndOtherFunctions()
        Using h As Host = TokHost()
            Dim c As New Connect()
            Assert.True(Host.Run(Function() c.RaiseManualEvent("Tok", "RunMacro|m.mmbas|x")))
            Assert.EndsWith("m.mmbas", h.App.MacrosRun.Single())
            ' As the running macro reads it: once, licence fields 0 (no licence held).
            Dim params As String = Host.Run(Function() c.GetMacroParameters())
            Assert.Matches("^[0-9a-f-]{36}\|0\|0\|0\|Caption\|Tok\|TEST\|\|\|\|RunMacro\|m\.mmbas\|x$", params)
            Assert.Equal("", Host.Run(Function() c.GetMacroParameters()))
            Host.Run(Sub()
                         c.SetMacroResponse("other", True, "ignored")
                         c.SetMacroResponse(params.Split("|"c)(0), False, "failed")
                     End Sub)
            Assert.Equal("failed", Commons.s__CurrentStatus)
            Assert.Equal({0, 0}, Host.Run(Function() {c.BaseAppFL(), c.ResolveFLA("TEST")}))
            Assert.Matches("^\d+\.\d+$", c.GetVersion())
        End Using
    End Sub

    <Fact>
    Public Sub J7_ChooseAppAndShowInfoForm()
        Using h As Host = TokHost()
            Dim c As New Connect()
            Host.Answer = Function(f)
                              Dim list As ListBox = f.Controls.OfType(Of ListBox)().FirstOrDefault()
                              If list Is Nothing Then Return False
                              list.SelectedIndex = 0
                              f.Controls.OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
                              Return True
                          End Function
            Dim name As String = ""
            Assert.True(Host.Run(Function() c.ChooseApp(name)))
            Assert.Equal("Tok", name)
            Host.Answer = Nothing
            Host.Run(Sub()
                         c.ShowInfoForm(0, "Shown", False, "Add-in {addin.name}", "", True)
                         c.ShowInfoForm(1, "Shown", False, "Add-in {addin.name}")
                     End Sub)
            Assert.Equal({"Add-in AppStudio", "Add-in {addin.name}"}, Host.Dialogs.Where(Function(d) d.Contains("Shown")).Select(Function(d) d.Split(ChrW(10)).First(Function(l) l.StartsWith("Add-in"))))
        End Using
    End Sub
End Class
