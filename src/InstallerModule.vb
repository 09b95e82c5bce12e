Friend Module InstallerModule


  ''' <summary>
  ''' Returns True only when the folder exists, no file in it or its subfolders other than this
  ''' document is loaded in MindManager, and at least one file was attached or replaced. The status
  ''' text stays empty when the folder is missing or nothing changed, and is set to "Finished" only
  ''' on success. The updated-item count and list are appended to, not reset, so the caller sets
  ''' their starting values.
  ''' </summary>
  Friend Function AppExportAll(
    m_Document As Mindjet.MindManager.Interop.Document,
    s_AppName As String,
    s_AppFolder As String,
    ByRef s_CompletionStatus As String,
    ByRef i_UpdatedItems As Integer,
    ByRef s_UpdatedItems As String) As Boolean

    ' Starts as UseDefault and is shared by reference with every file exported in this run, so
    ' each blocked-topic prompt sees whatever earlier prompts left in it.
    Dim b_Permission As TriState = TriState.UseDefault

    AppExportAll = False
    s_CompletionStatus = ""

    Try
      If System.IO.Directory.Exists(s_AppFolder) Then
        Dim o_AppFolder As New System.IO.DirectoryInfo(s_AppFolder)

        ' The open-file check runs before any attachment is touched, so one file loaded in
        ' MindManager stops the whole export rather than part of it.
        If IsAppFileOpen(m_Document, s_AppFolder) Then
          s_CompletionStatus = String.Format("{0} refresh stopped: one or more files in this App are open in MindManager", "App Sharing Map")
        Else
          If AppFilesExport(m_Document, s_AppFolder, s_AppName, b_Permission, i_UpdatedItems, s_UpdatedItems) Then
            s_CompletionStatus = "Finished"
            AppExportAll = True
          End If
        End If

      End If

    Catch ex As Exception
      ' Any exception is reported in the error form and leaves the result False, even if some
      ' attachments were already replaced before it was thrown.
      ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod().Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
    Finally

    End Try

  End Function 'AppExportAll

  ''' <summary>
  ''' Depth-first search of the folder tree for a file that DocumentIsLoaded reports as open. Names
  ''' rejected by StringIsBlocked are skipped for files and folders alike. The exporting document
  ''' itself is excluded by a case-insensitive full-path comparison, so a sharing map stored inside
  ''' the folder does not block its own export.
  ''' </summary>
  Private Function IsAppFileOpen(m_Document As Mindjet.MindManager.Interop.Document, s_Folder As String) As Boolean

    Dim o_Folder As New System.IO.DirectoryInfo(s_Folder)

    IsAppFileOpen = False

    For Each o_File As System.IO.FileInfo In o_Folder.GetFiles

      If Not StringIsBlocked(o_File.Name) Then
        If String.Compare(o_File.FullName, m_Document.FullName, True) <> 0 Then
          If DocumentIsLoaded(o_File.FullName) Then
            IsAppFileOpen = True
            Exit For
          End If
        End If
      End If

    Next

    ' Subfolders are searched only when no open file was found at this level, and the first hit
    ' ends the search at every level.
    If Not IsAppFileOpen Then
      For Each o_SubFolder As System.IO.DirectoryInfo In o_Folder.GetDirectories
        If Not StringIsBlocked(o_SubFolder.Name) Then
          If IsAppFileOpen(m_Document, o_SubFolder.FullName) Then
            IsAppFileOpen = True
            Exit For
          End If
        End If

      Next
    End If

    o_Folder = Nothing


  End Function 'IsAppFileOpen

  ''' <summary>
  ''' Returns True when any file in this folder or in any viable subfolder was attached or replaced.
  ''' Files are handled before subfolders, and the by-reference permission and counters carry
  ''' through every level of the recursion.
  ''' </summary>
  Private Function AppFilesExport(
    m_Document As Mindjet.MindManager.Interop.Document,
    s_Folder As String,
    s_AppName As String,
    ByRef b_Permission As TriState,
    ByRef i_UpdatedItems As Integer,
    ByRef s_UpdatedItems As String) As Boolean

    Dim o_Folder As New System.IO.DirectoryInfo(s_Folder)

    AppFilesExport = False

    For Each o_File As System.IO.FileInfo In o_Folder.GetFiles
      ' Installer map names for this app are excluded so the map being built is not attached to
      ' itself; for an app named Demo that means "Demo App Sharing Map.mmap" and "Demo
      ' installer.mmap".
      If FileIsViable(o_File, m_Document.FullName) And Not FileIsInstallerMap(s_AppName, o_File.Name) Then
        If AppFileExport(m_Document, s_AppName, o_File, b_Permission, i_UpdatedItems, s_UpdatedItems) Then
          AppFilesExport = True
        End If
      End If
    Next

    For Each o_SubFolder As System.IO.DirectoryInfo In o_Folder.GetDirectories
      ' Subfolders are walked only to find their files. A file found in a subfolder with no
      ' existing attachment gets its new node directly under the app folder topic, because
      ' AppFileExport does not mirror the folder structure.
      If FolderIsViable(o_SubFolder, "") Then
        If AppFilesExport(m_Document, o_SubFolder.FullName, s_AppName, b_Permission, i_UpdatedItems, s_UpdatedItems) Then
          AppFilesExport = True
        End If
      End If
    Next

    o_Folder = Nothing

  End Function

  ''' <summary>
  ''' Brings every attachment named like this file up to date. All topics in the document, filtered
  ''' ones included, are searched by file name, and when none match, a new file install node is
  ''' created under the app folder topic. Returns True when at least one attachment was added or
  ''' replaced.
  ''' </summary>
  Private Function AppFileExport(m_Document As Mindjet.MindManager.Interop.Document,
                                 s_AppName As String,
                                 o_FileInfo As System.IO.FileInfo,
                                 ByRef b_Permission As TriState,
                                 ByRef i_UpdatedItems As Integer,
                                 ByRef s_UpdatedItems As String) As Boolean

    Dim i_Index As Integer
    ' These are parallel lists filled by DocumentFindAttachment: entry n holds a matching topic,
    ' its attachment and that attachment's 1-based index within the topic, so one index addresses
    ' all three.
    Dim m_AttachmentTopicList As New Collections.Generic.List(Of Mindjet.MindManager.Interop.Topic)
    Dim i_AttachmentList As New Collections.Generic.List(Of Integer)
    Dim m_AttachmentList As New Collections.Generic.List(Of Mindjet.MindManager.Interop.Attachment)
    Dim m_AppsFolderTopic As Mindjet.MindManager.Interop.Topic
    Dim m_AppFolderTopic As Mindjet.MindManager.Interop.Topic
    Dim s_Location As String = String.Empty
    Dim d_AttachmentModified As Date = #1/1/2000#
    Dim b_AttachmentUpdatable As Boolean
    Dim s_Log As String = String.Empty
    Dim l_DateDiff As Long = 0

    AppFileExport = False

    Try

      ' When no topic holds an attachment of this file name, the Apps folder topic and the app
      ' folder topic are found or created, and a new node is queued with a Nothing attachment so
      ' the loop below adds the file.
      If Not DocumentFindAttachment(m_Document, True, o_FileInfo.Name, m_AttachmentTopicList, i_AttachmentList, m_AttachmentList) Then

        ' Find or create the Apps folder in this Document
        m_AppsFolderTopic = Nothing
        For Each m_AppTopicTemp As Mindjet.MindManager.Interop.Topic In m_Document.CentralTopic.AllSubTopics
          If TopicGetLocation(m_AppTopicTemp, s_Location) Then
            ' The Apps folder is recognised by an exact, case-sensitive match of its location
            ' against the wrapped my.apps token, while the app folder below it is matched against
            ' the app name ignoring case.
            If s_Location = StringWrapToken("my.apps", False) Then
              m_AppsFolderTopic = m_AppTopicTemp
              Exit For
            End If
          End If

        Next

        If m_AppsFolderTopic Is Nothing Then
          m_AppsFolderTopic = TopicInsertInstallerNode(m_Document.CentralTopic, EnumConfigElementType.cet_FolderInstallNode, My.Resources.T_AppsFolder)
          TopicSetConfigPropertyAsString(m_AppsFolderTopic, "location", StringWrapToken("my.apps", False), False, False)
          ' The Apps folder is marked as not uninstallable and the app folder below it as
          ' uninstallable. DocumentFindAppFolder reads canUninstall from the app folder node to
          ' decide whether AppUninstall may remove the folder.
          TopicAssertCustomProperty(m_AppsFolderTopic, "canUninstall", False, False, True, True)
        End If

        ' Find or create the App app folder in this Document
        m_AppFolderTopic = Nothing
        For Each m_AppTopicTemp As Mindjet.MindManager.Interop.Topic In m_AppsFolderTopic.AllSubTopics
          If TopicGetLocation(m_AppTopicTemp, s_Location) Then
            If String.Compare(s_Location, s_AppName, True) = 0 Then
              m_AppFolderTopic = m_AppTopicTemp
              Exit For
            End If
          End If

        Next

        If m_AppFolderTopic Is Nothing Then
          m_AppFolderTopic = TopicInsertInstallerNode(m_AppsFolderTopic, EnumConfigElementType.cet_FolderInstallNode, s_AppName)
          TopicSetConfigPropertyAsString(m_AppFolderTopic, "location", s_AppName, False, False)
          TopicAssertCustomProperty(m_AppFolderTopic, "canUninstall", True, False, False, True)
        End If

        ' Create a new Topic with an unattached file and add it
        m_AttachmentTopicList.Add(TopicInsertInstallerNode(m_AppFolderTopic, EnumConfigElementType.cet_FileInstallNode, o_FileInfo.Name))
        ' The placeholders keep the three lists the same length; a Nothing attachment with index
        ' -1 tells the loop below to add the file.
        m_AttachmentList.Add(Nothing)
        i_AttachmentList.Add(-1)
      End If

      ' Each matched topic is handled on its own, so a file attached under several topics is
      ' refreshed in each of them and counted once per topic.
      For i_Index = 0 To m_AttachmentList.Count - 1
        If m_AttachmentList(i_Index) IsNot Nothing Then
          SessionLogLineAppend(s_Log, StringQuote(m_AttachmentList(i_Index).FileName), True)

          ' The stored timestamp is the one AttachmentTimestampWrite saved on this topic during an
          ' earlier export, and it is compared with the disk file's UTC write time.
          d_AttachmentModified = AttachmentTimestampRead(m_AttachmentTopicList(i_Index), o_FileInfo.Name)
          l_DateDiff = DateDiff(DateInterval.Second, d_AttachmentModified, o_FileInfo.LastWriteTime.ToUniversalTime)

          ' Only a disk file at least five seconds newer replaces the attachment. A stored time of
          ' 10:00:00 against a disk time of 10:00:04 gives 4, so the attachment is kept; 10:00:07
          ' gives 7 and it is replaced. A negative difference, meaning the attachment is newer,
          ' also keeps it.
          If l_DateDiff >= 5 Then
            SessionLogLineAppend(s_Log, String.Format("DateDiff = {0}s", l_DateDiff.ToString), False)
            b_AttachmentUpdatable = True

            ' A blocked topic needs the user's permission before its attachment is replaced; if
            ' permission is refused, the old attachment stays and nothing is counted.
            If TopicIsBlocked(m_AttachmentTopicList(i_Index)) Then
              b_AttachmentUpdatable = GetOverwritePermission(String.Format("Update blocked attached file {0}?", m_AttachmentList(i_Index).FileName), b_Permission)
            End If

            If b_AttachmentUpdatable Then
              SessionLogLineAppend(s_Log, "Replaced", False)
              ' Removal uses the stored 1-based index. Resetting the entries to Nothing and -1
              ' sends the item to the add step below, so a replacement is a removal followed by a
              ' fresh attach.
              m_AttachmentTopicList(i_Index).Attachments.Remove(i_AttachmentList(i_Index))
              m_AttachmentList(i_Index) = Nothing
              i_AttachmentList(i_Index) = -1
            End If
          Else
            SessionLogLineAppend(s_Log, "DateDiff < 5s", False)
          End If

        End If

        ' This step is reached for new nodes and for replaced attachments. The disk write time in
        ' UTC is stored with the attachment so the next export compares against it, and the file
        ' is added to the caller's count and list.
        If m_AttachmentList(i_Index) Is Nothing Then
          m_AttachmentList(i_Index) = m_AttachmentTopicList(i_Index).Attachments.Add(o_FileInfo.FullName)
          SessionLogLineAppend(s_Log, AttachmentTimestampWrite(m_AttachmentTopicList(i_Index), o_FileInfo.Name, o_FileInfo.LastWriteTime.ToUniversalTime), False)
          i_UpdatedItems += 1
          s_UpdatedItems &= String.Format("{0}  File: {1} ({2} UTC)", vbCrLf, o_FileInfo.Name, CStr(o_FileInfo.LastWriteTime.ToUniversalTime))
          AppFileExport = True
        End If

      Next

      ' The log built for all matches of this file is posted once, after the loop.
      SessionLogPost(1, "AppExportFile()", s_Log)

    Catch ex As Exception
      ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod().Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
    Finally
      ' The lists hold interop references, and clearing them in Finally drops those references
      ' whether the export succeeded or threw.
      m_AttachmentTopicList.Clear()
      m_AttachmentTopicList = Nothing
      m_AttachmentList.Clear()
      m_AttachmentList = Nothing
      i_AttachmentList.Clear()
      i_AttachmentList = Nothing
      m_AppsFolderTopic = Nothing
      m_AppFolderTopic = Nothing
    End Try

  End Function 'AppFileExport

