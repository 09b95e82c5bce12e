' Shared helpers for a MindManager add-in. They resolve and test files and folders against an app
' and its chain of parent apps, handle strings and tokens, convert values, and report errors
' through an info form and the session log. They also wrap the MindManager interop for documents,
' topics, markers, custom properties, XML attributes, the ribbon and commands. Several results are
' cached in module fields or Static locals on the first successful call, so later changes on disk
' or in the host are not seen afterwards. Topic and document attributes share one default
' namespace, encode names with XmlConvert and values with HTML encoding, so reads must go through
' the matching getters. Argument lists are stored in two text schemas, pipe-separated and a quoted
' comma form, each with a writer and a reader.
Imports System.IO
Imports System.Web
Imports Microsoft.Win32
Imports System.Text
Imports Mindjet.MindManager.Interop
Imports System.Xml

Module Utilities

    ''' <summary>
    ''' File-name prefixes that TopicAssertImage checks to size an inserted image: names starting
    ''' with the small prefix get 5 by 5, names starting with the large prefix get 10 by 10.
    ''' </summary>
    Friend Const T_SmallImage = "_16_"
    Friend Const T_LargeImage = "_32_"

    Friend Const N_NoIndex% = -1

#Region "=== Constants ======================================================================================================="

#Region "--- Windows ------------------------------------------------------------------------------------------------------"

    ''' <summary>
    ''' Registry paths under the current user hive, read by MindManagerUserOrg and
    ''' MindManagerLocalLibrary; the paths are fixed to the host major-version segment written into
    ''' them.
    ''' </summary>
    Friend Const T_MMSettingsKey = "Software\Mindjet\MindManager\26\Settings"
    Friend Const T_MMUserOrganization = "UserCompanyName"
    Friend Const T_MMAddInKey = "Software\Mindjet\MindManager\26\AddIns\AppStudio.26.Connect"
    Friend Const T_MMResourceLanguageValue = "ResourceLanguage"
    Friend Const T_MMLoadBehaviorValue = "LoadBehavior"
    Friend Const T_MacroOverrideValue = "MacroOverride"
    Friend Const T_MMLocalLibraryDirectory = "LocalLibraryDirectory"
    Friend Const T_MMRESOURCELANG = "MM26RESOURCELANG"
    Friend Const T_MMInstallerKey = "Software\Mindjet\MindManager\26\Installer"
    ''' <summary>
    ''' Full path that includes the hive name, because My.Computer.Registry.GetValue in
    ''' MindManagerHasMacros needs the hive spelled out rather than an opened RegistryKey.
    ''' </summary>
    Friend Const T_MMFeaturesKey = "HKEY_LOCAL_MACHINE\SOFTWARE\Classes\Installer\Features\DB4295EEF6A93634EAA5605E91589131"

#End Region

#End Region

    ''' <summary>
    ''' Cache for MMSettingsFolder; it stays empty until a matching version folder is found, so an
    ''' unsuccessful search runs again on the next call.
    ''' </summary>
    Private s__MMSettingsFolder As String = String.Empty
    ''' <summary>
    ''' Built from an empty name, so StringCleanFLA pads it to four dashes, "----".
    ''' </summary>
    Friend s__EmptyFLA As String = StringCleanFLA("")
    ''' <summary>
    ''' Cache for MindManagerHasMacros: UseDefault means not decided yet, and True or False is kept
    ''' for the rest of the session.
    ''' </summary>
    Private b__MindManagerHasMacros As TriState = TriState.UseDefault

#Region "=== Properties ==================================================================================================="

