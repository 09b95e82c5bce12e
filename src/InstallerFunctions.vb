Imports System.IO
Imports System.Globalization
Imports System.Reflection
Imports System.Text
Imports System.Xml
Imports Mindjet.MindManager.Interop


Module InstallerFunctions

#Region "Constants"

  ''' <summary>
  ''' The name starts with a hyphen. AppExportAll skips hyphen-prefixed files, so this file, like
  ''' the block marker, is never packed into the installer map.
  ''' </summary>
  Private Const T_Timestamp2File As String = "-last updated.xml"

#End Region

  ''' <summary>
  ''' Export all supported files from an App folder into the installer map
  ''' </summary>
  ''' <param name="m_Document">Installer map document</param>
  ''' <param name="s_AppName">App name</param>
  ''' <param name="s_AppPath">Path to App folder</param>
  ''' <param name="i_UpdatedItems">Updated items</param>
  ''' <param name="s_UpdatedItems">Multi-line string of updated items</param>
  ''' <returns>True if successful</returns>
  ''' <remarks></remarks>
  Friend Function AppExportAll(ByVal m_Document As Document,
                               ByVal s_AppName As String,
                               ByVal s_AppPath As String,
                               ByRef i_UpdatedItems As Integer,
                               ByRef s_UpdatedItems As String) As Boolean

    Dim b_Result As Boolean = False

    ' Shared across all files of this export, so a Yes to All or No to All answer covers the rest.
    Dim b_Permission As TriState = TriState.UseDefault

    Try
      If Directory.Exists(s_AppPath) Then
        Dim o_DirInfo As New DirectoryInfo(s_AppPath)

        ' Only files directly in the App folder are exported; subfolders are not scanned.
        For Each o_FileInfo In o_DirInfo.GetFiles
          Dim b_IsExportTarget As Boolean = False

          ' Skip over hidden and system files
          If Not ((o_FileInfo.Attributes And FileAttributes.Hidden) = FileAttributes.Hidden) AndAlso
            Not ((o_FileInfo.Attributes And FileAttributes.System) = FileAttributes.System) Then
            ' Skip over BAK files
            If String.Compare(o_FileInfo.Extension, ".bak", True) <> 0 Then
              ' Skip over files that start with a hyphen
              If o_FileInfo.Name.StartsWith("-") Then
                If o__SessionLog.IsActive Then
                  o__SessionLog.Post(
                    String.Format("InstallerFunctions.AppExportAll() {0} blocked from export",
                                  o_FileInfo.Name))
                End If
              Else
                ' Do not update currently open configuration map
                If String.Compare(o_FileInfo.FullName, m_Document.FullName) <> 0 Then
                  b_IsExportTarget = True
                End If
              End If
            End If
          End If

          If b_IsExportTarget Then
            If AppExportFile(m_Document,
                             s_AppName,
                             o_FileInfo,
                             b_Permission,
                             i_UpdatedItems,
                             s_UpdatedItems) Then
              ' True when at least one file was added or replaced. An exception leaves whatever
              ' was reached.
              b_Result = True
            End If
          End If
        Next
      End If

    Catch ex As Exception
      ErrorFormShow(MethodBase.GetCurrentMethod.Name,
                    NameOf(Exception),
                    ex,
                    True)
    Finally
    End Try

    Return b_Result
  End Function

  ''' <summary>
  ''' Export a File into the installer map
  ''' </summary>
  ''' <param name="m_Document">Installer map document</param>
  ''' <param name="s_AppName">App name</param>
  ''' <param name="o_FileInfo">File info for file to export</param>
  ''' <param name="b_Permission">Overwrite permission from user</param>
  ''' <param name="i_UpdatedItems">Updated items</param>
  ''' <param name="s_UpdatedItems">Multi-line string of updated items</param>
  ''' <returns>True if successful</returns>
  ''' <remarks></remarks>
  Private Function AppExportFile(ByVal m_Document As Document,
                                 ByVal s_AppName As String,
                                 ByVal o_FileInfo As FileInfo,
                                 ByRef b_Permission As TriState,
                                 ByRef i_UpdatedItems As Integer,
                                 ByRef s_UpdatedItems As String) As Boolean

    Dim m_Topics As New List(Of Topic)
    Dim i_PreAttachmentIndexes As New List(Of Integer)
    Dim m_PreAttachments As New List(Of Attachment)
    Dim i_AttachmentIndex As Integer
    Dim m_PreTopic As Topic
    Dim m_PostTopic As Topic

    Dim s_Location As String = String.Empty
    Dim d_LastInstall As DateTime = New DateTime(2000, 1, 1)
    Dim b_Overwrite As Boolean

    Dim s_SessionLog As String = String.Empty
    Dim i_DateDiff As Long = 0

    Dim b_Result As Boolean = False

    Try
      ' Find existing attachments of this file
      If Not DocumentFindAttachment(m_Document,
                                    True,
                                    o_FileInfo.Name,
                                    m_Topics,
                                    i_PreAttachmentIndexes,
                                    m_PreAttachments) Then
        ' First find the dedicated Apps folder
        m_PreTopic = Nothing
        For Each m_Topic As Topic In m_Document.CentralTopic.AllSubTopics
          If TopicGetLocation(m_Topic,
                              s_Location) Then
            ' The raw location is compared with the wrapped token exactly, without resolving it.
            If s_Location = StringWrapToken("my.apps", False) Then
              m_PreTopic = m_Topic
              Exit For
            End If
          End If
        Next

        ' If "my.apps" doesn't exist then add it
        If m_PreTopic Is Nothing Then
          ' A new Apps folder is marked not removable on uninstall.
          m_PreTopic = TopicInsertInstallerNode(m_Document.CentralTopic,
                                                EnumConfigElementType.cet_FolderInstallNode,
                                                "Apps Folder")
          TopicSetConfigPropertyAsString(m_PreTopic,
                                         NameOf(EnumDefaultProperty.location),
                                         StringWrapToken("my.apps", False),
                                         False,
                                         False)
          TopicAssertCustomProperty(m_PreTopic,
                                    "canUninstall",
                                    False,
                                    False,
                                    True,
                                    True)
        End If

        ' Now find the App folder
        m_PostTopic = Nothing
        For Each m_Topic As Topic In m_PreTopic.AllSubTopics
          If TopicGetLocation(m_Topic,
                              s_Location) Then
            ' The App folder location is matched case-insensitively against the app name.
            If String.Compare(s_Location,
                              s_AppName,
                              True) = 0 Then
              m_PostTopic = m_Topic
              Exit For
            End If
          End If
        Next

        ' If App folder doesn't exist then add it
        If m_PostTopic Is Nothing Then
          ' A new App folder is marked removable on uninstall.
          m_PostTopic = TopicInsertInstallerNode(m_PreTopic,
                                                 EnumConfigElementType.cet_FolderInstallNode,
                                                 s_AppName)
          TopicSetConfigPropertyAsString(m_PostTopic,
                                         NameOf(EnumDefaultProperty.location),
                                         s_AppName,
                                         False,
                                         False)
          TopicAssertCustomProperty(m_PostTopic,
                                    "canUninstall",
                                    True,
                                    False,
                                    False,
                                    True)
        End If

        ' If file topic doesn't exist then create it
        m_Topics.Add(TopicInsertInstallerNode(m_PostTopic,
                                              EnumConfigElementType.cet_FileInstallNode,
                                              o_FileInfo.Name))
        ' Placeholders keep the three lists aligned by index. A Nothing attachment makes the loop
        ' below add the file. -1 can never match an attachment index, which is 1-based.
        m_PreAttachments.Add(Nothing)
        i_PreAttachmentIndexes.Add(-1) ' Anything not 0 or positive
      End If

      ' Ok, update the file(s)
      For i_AttachmentIndex = 0 To m_PreAttachments.Count - 1

        If Not m_PreAttachments(i_AttachmentIndex) Is Nothing Then
          ' Pre-existing attachment
          SessionLogLineAppend(s_SessionLog,
                                StringQuote(m_PreAttachments(i_AttachmentIndex).FileName),
                                True)

          ' Remove stale file
          d_LastInstall = AttachmentTimestampRead(m_Topics(i_AttachmentIndex),
                                                  o_FileInfo.Name)

          ' The stored timestamp and the file time are both UTC. Example: stored 10:00:00, file
          ' written 10:00:03 gives 3 and the attachment is kept; written 10:00:07 gives 7 and it
          ' is replaced. A topic with no stored timestamp reads DateTime.MinValue, so its
          ' attachment is always replaced.
          i_DateDiff = DateDiff(DateInterval.Second,
                                d_LastInstall,
                                o_FileInfo.LastWriteTime.ToUniversalTime)

          ' Uses the same 5 second grace as the install side, so copies that differ only by
          ' timestamp rounding are left alone.
          If i_DateDiff >= 5 Then
            SessionLogLineAppend(s_SessionLog,
                                  String.Format("DateDiff = {0}s",
                                                i_DateDiff.ToString),
                                  False)
            b_Overwrite = True
            ' A blocked topic is only updated with the user's permission.
            If TopicIsBlocked(m_Topics(i_AttachmentIndex)) Then
              b_Overwrite = GetOverwritePermission(String.Format("Update blocked attached file {0}?",
                                                                 m_PreAttachments(i_AttachmentIndex).FileName),
                                                                 b_Permission)
            End If
            If b_Overwrite Then
              SessionLogLineAppend(s_SessionLog,
                                    "Replaced",
                                    False)
              ' Removes the attachment by its stored 1-based index. Resetting the entry to Nothing
              ' and -1 sends it through the add step below, which attaches the fresh copy.
              m_Topics(i_AttachmentIndex).Attachments.Remove(i_PreAttachmentIndexes(i_AttachmentIndex))
              m_PreAttachments(i_AttachmentIndex) = Nothing
              i_PreAttachmentIndexes(i_AttachmentIndex) = -1
            End If
          Else
            SessionLogLineAppend(s_SessionLog,
                                  "DateDiff < 5s",
                                  False)
          End If
        End If

        ' Add file to installer map and update file modification property
        If m_PreAttachments(i_AttachmentIndex) Is Nothing Then
          ' The UTC write time is stored as a property named after the file. The next export
          ' compares against it.
          m_PreAttachments(i_AttachmentIndex) = m_Topics(i_AttachmentIndex).Attachments.Add(o_FileInfo.FullName)

          SessionLogLineAppend(s_SessionLog,
                                AttachmentTimestampWrite(m_Topics(i_AttachmentIndex),
                                                          o_FileInfo.Name,
                                                          o_FileInfo.LastWriteTime.ToUniversalTime),
                                False)

          ' Add updated file info to session log
          i_UpdatedItems += 1
          ' Each entry starts with a line break, so the text begins with one.
          s_UpdatedItems &= String.Format("{0}  File: {1} ({2} UTC)",
                                          vbCrLf,
                                          o_FileInfo.Name,
                                          CStr(o_FileInfo.LastWriteTime))

          b_Result = True
        End If
      Next

      SessionLogPost(NameOf(AppExportFile) & "()",
                      s_SessionLog)

    Catch ex As Exception
      ErrorFormShow(MethodBase.GetCurrentMethod.Name,
                    NameOf(Exception),
                    ex,
                    True)
    Finally
      ' The lists are created per call and released after each file.
      m_Topics.Clear()
      m_Topics = Nothing
      m_PreAttachments.Clear()
      m_PreAttachments = Nothing
      i_PreAttachmentIndexes.Clear()
      i_PreAttachmentIndexes = Nothing
      m_PreTopic = Nothing
      m_PostTopic = Nothing
    End Try

    Return b_Result
  End Function

  ''' <summary>
  ''' Recursively cleans orphaned file install nodes that reference files not found in their App folder
  ''' </summary>
  ''' <param name="m_Document">Installer map document</param>
  ''' <param name="m_Topic">Current topic as starting point</param>
  ''' <param name="s_Path">Concatenated path info</param>
  ''' <param name="i_RemovedFiles">Number of files scanned but not found</param>
  ''' <param name="s_RemovedFiles">List of files scanned but not found</param>
  ''' <returns>True if one or more orphaned files have been found</returns>
  ''' <remarks>Setting m_Topic to Nothing will start the recursive treewalk by finding the App folder</remarks>
  Friend Function CleanFileInstallerNodes(ByVal m_Document As Document,
                                          ByVal m_Topic As Topic,
                                          ByVal s_Path As String,
                                          ByRef i_RemovedFiles As Integer,
                                          ByRef s_RemovedFiles As String) As Boolean
    Dim b_Result As Boolean

    Dim e_ConfigElementType As EnumConfigElementType
    Dim s_AttachmentName As String
    Dim b_Loop As Boolean
    Dim i_AttachmentIndex As Integer

    Dim b_IsAppFolder As Boolean = False

    Dim b_IsAttachmentFound As Boolean

    b_Result = False

    ' The topic stays the central topic, with s_Path set to the App folder path. Folder nodes
    ' below do not extend the path in this method. Each file node is checked against the App
    ' folder, plus its own location when it has one.
    If m_Topic Is Nothing Then ' Find App folder
      m_Topic = m_Document.CentralTopic
      s_Path = String.Empty
      ' DocumentFindAppFolder only appends to s_Path, which is why it is emptied first.
      If Not DocumentFindAppFolder(m_Document,
                                   m_Topic,
                                   s_Path,
                                   b_IsAppFolder,
                                   0) Then
        ' Should never happen. Aborting.
        GoTo DoneWithTopic
      End If
    End If

    ' If the App folder is read/write "blocked" then don't process as there's nothing to clean up
    If Not TopicIsBlocked(m_Topic) AndAlso
       s_Path.Length > 0 Then
      e_ConfigElementType = TopicGetConfigElementType(m_Topic)

      Select Case e_ConfigElementType
        Case EnumConfigElementType.cet_AppInstallNode,
           EnumConfigElementType.cet_FolderInstallNode
          ' Embedded structure node

          b_Loop = True
          ' Restart the walk after any deletion, because deleting a topic changes AllSubTopics
          ' during the For Each. The loop ends after a full pass that deletes nothing.
          While b_Loop
            b_Loop = False
            For Each m_SubTopic As Topic In m_Topic.AllSubTopics
              If CleanFileInstallerNodes(m_Document,
                                         m_SubTopic,
                                         s_Path,
                                         i_RemovedFiles,
                                         s_RemovedFiles) Then
                b_Result = True
                b_Loop = True
                Exit For
              End If
            Next
          End While
          GoTo DoneWithTopic

        Case EnumConfigElementType.cet_FileInstallNode
          ' Leaf node. Process below.

        Case Else
          GoTo DoneWithTopic
      End Select

      TopicUpdateInstallPath(m_Topic,
                             s_Path)

      If m_Topic.Attachments.Count > 0 Then
        b_Loop = True
        While b_Loop
          b_Loop = False
          ' Restart after each Remove, because the remaining 1-based indexes shift down by one.
          For i_AttachmentIndex = 1 To m_Topic.Attachments.Count
            s_AttachmentName = m_Topic.Attachments(i_AttachmentIndex).FileName
            b_IsAttachmentFound = File.Exists(Path.Combine(s_Path,
                                                           s_AttachmentName))

            If Not b_IsAttachmentFound Then
              i_RemovedFiles += 1
              s_RemovedFiles &= String.Format("{0}  File: {1}",
                                              vbCrLf,
                                              s_AttachmentName)
              m_Topic.Attachments.Remove(i_AttachmentIndex)
              b_Loop = True
              Exit For
            End If
          Next
        End While
      End If

      ' If all attachments removed then get rid of node
      If m_Topic.Attachments.Count = 0 Then
        m_Topic.Delete()
        b_Result = True
        GoTo DoneWithTopic
      End If
    End If

DoneWithTopic:
    Return b_Result
  End Function

  ''' <summary>
  ''' Finds App folder specified in the installer map, if it exists
  ''' </summary>
  ''' <param name="m_Document">Installer map document</param>
  ''' <param name="m_Topic">Starting point for the search. Set to nothing to start a search.</param>
  ''' <param name="s_Path">Concatenated raw path back to m_Topic for named folder nodes.</param>
  ''' <param name="b_CanUninstallAppFolder">Flag that indicates that the App folder may be deleted on uninstall</param>
  ''' <param name="i_AppFolderStatus">0=Find Apps folder; 1=Apps folder found, processing subtopics: 2=App folder found and processed</param>
  ''' <returns>Returns true if the App folder has been found</returns>
  ''' <remarks></remarks>
  Friend Function DocumentFindAppFolder(ByVal m_Document As Document,
                                        ByVal m_Topic As Topic,
                                        ByRef s_Path As String,
                                        ByRef b_CanUninstallAppFolder As Boolean,
                                        Optional ByVal i_AppFolderStatus As Integer = 0) As Boolean

    Dim b_Result As Boolean = False

    If m_Topic Is Nothing Then ' Start at central topic if no starting point defined
      m_Topic = m_Document.CentralTopic
      i_AppFolderStatus = 0
    End If

    If Not TopicIsBlocked(m_Topic) Then
      Dim e_ConfigElementType As EnumConfigElementType = TopicGetConfigElementType(m_Topic)

      ' Stages: 0 looks for a folder node whose location is the my.apps token. 1 takes the next
      ' folder node below it as the App folder. 2 stops the search. i_AppFolderStatus is passed by
      ' value, so each branch moves through the stages on its own.
      If i_AppFolderStatus <> 2 Then ' Is app folder already found?
        If (e_ConfigElementType = EnumConfigElementType.cet_AppInstallNode) OrElse
           (e_ConfigElementType = EnumConfigElementType.cet_FolderInstallNode) Then
          ' Only update raw path if we have not yet found the T_App folder
          If e_ConfigElementType = EnumConfigElementType.cet_FolderInstallNode Then ' If it's a folder then
            Select Case i_AppFolderStatus
              Case 0 ' Stage 1: Find T_App folder.
                ' The location is trimmed and compared case-insensitively. A folder that does not
                ' match still has its children searched at stage 0.
                If Not TopicHasCustomProperty(m_Topic,
                                            NameOf(EnumDefaultProperty.location)) OrElse
                   Not TopicGetConfigPropertyAsString(m_Topic,
                                                    NameOf(EnumDefaultProperty.location)).Trim.ToUpper = StringWrapToken("my.apps", False).ToUpper Then
                  GoTo DoneWithTopic
                End If

                ' Found the T_App folder. Now build the path to this point.
                TopicUpdateInstallPath(m_Topic,
                                       s_Path)
                i_AppFolderStatus = 1

              ' The App folder is the first folder node under the Apps folder. Its location is
              ' appended, and the search below it stops.
              Case 1 ' Stage 2: Found T_App folder. Getting concatenated path to it.
                ' Update raw path to capture dynamic properties associated with the path name to this point
                TopicUpdateInstallPath(m_Topic,
                                       s_Path)

                ' Found T_App folder. Return results so we don't process this folder again.
                If TopicHasCustomProperty(m_Topic,
                                          "canUninstall") Then
                  b_CanUninstallAppFolder = TopicGetPropertyValueAsBoolean(m_Topic,
                                                                           "canUninstall")
                Else
                  ' A missing canUninstall property means the App folder may be removed.
                  b_CanUninstallAppFolder = True
                End If

                i_AppFolderStatus = 2
                b_Result = True
            End Select
          End If

DoneWithTopic:
          If i_AppFolderStatus <> 2 Then
            ' Recursively process subordinate structure nodes
            For Each m_SubTopic As Topic In m_Topic.AllSubTopics
              If DocumentFindAppFolder(m_Document,
                                       m_SubTopic,
                                       s_Path,
                                       b_CanUninstallAppFolder,
                                       i_AppFolderStatus) Then
                b_Result = True
              End If
            Next
          End If
        End If
      End If
    End If

    Return b_Result
  End Function

  ''' <summary>
  ''' Get current disabled on install property from an installer map
  ''' </summary>
  ''' <param name="m_Document">Installer map</param>
  ''' <param name="b_DisabledOnInstall">Current disabledOnInstall property value; not modified if case fails</param>
  ''' <returns>True if found and file is installer map</returns>
  ''' <remarks></remarks>
  Friend Function DocumentFindDisabledOnInstall(ByVal m_Document As Document,
                                                ByRef b_DisabledOnInstall As Boolean) As Boolean
    Dim b_Result As Boolean = False

    If DocumentIsInstallerMap(m_Document) Then
      b_DisabledOnInstall = TopicGetPropertyValueAsBoolean(m_Document.CentralTopic,
                                                           "disabledOnInstall")
      b_Result = True
    End If

    Return b_Result
  End Function

  ''' <summary>
  ''' Get App's name from an installer map
  ''' </summary>
  ''' <param name="m_Document">Installer map</param>
  ''' <param name="s_AppName">App name; not modified if unable to find it</param>
  ''' <returns>True if found and file is installer map</returns>
  ''' <remarks></remarks>
  Friend Function DocumentFindAppName(ByVal m_Document As Document,
                                      ByRef s_AppName As String) As Boolean
    Dim s_Name As String = String.Empty
    Dim b_Result As Boolean = False

    If DocumentIsInstallerMap(m_Document) Then
      ' First try getting name from main idea
      s_Name = TopicGetConfigPropertyAsString(m_Document.CentralTopic,
                                              NameOf(EnumDefaultProperty.name))
      If String.IsNullOrEmpty(s_Name) Then
        ' If that fails then find the dedicated Apps folder
        For Each m_Topic As Topic In m_Document.CentralTopic.AllSubTopics
          ' Falls back to the first subtopic with a location under the first non-blocked Apps
          ' folder.
          If Not TopicIsBlocked(m_Topic) AndAlso
           TopicHasCustomProperty(m_Topic,
                                  NameOf(EnumDefaultProperty.location)) AndAlso
           TopicGetConfigPropertyAsString(m_Topic,
                                          NameOf(EnumDefaultProperty.location)) = StringWrapToken("my.apps", False) Then
            ' Now find the App folder
            For Each m_SubTopic As Topic In m_Topic.AllSubTopics
              If TopicHasCustomProperty(m_SubTopic,
                                        NameOf(EnumDefaultProperty.location)) Then
                s_Name = TopicGetConfigPropertyAsString(m_SubTopic,
                                                        NameOf(EnumDefaultProperty.location))
                Exit For
              End If
            Next
          End If

          If s_Name.Length > 0 Then
            Exit For
          End If
        Next
      End If

      If Not String.IsNullOrEmpty(s_Name) Then
        s_AppName = s_Name
        b_Result = True
      End If
    End If

    Return b_Result
  End Function

  ''' <summary>
  ''' Recursively locks down orphaned file install nodes that reference files no longer in their App folder, assuming app isn't read/write protected
  ''' </summary>
  ''' <param name="m_Document">Installer map document</param>
  ''' <param name="m_Topic">Current topic as starting point</param>
  ''' <param name="s_Path">Concatenated raw path back to m_Topic</param>
  ''' <param name="i_RemovedItems">Number of items scanned but not found</param>
  ''' <param name="s_RemovedItems">List of items scanned but not found</param>
  ''' <returns>True if one or more orphaned items have been found</returns>
  ''' <remarks>Setting m_Topic to Nothing will start the recursive treewalk at the central topic</remarks>
  Friend Function BlockOrphanedFiles(ByVal m_Document As Document,
                                     ByVal m_Topic As Topic,
                                     ByVal s_Path As String,
                                     ByRef i_RemovedItems As Integer,
                                     ByRef s_RemovedItems As String) As Boolean
    Dim b_Result As Boolean
    Dim e_ConfigElementType As EnumConfigElementType
    Dim b_IsProcessStructureNode As Boolean = True
    Dim s_AttachmentName As String
    Dim i_AttachmentIndex As Integer

    b_Result = False

    If m_Topic Is Nothing Then ' Start tree walk at installer map central topic
      m_Topic = m_Document.CentralTopic
    End If

    ' Blocked topics and their whole subtree are skipped.
    If Not TopicIsBlocked(m_Topic) Then
      e_ConfigElementType = TopicGetConfigElementType(m_Topic)

      Select Case e_ConfigElementType
        Case EnumConfigElementType.cet_AppInstallNode,
           EnumConfigElementType.cet_FolderInstallNode
          ' This is a structure node. Process children below
          If e_ConfigElementType = EnumConfigElementType.cet_FolderInstallNode Then
            TopicUpdateInstallPath(m_Topic,
                                   s_Path)
          End If

        ' A file node's location is treated as a folder. If that folder is missing, it is only
        ' counted and the node is not blocked.
        Case EnumConfigElementType.cet_FileInstallNode
          ' This is a file. Block it if the file's been deleted
          If TopicUpdateInstallPath(m_Topic,
                                    s_Path) AndAlso
           Not Directory.Exists(s_Path) Then
            i_RemovedItems += 1
            s_RemovedItems &= String.Format("{0}  Folder: {1}",
                                            vbCrLf,
                                            s_Path)
            b_Result = True ' Child is orphaned
          End If

          If Not b_Result Then
            For i_AttachmentIndex = 1 To m_Topic.Attachments.Count
              s_AttachmentName = m_Topic.Attachments(i_AttachmentIndex).FileName

              ' One missing attachment blocks the whole topic and is counted once.
              If Not File.Exists(Path.Combine(s_Path,
                                              s_AttachmentName)) Then
                i_RemovedItems += 1
                s_RemovedItems &= String.Format("{0}  File: {1}",
                                                vbCrLf,
                                                s_AttachmentName)
                TopicBlock(m_Topic)

                ' If one file is missing then block the entire topic
                Exit For
              End If
            Next
          End If

          ' Prune tree branch here
          b_IsProcessStructureNode = False
      End Select

      ' Recursively process structure nodes
      If b_IsProcessStructureNode Then
        ' s_Path is ByVal, so each branch builds its own path. Children's results do not change
        ' this call's return value.
        For Each m_SubTopic As Topic In m_Topic.AllSubTopics
          BlockOrphanedFiles(m_Document,
                             m_SubTopic,
                             s_Path,
                             i_RemovedItems,
                             s_RemovedItems)
        Next
      End If
    End If

    Return b_Result
  End Function

  ''' <summary>
  ''' Gets list of topics, attachment indexes and attachment objects that match the target attachment name
  ''' </summary>
  ''' <param name="m_Document">Document to search</param>
  ''' <param name="b_IncludeFiltered">Determines range/scope of search. True=Include both filtered and unfiltered topics; False=Include unfiltered topics only</param>
  ''' <param name="s_Filename">File name of attachment search target</param>
  ''' <param name="m_FileTopics">List of hits. Will be empty if no attachment objects in document match target</param>
  ''' <param name="i_AttachmentIndexes">List of attachment indexes within m_FileTopics. Will be empty if no attachment objects in document match target</param>
  ''' <param name="m_Attachments">List of matching attachment objects. Will be empty if no attachment objects in document match target</param>
  ''' <returns>True if found at least one attachment in document matching target name</returns>
  ''' <remarks>s_Filename match is case-insensitive</remarks>
  Friend Function DocumentFindAttachment(ByVal m_Document As Document,
                                         ByVal b_IncludeFiltered As Boolean,
                                         ByVal s_Filename As String,
                                         ByRef m_FileTopics As List(Of Topic),
                                         ByRef i_AttachmentIndexes As List(Of Integer),
                                         ByRef m_Attachments As List(Of Attachment)) As Boolean
    Dim i_AttachmentIndex As Integer

    ' The caller's lists are emptied first, so they hold only this search's hits. They must not be
    ' Nothing.
    m_FileTopics.Clear()
    i_AttachmentIndexes.Clear()
    m_Attachments.Clear()

    ' A Nothing document or empty name returns False with empty lists.
    If (Not m_Document Is Nothing) AndAlso
       (Not String.IsNullOrEmpty(s_Filename)) Then
      ' Add each hit topic and attachment to the list
      For Each m_Topic As Topic In m_Document.Range(MmRange.mmRangeAllTopics,
                                                    b_IncludeFiltered)
        For i_AttachmentIndex = 1 To m_Topic.Attachments.Count
          If String.Compare(m_Topic.Attachments(i_AttachmentIndex).FileName,
                            s_Filename,
                            True) = 0 Then
            m_FileTopics.Add(m_Topic)
            m_Attachments.Add(m_Topic.Attachments(i_AttachmentIndex))
            i_AttachmentIndexes.Add(i_AttachmentIndex)
            ' Only the first matching attachment of each topic is recorded. The three lists stay
            ' aligned by position, with 1-based attachment indexes.
            Exit For
          End If
        Next
      Next
    End If

    Return m_Attachments.Count > 0
  End Function

  ''' <summary>
  ''' Inserts an installer structure or leaf node and configures it
  ''' </summary>
  ''' <param name="m_ParentTopic">Parent topic. For an App install node this must be the central topic, which is then configured itself</param>
  ''' <param name="e_ConfigElementType">Configuration element node type</param>
  ''' <param name="s_Text">Node text</param>
  ''' <returns>Inserted topic</returns>
  ''' <remarks>Make sure you run Utilities.TopicSetDefaultsForAllPropertiesInTopics() after you've completely composed the installer map</remarks>
  Friend Function TopicInsertInstallerNode(ByVal m_ParentTopic As Topic,
                                           ByVal e_ConfigElementType As EnumConfigElementType,
                                           ByVal s_Text As String) As Topic
    Dim m_TopicInserted As Topic = Nothing

    ' An App install node is never added. It configures the parent only when that parent is the
    ' central topic, and returns Nothing otherwise.
    If e_ConfigElementType = EnumConfigElementType.cet_AppInstallNode Then
      ' Add installer map configuration node as central topic
      If m_ParentTopic.IsCentralTopic Then
        m_TopicInserted = m_ParentTopic
      End If
    Else
      ' Add subtopic
      m_TopicInserted = m_ParentTopic.AddSubTopic(s_Text)
    End If

    If Not m_TopicInserted Is Nothing Then
      TopicSetConfigElementType(m_TopicInserted,
                                e_ConfigElementType)
      TopicSetElementStyle(m_TopicInserted,
                           e_ConfigElementType)
      TopicSetElementTypeTag(m_TopicInserted,
                             e_ConfigElementType)

      Select Case e_ConfigElementType
        Case EnumConfigElementType.cet_AppInstallNode
          TopicAssertCustomProperty(m_TopicInserted,
                                    NameOf(EnumDefaultProperty.name),
                                    String.Empty,
                                    False,
                                    False,
                                    False)
          TopicAssertCustomProperty(m_TopicInserted,
                                    NameOf(EnumDefaultProperty.version),
                                    String.Empty,
                                    False,
                                    False,
                                    False)
          TopicAssertCustomProperty(m_TopicInserted,
                                    NameOf(EnumDefaultProperty.tip),
                                    String.Empty,
                                    False,
                                    False,
                                    False)
          TopicAssertCustomProperty(m_TopicInserted,
                                    "disabledOnInstall",
                                    False,
                                    False,
                                    False,
                                    False)

        Case EnumConfigElementType.cet_FolderInstallNode
          TopicAssertCustomProperty(m_TopicInserted,
                                    NameOf(EnumDefaultProperty.location),
                                    String.Empty,
                                    False,
                                    False,
                                    True)
          TopicAssertCustomProperty(m_TopicInserted,
                                    "canUninstall",
                                    False,
                                    False,
                                    False,
                                    False)

        Case EnumConfigElementType.cet_FileInstallNode
          TopicAssertCustomProperty(m_TopicInserted,
                                    NameOf(EnumDefaultProperty.location),
                                    String.Empty,
                                    False,
                                    False,
                                    True)
          TopicAssertCustomProperty(m_TopicInserted,
                                    "runPreInstall",
                                    False,
                                    False,
                                    False,
                                    True)
          TopicAssertCustomProperty(m_TopicInserted,
                                    "runPostInstall",
                                    False,
                                    False,
                                    False,
                                    True)
          TopicAssertCustomProperty(m_TopicInserted,
                                    "runPreUninstall",
                                    False,
                                    False,
                                    False,
                                    True)
          TopicAssertCustomProperty(m_TopicInserted,
                                    "readOnly",
                                    False,
                                    False,
                                    False,
                                    True)
      End Select

      TopicShowCustomProperties(m_TopicInserted,
                                False)
    End If

    Return m_TopicInserted
  End Function


  ''' <summary>
  ''' Install App from installer map
  ''' </summary>
  ''' <param name="m_Document">Installer map document</param>
  ''' <param name="s_AppName">App name</param>
  ''' <returns>True if successful</returns>
  ''' <remarks></remarks>
  Friend Function DocumentInstall(ByVal m_Document As Document,
                                  ByVal s_AppName As String) As Boolean
    ' Starts True. Only a failed base app reload sets it False. Without a timestamp file,
    ' d_LastInstall and d_NewestFile stay DateTime.MinValue.
    Dim b_Result As Boolean = True

    Dim s_AppPath As String

    Dim b_AppDisabled As Boolean = False
    Dim b_PreventInstallation As Boolean

    Dim b_Permission As TriState = TriState.UseDefault
    Dim i_FoundItems As Integer = 0
    Dim i_InstalledItems As Integer = 0
    Dim s_InstalledItems As String = String.Empty

    Dim b_AlreadyInstalled As Boolean = False
    Dim d_LastInstall As DateTime = DateTime.MinValue
    Dim d_NewestFile As DateTime = DateTime.MinValue

    Dim s_ConfigurationMapName As String
    Try
      ' Read App's current disabled on install status and set disabled apps list
      ' to match it. User can change the status in the config map during edit.
      DocumentFindDisabledOnInstall(m_Document,
                                    b_AppDisabled)

      ' Get App folder path
      s_AppPath = Path.Combine(o__BaseApp.TextTokens.StringResolveThis(StringWrapToken("my.apps", False), False),
                               s_AppName)

      ' Get last install timestamp
      TimestampsRead(s_AppPath,
                     d_LastInstall,
                     d_NewestFile)

      ' Get any pre/post install warnings
      b_PreventInstallation = False

      ' The .txt and .rtf notes are both shown even if the first one is cancelled. Either cancel
      ' prevents installation.
      If Not HandlePrePostInstall(m_Document.CentralTopic,
                                  True,
                                  False,
                                  False,
                                  ".txt",
                                  String.Empty) Then
        b_PreventInstallation = True
      End If

      If Not HandlePrePostInstall(m_Document.CentralTopic,
                                  True,
                                  False,
                                  False,
                                  ".rtf",
                                  String.Empty) Then
        b_PreventInstallation = True
      End If

      If b_PreventInstallation Then
        Utilities.MessageBox(String.Format("""{0}"" installation cancelled",
                                           s_AppName),
                             MsgBoxStyle.Information,
                             "")
      Else

        ' Update app folder files
        b_AlreadyInstalled = False
        ' Each top-level subtopic starts with an empty path. The my.apps token in a folder
        ' location supplies the root.
        For Each m_Topic As Topic In m_Document.CentralTopic.AllSubTopics
          If TopicInstall(m_Topic,
                          String.Empty,
                          d_LastInstall,
                          d_NewestFile,
                          b_Permission,
                          i_FoundItems,
                          i_InstalledItems,
                          s_InstalledItems) Then
            ' b_AlreadyInstalled is set whenever any file changed. It drives the reload below.
            b_AlreadyInstalled = True
          End If
        Next

        ' Write new disabled on install status to disabled apps array
        If o__CommonAppInfos.DisabledApps.Contains(s_AppName) <> b_AppDisabled Then
          ' Changing only the disabled state still counts as a change, so the app list gets
          ' reloaded.
          o__CommonAppInfos.DisabledAppsUpdate(s_AppName,
                                               b_AppDisabled)
          b_AlreadyInstalled = True
        End If

        ' Save a backup copy in the App folder
        s_ConfigurationMapName = $"{s_AppName} installer" & ".mmap"
        ' AppUninstall looks for exactly this "<app name> installer.mmap" name in the App folder.
        ' It refuses to uninstall without it.
        m_Document.SaveAs(Path.Combine(s_AppPath,
                                       s_ConfigurationMapName),
                          True)
        ' The saved map counts as one installed item. The reported count is therefore at least 1
        ' whenever installation goes ahead.
        i_InstalledItems += 1
        If s_InstalledItems.Length > 0 Then
          s_InstalledItems &= vbCrLf
        End If
        s_InstalledItems &= s_ConfigurationMapName

        ' Write install timestamps
        If d_NewestFile = DateTime.MinValue Then
          ' A run with no stored attachment timestamps still records a baseline. The next install
          ' then compares against the time of this one.
          d_NewestFile = Now.ToUniversalTime
        End If
        TimestampsWrite(s_AppPath,
                        Now.ToUniversalTime,
                        d_NewestFile)

        ' Reload base app if changed
        If b_AlreadyInstalled Then
          o__CommonAppInfos.Reload("")

          If Not AdminActions.AdminActionReloadBaseApp() Then
            b_Result = False
          End If
        End If

        ' Show install results
        Using o_InfoForm As New InfoForm(InfoForm.EnumInfoFormType.ift_Info,
                                         $"Install ""{s_AppName}""",
                                         False,
                                         False)

          o_InfoForm.InfoText = $"{i_FoundItems.ToString} file(s) found{vbCrLf}" &
                                $"{i_InstalledItems.ToString} file(s) installed or updated{vbCrLf}" &
                                $"{s_InstalledItems}"
          o_InfoForm.ShowDialog()
        End Using

        ' Run the post-install items if the app is loaded
        If o__CommonAppInfos.HasItemByCaption(s_AppName) Then
          ' The loaded app's folder is passed so these steps use the installed copies. The results
          ' are ignored, because installation is already done. Steps run in the order html, mmap,
          ' mmbas, txt, rtf.
          HandlePrePostInstall(m_Document.CentralTopic,
                               False,
                               True,
                               False,
                               ".html",
                               o__CommonAppInfos.ItemByCaption(s_AppName).Folder)
          HandlePrePostInstall(m_Document.CentralTopic,
                               False,
                               True,
                               False,
                               ".mmap",
                               o__CommonAppInfos.ItemByCaption(s_AppName).Folder)
          HandlePrePostInstall(m_Document.CentralTopic,
                               False,
                               True,
                               False,
                               ".mmbas",
                               o__CommonAppInfos.ItemByCaption(s_AppName).Folder)
          HandlePrePostInstall(m_Document.CentralTopic,
                               False,
                               True,
                               False,
                               ".txt",
                               o__CommonAppInfos.ItemByCaption(s_AppName).Folder)
          HandlePrePostInstall(m_Document.CentralTopic,
                               False,
                               True,
                               False,
                               ".rtf",
                               o__CommonAppInfos.ItemByCaption(s_AppName).Folder)
        End If
      End If
    Catch ex As Exception
      ErrorFormShow(MethodBase.GetCurrentMethod.Name,
                    NameOf(Exception),
                    ex,
                    True)
    End Try

    Return b_Result
  End Function

  ''' <summary>
  ''' Installs every non-blocked file and folder node in this subtree. Returns True if at least one
  ''' file was written. Counters, d_NewestFile and b_Permission are shared across the whole run
  ''' through ByRef.
  ''' </summary>
  Friend Function TopicInstall(ByVal m_Topic As Topic,
                               ByVal s_Path As String,
                               ByVal d_LastInstall As DateTime,
                               ByRef d_NewestFile As DateTime,
                               ByRef b_Permission As TriState,
                               ByRef i_FoundFiles As Integer,
                               ByRef i_InstalledFiles As Integer,
                               ByRef s_InstalledFiles As String) As Boolean

    Dim s_PathToHere As String = String.Empty
    Dim b_Result As Boolean = False
    Dim e_ConfigElementType As EnumConfigElementType
    Dim b_InstallFile As Boolean
    Dim s_FullFilename As String
    Dim b_ReadOnlyNodeAttribute As Boolean = False
    Dim d_AttachmentModified As DateTime
    Dim m_Attachment As Attachment
    Dim s_SessionLog As String = String.Empty
    Dim d_DiskFileModified As DateTime

    If Not TopicIsBlocked(m_Topic) Then
      e_ConfigElementType = TopicGetConfigElementType(m_Topic)

      ' Folder and file nodes both extend the path by their location. A missing folder is created
      ' unless a block marker exists there. AppIsReadWrite is False for a folder that does not
      ' exist yet, so new folders are always created.
      If e_ConfigElementType = EnumConfigElementType.cet_FolderInstallNode _
        Or e_ConfigElementType = EnumConfigElementType.cet_FileInstallNode Then

        ' Only update raw path for sub-topic and attachment instances
        If TopicUpdateInstallPath(m_Topic,
                                  s_Path) AndAlso
           Not AppIsReadWrite(s_Path) AndAlso
           Not Directory.Exists(s_Path) Then
          ' install missing folder
          Directory.CreateDirectory(s_Path)
        End If

        ' Install fresher files
        If e_ConfigElementType = EnumConfigElementType.cet_FileInstallNode _
          AndAlso m_Topic.Attachments.Count > 0 _
          AndAlso Len(s_Path) > 0 _
          AndAlso Directory.Exists(s_Path) Then

          ' readOnly applies to every attachment of this node once it is saved.
          b_ReadOnlyNodeAttribute = TopicGetPropertyValueAsBoolean(m_Topic,
                                                                   "readOnly")

          For Each m_Attachment In m_Topic.Attachments
            i_FoundFiles += 1
            SessionLogLineAppend(s_SessionLog,
                                 "Path " & StringQuote(s_Path),
                                 True)

            ' The marker file is looked up in s_Path itself. It blocks this folder's files, and a
            ' subfolder needs its own marker. Names with folder parts are refused so that the
            ' target stays directly inside s_Path.
            If AppIsReadWrite(s_Path) OrElse
               Not IsPlainFileName(m_Attachment.FileName) Then
              SessionLogLineAppend(s_SessionLog,
                                  "blocked",
                                  False)
            Else
              s_FullFilename = Path.Combine(s_Path,
                                            m_Attachment.FileName)

              SessionLogLineAppend(s_SessionLog,
                                    "File " & StringQuote(s_FullFilename),
                                    False)

              ' Add new, always overwrite existing, non-modified files
              b_InstallFile = True
              ' An existing file is replaced only if its attachment timestamp is newer than
              ' d_NewestFile. d_NewestFile is ByRef and is raised at each install in this run.
              ' Later attachments in the same run are therefore compared against that raised
              ' value, not only against the previous install's newest file.
              If File.Exists(s_FullFilename) Then
                ' Don't overwrite a modified existing file without user permission
                d_AttachmentModified = AttachmentTimestampRead(m_Topic,
                                                               m_Attachment.FileName)
                SessionLogLineAppend(s_SessionLog,
                                      $"d_AttachmentModified: {d_AttachmentModified.ToString} (UTC)",
                                      False)

                SessionLogLineAppend(s_SessionLog,
                                      $"d_LastInstall: {d_LastInstall.ToString} (UTC)",
                                      False)


                ' Must be newer than the newest file of the last install
                b_InstallFile = DateTime.Compare(d_AttachmentModified,
                                                 d_NewestFile) > 0
                SessionLogLineAppend(s_SessionLog,
                                      "b_Overwrite: " & b_InstallFile.ToString,
                                      False)

                ' A disk file written 5 or more seconds after the last install is treated as
                ' changed locally. The user's answer then replaces the timestamp decision above,
                ' in either direction. Example: last install 10:00:00, disk file 10:00:04 gives 4,
                ' so no prompt; disk file 10:00:09 gives 9, so the user is asked. With no
                ' timestamp file, d_LastInstall stays DateTime.MinValue and every existing file
                ' prompts.
                d_DiskFileModified = File.GetLastWriteTime(s_FullFilename)
                SessionLogLineAppend(s_SessionLog,
                                      $"d_DiskFileModified: {d_DiskFileModified.ToUniversalTime.ToString} (UTC)",
                                      False)

                ' Grace period added to account for coarse resolution in good old FAT32 disks
                If DateDiff(DateInterval.Second,
                            d_LastInstall,
                            d_DiskFileModified.ToUniversalTime) >= 5 Then

                  b_InstallFile = GetOverwritePermission($"Overwrite modified file?{vbCrLf}{vbCrLf}{s_FullFilename}{vbCrLf}Modified {d_DiskFileModified.ToUniversalTime.ToString} (UTC)",
                                                         b_Permission)
                End If
              Else
                SessionLogLineAppend(s_SessionLog,
                                     "Does not exist",
                                     False)
              End If

              If b_InstallFile Then
                ' Save path timestamp
                d_AttachmentModified = AttachmentTimestampRead(m_Topic,
                                                               m_Attachment.FileName)
                ' The attachment's stored timestamp, not the disk time, feeds d_NewestFile.
                ' DocumentInstall writes this value to the timestamp file as newestFile for the
                ' next install.
                If DateTime.Compare(d_AttachmentModified,
                                    d_NewestFile) > 0 Then
                  d_NewestFile = d_AttachmentModified
                End If

                ' save file
                FileSetReadOnly(s_FullFilename,
                                False)
                ' The read-only flag was cleared just before this, so SaveAs can replace a
                ' read-only copy. It is then set from the node's readOnly property.
                m_Attachment.SaveAs(s_FullFilename)
                FileSetReadOnly(s_FullFilename,
                                b_ReadOnlyNodeAttribute)
                i_InstalledFiles += 1

                If s_InstalledFiles.Length > 0 Then
                  s_InstalledFiles &= vbCrLf
                End If
                s_InstalledFiles &= s_FullFilename
                SessionLogLineAppend(s_SessionLog,
                                     "Overwritten",
                                     False)

                b_Result = True
              Else
                SessionLogLineAppend(s_SessionLog,
                                     "Not overwritten",
                                     False)
              End If
            End If

            SessionLogPost(NameOf(TopicInstall) & "()",
                           s_SessionLog)
          Next m_Attachment
        End If
      End If

      ' Recursively process subordinate installer nodes
      For Each m_SubTopic As Topic In m_Topic.AllSubTopics
        ' s_Path is ByVal, so a subtopic builds its path from this topic's path and siblings do
        ' not see each other's changes.
        If TopicInstall(m_SubTopic,
                        s_Path,
                        d_LastInstall,
                        d_NewestFile,
                        b_Permission,
                        i_FoundFiles,
                        i_InstalledFiles,
                        s_InstalledFiles) Then
          b_Result = True
        End If
      Next
    End If

    m_Attachment = Nothing

    Return b_Result
  End Function


  Friend Function GetOverwritePermission(ByVal s_Prompt As String,
                                         ByRef b_Permission As Microsoft.VisualBasic.TriState) As Boolean
    Dim b_Result As Boolean = False

    ' TriState.True and TriState.False hold a Yes to All or No to All answer from earlier in the
    ' same run. Only UseDefault shows the dialog.
    Select Case b_Permission
      Case TriState.True
        b_Result = True

      Case TriState.False
        b_Result = False

      Case Else
        ' Triple dog check with user
        Using o_YesNoForm = New YesNoForm(s_Prompt, "")
          o_YesNoForm.ShowDialog()

          ' Any response other than the four below, such as closing the dialog, counts as No.
          Select Case o_YesNoForm.UserResponse
            Case YesNoForm.enumYesNoResponse.ynr_Yes
              b_Result = True

            Case YesNoForm.enumYesNoResponse.ynr_YesToAll
              b_Result = True
              b_Permission = TriState.True

            Case YesNoForm.enumYesNoResponse.ynr_No
              b_Result = False

            Case YesNoForm.enumYesNoResponse.ynr_NoToAll
              b_Result = False
              b_Permission = TriState.False
          End Select
        End Using
    End Select

    Return b_Result
  End Function

  Friend Function HandlePrePostInstall(ByVal m_Topic As Topic,
                                       ByVal b_IsPreInstall As Boolean,
                                       ByVal b_IsPostInstall As Boolean,
                                       ByVal b_IsPreUninstall As Boolean,
                                       ByVal s_Extension As String,
                                       ByVal s_AppFolder As String) As Boolean

    Dim b_Result As Boolean = True

    Dim b_RunPreInstall As Boolean
    Dim b_RunPostInstall As Boolean
    Dim b_RunPreUninstall As Boolean
    Dim s_Filename As String


    ' Process attachments on file install nodes
    Try
      If Not TopicIsBlocked(m_Topic) Then
        If TopicGetConfigElementType(m_Topic) = EnumConfigElementType.cet_FileInstallNode Then

          ' A node acts only in the phase that the caller requested and that its own property
          ' enables.
          b_RunPreInstall = b_IsPreInstall And TopicGetPropertyValueAsBoolean(m_Topic,
                                                                              "runPreInstall")
          b_RunPostInstall = b_IsPostInstall And TopicGetPropertyValueAsBoolean(m_Topic,
                                                                                "runPostInstall")
          b_RunPreUninstall = b_IsPreUninstall And TopicGetPropertyValueAsBoolean(m_Topic,
                                                                                  "runPreUninstall")

          If b_RunPreInstall Or b_RunPostInstall Or b_RunPreUninstall Then
            ' Scan attachments

            If m_Topic.Attachments.Count > 0 Then

              ' Run scripts and macros from the App folder or from a copy in the temp folder
              For Each m_Attachment As Attachment In m_Topic.Attachments
                ' copy file to temp folder or run from app folder
                s_Filename = String.Empty
                ' The extension match is case-insensitive on the trimmed name. Each call handles
                ' one extension, so callers call once per type.
                If m_Attachment.FileName.Trim.ToUpper.EndsWith(s_Extension.ToUpper) AndAlso
                   GetAttachmentFullName(m_Attachment,
                                          b_IsPreInstall,
                                          s_AppFolder,
                                          s_Filename) Then

                  Select Case s_Extension.ToUpper
                    Case ".txt".ToUpper
                      Dim s_Text = File.ReadAllText(s_Filename)
                      ' An empty .txt file shows no dialog.
                      If s_Text.Length > 0 Then
                        Using o_InfoForm As New InfoForm(InfoForm.EnumInfoFormType.ift_Info,
                                                         m_Attachment.FileName,
                                                         False, (b_IsPreInstall Or b_IsPreUninstall))

                          o_InfoForm.InfoText = s_Text

                          ' Cancel stops the remaining attachments. b_Result False also skips the
                          ' subtopics below and makes every caller up the tree stop.
                          If o_InfoForm.ShowDialog = DialogResult.Cancel Then
                            b_Result = False
                            Exit For
                          End If
                        End Using
                      End If

                    Case ".rtf".ToUpper
                      Using o_InfoForm As New InfoForm(InfoForm.EnumInfoFormType.ift_Info,
                                                       m_Attachment.FileName,
                                                       False, (b_IsPreInstall Or b_IsPreUninstall))
                        o_InfoForm.LoadRTFFile(s_Filename)
                        If o_InfoForm.ShowDialog = DialogResult.Cancel Then
                          b_Result = False
                          Exit For
                        End If
                      End Using

                    ' Macros, maps and HTML files run or open without any check of the result.
                    Case ".mmbas".ToUpper
                      m__MindManager.RunMacro(s_Filename)

                    Case ".mmap".ToUpper
                      m__MindManager.Documents(False).Open(s_Filename, "", True).Activate()

                    Case ".html".ToUpper
                      BasicActions.DocumentOpen(s_Filename, "", "", False, "")

                  End Select

                End If

              Next m_Attachment

            ElseIf s_Extension.ToUpper = ".txt".ToUpper AndAlso Not m_Topic.Notes.IsEmpty Then
              ' Process notes for topics without attachments
              Using o_InfoForm As New InfoForm(InfoForm.EnumInfoFormType.ift_Info,
                                               TopicGetText(m_Topic),
                                               False,
                                               b_IsPreInstall)

                ' Notes are used only on the .txt pass and only for file nodes without
                ' attachments.
                If m_Topic.Notes.IsPlainTextOnly Then
                  o_InfoForm.InfoText = m_Topic.Notes.Text
                Else
                  o_InfoForm.InfoRTF = m_Topic.Notes.TextRTF
                End If
                If o_InfoForm.ShowDialog = DialogResult.Cancel Then
                  b_Result = False
                End If
              End Using
            End If
          End If
        End If

        ' Recursively process subordinate installer nodes
        If b_Result Then
          For Each m_SubTopic As Topic In m_Topic.AllSubTopics
            If Not HandlePrePostInstall(m_SubTopic,
                                        b_IsPreInstall,
                                        b_IsPostInstall,
                                        b_IsPreUninstall,
                                        s_Extension,
                                        s_AppFolder) Then
              b_Result = False
              Exit For
            End If
          Next
        End If
      End If

    Catch ex As Exception
      ErrorFormShow(MethodBase.GetCurrentMethod.Name,
                    NameOf(Exception),
                    ex,
                    True)
      ' An exception counts as a cancel. In a pre-install or pre-uninstall pass, that stops the
      ' operation.
      b_Result = False
    Finally

    End Try

    Return b_Result
  End Function

  ''' <summary>
  ''' Copy attachments to temp file and or get path to archived file for script and macro processing
  ''' </summary>
  ''' <param name="m_Attachment">Attachment content to copy</param>
  ''' <param name="b_IsPreInstall">Forces use of the temp folder</param>
  ''' <param name="s_AppFolder">The path to the non-temp file</param>
  ''' <param name="s_Filename">Filename selected by this method for processing</param>
  ''' <returns>True if successful</returns>
  ''' <remarks></remarks>
  Friend Function GetAttachmentFullName(ByVal m_Attachment As Attachment,
                                        ByVal b_IsPreInstall As Boolean,
                                        ByVal s_AppFolder As String,
                                        ByRef s_Filename As String) As Boolean
    Dim b_Result As Boolean

    Try
      b_Result = False
      s_Filename = ""

      ' Refuses names with folder parts before any path is built.
      If Not IsPlainFileName(m_Attachment.FileName) Then
        Return False
      End If

      ' After install, the installed copy in the App folder is preferred. Pre-install always uses
      ' temp, because nothing is installed yet.
      If Not b_IsPreInstall _
        And Not String.IsNullOrEmpty(s_AppFolder) Then

        ' Process file in app folder during post-install or uninstall if available
        s_Filename = Path.Combine(s_AppFolder,
                                  m_Attachment.FileName)

        If File.Exists(s_Filename) Then
          ' File is in app folder
          b_Result = True
        Else
          s_Filename = ""
        End If
      End If

      ' If not found in the app folder then use the temp folder
      If String.IsNullOrEmpty(s_Filename) Then
        ' Process file located in temp during pre-install or when postinstall file not in App folder
        s_Filename = Path.Combine(s__TempPath,
                                  m_Attachment.FileName)
        ' The attachment is saved under its own name in the temp folder. Success means the file
        ' exists afterwards.
        m_Attachment.SaveAs(s_Filename)
        b_Result = File.Exists(s_Filename)
      End If

    Catch ex As Exception
      ErrorFormShow(MethodBase.GetCurrentMethod.Name,
                    NameOf(Exception),
                    ex,
                    True)
      b_Result = False
    End Try

    Return b_Result
  End Function

  ''' <summary>
  ''' Uninstall App
  ''' </summary>
  ''' <param name="s_AppName">App name</param>
  ''' <returns>True if successful</returns>
  ''' <remarks></remarks>
  Friend Function AppUninstall(ByVal s_AppName As String) As Boolean
    Dim b_Result As Boolean = True
    Dim b_Continue As Boolean = True

    Dim s_AppFolder As String = String.Empty
    Dim s_ConfigMapFilename As String = String.Empty
    Dim s_ConfigMapFullFilename As String = String.Empty
    Dim s_RoboCopyFullFilename As String = String.Empty
    Dim m_InstallerMap As Document = Nothing
    Dim s_AppFolder2 As String = String.Empty
    Dim b_AppFolder2Remains As Boolean = False
    Dim b_PreventUninstall As Boolean = False
    Dim b_Permission As TriState = TriState.UseDefault
    Dim i_FoundItems As Integer = 0
    Dim i_UninstalledItems As Integer = 0
    Dim s_UninstalledItems As String = String.Empty
    Dim b_IsUninstalled As Boolean = False
    ' With no timestamp file, d_LastInstall stays Now. TopicUninstall then sees installed files as
    ' written before the last install and deletes them without asking.
    Dim d_LastInstall As DateTime = Now
    Dim d_NewestFile As DateTime = Now
    Dim s_FullFilename As String

    Try
      CommonFormAppendLine($"Starting uninstallation of {s_AppName}",
                           InfoForm.EnumInfoFormType.ift_Info)

      ' Is there only one App folder loaded with this name?
      If b_Continue Then
        ' The App folder path comes from the loaded app list, not from the map. The map's own App
        ' folder is checked against it further down.
        If o__CommonAppInfos.HasItemByCaption(s_AppName) Then
          s_AppFolder = o__CommonAppInfos.ItemByCaption(s_AppName).Folder
          If Not Directory.Exists(s_AppFolder) Then
            CommonFormAppendLine($"Folder {s_AppFolder} not found",
                                 InfoForm.EnumInfoFormType.ift_Info)
            b_Continue = False
          End If
        Else
          CommonFormAppendLine($"App {s_AppName} not found",
                               InfoForm.EnumInfoFormType.ift_Info)
          b_Continue = False
        End If
      End If

      ' App folder read/write blocked from install/uninstall?
      If b_Continue Then
        If AppIsReadWrite(s_AppFolder) Then
          CommonFormAppendLine($"Folder {s_AppFolder} is blocked from install and uninstall",
                               InfoForm.EnumInfoFormType.ift_Info)
          b_Continue = False
        End If
      End If

      ' Are any MindManager documents in the App folder open?
      If b_Continue Then
        ' Only the top level of the App folder is checked. Exit For leaves only the inner loop,
        ' but b_Continue is already False.
        For Each s_Extension As String In New String() {".mmap",
                                                        ".mmmp",
                                                        ".mmat"}
          For Each s_FullFilename In Directory.EnumerateFiles(s_AppFolder,
                                                              $"*{s_Extension}",
                                                              SearchOption.TopDirectoryOnly)
            If DocumentIsLoaded(s_FullFilename) Then
              CommonFormAppendLine($"One or more MindManager documents in the folder {s_AppFolder} are open in MindManager. Please close them and try again.",
                                   InfoForm.EnumInfoFormType.ift_Info)
              b_Continue = False
              Exit For
            End If
          Next
        Next
      End If

      ' Is the installer map file in the App folder?
      If b_Continue Then
        ' Must match the name DocumentInstall saves the backup map under.
        s_ConfigMapFilename = $"{s_AppName} installer" & ".mmap"
        s_ConfigMapFullFilename = Path.Combine(s_AppFolder,
                                               s_ConfigMapFilename)
        If Not File.Exists(s_ConfigMapFullFilename) Then
          CommonFormAppendLine($"Required installer map {s_ConfigMapFilename} not found. Please manually delete the App folder to uninstall.",
                               InfoForm.EnumInfoFormType.ift_Info)
          b_Continue = False
        End If
      End If

      ' Is the correct installer map open?
      If b_Continue Then
        ' The map is opened from a temp copy. The App folder copy can then be deleted further down
        ' while the map is still open.
        s_RoboCopyFullFilename = Path.Combine(s__TempPath,
                                              s_ConfigMapFilename)

        'create and open installer map in temp folder
        File.Copy(s_ConfigMapFullFilename,
                  s_RoboCopyFullFilename,
                  True)
        m_InstallerMap = m__MindManager.AllDocuments.Open(s_RoboCopyFullFilename, "", False)

        ' If the map has no App folder node, this comparison is skipped and uninstall continues.
        ' b_AppFolder2Remains receives the node's canUninstall value. It decides later whether the
        ' App folder itself may be removed.
        If DocumentFindAppFolder(m_InstallerMap,
                                 Nothing,
                                 s_AppFolder2,
                                 b_AppFolder2Remains,
                                 0) Then
          If Not String.Compare(s_AppFolder,
                                s_AppFolder2,
                                True) = 0 Then
            CommonFormAppendLine($"The installer map {s_ConfigMapFilename} is not the correct one for this App. Please manually delete the App folder to uninstall.",
                                 InfoForm.EnumInfoFormType.ift_Info)
            b_Continue = False
          End If
        End If
      End If

      ' Continue uninstalling App unless blocked by app folder or correct installer map missing
      If b_Continue Then
        ' Get the timestamps
        TimestampsRead(s_AppFolder,
                       d_LastInstall,
                       d_NewestFile)

        ' Are any pre-uninstall warnings?
        b_PreventUninstall = False
        ' Both the .txt and .rtf notes are always shown. Cancelling either one prevents the
        ' uninstall.
        If Not HandlePrePostInstall(m_InstallerMap.CentralTopic,
                                   False,
                                   False,
                                   True,
                                   ".txt",
                                   String.Empty) Then
          b_PreventUninstall = True
        End If

        If Not HandlePrePostInstall(m_InstallerMap.CentralTopic,
                                   False,
                                   False,
                                   True,
                                   ".rtf",
                                   String.Empty) Then
          b_PreventUninstall = True
        End If

        ' Skip uninstalling App if pre-uninstall warnings cancelled it
        If b_PreventUninstall Then
          CommonFormAppendLine("Uninstallation cancelled",
                               InfoForm.EnumInfoFormType.ift_Info)
        Else
          ' Uninstall app
          b_IsUninstalled = False
          For Each m_Topic As Topic In m_InstallerMap.CentralTopic.AllSubTopics
            ' Reset per top-level topic so that each topic's deleted items are posted to the form
            ' as a separate block.
            s_UninstalledItems = String.Empty
            If TopicUninstall(m_Topic,
                              String.Empty,
                              d_LastInstall,
                              b_Permission,
                              i_FoundItems,
                              i_UninstalledItems,
                              s_UninstalledItems) Then
              b_IsUninstalled = True
              CommonFormAppendLine(s_UninstalledItems,
                                   InfoForm.EnumInfoFormType.ift_Info)
            End If
          Next

          '  delete timestamp file
          s_FullFilename = Path.Combine(s_AppFolder,
                                        T_Timestamp2File)
          ' The timestamp file and installer map must go before the App folder, because
          ' FolderDelete only removes an empty folder.
          If File.Exists(s_FullFilename) Then
            If FileDelete(s_FullFilename,
                          True) Then
              CommonFormAppendLine($"File: {s_FullFilename}",
                                   InfoForm.EnumInfoFormType.ift_Info)
              b_IsUninstalled = True
            End If
          End If

          ' Delete installer map from App folder
          If File.Exists(s_ConfigMapFullFilename) Then
            If FileDelete(s_ConfigMapFullFilename,
                          True) Then
              CommonFormAppendLine($"File: {s_ConfigMapFullFilename}",
                                   InfoForm.EnumInfoFormType.ift_Info)
              b_IsUninstalled = True
            End If
          End If

          '  delete App folder if permitted and if empty
          If b_AppFolder2Remains Then
            ' The App folder is removed only when its node allows it and nothing is left in it.
            If FolderDelete(s_AppFolder) Then
              CommonFormAppendLine($"Folder: {s_AppFolder}",
                                   InfoForm.EnumInfoFormType.ift_Info)
              b_IsUninstalled = True
            Else
              CommonFormAppendLine($"Failed to delete App folder: {s_AppFolder}",
                                   InfoForm.EnumInfoFormType.ift_Info)
            End If
          Else
            CommonFormAppendLine($"App folder {s_AppFolder} is marked for retention",
                                 InfoForm.EnumInfoFormType.ift_Info)
            o__CommonAppInfos.DisabledAppsUpdate(s_AppFolder,
                                                 True)
          End If

          ' Close installer map in temp folder
          m_InstallerMap.Close()
          ' The temp map is closed before its file is deleted. Setting it to Nothing also keeps
          ' the Finally block from closing it again.
          m_InstallerMap = Nothing
          File.Delete(s_RoboCopyFullFilename)

          CommonFormAppendLine($"Uninstallation complete",
                               InfoForm.EnumInfoFormType.ift_Info)

          ' The app leaves the disabled list and the app list is reloaded only when something was
          ' actually deleted.
          If b_IsUninstalled Then
            o__CommonAppInfos.DisabledAppsUpdate(s_AppName,
                                                 False)
            o__CommonAppInfos.Reload("")
            If Not AdminActions.AdminActionReloadBaseApp() Then
              b_Result = False
            End If
          End If

        End If
      End If

    Catch ex As Exception
      ErrorFormShow(MethodBase.GetCurrentMethod.Name,
                    NameOf(Exception),
                    ex,
                    True)
      b_Result = False
    Finally
      ' Closes the temp map on any path that opened it but did not reach the normal close,
      ' including a cancelled uninstall.
      If Not m_InstallerMap Is Nothing Then
        m_InstallerMap.Close()
        m_InstallerMap = Nothing
      End If
    End Try

    Return b_Result
  End Function


  ''' <summary>
  ''' Uninstall App (invisible)
  ''' </summary>
  ''' <param name="m_InstallerMap">Installer map</param>
  ''' <param name="s_AppName">App name</param>
  ''' <returns>True if successful</returns>
  ''' <remarks></remarks>
  Friend Function DocumentUninstall(ByVal m_InstallerMap As Document,
                                    ByVal s_AppName As String) As Boolean

    Dim b_Result As Boolean = True
    Dim b_Continue As Boolean

    ' The summary below is shown in every case. When no App folder is found, the counts stay 0 and
    ' the status keeps this default text.
    Dim s_Status As String = "Uninstallation completed"
    Dim s_AppFolder As String = String.Empty
    Dim b_Permission As TriState = TriState.UseDefault
    Dim i_FoundItems As Integer = 0
    Dim i_UninstalledItems As Integer = 0
    Dim s_UninstalledItems As String = String.Empty
    Dim d_LastInstall As DateTime = Now
    Dim d_NewestFile As DateTime = Now
    Dim b_AppFolder As Boolean = False
    Dim b_PreventUninstall As Boolean

    Dim s_ConfigMapFullFilename As String

    Try
      ' Can we find the App folder and are there any install nodes in the config map?
      If DocumentFindAppFolder(m_InstallerMap,
                               Nothing,
                               s_AppFolder,
                               b_AppFolder,
                               0) AndAlso
         Directory.Exists(s_AppFolder) Then

        ' get the timestamps
        TimestampsRead(s_AppFolder,
                        d_LastInstall,
                        d_NewestFile)

        ' Are any pre-uninstall warnings?
        b_PreventUninstall = False
        If Not HandlePrePostInstall(m_InstallerMap.CentralTopic,
                                   False,
                                   False,
                                   True,
                                   ".txt",
                                   String.Empty) Then
          b_PreventUninstall = True
        End If

        If Not HandlePrePostInstall(m_InstallerMap.CentralTopic,
                                   False,
                                   False,
                                   True,
                                   ".rtf",
                                   String.Empty) Then
          b_PreventUninstall = True
        End If

        If b_PreventUninstall Then
          s_Status = "Uninstallation cancelled"
        Else
          ' uninstall app
          b_Continue = False
          ' b_Continue becomes True when any file or folder was removed. That triggers the reload
          ' below.
          For Each m_Topic As Topic In m_InstallerMap.CentralTopic.AllSubTopics
            If TopicUninstall(m_Topic,
                              String.Empty,
                              d_LastInstall,
                              b_Permission,
                              i_FoundItems,
                              i_UninstalledItems,
                              s_UninstalledItems) Then
              b_Continue = True
            End If
          Next

          '  delete timestamp file
          s_ConfigMapFullFilename = Path.Combine(s_AppFolder,
                                                 T_Timestamp2File)
          If File.Exists(s_ConfigMapFullFilename) Then
            i_FoundItems += 1
            If FileDelete(s_ConfigMapFullFilename,
                          True) Then
              i_UninstalledItems += 1
              If s_UninstalledItems.Length > 0 Then
                s_UninstalledItems &= vbCrLf
              End If
              s_UninstalledItems &= $"File: {s_ConfigMapFullFilename}"
              b_Continue = True
            End If
          End If

          '  delete App folder
          i_FoundItems += 1
          ' The App folder counts as found even when its node forbids removal.
          If b_AppFolder AndAlso
             FolderDelete(s_AppFolder) Then
            i_UninstalledItems += 1
            If s_UninstalledItems.Length > 0 Then
              s_UninstalledItems &= vbCrLf
            End If
            s_UninstalledItems &= $"Folder: {s_AppFolder}"
            b_Continue = True
          End If

          If b_Continue Then
            ' Explicitly remove App from disabled list
            o__CommonAppInfos.DisabledAppsUpdate(s_AppName,
                                                 False)
            o__CommonAppInfos.Reload("")
            If Not AdminActions.AdminActionReloadBaseApp() Then
              b_Result = False
            End If
          End If
        End If
      End If

      ' Summarize uninstall
      Using o_InfoForm As New InfoForm(InfoForm.EnumInfoFormType.ift_Info,
                                       $"Uninstall ""{s_AppName}""",
                                       True,
                                       False)

        o_InfoForm.InfoText = $"{s_Status}{vbCrLf}{vbCrLf}" &
                              $"{i_FoundItems.ToString} items(s) found{vbCrLf}" &
                              $"{i_UninstalledItems.ToString} items(s) uninstalled{vbCrLf}" &
                              $"{s_UninstalledItems}"
        o_InfoForm.ShowDialog()
      End Using

    Catch ex As Exception
      ErrorFormShow(MethodBase.GetCurrentMethod.Name,
                    NameOf(Exception),
                    ex,
                    True)
    End Try

    Return b_Result

  End Function

  ''' <summary>
  ''' File utility to get read only attribute value for a file
  ''' </summary>
  ''' <param name="s_FileName">File fullname</param>
  ''' <returns>False if intrinsic read-only attribute false or file doesn't exist</returns>
  ''' <remarks>This intended to complement read/write blocked folders on install. Lightweight alternative to hard drive ACLs.</remarks>
  Private Function FileIsReadOnly(ByVal s_FileName As String) As Boolean
    ' A missing file or an attributes error counts as not read-only.
    Dim b_Result As Boolean = False

    Try
      If File.Exists(s_FileName) Then
        ' File exists. What is its read-only attribute?
        b_Result = (File.GetAttributes(s_FileName) And FileAttributes.ReadOnly) = FileAttributes.ReadOnly
      End If

    Catch ex As Exception
      ErrorFormShow(MethodBase.GetCurrentMethod.Name,
                    $"Reading attributes for {s_FileName}",
                    ex,
                    True)
    Finally
    End Try

    Return b_Result
  End Function


  ''' <summary>
  ''' File utility to set read only attribute value for a file
  ''' </summary>
  ''' <param name="s_Filename">file fullname</param>
  ''' <param name="b_ReadOnly">desired state</param>
  ''' <returns>True if successful</returns>
  ''' <remarks>This intended to complement read/write blocked folders on install. Lightweight alternative to hard drive ACLs.</remarks>
  Private Function FileSetReadOnly(ByVal s_Filename As String,
                                   ByVal b_ReadOnly As Boolean) As Boolean
    Dim b_Result As Boolean = False

    ' Setting read-only on a missing file returns False, while clearing it on a missing file
    ' returns True.
    If b_ReadOnly Then
      If File.Exists(s_Filename) Then
        If Not FileIsReadOnly(s_Filename) Then
          File.SetAttributes(s_Filename,
                             File.GetAttributes(s_Filename) Or FileAttributes.ReadOnly)
        End If
        b_Result = True
      End If
    Else
      If File.Exists(s_Filename) Then
        If FileIsReadOnly(s_Filename) Then
          File.SetAttributes(s_Filename,
                             File.GetAttributes(s_Filename) And Not FileAttributes.ReadOnly)
        End If
        b_Result = True
      Else ' No error reporting if file doesn't exist
        b_Result = True
      End If
    End If

    Return b_Result
  End Function

  ''' <summary>
  ''' File utility to delete a file
  ''' </summary>
  ''' <param name="s_Filename">File fullname</param>
  ''' <param name="b_OverrideReadOnly">True to override read only property</param>
  ''' <returns>True if successful</returns>
  ''' <remarks>This intended to complement read/write blocked folders on install. Lightweight alternative to hard drive ACLs.</remarks>
  Private Function FileDelete(ByVal s_Filename As String,
                              ByVal b_OverrideReadOnly As Boolean) As Boolean
    Dim b_Result As Boolean = False

    Try
      ' Files in a folder holding the block marker are never deleted.
      If File.Exists(s_Filename) AndAlso
         Not AppIsReadWrite(Path.GetDirectoryName(s_Filename)) Then
        ' A read-only file is deleted only when the override is requested. Otherwise the check
        ' below leaves it in place and returns False.
        If FileIsReadOnly(s_Filename) And b_OverrideReadOnly Then
          FileSetReadOnly(s_Filename,
                          False)
        End If

        If Not FileIsReadOnly(s_Filename) Then
          File.Delete(s_Filename)
          b_Result = True
        End If
      End If

    Catch ex As Exception
      ErrorFormShow(MethodBase.GetCurrentMethod.Name,
                    $"Deleting file {s_Filename}",
                    ex,
                    True)
    Finally
    End Try

    Return b_Result
  End Function

  ''' <summary>
  ''' File utility to delete a folder if empty
  ''' </summary>
  ''' <param name="s_Folder">Folder fullname</param>
  ''' <returns>True if successful</returns>
  ''' <remarks>This intended to complement read/write blocked folders on install. Lightweight alternative to hard drive ACLs.</remarks>
  Private Function FolderDelete(ByVal s_Folder As String) As Boolean
    Dim b_Result As Boolean = False

    Try
      If Directory.Exists(s_Folder) Then
        ' Only an empty folder is deleted. No recursive delete is attempted.
        If Directory.GetDirectories(s_Folder).Length = 0 AndAlso
           Directory.GetFiles(s_Folder).Length = 0 Then
          Directory.Delete(s_Folder)
          b_Result = True
        End If
      End If

    Catch ex As Exception
      ErrorFormShow(MethodBase.GetCurrentMethod.Name,
                    $"Deleting folder {s_Folder}",
                    ex,
                    True)
    Finally
    End Try

    Return b_Result
  End Function

  Friend Function TopicUninstall(ByVal m_Topic As Topic,
                                 ByVal s_Folder As String,
                                 ByVal d_LastInstall As DateTime,
                                 ByRef b_Permission As TriState,
                                 ByRef i_FoundItems As Integer,
                                 ByRef i_UninstalledItems As Integer,
                                 ByRef s_UninstalledItems As String) As Boolean

    Dim s_PathToCheck As String = String.Empty
    Dim b_Result As Boolean = False
    Dim b_Continue As Boolean
    Dim s_Filename As String
    Dim b_ReadOnlyNodeAttribute As Boolean
    Dim d_DiskFileModified As DateTime
    Dim m_Attachment As Attachment = Nothing
    Dim s_SessionLog As String = String.Empty
    Dim e_ConfigElementType As EnumConfigElementType

    If Not TopicIsBlocked(m_Topic) Then
      e_ConfigElementType = TopicGetConfigElementType(m_Topic)

      Select Case e_ConfigElementType
        ' The folder's location is appended before recursion, so children resolve relative to it.
        Case EnumConfigElementType.cet_FolderInstallNode
          TopicUpdateInstallPath(m_Topic,
                                 s_Folder)

          ' Recursively process subordinate installer nodes from most nested up
          For Each m_SubTopic As Topic In m_Topic.AllSubTopics
            If TopicUninstall(m_SubTopic,
                              s_Folder,
                              d_LastInstall,
                              b_Permission,
                              i_FoundItems,
                              i_UninstalledItems,
                              s_UninstalledItems) Then
              b_Result = True
            End If
          Next

          ' Remove the folder itself if permitted and empty
          i_FoundItems += 1
          ' Children are uninstalled before this check because FolderDelete removes only an empty
          ' folder. The folder counts as found even when canUninstall is False or the folder is
          ' not empty.
          If TopicGetPropertyValueAsBoolean(m_Topic,
                                            "canUninstall") AndAlso
             FolderDelete(s_Folder) Then
            i_UninstalledItems += 1
            If s_UninstalledItems.Length > 0 Then
              s_UninstalledItems &= vbCrLf
            End If
            s_UninstalledItems &= $"Folder: {s_Folder}"
            SessionLogLineAppend(s_SessionLog,
                                 "Deleted",
                                 False)
            b_Result = True ' App folder now empty
          End If

        Case EnumConfigElementType.cet_FileInstallNode
          TopicUpdateInstallPath(m_Topic,
                                 s_Folder)

          ' A file node without attachments is skipped entirely.
          If m_Topic.Attachments.Count > 0 Then
            b_ReadOnlyNodeAttribute = TopicGetPropertyValueAsBoolean(m_Topic,
                                                                     "readOnly")
          Else
            ' nothing to do
            GoTo EndOfSub
          End If

          If Len(s_Folder) > 0 AndAlso
            Directory.Exists(s_Folder) Then
            For Each m_Attachment In m_Topic.Attachments
              i_FoundItems += 1
              b_Continue = False
              SessionLogLineAppend(s_SessionLog,
                                   "Path " & StringQuote(s_Folder),
                                   True)

              ' Blocked and non-plain names are counted as found but never deleted.
              If AppIsReadWrite(s_Folder) OrElse
                 Not IsPlainFileName(m_Attachment.FileName) Then
                SessionLogLineAppend(s_SessionLog,
                                     "blocked from uninstall",
                                     False)
              Else
                s_Filename = Path.Combine(s_Folder,
                                          m_Attachment.FileName)

                SessionLogLineAppend(s_SessionLog,
                                     "File " & StringQuote(s_Filename),
                                     False)

                If File.Exists(s_Filename) Then
                  b_Continue = True
                  d_DiskFileModified = File.GetLastWriteTime(s_Filename)

                  SessionLogLineAppend(s_SessionLog,
                                       NameOf(d_DiskFileModified) & ": " & d_DiskFileModified.ToString,
                                       False)

                  ' Files written more than 10 seconds after the last install count as changed by
                  ' the user and need permission to delete. Example: last install 10:00:00, file
                  ' written 10:00:08 gives 8 and the file is deleted; 10:00:11 gives 11 and the
                  ' user is asked. The rule is strictly greater than 10, against at least 5 on
                  ' install.
                  If DateDiff(DateInterval.Second,
                              d_LastInstall,
                              d_DiskFileModified) > 10 Then

                    ' Modified since last install: ask before deleting
                    b_Continue = GetOverwritePermission($"Delete modified file?{vbCrLf}{vbCrLf}{s_Filename}{vbCrLf}Modified {d_DiskFileModified.ToString}",
                                                        b_Permission)

                  End If
                Else
                  ' A missing file is counted as found but not as uninstalled.
                  SessionLogLineAppend(s_SessionLog,
                                       "Does not exist",
                                       False)
                End If

                ' Read-only is overridden only for nodes marked readOnly. A file the user made
                ' read-only on another node stays.
                If b_Continue Then
                  If FileDelete(s_Filename,
                                b_ReadOnlyNodeAttribute) Then
                    b_Result = True ' App files changed
                  Else
                    ' failed
                    b_Continue = False
                  End If
                End If

                If b_Continue Then
                  i_UninstalledItems += 1
                  If s_UninstalledItems.Length > 0 Then
                    s_UninstalledItems &= vbCrLf
                  End If
                  s_UninstalledItems &= $"File: {s_Filename}"
                  SessionLogLineAppend(s_SessionLog,
                                       "Deleted",
                                       False)
                Else
                  SessionLogLineAppend(s_SessionLog,
                                       "Not deleted",
                                       False)
                End If
              End If

              SessionLogPost(NameOf(TopicUninstall) & "()",
                             s_SessionLog)
            Next
          End If
      End Select

    End If