#Region "Installer nodes clean"

  ''' <summary>
  ''' Removes file install nodes whose attachments no longer exist on disk. Called with m_Topic
  ''' Nothing, it starts at the central topic, takes the app folder path from DocumentFindAppFolder
  ''' and returns False at once when none is found. Recursive calls receive the path of their
  ''' subtree and return True when this topic or one below it was deleted.
  ''' </summary>
  Friend Function CleanFileInstallerNodes(
                                         m_Document As Mindjet.MindManager.Interop.Document,
                                         m_Topic As Mindjet.MindManager.Interop.Topic,
                                         s_Path As String,
                                         ByRef i_RemovedFiles As Integer,
                                         ByRef s_RemovedFiles As String
                                         ) As Boolean

    Dim s_Filename As String
    Dim i_ElementType As EnumConfigElementType
    Dim b_TopicAlteredPass As Boolean
    Dim i_Index As Integer
    Dim b_CanUninstallAppFolder As Boolean = False

    CleanFileInstallerNodes = False

    ' Start from the root topic
    If m_Topic Is Nothing Then
      m_Topic = m_Document.CentralTopic
      s_Path = String.Empty

      ' DocumentFindAppFolder writes the resolved app folder path into s_Path, and every recursive
      ' call below inherits that path.
      If Not DocumentFindAppFolder(m_Document, m_Topic, s_Path, b_CanUninstallAppFolder, 0) Then
        Exit Function
      End If
    End If
    ' Test whether the topic is blocked
    If Not TopicIsBlocked(m_Topic) Then
      ' An empty path means no install location is known, so the topic and its subtree are left
      ' untouched.
      If s_Path.Length > 0 Then
        i_ElementType = TopicGetConfigElementType(m_Topic)

        Select Case i_ElementType
          Case EnumConfigElementType.cet_AppInstallNode, EnumConfigElementType.cet_FolderInstallNode
            If i_ElementType = EnumConfigElementType.cet_FolderInstallNode Then
              ' Only folder nodes extend the path; app install nodes pass their parent's path to
              ' their subtopics unchanged.
              Call TopicUpdateInstallPath(m_Topic, s_Path)
            End If

            ' Try the processing again after any alteration to the instance collection
            b_TopicAlteredPass = True
            ' Deleting a subtopic changes the collection being enumerated, so the For Each stops
            ' after the first reported deletion and a new pass starts from the first subtopic.
            ' Every pass that repeats has deleted at least one topic, so the loop ends once a full
            ' pass deletes nothing.
            While b_TopicAlteredPass
              b_TopicAlteredPass = False

              ' Clean the subtopics of the install node
              For Each m_Subtopic As Mindjet.MindManager.Interop.Topic In m_Topic.AllSubTopics
                If CleanFileInstallerNodes(m_Document, m_Subtopic, s_Path, i_RemovedFiles, s_RemovedFiles) Then
                  CleanFileInstallerNodes = True
                  b_TopicAlteredPass = True
                  Exit For

                End If
              Next

            End While


          Case EnumConfigElementType.cet_FileInstallNode
            Call TopicUpdateInstallPath(m_Topic, s_Path)

            ' Attachments are checked against s_Path combined with each attachment's file name.
            ' Removing one shifts the 1-based indexes, so the scan restarts after each removal
            ' until a full scan removes nothing.
            If m_Topic.Attachments.Count > 0 Then
              b_TopicAlteredPass = True
              While b_TopicAlteredPass
                b_TopicAlteredPass = False

                For i_Index = 1 To m_Topic.Attachments.Count
                  s_Filename = m_Topic.Attachments.Item(i_Index).FileName
                  If Not System.IO.File.Exists(System.IO.Path.Combine(s_Path, s_Filename)) Then
                    i_RemovedFiles += 1
                    s_RemovedFiles &= String.Format("{0}  File: {1}", vbCrLf, s_Filename)
                    m_Topic.Attachments.Remove(i_Index)
                    b_TopicAlteredPass = True
                    Exit For
                  End If

                Next i_Index
              End While
            End If

            ' In case no attachments or they have all now been deleted
            If m_Topic.Attachments.Count = 0 Then
              ' A file node left with no attachments is deleted and reported to the caller as an
              ' alteration; this includes a node that had no attachments to begin with.
              m_Topic.Delete()
              CleanFileInstallerNodes = True
            End If


        End Select

      End If

    End If

  End Function 'CleanFileInstallerNodes

  ''' <summary>
  ''' Searches the topic tree for the app folder in three states. State 0 looks for a folder install
  ''' node whose trimmed location equals the my.apps token, ignoring case. State 1 treats the next
  ''' folder install node below it as the app folder, and state 2 ends the search. On a match,
  ''' s_Path holds the resolved Apps path joined with the app folder's location, and
  ''' b_CanUninstallAppFolder holds the folder's canUninstall value, or True when the property is
  ''' absent.
  ''' </summary>
  Private Function DocumentFindAppFolder(
                                        m_Document As Mindjet.MindManager.Interop.Document,
                                        m_Topic As Mindjet.MindManager.Interop.Topic,
                                        ByRef s_Path As String,
                                        ByRef b_CanUninstallAppFolder As Boolean,
                                        Optional ByVal i_AppFolderStatus As Integer = 0
                                        ) As Boolean

    ' 0: no app folder has been found in the Document
    ' 1: an app folder has been found in the Document and properties have been updated with its details, and its subtopics are being processed
    ' 2: an app folder has been found in the Document and properties have been updated with its details, and its path sub-topics are being updated

    Dim i_ElementType As EnumConfigElementType

    DocumentFindAppFolder = False

    ' Start from the root topic if not supplied
    If m_Topic Is Nothing Then
      m_Topic = m_Document.CentralTopic
      i_AppFolderStatus = 0
    End If
    ' Test whether the topic is blocked
    If Not TopicIsBlocked(m_Topic) Then
      i_ElementType = TopicGetConfigElementType(m_Topic)

      ' If this part of Document has been registered appropriately - collect its details and run the upgrade process on its subtopics
      If i_AppFolderStatus <> 2 Then
        ' Only app install and folder install nodes are examined or descended into; any other type
        ' ends the search on that branch, including a central topic of another type.
        If i_ElementType = EnumConfigElementType.cet_AppInstallNode OrElse i_ElementType = EnumConfigElementType.cet_FolderInstallNode Then

          If i_ElementType = EnumConfigElementType.cet_FolderInstallNode Then
            Select Case i_AppFolderStatus
              Case 0
                If TopicHasCustomProperty(m_Topic, "location") AndAlso TopicGetConfigPropertyAsString(m_Topic, "location").Trim.ToUpper = StringWrapToken("my.apps", False).ToUpper Then
                  ' Collect the details of this app folder (but only for appropriate folders)
                  Call TopicUpdateInstallPath(m_Topic, s_Path)

                  ' Moving to state 1 and jumping past the state-1 case means the app folder is
                  ' sought among the Apps folder's own subtopics.
                  i_AppFolderStatus = 1
                  GoTo SkipMatch

                End If

              Case 1
                ' Collect the details of this app folder
                Call TopicUpdateInstallPath(m_Topic, s_Path)

                If TopicHasCustomProperty(m_Topic, "canUninstall") Then
                  b_CanUninstallAppFolder = TopicGetPropertyValueAsBoolean(m_Topic, "canUninstall", False)
                Else
                  b_CanUninstallAppFolder = True
                End If

                ' State 2 stops this node's subtopics from being searched. The state is passed by
                ' value, so siblings visited after this one still see state 1, while s_Path and
                ' b_CanUninstallAppFolder are passed by reference and shared by the whole search.
                i_AppFolderStatus = 2
                DocumentFindAppFolder = True

            End Select

          End If

