Option Strict On
Option Explicit On
Imports System.Threading
Imports System.Web
Imports AppStudio.Utilities
Imports Mindjet.MindManager.Interop
Imports Extensibility
Imports Microsoft.Win32


''' <summary>
''' Shared state for the add-in's connect lifecycle; a module has one copy per process, so every
''' caller sees the same host references.
''' </summary>
Friend Module ConnectFunctions

#Region "Private Constants, Variables, Enums, etc..."

#End Region
#Region "Friend Variables"
    Private o__AddInInstance As Object = Nothing

    ''' <summary>
    ''' Nothing until AddInOnConnection assigns it, and cleared again in AddInOnDisconnection,
    ''' so code running outside that window cannot rely on it.
    ''' </summary>
    Friend m__MindManager As Application = Nothing

    ''' <summary>
    ''' Starts at UseDefault and is moved to False only at the end of AddInOnStartupComplete.
    ''' </summary>
    Friend b__StartupComplete As TriState = TriState.UseDefault

#End Region
#Region "AddIn Connect Functions"

    ''' <summary>
    ''' OnConnection event - Fires when this add-in is connected to a running MindManager instance
    ''' </summary>
    ''' <param name="application"></param>
    ''' <param name="connectMode"></param>
    ''' <param name="addInInst"></param>
    ''' <param name="custom"></param>
    ''' <remarks></remarks>
    Friend Sub AddInOnConnection(ByVal application As Object,
                                 ByVal connectMode As Extensibility.ext_ConnectMode,
                                 ByVal addInInst As Object,
                                 ByRef custom As System.Array)

        Try
            ' Assign our references, etc.
            m__MindManager = DirectCast(application, Application)
            o__AddInInstance = addInInst

            ' Set the language used in the add-in to the one used by MindManager
            Dim s_MindManagerLanguage As String = m__MindManager.MindManagerLanguage
            ' The CultureInfo constructor throws on a name it does not recognise; the Catch
            ' below then reports it and CommonsLoad is never reached.
            Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(s_MindManagerLanguage)

            ' Set minimum release version number
            Dim minimumVersion As String = "26.0.136"
            ' Compared as a string against the major version, so the host must report exactly
            ' "26". Keep it in step with AppTargetHostEdition and the registry key in
            ' GetLoadBehaviour.
            Dim hostVersion As String = "26"

            ' Check for proper Host version (Version targeted and version to minimum version required, optional)
            If MindManagerVersionMajor() <> hostVersion Then
                ' Both failed checks only show an error form and return normally; CommonsLoad
                ' runs only when both checks pass.
                ErrorFormShow("AddInOnConnection() event", $"Version compiled for v{hostVersion} is installed on v{MindManagerVersionMajor()}",
                                          Nothing, InfoForm.EnumInfoFormType.ift_Error, True)
            ElseIf MindManagerVersionAsDouble() < VersionAsDouble(minimumVersion) Then
                ErrorFormShow("AddInOnConnection event", $"Host version v{MindManagerVersion()} is below minimum requirements (v{minimumVersion})",
                                          Nothing, InfoForm.EnumInfoFormType.ift_Error, True)
            Else
                ' Version of MindManager AND Operating System are supported

                CommonsLoad()
                ' The host calls OnStartupComplete only for an add-in connected at its startup.
                If connectMode <> Extensibility.ext_ConnectMode.ext_cm_Startup Then AddInOnStartupComplete(custom)

            End If

        Catch ex As Exception
            ' The exception is shown rather than rethrown, so no error from connecting
            ' propagates out of this method.
            MessageBox($"AddInOnConnection(){vbNewLine}{ex.Message}{vbNewLine}{ex.StackTrace}", MsgBoxStyle.Exclamation, "")
        End Try

    End Sub


    ''' <summary>
    ''' OnAddInsUpdate event - Fires when the collection of global-level add-ins in a MindManager instance changes
    ''' </summary>
    ''' <param name="custom"></param>
    ''' <remarks></remarks>
    Friend Sub AddInOnAddInsUpdate(ByRef custom As Array)

        ' This method handles the OnAddInsUpdate event, which fires when the collection of global-level add-ins in a MindManager instance changes.
        ' Two such situations exist:
        '  - When a global-level add-in is installed to a running MindManager instance (via the Add-in Manager option within the Options dialog).
        '  - When an affiliate add-in is connected to MindManager.

    End Sub


    Friend Sub AddInOnStartupComplete(ByRef custom As Array)

        ' This method handles the OnStartupComplete event, which fires when the add-in is fully loaded into the MindManager application.

        ' If document open on startup and not saved previously set the Modified property so
        ' the save dialog will display when you quit MindManager.

        If m__MindManager.ActiveDocument IsNot Nothing Then
            ' An empty Path means the document has never been saved to disk.
            If String.IsNullOrEmpty(m__MindManager.ActiveDocument.Path) Then
                m__MindManager.ActiveDocument.SetModified(True)
            End If
        End If

        ' set the startup complete flag
        b__StartupComplete = TriState.False

    End Sub


    ''' <summary>
    ''' OnDisconnection event - Fires when this add-in is disconnected from a running MindManager instance.
    ''' </summary>
    ''' <param name="RemoveMode"></param>
    ''' <param name="custom"></param>
    ''' <remarks></remarks>
    Friend Sub AddInOnDisconnection(ByVal RemoveMode As Extensibility.ext_DisconnectMode, ByRef custom As Array)

        ' CommonsDispose is the counterpart of CommonsLoad, which may not have run if the
        ' version checks failed at connect.
        Try
            CommonsDispose()

        Catch ex As Exception
            MessageBox($"AddInOnDisconnection(){vbNewLine}{ex.Message}{vbNewLine}{ex.StackTrace}", MsgBoxStyle.Exclamation, "")
        Finally

            ' Runs even when CommonsDispose throws, so the host references are always dropped
            ' on disconnect.
            m__MindManager = Nothing
            o__AddInInstance = Nothing

            ' Forces a collection so the runtime wrappers around the released host objects are
            ' finalised now rather than at some later collection.
            System.GC.Collect()

        End Try

    End Sub


    ''' <summary>
    ''' OnBeginShutdown event - Fires when the add-in is about to be disconnected from a running MindManager instance.
    ''' </summary>
    ''' <param name="custom"></param>
    ''' <remarks></remarks>
    Friend Sub AddInOnBeginShutdown(ByRef custom As Array)

        ' This method handles the OnBeginShutdown event, which fires when the add-in is about to be disconnected from a running MindManager instance.
        ' You may want to use this method to destroy add-in database objects, terminate threads, release COM objects, etc.

    End Sub

#End Region
#Region "AddIn Utility Functions"

    ''' <summary>
    ''' Reads the version number from the Assembly info and modifies the string template.
    ''' M is Major version, N is Minor version B is Build number and R is Revision number
    ''' </summary>
    ''' <param name="s_Template"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function AddInGetVersion(s_Template As String) As String

        Dim o_Version As Version = Reflection.Assembly.GetExecutingAssembly().GetName().Version

        ' Replace Version Number Placeholders with Version from Assembly
        s_Template = s_Template.Replace("M", o_Version.Major.ToString)
        s_Template = s_Template.Replace("N", o_Version.Minor.ToString)
        s_Template = s_Template.Replace("B", o_Version.Build.ToString)
        ' MinorRevision is the low 16 bits of the revision number.
        s_Template = s_Template.Replace("R", o_Version.MinorRevision.ToString)

        o_Version = Nothing
        Return s_Template

    End Function

    Friend Function AppAssemblyPath() As String

        ' Cached for the life of the process; an empty value means it has not been computed
        ' yet.
        Static s_AppAssemblyPath As String = String.Empty
        If s_AppAssemblyPath.Length = 0 Then
            Dim o_CodeBase As New System.Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
            ' CodeBase is a file URI whose path is escaped (a space appears as %20), so it is
            ' unescaped before use. The trailing separator lets callers append a file name
            ' directly.
            s_AppAssemblyPath = IO.Path.GetDirectoryName(System.Uri.UnescapeDataString(o_CodeBase.AbsolutePath)) & IO.Path.DirectorySeparatorChar
        End If
        Return s_AppAssemblyPath

    End Function

    Friend Function AppCopyright() As String

        Dim s_Copyright As String = String.Empty
        ' GetCustomAttribute returns Nothing when the assembly has no such attribute, and an
        ' empty string is returned then.
        Dim o_CopyrightAttribute As System.Reflection.AssemblyCopyrightAttribute = CType(Attribute.GetCustomAttribute([Reflection].Assembly.GetExecutingAssembly(), GetType(System.Reflection.AssemblyCopyrightAttribute)), System.Reflection.AssemblyCopyrightAttribute)
        If o_CopyrightAttribute IsNot Nothing Then
            s_Copyright = o_CopyrightAttribute.Copyright
            o_CopyrightAttribute = Nothing
        End If
        Return s_Copyright

    End Function


    Friend Function AppCompany() As String

        Dim s_Company As String = String.Empty
        Dim o_CompanyAttribute As System.Reflection.AssemblyCompanyAttribute = CType(Attribute.GetCustomAttribute([Reflection].Assembly.GetExecutingAssembly(), GetType(System.Reflection.AssemblyCompanyAttribute)), System.Reflection.AssemblyCompanyAttribute)
        If o_CompanyAttribute IsNot Nothing Then
            s_Company = o_CompanyAttribute.Company
            o_CompanyAttribute = Nothing
        End If

        Return s_Company

    End Function


    Friend Function AppTargetHostEdition() As String

        Static s_TargetHostEdition As String = String.Empty
        If s_TargetHostEdition.Length = 0 Then
            ' Must match the host major version checked in AddInOnConnection.
            s_TargetHostEdition = "26"
        End If
        Return s_TargetHostEdition

    End Function

