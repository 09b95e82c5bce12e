Imports Mindjet.MindManager.Interop

''' <summary>
''' Admin actions (types 28-77 of Commons.EnumActionTypes): the dispatcher, the conditions that
''' BasicActionEvaluateCondition leaves, the base app reload and the diagnostics and maintenance
''' actions. The authoring actions (configuration maps, app wizards, installers) are in
''' AdminActionsAuthoring.vb. In every argument array index 0 holds the action keyword.
''' </summary>
Partial Friend Module AdminActions

#Region "Actions - Action Logic"

    ''' <summary>
    ''' Evaluates the condition modes that BasicActionEvaluateCondition leaves: con_CanRebuild, and
    ''' con_None for an action, i.e. an enabled condition that the configuration does not give. Such
    ''' an action is enabled, as far as the state it needs allows (a selection to toggle icons on, a
    ''' map to debug, a configuration map to rebuild). con_None without an action (displayed and
    ''' checked conditions) is left to the caller's default.
    ''' </summary>
    ''' <returns>True if the condition mode was evaluated into b_Result, else False.</returns>
    Friend Function AdminActionEvaluateCondition(m_Document As Document,
        m_Object As DocumentObject, ByVal o_App As App,
        ByVal e_Action As EnumActionTypes,
        ByVal e_Mode As EnumConditionMode,
        ByVal as_Args As String(),
        ByRef b_Result As Boolean) As Boolean

        Dim b_Success As Boolean = True

        Try
            If m_Document Is Nothing Then m_Document = ConnectFunctions.m__MindManager.ActiveDocument
            Select Case e_Mode
                Case EnumConditionMode.con_CanRebuild
                    b_Result = AdminCanRebuild(m_Document)
                Case EnumConditionMode.con_None
                    Select Case e_Action
                        Case EnumActionTypes.act_None
                            b_Success = False
                        Case EnumActionTypes.act_AdminRebuild
                            b_Result = AdminCanRebuild(m_Document)
                        Case EnumActionTypes.act_AdminToggleIcon
                            b_Result = m_Document IsNot Nothing AndAlso Utilities.DocumentGetSelectedTopics(m_Document).Count > 0
                        Case EnumActionTypes.act_AdminDebug
                            b_Result = m_Document IsNot Nothing
                        Case Else
                            b_Result = True
                    End Select
                Case Else
                    b_Success = False
            End Select
        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
        End Try

        Return b_Success

    End Function

    ''' <summary>
    ''' General interface for executing admin actions.
    ''' </summary>
    ''' <param name="b_CanEnqueue">True when a button or event runs the action: a reload is then
    ''' queued on Commons.o__AdminActionQueue (as BasicActions does), because it rebuilds the
    ''' element that runs it. The queue passes False to run it now.</param>
    ''' <returns>True if the action is an admin action and ran, else False.</returns>
    Friend Function AdminActionExecute(ByVal o_App As App,
        ByVal e_Action As EnumActionTypes,
        ByVal s_Caption As String,
        ByVal as_Args As String(),
        ByVal b_CanEnqueue As Boolean,
        ByVal m_Document As Document,
        ByVal m_Object As DocumentObject) As Boolean

        Dim b_Success As Boolean = True
        Dim o_Text As New System.Text.StringBuilder

        If as_Args Is Nothing Then as_Args = {""}
        If o_App Is Nothing Then o_App = o__BaseApp
        If m_Document Is Nothing Then m_Document = ConnectFunctions.m__MindManager.ActiveDocument

        Try
            Select Case e_Action

                Case EnumActionTypes.act_AdminToggleIcon
                    'admin.ToggleIcon[,iconNumber 2-71]; the block icon by default
                    Dim i_Icon As Integer
                    b_Success = m_Document IsNot Nothing
                    If b_Success Then
                        If as_Args.Length > 1 AndAlso Integer.TryParse(as_Args(1).Trim, i_Icon) Then
                            Utilities.TopicToggleStockIcon(Utilities.DocumentGetSelectedTopics(m_Document), i_Icon)
                        Else
                            Utilities.TopicToggleStockIcon(Utilities.DocumentGetSelectedTopics(m_Document), Commons.E_BlockIcon)
                        End If
                    End If

                Case EnumActionTypes.act_AdminEditOptions
                    'admin.EditOptions and admin.EditSettings; the form tells what must follow
                    Using o_Form As New OptionsForm()
                        If Utilities.FormShowDialog(o_Form) = Windows.Forms.DialogResult.OK Then
                            Select Case o_Form.ExtendedReturnStatus
                                Case OptionsForm.enumExtendedReturnStatus.ers_ReloadApps
                                    b_Success = AdminActionExecute(o_App, EnumActionTypes.act_AdminReload, s_Caption, {T_AdminActionReload}, b_CanEnqueue, m_Document, m_Object)
                                    ' queued after the reload, so that each app enabled again is loaded when its AppEnabled runs
                                    For Each s_AppName As String In o_Form.EnabledApps
                                        o__AdminActionQueue.Enqueue(Nothing, Nothing, EnumEventType.evt_None, o_App, EnumActionTypes.act_AdminRaiseEvent, s_Caption, {T_AdminActionRaiseEvent, T_Event_AppEnable, s_AppName})
                                    Next
                                Case OptionsForm.enumExtendedReturnStatus.ers_FactoryReset
                                    b_Success = AdminActionExecute(o_App, EnumActionTypes.act_AdminFactoryReset, s_Caption, {T_AdminActionFactoryReset}, b_CanEnqueue, m_Document, m_Object)
                            End Select
                        End If
                    End Using

                Case EnumActionTypes.act_AdminListControls
                    'the loaded configuration of every app, then the tabs and groups in the host
                    For Each o_Item As App In o__BaseApp.Apps.AllItems
                        o_Item.Export(o_Text)
                    Next
                    Dim s_Tabs As List(Of String) = Utilities.RibbonGetTabList()
                    o_Text.AppendLine().AppendLine(String.Format("{0} visible {1}(s) in the host", s_Tabs.Count.ToString, ConfigElementTypeToString(EnumConfigElementType.cet_RibbonTab)))
                    For Each s_Tab As String In s_Tabs
                        o_Text.AppendLine(String.Format("{0}{1} ""{2}""", T_Indent, ConfigElementTypeToString(EnumConfigElementType.cet_RibbonTab), s_Tab))
                        Dim m_Tab As Mindjet.MindManager.Interop.ribbonTab = Utilities.MMGetTabByCaption(s_Tab)
                        If m_Tab IsNot Nothing Then
                            For Each m_Group As Mindjet.MindManager.Interop.RibbonGroup In m_Tab.Groups
                                o_Text.AppendLine(String.Format("{0}{0}{1} ""{2}"" URI: ""{3}"", {4} control(s)", T_Indent, ConfigElementTypeToString(EnumConfigElementType.cet_RibbonGroup), m_Group.DisplayName, m_Group.Uri, m_Group.GroupControls.Count.ToString))
                            Next
                        End If
                    Next
                    b_Success = AdminReportShow(s_Caption, o_Text.ToString)

                Case EnumActionTypes.act_AdminListCommands
                    Dim s_Commands As List(Of String) = o__CommandCache.ActiveSessionList()
                    o_Text.AppendLine(String.Format("{0} active command(s)", s_Commands.Count.ToString))
                    For Each s_Command As String In s_Commands
                        o_Text.AppendLine(s_Command)
                    Next
                    b_Success = AdminReportShow(s_Caption, o_Text.ToString)

                Case EnumActionTypes.act_AdminListTokens
                    'admin.Tokens[,filter]; * and ? wildcards
                    Dim s_Filter As String = "*"
                    If as_Args.Length > 1 AndAlso as_Args(1).Trim.Length > 0 Then s_Filter = as_Args(1).Trim
                    b_Success = AdminReportShow(s_Caption, AdminListTokens(String.Format("{{0}} {0}(s) found", ConfigElementTypeToString(EnumConfigElementType.cet_TextToken)), True, s_Filter))

                Case EnumActionTypes.act_AdminListAppsMenuTokens
                    Dim o_Gateway As AppInfo = o__CommonAppInfos.GatewayApp
                    If o_Gateway IsNot Nothing Then o_Text.AppendLine(String.Format("Gateway {0}: ""{1}""", ConfigElementTypeToString(EnumConfigElementType.cet_Application), o_Gateway.Caption))
                    o_Text.Append(AdminListTokens("{0} " & AppsMenuFunctions.T_AppsMenuPrefix & " Token(s) found", True, AppsMenuFunctions.T_AppsMenuPrefix & "*"))
                    b_Success = AdminReportShow(s_Caption, o_Text.ToString)

                Case EnumActionTypes.act_AdminListURIs
                    For Each o_Item As App In o__BaseApp.Apps.AllItems
                        o_Item.ListURIs(o_Text)
                    Next
                    o_Text.AppendLine().Append(o__UriRegistry.Dump())
                    b_Success = AdminReportShow(s_Caption, o_Text.ToString)

                Case EnumActionTypes.act_AdminRebuild
                    b_Success = AdminInfoFormRun(InfoForm.enumInfoFormExecutionMode.ifem_Rebuild, s_Caption)

                Case EnumActionTypes.act_AdminReload
                    If b_CanEnqueue Then
                        o__AdminActionQueue.Enqueue(Nothing, Nothing, EnumEventType.evt_None, o_App, EnumActionTypes.act_AdminReload, s_Caption, as_Args)
                    Else
                        b_Success = AdminActionReloadBaseApp(True)
                    End If

                Case EnumActionTypes.act_AdminDebug
                    b_Success = m_Document IsNot Nothing
                    If b_Success Then AppSigning.DocumentDebugSignature(m_Document)

                Case EnumActionTypes.act_AdminRaiseEvent
                    'admin.RaiseEvent,"EventName"[,"App name"]; the app is asked for if not given
                    Dim e_EventType As EnumEventType = EnumEventType.evt_None
                    Dim s_AppName As String = String.Empty
                    If as_Args.Length > 1 Then e_EventType = StringToEventType(as_Args(1))
                    If as_Args.Length > 2 Then s_AppName = as_Args(2).Trim
                    b_Success = e_EventType <> EnumEventType.evt_None
                    If b_Success AndAlso s_AppName.Length = 0 Then
                        Using o_Form As New AppChooserForm(o__CommonAppInfos, True, TriState.UseDefault, TriState.UseDefault, TriState.True, TriState.UseDefault, s_Caption, "")
                            If Utilities.FormShowDialog(o_Form) = Windows.Forms.DialogResult.OK Then s_AppName = Utilities.StringAssert(o_Form.AppName)
                            If s_AppName.Length = 0 Then Return True
                        End Using
                    End If
                    If b_Success Then
                        Dim o_Target As App = o__BaseApp.Apps(s_AppName)
                        b_Success = o_Target IsNot Nothing
                        If b_Success Then o_Target.EventHandle(e_EventType, m_Document, m_Object, False, enumEventHandling.evh_Now)
                    End If

                Case EnumActionTypes.act_AdminFactoryReset
                    b_Success = AdminInfoFormRun(InfoForm.enumInfoFormExecutionMode.ifem_FactoryReset, My.Resources.AppStudio.T_FactoryResetCaption)

                Case EnumActionTypes.act_AdminDeleteFile
                    'admin.DeleteFile,"file"; relative names are found from the app folder
                    Dim s_File As String = String.Empty
                    If as_Args.Length > 1 Then s_File = as_Args(1)
                    b_Success = Utilities.FileResolve(s_File, o_App)
                    If b_Success AndAlso Utilities.MessageBox(String.Format("Delete {0}?", Utilities.StringQuote(s_File)), MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, s_Caption) = MsgBoxResult.Ok Then
                        IO.File.Delete(s_File)
                    End If

                'authoring actions (AdminActionsAuthoring.vb); the app and installer ones tell their own refusals, so they count as run
                Case EnumActionTypes.act_AdminSelectTopic : Return AdminActionSelectTopic(o_App, s_Caption, as_Args, m_Document, m_Object)
                Case EnumActionTypes.act_AdminImportXMLFile : Return AdminActionImportXMLFile(o_App, s_Caption, as_Args, m_Document, m_Object)
                Case EnumActionTypes.act_AdminImportCurrent : Return AdminActionImportCurrent(o_App, s_Caption, as_Args, m_Document, m_Object)
                Case EnumActionTypes.act_AdminExportXMLFile : Return AdminActionExportXMLFile(o_App, s_Caption, as_Args, m_Document, m_Object)
                Case EnumActionTypes.act_AdminInsertEvent : Return AdminElementInsert(o_App, AdminDocument(m_Document), m_Object, EnumConfigElementType.cet_AppEvent)
                Case EnumActionTypes.act_AdminInsertToken : Return AdminElementInsert(o_App, AdminDocument(m_Document), m_Object, EnumConfigElementType.cet_TextToken)
                Case EnumActionTypes.act_AdminInsertRibbonTab : Return AdminElementInsert(o_App, AdminDocument(m_Document), m_Object, EnumConfigElementType.cet_RibbonTab)
                Case EnumActionTypes.act_AdminInsertRibbonGroup : Return AdminElementInsert(o_App, AdminDocument(m_Document), m_Object, EnumConfigElementType.cet_RibbonGroup)
                Case EnumActionTypes.act_AdminInsertRibbonButton : Return AdminElementInsert(o_App, AdminDocument(m_Document), m_Object, EnumConfigElementType.cet_RibbonButton)
                Case EnumActionTypes.act_AdminInsertMenuButton : Return AdminElementInsert(o_App, AdminDocument(m_Document), m_Object, EnumConfigElementType.cet_MenuButton)
                Case EnumActionTypes.act_AdminInsertFolderInstallNode : AdminElementInsert(o_App, AdminDocument(m_Document), m_Object, EnumConfigElementType.cet_FolderInstallNode)
                Case EnumActionTypes.act_AdminInsertFileInstallNode : AdminElementInsert(o_App, AdminDocument(m_Document), m_Object, EnumConfigElementType.cet_FileInstallNode)
                Case EnumActionTypes.act_AdminInsertFileUninstallNode : AdminElementInsert(o_App, AdminDocument(m_Document), m_Object, EnumConfigElementType.cet_FileUninstallNode)
                Case EnumActionTypes.act_AdminEditProperties : Return AdminActionEditProperties(o_App, s_Caption, as_Args, m_Document, m_Object)
                Case EnumActionTypes.act_AdminBrowseTokens : Return AdminActionBrowseTokens(o_App, s_Caption, as_Args, m_Document, m_Object)
                Case EnumActionTypes.act_AdminBrowseMacros : Return AdminActionBrowseMacros(o_App, s_Caption, as_Args, m_Document, m_Object)
                Case EnumActionTypes.act_AdminBrowseFiles : Return AdminActionBrowseFiles(o_App, s_Caption, as_Args, m_Document, m_Object)
                Case EnumActionTypes.act_AdminAddApp : AdminActionAddApp(o_App, s_Caption, as_Args, m_Document, m_Object)
                Case EnumActionTypes.act_AdminConvertApp : AdminActionConvertApp(o_App, s_Caption, as_Args, m_Document, m_Object)
                Case EnumActionTypes.act_AdminCopyApp : AdminActionCopyApp(o_App, s_Caption, as_Args, m_Document, m_Object)
                Case EnumActionTypes.act_AdminRenameApp : AdminActionRenameApp(o_App, s_Caption, as_Args, m_Document, m_Object)
                Case EnumActionTypes.act_AdminAddAppFile : AdminActionAddAppFile(o_App, s_Caption, as_Args, m_Document, m_Object)
                Case EnumActionTypes.act_AdminAddAppMacro : AdminActionAddAppMacro(o_App, s_Caption, as_Args, m_Document, m_Object)
                Case EnumActionTypes.act_AdminEditApp : AdminActionEditApp(o_App, s_Caption, as_Args, m_Document, m_Object)
                Case EnumActionTypes.act_AdminAddAppProjectMap : AdminActionAddAppProjectMap(o_App, s_Caption, as_Args, m_Document, m_Object)
                Case EnumActionTypes.act_AdminEditAppProjectMap : AdminActionEditAppProjectMap(o_App, s_Caption, as_Args, m_Document, m_Object)
                Case EnumActionTypes.act_AdminAddAppConfig : AdminActionAddAppConfig(o_App, s_Caption, as_Args, m_Document, m_Object)
                Case EnumActionTypes.act_AdminEditAppConfig : AdminActionEditAppConfig(o_App, s_Caption, as_Args, m_Document, m_Object)
                Case EnumActionTypes.act_AdminAddAppInstaller : AdminActionAddAppInstaller(o_App, s_Caption, as_Args, m_Document, m_Object)
                Case EnumActionTypes.act_AdminEditAppInstaller : AdminActionEditAppInstaller(o_App, s_Caption, as_Args, m_Document, m_Object)
                Case EnumActionTypes.act_AdminExportAppInstaller : AdminActionExportAppInstaller(o_App, s_Caption, as_Args, m_Document, m_Object)
                Case EnumActionTypes.act_AdminRefreshInstaller : AdminActionRefreshInstaller(o_App, s_Caption, as_Args, m_Document, m_Object)
                Case EnumActionTypes.act_AdminSignInstaller : AdminActionSignInstaller(o_App, s_Caption, as_Args, m_Document, m_Object)
                Case EnumActionTypes.act_AdminUnsignInstaller : AdminActionUnsignInstaller(o_App, s_Caption, as_Args, m_Document, m_Object)
                Case EnumActionTypes.act_AdminCheckInstaller : AdminActionCheckInstaller(o_App, s_Caption, as_Args, m_Document, m_Object)
                Case EnumActionTypes.act_AdminPwEncode : Return AdminActionPwEncode(o_App, s_Caption, as_Args, m_Document, m_Object)
                Case EnumActionTypes.act_AdminEditAttributes : Return AdminActionEditAttributes(o_App, s_Caption, as_Args, m_Document, m_Object)

                Case Else
                    b_Success = False

            End Select

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            b_Success = False
        End Try

        Return b_Success

    End Function

#End Region 'Actions - Action Logic

#Region "Actions - Execution support"

    ''' <summary>
    ''' Builds everything again: what the current base app built is unexported and disposed (after
    ''' its AppUnload events), then the base app (Utilities.FolderBaseApp,
    ''' "&lt;T_BaseAppNameShort&gt; configuration.xml") is imported with the enabled apps of the apps
    ''' folder (App.ImportXMLFile, which validates each app), the AppsMenu gateway is applied, the
    ''' ribbon and menu buttons are exported to the host, the periodic timers follow the new apps
    ''' and the AppLoad (or NoAppsInstalled) events run. Load errors and warnings are shown, in the
    ''' common form while one runs.
    ''' </summary>
    ''' <param name="b_ReloadAppInfos">True to scan the apps folder again first. Callers that have
    ''' just created or reloaded Commons.o__CommonAppInfos pass False.</param>
    ''' <returns>True if the base app configuration was loaded.</returns>
    Friend Function AdminActionReloadBaseApp(Optional ByVal b_ReloadAppInfos As Boolean = False) As Boolean

        Dim s_Errors As String = String.Empty
        Dim s_Warnings As String = String.Empty
        Dim b_Result As Boolean = False
        Dim o_BaseAppInfo As AppInfo

        o__SessionLog.Push(2, "Reload base app")
        Try
            If o__BaseApp IsNot Nothing Then
                If My.Settings.AppLoadEvents Then o__BaseApp.EventHandle(EnumEventType.evt_AppUnload, Nothing, Nothing, True, enumEventHandling.evh_Now)
                o__BaseApp.Unexport()
                o__BaseApp.Dispose()
                o__BaseApp = Nothing
            End If
            o__UriRegistry.Clear()
            o__CommandCache.SessionReset()
            If b_ReloadAppInfos Then o__CommonAppInfos.Reload()

            o_BaseAppInfo = o__CommonAppInfos.BaseAppInfo
            '*** Set before the import: the apps folder and AppInfo.App read it
            o__BaseApp = New App(Nothing, o_BaseAppInfo.Caption)
            b_Result = o__BaseApp.ImportXMLFile(o_BaseAppInfo, s_Errors, s_Warnings)
            If b_Result Then
                AppsMenuFunctions.AppsMenuTokensManage()
                o__BaseApp.Export()
                If o__PeriodicTimers IsNot Nothing Then o__PeriodicTimers.Enabled = My.Settings.PeriodicEvents
                If My.Settings.AppLoadEvents Then o__BaseApp.EventHandle(EnumEventType.evt_AppLoad, Nothing, Nothing, True, enumEventHandling.evh_Now)
                If o__BaseApp.AppCount = 0 Then o__BaseApp.EventHandle(EnumEventType.evt_NoAppsInstalled, Nothing, Nothing, True, enumEventHandling.evh_Now)
            End If

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            b_Result = False
        End Try

        '*** One report of the load errors and warnings
        If s_Errors.Length + s_Warnings.Length > 0 Then
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, (s_Errors & vbCrLf & s_Warnings).Trim, Nothing,
                                    If(s_Errors.Length > 0, InfoForm.EnumInfoFormType.ift_Error, InfoForm.EnumInfoFormType.ift_Info), True)
        End If
        o__SessionLog.Pop()

        Return b_Result

    End Function

    ''' <summary>
    ''' Rebuilds the apps from the configuration map in the active document: the map is exported to
    ''' its app's configuration file (AdminActionExportXMLFile), all apps are reloaded and their host
    ''' UI rebuilt, and the map is refreshed from the reloaded app (AdminActionImportCurrent).
    ''' Without a configuration map only the reload runs. Runs in an InfoForm (ifem_Rebuild).
    ''' </summary>
    Friend Function AdminActionRebuild() As Boolean

        Dim m_Document As Document = ConnectFunctions.m__MindManager.ActiveDocument
        Dim s_AppName As String = String.Empty
        Dim b_Result As Boolean = True

        Try
            '*** The app of the map is named to ImportCurrent, so that it does not ask for one
            If AdminCanRebuild(m_Document) Then
                s_AppName = o__CommonAppInfos.ItemByDocument(m_Document, False).Caption
                b_Result = AdminActionExportXMLFile(o__BaseApp, String.Empty, {T_AdminActionExportXMLFile}, m_Document, Nothing)
            End If
            If b_Result Then
                CommonFormAppendLine(My.Resources.AppStudio.T_Installer_Reloading)
                b_Result = AdminActionReloadBaseApp(True)
            End If
            If b_Result AndAlso s_AppName.Length > 0 Then b_Result = AdminActionImportCurrent(o__BaseApp, String.Empty, {T_AdminActionImportCurrent, s_AppName}, m_Document, Nothing)
        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            b_Result = False
        End Try

        Return b_Result

    End Function

    ''' <summary>
    ''' After confirmation, sets the options back to the defaults that OptionsForm's Reset uses,
    ''' removes the licences (Licences.Flush), clears the apps folder setting so that the default
    ''' folder is used, reloads the apps and reports each step. Runs in an InfoForm
    ''' (ifem_FactoryReset).
    ''' </summary>
    ''' <returns>False if the confirmed reset failed or did not reload the apps; a cancel counts as run.</returns>
    Friend Function AdminActionFactoryReset() As Boolean

        Dim b_Result As Boolean = True

        Try
            If Utilities.MessageBox(My.Resources.AppStudio.T_FactoryResetWarning, MsgBoxStyle.OkCancel Or MsgBoxStyle.Exclamation, My.Resources.AppStudio.T_FactoryResetCaption) = MsgBoxResult.Ok Then
                With My.Settings
                    .AppLoadEvents = True : .DisableUnloadableApps = True : .AutoInstallApps = True : .InstallUnsignedApps = False
                    .EditElementsOnInsert = True : .PreviousBuilds = 3
                    .PeriodicEvents = True : .LoadRate = N_DefaultLoadRate : .LoggingLevel = 0 : .LoggingHistory = 3
                    .ElementEditorSize = Nothing : .ElementEditorLocation = Nothing
                    .InfoFormSize = Nothing : .InfoFormLocation = Nothing
                    .AppChooserSize = Nothing : .AppChooserLocation = Nothing
                    .LicenceRetries = 0
                    .Save()
                End With
                o__SessionLog.Reset()
                CommonFormAppendLine(My.Resources.AppStudio.T_FactoryResetOptions)
                o__Licences.Flush()
                CommonFormAppendLine(My.Resources.AppStudio.T_FactoryResetLicence)
                My.Settings.UserAppsFolder = String.Empty
                My.Settings.Save()
                o__CommonAppInfos.Reload()
                CommonFormAppendLine(String.Format("{0} ({1})", My.Resources.AppStudio.T_FactoryResetAppsFolder, o__CommonAppInfos.AppsFolder))
                b_Result = AdminActionReloadBaseApp(False)
                If Not CommonFormAppendLine(My.Resources.AppStudio.T_FactoryResetComplete) Then
                    Utilities.MessageBox(My.Resources.AppStudio.T_FactoryResetComplete, MsgBoxStyle.Information, My.Resources.AppStudio.T_FactoryResetCaption)
                End If
            End If
        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            b_Result = False
        End Try

        Return b_Result

    End Function

    ''' <summary>
    ''' Lists the text tokens of every loaded app whose name matches s_Filter (Like pattern, case
    ''' ignored), with their current values. s_Format receives the count as {0}.
    ''' </summary>
    ''' <param name="b_IncludeSystemTokens">False leaves out the built-in tokens.</param>
    Friend Function AdminListTokens(ByVal s_Format As String, ByVal b_IncludeSystemTokens As Boolean, ByVal s_Filter As String) As String

        Dim s_Lines As String = String.Empty
        Dim i_Count As Integer = 0

        Try
            s_Filter = s_Filter.Trim.ToLower
            If s_Filter.Length = 0 Then s_Filter = "*"
            For Each o_App As App In o__BaseApp.Apps.AllItems
                Dim o_Tokens As New List(Of TextToken)
                o_App.TextTokens.GetTokenList(o_Tokens, False)
                For Each o_Token As TextToken In o_Tokens
                    If (b_IncludeSystemTokens Or Not o_Token.IsSystemToken) AndAlso o_Token.Name.ToLower Like s_Filter Then
                        s_Lines &= String.Format("{0}{1}{2}: {3} = ""{4}""", vbCrLf, T_Indent, o_App.Caption, o_Token.Name, o_App.TextTokens.TokenResolveThis(o_Token.Name, False))
                        i_Count += 1
                    End If
                Next
            Next
        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
        End Try

        Return String.Format(s_Format, i_Count.ToString) & s_Lines

    End Function

    ''' <summary>
    ''' True when the document is a configuration map in a known app folder, which Rebuild can
    ''' export and reload.
    ''' </summary>
    Private Function AdminCanRebuild(ByVal m_Document As Document) As Boolean
        Return Utilities.DocumentIsConfigurationMap(m_Document) AndAlso o__CommonAppInfos.HasItemByDocument(m_Document)
    End Function

    ''' <summary>
    ''' Shows a report in an InfoForm with Copy and Save, as BasicActionAbout does.
    ''' </summary>
    Private Function AdminReportShow(ByVal s_Caption As String, ByVal s_Text As String) As Boolean
        Using o_Form As New InfoForm(InfoForm.EnumInfoFormType.ift_Info, s_Caption, True, False, True)
            o_Form.InfoText = s_Text
            o_Form.btnCopy.Select()
            Utilities.FormShowDialog(o_Form)
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Runs a job in an InfoForm, which shows its progress through Commons.o__CommonForm while it
    ''' runs, as the installer does.
    ''' </summary>
    ''' <returns>The job's result.</returns>
    Private Function AdminInfoFormRun(ByVal e_Mode As InfoForm.enumInfoFormExecutionMode, ByVal s_Caption As String) As Boolean
        Using o_Form As New InfoForm(InfoForm.EnumInfoFormType.ift_Info, s_Caption, True, False, False)
            o__CommonForm = o_Form
            o_Form.ExecutionMode = e_Mode
            Utilities.FormShowDialog(o_Form)
            AdminInfoFormRun = o_Form.ExecutionResult
            o__CommonForm = Nothing
        End Using
    End Function

#End Region 'Actions - Execution support

End Module
