Imports System.Reflection
Imports System.Windows.Forms
Imports AppStudio

''' <summary>J21-J22: configuration XML and configuration maps, and the forms that edit them.</summary>
Public Class ConfigMapTests

    Private Shared ReadOnly Body As String = Host.OneButton("Hello", "About")

    ''' <summary>A home whose apps folder holds the app with its real hash.</summary>
    Private Shared Function HomeWith(name As String, text As String) As String
        Using h As New Host(prepare:=Sub(f) Host.WriteApp(f, name, text))
            Host.WriteApp(h.AppsFolder, name, text, Host.Run(Function() Host.HashOf(name)))
            Return h.Home
        End Using
    End Function

    ''' <summary>Picks the first app in the app chooser.</summary>
    Private Shared Function ChooseApp(f As Form) As Boolean
        Dim c = TryCast(f, AppChooserForm)
        If c Is Nothing Then Return False
        c.listApps.SelectedIndex = 0
        c.btnOK.PerformClick()
        Return True
    End Function

    ''' <summary>Selects the property in the Property Editor; a value given is typed in.</summary>
    Private Shared Sub EditorSet(f As ElementEditorForm, key As String, Optional value As String = Nothing)
        f.listProperty.SelectedItem = f.listProperty.Items.Cast(Of CboItem).First(Function(x) x.Key = key)
        If value IsNot Nothing Then f.cboValue.Text = value
    End Sub

    Private Shared Function FindTopic(h As Host, text As String) As Topic
        Return h.App.ActiveDocument.Range(MmRange.mmRangeAll, True).First(Function(t) t.Text = text)
    End Function

    ''' <summary>Each topic of the active map as "type text" (indented by depth).</summary>
    Private Shared Function Tree(t As Topic, Optional indent As String = "") As String
        Return indent & CInt(Utilities.TopicGetConfigElementType(t)).ToString & " " & t.Text & vbLf &
            String.Concat(t.AllSubTopics.Select(Function(c) Tree(c, indent & " ")))
    End Function

    ''' <summary>Reloads the apps as the Reload button does (queued) and lets the host go idle.</summary>
    Private Shared Sub Reload(h As Host)
        h.Click("AppStudio/Maintenance/Reload")
        For i As Integer = 1 To 5 : h.Idle() : Next
    End Sub

    <Fact>
    Public Sub J21_ImportXMLAndImportCurrentWriteTheAppIntoAConfigurationMap()
        Using h As New Host(home:=HomeWith("Hello", Body))
            Host.Answer = AddressOf ChooseApp
            Assert.True(h.Click("AppStudio/Configuration/Import XML"))
            Dim expected As String = "2 Hello configuration" & vbLf & " 16 Hello" & vbLf & "  32 G" & vbLf & "   64 B" & vbLf
            Assert.Equal(expected, Host.Run(Function() Tree(h.App.ActiveDocument.CentralTopic)))
            Assert.Equal("About", Host.Run(Function() Utilities.TopicGetConfigPropertyAsString(FindTopic(h, "B"), "action")))
            ' From another map, the loaded app goes into a new configuration map.
            Host.Run(Sub() h.App.Documents.Add(True))
            Assert.True(h.Click("AppStudio/Configuration/Import Current"))
            Assert.Equal(3, h.App.Documents.Count)
            Assert.Equal(expected, Host.Run(Function() Tree(h.App.ActiveDocument.CentralTopic)))
            Assert.Empty(Host.Dialogs)
        End Using
    End Sub

    <Fact>
    Public Sub J21_ImportXMLKeepsATokensLevels()
        Using h As New Host(home:=HomeWith("Lvl", Host.OneButton("Lvl", "About", "<textToken name=""lvl"" value=""v"" displayLevel=""2"" enableLevel=""3""/>")))
            Host.Answer = AddressOf ChooseApp
            Assert.True(h.Click("AppStudio/Configuration/Import XML"))
            Dim t As Topic = FindTopic(h, "lvl")
            Assert.Equal("2 3", Host.Run(Function() $"{Utilities.TopicGetPropertyValueAsInteger(t, "displayLevel")} {Utilities.TopicGetPropertyValueAsInteger(t, "enableLevel")}"))
        End Using
    End Sub

    <Fact>
    Public Sub J22_InsertedButtonEditedAndExportedRunsItsActionAfterReload()
        Using h As New Host(home:=HomeWith("Hello", Body))
            Host.Answer = Function(f)
                              If ChooseApp(f) Then Return True
                              Dim e = TryCast(f, ElementEditorForm)
                              If e Is Nothing Then Return False
                              EditorSet(e, "caption", "Say Hi")
                              EditorSet(e, "action", "MessageBox ""Hi there"", Greeting")
                              e.btnSave.PerformClick()
                              Return True
                          End Function
            h.Click("AppStudio/Configuration/Import XML")
            Host.Run(Sub() h.App.ActiveDocument.Selection.SetTo(FindTopic(h, "G")))
            Assert.True(h.Click("AppStudio/Configuration/Insert Button"))
            Assert.Equal("Say Hi", Host.Run(Function() Utilities.TopicGetConfigPropertyAsString(FindTopic(h, "New Ribbon Button"), "caption")))
            Assert.True(h.Click("AppStudio/Configuration/Export XML"))
            ' Without a developer licence the XML has no pubLevel and hash (the licence gate):
            ' they are written as a licensed export writes them.
            Dim file As String = Path.Combine(h.AppsFolder, "Hello", "Hello configuration.xml")
            Dim xml As New System.Xml.XmlDocument
            xml.Load(file)
            Assert.Equal("MessageBox ""Hi there"", Greeting", xml.SelectSingleNode("//ribbonButton[@caption='Say Hi']/@action").Value)
            Assert.Empty(xml.DocumentElement.GetAttribute("hash"))
            xml.DocumentElement.SetAttribute("pubLevel", "11")
            xml.Save(file)
            Reload(h)
            xml.DocumentElement.SetAttribute("hash", Host.Run(Function() Host.HashOf("Hello")))
            xml.Save(file)
            Host.Dialogs.Clear()
            Reload(h)
            Assert.Empty(Host.Dialogs)
            Assert.True(h.Click("Hello/G/Say Hi"))
            Assert.Contains(Host.Dialogs, Function(d) d.Contains("Hi there"))
            ' The exported app is the map's own: written back, it updates the map in place.
            Dim before As String = Host.Run(Function() Tree(h.App.ActiveDocument.CentralTopic))
            Assert.True(h.Click("AppStudio/Configuration/Import Current"))
            Assert.Equal(before, Host.Run(Function() Tree(h.App.ActiveDocument.CentralTopic)))
        End Using
    End Sub

    <Fact>
    Public Sub J22_PropertyEditorOffersTrueAndActionNamesAndPastesABrowsedToken()
        Dim stayedOpen As Boolean, pasteShown As Boolean, copied As Boolean, stage As Integer = 0
        Using h As New Host(home:=HomeWith("Hello", Body))
            Host.Answer = AddressOf ChooseApp
            h.Click("AppStudio/Configuration/Import XML")
            Host.Run(Sub() h.App.ActiveDocument.Selection.SetTo(FindTopic(h, "B")))
            Host.Answer = Function(f)
                              Dim b = TryCast(f, ItemBrowserForm)
                              If b IsNot Nothing Then
                                  b.lstItems.SelectedItem = b.lstItems.Items.Cast(Of BrowseItem).First(Function(x) x.Name = "addin.name")
                                  b.btnCopy.PerformClick()
                                  copied = True
                                  Return True
                              End If
                              Dim e = TryCast(f, ElementEditorForm)
                              If e Is Nothing Then Return False
                              If stage = 0 Then
                                  stage = 1
                                  For Each kv In {("isDefault", "True"), ("action", "About")}
                                      EditorSet(e, kv.Item1)
                                      e.cboValue.SelectedItem = e.cboValue.Items.Cast(Of Object).FirstOrDefault(Function(x) x.ToString = kv.Item2)
                                      If e.cboValue.SelectedItem Is Nothing Then Return False
                                  Next
                                  EditorSet(e, "tip")
                                  e.btnBrowse.PerformClick()
                                  stayedOpen = e.Visible
                                  e.mnuBrowse.Close()
                                  e.BeginInvoke(Sub() e.btnBrowseTokens.PerformClick())
                              ElseIf stage = 1 AndAlso copied AndAlso Not System.Windows.Forms.Application.OpenForms.OfType(Of ItemBrowserForm).Any() Then
                                  stage = 2
                                  pasteShown = e.LinkPaste.Visible AndAlso e.LinkPaste.Enabled
                                  GetType(LinkLabel).GetMethod("OnLinkClicked", BindingFlags.Instance Or BindingFlags.NonPublic).
                                      Invoke(e.LinkPaste, {New LinkLabelLinkClickedEventArgs(e.LinkPaste.Links(0))})
                                  e.btnSave.PerformClick()
                              End If
                              Return True
                          End Function
            Assert.True(h.Click("AppStudio/Configuration/Edit Properties"))
            Assert.True(stayedOpen, "Browse closed the editor")
            Assert.True(pasteShown, "no Paste link")
            Host.Run(Sub()
                         Dim b As Topic = FindTopic(h, "B")
                         Assert.True(Utilities.TopicGetPropertyValueAsBoolean(b, "isDefault"))
                         Assert.Equal("About", Utilities.TopicGetConfigPropertyAsString(b, "action"))
                         Assert.Equal("{addin.name}", Utilities.TopicGetConfigPropertyAsString(b, "tip"))
                     End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub J22_AttributesEditorRemovesAndRenamesKeepingValuesAndAsksOnceOnCancel()
        Dim prompts As Integer = 0, stage As Integer = 0
        Using h As New Host(home:=HomeWith("Hello", Body))
            Host.Answer = AddressOf ChooseApp
            h.Click("AppStudio/Configuration/Import XML")
            Host.Run(Sub()
                         Dim b As Topic = FindTopic(h, "B")
                         Utilities.TopicSetAttribute(b, "", "color", "blue")
                         Utilities.TopicSetAttribute(b, "", "size", "10")
                         Utilities.TopicSetAttribute(b, "", "AttributesManifest", ",color,,size")
                         h.App.ActiveDocument.Selection.SetTo(b)
                     End Sub)
            Host.Answer = Function(f)
                              If Host.FormText(f).Contains("Discard your changes?") Then
                                  prompts += 1
                                  f.DialogResult = DialogResult.Cancel
                                  Return True
                              End If
                              Dim a = TryCast(f, AttributesEditorForm)
                              If a Is Nothing AndAlso Host.FormText(f).Contains("Rename ""size""") Then
                                  ' The rename's InputBox: the new name, then OK.
                                  f.Controls.OfType(Of TextBox).Single().Text = "dim"
                                  f.Controls.OfType(Of Button).Single(Function(b) b.Text = "OK").PerformClick()
                                  Return True
                              End If
                              If a Is Nothing Then Return False
                              If stage = 0 Then
                                  stage = 1
                                  a.cboAttrName.SelectedIndex = 0
                                  a.btnRemove.PerformClick()
                                  a.BeginInvoke(Sub() a.btnRename.PerformClick())
                              ElseIf stage = 1 AndAlso System.Windows.Forms.Application.OpenForms.Count = 1 Then
                                  stage = 2
                                  a.BeginInvoke(Sub() a.btnCancel.PerformClick())
                              ElseIf stage = 2 AndAlso prompts > 0 AndAlso System.Windows.Forms.Application.OpenForms.Count = 1 Then
                                  stage = 3
                                  a.btnSave.PerformClick()
                              End If
                              Return True
                          End Function
            Assert.True(h.Click("AppStudio/Configuration/Edit Attributes"))
            Assert.Equal(1, prompts)
            Host.Run(Sub()
                         Dim b As Topic = FindTopic(h, "B"), s As String = ""
                         Assert.False(Utilities.TopicGetAttribute(b, "", "color", s))
                         Assert.False(Utilities.TopicGetAttribute(b, "", "size", s))
                         Assert.True(Utilities.TopicGetAttribute(b, "", "dim", s))
                         Assert.Equal("10", s)
                         Utilities.TopicGetAttribute(b, "", "AttributesManifest", s)
                         Assert.Equal(",dim", s)
                     End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub J21_J22_RefusalsTellTheirOwnReasonOnly_EncodePasswordStaysBehindTheDeveloperLicence()
        Using h As New Host()
            Host.Run(Sub() h.App.Documents.Add(True))
            For Each b As String In {"Encode Password", "Export XML", "Insert Group"}
                h.Click("AppStudio/Configuration/" & b)
            Next
            For Each said As String In {"Invalid AppStudio licence key", "not a configuration map", "Select the topic under which to insert"}
                Assert.Contains(Host.Dialogs, Function(d) d.Contains(said))
            Next
            Assert.DoesNotContain(Host.Dialogs, Function(d) d.Contains("Cannot find or execute"))
        End Using
    End Sub
End Class
