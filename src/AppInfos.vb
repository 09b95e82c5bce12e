' Builds and caches the list of apps found on disk. Index 0 always holds the base app entry,
' followed by one entry for each viable subfolder of the working apps folder. The apps folder is
' worked out lazily: first the user setting, then a token resolved through the base app, and last
' a default under the MindManager local directory. For the shared instance it is saved back to the
' settings. Items fills the collection on first access, building the disabled-app list before the
' scan and validating and saving it afterwards. Reload clears the cached state so that the next
' access rebuilds it, and the lookup and count members all walk Items in this order.
Option Explicit On
Option Strict On

Imports Mindjet.MindManager
Imports Mindjet.MindManager.Interop

Friend Class AppInfos : Implements IDisposable
    ''' <summary>
    ''' Decides whether AssertAppsFolder may create the folder when it does not exist.
    ''' </summary>
    Private b__CanAssertAppsFolder As Boolean = False
    ''' <summary>
    ''' An empty value means the folder has not been worked out yet, and the AppsFolder getter fills
    ''' it on demand.
    ''' </summary>
    Private s__AppsFolder As String = String.Empty
    ''' <summary>
    ''' An empty value means the working folder follows AppsFolder.
    ''' </summary>
    Private s__WorkingAppsfolder As String = String.Empty
    Private o__BaseAppInfo As AppInfo = Nothing
    ''' <summary>
    ''' Nothing means the folder has not been scanned yet, and the next read of Items rescans it.
    ''' </summary>
    Private o__Items As List(Of AppInfo)
    ''' <summary>
    ''' UseDefault marks these two flags as not yet computed. Reload sets them back to UseDefault.
    ''' </summary>
    Private b__HasReadWriteApps As TriState = TriState.UseDefault
    Private b__HasReadOnlyApps As TriState = TriState.UseDefault
    Private o__DisabledApps As DisabledApps = Nothing
    Private i__IndentOffset As Integer = 0
    Private b_DisposedValue As Boolean

    ''' <summary>
    ''' Reload runs with its defaults, so the folder, the list and the flags are all worked out
    ''' lazily on first use.
    ''' </summary>
    Friend Sub New()
        Reload()
    End Sub
    ''' <summary>
    ''' Combines the MindManager local directory with the apps resource string.
    ''' </summary>
    Friend Function DefaultAppsFolder() As String
        Return IO.Path.Combine(ConnectFunctions.m__MindManager.Path(MmDirectory.mmDirectoryLocal), My.Resources.AppStudio.T_Apps)
    End Function
    ''' <summary>
    ''' Only a folder reached through the fallback path (with the user setting empty) is marked as
    ''' one that AssertAppsFolder may create. A folder stored in the settings is never created
    ''' automatically.
    ''' </summary>
    Friend ReadOnly Property AppsFolder() As String
        Get
            If String.IsNullOrEmpty(s__AppsFolder) Then
                ' Here, necessary to test if an empty AppsFolder is stored in the settings.
                Dim s_AppsFolder As String = My.Settings.UserAppsFolder
                Dim b_DefaultAppsFolder As Boolean = False
                If String.IsNullOrEmpty(s_AppsFolder) Then
                    ' Needed to initialise the settings with a value.
                    b_DefaultAppsFolder = True
                    s_AppsFolder = StringWrapToken("AppsMenu_AppsFolder", False)
                    ' Before the base app is loaded (session log sign-on) the token is left unresolved.
                    If o__BaseApp IsNot Nothing Then o__BaseApp.TextTokens.StringResolve(s_AppsFolder, True, False)
                    ' A result that is empty or still contains an unresolved token is replaced by
                    ' DefaultAppsFolder.
                    If String.IsNullOrEmpty(s_AppsFolder) OrElse StringContainsToken(s_AppsFolder) Then
                        s_AppsFolder = DefaultAppsFolder()
                    End If
                End If
                SetAppsFolder(s_AppsFolder, b_DefaultAppsFolder)
            End If
            Return s__AppsFolder
        End Get
    End Property
    ''' <summary>
    ''' Always stores the folder and the creation permission. Only for the o__CommonAppInfos
    ''' instance does it also write the user setting and publish the folder as the "my.apps" text
    ''' token of the base app.
    ''' </summary>
    Friend Sub SetAppsFolder(ByVal s_AppsFolder As String, ByVal b_CanAssertAppsFolder As Boolean)
        s__AppsFolder = s_AppsFolder
        Me.CanAssertAppsFolder = b_CanAssertAppsFolder
        If Me Is o__CommonAppInfos Then
            My.Settings.UserAppsFolder = AppsFolder
            My.Settings.Save()
            If Not o__BaseApp Is Nothing Then
                o__BaseApp.TextTokens.TokenSet("my.apps", StringDeassertFolderPath(AppsFolder))
            End If
        End If
    End Sub
    Friend Property CanAssertAppsFolder() As Boolean
        Get
            Return Me.b__CanAssertAppsFolder
        End Get
        Set(Value As Boolean)
            Me.b__CanAssertAppsFolder = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns True if the folder already exists, or if it could be created because
    ''' CanAssertAppsFolder allows it. Any exception is reported through ErrorFormShow and turned
    ''' into False.
    ''' </summary>
    Friend Function AssertAppsFolder() As Boolean
        Try
            AssertAppsFolder = False
            If IO.Directory.Exists(AppsFolder) Then
                AssertAppsFolder = True
            ElseIf Me.CanAssertAppsFolder Then
                IO.Directory.CreateDirectory(AppsFolder)
                AssertAppsFolder = True
            End If
        Catch ex As Exception
            ErrorFormShow(Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            AssertAppsFolder = False
        End Try
    End Function
    ''' <summary>
    ''' Resets every cached value so that the next read of Items rescans the disk. With the default
    ''' empty folder argument, AppsFolder works the location out again from the settings.
    ''' </summary>
    Friend Sub Reload(Optional ByVal s_AppsFolder As String = "", _
        Optional ByVal b_CanAssertAppsFolder As Boolean = False)
        If Not o__Items Is Nothing Then
            o__Items.Clear()
            o__Items = Nothing
        End If
        Me.DisabledApps = Nothing
        s__AppsFolder = s_AppsFolder
        Me.b__CanAssertAppsFolder = b_CanAssertAppsFolder
        ' Clearing this makes the working folder follow AppsFolder again on its next read.
        Me.WorkingAppsFolder = String.Empty
        o__BaseAppInfo = Nothing
        Me.b__HasReadOnlyApps = TriState.UseDefault
        Me.b__HasReadWriteApps = TriState.UseDefault
    End Sub

    ''' <summary>
    ''' Takes the value of AppsFolder on its first read after a reset, then keeps that value until
    ''' it is set again.
    ''' </summary>
    Private Property WorkingAppsFolder() As String
        Get
            If String.IsNullOrEmpty(s__WorkingAppsfolder) Then
                s__WorkingAppsfolder = AppsFolder
            End If
            Return s__WorkingAppsfolder
        End Get
        Set(Value As String)
            s__WorkingAppsfolder = Value
        End Set
    End Property
    ''' <summary>
    ''' Built on demand at level 0 with no parent, using the folder from FolderBaseApp.
    ''' </summary>
    Friend ReadOnly Property BaseAppInfo() As AppInfo
        Get
            If o__BaseAppInfo Is Nothing Then
                o__BaseAppInfo = New AppInfo(Me, FolderBaseApp(TriState.UseDefault), 0, Nothing, True)
            End If
            Return o__BaseAppInfo
        End Get
    End Property
    Friend ReadOnly Property HasBaseAppInfo() As Boolean
        Get
            HasBaseAppInfo = (BaseAppInfo() IsNot Nothing)
        End Get
    End Property
    ''' <summary>
    ''' The disabled list is always replaced with a new one built from the working folder before the
    ''' scan. After the scan it is validated and saved, even when the folder is missing and the list
    ''' holds only the base entry.
    ''' </summary>
    Friend ReadOnly Property Items() As List(Of AppInfo)
        Get
            If o__Items Is Nothing Then
                o__Items = New List(Of AppInfo)
                ' *** Add the reserved APPBASE entry.
                o__Items.Add(BaseAppInfo)
                ' *** The DisabledApps object is first and foremost a list of all apps.
                ' *** We need that list first - though it is ultimately a list of apps to disable.
                DisabledApps = New DisabledApps(Me, WorkingAppsFolder)
                If IO.Directory.Exists(WorkingAppsFolder) Then
                    ' An empty caption makes GetItem treat the working folder as a container that
                    ' belongs to the base entry. Each subfolder then becomes a level-2 candidate
                    ' whose parent is the base entry.
                    GetItem("", WorkingAppsFolder, 1, BaseAppInfo)
                End If
                ' After all apps are collected, reconcile the disabled list.
                DisabledApps.Validate()
                DisabledApps.Save()
            End If
            Return o__Items
        End Get
    End Property

    ' Checks whether or not a Read or non-read-only App folder is available.
    ' Can use includebaseapp to exclude the base App folder from the check.
    Default Friend ReadOnly Property HasReadWriteApps(ByVal b_IncludeBaseApp As Boolean) As Boolean
        Get
            ' Computed once and then cached until Reload. Because the base entry is always at
            ' index 0, a first call with b_IncludeBaseApp True returns True straight away. The
            ' b_IncludeBaseApp of that first call also fixes the cached answer for later calls.
            If Me.b__HasReadWriteApps = TriState.UseDefault Then
                Me.b__HasReadWriteApps = TriState.False
                For Each o_Appinfo In Me.Items
                    If o_Appinfo.IsBaseApp Then
                        If Not b_IncludeBaseApp Then Continue For
                        Me.b__HasReadWriteApps = TriState.True
                        Exit For
                    Else
                        If o_Appinfo.IsFolderReadWrite(False) Then
                            Me.b__HasReadWriteApps = TriState.True
                            Exit For
                        End If
                    End If
                Next
            End If
            Return TriStateToBoolean(Me.b__HasReadWriteApps)
        End Get
    End Property
    Friend ReadOnly Property HasReadOnlyApps() As Boolean
        Get
            ' The base entry is skipped. The first non-base app whose folder is not read/write
            ' sets the cached result to True.
            If Me.b__HasReadOnlyApps = TriState.UseDefault Then
                Me.b__HasReadOnlyApps = TriState.False
                For Each o_Appinfo In Me.Items
                    If Not o_Appinfo.IsBaseApp Then
                        If Not o_Appinfo.IsFolderReadWrite(False) Then
                            Me.b__HasReadOnlyApps = TriState.True
                            Exit For
                        End If
                    End If
                Next
            End If
            Return TriStateToBoolean(Me.b__HasReadOnlyApps)
        End Get
    End Property
    ''' <summary>
    ''' Counts entries that pass both filters. The base entry is governed only by b_IncludeBaseApp,
    ''' while the other apps go through the read/write filter. The config-map filter applies to
    ''' every entry, the base one included. For example, with include True, read/write UseDefault
    ''' and config map True, a base entry without a config map is not counted.
    ''' </summary>
    Friend Function ItemCount(ByVal b_IncludeBaseApp As Boolean, _
        ByVal b_GetReadWriteApps As TriState, _
        ByVal b_HasConfigMap As TriState) As Integer
        ItemCount = 0
        For Each o_Appinfo In Me.Items
            Dim b_HasItem As Boolean = False
            Dim o_Id As AppInfo = o_Appinfo
            If o_Id.IsBaseApp Then
                If b_IncludeBaseApp Then b_HasItem = True
            Else
                Select Case b_GetReadWriteApps
                    Case TriState.True
                        If o_Id.IsFolderReadWrite(False) Then b_HasItem = True
                    Case TriState.False
                        If Not o_Id.IsFolderReadWrite(False) Then b_HasItem = True
                    Case TriState.UseDefault
                        b_HasItem = True
                End Select
            End If
            ' b_HasConfigMap=true; looking for customised apps.
            ' b_HasConfigMap=false; looking for un-customised apps.
            ' b_HasConfigMap=usedefault; don't care.
            Select Case b_HasConfigMap
                Case TriState.True
                    If Not o_Id.HasConfigMap Then b_HasItem = False
                Case TriState.False
                    If o_Id.HasConfigMap Then b_HasItem = False
                Case TriState.UseDefault
                    ' Do nothing.
            End Select
            If b_HasItem Then
                ItemCount += 1
            End If
        Next
    End Function

    Friend ReadOnly Property ItemByCaption(ByVal s_Caption As String) As AppInfo
        Get
            ItemByCaption = Nothing
            ' The caption is trimmed and matched case-insensitively, and the first match in Items
            ' order is returned. A blank caption returns Nothing without a search.
            s_Caption = s_Caption.Trim
            If s_Caption.Length > 0 Then
                For Each o_Appinfo In Me.Items
                    If (String.Compare(o_Appinfo.Caption, s_Caption, True) = 0) Then
                        ItemByCaption = o_Appinfo
                        Exit For
                    End If
                Next
            End If
        End Get
    End Property
    Friend ReadOnly Property HasItemByCaption(ByVal s_Caption As String) As Boolean
        Get
            HasItemByCaption = (Me.ItemByCaption(s_Caption) IsNot Nothing)
        End Get
    End Property

    Friend ReadOnly Property GatewayApp() As AppInfo
        Get
            GatewayApp = Nothing
            ' Checks entries in Items order, so the base entry is tried first. The first app that
            ' is not disabled and has a gateway file wins.
            For Each o_Appinfo In Me.Items
                If Not o_Appinfo.IsDisabled(False) AndAlso _
                    o_Appinfo.HasGatewayFile(True) Then
                    GatewayApp = o_Appinfo
                    Exit For
                End If
            Next
        End Get
    End Property

    Friend ReadOnly Property ItemByFolder(ByVal s_Folder As String) As AppInfo
        Get
            ItemByFolder = Nothing
            ' Both sides go through FolderCleanName, so folders that differ only in how
            ' FolderCleanName normalizes them, or in letter case, still match.
            s_Folder = FolderCleanName(s_Folder)
            If s_Folder.Length > 0 Then
                For Each o_Appinfo In Me.Items
                    If (String.Compare(FolderCleanName(o_Appinfo.Folder), s_Folder, True) = 0) Then
                        ItemByFolder = o_Appinfo
                        Exit For
                    End If
                Next
            End If
        End Get
    End Property
    Friend ReadOnly Property HasItemByFolder(ByVal s_Folder As String) As Boolean
        Get
            HasItemByFolder = (Me.ItemByFolder(s_Folder) IsNot Nothing)
        End Get
    End Property
    Friend ReadOnly Property ItemByDocument(ByVal m_Document As Interop.Document, ByVal b_DefaultToBase As Boolean) As AppInfo
        Get
            ItemByDocument = Nothing
            If b_DefaultToBase Then ItemByDocument = BaseAppInfo
            ' For a saved document, the result of the folder lookup replaces the base default even
            ' when it finds nothing. For example, with b_DefaultToBase True, a saved map in a
            ' folder that belongs to no app returns Nothing, while an unsaved map returns the base
            ' entry.
            If (Not m_Document Is Nothing) AndAlso (DocumentIsSaved(m_Document)) Then
                ItemByDocument = ItemByFolder(IO.Path.GetDirectoryName(m_Document.FullName))
            End If
        End Get
    End Property
    Friend ReadOnly Property HasItemByDocument(ByVal m_Document As Interop.Document) As Boolean
        Get
            HasItemByDocument = (Me.ItemByDocument(m_Document, False) IsNot Nothing)
        End Get
    End Property

    ''' <summary>
    ''' An empty caption marks a container, which reuses the parent entry and scans its subfolders.
    ''' A non-empty caption adds one AppInfo if FolderIsViable accepts the folder, and does not
    ''' recurse. As called from Items, this scans one folder level. Each call catches and reports
    ''' its own errors, so a failing subfolder does not stop its sibling folders.
    ''' </summary>
    Private Sub GetItem(ByVal s_AppCaption As String, _
        ByVal s_AppFolder As String, _
        Optional ByVal i_Level As Integer = 0, _
        Optional ByVal o_ParentAppInfo As AppInfo = Nothing)
        Dim b_IsContainer As Boolean = False
        Dim o_AppDir As IO.DirectoryInfo
        Dim o_Appinfo As AppInfo = Nothing
        Try
            If IO.Directory.Exists(s_AppFolder) Then
                If String.IsNullOrEmpty(s_AppCaption) Then
                    o_Appinfo = o_ParentAppInfo
                    b_IsContainer = True
                Else
                    o_AppDir = New IO.DirectoryInfo(s_AppFolder)
                    If FolderIsViable(o_AppDir, "") Then
                        o_Appinfo = New AppInfo(Me, s_AppFolder, i_Level, o_ParentAppInfo, False)
                        ' o__Items is already set at this point, so Items returns the list that is
                        ' being built instead of starting a new scan.
                        Items.Add(o_Appinfo)
                        b_IsContainer = False
                    End If
                End If
                ' *** Only look for subapps in the base app folder, and skip folders
                ' whose names are not valid app names, such as .git.
                ' *** Bypasses the folders of items that are not apps.
                If b_IsContainer Then
                    Dim s_Folder As String
                    For Each s_Folder In IO.Directory.EnumerateDirectories(s_AppFolder)
                        ' Subfolder names that fail StringIsValidAppName are skipped before any
                        ' AppInfo is created.
                        If StringIsValidAppName(s_Folder) Then
                            o_AppDir = New IO.DirectoryInfo(s_Folder)
                            GetItem(o_AppDir.Name, o_AppDir.FullName, i_Level + 1, o_Appinfo)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ErrorFormShow(Reflection.MethodBase.GetCurrentMethod.Name, _
                String.Format("Parent ""{0}""", s_AppFolder), _
                ex, InfoForm.EnumInfoFormType.ift_Error, True)
        Finally
            o_AppDir = Nothing
            o_Appinfo = Nothing
        End Try
    End Sub
    Friend Property DisabledApps() As DisabledApps
        Get
            ' Created on demand from the working folder. Reload sets it back to Nothing, so a new
            ' instance follows a change of folder.
            If Me.o__DisabledApps Is Nothing Then
                Me.o__DisabledApps = New DisabledApps(Me, WorkingAppsFolder)
            End If
            Return Me.o__DisabledApps
        End Get
        Set(Value As DisabledApps)
            Me.o__DisabledApps = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns an empty list when no app has the given caption.
    ''' </summary>
    Friend Function GetChildApps(ByVal s_Caption As String, ByVal b_HasConfigFile As Boolean) As List(Of AppInfo)
        GetChildApps = New List(Of AppInfo)
        Dim o_Parent As AppInfo
        o_Parent = Me.ItemByCaption(s_Caption)
        If Not o_Parent Is Nothing Then
            GetChildApps = GetChildApps(o_Parent, b_HasConfigFile)
            o_Parent = Nothing
        End If
    End Function
    Friend Function GetChildApps(ByVal o_AppInfo As AppInfo, ByVal b_HasConfigFile As Boolean) As List(Of AppInfo)
        ' Returns a list of child apps.
        ' Setting b_HasConfigFile to false returns all child apps.
        ' Setting b_HasConfigFile to true returns modified and custom apps (apps with a configuration)
        GetChildApps = New List(Of AppInfo)
        If o_AppInfo IsNot Nothing Then
            For Each o_Child In Me.Items
                ' Parents are compared by object reference, so only entries created with this
                ' exact AppInfo as their parent count. With b_HasConfigFile False, the config-file
                ' test is skipped.
                If Not o_Child.ParentAppInfo Is Nothing AndAlso o_Child.ParentAppInfo Is o_AppInfo AndAlso _
                    ((Not b_HasConfigFile) Or (o_Child.HasConfigFile)) Then
                    GetChildApps.Add(o_Child)
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Tries the base name first, then "name (2)", "name (3)" and so on up to 999. For example, if
    ''' "Sales" and "Sales (2)" are already used, the result is "Sales (3)".
    ''' </summary>
    Friend Function GetNewAppName(ByVal s_BaseName As String) As String
        Dim i_Index As Integer
        i_Index = 1
        GetNewAppName = s_BaseName
        Do While i_Index <= 999
            If i_Index > 1 Then
                GetNewAppName = String.Format("{0} ({1})", s_BaseName, i_Index.ToString)
            End If
            If Not Me.HasItemByCaption(GetNewAppName) Then
                Exit Do
            End If
            i_Index += 1
        Loop
    End Function
    Friend Property IndentOffset() As Integer
        Get
            Return Me.i__IndentOffset
        End Get
        Set(Value As Integer)
            Me.i__IndentOffset = Value
        End Set
    End Property
    Friend Function Dump() As String
        ' Reading Items here can start a disk scan if the list has not been built yet.
        Dump = String.Format("{0} {1}(s) found on disk", Me.Items.Count.ToString, ConfigElementTypeToString(EnumConfigElementType.cet_Application))
        For Each o_Appinfo In Me.Items
            Dump &= vbCrLf & o_Appinfo.Dump
        Next
        Dump &= vbCrLf & String.Format("Disabled {1} list:{0}{2}", vbCrLf, ConfigElementTypeToString(EnumConfigElementType.cet_Application), SpecialisedListToString(Me.DisabledApps.AppList, "  "))
    End Function
    ' IDisposable
    Protected Overridable Sub Dispose(ByVal b_Disposing As Boolean)
        If Not Me.b_DisposedValue Then
            If b_Disposing Then
                ' Items(0) is the base app, so it is disposed in this loop. Without a list, a base
                ' entry built on demand is disposed on its own. The disabled list is cleared only
                ' when a list was built.
                If Not o__Items Is Nothing Then
                    For i_Index As Integer = 0 To o__Items.Count - 1
                        o__Items(i_Index).Dispose()
                        o__Items(i_Index) = Nothing
                    Next
                    o__Items.Clear()
                    o__Items = Nothing
                    ' *** Explicitly clear the reference to the singleton object.
                    Me.o__BaseAppInfo = Nothing
                    Me.o__DisabledApps = Nothing
                ElseIf Not Me.o__BaseAppInfo Is Nothing Then
                    Me.o__BaseAppInfo.Dispose()
                    Me.o__BaseAppInfo = Nothing
                End If
            End If
        End If
        ' The flag is set on every path, so any later call does nothing.
        Me.b_DisposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
