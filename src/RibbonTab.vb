Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Collections.Generic
Imports Mindjet.MindManager.Interop

Friend Class RibbonTab
    Inherits DisplayBase
    Implements IDisposable

#Region "   Constructor"

    '        Creates a new instance of a collector object
    '        <param name="o_ParentApp">The paremt app object</param>
    '        <param name="i_Index">The taget collector index</param>
    Friend Sub New(ByVal o_ParentApp As App, Optional ByVal i_Index As Integer = 1)
        MyBase.New()

        o__ThisApp = o_ParentApp
        ' Index defaults to 1 and is part of the dynamic URI.
        Me.Index = i_Index
    End Sub

#End Region '               Constructor

#Region "   Methods"

    '        Validates the object and its sub-elements
    '        <param name="s_Errors">Contains error messages on return</param>
    '        <param name="s_Warnings">Contains warning messages on return</param>
    '        <returns>True if valid outside warnings/info cases (issues with no effect on funcionality)</returns>
    Friend Overrides Function Validate(ByRef s_Errors As String, ByRef s_Warnings As String) As Boolean
        MyBase.Validate(s_Errors, s_Warnings)

        ' A missing caption is reported as a warning but still marks the tab invalid, which stops
        ' Export from loading it.
        If Not HasCaption Then
            Utilities.StringAppendLine(s_Warnings, String.Format("Unnamed ribbon tab not loaded"))
            Me.IsValid = False
        End If
        ' Group validation only adds messages here. The return value reflects the base class and
        ' the caption check.
        For Each o_RibbonGroup In RibbonGroups
            o_RibbonGroup.Validate(s_Errors, s_Warnings)
        Next

        Return Me.IsValid
    End Function

    '        Adds module from XML resource
    '        <param name="o_XMLReader">Source XML reader</param>
    '        <returns>True if successful</returns>
    Friend Function Import(ByRef o_XMLReader As Xml.XmlReader) As Boolean
        Dim b_Result As Boolean
        Dim b_OK As Boolean

        b_Result = True
        b_OK = False

        Try

            ' Attributes are read first. MoveToAttribute leaves the reader on an attribute, and
            ' MoveToContent then returns it to the owning element before the subtree is taken.
            Me.XMLAttributesRead(o_XMLReader)

            If b_Result Then
                o_XMLReader.MoveToContent()

                'Use a subtree reader to keep track of the elements
                Using o_Reader As Xml.XmlReader = o_XMLReader.ReadSubtree()
                    o_Reader.MoveToContent()

                    'NOTE: Once the subtree reader is closed, the original reader is advanced
                    'to the end of the element and moved back to the parent element.

                    While o_Reader.Read()
                        Select Case o_Reader.NodeType
                            Case Xml.XmlNodeType.Element
                                Select Case o_Reader.Name
                                    Case "ribbonGroup"
                                        '' Import
                                        Me.RibbonGroups.Add(New RibbonGroup(Me.ThisApp, Me, Me.RibbonGroupCount + 1))
                                        With Me.RibbonGroups.Item(Me.RibbonGroups.Count - 1)
                                            .Import(o_Reader)
                                        End With
                                End Select
                        End Select
                    End While

                    o_Reader.Close()
                End Using

                b_OK = True
            End If

        Catch ex As System.Exception
            Utilities.ErrorFormShow(MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
        End Try

        Return b_OK
    End Function

    '        Reads the XML attributes
    '        <param name="o_XMLReader">XML reader object</param>
    Friend Overrides Sub XMLAttributesRead(ByRef o_XMLReader As Xml.XmlReader)
        MyBase.XMLAttributesRead(o_XMLReader)

        If o_XMLReader.MoveToAttribute("uri") Then
            Me.URI(True) = o_XMLReader.ReadContentAsString
        End If
        If o_XMLReader.MoveToAttribute("before") Then
            Me.Before = o_XMLReader.ReadContentAsString
        End If
        If o_XMLReader.MoveToAttribute("displayed") Then
            Me.SetDisplayedArgs(o_XMLReader.ReadContentAsString)
        End If
    End Sub

    '        Import tab into MindManager
    '        <returns>True if successful</returns>
    Friend Function Export() As Boolean
        Dim b_Result As Boolean

        ' The cached ID is cleared so the log entry and later URI building use an ID derived from
        ' the current Guid.
        Me.ID = 0
        b_Result = True

        Commons.o__SessionLog.Push(2, String.Format("Load Ribbon Tab {0} ""{1}""", Me.ID.ToString(), Me.CaptionResolved))

        ' An invalid or non-displayable tab counts as success and nothing is created. Failing to
        ' obtain the ribbon tab returns False.
        If Me.IsValid AndAlso Me.CanDisplay Then
            b_Result = False

            '' Check existing tabs before adding a new one
            If Not Me.MMTab(True) Is Nothing Then
                b_Result = True

                If Me.HasRibbonGroups Then
                    For Each o_RibbonGroup In Me.RibbonGroups
                        ' Every group is exported even after one fails. A single failure makes the
                        ' whole result False.
                        If Not o_RibbonGroup.Export Then
                            b_Result = False
                        End If
                    Next
                End If
            End If
        End If

        Commons.o__SessionLog.Pop("")

        Return b_Result
    End Function

    Friend Sub Unexport()
        Commons.o__SessionLog.Push(2, String.Format("Unload Ribbon Tab {0} ""{1}""", Me.ID.ToString(), Me.CaptionResolved))

        ' Groups are unexported before the tab is released. The tab setter deletes a local tab
        ' only when its group count has reached zero.
        If Me.HasMMTab Then
            If Me.HasRibbonGroups Then
                For Each o_Group In Me.RibbonGroups
                    o_Group.Unexport()
                Next
            End If

            Me.MMTab(False) = Nothing
        End If

        Commons.o__SessionLog.Pop("")
    End Sub

    '        Dumps tab hierarchy to StringBuilder
    '        <param name="s_StringBuilder">StringBuilder containing output text</param>
    '        <returns>True if successful</returns>
    Friend Function Export(ByRef s_StringBuilder As System.Text.StringBuilder) As Boolean
        Dim b_Result As Boolean
        Dim s_Dump As String

        b_Result = True
        ' Each line begins with Indent, so the tab line is two spaces deeper than its application
        ' line.
        s_Dump = String.Format("{0}{1} ""{2}""", Me.Indent, Commons.ConfigElementTypeToString(Commons.EnumConfigElementType.cet_RibbonTab), Me.CaptionResolved)
        If Me.HasRibbonGroups Then
            s_Dump = s_Dump & String.Format(" has {0} {1}(s)", Me.RibbonGroupCount.ToString, Commons.ConfigElementTypeToString(Commons.EnumConfigElementType.cet_RibbonGroup))
        End If
        s_StringBuilder.AppendLine(s_Dump)

        ' The listing stops at the first group that fails, and the result is then False.
        If Me.HasRibbonGroups Then
            For Each o_RibbonGroup In Me.RibbonGroups
                If Not o_RibbonGroup.Export(s_StringBuilder) Then
                    b_Result = False
                    Exit For
                End If
            Next
        End If

        Return b_Result
    End Function

    Friend Sub ResetCachedArgs()
        If Me.HasRibbonGroups Then
            For Each o_Group As RibbonGroup In Me.RibbonGroups
                o_Group.ResetCachedArgs()
            Next
        End If
    End Sub

    '        Lists URIs for all ribbon elements
    '        <param name="s_StringBuilder">StringBuilder containing output text</param>
    '        <returns>True if successful</returns>
    Friend Function ListURIs(ByRef s_StringBuilder As System.Text.StringBuilder) As Boolean
        Dim b_Result As Boolean

        b_Result = True

        ' Only a static URI is listed. A tab with only a dynamic URI contributes no line of its
        ' own, but its groups are still listed.
        If Me.URI(True).Length > 0 Then
            s_StringBuilder.AppendLine(String.Format("{0} ""{1}"", {2} ""{3}"" URI: ""{4}""", _
                                                    Commons.ConfigElementTypeToString(Commons.EnumConfigElementType.cet_Application), _
                                                    Me.ThisApp.Caption, Commons.ConfigElementTypeToString(Commons.EnumConfigElementType.cet_RibbonTab), _
                                                    Me.CaptionResolved, Me.URI(True)))
        End If

        If Me.HasRibbonGroups Then
            For Each o_RibbonGroup In Me.RibbonGroups
                If Not o_RibbonGroup.ListURIs(s_StringBuilder) Then
                    b_Result = False
                    Exit For
                End If
            Next
        End If

        Return b_Result
    End Function

    '        Imports the element from a MM structure
    '        <param name="m_Topic">The source topic</param>
    '        <returns>True if successful</returns>
    Friend Function Import(ByVal m_Topic As Mindjet.MindManager.Interop.Topic) As Boolean
        Dim o_Topics As List(Of Mindjet.MindManager.Interop.Topic)
        Dim b_Result As Boolean

        o_Topics = New List(Of Mindjet.MindManager.Interop.Topic)
        b_Result = True

        Me.Guid = m_Topic.Guid
        ' Optional properties are read only when present, so values already set on this object
        ' remain when a property is missing. The caption is always read.
        If Utilities.TopicHasCustomProperty(m_Topic, "displayLevel") Then
            Me.DisplayLevel = Utilities.IntegerToFeatureLevel(Utilities.TopicGetPropertyValueAsInteger(m_Topic, "displayLevel", 0))
        End If
        Me.Caption = Utilities.TopicGetConfigPropertyAsString(m_Topic, "caption")
        If Utilities.TopicHasCustomProperty(m_Topic, "uri") Then
            Me.URI(True) = Utilities.TopicGetPropertyValueAsString(m_Topic, "uri", "")
        End If
        If Utilities.TopicHasCustomProperty(m_Topic, "before") Then
            Me.Before = Utilities.TopicGetPropertyValueAsString(m_Topic, "before", "")
        End If
        If Utilities.TopicHasCustomProperty(m_Topic, "displayed") Then
            Me.SetDisplayedArgs(Utilities.TopicGetConfigPropertyAsString(m_Topic, "displayed"))
        End If
        If Utilities.TopicHasCustomProperty(m_Topic, "shortcut") Then
            Me.Shortcut = Utilities.TopicGetPropertyValueAsString(m_Topic, "shortcut", "")
        End If

        If Utilities.TopicFindConfigElements(o_Topics, m_Topic, Commons.EnumConfigElementType.cet_RibbonGroup, "", True, False) Then
            ' The loop reuses the ByVal parameter m_Topic, which does not affect the caller's
            ' reference.
            For Each m_Topic In o_Topics
                Me.RibbonGroups.Add(New RibbonGroup(Me.ThisApp, Me, Me.RibbonGroupCount + 1))
                Me.RibbonGroups.Item(Me.RibbonGroups.Count - 1).Import(m_Topic)
            Next
        End If

        o_Topics.Clear()
        o_Topics = Nothing

        Return b_Result
    End Function

    '        Exports the element to a MM structure
    '        <param name="m_ParentTopic">The parent topic</param>
    '        <param name="m_TargetTopic">The target topic</param>
    '        <param name="b_Select">Select newly created topics</param>
    '        <para name="b_Expand">Expand property values</param>
    '        <para name="b_SelectNew">True to select topic anyway</param>
    '        <returns>True if successful</returns>
    Friend Function Export(ByVal m_ParentTopic As Mindjet.MindManager.Interop.Topic, ByRef m_TargetTopic As Mindjet.MindManager.Interop.Topic, Optional ByVal b_Select As Boolean = False, Optional ByVal b_Expand As Boolean = False, Optional ByVal b_SelectNew As Boolean = False) As Boolean
        Dim m_SubTopic As Mindjet.MindManager.Interop.Topic
        Dim b_Result As Boolean

        m_SubTopic = Nothing
        b_Result = True

        ' The ID is reset so the "id" property written below reflects the current Guid and app.
        Me.ID = 0
        Try
            ' m_TargetTopic is returned ByRef so the caller gets the topic holding this tab. It is
            ' found by Guid or created under m_ParentTopic.
            m_TargetTopic = Utilities.TopicGetConfigElementTopic(m_ParentTopic, _
                                                        Me.Guid, _
                                                        Me.Caption, _
                                                        Commons.EnumConfigElementType.cet_RibbonTab, _
                                                        b_SelectNew)
            Utilities.TopicSetConfigPropertyAsString(m_TargetTopic, "caption", Me.Caption, False, False)
            Utilities.TopicAssertCustomProperty(m_TargetTopic, "displayLevel", Me.DisplayLevel, False, False, True)
            Utilities.TopicSetConfigPropertyAsString(m_TargetTopic, "displayed", Utilities.ArgsSerialise(Me.ThisApp.WriteSchema(False), Me.DisplayedArgs), False, False)
            Utilities.TopicAssertCustomProperty(m_TargetTopic, "before", Me.Before, False, False, True)
            Utilities.TopicAssertCustomProperty(m_TargetTopic, "shortcut", Me.Shortcut, False, False, True)

            Utilities.TopicAssertCustomProperty(m_TargetTopic, "uri", Me.URI(True), False, False, True)
            Utilities.TopicAssertCustomProperty(m_TargetTopic, "id", Me.ID.ToString, False, True, True)
            Utilities.TopicUnblock(m_TargetTopic)
            Utilities.TopicShowCustomProperties(m_TargetTopic, b_Expand)

            If Me.HasRibbonGroups Then
                For Each o_RibbonGroup In Me.RibbonGroups
                    ' All groups are exported under the tab topic with selection and expansion
                    ' off. m_SubTopic is only a scratch output reused across groups.
                    If Not o_RibbonGroup.Export(m_TargetTopic, m_SubTopic, False, False, False) Then
                        b_Result = False
                    End If
                Next
            End If

            ' Selection is queued as an admin action rather than done directly here.
            If b_Select Then
                Commons.o__AdminActionQueue.Enqueue(Nothing, _
                                                        Nothing, _
                                                        Commons.EnumEventType.evt_None, _
                                                        Me.ThisApp, _
                                                        Commons.EnumActionTypes.act_AdminSelectTopic, _
                                                        "", _
                                                        {"", m_TargetTopic.Guid})
            End If
        Catch ex As System.Exception
            Utilities.ErrorFormShow(MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            b_Result = False
        Finally
            m_SubTopic = Nothing
        End Try

        Return b_Result
    End Function

    '        Exports the element as mmap to a text writer
    '        <param name="o_XMLTextWriter">XML text writer object</param>
    '        <returns>True if successful</returns>
    Friend Function Export(ByVal o_XMLTextWriter As Xml.XmlTextWriter) As Boolean
        Dim b_Result As Boolean

        b_Result = False

        Try
            With o_XMLTextWriter
                .WriteStartElement("ribbonTab")
                .WriteAttributeString("caption", Me.Caption)
                ' The display level is written as its integer value, which matches the integer
                ' read back from a topic's displayLevel property.
                .WriteAttributeString("displayLevel", CInt(Me.DisplayLevel).ToString)
                .WriteAttributeString("displayed", Utilities.ArgsSerialise(Me.ThisApp.WriteSchema(False), Me.DisplayedArgs))
                .WriteAttributeString("before", Me.Before)
                .WriteAttributeString("shortcut", Me.Shortcut)
                .WriteAttributeString("uri", Me.URI(True))
                ' guid is written only when one exists, so output without a Guid has no guid
                ' attribute.
                If HasGuid Then
                    .WriteAttributeString("guid", Me.Guid)
                End If

                ' Groups are written as child elements of ribbonTab. A failing group stops the
                ' remaining groups, but the end element is still written so the XML stays
                ' balanced.
                If Me.HasRibbonGroups Then
                    For Each o_RibbonGroup In Me.RibbonGroups
                        If Not o_RibbonGroup.Export(o_XMLTextWriter) Then
                            Exit For
                        End If
                    Next
                End If

                .WriteEndElement()
                b_Result = True
            End With
        Catch ex As System.Exception
            Utilities.ErrorFormShow(MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            b_Result = False
        End Try

        Return b_Result
    End Function

    '        Creates the unique element ID
    Friend Overrides Property ID As Long
        Get
            ' The ID is computed lazily and cached while it is non-zero: the app ID plus the hash
            ' of the Guid. For example, app ID 5 and a Guid hash of 100 give 105. If the sum is
            ' zero, it is recomputed on every read.
            If i__ID = 0 Then
                If Not Me.o__ThisApp Is Nothing Then
                    i__ID += Me.o__ThisApp.ID
                End If

                i__ID += Utilities.StringGetHash(Me.Guid)
            End If
            Return Me.i__ID
        End Get
        Set(ByVal value As Long)
            ' The assigned value is ignored. Any assignment only clears the cache so the next read
            ' recomputes the ID from the current app and Guid.
            Me.i__ID = 0
        End Set
    End Property

    '        Returns the display indent
    '        <returns>Indent as string</returns>
    Friend Function Indent() As String
        Dim s_Result As String

        s_Result = "  "

        If Not Me.ThisApp Is Nothing Then
            s_Result = Me.ThisApp.Indent & s_Result
        End If

        Return s_Result
    End Function

    '        Collects the macros of all ribbon groups
    '        <param name="s_Macros">List of macros on return</param>
    Friend Sub GetMacros(ByRef s_Macros As List(Of String))
        For Each o_RibbonGroup In Me.RibbonGroups
            o_RibbonGroup.GetMacros(s_Macros)
        Next
    End Sub

    '        Creates or retrieves the MindManager object
    '        <param name="b_CreateOnDemand" >If True, the MM object is created upon acces if it doesn't exist</param>
    '        <returns>The MM object if it already/still exists</returns>
    Default Friend Property MMTab(ByVal b_CreateOnDemand As Boolean) As Mindjet.MindManager.Interop.ribbonTab
        Get
            Dim m_Result As Mindjet.MindManager.Interop.ribbonTab

            m_Result = Nothing

            ' A tab this object created (local) takes precedence over one found in the ribbon
            ' (remote). Creation is only attempted when neither is held and b_CreateOnDemand is
            ' True.
            If Not Me.m__MMTabLocal Is Nothing Then
                m_Result = Me.m__MMTabLocal
            ElseIf Not Me.m__MMTabRemote Is Nothing Then
                m_Result = Me.m__MMTabRemote
            ElseIf b_CreateOnDemand Then
                ' Without a caption no lookup or creation happens. An error is shown and Nothing
                ' is returned.
                If Not Me.HasCaption Then
                    Utilities.ErrorFormShow(MethodBase.GetCurrentMethod.Name, String.Format("Tab has no caption"), Nothing, InfoForm.EnumInfoFormType.ift_Error, True)
                Else
                    Try
                        ' The lookup tries the URI first, then the resolved caption. A new tab is
                        ' added only when both find nothing, so loading twice reuses the existing
                        ' tab instead of duplicating it.
                        Me.m__MMTabRemote = Utilities.MMGetTabByURI(Me.URI(False))
                        m_Result = Me.m__MMTabRemote
                        If m_Result Is Nothing Then
                            Me.m__MMTabRemote = Utilities.MMGetTabByCaption(Me.CaptionResolved)
                            m_Result = Me.m__MMTabRemote
                        End If
                        If m_Result Is Nothing Then
                            Me.m__MMTabLocal = ConnectFunctions.m__MindManager.Ribbon.Tabs.Add _
                                                        (Me.BeforeTab, Me.CaptionWithShortcut, Me.URI(False))

                            Utilities.Throttle(2)
                            m_Result = Me.m__MMTabLocal
                        End If

                        ' The URI is registered whether the tab was found or created. It is not
                        ' registered when no tab could be obtained and an exception was raised.
                        If Not String.IsNullOrEmpty(Me.URI(False)) Then
                            Commons.o__UriRegistry.RegisterURI(Me.URI(False))
                        End If
                    Catch ex As System.Exception
                        Utilities.ErrorFormShow(MethodBase.GetCurrentMethod.Name, String.Format("Tab Caption ""{0}"", URI ""{1}"", BeforeTab={2}/{3}", _
                                        Me.CaptionResolved, Me.URI(False), Me.BeforeTab.ToString, ConnectFunctions.m__MindManager.Ribbon.Tabs.Count.ToString), ex, InfoForm.EnumInfoFormType.ift_Error, True)
                    End Try

                End If
            End If

            Return m_Result
        End Get
        Set(ByVal m_Value As Mindjet.MindManager.Interop.ribbonTab)
            ' Only Nothing is acted upon; assigning a tab object has no effect. A remote tab
            ' belongs to the ribbon and is only released, never deleted.
            If m_Value Is Nothing Then
                If Not Me.m__MMTabLocal Is Nothing Then
                    ' A local tab is deleted only when it has no groups left. Otherwise the local
                    ' reference is kept, so HasMMTab stays True.
                    If Me.m__MMTabLocal.Groups.Count = 0 Then
                        '' Has been create with tab and empty groups
                        Me.m__MMTabLocal.Delete()
                        Utilities.Throttle(3)
                        Me.m__MMTabLocal = Nothing
                    End If
                End If

                Me.m__MMTabRemote = Nothing
            End If
        End Set
    End Property

    Friend ReadOnly Property HasMMTab() As Boolean
        Get
            ' This never creates a tab, because it passes False to MMTab.
            Return Me.MMTab(False) IsNot Nothing
        End Get
    End Property

    '        Decides if a tab object corresponding to s_URI and / or s_Caption alread exists in the ribbon
    '        <parameter name="s_URI">The uri</param>
    '        <parameter name="s_Caption">The  caption</param>
    '        <parameter name="i_Index">The insert parameter for the target tab in the API object model on return</parameter>
    '        <parameter name="m_MMTab">The tab with a Caption matching the parameter on return</parameter>
    '        <return>True if successful</return>
    Private Function TabFind(ByVal s_URI As String, ByVal s_Caption As String, ByRef i_Index As Integer, ByRef m_MMTab As Mindjet.MindManager.Interop.ribbonTab) As Boolean
        Dim b_Result As Boolean
        Dim i_Idx As Integer

        b_Result = False
        ' i_Index is reset to 0 up front. m_MMTab is left unchanged when nothing matches.
        i_Index = 0

        Try

            ' A URI match takes precedence over a caption match. Both comparisons are trimmed and
            ' case-insensitive, and the first match wins. An argument that is empty or whitespace
            ' only skips that search.
            If s_URI.Trim.Length > 0 Then
                For i_Idx = 1 To ConnectFunctions.m__MindManager.Ribbon.Tabs.Count
                    If String.Compare(ConnectFunctions.m__MindManager.Ribbon.Tabs.Item(i_Idx).Uri.Trim, s_URI.Trim, True) = 0 Then
                        i_Index = i_Idx
                        m_MMTab = ConnectFunctions.m__MindManager.Ribbon.Tabs.Item(i_Idx)
                        b_Result = True
                        Exit For
                    End If
                Next
            End If

            If Not b_Result AndAlso s_Caption.Trim.Length > 0 Then
                For i_Idx = 1 To ConnectFunctions.m__MindManager.Ribbon.Tabs.Count
                    If String.Compare(ConnectFunctions.m__MindManager.Ribbon.Tabs.Item(i_Idx).DisplayName.Trim, s_Caption.Trim, True) = 0 Then
                        i_Index = i_Idx
                        m_MMTab = ConnectFunctions.m__MindManager.Ribbon.Tabs.Item(i_Idx)
                        b_Result = True
                        Exit For
                    End If
                Next
            End If

        Catch ex As System.Exception
            Utilities.ErrorFormShow(String.Format("{0}(s_URI:={1}, s_Caption:={2})", MethodBase.GetCurrentMethod.Name, s_URI, s_Caption), "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            b_Result = False
        End Try

        Return b_Result
    End Function

    Private Function TabsDump() As String
        Dim s_Result As String
        Dim m_Tabs As RibbonTabs
        Dim i_Idx As Integer
        Dim i_Pos As Integer
        Dim s_Pos As String

        s_Result = ""
        m_Tabs = ConnectFunctions.m__MindManager.Ribbon.Tabs

        i_Pos = 0
        ' Each entry shows the collection index, the position among visible tabs or "-" for hidden
        ' ones, and the display name. For example, visible A, hidden B and visible C give
        ' "#1(1):A, #2(-):B, #3(2):C, ", including the trailing separator.
        For i_Idx = 1 To m_Tabs.Count
            If m_Tabs.Item(i_Idx).Visible Then
                i_Pos += 1
                s_Pos = i_Pos.ToString
            Else
                s_Pos = "-"
            End If

            s_Result = s_Result & String.Format("#{0}({1}):{2}, ", i_Idx.ToString, s_Pos, m_Tabs.Item(i_Idx).DisplayName)
        Next

        m_Tabs = Nothing

        Return s_Result
    End Function

    Friend ReadOnly Property BeforeTab() As Integer
        Get
            Dim i_Idx As Integer
            Dim m_MMTab As Mindjet.MindManager.Interop.ribbonTab

            BeforeTab = 0
            If Not String.IsNullOrEmpty(Me.Before) Then
                m_MMTab = Nothing
                i_Idx = 0

                ' Before is tried both as a URI and as a caption. If it sits at position 3 the
                ' result is 4. The result is 0 when Before is empty or matches no tab.
                If Me.TabFind(Me.Before, Me.Before, i_Idx, m_MMTab) Then
                    '' MM tab API object model is one based
                    BeforeTab = i_Idx + 1
                End If

                m_MMTab = Nothing
            End If
        End Get
    End Property

    Friend Property Before() As String
        Get
            Before = s__Before
        End Get
        Set(ByVal value As String)
            s__Before = value
        End Set
    End Property

    Friend Overloads Property URI(ByVal b_Static As Boolean) As String
        Get
            ' A non-empty static URI always wins, even when b_Static is False. With b_Static True
            ' the static value is returned even if empty.
            If b_Static Or Not String.IsNullOrEmpty(s__URIStatic) Then
                Return s__URIStatic
            Else
                ' The dynamic URI is built once and cached from ID, Index and BeforeTab as they
                ' are at first access. For example, ID 105, Index 2 and BeforeTab 0 give a URI
                ' ending in "tab-105-2-0". Later changes to those values do not alter it.
                If String.IsNullOrEmpty(Me.s__URIDynamic) Then
                    Me.s__URIDynamic = String.Format("{0}/{1}/tab-{2}-{3}-{4}", "https://www.vendor.example", Utilities.StringRemoveWS("AppStudio.26.Connect"), Me.ID.ToString, Me.Index.ToString, Me.BeforeTab.ToString)
                End If
                Return (Me.s__URIDynamic)
            End If
        End Get
        Set(ByVal s_URIStatic As String)
            ' Writes with b_Static False are ignored. Only the static URI can be set, and it is
            ' stored trimmed.
            If b_Static Then
                s__URIStatic = s_URIStatic.Trim
            End If
        End Set
    End Property

    Friend ReadOnly Property RibbonGroups() As List(Of RibbonGroup)
        Get
            If Me.o__RibbonGroups Is Nothing Then
                Me.o__RibbonGroups = New System.Collections.Generic.List(Of RibbonGroup)
            End If

            Return Me.o__RibbonGroups
        End Get
    End Property

    Friend ReadOnly Property HasRibbonGroups As Boolean
        Get
            Return Me.RibbonGroupCount > 0
        End Get
    End Property

    ''' <summary>
    ''' The count reads the backing field, so asking for it never creates the group list.
    ''' RibbonGroups creates the list on first access.
    ''' </summary>
    Friend ReadOnly Property RibbonGroupCount As Integer
        Get
            Dim i_Result As Integer

            i_Result = 0
            If Not Me.o__RibbonGroups Is Nothing Then
                i_Result = Me.RibbonGroups.Count
            End If

            Return i_Result
        End Get
    End Property

    '        Finds the first ribbon button throughout all groups matching the URI, or optionally explicitely excluding a passed button
    '        <param name="s_URI">String containing a valid URI</param>
    '        <param name="m_TargetGroup">Optional MM ribbon group to restrict the search to</param>
    '        <param name="o_IgnoreButton">Optional ribbon button to exclude from the search (used during group moves)</param>
    '        <returns>Matching ribbon button or nothing if not found</returns>
    Public Function GetRibbonButtonByURI(ByVal s_URI As String, ByVal m_TargetGroup As Mindjet.MindManager.Interop.RibbonGroup, ByVal o_IgnoreButton As RibbonButton) As RibbonButton
        Dim o_Result As RibbonButton

        o_Result = Nothing
        If Me.HasRibbonGroups Then
            For Each o_RibbonGroup In Me.RibbonGroups
                ' Only groups that currently have a host group are searched. A Nothing
                ' m_TargetGroup searches all of them, and the first match across groups is
                ' returned.
                If o_RibbonGroup.HasMMGroup AndAlso ((m_TargetGroup Is Nothing) Or (m_TargetGroup Is o_RibbonGroup.MMGroup(False))) Then
                    o_Result = o_RibbonGroup.GetRibbonButtonByURI(s_URI, o_IgnoreButton)
                    If Not o_Result Is Nothing Then
                        Exit For
                    End If
                End If
            Next
        End If

        Return o_Result
    End Function

    '        Finds the first ribbon button throughout all groups matching the caption, or optionally explicitely excluding a passed button
    '        <param name="s_Caption">String containing the caption</param>
    '        <param name="m_TargetGroup">Optional MM ribbon group to restrict the search to</param>
    '        <param name="o_IgnoreButton">Optional ribbon button to exclude from the search (used during group moves)</param>
    '        <returns>Matching ribbon button or nothing if not found</returns>
    Public Function GetRibbonButtonByCaption(ByVal s_Caption As String, ByVal m_TargetGroup As Mindjet.MindManager.Interop.RibbonGroup, ByVal o_IgnoreButton As RibbonButton) As RibbonButton
        Dim o_Result As RibbonButton

        o_Result = Nothing
        If Me.HasRibbonGroups Then
            For Each o_RibbonGroup In Me.RibbonGroups
                If o_RibbonGroup.HasMMGroup AndAlso ((m_TargetGroup Is Nothing) Or (m_TargetGroup Is o_RibbonGroup.MMGroup(False))) Then
                    o_Result = o_RibbonGroup.GetRibbonButtonByCaption(s_Caption, o_IgnoreButton)
                    If Not o_Result Is Nothing Then
                        Exit For
                    End If
                End If
            Next
        End If

        Return o_Result
    End Function

    '        Finds out if a button with the Caption argument already exists in the ribbon
    '        <param name="s_Caption">String containing the caption</param>
    '        <param name="m_TargetGroup">Optional MM ribbon group to restrict the search to</param>
    '        <param name="o_IgnoreButton">Optional ribbon button to exclude from the search</param>
    '        <returns>True if exists</returns>
    Public Function HasRibbonButtonByCaption(ByVal s_Caption As String, ByVal m_TargetGroup As Mindjet.MindManager.Interop.RibbonGroup, ByVal o_IgnoreButton As RibbonButton) As Boolean
        Return Me.GetRibbonButtonByCaption(s_Caption, m_TargetGroup, o_IgnoreButton) IsNot Nothing
    End Function

#End Region '               Methods

#Region "   Fields"

    '        MindManager object mirroring this configuration element
    Private m__MMTabLocal As Mindjet.MindManager.Interop.ribbonTab = Nothing
    Private m__MMTabRemote As Mindjet.MindManager.Interop.ribbonTab = Nothing

    Private s__Before As String = String.Empty
    Private s__URIStatic As String = String.Empty
    Private s__URIDynamic As String = String.Empty
    Private o__RibbonGroups As System.Collections.Generic.List(Of RibbonGroup) = Nothing

#Region "    IDisposable Support"

    Private b_DisposedValue As Boolean       ' To detect redundant calls

    '   Protected Methods
    '        This code added by Visual Studio to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(b_Disposing As Boolean)
        If Not Me.b_DisposedValue Then
            If b_Disposing Then
                ' Groups are disposed and cleared before the tab is released. The setter then
                ' deletes a local tab only if it has no groups.
                If Not Me.o__RibbonGroups Is Nothing Then
                    For Each o_RibbonGroup In Me.o__RibbonGroups
                        o_RibbonGroup.Dispose()
                    Next
                    Me.o__RibbonGroups.Clear()
                    Me.o__RibbonGroups = Nothing
                End If
                If Me.HasMMTab Then
                    Me.MMTab(False) = Nothing
                End If

                Me.o__ThisApp = Nothing
            End If
        End If
        ' The disposed flag is set even when called with b_Disposing False.
        Me.b_DisposedValue = True
    End Sub

    '   Public Methods
    '        This code added by Visual Studio to correctly implement the disposable pattern.
    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region '               IDisposable Support

#End Region '               Fields

End Class
