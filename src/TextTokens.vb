' Keeps the named text tokens of one App and expands {name} placeholders in text from them. The
' constructor registers system tokens, with the host paths, versions and user details only for a
' base app; more come from XML through TokenAddFromXML or from config topics through Import, and
' both Export overloads write them back, system tokens only on request. StringResolve scans text
' for braces and passes each name to TokenResolve, which computes some values live, reads the
' dictionary, and otherwise asks the parent app's TextTokens. TokenSet, SetToken, ToggleToken and
' TokenReset change stored values and, after a successful change, make the apps in
' ThisApp.Apps.AllItems drop their cached arguments.
#Region "Imports"

Imports System.Xml
Imports Mindjet.MindManager.Interop

#End Region 'Imports

''' <summary>
''' Keys are names passed through Utilities.StringCleanTokenName, and every lookup here cleans the
''' caller's name the same way before searching. Each TextToken is still created with the name
''' exactly as it was given.
''' </summary>
Friend Class TextTokens
    Implements IDisposable

#Region "Declarations"
    ''' <summary>
    ''' Caps how many times one StringResolve call re-scans an inserted value that contains "{".
    ''' With 10, the eleventh such value is left in the text as inserted, and the counter starts
    ''' again from zero.
    ''' </summary>
    Friend Const N_TokenRedirects As Integer = 10

    ''' <summary>
    ''' The owning app. Its Caption is passed to every new TextToken and serves as the prefix for
    ''' the nonvolatile names that RemoveNVOrphans checks. Its ParentApp supplies inherited tokens.
    ''' </summary>
    Private o__ThisApp As App

    ''' <summary>
    ''' Created on first use through the Dictionary property. Count and Dispose read this field
    ''' directly, so they do not create it.
    ''' </summary>
    Private o__Dictionary As Dictionary(Of String, TextToken)

    ''' <summary>
    ''' Set by Dispose(Boolean) so that a second call does nothing.
    ''' </summary>
    Private b_DisposedValue As Boolean

#End Region 'Declarations

#Region "Constructors"

    ''' <summary>
    ''' With a Nothing app, no token is registered and the collection stays empty. TokenAdd needs
    ''' o__ThisApp for the caption, so it can only work once an app is set. Every token added here
    ''' passes True as the system-token flag, which keeps it out of exports and counts unless system
    ''' tokens are asked for.
    ''' </summary>
    Friend Sub New(ByVal o_App As App)
        MyBase.New()

        o__ThisApp = Nothing
        o__ThisApp = o_App
        If o__ThisApp IsNot Nothing Then
            ' Only the base app stores the host, path, version and user tokens. Other apps reach
            ' them through TokenResolve, which falls back to the parent app's collection for any
            ' name it does not hold.
            If o__ThisApp.IsBaseApp Then

                'Always write the following tokens
                Me.TokenAdd("crlf", "", "Carriage Return and Line Feed", vbCrLf, False, Commons.enumTokenEditFormat.tef_None, True)
                Me.TokenAdd("lf", "", "Line Feed", vbLf, False, Commons.enumTokenEditFormat.tef_None, True)
                ' Stored empty on purpose. TokenResolve replaces system.now with the current time
                ' each time it is resolved, so the stored value is never used.
                Me.TokenAdd("system.now", "", My.Resources.T_TokenTipNow, String.Empty, False, Commons.enumTokenEditFormat.tef_None, True)
                Me.TokenAdd("addin.name", "", My.Resources.T_TokenTipAddInName, My.Resources.T_BaseAppNameShort, False, Commons.enumTokenEditFormat.tef_None, True)
                Me.TokenAdd("addin.progid", "", My.Resources.T_TokenTipAddinProgID, "AppStudio.26", False, Commons.enumTokenEditFormat.tef_None, True)

                'Addin resources and assets folder
                Me.TokenAdd("addin.resources", "", My.Resources.T_TokenTipAddinResources, Utilities.StringDeassertFolderPath(Utilities.FolderBaseApp(TriState.UseDefault)), False, Commons.enumTokenEditFormat.tef_None, True)
                Me.TokenAdd("addin.assets", "", My.Resources.T_TokenTipAddinAssets, Utilities.StringDeassertFolderPath(Utilities.FolderInstallerAssets(TriState.UseDefault)), False, Commons.enumTokenEditFormat.tef_None, True)

                'Addin edition
                Me.TokenAdd("addin.edition", "", My.Resources.T_TokenTipAddInEdition, "WL", False, Commons.enumTokenEditFormat.tef_None, True)

                'Addin version
                Me.TokenAdd("addin.version", "", My.Resources.T_TokenTipAddInVersion, ConnectFunctions.AddInGetVersion("M.N"), False, Commons.enumTokenEditFormat.tef_None, True)

                'Path tokens
                Me.TokenAdd("mm.local", "", My.Resources.T_TokenTipLocal, Utilities.StringDeassertFolderPath(ConnectFunctions.m__MindManager.Path(MmDirectory.mmDirectoryLocal)), False, Commons.enumTokenEditFormat.tef_None, True)
                ' The value holds the wrapped mm.local and mm.lang.tla tokens, not a resolved
                ' path, so it is expanded only when text using it is resolved. For that reason
                ' mm.lang.tla, which is registered further down, only has to exist by the time of
                ' resolution.
                Me.TokenAdd("mm.library", "", My.Resources.T_TokenTipLibrary, String.Format("{0}\Library\{1}", Utilities.StringWrapToken("mm.local", False), Utilities.StringWrapToken("mm.lang.tla", False)), False, Commons.enumTokenEditFormat.tef_None, True)
                Me.TokenAdd("mm.version", "", My.Resources.T_TokenTipVersion, Utilities.MindManagerVersion, False, Commons.enumTokenEditFormat.tef_None, True)
                Me.TokenAdd("mm.major", "", My.Resources.T_TokenTipMajor, Utilities.MindManagerVersionMajor, False, Commons.enumTokenEditFormat.tef_None, True)
                Me.TokenAdd("mm.minor", "", My.Resources.T_TokenTipMinor, Utilities.MindManagerVersionMinor, False, Commons.enumTokenEditFormat.tef_None, True)
                Me.TokenAdd("mm.lang", "", My.Resources.T_TokenTipLanguage, Utilities.MindManagerLanguage, False, Commons.enumTokenEditFormat.tef_None, True)

                'Host version tokens
                Me.TokenAdd("host.major", "", My.Resources.T_TokenTipHostMajor, ConnectFunctions.AddInGetVersion("M"), False, Commons.enumTokenEditFormat.tef_None, True)
                Me.TokenAdd("host.minor", "", My.Resources.T_TokenTipHostMinor, ConnectFunctions.AddInGetVersion("N"), False, Commons.enumTokenEditFormat.tef_None, True)

                'Make this token writable
                Dictionary.Item("mm.lang").IsWritable = True

                'In case of an addin overriding the language detection routine
                Me.TokenAdd("mm.lang.tla", "", My.Resources.T_TokenTipLanguageTLA, Utilities.MindManagerLanguageTLA, False, Commons.enumTokenEditFormat.tef_None, True)

                'Make this token writable
                Dictionary("mm.lang.tla").IsWritable = True

                'Library subfolders
                Me.TokenAdd("mm.blanktemplates", "", My.Resources.T_TokenTipLibraryBlankTemplates, Utilities.StringDeassertFolderPath(ConnectFunctions.m__MindManager.Path(MmDirectory.mmDirectoryBlankTemplates)), False, Commons.enumTokenEditFormat.tef_None, True)
                Me.TokenAdd("mm.localtemplates", "", My.Resources.T_TokenTipLibraryLocalTemplates, Utilities.StringDeassertFolderPath(ConnectFunctions.m__MindManager.Path(MmDirectory.mmDirectoryLocalTemplates)), False, Commons.enumTokenEditFormat.tef_None, True)
                Me.TokenAdd("mm.macros", "", My.Resources.T_TokenTipLocalMacros, Utilities.StringDeassertFolderPath(ConnectFunctions.m__MindManager.Path(MmDirectory.mmDirectoryMacros)), False, Commons.enumTokenEditFormat.tef_None, True)

                Me.TokenAdd("mm.icons", "", My.Resources.T_TokenTipLibraryIcons, Utilities.StringDeassertFolderPath(ConnectFunctions.m__MindManager.Path(MmDirectory.mmDirectoryIcons)), False, Commons.enumTokenEditFormat.tef_None, True)
                Me.TokenAdd("mm.images", "", My.Resources.T_TokenTipLibraryImages, Utilities.StringDeassertFolderPath(ConnectFunctions.m__MindManager.Path(MmDirectory.mmDirectoryImages)), False, Commons.enumTokenEditFormat.tef_None, True)
                Me.TokenAdd("mm.markerlists", "", My.Resources.T_TokenTipLibraryMarkerLists, Utilities.StringDeassertFolderPath(ConnectFunctions.m__MindManager.Path(MmDirectory.mmDirectoryMapMarkerLists)), False, Commons.enumTokenEditFormat.tef_None, True)
                Me.TokenAdd("mm.shapes", "", My.Resources.T_TokenTipLibraryShapes, Utilities.StringDeassertFolderPath(ConnectFunctions.m__MindManager.Path(MmDirectory.mmDirectoryShapes)), False, Commons.enumTokenEditFormat.tef_None, True)
                Me.TokenAdd("mm.styles", "", My.Resources.T_TokenTipLibraryStyles, Utilities.StringDeassertFolderPath(ConnectFunctions.m__MindManager.Path(MmDirectory.mmDirectoryStyles)), False, Commons.enumTokenEditFormat.tef_None, True)
                Me.TokenAdd("mm.mapparts", "", My.Resources.T_TokenTipLibraryMapParts, Utilities.StringDeassertFolderPath(ConnectFunctions.m__MindManager.Path(MmDirectory.mmDirectoryMapParts)), False, Commons.enumTokenEditFormat.tef_None, True)
                Me.TokenAdd("mm.templates", "", My.Resources.T_TokenTipLibraryTemplates, Utilities.StringDeassertFolderPath(ConnectFunctions.m__MindManager.Path(MmDirectory.mmDirectoryTemplates)), False, Commons.enumTokenEditFormat.tef_None, True)

                Me.TokenAdd("my.maps", "", My.Resources.T_TokenTipMyMaps, Utilities.StringDeassertFolderPath(ConnectFunctions.m__MindManager.Path(MmDirectory.mmDirectoryMyMaps)), False, Commons.enumTokenEditFormat.tef_None, True)
                Me.TokenAdd("my.documents", "", My.Resources.T_TokenTipMyDocuments, Utilities.StringDeassertFolderPath(System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)), False, Commons.enumTokenEditFormat.tef_None, True)

                'Temp folder (MM Temp folder: DocumentsSettings)
                Me.TokenAdd("temp.path", "", My.Resources.T_TokenTipTempPath, Utilities.StringDeassertFolderPath(Commons.s__TempPath), False, Commons.enumTokenEditFormat.tef_None, True)

                'User tokens
                Me.TokenAdd("user.name", "", My.Resources.T_TokenTipUserName, Utilities.MindManagerUserName(False), False, Commons.enumTokenEditFormat.tef_None, True)
                Me.TokenAdd("user.email", "", My.Resources.T_TokenTipUserEmail, Utilities.MindManagerUserEmail(False), False, Commons.enumTokenEditFormat.tef_None, True)
                Me.TokenAdd("user.org", "", My.Resources.T_TokenTipUserOrg, Utilities.MindManagerUserOrg(False), False, Commons.enumTokenEditFormat.tef_None, True)

                'The session log token
                If Commons.o__SessionLog IsNot Nothing AndAlso Commons.o__SessionLog.IsActive Then
                    ' Registered only while a session log exists and is active. In any other case,
                    ' resolving addin.sessionlog goes on to the parent chain, or fails.
                    Me.TokenAdd("addin.sessionlog", "", My.Resources.T_TokenTipSessionLog, Commons.o__SessionLog.Filename, False, Commons.enumTokenEditFormat.tef_None, True)
                End If

                'Virtual paths
                Me.TokenAdd("mm.themes", "", My.Resources.T_TokenTipLibraryThemes, Utilities.StringDeassertFolderPath(ConnectFunctions.m__MindManager.Path(MmDirectory.mmDirectoryStyles)), False, Commons.enumTokenEditFormat.tef_None, True)
                Me.TokenAdd("my.templates", "", My.Resources.T_TokenTipMyTemplates, Utilities.StringDeassertFolderPath(ConnectFunctions.m__MindManager.Path(MmDirectory.mmDirectoryMyTemplates)), False, Commons.enumTokenEditFormat.tef_None, True)
                Me.TokenAdd("my.themes", "", My.Resources.T_TokenTipMyThemes, Utilities.StringDeassertFolderPath(ConnectFunctions.m__MindManager.Path(MmDirectory.mmDirectoryMyThemes)), False, Commons.enumTokenEditFormat.tef_None, True)

            End If

            'Define the link manager event token
            Me.TokenAdd("linkmanager.event", "", My.Resources.T_TokenTipLinkManager, "", False, Commons.enumTokenEditFormat.tef_None, True)
            ' Only tokens marked writable can be changed by TokenSet, SetToken and ToggleToken.
            ' Every other token registered here is read-only after construction.
            Me.Dictionary("linkmanager.event").IsWritable = True

            'Define the "MyApps" token
            Me.TokenAdd("my.apps", "", My.Resources.T_TokenTipMyApps, "", False, Commons.enumTokenEditFormat.tef_None, True)
            ' The stored value starts empty. TokenResolve fills it with the common apps folder the
            ' first time it is resolved, unless a value has already been set through TokenSet or
            ' SetToken.
            Me.Dictionary("my.apps").IsWritable = True

            ' Not writable, and stored empty. TokenResolve computes it once from
            ' Utilities.MMSettingsFolder and keeps the result in the default value.
            Me.TokenAdd("mm.settings", "", My.Resources.T_TokenTipMMSettings, "", False, Commons.enumTokenEditFormat.tef_None, True)

            'To configure the $this token
            Me.TokenAdd("this.app", "", "App name", "", False, Commons.enumTokenEditFormat.tef_None, True)
            ' The this.app values stay empty. TokenResolve reads them live from ThisApp, and these
            ' entries exist so that its ContainsKey checks pass. Because they are registered for
            ' every app, each app answers with its own details rather than its parent's.
            Me.TokenAdd("this.app.name", "", "App name", "", False, Commons.enumTokenEditFormat.tef_None, True)
            Me.TokenAdd("this.app.publisher", "", "App publisher", "", False, Commons.enumTokenEditFormat.tef_None, True)
            Me.TokenAdd("this.app.folder", "", "App folder", "", False, Commons.enumTokenEditFormat.tef_None, True)
            Me.TokenAdd("this.app.tip", "", "App tip", "", False, Commons.enumTokenEditFormat.tef_None, True)
            Me.TokenAdd("this.app.version", "", "App version info", "", False, Commons.enumTokenEditFormat.tef_None, True)
            Me.TokenAdd("this.app.date", "", "App build date", "", False, Commons.enumTokenEditFormat.tef_None, True)

        End If

    End Sub

#End Region 'Constructors

#Region "Properties"

    Friend ReadOnly Property ThisApp As App
        Get
            ThisApp = o__ThisApp
        End Get
    End Property

    ''' <summary>
    ''' Creates the dictionary on first access. After Dispose has cleared the field, the next access
    ''' builds a new empty dictionary.
    ''' </summary>
    Private ReadOnly Property Dictionary As Dictionary(Of String, TextToken)
        Get
            If o__Dictionary Is Nothing Then
                o__Dictionary = New Dictionary(Of String, TextToken)
            End If

            Return o__Dictionary
        End Get
    End Property

#End Region 'Properties

#Region "Methods"

#Region "Add, import and export"

    ''' <summary>
    ''' Reads one token element. The reader must be positioned on that element so its attributes can
    ''' be reached. Without a non-blank name and a value attribute, nothing is added. Every other
    ''' attribute is optional and keeps the default set above. The token is added as a non-system
    ''' token, and the reader is left on whichever attribute it read last.
    ''' </summary>
    Friend Sub TokenAddFromXML(ByRef o_XMLReader As XmlReader)
        Dim s_TokenName As String = String.Empty
        Dim s_TokenCaption As String = String.Empty
        Dim s_TokenTip As String = String.Empty
        Dim s_TokenValue As String = String.Empty
        Dim e_TokenEditFormat As Commons.enumTokenEditFormat = Commons.enumTokenEditFormat.tef_None
        Dim b_NonVolatile As Boolean = False
        Dim b_NonBrowsable As Boolean = False
        Dim s_Guid As String = String.Empty
        Dim n_DisplayLevel As Integer = 0
        Dim n_EnableLevel As Integer = 0

        'Must have a name value
        If o_XMLReader.MoveToAttribute("name") Then
            ' The name is trimmed, so a name of spaces alone counts as missing. The value, caption
            ' and tip keep their whitespace.
            s_TokenName = o_XMLReader.ReadContentAsString().Trim
            If Not String.IsNullOrEmpty(s_TokenName) Then

                'Better have a value...
                If o_XMLReader.MoveToAttribute("value") Then
                    ' An empty value attribute is still accepted. Only a missing one stops the
                    ' add.
                    s_TokenValue = o_XMLReader.ReadContentAsString()

                    If o_XMLReader.MoveToAttribute("caption") Then
                        s_TokenCaption = o_XMLReader.ReadContentAsString()
                    End If

                    If o_XMLReader.MoveToAttribute("tip") Then
                        s_TokenTip = o_XMLReader.ReadContentAsString()
                    End If

                    If o_XMLReader.MoveToAttribute("nonvolatile") Then
                        ' XmlReader.ReadContentAsBoolean and ReadContentAsInt raise an exception
                        ' for text that is not a valid xs:boolean or integer. This method does not
                        ' catch it, so the caller receives it.
                        b_NonVolatile = o_XMLReader.ReadContentAsBoolean()
                    End If

                    If o_XMLReader.MoveToAttribute("nonBrowsable") Then
                        b_NonBrowsable = o_XMLReader.ReadContentAsBoolean()
                    End If

                    If o_XMLReader.MoveToAttribute("editFormat") Then
                        e_TokenEditFormat = Commons.StringToTokenEditFormat(o_XMLReader.ReadContentAsString())
                    End If

                    If o_XMLReader.MoveToAttribute("guid") Then
                        s_Guid = o_XMLReader.ReadContentAsString()
                    End If

                    If o_XMLReader.MoveToAttribute("displayLevel") Then
                        ' Both levels pass through Utilities.IntegerToFeatureLevel, as they do in
                        ' Import. The XML Export writes the stored level back as plain integer
                        ' text.
                        n_DisplayLevel = Utilities.IntegerToFeatureLevel(o_XMLReader.ReadContentAsInt())
                    End If

                    If o_XMLReader.MoveToAttribute("enableLevel") Then
                        n_EnableLevel = Utilities.IntegerToFeatureLevel(o_XMLReader.ReadContentAsInt())
                    End If

                    ' Apps menu tokens are handed, with the value read from the XML, to
                    ' AppsMenuFunctions.GetAppsMenuTokenReg before the token is added.
                    If AppsMenuFunctions.TokenIsAppsMenuToken(s_TokenName) Then
                        AppsMenuFunctions.GetAppsMenuTokenReg(s_TokenName, s_TokenValue)
                    End If

                    'Add it
                    Me.TokenAdd(s_TokenName, s_TokenCaption, s_TokenTip, s_TokenValue, b_NonVolatile, e_TokenEditFormat, False, s_Guid, n_DisplayLevel, n_EnableLevel).NonBrowsable = b_NonBrowsable
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds a token for each text-token config topic found under m_ParentTopic that has a name. A
    ''' name already in the collection leaves the existing token unchanged and makes the result
    ''' False, while the rest are still imported. The result is True when nothing clashed, which
    ''' includes the case where no config topics were found.
    ''' </summary>
    Friend Function Import(ByVal m_ParentTopic As Topic) As Boolean
        Dim o_ConfigTopics As New List(Of Topic)
        Dim s_Name As String
        Dim s_Caption As String
        Dim e_EditFormat As Commons.enumTokenEditFormat
        Dim s_Value As String
        Dim b_NonVolatile As Boolean
        Dim b_NonBrowsable As Boolean = True
        Dim s_TokenTip As String = String.Empty

        Dim n_DisplayLevel As Integer = 0
        Dim n_EnableLevel As Integer = 0

        Import = True

        'Get every textToken configTopic from the parent topic
        If Utilities.TopicFindConfigElements(o_ConfigTopics, m_ParentTopic, Commons.EnumConfigElementType.cet_TextToken, "", True, False) Then
            ' The edit format and the two levels are reset for each topic, so a topic that lacks
            ' them does not inherit the values of the topic before it.
            For Each o_Topic As Topic In o_ConfigTopics
                'Get the name and other values
                s_Name = Utilities.TopicGetConfigPropertyAsString(o_Topic, "name")

                If Not String.IsNullOrEmpty(s_Name) Then
                    s_Caption = Utilities.TopicGetConfigPropertyAsString(o_Topic, "caption")
                    s_TokenTip = Utilities.TopicGetConfigPropertyAsString(o_Topic, "tip")
                    s_Value = Utilities.TopicGetConfigPropertyAsString(o_Topic, "value")

                    e_EditFormat = Commons.enumTokenEditFormat.tef_None
                    n_DisplayLevel = 0
                    n_EnableLevel = 0

                    If Utilities.TopicHasCustomProperty(o_Topic, "editFormat") Then
                        e_EditFormat = Commons.StringToTokenEditFormat(Utilities.TopicGetConfigPropertyAsString(o_Topic, "editFormat"))
                    End If

                    b_NonVolatile = Utilities.TopicGetPropertyValueAsBoolean(o_Topic, "nonvolatile", False)
                    ' A topic without nonBrowsable yields True, while a missing nonvolatile yields
                    ' False. TokenAddFromXML defaults nonBrowsable to False instead, so a missing
                    ' attribute gives different results depending on the source.
                    b_NonBrowsable = Utilities.TopicGetPropertyValueAsBoolean(o_Topic, "nonBrowsable", True)

                    If Utilities.TopicHasCustomProperty(o_Topic, "displayLevel") Then
                        n_DisplayLevel = Utilities.IntegerToFeatureLevel(Utilities.TopicGetPropertyValueAsInteger(o_Topic, "displayLevel", 0))
                    End If

                    If Utilities.TopicHasCustomProperty(o_Topic, "enableLevel") Then
                        n_EnableLevel = Utilities.IntegerToFeatureLevel(Utilities.TopicGetPropertyValueAsInteger(o_Topic, "enableLevel", 0))
                    End If

                    'When importing, don't add anything new...
                    If HasToken(s_Name) Then
                        ' The check uses only this app's dictionary. A name defined solely in a
                        ' parent app is still imported here.
                        Import = False
                    Else
                        ' The topic's Guid becomes the token's guid, and the topic Export passes
                        ' that guid again when it writes the token back.
                        Me.TokenAdd(s_Name, s_Caption, s_TokenTip, s_Value, b_NonVolatile, e_EditFormat, False, o_Topic.Guid, n_DisplayLevel, n_EnableLevel).NonBrowsable = b_NonBrowsable
                    End If
                End If
            Next
        End If

        o_ConfigTopics.Clear()
        o_ConfigTopics = Nothing

    End Function

    ''' <summary>
    ''' Writes each included token of this app into the config element topic that
    ''' Utilities.TopicGetConfigElementTopic returns for the token's guid and name under
    ''' m_ParentTopic. m_TargetTopic is overwritten on each pass, so the caller gets the topic of
    ''' the last token written, or its own value if none was written. Returns False after an
    ''' exception, and tokens already written stay written.
    ''' </summary>
    Friend Function Export(ByVal m_ParentTopic As Topic, ByRef m_TargetTopic As Topic, ByVal b_IncludeSystemTokens As Boolean, Optional ByVal b_Select As Boolean = False, Optional ByVal b_Expand As Boolean = False, Optional ByVal b_SelectNew As Boolean = False) As Boolean
        Dim b_Success As Boolean = True

        Try
            If Me.HasTokens Then
                For Each KeyValuePair As KeyValuePair(Of String, TextToken) In Me.Dictionary
                    ' A non-system token is always included; a system token only when
                    ' b_IncludeSystemTokens is set. Count uses the same rule.
                    If Not KeyValuePair.Value.IsSystemToken Or
                       (KeyValuePair.Value.IsSystemToken And b_IncludeSystemTokens) Then

                        m_TargetTopic = Utilities.TopicGetConfigElementTopic(m_ParentTopic, KeyValuePair.Value.Guid, KeyValuePair.Value.Name, Commons.EnumConfigElementType.cet_TextToken, b_SelectNew)

                        'b_Select can only be true for the first instance
                        If b_Select Then
                            ' The selection is queued on the admin action queue with the topic's
                            ' Guid rather than done at once. Clearing b_Select limits it to the
                            ' first token exported.
                            Commons.o__AdminActionQueue.Enqueue(Nothing, Nothing, Commons.EnumEventType.evt_None, Me.ThisApp, Commons.EnumActionTypes.act_AdminSelectTopic, "", {"", m_TargetTopic.Guid})
                            b_Select = False
                        End If

                        Utilities.TopicSetConfigPropertyAsString(m_TargetTopic, "name", KeyValuePair.Value.Name, False, False)
                        Utilities.TopicSetConfigPropertyAsString(m_TargetTopic, "caption", KeyValuePair.Value.Caption, False, False)
                        Utilities.TopicSetConfigPropertyAsString(m_TargetTopic, "tip", KeyValuePair.Value.Tip, False, False)
                        ' Only the default store is exported. A value that TokenSet or SetToken
                        ' put in the nonvolatile store of a nonvolatile token is not written here.
                        Utilities.TopicSetConfigPropertyAsString(m_TargetTopic, "value", KeyValuePair.Value.Value(Commons.enumTokenDataSource.tds_Default), False, False)

                        Utilities.TopicAssertCustomProperty(m_TargetTopic, "nonvolatile", KeyValuePair.Value.IsNonVolatile, False, False, True)
                        Utilities.TopicAssertCustomProperty(m_TargetTopic, "nonBrowsable", KeyValuePair.Value.NonBrowsable, False, False, True)
                        Utilities.TopicAssertCustomProperty(m_TargetTopic, "editFormat", Commons.TokenEditFormatToString(KeyValuePair.Value.EditFormat), False, False, True)
                        Utilities.TopicAssertCustomProperty(m_TargetTopic, "displayLevel", KeyValuePair.Value.DisplayLevel, False, False, True)
                        Utilities.TopicAssertCustomProperty(m_TargetTopic, "enableLevel", KeyValuePair.Value.EnableLevel, False, False, True)

                        Utilities.TopicUnblock(m_TargetTopic)

                        Utilities.TopicShowCustomProperties(m_TargetTopic, b_Expand)

                    End If
                Next
            End If
        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod().Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            b_Success = False
        End Try

        Return b_Success
    End Function

    ''' <summary>
    ''' Writes one textToken element for each included token, using the same attribute names that
    ''' TokenAddFromXML reads, so the output can be read back. The writer belongs to the caller: the
    ''' elements go into whatever element it has open, and it is neither flushed nor closed here.
    ''' After an exception the result is False, and any elements already written stay written.
    ''' </summary>
    Friend Function Export(ByVal o_XMLTextWriter As XmlTextWriter, ByVal b_IncludeSystemTokens As Boolean) As Boolean
        Export = False

        Try
            Dim o_Writer As XmlTextWriter
            o_Writer = o_XMLTextWriter
            For Each KeyValuePair As KeyValuePair(Of String, TextToken) In Me.Dictionary
                If Not KeyValuePair.Value.IsSystemToken Or
                   (KeyValuePair.Value.IsSystemToken And b_IncludeSystemTokens) Then

                    o_Writer.WriteStartElement("textToken")
                    o_Writer.WriteAttributeString("name", KeyValuePair.Value.Name)
                    o_Writer.WriteAttributeString("tip", KeyValuePair.Value.Tip)
                    o_Writer.WriteAttributeString("caption", KeyValuePair.Value.Caption)
                    o_Writer.WriteAttributeString("value", KeyValuePair.Value.Value(Commons.enumTokenDataSource.tds_Default))
                    o_Writer.WriteAttributeString("nonvolatile", Utilities.BooleanToXMLString(KeyValuePair.Value.IsNonVolatile))
                    o_Writer.WriteAttributeString("nonBrowsable", Utilities.BooleanToXMLString(KeyValuePair.Value.NonBrowsable))
                    o_Writer.WriteAttributeString("editFormat", Commons.TokenEditFormatToString(KeyValuePair.Value.EditFormat))
                    o_Writer.WriteAttributeString("displayLevel", KeyValuePair.Value.DisplayLevel.ToString)
                    o_Writer.WriteAttributeString("enableLevel", KeyValuePair.Value.EnableLevel.ToString)
                    ' The guid attribute is written only when the token has one. On import, a
                    ' missing guid leaves the token's guid as TextToken sets it.
                    If KeyValuePair.Value.HasGuid Then
                        o_Writer.WriteAttributeString("guid", KeyValuePair.Value.Guid)
                    End If
                    o_Writer.WriteEndElement()

                End If
            Next
            o_Writer = Nothing
            Export = True
        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod().Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            Export = False
        End Try

    End Function

    ''' <summary>
    ''' Returns the token stored under the cleaned name. On a duplicate, the existing token comes
    ''' back and every other argument is ignored. A caller that sets a property on the result, as
    ''' TokenAddFromXML and Import do with NonBrowsable, therefore changes the existing token.
    ''' </summary>
    Friend Function TokenAdd(ByVal s_Name As String, ByVal s_Caption As String, ByVal s_Tip As String, ByVal s_Value As String, ByVal b_NonVolatile As Boolean, ByVal e_Format As Commons.enumTokenEditFormat, Optional ByVal b_IsSystemToken As Boolean = False, Optional ByVal s_Guid As String = "", Optional ByVal i_DisplayLevel As Integer = 0, Optional ByVal i_EnableLevel As Integer = 0) As TextToken
        Dim s_CleanName As String

        s_CleanName = Utilities.StringCleanTokenName(s_Name)

        TokenAdd = Nothing

        If Me.Dictionary.ContainsKey(s_CleanName) Then
            TokenAdd = Me.Dictionary(s_CleanName)
        Else
            ' The raw name is stored in the token, and the cleaned name only as the key.
            ' o__ThisApp must be set here, because its Caption is read for every new token.
            TokenAdd = New TextToken(o__ThisApp.Caption, s_Name, s_Caption, s_Tip, s_Value, b_NonVolatile, e_Format, b_IsSystemToken, i_DisplayLevel, i_EnableLevel)
            Me.Dictionary.Add(s_CleanName, TokenAdd)
            ' An empty s_Guid leaves the guid as the TextToken constructor set it.
            If Not String.IsNullOrEmpty(s_Guid) Then
                Me.Dictionary(s_CleanName).Guid = s_Guid
            End If
        End If

    End Function

#End Region 'Add, import and export

#Region "Token methods"

    ''' <summary>
    ''' Does nothing when the name is unknown or the token is read-only, and gives no sign of
    ''' either. SetToken does the same work and also returns whether a value was written.
    ''' </summary>
    Friend Sub TokenSet(ByVal s_Name As String, ByVal s_Value As String)
        Dim s_CleanName As String

        s_CleanName = Utilities.StringCleanTokenName(s_Name)

        If Me.Dictionary.ContainsKey(s_CleanName) Then
            If Me.Dictionary(s_CleanName).IsWritable Then
                ' Nonvolatile tokens take the new value in their nonvolatile store, and TokenReset
                ' acts only on such tokens. Every other token has its default value replaced.
                If Me.Dictionary(s_CleanName).IsNonVolatile Then
                    Me.Dictionary(s_CleanName).Value(Commons.enumTokenDataSource.tds_NonVolatile) = s_Value
                Else
                    Me.Dictionary(s_CleanName).Value(Commons.enumTokenDataSource.tds_Default) = s_Value
                End If
                ' Runs only after a value has been written.
                Call Me.ResetCachedArgs()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Fills the ByRef arguments from this app's token and returns True. For an unknown name it
    ''' returns False and leaves the arguments as the caller passed them. Parent apps are not
    ''' searched.
    ''' </summary>
    Friend Function GetTokenDetails(ByVal s_Name As String, ByRef s_Caption As String, ByRef s_Tip As String, ByRef b_IsNonvolatile As Boolean, ByRef s_DefaultValue As String, ByRef s_EditFormat As String) As Boolean
        Dim s_CleanName As String

        s_CleanName = Utilities.StringCleanTokenName(s_Name)

        GetTokenDetails = False

        If Me.Dictionary.ContainsKey(s_CleanName) Then
            With Me.Dictionary(s_CleanName)
                s_Caption = .Caption
                s_Tip = .Tip
                b_IsNonvolatile = .IsNonVolatile
                ' The default value is returned, not the nonvolatile one that TokenSet may have
                ' stored.
                s_DefaultValue = .Value(Commons.enumTokenDataSource.tds_Default)
                s_EditFormat = Commons.TokenEditFormatToString(.EditFormat)
            End With
            GetTokenDetails = True
        End If

    End Function

    ''' <summary>
    ''' Returns True only when the token exists and is nonvolatile. A volatile or unknown token is
    ''' left alone and gives False.
    ''' </summary>
    Friend Function TokenReset(ByVal s_Name As String) As Boolean
        Dim s_CleanName As String

        s_CleanName = Utilities.StringCleanTokenName(s_Name)

        TokenReset = False

        If Me.Dictionary.ContainsKey(s_CleanName) Then
            If Me.Dictionary(s_CleanName).IsNonVolatile Then
                Me.Dictionary(s_CleanName).Reset()
                Call Me.ResetCachedArgs()
                TokenReset = True
            End If
        End If

    End Function

    ''' <summary>
    ''' Nonvolatile names in the settings take the form "caption:name"; for example "MyApp:foo"
    ''' belongs to the app whose Caption is "MyApp", and its token is "foo". An entry of this app
    ''' whose token no longer exists has its name and value removed, and the settings are saved once
    ''' at the end. Errors are shown, not raised.
    ''' </summary>
    Friend Sub RemoveNVOrphans()
        Dim a_NVTokenNames As String()
        Dim a_Names As String() = New String() {""}

        ' The names are taken from Utilities.NVTokenNames before the loop starts. Each matching
        ' entry is then located again in My.Settings.NVTokenNames by its text.
        a_NVTokenNames = Utilities.NVTokenNames()

        Try
            Dim DidSomething As Boolean = False
            Dim s_TokenName As String
            Dim n_Index As Integer

            For Each s_TokenName In a_NVTokenNames
                ' An entry without ":" has an upper bound of zero and is skipped. With more than
                ' one colon, only the part between the first two is compared.
                a_Names = s_TokenName.Split(":"c)
                If UBound(a_Names) > 0 Then
                    'If this belongs to this app and the token has been deleted, remove
                    If a_Names(0) = Me.ThisApp.Caption Then
                        If Not Me.HasToken(a_Names(1)) Then
                            n_Index = My.Settings.NVTokenNames.IndexOf(s_TokenName)

                            ' Names and values are parallel lists, so the same index is removed
                            ' from both to keep later pairs aligned.
                            My.Settings.NVTokenNames.RemoveAt(n_Index)
                            My.Settings.NVTokenValues.RemoveAt(n_Index)
                            DidSomething = True
                        End If
                    End If
                End If
            Next

            If DidSomething Then
                My.Settings.Save()
            End If

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod().Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
        End Try

    End Sub

    ''' <summary>
    ''' A changed value reaches the actions that cached it: those of this app and of the apps under it,
    ''' which read its tokens too (every app, for a base app token).
    ''' </summary>
    Private Sub ResetCachedArgs()
        For Each o_App As App In Me.ThisApp.Apps.AllItems
            o_App.ResetCachedArgs()
        Next
    End Sub