SkipMatch:

          ' If the folder details haven't been found yet
          If i_AppFolderStatus <> 2 Then
            ' Process subtopics
            For Each m_Subtopic As Mindjet.MindManager.Interop.Topic In m_Topic.AllSubTopics
              If DocumentFindAppFolder(m_Document, m_Subtopic, s_Path, b_CanUninstallAppFolder, i_AppFolderStatus) Then
                DocumentFindAppFolder = True
              End If
            Next
          End If

        End If
      End If

    End If

  End Function

  ''' <summary>
  ''' Returns True only for an installer map. In that case b_DisabledOnInstall takes the central
  ''' topic's disabledOnInstall value, or False when unset; otherwise the caller's value is left as
  ''' it was.
  ''' </summary>
  Private Function DocumentFindDisabledOnInstall(
      m_Document As Mindjet.MindManager.Interop.Document,
      ByRef b_DisabledOnInstall As Boolean) As Boolean

    DocumentFindDisabledOnInstall = False

    ' If this Document is a registered installer
    If DocumentIsInstallerMap(m_Document) Then
      b_DisabledOnInstall = TopicGetPropertyValueAsBoolean(m_Document.CentralTopic, "disabledOnInstall", False)
      DocumentFindDisabledOnInstall = True
    End If

  End Function

  ''' <summary>
  ''' Takes the app name from the central topic's name property. When that is blank, it falls back
  ''' to the location of the first topic under the Apps folder topic that has a location property.
  ''' s_AppName is written only when a non-empty name was found, and the result is False for any
  ''' document that is not an installer map.
  ''' </summary>
  Friend Function DocumentFindAppName(m_Document As Mindjet.MindManager.Interop.Document, ByRef s_AppName As String) As Boolean

    Dim s_Location As String = String.Empty

    DocumentFindAppName = False

    ' Find an appName property in this Document
    If DocumentIsInstallerMap(m_Document) Then

      ' Use the App name property in the central topic
      s_Location = TopicGetConfigPropertyAsString(m_Document.CentralTopic, "name")

      ' If Document has a blank App name property in the central topic
      If String.IsNullOrEmpty(s_Location) Then

        ' In case app name isn't delivered because e.g. this is a simple installer Document
        ' Search for the name of the containing App

        For Each m_Subtopic As Mindjet.MindManager.Interop.Topic In m_Document.CentralTopic.AllSubTopics
          If Not TopicIsBlocked(m_Subtopic) Then
            If TopicHasCustomProperty(m_Subtopic, "location") Then
              ' This comparison is exact and case-sensitive, unlike the one in
              ' DocumentFindAppFolder. Blocked first-level subtopics are skipped, but the
              ' second-level topics are not checked for blocking.
              If TopicGetConfigPropertyAsString(m_Subtopic, "location") = StringWrapToken("my.apps", False) Then
                For Each m_Subsubtopic As Mindjet.MindManager.Interop.Topic In m_Subtopic.AllSubTopics
                  If TopicHasCustomProperty(m_Subsubtopic, "location") Then
                    s_Location = TopicGetConfigPropertyAsString(m_Subsubtopic, "location")
                    Exit For
                  End If
                Next
              End If
            End If

          End If

          ' Exit because only one location can be read
          If s_Location.Length > 0 Then
            ' For example, a blank name with an Apps folder whose first located child has the
            ' location Sales yields Sales and ends the outer loop.
            Exit For

          End If

        Next

      End If

      ' If a folder path string has been derived from parsing tokens under a node with its tokens having been appended
      If Not String.IsNullOrEmpty(s_Location) Then

        ' Output the path
        s_AppName = s_Location
        DocumentFindAppName = True
      End If

    End If

  End Function


  ''' <summary>
  ''' Walks the tree from the central topic when m_Topic is Nothing and flags file install nodes
  ''' whose files are gone. A file node whose own location resolves to a missing folder is counted
  ''' as a removed folder and makes the result True. Otherwise the first attachment missing from the
  ''' folder is counted and the topic is blocked with TopicBlock. The result reflects only this
  ''' topic, because recursive results are discarded.
  ''' </summary>
  Private Function BlockOrphanedFiles(
                                     m_Document As Mindjet.MindManager.Interop.Document,
                                     m_Topic As Mindjet.MindManager.Interop.Topic,
                                     s_Path As String,
                                     ByRef i_RemovedItems As Integer,
                                     ByRef s_RemovedItems As String) As Boolean

    Dim i_ElementType As EnumConfigElementType
    Dim s_Filename As String
    Dim i_Index As Integer
    Dim b_Proceed As Boolean = True

    BlockOrphanedFiles = False

    ' Start from the root topic
    If m_Topic Is Nothing Then
      m_Topic = m_Document.CentralTopic
    End If
    ' Test whether the topic is blocked
    If Not TopicIsBlocked(m_Topic) Then
      i_ElementType = TopicGetConfigElementType(m_Topic)

      Select Case i_ElementType
        Case EnumConfigElementType.cet_AppInstallNode, EnumConfigElementType.cet_FolderInstallNode
          If i_ElementType = EnumConfigElementType.cet_FolderInstallNode Then
            Call TopicUpdateInstallPath(m_Topic, s_Path)
          End If

        Case EnumConfigElementType.cet_FileInstallNode

          ' Try a folder first
          If TopicUpdateInstallPath(m_Topic, s_Path) AndAlso Not System.IO.Directory.Exists(s_Path) Then
            i_RemovedItems += 1
            s_RemovedItems &= String.Format("{0}  Folder: {1}", vbCrLf, s_Path)
            BlockOrphanedFiles = True

          End If

          ' A missing folder skips the attachment check, and in that branch the topic is not
          ' blocked.
          If Not BlockOrphanedFiles Then

            ' In any atached files are appropriately configured
            For i_Index = 1 To m_Topic.Attachments.Count
              s_Filename = m_Topic.Attachments.Item(i_Index).FileName
              If Not System.IO.File.Exists(System.IO.Path.Combine(s_Path, s_Filename)) Then
                i_RemovedItems += 1
                s_RemovedItems &= String.Format("{0}  File: {1}", vbCrLf, s_Filename)
                ' Blocking stops at the first missing attachment, so a node with several missing
                ' files adds only one to the count.
                TopicBlock(m_Topic)
                Exit For
              End If

            Next i_Index

          End If

          ' File install nodes are leaves of this walk. Every other unblocked topic, install node
          ' or not, has its subtopics visited with the path it was given.
          b_Proceed = False


      End Select

      If b_Proceed Then
        For Each m_Subtopic As Mindjet.MindManager.Interop.Topic In m_Topic.AllSubTopics
          BlockOrphanedFiles(m_Document, m_Subtopic, s_Path, i_RemovedItems, s_RemovedItems)
        Next
      End If


    End If

  End Function 'BlockOrphanedFiles

#End Region 'Installer nodes clean

#Region "Find functions"

  ''' <summary>
  ''' Clears the three caller lists, then fills them in step. For each topic in the document, with
  ''' filtered topics included when requested, the first attachment whose file name matches ignoring
  ''' case is recorded together with its 1-based index. A Nothing document or an empty name returns
  ''' False with empty lists.
  ''' </summary>
  Private Function DocumentFindAttachment(m_Document As Mindjet.MindManager.Interop.Document,
                                          b_IncludeFiltered As Boolean,
                                          s_Filename As String,
                                          ByRef m_FileTopics As Generic.List(Of Mindjet.MindManager.Interop.Topic),
                                          ByRef i_AttachmentIndexes As Generic.List(Of Integer),
                                          ByRef m_Attachments As Generic.List(Of Mindjet.MindManager.Interop.Attachment)
                                          ) As Boolean

    m_FileTopics.Clear()
    i_AttachmentIndexes.Clear()
    m_Attachments.Clear()

    If m_Document IsNot Nothing AndAlso Not String.IsNullOrEmpty(s_Filename) Then
      For Each m_Topic As Mindjet.MindManager.Interop.Topic In m_Document.Range(Mindjet.MindManager.Interop.MmRange.mmRangeAllTopics, b_IncludeFiltered)
        For i_Attachment As Integer = 1 To m_Topic.Attachments.Count
          If String.Compare(m_Topic.Attachments(i_Attachment).FileName, s_Filename, True) = 0 Then
            m_FileTopics.Add(m_Topic)
            m_Attachments.Add(m_Topic.Attachments(i_Attachment))
            i_AttachmentIndexes.Add(i_Attachment)
            Exit For ' can only be one attachment one topic to keep indexes sync
          End If

        Next
      Next
    End If

    Return m_Attachments.Count > 0

  End Function


#End Region 'Find functions

