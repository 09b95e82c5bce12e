Namespace My.Resources

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class AppStudio

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend Sub New()
            MyBase.New
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("AppStudio.AppStudio", GetType(AppStudio).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property T_AppChooser_Prompt() As String
            Get
                Return ResourceManager.GetString("T_AppChooser_Prompt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_AppRemove_Prompt() As String
            Get
                Return ResourceManager.GetString("T_AppRemove_Prompt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Apps() As String
            Get
                Return ResourceManager.GetString("T_Apps", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_AppWizard_Install() As String
            Get
                Return ResourceManager.GetString("T_AppWizard_Install", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_AppWizard_InstallCaption() As String
            Get
                Return ResourceManager.GetString("T_AppWizard_InstallCaption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_AppWizard_InstallPrompt() As String
            Get
                Return ResourceManager.GetString("T_AppWizard_InstallPrompt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_AppWizard_InstallUnsigned() As String
            Get
                Return ResourceManager.GetString("T_AppWizard_InstallUnsigned", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_AppWizard_Invalid() As String
            Get
                Return ResourceManager.GetString("T_AppWizard_Invalid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_AppWizard_NoApps() As String
            Get
                Return ResourceManager.GetString("T_AppWizard_NoApps", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_AppWizard_NoInstaller() As String
            Get
                Return ResourceManager.GetString("T_AppWizard_NoInstaller", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_AppWizard_NotSigned() As String
            Get
                Return ResourceManager.GetString("T_AppWizard_NotSigned", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_AppWizard_Refresh() As String
            Get
                Return ResourceManager.GetString("T_AppWizard_Refresh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_AppWizard_Select() As String
            Get
                Return ResourceManager.GetString("T_AppWizard_Select", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_AppWizard_Signed() As String
            Get
                Return ResourceManager.GetString("T_AppWizard_Signed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_AppWizard_Uninstall() As String
            Get
                Return ResourceManager.GetString("T_AppWizard_Uninstall", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_AppWizard_Update() As String
            Get
                Return ResourceManager.GetString("T_AppWizard_Update", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Common_AllFiles() As String
            Get
                Return ResourceManager.GetString("T_Common_AllFiles", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Common_Cancel() As String
            Get
                Return ResourceManager.GetString("T_Common_Cancel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Common_DiscardChanges() As String
            Get
                Return ResourceManager.GetString("T_Common_DiscardChanges", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Common_MindManagerFiles() As String
            Get
                Return ResourceManager.GetString("T_Common_MindManagerFiles", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Common_MindManagerMacros() As String
            Get
                Return ResourceManager.GetString("T_Common_MindManagerMacros", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Common_MindManagerMaps() As String
            Get
                Return ResourceManager.GetString("T_Common_MindManagerMaps", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Common_OK() As String
            Get
                Return ResourceManager.GetString("T_Common_OK", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Common_TextFiles() As String
            Get
                Return ResourceManager.GetString("T_Common_TextFiles", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_FactoryResetAppsFolder() As String
            Get
                Return ResourceManager.GetString("T_FactoryResetAppsFolder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_FactoryResetCaption() As String
            Get
                Return ResourceManager.GetString("T_FactoryResetCaption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_FactoryResetComplete() As String
            Get
                Return ResourceManager.GetString("T_FactoryResetComplete", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_FactoryResetLicence() As String
            Get
                Return ResourceManager.GetString("T_FactoryResetLicence", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_FactoryResetOptions() As String
            Get
                Return ResourceManager.GetString("T_FactoryResetOptions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_FactoryResetWarning() As String
            Get
                Return ResourceManager.GetString("T_FactoryResetWarning", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_InfoForm_Copy() As String
            Get
                Return ResourceManager.GetString("T_InfoForm_Copy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_InfoForm_Save() As String
            Get
                Return ResourceManager.GetString("T_InfoForm_Save", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Installer_Cancelled() As String
            Get
                Return ResourceManager.GetString("T_Installer_Cancelled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Installer_FileCreated() As String
            Get
                Return ResourceManager.GetString("T_Installer_FileCreated", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Installer_FileDeletePrompt() As String
            Get
                Return ResourceManager.GetString("T_Installer_FileDeletePrompt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Installer_FileRemoved() As String
            Get
                Return ResourceManager.GetString("T_Installer_FileRemoved", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Installer_FileRetained() As String
            Get
                Return ResourceManager.GetString("T_Installer_FileRetained", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Installer_FileUnchanged() As String
            Get
                Return ResourceManager.GetString("T_Installer_FileUnchanged", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Installer_FileUpdated() As String
            Get
                Return ResourceManager.GetString("T_Installer_FileUpdated", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Installer_Finishing() As String
            Get
                Return ResourceManager.GetString("T_Installer_Finishing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Installer_OverwritePrompt() As String
            Get
                Return ResourceManager.GetString("T_Installer_OverwritePrompt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Installer_Postinstalling() As String
            Get
                Return ResourceManager.GetString("T_Installer_Postinstalling", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Installer_Preinstalling() As String
            Get
                Return ResourceManager.GetString("T_Installer_Preinstalling", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Installer_Reloading() As String
            Get
                Return ResourceManager.GetString("T_Installer_Reloading", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Installer_RemovePrompt() As String
            Get
                Return ResourceManager.GetString("T_Installer_RemovePrompt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Installer_Report() As String
            Get
                Return ResourceManager.GetString("T_Installer_Report", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Installer_Starting() As String
            Get
                Return ResourceManager.GetString("T_Installer_Starting", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_LicenceForm_BadEmail() As String
            Get
                Return ResourceManager.GetString("T_LicenceForm_BadEmail", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_LicenceForm_Caption() As String
            Get
                Return ResourceManager.GetString("T_LicenceForm_Caption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_LicenceForm_DeleteAll() As String
            Get
                Return ResourceManager.GetString("T_LicenceForm_DeleteAll", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_LicenceForm_Email() As String
            Get
                Return ResourceManager.GetString("T_LicenceForm_Email", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_LicenceForm_ExpiredLicence() As String
            Get
                Return ResourceManager.GetString("T_LicenceForm_ExpiredLicence", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_LicenceForm_GetEmail() As String
            Get
                Return ResourceManager.GetString("T_LicenceForm_GetEmail", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_LicenceForm_GetLicence() As String
            Get
                Return ResourceManager.GetString("T_LicenceForm_GetLicence", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_LicenceForm_IncorrectProduct() As String
            Get
                Return ResourceManager.GetString("T_LicenceForm_IncorrectProduct", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_LicenceForm_InvalidLicence() As String
            Get
                Return ResourceManager.GetString("T_LicenceForm_InvalidLicence", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_LicenceForm_NoEmail() As String
            Get
                Return ResourceManager.GetString("T_LicenceForm_NoEmail", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Licenceform_NoLicence() As String
            Get
                Return ResourceManager.GetString("T_Licenceform_NoLicence", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_LicenceForm_Retries() As String
            Get
                Return ResourceManager.GetString("T_LicenceForm_Retries", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_LicenceForm_Status() As String
            Get
                Return ResourceManager.GetString("T_LicenceForm_Status", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_LicenceForm_Unlicenced() As String
            Get
                Return ResourceManager.GetString("T_LicenceForm_Unlicenced", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_LicenceForm_ValidDated() As String
            Get
                Return ResourceManager.GetString("T_LicenceForm_ValidDated", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_LicenceForm_ValidOpen() As String
            Get
                Return ResourceManager.GetString("T_LicenceForm_ValidOpen", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Loader_InvalidConfig() As String
            Get
                Return ResourceManager.GetString("T_Loader_InvalidConfig", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Loader_InvalidEmail() As String
            Get
                Return ResourceManager.GetString("T_Loader_InvalidEmail", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Loader_InvalidLevel() As String
            Get
                Return ResourceManager.GetString("T_Loader_InvalidLevel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Loader_InvalidMMVersion() As String
            Get
                Return ResourceManager.GetString("T_Loader_InvalidMMVersion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Loader_InvalidProduct() As String
            Get
                Return ResourceManager.GetString("T_Loader_InvalidProduct", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Loader_InvalidPubLevel() As String
            Get
                Return ResourceManager.GetString("T_Loader_InvalidPubLevel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Loader_WrongLicence() As String
            Get
                Return ResourceManager.GetString("T_Loader_WrongLicence", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_OptionsForm_About() As String
            Get
                Return ResourceManager.GetString("T_OptionsForm_About", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_OptionsForm_AutoDisable() As String
            Get
                Return ResourceManager.GetString("T_OptionsForm_AutoDisable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_OptionsForm_AutoInstall() As String
            Get
                Return ResourceManager.GetString("T_OptionsForm_AutoInstall", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_OptionsForm_Caption() As String
            Get
                Return ResourceManager.GetString("T_OptionsForm_Caption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_OptionsForm_DeveloperOptions() As String
            Get
                Return ResourceManager.GetString("T_OptionsForm_DeveloperOptions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_OptionsForm_EditProperties() As String
            Get
                Return ResourceManager.GetString("T_OptionsForm_EditProperties", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_OptionsForm_EnableAll() As String
            Get
                Return ResourceManager.GetString("T_OptionsForm_EnableAll", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_OptionsForm_EnabledApps() As String
            Get
                Return ResourceManager.GetString("T_OptionsForm_EnabledApps", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_OptionsForm_ExtendedOptions() As String
            Get
                Return ResourceManager.GetString("T_OptionsForm_ExtendedOptions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_OptionsForm_InstallUnsigned() As String
            Get
                Return ResourceManager.GetString("T_OptionsForm_InstallUnsigned", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_OptionsForm_LoadEvents() As String
            Get
                Return ResourceManager.GetString("T_OptionsForm_LoadEvents", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_OptionsForm_LoadRate() As String
            Get
                Return ResourceManager.GetString("T_OptionsForm_LoadRate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_OptionsForm_LoggingHistory() As String
            Get
                Return ResourceManager.GetString("T_OptionsForm_LoggingHistory", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_OptionsForm_LoggingLevel() As String
            Get
                Return ResourceManager.GetString("T_OptionsForm_LoggingLevel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_OptionsForm_NoTip() As String
            Get
                Return ResourceManager.GetString("T_OptionsForm_NoTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_OptionsForm_NotLoaded() As String
            Get
                Return ResourceManager.GetString("T_OptionsForm_NotLoaded", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_OptionsForm_NoVersion() As String
            Get
                Return ResourceManager.GetString("T_OptionsForm_NoVersion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_OptionsForm_PeriodicEvents() As String
            Get
                Return ResourceManager.GetString("T_OptionsForm_PeriodicEvents", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_OptionsForm_PrevBuilds() As String
            Get
                Return ResourceManager.GetString("T_OptionsForm_PrevBuilds", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_OptionsForm_Reset() As String
            Get
                Return ResourceManager.GetString("T_OptionsForm_Reset", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_OptionsFormAppsFolder() As String
            Get
                Return ResourceManager.GetString("T_OptionsFormAppsFolder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Uninstaller_Cancelled() As String
            Get
                Return ResourceManager.GetString("T_Uninstaller_Cancelled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Uninstaller_FileInUse() As String
            Get
                Return ResourceManager.GetString("T_Uninstaller_FileInUse", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Uninstaller_FileRemoved() As String
            Get
                Return ResourceManager.GetString("T_Uninstaller_FileRemoved", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Uninstaller_Finishing() As String
            Get
                Return ResourceManager.GetString("T_Uninstaller_Finishing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Uninstaller_FolderBlocked() As String
            Get
                Return ResourceManager.GetString("T_Uninstaller_FolderBlocked", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Uninstaller_FolderNotFound() As String
            Get
                Return ResourceManager.GetString("T_Uninstaller_FolderNotFound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Uninstaller_FolderNotRemoved() As String
            Get
                Return ResourceManager.GetString("T_Uninstaller_FolderNotRemoved", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Uninstaller_FolderRemoved() As String
            Get
                Return ResourceManager.GetString("T_Uninstaller_FolderRemoved", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Uninstaller_FolderRetained() As String
            Get
                Return ResourceManager.GetString("T_Uninstaller_FolderRetained", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Uninstaller_NoInstaller() As String
            Get
                Return ResourceManager.GetString("T_Uninstaller_NoInstaller", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Uninstaller_NotFound() As String
            Get
                Return ResourceManager.GetString("T_Uninstaller_NotFound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Uninstaller_Reloading() As String
            Get
                Return ResourceManager.GetString("T_Uninstaller_Reloading", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Uninstaller_Report() As String
            Get
                Return ResourceManager.GetString("T_Uninstaller_Report", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Uninstaller_Starting() As String
            Get
                Return ResourceManager.GetString("T_Uninstaller_Starting", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_Uninstaller_WrongInstaller() As String
            Get
                Return ResourceManager.GetString("T_Uninstaller_WrongInstaller", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_YesNoForm_No() As String
            Get
                Return ResourceManager.GetString("T_YesNoForm_No", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_YesNoForm_NoAll() As String
            Get
                Return ResourceManager.GetString("T_YesNoForm_NoAll", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_YesNoForm_Yes() As String
            Get
                Return ResourceManager.GetString("T_YesNoForm_Yes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T_YesNoForm_YesAll() As String
            Get
                Return ResourceManager.GetString("T_YesNoForm_YesAll", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
