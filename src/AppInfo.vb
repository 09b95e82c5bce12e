Option Explicit On
Option Strict On
Option Infer Off

Imports System.IO

''' <summary>
''' One folder of the menu tree. Derived values are computed on first use and cached; a TriState
''' of UseDefault marks a value not yet checked.
''' </summary>
Friend Class AppInfo
    Implements IDisposable

    Private o__AppInfos As AppInfos = Nothing         ' Reference to the parent AppInfos object.
    Private b__IsBaseApp As Boolean = False
    Private b__HasGatewayFile As TriState = TriState.UseDefault
    Private b__HasDisableGatewayFile As TriState = TriState.UseDefault
    Private s__Caption As String = String.Empty
    Private s__FLA As String = Utilities.s__EmptyFLA
    Private s__Folder As String = String.Empty
    Private s__ConfigMap As String = String.Empty
    Private s__InstallerMap As String = String.Empty
    Private b__HasConfigMap As TriState = TriState.UseDefault
    Private s__ConfigFile As String = String.Empty
    Private b__HasConfigFile As TriState = TriState.UseDefault
    Private b__HasInstallerMap As TriState = TriState.UseDefault
    Private b__IsFolderReadWrite As TriState = TriState.UseDefault

    Private o__ParentAppInfo As AppInfo = Nothing
    Private b__IsDisabled As Boolean = False
    Private i__Level As Integer = 0
    Private o__App As App = Nothing

    Friend Sub New(ByVal o_AppInfos As AppInfos, ByVal s_Folder As String, i_Level As Integer, ByVal o_ParentAppInfo As AppInfo, b_IsBaseApp As Boolean)
        MyBase.New()

        Me.o__AppInfos = o_AppInfos
        ' Goes through the Folder setter, so the caches it clears start out empty.
        Me.Folder = s_Folder
        Me.i__Level = i_Level
        Me.o__ParentAppInfo = o_ParentAppInfo
        Me.b__IsBaseApp = b_IsBaseApp
    End Sub


    Friend ReadOnly Property AppInfos As AppInfos
        Get
            Return Me.o__AppInfos
        End Get
    End Property


    Friend ReadOnly Property IsBaseApp As Boolean
        Get
            Return Me.b__IsBaseApp
        End Get
    End Property


    Friend Function HasGatewayFile(ByVal b_Enable As Boolean) As Boolean
        ' Returns whether the app folder has a gateway file that enables or disables the application.
        Dim s_GatewayFilePathname As String = String.Empty
        Dim b_HasGatewayFile As TriState = If(b_Enable, Me.b__HasGatewayFile, Me.b__HasDisableGatewayFile)

        ' The enable and the disable lookup each keep their own cached result, decided by
        ' the first call for that value of b_Enable.
        If b_HasGatewayFile = TriState.UseDefault Then
            s_GatewayFilePathname = String.Empty
            b_HasGatewayFile = TriState.False

            ' Or evaluates both lookups, so the .txt lookup runs even when the .mmbas file was
            ' found.
            If b_Enable Then
                ' Caller is looking for the enable gateway file.
                If AppsMenuFunctions.GetGatewayFile(Me.Folder, "AppsMenu_Enable.mmbas", s_GatewayFilePathname) Or AppsMenuFunctions.GetGatewayFile(Me.Folder, "AppsMenu_Enable.txt", s_GatewayFilePathname) Then b_HasGatewayFile = TriState.True
                Me.b__HasGatewayFile = b_HasGatewayFile
            Else
                ' Caller is looking for the disable gateway file.
                If AppsMenuFunctions.GetGatewayFile(Me.Folder, "AppsMenu_Disable.mmbas", s_GatewayFilePathname) Or AppsMenuFunctions.GetGatewayFile(Me.Folder, "AppsMenu_Disable.txt", s_GatewayFilePathname) Then b_HasGatewayFile = TriState.True
                Me.b__HasDisableGatewayFile = b_HasGatewayFile
            End If
        End If

        Return Utilities.TriStateToBoolean(b_HasGatewayFile)
    End Function


    Friend Property Caption As String
        Get
            ' An empty Caption is taken from the last folder segment and cached, so it
            ' survives until Folder or Caption is set again.
            If String.IsNullOrEmpty(Me.s__Caption) AndAlso (Not String.IsNullOrEmpty(Me.s__Folder)) Then
                ' Retrieve the Caption from the Folder, if it's not yet set.
                With New DirectoryInfo(Me.Folder)
                    Me.s__Caption = .Name
                End With
            End If

            Return Me.s__Caption
        End Get
        Set(ByVal s_Caption As String)
            Me.s__Caption = s_Caption
        End Set
    End Property


    Friend Property FLA As String
        ' FLA = Latin abbreviated Functional Language of Application, for example "Deu".
        Get
            Return Me.s__FLA
        End Get
        Set(s_FLA As String)
            Me.s__FLA = Utilities.StringCleanFLA(s_FLA)
        End Set
    End Property


    Friend Property Folder As String
        Get
            Return Me.s__Folder
        End Get
        Set(s_Folder As String)
            ' Clears caption, config file, ConfigMap, InstallerMap, the read-write check and
            ' the HasConfigMap, HasConfigFile, HasInstallerMap and gateway file flags.
            Me.s__Folder = s_Folder
            Me.s__Caption = String.Empty
            Me.s__ConfigFile = String.Empty
            Me.s__ConfigMap = String.Empty
            Me.s__InstallerMap = String.Empty
            Me.b__HasConfigMap = TriState.UseDefault
            Me.b__HasConfigFile = TriState.UseDefault
            Me.b__HasInstallerMap = TriState.UseDefault
            Me.b__HasGatewayFile = TriState.UseDefault
            Me.b__HasDisableGatewayFile = TriState.UseDefault
            Me.b__IsFolderReadWrite = TriState.UseDefault
        End Set
    End Property


    Friend ReadOnly Property ConfigMap As String
        Get
            ' The name without the block prefix is preferred. The full name is used only if no
            ' such file exists. The result is cached either way, so files created later are
            ' not seen.
            If String.IsNullOrEmpty(Me.s__ConfigMap) Then
                ' Build up the object only for the first call of getting the property.
                Me.s__ConfigMap = System.IO.Path.Combine(Me.Folder, Utilities.StringRemoveBlockPrefix(Utilities.AppGetConfigMap(Me.Caption)))
                If Not System.IO.File.Exists(Me.s__ConfigMap) Then
                    Me.s__ConfigMap = System.IO.Path.Combine(Me.Folder, Utilities.AppGetConfigMap(Me.Caption))
                End If
            End If

            Return Me.s__ConfigMap
        End Get
    End Property


    Friend ReadOnly Property InstallerMap As String
        Get
            If String.IsNullOrEmpty(Me.s__InstallerMap) Then
                ' Build up the object only for the first call of getting the property.
                Me.s__InstallerMap = System.IO.Path.Combine(Me.Folder, Utilities.AppGetInstallerMap(Me.Caption))
            End If

            Return Me.s__InstallerMap
        End Get
    End Property


    Friend ReadOnly Property HasConfigMap As Boolean
        Get
            If Me.b__HasConfigMap = TriState.UseDefault Then
                ' File existance check only for the first call of getting the property.
                Me.b__HasConfigMap = TriState.False
                If System.IO.File.Exists(Me.ConfigMap) Then Me.b__HasConfigMap = TriState.True
            End If

            Return Utilities.TriStateToBoolean(Me.b__HasConfigMap)
        End Get
    End Property


    Friend Property ConfigFile As String
        Get
            If String.IsNullOrEmpty(Me.s__ConfigFile) Then
                ' Build up the object only for the first call of getting the property.
                Me.s__ConfigFile = System.IO.Path.Combine(Me.Folder, Utilities.StringRemoveBlockPrefix(Utilities.AppGetConfigFilename(Me.Caption, ".xml", "")))
            End If

            Return Me.s__ConfigFile
        End Get
        Set(s_ConfigFile As String)
            Me.Folder = System.IO.Path.GetDirectoryName(s_ConfigFile)
            Me.s__ConfigFile = s_ConfigFile
        End Set
    End Property


    Friend ReadOnly Property HasConfigFile As Boolean
        Get
            If Me.b__HasConfigFile = TriState.UseDefault Then
                ' File existance check only for the first call of getting the property.
                Me.b__HasConfigFile = TriState.False
                If System.IO.File.Exists(Me.ConfigFile) Then Me.b__HasConfigFile = TriState.True
            End If

            Return Utilities.TriStateToBoolean(Me.b__HasConfigFile)
        End Get
    End Property


    Friend ReadOnly Property HasInstallerMap As Boolean
        Get
            If Me.b__HasInstallerMap = TriState.UseDefault Then
                ' File existance check only for the first call of getting the property.
                Me.b__HasInstallerMap = TriState.False
                If System.IO.File.Exists(Me.InstallerMap) Then Me.b__HasInstallerMap = TriState.True
            End If

            Return Utilities.TriStateToBoolean(Me.b__HasInstallerMap)
        End Get
    End Property


    Friend Default ReadOnly Property IsFolderReadWrite(b_IncludeBaseApp As Boolean) As Boolean
        Get
            ' Checked once per Folder value. Setting Folder resets it.
            If Me.b__IsFolderReadWrite = TriState.UseDefault Then
                ' Set the value, only for the first call getting the value.
                Me.b__IsFolderReadWrite = Utilities.BooleanToTristate(InstallerUtilities.AppIsReadWrite(Me.Folder))
            End If

            ' Without b_IncludeBaseApp the base app always reports False, whatever its folder
            ' allows.
            If b_IncludeBaseApp Then
                Return Utilities.TriStateToBoolean(Me.b__IsFolderReadWrite)
            Else
                Return Me.IsBaseApp = False And Utilities.TriStateToBoolean(Me.b__IsFolderReadWrite)
            End If
        End Get
    End Property


    Friend ReadOnly Property ParentAppInfo As AppInfo
        Get
            ' Chaining to a parent folder supports apps with the same caption that are located in different folders.
            ' They appear deeper down in the Menu Tree than the parent app info.
            Return Me.o__ParentAppInfo
        End Get
    End Property


    Friend ReadOnly Property HasParentAppInfo As Boolean
        Get
            Return Me.o__ParentAppInfo IsNot Nothing
        End Get
    End Property


    ''' <summary>
    ''' The disabled state is matched by Caption, so AppInfos sharing a caption share it. A
    ''' disabled parent disables every descendant, checked recursively up the chain. The base
    ''' app is never disabled.
    ''' </summary>
    Friend Property IsDisabled(ByVal b_UseBuffer As Boolean) As Boolean
        Get
            Dim b_IsDisabled As Boolean = False

            If Not Me.IsBaseApp Then
                ' Check the parent before the current (child) AppInfo.
                If Me.HasParentAppInfo Then b_IsDisabled = Me.ParentAppInfo.IsDisabled(b_UseBuffer)
                If Not b_IsDisabled Then
                    ' With b_UseBuffer the in-memory flag is read, and the DisabledApps list
                    ' is not touched.
                    If b_UseBuffer Then
                        b_IsDisabled = Me.b__IsDisabled
                    Else
                        b_IsDisabled = Me.AppInfos.DisabledApps.ContainsApp(Me.Caption)
                    End If
                End If
            End If

            Return b_IsDisabled
        End Get
        Set(ByVal b_IsDisabled As Boolean)
            If Not Me.IsBaseApp Then
                ' Do not disable the base app!
                If b_UseBuffer Then
                    Me.b__IsDisabled = b_IsDisabled
                Else
                    ' Unbuffered changes are written at once. Save writes only if Update
                    ' actually changed the list.
                    Me.AppInfos.DisabledApps.Update(Me.Caption, b_IsDisabled)
                    Me.AppInfos.DisabledApps.Save()
                End If
            End If
        End Set
    End Property


    ''' <summary>
    ''' Level 0 is always read-only, level 1 never is, and deeper levels are read-only only
    ''' while the parent reports disabled.
    ''' </summary>
    Friend ReadOnly Property IsDisabledIsReadOnly(ByVal b_UseBuffer As Boolean) As Boolean
        Get
            If Me.Level = 0 Then
                ' App is the menu itself and is visible and not disabled.
                Return True
            ElseIf Me.Level = 1 Then
                ' This is the base app which can't be disabled. It's allways visible.
                Return False
            Else
                ' Check the parent app for enabled and visible status.
                ' In this case the current app is a child app.
                Dim b_IsDisabledIsReadOnly As Boolean = False

                If Me.HasParentAppInfo() Then
                    ' Check whether the parent App is disabled.
                    ' A disabled parent disables the current app and all children.
                    If Me.ParentAppInfo.IsDisabled(b_UseBuffer) Then b_IsDisabledIsReadOnly = True
                End If

                Return b_IsDisabledIsReadOnly
            End If
        End Get
    End Property


    Friend ReadOnly Property Level As Integer
        Get
            Return Me.i__Level
        End Get
    End Property


    Friend ReadOnly Property App As App
        Get
            ' A caption with no matching App leaves the field Nothing, so the lookup is
            ' repeated on every get.
            If Me.o__App Is Nothing Then
                ' Connect an App object to this AppInfo (caption and folder) connection,
                ' each time the property is get and when the App object doesn't exist.
                Me.o__App = Commons.o__BaseApp.Apps(Me.Caption)
            End If

            Return Me.o__App
        End Get
    End Property

    Friend ReadOnly Property HasApp As Boolean
        Get
            Return Me.App IsNot Nothing
        End Get
    End Property


    ''' <summary>
    ''' Entries from the current folder come first, then those of each parent up to the root. If
    ''' the extensions overlap, a file appears more than once. On an error the message is shown
    ''' and the entries collected so far are returned.
    ''' </summary>
    Friend Function GetFileList(ByVal s_Extensions() As String, ByVal b_IncludeInherited As Boolean) As System.Collections.Generic.List(Of String)
        ' Returns a file list of files in the app info folder that match any of the extensions defined in the s_Extensions array.
        ' The extensions are sent by the caller without a prefix ".", e.g. "mdb".
        ' Hidden and System Files are not added to the List.
        ' The files of the parent app folders are added too, if inherited files are included.
        Dim o_FileAttributes As FileAttributes

        Dim SL_Result As System.Collections.Generic.List(Of String) = New System.Collections.Generic.List(Of String)

        Try
            ' Add all files from the current Folder with the extensions.
            If Directory.Exists(Me.Folder) Then
                For Each s_Extension As String In s_Extensions
                    ' For an extension of exactly three characters, GetFiles also matches
                    ' longer extensions with that start, e.g. "*.mdb" also finds "a.mdbx".
                    For Each s_Filename As String In Directory.GetFiles(Me.Folder(), String.Format("*.{0}", s_Extension))
                        o_FileAttributes = File.GetAttributes(s_Filename)
                        ' A file is kept only if it has neither the Hidden nor the System
                        ' attribute.
                        If Not ((o_FileAttributes And FileAttributes.Hidden) = FileAttributes.Hidden) And Not ((o_FileAttributes And FileAttributes.System) = FileAttributes.System) Then SL_Result.Add(s_Filename)
                    Next
                Next
            End If

            If b_IncludeInherited AndAlso Me.HasParentAppInfo Then
                For Each s_Filename As String In Me.ParentAppInfo.GetFileList(s_Extensions, b_IncludeInherited)
                    SL_Result.Add(s_Filename)
                Next
            End If

        Catch exError As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod().Name, String.Format("Folder: {0}, Extensions: {1}", Me.Folder, String.Join(", ", s_Extensions)), exError, InfoForm.EnumInfoFormType.ift_Error, True)
        Finally
            o_FileAttributes = CType(0, FileAttributes)
        End Try

        Return SL_Result
    End Function


    ''' <summary>
    ''' s_Extension is appended as given, so it must carry its dot. Example: "Report" and
    ''' ".xml", with Report.xml present, gives "Report (2).xml". Numbers run from 2 to 999.
    ''' After the last try "(999)" is returned without a further check.
    ''' </summary>
    Friend Function GetNewFileName(ByVal s_BaseName As String, ByVal s_Extension As String) As String
        ' Returns the first filename that does not yet exist in the Folder.
        ' From the second try on, a number in brackets is appended to the base name.
        ' The extension is appended to the returned filename.
        Dim i_Number As Integer = 1
        Dim s_FileName As String = s_BaseName

        Do While i_Number <= 999
            If i_Number > 1 Then s_FileName = String.Format("{0} ({1})", s_BaseName, i_Number.ToString())
            If Not File.Exists(Path.Combine(Me.Folder, s_FileName & s_Extension)) Then Exit Do
            i_Number += 1
        Loop

        Return s_FileName & s_Extension
    End Function


    ''' <summary>
    ''' Two spaces per level plus IndentOffset, never negative. Example: Level 3 with
    ''' IndentOffset -1 gives 4 spaces.
    ''' </summary>
    Private Function Indent() As String
        ' Sets leading white spaces to ident folder captions and config file captions in outputs.
        Dim i_Indent As Integer = Me.Level

        If Me.AppInfos IsNot Nothing Then i_Indent += Me.AppInfos.IndentOffset
        If i_Indent < 0 Then i_Indent = 0

        Return StrDup(i_Indent * 2, " ")
    End Function


    ''' <summary>
    ''' The result serves as a tree node index, so a change to this format changes those keys.
    ''' Example: Level 1, offset 0, caption "Sales", publisher "P" gives "  Sales (P)".
    ''' </summary>
    Public Overrides Function ToString() As String
        ' There's this typical syntax in tree node indexes and in label strings in outputs:
        ' Header: "<Indent><Caption>" Body: "<Indent><Caption> (<App.Publisher>)"
        Dim s_ToString As String = String.Format("{0}{1}", Me.Indent(), Me.Caption)

        If Me.App IsNot Nothing Then
            If Not String.IsNullOrEmpty(Me.App.Publisher) Then
                s_ToString &= String.Format(" ({0})", Me.App.Publisher)
            End If
        End If

        Return s_ToString
    End Function


    ''' <summary>
    ''' IsDisabled(False) and IsDisabledIsReadOnly(False) read the DisabledApps list, so a dump
    ''' can trigger loading it.
    ''' </summary>
    Friend Function Dump() As String
        Dim s_ParentCaption As String = String.Empty

        If Me.HasParentAppInfo Then s_ParentCaption = Me.ParentAppInfo.Caption

        Return String.Format("Caption: ""{0}""  Folder: ""{1}""  Level: {2}  IsDisabled: {3}  LoadReadOnly: {4}  Parent: ""{5}""",
                             Me.Caption, Me.Folder, Me.Level.ToString, Me.IsDisabled(False).ToString(), Me.IsDisabledIsReadOnly(False).ToString(), s_ParentCaption)
    End Function


#Region "Objects Interface"

#Region "IDisposable Support"
    Private b_DisposedValue As Boolean ' To detect redundant calls.

    ' Protected critical Dispose method.
    Protected Overridable Sub Dispose(ByVal b_Disposing As Boolean)
        ' Only references are dropped. The parent AppInfo, AppInfos and App are not disposed
        ' here.
        If Not Me.b_DisposedValue Then
            If b_Disposing Then
                ' Dispose managed state (managed objects).
                Me.o__AppInfos = Nothing
                Me.o__ParentAppInfo = Nothing
                Me.o__App = Nothing
            End If
        End If
        Me.b_DisposedValue = True
    End Sub

    ' This object is not finalized.
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region


End Class