#End Region 'Token methods

#Region "Boolean token methods"

    ''' <summary>
    ''' Flips a writable token between the true and false strings of Utilities.BoolToStringValue and
    ''' stores the result as SetToken does. Returns False, and changes nothing, for an unknown or
    ''' read-only name.
    ''' </summary>
    Friend Function ToggleToken(ByVal s_Name As String) As Boolean
        Dim s_CleanName As String
        Dim s_Value As String

        s_CleanName = Utilities.StringCleanTokenName(s_Name)
        ToggleToken = False

        If Me.Dictionary.ContainsKey(s_CleanName) Then
            If Me.Dictionary(s_CleanName).IsWritable Then
                ' The current value is read with tds_Both, as TokenResolve reads it, but the new
                ' value is written to only one store.
                s_Value = Me.Dictionary(s_CleanName).Value(Commons.enumTokenDataSource.tds_Both)

                ' A value that Utilities.StringValueToBool reads as true becomes the false string.
                ' Any other value, including an empty one, becomes the true string.
                If Utilities.StringValueToBool(s_Value) Then
                    s_Value = Utilities.BoolToStringValue(False)
                Else
                    s_Value = Utilities.BoolToStringValue(True)
                End If

                If Me.Dictionary(s_CleanName).IsNonVolatile Then
                    Me.Dictionary(s_CleanName).Value(Commons.enumTokenDataSource.tds_NonVolatile) = s_Value
                Else
                    Me.Dictionary(s_CleanName).Value(Commons.enumTokenDataSource.tds_Default) = s_Value
                End If
                Call Me.ResetCachedArgs()

                ToggleToken = True
            End If
        End If

    End Function

    ''' <summary>
    ''' Same path as TokenSet, with a result: True only when the token exists and is writable.
    ''' </summary>
    Friend Function SetToken(ByVal s_Name As String, ByVal s_Value As String) As Boolean
        Dim s_CleanName As String

        s_CleanName = Utilities.StringCleanTokenName(s_Name)

        SetToken = False

        If Me.Dictionary.ContainsKey(s_CleanName) Then
            If Me.Dictionary(s_CleanName).IsWritable Then
                If Me.Dictionary(s_CleanName).IsNonVolatile Then
                    Me.Dictionary(s_CleanName).Value(Commons.enumTokenDataSource.tds_NonVolatile) = s_Value
                Else
                    Me.Dictionary(s_CleanName).Value(Commons.enumTokenDataSource.tds_Default) = s_Value
                End If
                Call Me.ResetCachedArgs()

                SetToken = True
            End If
        End If

    End Function

