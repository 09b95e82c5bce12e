Imports System.Windows.Forms
Imports AppStudio

''' <summary>J9: an app's language.</summary>
Public Class LanguageTests

    Private Const Langs As String = "<textToken name=""this.app.lang"" value="""" nonvolatile=""true""/><textToken name=""greet"" value=""Hello;Hallo""/>"

    <Fact>
    Public Sub J9_LanguageActionsReloadTheAppsCaptionsInTheChosenLanguage()
        Dim body As String = "<textToken name=""this.app.langs"" value=""en-US;de-DE""/>" & Langs &
            "<ribbonTab caption=""Lang"" guid=""t""><ribbonGroup caption=""Speak;Sprechen"" guid=""g"" image=""g.png"">" &
            "<ribbonButton caption=""{greet}"" guid=""b1"" image=""b.png"" enabled=""Always"" action=""SetAppLang|de-DE""/>" &
            "<ribbonButton caption=""English;Englisch"" guid=""b2"" image=""b.png"" enabled=""Always"" action=""ResetAppLang""/>" &
            "<ribbonButton caption=""Choose;Waehlen"" guid=""b3"" image=""b.png"" enabled=""Always"" action=""BrowseAppLangs""/></ribbonGroup></ribbonTab>"
        Using h As New Host(home:=EventTests.HomeWith("Lang", body))
            Assert.True(h.Click("Lang/Speak/Hello"))
            EventTests.Drain(h)
            Assert.True(h.Click("Lang/Sprechen/Englisch"))
            EventTests.Drain(h)
            ' The language form: pick de-DE and click OK.
            Host.Answer = Function(f)
                              Dim list As ListBox = f.Controls.OfType(Of GroupBox)().SelectMany(Function(g) g.Controls.OfType(Of ListBox)()).FirstOrDefault()
                              If list Is Nothing Then Return False
                              list.SelectedIndex = list.FindString("de-DE")
                              f.Controls.OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
                              Return True
                          End Function
            Assert.True(h.Click("Lang/Speak/Choose"))
            EventTests.Drain(h)
            Assert.NotNull(h.Button("Lang/Sprechen/Hallo"))
        End Using
    End Sub

    <Fact>
    Public Sub J9_LanguageFallback()
        Dim body As String = "<textToken name=""this.app.langs"" value=""en-US;de-DE;fr-FR""/>" & Langs &
            "<textToken name=""help.en-US"" value=""help-en""/><textToken name=""help.de-DE"" value=""help-de""/>" & EventTests.Evt("Manual")
        Using h As New Host(prepare:=Sub(f) Host.WriteApp(f, "Multi", body))
            Dim c As New Connect()
            Dim seen As New List(Of String)
            For Each lang As String In {"", "de-DE", "fr-FR"}   ' "": the host's language (en-US)
                seen.Add(Host.Run(Function()
                                      If lang <> "" Then c.RaiseManualEvent("Multi", "SetAppLang|" & lang)
                                      Return c.ResolveTokens("{greet} {help.ie-TF}", "Multi")
                                  End Function))
            Next
            ' fr-FR: a value without its part falls back to the first, a missing language token to en-US.
            Assert.Equal({"Hello help-en", "Hallo help-de", "Hello help-en"}, seen)
        End Using
    End Sub
End Class