#Region "--- Paths ------------------------------------------------------------------------------------------------------"

    ''' <summary>
    ''' Tries the release layout first (a subfolder named after the base app beside the assembly
    ''' path) and falls back to the debug layout one level up. The first non-empty result is kept in
    ''' the Static, so later calls ignore b_IsDebugBuild. For example, if AppAssemblyPath returns
    ''' C:\A\B, the release path is C:\A\B\Name\ and the debug path is C:\A\Name\.
    ''' </summary>
    Friend Function FolderBaseApp(Optional b_IsDebugBuild As TriState = TriState.UseDefault) As String
        Static s__baseAppFolder As String = String.Empty
        If String.IsNullOrEmpty(s__baseAppFolder) = True Then
            Select Case b_IsDebugBuild
                Case TriState.True
                    s__baseAppFolder = Path.GetFullPath(Path.Combine(ConnectFunctions.AppAssemblyPath(), "..\" & My.Resources.T_BaseAppNameShort & "\"))
                Case TriState.False
                    s__baseAppFolder = Path.GetFullPath(Path.Combine(ConnectFunctions.AppAssemblyPath(), My.Resources.T_BaseAppNameShort & "\"))
                    If Directory.Exists(s__baseAppFolder) = False Then
                        ' The Static is cleared before recursing because the inner call tests the
                        ' same variable; without this it would return the missing release path
                        ' unchanged. The debug path is returned without an existence check.
                        s__baseAppFolder = String.Empty
                        s__baseAppFolder = FolderBaseApp(TriState.True)
                    End If
                Case TriState.UseDefault
                    s__baseAppFolder = FolderBaseApp(TriState.False)
            End Select
        End If
        Return s__baseAppFolder
    End Function

    ''' <summary>
    ''' Same release-then-debug lookup and caching as FolderBaseApp, for the "Installer Assets"
    ''' folder.
    ''' </summary>
    Friend Function FolderInstallerAssets(Optional b_IsDebugBuild As TriState = TriState.UseDefault) As String
        Static s__installerAssetsFolder As String = String.Empty
        If String.IsNullOrEmpty(s__installerAssetsFolder) = True Then
            Select Case b_IsDebugBuild
                Case TriState.True
                    s__installerAssetsFolder = Path.GetFullPath(Path.Combine(ConnectFunctions.AppAssemblyPath(), "..\Installer Assets\"))
                Case TriState.False
                    s__installerAssetsFolder = Path.GetFullPath(Path.Combine(ConnectFunctions.AppAssemblyPath(), "Installer Assets\"))
                    If Directory.Exists(s__installerAssetsFolder) = False Then
                        s__installerAssetsFolder = String.Empty
                        s__installerAssetsFolder = FolderInstallerAssets(TriState.True)
                    End If
                Case TriState.UseDefault
                    s__installerAssetsFolder = FolderInstallerAssets(TriState.False)
            End Select
        End If
        Return s__installerAssetsFolder
    End Function

    ''' <summary>
    ''' Returns only a file name, "&lt;short base app name&gt;.xml", with no folder; callers must
    ''' combine it with a folder themselves.
    ''' </summary>
    Friend Function FileBaseApp() As String
        Return $"{My.Resources.T_BaseAppNameShort}.xml"
    End Function

    ''' <summary>
    ''' Resolves a name against the app's folder and, if the file is missing there, against each
    ''' parent app in turn, and finally against the base app. s_FileName is replaced by the full
    ''' path only on success; empty or whitespace input returns False and leaves it unchanged. The
    ''' recursive calls pass the original argument, so a relative name is re-combined with each
    ''' ancestor's folder.
    ''' </summary>
    Friend Function FileResolve(ByRef s_FileName$, o_App As App) As Boolean

        Dim s_File$

        FileResolve = False

        s_File = s_FileName.Trim

        ' Nothing falls back to the base app, so o__BaseApp must already be set when no app is
        ' passed.
        If o_App Is Nothing Then o_App = Commons.o__BaseApp
        If String.IsNullOrEmpty(s_File) = False Then
            If Path.IsPathRooted(s_File) = False Then
                s_File = Path.Combine(o_App.Folder, s_File)
            End If
            ' A rooted path that does not exist still goes through the parent chain, but
            ' Path.Combine keeps a rooted second argument unchanged, so the result stays False.
            If File.Exists(s_File) = True Then
                s_FileName = s_File
                FileResolve = True
            Else
                If o_App.HasParentApp = True Then
                    FileResolve = FileResolve(s_FileName, o_App.ParentApp)
                Else
                    ' The base app is tried only once, at the top of a chain that did not already
                    ' end at it, which prevents endless recursion when o_App is the base app.
                    If Commons.o__BaseApp Is Nothing = False Then
                        If o_App Is Commons.o__BaseApp = False Then
                            FileResolve = FileResolve(s_FileName, Commons.o__BaseApp)
                        End If
                    End If
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' AppInfo variant of FileResolve: it climbs only through ParentAppInfo and has no final
    ''' base-app fallback. A parent is searched for the bare file name only, so "sub\a.txt" missing
    ''' under the app folder is looked up as "a.txt" in the parent folder.
    ''' </summary>
    Friend Function FileResolve(ByRef s_FilePath$, o_AppInfo As AppInfo) As Boolean

        Dim s_File$

        FileResolve = False

        s_File = s_FilePath.Trim

        If o_AppInfo Is Nothing Then o_AppInfo = Commons.o__CommonAppInfos.BaseAppInfo
        If String.IsNullOrEmpty(s_File) = False Then
            If Path.IsPathRooted(s_File) = False Then
                s_File = Path.Combine(o_AppInfo.Folder, s_File)
            End If
            If File.Exists(s_File) = True Then
                s_FilePath = s_File
                FileResolve = True
            Else
                If o_AppInfo.HasParentAppInfo = True Then
                    Dim s_FilenameOnly As String = Path.GetFileName(s_FilePath)
                    If FileResolve(s_FilenameOnly, o_AppInfo.ParentAppInfo) = True Then
                        ' On a match in a parent, the caller receives the full path that the
                        ' recursive call built.
                        s_FilePath = s_FilenameOnly
                        FileResolve = True
                    End If
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Resolves the path and then strips the app folder to make it relative, for example
    ''' C:\Apps\X\img\a.png with folder C:\Apps\X gives "img\a.png". A file found in a parent app's
    ''' folder keeps its full path because the prefix test is case-sensitive and folder-specific.
    ''' o_AppInfo must not be Nothing, because its Folder is read before FileResolve can substitute
    ''' the base app info.
    ''' </summary>
    Friend Function FileUnresolve(ByRef s_FilePath As String, o_AppInfo As AppInfo) As Boolean
        Dim s_Folder As String

        FileUnresolve = False

        s_Folder = o_AppInfo.Folder
        If FileResolve(s_FilePath, o_AppInfo) = True Then
            ' A separator is appended so that a folder "C:\X" does not match a sibling such as
            ' "C:\X2\file".
            If s_Folder.EndsWith(Path.DirectorySeparatorChar) = False Then
                s_Folder &= Path.DirectorySeparatorChar
            End If
            If s_FilePath.StartsWith(s_Folder) Then
                s_FilePath = s_FilePath.Substring(s_Folder.Length)
            End If
            FileUnresolve = True
        End If

    End Function

    ''' <summary>
    ''' Appends one "description |patterns" pair to a file-dialog filter string, adding "|" first
    ''' when the filter already has entries. For example, an empty filter with "Maps" and
    ''' "mmap;.xml" becomes "Maps |*.mmap;*.xml"; extensions may be given with or without the
    ''' leading dot.
    ''' </summary>
    Friend Sub FileBuildFilter(ByRef s_Filter$, s_Description$, s_Extensions$)

        Dim a_Exts$()
        Dim s_WCards$
        Dim s_Ext$

        a_Exts = s_Extensions.Trim.Split(CChar(";"))
        s_WCards = String.Empty
        If String.IsNullOrEmpty(s_Filter) = False Then
            s_Filter &= "|"
        End If
        For Each s_Ext In a_Exts
            If s_WCards.Length > 0 Then s_WCards &= ";"
            If s_Ext.StartsWith(".") = True Then
                s_WCards &= $"*{s_Ext}"
            Else
                s_WCards &= $"*.{s_Ext}"
            End If
        Next
        s_Filter &= $"{s_Description} |{s_WCards}"

    End Sub

    ''' <summary>
    ''' Swaps the ending only when the trimmed name ends with s_FromExt, ignoring case; for example
    ''' "a.TXT" with ".txt" and ".xml" gives "a.xml". Any other name comes back trimmed and
    ''' otherwise unchanged.
    ''' </summary>
    Friend Function FileChangeExtension(s_FileName$, s_FromExt$, s_ToExt$) As String

        FileChangeExtension = s_FileName.Trim
        If FileChangeExtension.EndsWith(s_FromExt, StringComparison.CurrentCultureIgnoreCase) = True Then
            FileChangeExtension = FileChangeExtension.Substring(0, FileChangeExtension.Length - s_FromExt.Length)
            FileChangeExtension &= s_ToExt
        End If

    End Function

    ''' <summary>
    ''' Appends the extension only when the trimmed name does not already end with it, ignoring
    ''' case: "a" becomes "a.xml", while "a.XML" is returned as is. An empty name stays empty, so a
    ''' bare extension is never produced.
    ''' </summary>
    Friend Function FileAssertExtension(s_FileName$, s_Extension$) As String

        FileAssertExtension = s_FileName.Trim
        If FileAssertExtension.Length > 0 Then
            If FileAssertExtension.EndsWith(s_Extension, StringComparison.CurrentCultureIgnoreCase) = False Then
                FileAssertExtension &= s_Extension
            End If
        End If

    End Function

#End Region

#Region "--- Folders ----------------------------------------------------------------------------------------------------"

    Public Function FolderCompare(s_Folder1 As String, s_Folder2 As String) As Boolean

        ' Compares case-insensitively after both names are trimmed and given a trailing separator,
        ' so "C:\a" equals "c:\A\"; relative parts such as ".." are not resolved.
        FolderCompare = (String.Compare(FolderCleanName(s_Folder1), FolderCleanName(s_Folder2), True) = 0)

    End Function

    Public Function FolderCleanName(s_Folder$) As String

        FolderCleanName = s_Folder.Trim
        If FolderCleanName.EndsWith(Path.DirectorySeparatorChar) = False Then
            FolderCleanName &= Path.DirectorySeparatorChar
        End If

    End Function

    ''' <summary>
    ''' Removes the tree depth-first: subfolders first, then this folder's files, then the folder
    ''' itself, each through the VB FileSystem calls with the given recycle option and error-only
    ''' dialogs. It returns False only when the folder does not exist. Results of the nested calls
    ''' are ignored, and exceptions from the delete calls are not caught here.
    ''' </summary>
    Public Function FolderRemove(s_FolderPath$, e_RecycleOption As FileIO.RecycleOption) As Boolean

        Dim o_ParentFolder As IO.DirectoryInfo
        Dim a_SubFolders() As IO.DirectoryInfo
        Dim a_Files() As IO.FileInfo
        Dim o_Folder As IO.DirectoryInfo
        Dim o_File As IO.FileInfo

        FolderRemove = False
        If Directory.Exists(s_FolderPath) = True Then
            o_ParentFolder = New IO.DirectoryInfo(s_FolderPath)
            a_SubFolders = o_ParentFolder.GetDirectories
            For Each o_Folder In a_SubFolders
                FolderRemove(o_Folder.FullName, e_RecycleOption)
            Next
            a_Files = o_ParentFolder.GetFiles
            For Each o_File In a_Files
                FileIO.FileSystem.DeleteFile(o_File.FullName, FileIO.UIOption.OnlyErrorDialogs, e_RecycleOption)
            Next
            FileIO.FileSystem.DeleteDirectory(o_ParentFolder.FullName, FileIO.UIOption.OnlyErrorDialogs, e_RecycleOption)
            o_ParentFolder = Nothing
            FolderRemove = True
        End If

    End Function

    ''' <summary>
    ''' An empty name resolves to the app's own folder. The result always ends with a separator and
    ''' is written back only when the folder exists. Only a relative name falls back to the parent
    ''' chain, and the recursion passes the original name so that it is re-combined with each
    ''' ancestor's folder.
    ''' </summary>
    Friend Function FolderResolve(ByRef s_FolderName$, o_App As App) As Boolean

        Dim s_Folder$
        Dim b_IsRelative As Boolean

        b_IsRelative = False
        s_Folder = s_FolderName.Trim
        FolderResolve = False

        If o_App Is Nothing Then o_App = Commons.o__BaseApp
        If String.IsNullOrEmpty(s_Folder) = True Then
            s_Folder = o_App.Folder
        Else
            If Path.IsPathRooted(s_Folder) = False Then
                b_IsRelative = True
                s_Folder = Path.Combine(o_App.Folder, s_Folder)
            End If
        End If
        s_Folder = FolderAssertTrailingBackslash(s_Folder)

        If Directory.Exists(s_Folder) = True Then
            s_FolderName = s_Folder
            FolderResolve = True
        Else
            If (b_IsRelative = True) And (o_App.HasParentApp = True) Then
                FolderResolve = FolderResolve(s_FolderName, o_App.ParentApp)
            End If
        End If

    End Function

    ''' <summary>
    ''' Looks for the host's per-user settings folder at
    ''' %LOCALAPPDATA%\MindManager\&lt;subfolder&gt;\&lt;version&gt;, where the version folder name
    ''' must equal the running host's Version string exactly. A found path is cached; when nothing
    ''' is found the empty result is not cached, so the scan repeats on the next call. Any
    ''' exception, including a missing LOCALAPPDATA variable, returns an empty string without a
    ''' report.
    ''' </summary>
    Friend Function MMSettingsFolder() As String

        Dim s_SourceFolder As String
        Dim o_AppSettingsFolder As DirectoryInfo
        Dim a_Users As DirectoryInfo()
        Dim a_AppVersions As DirectoryInfo()
        Dim o_User As DirectoryInfo
        Dim o_AppVersion As DirectoryInfo

        Try

            'https://docs.microsoft.com/en-us/dotnet/framework/configure-apps/file-schema/local-and-roaming-user-settings/

            If String.IsNullOrEmpty(s__MMSettingsFolder) = True Then
                s_SourceFolder = Path.Combine(Environment.GetEnvironmentVariable("LOCALAPPDATA"), "MindManager")
                If Directory.Exists(s_SourceFolder) = True Then
                    o_AppSettingsFolder = New DirectoryInfo(s_SourceFolder)
                    a_Users = o_AppSettingsFolder.GetDirectories()
                    For Each o_User In a_Users
                        a_AppVersions = o_User.GetDirectories()
                        For Each o_AppVersion In a_AppVersions
                            If o_AppVersion.Name = ConnectFunctions.m__MindManager.Version Then
                                s__MMSettingsFolder = o_AppVersion.FullName
                                ' Exit For leaves only the inner loop, so if several subfolders
                                ' hold a matching version folder, the one scanned last is kept.
                                Exit For
                            End If
                        Next
                    Next
                End If
            End If
            Return s__MMSettingsFolder
        Catch ex As Exception

            Return ""
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Returns a block framed by two lines of 32 "=" that holds a path line and the contents of
    ''' user.config. If the settings folder is missing, the path line shows the folder (possibly
    ''' empty) and the body reads "File not found". If the folder exists but the file does not, the
    ''' path line shows the user.config path with the same body. A read error is reported and gives
    ''' an empty body.
    ''' </summary>
    Friend Function DumpSettingsFile() As String

        Dim a_Lines() As String
        Dim s_SourceFolder As String

        a_Lines = {"File not found"}

        s_SourceFolder = MMSettingsFolder()

        Try

            If Directory.Exists(s_SourceFolder) = True Then
                s_SourceFolder = Path.Combine(s_SourceFolder, "user.config")
                If File.Exists(s_SourceFolder) Then a_Lines = File.ReadAllLines(s_SourceFolder)
            End If

        Catch ex As Exception

            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error)
            a_Lines = {""}

        End Try

        Return $"{StrDup(32, "=")}{vbCrLf}{s_SourceFolder}{vbCrLf}{String.Join(vbCrLf, a_Lines)}{vbCrLf}{StrDup(32, "=")}"

    End Function

    ''' <summary>
    ''' AppInfo twin of the App overload: the same rules for empty, relative and rooted names, a
    ''' trailing separator added, and the parent chain followed through ParentAppInfo.
    ''' </summary>
    Friend Function FolderResolve(ByRef s_FolderName$, o_AppInfo As AppInfo) As Boolean

        Dim s_Folder$
        Dim b_IsRelative As Boolean

        b_IsRelative = False
        s_Folder = s_FolderName.Trim
        FolderResolve = False

        If o_AppInfo Is Nothing Then o_AppInfo = Commons.o__CommonAppInfos.BaseAppInfo
        If String.IsNullOrEmpty(s_Folder) = True Then
            s_Folder = o_AppInfo.Folder
        Else
            If Path.IsPathRooted(s_Folder) = False Then
                b_IsRelative = True
                s_Folder = Path.Combine(o_AppInfo.Folder, s_Folder)
            End If
        End If
        s_Folder = FolderAssertTrailingBackslash(s_Folder)

        If Directory.Exists(s_Folder) = True Then
            s_FolderName = s_Folder
            FolderResolve = True
        Else
            If (b_IsRelative = True) And (o_AppInfo.HasParentAppInfo = True) Then
                FolderResolve = FolderResolve(s_FolderName, o_AppInfo.ParentAppInfo)
            End If
        End If

    End Function

    ''' <summary>
    ''' Convenience overload with no exclusion; a malformed path that makes the DirectoryInfo
    ''' constructor throw is reported and returns False.
    ''' </summary>
    Friend Function FolderIsViable(s_FullPath As String) As Boolean

        Try

            FolderIsViable = FolderIsViable(New DirectoryInfo(s_FullPath), "")

        Catch ex As Exception

            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error)
            FolderIsViable = False

        End Try

    End Function

    ''' <summary>
    ''' A folder is viable when it exists and is not excluded by any of the empty branches below:
    ''' the excluded full path (compared ignoring case), a name starting with the "-" block prefix,
    ''' the Hidden or System attribute, or a name matching ".git*" such as ".git" or ".github". Each
    ''' empty branch leaves the result False.
    ''' </summary>
    Friend Function FolderIsViable(o_DirectoryInfo As DirectoryInfo, Optional s_ExcludeThis As String = "") As Boolean

        Try

            FolderIsViable = False
            If (o_DirectoryInfo.Exists = True) Then
                If String.Compare(o_DirectoryInfo.FullName, s_ExcludeThis, True) = 0 Then
                ElseIf o_DirectoryInfo.Name.StartsWith("-") = True Then
                ElseIf (o_DirectoryInfo.Attributes And FileAttributes.Hidden) = FileAttributes.Hidden Then
                ElseIf (o_DirectoryInfo.Attributes And FileAttributes.System) = FileAttributes.System Then
                ElseIf o_DirectoryInfo.Name.ToLower Like ".git*" Then
                Else
                    FolderIsViable = True
                End If
            End If

        Catch ex As Exception

            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error)
            FolderIsViable = False

        Finally
            o_DirectoryInfo = Nothing
        End Try

    End Function

    Friend Function FolderCheck(s_Path$) As Boolean

        FolderCheck = False
        ' Null or empty input returns False instead of being passed to Directory.Exists.
        If String.IsNullOrEmpty(s_Path) = False Then FolderCheck = Directory.Exists(s_Path)

    End Function

#End Region

#Region "--- Files ------------------------------------------------------------------------------------------------------"

    ''' <summary>
    ''' String overload of FileIsViable; an invalid path that makes the FileInfo constructor throw
    ''' is reported and returns False.
    ''' </summary>
    Friend Function FileIsViable(s_FullPath As String, Optional s_ExcludeThis As String = "") As Boolean

        Try

            FileIsViable = FileIsViable(New FileInfo(s_FullPath), s_ExcludeThis)

        Catch ex As Exception

            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error)
            FileIsViable = False

        End Try

    End Function

    ''' <summary>
    ''' Same exclusions as FolderIsViable, plus backup files (".bak"), lock files whose extension is
    ''' ".~$lock", and "readme.md"; every comparison ignores case.
    ''' </summary>
    Friend Function FileIsViable(o_FileInfo As FileInfo, Optional s_ExcludeThis As String = "") As Boolean

        Try

            FileIsViable = False
            If (o_FileInfo.Exists = True) Then
                If String.Compare(o_FileInfo.FullName, s_ExcludeThis, True) = 0 Then
                ElseIf o_FileInfo.Name.StartsWith("-") = True Then
                ElseIf (o_FileInfo.Attributes And FileAttributes.Hidden) = FileAttributes.Hidden Then
                ElseIf (o_FileInfo.Attributes And FileAttributes.System) = FileAttributes.System Then
                ElseIf String.Compare(o_FileInfo.Extension, ".bak", True) = 0 Then
                ElseIf String.Compare(o_FileInfo.Extension, ".~$lock", True) = 0 Then
                ElseIf String.Compare(o_FileInfo.Name, "readme.md", True) = 0 Then
                ElseIf o_FileInfo.Name.ToLower Like ".git*" Then
                Else
                    FileIsViable = True
                End If
            End If

        Catch ex As Exception

            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error)
            FileIsViable = False

        End Try

    End Function

    ''' <summary>
    ''' Does not trim, so a name with trailing spaces gets the separator after the spaces; compare
    ''' FolderCleanName, which trims first.
    ''' </summary>
    Friend Function FolderAssertTrailingBackslash(s_Foldername$) As String

        FolderAssertTrailingBackslash = s_Foldername
        If FolderAssertTrailingBackslash.EndsWith(Path.DirectorySeparatorChar) = False Then
            FolderAssertTrailingBackslash = $"{FolderAssertTrailingBackslash}{Path.DirectorySeparatorChar}"
        End If

    End Function

    ''' <summary>
    ''' Returns the default unless the host has an active document that DocumentIsSaved accepts, so
    ''' new or temp-folder documents never supply a folder.
    ''' </summary>
    Friend Function FolderGetActiveDocument(Optional s_Default$ = "") As String

        FolderGetActiveDocument = s_Default
        If ConnectFunctions.m__MindManager.ActiveDocument Is Nothing = False Then
            If Utilities.DocumentIsSaved(ConnectFunctions.m__MindManager.ActiveDocument) = True Then
                FolderGetActiveDocument = Path.GetDirectoryName(ConnectFunctions.m__MindManager.ActiveDocument.FullName)
            End If
        End If

    End Function

    Friend Function MRUDirectory() As String

        ' A stored folder that no longer exists is discarded, and the host's My Maps folder is
        ' used whenever the stored value is blank or gone.
        MRUDirectory = My.Settings.MRUDirectory.Trim
        If MRUDirectory.Length > 0 Then
            If Directory.Exists(MRUDirectory) = False Then
                MRUDirectory = String.Empty
            End If
        End If
        If MRUDirectory.Length = 0 Then MRUDirectory = ConnectFunctions.m__MindManager.Path(MmDirectory.mmDirectoryMyMaps)

    End Function

    Friend Sub SetMRUDirectory(s_FileName$)

        ' Stores only the directory part of the given file path.
        My.Settings.MRUDirectory = Path.GetDirectoryName(s_FileName)

    End Sub

#End Region

#Region "--- File operations --------------------------------------------------------------------------------------------"

    ''' <summary>
    ''' Returns True when a copy was made, UseDefault when nothing needed doing, and False after a
    ''' reported exception. Nothing needs doing when both full paths are the same file (compared
    ''' ignoring case), or when the destination exists and overwriting is off or the source is not
    ''' strictly newer by UTC write time. The destination folder is created when the file is copied
    ''' for the first time.
    ''' </summary>
    Friend Function FileCopy(s_SourceFile As String, s_DestinationFile As String, b_OverwriteIfNewer As Boolean) As TriState

        FileCopy = TriState.UseDefault
        Try
            s_SourceFile = Path.GetFullPath(s_SourceFile)
            s_DestinationFile = Path.GetFullPath(s_DestinationFile)
            If String.Compare(s_SourceFile, s_DestinationFile, True) <> 0 Then
                If File.Exists(s_DestinationFile) = False Then
                    Directory.CreateDirectory(Path.GetDirectoryName(s_DestinationFile))
                    File.Copy(s_SourceFile, s_DestinationFile, False)
                    FileCopy = TriState.True
                Else
                    If b_OverwriteIfNewer = True Then
                        'check if the source is newer than the destination
                        If (File.GetLastWriteTimeUtc(s_SourceFile) > File.GetLastWriteTimeUtc(s_DestinationFile)) = True Then
                            File.Copy(s_SourceFile, s_DestinationFile, True)
                            FileCopy = TriState.True
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, $"From: {s_SourceFile}{vbCrLf}To: {s_DestinationFile}", ex, InfoForm.EnumInfoFormType.ift_Error)
            FileCopy = TriState.False

        End Try

    End Function

    ''' <summary>
    ''' Compares the path as given against the full name of every document the host has loaded,
    ''' ignoring case, so both must be spelled the same way. A missing file is never open. If
    ''' enumeration fails, the result is True, so a caller such as FileArchive refuses to act rather
    ''' than rename a file that may be in use.
    ''' </summary>
    Friend Function FileIsOpen(s_File$) As Boolean

        Dim o_Doc As Document

        FileIsOpen = False
        If File.Exists(s_File) = True Then
            Try
                For Each o_Doc In ConnectFunctions.m__MindManager.AllDocuments
                    If String.Compare(o_Doc.FullName, s_File, True) = 0 Then
                        FileIsOpen = True
                        Exit For
                    End If
                Next
            Catch ex As Exception
                Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error)
                FileIsOpen = True

            End Try
        End If

    End Function

    ''' <summary>
    ''' Returns a free file name, not a path, by appending " (n)" from 2 upward: "Map.mmap", then
    ''' "Map (2).mmap", "Map (3).mmap", and so on until no file of that name exists in s_Folder. The
    ''' loop has no upper bound.
    ''' </summary>
    Friend Function FileGetUniqueName(s_Folder$, s_Filename$) As String

        Dim i_Seq As Integer
        Dim s_Ext As String
        Dim s_Name As String

        i_Seq = 1
        s_Ext = Path.GetExtension(s_Filename)
        s_Name = Path.GetFileNameWithoutExtension(s_Filename)
        FileGetUniqueName = ""
        Do
            FileGetUniqueName = s_Name
            If i_Seq > 1 Then
                FileGetUniqueName &= $" ({i_Seq.ToString})"
            End If
            FileGetUniqueName &= s_Ext
            If File.Exists(Path.Combine(s_Folder, FileGetUniqueName)) = False Then Exit Do
            i_Seq += 1
        Loop

    End Function

    ''' <summary>
    ''' Renames the file in place to "&lt;name&gt; (yy-MM-dd HHmmss)&lt;ext&gt;" so that a new file
    ''' can take the original name. A missing file counts as success, since there is nothing to move
    ''' aside. An open file is reported and returns False. If the timestamped name already exists,
    ''' for example after two archives in the same second, it returns False without a message.
    ''' </summary>
    Friend Function FileArchive(s_File As String) As Boolean

        Dim s_NewName As String
        Dim s_NewFile As String

        s_NewName = String.Empty
        s_NewFile = String.Empty

        FileArchive = False
        Try
            If File.Exists(s_File) = False Then
                FileArchive = True
            ElseIf FileIsOpen(s_File) = True Then
                Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, $"The file {s_File}{vbCrLf}is already open. Please close it and try again.", Nothing, InfoForm.EnumInfoFormType.ift_Error)
            Else
                s_NewName = $"{Path.GetFileNameWithoutExtension(s_File)} ({Format(Now, "yy-MM-dd HHmmss")}){Path.GetExtension(s_File)}"
                s_NewFile = Path.Combine(Path.GetDirectoryName(s_File), s_NewName)
                If File.Exists(s_NewFile) = False Then
                    My.Computer.FileSystem.RenameFile(s_File, s_NewName)
                    ' Success is confirmed by checking for the renamed file rather than trusting
                    ' RenameFile alone.
                    FileArchive = File.Exists(s_NewFile)
                End If
            End If

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Could not rename {s_File}{vbCrLf}to{s_NewName}", ex, InfoForm.EnumInfoFormType.ift_Error)
            FileArchive = False

        End Try

    End Function

#End Region

#Region "--- Forms ------------------------------------------------------------------------------------------------------"

    ''' <summary>
    ''' Shows the form modally with the window found for the host's main window handle as owner; if
    ''' that call throws, it falls back to the parameterless ShowDialog. A Nothing form returns
    ''' DialogResult.None without showing anything.
    ''' </summary>
    Public Function FormShowDialog(ByRef o_Form As Form) As DialogResult

        Dim o_DR As DialogResult = DialogResult.None

        If o_Form Is Nothing Then

            'Do nothing

        Else

            Try
                o_DR = o_Form.ShowDialog(System.Windows.Forms.NativeWindow.FromHandle(ConnectFunctions.m__MindManager.hWnd))

            Catch ex As Exception
                o_DR = o_Form.ShowDialog

            End Try

        End If
        Return o_DR

    End Function

    ''' <summary>
    ''' Same owner-then-fallback pattern for the open-file dialog.
    ''' </summary>
    Public Function FormShowDialog(ByRef o_Form As OpenFileDialog) As DialogResult

        Dim o_DR As DialogResult = DialogResult.None

        If o_Form Is Nothing Then

            'Do nothing

        Else

            Try
                o_DR = o_Form.ShowDialog(NativeWindow.FromHandle(ConnectFunctions.m__MindManager.hWnd))

            Catch ex As Exception
                o_DR = o_Form.ShowDialog

            End Try

        End If
        Return o_DR

    End Function

    ''' <summary>
    ''' Same owner-then-fallback pattern for the save-file dialog.
    ''' </summary>
    Public Function FormShowDialog(ByRef o_Form As SaveFileDialog) As DialogResult

        Dim o_DR As DialogResult = DialogResult.None

        If o_Form Is Nothing Then

            'Do nothing

        Else

            Try
                o_DR = o_Form.ShowDialog(NativeWindow.FromHandle(ConnectFunctions.m__MindManager.hWnd))

            Catch ex As Exception
                o_DR = o_Form.ShowDialog

            End Try

        End If
        Return o_DR

    End Function

    ''' <summary>
    ''' Same owner-then-fallback pattern for the folder browser.
    ''' </summary>
    Public Function FormShowDialog(ByRef o_Form As FolderBrowserDialog) As DialogResult

        Dim o_DR As DialogResult = DialogResult.None

        If o_Form Is Nothing Then

            'Do nothing

        Else

            Try
                o_DR = o_Form.ShowDialog(System.Windows.Forms.NativeWindow.FromHandle(ConnectFunctions.m__MindManager.hWnd))

            Catch ex As Exception
                o_DR = o_Form.ShowDialog

            End Try

        End If
        Return o_DR

    End Function

#End Region

#Region "--- Exceptions -------------------------------------------------------------------------------------------------"

    ''' <summary>
    ''' Builds "Method()", the detail and the formatted exception on separate lines. It first offers
    ''' the message to the shared common form; only when that returns False does it open a modal
    ''' InfoForm with the Copy button focused. o_Ex may be Nothing, as FileArchive passes for a
    ''' plain message, and the exception part is then empty.
    ''' </summary>
    Friend Sub ErrorFormShow(s_Method$, s_Detail$, ByRef o_Ex As Exception, Optional e_InfoformType As InfoForm.EnumInfoFormType = InfoForm.EnumInfoFormType.ift_Error, Optional b_PostToSessionLog As Boolean = True)

        Dim s_Message$
        Dim s_Exception$

        s_Exception = String.Empty
        If Not o_Ex Is Nothing Then s_Exception = ErrorGetException(o_Ex)
        s_Message = $"{s_Method}(){vbCrLf}{s_Detail}{vbCrLf}{s_Exception}"
        If Commons.CommonFormAppendLine(s_Message, e_InfoformType) = False Then
            Using o_Infoform As New InfoForm(e_InfoformType, "", True, False, False)
                o_Infoform.InfoText = s_Message
                o_Infoform.btnCopy.Select()
                FormShowDialog(o_Infoform)
            End Using
        End If

        ' Posts to the session log at level 1 only when requested and when a log object exists,
        ' whichever way the message was displayed.
        If b_PostToSessionLog = True And Not Commons.o__SessionLog Is Nothing Then Commons.o__SessionLog.Write(1, s_Message)

    End Sub

    ''' <summary>
    ''' Lays out the caption, the outer exception's message and source, and the stack traces of the
    ''' whole inner-exception chain, each on its own line.
    ''' </summary>
    Friend Function ErrorGetException(o_Ex As Exception, Optional s_Caption$ = "") As String

        Dim s_StackTrace$

        s_StackTrace = String.Empty

        ExceptionGetStackTrace(o_Ex, s_StackTrace)

        ErrorGetException = $"{s_Caption}{vbCrLf}Message: {o_Ex.Message}{vbCrLf}Source: {o_Ex.Source}{vbCrLf}StackTrace: {s_StackTrace}"

    End Function

#End Region

#End Region

#Region "=== Conversions ===================================================================================================="

    Friend Function IntegerToFeatureLevel(i_Level%) As Licence.enumFeatureLevel

        ' Out-of-range levels are clamped to the two ends: -3 gives flv_Unlicensed and 20 gives
        ' flv_Superuser. Values 0 to 15 are cast directly, whatever enum member has that value.
        If i_Level < 0 Then Return Licence.enumFeatureLevel.flv_Unlicensed
        If i_Level > 15 Then Return Licence.enumFeatureLevel.flv_Superuser

        Return CType(i_Level, Licence.enumFeatureLevel)

    End Function

    ''' <summary>
    ''' The maximum is tested last, so if the minimum is above the maximum the result is the
    ''' maximum; for example, clamping 5 to the range -2..3 gives 3.
    ''' </summary>
    Friend Function IntegerClamp(i_Value%, i_Minimum%, i_Maximum%) As Integer

        IntegerClamp = i_Value
        If IntegerClamp < i_Minimum Then IntegerClamp = i_Minimum
        If IntegerClamp > i_Maximum Then IntegerClamp = i_Maximum

    End Function

#End Region

#Region "=== Strings ======================================================================================================="

    ''' <summary>
    ''' Appends the outer trace first and then each inner exception's trace, separated by CRLF, by
    ''' recursing down the InnerException chain.
    ''' </summary>
    Private Sub ExceptionGetStackTrace(o_Ex As Exception, ByRef s_StackTrace$)

        If s_StackTrace.Length > 0 Then s_StackTrace &= vbCrLf
        s_StackTrace &= o_Ex.StackTrace
        If Not o_Ex.InnerException Is Nothing Then
            ExceptionGetStackTrace(o_Ex.InnerException, s_StackTrace)
        End If

    End Sub

    ''' <summary>
    ''' Removes spaces, LF, CR and tabs anywhere in the string, not just at the ends, so " a b\r\n"
    ''' becomes "ab"; other whitespace such as a non-breaking space is kept.
    ''' </summary>
    Friend Function StringRemoveWS(s_String$) As String

        Dim c_White As String

        c_White = " " & vbLf & vbCr & vbTab
        For Each c_Char As Char In c_White
            s_String = s_String.Replace(c_Char, "")
        Next
        Return s_String

    End Function

    ''' <summary>
    ''' Adds each missing quote separately: a becomes "a", "a becomes "a", and an empty string
    ''' becomes "". A lone quote both starts and ends with a quote, so it is returned unchanged.
    ''' </summary>
    Friend Function StringQuote(s_Text$) As String

        Dim s_Leader$
        Dim s_Trailer$

        s_Leader = """"
        s_Trailer = """"
        If s_Text.Length > 0 Then
            If s_Text.StartsWith(s_Leader) Then s_Leader = String.Empty
            If s_Text.EndsWith(s_Trailer) Then s_Trailer = String.Empty
        End If
        Return s_Leader & s_Text & s_Trailer

    End Function

    Friend Function StringQuoteSpaced(s_Text$) As String

        StringQuoteSpaced = s_Text
        If s_Text.Length > 0 Then
            ' Only text containing a space is quoted, which keeps single-word arguments bare.
            If s_Text.Contains(" ") Then StringQuoteSpaced = StringQuote(s_Text)
        End If

    End Function

    ''' <summary>
    ''' Performs text-wrap with optional column width. Line break is assumed to be vbCrLf.
    ''' </summary>
    ''' <param name="s_Text">Text to be wrapped</param>
    ''' <param name="i_Columns">Maximum number of characters allowed between line breaks</param>
    ''' <returns>Text with line breaks inserted</returns>
    ''' <remarks>A very simple implementation that looks for the first whitespace character before 
    ''' the column limit. If none found, breaks at column limit. Easily
    ''' broken by things like very long URIs.</remarks>
    Friend Function StringWrap(s_Text$, Optional i_Columns% = 40) As String

        Dim i_Start As Integer
        Dim i_End As Integer
        Dim i_Space As Integer

        i_Start = 0 : i_End = 0 : i_Space = 0

        ' Normalise the cr lf.
        s_Text = s_Text.Replace(vbCrLf, vbLf) & vbLf
        ' Trace with 5 columns for "aaa bbb ccc": the first line runs 11 characters past the
        ' start, so the last space within the margin (index 3) becomes a break, giving "aaa\nbbb
        ' ccc\n". The next line (index 4 to 11) is still too long, so the space at index 7 becomes
        ' a break. The remaining "ccc" fits, and the result is "aaa\r\nbbb\r\nccc". A line of
        ' exactly i_Columns characters is not wrapped, because the test is strictly greater.
        Do While (i_Start < s_Text.Length)
            ' Find next line break.
            i_End = s_Text.IndexOf(vbLf, i_Start)
            ' The vbLf appended during normalisation guarantees that every line, including the
            ' last, has a terminator, so this exit is only a guard.
            If (i_End < 0) Then Exit Do

            ' Assert too-long with one or more wraps. Account for subsequent wraps.
            If ((i_End - i_Start) > i_Columns) Then
                ' Find last space before margin.
                i_Space = s_Text.LastIndexOf(" ", i_Start + i_Columns, i_Columns)
                ' If there is none, wrap at the margin.
                If (i_Space < 0) Then i_Space = i_Start + i_Columns
                ' Replace the space with the line break, or insert it before the character at the margin.
                s_Text = s_Text.Substring(0, i_Space) & vbLf & s_Text.Substring(i_Space + If(s_Text(i_Space) = " "c, 1, 0))
                ' The next line starts after the line break.
                i_Start = i_Space + vbLf.Length
            Else
                ' This line is short enough.
                i_Start = i_End + vbLf.Length
            End If
        Loop
        ' Drop the last, inserted line break.
        s_Text = s_Text.Substring(0, s_Text.Length - vbLf.Length)
        ' Removing the sentinel vbLf first and then converting back means the caller gets CRLF
        ' breaks and no extra trailing break.
        Return s_Text.Replace(vbLf, vbCrLf)

    End Function

    Friend Function StringCleanKeyword(s_Text$) As String

        ' Produces the comparison form used for token names: all of the whitespace listed in
        ' StringRemoveWS removed, then lower case, so " My Token " becomes "mytoken".
        Return StringRemoveWS(s_Text).ToLower

    End Function

    Friend Function StringCleanTokenName(s_Name$) As String

        ' Null or empty names are returned as is; otherwise the braces are stripped after
        ' cleaning, so "{Addin.Name}" becomes "addin.name".
        If String.IsNullOrEmpty(s_Name) = False Then
            s_Name = StringCleanKeyword(s_Name)
            s_Name = s_Name.Replace("{", "")
            s_Name = s_Name.Replace("}", "")
        End If
        Return s_Name

    End Function

    Public Function StringContainsToken(ByRef s_String As String) As Boolean

        Dim l_OpenBrace As Long

        StringContainsToken = False
        ' Compares only the first "{" with the first "}", so "a}b{c}" returns False while "x{y}"
        ' returns True. ArgsSerialiseSchema2 relies on this to decide which arguments to quote.
        l_OpenBrace = s_String.IndexOf("{")
        If (l_OpenBrace >= 0) AndAlso (s_String.IndexOf("}") > l_OpenBrace) Then StringContainsToken = True

    End Function

    Friend Function StringCleanFilename(s_Filename$, Optional c_SubChar As Char = "_"c) As String

        Dim c_Invalid As Char()

        ' Each character Windows rejects in file names is replaced with c_SubChar, and the result
        ' is trimmed; control characters are left alone.
        c_Invalid = {"\"c, "<"c, ">"c, ":"c, """"c, "/"c, "\"c, "|"c, "*"c, "?"c}
        For Each c_Char As Char In c_Invalid
            s_Filename = s_Filename.Replace(c_Char, c_SubChar)
        Next
        Return s_Filename.Trim

    End Function

    Friend Function StringCleanURL(s_URL$) As String

        StringCleanURL = s_URL
        ' Only text beginning with one of these four schemes is HTML-encoded, so for example an
        ' "&" in such a URL becomes "&amp;". Any other text, including plain file paths, is
        ' returned untouched.
        If StringCleanURL.StartsWith("http:", StringComparison.CurrentCultureIgnoreCase) = True _
          Or StringCleanURL.StartsWith("https:", StringComparison.CurrentCultureIgnoreCase) = True _
          Or StringCleanURL.StartsWith("mailto:", StringComparison.CurrentCultureIgnoreCase) = True _
          Or StringCleanURL.StartsWith("ftp:", StringComparison.CurrentCultureIgnoreCase) = True _
          Then
            StringCleanURL = HttpUtility.HtmlEncode(StringCleanURL)
        End If

    End Function

    Friend Function MessageBox(s_Message$, Optional i_Style As MsgBoxStyle = MsgBoxStyle.Information, Optional s_Caption$ = "") As MsgBoxResult
        ' An empty caption is replaced with the add-in's Apps caption from resources.
        If s_Caption.Length = 0 Then s_Caption = My.Resources.AppStudio.T_Apps
        MessageBox = MsgBox(s_Message, i_Style, s_Caption)
    End Function

    Friend Function StringLoc(s_TokenName$) As String

        ' Wraps the name in braces and resolves it through the base app's text tokens, so
        ' o__BaseApp must be set before any localised string is requested.
        StringLoc = Commons.o__BaseApp.TextTokens.StringResolveThis(StringWrapToken(s_TokenName, False), False, False)

    End Function

    Friend Function StringValueToBool(s_Value$) As Boolean

        Dim i_Int As Integer

        ' Empty or whitespace gives False and integers give True when non-zero, so "0" is False
        ' and "2" is True. Any other text gives True, including "false" or "no".
        s_Value = s_Value.Trim
        StringValueToBool = False
        If s_Value.Length > 0 Then
            If Integer.TryParse(s_Value, i_Int) Then
                StringValueToBool = (i_Int <> 0)
            Else
                StringValueToBool = True
            End If
        End If

    End Function

    Friend Function BoolToStringValue(b_Bool As Boolean) As String
        ' Writes "1" or "0", the forms StringValueToBool reads back as integers.
        If b_Bool Then
            Return "1"
        End If
        Return "0"
    End Function

    Friend Function StringWrapToken(s_Name$, Optional b_Force As Boolean = False) As String

        ' Blank input is returned as passed, untrimmed. Otherwise the trimmed name gets whichever
        ' brace is missing, so "name" becomes "{name}" and "{name}" is unchanged. b_Force adds
        ' both braces regardless, so "{name}" becomes "{{name}}".
        StringWrapToken = s_Name
        s_Name = s_Name.Trim
        If s_Name.Length > 0 Then
            If b_Force Or s_Name.StartsWith("{", StringComparison.InvariantCultureIgnoreCase) = False Then
                s_Name = $"{{{s_Name}"
            End If
            If b_Force Or s_Name.EndsWith("}", StringComparison.InvariantCultureIgnoreCase) = False Then
                s_Name = $"{s_Name}}}"
            End If
            StringWrapToken = s_Name
        End If

    End Function

    'This is a pale imitation of the class interface function
    Friend Function StringIsToken(s_String$) As Boolean

        StringIsToken = False
        ' No trimming is done, so " {x}" is not a token, while "{}" is.
        If s_String.StartsWith("{") = True AndAlso s_String.EndsWith("}") = True Then
            StringIsToken = True
        End If

    End Function

    Friend Function StringIsSystemToken(s_TokenName$) As Boolean

        StringIsSystemToken = False
        ' The name is cleaned first, so "{MM.Version}", " mm.version " and "mm.version" all count
        ' as the same reserved name.
        Select Case StringCleanTokenName(s_TokenName)
            Case "system.now", "crlf", "lf", "addin.name", "addin.progid", "addin.assets",
              "addin.resources", "addin.edition", "addin.version", "mm.version", "mm.major",
              "mm.minor", "host.major", "host.minor", "mm.lang", "mm.lang.tla", "mm.local", "mm.library",
              "mm.blanktemplates", "mm.localtemplates", "mm.macros", "mm.icons", "mm.images",
              "mm.markerlists", "mm.shapes", "mm.styles", "my.apps", "mm.mapparts", "mm.templates",
              "mm.themes", "my.maps", "addin.sessionlog", "temp.path"
                StringIsSystemToken = True
            Case "my.templates", "my.themes"
                StringIsSystemToken = True
        End Select

    End Function

    Friend Function StringIsValidAppName(s_AppName$) As Boolean

        Dim a_Names$()

        a_Names = {My.Resources.T_BaseAppNameShort, My.Resources.T_BaseAppNameLong, My.Resources.AppStudio.T_Apps}
        StringIsValidAppName = False
        ' Blank names are rejected, as is any name equal to the base app's short or long name or
        ' the Apps caption once spaces are removed from both sides and case is ignored.
        If String.IsNullOrEmpty(s_AppName.Trim) = False Then
            StringIsValidAppName = True
            For Each s_Name In a_Names
                If String.Compare(s_AppName.Replace(" ", ""), s_Name.Replace(" ", ""), True) = 0 Then
                    StringIsValidAppName = False
                    Exit For
                End If
            Next
        End If

    End Function

    Friend Function StringIsBlocked(s_1$) As Boolean

        'Is given text blocked? Unlike other string functions, this one speaks for
        'itself.

        StringIsBlocked = False
        ' A leading "-" marks an item as blocked. The length guard makes an empty string False,
        ' and no trimming is done, so " -x" is not blocked.
        If s_1.Length >= "-".Length Then
            StringIsBlocked = s_1.StartsWith("-", StringComparison.CurrentCultureIgnoreCase)
        End If

    End Function

    Friend Function StringAssert(s_String$) As String

        If s_String Is Nothing Then s_String = String.Empty
        Return s_String

    End Function

    Friend Function StringRemoveBlockPrefix(s_String$) As String

        s_String = s_String.Trim
        ' Trims, removes a single leading "-", then trims again: "  -  foo" becomes "foo", while
        ' "--foo" becomes "-foo".
        Return If(s_String.StartsWith("-"),
          s_String.Substring("-".Length).TrimStart, s_String)

    End Function

    Friend Function StringAssertBlockPrefix(s_String$) As String

        s_String = s_String.Trim
        ' Trims and adds "-" unless already present: "foo " becomes "-foo" and "-foo" stays
        ' "-foo".
        Return CStr(IIf(s_String.StartsWith("-"),
          s_String, "-" & s_String))

    End Function

    Friend Function PathRemoveBlockPrefix(s_Path$) As String

        ' Only the file-name part is changed, so C:\x\-a.txt becomes C:\x\a.txt while a "-" in a
        ' folder name is kept.
        PathRemoveBlockPrefix = Path.Combine(Path.GetDirectoryName(s_Path),
          StringRemoveBlockPrefix(Path.GetFileName(s_Path)))

    End Function

    Friend Function PathAssertBlockPrefix(s_Path$) As String

        ' Adds the block prefix to the file-name part only, for example C:\x\a.txt becomes
        ' C:\x\-a.txt.
        PathAssertBlockPrefix = Path.Combine(Path.GetDirectoryName(s_Path),
          StringAssertBlockPrefix(Path.GetFileName(s_Path)))

    End Function

    Friend Function StringExpandLineFeeds(s_String$) As String

        StringExpandLineFeeds = s_String
        ' Runs only when an LF is present. It then drops every CR and turns each LF into CRLF, so
        ' "a\rb\nc" becomes "ab\r\nc", while text with only CRs is returned unchanged.
        If StringExpandLineFeeds.Contains(vbLf) Then
            StringExpandLineFeeds = StringExpandLineFeeds.Replace(vbCr, "")
            StringExpandLineFeeds = StringExpandLineFeeds.Replace(vbLf, vbCrLf)
        End If

    End Function

    Friend Function StringGetDomain(s_Email$) As String

        Dim i_At As Integer

        i_At = s_Email.IndexOf("@")
        StringGetDomain = String.Empty
        s_Email = s_Email.Trim
        If (i_At > 0) And (i_At < s_Email.Length - 1) Then
            s_Email = s_Email.Substring(i_At + 1)
            If s_Email.Contains(".") Then
                StringGetDomain = s_Email
            End If
        End If

    End Function

    Friend Function StringDeassertFolderPath(s_Path$) As String

        ' Removes at most one trailing separator from the trimmed path, so "C:\a\" becomes "C:\a"
        ' and "C:\" becomes "C:".
        StringDeassertFolderPath = s_Path.Trim
        If String.IsNullOrEmpty(StringDeassertFolderPath) = False Then
            If StringDeassertFolderPath.EndsWith(Path.DirectorySeparatorChar) = True Then
                StringDeassertFolderPath = StringDeassertFolderPath.Substring(0, StringDeassertFolderPath.Length - 1)
            End If
        End If

    End Function

    Friend Sub StringAppendLine(ByRef s_String$, s_Line$)

        ' Adds a CRLF only between lines, so the first append leaves no leading break.
        If s_String.Length > 0 Then s_String &= vbCrLf
        s_String &= s_Line

    End Sub

#Region "----- String arrays---------------------------------------------------------------------------------------"

    Friend Function StringListContains(ByRef s_List As List(Of String), s_Search As String) As Boolean

        Dim s_ListElement As String

        StringListContains = False
        ' Both the search text and each element are trimmed and compared ignoring case. An empty
        ' search or a Nothing or empty list returns False. Elements must not be Nothing, because
        ' each one is trimmed.
        s_Search = s_Search.Trim
        If s_Search.Length > 0 Then
            If Not s_List Is Nothing Then
                If s_List.Count > 0 Then
                    For Each s_ListElement In s_List
                        If String.Compare(s_ListElement.Trim, s_Search, True) = 0 Then
                            StringListContains = True
                            Exit Function
                        End If
                    Next
                End If
            End If
        End If

    End Function

    Public Function SpecialisedListToString(o_List As Specialized.StringCollection, s_Indent As String) As String

        SpecialisedListToString = String.Empty
        ' Each line gets the indent and lines are joined with CRLF, with no trailing break.
        For Each s_Line As String In o_List
            If SpecialisedListToString.Length > 0 Then SpecialisedListToString &= vbCrLf
            SpecialisedListToString &= $"{s_Indent}{s_Line}"
        Next

    End Function

    Friend Function StringArrayContains(s_Array As String(), s_Value As String) As Boolean

        ' Array.Find returns the first exact, case-sensitive match or Nothing. Because the test is
        ' IsNullOrEmpty, looking for "" returns False even when the array holds an empty string.
        StringArrayContains = Not String.IsNullOrEmpty(Array.Find(s_Array, Function(s_1 As String) s_1 = s_Value))

    End Function

    Friend Sub StringArrayTrim(ByRef s_Array() As String)

        ' Trims in place through the ByRef array; elements must not be Nothing.
        If s_Array.Length > 0 Then
            For i_Loop As Integer = LBound(s_Array) To UBound(s_Array)
                s_Array(i_Loop) = s_Array(i_Loop).Trim
            Next
        End If

    End Sub

    Friend Sub StringArrayPwDecode(ByRef s_Array() As String)

        ' Passes each element in turn to the licence object's PwDecode.
        If s_Array.Length > 0 Then
            For i_Loop As Integer = LBound(s_Array) To UBound(s_Array)
                Commons.o__Licences.PwDecode(s_Array(i_Loop))
            Next
        End If

    End Sub

    Public Function StringIsGenericEmail(s_Email As String) As Boolean

        Dim a_Parts() As String

        StringIsGenericEmail = False
        ' Takes the text after the first "@" and compares it, ignoring case, with one fixed
        ' domain, so "a@b@c" is checked against "b".
        If s_Email.Contains("@") = True Then
            a_Parts = Split(s_Email, "@")
            If a_Parts.Length > 1 Then
                If String.Compare(a_Parts(1), "quavevikconsulting.com", True) = 0 Then
                    StringIsGenericEmail = True
                End If
            End If
        End If

    End Function

    Public Function StringIsURL(s_Path As String) As Boolean

        Dim a_Schemes As String()

        StringIsURL = False
        ' Leading whitespace is ignored and the check is a case-insensitive prefix test against
        ' this scheme list, including the host's "mj-map:" links. Nothing after the scheme is
        ' validated, so "http:x" counts as a URL.
        s_Path = s_Path.TrimStart
        If String.IsNullOrEmpty(s_Path) = False Then
            a_Schemes = {"http:", "https:", "ftp:", "file:", "mailto:", "news:", "telnet:",
              "ssh:", "sftp:", "ws:", "wss:", "data:", "mj-map:"}
            For Each s_Scheme In a_Schemes
                If s_Path.StartsWith(s_Scheme, StringComparison.CurrentCultureIgnoreCase) = True Then
                    StringIsURL = True
                    Exit For
                End If
            Next
        End If

    End Function

#End Region

    Friend Function StringCleanFLA(s_FLA$) As String

        Const c_Repl As Char = "-"c

        ' Makes a four-character code: characters invalid in file names, "@" and spaces become
        ' "-", then the text is padded with dashes and cut to four characters. "x y" becomes
        ' "x-y-", "abcdef" becomes "abcd", and an empty string becomes "----".
        StringCleanFLA = StringCleanFilename(s_FLA, c_Repl)
        StringCleanFLA = StringCleanFLA.Replace("@", c_Repl)
        StringCleanFLA = StringCleanFLA.Replace(" ", c_Repl)
        StringCleanFLA = (StringCleanFLA & StrDup(4, c_Repl)).Substring(0, 4)

    End Function

    Friend Function StringEncodeHTML(s_Raw$) As String
        Return HttpUtility.HtmlEncode(s_Raw)
    End Function

    Friend Function StringDecodeHTML(s_Encoded$) As String
        Return HttpUtility.HtmlDecode(s_Encoded)
    End Function

    Friend Function StringEncodeXMLName(s_Raw$) As String
        ' XmlConvert.EncodeName escapes characters not allowed in XML names as _xHHHH_ (a space
        ' becomes "_x0020_"); every attribute name is passed through this so that it is a legal
        ' XML name.
        Return XmlConvert.EncodeName(s_Raw)
    End Function

    Friend Function StringToRTF(s_Input$) As String

        Dim s_Out$
        Dim s_Char$ 'character
        Dim i_Char% 'ASC of character
        Dim z As Integer

        s_Out = ""
        ' Builds RTF one character at a time: "\", "{" and "}" are escaped, LF becomes "\par", and
        ' other characters below 32 (including CR and tab) and character 127 are dropped.
        ' Characters above 127 are written as \' followed by the lower-case hex of their Asc
        ' value, so 233 becomes \'e9. For example "a{b}" becomes "a\{b\}".
        For z = 0 To s_Input.Length - 1
            s_Char = s_Input.Substring(z, 1)
            Select Case s_Char
                Case "\", "{", "}"
                    'An escape slash is used to represent these characters that would otherwise be misinterpreted
                    s_Out &= "\" & s_Char
                Case vbLf
                    'The MM control expects encoded line breaks
                    s_Out &= "\par"
                Case Else
                    i_Char = Asc(s_Char) 'convert the character to its ASC numeric value
                    If i_Char >= 32 Then
                        If i_Char > 127 Then 'this is an extended character
                            s_Out &= "\'" & Hex(i_Char).ToLower
                        ElseIf i_Char < 127 Then
                            s_Out &= s_Char
                        End If
                    End If
            End Select
        Next

        Return s_Out

    End Function

    ''' <summary>
    ''' Takes the SHA-256 of the UTF-8 bytes and adds the first four bytes, weighted 1, 256, 65536
    ''' and 16777216, to a start value of 1897. If the first bytes are 1, 2, 3 and 4, the result is
    ''' 1897 + 1 + 512 + 196608 + 67108864 = 67307882. Results therefore lie between 1897 and 1897 +
    ''' 2^32 - 1.
    ''' </summary>
    Public Function StringGetHash(ByRef s_Source$) As Long

        Dim i_Inc As Long
        Dim sde_Hasher As System.Security.Cryptography.SHA256
        Dim a_Hash() As Byte

        sde_Hasher = System.Security.Cryptography.SHA256.Create()
        a_Hash = sde_Hasher.ComputeHash(Encoding.UTF8.GetBytes(s_Source))
        i_Inc = 1
        StringGetHash = 1897
        For z = 0 To a_Hash.Length - 1
            StringGetHash = StringGetHash + (i_Inc * CInt(a_Hash(z)))
            i_Inc = CLng(i_Inc * 2 ^ 8)
            ' Only the first four hash bytes are used, which keeps the sum within a Long.
            If z >= 3 Then Exit For
        Next

    End Function

    Friend Function StringGetHexHash(ByRef s_Source$, i_Seed1%, i_Seed2%, i_Length%) As String

        Dim s_Filler$

        ' With a non-zero first seed, the caller's s_Source is overwritten through ByRef by the
        ' hex of its own hash plus that seed, and the final hash is taken of that string.
        If Not i_Seed1 = 0 Then s_Source = Hex(StringGetHash(s_Source) + i_Seed1).ToLower
        ' Lower-case hex of the hash plus the second seed, padded on the right with "d" and cut to
        ' i_Length. A hash of 67307882 is "403096a", which gives "403096" for length 6 and
        ' "403096addd" for length 10.
        s_Filler = Hex(StringGetHash(s_Source) + i_Seed2).ToLower.PadRight(i_Length, "d"c)
        Return s_Filler.Substring(0, i_Length)

    End Function

    Friend Function ReferenceHash() As String

        Dim s_Seed As String

        s_Seed = "a"
        ' With the first seed at 0, s_Seed is hashed as is and not rewritten, so the result is a
        ' fixed six-character value for the fixed input.
        ReferenceHash = StringGetHexHash(s_Seed, 0, 0, 6)

    End Function

    ''' <summary>
    ''' Converts a general-purpose input object to a document interface
    ''' </summary>
    ''' <param name="o_Object">Any object instance to be converted to a document interface</param>
    Friend Function ObjectToDocument(ByRef o_Object As Object) As Document

        ' TryCast gives Nothing for any object that is not a Document, so callers get Nothing both
        ' for Nothing input and for the wrong type.
        ObjectToDocument = Nothing
        If Not o_Object Is Nothing Then
            ObjectToDocument = TryCast(o_Object, Document)
        End If

    End Function

    Friend Function ObjectToDocumentObject(o_Object As Object) As DocumentObject

        ' Same pattern as ObjectToDocument: Nothing for Nothing input or a non-DocumentObject.
        ObjectToDocumentObject = Nothing
        If Not o_Object Is Nothing Then
            ObjectToDocumentObject = TryCast(o_Object, DocumentObject)
        End If

    End Function

    Friend Function FileIsNativeDocument(s_Filename$) As Boolean

        FileIsNativeDocument = False
        s_Filename = s_Filename.Trim
        If String.IsNullOrEmpty(s_Filename) = False Then
            ' Accepts the four native file extensions. ".mmatr" needs its own test because a name
            ' ending in ".mmatr" does not end in ".mmat".
            If s_Filename.ToLower.EndsWith(".mmap", StringComparison.CurrentCultureIgnoreCase) = True Then
                FileIsNativeDocument = True
            ElseIf s_Filename.ToLower.EndsWith(".mmat", StringComparison.CurrentCultureIgnoreCase) = True Then
                FileIsNativeDocument = True
            ElseIf s_Filename.ToLower.EndsWith(".mmatr", StringComparison.CurrentCultureIgnoreCase) = True Then
                FileIsNativeDocument = True
            ElseIf s_Filename.ToLower.EndsWith(".mmmp", StringComparison.CurrentCultureIgnoreCase) = True Then
                FileIsNativeDocument = True
            End If
        End If

    End Function

    Friend Function FileIsMap(s_Filename$) As Boolean

        ' Only ".mmap" counts as a map here, unlike the broader FileIsNativeDocument.
        FileIsMap = False
        s_Filename = s_Filename.Trim
        If String.IsNullOrEmpty(s_Filename) = False Then
            If s_Filename.ToLower.EndsWith(".mmap", StringComparison.CurrentCultureIgnoreCase) = True Then
                FileIsMap = True
            End If
        End If

    End Function

    ''' <summary>
    ''' Keeps the i_ArchiveDepth most recently written files that match the pattern in the folder
    ''' (not its subfolders) and deletes the rest oldest first, returning how many were deleted. For
    ''' example, five matches with a depth of 3 delete the two oldest and return 2; a depth of 0
    ''' deletes every match. If a delete fails, the error is reported and the count so far is
    ''' returned.
    ''' </summary>
    Friend Function FileDeletePreviousBuilds(s_Folder$, s_Pattern$, i_ArchiveDepth As Integer) As Integer

        Dim as_Files As List(Of String) = New List(Of String)
        Dim ado_ModifiedDates As List(Of Date) = New List(Of Date)
        Dim i_Oldest As Integer

        FileDeletePreviousBuilds = 0

        Try
            For Each s_File As String In Directory.EnumerateFiles(s_Folder, s_Pattern, SearchOption.TopDirectoryOnly)
                as_Files.Add(s_File)
                ado_ModifiedDates.Add(File.GetLastWriteTime(s_File))
            Next
            Do While as_Files.Count > i_ArchiveDepth
                i_Oldest = 0
                For i_Loop As Integer = 0 To as_Files.Count - 1
                    ' A positive DateDiff means entry i_Loop was written earlier than the current
                    ' oldest, with one-second resolution; on a tie, the earlier list position
                    ' stays the oldest.
                    If DateDiff(DateInterval.Second, ado_ModifiedDates(i_Loop), ado_ModifiedDates(i_Oldest)) > 0 Then
                        i_Oldest = i_Loop
                    End If
                Next
                File.Delete(as_Files(i_Oldest))
                FileDeletePreviousBuilds += 1
                as_Files.RemoveAt(i_Oldest)
                ado_ModifiedDates.RemoveAt(i_Oldest)
            Loop

        Catch ex As Exception

            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error)

        Finally
            as_Files.Clear()
            as_Files = Nothing
            ado_ModifiedDates.Clear()
            ado_ModifiedDates = Nothing

        End Try

    End Function

    Friend Function FileIsMacro(s_Filename$, b_IncludeHidden As Boolean) As Boolean

        FileIsMacro = False
        If String.IsNullOrEmpty(s_Filename) = False Then
            ' Only ".mmbas" files are macros. When hidden macros are excluded, the "-" block test
            ' looks at the start of the string as passed, so it sees the prefix only when given a
            ' bare file name.
            If s_Filename.ToLower.EndsWith(".mmbas", StringComparison.CurrentCultureIgnoreCase) = True Then
                If b_IncludeHidden Then
                    FileIsMacro = True
                Else
                    FileIsMacro = (StringIsBlocked(s_Filename) = False)
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns a message in place of the tip when the file cannot be resolved against the base app
    ''' chain or has no tip line. The tip is the text between the first pair of quotes after
    ''' "T_MacroTip" on a line, so a line such as T_MacroTip = "Does X" gives "Does X". The loop
    ''' does not stop at the first match, so the last matching line wins.
    ''' </summary>
    Friend Function FileGetMacroAbout(s_Filename$) As String

        Dim i_Start As Integer
        Dim i_End As Integer

        FileGetMacroAbout = $"{s_Filename} not found"
        If FileResolve(s_Filename, Commons.o__BaseApp.AppInfo) = True Then
            FileGetMacroAbout = "T_MacroTip not found"
            For Each s_Line As String In File.ReadLines(s_Filename)
                If s_Line.Contains("T_MacroTip") = True Then
                    i_Start = s_Line.IndexOf("T_MacroTip", 0) + "T_MacroTip".Length
                    ' Contains has already confirmed the marker, so IndexOf plus its length is
                    ' always at least 1 here; the real checks are the quote searches below.
                    If i_Start >= 1 Then
                        i_Start = s_Line.IndexOf("""", i_Start) + 1
                        ' IndexOf returns -1 when there is no opening quote, which becomes 0 after
                        ' the +1 and fails this test.
                        If i_Start >= 1 Then
                            i_End = s_Line.IndexOf("""", i_Start)
                            If i_End >= 0 Then
                                FileGetMacroAbout = s_Line.Substring(i_Start, i_End - i_Start)
                            End If
                        End If
                    End If
                End If
            Next
        End If

    End Function

#End Region

#Region "=== Control properties ========================================================================================"

    Friend Function TriStateToBoolean(b_Value As TriState) As Boolean
        ' UseDefault counts as False.
        Return (b_Value = TriState.True)
    End Function

    Friend Function BooleanToTristate(b_Value As Boolean) As TriState
        BooleanToTristate = TriState.False
        If b_Value = True Then BooleanToTristate = TriState.True
    End Function

    Friend Function BooleanToXMLString(b_Bool As Boolean) As String

        ' Lower-case "true" and "false", the forms used for XML booleans, rather than .NET's
        ' "True" and "False".
        If b_Bool = True Then
            Return Boolean.TrueString.ToLower
        Else
            Return Boolean.FalseString.ToLower
        End If

    End Function

    Friend Function BoolToCheckstate(b_Check As Boolean) As CheckState

        BoolToCheckstate = CheckState.Unchecked
        If b_Check = True Then BoolToCheckstate = CheckState.Checked

    End Function

    Friend Function CheckStateToBoolean(e_CheckState As CheckState) As Boolean
        Return (e_CheckState = CheckState.Checked)
    End Function

#End Region

#Region "=== MindManager specifics ========================================================================================"

    ''' <summary>
    ''' Cache for MMTempFolder, built once from the host's local directory.
    ''' </summary>
    Private s__MMTempFolder As String = String.Empty

#Region "--- Environment -------------------------------------------------------------------------------------------------"

    Friend Function MindManagerVersion() As String

        Static s__Version As String = String.Empty

        ' Cached after the first non-empty read; an empty version string would be read from the
        ' host again on each call.
        If s__Version.Length = 0 Then s__Version = ConnectFunctions.m__MindManager.Version
        Return s__Version

    End Function

    Friend Function MindManagerVersionAsDouble() As Double

        Static d__Version As Double = 0

        ' Zero marks "not computed". A failure is reported once and caches 1, so later calls
        ' return 1 without reporting again.
        If d__Version = 0 Then
            Try
                d__Version = VersionAsDouble(ConnectFunctions.m__MindManager.Version)

            Catch ex As Exception
                Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error)
                d__Version = 1

            End Try
        End If
        Return d__Version

    End Function

    ''' <summary>
    ''' Packs "major.minor.build" into one number that orders correctly while minor and build stay
    ''' below 1000 and 1000000: "21.1.234" gives 21 + 0.001 + 0.000234 = 21.001234. Missing or
    ''' unparsable parts add nothing.
    ''' </summary>
    Friend Function VersionAsDouble(s_Version As String) As Double

        Dim d_Value As Double
        Dim a_Parts As String()

        VersionAsDouble = 0
        a_Parts = s_Version.Split(CChar("."))
        If a_Parts.Length > 0 Then
            If Double.TryParse(a_Parts(0), d_Value) Then VersionAsDouble += d_Value
            If a_Parts.Length > 1 Then
                If Double.TryParse(a_Parts(1), d_Value) Then VersionAsDouble += (d_Value / 1000)
                If a_Parts.Length > 2 Then
                    If Double.TryParse(a_Parts(2), d_Value) Then VersionAsDouble += (d_Value / 1000000)
                End If
            End If
        End If

    End Function

    Friend Function MindManagerVersionMajor() As String

        Static s__Version As String = String.Empty

        If s__Version.Length = 0 Then
            Try
                ' Text before the first dot. A version with no dot makes Substring throw, which is
                ' reported; the empty result is not cached, so the next call tries and reports
                ' again.
                s__Version = MindManagerVersion.Substring(0, MindManagerVersion.IndexOf("."))

            Catch ex As Exception
                Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error)
                s__Version = String.Empty

            End Try
        End If
        Return s__Version

    End Function

    Friend Function MindManagerVersionMinor() As String

        Static s__Version As String = String.Empty

        Dim i_First As Integer

        If s__Version.Length = 0 Then
            Try
                ' Text between the first and second dots, so "21.1.234" gives "1". A version with
                ' fewer than two dots makes Substring throw, which is reported and yields an empty
                ' result that is not cached.
                i_First = MindManagerVersion.IndexOf(".") + 1
                s__Version = MindManagerVersion.Substring(i_First, MindManagerVersion.IndexOf(".", i_First) - i_First)

            Catch ex As Exception
                Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error)
                s__Version = String.Empty

            End Try
        End If
        Return s__Version

    End Function

    Friend Function MMVersionParse(s_Version$, ByRef i_Major%, ByRef i_Minor%, ByRef i_Build%) As Boolean

        Dim a_VParts As String()

        a_VParts = s_Version.Split(CChar("."))
        MMVersionParse = False
        If a_VParts.Length = 3 Then
            If Integer.TryParse(a_VParts(0), i_Major) Then
                If Integer.TryParse(a_VParts(1), i_Minor) Then
                    If Integer.TryParse(a_VParts(2), i_Build) Then
                        MMVersionParse = True
                    End If
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Packs the version as major * 1000000 + minor * 1000 + build, so "21.1.234" gives 21001234.
    ''' Parts are read build first, and any failure returns False with i_Version holding only the
    ''' parts added so far. A build of 1000 or more overlaps the minor digits.
    ''' </summary>
    Friend Function MMVersionAsLong(s_Version$, ByRef i_Version As Long) As Boolean

        Dim a_VParts As String()
        Dim i_Part As Integer

        a_VParts = s_Version.Split(CChar("."))
        MMVersionAsLong = False
        i_Version = 0
        If a_VParts.Length = 3 Then
            If Integer.TryParse(a_VParts(2), i_Part) Then
                i_Version += i_Part
                If Integer.TryParse(a_VParts(1), i_Part) Then
                    i_Version += (1000 * i_Part)
                    If Integer.TryParse(a_VParts(0), i_Part) Then
                        i_Version += (1000000 * i_Part)
                        MMVersionAsLong = True
                    End If
                End If
            End If
        End If

    End Function

    Friend Function MindManagerArchitecture() As String

        MindManagerArchitecture = "Unknown"
        ' Architectures other than the two mapped here are reported as "Unknown".
        Select Case ConnectFunctions.m__MindManager.ArchitectureType

            Case MmArchitectureType.mmArchitectureX86
                MindManagerArchitecture = "x86"

            Case MmArchitectureType.mmArchitectureAMD64
                MindManagerArchitecture = "x64"

        End Select

    End Function

    Friend Function MindManagerUserName(Optional b_Raw As Boolean = False) As String

        ' The trimmed host user name, or a placeholder when it is empty unless b_Raw is set; the
        ' Has... test asks for the raw value so that the placeholder never counts as a name.
        MindManagerUserName = ConnectFunctions.m__MindManager.Options.UserName.Trim
        If b_Raw = False And MindManagerUserName.Length = 0 Then
            MindManagerUserName = "Your name"
        End If

    End Function

    Friend Function HasMindManagerUserName() As Boolean

        HasMindManagerUserName = (MindManagerUserName(True).Length > 0)

    End Function

    Friend Function MindManagerUserEmail(Optional b_Raw As Boolean = False) As String

        ' Unlike the user name, the e-mail is not trimmed before the empty test, so an address
        ' made only of spaces is returned as it is.
        MindManagerUserEmail = ConnectFunctions.m__MindManager.Options.UserEmail
        If b_Raw = False And MindManagerUserEmail.Length = 0 Then
            MindManagerUserEmail = "Your Email"
        End If

    End Function

    Friend Function HasMindManagerUserEmail() As Boolean

        HasMindManagerUserEmail = (MindManagerUserEmail(True).Length > 0)

    End Function

    ''' <summary>
    ''' The value is trimmed, and the placeholder is used only when it is empty and b_Raw is False.
    ''' On an exception, the result is empty even when b_Raw is False, so the placeholder is not
    ''' returned.
    ''' </summary>
    Friend Function MindManagerUserOrg(Optional b_Raw As Boolean = False) As String

        'This returns the current user's organisation  (company) name as held in the registry.

        Dim o_MMSettings As RegistryKey

        MindManagerUserOrg = String.Empty

        Try
            o_MMSettings = Registry.CurrentUser.OpenSubKey(T_MMSettingsKey)
            If Not o_MMSettings Is Nothing Then
                MindManagerUserOrg = CStr(o_MMSettings.GetValue(T_MMUserOrganization, "")).Trim
                o_MMSettings.Close()
            End If
            If b_Raw = False And MindManagerUserOrg.Length = 0 Then
                MindManagerUserOrg = "Your Org"
            End If

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error)
            MindManagerUserOrg = String.Empty

        Finally
            o_MMSettings = Nothing

        End Try

    End Function

    Friend Function HasMindManagerUserOrg() As Boolean

        HasMindManagerUserOrg = (MindManagerUserOrg(True).Length > 0)

    End Function

    ''' <summary>
    ''' The raw registry value, or an empty string if the key or value is missing or cannot be read.
    ''' </summary>
    Friend Function MindManagerLocalLibrary() As String

        Dim o_MMSettings As RegistryKey

        MindManagerLocalLibrary = String.Empty

        Try
            o_MMSettings = Registry.CurrentUser.OpenSubKey(T_MMSettingsKey)
            If Not o_MMSettings Is Nothing Then
                MindManagerLocalLibrary = CStr(o_MMSettings.GetValue(T_MMLocalLibraryDirectory, ""))
                o_MMSettings.Close()
            End If

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error)
            MindManagerLocalLibrary = String.Empty

        Finally
            o_MMSettings = Nothing

        End Try

    End Function

    Friend Function MindManagerMapPartsDirectory() As String

        Try

            ' An add-in subfolder inside the host's map-parts folder, created when absent;
            ' CreateDirectory does nothing for an existing folder. On failure, the host's own
            ' map-parts folder is returned instead.
            MindManagerMapPartsDirectory = Path.Combine(ConnectFunctions.m__MindManager.Path(MmDirectory.mmDirectoryMapParts), My.Resources.T_BaseAppNameShort)
            Directory.CreateDirectory(MindManagerMapPartsDirectory)

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error)
            MindManagerMapPartsDirectory = ConnectFunctions.m__MindManager.Path(MmDirectory.mmDirectoryMapParts)

        End Try

    End Function

    Friend Function WindowsLanguage() As String

        'https://msdn.microsoft.com/en-us/library/windows/desktop/dd318693(v=vs.85).aspx

        WindowsLanguage = System.Globalization.CultureInfo.CurrentCulture.ThreeLetterWindowsLanguageName

    End Function

    Friend Function WindowsVersion() As String

        'https://msdn.microsoft.com/en-us/library/windows/desktop/ms724832(v=vs.85).aspx

        WindowsVersion = Environment.OSVersion.VersionString

    End Function

    Friend Function MindManagerLanguage() As String

        MindManagerLanguage = ConnectFunctions.m__MindManager.MindManagerLanguage

    End Function

    Friend Function MindManagerLanguageTLA$()

        ' Removes dashes, upper-cases and keeps the first three characters, so "en-US" becomes
        ' "ENU"; the language string needs at least three characters once dashes are removed.
        MindManagerLanguageTLA = ConnectFunctions.m__MindManager.MindManagerLanguage.Replace("-", "").ToUpper.Substring(0, 3)

    End Function

    ''' <summary>
    ''' Decided once per session. A registry value present but blank means no macros; a missing
    ''' value or failed read means macros are present; a present, non-blank value leaves the
    ''' decision to the user token. Unless the answer is already False, an AppsMenu_HasMacros token
    ''' that StringValueToBool reads as False turns macros off, and anything still undecided becomes
    ''' True.
    ''' </summary>
    Friend Function MindManagerHasMacros() As Boolean

        Dim o_MacroReg As Object
        Dim s_MacrosInstalled As String

        If b__MindManagerHasMacros = TriState.UseDefault Then
            o_MacroReg = Nothing
            s_MacrosInstalled = String.Empty
            Try
                o_MacroReg = My.Computer.Registry.GetValue(T_MMFeaturesKey, "MacroUI", Nothing)
            Catch ex As Exception
                o_MacroReg = Nothing
            End Try
            If o_MacroReg Is Nothing = False Then
                If String.IsNullOrEmpty(o_MacroReg.ToString.Trim) = True Then
                    b__MindManagerHasMacros = TriState.False
                End If
            Else
                b__MindManagerHasMacros = TriState.True
            End If

            'This user preference overrides others
            If b__MindManagerHasMacros <> TriState.False Then
                If AppsMenuFunctions.GetAppsMenuTokenReg("AppsMenu_HasMacros", s_MacrosInstalled) = True Then
                    If StringValueToBool(s_MacrosInstalled) = False Then b__MindManagerHasMacros = TriState.False
                End If
                'Fallthrough condition - the user has no preference so revert to automatic check
                If b__MindManagerHasMacros = TriState.UseDefault Then b__MindManagerHasMacros = TriState.True
            End If

            o_MacroReg = Nothing

        End If
        Return TriStateToBoolean(b__MindManagerHasMacros)

    End Function