#Region "Installation methods"

  ''' <summary>
  ''' Installs an app from its sharing map. Pre-install text and RTF are shown, then a removal pass
  ''' and an install pass run over the central topic's subtopics. The map is saved into the app
  ''' folder, the timestamps and disabled state are recorded, apps are reloaded when anything
  ''' changed, and post-install files run. Returns True unless an exception is thrown or the base
  ''' app fails to reload; a cancelled pre-install still returns True.
  ''' </summary>
  Friend Function DocumentInstall(m_Document As Mindjet.MindManager.Interop.Document,
                                  s_AppName As String) As Boolean

    Dim s_SharingMapPath As String
    Dim b_DisabledOnInstall As Boolean = False
    Dim b_Cancelled As Boolean
    Dim b_Permission As TriState = TriState.UseDefault
    Dim i_FoundFiles As Integer = 0
    Dim i_InstalledFiles As Integer = 0
    Dim i_UninstalledFiles As Integer = 0
    Dim b_ReloadOnCompletion As Boolean = False
    Dim d_LastInstall As Date = Date.MinValue
    Dim d_NewestFile1 As Date = Date.MinValue
    Dim d_NewestFile2 As Date = Date.MinValue
    Dim s_Document As String
    Dim i_Pass As Integer

    Dim o_App As App = Nothing

    DocumentInstall = True

    Try

      ' If an app is registered under this caption it is used; otherwise GetTemporaryApp builds
      ' one from the map for the pre-install dialogs.
      If o__CommonAppInfos.HasItemByCaption(s_AppName) Then
        o_App = o__CommonAppInfos.ItemByCaption(s_AppName).App
      Else
        Call GetTemporaryApp(m_Document, o_App)
      End If

      CommonFormAppendLine(String.Format(String.Format(My.Resources.AppStudio.T_Installer_Starting, vbCrLf, StringQuote(s_AppName))), InfoForm.EnumInfoFormType.ift_Info)

      Call DocumentFindDisabledOnInstall(m_Document, b_DisabledOnInstall)

      ' The app folder is the resolved my.apps location joined with the app name; the timestamp
      ' file and the saved map are both kept there.
      s_SharingMapPath = IO.Path.Combine(o__BaseApp.TextTokens.StringResolveThis(StringWrapToken("my.apps", False), False, False), s_AppName)
      ' Extract the timestamp references from the timestamp file
      ' If it exists or the recorded date/time will be null
      Call TimestampFileRead(s_SharingMapPath, d_LastInstall, d_NewestFile1)
      ' d_NewestFile1 stays fixed as this run's threshold. d_NewestFile2 starts from it and is
      ' raised by each written attachment with a later timestamp, and it is what gets stored at
      ' the end.
      d_NewestFile2 = d_NewestFile1

      SessionLogPost(1, "DocumentInstall()", String.Format("s_AppName:""{0}"" d_LastInstall:{1} d_NewestFile1:{2}", s_AppName, d_LastInstall.ToString("s"), d_NewestFile1.ToString("s")))

      b_Cancelled = False
      CommonFormAppendLine(My.Resources.AppStudio.T_Installer_Preinstalling, InfoForm.EnumInfoFormType.ift_Info)
      ' Both pre-install calls run even when the first is cancelled, so a user who cancels the
      ' text dialogs still sees the RTF ones before the install is abandoned.
      If Not HandlePrePostInstall(m_Document.CentralTopic, True, False, False, ".txt", "", o_App) Then
        b_Cancelled = True
      End If

      If Not HandlePrePostInstall(m_Document.CentralTopic, True, False, False, ".rtf", "", o_App) Then
        b_Cancelled = True
      End If
      ' A temporary app read from the map ends here: its registered events would hold back the installed app's
      If o_App IsNot Nothing AndAlso Not o__CommonAppInfos.HasItemByCaption(s_AppName) Then o_App.Dispose()

      If b_Cancelled Then
        CommonFormAppendLine(String.Format(My.Resources.AppStudio.T_Installer_Cancelled, vbCrLf, StringQuote(s_AppName)), InfoForm.EnumInfoFormType.ift_Info)

      Else
        ' Pass 0 removes files of uninstall nodes, pass 1 installs the attached files
        b_ReloadOnCompletion = False

        ' Pass 0 runs over the whole tree before pass 1 starts, so when an uninstall node and an
        ' install node name the same file, the file is removed and then written again.
        For i_Pass = 0 To 1
          For Each m_Subtopic As Mindjet.MindManager.Interop.Topic In m_Document.CentralTopic.AllSubTopics
            If TopicInstall(m_Subtopic, i_Pass, "", d_LastInstall, d_NewestFile1, d_NewestFile2, b_Permission, i_FoundFiles, i_InstalledFiles, i_UninstalledFiles) Then
              b_ReloadOnCompletion = True
            End If
          Next
        Next


        ' Update the package state to permit installation
        If o__CommonAppInfos.DisabledApps.ContainsApp(s_AppName) <> b_DisabledOnInstall Then
          o__CommonAppInfos.DisabledApps.Update(s_AppName, b_DisabledOnInstall)
          o__CommonAppInfos.DisabledApps.Save()
          b_ReloadOnCompletion = True
        End If

        ' write the file back with a new timestamp so it equates to a date of installation, or a date by which all files have been looked at in the folder
        s_Document = String.Format("{0} App Sharing Map", s_AppName) & ".mmap"
        s_Document = IO.Path.Combine(s_SharingMapPath, s_Document)
        ' The modified flag is captured before SaveAs and cleared afterwards only if the document
        ' was unmodified beforehand, so this save never hides edits the user had not yet saved.
        Dim b_IsModified As Boolean = m_Document.IsModified
        m_Document.SaveAs(s_Document, True)
        If Not b_IsModified AndAlso m_Document.IsModified Then
          m_Document.SetModified(False)
        End If
        ' The saved map counts as one installed file in the reported totals.
        i_InstalledFiles += 1
        CommonFormAppendLine(String.Format(My.Resources.AppStudio.T_Installer_FileUpdated, vbCrLf, s_Document), InfoForm.EnumInfoFormType.ift_Info)

        ' Save the timestamps
        If d_NewestFile2 = Date.MinValue Then
          ' When neither the timestamp file nor any written attachment supplied a date, the
          ' current UTC time is stored as the newest-file date.
          d_NewestFile2 = Now.ToUniversalTime
        End If
        ' The current UTC time and the newest-file date are written to the same folder that
        ' TimestampFileRead was given at the start of this run.
        Call TimestampFileWrite(s_SharingMapPath, Now.ToUniversalTime, d_NewestFile2)

        ' If necessary -
        '   re-cache the installed apps
        '   reload the base app
        If b_ReloadOnCompletion Then
          ' Do the common load file routine
          CommonFormAppendLine(My.Resources.AppStudio.T_Installer_Reloading, InfoForm.EnumInfoFormType.ift_Info)
          ' Reloading happens only when a file was written or removed or the disabled state
          ' changed. A failed base-app reload makes the result False but does not stop the
          ' post-install steps.
          o__CommonAppInfos.Reload("", False)

          If Not AdminActionReloadBaseApp(False) Then
            DocumentInstall = False
          End If

        End If

        ' Report totals
        CommonFormAppendLine(String.Format(My.Resources.AppStudio.T_Installer_Report, vbCrLf, i_FoundFiles.ToString, i_InstalledFiles.ToString, i_UninstalledFiles.ToString), InfoForm.EnumInfoFormType.ift_Info)

        CommonFormAppendLine(My.Resources.AppStudio.T_Installer_Postinstalling, InfoForm.EnumInfoFormType.ift_Info)
        ' Post-install steps run only when an app is registered under this caption. Their order is
        ' HTML, maps, macros (only when MindManager has macro support), text, RTF, and then the
        ' app-installed event.
        If o__CommonAppInfos.HasItemByCaption(s_AppName) Then
          o_App = o__CommonAppInfos.ItemByCaption(s_AppName).App
          ' Run .html files first
          Call HandlePrePostInstall(m_Document.CentralTopic, False, True, False, ".html", s_AppName, o_App)

          ' Show Map files in appropriate reading order but don't activate the first one - this returns control to the shell
          Call HandlePrePostInstall(m_Document.CentralTopic, False, True, False, ".mmap", s_AppName, o_App)

          ' Run Macro files
          If MindManagerHasMacros() Then
            Call HandlePrePostInstall(m_Document.CentralTopic, False, True, False, ".mmbas", s_AppName, o_App)
          End If

          ' Show text and RTF files
          Call HandlePrePostInstall(m_Document.CentralTopic, False, True, False, ".txt", s_AppName, o_App)
          Call HandlePrePostInstall(m_Document.CentralTopic, False, True, False, ".rtf", s_AppName, o_App)

          Call o_App.EventHandle(EnumEventType.evt_AppInstalled, Nothing, Nothing, False, enumEventHandling.evh_Now, "")
        End If

        CommonFormAppendLine(String.Format(My.Resources.AppStudio.T_Installer_Finishing, vbCrLf, StringQuote(s_AppName)), InfoForm.EnumInfoFormType.ift_Info)

        ' If an installer and not part of an explicit database export, it must be being run with the intention of loading an app
        Call AppSetAsMRU(s_AppName)

      End If

    Catch ex As Exception
      ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod().Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
      DocumentInstall = False

    Finally
      o_App = Nothing

    End Try

  End Function

  ''' <summary>
  ''' Installs or removes the files of one node, then recurses into every subtopic of an unblocked
  ''' topic, whatever its type, passing on the path as extended by this node. Pass 1 writes the
  ''' attachments of file install nodes; pass 0 deletes the files named by file uninstall nodes.
  ''' Returns True when this node or any node below it wrote or deleted a file.
  ''' </summary>
  Private Function TopicInstall(
      m_Topic As Mindjet.MindManager.Interop.Topic,
      i_Pass As Integer,
      s_Path As String,
      d_LastInstall As Date,
      d_NewestFile1 As Date,
      ByRef d_NewestFile2 As Date,
      ByRef b_Permission As TriState,
      ByRef i_FoundFiles As Integer,
      ByRef i_InstalledFiles As Integer,
      ByRef i_UninstalledFiles As Integer) As Boolean

    ' Parameters:
    ' d_LastInstall is the date of the previous installation read from the timestamp file in the app folder.
    ' d_NewestFile1 is the date of the newest file found in the previous release of the app, read from the timestamp file,
    ' to determine whether a newer version of a file exists in this release.

    Dim e_ElementType As EnumConfigElementType
    Dim b_Write As Boolean
    Dim b_WriteFileExists As Boolean
    Dim s_Filename As String
    Dim s_ExtractPath As String
    Dim b_ReadOnly As Boolean = False
    Dim e_UpdateExisting As enumUpdateExisting = enumUpdateExisting.rep_Ask
    Dim d_AttachmentModified As Date
    Dim b_AttachmentModified As Boolean
    Dim d_DiskFileModified As Date
    Dim b_DiskFileModified As Boolean
    Dim d_DiskFileCreated As Date
    Dim m_Attachment As Mindjet.MindManager.Interop.Attachment = Nothing
    Dim s_Log As String = String.Empty

    TopicInstall = False

    If Not TopicIsBlocked(m_Topic) Then
      e_ElementType = TopicGetConfigElementType(m_Topic)

      If e_ElementType = EnumConfigElementType.cet_FolderInstallNode Or e_ElementType = EnumConfigElementType.cet_FileInstallNode Or e_ElementType = EnumConfigElementType.cet_FileUninstallNode Then

        ' If an Install Path token is registered then update the checking path according to the topic's sister path tokens
        If TopicUpdateInstallPath(m_Topic, s_Path) Then
          ' If path is writeable, test if it exists
          If Not AppIsReadWrite(s_Path) AndAlso Not System.IO.Directory.Exists(s_Path) Then
            System.IO.Directory.CreateDirectory(s_Path)
          End If
        End If

        ' Writing needs a non-empty path that exists after the creation step above, so a file node
        ' with no resolved location anywhere above it is skipped.
        If i_Pass = 1 And e_ElementType = EnumConfigElementType.cet_FileInstallNode _
                    AndAlso m_Topic.Attachments.Count > 0 AndAlso Len(s_Path) > 0 _
                    AndAlso System.IO.Directory.Exists(s_Path) Then

          b_ReadOnly = TopicGetPropertyValueAsBoolean(m_Topic, "readOnly", False)
          ' readOnly and updateExisting are read once per node and apply to every attachment on
          ' it.
          e_UpdateExisting = StringToUpdateExisting(TopicGetPropertyValueAsString(m_Topic, "updateExisting", ""))

          For Each m_Attachment In m_Topic.Attachments
            i_FoundFiles += 1

            If AppIsReadWrite(s_Path) Then
              SessionLogLineAppend(s_Log, String.Format("{0} blocked for install", StringQuote(s_Path)), True)

            Else
              s_ExtractPath = IO.Path.Combine(s_Path, IO.Path.GetFileName(m_Attachment.FileName))
              SessionLogLineAppend(s_Log, "File " & StringQuote(s_ExtractPath), False)

              b_Write = True
              b_WriteFileExists = IO.File.Exists(s_ExtractPath)

              If b_WriteFileExists Then
                SessionLogLineAppend(s_Log, String.Format("{0}: {1}", "updateExisting", UpdateExistingToString(e_UpdateExisting)), False)

                d_AttachmentModified = AttachmentTimestampRead(m_Topic, m_Attachment.FileName)
                ' The attachment counts as newer when its stored timestamp is later than
                ' d_NewestFile1. If TimestampFileRead left d_NewestFile1 at Date.MinValue, any
                ' attachment with a later timestamp counts as newer.
                b_AttachmentModified = d_AttachmentModified > d_NewestFile1
                SessionLogLineAppend(s_Log, String.Format("d_AttachmentModified:{0} b_AttachmentModified:{1}", d_AttachmentModified.ToString("s"), b_AttachmentModified.ToString), False)

                d_DiskFileCreated = FileInstalledTime(s_ExtractPath, d_LastInstall)
                SessionLogLineAppend(s_Log, String.Format("d_DiskFileCreated:{0}", d_DiskFileCreated.ToString("s")), False)
                d_DiskFileModified = IO.File.GetLastWriteTime(s_ExtractPath).ToUniversalTime
                ' The disk file counts as edited when it was written at least five seconds after
                ' FileInstalledTime. Installed at 09:00:00 and last written at 09:00:03 gives 3,
                ' so it is unedited; a write at 09:01:00 gives 60, so it is edited.
                b_DiskFileModified = DateDiff(DateInterval.Second, d_DiskFileCreated, d_DiskFileModified) >= 5
                SessionLogLineAppend(s_Log, String.Format("d_DiskFileModified:{0} b_DiskFileModified:{1}", d_DiskFileModified.ToString("s"), b_DiskFileModified.ToString), False)

                ' Never keeps the disk file and Always overwrites it. Noedit overwrites only when
                ' the attachment is newer and the file is unedited. Any other setting asks before
                ' overwriting an edited file, and otherwise overwrites only when the attachment is
                ' newer.
                Select Case e_UpdateExisting
                  Case enumUpdateExisting.rep_Never
                    b_Write = False

                  Case enumUpdateExisting.rep_Always
                    b_Write = True

                  Case enumUpdateExisting.rep_Noedit
                    b_Write = b_AttachmentModified And Not b_DiskFileModified

                  Case Else
                    ' There are no "update" files for this app, but if the file has been modified since installation
                    ' I should warn of the risk of overwriting between updates.
                    If b_DiskFileModified Then
                      b_Write = GetOverwritePermission(String.Format(My.Resources.AppStudio.T_Installer_OverwritePrompt, vbCrLf, s_ExtractPath, d_DiskFileModified.ToString), b_Permission)
                    Else
                      b_Write = b_AttachmentModified
                    End If

                End Select
              Else
                ' A file that does not exist yet keeps b_Write True and is written whatever
                ' updateExisting says.
                SessionLogLineAppend(s_Log, "Does not exist", False)
              End If

              If b_Write Then
                ' If the attachment is more recent than the newest file of the previous version of the app,
                ' redefine the datethreshold for subsequent files
                d_AttachmentModified = AttachmentTimestampRead(m_Topic, m_Attachment.FileName)

                ' d_NewestFile2 is only ever raised, by attachments actually written, so it ends
                ' at the later of the previous threshold and the newest written attachment. The
                ' read-only flag is then cleared so an existing locked file can be replaced; the
                ' creation time is set to now in UTC, and the topic's readOnly setting is applied
                ' last.
                If DateDiff(DateInterval.Second, d_NewestFile2, d_AttachmentModified) > 0 Then
                  d_NewestFile2 = d_AttachmentModified
                End If

                ' Make sure it'll be writeable if it pre-exists
                Call FileSetReadOnly(s_ExtractPath, False)

                ' Save the file to the target directory in Windows Explorer.
                m_Attachment.SaveAs(s_ExtractPath)
                ' Ensure the installed file's creation date is NOW so Explorer sorting works by installation date
                IO.File.SetCreationTimeUtc(s_ExtractPath, Now.ToUniversalTime)

                ' Mark if the file is read only the file and lock the Windows file if so required
                Call FileSetReadOnly(s_ExtractPath, b_ReadOnly)

                ' Report a successful file installation
                i_InstalledFiles += 1
                ' The counts and messages distinguish an overwritten file from a newly created
                ' one; both add to the installed total.
                If b_WriteFileExists Then
                  CommonFormAppendLine(String.Format(My.Resources.AppStudio.T_Installer_FileUpdated, vbCrLf, s_ExtractPath), InfoForm.EnumInfoFormType.ift_Info)
                  SessionLogLineAppend(s_Log, "Overwritten", False)

                Else
                  CommonFormAppendLine(String.Format(My.Resources.AppStudio.T_Installer_FileCreated, vbCrLf, s_ExtractPath), InfoForm.EnumInfoFormType.ift_Info)
                  SessionLogLineAppend(s_Log, "Written", False)

                End If

                TopicInstall = True
              Else
                ' An existing file that is kept is reported but not counted as installed.
                CommonFormAppendLine(String.Format(My.Resources.AppStudio.T_Installer_FileUnchanged, vbCrLf, s_ExtractPath), InfoForm.EnumInfoFormType.ift_Info)
                SessionLogLineAppend(s_Log, "Not overwritten", False)

              End If

            End If

            SessionLogPost(1, "TopicInstall()", s_Log)

          Next

        End If

        ' An uninstall node names its file in its name property rather than by attachment, and the
        ' file is looked for in the node's resolved folder.
        If i_Pass = 0 And e_ElementType = EnumConfigElementType.cet_FileUninstallNode _
                    AndAlso Len(s_Path) > 0 AndAlso System.IO.Directory.Exists(s_Path) Then
          ' If the path is not read-only in this Windows user mode

          If AppIsReadWrite(s_Path) Then
            SessionLogLineAppend(s_Log, "blocked", False)

          Else
            s_Filename = TopicGetPropertyValueAsString(m_Topic, "name", "")

            ' A blank name skips the node without counting it. A named file that does not exist is
            ' counted as found, but nothing is deleted or reported.
            If s_Filename.Length > 0 Then
              i_FoundFiles += 1
              s_ExtractPath = IO.Path.Combine(s_Path, s_Filename)
              SessionLogLineAppend(s_Log, "File " & StringQuote(s_ExtractPath), False)
              b_Write = True
              b_WriteFileExists = IO.File.Exists(s_ExtractPath)

              If b_WriteFileExists Then
                d_DiskFileCreated = FileInstalledTime(s_ExtractPath, d_LastInstall)
                SessionLogLineAppend(s_Log, String.Format("d_DiskFileCreated:{0}", d_DiskFileCreated.ToString("s")), False)
                d_DiskFileModified = IO.File.GetLastWriteTime(s_ExtractPath).ToUniversalTime
                b_DiskFileModified = DateDiff(DateInterval.Second, d_DiskFileCreated, d_DiskFileModified) >= 5
                SessionLogLineAppend(s_Log, String.Format("d_DiskFileModified:{0} b_DiskFileModified:{1}", d_DiskFileModified.ToString("s"), b_DiskFileModified.ToString), False)

                b_Write = True

                ' Only a file edited at least five seconds after its install time triggers a
                ' prompt; an unedited file is deleted without asking.
                If b_DiskFileModified Then
                  ' Only ask for permsission to remove if the disk file has been modified since the installation
                  b_Write = GetOverwritePermission(String.Format(My.Resources.AppStudio.T_Installer_RemovePrompt, vbCrLf, s_ExtractPath, d_DiskFileModified.ToString), b_Permission)
                End If

                If b_Write Then
                  Call FileSetReadOnly(s_ExtractPath, False)
                  System.IO.File.Delete(s_ExtractPath)
                  i_UninstalledFiles += 1
                  CommonFormAppendLine(String.Format(My.Resources.AppStudio.T_Installer_FileRemoved, vbCrLf, s_ExtractPath), InfoForm.EnumInfoFormType.ift_Info)
                  SessionLogLineAppend(s_Log, "Uninstalled", False)

                  TopicInstall = True
                Else
                  CommonFormAppendLine(String.Format(My.Resources.AppStudio.T_Installer_FileRetained, vbCrLf, s_ExtractPath), InfoForm.EnumInfoFormType.ift_Info)
                  SessionLogLineAppend(s_Log, "Not uninstalled", False)
                End If

              End If

            End If

            SessionLogPost(1, "TopicInstall()", s_Log)

          End If

        End If

      End If

      ' Pursue the imports of subtopics
      For Each m_Subtopic As Mindjet.MindManager.Interop.Topic In m_Topic.AllSubTopics
        ' Subtopics receive a copy of the path, so locations added inside one subtree do not carry
        ' over to the next sibling.
        If TopicInstall(m_Subtopic, i_Pass, s_Path, d_LastInstall, d_NewestFile1, d_NewestFile2, b_Permission, i_FoundFiles, i_InstalledFiles, i_UninstalledFiles) Then
          TopicInstall = True
        End If

      Next

    End If

    m_Attachment = Nothing

  End Function

  ''' <summary>
  ''' Walks the tree looking for unblocked file install nodes flagged for the requested phase
  ''' (runPreInstall, runPostInstall or runPreUninstall). On each one it acts on attachments whose
  ''' names end with s_Extension, ignoring case: text and RTF are shown in dialogs, macros are run,
  ''' maps are opened and activated, and HTML is opened. Returns False as soon as a dialog is
  ''' cancelled or an exception is thrown, and then visits no further topics.
  ''' </summary>
  Private Function HandlePrePostInstall(m_Topic As Mindjet.MindManager.Interop.Topic,
                                        b_IsPreInstall As Boolean,
                                        b_IsPostInstall As Boolean,
                                        b_IsPreUninstall As Boolean,
                                        s_Extension As String,
                                        s_AppName As String,
                                        o_App As App) As Boolean

    Dim b_Proceed, b_PreInstall, b_PreUninstall, b_PostInstall As Boolean
    Dim s_Filename As String
    Dim s_AttachmentData As String

    HandlePrePostInstall = True

    Try
      If Not TopicIsBlocked(m_Topic) Then

        ' If this is a file installer
        If TopicGetConfigElementType(m_Topic) = EnumConfigElementType.cet_FileInstallNode Then
          ' A node qualifies when a phase flag is passed in and the node's matching property is
          ' True; the three results are combined, so one call can cover several phases.
          b_PreInstall = b_IsPreInstall And TopicGetPropertyValueAsBoolean(m_Topic, "runPreInstall", False)
          b_PostInstall = b_IsPostInstall And TopicGetPropertyValueAsBoolean(m_Topic, "runPostInstall", False)
          b_PreUninstall = b_IsPreUninstall And TopicGetPropertyValueAsBoolean(m_Topic, "runPreUninstall", False)
          b_Proceed = b_PreInstall Or b_PostInstall Or b_PreUninstall

          If b_Proceed Then
            If m_Topic.Attachments.Count > 0 Then
              Dim s_Filetype As String

              For Each m_Attachment As Mindjet.MindManager.Interop.Attachment In m_Topic.Attachments
                s_Filename = String.Empty
                ' GetAttachmentFullName supplies a file on disk to open, either the installed copy
                ' or one saved to the temporary folder.
                If m_Attachment.FileName.Trim.ToUpper.EndsWith(s_Extension.ToUpper) AndAlso GetAttachmentFullName(m_Attachment, b_IsPreInstall, s_AppName, s_Filename) Then
                  s_Filetype = s_Extension.ToUpper
                  If s_Filetype = ".txt".ToUpper Then
                    s_AttachmentData = IO.File.ReadAllText(s_Filename)
                    ' An empty text file is skipped without showing a dialog.
                    If s_AttachmentData.Length > 0 Then
                      Using o_InfoForm As New InfoForm(InfoForm.EnumInfoFormType.ift_Info, m_Attachment.FileName, False, b_IsPreInstall Or b_IsPreUninstall, False)
                        o_InfoForm.InfoText = s_AttachmentData
                        If FormShowDialog(o_InfoForm) = DialogResult.Cancel Then
                          HandlePrePostInstall = False
                          Exit For
                        End If

                      End Using
                    End If

                  ElseIf s_Filetype = ".rtf".ToUpper Then
                    Using o_InfoForm As New InfoForm(InfoForm.EnumInfoFormType.ift_Info, m_Attachment.FileName, False, b_IsPreInstall Or b_IsPreUninstall, False)
                      o_InfoForm.LoadRTFFile(s_Filename, o_App)
                      If FormShowDialog(o_InfoForm) = DialogResult.Cancel Then
                        HandlePrePostInstall = False
                        Exit For
                      End If

                    End Using

                  ElseIf s_Filetype = ".mmbas".ToUpper Then
                    ' .mmbas is the extension for MindManager Macro files
                    ' Open and run installer macro files
                    m__MindManager.RunMacro(s_Filename)

                  ElseIf s_Filetype = ".mmap".ToUpper Then
                    m__MindManager.Documents(False).Open(s_Filename, "", True).Activate()


                  ElseIf s_Filetype = ".html".ToUpper Then
                    Call DocumentOpen(s_Filename, "", "", False, "", "", "")

                  End If

                End If

              Next

            Else
              ' A qualifying node with no attachments shows its own notes instead, and only during
              ' the text pass, as plain text or RTF depending on the notes.
              If s_Extension.ToUpper = ".txt".ToUpper _
              AndAlso Not m_Topic.Notes.IsEmpty Then
                Using o_InfoForm As New InfoForm(InfoForm.EnumInfoFormType.ift_Info, TopicGetText(m_Topic), False, b_IsPreInstall, False)
                  If m_Topic.Notes.IsPlainTextOnly Then
                    o_InfoForm.InfoText = m_Topic.Notes.Text
                  Else
                    o_InfoForm.InfoRTF = m_Topic.Notes.TextRTF
                  End If

                  If FormShowDialog(o_InfoForm) = DialogResult.Cancel Then
                    HandlePrePostInstall = False
                  End If

                End Using

              End If

            End If

          End If

        End If

        ' Subtopics are visited only while nothing has been cancelled, and a cancellation further
        ' down ends the walk of the remaining siblings.
        If HandlePrePostInstall Then
          For Each m_Subtopic As Mindjet.MindManager.Interop.Topic In m_Topic.AllSubTopics

            If Not HandlePrePostInstall(m_Subtopic, b_IsPreInstall, b_IsPostInstall, b_IsPreUninstall, s_Extension, s_AppName, o_App) Then
              HandlePrePostInstall = False
              Exit For

            End If

          Next

        End If

      End If


    Catch ex As Exception
      ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod().Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
      HandlePrePostInstall = False

    Finally
      o_App = Nothing

    End Try

  End Function

  ''' <summary>
  ''' In post-install calls that carry an app name, it prefers the copy already installed in the
  ''' registered app's folder. Otherwise, including every pre-install call, the attachment is saved
  ''' to the temporary folder under its own file name. Returns True when the chosen file exists,
  ''' with s_Filename pointing at it.
  ''' </summary>
  Private Function GetAttachmentFullName(
                                        m_Attachment As Mindjet.MindManager.Interop.Attachment,
                                        b_IsPreInstall As Boolean,
                                        s_AppName As String,
                                        ByRef s_Filename As String) As Boolean

    ' As well as checking to see if there's an existing file, returns filename

    ' Otherwise the attachment is saved to the temporary path
    Dim s_AppFolderPath As String = ""

    Try
      GetAttachmentFullName = False
      s_Filename = ""

      If Not b_IsPreInstall And Not String.IsNullOrEmpty(s_AppName) Then
        ' DocumentInstall passes an app name here only after HasItemByCaption confirmed the app is
        ' registered; AppUninstall passes an empty name, so it never reaches this branch.
        s_AppFolderPath = o__CommonAppInfos.ItemByCaption(s_AppName).Folder

        If System.IO.Directory.Exists(s_AppFolderPath) Then
          s_Filename = IO.Path.Combine(s_AppFolderPath, IO.Path.GetFileName(m_Attachment.FileName))

          If System.IO.File.Exists(s_Filename) Then
            GetAttachmentFullName = True
          Else
            s_Filename = ""
          End If
        End If
      End If

      If String.IsNullOrEmpty(s_Filename) Then
        s_Filename = IO.Path.Combine(s__TempPath, IO.Path.GetFileName(m_Attachment.FileName))
        ' Pre-install content comes from this temporary copy, because nothing has been installed
        ' in the app folder at that point.
        m_Attachment.SaveAs(s_Filename)
        GetAttachmentFullName = System.IO.File.Exists(s_Filename)
      End If

    Catch ex As Exception
      ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod().Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
      GetAttachmentFullName = False
    End Try

  End Function

