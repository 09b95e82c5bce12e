''' <summary>
''' Holds one app's installer model and moves it between the filesystem and a MindManager map.
''' DiskImport and MapImport both call Reset first, then fill the name fields and build a tree of
''' InstallerFolder objects. That tree hangs from a root folder keyed by the "my.apps" token, and
''' State becomes ics_Ready only when the tree is built. MapExport needs ics_Ready and asks each
''' top-level folder to write itself out. Document, Topic, the folder dictionary and the update list
''' are all created lazily on first read, so reading Topic on a fresh instance can add a new
''' document and an app install node to it. Folders call back into this object for TopicFind,
''' GetLocalName and the shared Topic.
''' </summary>
Friend Class InstallerClass
    Implements IDisposable

    '======================================================================================================
    '
    'InstallerClass
    '  Proxy to installer nodes on a Map and on the filesystem.
    '  Broad ranging membership to support myriad manipulations.
    '
    '======================================================================================================

    Friend Enum enumInstallerState
        ''' <summary>
        ''' Reset sets this, so every import starts here, and it stays here when an import finds
        ''' nothing usable.
        ''' </summary>
        ics_Empty
        ''' <summary>
        ''' MapExport writes anything only in this state, and DiskImport and MapImport return True
        ''' exactly when they reach it.
        ''' </summary>
        ics_Ready
        ''' <summary>
        ''' Once set, none of the export methods change it again; only Reset, reached through a new
        ''' import or Dispose, leaves it.
        ''' </summary>
        ics_Error
    End Enum

    ''' <summary>
    ''' Optional progress window; InfoFormPost writes to it only when it is set.
    ''' </summary>
    Private o__InfoForm As InfoForm = Nothing

    ''' <summary>
    ''' Puts the instance back into the empty state shared by the constructor, both imports and
    ''' Dispose. It drops the document, topic and InfoForm references and empties and releases both
    ''' collections, so the next read of Document, Topic, the folders or UpdateList builds them
    ''' afresh. Permission is not touched.
    ''' </summary>
    Private Sub Reset()
        o__InfoForm = Nothing
        e__State = enumInstallerState.ics_Empty
        s__Name = String.Empty
        s__FullName = String.Empty
        s__Tip = String.Empty
        s__Version = String.Empty
        m__Topic = Nothing
        m__Document = Nothing
        If o__InstallerFolders IsNot Nothing Then
            o__InstallerFolders.Clear()
            o__InstallerFolders = Nothing
        End If
        If o__UpdateList IsNot Nothing Then
            o__UpdateList.Clear()
            o__UpdateList = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when no InfoForm is attached, so callers can post without checking first.
    ''' </summary>
    Friend Sub InfoFormPost(ByVal s_Line As String)
        If o__InfoForm IsNot Nothing Then
            o__InfoForm.InfoTextAppendLine(s_Line)
        End If
    End Sub

    ''' <summary>
    ''' Reset clears o__InfoForm as well, so the form has to be assigned after Reset and not before
    ''' it.
    ''' </summary>
    Public Sub New(Optional ByVal o_Infoform As InfoForm = Nothing)
        MyBase.New()
        Reset()
        o__InfoForm = o_Infoform
    End Sub

    '======================================================================================================
    'State
    '======================================================================================================

    Dim e__State As enumInstallerState = enumInstallerState.ics_Empty
    Friend ReadOnly Property State As enumInstallerState
        Get
            Return e__State
        End Get
    End Property

    '======================================================================================================
    'Name, Version, etc
    '======================================================================================================

    Dim s__Name As String = String.Empty
    ''' <summary>
    ''' Filled by the imports; it forms the created topic's text and must be non-empty for MapImport
    ''' to succeed.
    ''' </summary>
    Friend ReadOnly Property Name As String
        Get
            Return s__Name
        End Get
    End Property

    Dim s__Version As String = String.Empty
    Friend ReadOnly Property Version As String
        Get
            Return s__Version
        End Get
    End Property

    Dim s__Tip As String = String.Empty
    Friend ReadOnly Property Tip As String
        Get
            Return s__Tip
        End Get
    End Property

    '======================================================================================================
    'Fullname
    '======================================================================================================

    Dim s__FullName As String = String.Empty
    Friend ReadOnly Property FullName As String
        Get
            Return s__FullName
        End Get
    End Property

    ''' <summary>
    ''' Gate for DiskImport: without a full name no folder tree is built and the import fails.
    ''' </summary>
    Friend ReadOnly Property HasFullname As Boolean
        Get
            Return Not String.IsNullOrEmpty(s__FullName)
        End Get
    End Property

    '======================================================================================================
    'Document
    '======================================================================================================

    Dim m__Document As Mindjet.MindManager.Interop.Document = Nothing
    ''' <summary>
    ''' Tests the field directly, because reading Document would create a document as a side effect.
    ''' </summary>
    Friend ReadOnly Property HasDocument As Boolean
        Get
            Return (m__Document IsNot Nothing)
        End Get
    End Property
    Friend Property Document As Mindjet.MindManager.Interop.Document
        Get
            If Not (HasDocument) Then
                ' Adds a new document to the running MindManager instance, so any caller that
                ' reads Document before one is assigned, including TopicFind and Topic, gets a
                ' fresh empty map.
                m__Document = ConnectFunctions.m__MindManager.Documents.Add(True)
            End If
            Return m__Document
        End Get
        Set(value As Mindjet.MindManager.Interop.Document)
            ' Assigning Nothing makes the next read create a new document.
            m__Document = value
        End Set
    End Property

    '======================================================================================================
    'Topic
    '======================================================================================================

    Dim m__Topic As Mindjet.MindManager.Interop.Topic = Nothing
    Friend Property Topic As Mindjet.MindManager.Interop.Topic
        Get
            ' Searches the document first; TopicFind fills m__Topic through its ByRef argument
            ' when an app install node exists, so a new node is created only when none is found.
            If (m__Topic Is Nothing AndAlso Not TopicFind(m__Topic, Commons.EnumConfigElementType.cet_AppInstallNode)) Then
                ' The new node goes under the central topic and gets name, version and tip, the
                ' three properties MapImport reads back, so a map written here can be imported
                ' again; Name "Foo" gives the text "Foo App Sharing Map".
                m__Topic = InstallerUtilities.TopicInsertInstallerNode(Document.CentralTopic, Commons.EnumConfigElementType.cet_AppInstallNode)
                m__Topic.Text = System.String.Format("{0} App Sharing Map", Name)
                Utilities.TopicAssertCustomProperty(m__Topic, "name", Name)
                Utilities.TopicAssertCustomProperty(m__Topic, "version", Version)
                Utilities.TopicAssertCustomProperty(m__Topic, "tip", Tip)
            End If
            Return m__Topic
        End Get
        Set(value As Mindjet.MindManager.Interop.Topic)
            ' Assigning Nothing makes the next read search again and create a node if needed.
            m__Topic = value
        End Set
    End Property

    ''' <summary>
    ''' Searches depth first from m_Topic, or from the central topic when none is given. The topic
    ''' itself is tested before its children, and the first match ends the whole search. A blocked
    ''' topic is neither matched nor descended into.
    ''' </summary>
    Friend Function TopicFind(ByRef m_Target As Mindjet.MindManager.Interop.Topic, ByVal e_ElementType As Commons.EnumConfigElementType, Optional ByVal s_LocalName As String = "", Optional ByVal m_Topic As Mindjet.MindManager.Interop.Topic = Nothing) As Boolean

        '======================================================================================================
        '
        'Returns True with "m_Target" set if a readonly topic is found on the Document having
        'the Installer NV Pair ("catchall"), and if specified the matching elementtype and localname.
        '
        '======================================================================================================

        TopicFind = False
        If (m_Topic Is Nothing) Then
            m_Topic = Document.CentralTopic
        End If
        If Not (Utilities.TopicIsBlocked(m_Topic)) Then
            If (Utilities.TopicGetConfigElementType(m_Topic) = e_ElementType) Then
                ' With no local name the element type alone decides; otherwise the topic's
                ' GenericID attribute must also equal s_LocalName.
                If (String.IsNullOrEmpty(s_LocalName)) Then
                    m_Target = m_Topic
                    Return True
                ElseIf (GetLocalName(m_Topic) = s_LocalName) Then
                    m_Target = m_Topic
                    Return True
                End If
            End If
            ' Each child from AllSubTopics is searched recursively in turn.
            For Each m_SubTopic As Mindjet.MindManager.Interop.Topic In m_Topic.AllSubTopics
                ' The search goes into only plain topics and folder or file install nodes; a child
                ' of any other element type is skipped together with its whole subtree.
                Select Case Utilities.TopicGetConfigElementType(m_SubTopic)
                    Case Commons.EnumConfigElementType.cet_None, _
                        Commons.EnumConfigElementType.cet_FolderInstallNode, _
                        Commons.EnumConfigElementType.cet_FileInstallNode
                    Case Else
                        Continue For
                End Select
                ' A match anywhere in the child's subtree returns at once; m_Target is left
                ' untouched when nothing matches.
                If (TopicFind(m_Target, e_ElementType, s_LocalName, m_SubTopic)) Then
                    Return True
                End If

            Next
        End If

    End Function

    '======================================================================================================
    'Installer Folders
    '======================================================================================================

    Dim o__InstallerFolders As System.Collections.Generic.Dictionary(Of String, InstallerFolder) = Nothing
    ''' <summary>
    ''' Created on first read, so callers never get Nothing; Reset puts the field back to Nothing.
    ''' </summary>
    Private ReadOnly Property InstallerFolders As System.Collections.Generic.Dictionary(Of String, InstallerFolder)
        Get
            If (o__InstallerFolders Is Nothing) Then
                o__InstallerFolders = New System.Collections.Generic.Dictionary(Of String, InstallerFolder)
            End If
            Return o__InstallerFolders
        End Get
    End Property
    ''' <summary>
    ''' Folders are keyed by local name, so two full names that reduce to the same local name share
    ''' one folder. For a key that already exists, the name and b_CanUninstall passed in are ignored
    ''' and the stored folder is returned.
    ''' </summary>
    Friend Function GetInstallerFolder(ByVal s_Name As String, ByVal s_FullName As String, ByVal b_CanUninstall As Boolean) As InstallerFolder
        Dim s_LocalName As String = GetLocalName(s_FullName)
        If (Not HasInstallerFolder(s_LocalName)) Then
            ' The folder keyed by the "my.apps" token always takes its display name from the
            ' T_Apps resource, whatever name the caller passed.
            If (s_LocalName = Utilities.StringWrapToken("my.apps")) Then
                s_Name = My.Resources.AppStudio.T_Apps
            End If
            ' Top-level folders get no parent, so their ParentTopic is this installer's Topic.
            InstallerFolders.Add(s_LocalName, New InstallerFolder(Me, Nothing, s_Name, s_FullName, b_CanUninstall))
        End If
        Return InstallerFolders(s_LocalName)
    End Function
    Friend Function HasInstallerFolder(ByVal s_LocalName As String) As Boolean
        Return (InstallerFolders.ContainsKey(s_LocalName))
    End Function
    ''' <summary>
    ''' Returns True as soon as any top-level folder reports an open file, and each folder checks
    ''' its own subtree.
    ''' </summary>
    Friend Function HasOpenFile() As Boolean
        Dim b_Result As Boolean = False
        For Each InstallerFolder As InstallerFolder In InstallerFolders.Values
            If (InstallerFolder.HasOpenFile) Then
                b_Result = True
                Exit For
            End If
        Next
        Return b_Result
    End Function

    '======================================================================================================
    'Permission
    ' If set, dictates where, when and how user is queried about autorename decisions.
    ' If unset, prevailing settings and behavior apply.
    '======================================================================================================

    Dim b__Permission As TriState = TriState.UseDefault
    Friend Property Permission As TriState
        Get
            Return b__Permission
        End Get
        Set(value As TriState)
            b__Permission = value
        End Set
    End Property

    '======================================================================================================
    'UpdateList (for autorename)
    '======================================================================================================

    Dim o__UpdateList As System.Collections.Generic.List(Of String) = Nothing
    ''' <summary>
    ''' Created on first read; Reset throws the list away together with its contents.
    ''' </summary>
    Friend ReadOnly Property UpdateList As System.Collections.Generic.List(Of String)
        Get
            If (o__UpdateList Is Nothing) Then
                o__UpdateList = New System.Collections.Generic.List(Of String)
            End If
            Return o__UpdateList
        End Get
    End Property

    '======================================================================================================
    'Helpers
    '======================================================================================================

    Friend Function GetLocalName(ByVal s_Path As String) As String
        ' Tokens pass through unchanged. Other paths lose the apps-folder prefix when they begin
        ' with that prefix plus a separator, compared ignoring case. With AppsFolder "X:\Apps",
        ' "x:\apps\Foo\Bar" (15 characters, prefix 8) keeps its last 7 characters, "Foo\Bar".
        ' "X:\Apps" itself, or a path outside that folder, is returned as given.
        Dim s_Result As String = s_Path
        If Not (Utilities.StringIsToken(s_Path)) Then
            Dim s_AppsFolderWithSeparator As String = o__CommonAppInfos.AppsFolder & System.IO.Path.DirectorySeparatorChar
            If (s_Path.StartsWith(s_AppsFolderWithSeparator, System.StringComparison.CurrentCultureIgnoreCase)) Then
                s_Result = Right(s_Path, s_Path.Length - s_AppsFolderWithSeparator.Length)
            End If
        End If
        Return s_Result
    End Function
    Friend Function GetLocalName(ByVal m_Topic As Mindjet.MindManager.Interop.Topic) As String
        ' Map-side counterpart: reads the GenericID attribute, which InstallerFolder's Topic
        ' getter writes, into a string that starts out empty.
        Dim s_LocalName As String = ""
        Utilities.TopicGetAttribute(m_Topic, "", "GenericID", s_LocalName)
        Return s_LocalName
    End Function

    '======================================================================================================
    'DiskImport
    '======================================================================================================

    Friend Function DiskImport(Optional ByVal o_AppInfo As AppInfo = Nothing, Optional ByVal s_FullName As String = "") As Boolean
        ' Rebuilds the model from disk. Reset first drops any earlier tree, document and topic and
        ' sets ics_Empty, so a failed import keeps nothing from a previous one.
        Reset()
        If Not (o_AppInfo Is Nothing) Then
            s__Name = o_AppInfo.Caption
            s__FullName = o_AppInfo.Folder
            ' Tip and version come only from a loaded app; otherwise they stay empty.
            If (o_AppInfo.HasApp) Then
                s__Tip = o_AppInfo.App.Tip
                s__Version = o_AppInfo.App.TextTokens.TokenResolveThis("this.app.version")
            End If
        ElseIf (Not String.IsNullOrEmpty(s_FullName)) Then
            ' Without an AppInfo the name is the path's parent directory, so "X:\Apps\Foo" gives
            ' "X:\Apps".
            s__FullName = s_FullName
            s__Name = System.IO.Path.GetDirectoryName(s__FullName)
        End If
        ' Builds two levels: first the root folder keyed by the "my.apps" token, marked not
        ' uninstallable, then the app's own folder under it, marked uninstallable. The app
        ' folder's DiskImport then scans the directory. AndAlso keeps the tree unbuilt when there
        ' is no full name. A failed scan leaves the partial tree in place but the state stays
        ' ics_Empty.
        If (HasFullname AndAlso _
            GetInstallerFolder(My.Resources.AppStudio.T_Apps, Utilities.StringWrapToken("my.apps"), False).GetInstallerFolder(Name, FullName, True).DiskImport) Then
            e__State = enumInstallerState.ics_Ready
        End If
        Return (State = enumInstallerState.ics_Ready)
    End Function

    '======================================================================================================
    'MapImport
    '======================================================================================================

    Friend Function MapImport(ByVal m_Document As Mindjet.MindManager.Interop.Document) As Boolean
        ' Reads the model back from a map. After Reset the given document replaces any earlier
        ' one, and a Nothing document leaves the state ics_Empty.
        Reset()
        Dim m_AppInstallNode As Mindjet.MindManager.Interop.Topic = Nothing
        If (m_Document IsNot Nothing) Then
            Document = m_Document
            ' The first app install node found supplies name, version and tip, the same properties
            ' the Topic getter writes.
            If (TopicFind(m_AppInstallNode, Commons.EnumConfigElementType.cet_AppInstallNode)) Then
                s__Name = Utilities.TopicGetConfigPropertyAsString(m_AppInstallNode, "name")
                s__Version = Utilities.TopicGetConfigPropertyAsString(m_AppInstallNode, "version")
                s__Tip = Utilities.TopicGetConfigPropertyAsString(m_AppInstallNode, "tip")
                ' An unnamed node, or one with no "my.apps" folder node below it, fails the
                ' import.
                If (Name.Length > 0 AndAlso _
                    TopicImport(m_AppInstallNode)) Then
                    e__State = enumInstallerState.ics_Ready
                End If
            End If
        End If
        Return (State = enumInstallerState.ics_Ready)
    End Function

    ''' <summary>
    ''' Returns True when at least one "my.apps" folder node was handed to a folder. Plain topics
    ''' and the app install node are walked through their direct SubTopics, and every child is
    ''' visited even after a success. Folder nodes with any other location are ignored at this
    ''' level, and so are file nodes and other element types.
    ''' </summary>
    Private Function TopicImport(ByVal m_Topic As Mindjet.MindManager.Interop.Topic) As Boolean
        TopicImport = False
        If Not (Utilities.TopicIsBlocked(m_Topic)) Then
            Select Case Utilities.TopicGetConfigElementType(m_Topic)
                Case Commons.EnumConfigElementType.cet_None, Commons.EnumConfigElementType.cet_AppInstallNode
                    For Each m_SubTopic As Mindjet.MindManager.Interop.Topic In m_Topic.SubTopics
                        If (TopicImport(m_SubTopic)) Then
                            TopicImport = True
                        End If
                    Next
                Case Commons.EnumConfigElementType.cet_FolderInstallNode
                    Dim s_Location As String = Utilities.TopicGetConfigPropertyAsString(m_Topic, "location")
                    If (s_Location = Utilities.StringWrapToken("my.apps")) Then
                        ' Every matching node feeds the same root folder, because
                        ' GetInstallerFolder returns the stored folder for the repeated token key.
                        GetInstallerFolder(My.Resources.AppStudio.T_Apps, s_Location, False).MapImport(m_Topic)
                        TopicImport = True
                    End If
            End Select
        End If
    End Function

    '======================================================================================================
    'DiskExport
    '======================================================================================================

    Friend Function DiskExport() As Boolean
        Dim e_TempState As enumInstallerState = enumInstallerState.ics_Error

        If (e__State <> enumInstallerState.ics_Error) Then
            e__State = e_TempState
        End If
        Return (State = enumInstallerState.ics_Ready)
    End Function

    '======================================================================================================
    'DiskUnexport
    '======================================================================================================

    Friend Function DiskUnexport() As Boolean
        Dim e_TempState As enumInstallerState = enumInstallerState.ics_Error

        If (e__State <> enumInstallerState.ics_Error) Then
            e__State = e_TempState
        End If
        Return (State = enumInstallerState.ics_Ready)
    End Function

    '======================================================================================================
    'MapExport
    '======================================================================================================

    Friend Function MapExport(ByVal m_Document As Mindjet.MindManager.Interop.Document) As Boolean
        ' Only a ready model is exported. The document is assigned first, so anything the folders
        ' reach through TopicFind or Topic works against m_Document.
        Dim e_TempState As enumInstallerState = enumInstallerState.ics_Error

        If (e__State = enumInstallerState.ics_Ready) Then
            Document = m_Document
            For Each InstallerFolder As InstallerFolder In InstallerFolders.Values
                InstallerFolder.MapExport()
                ' The state is set to ready only inside the loop, so a ready model with no folders
                ' ends as ics_Error.
                e_TempState = enumInstallerState.ics_Ready
            Next
            MapClean()
        End If

        ' An existing ics_Error is kept; otherwise the outcome of this export replaces the state.
        If (e__State <> enumInstallerState.ics_Error) Then
            e__State = e_TempState
        End If
        Return (State = enumInstallerState.ics_Ready)
    End Function

    Private Sub MapClean()
    End Sub
    Private Function TopicClean(ByVal m_Topic As Mindjet.MindManager.Interop.Topic, ByVal s_ParentPath As String) As Boolean
        TopicClean = False
        If (Document IsNot Nothing) Then
            If (m_Topic Is Nothing) Then
                m_Topic = Document.CentralTopic
            End If
            Dim s_Location As String = o__BaseApp.TextTokens.StringResolveThis(Utilities.TopicGetConfigPropertyAsString(m_Topic, "location"))
            s_Location = System.IO.Path.Combine(s_ParentPath, s_Location)

            ' delete all empty children
            ' Given that deleting a child may render a parent empty, we iterate through our
            ' children until none is deleted (indicated by not returning "True")
            Dim b_Retry As Boolean = True
            While (b_Retry)
                b_Retry = False
                ' Yes, we use "get_SubTopics(True)" just in case the collection gets modified underneath us
                For Each m_ChildTopic As Mindjet.MindManager.Interop.Topic In m_Topic.SubTopics(True)
                    If Not (Utilities.TopicIsBlocked(m_ChildTopic)) Then
                        If (TopicClean(m_ChildTopic, s_Location)) Then
                            b_Retry = True
                            Exit For
                        End If
                    End If
                Next
            End While
            ' delete or fix our Installer Topic
            If Not (Utilities.TopicIsBlocked(m_Topic)) Then
                Select Case Utilities.TopicGetConfigElementType(m_Topic)
                    Case Commons.EnumConfigElementType.cet_FolderInstallNode
                        If Not (System.IO.Directory.Exists(s_Location)) Then
                            If (m_Topic.SubTopics(True).Count = 0) Then
                                m_Topic.Delete()
                                TopicClean = True
                            Else
                                Utilities.TopicSetConfigElementType(m_Topic, Commons.EnumConfigElementType.cet_None)
                                Utilities.TopicDeleteAttribute(m_Topic, "", "GenericID")
                                Utilities.TopicRemoveConfigProperty(m_Topic, "location")
                                Utilities.TopicRemoveConfigProperty(m_Topic, "canUninstall")
                            End If
                        End If
                    Case Commons.EnumConfigElementType.cet_FileInstallNode
                        b_Retry = True
                        While (b_Retry)
                            b_Retry = False
                            For i_Index As Int32 = 1 To m_Topic.Attachments.Count
                                If Not (System.IO.File.Exists(System.IO.Path.Combine(s_Location, m_Topic.Attachments.Item(i_Index).FileName))) Then
                                    m_Topic.Attachments.Remove(i_Index)
                                    b_Retry = True
                                    Exit For
                                End If
                            Next
                        End While
                        If (m_Topic.Attachments.Count = 0) Then
                            If (m_Topic.SubTopics(True).Count = 0) Then
                                m_Topic.Delete()
                                TopicClean = True
                            Else
                                Utilities.TopicSetConfigElementType(m_Topic, Commons.EnumConfigElementType.cet_None)
                                Utilities.TopicDeleteAttribute(m_Topic, "", "GenericID")
                                Utilities.TopicRemoveConfigProperty(m_Topic, "location")
                                Utilities.TopicRemoveConfigProperty(m_Topic, "canUninstall")
                            End If
                        End If
                End Select
            End If
        End If
    End Function

    '======================================================================================================
    'Diagnostics
    '======================================================================================================

    Friend Function Dump() As String
        ' Produces one header line, then each top-level folder's dump starting at indent level 1,
        ' joined by CR LF.
        Dump = System.String.Format("InstallerClass: Name=""{0}"", Fullname=""{1}"", InstallerFolders.Count={2}", Name, FullName, InstallerFolders.Count.ToString)
        For Each InstallerFolder As InstallerFolder In InstallerFolders.Values
            Dump = Dump & vbCrLf & InstallerFolder.Dump(1)
        Next
    End Function

    '======================================================================================================
    'IDisposable
    '======================================================================================================

    Dim b_DisposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Runs Reset only on an explicit Dispose; the flag is set either way, so later calls do
    ''' nothing more.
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