#End Region

#Region "--- Shell execute ----------------------------------------------------------------------------------------------"

    ''' <summary>
    ''' Starts the file with shell execute. A verb is used only if the file type offers one whose
    ''' name matches ignoring case; an unmatched verb silently falls back to the default action. The
    ''' call then sleeps 250 ms to give the launched program time to start.
    ''' </summary>
    Friend Sub FileShell(s_Folder$, s_File$, Optional s_Arguments$ = "", Optional s_Verb$ = "")

        Dim s_VerbName As String
        Dim o_Process As Process
        Dim s_Verbs As String
        Dim b_VerbExists As Boolean

        s_Verbs = String.Empty
        b_VerbExists = False

        o_Process = New Process
        o_Process.StartInfo.FileName = Path.Combine(s_Folder, s_File)
        o_Process.StartInfo.UseShellExecute = True
        o_Process.StartInfo.RedirectStandardOutput = False
        If s_Arguments.Length > 0 Then
            o_Process.StartInfo.Arguments = s_Arguments
        End If
        If s_Verb.Length > 0 Then
            For Each s_VerbName In o_Process.StartInfo.Verbs
                s_Verbs &= s_VerbName & ", "
                If s_Verb.ToUpper = s_VerbName.ToUpper Then
                    b_VerbExists = True
                    o_Process.StartInfo.Verb = s_VerbName
                    Exit For
                End If
            Next
        End If
        o_Process.Start()
        SleepFor(250)
        o_Process = Nothing

    End Sub

    Friend Sub SleepFor(i_mSec%)

        ' Zero or negative does nothing, and any request is capped at 5 seconds.
        If i_mSec > 0 Then
            If i_mSec > 5000 Then i_mSec = 5000
            Threading.Thread.Sleep(i_mSec)
        End If

    End Sub

    Friend Sub Throttle(i_Weight%)

        Dim i_Sleep As Integer

        If i_Weight > 0 Then
            ' Sleeps weight * (10 - LoadRate) milliseconds, so a weight of 3 with LoadRate 7
            ' sleeps 9 ms. A LoadRate of 10 or more disables the delay, and large products are
            ' capped at 5000 ms by SleepFor.
            i_Sleep = 10 - My.Settings.LoadRate
            If i_Sleep > 0 Then
                SleepFor(i_Weight * i_Sleep)
            End If
        End If

    End Sub

#End Region

#Region "--- Topics -----------------------------------------------------------------------------------------------------"

    Friend Function TopicHasParent(m_Topic As Topic, b_IncludeCallouts As Boolean) As Boolean

        ' Central and floating topics have no parent. A callout attached to a relationship or a
        ' boundary has none either, and any other callout counts as having a parent only when
        ' b_IncludeCallouts is set. Every remaining topic has a parent.
        If m_Topic.IsCentralTopic = True Then
            TopicHasParent = False
        ElseIf m_Topic.IsFloatingTopic Then
            TopicHasParent = False
        Else
            If m_Topic.IsCalloutTopic Then
                If Not m_Topic.ParentRelationship Is Nothing Then
                    TopicHasParent = False
                    Exit Function
                End If
                If Not m_Topic.ParentBoundary Is Nothing Then
                    TopicHasParent = False
                    Exit Function
                End If
                If b_IncludeCallouts = False Then
                    TopicHasParent = False
                    Exit Function
                End If
            End If
            TopicHasParent = True
        End If

    End Function

#End Region

#Region "--- Documents and settings and stuff ---------------------------------------------------------------------------"

    Friend Function DocumentIsSaved(m_Document As Document) As Boolean

        Dim s_Name As String

        DocumentIsSaved = False
        If m_Document Is Nothing = False Then
            s_Name = m_Document.FullName
            ' The code treats a FullName equal to the Name as a document never saved. A document
            ' whose path lies under the host's temp folder also counts as unsaved, with the path
            ' compared ignoring case.
            If String.Compare(s_Name, m_Document.Name, True) <> 0 And Not s_Name.StartsWith(MMTempFolder, StringComparison.OrdinalIgnoreCase) Then DocumentIsSaved = True
        End If

    End Function

    Friend Function MMTempFolder() As String
        If String.IsNullOrEmpty(s__MMTempFolder) = True Then
            ' The "Temp" subfolder of the host's local directory, computed on first use and
            ' cached.
            s__MMTempFolder = Path.Combine(ConnectFunctions.m__MindManager.Path(MmDirectory.mmDirectoryLocal), "Temp")
        End If
        Return s__MMTempFolder
    End Function

    Friend Function DocumentIsModified(m_Document As Document) As Boolean

        DocumentIsModified = m_Document.IsModified

    End Function

    Friend Function DocumentIsVisible(m_Document As Document) As Boolean

        Dim s_Guid As String

        DocumentIsVisible = False
        If Not m_Document Is Nothing Then
            s_Guid = m_Document.Guid
            ' Matches by Guid within Documents, whereas DocumentIsLoaded matches by path within
            ' AllDocuments.
            For Each m_Doc As Document In ConnectFunctions.m__MindManager.Documents
                If m_Doc.Guid = s_Guid Then
                    DocumentIsVisible = True
                    Exit For
                End If
            Next
        End If

    End Function

    Friend Function DocumentGetSelectedTopics(m_Document As Document) As List(Of Topic)

        DocumentGetSelectedTopics = New List(Of Topic)
        For Each m_DocObj As DocumentObject In m_Document.Selection
            ' Only topic-type objects are kept; other selected objects such as relationships are
            ' skipped.
            If m_DocObj.Type = MmDocumentObjectType.mmDocumentObjectTypeTopic Then
                DocumentGetSelectedTopics.Add(m_DocObj)
            End If
        Next

    End Function

    Friend Sub DocumentGetPrimarySelection(ByRef m_Document As Document, ByRef m_Topic As Topic, b_Force As Boolean)

        ' b_Force discards the caller's document and topic. A missing document is replaced by the
        ' host's active one, and then the topic is reset. A topic is filled in only when it is
        ' still Nothing and exactly one object is selected, so a multiple selection leaves it
        ' Nothing.
        If b_Force Then
            m_Document = Nothing
            m_Topic = Nothing
        End If
        If m_Document Is Nothing Then
            If ConnectFunctions.m__MindManager.ActiveDocument Is Nothing = False Then
                m_Document = ConnectFunctions.m__MindManager.ActiveDocument
                m_Topic = Nothing
            End If
        End If
        If m_Document Is Nothing Then
            'Do nothing
        ElseIf m_Topic Is Nothing = False Then
            'Do nothing
        ElseIf m_Document.Selection.Count = 1 Then
            m_Topic = m_Document.Selection.PrimaryTopic
        End If

    End Sub

    ''' <summary>
    ''' The file path is compared ignoring case against the full name of every document in
    ''' AllDocuments, so it must be spelled the way the host stores it.
    ''' </summary>
    Friend Function DocumentIsLoaded(s_File As String) As Boolean

        DocumentIsLoaded = False
        For Each m_Doc As Document In ConnectFunctions.m__MindManager.AllDocuments
            If String.Compare(m_Doc.FullName, s_File, True) = 0 Then
                DocumentIsLoaded = True
                Exit For
            End If
        Next

    End Function

    ''' <summary>
    ''' Activates the document and finds a target in one of two ways. A marker string is parsed for
    ''' flags, matched to a marker by label within its group, and then searched for from the start
    ''' topic, which defaults to the central topic. With no marker, the document's GUID lookup is
    ''' used. It returns True only when a target was found and focused; exceptions are reported and
    ''' return False.
    ''' </summary>
    Friend Function DocumentNavigateToMarker(m_Document As Document, m_StartTopic As Topic, s_Marker$, s_Group$, s_Guid$) As Boolean

        Dim m_Group As MapMarkerGroup = Nothing
        Dim m_Marker As MapMarker = Nothing
        Dim b_SameGroup As Boolean
        Dim m_DocObject As DocumentObject = Nothing
        Dim b_Focus As Boolean = False
        Dim i_LoD As Integer = -2 'no change for Level-of-Detail

        DocumentNavigateToMarker = False
        If m_Document Is Nothing = False Then
            m_Document.Activate()
            Try
                If String.IsNullOrEmpty(s_Marker) = False Then

                    'A marker is defined - the group can be anything but it's typically one of:
                    'Special character, Emoticon, Priority flag, etc......

                    MarkerParse(s_Marker, b_Focus, i_LoD)
                    For Each m_GroupCheck As MapMarkerGroup In m_Document.MapMarkerGroups
                        b_SameGroup = False
                        If String.IsNullOrEmpty(s_Group) Then
                            'Checking groups for equality is proving to be unreliable, so this trick
                            'will catch instances where no groups is defined 
                            Select Case m_GroupCheck.Type
                                Case MmMapMarkerGroupType.mmMapMarkerGroupTypeSingleIcon,
                                  MmMapMarkerGroupType.mmMapMarkerGroupTypeSingleTextLabel
                                    'The marker is on an unnamed, but distinct Icon or TextLabel group
                                    b_SameGroup = True
                            End Select
                        Else
                            ' A named group matches by name, ignoring case.
                            b_SameGroup = (String.Compare(m_GroupCheck.Name, s_Group, True) = 0)
                        End If
                        If b_SameGroup = True Then
                            For Each m_MarkerCheck As MapMarker In m_GroupCheck
                                If String.Compare(m_MarkerCheck.Label, s_Marker, True) = 0 Then
                                    m_Group = m_GroupCheck
                                    m_Marker = m_MarkerCheck
                                    Exit For
                                End If
                            Next
                        End If
                        ' Stops at the first group holding a marker with the requested label, so a
                        ' duplicate label in a later group is never used.
                        If Not m_Group Is Nothing Then Exit For
                    Next
                    If m_Group Is Nothing = False And m_Marker Is Nothing = False Then
                        ' With no start topic, the search begins at the central topic;
                        ' TopicFindMarker then also reaches floating topics and callouts.
                        If m_StartTopic Is Nothing Then m_StartTopic = m_Document.CentralTopic
                        m_DocObject = TopicFindMarker(m_StartTopic, m_Group, m_Marker)
                    End If

                ElseIf String.IsNullOrEmpty(s_Guid) = False Then
                    'No Marker defined, fallback to good old GUID
                    m_DocObject = m_Document.Range(MmRange.mmRangeAll, True).FindByGuid(s_Guid)
                End If
                If m_DocObject Is Nothing = False Then
                    DocumentObjectFocus(m_Document, m_DocObject, b_Focus, i_LoD)
                    DocumentNavigateToMarker = True
                End If

            Catch ex As Exception
                Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error)

            Finally
                m_Group = Nothing
                m_Marker = Nothing
                m_DocObject = Nothing

            End Try
        End If

    End Function

    ''' <summary>
    ''' Walks from the topic toward the root, clearing one flag on each topic: Filtered if it is
    ''' set, otherwise Faded. It moves up after each change and stops at the central topic or at the
    ''' first topic with neither flag. A topic that is both filtered and faded has only Filtered
    ''' cleared before the walk moves up.
    ''' </summary>
    Friend Sub TopicUnfilter(m_Topic As Topic)

        Do While Not m_Topic Is Nothing
            If m_Topic.IsCentralTopic = True Then Exit Sub
            If (m_Topic.Filtered = True) Or (m_Topic.Faded = True) Then
                If m_Topic.Filtered = True Then
                    m_Topic.Filtered = False
                ElseIf m_Topic.Faded = True Then
                    m_Topic.Faded = False
                End If
                m_Topic = TopicGetParentTopic(m_Topic)
            Else
                Exit Sub
            End If
        Loop

    End Sub

    Public Sub MarkerParse(ByRef s_Marker$, ByRef b_Focus As Boolean, ByRef i_LoD As Integer)

        'Marker strings have a lot of meaning. They begin with the marker label and then grow to indicate
        'whether a focus is to be triggered on the topic (.focus), and whether a change of LoD is to be
        'applied (numeric 0, 1 etc). The marker is encoded in glossary form such that multiple parameters
        'are separated by a pipe (vertical bar) character. The label itself is separated from the other
        'arguments by a pipe character.

        Dim a_Markers() As String

        a_Markers = {}
        ' The outputs are reset before parsing, so empty input yields an empty marker, no focus
        ' and LoD -2 (no change).
        Dim s_Orig = s_Marker : s_Marker = String.Empty : b_Focus = False : i_LoD = -2
        Try
            If s_Orig.Length > 0 Then
                ' Each pipe-separated part is taken in turn: ".focus" sets focus, a number sets
                ' the LoD clamped to -2..3, and anything else becomes the label. "Star|.focus|7"
                ' gives "Star", True and 3. When several parts are labels, the last one wins, and
                ' labels are not trimmed.
                a_Markers = Split(s_Orig, "|")
                For Each s_Orig In a_Markers
                    If s_Orig.Trim = ".focus" Then
                        b_Focus = True
                    ElseIf IsNumeric(s_Orig.Trim) Then
                        If Integer.TryParse(s_Orig.Trim, i_LoD) Then
                            i_LoD = IntegerClamp(i_LoD, -2, 3)
                        End If
                    Else
                        s_Marker = s_Orig
                    End If
                Next
            End If

        Catch ex As Exception
            s_Marker = String.Empty : b_Focus = False : i_LoD = -2
        End Try

    End Sub

    ''' <summary>
    ''' Depth-first search for the first topic carrying the marker. The order is: the topic itself,
    ''' its subtopics, floating topics or callouts, its boundary summary topic, then topics joined
    ''' by relationships. A topic already visited (o_Visited, by GUID) is not searched again, so
    ''' related topics do not lead back and forth between each other.
    ''' </summary>
    Friend Function TopicFindMarker(m_Topic As Topic, m_Group As MapMarkerGroup, m_Marker As MapMarker, Optional o_Visited As HashSet(Of String) = Nothing) As Topic

        TopicFindMarker = Nothing
        If o_Visited Is Nothing Then o_Visited = New HashSet(Of String)
        ' HashSet.Add returns False for a GUID already present, which ends this branch before any
        ' work is done.
        If Not o_Visited.Add(m_Topic.Guid) Then Exit Function
        ' Icon groups match a stock or custom icon on the topic, and label groups match a text
        ' label. Other group types never match the topic itself, but the search still goes on
        ' through its children.
        Select Case m_Group.Type
            Case MmMapMarkerGroupType.mmMapMarkerGroupTypeSingleIcon, MmMapMarkerGroupType.mmMapMarkerGroupTypeIcon
                Select Case m_Marker.Icon.Type
                    Case MmIconType.mmIconTypeStock
                        If m_Topic.Icons.ContainsStockIcon(m_Marker.Icon.StockIcon) Then
                            TopicFindMarker = m_Topic
                        End If
                    Case MmIconType.mmIconTypeCustom
                        If m_Topic.Icons.ContainsCustomIcon(m_Marker.Icon.CustomIconSignature) Then
                            TopicFindMarker = m_Topic
                        End If
                    Case Else
                End Select
            Case MmMapMarkerGroupType.mmMapMarkerGroupTypeSingleTextLabel, MmMapMarkerGroupType.mmMapMarkerGroupTypeTextLabel
                If m_Topic.TextLabels.ContainsTextLabel(m_Marker.Label) Then
                    TopicFindMarker = m_Topic
                End If
            Case Else
        End Select

        If TopicFindMarker Is Nothing Then
            For Each m_SubTopic As Topic In m_Topic.AllSubTopics
                TopicFindMarker = TopicFindMarker(m_SubTopic, m_Group, m_Marker, o_Visited)
                If Not TopicFindMarker Is Nothing Then Exit For
            Next
        End If

        If TopicFindMarker Is Nothing Then
            'Only chase the floating topics from the Central topic. All other floaters will be siblings
            'of the root node, so no need to look at them a second time.
            If m_Topic.IsCentralTopic = True Then
                For Each m_FloatingTopic As Topic In m_Topic.Document.AllFloatingTopics
                    TopicFindMarker = TopicFindMarker(m_FloatingTopic, m_Group, m_Marker, o_Visited)
                    If Not TopicFindMarker Is Nothing Then Exit For
                Next
            Else
                For Each m_CalloutTopic As Topic In m_Topic.AllCalloutTopics
                    TopicFindMarker = TopicFindMarker(m_CalloutTopic, m_Group, m_Marker, o_Visited)
                    If Not TopicFindMarker Is Nothing Then Exit For
                Next
            End If
        End If

        If TopicFindMarker Is Nothing Then
            If m_Topic.IsCentralTopic = False Then
                If m_Topic.IsFloatingTopic = False Then
                    If m_Topic.HasBoundary Then
                        If m_Topic.Boundary.HasSummaryTopic Then
                            TopicFindMarker = TopicFindMarker(m_Topic.Boundary.SummaryTopic, m_Group, m_Marker, o_Visited)
                        End If
                    End If
                End If
            End If
        End If

        If TopicFindMarker Is Nothing Then
            For Each m_Relationship As Relationship In m_Topic.Relationships
                For Each m_RelatedTopic As Topic In m_Relationship.GetTopics(False)
                    TopicFindMarker = TopicFindMarker(m_RelatedTopic, m_Group, m_Marker, o_Visited)
                    If Not TopicFindMarker Is Nothing Then Exit For
                Next
                If Not TopicFindMarker Is Nothing Then Exit For
            Next
        End If

    End Function

    ''' <summary>
    ''' Activates the document, zooms, and selects the object. For a topic, it also clears filters
    ''' on the path to the root, then either focuses the topic or selects and centres it. It applies
    ''' the LoD when it is above -2, and shows the notes when there are any. Any exception is
    ''' swallowed without a report.
    ''' </summary>
    Friend Sub DocumentObjectFocus(m_Document As Document, m_DocObj As DocumentObject, b_Focus As Boolean, i_LoD As Integer)

        Dim m_Topic As Topic = Nothing

        Try
            m_Document.Activate()
            m_Document.Zoom(MmZoomOption.mmZoomOptionFit100Percent)
            m_DocObj.SelectOnly()
            Select Case m_DocObj.Type
                Case MmDocumentObjectType.mmDocumentObjectTypeTopic
                    m_Topic = m_DocObj

                    'Uncheck all filters towards the root of the current topic
                    '------------------------------------------------------------
                    TopicUnfilter(m_Topic)

                    If b_Focus = True Then
                        m_Topic.Focus()
                    Else
                        m_Topic.SelectOnly()
                        m_Topic.CenterInView()
                    End If
                    'Set new LoD if it was supplied
                    '------------------------------------------------------------
                    If i_LoD > -2 Then
                        m_Topic.SetLevelOfDetail(i_LoD)
                    End If

                    'Show Notes if there are any
                    '------------------------------------------------------------
                    If m_Topic.Notes.IsEmpty = False Then
                        ' Hides the first visible valid task pane before showing the notes.
                        For Each o_Pane As TaskPane In ConnectFunctions.m__MindManager.TaskPanes
                            If o_Pane Is Nothing = False Then
                                If o_Pane.IsValid Then
                                    If o_Pane.Visible = True Then
                                        o_Pane.Visible = False
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                        m_Topic.Notes.Visible = True
                    End If
            End Select

        Catch ex As Exception
        Finally
            m_Topic = Nothing
        End Try

    End Sub

    Friend Function TopicGetAttachedMacro(m_Topic As Topic, Optional s_MacroName$ = "") As Attachment

        TopicGetAttachedMacro = Nothing
        If Not m_Topic Is Nothing Then

            'Locate one macro within this topic - ignore hidden macros
            If String.IsNullOrEmpty(s_MacroName) Then
                ' Without a name, the first attached macro wins, and hidden macros (names starting
                ' with "-") are skipped.
                For Each m_Attach As Attachment In m_Topic.Attachments
                    If FileIsMacro(m_Attach.FileName, False) Then
                        TopicGetAttachedMacro = m_Attach
                        Exit For
                    End If
                Next
            Else
                'Find the explicitly requested macro
                For Each m_Attach As Attachment In m_Topic.Attachments
                    ' With a name, hidden macros are included and the attachment's full FileName
                    ' must equal the name, ignoring case.
                    If FileIsMacro(m_Attach.FileName, True) Then
                        If String.Compare(m_Attach.FileName, s_MacroName, True) = 0 Then
                            TopicGetAttachedMacro = m_Attach
                            Exit For
                        End If
                    End If
                Next
            End If
        End If

    End Function

    Public Sub TopicSaveAttachments(m_Topic As Topic, s_Folder$)

        ' Nothing is saved when the folder does not exist. Files are saved under the file names of
        ' their attachment names, so none is written outside the folder.
        If Directory.Exists(s_Folder) Then
            For Each m_Attach As Attachment In m_Topic.Attachments
                m_Attach.SaveAs(Path.Combine(s_Folder, Path.GetFileName(m_Attach.FileName)))
            Next
        End If

    End Sub

    Friend Function TopicHasAttachedMacro(m_Topic As Topic) As Boolean

        TopicHasAttachedMacro = TopicGetAttachedMacro(m_Topic) Is Nothing = False

    End Function

    ''' <summary>
    ''' Collects topics whose UIElementType attribute equals the requested type. The root call
    ''' clears the list, and the root topic itself is tested only when b_IncludeRootTopic is set;
    ''' child calls always test themselves. A blocked topic (no-entry icon) is skipped with its
    ''' whole subtree. With a GUID, only the topic with that GUID is collected and the descent stops
    ''' once the list is non-empty. Returns whether anything was collected.
    ''' </summary>
    Friend Function TopicFindConfigElements(ByRef o_TopicList As List(Of Topic), m_Topic As Topic,
      e_ConfigElementType As Commons.EnumConfigElementType, Optional s_Guid$ = "",
      Optional b_IsRootTopic As Boolean = True, Optional b_IncludeRootTopic As Boolean = False) As Boolean

        Const i_Zer As Integer = 0
        Const i_One As Integer = 1

        Dim i_Type As Integer
        Dim b_Focused As Boolean
        Dim b_Recurse As Boolean

        i_Type = i_One
        b_Focused = Not String.IsNullOrEmpty(s_Guid)
        b_Recurse = True
        If b_IsRootTopic = True Then o_TopicList.Clear()

        If Utilities.TopicIsBlocked(m_Topic) = False Then
            If (b_IncludeRootTopic = True) AndAlso
              (TopicGetAttribute(m_Topic, "", "UIElementType", i_Type)) AndAlso
              (i_Type = CInt(e_ConfigElementType)) AndAlso
              ((b_Focused = False) Or (b_Focused And String.Compare(m_Topic.Guid, s_Guid) = 0)) Then
                o_TopicList.Add(m_Topic)
                ' Since i_Zer is zero, the test reduces to "the type is not a text token": other
                ' matched elements are not descended into, while text tokens may have nested text
                ' tokens.
                If i_Zer Or (e_ConfigElementType <> Commons.EnumConfigElementType.cet_TextToken) Then
                    b_Recurse = False
                End If
            End If
            If b_Recurse And ((o_TopicList.Count = 0) Or b_Focused = False) Then
                ' Only text-token searches look into callouts, and never from the central topic.
                If e_ConfigElementType = Commons.EnumConfigElementType.cet_TextToken Then
                    If m_Topic.IsCentralTopic = False Then
                        For Each m_CalloutTopic As Topic In m_Topic.CalloutTopics
                            TopicFindConfigElements(o_TopicList, m_CalloutTopic, e_ConfigElementType, s_Guid, False, True)
                        Next
                    End If
                End If
                For Each m_SubTopic As Topic In m_Topic.SubTopics
                    TopicFindConfigElements(o_TopicList, m_SubTopic, e_ConfigElementType, s_Guid, False, True)
                Next
            End If
        End If
        Return (o_TopicList.Count > 0)

    End Function

    Friend Function DocumentIsMap(m_Document As Document) As Boolean

        DocumentIsMap = False
        If Not m_Document Is Nothing Then
            ' Nothing counts as not a map.
            DocumentIsMap = (m_Document.Type = MmDocumentType.mmDocumentTypeMap)
        End If

    End Function

    Friend Function DocumentIsConfigurationMap(m_Document As Document) As Boolean

        'Checks whether the given document is one of the two types. For now if the central topic has a config
        'element type then that's what it is.

        DocumentIsConfigurationMap = False
        If DocumentIsMap(m_Document) Then
            ' A map counts as a configuration map only when its central topic carries the
            ' Application element type.
            DocumentIsConfigurationMap = (TopicGetConfigElementType(m_Document.CentralTopic) = Commons.EnumConfigElementType.cet_Application)
        End If

    End Function

    Friend Function DocumentIsInstallerMap(m_Document As Document) As Boolean

        'Checks whether the given document is one of the two types. For now if the central topic has a config
        'element type then that's what it is.

        DocumentIsInstallerMap = False
        If DocumentIsMap(m_Document) Then
            ' A map counts as an installer map only when its central topic carries the
            ' AppInstallNode element type.
            DocumentIsInstallerMap = (TopicGetConfigElementType(m_Document.CentralTopic) = Commons.EnumConfigElementType.cet_AppInstallNode)
        End If

    End Function

    Friend Function TopicGetConfigElementType(m_Topic As Topic) As Commons.EnumConfigElementType

        Dim i_Type As Integer

        ' cet_None is returned when the topic is Nothing or the attribute is missing or not an
        ' integer.
        i_Type = 1
        TopicGetConfigElementType = Commons.EnumConfigElementType.cet_None
        If Not m_Topic Is Nothing Then
            If TopicGetAttribute(m_Topic, "", "UIElementType", i_Type) = True Then
                TopicGetConfigElementType = CType(i_Type, Commons.EnumConfigElementType)
            End If
        End If

    End Function

#End Region

#Region "--- Apps (folders, config docs and macros) ----------------------------------------------------------------------"

#Region "--- General -----------------------------------------------------------------------------------------------------"

    Friend Sub AppSetAsMRU(s_AppName$)

        'Sets the given name as the most-recently used App in the user settings

        If String.IsNullOrEmpty(s_AppName) = False Then
            ' Saved at once, so the choice survives even if the host closes abnormally.
            My.Settings.MRUApp = s_AppName
            My.Settings.Save()
        End If

    End Sub

    ''' <summary>
    ''' Returns a filename for the given type of project document
    ''' </summary>
    ''' <param name="s_AppCaption">Name of app</param>
    ''' <param name="s_Extension">Prototype file extension (actual extension will vary)</param>
    ''' <remarks>So remember to check for the .txt and the .xml documents - a bit of a hack for compatibility</remarks>
    Public Function AppGetProjectFilename(s_AppCaption$, s_Extension$) As String

        'Just use the one name only so as not to cross-confuse config and project
        '----------------------------------------------------------------------------------------------------
        Return String.Format(StringAssertBlockPrefix("{0} project"), s_AppCaption) & s_Extension 'This approach avoids having 2 sets of translated strings

    End Function

    Public Function AppGetConfigMap(s_AppCaption$) As String

        ' The block prefix is applied to the format string before the caption is inserted, so a
        ' caption "Tools" gives "-Tools configuration.mmap".
        Return String.Format(StringAssertBlockPrefix("{0} configuration"), s_AppCaption) & ".mmap" 'This approach avoids having 2 sets of translated strings

    End Function

    ''' <summary>
    ''' Returns a canonical filename for the given type of config document
    ''' </summary>
    ''' <param name="s_AppCaption">Name of app</param>
    ''' <param name="s_Extension">Prototype file extension (actual extension will vary)</param>
    Public Function AppGetConfigFilename(s_AppCaption$, s_Extension$, s_Timestamp$) As String

        'Just use the one name only so as not to cross-confuse config and project

        If String.IsNullOrEmpty(s_Timestamp) Then
            'VERSION 3 HACK HERE
            If s_Extension = ".xml" Then
                ' With no timestamp, the ".xml" name carries no block prefix ("Tools
                ' configuration.xml") while any other extension gets one ("-Tools
                ' configuration.txt"); with a timestamp the result is "-Tools configuration
                ' (<timestamp>)<ext>". FolderIsAppFolder looks for the unprefixed ".xml" form.
                Return String.Format(StringRemoveBlockPrefix("{0} configuration"), s_AppCaption) & s_Extension
            End If
            Return String.Format(StringAssertBlockPrefix("{0} configuration"), s_AppCaption) & s_Extension
        End If
        Return String.Format(StringAssertBlockPrefix("{0} configuration ({1})"), s_AppCaption, s_Timestamp) & s_Extension 'This approach avoids having 2 sets of translated strings

    End Function

    ''' <summary>
    ''' A folder is an app folder when it holds "&lt;folder name&gt; configuration.xml". With
    ''' b_ReadWriteOnly, a "-block install.txt" file in the folder also rules it out.
    ''' </summary>
    Public Function FolderIsAppFolder(s_FolderPath$, b_ReadWriteOnly As Boolean) As Boolean

        Dim s_DocName$

        FolderIsAppFolder = False
        If Directory.Exists(s_FolderPath) Then
            s_DocName = AppGetConfigFilename(New DirectoryInfo(s_FolderPath).Name, ".xml", "")
            If File.Exists(Path.Combine(s_FolderPath, s_DocName)) Then
                If b_ReadWriteOnly Then
                    If Not File.Exists(Path.Combine(s_FolderPath, "-block install.txt")) Then
                        FolderIsAppFolder = True
                    End If
                Else
                    FolderIsAppFolder = True
                End If
            End If
        End If

    End Function

    Public Function AppGetInstallerMap(s_AppCaption$) As String

        ' Unlike the configuration names, the sharing-map name has no block prefix.
        Return String.Format("{0} App Sharing Map", s_AppCaption) & ".mmap"

    End Function

