''' <summary>
''' Models one ribbon group under a RibbonTab and owns its list of RibbonButtons. It loads from XML
''' or a map topic and saves to a topic, XML or a text summary, cascading each step to its buttons.
''' The MMGroup getter finds the live host group by URI, then by caption, or else adds a new one. It
''' remembers whether it borrowed the group or created it, and only a created group is deleted, on
''' unload when empty and on dispose. ID and the dynamic URI are derived from the parent tab's ID, a
''' GUID hash, the index and the "before" position. Exports reset ID so it is recomputed from
''' current values.
''' </summary>
Friend Class RibbonGroup
    Inherits DisplayBase
    Implements IDisposable
    ''' <summary>
    ''' The parent tab supplies the host tab for lookups, part of ID, the indentation prefix and
    ''' captions in messages.
    ''' </summary>
    Private o__ParentTab As RibbonTab = Nothing
    ''' <summary>
    ''' A configured URI. When it is empty, URI builds s__URIDynamic once and caches it.
    ''' </summary>
    Private s__URIStatic As String = String.Empty
    Private s__URIDynamic As String = String.Empty
    ''' <summary>
    ''' The URI or caption of an existing host group; BeforeGroup turns it into an insert position.
    ''' </summary>
    Private s__Before As String = String.Empty
    ''' <summary>
    ''' A group this object added to the host. It is the only kind this class ever deletes.
    ''' </summary>
    Private m__MMGroupLocal As Mindjet.MindManager.Interop.RibbonGroup = Nothing
    ''' <summary>
    ''' An existing host group found by URI or caption. It is only released, never deleted.
    ''' </summary>
    Private m__MMGroupRemote As Mindjet.MindManager.Interop.RibbonGroup = Nothing
    ''' <summary>
    ''' Created on first access through RibbonButtons. RibbonButtonCount reads the field directly,
    ''' so counting does not allocate the list.
    ''' </summary>
    Private o__RibbonButtons As List(Of RibbonButton) = Nothing
    ''' <summary>
    ''' i_Index defaults to 1 and becomes part of the dynamic URI. Callers adding buttons pass Count
    ''' + 1, so indexes are 1-based.
    ''' </summary>
    Friend Sub New(ByVal o_ParentApp As App, ByVal o_RibbonTab As RibbonTab, Optional ByVal i_Index As Integer = 1)
        MyBase.New()
        Me.o__ThisApp = o_ParentApp
        Me.o__ParentTab = o_RibbonTab
        Me.Index = i_Index
    End Sub
    ''' <summary>
    ''' A missing image is only a warning, but it marks the group invalid, so Export() will not load
    ''' it. Buttons are still validated so their messages are collected. The return value reflects
    ''' the group's own validity, not its buttons'.
    ''' </summary>
    Friend Overrides Function Validate(ByRef s_Errors As String, ByRef s_Warnings As String) As Boolean
        MyBase.Validate(s_Errors, s_Warnings)
        If Not Me.HasImage Then
            StringAppendLine(s_Warnings, String.Format("Group ""{0}"" in Tab ""{1}"" has no image and is not loaded", Me.CaptionResolved, Me.ParentTab.CaptionResolved))
            Me.IsValid = False
        End If
        For Each MyRibbonButton As RibbonButton In Me.RibbonButtons
            MyRibbonButton.Validate(s_Errors, s_Warnings)
        Next
        Return Me.IsValid
    End Function
    ''' <summary>
    ''' Reads the group's attributes, then walks its subtree. Each ribbonButton element appends a
    ''' new button with the next 1-based index, and that button reads itself from the same reader.
    ''' Other elements are skipped. On an exception the error is shown and False is returned.
    ''' </summary>
    Friend Overloads Function Import(ByRef o_XMLReader As XML.XmlReader) As Boolean
        Dim b_Result As Boolean
        Dim b_Continue As Boolean
        b_Continue = True
        b_Result = False
        Try
            Call Me.XMLAttributesRead(o_XMLReader)

            If b_Continue Then

                o_XMLReader.MoveToContent()
                ' ReadSubtree limits the loop to this group's element, so reading stops at its end
                ' tag.
                Using o_Subtree As XML.XmlReader = o_XMLReader.ReadSubtree
                    o_Subtree.MoveToContent()

                    While o_Subtree.Read
                        Select Case o_Subtree.NodeType
                            Case XML.XmlNodeType.Element
                                Select Case o_Subtree.Name
                                    Case "ribbonButton"
                                        Me.RibbonButtons.Add(New RibbonButton(Me.ThisApp, Me, Nothing, Me.RibbonButtonCount + 1))
                                        ' The button reads from the shared subtree reader, so the
                                        ' loop resumes from wherever that import leaves the
                                        ' reader.
                                        Call Me.RibbonButtons(Me.RibbonButtons.Count - 1).Import(o_Subtree)
                                End Select
                        End Select
                    End While
                    o_Subtree.Close()
                End Using
                b_Result = True
            End If
        Catch ex As Exception
            Call ErrorFormShow(Reflection.MethodBase.GetCurrentMethod.Name, "CustomTab.New()", ex, InfoForm.EnumInfoFormType.ift_Error, True)
        End Try
        Return b_Result
    End Function
    Friend Overrides Sub XMLAttributesRead(ByRef o_XMLReader As XML.XmlReader)
        Call MyBase.XMLAttributesRead(o_XMLReader)


        If o_XMLReader.MoveToAttribute("uri") Then
            ' A uri attribute always sets the static URI. The dynamic URI stays a runtime
            ' fallback.
            Me.URI(True) = o_XMLReader.ReadContentAsString()
        End If
        If o_XMLReader.MoveToAttribute("before") Then
            Me.Before = o_XMLReader.ReadContentAsString()
        End If
        If o_XMLReader.MoveToAttribute("displayed") Then
            Me.SetDisplayedArgs(o_XMLReader.ReadContentAsString)
        End If
    End Sub
    ''' <summary>
    ''' An invalid or hidden group returns True without touching the host. Otherwise the result is
    ''' False when the host group cannot be found or created, and also when any button fails. Every
    ''' button is still attempted.
    ''' </summary>
    Friend Overloads Function Export() As Boolean
        Export = True
        ' Clears the cached ID so the value logged and used in the URI reflects the current parent
        ' and GUID.
        Me.ID = 0
        o__SessionLog.Push(2, String.Format("Load Ribbon Group {0} ""{1}""", Me.ID.ToString, Me.CaptionResolved))
        If Me.IsValid AndAlso Me.CanDisplay Then
            Export = False
            If Me.MMGroup(True) IsNot Nothing Then
                Export = True
                If Me.HasRibbonButtons Then
                    For Each MyRibbonButton As RibbonButton In Me.RibbonButtons
                        If Not MyRibbonButton.Export Then
                            Export = False
                        End If
                    Next
                End If
            End If
        End If
        o__SessionLog.Pop("")
    End Function
    Friend Sub Unexport()
        o__SessionLog.Push(2, String.Format("Unload Ribbon Group {0} ""{1}""", Me.ID.ToString, Me.CaptionResolved))
        ' Buttons are unloaded first so the host group's control count can fall to zero. Only then
        ' can the MMGroup setter delete a group this object created.
        If Me.HasMMGroup Then
            If Me.HasRibbonButtons Then
                For Each MyRibbonButton As RibbonButton In Me.RibbonButtons
                    MyRibbonButton.Unexport()
                Next
            End If
            Me.MMGroup(False) = Nothing
        End If
        o__SessionLog.Pop("")
    End Sub
    Friend Overloads Function Export(ByRef s_StringBuilder As System.Text.StringBuilder) As Boolean
        Dim s_Details As String
        Export = True
        ' One summary line per group. With three buttons, for example, " has 3 …(s)" is appended,
        ' and each button's lines follow. Output stops at the first button that fails.
        s_Details = String.Format("{0}{1} ""{2}""", Me.Indent, ConfigElementTypeToString(EnumConfigElementType.cet_RibbonGroup), Me.CaptionResolved)
        If Me.HasRibbonButtons Then
            s_Details = s_Details & String.Format(" has {0} {1}(s)", Me.RibbonButtonCount.ToString, ConfigElementTypeToString(EnumConfigElementType.cet_RibbonButton))
        End If
        s_StringBuilder.AppendLine(s_Details)
        If Me.HasRibbonButtons Then
            For Each MyRibbonButton As RibbonButton In Me.RibbonButtons
                If Not MyRibbonButton.Export(s_StringBuilder) Then
                    Export = False
                    Exit For
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Lists only a configured static URI. Groups using a generated URI add no line of their own,
    ''' though their buttons are still asked. Stops at the first failing button.
    ''' </summary>
    Friend Function ListURIs(ByRef s_StringBuilder As System.Text.StringBuilder) As Boolean
        Dim b_Result As Boolean
        b_Result = True
        If Me.URI(True).Length > 0 Then
            s_StringBuilder.AppendLine(String.Format("{0} ""{1}"", {2} ""{3}"", {4} ""{5}"" URI: ""{6}""", ConfigElementTypeToString(EnumConfigElementType.cet_Application), Me.ThisApp.Caption, ConfigElementTypeToString(EnumConfigElementType.cet_RibbonTab), Me.ParentTab.CaptionResolved, ConfigElementTypeToString(EnumConfigElementType.cet_RibbonGroup), Me.CaptionResolved, Me.URI(True)))
        End If
        If Me.HasRibbonButtons Then
            For Each o_RibbonButton As RibbonButton In Me.RibbonButtons
                If Not o_RibbonButton.ListURIs(s_StringBuilder) Then
                    b_Result = False
                    Exit For
                End If
            Next
        End If
        Return b_Result
    End Function
    ''' <summary>
    ''' Returns the first button whose own lookup matches, skipping o_IgnoreButton so a caller can
    ''' test uniqueness while excluding itself. A blank or whitespace-only URI returns Nothing
    ''' without searching.
    ''' </summary>
    Friend Function GetRibbonButtonByURI(ByVal s_URI As String, ByVal o_IgnoreButton As RibbonButton) As RibbonButton

        Dim o_RibbonButton As RibbonButton = Nothing
        s_URI = s_URI.Trim

        If s_URI.Length > 0 Then
            If Me.HasRibbonButtons Then
                For Each MyRibbonButton As RibbonButton In Me.RibbonButtons
                    If MyRibbonButton IsNot o_IgnoreButton Then
                        o_RibbonButton = MyRibbonButton.GetRibbonButtonByURI(s_URI, o_IgnoreButton)
                        If o_RibbonButton IsNot Nothing Then
                            Exit For
                        End If
                    End If
                Next
            End If
        End If
        Return o_RibbonButton
    End Function
    Friend Overloads Function HasRibbonButtonByURI(ByVal s_URI As String, ByVal o_IgnoreButton As RibbonButton) As Boolean
        Return Me.GetRibbonButtonByURI(s_URI, o_IgnoreButton) IsNot Nothing
    End Function
    ''' <summary>
    ''' Same search as GetRibbonButtonByURI, but matching on caption.
    ''' </summary>
    Friend Function GetRibbonButtonByCaption(ByVal s_Caption As String, ByVal o_IgnoreButton As RibbonButton) As RibbonButton

        Dim o_RibbonButton As RibbonButton = Nothing
        s_Caption = s_Caption.Trim

        If s_Caption.Length > 0 Then
            If Me.HasRibbonButtons Then
                For Each MyRibbonButton As RibbonButton In Me.RibbonButtons
                    If MyRibbonButton IsNot o_IgnoreButton Then
                        o_RibbonButton = MyRibbonButton.GetRibbonButtonByCaption(s_Caption, o_IgnoreButton)
                        If o_RibbonButton IsNot Nothing Then
                            Exit For
                        End If
                    End If
                Next
            End If
        End If
        Return o_RibbonButton
    End Function
    Friend Overloads Function HasRibbonButtonByCaption(ByVal s_Caption As String, ByVal o_IgnoreButton As RibbonButton) As Boolean
        Return Me.GetRibbonButtonByCaption(s_Caption, o_IgnoreButton) IsNot Nothing
    End Function
    ''' <summary>
    ''' Computed lazily as the parent tab's ID plus a hash of the GUID. For example, parent 100 plus
    ''' hash 25 caches 125. A zero total is recomputed on every read. The setter ignores its value
    ''' and only clears the cache.
    ''' </summary>
    Friend Overrides Property ID() As Long
        Get
            If Me.i__ID = 0 Then
                If Me.o__ParentTab IsNot Nothing Then
                    Me.i__ID += Me.o__ParentTab.ID
                End If
                Me.i__ID += Utilities.StringGetHash(Me.Guid)
            End If
            Return Me.i__ID
        End Get
        Set(ByVal value As Long)
            Me.i__ID = 0
        End Set
    End Property
    ''' <summary>
    ''' Adds two spaces per nesting level to the parent's indent, so buttons can indent under their
    ''' group.
    ''' </summary>
    Friend Function Indent() As String
        Indent = "  "
        If Me.ParentTab IsNot Nothing Then
            Indent = Me.ParentTab.Indent & Indent
        End If
    End Function
    Friend Sub GetMacros(ByRef s_Macros As List(Of String))
        For Each MyRibbonButton As RibbonButton In Me.RibbonButtons
            MyRibbonButton.GetMacros(s_Macros)
        Next
    End Sub
    ''' <summary>
    ''' Takes the GUID and caption unconditionally. Every other property overwrites the current
    ''' value only when the topic carries it, so defaults survive. Button topics found beneath it
    ''' are imported in order with 1-based indexes, and the result is always True.
    ''' </summary>
    Friend Overloads Function Import(ByVal m_Topic As Mindjet.MindManager.Interop.Topic) As Boolean
        Dim b_Result As Boolean
        Dim o_RibbonButtonTopics As List(Of Mindjet.MindManager.Interop.Topic) = Nothing

        o_RibbonButtonTopics = New List(Of Mindjet.MindManager.Interop.Topic)
        b_Result = True

        Me.Guid = m_Topic.Guid
        If TopicHasCustomProperty(m_Topic, "displayLevel") Then
            Me.DisplayLevel = Utilities.IntegerToFeatureLevel(Utilities.TopicGetPropertyValueAsInteger(m_Topic, "displayLevel", 0))
        End If

        Me.Caption = TopicGetConfigPropertyAsString(m_Topic, "caption")
        If TopicHasCustomProperty(m_Topic, "uri") Then
            Me.URI(True) = TopicGetPropertyValueAsString(m_Topic, "uri", "")
        End If
        If TopicHasCustomProperty(m_Topic, "displayed") Then
            Me.SetDisplayedArgs(TopicGetConfigPropertyAsString(m_Topic, "displayed"))
        End If
        If TopicHasCustomProperty(m_Topic, "image") Then
            Me.Image = TopicGetPropertyValueAsString(m_Topic, "image", "")
        End If
        If TopicHasCustomProperty(m_Topic, "before") Then
            Me.Before = TopicGetPropertyValueAsString(m_Topic, "before", "")
        End If

        If Utilities.TopicFindConfigElements(o_RibbonButtonTopics, m_Topic, EnumConfigElementType.cet_RibbonButton, "", True, False) Then
            For Each m_RibbonButtonTopic As Mindjet.MindManager.Interop.Topic In o_RibbonButtonTopics
                ' Reassigning the ByVal parameter does not affect the caller's topic.
                m_Topic = m_RibbonButtonTopic
                Me.RibbonButtons.Add(New RibbonButton(Me.ThisApp, Me, Nothing, Me.RibbonButtonCount + 1))
                Me.RibbonButtons(Me.RibbonButtons.Count - 1).Import(m_Topic)
            Next
        End If

        o_RibbonButtonTopics.Clear()
        o_RibbonButtonTopics = Nothing
        Return b_Result
    End Function
    ''' <summary>
    ''' Finds or creates the group's topic under the parent and writes all properties, the image and
    ''' the current ID. It then exports each button beneath it. A failing button makes the result
    ''' False, but the loop continues. The group's topic is returned through m_TargetTopic.
    ''' </summary>
    Friend Overloads Function Export(ByVal m_ParentTopic As Mindjet.MindManager.Interop.Topic, ByRef m_TargetTopic As Mindjet.MindManager.Interop.Topic, Optional ByVal b_Select As Boolean = False, Optional ByVal b_Expand As Boolean = False, Optional ByVal b_SelectNew As Boolean = False) As Boolean
        Dim b_Result As Boolean

        Dim m_RibbonButtonTopic As Mindjet.MindManager.Interop.Topic = Nothing

        b_Result = True
        ' Resetting ID makes the "id" property written below match the current parent and GUID.
        Me.ID = 0
        Try
            m_TargetTopic = TopicGetConfigElementTopic(m_ParentTopic, Me.Guid, Me.Caption, EnumConfigElementType.cet_RibbonGroup, b_SelectNew)
            TopicSetConfigPropertyAsString(m_TargetTopic, "caption", Me.Caption, False, False)
            TopicAssertCustomProperty(m_TargetTopic, "displayLevel", CInt(Me.DisplayLevel), False, False, True)
            TopicSetConfigPropertyAsString(m_TargetTopic, "displayed", ArgsSerialise(Me.ThisApp.WriteSchema(False), Me.DisplayedArgs), False, False)
            TopicAssertCustomProperty(m_TargetTopic, "image", Me.Image, False, False, True)
            TopicAssertCustomProperty(m_TargetTopic, "uri", Me.URI(True), False, False, True)
            TopicAssertImage(m_TargetTopic, Me.Image, Me.ThisApp)
            TopicAssertCustomProperty(m_TargetTopic, "before", Me.Before, False, False, True)
            TopicAssertCustomProperty(m_TargetTopic, "id", Me.ID.ToString, False, True, True)
            Call TopicUnblock(m_TargetTopic)
            Call TopicShowCustomProperties(m_TargetTopic, b_Expand)

            If Me.HasRibbonButtons Then
                For Each MyRibbonButton As RibbonButton In Me.RibbonButtons
                    If Not MyRibbonButton.Export(m_TargetTopic, m_RibbonButtonTopic, False, False, False) Then
                        b_Result = False
                    End If
                Next
            End If
            If b_Select Then
                ' Selection is queued as an admin action carrying the topic's GUID, not performed
                ' during the export.
                Call o__AdminActionQueue.Enqueue(Nothing, Nothing, EnumEventType.evt_None, Me.ThisApp, EnumActionTypes.act_AdminSelectTopic, "", {"", m_TargetTopic.Guid})
            End If
        Catch ex As Exception
            Call ErrorFormShow(Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            b_Result = False
        Finally
            m_RibbonButtonTopic = Nothing
        End Try
        Return b_Result
    End Function
    ''' <summary>
    ''' Writes one ribbonGroup element with its attributes, adding guid only when one exists. A
    ''' failing button stops the remaining buttons, yet WriteEndElement still runs, so the element
    ''' is closed.
    ''' </summary>
    Friend Overloads Function Export(ByVal o_XMLTextWriter As Xml.XmlTextWriter) As Boolean
        Dim b_Result As Boolean
        b_Result = False
        Try
            With o_XMLTextWriter
                .WriteStartElement("ribbonGroup")
                .WriteAttributeString("caption", Me.Caption)
                .WriteAttributeString("displayLevel", CInt(Me.DisplayLevel).ToString)
                .WriteAttributeString("displayed", ArgsSerialise(Me.ThisApp.WriteSchema(False), Me.DisplayedArgs))
                .WriteAttributeString("image", Me.Image)
                .WriteAttributeString("before", Me.Before)
                ' Only the static URI is saved, so a generated URI is never persisted.
                .WriteAttributeString("uri", Me.URI(True))
                If Me.HasGuid Then
                    .WriteAttributeString("guid", Me.Guid)
                End If
                If Me.HasRibbonButtons Then
                    For Each MyRibbonButton As RibbonButton In Me.RibbonButtons
                        If Not MyRibbonButton.Export(o_XMLTextWriter) Then
                            Exit For
                        End If
                    Next
                End If
                .WriteEndElement()
                b_Result = True
            End With
        Catch ex As Exception
            Call ErrorFormShow(Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            b_Result = False
        End Try
        Return b_Result
    End Function
    ''' <summary>
    ''' The group caches no arguments itself; it only forwards the reset to its buttons.
    ''' </summary>
    Friend Sub ResetCachedArgs()
        For Each MyRibbonButton As RibbonButton In Me.RibbonButtons
            MyRibbonButton.ResetCachedArgs()
        Next
    End Sub
    Friend ReadOnly Property ParentTab() As RibbonTab
        Get
            Return Me.o__ParentTab
        End Get
    End Property
    ''' <summary>
    ''' A static request, or a non-empty static URI, returns the static value. Otherwise the dynamic
    ''' URI is built once from a fixed site prefix, the whitespace-stripped app id, ID, Index and
    ''' BeforeGroup, ending for example in group-125-2-0. It is cached, so later changes to ID or
    ''' Before do not alter it. Writes with b_Static False are ignored.
    ''' </summary>
    Default Friend Property URI(ByVal b_Static As Boolean) As String
        Get
            If b_Static Or (Not String.IsNullOrEmpty(Me.s__URIStatic)) Then
                Return Me.s__URIStatic
            Else
                If String.IsNullOrEmpty(Me.s__URIDynamic) Then
                    Me.s__URIDynamic = String.Format("{0}/{1}/group-{2}-{3}-{4}", "https://www.project-site.example", Utilities.StringRemoveWS("AppStudio.26.Connect"), Me.ID.ToString, Me.Index.ToString, Me.BeforeGroup.ToString)
                End If
                Return Me.s__URIDynamic
            End If
        End Get
        Set(ByVal value As String)
            If b_Static Then
                Me.s__URIStatic = value.Trim
            End If
        End Set
    End Property
    ''' <summary>
    ''' Searches the host tab's groups (1-based) for a trimmed, case-insensitive URI match first,
    ''' returning at once. Only then does it compare captions against display names. Without a host
    ''' tab, or with no match, it returns False and leaves the outputs unchanged.
    ''' </summary>
    Private Function GroupFind(ByVal s_URI As String, ByVal s_Caption As String, ByRef i_Index As Integer, ByRef m_MMGroup As Mindjet.MindManager.Interop.RibbonGroup) As Boolean
        Dim i_Group As Integer
        GroupFind = False
        If Me.ParentTab.MMTab(False) IsNot Nothing Then
            If s_URI.Trim.Length > 0 Then
                For i_Group = 1 To Me.ParentTab.MMTab(False).Groups.Count
                    If String.Compare(Me.ParentTab.MMTab(False).Groups(i_Group).Uri.Trim, s_URI.Trim, True) = 0 Then
                        i_Index = i_Group
                        m_MMGroup = Me.ParentTab.MMTab(False).Groups(i_Group)
                        GroupFind = True
                        Exit Function
                    End If
                Next
            End If
            If s_Caption.Trim.Length > 0 Then
                For i_Group = 1 To Me.ParentTab.MMTab(False).Groups.Count
                    If String.Compare(Me.ParentTab.MMTab(False).Groups(i_Group).DisplayName.Trim, s_Caption.Trim, True) = 0 Then
                        i_Index = i_Group
                        m_MMGroup = Me.ParentTab.MMTab(False).Groups(i_Group)
                        GroupFind = True
                        Exit For
                    End If

                Next

            End If
        End If
    End Function

    ''' <summary>
    ''' Before is tried both as a URI and as a caption. The result is the found group's 1-based
    ''' position, or 0 when Before is empty or matches nothing. GroupFind reads the host tab without
    ''' creating it.
    ''' </summary>
    Friend ReadOnly Property BeforeGroup() As Integer
        Get
            Dim i_Index As Integer
            Dim i_Found As Integer
            Dim o_ParentGroup As Mindjet.MindManager.Interop.RibbonGroup
            i_Index = 0
            If Not String.IsNullOrEmpty(Me.Before) Then
                o_ParentGroup = Nothing
                i_Found = 0
                If Me.GroupFind(Me.Before, Me.Before, i_Found, o_ParentGroup) Then
                    i_Index = i_Found
                End If
                o_ParentGroup = Nothing
            End If
            Return i_Index
        End Get
    End Property
    Friend Property Before() As String
        Get
            Return Me.s__Before
        End Get
        Set(ByVal value As String)
            Me.s__Before = value
        End Set
    End Property
    ''' <summary>
    ''' Returns a cached local group, then a cached remote one. With b_CreateOnDemand False it stops
    ''' there. Otherwise it needs both a caption and an image. It adopts a host group found by URI,
    ''' then by caption, and otherwise adds one. Errors are shown, and the getter returns whatever
    ''' was assigned.
    ''' </summary>
    Friend Property MMGroup(ByVal b_CreateOnDemand As Boolean) As Mindjet.MindManager.Interop.RibbonGroup
        Get
            Dim s_ErrorMessage As String
            Dim o_Ex As Exception
            MMGroup = Nothing
            If Me.m__MMGroupLocal IsNot Nothing Then
                Return Me.m__MMGroupLocal
            End If
            If Me.m__MMGroupRemote IsNot Nothing Then
                Return Me.m__MMGroupRemote
            End If

            If b_CreateOnDemand Then

                If Not (Me.HasCaption And Me.HasImage) Then

                    s_ErrorMessage = String.Empty

                    s_ErrorMessage &= String.Format("Group in Tab ""{0}"" is missing caption or image", Me.ParentTab.CaptionResolved)

                    o_Ex = Nothing

                    Call ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, s_ErrorMessage, o_Ex, InfoForm.EnumInfoFormType.ift_Error, True)
                    Exit Property
                End If

                Try
                    If Me.ParentTab.MMTab(True) IsNot Nothing Then
                        ' URI(False) gives the static URI when set, otherwise the generated one.
                        Me.m__MMGroupRemote = Utilities.MMGetGroupByURI(Me.ParentTab.MMTab(True), Me.URI(False))

                        MMGroup = Me.m__MMGroupRemote

                        If MMGroup Is Nothing Then
                            Me.m__MMGroupRemote = Utilities.MMGetGroupByCaption(Me.ParentTab.MMTab(True), Me.CaptionResolved)
                            MMGroup = Me.m__MMGroupRemote
                        End If
                        If MMGroup Is Nothing Then
                            ' Inserted at BeforeGroup's position, which is 0 when Before is empty
                            ' or unmatched. A group created here is the only kind later deleted.
                            Me.m__MMGroupLocal = Me.ParentTab.MMTab(True).Groups.Add(Me.BeforeGroup, Me.CaptionResolved, Me.URI(False), Me.ImageResolved)
                            Call Utilities.Throttle(1)
                            MMGroup = Me.m__MMGroupLocal
                        End If

                        ' The URI is registered whether the group was found or created.
                        If Not String.IsNullOrEmpty(Me.URI(False)) Then
                            o__UriRegistry.RegisterURI(Me.URI(False))
                        End If

                    End If
                Catch ex As Exception
                    Call ErrorFormShow(Reflection.MethodBase.GetCurrentMethod.Name, String.Format("Tab ""{0}"", Group ""{1}""", Me.ParentTab.CaptionResolved, Me.CaptionResolved), ex, InfoForm.EnumInfoFormType.ift_Error, True)

                End Try
            End If
        End Get
        Set(ByVal m_Nothing As Mindjet.MindManager.Interop.RibbonGroup)
            ' Only Nothing does anything. A created group is deleted only when it holds no
            ' controls, otherwise the reference is kept. A borrowed group is always just
            ' forgotten.
            If m_Nothing Is Nothing Then
                If Me.m__MMGroupLocal IsNot Nothing Then
                    If Me.m__MMGroupLocal.GroupControls.Count = 0 Then
                        Me.m__MMGroupLocal.Delete()
                        Call Utilities.Throttle(1)
                        Me.m__MMGroupLocal = Nothing
                    End If
                End If
                Me.m__MMGroupRemote = Nothing
            End If
        End Set
    End Property
    Friend ReadOnly Property HasMMGroup() As Boolean
        Get
            ' Passing False means this check never creates a host group.
            Return Me.MMGroup(False) IsNot Nothing
        End Get
    End Property
    Friend ReadOnly Property RibbonButtons() As List(Of RibbonButton)
        Get
            If Me.o__RibbonButtons Is Nothing Then
                Me.o__RibbonButtons = New List(Of RibbonButton)
            End If
            Return Me.o__RibbonButtons
        End Get
    End Property
    Friend ReadOnly Property HasRibbonButtons() As Boolean
        Get
            Return Me.RibbonButtonCount > 0
        End Get
    End Property
    Friend ReadOnly Property RibbonButtonCount() As Integer
        Get
            RibbonButtonCount = 0
            If Me.o__RibbonButtons IsNot Nothing Then
                RibbonButtonCount = Me.RibbonButtons.Count
            End If
        End Get
    End Property
    Private b_DisposedValue As Boolean ' To detect redundant calls
    ''' <summary>
    ''' Disposes the buttons first, then deletes a created host group whatever its control count,
    ''' unlike the MMGroup setter, and drops all references. The disposed flag is set even when
    ''' b_Disposing is False.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal b_Disposing As Boolean)
        If Not b_DisposedValue Then
            If b_Disposing Then
                If Me.o__RibbonButtons IsNot Nothing Then
                    For Each RibbonButton As RibbonButton In Me.o__RibbonButtons
                        RibbonButton.Dispose()
                    Next
                    Me.o__RibbonButtons.Clear()
                    Me.o__RibbonButtons = Nothing
                End If
                If Me.m__MMGroupLocal IsNot Nothing Then
                    Me.m__MMGroupLocal.Delete()
                    Me.m__MMGroupLocal = Nothing
                End If
                Me.m__MMGroupRemote = Nothing
                Me.o__ThisApp = Nothing
                Me.o__ParentTab = Nothing
            End If

        End If
        Me.b_DisposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal b_Disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
