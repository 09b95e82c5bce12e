''' <summary>
''' Gathers the add-in's shared vocabulary and process-wide state: string constants for XML names,
''' conditions, text tokens, events and actions, the enums they map to, and module-level objects
''' that the rest of the add-in reads directly. CommonsLoad creates those objects in a set order. It
''' then retries the base-app reload until the reload succeeds with an Options button or the user
''' cancels the Options dialog, and on success calls DocumentOpenEvent for the active document.
''' CommonsDispose releases the objects again. Converter functions translate between strings and
''' enums, passing both sides through Utilities.StringCleanKeyword, and two registry helpers count
''' and delete command subkeys under the current user's Commands key.
''' </summary>
Friend Module Commons

    'UI manager app constants
    Friend Const T_BaseAppFLA As String = "M126"
    Friend Const T_M126_ProgID As String = "AppStudio.Connect"
    Friend Const T_BaseURI As String = "https://www.quavevikconsulting.com"

    ''' <summary>
    ''' Composite format for the per-user Commands key, filled the same way by both registry helpers
    ''' at the end of this module: {0} receives Utilities.MindManagerVersionMajor and {1} a
    ''' connection ProgID. With major version N and ProgID P it gives
    ''' SOFTWARE\Mindjet\MindManager\N\User Interface\Custom\P\Commands, which those helpers open
    ''' under HKEY_CURRENT_USER.
    ''' </summary>
    Friend Const T_CommandsRegKey As String = "SOFTWARE\Mindjet\MindManager\{0}\User Interface\Custom\{1}\Commands"

    'XML schema constants
    Friend Const T_XML_Element_application As String = "extendedUI"
    Friend Const T_XML_Element_textToken As String = "textToken"
    Friend Const T_XML_Element_ribbonTab As String = "ribbonTab"
    Friend Const T_XML_Element_ribbonGroup As String = "ribbonGroup"
    Friend Const T_XML_Element_ribbonButton As String = "ribbonButton"
    Friend Const T_XML_Element_menuButton As String = "menuButton"
    Friend Const T_XML_Element_appEvent As String = "appEvent"
    Friend Const T_XML_Element_appInstallNode As String = "App installer"
    Friend Const T_XML_Element_folderInstallNode As String = "Folder installer"
    Friend Const T_XML_Element_fileInstallNode As String = "File installer"
    Friend Const T_XML_Element_fileUninstallNode As String = "File uninstaller"
    Friend Const T_XML_Element_updated As String = "updated"

    ''' <summary>
    ''' XML names are case-sensitive, so these attribute strings must be copied exactly when adding
    ''' readers or writers. Note that single-word and compound names are not spelled alike:
    ''' nonvolatile is all lower-case, FLA is all upper-case, and the rest are camel case such as
    ''' pubEmail or minMMVersion.
    ''' </summary>
    Friend Const T_XML_Attribute_Hash As String = "hash"
    Friend Const T_XML_Attribute_PubEmail As String = "pubEmail"
    Friend Const T_XML_Attribute_PubLevel As String = "pubLevel"
    Friend Const T_XML_Attribute_Publisher As String = "publisher"
    Friend Const T_XML_Attribute_RefHash As String = "refHash"
    Friend Const T_XML_Attribute_ProductCode As String = "productCode"
    Friend Const T_XML_Attribute_Version As String = "version"
    Friend Const T_XML_Attribute_Date As String = "date"
    Friend Const T_XML_Attribute_MinMMVersion As String = "minMMVersion"
    Friend Const T_XML_Attribute_MaxMMVersion As String = "maxMMVersion"
    Friend Const T_XML_Attribute_URI As String = "uri"
    Friend Const T_XML_Attribute_Menu As String = "menu"
    Friend Const T_XML_Attribute_Before As String = "before"
    Friend Const T_XML_Attribute_Caption As String = "caption"
    Friend Const T_XML_Attribute_Shortcut As String = "shortcut"
    Friend Const T_XML_Attribute_UndoCaption As String = "undoCaption"
    Friend Const T_XML_Attribute_IsUndoable As String = "isUndoable"
    Friend Const T_XML_Attribute_IsDefault As String = "isDefault"
    Friend Const T_XML_Attribute_Tip As String = "tip"
    Friend Const T_XML_Attribute_Image As String = "image"
    Friend Const T_XML_Attribute_Enabled As String = "enabled"
    Friend Const T_XML_Attribute_Displayed As String = "displayed"
    Friend Const T_XML_Attribute_Checked As String = "checked"
    Friend Const T_XML_Attribute_EnableLevel As String = "enableLevel"
    Friend Const T_XML_Attribute_DisplayLevel As String = "displayLevel"
    Friend Const T_XML_Attribute_Action As String = "action"
    Friend Const T_XML_Attribute_Name As String = "name"
    Friend Const T_XML_Attribute_Value As String = "value"
    Friend Const T_XML_Attribute_NonVolatile As String = "nonvolatile"
    Friend Const T_XML_Attribute_EditFormat As String = "editFormat"
    Friend Const T_XML_Attribute_NonBrowsable As String = "nonBrowsable"
    Friend Const T_XML_Attribute_From As String = "from"
    Friend Const T_XML_Attribute_To As String = "to"
    Friend Const T_XML_Attribute_Overwrite As String = "overwrite"
    Friend Const T_XML_Attribute_Guid As String = "guid"
    Friend Const T_XML_Attribute_EventType As String = "eventType"
    Friend Const T_XML_Attribute_FLA As String = "FLA"
    Friend Const T_XML_Attribute_DisabledOnInstall As String = "disabledOnInstall"
    Friend Const T_XML_Attribute_Location As String = "location"
    Friend Const T_XML_Attribute_CanUninstall As String = "canUninstall"
    Friend Const T_XML_Attribute_RunPreInstall As String = "runPreInstall"
    Friend Const T_XML_Attribute_RunPostInstall As String = "runPostInstall"
    Friend Const T_XML_Attribute_RunPreUninstall As String = "runPreUninstall"
    Friend Const T_XML_Attribute_RunAtUninstall As String = "runAtUninstall"
    Friend Const T_XML_Attribute_UpdateExisting As String = "updateExisting"
    Friend Const T_XML_Attribute_ReadOnly As String = "readOnly"
    Friend Const T_XML_Attribute_ID As String = "id"
    '- legacy XML schema
    Friend Const T_XML_Attribute_ReadSchema As String = "readSchema"
    Friend Const T_XML_Attribute_WriteSchema As String = "writeSchema"

    'Properties
    Friend Const T_XML_Attribute_Newestfile As String = "newestFile"
    Friend Const T_XML_Attribute_LastInstall As String = "lastInstall"

    ''' Condition constants
    ' - UI Conditions
    Friend Const T_ConditionAlways As String = "Always"
    ''' <summary>
    ''' Each condition string has a member of EnumConditionMode with a similar name, but the
    ''' spellings differ in places: TopicNotes sits beside con_TopicNotes while its constant is
    ''' T_ConditionNotes, and HasReadWriteApps and IsReadWriteApp sit beside con_ReadWriteApps and
    ''' con_ReadWriteApp. When renaming one, search for both spellings.
    ''' </summary>
    Friend Const T_ConditionNever As String = "Never"
    Friend Const T_ConditionMacrosEnabled As String = "MacrosEnabled"
    Friend Const T_ConditionMap As String = "Map"
    Friend Const T_ConditionMapNoSelection As String = "MapNoSelection"
    Friend Const T_ConditionSavedMap As String = "SavedMap"
    Friend Const T_ConditionTopic As String = "Topic"
    Friend Const T_ConditionCentralTopic As String = "CentralTopic"
    Friend Const T_ConditionMainTopic As String = "MainTopic"
    Friend Const T_ConditionFloatingTopic As String = "FloatingTopic"
    Friend Const T_ConditionCalloutTopic As String = "CalloutTopic"
    Friend Const T_ConditionTopics As String = "Topics"
    Friend Const T_Condition2Topics As String = "2Topics"
    Friend Const T_ConditionRelationship As String = "Relationship"
    Friend Const T_ConditionDocObject As String = "DocObject"
    Friend Const T_ConditionDocObjects As String = "DocObjects"
    Friend Const T_ConditionNotes As String = "TopicNotes"
    Friend Const T_ConditionMapAttribute As String = "MapAttribute"
    Friend Const T_ConditionMMAttribute As String = "MMAttribute"
    Friend Const T_ConditionConfigurationMap As String = "ConfigurationMap"
    Friend Const T_ConditionCanRebuild As String = "CanRebuild"
    Friend Const T_ConditionInstallerMap As String = "InstallerMap"
    Friend Const T_ConditionInstallerMapNoBlock As String = "InstallerMapNoBlock"
    'Action Conditions
    Friend Const T_ConditionTopicAttribute As String = "TopicAttribute"
    Friend Const T_ConditionTreeAttribute As String = "TreeAttribute"
    Friend Const T_ConditionTopicProperty As String = "TopicProperty"
    Friend Const T_ConditionToken As String = "Token"
    Friend Const T_ConditionAppToken As String = "AppToken"
    Friend Const T_ConditionFeatureLevel As String = "FeatureLevel"
    Friend Const T_ConditionAttachedMacro As String = "AttachedMacro"
    Friend Const T_ConditionCentralTopicMacro As String = "CentralTopicMacro"
    Friend Const T_ConditionSessionLogActive As String = "SessionLogActive"
    Friend Const T_ConditionReadWriteApps As String = "HasReadWriteApps"
    Friend Const T_ConditionReadWriteApp As String = "IsReadWriteApp"
    Friend Const T_ConditionReadOnlyApps As String = "HasReadOnlyApps"
    Friend Const T_ConditionHasApp As String = "HasApp"
    Friend Const T_ConditionAppLang As String = "AppLang"

    ''' Text Token constants
    'Token Delimiters
    Friend Const T_TokenStartDelim As String = "{"
    ''' <summary>
    ''' Braces mark where a token starts and ends inside text. T_InstallerTitleTemplate and
    ''' T_InstallerNotesTemplate further down embed tokens such as {this.app.name} and
    ''' {this.app.version} in exactly this form, so changing a delimiter changes how those templates
    ''' read.
    ''' </summary>
    Friend Const T_TokenEndDelim As String = "}"
    Friend Const T_TokenNVNameSep As String = ":"
    ' - Runtime System Tokens
    Friend Const T_TokenNow As String = "system.now"
    ' - Runtime App Tokens
    Friend Const T_TokenAddinProgID As String = "addin.progid"
    ''' <summary>
    ''' Token names are lower-case dotted keys. The part before the first dot groups them: system,
    ''' addin, mm, my, user, host, this, temp, file and linkmanager. The whitespace tokens crlf and
    ''' lf have no prefix at all.
    ''' </summary>
    Friend Const T_TokenAddInName As String = "addin.name"
    Friend Const T_TokenAddInResources As String = "addin.resources"
    Friend Const T_TokenAddInAssets As String = "addin.assets"
    Friend Const T_TokenAddInEdition As String = "addin.edition"
    Friend Const T_TokenAddInVersion As String = "addin.version"
    'Runtime Environment Tokens
    Friend Const T_TokenMMVersion As String = "mm.version"                  'ANSI For build to allow Genericizing tokens
    Friend Const T_TokenMMMajor As String = "mm.major"
    Friend Const T_TokenMMMinor As String = "mm.minor"                       'ANSI For build to allow Genericizing tokens
    Friend Const T_TokenMMLang As String = "mm.lang"
    Friend Const T_TokenMMLangTLA As String = "mm.lang.tla"
    Friend Const T_TokenMMLocal As String = "mm.local"
    Friend Const T_TokenMMLibrary As String = "mm.library"
    Friend Const T_TokenMMSettings As String = "mm.settings"
    Friend Const T_TokenBlankTemplates As String = "mm.blanktemplates"
    Friend Const T_TokenLocalTemplates As String = "mm.localtemplates"
    Friend Const T_TokenMacros As String = "mm.macros"
    Friend Const T_TokenMapParts As String = "mm.mapparts"
    Friend Const T_TokenTemplates As String = "mm.templates"
    Friend Const T_TokenThemes As String = "mm.themes"
    Friend Const T_TokenImages As String = "mm.images"
    Friend Const T_TokenShapes As String = "mm.shapes"
    Friend Const T_TokenIcons As String = "mm.icons"
    Friend Const T_TokenMarkerLists As String = "mm.markerlists"
    Friend Const T_TokenStyles As String = "mm.styles"
    Friend Const T_TokenAppsFolder As String = "my.apps"
    Friend Const T_TokenMyDocuments As String = "my.documents" 'ANSI For build to allow insertion of tokens in templates and maps
    Friend Const T_TokenMyMaps As String = "my.maps"           'ANSI For install to allow Genericizing tokens
    ' - User Tokens
    Friend Const T_TokenUserName As String = "user.name"
    Friend Const T_TokenUserEmail As String = "user.email"
    Friend Const T_TokenUserOrg As String = "user.org"
    Friend Const T_TokenHostMajor As String = "host.major"
    Friend Const T_TokenHostMinor As String = "host.minor"
    ''' <summary>
    ''' this.app.lang and this.app.langs share the this.app prefix with the App Context tokens
    ''' below, although they are declared here among the user tokens.
    ''' </summary>
    Friend Const T_TokenAppLang As String = "this.app.lang"
    Friend Const T_TokenAppLangs As String = "this.app.langs"
    Friend Const T_TokenSessionLog As String = "addin.sessionlog"
    ' - Legacy Tokens
    Friend Const T_TokenMyTemplates As String = "my.templates"
    Friend Const T_TokenMyThemes As String = "my.themes"
    Friend Const T_TokenTempPath As String = "temp.path"
    ' - App Context Tokens
    Friend Const T_TokenThisApp As String = "this.app"
    ''' <summary>
    ''' this.app.name and this.app.version are the two tokens embedded in the installer title
    ''' template further down. The notes template embeds this.app.version together with
    ''' this.app.date.
    ''' </summary>
    Friend Const T_TokenThisAppName As String = "this.app.name"
    Friend Const T_TokenThisAppVersion As String = "this.app.version"
    Friend Const T_TokenThisAppDate As String = "this.app.date"
    Friend Const T_TokenThisAppPublisher As String = "this.app.publisher"
    Friend Const T_TokenThisAppFolder As String = "this.app.folder"
    Friend Const T_TokenThisAppTip As String = "this.app.tip"
    ' - Topic Context Tokens
    Friend Const T_TokenThisText As String = "this.text"
    Friend Const T_TokenThisNotes As String = "this.notes"
    Friend Const T_TokenThisLink As String = "this.link"
    Friend Const T_TokenLinkManager As String = "linkmanager.event"
    'Whitespace tokens
    Friend Const T_TokenCRLF As String = "crlf"
    Friend Const T_TokenLF As String = "lf"
    'ANSI Admin tokens
    Friend Const T_TokenAppProjectTemplate As String = "file.appprojecttemplate"
    Friend Const T_TokenAppConfigTemplate As String = "file.appconfigtemplate"
    Friend Const T_TokenAppInstallerTemplate As String = "file.appinstallertemplate"
    Friend Const T_TokenMacroTemplate As String = "file.macrotemplate"

    'Attr dictionary keys for interchange with WinForms dialogs
    Friend Const T_EditFormat_None As String = "none"
    ''' <summary>
    ''' These are the only strings TokenEditFormatToString returns. StringToTokenEditFormat matches
    ''' six of them after cleaning both sides. It has no case for "none", which still reaches
    ''' tef_None through its Case Else.
    ''' </summary>
    Friend Const T_EditFormat_Text As String = "text"
    Friend Const T_EditFormat_Number As String = "number"
    Friend Const T_EditFormat_Integer As String = "integer"
    Friend Const T_EditFormat_Boolean As String = "boolean"
    Friend Const T_EditFormat_File As String = "file"
    Friend Const T_EditFormat_Folder As String = "folder"

    '- upper case strings, for indirect comparison
    Friend Const T_UpdateExisting_Never As String = "Never"
    Friend Const T_UpdateExisting_NoEdit As String = "NoEdit"
    Friend Const T_UpdateExisting_Ask As String = "Ask"
    Friend Const T_UpdateExisting_Always As String = "Always"

    'Event type constants
    Friend Const T_Event_None As String = "None"
    Friend Const T_Event_Manual As String = "Manual"
    Friend Const T_Event_GetLicence As String = "GetLicence"
    Friend Const T_Event_AppInstalled As String = "AppInstalled"
    Friend Const T_Event_AppLoad As String = "AppLoad"
    Friend Const T_Event_AppUnload As String = "AppUnload"
    ''' <summary>
    ''' The enum member is evt_AppDisable but its string is "AppDisabled", and likewise "AppEnabled"
    ''' for evt_AppEnable. Configuration text must use these past-tense strings to be recognised.
    ''' </summary>
    Friend Const T_Event_AppDisable As String = "AppDisabled"
    Friend Const T_Event_AppEnable As String = "AppEnabled"
    Friend Const T_Event_DocumentNew As String = "DocumentNew"
    Friend Const T_Event_DocumentOpen As String = "DocumentOpen"
    Friend Const T_Event_DocumentActivate As String = "DocumentActivate"
    Friend Const T_Event_DocumentInsert As String = "DocumentInsert"
    Friend Const T_Event_DocumentFirstSave As String = "DocumentFirstSave"
    Friend Const T_Event_DocumentAfterSave As String = "DocumentAfterSave"
    Friend Const T_Event_StartupComplete As String = "StartupComplete"
    Friend Const T_Event_FirstStartupComplete As String = "FirstStartupComplete"
    Friend Const T_Event_NoAppsInstalled As String = "NoAppsInstalled"
    Friend Const T_Event_InstallerMapOpen As String = "InstallerMapOpen"
    'Deprecated event constants
    Friend Const T_Event_FeatureLevel As String = "FeatureLevel"
    Friend Const T_Event_30Seconds As String = "30Seconds"
    Friend Const T_Event_1Minute As String = "1Minute"
    Friend Const T_Event_2Minutes As String = "2Minutes"
    Friend Const T_Event_5Minutes As String = "5Minutes"
    Friend Const T_Event_10Minutes As String = "10Minutes"
    Friend Const T_Event_BeforeHyperlink As String = "BeforeHyperlink"
    Friend Const T_Event_BeforeAttachment As String = "BeforeAttachment"
    Friend Const T_Event_BeforeURL As String = "BeforeURL"

    'Action type constants
    Friend Const T_ActionMessageBox As String = "MessageBox"
    Friend Const T_ActionRunMacro As String = "RunMacro"
    Friend Const T_ActionRunFile As String = "RunFile"
    Friend Const T_ActionRunAttachedMacro As String = "RunAttachedMacro"
    Friend Const T_ActionRunCentralTopicMacro As String = "RunCentralTopicMacro"
    Friend Const T_ActionAssertFile As String = "AssertFile"
    Friend Const T_ActionCopyFile As String = "CopyFile"
    Friend Const T_ActionOpenFile As String = "OpenFile"
    Friend Const T_ActionOpenFileFromToken As String = "OpenFilefromToken"
    Friend Const T_ActionOpenFolder As String = "OpenFolder"
    Friend Const T_ActionBrowseFiles As String = "BrowseFiles"
    Friend Const T_ActionAddFile As String = "AddFile"
    Friend Const T_ActionViewFile As String = "ViewFile"
    Friend Const T_ActionArchiveFile As String = "ArchiveFile"
    Friend Const T_ActionNewFromFiles As String = "NewFromFiles"
    Friend Const T_ActionOpenLink As String = "OpenLink"
    Friend Const T_ActionBrowserPane As String = "BrowserPane"
    Friend Const T_ActionBrowserDialog As String = "BrowserDialog"
    Friend Const T_ActionViewAbout As String = "About"
    Friend Const T_ActionEditLicence As String = "EditLicence"
    Friend Const T_ActionToggleToken As String = "ToggleToken"
    Friend Const T_ActionAppInstall As String = "AppInstall"
    Friend Const T_ActionAppUninstall As String = "AppUninstall"
    Friend Const T_ActionAppWizard As String = "AppWizard"
    Friend Const T_ActionSetAppLang As String = "SetAppLang"
    '- this action should not be in UI, but is exploited internally by OptionsForm
    ' site can safely dispense with this line....
    Friend Const T_ActionResetAppLang As String = "ResetAppLang"
    Friend Const T_ActionBrowseAppLangs As String = "BrowseAppLangs"

    'Admin Action Constants
    Friend Const T_AdminActionEditOptions As String = "admin.EditOptions"
    Friend Const T_AdminActionEditSettings As String = "admin.EditSettings"
    Friend Const T_AdminActionListControls As String = "admin.Controls"
    Friend Const T_AdminActionListCommands As String = "admin.Commands"
    Friend Const T_AdminActionListTokens As String = "admin.Tokens"
    Friend Const T_AdminActionListAppsMenuTokens As String = "admin.AppsMenuTokens"
    Friend Const T_AdminActionListURIs As String = "admin.uris"
    Friend Const T_AdminActionToggleIcon As String = "admin.ToggleIcon"
    '--App maintenance
    Friend Const T_AdminActionRebuild As String = "admin.Rebuild"
    Friend Const T_AdminActionReload As String = "admin.Reload"
    Friend Const T_AdminActionImportXMLFile As String = "admin.ImportXML"
    Friend Const T_AdminActionExportXMLFile As String = "admin.ExportXML"
    Friend Const T_AdminActionImportCurrent As String = "admin.ImportCurrent"
    Friend Const T_AdminActionInsertEvent As String = "admin.insertEvent"
    Friend Const T_AdminActionInsertToken As String = "admin.InsertToken"
    Friend Const T_AdminActionInsertRibbonTab As String = "admin.InsertRibbonTab"
    Friend Const T_AdminActionInsertRibbonGroup As String = "admin.InsertRibbonGroup"
    Friend Const T_AdminActionInsertRibbonButton As String = "admin.InsertRibbonButton"
    Friend Const T_AdminActionInsertMenuButton As String = "admin.InsertMenuButton"
    Friend Const T_AdminActionInsertAppInstallNode As String = "admin.InsertAppInstallNode"
    Friend Const T_AdminActionInsertFolderInstallNode As String = "admin.InsertFolderInstallNode"
    Friend Const T_AdminActionInsertFileInstallNode As String = "admin.InsertFileInstallNode"
    Friend Const T_AdminActionInsertFileUninstallNode As String = "admin.InsertFileUninstallNode"
    Friend Const T_AdminActionEditProperties As String = "admin.EditProperties"
    Friend Const T_AdminActionEditAttributes As String = "admin.EditAttributes"
    Friend Const T_AdminActionBrowseTokens As String = "admin.BrowseTokens"
    Friend Const T_AdminActionBrowseMacros As String = "admin.BrowseMacros"
    Friend Const T_AdminActionBrowseFiles As String = "admin.BrowseFiles"
    '- UI Task Wizards
    '-- add/install
    Friend Const T_AdminActionAddApp As String = "admin.AddApp"
    Friend Const T_AdminActionConvertApp As String = "admin.ConvertApp"
    Friend Const T_AdminActionCopyApp As String = "admin.CopyApp"
    Friend Const T_AdminActionRenameApp As String = "admin.RenameApp"
    Friend Const T_AdminActionAddAppFile As String = "admin.AddAppFile"
    Friend Const T_AdminActionAddAppMacro As String = "admin.AddAppMacro"
    '-- edit/update
    Friend Const T_AdminActionEditAppFiles As String = "admin.EditApp"
    Friend Const T_AdminActionAddAppProjectMap As String = "admin.AddAppProjectMap"
    Friend Const T_AdminActionEditAppProject As String = "admin.EditAppProject"
    Friend Const T_AdminActionAddAppConfig As String = "admin.AddAppConfig"
    Friend Const T_AdminActionEditAppConfig As String = "admin.EditAppConfig"
    Friend Const T_AdminActionAddAppInstaller As String = "admin.AddAppInstaller"
    Friend Const T_AdminActionEditAppInstaller As String = "admin.EditAppInstaller"
    Friend Const T_AdminActionExportAppInstaller As String = "admin.ExportAppInstaller"
    Friend Const T_AdminActionRefreshInstaller As String = "admin.RefreshInstaller"
    Friend Const T_AdminActionPwEncode As String = "admin.PwEncode"
    'debug
    Friend Const T_AdminActionDebug As String = "admin.Debug"
    Friend Const T_AdminActionSignInstaller As String = "admin.SignAppInstaller"
    Friend Const T_AdminActionUnsignInstaller As String = "admin.UnsignAppInstaller"
    Friend Const T_AdminActionCheckInstaller As String = "admin.CheckAppInstaller"
    '-- used by OptionsForm
    Friend Const T_AdminActionRaiseEvent As String = "admin.RaiseEvent"
    Friend Const T_AdminActionFactoryReset As String = "admin.FactoryReset"

    Friend Const T_AdminActionDeleteFile As String = "admin.DeleteFile"
    '--

    'AttributesManifest Object constants
    Friend Const T_AttrNameSpace As String = "https://www.quavevikconsulting.com/attributes"

    Friend Const T_AttrConfigElementType As String = "UIElementType"
    Friend Const T_AttrAttributesManifest As String = "AttributesManifest"
    Friend Const T_AttrSignature As String = "AppSignature"
    Friend Const T_AttrGenericID As String = "GenericID"

    'Misc other content schema string constants
    Friend Const T_Indent As String = "  "
    Friend Const T_ArgSepSchema1 As String = "|"
    Friend Const T_ArgSepSchema2 As String = ","

    'Default macro content template string constants
    Friend Const T_MacroTip As String = "T_MacroTip"

    'Default configuration content template string constants
    Friend Const T_ConfigFileTemplate As String = "{0} configuration"
    ''' <summary>
    ''' {0} takes a name and {1} a stamp. String.Format with "Demo" and "v2" gives "Demo
    ''' configuration (v2)", and the unstamped template above gives "Demo configuration".
    ''' </summary>
    Friend Const T_ConfigFileTemplateStamped As String = "{0} configuration ({1})"

    'Project file template string constants
    Friend Const T_ProjectFileTemplate As String = "{0} project"

    'Installer template string constants
    Friend Const T_InstallerMap As String = "App Sharing Map"
    ''' <summary>
    ''' Filled with "Demo", these give "Demo App Sharing Map" and "Demo installer". T_InstallerMap
    ''' above is the fixed part of the first form.
    ''' </summary>
    Friend Const T_InstallerFileTemplate As String = "{0} App Sharing Map"
    Friend Const T_InstallerFileTemplateAlt As String = "{0} installer"
    'if changing the next line, also change the matching localized state.title line in appinstaller template!!
    Friend Const T_InstallerTitleTemplate As String = "{this.app.name}" & vbLf & "{this.app.version}" & vbLf & "App Sharing Map"
    'if changing the next line, also change the matching localized state.notes line in appinstaller template!!
    Friend Const T_InstallerNotesTemplate As String = "{this.app.version}" & vbCrLf & "{this.app.date}"

    'Base AddIn Macro template string constants
    Friend Const T_MacroFileTemplate As String = "{0} Macro"

    'Schema version constants
    Friend Const N_NativeSchema As Integer = 2

    'File extension constants
    Friend Const T_XMLExt As String = ".xml"
    ''' <summary>
    ''' Each extension includes its leading dot, like the value System.IO.Path.GetExtension returns,
    ''' so it can be compared with that value or appended straight onto a base name.
    ''' </summary>
    Friend Const T_MapFileExt As String = ".mmap"
    Friend Const T_Template1Ext As String = ".mmat"
    Friend Const T_Template2Ext As String = ".mmatr"
    Friend Const T_MapPartExt As String = ".mmmp"
    Friend Const T_MacroFileExt As String = ".mmbas"
    Friend Const T_BakFileExt As String = ".bak"
    ''' <summary>
    ''' T_FolderReadWriteFile, "-block install.txt", begins with this same prefix character, so that
    ''' file name is itself one that starts with the block prefix.
    ''' </summary>
    Friend Const T_FileBlockPrefix As String = "-"
    Friend Const T_FolderReadWriteFile As String = "-block install.txt"
    Friend Const T_TextFileExt As String = ".txt"
    Friend Const T_RTFFileExt As String = ".rtf"
    Friend Const T_HTMLFileExt As String = ".html"

    ' - authenticode key domain string
    Friend Const T_GenericDomain As String = "quavevikconsulting.com"

    'Uri Tokens
    Friend Const T_SettingsPropertyTokenPrefix As String = "nvt."

    Friend Const T_IETF As String = "ie-TF"
    ''' <summary>
    ''' T_IETF_Default is the first case in both IETFToString and StringToIETF, and it is the tag
    ''' those converters pair with the English labels.
    ''' </summary>
    Friend Const T_IETF_Default As String = "en-US"

    Friend Const T_ImageNone As String = "_16_None.png"

    'Common scope constants
    '- this is supervised indirectly by the ActiveInstance property of CommonAppInfo (and by CheckForOtherInstance)
    'Do not enable multi-instance without fixing Installer.CheckForNewVersion,
    'while adding a version selector to the file list side-by-side with file path.
    '(further work needed on multiinstance support, for max performance and user control)
    Friend Const B_MultilevelApps As Boolean = False
    'following constant replaces prebaked N_Default_LoadRate
    'Commented value is actual live value on build machine at time this line was inserted
    Friend Const N_DefaultLoadRate As Integer = 9 'was 61

    'SIO servicing....as desired
    'Allow tokens to be resolved prior to running actions
    Friend Const T_ArgResolveTokens As String = "resolvetokens"

    ''' Command Factory constants
    Friend Const E_BlockIcon As Mindjet.MindManager.Interop.MmStockIcon = Mindjet.MindManager.Interop.MmStockIcon.mmStockIconNoEntry 'was mmStockIconStop

    Friend Const B_AccessOverride As Boolean = False 'no override in development build

    'Debug constants
    Friend Const B_TraceCommandHandling As Boolean = False

    'commands testing
    Friend Const B__UseTopicGuidsForID As Boolean = True
    Friend Const B__SuppressCommandNameException As Boolean = False

    Friend Const B__PermitNestedTokens As Boolean = True

    ''' <summary>
    ''' Most of the process-wide objects below are Nothing until CommonsLoad creates them, and
    ''' CommonsDispose sets them back to Nothing. Code running before load or after dispose must
    ''' expect Nothing here.
    ''' </summary>
    Friend o__SessionLog As SessionLog = Nothing

    ''' <summary>
    ''' CommonsLoad assigns a new GUID string on every call, so each load within one process gets a
    ''' different session identifier.
    ''' </summary>
    Friend s__SessionGuid As String
    Friend o__AdminActionQueue As AdminActionQueue = Nothing
    Friend o__UriRegistry As UriRegistry = Nothing
    Friend o__Licences As Licences
    Friend o__BaseApp As App = Nothing
    Friend o__CommonAppInfos As AppInfos = Nothing
    Friend o__CommonEventInfos As EventInfos = Nothing
    ''' <summary>
    ''' Read once, when the module is first used, from System.IO.Path.GetTempPath, which returns the
    ''' path with a trailing directory separator.
    ''' </summary>
    Friend s__TempPath As String = System.IO.Path.GetTempPath()
    Friend o__CommonForm As InfoForm = Nothing
    Friend o__CommandCache As CommandCache = Nothing
    Friend o__PeriodicTimers As PeriodicTimers = Nothing

    'Menu ordinals
    Friend e__MenuCodes As List(Of Mindjet.MindManager.Interop.MmDynamicMenu)
    Friend s__MenuNames As List(Of String)
    Friend s__MenuNamesRaw As List(Of String)
    Friend s__MenuDescriptions As List(Of String)

    Friend s__CurrentActionArgs As String()

    ''' <summary>
    ''' Keys are macro file names added by MacroRegister. The stored Boolean is always True; only
    ''' the presence of a key matters.
    ''' </summary>
    Friend o__MacroRegister As Dictionary(Of String, Boolean) = Nothing
    Friend b__SuppressInstallerEvents As Boolean = False 'sys command

    ''' <summary>
    ''' These defaults are the empty state: empty strings, act_None, and TriState.UseDefault for
    ''' success rather than True or False.
    ''' </summary>
    Friend s__CurrentAppname As String = String.Empty
    Friend s__CurrentFLA As String = String.Empty
    Friend e__CurrentAction As EnumActionTypes = EnumActionTypes.act_None
    Friend s__CurrentGUID As String = String.Empty
    Friend s__CurrentCaption As String = String.Empty
    Friend b__CurrentSuccess As TriState = TriState.UseDefault
    Friend s__CurrentStatus As String = String.Empty

    ''' <summary>
    ''' Builds the shared objects in dependency order, then loads the base app. The command cache
    ''' comes first, licences are read before any dynamic command that depends on licence level, and
    ''' the session log signs on before the base-app reload writes its own entries. The method
    ''' returns only after the reload loop ends, either with a base app that shows an Options button
    ''' or after the user cancels the Options dialog.
    ''' </summary>
    Friend Sub CommonsLoad()
        Dim b_Quit As Boolean = False
        ' The session GUID and the session log are created before anything else, so every later
        ' step in this method, including the reload loop, can write to o__SessionLog.
        s__SessionGuid = Guid.NewGuid.ToString()
        o__SessionLog = New SessionLog

        'load caches critical to assembly and activation of available context actions
        o__CommandCache = New CommandCache

        'ugly global; might be better levered back to an RO property of Licences, or an XML setting
        My.Settings.LicenceRetries = 0
        'persist reset of retries
        My.Settings.Save()

        'load Licenses levels to prevent inaccurate firing of evtGetLicence and License commands
        'this must precede the load of any dynamic command that depends on licence level
        o__Licences = New Licences
        ' LoadFromSettings runs straight after construction, so any code this method reaches later
        ' already sees the stored licence levels.
        o__Licences.LoadFromSettings()

        'menu ordinals
        e__MenuCodes = New List(Of Mindjet.MindManager.Interop.MmDynamicMenu)
        s__MenuNames = New List(Of String)
        s__MenuNamesRaw = New List(Of String) 'just remove whitespace and symbols from raw enum value (should match case label in MenuCodeToString)
        s__MenuDescriptions = New List(Of String)
        ' Flat array of pairs: each even position holds a menu code as text and the next odd
        ' position holds its description. The loop below depends on that alternation, so an entry
        ' needs both halves; a missing half would shift every later description onto the wrong
        ' code.
        Dim s_MenuCodes As String() = New String() {
            (4).ToString, "Clear menu",
            (49).ToString, "Alerts context menu",
            (50).ToString, "Attachment context menu",
            (66).ToString, "Background object context menu",
            (18).ToString, "Boundary context menu",
            (46).ToString, "Comment context menu",
            (51).ToString, "Hyperlink context menu",
            (62).ToString, "Manage Hyperlinks context menu",
            (48).ToString, "Topic Label context menu",
            (29).ToString, "Map Part context menu in the Map Part library.",
            (22).ToString, "Main map background context menu",
            (21).ToString, "Map Part context menu",
            (23).ToString, "MDI (Document) tab context menu",
            (20).ToString, "Topic Notes window context menu",
            (19).ToString, "Relationship context menu",
            (59).ToString, "Slides context menu",
            (44).ToString, "Topic Task Info context menu",
            (45).ToString, "Toplc Tags context menu",
            (17).ToString, "Topic context menu",
            (28).ToString, "Backstage Export menu",
            (1).ToString, "Backstage File menu",
            (57).ToString, "Backstage File menu (bottom)",
            (54).ToString, "Backstage Help menu",
            (31).ToString, "Backstage Info menu",
            (25).ToString, "Backstage New menu",
            (56).ToString, "Backstage Export menu (PDF section)",
            (52).ToString, "Backstage Print menu",
            (60).ToString, "Backstage Save menu",
            (30).ToString, "Backstage Save As menu",
            (32).ToString, "Backstage File Send menu",
            (55).ToString, "Backstage File Share menu",
            (14).ToString, "Filters ribbon button menu",
            (27).ToString, "Backstage Import menu",
            (61).ToString, "Backstage Import menu (bottom)",
            (12).ToString, "Macros pop-up menu",
            (10).ToString, "Map Markers pop-up menu",
            (0).ToString, "Not shown in any menu",
            (43).ToString, "Alerts ribbon button menu",
            (42).ToString, "Attachments ribbon button menu",
            (34).ToString, "Copy ribbon button menu",
            (37).ToString, "Detail ribbon button menu",
            (65).ToString, "Export ribbon button menu",
            (38).ToString, "Find ribbon button menu",
            (36).ToString, "Hyperlink ribbon button menu",
            (41).ToString, "Image ribbon button menu",
            (39).ToString, "Map View ribbon button menu",
            (33).ToString, "Paste ribbon button menu",
            (64).ToString, "Send ribbon button menu",
            (40).ToString, "Show/Hide ribbon button menu",
            (58).ToString, "Slides ribbon button menu",
            (35).ToString, "Topic ribbon button menu",
            (5).ToString, "Select ribbon button menu",
            (2).ToString, "Topic Send To menu",
            (63).ToString, "Topic Send To menu (bottom)",
            (9).ToString, "Topic Style menu"}
        Dim s_MenuCode As String
        Dim b_IsDescription As Boolean = False
        For Each s_MenuCode In s_MenuCodes
            ' b_IsDescription starts False and flips after every element, so elements 0, 2, 4 and
            ' so on are parsed as codes, and elements 1, 3, 5 and so on are stored as
            ' descriptions.
            If b_IsDescription Then
                s__MenuDescriptions.Add(s_MenuCode.Trim)
            Else
                ' The code text goes through CInt and is then cast to MmDynamicMenu. A non-numeric
                ' code string here would raise InvalidCastException and stop CommonsLoad part-way.
                Dim e_MenuCode As Mindjet.MindManager.Interop.MmDynamicMenu = CType(CInt(s_MenuCode), Mindjet.MindManager.Interop.MmDynamicMenu)
                ' The zero entry is stored with an empty name instead of its enum name.
                ' MenuCodeToString therefore returns an empty string for it, and StringToMenuCode,
                ' which skips empty input, cannot find it by name.
                If e_MenuCode = 0 Then
                    s_MenuCode = String.Empty 'no menus are identified by 0
                Else
                    ' Any other entry uses the name Enum.ToString produces, which is the digits
                    ' themselves for a value the interop enum does not declare. The raw list keeps
                    ' that spelling, and s__MenuNames keeps a lower-cased copy for matching.
                    s_MenuCode = e_MenuCode.ToString.Trim
                End If
                e__MenuCodes.Add(e_MenuCode)
                s__MenuNamesRaw.Add(s_MenuCode) 'raw value
                s__MenuNames.Add(s_MenuCode.ToLower)
            End If
            b_IsDescription = Not b_IsDescription
        Next

        'make app list and register uris
        o__UriRegistry = New UriRegistry()
        'individual apps and scripts must add locally-declared uris, and commands, then call ReloadApps
        o__CommonAppInfos = New AppInfos()
        'hoard its own events collection
        o__CommonEventInfos = New EventInfos()

        'instantiate AdminActions Queue
        o__AdminActionQueue = New AdminActionQueue

        'initialize macro emplacement register
        o__MacroRegister = New Dictionary(Of String, Boolean)

        'new up base periodic timers
        o__PeriodicTimers = New PeriodicTimers()

        'add events
        Events.EventsRestore() ' CommonsDispose suspends them; a new connection in the same process needs them again
        Events.EventsCreate()
        '- we reached startup complete before commands were loaded
        'note that reloads initiated by handlers can result in screenupdates for 1st run after startup

        ' Write "sign on" log entry *before* reload of base app (which writes it's about version!)
        o__SessionLog.SignOn()

        'load base app
        While Not b_Quit
            ' Retry loop. A reload that returns True and leaves a base app with an Options button
            ' ends the loop with b_Quit True. Every other outcome shows the modal OptionsForm:
            ' Cancel leaves the loop with b_Quit still False, and any other dialog result goes
            ' round again to retry the reload.
            If AdminActions.AdminActionReloadBaseApp(False) Then
                'set state and signal App Wizard (by reaching OnReady)
                If o__SessionLog.IsActive Then
                    'hack...fix properly
                    o__SessionLog.Write(1, BasicActions.AddInAbout())
                End If
                ' A True reload alone is not enough. Without HasOptionsButton the base app is
                ' treated like a failed reload, and the Options dialog is shown again.
                If o__BaseApp.HasOptionsButton Then
                    b_Quit = True 'this tests install, or you can't proceed through dialog...
                End If
            End If

            'always show Options window for first installation
            'allows user to correct runtime plugins path if it's NOT ok (ie, if Schema and Runtime folders not in %appdata%)
            If Not b_Quit Then
                'redundant with SettingForm constraints...
                Using Form As New OptionsForm()
                    ' Cancel exits the While directly, so b_Quit stays False and the document-open
                    ' step below is skipped. The Using block disposes each OptionsForm before the
                    ' next pass, so every retry shows a freshly built form.
                    If Utilities.FormShowDialog(Form) = DialogResult.Cancel Then
                        Exit While
                    End If
                End Using
            End If
        End While
        'in case this instance reloads after startup...
        ' ...fire Doc Open event for main map so any new apps load now
        If b_Quit Then
            'NOTE Events hook onto the currently active (ie not modal) back end document when setiing event info
            'get KeyDocument context to unblock button command to display installer menu
            For Each o_Document As Mindjet.MindManager.Interop.Document In ConnectFunctions.m__MindManager.AllDocuments
                ' AllDocuments is walked and each document is compared by reference with
                ' ActiveDocument. Only the active map, if there is one, receives
                ' DocumentOpenEvent; with no documents open, nothing is fired.
                If o_Document Is ConnectFunctions.m__MindManager.ActiveDocument Then
                    o__BaseApp.DocumentOpenEvent(o_Document)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Releases the shared objects created by CommonsLoad. Any exception in the Try part is shown
    ''' through Utilities.ErrorFormShow and does not propagate. The Finally part clears the common
    ''' form, app list, base app and session log whatever happened, while objects handled after a
    ''' failing step in the Try part keep their references.
    ''' </summary>
    Friend Sub CommonsDispose()

        Try
            'dispose addin-level event hook
            Events.EventsSuspend()
            ' Event hooks are suspended and destroyed first, before any shared object below is
            ' released.
            Events.EventsDestroy()

            'deref aggregate objects that require disposal
            If o__PeriodicTimers IsNot Nothing Then
                o__PeriodicTimers = Nothing
            End If
            If o__AdminActionQueue IsNot Nothing Then
                ' Objects that expose Dispose are disposed before their reference is dropped. The
                ' Nothing checks let a second call, or a call after a partial load, skip whatever
                ' was never created.
                o__AdminActionQueue.Dispose()
                o__AdminActionQueue = Nothing
            End If
            If o__BaseApp IsNot Nothing Then
                o__BaseApp.Dispose()
                o__BaseApp = Nothing
            End If
            'AppCommands are repopulated before calling this PUBLIC object is a little 'leaky'
            o__UriRegistry = Nothing
            o__CommonEventInfos = Nothing
            If o__CommonAppInfos IsNot Nothing Then
                o__CommonAppInfos.Dispose()
                o__CommonAppInfos = Nothing
            End If
            If o__Licences IsNot Nothing Then
                o__Licences.Dispose()
                o__Licences = Nothing
            End If
            If o__MacroRegister IsNot Nothing Then
                ' Clearing the register leaves no macro file marked. After the next CommonsLoad,
                ' which also creates a fresh dictionary, MacroRegister again returns True for each
                ' file.
                o__MacroRegister.Clear()
                o__MacroRegister = Nothing
            End If
            If o__CommandCache IsNot Nothing Then
                o__CommandCache.Dispose()
                o__CommandCache = Nothing
            End If
            If s__MenuNames IsNot Nothing Then
                s__MenuNames.Clear()
                s__MenuNames = Nothing
            End If
            If s__MenuNamesRaw IsNot Nothing Then
                s__MenuNamesRaw.Clear()
                s__MenuNamesRaw = Nothing
            End If

        Catch ex As Exception
            ' GetCurrentMethod().Name supplies "CommonsDispose" as the caller label shown on the
            ' error form.
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod().Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)

        Finally
            'give GC a chance to release memory from ActionAssembly
            o__CommonForm = Nothing
            o__CommonAppInfos = Nothing
            o__BaseApp = Nothing 'may not release memory from App Assembly but does release memory from unmanaged code!
            If o__SessionLog IsNot Nothing Then
                o__SessionLog = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Register a macro file to prevent repeat execution of module code.
    ''' </summary>
    ''' <param name="s_MacroFile"></param>
    ''' <returns>True if this file is newly registered, else false..</returns>
    ''' <remarks></remarks>
    Friend Function MacroRegister(s_MacroFile As String) As Boolean
        ' Keys use the default Dictionary string comparer, which is ordinal and case-sensitive, so
        ' "A.mmbas" and "a.mmbas" count as two files. The first call for a name returns True, and
        ' later calls return False until MacroDeregister removes it. A call outside the
        ' CommonsLoad to CommonsDispose window finds o__MacroRegister Nothing and throws
        ' NullReferenceException; a Nothing name throws ArgumentNullException.
        If o__MacroRegister.ContainsKey(s_MacroFile) Then
            Return False
        Else
            o__MacroRegister.Add(s_MacroFile, True)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Inverse of MacroRegister, with the same case-sensitive keys. It returns True only when the
    ''' name was registered and is now removed, and False when it was absent, so two calls in a row
    ''' return True and then False.
    ''' </summary>
    Friend Function MacroDeregister(s_MacroFile As String) As Boolean
        If o__MacroRegister.ContainsKey(s_MacroFile) Then
            o__MacroRegister.Remove(s_MacroFile)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Writes only when the shared InfoForm exists and reports HasExecutionMode; otherwise nothing
    ''' is written, and False tells the caller the text went nowhere. The form type is set after the
    ''' text, so each call replaces the type set by the previous one, and the last caller's type is
    ''' the one that shows.
    ''' </summary>
    Friend Function CommonFormAppendLine(s_Text As String, Optional e_InfoFormType As InfoForm.EnumInfoFormType = InfoForm.EnumInfoFormType.ift_Info) As Boolean

        CommonFormAppendLine = False

        If o__CommonForm IsNot Nothing Then
            If o__CommonForm.HasExecutionMode Then
                o__CommonForm.InfoTextAppendLine(s_Text)
                o__CommonForm.InfoFormType = e_InfoFormType
                CommonFormAppendLine = True
            End If
        End If

    End Function

    ''' <summary>
    ''' Does nothing while o__CommonForm is Nothing, so callers need no check of their own.
    ''' </summary>
    Friend Sub CommonformBringToFront()

        If o__CommonForm IsNot Nothing Then
            o__CommonForm.BringToFront()
        End If

    End Sub

    ''' <summary>
    ''' Same gate and return value as CommonFormAppendLine, but it calls InfoTextAppendText, so this
    ''' method adds no line break of its own after s_Text.
    ''' </summary>
    Friend Function CommonFormAppendText(s_Text As String, Optional e_InfoFormType As InfoForm.EnumInfoFormType = InfoForm.EnumInfoFormType.ift_Info) As Boolean

        CommonFormAppendText = False

        If o__CommonForm IsNot Nothing Then
            If o__CommonForm.HasExecutionMode Then
                o__CommonForm.InfoTextAppendText(s_Text)
                o__CommonForm.InfoFormType = e_InfoFormType
                CommonFormAppendText = True
            End If
        End If

    End Function

    ''' <summary>
    ''' Action kinds with fixed explicit values from 0 to 81. StringToActionType returns act_None
    ''' for any unmatched text. No string it accepts yields act_AdminSelectTopic, nor the four
    ''' members after the comment near the end.
    ''' </summary>
    Friend Enum EnumActionTypes
        act_None = 0
        act_MessageBox = 1
        act_ViewAbout = 2
        act_EditLicence = 3
        act_AssertFile = 4
        act_CopyFile = 5
        act_OpenFile = 6
        act_OpenFilefromToken = 7
        act_OpenFolder = 8
        act_BrowseFiles = 9
        act_AddFile = 10
        act_NewFromFiles = 11
        act_ViewFile = 12
        act_ArchiveFile = 13
        act_OpenLink = 14
        act_BrowserPane = 15
        act_BrowserDialog = 16
        act_RunMacro = 17
        act_RunAttachedMacro = 18
        act_RunCentralTopicMacro = 19
        act_RunFile = 20
        act_AppInstall = 21
        act_AppUninstall = 22
        act_AppWizard = 23
        act_SetAppLang = 24
        act_ResetAppLang = 25
        act_BrowseAppLangs = 26
        act_ToggleToken = 27
        ''-- Admin Actions
        act_AdminToggleIcon = 28
        act_AdminEditOptions = 29
        act_AdminSelectTopic = 30
        act_AdminListControls = 31
        act_AdminListCommands = 32
        act_AdminListTokens = 33
        act_AdminListAppsMenuTokens = 34
        act_AdminListURIs = 35
        'App maintenance
        act_AdminRebuild = 36
        act_AdminReload = 37
        act_AdminImportXMLFile = 38
        act_AdminImportCurrent = 39
        act_AdminExportXMLFile = 40
        act_AdminInsertEvent = 41
        act_AdminInsertToken = 42
        'Edit menu
        act_AdminInsertRibbonTab = 43
        act_AdminInsertRibbonGroup = 44
        act_AdminInsertRibbonButton = 45
        act_AdminInsertMenuButton = 46
        act_AdminInsertFolderInstallNode = 47
        act_AdminInsertFileInstallNode = 48
        act_AdminInsertFileUninstallNode = 49
        act_AdminEditProperties = 50
        act_AdminBrowseTokens = 51
        act_AdminBrowseMacros = 52
        act_AdminBrowseFiles = 53
        'Task Wizards
        act_AdminAddApp = 54
        act_AdminConvertApp = 55
        act_AdminCopyApp = 56
        act_AdminRenameApp = 57
        act_AdminAddAppFile = 58
        act_AdminAddAppMacro = 59
        act_AdminEditApp = 60
        act_AdminAddAppProjectMap = 61
        act_AdminEditAppProjectMap = 62
        'Config
        act_AdminAddAppConfig = 63
        act_AdminEditAppConfig = 64
        'Installer
        act_AdminAddAppInstaller = 65
        act_AdminEditAppInstaller = 66
        act_AdminExportAppInstaller = 67
        act_AdminRefreshInstaller = 68
        act_AdminSignInstaller = 69
        act_AdminUnsignInstaller = 70
        act_AdminCheckInstaller = 71
        'misc
        act_AdminPwEncode = 72
        act_AdminEditAttributes = 73
        'debug
        act_AdminDebug = 74
        act_AdminRaiseEvent = 75
        act_AdminFactoryReset = 76
        act_AdminDeleteFile = 77
        'never produced by StringToActionType
        act_GetUniqueValue = 78
        act_SetArgsConditional = 79
        act_ConditionalRun = 80
        act_ConditionalRunApp = 81
        '---
    End Enum

    ''' <summary>
    ''' Members are numbered implicitly from con_None = 0 in declaration order, so inserting a
    ''' member changes the value of every member after it.
    ''' </summary>
    Friend Enum EnumConditionMode
        con_None
        con_Always
        con_Never
        con_MacrosEnabled
        'document options
        con_Map
        con_MapNoSelection
        con_SavedMap
        'topic options
        con_Topics
        con_Topic
        con_2Topics
        con_CentralTopic
        con_MainTopic
        con_CalloutTopic
        con_FloatingTopic
        'link options
        con_Relationship
        con_DocObject
        con_DocObjects
        con_TopicNotes
        'attribute options
        con_MMAttribute
        con_MapAttribute
        con_ConfigurationMap
        con_CanRebuild
        con_InstallerMap
        con_InstallerMapNoBlock
        'action type dependencies
        con_TopicAttribute
        con_TreeAttribute
        con_TopicProperty
        con_Token
        con_AppToken
        con_FeatureLevel
        con_AttachedMacro
        con_CentralTopicMacro
        'environment
        con_SessionLogActive
        'environments with apps settings loaded
        con_ReadWriteApps
        con_ReadWriteApp
        con_ReadOnlyApps
        'File Frame condition
        con_HasApp
        con_AppLang
    End Enum

    Friend Enum EnumAddToMenuType
        atm_Deferred
        atm_Immediate
    End Enum

    ''' <summary>
    ''' Apart from cet_Unknown = 0, each value is a distinct power of two, with a gap between 128
    ''' and 4096. ConfigElementTypeToString names each single value. It reports anything else,
    ''' including cet_None, cet_NotUsed and combined bits such as 3, as "Unknown".
    ''' </summary>
    Friend Enum EnumConfigElementType
        cet_Unknown = 0
        cet_None = 1
        cet_Application = 2
        cet_AppEvent = 4
        cet_TextToken = 8
        cet_RibbonTab = 16
        cet_RibbonGroup = 32
        cet_RibbonButton = 64
        cet_MenuButton = 128
        cet_AppInstallNode = 4096
        cet_FolderInstallNode = 8192
        cet_FileInstallNode = 16384
        cet_FileUninstallNode = 32768
        cet_NotUsed = 65536
    End Enum

    ''' <summary>
    ''' Each member is a distinct power of two, starting at evt_None = 1, so no member is zero.
    ''' EventTypeToString has no case for evt_DocumentOpenVisible and returns "None" for it, and
    ''' StringToEventType never returns it.
    ''' </summary>
    Public Enum EnumEventType
        evt_None = 1
        evt_Manual = 2 'run via AddInsRunEvent virtual command
        evt_GetLicence = 4
        evt_AppInstalled = 8
        evt_AppLoad = 16
        evt_BeforeHyperlink = 32
        evt_BeforeAttachment = 64
        evt_BeforeURL = 128
        evt_DocumentNew = 256
        evt_DocumentOpen = 512
        evt_DocumentActivate = 1024
        evt_AppUnload = 2048
        evt_DocumentInsert = 4096
        evt_DocumentAfterSave = 8192
        evt_StartupComplete = 16384
        evt_FirstStartupComplete = 65536
        evt_NoAppsInstalled = 131072
        evt_InstallerMapOpen = 262144
        evt_FeatureLevel = 524288
        evt_30Seconds = 1048576
        evt_1Minute = 2097152
        evt_2Minutes = 4194304
        evt_5Minutes = 8388608
        evt_10Minutes = 16777216
        evt_DocumentFirstSave = 33554432
        evt_DocumentOpenVisible = 67108864
        evt_AppEnable = 268435456
        evt_AppDisable = 536870912
    End Enum

    ''' <summary>
    ''' evh_Ignore is 0, so a field of this type that has not been assigned reads as evh_Ignore.
    ''' </summary>
    Friend Enum enumEventHandling
        evh_Ignore = 0
        evh_Now = 1
        evh_Enqueue = 2
    End Enum

    Friend Enum enumSigStatus
        sig_Unknown = 0 'icon ?
        sig_Unsigned = 1 'icon warning
        sig_Signed = 2 'icon ok
        sig_Invalid = 3 'icon error
        sig_Error = 4 'icon error
    End Enum 'used to compare statuses in CheckSignature and convert to icons for display in maintenance dialogs

    Friend Enum enumTokenDataSource
        tds_Default
        tds_NonVolatile
        tds_Both
    End Enum

    'Config type enums
    Friend Enum enumTokenEditFormat
        ''' <summary>
        ''' Values 0 to 6 follow the order of the T_EditFormat_ strings. tef_None is 0, the default
        ''' for an unset field, and both converters fall back to it.
        ''' </summary>
        tef_None = 0
        tef_Text = 1
        tef_Number = 2
        tef_Integer = 3
        tef_Boolean = 4
        tef_File = 5
        tef_Folder = 6
    End Enum

    ''' <summary>
    ''' Implicit values 0 to 3 in declaration order. rep_Ask, not the zero value rep_Never, is the
    ''' fallback in both converters below.
    ''' </summary>
    Friend Enum enumUpdateExisting
        rep_Never
        rep_Noedit
        rep_Ask
        rep_Always
    End Enum

    ''' <summary>
    ''' Parse an action string to determine the action type, if any.
    ''' </summary>
    ''' <param name="s_Action"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function StringToActionType(s_Action As String) As EnumActionTypes

        ' Preset to act_None, so unknown or misspelt action text returns act_None instead of
        ' raising. The input and every case constant both go through Utilities.StringCleanKeyword,
        ' so a match means the two clean to the same text, and if two constants ever cleaned
        ' alike, only the first Case would be reachable.
        StringToActionType = EnumActionTypes.act_None

        ' Case expressions are evaluated at run time, one after another until a match, so an
        ' action near the end of this list costs more StringCleanKeyword calls than one near the
        ' top.
        Select Case Utilities.StringCleanKeyword(s_Action)

            'shared commands
            Case Utilities.StringCleanKeyword(T_ActionMessageBox)
                StringToActionType = EnumActionTypes.act_MessageBox

            Case Utilities.StringCleanKeyword(T_ActionViewAbout)
                StringToActionType = EnumActionTypes.act_ViewAbout

            Case Utilities.StringCleanKeyword(T_ActionEditLicence)
                StringToActionType = EnumActionTypes.act_EditLicence

            Case Utilities.StringCleanKeyword(T_ActionAssertFile)
                StringToActionType = EnumActionTypes.act_AssertFile

            Case Utilities.StringCleanKeyword(T_ActionCopyFile)
                StringToActionType = EnumActionTypes.act_CopyFile

            Case Utilities.StringCleanKeyword(T_ActionOpenFile)
                StringToActionType = EnumActionTypes.act_OpenFile

            Case Utilities.StringCleanKeyword(T_ActionOpenFileFromToken)
                StringToActionType = EnumActionTypes.act_OpenFilefromToken

            Case Utilities.StringCleanKeyword(T_ActionOpenFolder)
                StringToActionType = EnumActionTypes.act_OpenFolder

            Case Utilities.StringCleanKeyword(T_ActionBrowseFiles)
                StringToActionType = EnumActionTypes.act_BrowseFiles

            Case Utilities.StringCleanKeyword(T_ActionAddFile)
                StringToActionType = EnumActionTypes.act_AddFile

            Case Utilities.StringCleanKeyword(T_ActionNewFromFiles)
                StringToActionType = EnumActionTypes.act_NewFromFiles

            Case Utilities.StringCleanKeyword(T_ActionViewFile)
                StringToActionType = EnumActionTypes.act_ViewFile

            Case Utilities.StringCleanKeyword(T_ActionArchiveFile)
                StringToActionType = EnumActionTypes.act_ArchiveFile

            Case Utilities.StringCleanKeyword(T_ActionOpenLink)
                StringToActionType = EnumActionTypes.act_OpenLink

            Case Utilities.StringCleanKeyword(T_ActionBrowserPane)
                StringToActionType = EnumActionTypes.act_BrowserPane

            Case Utilities.StringCleanKeyword(T_ActionBrowserDialog)
                StringToActionType = EnumActionTypes.act_BrowserDialog

            Case Utilities.StringCleanKeyword(T_ActionRunMacro)
                StringToActionType = EnumActionTypes.act_RunMacro

            Case Utilities.StringCleanKeyword(T_ActionRunFile)
                StringToActionType = EnumActionTypes.act_RunFile

            Case Utilities.StringCleanKeyword(T_ActionRunAttachedMacro)
                StringToActionType = EnumActionTypes.act_RunAttachedMacro

            Case Utilities.StringCleanKeyword(T_ActionRunCentralTopicMacro)
                StringToActionType = EnumActionTypes.act_RunCentralTopicMacro

            Case Utilities.StringCleanKeyword(T_ActionToggleToken)
                StringToActionType = EnumActionTypes.act_ToggleToken

            Case Utilities.StringCleanKeyword(T_ActionAppInstall)
                StringToActionType = EnumActionTypes.act_AppInstall

            Case Utilities.StringCleanKeyword(T_ActionAppUninstall)
                StringToActionType = EnumActionTypes.act_AppUninstall

            Case Utilities.StringCleanKeyword(T_ActionAppWizard)
                StringToActionType = EnumActionTypes.act_AppWizard

            Case Utilities.StringCleanKeyword(T_ActionSetAppLang)
                StringToActionType = EnumActionTypes.act_SetAppLang

            Case Utilities.StringCleanKeyword(T_ActionResetAppLang)
                StringToActionType = EnumActionTypes.act_ResetAppLang

            Case Utilities.StringCleanKeyword(T_ActionBrowseAppLangs)
                StringToActionType = EnumActionTypes.act_BrowseAppLangs

                'admin commands
            Case Utilities.StringCleanKeyword(T_AdminActionEditOptions)
                StringToActionType = EnumActionTypes.act_AdminEditOptions

            ' A second spelling for the same action: this case and the one above both return
            ' act_AdminEditOptions, so the result cannot show which spelling was used.
            Case Utilities.StringCleanKeyword(T_AdminActionEditSettings)
                StringToActionType = EnumActionTypes.act_AdminEditOptions

            Case Utilities.StringCleanKeyword(T_AdminActionListControls)
                StringToActionType = EnumActionTypes.act_AdminListControls

            Case Utilities.StringCleanKeyword(T_AdminActionListCommands)
                StringToActionType = EnumActionTypes.act_AdminListCommands

            Case Utilities.StringCleanKeyword(T_AdminActionListTokens)
                StringToActionType = EnumActionTypes.act_AdminListTokens

            Case Utilities.StringCleanKeyword(T_AdminActionListAppsMenuTokens)
                StringToActionType = EnumActionTypes.act_AdminListAppsMenuTokens

            Case Utilities.StringCleanKeyword(T_AdminActionListURIs)
                StringToActionType = EnumActionTypes.act_AdminListURIs

            Case Utilities.StringCleanKeyword(T_AdminActionToggleIcon)
                StringToActionType = EnumActionTypes.act_AdminToggleIcon

            Case Utilities.StringCleanKeyword(T_AdminActionRebuild)
                StringToActionType = EnumActionTypes.act_AdminRebuild

            Case Utilities.StringCleanKeyword(T_AdminActionReload)
                StringToActionType = EnumActionTypes.act_AdminReload

            Case Utilities.StringCleanKeyword(T_AdminActionImportXMLFile)
                StringToActionType = EnumActionTypes.act_AdminImportXMLFile

            Case Utilities.StringCleanKeyword(T_AdminActionImportCurrent)
                StringToActionType = EnumActionTypes.act_AdminImportCurrent

            Case Utilities.StringCleanKeyword(T_AdminActionExportXMLFile)
                StringToActionType = EnumActionTypes.act_AdminExportXMLFile

            Case Utilities.StringCleanKeyword(T_AdminActionInsertEvent)
                StringToActionType = EnumActionTypes.act_AdminInsertEvent

            Case Utilities.StringCleanKeyword(T_AdminActionInsertToken)
                StringToActionType = EnumActionTypes.act_AdminInsertToken

            'Edit menu
            Case Utilities.StringCleanKeyword(T_AdminActionInsertRibbonTab)
                StringToActionType = EnumActionTypes.act_AdminInsertRibbonTab

            Case Utilities.StringCleanKeyword(T_AdminActionInsertRibbonGroup)
                StringToActionType = EnumActionTypes.act_AdminInsertRibbonGroup

            Case Utilities.StringCleanKeyword(T_AdminActionInsertRibbonButton)
                StringToActionType = EnumActionTypes.act_AdminInsertRibbonButton

            Case Utilities.StringCleanKeyword(T_AdminActionInsertMenuButton)
                StringToActionType = EnumActionTypes.act_AdminInsertMenuButton

            ' There is no case for T_AdminActionInsertAppInstallNode, so that string returns
            ' act_None from this function.
            Case Utilities.StringCleanKeyword(T_AdminActionInsertFolderInstallNode)
                StringToActionType = EnumActionTypes.act_AdminInsertFolderInstallNode

            Case Utilities.StringCleanKeyword(T_AdminActionInsertFileInstallNode)
                StringToActionType = EnumActionTypes.act_AdminInsertFileInstallNode

            Case Utilities.StringCleanKeyword(T_AdminActionInsertFileUninstallNode)
                StringToActionType = EnumActionTypes.act_AdminInsertFileUninstallNode

            Case Utilities.StringCleanKeyword(T_AdminActionEditProperties)
                StringToActionType = EnumActionTypes.act_AdminEditProperties

            Case Utilities.StringCleanKeyword(T_AdminActionBrowseTokens)
                StringToActionType = EnumActionTypes.act_AdminBrowseTokens

            Case Utilities.StringCleanKeyword(T_AdminActionBrowseMacros)
                StringToActionType = EnumActionTypes.act_AdminBrowseMacros

            Case Utilities.StringCleanKeyword(T_AdminActionBrowseFiles)
                StringToActionType = EnumActionTypes.act_AdminBrowseFiles

            'Task Wizards
            Case Utilities.StringCleanKeyword(T_AdminActionAddApp)
                StringToActionType = EnumActionTypes.act_AdminAddApp

            Case Utilities.StringCleanKeyword(T_AdminActionConvertApp)
                StringToActionType = EnumActionTypes.act_AdminConvertApp

            Case Utilities.StringCleanKeyword(T_AdminActionCopyApp)
                StringToActionType = EnumActionTypes.act_AdminCopyApp

            Case Utilities.StringCleanKeyword(T_AdminActionRenameApp)
                StringToActionType = EnumActionTypes.act_AdminRenameApp

            Case Utilities.StringCleanKeyword(T_AdminActionAddAppFile)
                StringToActionType = EnumActionTypes.act_AdminAddAppFile

            Case Utilities.StringCleanKeyword(T_AdminActionAddAppMacro)
                StringToActionType = EnumActionTypes.act_AdminAddAppMacro

            Case Utilities.StringCleanKeyword(T_AdminActionEditAppFiles)
                StringToActionType = EnumActionTypes.act_AdminEditApp

            Case Utilities.StringCleanKeyword(T_AdminActionAddAppProjectMap)
                StringToActionType = EnumActionTypes.act_AdminAddAppProjectMap

            Case Utilities.StringCleanKeyword(T_AdminActionEditAppProject)
                ' admin.EditAppProject maps to act_AdminEditAppProjectMap; the string and the enum
                ' name differ by the Map suffix.
                StringToActionType = EnumActionTypes.act_AdminEditAppProjectMap

            'Config
            Case Utilities.StringCleanKeyword(T_AdminActionAddAppConfig)
                StringToActionType = EnumActionTypes.act_AdminAddAppConfig

            Case Utilities.StringCleanKeyword(T_AdminActionEditAppConfig)
                StringToActionType = EnumActionTypes.act_AdminEditAppConfig

            'Installer
            Case Utilities.StringCleanKeyword(T_AdminActionAddAppInstaller)
                StringToActionType = EnumActionTypes.act_AdminAddAppInstaller

            Case Utilities.StringCleanKeyword(T_AdminActionEditAppInstaller)
                StringToActionType = EnumActionTypes.act_AdminEditAppInstaller

            Case Utilities.StringCleanKeyword(T_AdminActionExportAppInstaller)
                StringToActionType = EnumActionTypes.act_AdminExportAppInstaller

            Case Utilities.StringCleanKeyword(T_AdminActionRefreshInstaller)
                StringToActionType = EnumActionTypes.act_AdminRefreshInstaller

            Case Utilities.StringCleanKeyword(T_AdminActionPwEncode)
                StringToActionType = EnumActionTypes.act_AdminPwEncode

            Case Utilities.StringCleanKeyword(T_AdminActionEditAttributes)
                StringToActionType = EnumActionTypes.act_AdminEditAttributes

            Case Utilities.StringCleanKeyword(T_AdminActionDebug)
                StringToActionType = EnumActionTypes.act_AdminDebug

            Case Utilities.StringCleanKeyword(T_AdminActionRaiseEvent)
                StringToActionType = EnumActionTypes.act_AdminRaiseEvent

            Case Utilities.StringCleanKeyword(T_AdminActionSignInstaller)
                StringToActionType = EnumActionTypes.act_AdminSignInstaller

            Case Utilities.StringCleanKeyword(T_AdminActionUnsignInstaller)
                StringToActionType = EnumActionTypes.act_AdminUnsignInstaller

            Case Utilities.StringCleanKeyword(T_AdminActionCheckInstaller)
                StringToActionType = EnumActionTypes.act_AdminCheckInstaller

            Case Utilities.StringCleanKeyword(T_AdminActionFactoryReset)
                StringToActionType = EnumActionTypes.act_AdminFactoryReset

            Case Utilities.StringCleanKeyword(T_AdminActionDeleteFile)
                StringToActionType = EnumActionTypes.act_AdminDeleteFile

        End Select

    End Function

    ''' <summary>
    ''' Maps an event type to its configuration string. Case Else covers evt_None,
    ''' evt_DocumentOpenVisible and any undeclared value, including combined bits such as
    ''' evt_AppLoad Or evt_AppUnload (16 + 2048 = 2064). Every one of these gives "None".
    ''' </summary>
    Friend Function EventTypeToString(e_EventType As EnumEventType) As String

        Select Case e_EventType

            Case EnumEventType.evt_Manual
                EventTypeToString = T_Event_Manual
            Case EnumEventType.evt_GetLicence
                EventTypeToString = T_Event_GetLicence

            Case EnumEventType.evt_AppInstalled
                EventTypeToString = T_Event_AppInstalled
            Case EnumEventType.evt_AppLoad
                EventTypeToString = T_Event_AppLoad
            Case EnumEventType.evt_AppUnload
                EventTypeToString = T_Event_AppUnload
            Case EnumEventType.evt_AppEnable
                EventTypeToString = T_Event_AppEnable
            Case EnumEventType.evt_AppDisable
                EventTypeToString = T_Event_AppDisable
            Case EnumEventType.evt_BeforeHyperlink
                EventTypeToString = T_Event_BeforeHyperlink
            Case EnumEventType.evt_BeforeAttachment
                EventTypeToString = T_Event_BeforeAttachment
            Case EnumEventType.evt_BeforeURL
                EventTypeToString = T_Event_BeforeURL

            Case EnumEventType.evt_DocumentNew
                EventTypeToString = T_Event_DocumentNew
            Case EnumEventType.evt_DocumentOpen
                EventTypeToString = T_Event_DocumentOpen
            Case EnumEventType.evt_DocumentActivate
                EventTypeToString = T_Event_DocumentActivate

            Case EnumEventType.evt_InstallerMapOpen
                EventTypeToString = T_Event_InstallerMapOpen
            Case EnumEventType.evt_DocumentInsert
                EventTypeToString = T_Event_DocumentInsert
            Case EnumEventType.evt_DocumentFirstSave
                EventTypeToString = T_Event_DocumentFirstSave
            Case EnumEventType.evt_DocumentAfterSave
                EventTypeToString = T_Event_DocumentAfterSave

            Case EnumEventType.evt_StartupComplete
                EventTypeToString = T_Event_StartupComplete
            Case EnumEventType.evt_FirstStartupComplete
                EventTypeToString = T_Event_FirstStartupComplete
            Case EnumEventType.evt_NoAppsInstalled
                EventTypeToString = T_Event_NoAppsInstalled

            Case EnumEventType.evt_FeatureLevel
                EventTypeToString = T_Event_FeatureLevel

            Case EnumEventType.evt_30Seconds
                EventTypeToString = T_Event_30Seconds
            Case EnumEventType.evt_1Minute
                EventTypeToString = T_Event_1Minute
            Case EnumEventType.evt_2Minutes
                EventTypeToString = T_Event_2Minutes
            Case EnumEventType.evt_5Minutes
                EventTypeToString = T_Event_5Minutes
            Case EnumEventType.evt_10Minutes
                EventTypeToString = T_Event_10Minutes

            Case Else
                EventTypeToString = T_Event_None

        End Select

        Return EventTypeToString

    End Function

    ''' <summary>
    ''' Parse an event string to determine the event type.
    ''' </summary>
    ''' <param name="s_EventType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function StringToEventType(s_EventType As String) As EnumEventType

        ' Preset to evt_None, so text that matches no case, "None" included, returns evt_None. For
        ' example, "DocumentAfterSave" cleans to the same key as T_Event_DocumentAfterSave and
        ' yields evt_DocumentAfterSave (8192), which EventTypeToString turns back into
        ' "DocumentAfterSave".
        StringToEventType = EnumEventType.evt_None

        Select Case Utilities.StringCleanKeyword(s_EventType)

            Case Utilities.StringCleanKeyword(T_Event_Manual)
                StringToEventType = EnumEventType.evt_Manual
            Case Utilities.StringCleanKeyword(T_Event_GetLicence)
                StringToEventType = EnumEventType.evt_GetLicence

            Case Utilities.StringCleanKeyword(T_Event_AppInstalled)
                StringToEventType = EnumEventType.evt_AppInstalled
            Case Utilities.StringCleanKeyword(T_Event_AppLoad)
                StringToEventType = EnumEventType.evt_AppLoad
            Case Utilities.StringCleanKeyword(T_Event_AppUnload)
                StringToEventType = EnumEventType.evt_AppUnload
            Case Utilities.StringCleanKeyword(T_Event_AppEnable)
                StringToEventType = EnumEventType.evt_AppEnable
            Case Utilities.StringCleanKeyword(T_Event_AppDisable)
                StringToEventType = EnumEventType.evt_AppDisable
            Case Utilities.StringCleanKeyword(T_Event_BeforeHyperlink)
                StringToEventType = EnumEventType.evt_BeforeHyperlink
            Case Utilities.StringCleanKeyword(T_Event_BeforeAttachment)
                StringToEventType = EnumEventType.evt_BeforeAttachment
            Case Utilities.StringCleanKeyword(T_Event_BeforeURL)
                StringToEventType = EnumEventType.evt_BeforeURL

            Case Utilities.StringCleanKeyword(T_Event_DocumentInsert)
                StringToEventType = EnumEventType.evt_DocumentInsert
            Case Utilities.StringCleanKeyword(T_Event_DocumentNew)
                StringToEventType = EnumEventType.evt_DocumentNew
            Case Utilities.StringCleanKeyword(T_Event_DocumentOpen)
                StringToEventType = EnumEventType.evt_DocumentOpen
            Case Utilities.StringCleanKeyword(T_Event_DocumentActivate)
                StringToEventType = EnumEventType.evt_DocumentActivate

            Case Utilities.StringCleanKeyword(T_Event_InstallerMapOpen)
                StringToEventType = EnumEventType.evt_InstallerMapOpen
            Case Utilities.StringCleanKeyword(T_Event_DocumentFirstSave)
                StringToEventType = EnumEventType.evt_DocumentFirstSave
            Case Utilities.StringCleanKeyword(T_Event_DocumentAfterSave)
                StringToEventType = EnumEventType.evt_DocumentAfterSave

            Case Utilities.StringCleanKeyword(T_Event_StartupComplete)
                StringToEventType = EnumEventType.evt_StartupComplete
            Case Utilities.StringCleanKeyword(T_Event_FirstStartupComplete)
                StringToEventType = EnumEventType.evt_FirstStartupComplete
            Case Utilities.StringCleanKeyword(T_Event_NoAppsInstalled)
                StringToEventType = EnumEventType.evt_NoAppsInstalled

            Case Utilities.StringCleanKeyword(T_Event_FeatureLevel)
                StringToEventType = EnumEventType.evt_FeatureLevel

            Case Utilities.StringCleanKeyword(T_Event_30Seconds)
                StringToEventType = EnumEventType.evt_30Seconds
            Case Utilities.StringCleanKeyword(T_Event_1Minute)
                StringToEventType = EnumEventType.evt_1Minute
            Case Utilities.StringCleanKeyword(T_Event_2Minutes)
                StringToEventType = EnumEventType.evt_2Minutes
            Case Utilities.StringCleanKeyword(T_Event_5Minutes)
                StringToEventType = EnumEventType.evt_5Minutes
            Case Utilities.StringCleanKeyword(T_Event_10Minutes)
                StringToEventType = EnumEventType.evt_10Minutes

        End Select

    End Function

    ''' <summary>
    ''' Needs the tables that CommonsLoad builds. It finds the code's index in e__MenuCodes and
    ''' reads the name at that index: the raw spelling when b_Raw is True, the lower-case copy
    ''' otherwise. A code not in the table comes back as its integer text, so 99 gives "99", and the
    ''' zero entry gives an empty string because it was stored that way.
    ''' </summary>
    Friend Function MenuCodeToString(e_MenuCode As Mindjet.MindManager.Interop.MmDynamicMenu, Optional b_Raw As Boolean = False) As String
        Dim s_MenuText As String = s__MenuNamesRaw.Item(e__MenuCodes.IndexOf(Mindjet.MindManager.Interop.MmDynamicMenu.mmDynamicMenuNone))
        If e__MenuCodes.Contains(e_MenuCode) Then
            If b_Raw Then
                s_MenuText = s__MenuNamesRaw.Item(e__MenuCodes.IndexOf(e_MenuCode))
            Else
                s_MenuText = s__MenuNames.Item(e__MenuCodes.IndexOf(e_MenuCode))
            End If
        Else
            s_MenuText = (CInt(e_MenuCode)).ToString
        End If
        Return s_MenuText
    End Function

    ''' <summary>
    ''' Accepts a menu name or a number. The input is cleaned and looked up among the lower-cased
    ''' names, so it matches only when the cleaned text equals that lower-case name. Failing that,
    ''' integer text is accepted when it is one of the table's codes, so "17" returns code 17.
    ''' Unknown names and numbers outside the table return mmDynamicMenuNone.
    ''' </summary>
    Friend Function StringToMenuCode(s_MenuName As String) As Mindjet.MindManager.Interop.MmDynamicMenu
        Dim e_MenuCode As Mindjet.MindManager.Interop.MmDynamicMenu = Mindjet.MindManager.Interop.MmDynamicMenu.mmDynamicMenuNone
        s_MenuName = Utilities.StringCleanKeyword(s_MenuName)
        If s_MenuName.Length > 0 Then
            If s__MenuNames.Contains(s_MenuName) Then
                ' IndexOf returns the first matching position, so if two entries ever shared a
                ' name, the earlier entry in the table would win.
                e_MenuCode = e__MenuCodes(s__MenuNames.IndexOf(s_MenuName))
            Else
                Dim i_MenuCode As Integer
                ' TryParse rejects any text that is not an integer. The Contains test then stops a
                ' valid integer that is not in the table from being returned.
                If Integer.TryParse(s_MenuName, i_MenuCode) Then
                    If e__MenuCodes.Contains(CType(i_MenuCode, Mindjet.MindManager.Interop.MmDynamicMenu)) Then
                        e_MenuCode = CType(i_MenuCode, Mindjet.MindManager.Interop.MmDynamicMenu)
                    End If
                End If
            End If
        End If
        Return e_MenuCode
    End Function

    ''' <summary>
    ''' Returns display labels, not the XML element names held in the T_XML_Element_ constants; for
    ''' example this gives "Ribbon Tab" where the schema uses "ribbonTab".
    ''' </summary>
    Friend Function ConfigElementTypeToString(e_ConfigElementType As EnumConfigElementType) As String

        Select Case e_ConfigElementType
            Case EnumConfigElementType.cet_Application
                ConfigElementTypeToString = "App" 'alt "Shared App"
            Case EnumConfigElementType.cet_TextToken
                ConfigElementTypeToString = "Text token"
            Case EnumConfigElementType.cet_AppEvent
                ConfigElementTypeToString = "Event"
            Case EnumConfigElementType.cet_RibbonTab
                ConfigElementTypeToString = "Ribbon Tab"
            Case EnumConfigElementType.cet_RibbonGroup
                ConfigElementTypeToString = "Ribbon Group"
            Case EnumConfigElementType.cet_RibbonButton
                ConfigElementTypeToString = "Ribbon Button"
            Case EnumConfigElementType.cet_MenuButton
                ConfigElementTypeToString = "Menu Button"
            Case EnumConfigElementType.cet_AppInstallNode
                ConfigElementTypeToString = "App Install Node"
            Case EnumConfigElementType.cet_FolderInstallNode
                ConfigElementTypeToString = "Folder Install Node"
            Case EnumConfigElementType.cet_FileInstallNode
                ConfigElementTypeToString = "File Install Node"
            Case EnumConfigElementType.cet_FileUninstallNode
                ConfigElementTypeToString = "File Uninstall Node"
            Case Else
                ConfigElementTypeToString = "Unknown"
        End Select

        Return ConfigElementTypeToString

    End Function

    ''' <summary>
    ''' tef_None, and any value not listed, returns "none". Each case handles one distinct value, so
    ''' the order of the cases does not affect the result.
    ''' </summary>
    Friend Function TokenEditFormatToString(e_TokenFormat As enumTokenEditFormat) As String

        Select Case e_TokenFormat
            Case enumTokenEditFormat.tef_Number
                Return T_EditFormat_Number
            Case enumTokenEditFormat.tef_Integer
                Return T_EditFormat_Integer
            Case enumTokenEditFormat.tef_Boolean
                Return T_EditFormat_Boolean
            Case enumTokenEditFormat.tef_File
                Return T_EditFormat_File
            Case enumTokenEditFormat.tef_Folder
                Return T_EditFormat_Folder
            Case enumTokenEditFormat.tef_Text
                Return T_EditFormat_Text
            Case Else
                Return T_EditFormat_None
        End Select

    End Function

    ''' <summary>
    ''' Both sides are cleaned before comparison, so "integer" returns tef_Integer. Text that cleans
    ''' to none of the six keys, "none" included, falls to tef_None, which TokenEditFormatToString
    ''' then turns into "none".
    ''' </summary>
    Friend Function StringToTokenEditFormat(s_Format As String) As enumTokenEditFormat

        Select Case Utilities.StringCleanKeyword(s_Format)
            Case Utilities.StringCleanKeyword(T_EditFormat_Number)
                Return enumTokenEditFormat.tef_Number
            Case Utilities.StringCleanKeyword(T_EditFormat_Integer)
                Return enumTokenEditFormat.tef_Integer
            Case Utilities.StringCleanKeyword(T_EditFormat_Boolean)
                Return enumTokenEditFormat.tef_Boolean
            Case Utilities.StringCleanKeyword(T_EditFormat_File)
                Return enumTokenEditFormat.tef_File
            Case Utilities.StringCleanKeyword(T_EditFormat_Folder)
                Return enumTokenEditFormat.tef_Folder
            Case Utilities.StringCleanKeyword(T_EditFormat_Text)
                Return enumTokenEditFormat.tef_Text
            Case Else
                Return enumTokenEditFormat.tef_None
        End Select

    End Function

    ''' <summary>
    ''' Only three values have a case of their own; rep_Ask, and any undeclared integer value, both
    ''' return "Ask".
    ''' </summary>
    Friend Function UpdateExistingToString(e_UpdateExisting As enumUpdateExisting) As String

        Select Case e_UpdateExisting

            Case Commons.enumUpdateExisting.rep_Never
                Return T_UpdateExisting_Never
            Case Commons.enumUpdateExisting.rep_Noedit
                Return T_UpdateExisting_NoEdit
            Case Commons.enumUpdateExisting.rep_Always
                Return T_UpdateExisting_Always
            Case Else
                Return T_UpdateExisting_Ask
        End Select

    End Function

    ''' <summary>
    ''' Mirror of UpdateExistingToString: unmatched or misspelt text becomes rep_Ask, so an
    ''' unrecognised updateExisting value is read as rep_Ask, neither rep_Never nor rep_Always.
    ''' </summary>
    Friend Function StringToUpdateExisting(s_Permission As String) As enumUpdateExisting

        Select Case Utilities.StringCleanKeyword(s_Permission)

            Case Utilities.StringCleanKeyword(T_UpdateExisting_Never)
                Return enumUpdateExisting.rep_Never
            Case Utilities.StringCleanKeyword(T_UpdateExisting_NoEdit)
                Return enumUpdateExisting.rep_Noedit
            Case Utilities.StringCleanKeyword(T_UpdateExisting_Always)
                Return enumUpdateExisting.rep_Always
            Case Else
                Return enumUpdateExisting.rep_Ask
        End Select

    End Function

    ''' <summary>
    ''' Maps a culture tag to a display label by direct string comparison, with no
    ''' StringCleanKeyword call. An unknown tag comes back unchanged, so "pt-BR" returns "pt-BR".
    ''' </summary>
    Friend Function IETFToString(s_IETF As String) As String

        Select Case s_IETF
            Case T_IETF_Default
                Return "US English"
            Case "de-DE"
                Return "Deutsch"
            Case "fr-FR"
                Return "Français"
            Case "nl-NL"
                Return "Nederlands"
            Case "es-ES"
                Return "Español"
            Case "ja-JP"
                Return "日本語"
            Case "zh-CN"
                Return "中国人"
            Case Else
                'should never reach this
                Return s_IETF
        End Select

    End Function

    ''' <summary>
    ''' Reverse of IETFToString over the same labels, plus the extra label "English (US)"; both
    ''' English labels return the default tag. Because IETFToString returns "US English", any of the
    ''' seven listed tags converted to a label and back comes out unchanged. Any other label is
    ''' returned as given.
    ''' </summary>
    Friend Function StringToIETF(s_Local As String) As String

        Select Case s_Local
            Case "English (US)", "US English"
                Return T_IETF_Default
            Case "Deutsch"
                Return "de-DE"
            Case "Français"
                Return "fr-FR"
            Case "Nederlands"
                Return "nl-NL"
            Case "Español"
                Return "es-ES"
            Case "日本語"
                Return "ja-JP"
            Case "中国人"
                Return "zh-CN"
            Case Else
                'should never reach this
                Return s_Local
        End Select

    End Function

    ''' <summary>
    ''' Counts the command subkeys under the Commands key and compares that count with
    ''' o__CommandCache.ActiveSessionList. It returns True unless there are more than 500 subkeys,
    ''' or more than 100 beyond the active list. In either case it appends a warning with the counts
    ''' and the HKCU path to s_Warnings and returns False.
    ''' </summary>
    Public Function H7861Workaround2(ByRef s_Errors As String, ByRef s_Warnings As String) As Boolean

        ' The ProgID here is the fixed literal "AppStudio.26.Connect", not T_M126_ProgID, and the
        ' major version comes from Utilities.MindManagerVersionMajor, so the path follows the
        ' running major version.
        Dim s_BaseRegKey As String = String.Format(T_CommandsRegKey, Utilities.MindManagerVersionMajor, "AppStudio.26.Connect")
        Dim s_Keys As String() = New String() {}

        ' Starts True; only the limit test or the exception handler lowers it.
        H7861Workaround2 = True

        Try

            Using o_CommandsKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(s_BaseRegKey)
                ' OpenSubKey without a writable flag opens the key read-only, and the Using block
                ' closes it as soon as the names are read.
                s_Keys = o_CommandsKey.GetSubKeyNames
            End Using
            ' Dead keys are estimated as total subkeys minus active entries, without comparing
            ' names. With 620 subkeys and 480 active entries this gives 140, which exceeds the 100
            ' limit. If the active list is the longer one, the result is negative and only the 500
            ' test can fail.
            Dim n_DeadKeys As Integer = s_Keys.Length - Commons.o__CommandCache.ActiveSessionList.Count
            ' VB Or evaluates both sides, and either limit alone makes the result False. With 300
            ' subkeys and 250 active entries, 50 dead keys pass both tests.
            If s_Keys.Length > 500 Or n_DeadKeys > 100 Then
                H7861Workaround2 = False
                ' Placeholders: {0} is the line break, {1} the total subkey count, {2} the dead
                ' count, and {3} the key path shown after HKCU\.
                Utilities.StringAppendLine(s_Warnings, String.Format("WARNING: System Registry contains {1} commands, of which {2} are unregistered orphans.{0}{0}To resolve, delete some or all subkeys in this key:{0}HKCU\{3}", vbCrLf, s_Keys.Length.ToString, n_DeadKeys.ToString, s_BaseRegKey))
            End If

        Catch ex As Exception
            ' Any exception lands here and turns the result to False. That includes a missing key,
            ' where OpenSubKey returns Nothing and the GetSubKeyNames call then throws.
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod().Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            H7861Workaround2 = False
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Deletes one command subkey by name under the same Commands key, with both keys opened
    ''' writable. A missing base key or subkey makes this a silent no-op. Other failures go to the
    ''' error form, such as the subkey having child keys, which DeleteSubKey refuses with
    ''' InvalidOperationException.
    ''' </summary>
    Public Sub H7861Workaround3(s_CommandKey As String)

        Dim o_BaseKey As Microsoft.Win32.RegistryKey = Nothing

        Try

            o_BaseKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(String.Format(T_CommandsRegKey, Utilities.MindManagerVersionMajor, "AppStudio.26.Connect"), True)
            '- delete dead subkey
            If o_BaseKey IsNot Nothing Then
                Dim o_CmdKey As Microsoft.Win32.RegistryKey = o_BaseKey.OpenSubKey(s_CommandKey, True)
                If o_CmdKey IsNot Nothing Then
                    ' The subkey is opened only to confirm it exists, and it is closed before
                    ' DeleteSubKey runs with throwOnMissingSubKey True, so no handle to it is left
                    ' open by this method.
                    o_CmdKey.Close()
                    o_BaseKey.DeleteSubKey(s_CommandKey, True)
                End If
            End If

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod().Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
        Finally
            ' The base key is closed in Finally, so it is released whether or not the delete
            ' succeeded.
            If o_BaseKey IsNot Nothing Then
                o_BaseKey.Close()
            End If
            o_BaseKey = Nothing
        End Try

    End Sub

End Module