#End Region

#Region "--- Apps (folders, config docs and macros) : Elements as Topics ------------------------------------------------"

    Friend Sub TopicSetConfigElementType(m_Topic As Topic, e_Type As Commons.EnumConfigElementType)

        'The attribute is always applied to a topic that represents a specific ConfigElement is in the user config file.
        'Note: Certain tokens can be inserted even on system-populated topics, therefore these cannot be prohibited on the basis of topic type!

        If e_Type = Commons.EnumConfigElementType.cet_None Then
            ' Setting cet_None removes the attribute instead of storing 0, so
            ' TopicGetConfigElementType reports cet_None for the topic.
            TopicDeleteAttribute(m_Topic, "", "UIElementType")
        Else
            TopicSetAttribute(m_Topic, "", "UIElementType", CInt(e_Type))
        End If

    End Sub

    ''' <summary>
    ''' With a GUID, the first matching element under the parent is reused; the parent itself is
    ''' examined only for the Application type. Otherwise, including when the GUID is empty, a new
    ''' subtopic named s_Name is added and can be queued for a deferred snap into view. Either way,
    ''' the attribute, style and type label are then reapplied, so an existing topic is brought back
    ''' in line. Errors are reported and can leave a topic partly styled.
    ''' </summary>
    Friend Function TopicGetConfigElementTopic(m_ParentTopic As Topic, s_Guid$, s_Name$, e_ConfigElementType As Commons.EnumConfigElementType, b_SelectNew As Boolean) As Topic

        Dim o_DupeTopics As New List(Of Topic)

        TopicGetConfigElementTopic = Nothing
        Try
            If String.IsNullOrEmpty(s_Guid) = False Then
                If TopicFindConfigElements(o_DupeTopics, m_ParentTopic, e_ConfigElementType, s_Guid, True, (e_ConfigElementType = Commons.EnumConfigElementType.cet_Application)) = True Then
                    TopicGetConfigElementTopic = o_DupeTopics(0)
                End If
            End If
            If TopicGetConfigElementTopic Is Nothing Then
                TopicGetConfigElementTopic = m_ParentTopic.AddSubTopic(s_Name)
                If b_SelectNew Then Events.m__DeferredSnapIntoView = TopicGetConfigElementTopic
            End If
            TopicSetConfigElementType(TopicGetConfigElementTopic, e_ConfigElementType)
            TopicSetElementStyle(TopicGetConfigElementTopic, e_ConfigElementType)
            TopicSetElementTypeTag(TopicGetConfigElementTopic, e_ConfigElementType)

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, s_Name, ex, InfoForm.EnumInfoFormType.ift_Error)

        Finally
            o_DupeTopics.Clear()
            o_DupeTopics = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Sets shape, fill and line colour by element type. Only the fallback branch also forces black
    ''' text. Nothing does nothing.
    ''' </summary>
    Friend Sub TopicSetElementStyle(m_Topic As Topic, e_ConfigElementType As Commons.EnumConfigElementType)

        If m_Topic Is Nothing Then

            'Do nothing

        Else

            With m_Topic
                Select Case e_ConfigElementType
                    Case Commons.EnumConfigElementType.cet_Application, Commons.EnumConfigElementType.cet_AppEvent, Commons.EnumConfigElementType.cet_TextToken
                        .Shape.SetTypes(MmStandardTopicShape.mmStandardTopicShapeRoundedRectangle,
                          MmFloatingTopicShape.mmFloatingTopicShapeRoundedRectangle,
                          MmCalloutTopicShape.mmCalloutTopicShapeRoundedRectangleBalloon)
                        .FillColor.Value = Color.White.ToArgb
                        .LineColor.Value = Color.DarkGray.ToArgb
                    Case Commons.EnumConfigElementType.cet_FolderInstallNode
                        .Shape.SetTypes(MmStandardTopicShape.mmStandardTopicShapeRoundedRectangle,
                          MmFloatingTopicShape.mmFloatingTopicShapeRoundedRectangle,
                          MmCalloutTopicShape.mmCalloutTopicShapeRoundedRectangleBalloon)
                        .FillColor.Value = Color.Beige.ToArgb
                        .LineColor.Value = Color.DarkGray.ToArgb
                    Case Commons.EnumConfigElementType.cet_FileInstallNode
                        .Shape.SetTypes(MmStandardTopicShape.mmStandardTopicShapeDocument,
                          MmFloatingTopicShape.mmFloatingTopicShapeRoundedRectangle,
                          MmCalloutTopicShape.mmCalloutTopicShapeRoundedRectangleBalloon)
                        .FillColor.Value = Color.AliceBlue.ToArgb
                        .LineColor.Value = Color.DarkGray.ToArgb
                    Case Commons.EnumConfigElementType.cet_FileUninstallNode
                        .Shape.SetTypes(MmStandardTopicShape.mmStandardTopicShapeDocument,
                          MmFloatingTopicShape.mmFloatingTopicShapeRoundedRectangle,
                          MmCalloutTopicShape.mmCalloutTopicShapeRoundedRectangleBalloon)
                        .FillColor.Value = Color.PaleVioletRed.ToArgb
                        .LineColor.Value = Color.DarkGray.ToArgb
                    Case Else
                        .Shape.SetTypes(MmStandardTopicShape.mmStandardTopicShapeRectangle,
                          MmFloatingTopicShape.mmFloatingTopicShapeRectangle,
                          MmCalloutTopicShape.mmCalloutTopicShapeRoundedRectangleBalloon)
                        .FillColor.Value = SystemColors.ButtonFace.ToArgb
                        .LineColor.Value = Color.DarkGray.ToArgb
                        .TextColor.Value = Color.Black.ToArgb
                End Select
            End With

        End If

    End Sub

    Friend Sub TopicSetElementTypeTag(m_Topic As Topic, e_TargetType As Commons.EnumConfigElementType)

        'Set configuration/element-type tagging

        Dim c_ConfigElements As Commons.EnumConfigElementType()
        Dim s_Tag As String

        ' The seven labelled element types. Labels of all of them except the target are removed,
        ' so a topic carries at most one of these labels. A type outside this list, such as an
        ' install node, still gets its own label added below.
        c_ConfigElements = {Commons.EnumConfigElementType.cet_Application, Commons.EnumConfigElementType.cet_TextToken,
          Commons.EnumConfigElementType.cet_AppEvent, Commons.EnumConfigElementType.cet_RibbonTab, Commons.EnumConfigElementType.cet_RibbonGroup,
          Commons.EnumConfigElementType.cet_RibbonButton, Commons.EnumConfigElementType.cet_MenuButton}
        For Each OneType As Commons.EnumConfigElementType In c_ConfigElements
            If OneType <> e_TargetType Then
                s_Tag = Commons.ConfigElementTypeToString(OneType)
                If m_Topic.TextLabels.ContainsTextLabel(s_Tag) = True Then
                    m_Topic.TextLabels.RemoveTextLabel(s_Tag)
                End If
            End If
        Next
        ' cet_None and cet_NotUsed get no label, so for them the loop above has only removed
        ' labels.
        Select Case e_TargetType
            Case Commons.EnumConfigElementType.cet_None, Commons.EnumConfigElementType.cet_NotUsed
                'Do nothing
            Case Else
                s_Tag = Commons.ConfigElementTypeToString(e_TargetType)
                If m_Topic.TextLabels.ContainsTextLabel(s_Tag) = False Then
                    m_Topic.TextLabels.AddTextLabel(s_Tag, True)
                End If
        End Select

    End Sub

    Friend Function TopicGetText(m_Topic As Topic) As String

        ' Folds the text to one line. " CRLF" becomes LF first so that a space before a break is
        ' not doubled, then the remaining CRLF and any LF become spaces, so "a \r\nb\r\nc" gives
        ' "a b c".
        TopicGetText = m_Topic.Text.Replace(" " & vbCrLf, vbLf)
        TopicGetText = TopicGetText.Replace(vbCrLf, vbLf)
        TopicGetText = TopicGetText.Replace(vbLf, " ")

    End Function

    Friend Sub TopicAssertImage(m_Topic As Topic, s_Image$, o_App As App)

        Try

            If String.IsNullOrEmpty(s_Image) = False Then
                ' Any existing image is deleted as soon as a name is given, even if the new file
                ' then fails to resolve, which leaves the topic without an image. An empty name
                ' leaves the topic alone.
                If m_Topic.HasImage Then m_Topic.Image.Delete()
                If FileResolve(s_Image, o_App.AppInfo) = True Then
                    m_Topic.CreateImage(s_Image)
                    If Path.GetFileNameWithoutExtension(s_Image).StartsWith(T_SmallImage) = True Then
                        m_Topic.Image.Height = 5
                        m_Topic.Image.Width = 5
                    ElseIf Path.GetFileNameWithoutExtension(s_Image).StartsWith(T_LargeImage) = True Then
                        m_Topic.Image.Height = 10
                        m_Topic.Image.Width = 10
                    End If
                End If
            End If

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, s_Image, ex, InfoForm.EnumInfoFormType.ift_Error)

        End Try

    End Sub

    Friend Sub TopicRemoveLinks(m_Topic As Topic)

        If m_Topic Is Nothing = False Then

            ' The hyperlink collection is indexed from 1, so removing item 1 until the count
            ' reaches zero clears it.
            Do While m_Topic.Hyperlinks.Count > 0
                m_Topic.Hyperlinks.Remove(1)
            Loop

        End If

    End Sub

    Friend Sub TopicAssertLink(m_Topic As Topic, s_Link$)

        Try
            s_Link = s_Link.Trim
            If String.IsNullOrEmpty(s_Link) = False Then
                ' The link is added only if no existing hyperlink has the same full address,
                ' ignoring case; clearing s_Link marks a duplicate.
                For Each m_LinkCheck As Hyperlink In m_Topic.Hyperlinks
                    If String.Compare(m_LinkCheck.FullAddress, s_Link, True) = 0 Then
                        s_Link = String.Empty
                        Exit For
                    End If
                Next
                If String.IsNullOrEmpty(s_Link) = False Then
                    m_Topic.Hyperlinks.AddHyperlink(s_Link)
                End If
            End If

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, s_Link, ex, InfoForm.EnumInfoFormType.ift_Error)

        Finally
            'Do nothing

        End Try

    End Sub

    Friend Function TopicIsBlocked(m_Topic As Topic) As Boolean

        ' Topics are blocked by the no-entry stock icon, a separate mechanism from the "-" name
        ' prefix used for files and folders.
        TopicIsBlocked = TopicHasStockIcon(m_Topic, MmStockIcon.mmStockIconNoEntry)

    End Function

    Friend Sub TopicBlock(m_Topic As Topic)

        TopicAddStockIcon(m_Topic, MmStockIcon.mmStockIconNoEntry)

    End Sub

    Friend Sub TopicUnblock(m_Topic As Topic)

        TopicRemoveStockIcon(m_Topic, MmStockIcon.mmStockIconNoEntry)

    End Sub

    Friend Sub TopicToggleStockIcon(o_TopicList As List(Of Topic), i_StockIcon As Integer)

        ' Values outside 2..71 are ignored rather than cast to the enum.
        If (i_StockIcon >= 2) And (i_StockIcon <= 71) Then
            TopicToggleStockIcon(o_TopicList, CType(i_StockIcon, MmStockIcon))
        End If

    End Sub

    ''' <summary>
    ''' Removes the icon only when every topic already has it; otherwise it is added to each topic
    ''' that lacks it. An empty list changes nothing.
    ''' </summary>
    Friend Sub TopicToggleStockIcon(o_TopicList As List(Of Topic), e_StockIcon As MmStockIcon)

        Dim b_All As Boolean = True
        Dim b_NotOne As Boolean = True

        For Each m_Topic As Topic In o_TopicList
            If TopicHasStockIcon(m_Topic, e_StockIcon) = True Then
                b_NotOne = False
            Else
                b_All = False
            End If
        Next
        'If none have the icon, add it; if some have the icon, add it; if all have the icon, remove it
        If b_All = False And b_NotOne = False Then
            b_All = True
        ElseIf b_All = False And b_NotOne = True Then
            b_All = True
        ElseIf b_All = True And b_NotOne = False Then
            b_All = False
        End If
        For Each m_Topic As Topic In o_TopicList
            If b_All = True Then
                If TopicHasStockIcon(m_Topic, e_StockIcon) = False Then
                    TopicAddStockIcon(m_Topic, e_StockIcon)
                End If
            Else
                If TopicHasStockIcon(m_Topic, e_StockIcon) = True Then
                    TopicRemoveStockIcon(m_Topic, e_StockIcon)
                End If
            End If
        Next

    End Sub

    Friend Function TopicHasStockIcon(m_Topic As Topic, e_StockIcon As MmStockIcon) As Boolean

        TopicHasStockIcon = m_Topic.Icons.HasStockIcon(e_StockIcon)

    End Function

    Friend Sub TopicAddStockIcon(m_Topic As Topic, e_StockIcon As MmStockIcon)

        ' The HasStockIcon guard keeps the icon from being added twice.
        If m_Topic.Icons.HasStockIcon(e_StockIcon) = False Then
            m_Topic.Icons.AddStockIcon(e_StockIcon, True)
        End If

    End Sub

    Friend Sub TopicRemoveStockIcon(m_Topic As Topic, e_StockIcon As MmStockIcon)

        If m_Topic.Icons.HasStockIcon(e_StockIcon) Then
            m_Topic.Icons.RemoveStockIcon(e_StockIcon)
        End If

    End Sub

    Friend Sub TopicShowCustomProperties(m_Topic As Topic, b_Visible As Boolean)

        ' Visibility is changed only when the data container holds custom properties, so topics
        ' with another container type are left alone.
        If Utilities.TopicHasCustomProperties(m_Topic) = True Then
            m_Topic.DataContainer.Visible = b_Visible
        End If

    End Sub

    Friend Function CustomPropertyURI(s_PropertyName$) As String

        ' A fixed base URI followed by the property name with file-name characters replaced,
        ' spaces removed and lower-cased, so "My Prop" and "myprop" map to the same URI.
        CustomPropertyURI = $"https://www.quavevikconsulting.com/properties/{StringCleanFilename(s_PropertyName, "_"c).Replace(" ", "").ToLower}"

    End Function

    ''' <summary>
    ''' Finds the property by name. If it is missing, it is created as text, inserting a
    ''' custom-property container first when the topic has none, and b_Force is then treated as True
    ''' so that the new property gets its value. A topic with some other container type gets no
    ''' property. An existing property is left alone unless b_Force is set; Basic is the inverse of
    ''' b_Hidden.
    ''' </summary>
    Friend Sub TopicAssertCustomProperty(m_Topic As Topic, s_PropertyName$, s_Value$, Optional b_Hidden As Boolean = False, Optional b_ReadOnly As Boolean = False, Optional b_Force As Boolean = True)

        'Add custom property to selected topic so that it can be updated or written to the project file.
        'An existing property will be overwritten if b_Force is set True

        Dim m_Property As CustomProperty = Nothing

        m_Property = TopicFindCustomProperty(m_Topic, s_PropertyName)
        If m_Property Is Nothing Then
            'The property is missing, so we need to create it
            b_Force = True
            If m_Topic.DataContainer.DataContainerType = MmDataContainerType.mmDataContainerTypeNone Then
                m_Topic.DataContainer.InsertCustomProperties()
            End If
            If m_Topic.DataContainer.DataContainerType = MmDataContainerType.mmDataContainerTypeCustomProperties Then
                m_Property = m_Topic.DataContainer.CustomProperties.CustomPropertyCollection.AddCustomProperty(CustomPropertyURI(s_PropertyName), s_PropertyName, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText)
            End If
        End If
        If Not m_Property Is Nothing Then
            If b_Force = True Then
                m_Property.Value = s_Value
                m_Property.Basic = Not b_Hidden
                m_Property.ReadOnly = b_ReadOnly
            End If
            m_Property = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Integer twin of the text overload: the same lookup, creation and b_Force rules, with an
    ''' integer-format property.
    ''' </summary>
    Friend Sub TopicAssertCustomProperty(m_Topic As Topic, s_PropertyName$, i_Value%, Optional b_Hidden As Boolean = False, Optional b_ReadOnly As Boolean = False, Optional b_Force As Boolean = True)

        'Add custom property to selected topic so that it can be updated or written to the project file.
        'An existing property will be overwritten if b_Force is set True

        Dim m_Property As CustomProperty = Nothing

        m_Property = TopicFindCustomProperty(m_Topic, s_PropertyName)
        If m_Property Is Nothing Then
            'The property is missing, so we need to create it
            b_Force = True
            If m_Topic.DataContainer.DataContainerType = MmDataContainerType.mmDataContainerTypeNone Then
                m_Topic.DataContainer.InsertCustomProperties()
            End If
            If m_Topic.DataContainer.DataContainerType = MmDataContainerType.mmDataContainerTypeCustomProperties Then
                m_Property = m_Topic.DataContainer.CustomProperties.CustomPropertyCollection.AddCustomProperty(CustomPropertyURI(s_PropertyName), s_PropertyName, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeInteger)
            End If
        End If
        If Not m_Property Is Nothing Then
            If b_Force = True Then
                m_Property.Value = i_Value
                m_Property.Basic = Not b_Hidden
                m_Property.ReadOnly = b_ReadOnly
            End If
            m_Property = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Boolean twin of the text overload, creating a boolean-format property.
    ''' </summary>
    Friend Sub TopicAssertCustomProperty(m_Topic As Topic, s_PropertyName$, b_Value As Boolean, Optional b_Hidden As Boolean = False, Optional b_ReadOnly As Boolean = False, Optional b_Force As Boolean = True)

        'Add custom property to selected topic so that it can be updated or written to the project file.
        'An existing property will be overwritten if b_Force is set True

        Dim m_Property As CustomProperty = Nothing

        m_Property = TopicFindCustomProperty(m_Topic, s_PropertyName)
        If m_Property Is Nothing Then
            'The property is missing, so we need to create it
            b_Force = True
            If m_Topic.DataContainer.DataContainerType = MmDataContainerType.mmDataContainerTypeNone Then
                m_Topic.DataContainer.InsertCustomProperties()
            End If
            If m_Topic.DataContainer.DataContainerType = MmDataContainerType.mmDataContainerTypeCustomProperties Then
                m_Property = m_Topic.DataContainer.CustomProperties.CustomPropertyCollection.AddCustomProperty(CustomPropertyURI(s_PropertyName), s_PropertyName, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean)
            End If
        End If
        If Not m_Property Is Nothing Then
            If b_Force = True Then
                m_Property.Value = b_Value
                m_Property.Basic = Not b_Hidden
                m_Property.ReadOnly = b_ReadOnly
            End If
            m_Property = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Date-and-time twin of the text overload, creating a date-time-format property.
    ''' </summary>
    Friend Sub TopicAssertCustomProperty(m_Topic As Topic, s_PropertyName$, d_Value As DateTime, Optional b_Hidden As Boolean = False, Optional b_ReadOnly As Boolean = False, Optional b_Force As Boolean = True)

        'Add custom property to selected topic so that it can be updated or written to the project file.
        'An existing property will be overwritten if b_Force is set True

        Dim m_Property As CustomProperty = Nothing

        m_Property = TopicFindCustomProperty(m_Topic, s_PropertyName)
        If m_Property Is Nothing Then
            'The property is missing, so we need to create it
            b_Force = True
            If m_Topic.DataContainer.DataContainerType = MmDataContainerType.mmDataContainerTypeNone Then
                m_Topic.DataContainer.InsertCustomProperties()
            End If
            If m_Topic.DataContainer.DataContainerType = MmDataContainerType.mmDataContainerTypeCustomProperties Then
                m_Property = m_Topic.DataContainer.CustomProperties.CustomPropertyCollection.AddCustomProperty(CustomPropertyURI(s_PropertyName), s_PropertyName, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeDateAndTime)
            End If
        End If
        If Not m_Property Is Nothing Then
            If b_Force = True Then
                m_Property.Value = d_Value
                m_Property.Basic = Not b_Hidden
                m_Property.ReadOnly = b_ReadOnly
            End If
            m_Property = Nothing
        End If

    End Sub

    Friend Function TopicHasCustomProperties(m_Topic As Topic) As Boolean

        'Check whether topic has custom properties, and if so add them to the Select case list

        TopicHasCustomProperties = False
        If Not m_Topic Is Nothing Then
            ' True only when the topic's data container is of the custom-properties type; Nothing
            ' gives False.
            TopicHasCustomProperties = (m_Topic.DataContainer.DataContainerType = MmDataContainerType.mmDataContainerTypeCustomProperties)
        End If

    End Function

    Friend Function TopicHasCustomProperty(m_Topic As Topic, s_PropertyName$) As Boolean

        TopicHasCustomProperty = (TopicFindCustomProperty(m_Topic, s_PropertyName) Is Nothing = False)

    End Function

    ''' <summary>
    ''' Returns the first property whose name matches ignoring case, or Nothing if there is none.
    ''' Lookup errors are reported and also give Nothing.
    ''' </summary>
    Friend Function TopicFindCustomProperty(m_Topic As Topic, s_PropertyName$) As CustomProperty

        TopicFindCustomProperty = Nothing
        Try
            If Utilities.TopicHasCustomProperties(m_Topic) = True Then
                For Each m_Property As CustomProperty In m_Topic.DataContainer.CustomProperties.CustomPropertyCollection
                    If String.Compare(m_Property.CustomPropertyName, s_PropertyName, True) = 0 Then
                        TopicFindCustomProperty = m_Property
                        Exit For
                    End If
                Next
            End If

        Catch ex As Exception
            TopicFindCustomProperty = Nothing
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Name: {s_PropertyName}", ex, InfoForm.EnumInfoFormType.ift_Error)
        End Try

    End Function

    Friend Function TopicGetPropertyValueAsString(m_Topic As Topic, s_PropertyName$, Optional s_Default$ = "") As String

        Dim m_Property As CustomProperty = Nothing

        TopicGetPropertyValueAsString = s_Default
        m_Property = TopicFindCustomProperty(m_Topic, s_PropertyName)
        If m_Property Is Nothing = False Then
            ' Reads DisplayValue and turns bare LF breaks into CRLF; the default is returned only
            ' when the property is missing.
            TopicGetPropertyValueAsString = StringExpandLineFeeds(m_Property.DisplayValue)
            m_Property = Nothing
        End If

    End Function

    Friend Function TopicGetPropertyValueAsDateTime(m_Topic As Topic, s_PropertyName$) As DateTime

        Dim m_Property As CustomProperty = Nothing

        ' A missing property gives the current time, not a fixed default, and a value that CDate
        ' cannot convert throws to the caller.
        TopicGetPropertyValueAsDateTime = Now
        m_Property = TopicFindCustomProperty(m_Topic, s_PropertyName)
        If m_Property Is Nothing = False Then
            TopicGetPropertyValueAsDateTime = CDate(m_Property.Value)
            m_Property = Nothing
        End If

    End Function

    Friend Function TopicGetPropertyValueAsBoolean(m_Topic As Topic, s_PropertyName$, Optional b_Default As Boolean = False) As Boolean

        Dim m_Property As CustomProperty = Nothing

        TopicGetPropertyValueAsBoolean = b_Default
        m_Property = TopicFindCustomProperty(m_Topic, s_PropertyName)
        If m_Property Is Nothing = False Then
            ' CBool converts the stored value directly, so a value it cannot convert throws to the
            ' caller.
            TopicGetPropertyValueAsBoolean = CBool(m_Property.Value)
            m_Property = Nothing
        End If

    End Function

    Friend Function TopicGetPropertyValueAsInteger(m_Topic As Topic, s_PropertyName$, Optional i_Default As Integer = 0) As Integer

        Dim m_Property As CustomProperty = Nothing
        Dim i_Value As Integer = 0

        TopicGetPropertyValueAsInteger = i_Default
        m_Property = TopicFindCustomProperty(m_Topic, s_PropertyName)
        If m_Property Is Nothing = False Then
            ' The value is parsed from its string form, and the default is kept when parsing
            ' fails.
            If Integer.TryParse(m_Property.Value.ToString, i_Value) Then
                TopicGetPropertyValueAsInteger = i_Value
            End If
            m_Property = Nothing
        End If

    End Function

