''' <summary>
''' Models one app folder as a node in a tree that mirrors both a directory on disk and a folder
''' install topic on a MindManager map. Each node keeps child folders and files in dictionaries
''' keyed by local name. It also holds a reference back to the owning InstallerClass for document
''' access, topic search and local-name conversion. DiskImport walks the directory recursively,
''' MapImport walks the topic subtree, and MapExport, HasOpenFile and Dump recurse through the same
''' tree. The Topic getter finds or creates this folder's node under its parent's topic, which first
''' resolves its own, so topics are created from the root downward.
''' </summary>
Friend Class InstallerFolder
    Implements IDisposable

    '======================================================================================================
    '
    'InstallerFolder
    '
    '======================================================================================================

    Dim o__Installer As InstallerClass = Nothing
    ''' <summary>
    ''' Set by MapImport or by the Topic getter; Nothing means the node has not been located yet.
    ''' </summary>
    Dim m__Topic As Mindjet.MindManager.Interop.Topic = Nothing

    ''' <summary>
    ''' Leaves b__CanUninstall and the cached s__LocalName untouched; the constructor sets
    ''' b__CanUninstall right after calling this.
    ''' </summary>
    Private Sub Reset()
        If (o__InstallerFolders IsNot Nothing) Then
            o__InstallerFolders.Clear()
            o__InstallerFolders = Nothing
        End If
        If (o__InstallerFiles IsNot Nothing) Then
            o__InstallerFiles.Clear()
            o__InstallerFiles = Nothing
        End If
        o__DirectoryInfo = Nothing
        m__Topic = Nothing
        o__Parent = Nothing
        o__Installer = Nothing
        s__Name = ""
        s__FullName = ""
    End Sub

    ''' <summary>
    ''' o_Parent is Nothing for the root folder created by InstallerClass; every other folder
    ''' receives the folder that owns it.
    ''' </summary>
    Friend Sub New(ByVal o_Installer As InstallerClass, ByVal o_Parent As InstallerFolder, ByVal s_Name As String, ByVal s_FullName As String, ByVal b_CanUninstall As Boolean)
        MyBase.New()
        Reset()
        o__Installer = o_Installer
        o__Parent = o_Parent
        s__Name = s_Name
        s__FullName = s_FullName
        b__CanUninstall = b_CanUninstall
    End Sub

    Dim b__CanUninstall As Boolean = True
    Friend Property CanUninstall As Boolean
        Get
            Return b__CanUninstall
        End Get
        Set(value As Boolean)
            b__CanUninstall = value
        End Set
    End Property

    '======================================================================================================
    'Parent
    '======================================================================================================

    Dim o__Parent As InstallerFolder = Nothing
    Friend ReadOnly Property HasParent As Boolean
        Get
            Return (o__Parent IsNot Nothing)
        End Get
    End Property
    Friend ReadOnly Property Parent As InstallerFolder
        Get
            Return o__Parent
        End Get
    End Property
    ''' <summary>
    ''' Gives the parent's resolved full name, or the empty string at the root.
    ''' </summary>
    Friend ReadOnly Property ParentFullName As String
        Get
            Dim s_Result As String = String.Empty
            If (HasParent) Then
                s_Result = o__Parent.FullName(True)
            End If
            Return s_Result
        End Get
    End Property
    ''' <summary>
    ''' The root folder's topic hangs off the installer's app install node; deeper folders hang off
    ''' their parent folder's node, which is resolved on demand.
    ''' </summary>
    Friend ReadOnly Property ParentTopic As Mindjet.MindManager.Interop.Topic
        Get
            If Not (HasParent) Then
                Return o__Installer.Topic
            Else
                Return o__Parent.Topic
            End If
        End Get
    End Property

    '======================================================================================================
    'DirectoryInfo
    '======================================================================================================

    Dim o__DirectoryInfo As System.IO.DirectoryInfo = Nothing
    Friend ReadOnly Property DirectoryInfo As System.IO.DirectoryInfo
        Get
            ' Cached only once the resolved directory exists; while it is missing the property
            ' returns Nothing and checks again on the next read.
            If (o__DirectoryInfo Is Nothing AndAlso _
                System.IO.Directory.Exists(Me.FullName(True))) Then
                o__DirectoryInfo = New System.IO.DirectoryInfo(Me.FullName(True))
            End If
            Return o__DirectoryInfo
        End Get
    End Property

    '======================================================================================================
    'Topic
    '======================================================================================================

    Friend ReadOnly Property HasTopic As Boolean
        Get
            Return (m__Topic IsNot Nothing)
        End Get
    End Property
    Friend Property Topic As Mindjet.MindManager.Interop.Topic
        Get
            If Not (HasTopic) Then
                ' Looks for an existing folder node anywhere TopicFind reaches whose GenericID
                ' equals this folder's local name; TopicFind fills m__Topic on success.
                If Not (o__Installer.TopicFind(m__Topic, Commons.EnumConfigElementType.cet_FolderInstallNode, LocalName)) Then

                    ' does not exist, must create
                    m__Topic = InstallerUtilities.TopicInsertInstallerNode(ParentTopic, Commons.EnumConfigElementType.cet_FolderInstallNode, Name)
                    ' The new node records canUninstall and a location. The location is the
                    ' unresolved token for token folders and just the folder name otherwise, so
                    ' MapImport can rebuild the full path relative to the parent.
                    Utilities.TopicAssertCustomProperty(m__Topic, "canUninstall", CanUninstall, False, Not (CanUninstall))
                    If (Utilities.StringIsToken(s__FullName)) Then
                        Utilities.TopicAssertCustomProperty(m__Topic, "location", s__FullName)
                    Else
                        Utilities.TopicAssertCustomProperty(m__Topic, "location", Name)
                    End If
                    ' GenericID stores the local name, which is the key TopicFind matches on a
                    ' later lookup.
                    Utilities.TopicSetAttribute(m__Topic, "", "GenericID", LocalName)
                End If
            End If
            Return m__Topic
        End Get
        Set(value As Mindjet.MindManager.Interop.Topic)
            m__Topic = value
        End Set
    End Property

    '======================================================================================================
    'Name
    '======================================================================================================

    Dim s__Name As String = String.Empty
    Friend ReadOnly Property Name As String
        Get
            Return s__Name
        End Get
    End Property

    '======================================================================================================
    'FullName
    '======================================================================================================

    Dim s__FullName As String = String.Empty
    ''' <summary>
    ''' Default property whose argument chooses resolution: with True a token full name is expanded
    ''' through o__BaseApp.TextTokens, while a plain path always comes back as stored.
    ''' </summary>
    Default Friend ReadOnly Property FullName(ByVal b_Resolved As Boolean) As String
        Get
            If (b_Resolved And Utilities.StringIsToken(s__FullName)) Then
                Return o__BaseApp.TextTokens.StringResolveThis(s__FullName)
            End If
            Return s__FullName
        End Get
    End Property

    '======================================================================================================
    'LocalName
    '======================================================================================================

    Dim s__LocalName As String = String.Empty
    Private ReadOnly Property LocalName As String
        Get
            ' Computed once from the unresolved full name and then cached; an empty result is
            ' computed again on each read.
            If Not (String.IsNullOrEmpty(s__LocalName)) Then
                Return s__LocalName
            Else
                s__LocalName = o__Installer.GetLocalName(FullName(False))
                Return s__LocalName
            End If
        End Get
    End Property

    '======================================================================================================
    'InstallerFolder
    '======================================================================================================

    Friend Function GetInstallerFolder(ByVal s_Name As String, ByVal s_FullName As String, ByVal b_CanUninstall As Boolean) As InstallerFolder
        ' Child folders are keyed by local name; an existing entry is returned as is, and the name
        ' and b_CanUninstall passed in are then ignored.
        Dim s_LocalName As String = o__Installer.GetLocalName(s_FullName)
        If Not (InstallerFolders.ContainsKey(s_LocalName)) Then
            InstallerFolders.Add(s_LocalName, New InstallerFolder(o__Installer, Me, s_Name, s_FullName, b_CanUninstall))
        End If
        Return InstallerFolders(s_LocalName)
    End Function
    Private o__InstallerFolders As System.Collections.Generic.Dictionary(Of String, InstallerFolder) = Nothing
    Friend ReadOnly Property InstallerFolders As System.Collections.Generic.Dictionary(Of String, InstallerFolder)
        Get
            If (o__InstallerFolders Is Nothing) Then
                o__InstallerFolders = New System.Collections.Generic.Dictionary(Of String, InstallerFolder)
            End If
            Return o__InstallerFolders
        End Get
    End Property

    '======================================================================================================
    'InstallerFile
    '======================================================================================================

    Friend Function AddFile(ByVal s_FullName As String) As InstallerFile
        Dim o_Result As InstallerFile = Nothing
        ' An empty local name adds nothing and returns Nothing; otherwise the file stored under
        ' that key is reused, or a new one is created.
        Dim s_LocalName As String = o__Installer.GetLocalName(s_FullName)
        If Not (String.IsNullOrEmpty(s_LocalName)) Then
            If Not (InstallerFiles.ContainsKey(s_LocalName)) Then
                InstallerFiles.Add(s_LocalName, New InstallerFile(o__Installer, Me, s_FullName))
            End If
            o_Result = InstallerFiles(s_LocalName)
        End If
        Return o_Result
    End Function
    Private o__InstallerFiles As System.Collections.Generic.Dictionary(Of String, InstallerFile) = Nothing
    Friend ReadOnly Property InstallerFiles As System.Collections.Generic.Dictionary(Of String, InstallerFile)
        Get
            If (o__InstallerFiles Is Nothing) Then
                o__InstallerFiles = New System.Collections.Generic.Dictionary(Of String, InstallerFile)
            End If
            Return o__InstallerFiles
        End Get
    End Property

    '======================================================================================================
    'DiskImport
    '======================================================================================================

    Friend Function DiskImport() As Boolean
        ' Starts True and is cleared by any failure, but scanning goes on, so every usable file
        ' and subfolder is still recorded.
        DiskImport = True
        Try

            ' capture something for all my apps subfolders & app subsubfolders
            For Each FileInfo As System.IO.FileInfo In DirectoryInfo.GetFiles

                ' must validate each file
                If (Utilities.FileIsViable(FileInfo) And _
                    Not (InstallerModule.FileIsInstallerMap(o__Installer.Name, FileInfo.Name))) Then

                    ' is it already open?
                    If (Utilities.DocumentIsLoaded(FileInfo.FullName)) Then

                        ' yes, disallow the import
                        DiskImport = False
                    Else

                        ' no, add it
                        AddFile(FileInfo.FullName)
                    End If
                End If
            Next

            ' recursively get my subfolders
            For Each o_SubDirectoryInfo As System.IO.DirectoryInfo In DirectoryInfo.GetDirectories
                ' Each viable subdirectory becomes an uninstallable child folder and is scanned
                ' recursively; a failure in a child marks this folder as failed too.
                If (Utilities.FolderIsViable(o_SubDirectoryInfo) AndAlso _
                    Not GetInstallerFolder(o_SubDirectoryInfo.Name, o_SubDirectoryInfo.FullName, True).DiskImport) Then
                    DiskImport = False
                End If
            Next
        Catch ex As Exception
            ' Any exception, such as being denied access while listing, ends the scan with False;
            ' entries already added stay in the dictionaries.
            DiskImport = False
        End Try

    End Function

    '======================================================================================================
    'MapImport
    '======================================================================================================

    Friend Sub MapImport(ByVal m_Topic As Mindjet.MindManager.Interop.Topic)
        ' Adopting the given topic first means the Topic getter will not search for or create
        ' another node.
        Topic = m_Topic
        Dim s_Location As String = Utilities.TopicGetConfigPropertyAsString(m_Topic, "location")
        ' A node with no location property falls back to its text.
        If (String.IsNullOrEmpty(s_Location)) Then
            s_Location = Utilities.TopicGetText(m_Topic)
        End If
        s__Name = s_Location
        s__FullName = s_Location

        ' A relative location is joined to the parent's resolved path, while tokens, and the root,
        ' keep the location as given; a parent resolving to "X:\Apps" with location "Foo" gives
        ' "X:\Apps\Foo".
        If (Not (Utilities.StringIsToken(s_Location)) And HasParent) Then
            s__FullName = System.IO.Path.Combine(o__Parent.FullName(True), s_Location)
        End If

        TopicImport(m_Topic)
    End Sub


    ''' <summary>
    ''' Builds children from the direct subtopics, skipping blocked ones; element types not listed
    ''' here are ignored.
    ''' </summary>
    Private Sub TopicImport(ByVal m_Topic As Mindjet.MindManager.Interop.Topic)
        For Each m_SubTopic As Mindjet.MindManager.Interop.Topic In m_Topic.SubTopics
            If Not (Utilities.TopicIsBlocked(m_SubTopic)) Then
                Select Case Utilities.TopicGetConfigElementType(m_SubTopic)

                    Case Commons.EnumConfigElementType.cet_FolderInstallNode
                        Dim s_Name As String = m_SubTopic.Text
                        Dim b_CanUninstall As Boolean = Utilities.TopicGetPropertyValueAsBoolean(m_SubTopic, "canUninstall", False)
                        ' The child is keyed by the local name of this folder's resolved path
                        ' joined with the topic text; the child's own MapImport then resets its
                        ' name and full name from its location property.
                        GetInstallerFolder(s_Name, System.IO.Path.Combine(Me.FullName(True), s_Name), b_CanUninstall).MapImport(m_SubTopic)

                    Case Commons.EnumConfigElementType.cet_FileInstallNode
                        Dim s_Name As String = m_SubTopic.Text
                        ' Files are built from the same joined path and then read their own node.
                        AddFile(System.IO.Path.Combine(Me.FullName(True), s_Name)).MapImport(m_SubTopic)

                    Case Commons.EnumConfigElementType.cet_None
                        ' Plain topics are passed through: their children are imported into this
                        ' same folder.
                        TopicImport(m_SubTopic)
                End Select
            End If
        Next

    End Sub

    '======================================================================================================
    'MapExport
    '======================================================================================================

    Friend Sub MapExport()
        ' Child folders are exported before this folder's files, and each subtree is finished
        ' before the next one starts.
        For Each InstallerFolder As InstallerFolder In InstallerFolders.Values
            InstallerFolder.MapExport()
        Next
        For Each InstallerFile As InstallerFile In InstallerFiles.Values
            InstallerFile.MapExport()
        Next
    End Sub

    '======================================================================================================
    'HasOpenFile
    '======================================================================================================

    Friend Function HasOpenFile() As Boolean
        HasOpenFile = False
        ' When Utilities.StringIsBlocked rejects this folder's Name, its own files are skipped,
        ' but its subfolders are still checked below.
        If Not (Utilities.StringIsBlocked(Me.Name)) Then

            For Each InstallerFile As InstallerFile In InstallerFiles.Values
                If (InstallerFile.FileIsOpen) Then
                    HasOpenFile = True
                    Exit For
                End If
            Next

        End If

        If Not (HasOpenFile) Then
            For Each InstallerFolder As InstallerFolder In InstallerFolders.Values
                If (InstallerFolder.HasOpenFile) Then
                    HasOpenFile = True
                    Exit For
                End If
            Next

        End If

    End Function

    '======================================================================================================
    'Diagnostics
    '======================================================================================================

    Friend Function Dump(ByVal i_Indent As Int32) As String
        ' Indents four spaces per level; files print before subfolders, each one level deeper.
        Dim s_Parent As String = "(none)"
        If (Me.HasParent) Then
            s_Parent = Me.Parent.Name
        End If
        Dump = StrDup(i_Indent * 4, " ") & _
                System.String.Format("InstallerFolder: Parent=""{0}"", Name=""{1}"", FullName=""{2}""", s_Parent, Name, FullName(False))
        For Each InstallerFile As InstallerFile In InstallerFiles.Values
            Dump = Dump & vbCrLf & InstallerFile.Dump(i_Indent + 1)
        Next
        For Each InstallerFolder As InstallerFolder In InstallerFolders.Values
            Dump = Dump & vbCrLf & InstallerFolder.Dump(i_Indent + 1)
        Next
    End Function

    '======================================================================================================
    'IDisposable
    '======================================================================================================

    Dim b_DisposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Reset runs only on an explicit Dispose; child folders and files are removed from the
    ''' dictionaries but are not disposed here.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal b_Disposing As Boolean)
        If Not Me.b_DisposedValue Then
            If b_Disposing Then
                Me.Reset()
            End If
        End If
        Me.b_DisposedValue = True
    End Sub
#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