#End Region 'Installation methods

#Region "Uninstallation methods"

  ''' <summary>
  ''' Uninstalls a registered app through a chain of checks, each of which can stop the run with a
  ''' message. The app folder must exist, must not be blocked and must have no map-type file loaded,
  ''' and it must contain an installer map that names this same folder. A temporary copy of the map
  ''' then drives the pre-uninstall dialogs and TopicUninstall. After that, the timestamp file, the
  ''' installer map and, when allowed, the folder are deleted. Returns True even when a check stops
  ''' the run; only an exception or a failed base-app reload makes it False.
  ''' </summary>
  Friend Function AppUninstall(
      s_AppName As String,
      b_ReloadOnCompletion As Boolean) As Boolean

    Dim b_Proceed As Boolean = True
    Dim s_AppFolderPath As String = String.Empty
    Dim s_Filename As String = String.Empty
    Dim s_InstallerFullName As String = String.Empty
    Dim s_InstallerTempFullName As String = String.Empty
    Dim m_Document As Mindjet.MindManager.Interop.Document = Nothing
    Dim s_InstallFolder As String = String.Empty
    Dim b_FolderAllowed As Boolean = False
    Dim b_Cancelled As Boolean = False
    Dim b_Permission As TriState = TriState.UseDefault
    Dim i_FoundFiles As Integer = 0
    Dim i_UninstalledFiles As Integer = 0
    Dim b_ReloadImmediately As Boolean = False
    ' These values are kept when TimestampFileRead supplies nothing; d_LastInstall is passed on to
    ' FileInstalledTime for each file.
    Dim d_LastInstall As Date = Now.ToUniversalTime
    Dim d_NewestFile As Date = Now
    Dim s_Document As String

    Dim o_App As App = Nothing

    AppUninstall = True

    Try

      CommonFormAppendLine(String.Format(My.Resources.AppStudio.T_Uninstaller_Starting, vbCrLf, StringQuote(s_AppName)), InfoForm.EnumInfoFormType.ift_Info)

      ' Installer events stay suppressed for the whole run and are enabled again in Finally, even
      ' after an exception.
      b__SuppressInstallerEvents = True

      If b_Proceed Then

        If o__CommonAppInfos.HasItemByCaption(s_AppName) Then
          s_AppFolderPath = o__CommonAppInfos.ItemByCaption(s_AppName).Folder

          If Not System.IO.Directory.Exists(s_AppFolderPath) Then
            CommonFormAppendLine(String.Format(My.Resources.AppStudio.T_Uninstaller_FolderNotFound, vbCrLf, StringQuote(s_AppFolderPath)), InfoForm.EnumInfoFormType.ift_Info)
            b_Proceed = False
          End If

        Else
          CommonFormAppendLine(String.Format(My.Resources.AppStudio.T_Uninstaller_NotFound, vbCrLf, StringQuote(s_AppName)), InfoForm.EnumInfoFormType.ift_Info)
          b_Proceed = False
        End If

      End If

      If b_Proceed Then
        ' Test whether its files are not read-only in this Windows user mode

        If AppIsReadWrite(s_AppFolderPath) Then
          CommonFormAppendLine(String.Format(My.Resources.AppStudio.T_Uninstaller_FolderBlocked, vbCrLf, StringQuote(s_AppFolderPath)), InfoForm.EnumInfoFormType.ift_Info)
          b_Proceed = False

        End If

      End If

      If b_Proceed Then
        ' Apps must be closed before they are uninstalled

        For Each s_Ext As String In New String() {".mmap", ".mmmp", ".mmat", ".mmatr"}
          ' Only the top level of the app folder is checked, for the four listed extensions. A
          ' loaded file ends the scan of its own extension, and any hit stops the run.
          For Each s_Document In IO.Directory.EnumerateFiles(s_AppFolderPath, String.Format("*{0}", s_Ext), IO.SearchOption.TopDirectoryOnly)
            If DocumentIsLoaded(s_Document) Then
              CommonFormAppendLine(String.Format(My.Resources.AppStudio.T_Uninstaller_FileInUse, vbCrLf, StringQuote(s_AppFolderPath)), InfoForm.EnumInfoFormType.ift_Info)
              b_Proceed = False
              Exit For

            End If

          Next

        Next

      End If


      If b_Proceed Then
        ' Find the installer map of the App

        s_Filename = String.Format("{0} App Sharing Map", s_AppName) & ".mmap"
        s_InstallerFullName = IO.Path.Combine(s_AppFolderPath, s_Filename)

        ' The "App Sharing Map" name is tried first, then "<app> installer.mmap";
        ' FileIsInstallerMap accepts the same two names.
        If Not System.IO.File.Exists(s_InstallerFullName) Then
          s_Filename = String.Format("{0} installer", s_AppName) & ".mmap"
          s_InstallerFullName = IO.Path.Combine(s_AppFolderPath, s_Filename)
          If Not System.IO.File.Exists(s_InstallerFullName) Then
            CommonFormAppendLine(String.Format(My.Resources.AppStudio.T_Uninstaller_NoInstaller, vbCrLf, StringQuote(s_Filename)), InfoForm.EnumInfoFormType.ift_Info)
            b_Proceed = False
          End If
        End If

      End If

      If b_Proceed Then
        ' Generate a temporary file path and copy the apps loader file to it
        s_InstallerTempFullName = IO.Path.Combine(s__TempPath, s_Filename)
        ' The map is copied to the temporary folder and the copy is opened, so the installer map
        ' in the app folder is not the open document when it is deleted below.
        System.IO.File.Copy(s_InstallerFullName, s_InstallerTempFullName, True)

        ' Open the temporary map in MindManager
        m_Document = m__MindManager.AllDocuments.Open(s_InstallerTempFullName, "", False)

        ' If the map contains no app folder, the run goes on with b_FolderAllowed False and the
        ' folder is kept. If a folder is found but differs from the registered one (compared
        ' ignoring case), the run stops.
        If DocumentFindAppFolder(m_Document, Nothing, s_InstallFolder, b_FolderAllowed, 0) Then
          ' The installer must belong to this App folder

          If String.Compare(s_AppFolderPath, s_InstallFolder, True) <> 0 Then
            CommonFormAppendLine(String.Format(My.Resources.AppStudio.T_Uninstaller_WrongInstaller, vbCrLf, StringQuote(s_Filename)), InfoForm.EnumInfoFormType.ift_Info)
            b_Proceed = False

          End If

        End If

      End If

      If b_Proceed Then
        Call TimestampFileRead(s_AppFolderPath, d_LastInstall, d_NewestFile)

        If o__CommonAppInfos.HasItemByCaption(s_AppName) Then
          o_App = o__CommonAppInfos.ItemByCaption(s_AppName).App
        Else
          Call GetTemporaryApp(m_Document, o_App)
        End If

        b_Cancelled = False

        ' Both pre-uninstall passes run before cancellation is checked, as in DocumentInstall.
        If Not HandlePrePostInstall(m_Document.CentralTopic, False, False, True, ".txt", "", o_App) Then
          b_Cancelled = True
        End If

        If Not HandlePrePostInstall(m_Document.CentralTopic, False, False, True, ".rtf", "", o_App) Then
          b_Cancelled = True
        End If

        If b_Cancelled Then
          CommonFormAppendLine(String.Format(My.Resources.AppStudio.T_Uninstaller_Cancelled, vbCrLf, StringQuote(s_AppName)), InfoForm.EnumInfoFormType.ift_Info)

        Else
          ' Uninstall the topics in this Document
          b_ReloadImmediately = False

          For Each m_Subtopic As Mindjet.MindManager.Interop.Topic In m_Document.CentralTopic.AllSubTopics
            ' Each subtopic of the central topic starts with an empty path, and TopicUninstall
            ' builds the full path from the locations it meets on the way down.
            If TopicUninstall(m_Subtopic, "", d_LastInstall, b_Permission, i_FoundFiles, i_UninstalledFiles) Then
              b_ReloadImmediately = True
            End If
          Next

          ' The timestamp file and the installer map are deleted only after the node walk. Each
          ' counts as found, and also as uninstalled when FileDelete succeeds.
          s_Document = IO.Path.Combine(s_AppFolderPath, "-last updated.xml")

          If System.IO.File.Exists(s_Document) Then
            i_FoundFiles += 1
            If FileDelete(s_Document, True) Then
              i_UninstalledFiles += 1
              CommonFormAppendLine(String.Format(My.Resources.AppStudio.T_Uninstaller_FileRemoved, vbCrLf, StringQuote(s_Document)), InfoForm.EnumInfoFormType.ift_Info)
              b_ReloadImmediately = True
            End If
          End If

          If System.IO.File.Exists(s_InstallerFullName) Then
            i_FoundFiles += 1
            If FileDelete(s_InstallerFullName, True) Then
              i_UninstalledFiles += 1
              CommonFormAppendLine(String.Format(My.Resources.AppStudio.T_Uninstaller_FileRemoved, vbCrLf, StringQuote(s_InstallerFullName)), InfoForm.EnumInfoFormType.ift_Info)
              b_ReloadImmediately = True
            End If
          End If

          ' b_FolderAllowed comes from the app folder node's canUninstall. When it is False the
          ' folder stays, and the app is marked disabled instead, with the change saved straight
          ' away.
          If b_FolderAllowed Then
            i_FoundFiles += 1
            If FolderDelete(s_AppFolderPath) Then
              i_UninstalledFiles += 1
              CommonFormAppendLine(String.Format(My.Resources.AppStudio.T_Uninstaller_FolderRemoved, vbCrLf, StringQuote(s_AppFolderPath)), InfoForm.EnumInfoFormType.ift_Info)
              b_ReloadImmediately = True
            Else
              CommonFormAppendLine(String.Format(My.Resources.AppStudio.T_Uninstaller_FolderNotRemoved, StringQuote(s_AppFolderPath)), InfoForm.EnumInfoFormType.ift_Info)
            End If

          Else
            ' It retained the folder
            CommonFormAppendLine(String.Format(My.Resources.AppStudio.T_Uninstaller_FolderRetained, vbCrLf, StringQuote(s_AppFolderPath)), InfoForm.EnumInfoFormType.ift_Info)

            o__CommonAppInfos.DisabledApps.Update(s_AppName, True)
            o__CommonAppInfos.DisabledApps.Save()

          End If

          ' The temporary map is closed before its file is deleted, and clearing m_Document stops
          ' Finally from closing it a second time.
          m_Document.Close()
          m_Document = Nothing
          System.IO.File.Delete(s_InstallerTempFullName)

          CommonFormAppendLine(String.Format(My.Resources.AppStudio.T_Uninstaller_Report, vbCrLf, i_FoundFiles.ToString, i_UninstalledFiles.ToString), InfoForm.EnumInfoFormType.ift_Info)

          ' Reloading needs both the caller's request and at least one removal. The disabled state
          ' is set again here, as disabled only when the folder was kept.
          If b_ReloadOnCompletion And b_ReloadImmediately Then
            ' Do the common load file routine
            CommonFormAppendLine(My.Resources.AppStudio.T_Uninstaller_Reloading, InfoForm.EnumInfoFormType.ift_Info)

            o__CommonAppInfos.DisabledApps.Update(s_AppName, Not b_FolderAllowed)
            o__CommonAppInfos.DisabledApps.Save()

            o__CommonAppInfos.Reload("", False)

            If Not AdminActionReloadBaseApp(False) Then
              AppUninstall = False

            End If

          End If

          CommonFormAppendLine(String.Format(My.Resources.AppStudio.T_Uninstaller_Finishing, vbCrLf, StringQuote(s_AppName)), InfoForm.EnumInfoFormType.ift_Info)

        End If
      End If

    Catch ex As Exception
      ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod().Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
      AppUninstall = False

    Finally
      If m_Document IsNot Nothing Then
        m_Document.Close()
        m_Document = Nothing
      End If
      o_App = Nothing
      b__SuppressInstallerEvents = False

    End Try

  End Function

  ''' <summary>
  ''' Deletes what one node installed and returns True when anything was removed. A folder install
  ''' node recurses into its subtopics first and then removes its own folder when canUninstall is
  ''' True. A file install node deletes each attachment's file and its .bak copy, and a file
  ''' uninstall node does the same for the file named in its name property. Other node types end the
  ''' walk on that branch.
  ''' </summary>
  Private Function TopicUninstall(
                                 m_Topic As Mindjet.MindManager.Interop.Topic,
                                 s_Path As String,
                                 d_LastInstall As Date,
                                 ByRef b_Permission As TriState,
                                 ByRef i_FoundItems As Integer,
                                 ByRef i_UninstalledItems As Integer) As Boolean

    Dim b_IsReadOnly As Boolean
    Dim b_AllowDelete As Boolean
    Dim s_Filename As String
    Dim s_ExtractPath As String
    Dim d_DiskFileModified As Date
    Dim b_DiskFileModified As Boolean
    Dim m_Attachment As Mindjet.MindManager.Interop.Attachment = Nothing
    Dim b_IncludeBackup As Boolean
    Dim s_Log As String = String.Empty

    TopicUninstall = False

    ' Test whether the topic is not blocked to this user
    If Not TopicIsBlocked(m_Topic) Then

      Select Case TopicGetConfigElementType(m_Topic)
        Case EnumConfigElementType.cet_FolderInstallNode
          Call TopicUpdateInstallPath(m_Topic, s_Path)

          For Each m_Subtopic As Mindjet.MindManager.Interop.Topic In m_Topic.AllSubTopics
            If TopicUninstall(m_Subtopic, s_Path, d_LastInstall, b_Permission, i_FoundItems, i_UninstalledItems) Then
              TopicUninstall = True
            End If
          Next

          ' Subtopics are handled before the folder itself, so their files are deleted before
          ' FolderDelete is tried. The folder counts as found whether or not it is removed.
          i_FoundItems += 1
          If TopicGetPropertyValueAsBoolean(m_Topic, "canUninstall", False) AndAlso FolderDelete(s_Path) Then
            i_UninstalledItems += 1
            CommonFormAppendLine(String.Format(My.Resources.AppStudio.T_Uninstaller_FolderRemoved, vbCrLf, s_Path), InfoForm.EnumInfoFormType.ift_Info)
            SessionLogLineAppend(s_Log, String.Format("{0} deleted", StringQuote(s_Path)), False)
            TopicUninstall = True

          End If

        Case EnumConfigElementType.cet_FileInstallNode

          ' if the node has a sister path token then add it to the path
          Call TopicUpdateInstallPath(m_Topic, s_Path)

          ' A file install node with no attachments, or whose folder does not exist, removes
          ' nothing and adds nothing to the counts.
          If m_Topic.Attachments.Count > 0 Then

            ' Check if the topic requests Windows' read-only file attribute
            b_IsReadOnly = TopicGetPropertyValueAsBoolean(m_Topic, "readOnly", False)

            ' If the folder exists
            If Len(s_Path) > 0 AndAlso System.IO.Directory.Exists(s_Path) Then

              ' Begin processing the topic's attachments
              For Each m_Attachment In m_Topic.Attachments
                i_FoundItems += 1
                b_AllowDelete = False
                SessionLogLineAppend(s_Log, "Path " & StringQuote(s_Path), True)

                ' If the path is not read-only in this Windows user mode
                If AppIsReadWrite(s_Path) Then
                  SessionLogLineAppend(s_Log, "blocked from uninstall", False)

                Else
                  s_ExtractPath = IO.Path.Combine(s_Path, IO.Path.GetFileName(m_Attachment.FileName))
                  SessionLogLineAppend(s_Log, "File " & StringQuote(s_ExtractPath), False)

                  ' The file and then its backup file are processed
                  b_IncludeBackup = False

                  ' The loop runs once for the file, and a second time for the path with .bak
                  ' appended when that backup exists. The backup counts as uninstalled but not as
                  ' a separate found item: with report.docx and report.docx.bak both present and
                  ' unedited, found rises by 1 and uninstalled by 2.
                  Do
                    ' If this file exists
                    b_AllowDelete = False

                    If System.IO.File.Exists(s_ExtractPath) Then
                      b_AllowDelete = True
                      d_DiskFileModified = System.IO.File.GetLastWriteTime(s_ExtractPath).ToUniversalTime
                      ' A file last written five or more seconds after its install time counts as
                      ' edited and needs permission to be deleted; an unedited file is deleted
                      ' without asking.
                      b_DiskFileModified = DateDiff(DateInterval.Second, FileInstalledTime(s_ExtractPath, d_LastInstall), d_DiskFileModified) >= 5
                      SessionLogLineAppend(s_Log, String.Format("d_DiskFileModified: {0} UTC ({1})", d_DiskFileModified.ToString, IIf(b_DiskFileModified, "Modified", "Not modified")), False)

                      If b_DiskFileModified Then
                        b_AllowDelete = GetOverwritePermission(String.Format(My.Resources.AppStudio.T_Installer_FileDeletePrompt, vbCrLf, s_ExtractPath, d_DiskFileModified.ToString), b_Permission)

                      End If

                    Else
                      SessionLogLineAppend(s_Log, "Does not exist", False)

                    End If

                    ' Delete the file with the appropriate permissions
                    ' If the file is modified then ask for permission to remove it
                    If b_AllowDelete Then
                      ' A failed FileDelete is handled like a refusal: nothing is counted and the
                      ' log records "Not deleted".
                      If FileDelete(s_ExtractPath, b_IsReadOnly) Then
                        TopicUninstall = True

                      Else
                        b_AllowDelete = False

                      End If

                    End If

                    ' Update installation scorecard and show result
                    If b_AllowDelete Then
                      i_UninstalledItems += 1
                      CommonFormAppendLine(String.Format(My.Resources.AppStudio.T_Uninstaller_FileRemoved, vbCrLf, s_ExtractPath), InfoForm.EnumInfoFormType.ift_Info)
                      SessionLogLineAppend(s_Log, "Deleted", False)

                    Else
                      SessionLogLineAppend(s_Log, "Not deleted", False)

                    End If

                    SessionLogPost(1, "TopicUninstall()", s_Log)

                    ' Exit if the backup has already been tested
                    If b_IncludeBackup Then
                      Exit Do
                    End If

                    ' Activate a loop and nested backup file test
                    b_IncludeBackup = True
                    ' Appending .bak makes the Loop While test look for the backup; when there is
                    ' none, the loop ends after the main file.
                    s_ExtractPath &= ".bak"

                  Loop While System.IO.File.Exists(s_ExtractPath)

                End If

              Next

            End If

          End If

        ' The file named by the name property is looked for in this node's resolved folder, and it
        ' and its backup are removed the same way as for file install nodes.
        Case EnumConfigElementType.cet_FileUninstallNode
          ' If the node has a sister path token then add it to the path
          Call TopicUpdateInstallPath(m_Topic, s_Path)

          ' If the folder exists
          If Len(s_Path) > 0 AndAlso System.IO.Directory.Exists(s_Path) Then

            s_Filename = TopicGetPropertyValueAsString(m_Topic, "name", "")

            If s_Filename.Length > 0 Then

              i_FoundItems += 1
              b_AllowDelete = False

              ' If the path is not read-only in this Windows user mode
              If AppIsReadWrite(s_Path) Then
                SessionLogLineAppend(s_Log, String.Format("{0} blocked for uninstall", StringQuote(s_Path)), True)

              Else
                s_ExtractPath = IO.Path.Combine(s_Path, s_Filename)
                SessionLogLineAppend(s_Log, "File " & StringQuote(s_ExtractPath), False)

                ' The file and then its backup file are processed
                b_IncludeBackup = False

                Do
                  ' If this file exists
                  b_AllowDelete = False

                  If System.IO.File.Exists(s_ExtractPath) Then
                    b_AllowDelete = True
                    d_DiskFileModified = System.IO.File.GetLastWriteTime(s_ExtractPath).ToUniversalTime
                    b_DiskFileModified = DateDiff(DateInterval.Second, FileInstalledTime(s_ExtractPath, d_LastInstall), d_DiskFileModified) >= 5
                    SessionLogLineAppend(s_Log, String.Format("d_DiskFileModified: {0} UTC ({1})", d_DiskFileModified.ToString, IIf(b_DiskFileModified, "Modified", "Not modified")), False)

                    If b_DiskFileModified Then
                      b_AllowDelete = GetOverwritePermission(String.Format(My.Resources.AppStudio.T_Installer_FileDeletePrompt, vbCrLf, s_ExtractPath, d_DiskFileModified.ToString), b_Permission)
                    End If

                  Else
                    SessionLogLineAppend(s_Log, "Does not exist", False)

                  End If

                  ' Delete the file with the appropriate permissions
                  ' If the file is modified then ask for permission to remove it
                  If b_AllowDelete Then
                    If FileDelete(s_ExtractPath, b_IsReadOnly) Then
                      TopicUninstall = True

                    Else
                      b_AllowDelete = False

                    End If

                  End If

                  ' Update installation scorecard and show result
                  If b_AllowDelete Then
                    i_UninstalledItems += 1
                    CommonFormAppendLine(String.Format(My.Resources.AppStudio.T_Installer_FileRemoved, vbCrLf, s_ExtractPath), InfoForm.EnumInfoFormType.ift_Info)
                    SessionLogLineAppend(s_Log, "Deleted", False)

                  Else
                    SessionLogLineAppend(s_Log, "Not deleted", False)

                  End If

                  SessionLogPost(1, "TopicUninstall()", s_Log)

                  ' Exit if the backup has already been tested
                  If b_IncludeBackup Then
                    Exit Do
                  End If

                  ' Activate a loop and nested backup file test
                  b_IncludeBackup = True
                  s_ExtractPath &= ".bak"

                Loop While System.IO.File.Exists(s_ExtractPath)

              End If

            End If

          End If

      End Select

    End If

    m_Attachment = Nothing

  End Function

#End Region 'Uninstallation methods

#Region "Toolsets"

  ''' <summary>
  ''' Extends s_Path by this node's location when the node is a folder install, file install or file
  ''' uninstall node with a non-blank location. The token is resolved through the base app's text
  ''' tokens, then either becomes the path when the path is empty or is joined to it. Returns True
  ''' only when the path was extended; other node types leave it unchanged.
  ''' </summary>
  Private Function TopicUpdateInstallPath(
                                         m_Topic As Mindjet.MindManager.Interop.Topic,
                                         ByRef s_Path As String) As Boolean

    Dim s_Token As String

    TopicUpdateInstallPath = False

    Select Case TopicGetConfigElementType(m_Topic)
      Case EnumConfigElementType.cet_FolderInstallNode, EnumConfigElementType.cet_FileInstallNode, EnumConfigElementType.cet_FileUninstallNode
        ' If an Install Path token is registered then update the checking path according to the topic's sister path tokens
        If TopicHasCustomProperty(m_Topic, "location") Then
          s_Token = TopicGetConfigPropertyAsString(m_Topic, "location").Trim

          ' If a token has been matched
          If s_Token.Length > 0 Then

            s_Token = o__BaseApp.TextTokens.StringResolveThis(s_Token, False, False)

            If String.IsNullOrEmpty(s_Path) Then
              s_Path = s_Token
            Else
              ' Path.Combine returns the second argument alone when it is a rooted path, so a
              ' location that resolves to an absolute folder replaces the inherited path instead
              ' of nesting under it. A relative one such as Docs turns Base into Base\Docs.
              s_Path = System.IO.Path.Combine(s_Path, s_Token)
            End If
            TopicUpdateInstallPath = True
          End If
        End If

    End Select

  End Function

  ''' <summary>
  ''' Compares only the file-name part of s_Path, ignoring case, with the app's two installer map
  ''' names. For an app named Demo, "Demo App Sharing Map.mmap" and "demo installer.MMAP" both
  ''' match, while "Demo.mmap" does not.
  ''' </summary>
  Public Function FileIsInstallerMap(s_AppName As String, s_Path As String) As Boolean

    Dim s_Filename As String

    FileIsInstallerMap = False

    ' If this is an installer map
    s_Filename = System.IO.Path.GetFileName(s_Path)
    If String.Compare(String.Format("{0} App Sharing Map", s_AppName) & ".mmap", s_Filename, True) = 0 Then
      FileIsInstallerMap = True
    ElseIf String.Compare(String.Format("{0} installer", s_AppName) & ".mmap", s_Filename, True) = 0 Then
      FileIsInstallerMap = True

    End If

  End Function

#End Region 'Toolsets

End Module