#End Region

#Region "--- Apps (folders, config docs and macros) : Topic attributes ---------------------------------------------------"

    Friend Function AttributeNameEncode(s_AttrName$) As String

        Return StringEncodeXMLName(s_AttrName)

    End Function

    Friend Function TopicGetParentTopic(m_Topic As Topic) As Topic

        TopicGetParentTopic = Nothing

        Try
            ' Central and floating topics, Nothing and any exception give Nothing, which is what
            ' stops the upward walks in TreeTestAttribute and TopicUnfilter.
            If (m_Topic Is Nothing = False) AndAlso (m_Topic.IsCentralTopic = False) AndAlso (m_Topic.IsFloatingTopic = False) Then
                If m_Topic.IsCalloutTopic Then
                    TopicGetParentTopic = m_Topic.ParentTopic
                Else
                    TopicGetParentTopic = m_Topic.ParentTopic
                End If
            End If

        Catch ex As Exception
            TopicGetParentTopic = Nothing

        End Try

    End Function

    Friend Function TopicTestAttribute(m_Topic As Topic, s_Namespace$, s_AttrName$, s_AttrValue$) As Boolean

        TopicTestAttribute = False
        ' Unlike TopicHasAttribute, an empty namespace is not replaced by the default namespace
        ' here; it returns False. The name and value are used as given, with no XML-name encoding
        ' or HTML decoding. An empty name tests only for the namespace, and an empty value only
        ' for the name; values are compared ignoring case.
        If (m_Topic Is Nothing = False) AndAlso (String.IsNullOrEmpty(s_Namespace) = False) AndAlso (m_Topic.HasAttributesNamespace(s_Namespace)) Then
            'Namespace exists on topic
            If String.IsNullOrEmpty(s_AttrName) Then
                TopicTestAttribute = True
            Else
                If m_Topic(s_Namespace).HasAttribute(s_AttrName) Then
                    'Name found within namespace
                    If String.IsNullOrEmpty(s_AttrValue) Then
                        TopicTestAttribute = True
                    Else
                        If String.Compare(m_Topic(s_Namespace).GetAttributeValue(s_AttrName), s_AttrValue, True) = 0 Then
                            TopicTestAttribute = True
                        End If
                    End If
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Tests the given attribute on the given topic or its first ancestor that has the given value 
    ''' </summary>
    ''' <param name="m_Topic">Topic on which to perform the test</param>
    ''' <param name="s_Namespace">Namespace within which to find the given attribute and value</param>
    ''' <param name="s_AttrName">Attribute to find</param>
    ''' <param name="s_AttrValue">Value to check in the attribute</param>
    ''' <returns>True if the value was found either on the given topic or in one of its ancestors</returns>
    ''' <remarks>Call with null or empty value to test for attribute presence only</remarks>
    Friend Function TreeTestAttribute(m_Topic As Topic, s_Namespace$, s_AttrName$, s_AttrValue$) As Boolean

        Dim m_Parent As Topic

        TreeTestAttribute = False
        If TopicTestAttribute(m_Topic, s_Namespace, s_AttrName, s_AttrValue) = True Then
            TreeTestAttribute = True
        Else
            ' Climbs through TopicGetParentTopic, so the search ends at the central topic or at a
            ' floating topic.
            m_Parent = TopicGetParentTopic(m_Topic)
            If Not m_Parent Is Nothing Then
                TreeTestAttribute = TreeTestAttribute(m_Parent, s_Namespace, s_AttrName, s_AttrValue)
                m_Parent = Nothing
            End If
        End If

    End Function

    Friend Function TopicHasAttribute(m_Topic As Topic, s_Namespace As String, s_AttrName As String) As Boolean

        TopicHasAttribute = False
        ' An empty namespace means the add-in's default attribute namespace, shared by every topic
        ' and document attribute helper.
        If s_Namespace.Length = 0 Then s_Namespace = "https://www.quavevikconsulting.com/attributes"
        Try
            If m_Topic.HasAttributesNamespace(s_Namespace) Then
                ' The name is XML-encoded the same way the setters encode it, so both sides agree
                ' on the stored attribute name.
                TopicHasAttribute = m_Topic(s_Namespace).HasAttribute(AttributeNameEncode(s_AttrName))
            End If

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Name {s_AttrName}", ex, InfoForm.EnumInfoFormType.ift_Error)

        End Try

    End Function

    Friend Function TopicGetAttribute(m_Topic As Topic, s_Namespace As String, s_AttrName As String, ByRef i_Value As Integer) As Boolean

        Const i_Error As Integer = 0

        Dim s_Int As String = String.Empty
        Dim i_Int As Integer = i_Error

        TopicGetAttribute = False
        If s_Namespace.Length = 0 Then s_Namespace = "https://www.quavevikconsulting.com/attributes"
        Try
            If TopicHasAttribute(m_Topic, s_Namespace, s_AttrName) = True Then
                ' The stored text is HTML-decoded and trimmed before parsing. i_Value is left
                ' unchanged when the attribute is missing or not an integer, so callers preset it
                ' to their default.
                If Integer.TryParse(StringDecodeHTML(m_Topic(s_Namespace).GetAttributeValue(AttributeNameEncode(s_AttrName))).Trim, i_Int) = True Then
                    i_Value = i_Int
                    TopicGetAttribute = True
                End If
            End If

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Name {s_AttrName}", ex, InfoForm.EnumInfoFormType.ift_Error)

        End Try

    End Function

    Friend Function TopicGetAttribute(m_Topic As Topic, s_Namespace As String, s_AttrName As String, ByRef s_Value As String) As Boolean

        TopicGetAttribute = False
        If s_Namespace.Length = 0 Then s_Namespace = "https://www.quavevikconsulting.com/attributes"
        Try
            If TopicHasAttribute(m_Topic, s_Namespace, s_AttrName) = True Then
                ' s_Value is left unchanged when the attribute is missing.
                s_Value = StringDecodeHTML(m_Topic(s_Namespace).GetAttributeValue(AttributeNameEncode(s_AttrName)))
                TopicGetAttribute = True
            End If

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Name {s_AttrName}", ex, InfoForm.EnumInfoFormType.ift_Error)

        End Try

    End Function

    Friend Sub TopicSetAttribute(m_Topic As Topic, s_Namespace As String, s_AttrName As String, i_Value As Integer)

        If s_Namespace.Length = 0 Then s_Namespace = "https://www.quavevikconsulting.com/attributes"
        Try
            ' The value is stored as HTML-encoded text and the name XML-encoded; the getters
            ' reverse both steps.
            m_Topic(s_Namespace).SetAttributeValue(AttributeNameEncode(s_AttrName), StringEncodeHTML(i_Value.ToString))

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Name {s_AttrName}", ex, InfoForm.EnumInfoFormType.ift_Error)

        End Try

    End Sub

    Friend Sub TopicSetAttribute(m_Topic As Topic, s_Namespace As String, s_AttrName As String, s_Value As String)

        If s_Namespace.Length = 0 Then s_Namespace = "https://www.quavevikconsulting.com/attributes"
        Try
            ' HTML-encodes the value, so "a&b" is stored as "a&amp;b" and read back as "a&b" by
            ' TopicGetAttribute.
            m_Topic(s_Namespace).SetAttributeValue(AttributeNameEncode(s_AttrName), StringEncodeHTML(s_Value))

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Name {s_AttrName}", ex, InfoForm.EnumInfoFormType.ift_Error)

        End Try

    End Sub

    Friend Function TopicDeleteAttribute(m_Topic As Topic, s_Namespace As String, s_AttrName As String) As Boolean

        TopicDeleteAttribute = False
        If s_Namespace.Length = 0 Then s_Namespace = "https://www.quavevikconsulting.com/attributes"
        ' Returns True only when the attribute existed and was deleted without error.
        If TopicHasAttribute(m_Topic, s_Namespace, s_AttrName) = True Then
            Try
                m_Topic(s_Namespace).DeleteAttribute(AttributeNameEncode(s_AttrName))
                TopicDeleteAttribute = True

            Catch ex As Exception
                Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Name {s_AttrName}", ex, InfoForm.EnumInfoFormType.ift_Error)
                TopicDeleteAttribute = False

            End Try
        End If

    End Function

#End Region

#Region "--- Apps (execution of functions) -------------------------------------------------------------------------------"

    Friend Sub NVTokensAssert()

        ' Names and values are parallel collections matched by index, so if either is Nothing both
        ' are replaced with empty collections to keep them aligned.
        If My.Settings.NVTokenNames Is Nothing Or My.Settings.NVTokenValues Is Nothing Then
            My.Settings.NVTokenNames = New Specialized.StringCollection
            My.Settings.NVTokenValues = New Specialized.StringCollection
            My.Settings.Save()
        End If

    End Sub

    Private Function BuildNVTokenName(s_AppName$, s_TokenName$) As String

        ' A blank app name leaves the token name untrimmed and unprefixed; otherwise both are
        ' trimmed and joined as "App:Token".
        If s_AppName.Trim.Length > 0 Then
            Return $"{s_AppName.Trim}:{s_TokenName.Trim}"
        End If
        Return s_TokenName

    End Function

    Friend Function NVTokenExists(s_AppName$, s_TokenName$) As Boolean

        NVTokensAssert()
        ' StringCollection.Contains compares ordinally, so token names are case-sensitive.
        NVTokenExists = My.Settings.NVTokenNames.Contains(BuildNVTokenName(s_AppName, s_TokenName))

    End Function

    Friend Function NVTokenRead(s_AppName$, s_TokenName$) As String

        NVTokenRead = String.Empty
        If NVTokenExists(s_AppName, s_TokenName) Then
            ' The value is read at the index of the name, which relies on the two collections
            ' staying parallel.
            NVTokenRead = My.Settings.NVTokenValues.Item(My.Settings.NVTokenNames.IndexOf(BuildNVTokenName(s_AppName, s_TokenName)))
        End If

    End Function

    Friend Sub NVTokenWrite(s_AppName$, s_TokenName$, s_Tokenvalue$)

        ' Updates the value at the name's index or appends to both collections together, then
        ' saves the settings on every write.
        If NVTokenExists(s_AppName, s_TokenName) Then
            My.Settings.NVTokenValues.Item(My.Settings.NVTokenNames.IndexOf(BuildNVTokenName(s_AppName, s_TokenName))) = s_Tokenvalue
        Else
            My.Settings.NVTokenNames.Add(BuildNVTokenName(s_AppName, s_TokenName))
            My.Settings.NVTokenValues.Add(s_Tokenvalue)
        End If
        My.Settings.Save()

    End Sub

    Friend Sub NVTokenRemove(s_AppName$, s_TokenName$)

        Dim i_Index As Integer

        If NVTokenExists(s_AppName, s_TokenName) Then
            i_Index = My.Settings.NVTokenNames.IndexOf(BuildNVTokenName(s_AppName, s_TokenName))
            ' The same index is removed from both collections so that they stay aligned.
            My.Settings.NVTokenNames.RemoveAt(i_Index)
            My.Settings.NVTokenValues.RemoveAt(i_Index)
            My.Settings.Save()
        End If

    End Sub

    Friend Sub NVTokensClear()

        NVTokensAssert()
        My.Settings.NVTokenNames.Clear()
        My.Settings.NVTokenValues.Clear()
        My.Settings.Save()

    End Sub

    Friend Function NVTokenNames() As String()

        NVTokenNames = New String() {}
        NVTokensAssert()
        If My.Settings.NVTokenNames.Count > 0 Then
            ' Returns copies of the stored keys, which include any "App:" prefix.
            ReDim NVTokenNames(My.Settings.NVTokenNames.Count - 1)
            My.Settings.NVTokenNames.CopyTo(NVTokenNames, 0)
        End If

    End Function

    Friend Function SettingsAutoInstallApps() As Boolean

        SettingsAutoInstallApps = False
        ' Both menu tokens default to True. When neither adding/removing nor updating is allowed,
        ' the result is False. If the add menu is shown, the user's setting decides; if it is
        ' hidden, installation is automatic.
        If AppsMenuFunctions.GetAppsMenuTokenBool("AppsMenu_CanAddRemove", True) Or AppsMenuFunctions.GetAppsMenuTokenBool("AppsMenu_CanUpdate", True) Then
            If AppsMenuFunctions.GetAppsMenuTokenBool("AppsMenu_HasAddMenu", True) = True Then
                SettingsAutoInstallApps = My.Settings.AutoInstallApps
            Else
                SettingsAutoInstallApps = True
            End If
        End If

    End Function

#End Region

#End Region

#End Region

#Region "--- Passwd dialogue --------------------------------------------------------------------------------------------"

    Friend Function DocumentOpenEncrypted(s_Path$, s_Password$) As Document

        DocumentOpenEncrypted = Nothing
        If File.Exists(s_Path) Then
            Try
                ' The given password is tried first. Any open failure is swallowed here so that
                ' the prompt below can take over.
                DocumentOpenEncrypted = ConnectFunctions.m__MindManager.Documents.Open(s_Path, s_Password, True)

            Catch ex As Exception
                DocumentOpenEncrypted = Nothing

            End Try

            If DocumentOpenEncrypted Is Nothing Then
                ' The password form is shown only when no password was supplied, and only once; a
                ' cancelled dialog or a second failure returns Nothing.
                If s_Password.Length = 0 Then
                    Using o_PasswordForm As New PasswordForm(s_Path, "")
                        If FormShowDialog(o_PasswordForm) = DialogResult.OK Then
                            Try
                                DocumentOpenEncrypted = ConnectFunctions.m__MindManager.Documents.Open(s_Path, o_PasswordForm.Password, True)

                            Catch ex As Exception
                                DocumentOpenEncrypted = Nothing

                            End Try
                        End If
                    End Using
                End If
            End If
        End If

    End Function

#End Region

#Region "--- Document attributes ----------------------------------------------------------------------------------------"

    Friend Function DocumentHasAttribute(m_Document As Document, s_Namespace$, s_AttrName$, Optional b_AcceptEmptyString As Boolean = True) As Boolean

        'Assumes that the Xtn attribute can only be lost by deleting the entire Xtn namespace. 

        DocumentHasAttribute = False
        If s_Namespace.Length = 0 Then s_Namespace = "https://www.quavevikconsulting.com/attributes"
        Try
            If m_Document Is Nothing = False _
              AndAlso m_Document.ContainsAttributesNamespace(s_Namespace) _
              AndAlso m_Document(s_Namespace).HasAttribute(AttributeNameEncode(s_AttrName)) Then
                ' With b_AcceptEmptyString False, an attribute whose decoded value is blank counts
                ' as missing.
                If b_AcceptEmptyString Then
                    DocumentHasAttribute = True
                Else
                    DocumentHasAttribute = StringDecodeHTML(m_Document(s_Namespace).GetAttributeValue(AttributeNameEncode(s_AttrName))).Trim.Length > 0
                End If
            End If

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Name {s_AttrName}", ex, InfoForm.EnumInfoFormType.ift_Error)

        End Try

    End Function

    Friend Function DocumentGetAttribute(m_Document As Document, s_Namespace$, s_AttrName$,
      ByRef i_Value As Integer, Optional i_DefaultValue As Integer = 0) As Boolean

        Const i_Error As Integer = 0

        Dim s_Int As String = String.Empty
        Dim i_Int As Integer = i_Error

        DocumentGetAttribute = False
        If s_Namespace.Length = 0 Then s_Namespace = "https://www.quavevikconsulting.com/attributes"
        ' Unlike the topic version, i_Value is set to the default first, so it holds the default
        ' whenever False is returned.
        i_Value = i_DefaultValue
        Try
            If DocumentHasAttribute(m_Document, s_Namespace, s_AttrName, True) = True Then
                If Integer.TryParse(StringDecodeHTML(m_Document(s_Namespace).GetAttributeValue(AttributeNameEncode(s_AttrName))).Trim, i_Int) = True Then
                    i_Value = i_Int
                    DocumentGetAttribute = True
                End If
            End If

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Name {s_AttrName}", ex, InfoForm.EnumInfoFormType.ift_Error)

        End Try

    End Function

    Friend Function DocumentGetAttribute(m_Document As Document, s_Namespace$, s_AttrName$,
      ByRef s_Value As String, Optional s_DefaultValue$ = "") As Boolean

        DocumentGetAttribute = False
        ' s_Value holds the default whenever the attribute is missing.
        s_Value = s_DefaultValue
        If s_Namespace.Length = 0 Then s_Namespace = "https://www.quavevikconsulting.com/attributes"
        Try
            If DocumentHasAttribute(m_Document, s_Namespace, s_AttrName, True) = True Then
                s_Value = StringDecodeHTML(m_Document(s_Namespace).GetAttributeValue(AttributeNameEncode(s_AttrName)))
                DocumentGetAttribute = True
            End If

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Name {s_AttrName}", ex, InfoForm.EnumInfoFormType.ift_Error)
            DocumentGetAttribute = False

        End Try

    End Function

    Friend Sub DocumentSetAttribute(m_Document As Document, s_Namespace$, s_AttrName$, i_Value%)

        If s_Namespace.Length = 0 Then s_Namespace = "https://www.quavevikconsulting.com/attributes"
        Try
            ' Stored with the same name and value encoding as the topic setters, so
            ' DocumentGetAttribute reads it back.
            m_Document(s_Namespace).SetAttributeValue(AttributeNameEncode(s_AttrName), StringEncodeHTML(i_Value.ToString))

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Name {s_AttrName}", ex, InfoForm.EnumInfoFormType.ift_Error)

        End Try

    End Sub

    Friend Sub DocumentSetAttribute(m_Document As Document, s_Namespace$, s_AttrName$, s_Value$)

        If s_Namespace.Length = 0 Then s_Namespace = "https://www.quavevikconsulting.com/attributes"
        Try
            ' Same encoding as the integer overload, written through GetAttributes for the
            ' namespace.
            m_Document.GetAttributes(s_Namespace).SetAttributeValue(AttributeNameEncode(s_AttrName), StringEncodeHTML(s_Value))

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Name {s_AttrName}", ex, InfoForm.EnumInfoFormType.ift_Error)

        End Try

    End Sub

    Friend Function DocumentDeleteAttribute(m_Document As Document, s_Namespace$, s_AttrName$) As Boolean

        DocumentDeleteAttribute = False
        If s_Namespace.Length = 0 Then s_Namespace = "https://www.quavevikconsulting.com/attributes"
        ' Deletion is attempted only when DocumentHasAttribute confirms the attribute, so a
        ' missing attribute returns False without a report.
        If DocumentHasAttribute(m_Document, s_Namespace, s_AttrName, True) Then
            Try
                m_Document.GetAttributes(s_Namespace).DeleteAttribute(AttributeNameEncode(s_AttrName))
                DocumentDeleteAttribute = True

            Catch ex As Exception
                Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Name {s_AttrName}", ex, InfoForm.EnumInfoFormType.ift_Error)
                DocumentDeleteAttribute = False

            End Try
        End If

    End Function

#End Region

#Region "--- Ribbon interrogation ---------------------------------------------------------------------------------------"

    Friend Function RibbonGetTabList(Optional s_ExcludeThis$ = "") As List(Of String)

        'Compiles a list of visible tabs

        RibbonGetTabList = New List(Of String)
        For Each o_Tab As Mindjet.MindManager.Interop.ribbonTab In ConnectFunctions.m__MindManager.Ribbon.Tabs
            If o_Tab.Visible Then
                ' The exclusion compares display names case-sensitively, and an empty exclusion
                ' keeps every visible tab.
                If String.IsNullOrEmpty(s_ExcludeThis) Or (String.Compare(o_Tab.DisplayName, s_ExcludeThis, False) <> 0) Then
                    RibbonGetTabList.Add(o_Tab.DisplayName)
                End If
            End If
        Next

    End Function

#End Region

#Region "--- Action Parameters ------------------------------------------------------------------------------------------"

    Friend Function TopicGetConfigPropertyAsString(m_Topic As Topic, s_PropertyName$) As String

        Dim s_Token$

        TopicGetConfigPropertyAsString = String.Empty
        If TopicHasCustomProperty(m_Topic, s_PropertyName) = True Then
            ' The stored value is returned with {this.text} replaced by the topic text folded to
            ' one line and {this.notes} replaced by the notes text (empty when there are none).
            ' The token search is case-sensitive. A missing property gives an empty string.
            TopicGetConfigPropertyAsString = TopicGetPropertyValueAsString(m_Topic, s_PropertyName)

            s_Token = StringWrapToken("this.text")
            If TopicGetConfigPropertyAsString.Contains(s_Token) Then
                TopicGetConfigPropertyAsString = TopicGetConfigPropertyAsString.Replace(s_Token, TopicGetText(m_Topic))
            End If
            s_Token = StringWrapToken("this.notes")
            If TopicGetConfigPropertyAsString.Contains(s_Token) Then
                If m_Topic.Notes.IsEmpty Then
                    TopicGetConfigPropertyAsString = TopicGetConfigPropertyAsString.Replace(s_Token, String.Empty)
                Else
                    TopicGetConfigPropertyAsString = TopicGetConfigPropertyAsString.Replace(s_Token, m_Topic.Notes.Text)
                End If
            End If
        End If

    End Function

    Friend Sub TopicSetConfigPropertyAsString(m_Topic As Topic, s_PropertyName$, s_PropertyValue$, Optional b_Hidden As Boolean = False, Optional b_ReadOnly As Boolean = False)

        Dim s_ExistingValue As String

        If TopicHasCustomProperty(m_Topic, s_PropertyName) Then
            s_ExistingValue = TopicGetPropertyValueAsString(m_Topic, s_PropertyName)
            ' When the stored value is exactly one of these tokens (ignoring case), the new value
            ' goes into the topic text or notes instead, and the property keeps the token as its
            ' source.
            If String.Compare(s_ExistingValue, StringWrapToken("this.text"), True) = 0 Then
                'make it so for Text Tokens, where the source is the topic text, not a property
                m_Topic.Text = s_PropertyValue
            ElseIf String.Compare(s_ExistingValue, StringWrapToken("this.notes"), True) = 0 Then
                'make it so for Text Tokens, where the source is the topic notes, not a property
                m_Topic.Notes.Text = s_PropertyValue
                ' Committing the notes is required for the new text to take effect on the topic.
                m_Topic.Notes.Commit()
            Else
                TopicAssertCustomProperty(m_Topic, s_PropertyName, s_PropertyValue, b_Hidden, b_ReadOnly, True)
            End If
        Else
            ' A missing property is created, and a non-token value is overwritten, through the
            ' forced text upsert.
            TopicAssertCustomProperty(m_Topic, s_PropertyName, s_PropertyValue, b_Hidden, b_ReadOnly, True)
        End If

    End Sub

    Friend Sub TopicRemoveConfigProperty(m_Topic As Topic, s_PropertyName$)

        Dim m_Property As CustomProperty = Nothing

        m_Property = TopicFindCustomProperty(m_Topic, s_PropertyName)
        If m_Property Is Nothing = False Then
            ' Removal goes by the property's Uri, the key AddCustomProperty was given.
            m_Topic.DataContainer.CustomProperties.CustomPropertyCollection.RemoveCustomProperty(m_Property.Uri)
        End If

    End Sub

#End Region

#Region "--- Session log ------------------------------------------------------------------------------------------------"

    Friend Sub SessionLogLineAppend(ByRef s_Line$, s_Text$, Optional b_NewLine As Boolean = False)

        ' Builds a comma-separated line only while logging is active: "" plus "a" gives "a", then
        ' "b" gives "a, b". b_NewLine starts the line over.
        If Commons.o__SessionLog.IsActive = True Then
            If b_NewLine = True Then
                s_Line = s_Text
            Else
                If s_Line.Length > 0 Then s_Line &= ", "
                s_Line &= s_Text
            End If
        End If

    End Sub

    Friend Sub SessionLogPost(i_Level%, s_Prefix$, ByRef s_Line$)

        ' Writes the line with its prefix and then clears it. Nothing happens, and the line is
        ' kept, when logging is inactive or the line is empty.
        If (Commons.o__SessionLog.IsActive = True) Then
            If (s_Line.Length > 0) Then
                If (s_Prefix.Length > 0) Then s_Line = s_Prefix & " " & s_Line
                Commons.o__SessionLog.Write(i_Level, s_Line)
                s_Line = String.Empty
            End If
        End If

    End Sub

#End Region

#Region "--- Commands ---------------------------------------------------------------------------------------------------"

    Friend Function MMCommandAdd(s_Command$) As Command

        Dim m_Command As Command = Nothing

        Try
            ' The second argument asks the cache to create the command when it is not found;
            ' failures are reported and return Nothing.
            m_Command = Commons.o__CommandCache.GetCommand(s_Command, True)

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Exception in MMCommandAdd({s_Command})", ex, InfoForm.EnumInfoFormType.ift_Error)

        End Try
        Return m_Command

    End Function

    Friend Sub MMCommandRemove(ByRef m_Command As Command)

        ' Clears only the caller's reference; the command stays in the cache.
        m_Command = Nothing

    End Sub

    Public Function MMCommandWithCaption(s_CommandName As String) As String

        Dim s_Caption As String

        s_Caption = String.Empty
        ' The name and caption are joined with two spaces; a command without a cached caption
        ' returns the name alone.
        If MMCommandGetCaption(s_CommandName, s_Caption) = True Then
            MMCommandWithCaption = $"{s_CommandName}  {s_Caption}"
        Else
            MMCommandWithCaption = $"{s_CommandName}"
        End If

    End Function

    Public Function MMCommandGetCaption(s_CommandName As String, ByRef s_Caption As String) As Boolean

        Dim m_Command As Command

        s_Caption = String.Empty
        MMCommandGetCaption = False
        ' Passes False, so a lookup never creates a command.
        m_Command = Commons.o__CommandCache.GetCommand(s_CommandName, False)
        If m_Command Is Nothing = False Then
            s_Caption = m_Command.Caption
            ' Removes "&" accelerator markers and keeps only the first line, so a two-line caption
            ' yields its first line.
            s_Caption = s_Caption.Replace("&", "")
            If s_Caption.Contains(vbLf) Then s_Caption = s_Caption.Substring(0, s_Caption.IndexOf(vbLf))
            MMCommandGetCaption = True
            m_Command = Nothing
        End If

    End Function

#End Region

#Region "--- Ribbon -----------------------------------------------------------------------------------------------------"

    Friend Function MMGetTabByURI(s_URI$) As Mindjet.MindManager.Interop.ribbonTab

        ' Lookup is delegated to the ribbon's own URI search.
        Return ConnectFunctions.m__MindManager.Ribbon.Tabs.FindRibbonTabByUri(s_URI)

    End Function

    Friend Function MMGetTabByCaption(s_Caption$) As Mindjet.MindManager.Interop.ribbonTab

        MMGetTabByCaption = Nothing
        ' Both sides are trimmed and lower-cased, so the match ignores case and padding; the first
        ' matching tab wins.
        s_Caption = s_Caption.Trim.ToLower
        For Each m_Tab As Mindjet.MindManager.Interop.ribbonTab In ConnectFunctions.m__MindManager.Ribbon.Tabs
            If String.Compare(m_Tab.DisplayName.Trim.ToLower, s_Caption) = 0 Then
                MMGetTabByCaption = m_Tab
                Exit For
            End If
        Next

    End Function

    Friend Function MMGetGroupByURI(m_Tab As Mindjet.MindManager.Interop.ribbonTab, s_URI As String) As Mindjet.MindManager.Interop.RibbonGroup

        MMGetGroupByURI = Nothing
        If m_Tab Is Nothing = False Then
            ' A Nothing tab gives Nothing instead of throwing.
            MMGetGroupByURI = m_Tab.Groups.FindRibbonGroupByUri(s_URI)
        End If

    End Function

    Friend Function MMGetGroupByCaption(m_Tab As Mindjet.MindManager.Interop.ribbonTab, s_Caption As String) As Mindjet.MindManager.Interop.RibbonGroup

        MMGetGroupByCaption = Nothing
        If m_Tab Is Nothing = False Then
            ' Same trimmed, case-insensitive, first-match rule as MMGetTabByCaption, applied to
            ' the tab's groups.
            s_Caption = s_Caption.Trim.ToLower
            For Each m_Group As Mindjet.MindManager.Interop.RibbonGroup In m_Tab.Groups
                If String.Compare(m_Group.DisplayName.Trim.ToLower, s_Caption) = 0 Then
                    MMGetGroupByCaption = m_Group
                    Exit For
                End If
            Next
        End If

    End Function

#End Region

#Region "=== Schema functions ============================================================================================="

    Public Sub ArgsDeserialise(i_ReadSchema As Integer, s_Args As String, ByRef s_ArgArray() As String)

        ' Schemas 1 and 2 are used as given. Any other value guesses from the text: any "|"
        ' selects schema 1, so schema-2 text that contains a pipe would be split on pipes.
        Select Case i_ReadSchema
            Case 1
                ArgsDeserialiseSchema1(s_Args, s_ArgArray)
            Case 2
                ArgsDeserialiseSchema2(s_Args, s_ArgArray)
            Case Else
                If s_Args.Contains("|") Then
                    ArgsDeserialiseSchema1(s_Args, s_ArgArray)
                Else
                    ArgsDeserialiseSchema2(s_Args, s_ArgArray)
                End If
        End Select

    End Sub

    Public Sub ArgsDeserialiseSchema1(s_Args$, ByRef s_ArgArray As String())

        ' VB Split returns one empty element for empty input, so "" gives a one-element array.
        s_ArgArray = Split(s_Args, "|")

    End Sub

    ''' <summary>
    ''' Parses schema-2 argument text one character at a time. i_State holds the parser state, and
    ''' setting b_Replay replays the current character in the new state. Example: macro a, "b c",
    ''' d gives {"macro", "a", "b c", "d"}.
    ''' </summary>
    Public Sub ArgsDeserialiseSchema2(s_Args$, ByRef s_ArgArray As String())

        Dim s_Char$
        Dim b_LastChar As Boolean
        Dim i_ArgIdx As Integer = Nothing
        Dim i_State As Integer = Nothing
        Dim b_Replay As Boolean

        i_ArgIdx = 0
        i_State = 0
        Try

            ' Starts from an empty array, so empty or all-space input returns no arguments.
            ReDim s_ArgArray(-1)

            For i_C = 0 To s_Args.Length - 1
                s_Char = s_Args.Substring(i_C, 1)
                b_LastChar = (i_C = s_Args.Length - 1)
                b_Replay = True
                ' A state may set b_Replay to process the same character again in its new state,
                ' so one character can pass through two states.
                Do While b_Replay = True
                    b_Replay = False
                    ' 0=Seek argument start, 1=Extend argument, 2=Argument end, 3=Extend compound, 4=Compound end, 5=Seek comma after compound, 6=Extend unquoted argument
                    Select Case i_State

                        Case 0
                            ' Seeking argument start. Skip any leading spaces.

                            If s_Char <> " " Then
                                ' Plain ReDim is only reached from the initial state, when the
                                ' array is still empty and i_ArgIdx is 0.
                                ReDim s_ArgArray(i_ArgIdx)

                                s_ArgArray(i_ArgIdx) = s_Char

                                i_State = 1
                            End If

                        ' The first argument ends only at a space, so commas inside it are kept:
                        ' "macro,a" is one argument.
                        Case 1
                            ' Extending argument. Trailing spaces are stripped when the char buffer is trimmed.

                            If s_Char = " " Then
                                i_ArgIdx += 1
                                i_State = 2
                            Else
                                s_ArgArray(i_ArgIdx) &= s_Char
                            End If

                        Case 2
                            ' End of argument. Look for compound argument.

                            If s_Char = """" Then

                                ' Each new argument grows the array by one slot with ReDim
                                ' Preserve, keeping the earlier arguments.
                                ReDim Preserve s_ArgArray(i_ArgIdx)

                                s_ArgArray(i_ArgIdx) = String.Empty

                                i_State = 3

                            ElseIf s_Char = "," Then

                                ' A comma found while seeking an argument records an empty
                                ' argument, so "m ,,x" gives "m", "", "" and "x".
                                ReDim Preserve s_ArgArray(i_ArgIdx)

                                s_ArgArray(i_ArgIdx) = String.Empty

                                i_ArgIdx += 1

                            ElseIf s_Char <> " " Then

                                ReDim Preserve s_ArgArray(i_ArgIdx)

                                s_ArgArray(i_ArgIdx) = String.Empty

                                ' The first unquoted character is replayed in state 6 so that it
                                ' becomes part of the new argument.
                                i_State = 6

                                b_Replay = True
                            End If

                        Case 3
                            ' Extending compound argument. Trim quotes and escapes on endcap.

                            If s_Char = """" Then

                                i_State = 4

                            Else

                                s_ArgArray(i_ArgIdx) &= s_Char

                            End If

                        ' Reached after a quote inside a quoted argument: a second quote adds a
                        ' literal quote, so "a""b" gives a"b; any other character closes the
                        ' argument.
                        Case 4
                            ' Seeking close of quoted (compound) argument.

                            If s_Char <> """" Then
                                ' Returning from quoted (compound) argument.

                                i_ArgIdx += 1

                                i_State = 5

                                b_Replay = True

                            Else

                                s_ArgArray(i_ArgIdx) &= s_Char

                                i_State = 3

                            End If

                        ' Everything up to the next comma is ignored, so text between a closing
                        ' quote and the comma is dropped: "a"x, b gives "a" and "b".
                        Case 5
                            'Trailing comma means there's an empty argument to follow

                            If s_Char = "," Then

                                i_State = 2

                            End If

                        Case 6
                            ' An unquoted argument runs to the next comma or the end of the input
                            ' and is trimmed at either point. A trailing comma at the very end
                            ' adds no empty argument.
                            If s_Char = "," Then

                                s_ArgArray(i_ArgIdx) = s_ArgArray(i_ArgIdx).Trim

                                i_ArgIdx += 1

                                i_State = 2

                            Else

                                s_ArgArray(i_ArgIdx) &= s_Char
                                If b_LastChar Then
                                    s_ArgArray(i_ArgIdx) = s_ArgArray(i_ArgIdx).Trim
                                    i_ArgIdx += 1
                                End If

                            End If

                    End Select
                Loop
            Next

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error)

        End Try

    End Sub

    Public Function ArgsSerialise(i_WriteSchema As Integer, ByRef s_ArgArray() As String) As String

        ' Only 1 selects the pipe form; every other value writes schema 2.
        Select Case i_WriteSchema
            Case 1
                Return ArgsSerialiseSchema1(s_ArgArray)
            Case Else
                Return ArgsSerialiseSchema2(s_ArgArray)
        End Select

    End Function

    Public Function ArgsSerialiseSchema1(ByRef s_ArgArray() As String) As String

        ' No escaping is done, so an element that itself contains "|" splits into more elements
        ' when read back.
        Return Join(s_ArgArray, "|")

    End Function

    Public Function ArgsSerialiseSchema2(ByRef s_ArgArray() As String) As String

        'Schema 1 used a pipe character (|) to separate incoming parameters. Although these aren't very likely,
        'they are at the moment illegal characters in a filename. To make this printable to the user, a form
        'of quoting (borrowed from CSV) is employed. The parsing code accepts pipes both as separators and as
        'elements themselves. Harmless. As it turns out, the characters which need be checked are the 
        'Separator character, which is a comma (,).
        'The parser works by character and state. There are three states - seek arg start, extend arg, seek comma end.
        'When an argument is given the name of a named Token, it must be kept within quotes. This ensures that tokens
        'in arguments are not inadvertently resolved on entry. 
        'When a quote is detected while in seek arg start, that tells the processor to look for a compound argument.
        'Within a compound argument, the first quote must be escaped by preceding it with a further quote (""). This
        'arrangement keeps quotes within strings. This method of course precludes (at least) a single quote as a 
        'last-character of a string - a correct use case.
        'A compound argument is completed with a trailing quote followed by a comma optionally followed by space. A
        'double-quote (""), with or without surrounding spaces, is seen as a legal empty argument, and not as an
        'escaped quote character.

        ArgsSerialiseSchema2 = String.Empty

        If s_ArgArray.Length >= 1 Then
            ' The first element is written trimmed and never quoted. Later elements follow a
            ' space, with a comma from the third onward, so {"run","a b","x"} gives run "a b", x.
            ' An empty element writes only its separator: {"m","","x"} gives "m , x", which
            ' ArgsDeserialiseSchema2 reads back as "m", "" and "x".
            ArgsSerialiseSchema2 = s_ArgArray(0).Trim
            For i_A = 1 To s_ArgArray.Length - 1
                'Only check parameters 1 and above - harmless prefix to single-trigger event macro
                If i_A > 1 Then
                    ArgsSerialiseSchema2 &= ","
                End If
                ArgsSerialiseSchema2 &= " "
                If s_ArgArray(i_A).Length > 0 Then
                    ' Elements containing a space, a quote or a brace token are quoted, with inner
                    ' quotes doubled, so a"b becomes "a""b" and {x} becomes "{x}".
                    If (s_ArgArray(i_A).Contains(" ")) Or (s_ArgArray(i_A).Contains("""")) Or (StringContainsToken(s_ArgArray(i_A))) Then
                        ArgsSerialiseSchema2 &= $"""{s_ArgArray(i_A).Replace("""", """""")}"""
                    Else
                        ArgsSerialiseSchema2 &= $"{s_ArgArray(i_A)}"
                    End If
                End If
            Next
        End If

    End Function

#End Region

End Module