EndOfSub:
    m_Attachment = Nothing

    Return b_Result
  End Function

  ''' <summary>
  ''' Checks that an attachment name is a single file name without folder parts
  ''' </summary>
  ''' <param name="s_Name">Attachment file name</param>
  ''' <returns>True if the name refers to a file directly inside its folder</returns>
  Private Function IsPlainFileName(ByVal s_Name As String) As Boolean
    ' GetInvalidFileNameChars includes both directory separators and ':', so names with folder
    ' parts or a drive are rejected. "." and ".." contain only valid characters and need their own
    ' checks.
    Return Not String.IsNullOrEmpty(s_Name) AndAlso
           s_Name.IndexOfAny(Path.GetInvalidFileNameChars()) < 0 AndAlso
           s_Name <> "." AndAlso
           s_Name <> ".."
  End Function

  ''' <summary>
  ''' Returns the trimmed, unresolved location of folder and file nodes. Other node types always
  ''' give an empty string and False.
  ''' </summary>
  Private Function TopicGetLocation(ByVal m_Topic As Topic,
                                    ByRef s_Location As String) As Boolean
    Dim e_ConfigElementType As EnumConfigElementType

    s_Location = String.Empty

    e_ConfigElementType = TopicGetConfigElementType(m_Topic)
    If e_ConfigElementType = EnumConfigElementType.cet_FolderInstallNode _
      OrElse e_ConfigElementType = EnumConfigElementType.cet_FileInstallNode Then
      If TopicHasCustomProperty(m_Topic,
                                NameOf(EnumDefaultProperty.location)) Then
        s_Location = TopicGetConfigPropertyAsString(m_Topic,
                                                    NameOf(EnumDefaultProperty.location)).Trim
      End If
    End If

    Return Not String.IsNullOrEmpty(s_Location)
  End Function

  ''' <summary>
  ''' Append a tokenized folder name to the raw path string
  ''' </summary>
  ''' <param name="m_Topic">Installer topic to analyze and extract a path fragment if appropriate</param>
  ''' <param name="s_Path">Tokenized sub path of the installer map topic for this topic</param>
  ''' <returns>True if updated</returns>
  ''' <remarks>Leading and trailing spaces trimmed from the location custom property. Tokenized names resolved.</remarks>
  Friend Function TopicUpdateInstallPath(ByVal m_Topic As Topic,
                                         ByRef s_Path As String) As Boolean
    Dim b_Result As Boolean = False
    Dim s_Folder As String
    Dim e_ConfigElementType As EnumConfigElementType

    e_ConfigElementType = TopicGetConfigElementType(m_Topic)
    If e_ConfigElementType = EnumConfigElementType.cet_FolderInstallNode _
         OrElse e_ConfigElementType = EnumConfigElementType.cet_FileInstallNode Then
      If TopicHasCustomProperty(m_Topic,
                                NameOf(EnumDefaultProperty.location)) Then
        ' Get location custom property
        s_Folder = TopicGetConfigPropertyAsString(m_Topic,
                                                  NameOf(EnumDefaultProperty.location)).Trim

        If s_Folder.Length > 0 Then
          ' Resolve location tokens
          s_Folder = o__BaseApp.TextTokens.StringResolveThis(s_Folder, False)
          ' The path is extended only for a non-empty location. An empty or missing location
          ' leaves s_Path unchanged and returns False.
          If String.IsNullOrEmpty(s_Path) Then
            s_Path = s_Folder
          Else
            ' Path.Combine returns the second part alone when that part is rooted. A location that
            ' resolves to an absolute folder therefore restarts the path rather than nesting under
            ' it. Example: "R\X" combined with a location resolving to "D:\Apps" gives "D:\Apps".
            ' This is how the my.apps token becomes the base of every install path.
            s_Path = Path.Combine(s_Path,
                                  s_Folder)
          End If
          b_Result = True
        End If
      End If
    End If

    Return b_Result
  End Function

  ''' <summary>
  ''' Reads topic's file modified timestamp
  ''' </summary>
  ''' <param name="m_Topic">Topic object</param>
  ''' <param name="s_AttachmentName">Attachment fullname</param>
  ''' <returns>Modified date</returns>
  ''' <remarks></remarks>
  Friend Function AttachmentTimestampRead(ByVal m_Topic As Topic,
                                          ByVal s_AttachmentName As String) As DateTime
    Dim d_Result As DateTime = DateTime.MinValue

    ' A file without a stored timestamp reads as DateTime.MinValue, which is older than any real
    ' time.
    If TopicHasCustomProperty(m_Topic,
                              s_AttachmentName) Then
      d_Result = TopicGetPropertyValueAsDateTime(m_Topic,
                                                 s_AttachmentName)
    End If

    Return d_Result
  End Function

  ''' <summary>
  ''' Writes topic's file modified timestamp
  ''' </summary>
  ''' <param name="m_Topic">Topic object</param>
  ''' <param name="s_Attachment">Attachment fullname</param>
  ''' <param name="d_Date">Modified date</param>
  ''' <returns>Text for session logging</returns>
  ''' <remarks></remarks>
  Friend Function AttachmentTimestampWrite(ByVal m_Topic As Topic,
                                           ByVal s_Attachment As String,
                                           ByVal d_Date As DateTime) As String

    ' One custom property per attachment name holds its timestamp, so re-adding a file with the
    ' same name reuses it.
    TopicAssertCustomProperty(m_Topic,
                              s_Attachment,
                              d_Date,
                              True,
                              False,
                              True)

    Return $"Timestamp {d_Date.ToString}"
  End Function

  ''' <summary>
  ''' Write install timestamps
  ''' </summary>
  ''' <param name="s_AppFolder">App folder path</param>
  ''' <param name="d_LastInstall">Last install completed time</param>
  ''' <param name="d_NewestFile">Latest file in archive</param>
  ''' <remarks></remarks>
  Friend Sub TimestampsWrite(ByVal s_AppFolder As String,
                             ByVal d_LastInstall As DateTime,
                             ByVal d_NewestFile As DateTime)

    Dim m_Writer As XmlTextWriter = Nothing

    Try
      ' The file is rewritten on every install.
      m_Writer = New XmlTextWriter(Path.Combine(s_AppFolder,
                                                T_Timestamp2File),
                                   System.Text.Encoding.UTF8)
      m_Writer.WriteStartDocument(True)
      m_Writer.Formatting = Formatting.Indented
      m_Writer.Indentation = 2

      ' <updated ... />
      m_Writer.WriteStartElement("updated")
      ' The "s" format stores whole seconds, as yyyy-MM-ddTHH:mm:ss, with no zone offset.
      ' TimestampsRead parses exactly this format with the invariant culture, so both sides must
      ' change together.
      m_Writer.WriteAttributeString("newestFile",
                                    d_NewestFile.ToString("s"))
      With m_Writer
        .WriteAttributeString("lastInstall",
                              Now.ToString("s"))
        .WriteEndElement()
        .WriteEndDocument()
        .Close()
      End With

    Catch ex As Exception
      ErrorFormShow(MethodBase.GetCurrentMethod.Name,
                    NameOf(Exception),
                    ex,
                    True)
    Finally
      If m_Writer IsNot Nothing Then
        m_Writer.Dispose()
        m_Writer = Nothing
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Read install timestamps
  ''' </summary>
  ''' <param name="s_AppFolder">App folder path</param>
  ''' <param name="d_LastInstall">Last install completed time</param>
  ''' <param name="d_Newestfile">Latest file in archive. Unchanged if new install (no timestamp file yet)</param>
  ''' <remarks></remarks>
  Friend Sub TimestampsRead(ByVal s_AppFolder As String,
                            ByRef d_LastInstall As DateTime,
                            ByRef d_Newestfile As DateTime)
    Dim s_Filename As String = Path.Combine(s_AppFolder,
                                            T_Timestamp2File)
    Dim s_XML As String

    Try
      ' A missing or empty file, or a missing attribute, leaves the caller's values unchanged. A
      ' parse error shows the error form and keeps any value already read.
      If File.Exists(s_Filename) Then
        s_XML = File.ReadAllText(s_Filename)
        If Not String.IsNullOrEmpty(s_XML) Then
          Using o_Reader = XmlReader.Create(New StringReader(s_XML))
            While o_Reader.Read()
              Select Case o_Reader.NodeType
                Case XmlNodeType.Element
                  Select Case o_Reader.Name
                    Case "updated"
                      If o_Reader.MoveToAttribute("lastInstall") Then
                        d_LastInstall = DateTime.ParseExact(o_Reader.ReadContentAsString,
                                                            "s",
                                                            CultureInfo.InvariantCulture)
                      End If

                      If o_Reader.MoveToAttribute("newestFile") Then
                        d_Newestfile = DateTime.ParseExact(o_Reader.ReadContentAsString,
                                                           "s",
                                                           CultureInfo.InvariantCulture)
                      End If
                  End Select
              End Select
            End While
            o_Reader.Close()
          End Using
        End If
      End If

    Catch ex As Exception
      ErrorFormShow(MethodBase.GetCurrentMethod.Name,
                    NameOf(Exception),
                    ex,
                    True)
    Finally
    End Try
  End Sub

  ''' <summary>
  ''' Look for read/write protection in App folder
  ''' </summary>
  ''' <param name="s_AppFolder">App folder path</param>
  ''' <returns>True if App is protected</returns>
  ''' <remarks></remarks>
  Friend Function AppIsReadWrite(ByVal s_AppFolder As String) As Boolean
    Dim b_Result As Boolean = False ' Assume read/write

    If Directory.Exists(s_AppFolder) Then
      ' True only when the "-block install.txt" marker exists in the folder. A folder that does
      ' not exist gives False.
      b_Result = File.Exists(Path.Combine(s_AppFolder,
                                          "-block install.txt"))
    End If

    Return b_Result
  End Function

  ''' <summary>
  ''' Write block install file so the App folder is protected from install and uninstall
  ''' </summary>
  ''' <param name="s_AppFolder">App folder path</param>
  ''' <remarks></remarks>
  Friend Sub AppSetReadWrite(ByVal s_AppFolder As String)
    Dim s_Filename As String = Path.Combine(s_AppFolder,
                                            "-block install.txt")
    If Directory.Exists(s_AppFolder) Then
      ' An empty marker file is enough. Nothing is written if the folder is missing or the marker
      ' exists.
      If Not File.Exists(s_Filename) Then
        File.WriteAllText(s_Filename,
                          "")
      End If
    End If
  End Sub


End Module