#End Region 'Boolean token methods

#Region "Token resolution"

    Friend Function StringResolveThis(ByVal s_Text As String, Optional ByVal b_DefaultToEmpty As Boolean = False, Optional ByVal b_ToRTF As Boolean = False) As String
        ' s_Text is a ByVal parameter, so StringResolve changes only this local copy. The caller's
        ' string is left as it was, and the expanded copy is returned.
        StringResolve(s_Text, b_DefaultToEmpty, b_ToRTF)
        StringResolveThis = s_Text
    End Function

    ''' <summary>
    ''' Expands every {name} in s_Text in place. The token name is the text between the first "{"
    ''' and the next "}", so any inner "{" becomes part of that name. Unresolved tokens stay in the
    ''' text as written (empty with b_DefaultToEmpty), and an opening brace with no closing one leaves the rest of the text
    ''' unchanged. Environment variables are expanded only after all tokens.
    ''' </summary>
    Friend Sub StringResolve(ByRef s_Text As String, Optional ByVal b_DefaultToEmpty As Boolean = False, Optional ByVal b_ToRTF As Boolean = False)
        ' n_ScanState is 0 while searching for "{" and 1 while collecting a name up to the next
        ' "}". n_TokenStart holds the index of that "{", and the replacement starts there.
        Dim n_Index As Integer = 0
        Dim s_Char As String
        Dim s_Token As String
        Dim n_ScanState As Integer = 0
        Dim n_TokenStart As Integer
        Dim s_TokenName As String = String.Empty

        ' Counts re-scans across the whole call, not per token. It returns to zero only after the
        ' cap has been passed.
        Dim n_RedirectCount As Integer = 0

        'This should be robust enough to handle tokens containing
        'curly braces, e.g. {{mytoken}} within a token

        While n_Index < s_Text.Length
            s_Char = s_Text.Substring(n_Index, 1)
            Select Case n_ScanState
                Case 0
                    'No token start, looking for an open brace
                    If s_Char = "{" Then
                        'Found the start of a token
                        n_TokenStart = n_Index
                        n_ScanState = 1

                        s_TokenName = String.Empty
                    End If
                    n_Index += 1
                Case 1
                    'Now seeking close brace
                    If s_Char = "}" Then
                        'Found the end of the token
                        s_Token = Utilities.StringCleanKeyword(s_TokenName)

                        ' An unknown token is inserted too where b_DefaultToEmpty has made it empty.
                        If Me.TokenResolve(s_Token, b_DefaultToEmpty, b_ToRTF) OrElse b_DefaultToEmpty Then

                            ' Worked case: s_Text "{x}" with x = "1". At "}", n_Index is 2, which
                            ' equals Length - 1, so s_Text becomes "1" and n_Index becomes 1,
                            ' ending the scan unless the value has "{" and a re-scan is needed.
                            If n_Index = s_Text.Length - 1 Then
                                'This is the last character of the string
                                s_Text = s_Text.Substring(0, n_TokenStart) & s_Token
                                n_Index = s_Text.Length
                            Else
                                ' Worked case: s_Text "a{x}b" with x = "1". At the "}" n_Index is
                                ' 3 and n_TokenStart is 1, so s_Text becomes "a" & "1" & "b" =
                                ' "a1b". n_Index becomes 2, so the scan goes on at "b" and does
                                ' not re-read the inserted value.
                                s_Text = s_Text.Substring(0, n_TokenStart) & s_Token & s_Text.Substring(n_Index + 1, s_Text.Length - (n_Index + 1))
                                n_Index = n_TokenStart + s_Token.Length
                            End If

                            If s_Token.Contains("{") Then
                                'The new token needs to be checked for tokens
                                n_RedirectCount += 1
                                ' Moving back to n_TokenStart makes the loop scan the inserted
                                ' value again, so the tokens inside it are expanded in place.
                                If n_RedirectCount <= N_TokenRedirects Then
                                    'This will check back from the start of the token, so
                                    'ruinous recursion is possible if this goes on enough:
                                    '{mytoken} = {{mytoken}} produces an endless loop
                                    '{url1}="{url2}" and {url2}="{http://www.{url1}.com}"
                                    'produces a loop after N_TokenRedirects iterations
                                    n_Index = n_TokenStart
                                Else
                                    ' Past the cap, the index stays after the inserted text, so
                                    ' that text remains unexpanded and scanning continues with the
                                    ' rest of s_Text.
                                    n_RedirectCount = 0
                                End If
                            End If

                        End If
                        ' After an unresolved token, n_Index still points at its "}". State 0
                        ' steps past that brace, so "{name}" stays in the text unchanged.
                        n_ScanState = 0
                    Else
                        ' Inside a token, every character up to the next "}" is collected, inner
                        ' "{" included. The name is cleaned only when the "}" is found.
                        s_TokenName &= s_Char
                        n_Index += 1
                    End If
            End Select
        End While

        'Also expand any environment variables
        s_Text = System.Environment.ExpandEnvironmentVariables(s_Text)

    End Sub

    ''' <summary>
    ''' s_Value comes in as a token name, wrapped or not, and goes out as its value. The result is
    ''' True when this app or an ancestor resolved it. Some names are computed: system.now is the
    ''' current time, and this.app.* come from ThisApp. my.apps and mm.settings are filled once and
    ''' then stored. Every other name goes through the localiser, then the apps menu intercept, then
    ''' the dictionary.
    ''' </summary>
    Friend Function TokenResolve(ByRef s_Value As String, ByVal b_DefaultToEmpty As Boolean, ByVal b_ToRTF As Boolean) As Boolean
        Dim s_TokenName As String

        s_TokenName = Utilities.StringCleanTokenName(s_Value)

        TokenResolve = False
        Try
            If Not String.IsNullOrEmpty(s_TokenName) Then
                Select Case s_TokenName
                    ' The Case values are cleaned the same way as the incoming name, so they match
                    ' the dictionary keys whatever the cleaning changes.
                    Case Utilities.StringCleanTokenName("my.apps")
                        If Me.Dictionary.ContainsKey(s_TokenName) Then
                            s_Value = Me.Dictionary(s_TokenName).Value(Commons.enumTokenDataSource.tds_Default)
                            If String.IsNullOrEmpty(s_Value) Then
                                s_Value = Commons.o__CommonAppInfos.AppsFolder
                                Commons.o__CommonAppInfos.AssertAppsFolder()

                                ' The computed folder is stored, so later resolutions read it back
                                ' and AssertAppsFolder runs only on the first empty read.
                                Me.Dictionary(s_TokenName).Value(Commons.enumTokenDataSource.tds_Default) = s_Value
                            End If

                            TokenResolve = True
                        End If

                    Case Utilities.StringCleanTokenName("mm.settings")
                        If Me.Dictionary.ContainsKey(s_TokenName) Then
                            s_Value = Me.Dictionary(s_TokenName).Value(Commons.enumTokenDataSource.tds_Default)
                            If String.IsNullOrEmpty(s_Value) Then
                                s_Value = Utilities.MMSettingsFolder()

                                Me.Dictionary(s_TokenName).Value(Commons.enumTokenDataSource.tds_Default) = s_Value
                            End If

                            TokenResolve = True
                        End If

                    ' Every special case first checks that the key is in this app's dictionary.
                    ' system.now is registered only in the base app, so in other apps it is
                    ' answered through the parent chain.
                    Case Utilities.StringCleanTokenName("system.now")
                        If Me.Dictionary.ContainsKey(s_TokenName) Then
                            s_Value = Now.ToString
                            TokenResolve = True
                        End If

                    Case Utilities.StringCleanTokenName("this.app"),
                         Utilities.StringCleanTokenName("this.app.name")
                        If Me.Dictionary.ContainsKey(s_TokenName) Then
                            s_Value = Me.ThisApp.Caption
                            TokenResolve = True
                        End If

                    Case Utilities.StringCleanTokenName("this.app.publisher")
                        If Me.Dictionary.ContainsKey(s_TokenName) Then
                            s_Value = Me.ThisApp.Publisher
                            TokenResolve = True
                        End If

                    Case Utilities.StringCleanTokenName("this.app.folder")
                        If Me.Dictionary.ContainsKey(s_TokenName) Then
                            s_Value = Me.ThisApp.Folder
                            TokenResolve = True
                        End If

                    Case Utilities.StringCleanTokenName("this.app.tip")
                        If Me.Dictionary.ContainsKey(s_TokenName) Then
                            s_Value = Me.ThisApp.Tip
                            TokenResolve = True
                        End If

                    Case Utilities.StringCleanTokenName("this.app.version")
                        If Me.Dictionary.ContainsKey(s_TokenName) Then
                            s_Value = Me.ThisApp.VersionRaw
                            TokenResolve = True
                        End If

                    Case Utilities.StringCleanTokenName("this.app.date")
                        If Me.Dictionary.ContainsKey(s_TokenName) Then
                            ' The "g" format gives the short date and short time of the current
                            ' culture.
                            s_Value = Me.ThisApp.BuildDate.ToString("g")
                            TokenResolve = True
                        End If

                    Case Else
                        'Resolve the token name through the localiser
                        ThisApp.Localiser.ResolveTokenName(s_TokenName)

                        'First check that this token is a valid apps menu token
                        If AppsMenuFunctions.AppsMenuTokenIntercept(s_TokenName, s_Value) Then
                            ' The apps menu intercept takes precedence over a dictionary entry
                            ' with the same name.
                            TokenResolve = True

                        ElseIf Me.Dictionary.ContainsKey(s_TokenName) Then
                            ' The stored value goes through the localiser and environment-variable
                            ' expansion before it is returned. Braces inside it are left for
                            ' StringResolve to re-scan.
                            s_Value = Me.Dictionary(s_TokenName).Value(Commons.enumTokenDataSource.tds_Both)
                            ThisApp.Localiser.ResolveValue(s_Value, TriState.UseDefault)

                            'Also expand any environment variables
                            s_Value = System.Environment.ExpandEnvironmentVariables(s_Value)

                            TokenResolve = True
                        End If

                End Select
            End If

            ' The parent call applies b_DefaultToEmpty in its own pass; b_ToRTF is applied once, below.
            If Not TokenResolve AndAlso Me.ThisApp IsNot Nothing AndAlso Me.ThisApp.HasParentApp Then
                ' The parent answers from its own dictionary and special cases, and asks its own
                ' parent in turn, so the search climbs the chain of apps until one resolves the
                ' name or the chain ends.
                TokenResolve = ThisApp.ParentApp.TextTokens.TokenResolve(s_Value, b_DefaultToEmpty, False)
            End If

            ' Only b_DefaultToEmpty clears an unresolved value. RTF conversion is applied only to
            ' a resolved one.
            If Not TokenResolve Then
                If b_DefaultToEmpty Then
                    s_Value = String.Empty
                End If
            Else
                If b_ToRTF Then
                    s_Value = Utilities.StringToRTF(s_Value)
                End If
            End If
        Catch ex As Exception
            ' An exception is shown along with the token name, and the function returns whatever
            ' result it had reached by then.
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod().Name, String.Format("Token: ""{0}""", s_TokenName), ex, InfoForm.EnumInfoFormType.ift_Error, True)
        End Try

    End Function

    ''' <summary>
    ''' Resolves one bare name with b_DefaultToEmpty set, so an unknown name gives an empty string.
    ''' </summary>
    Friend Function TokenResolveThis(ByVal s_TokenName As String, Optional ByVal b_ToRTF As Boolean = False) As String
        TokenResolveThis = String.Empty

        ' The name is trimmed and wrapped as Utilities.StringWrapToken does before being passed to
        ' TokenResolve, which cleans it into a key.
        s_TokenName = Utilities.StringWrapToken(s_TokenName.Trim, False)

        If TokenResolve(s_TokenName, True, b_ToRTF) Then
            TokenResolveThis = s_TokenName
        End If

    End Function