#End Region
    Friend Function AppHostVersions() As String

        Dim s_HostVersions As String = String.Empty

        s_HostVersions = String.Format("DEBUG = {0}", False.ToString())
        s_HostVersions &= String.Format("{0}AppTargetHostEdition() = {1}", vbNewLine, AppTargetHostEdition())
        s_HostVersions &= String.Format("{0}LoadBehaviour(HKLM) = {1}", vbNewLine, GetLoadBehaviour(Registry.LocalMachine))
        s_HostVersions &= String.Format("{0}LoadBehaviour(HKCU) = {1}", vbNewLine, GetLoadBehaviour(Registry.CurrentUser))

        s_HostVersions &= String.Format("{0}MindManagerVersion() = {1}", vbNewLine, MindManagerVersion())
        s_HostVersions &= String.Format("{0}MindManagerArchitecture() = {1}", vbNewLine, MindManagerArchitecture())
        s_HostVersions &= String.Format("{0}MindManagerLanguage() = {1}", vbNewLine, MindManagerLanguage())
        s_HostVersions &= String.Format("{0}MindManagerMacrosEnabled() = {1}", vbNewLine, MindManagerHasMacros().ToString(System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))

        s_HostVersions &= String.Format("{0}MindManager User = {1}, {2} ({3})", vbNewLine, MindManagerUserName(True), MindManagerUserEmail(True), MindManagerUserOrg(True))

        s_HostVersions &= String.Format("{0}WindowsLanguage() = {1}", vbNewLine, WindowsLanguage())
        s_HostVersions &= String.Format("{0}WindowsVersion() = {1}", vbNewLine, WindowsVersion())

        s_HostVersions &= String.Format("{0}Microsoft .Net / CLR version = {1}", vbNewLine, System.Environment.Version.ToString)

        s_HostVersions &= String.Format("{0}Reference Hash = {1}", vbNewLine, ReferenceHash())

        Return s_HostVersions

    End Function

    ''' <summary>Returns application info for display purposes.</summary>
    Friend Function AppInfo() As String

        Dim s_appInfo As String = $"{My.Resources.T_BaseAppNameShort}{vbNewLine}Assembly: {Reflection.Assembly.GetExecutingAssembly().GetName().Name} v{AddInGetVersion("M.N.B.R")}"
        If AppCompany().Length > 0 Then s_appInfo = $"{s_appInfo}{vbNewLine}{AppCompany()}"
        If AppCopyright().Length > 0 Then s_appInfo = $"{s_appInfo}{vbNewLine}{AppCopyright()}"
        s_appInfo = $"{s_appInfo}{vbNewLine}Assembly Path = {AppAssemblyPath()}"

        Return s_appInfo

    End Function


    ''' <summary>Returns AddIn LoadBehaviour for Display</summary>
    Public Function GetLoadBehaviour(o_Hive As RegistryKey) As String

        ' Relative path, looked up under whichever hive is passed in (HKLM or HKCU).
        Const s_Key As String = "Software\Mindjet\MindManager\26\AddIns\AppStudio.26.Connect"
        Dim s_ValueName As String = String.Format("{0}\{1}\{2}", o_Hive.ToString, s_Key, "LoadBehavior")
        Dim s_Data As String = "Not found"
        Dim r_Key As RegistryKey = Nothing

        Try
            ' Open the registry key
            r_Key = o_Hive.OpenSubKey(s_Key)

            If r_Key IsNot Nothing Then
                ' A missing value prints as blank after "=", while a missing key leaves "Not
                ' found".
                s_Data = $"{s_ValueName} = {CStr(r_Key.GetValue("LoadBehavior", ""))}"
                r_Key.Close()
            End If

        Catch ex As Exception
            ' On a registry error the error form is shown and "Not found" is still returned.
            ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, $"ValueName {s_ValueName}", ex, InfoForm.EnumInfoFormType.ift_Error, True)
        Finally
            r_Key = Nothing
        End Try

        Return s_Data

    End Function


    Friend Function SessionGuid() As String

        Return s__SessionGuid

    End Function

End Module
