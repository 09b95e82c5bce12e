Option Strict On
Option Explicit On

Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("0, 0")> _
        Public Property AppChooserLocation() As Global.System.Drawing.Point
            Get
                Return CType(Me("AppChooserLocation"), Global.System.Drawing.Point)
            End Get
            Set
                Me("AppChooserLocation") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("0, 0")> _
        Public Property AppChooserSize() As Global.System.Drawing.Size
            Get
                Return CType(Me("AppChooserSize"), Global.System.Drawing.Size)
            End Get
            Set
                Me("AppChooserSize") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("0, 0")> _
        Public Property ElementEditorLocation() As Global.System.Drawing.Point
            Get
                Return CType(Me("ElementEditorLocation"), Global.System.Drawing.Point)
            End Get
            Set
                Me("ElementEditorLocation") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("0, 0")> _
        Public Property ElementEditorSize() As Global.System.Drawing.Size
            Get
                Return CType(Me("ElementEditorSize"), Global.System.Drawing.Size)
            End Get
            Set
                Me("ElementEditorSize") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("0, 0")> _
        Public Property InfoFormLocation() As Global.System.Drawing.Point
            Get
                Return CType(Me("InfoFormLocation"), Global.System.Drawing.Point)
            End Get
            Set
                Me("InfoFormLocation") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("0, 0")> _
        Public Property InfoFormSize() As Global.System.Drawing.Size
            Get
                Return CType(Me("InfoFormSize"), Global.System.Drawing.Size)
            End Get
            Set
                Me("InfoFormSize") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("True")> _
        Public Property AppLoadEvents() As Boolean
            Get
                Return CType(Me("AppLoadEvents"), Boolean)
            End Get
            Set
                Me("AppLoadEvents") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("True")> _
        Public Property AutoInstallApps() As Boolean
            Get
                Return CType(Me("AutoInstallApps"), Boolean)
            End Get
            Set
                Me("AutoInstallApps") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("True")> _
        Public Property DisableUnloadableApps() As Boolean
            Get
                Return CType(Me("DisableUnloadableApps"), Boolean)
            End Get
            Set
                Me("DisableUnloadableApps") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property InstallUnsignedApps() As Boolean
            Get
                Return CType(Me("InstallUnsignedApps"), Boolean)
            End Get
            Set
                Me("InstallUnsignedApps") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("True")> _
        Public Property EditElementsOnInsert() As Boolean
            Get
                Return CType(Me("EditElementsOnInsert"), Boolean)
            End Get
            Set
                Me("EditElementsOnInsert") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("True")> _
        Public Property PeriodicEvents() As Boolean
            Get
                Return CType(Me("PeriodicEvents"), Boolean)
            End Get
            Set
                Me("PeriodicEvents") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property FirstStartupComplete() As Boolean
            Get
                Return CType(Me("FirstStartupComplete"), Boolean)
            End Get
            Set
                Me("FirstStartupComplete") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("True")> _
        Public Property UseSystemPasswordChar() As Boolean
            Get
                Return CType(Me("UseSystemPasswordChar"), Boolean)
            End Get
            Set
                Me("UseSystemPasswordChar") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("9")> _
        Public Property LoadRate() As Integer
            Get
                Return CType(Me("LoadRate"), Integer)
            End Get
            Set
                Me("LoadRate") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("0")> _
        Public Property LoggingLevel() As Integer
            Get
                Return CType(Me("LoggingLevel"), Integer)
            End Get
            Set
                Me("LoggingLevel") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("3")> _
        Public Property LoggingHistory() As Integer
            Get
                Return CType(Me("LoggingHistory"), Integer)
            End Get
            Set
                Me("LoggingHistory") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("3")> _
        Public Property PreviousBuilds() As Integer
            Get
                Return CType(Me("PreviousBuilds"), Integer)
            End Get
            Set
                Me("PreviousBuilds") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("0")> _
        Public Property LicenceRetries() As Integer
            Get
                Return CType(Me("LicenceRetries"), Integer)
            End Get
            Set
                Me("LicenceRetries") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property Licence() As String
            Get
                Return CType(Me("Licence"), String)
            End Get
            Set
                Me("Licence") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property MRUAboutDirectory() As String
            Get
                Return CType(Me("MRUAboutDirectory"), String)
            End Get
            Set
                Me("MRUAboutDirectory") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property MRUApp() As String
            Get
                Return CType(Me("MRUApp"), String)
            End Get
            Set
                Me("MRUApp") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property MRUDirectory() As String
            Get
                Return CType(Me("MRUDirectory"), String)
            End Get
            Set
                Me("MRUDirectory") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property MRUInstallerDirectory() As String
            Get
                Return CType(Me("MRUInstallerDirectory"), String)
            End Get
            Set
                Me("MRUInstallerDirectory") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property UserAppsFolder() As String
            Get
                Return CType(Me("UserAppsFolder"), String)
            End Get
            Set
                Me("UserAppsFolder") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property DisabledAppList() As Global.System.Collections.Specialized.StringCollection
            Get
                Return CType(Me("DisabledAppList"), Global.System.Collections.Specialized.StringCollection)
            End Get
            Set
                Me("DisabledAppList") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property NVTokenNames() As Global.System.Collections.Specialized.StringCollection
            Get
                Return CType(Me("NVTokenNames"), Global.System.Collections.Specialized.StringCollection)
            End Get
            Set
                Me("NVTokenNames") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property NVTokenValues() As Global.System.Collections.Specialized.StringCollection
            Get
                Return CType(Me("NVTokenValues"), Global.System.Collections.Specialized.StringCollection)
            End Get
            Set
                Me("NVTokenValues") = value
            End Set
        End Property

    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.AppStudio.My.MySettings
            Get
                Return Global.AppStudio.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