#End Region 'Token resolution

#Region "Utilities"

    ''' <summary>
    ''' Appends this app's tokens to a list the caller must supply, and then, when asked, those of
    ''' each ancestor. A child's tokens therefore come before its parent's. A token is skipped when
    ''' List.Contains finds it already present.
    ''' </summary>
    Friend Sub GetTokenList(ByRef o_TokenList As List(Of TextToken), ByVal b_IncludeInherited As Boolean)
        For Each KeyValuePair As KeyValuePair(Of String, TextToken) In Me.Dictionary
            If Not o_TokenList.Contains(KeyValuePair.Value) Then
                o_TokenList.Add(KeyValuePair.Value)
            End If
        Next

        If b_IncludeInherited And Me.ThisApp.HasParentApp Then
            Me.ThisApp.ParentApp.TextTokens.GetTokenList(o_TokenList, b_IncludeInherited)
        End If

    End Sub

#End Region 'Utilities

#End Region 'Methods

#Region "Properties"

    ''' <summary>
    ''' As the default property, it lets code index the collection with a Boolean to count tokens.
    ''' Included tokens follow the same rule as the exports. Before any token exists, it returns 0
    ''' without creating the dictionary.
    ''' </summary>
    Friend Default ReadOnly Property Count(ByVal b_IncludeSystemTokens As Boolean) As Integer
        Get
            Count = 0
            If o__Dictionary IsNot Nothing Then
                For Each KeyValuePair As KeyValuePair(Of String, TextToken) In o__Dictionary
                    If Not KeyValuePair.Value.IsSystemToken Or
                       (KeyValuePair.Value.IsSystemToken And b_IncludeSystemTokens) Then

                        Count += 1

                    End If
                Next
            End If

        End Get
    End Property

    ''' <summary>
    ''' System tokens are counted too, so every app constructed with an App has at least the tokens
    ''' that the constructor registers for all apps.
    ''' </summary>
    Friend ReadOnly Property HasTokens As Boolean
        Get
            HasTokens = Me.Count(True) > 0
        End Get
    End Property

    ''' <summary>
    ''' Searches only this app's dictionary. A name inherited from a parent app, which TokenResolve
    ''' would still find, gives False here.
    ''' </summary>
    Friend Function HasToken(ByVal s_Name As String) As Boolean
        Dim s_CleanName As String

        s_CleanName = Utilities.StringCleanTokenName(s_Name)

        HasToken = Me.Dictionary.ContainsKey(s_CleanName)
    End Function

#End Region 'Properties

#Region "IDisposable implementation"

    ''' <summary>
    ''' Clears and drops the dictionary and the app reference only when b_Disposing is set. The flag
    ''' is set either way, so later calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal b_Disposing As Boolean)
        If Not b_DisposedValue Then
            If b_Disposing Then
                If o__Dictionary IsNot Nothing Then
                    o__Dictionary.Clear()
                    o__Dictionary = Nothing
                End If

                o__ThisApp = Nothing
            End If
        End If
        b_DisposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region 'Dispose

End Class 'TextTokens
