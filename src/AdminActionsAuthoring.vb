#Region "Imports"

Imports Mindjet.MindManager.Interop
Imports System.IO
Imports System.Reflection
#End Region ' Imports

''' <summary>
''' Authoring half of the admin actions: configuration XML and configuration maps, element and
''' installer node insertion, editors and browsers, app folders and their files, App Sharing Maps
''' and their signatures. Each action takes (app, caption, args, document, object) and returns
''' True when done, refused with its own message or cancelled, False when it failed; as in
''' BasicActions, args(0) is the keyword and parameters start at index 1.
''' </summary>
Partial Friend Module AdminActions

#Region "Authoring - Configuration XML and maps"

    ''' <summary>
    ''' admin.ImportXML [app]: reads the app's configuration XML and writes it into the active
    ''' configuration map of that app, or into a new map.
    ''' </summary>
    Friend Function AdminActionImportXMLFile(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        Try
            Dim o_AppInfo As AppInfo = AdminAppInfoChoose(s_Caption, as_Args, 1, TriState.UseDefault, AdminDocument(m_Document))
            If o_AppInfo Is Nothing Then Return True
            Using o_XMLApp As App = AdminAppLoad(o_AppInfo)
                Return o_XMLApp IsNot Nothing AndAlso AdminConfigMapWrite(o_XMLApp, AdminConfigMapTarget(AdminDocument(m_Document), o_AppInfo.Caption))
            End Using
        Catch ex As Exception
            ErrorFormShow(MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' admin.ImportCurrent [app]: writes the app as loaded now into its configuration map.
    ''' </summary>
    Friend Function AdminActionImportCurrent(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        Try
            Dim o_AppInfo As AppInfo = AdminAppInfoChoose(s_Caption, as_Args, 1, TriState.UseDefault, AdminDocument(m_Document))
            If o_AppInfo Is Nothing Then Return True
            Dim o_LoadedApp As App = If(o_AppInfo.IsBaseApp, o__BaseApp, o_AppInfo.App)
            If o_LoadedApp Is Nothing Then
                Utilities.MessageBox(String.Format("App ""{0}"" is not loaded.", o_AppInfo.Caption), MsgBoxStyle.Exclamation)
                Return True
            End If
            Return AdminConfigMapWrite(o_LoadedApp, AdminConfigMapTarget(AdminDocument(m_Document), o_AppInfo.Caption))
        Catch ex As Exception
            ErrorFormShow(MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' admin.ExportXML: writes the active configuration map to its app's configuration XML,
    ''' keeping My.Settings.PreviousBuilds copies of the previous file, and queues a reload.
    ''' </summary>
    Friend Function AdminActionExportXMLFile(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        Try
            m_Document = AdminDocument(m_Document)
            If Not DocumentIsConfigurationMap(m_Document) Then
                Utilities.MessageBox("The active map is not a configuration map.", MsgBoxStyle.Exclamation)
                Return True
            End If
            Dim s_File As String = AdminConfigFileWrite(m_Document, Nothing)
            ' A job running in the common form (admin.Rebuild) reloads by itself.
            If s_File.Length > 0 AndAlso o__CommonForm Is Nothing Then
                AdminReloadEnqueue(o_App, s_Caption, as_Args)
            End If
            Return s_File.Length > 0
        Catch ex As Exception
            ErrorFormShow(MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            Return False
        End Try
    End Function

#End Region ' Authoring - Configuration XML and maps

#Region "Authoring - Configuration map editing"

    ''' <summary>
    ''' act_AdminSelectTopic (queued by the element writers): args(1) is the GUID of the topic to
    ''' select and show.
    ''' </summary>
    Friend Function AdminActionSelectTopic(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        Return Utilities.DocumentNavigateToMarker(AdminDocument(m_Document), Nothing, "", "", AdminArg(as_Args, 1))
    End Function

    ''' <summary>
    ''' admin.EditProperties: the Property Editor on the given or selected topic.
    ''' </summary>
    Friend Function AdminActionEditProperties(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        m_Document = AdminDocument(m_Document)
        If m_Document Is Nothing Then Return False
        Using o_Form As New ElementEditorForm(AdminTopic(m_Document, m_Object))
            Utilities.FormShowDialog(o_Form)
        End Using
        Return True
    End Function

    ''' <summary>
    ''' admin.EditAttributes: the attributes of the selected topic, or of the map when no topic
    ''' is selected.
    ''' </summary>
    Friend Function AdminActionEditAttributes(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        m_Document = AdminDocument(m_Document)
        If m_Document Is Nothing Then Return False
        Using o_Form As New AttributesEditorForm(StringAssert(s_Caption), m_Document, AdminTopic(m_Document, m_Object))
            Utilities.FormShowDialog(o_Form)
        End Using
        Return True
    End Function

    Friend Function AdminActionBrowseTokens(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        ' Nothing lets the browser take the app of the active map's folder.
        Return AdminActionBrowseTokens(Nothing)
    End Function

    Friend Function AdminActionBrowseMacros(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        Return AdminActionBrowseMacros(Nothing)
    End Function

    Friend Function AdminActionBrowseFiles(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        Return AdminActionBrowseFiles(Nothing)
    End Function

    ''' <summary>
    ''' Token browser for the app (Nothing: the app of the active map's folder, else the base app).
    ''' </summary>
    Friend Function AdminActionBrowseTokens(o_App As App) As Boolean
        Return AdminItemBrowserShow(Nothing, o_App, ItemBrowserForm.EnumBrowseItemType.bit_Token)
    End Function

    Friend Function AdminActionBrowseMacros(o_AppInfo As AppInfo) As Boolean
        Return AdminItemBrowserShow(o_AppInfo, Nothing, ItemBrowserForm.EnumBrowseItemType.bit_Macro)
    End Function

    Friend Function AdminActionBrowseFiles(o_AppInfo As AppInfo) As Boolean
        Return AdminItemBrowserShow(o_AppInfo, Nothing, ItemBrowserForm.EnumBrowseItemType.bit_File)
    End Function

    Friend Function AdminActionPwEncode(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        Return AdminActionPwEncode()
    End Function

    ''' <summary>
    ''' Encodes a map password for use in OpenFile and OpenFilefromToken arguments, through
    ''' Licences.PwEncode, and shows the result for copying. Needs the corporate developer level,
    ''' as the editor's PwEncode button does.
    ''' </summary>
    Friend Function AdminActionPwEncode() As Boolean
        If Not o__Licences.FeatureLevelCheck(T_BaseAppFLA, Licence.enumFeatureLevel.flv_CorporateDeveloper) Then
            Utilities.MessageBox(String.Format("Invalid {0} licence key for this action", My.Resources.T_BaseAppNameShort), MsgBoxStyle.Exclamation)
            Return True
        End If
        Dim s_Password As String = InputBox(String.Format("Map password to encode ({0} letters or digits):", Licences.N_PwEncode), T_AdminActionPwEncode).Trim
        If s_Password.Length = 0 Then Return True
        Dim s_Encoded As String = o__Licences.PwEncode(s_Password)
        If s_Encoded.Length = 0 Then
            Utilities.MessageBox(String.Format("The password must have exactly {0} letters or digits.", Licences.N_PwEncode), MsgBoxStyle.Exclamation)
            Return True
        End If
        AdminInfoShow(T_AdminActionPwEncode, s_Encoded, InfoForm.EnumInfoFormType.ift_Info)
        Return True
    End Function

#End Region ' Authoring - Configuration map editing

#Region "Authoring - Apps"

    ''' <summary>
    ''' admin.AddApp [config map template [, sharing map template]]: a new read-write app folder
    ''' with its configuration map, configuration XML and App Sharing Map, then a reload.
    ''' </summary>
    Friend Function AdminActionAddApp(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        Try
            If Not o__CommonAppInfos.AssertAppsFolder() Then Return False
            Dim s_Name As String = AdminAppNameAsk(s_Caption, o__CommonAppInfos.GetNewAppName("New App"))
            If s_Name.Length = 0 Then Return False
            Dim s_Folder As String = Path.Combine(o__CommonAppInfos.AppsFolder, s_Name)
            Directory.CreateDirectory(s_Folder)
            InstallerUtilities.AppSetReadWrite(s_Folder)
            ' The configuration map comes first; the XML is written from it.
            Dim m_ConfigMap As Document = AdminMapNew(AdminTemplate(o_App, as_Args, 1, T_TokenAppConfigTemplate), String.Format(T_ConfigFileTemplate, s_Name))
            If Not DocumentIsConfigurationMap(m_ConfigMap) Then
                Using o_NewApp As New App(o__BaseApp, s_Name)
                    AdminConfigMapWrite(o_NewApp, m_ConfigMap)
                End Using
            End If
            TopicSetConfigPropertyAsString(m_ConfigMap.CentralTopic, "name", s_Name)
            m_ConfigMap.SaveAs(Path.Combine(s_Folder, AppGetConfigMap(s_Name)), True)
            o__CommonAppInfos.Reload()
            Dim o_AppInfo As AppInfo = o__CommonAppInfos.ItemByCaption(s_Name)
            If AdminConfigFileWrite(m_ConfigMap, o_AppInfo).Length = 0 Then Return False
            AdminInstallerMapAdd(o_App, o_AppInfo, AdminArg(as_Args, 2), s_Caption)
            AppSetAsMRU(s_Name)
            AdminReloadEnqueue(o_App, s_Caption, as_Args)
            m_ConfigMap.Activate()
            Return True
        Catch ex As Exception
            ErrorFormShow(MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' admin.ConvertApp: marks an installed app read-write (the block-install file keeps installs
    ''' from overwriting it) and gives it a configuration map.
    ''' </summary>
    Friend Function AdminActionConvertApp(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        Try
            Dim o_AppInfo As AppInfo = AdminAppInfoChoose(s_Caption, as_Args, 1, TriState.False)
            If o_AppInfo Is Nothing Then Return False
            If Utilities.MessageBox(String.Format("Convert App ""{0}"" for development?{1}Installing the App will no longer update its folder.", o_AppInfo.Caption, vbCrLf), MsgBoxStyle.OkCancel Or MsgBoxStyle.Question) <> MsgBoxResult.Ok Then Return False
            InstallerUtilities.AppSetReadWrite(o_AppInfo.Folder)
            o__CommonAppInfos.Reload()
            AdminActionAddAppConfig(o_App, s_Caption, New String() {"", o_AppInfo.Caption}, m_Document, m_Object)
            AdminReloadEnqueue(o_App, s_Caption, as_Args)
            Return True
        Catch ex As Exception
            ErrorFormShow(MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' admin.CopyApp [app]: copies an app folder under a new name, with a new app GUID, renamed
    ''' app files and no App Sharing Map or install timestamp of the original.
    ''' </summary>
    Friend Function AdminActionCopyApp(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        Try
            Dim o_AppInfo As AppInfo = AdminAppInfoChoose(s_Caption, as_Args, 1, TriState.UseDefault)
            If o_AppInfo Is Nothing Then Return False
            Dim s_Name As String = AdminAppNameAsk(s_Caption, o__CommonAppInfos.GetNewAppName(o_AppInfo.Caption))
            If s_Name.Length = 0 Then Return False
            Dim s_Folder As String = Path.Combine(o__CommonAppInfos.AppsFolder, s_Name)
            My.Computer.FileSystem.CopyDirectory(o_AppInfo.Folder, s_Folder)
            For Each s_File As String In New String() {AppGetInstallerMap(o_AppInfo.Caption), InstallerUtilities.T_TimestampFile}
                If File.Exists(Path.Combine(s_Folder, s_File)) Then File.Delete(Path.Combine(s_Folder, s_File))
            Next
            AdminAppRename(s_Folder, o_AppInfo.Caption, s_Name, True)
            InstallerUtilities.AppSetReadWrite(s_Folder)
            AppSetAsMRU(s_Name)
            AdminReloadEnqueue(o_App, s_Caption, as_Args)
            Return True
        Catch ex As Exception
            ErrorFormShow(MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' admin.RenameApp [app]: renames a read-write app's folder, its app files and the name in
    ''' its configuration XML. Refused while a map of the app is open.
    ''' </summary>
    Friend Function AdminActionRenameApp(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        Try
            Dim o_AppInfo As AppInfo = AdminAppInfoChoose(s_Caption, as_Args, 1, TriState.True)
            If o_AppInfo Is Nothing Then Return False
            For Each m_Open As Document In ConnectFunctions.m__MindManager.AllDocuments
                If m_Open.FullName.StartsWith(FolderCleanName(o_AppInfo.Folder), StringComparison.OrdinalIgnoreCase) Then
                    Utilities.MessageBox(String.Format("Close {0} first.", m_Open.Name), MsgBoxStyle.Exclamation)
                    Return False
                End If
            Next
            Dim s_Name As String = AdminAppNameAsk(s_Caption, o_AppInfo.Caption)
            If s_Name.Length = 0 Then Return False
            Dim s_Folder As String = Path.Combine(o__CommonAppInfos.AppsFolder, s_Name)
            Directory.Move(o_AppInfo.Folder, s_Folder)
            AdminAppRename(s_Folder, o_AppInfo.Caption, s_Name, False)
            AppSetAsMRU(s_Name)
            AdminReloadEnqueue(o_App, s_Caption, as_Args)
            Return True
        Catch ex As Exception
            ErrorFormShow(MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' admin.AddAppFile "file template" [, "file description" [, "target filename"]]: copies the
    ''' template into a chosen app's folder under a name the user confirms, then opens it.
    ''' </summary>
    Friend Function AdminActionAddAppFile(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        Try
            Dim s_Template As String = AdminArg(as_Args, 1)
            If s_Template.Length = 0 OrElse Not FileResolve(s_Template, If(o_App, o__BaseApp)) Then
                Utilities.MessageBox(String.Format("File template ""{0}"" not found.", s_Template), MsgBoxStyle.Exclamation)
                Return False
            End If
            Dim o_AppInfo As AppInfo = AdminAppInfoChoose(s_Caption, Nothing, 1, TriState.UseDefault)
            If o_AppInfo Is Nothing Then Return False
            Dim s_Target As String = AdminArg(as_Args, 3)
            If s_Target.Length = 0 Then s_Target = Path.GetFileName(s_Template)
            s_Target = Path.Combine(o_AppInfo.Folder, o_AppInfo.GetNewFileName(Path.GetFileNameWithoutExtension(s_Target), Path.GetExtension(s_Target)))
            Dim s_Filter As String = String.Empty
            FileBuildFilter(s_Filter, If(AdminArg(as_Args, 2).Length > 0, AdminArg(as_Args, 2), Path.GetExtension(s_Target)), Path.GetExtension(s_Target))
            If Not FileBrowseToSave(s_Caption, s_Target, s_Filter, True) Then Return False
            File.Copy(s_Template, s_Target, True)
            DocumentOpen(s_Target, "", "")
            Return True
        Catch ex As Exception
            ErrorFormShow(MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' admin.AddAppMacro [app [, macro template]]: "&lt;App&gt; Macro.mmbas" from the template
    ''' ({file.macrotemplate} by default), opened for editing.
    ''' </summary>
    Friend Function AdminActionAddAppMacro(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        Try
            Dim o_AppInfo As AppInfo = AdminAppInfoChoose(s_Caption, as_Args, 1, TriState.UseDefault)
            If o_AppInfo Is Nothing Then Return False
            Dim s_Template As String = AdminTemplate(o_App, as_Args, 2, T_TokenMacroTemplate)
            If s_Template.Length = 0 Then
                Utilities.MessageBox(String.Format("Macro template ""{0}"" not found.", If(AdminArg(as_Args, 2).Length > 0, AdminArg(as_Args, 2), StringWrapToken(T_TokenMacroTemplate))), MsgBoxStyle.Exclamation)
                Return False
            End If
            Dim s_File As String = o_AppInfo.GetNewFileName(String.Format(T_MacroFileTemplate, o_AppInfo.Caption), T_MacroFileExt)
            File.Copy(s_Template, Path.Combine(o_AppInfo.Folder, s_File))
            FileShell(o_AppInfo.Folder, s_File, "", "edit")
            Return True
        Catch ex As Exception
            ErrorFormShow(MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' admin.EditApp [app]: browse the app's folder and open the files picked.
    ''' </summary>
    Friend Function AdminActionEditApp(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        Dim o_AppInfo As AppInfo = AdminAppInfoChoose(s_Caption, as_Args, 1, TriState.UseDefault)
        If o_AppInfo Is Nothing Then Return False
        Dim s_Filter As String = String.Empty
        FileBuildFilter(s_Filter, My.Resources.AppStudio.T_Common_AllFiles, "*")
        Return ActionEditFiles(FolderAssertTrailingBackslash(o_AppInfo.Folder), s_Filter, String.Format("{0} - {1}", s_Caption, o_AppInfo.Caption), "", "")
    End Function

    ''' <summary>
    ''' admin.AddAppProjectMap [app [, project map template]]: "-&lt;App&gt; project.mmap" from the
    ''' template ({file.appprojecttemplate} by default); an existing one is opened instead.
    ''' </summary>
    Friend Function AdminActionAddAppProjectMap(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        Try
            Dim o_AppInfo As AppInfo = AdminAppInfoChoose(s_Caption, as_Args, 1, TriState.UseDefault)
            If o_AppInfo Is Nothing Then Return False
            Dim s_File As String = Path.Combine(o_AppInfo.Folder, AppGetProjectFilename(o_AppInfo.Caption, T_MapFileExt))
            If File.Exists(s_File) Then Return DocumentOpen(s_File, "", "") IsNot Nothing
            AdminMapNew(AdminTemplate(o_App, as_Args, 2, T_TokenAppProjectTemplate), String.Format(T_ProjectFileTemplate, o_AppInfo.Caption)).SaveAs(s_File, True)
            Return True
        Catch ex As Exception
            ErrorFormShow(MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' admin.EditAppProject [app]: opens the app's project map, adding it when missing.
    ''' </summary>
    Friend Function AdminActionEditAppProjectMap(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        Return AdminActionAddAppProjectMap(o_App, s_Caption, New String() {"", AdminArg(as_Args, 1)}, m_Document, m_Object)
    End Function

    ''' <summary>
    ''' admin.AddAppConfig [app [, configuration map template]]: the app's configuration map
    ''' ({file.appconfigtemplate} by default) filled from its configuration XML; an existing map
    ''' is opened instead.
    ''' </summary>
    Friend Function AdminActionAddAppConfig(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        Try
            Dim o_AppInfo As AppInfo = AdminAppInfoChoose(s_Caption, as_Args, 1, TriState.UseDefault)
            If o_AppInfo Is Nothing Then Return False
            If File.Exists(o_AppInfo.ConfigMap) Then Return DocumentOpen(o_AppInfo.ConfigMap, "", "") IsNot Nothing
            Using o_XMLApp As App = AdminAppLoad(o_AppInfo)
                If o_XMLApp Is Nothing Then Return False
                Dim m_ConfigMap As Document = AdminMapNew(AdminTemplate(o_App, as_Args, 2, T_TokenAppConfigTemplate), String.Format(T_ConfigFileTemplate, o_AppInfo.Caption))
                If Not AdminConfigMapWrite(o_XMLApp, m_ConfigMap) Then Return False
                m_ConfigMap.SaveAs(o_AppInfo.ConfigMap, True)
            End Using
            Return True
        Catch ex As Exception
            ErrorFormShow(MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' admin.EditAppConfig [app]: opens the app's configuration map, adding it when missing.
    ''' </summary>
    Friend Function AdminActionEditAppConfig(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        Return AdminActionAddAppConfig(o_App, s_Caption, New String() {"", AdminArg(as_Args, 1)}, m_Document, m_Object)
    End Function

#End Region ' Authoring - Apps

#Region "Authoring - App Sharing Maps"

    ''' <summary>
    ''' admin.AddAppInstaller [app [, sharing map template]]: a new App Sharing Map built from the
    ''' app folder; an existing one is archived first.
    ''' </summary>
    Friend Function AdminActionAddAppInstaller(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        Try
            Dim o_AppInfo As AppInfo = AdminAppInfoChoose(s_Caption, as_Args, 1, TriState.UseDefault)
            If o_AppInfo Is Nothing Then Return False
            If File.Exists(o_AppInfo.InstallerMap) Then
                If Utilities.MessageBox(String.Format("Replace the {0} of App ""{1}""?{2}The present one is archived.", T_InstallerMap, o_AppInfo.Caption, vbCrLf), MsgBoxStyle.OkCancel Or MsgBoxStyle.Question) <> MsgBoxResult.Ok Then Return False
                If Not FileArchive(o_AppInfo.InstallerMap) Then Return False
                ' Archives take the block prefix, so that the new map does not carry them.
                For Each s_Archive As String In Directory.GetFiles(o_AppInfo.Folder, Path.GetFileNameWithoutExtension(o_AppInfo.InstallerMap) & " (*" & T_MapFileExt)
                    File.Move(s_Archive, Path.Combine(o_AppInfo.Folder, StringAssertBlockPrefix(Path.GetFileName(s_Archive))))
                Next
            End If
            Return AdminInstallerMapAdd(o_App, o_AppInfo, AdminArg(as_Args, 2), s_Caption)
        Catch ex As Exception
            ErrorFormShow(MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' admin.EditAppInstaller [app]: opens the app's App Sharing Map, adding it when missing.
    ''' </summary>
    Friend Function AdminActionEditAppInstaller(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        Try
            Dim o_AppInfo As AppInfo = AdminAppInfoChoose(s_Caption, as_Args, 1, TriState.UseDefault)
            If o_AppInfo Is Nothing Then Return False
            If File.Exists(o_AppInfo.InstallerMap) Then Return DocumentOpen(o_AppInfo.InstallerMap, "", "") IsNot Nothing
            Return AdminInstallerMapAdd(o_App, o_AppInfo, "", s_Caption)
        Catch ex As Exception
            ErrorFormShow(MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            Return False
        End Try
    End Function

    Friend Function AdminActionExportAppInstaller(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        Return AdminActionExportAppInstaller(AdminDocument(m_Document), False)
    End Function

    ''' <summary>
    ''' Exports the app's folder into its App Sharing Map and saves it: into m_Document (Nothing:
    ''' the active map) when that is an App Sharing Map, else into the app's map, opened or new.
    ''' The app is the one the map names, else chosen. Without b_Confirmed the user is asked first;
    ''' the AppWizard's refresh passes its own confirmation.
    ''' </summary>
    Friend Function AdminActionExportAppInstaller(m_Document As Document, ByRef b_Confirmed As Boolean) As Boolean
        Try
            Dim s_AppName As String = String.Empty
            If m_Document Is Nothing Then m_Document = ConnectFunctions.m__MindManager.ActiveDocument
            If DocumentIsInstallerMap(m_Document) Then
                InstallerModule.DocumentFindAppName(m_Document, s_AppName)
            Else
                m_Document = Nothing
            End If
            Dim o_AppInfo As AppInfo = AdminAppInfoChoose(T_InstallerMap, New String() {"", s_AppName}, 1, TriState.UseDefault)
            If o_AppInfo Is Nothing Then Return False
            If Not b_Confirmed Then
                b_Confirmed = (Utilities.MessageBox(String.Format("Export the files of App ""{0}"" to its {1}?", o_AppInfo.Caption, T_InstallerMap), MsgBoxStyle.OkCancel Or MsgBoxStyle.Question) = MsgBoxResult.Ok)
                If Not b_Confirmed Then Return False
            End If
            If m_Document Is Nothing AndAlso File.Exists(o_AppInfo.InstallerMap) Then m_Document = DocumentOpen(o_AppInfo.InstallerMap, "", "")
            If m_Document Is Nothing Then Return AdminInstallerMapAdd(Nothing, o_AppInfo, "", T_InstallerMap)
            If Not AdminInstallerMapWrite(o_AppInfo, m_Document, T_InstallerMap) Then Return False
            If DocumentIsSaved(m_Document) Then m_Document.Save() Else m_Document.SaveAs(o_AppInfo.InstallerMap, True)
            Return True
        Catch ex As Exception
            ErrorFormShow(MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' admin.RefreshInstaller: the active App Sharing Map, or one the user selects, is brought
    ''' into step with its app folder.
    ''' </summary>
    Friend Function AdminActionRefreshInstaller(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        m_Document = AdminDocument(m_Document)
        If Not DocumentIsInstallerMap(m_Document) Then
            Dim s_File As String = FolderAssertTrailingBackslash(o__CommonAppInfos.AppsFolder)
            Dim s_Filter As String = String.Empty
            FileBuildFilter(s_Filter, My.Resources.AppStudio.T_Common_MindManagerMaps, T_MapFileExt)
            If Not FileBrowseToOpen(My.Resources.AppStudio.T_AppWizard_Select, s_File, s_Filter) Then Return False
            m_Document = DocumentOpen(s_File, "", "")
            If Not DocumentIsInstallerMap(m_Document) Then Return False
        End If
        Return AdminActionExportAppInstaller(m_Document, True)
    End Function

    Friend Function AdminActionSignInstaller(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        Return AdminSignature(AdminDocument(m_Document), s_Caption, enumSigStatus.sig_Signed)
    End Function

    Friend Function AdminActionUnsignInstaller(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        Return AdminSignature(AdminDocument(m_Document), s_Caption, enumSigStatus.sig_Unsigned)
    End Function

    Friend Function AdminActionCheckInstaller(o_App As App, s_Caption As String, as_Args As String(), m_Document As Document, m_Object As DocumentObject) As Boolean
        Return AdminSignature(AdminDocument(m_Document), s_Caption, enumSigStatus.sig_Unknown)
    End Function

#End Region ' Authoring - App Sharing Maps

#Region "Basic actions - file dialogs"

    ''' <summary>
    ''' BrowseFiles: lets the user pick files in s_Folder and opens each one (maps in the host,
    ''' other files through the shell), navigating to the marker and group when given.
    ''' </summary>
    Friend Function ActionEditFiles(s_Folder As String, s_Filter As String, s_Title As String, s_Marker As String, s_Group As String) As Boolean
        Try
            Using o_Dialog As New OpenFileDialog
                With o_Dialog
                    .CheckFileExists = True
                    .InitialDirectory = s_Folder
                    .Filter = s_Filter
                    .Title = s_Title
                    .Multiselect = True
                    If Utilities.FormShowDialog(o_Dialog) <> DialogResult.OK Then Return False
                    For Each s_File As String In .FileNames
                        DocumentOpen(s_File, "", "", False, s_Marker, s_Group)
                    Next
                End With
            End Using
            Return True
        Catch ex As Exception
            ErrorFormShow(MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' NewFromFiles: lets the user pick a map or template in s_Folder and adds a new map from it,
    ''' navigating to the marker, group or GUID when given.
    ''' </summary>
    Friend Function ActionNewFromFiles(s_Folder As String, s_Filter As String, s_Title As String, s_Marker As String, s_Group As String, s_Guid As String) As Boolean
        Try
            Using o_Dialog As New OpenFileDialog
                With o_Dialog
                    .CheckFileExists = True
                    .InitialDirectory = s_Folder
                    .Filter = s_Filter
                    .Title = s_Title
                    If Utilities.FormShowDialog(o_Dialog) <> DialogResult.OK Then Return False
                    If (s_Marker & s_Guid).Trim.Length > 0 Then o__CommonEventInfos.AddIgnoredType(EnumEventType.evt_DocumentOpen)
                    DocumentNavigateToMarker(ConnectFunctions.m__MindManager.Documents(False).AddFromTemplate(.FileName, "", True), Nothing, s_Marker, s_Group, s_Guid)
                End With
            End Using
            Return True
        Catch ex As Exception
            ErrorFormShow(MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            Return False
        End Try
    End Function

#End Region ' Basic actions - file dialogs

#Region "Authoring - Support"

    ''' <summary>
    ''' Parameter i of the args, trimmed, or "" when missing.
    ''' </summary>
    Private Function AdminArg(as_Args As String(), i_Index As Integer) As String
        If as_Args Is Nothing OrElse as_Args.Length <= i_Index OrElse as_Args(i_Index) Is Nothing Then Return String.Empty
        Return as_Args(i_Index).Trim
    End Function

    Private Function AdminDocument(m_Document As Document) As Document
        Return If(m_Document, ConnectFunctions.m__MindManager.ActiveDocument)
    End Function

    ''' <summary>
    ''' The object when it is a topic, else the primary selected topic, else Nothing.
    ''' </summary>
    Private Function AdminTopic(m_Document As Document, m_Object As DocumentObject) As Topic
        If m_Object IsNot Nothing AndAlso m_Object.Type = MmDocumentObjectType.mmDocumentObjectTypeTopic Then Return DirectCast(m_Object, Topic)
        If m_Document IsNot Nothing AndAlso m_Document.Selection.Count >= 1 Then Return m_Document.Selection.PrimaryTopic
        Return Nothing
    End Function

    Private Sub AdminReloadEnqueue(o_App As App, s_Caption As String, as_Args As String())
        o__AdminActionQueue.Enqueue(Nothing, Nothing, EnumEventType.evt_None, o_App, EnumActionTypes.act_AdminReload, s_Caption, as_Args)
    End Sub

    Private Sub AdminInfoShow(s_Caption As String, s_Text As String, e_InfoFormType As InfoForm.EnumInfoFormType)
        Using m_InfoForm As New InfoForm(e_InfoFormType, StringAssert(s_Caption), True, False, False)
            m_InfoForm.InfoText = s_Text
            m_InfoForm.btnCopy.Select()
            Utilities.FormShowDialog(m_InfoForm)
        End Using
    End Sub

    Private Function AdminItemBrowserShow(o_AppInfo As AppInfo, o_App As App, e_Type As ItemBrowserForm.EnumBrowseItemType) As Boolean
        Using o_Form As New ItemBrowserForm(o_AppInfo, o_App, e_Type)
            Utilities.FormShowDialog(o_Form)
        End Using
        Return True
    End Function

    ''' <summary>
    ''' The app named by args(i), else the app of m_Document when that is a configuration map
    ''' (by folder, then by name), else the one picked in the AppChooserForm (apps with a
    ''' configuration file, read-write as e_IsReadWrite asks). Nothing when cancelled or unknown.
    ''' </summary>
    Private Function AdminAppInfoChoose(s_Caption As String, as_Args As String(), i_Index As Integer, e_IsReadWrite As TriState, Optional m_Document As Document = Nothing) As AppInfo
        Dim s_AppName As String = AdminArg(as_Args, i_Index)
        If s_AppName.Length = 0 AndAlso DocumentIsConfigurationMap(m_Document) Then
            AdminAppInfoChoose = o__CommonAppInfos.ItemByDocument(m_Document, False)
            If AdminAppInfoChoose IsNot Nothing Then Exit Function
            s_AppName = TopicGetConfigPropertyAsString(m_Document.CentralTopic, "name").Trim
        End If
        If s_AppName.Length = 0 Then
            Using o_AppInfos As New AppInfos
                o_AppInfos.IndentOffset = -100
                Using o_Form As New AppChooserForm(o_AppInfos, False, e_IsReadWrite, TriState.UseDefault, TriState.True, TriState.UseDefault, s_Caption, "")
                    If Utilities.FormShowDialog(o_Form) = DialogResult.OK Then s_AppName = StringAssert(o_Form.AppName)
                End Using
            End Using
            If s_AppName.Length = 0 Then Return Nothing
        End If
        AdminAppInfoChoose = o__CommonAppInfos.ItemByCaption(s_AppName)
        If AdminAppInfoChoose Is Nothing Then Utilities.MessageBox(String.Format("App ""{0}"" not found.", s_AppName), MsgBoxStyle.Exclamation)
    End Function

    ''' <summary>
    ''' Asks for a new app name; "" when cancelled or when the name is reserved, blocked or taken.
    ''' </summary>
    Private Function AdminAppNameAsk(s_Caption As String, s_Default As String) As String
        Dim s_Name As String = StringCleanFilename(InputBox("Name of the App:", StringAssert(s_Caption), s_Default))
        If s_Name.Length = 0 Then Return String.Empty
        If Not StringIsValidAppName(s_Name) OrElse StringIsBlocked(s_Name) OrElse o__CommonAppInfos.HasItemByCaption(s_Name) OrElse
                Directory.Exists(Path.Combine(o__CommonAppInfos.AppsFolder, s_Name)) Then
            Utilities.MessageBox(String.Format("""{0}"" cannot be used as an App name.", s_Name), MsgBoxStyle.Exclamation)
            Return String.Empty
        End If
        Return s_Name
    End Function

    ''' <summary>
    ''' Gives the app files in s_Folder the new name ("Old configuration.xml", "-Old project.mmap",
    ''' ...) and writes it, and a new GUID when b_NewGuid, into the configuration XML. The rest of
    ''' the XML, its hash included, is kept.
    ''' </summary>
    Private Sub AdminAppRename(s_Folder As String, s_OldName As String, s_NewName As String, b_NewGuid As Boolean)
        For Each s_File As String In Directory.GetFiles(s_Folder)
            Dim s_FileName As String = Path.GetFileName(s_File)
            For Each s_Template As String In New String() {T_ConfigFileTemplate, T_ProjectFileTemplate, T_InstallerFileTemplate, T_MacroFileTemplate}
                If StringRemoveBlockPrefix(s_FileName).StartsWith(String.Format(s_Template, s_OldName), StringComparison.OrdinalIgnoreCase) Then
                    Dim i_Start As Integer = s_FileName.IndexOf(s_OldName, StringComparison.OrdinalIgnoreCase)
                    File.Move(s_File, Path.Combine(s_Folder, s_FileName.Substring(0, i_Start) & s_NewName & s_FileName.Substring(i_Start + s_OldName.Length)))
                    Exit For
                End If
            Next
        Next
        Dim s_ConfigFile As String = Path.Combine(s_Folder, AppGetConfigFilename(s_NewName, T_XMLExt, ""))
        If File.Exists(s_ConfigFile) Then
            Dim o_XML As New System.Xml.XmlDocument
            o_XML.Load(s_ConfigFile)
            o_XML.DocumentElement.SetAttribute(T_XML_Attribute_Name, s_NewName)
            If b_NewGuid Then o_XML.DocumentElement.SetAttribute(T_XML_Attribute_Guid, Guid.NewGuid.ToString)
            o_XML.Save(s_ConfigFile)
        End If
        o__CommonAppInfos.Reload()
    End Sub

    ''' <summary>
    ''' Template file: args(i) when given, else the value of the file.* template token; resolved
    ''' against the app folders. "" when none is found.
    ''' </summary>
    Private Function AdminTemplate(o_App As App, as_Args As String(), i_Index As Integer, s_Token As String) As String
        If o_App Is Nothing Then o_App = o__BaseApp
        Dim s_Template As String = AdminArg(as_Args, i_Index)
        If s_Template.Length = 0 Then s_Template = o_App.TextTokens.StringResolveThis(StringWrapToken(s_Token), True, False).Trim
        If s_Template.Length = 0 OrElse Not FileResolve(s_Template, o_App) Then Return String.Empty
        Return s_Template
    End Function

    ''' <summary>
    ''' A new map from the template, or a blank map whose central topic reads s_Text.
    ''' </summary>
    Private Function AdminMapNew(s_Template As String, s_Text As String) As Document
        If s_Template.Length > 0 Then Return ConnectFunctions.m__MindManager.Documents(False).AddFromTemplate(s_Template, "", True)
        AdminMapNew = ConnectFunctions.m__MindManager.Documents(False).Add(True)
        AdminMapNew.CentralTopic.Text = s_Text
    End Function

    ''' <summary>
    ''' An App read from its configuration XML through App.ImportXMLFile, or Nothing (errors are
    ''' shown). The caller disposes it.
    ''' </summary>
    Private Function AdminAppLoad(o_AppInfo As AppInfo) As App
        Dim s_Errors As String = String.Empty
        Dim s_Warnings As String = String.Empty
        If o_AppInfo.IsDisabled(False) OrElse Not o_AppInfo.HasConfigFile Then
            Utilities.MessageBox(String.Format("App ""{0}"" is disabled or has no {1}.", o_AppInfo.Caption, Path.GetFileName(o_AppInfo.ConfigFile)), MsgBoxStyle.Exclamation)
            Return Nothing
        End If
        AdminAppLoad = New App(If(o_AppInfo.IsBaseApp, Nothing, o__BaseApp), o_AppInfo.Caption)
        If Not AdminAppLoad.ImportXMLFile(o_AppInfo, s_Errors, s_Warnings) Then
            AdminInfoShow(o_AppInfo.ConfigFile, s_Errors & vbCrLf & s_Warnings, InfoForm.EnumInfoFormType.ift_Error)
            AdminAppLoad.Dispose()
            AdminAppLoad = Nothing
        End If
    End Function

    ''' <summary>
    ''' The active map when it is the configuration map of the named app, else a new map.
    ''' </summary>
    Private Function AdminConfigMapTarget(m_Document As Document, s_AppName As String) As Document
        If DocumentIsConfigurationMap(m_Document) AndAlso
                String.Compare(TopicGetConfigPropertyAsString(m_Document.CentralTopic, "name"), s_AppName, True) = 0 Then Return m_Document
        Return AdminMapNew("", String.Format(T_ConfigFileTemplate, s_AppName))
    End Function

    ''' <summary>
    ''' Writes the app into the map through App.Export(Topic). The central topic is typed as the
    ''' app topic and lent to the app by GUID, so the export updates it in place.
    ''' </summary>
    Private Function AdminConfigMapWrite(o_SourceApp As App, m_Document As Document) As Boolean
        Dim m_AppTopic As Topic = Nothing
        Dim s_Guid As String = o_SourceApp.Guid
        TopicSetConfigElementType(m_Document.CentralTopic, EnumConfigElementType.cet_Application)
        o_SourceApp.Guid = m_Document.CentralTopic.Guid
        Try
            AdminConfigMapWrite = o_SourceApp.Export(m_Document.CentralTopic, m_AppTopic, False, False, False)
        Finally
            o_SourceApp.Guid = s_Guid
        End Try
        m_Document.Activate()
    End Function

    ''' <summary>
    ''' Writes the configuration map to the configuration XML of its app (o_AppInfo, else the app
    ''' of the map's folder, else of its name) through App.Import(Topic) and App.Export(XmlTextWriter).
    ''' The name is set to the app folder's name, the date to now, and the previous file is kept
    ''' as a timestamped copy. Returns the file written, or "".
    ''' </summary>
    Private Function AdminConfigFileWrite(m_Document As Document, o_AppInfo As AppInfo) As String
        Using o_MapApp As New App(o__BaseApp, "")
            If Not o_MapApp.Import(m_Document.CentralTopic) Then Return String.Empty
            If o_AppInfo Is Nothing Then o_AppInfo = o__CommonAppInfos.ItemByDocument(m_Document, False)
            If o_AppInfo Is Nothing Then o_AppInfo = o__CommonAppInfos.ItemByCaption(o_MapApp.Caption)
            If o_AppInfo Is Nothing Then
                Utilities.MessageBox(String.Format("No App folder found for ""{0}"".", o_MapApp.Caption), MsgBoxStyle.Exclamation)
                Return String.Empty
            End If
            If o_MapApp.Caption <> o_AppInfo.Caption Then
                o_MapApp.Caption = o_AppInfo.Caption
                TopicSetConfigPropertyAsString(m_Document.CentralTopic, "name", o_AppInfo.Caption)
            End If
            o_MapApp.BuildDate = Now
            Dim s_File As String = o_AppInfo.ConfigFile
            If File.Exists(s_File) Then
                File.Copy(s_File, Path.Combine(o_AppInfo.Folder, AppGetConfigFilename(o_AppInfo.Caption, T_XMLExt, Format(Now, "yy-MM-dd HHmmss"))), True)
                FileDeletePreviousBuilds(o_AppInfo.Folder, AppGetConfigFilename(o_AppInfo.Caption, T_XMLExt, "*"), My.Settings.PreviousBuilds)
            End If
            Using o_Writer As New System.Xml.XmlTextWriter(s_File, System.Text.Encoding.UTF8)
                o_Writer.WriteStartDocument(True)
                o_MapApp.Export(o_Writer)
                o_Writer.WriteEndDocument()
            End Using
            Return s_File
        End Using
    End Function

    ''' <summary>
    ''' Inserts a new element, or installer node, of the type under the nearest topic, from the
    ''' selection up (the central topic when nothing is selected), that may hold it. A new element
    ''' starts from its SetDefaults values. The new topic is selected through the queue and, with
    ''' My.Settings.EditElementsOnInsert, edited at once.
    ''' </summary>
    Private Function AdminElementInsert(o_App As App, m_Document As Document, m_Object As DocumentObject, e_Type As EnumConfigElementType) As Boolean
        Dim e_ParentTypes As EnumConfigElementType
        Dim m_Topic As Topic = Nothing
        Dim s_Text As String = String.Format("New {0}", ConfigElementTypeToString(e_Type))
        Try
            If m_Document Is Nothing Then Return False
            Select Case e_Type
                Case EnumConfigElementType.cet_RibbonGroup
                    e_ParentTypes = EnumConfigElementType.cet_RibbonTab
                Case EnumConfigElementType.cet_RibbonButton
                    e_ParentTypes = EnumConfigElementType.cet_RibbonGroup Or EnumConfigElementType.cet_RibbonButton
                Case EnumConfigElementType.cet_MenuButton
                    e_ParentTypes = EnumConfigElementType.cet_Application Or EnumConfigElementType.cet_MenuButton
                Case EnumConfigElementType.cet_FolderInstallNode
                    e_ParentTypes = EnumConfigElementType.cet_AppInstallNode Or EnumConfigElementType.cet_FolderInstallNode
                Case EnumConfigElementType.cet_FileInstallNode, EnumConfigElementType.cet_FileUninstallNode
                    e_ParentTypes = EnumConfigElementType.cet_FolderInstallNode
                Case Else
                    e_ParentTypes = EnumConfigElementType.cet_Application
            End Select
            Dim m_Parent As Topic = If(AdminTopic(m_Document, m_Object), m_Document.CentralTopic)
            Do While m_Parent IsNot Nothing AndAlso (TopicGetConfigElementType(m_Parent) And e_ParentTypes) = 0
                m_Parent = TopicGetParentTopic(m_Parent)
            Loop
            If m_Parent Is Nothing Then
                Utilities.MessageBox(String.Format("Select the topic under which to insert the {0}.", ConfigElementTypeToString(e_Type)), MsgBoxStyle.Exclamation)
                Return True
            End If
            ' The app whose folder holds the map writes the element (schema, IDs), else the caller's.
            If DocumentIsSaved(m_Document) AndAlso o__BaseApp.Apps.HasItemByFolder(Path.GetDirectoryName(m_Document.FullName)) Then
                o_App = o__BaseApp.Apps.ItemByFolder(Path.GetDirectoryName(m_Document.FullName))
            End If
            If o_App Is Nothing Then o_App = o__BaseApp
            Select Case e_Type
                Case EnumConfigElementType.cet_AppEvent
                    Using o_Element As New AppEvent(o_App)
                        o_Element.SetDefaults()
                        o_Element.Name = s_Text
                        o_Element.Export(m_Parent, m_Topic, True, False, True)
                    End Using
                Case EnumConfigElementType.cet_TextToken
                    Using o_Tokens As New TextTokens(o_App)
                        o_Tokens.TokenAdd("new.token", s_Text, "", "", False, enumTokenEditFormat.tef_Text)
                        o_Tokens.Export(m_Parent, m_Topic, False, True, False, True)
                    End Using
                Case EnumConfigElementType.cet_RibbonTab
                    Using o_Element As New RibbonTab(o_App)
                        o_Element.SetDefaults()
                        o_Element.Caption = s_Text
                        o_Element.Export(m_Parent, m_Topic, True, False, True)
                    End Using
                Case EnumConfigElementType.cet_RibbonGroup
                    Using o_Element As New RibbonGroup(o_App, Nothing)
                        o_Element.SetDefaults()
                        o_Element.Caption = s_Text
                        o_Element.Export(m_Parent, m_Topic, True, False, True)
                    End Using
                Case EnumConfigElementType.cet_RibbonButton
                    Using o_Element As New RibbonButton(o_App, Nothing, Nothing)
                        o_Element.SetDefaults()
                        o_Element.Caption = s_Text
                        o_Element.Export(m_Parent, m_Topic, True, False, True)
                    End Using
                Case EnumConfigElementType.cet_MenuButton
                    Using o_Element As New MenuButton(o_App, Nothing)
                        o_Element.SetDefaults()
                        o_Element.Caption = s_Text
                        o_Element.Export(m_Parent, m_Topic, True, False, True)
                    End Using
                Case EnumConfigElementType.cet_FileInstallNode
                    ' A file node carries its file as an attachment, stamped with its write time.
                    Dim s_File As String = String.Empty
                    If Not FileBrowseToOpen(s_Text, s_File, "") Then Return True
                    m_Topic = InstallerUtilities.TopicInsertInstallerNode(m_Parent, e_Type, Path.GetFileName(s_File))
                    m_Topic.Attachments.Add(s_File)
                    InstallerUtilities.AttachmentTimestampWrite(m_Topic, Path.GetFileName(s_File), File.GetLastWriteTimeUtc(s_File))
                Case Else
                    ' Folder node: its location; uninstall node: the name of the file to remove.
                    Dim s_Name As String = InputBox(If(e_Type = EnumConfigElementType.cet_FolderInstallNode, "Folder name:", "Name of the file to uninstall:"), s_Text).Trim
                    If s_Name.Length = 0 Then Return True
                    m_Topic = InstallerUtilities.TopicInsertInstallerNode(m_Parent, e_Type, s_Name)
                    TopicSetConfigPropertyAsString(m_Topic, If(e_Type = EnumConfigElementType.cet_FolderInstallNode, "location", "name"), s_Name)
            End Select
            If m_Topic Is Nothing Then Return False
            If CInt(e_Type) >= CInt(EnumConfigElementType.cet_AppInstallNode) Then
                o__AdminActionQueue.Enqueue(Nothing, Nothing, EnumEventType.evt_None, o_App, EnumActionTypes.act_AdminSelectTopic, "", New String() {"", m_Topic.Guid})
            End If
            If My.Settings.EditElementsOnInsert AndAlso (CInt(e_Type) < CInt(EnumConfigElementType.cet_AppInstallNode) OrElse
                    o__Licences.FeatureLevelCheck(T_BaseAppFLA, Licence.enumFeatureLevel.flv_CorporateDeveloper)) Then
                Using o_Form As New ElementEditorForm(m_Topic)
                    Utilities.FormShowDialog(o_Form)
                End Using
            End If
            Return True
        Catch ex As Exception
            ErrorFormShow(MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A new App Sharing Map for the app (template: s_Template, else {file.appinstallertemplate}),
    ''' built from its folder and saved as "&lt;App&gt; App Sharing Map.mmap".
    ''' </summary>
    Private Function AdminInstallerMapAdd(o_App As App, o_AppInfo As AppInfo, s_Template As String, s_Caption As String) As Boolean
        Dim m_Installer As Document = AdminMapNew(AdminTemplate(o_App, New String() {"", s_Template}, 1, T_TokenAppInstallerTemplate), String.Format(T_InstallerFileTemplate, o_AppInfo.Caption))
        If Not AdminInstallerMapWrite(o_AppInfo, m_Installer, s_Caption) Then Return False
        m_Installer.SaveAs(o_AppInfo.InstallerMap, True)
        Return True
    End Function

    ''' <summary>
    ''' Brings the App Sharing Map into step with the app folder: InstallerClass adds new and newer
    ''' files (DiskImport, MapExport), CleanFileInstallerNodes drops files no longer there. The
    ''' central topic gets the app name and, for a loaded app, its title and notes. The changes
    ''' are reported.
    ''' </summary>
    Private Function AdminInstallerMapWrite(o_AppInfo As AppInfo, m_Document As Document, s_Caption As String) As Boolean
        Dim i_Removed As Integer = 0
        Dim s_Removed As String = String.Empty
        Using o_Installer As New InstallerClass()
            If Not (o_Installer.DiskImport(o_AppInfo) AndAlso o_Installer.MapExport(m_Document)) Then
                Utilities.MessageBox(String.Format("The {0} of App ""{1}"" was not updated: close the App's files and try again.", T_InstallerMap, o_AppInfo.Caption), MsgBoxStyle.Exclamation)
                Return False
            End If
            With m_Document.CentralTopic
                TopicSetConfigPropertyAsString(m_Document.CentralTopic, "name", o_AppInfo.Caption)
                If o_AppInfo.HasApp Then
                    .Text = o_AppInfo.App.TextTokens.StringResolveThis(T_InstallerTitleTemplate)
                    .Notes.Text = o_AppInfo.App.TextTokens.StringResolveThis(T_InstallerNotesTemplate)
                    .Notes.Commit()
                End If
            End With
            InstallerModule.CleanFileInstallerNodes(m_Document, Nothing, "", i_Removed, s_Removed)
            AdminInfoShow(s_Caption, String.Format("{0} ""{1}""{2}Files added or updated: {3}{4}{2}Files removed: {5}{6}", T_InstallerMap, o_AppInfo.Caption, vbCrLf,
                                                   o_Installer.UpdateList.Count, String.Join("", o_Installer.UpdateList), i_Removed, s_Removed), InfoForm.EnumInfoFormType.ift_Info)
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Signs (sig_Signed), unsigns (sig_Unsigned) or checks (otherwise) the App Sharing Map
    ''' through AppSigning, whose own licence check applies to signing and unsigning, and reports
    ''' the status. A map signed or unsigned is saved.
    ''' </summary>
    Private Function AdminSignature(m_Document As Document, s_Caption As String, e_Target As enumSigStatus) As Boolean
        Dim s_Status As String = String.Empty
        Dim i_SigHash As Long = 0
        Dim s_SigName As String = String.Empty
        Dim s_SigComments As String = String.Empty
        Dim e_SigStatus As enumSigStatus
        Try
            Select Case e_Target
                Case enumSigStatus.sig_Signed
                    e_SigStatus = AppSigning.DocumentSign(m_Document, s_Status, i_SigHash, s_SigName, s_SigComments)
                Case enumSigStatus.sig_Unsigned
                    e_SigStatus = AppSigning.DocumentUnsign(m_Document, s_Status, i_SigHash, s_SigName, s_SigComments)
                Case Else
                    e_SigStatus = AppSigning.DocumentCheckSignature(m_Document, s_Status, i_SigHash, s_SigName, s_SigComments)
            End Select
            If e_SigStatus = e_Target Then m_Document.Save()
            Utilities.MessageBox(String.Format("{1}{0}{2}{0}{3}", vbNewLine, s_Status, s_SigName, s_SigComments),
                                 If(e_SigStatus = enumSigStatus.sig_Invalid Or e_SigStatus = enumSigStatus.sig_Error, MsgBoxStyle.Exclamation, MsgBoxStyle.Information), StringAssert(s_Caption))
            Return If(e_Target = enumSigStatus.sig_Unknown, e_SigStatus <> enumSigStatus.sig_Error, e_SigStatus = e_Target)
        Catch ex As Exception
            ErrorFormShow(MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            Return False
        End Try
    End Function

#End Region ' Authoring - Support

End Module
