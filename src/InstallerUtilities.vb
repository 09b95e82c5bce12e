Imports System.Xml
Imports Mindjet

''' <summary>
''' Shared helpers for installer-map topics, file and folder attributes, timestamp files and config
''' attachments. Most file helpers report errors through ErrorFormShow and return False or leave
''' values unchanged instead of throwing.
''' </summary>
Module InstallerUtilities

#Region "Constants"

    ''' <summary>
    ''' The timestamp file used to track the last update of the installer
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const T_TimestampFile As String = "-last updated.xml"

#End Region

#Region "Topic Methods"

    ''' <summary>
    ''' Insert an InstallerNode Topic
    ''' </summary>
    ''' <param name="m_ParentTopic"></param>
    ''' <param name="e_ConfigElementType"></param>
    ''' <param name="s_Text"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Parameters:
    '''   m_ParentTopic    Parent Topic under which to insert the new SubTopic
    '''   e_ConfigType     The Config-Type of the new Node
    '''                        Valid Values: t_AppInstallNode,
    '''                                      t_FolderInstallNode,
    '''                                      t_FileInstallNode,
    '''                                      t_FileUninstallNode
    '''   s_Text           Will set as Text of the new SubTopic
    '''</remarks>
    Friend Function TopicInsertInstallerNode(ByVal m_ParentTopic As MindManager.Interop.Topic, _
                                             ByVal e_ConfigElementType As EnumConfigElementType, _
                                             Optional ByVal s_Text As String = "") As MindManager.Interop.Topic

        ' Stays Nothing, and Nothing is returned, when an AppInstallNode is requested under a
        ' topic that is not the central topic.
        Dim m_Node As MindManager.Interop.Topic = Nothing

        ' Create new Installer Node
        If e_ConfigElementType = EnumConfigElementType.cet_AppInstallNode Then
            ' -- If you attempt to insert an AppNode where one already exists, return the existing Node
            If m_ParentTopic.IsCentralTopic Then
                ' The central topic itself becomes the AppInstallNode and s_Text is not applied to
                ' it. Calling this again re-applies type, style, tag and properties to the same
                ' topic.
                m_Node = m_ParentTopic
            End If
        Else
            ' New SubTopic
            m_Node = m_ParentTopic.AddSubTopic(s_Text)

        End If

        ' For any type other than the four listed below, only type, style and tag are applied.
        If Not m_Node Is Nothing Then

            ' Set ConfigElementType
            TopicSetConfigElementType(m_Node, e_ConfigElementType)

            ' Apply necessary Style
            TopicSetElementStyle(m_Node, e_ConfigElementType)

            ' Set TypeTag
            TopicSetElementTypeTag(m_Node, e_ConfigElementType)

            ' Set up required CustomProperties
            Select Case e_ConfigElementType
                Case EnumConfigElementType.cet_AppInstallNode
                    TopicAssertCustomProperty(m_Node, "name", "", False, False, False)
                    TopicAssertCustomProperty(m_Node, "version", "", False, False, False)
                    TopicAssertCustomProperty(m_Node, "tip", "", False, False, False)
                    ' Boolean properties start as False and text properties as an empty string.
                    TopicAssertCustomProperty(m_Node, "disabledOnInstall", False, False, False, False)
                Case EnumConfigElementType.cet_FolderInstallNode
                    TopicAssertCustomProperty(m_Node, "location", "", False, False, True)
                    TopicAssertCustomProperty(m_Node, "canUninstall", False, False, False, False)
                Case EnumConfigElementType.cet_FileInstallNode
                    TopicAssertCustomProperty(m_Node, "location", "", False, False, True)
                    TopicAssertCustomProperty(m_Node, "updateExisting", "", False, False, True)
                    TopicAssertCustomProperty(m_Node, "runPreInstall", False, False, False, True)
                    TopicAssertCustomProperty(m_Node, "runPostInstall", False, False, False, True)
                    TopicAssertCustomProperty(m_Node, "runPreUninstall", False, False, False, True)
                    TopicAssertCustomProperty(m_Node, "readOnly", False, False, False, True)
                Case EnumConfigElementType.cet_FileUninstallNode
                    TopicAssertCustomProperty(m_Node, "name", "", False, False, True)
                    TopicAssertCustomProperty(m_Node, "location", "", False, False, True)
            End Select

            ' Show what we have
            TopicShowCustomProperties(m_Node, False)

        End If

        ' Return the new Node
        Return m_Node

    End Function

#End Region

#Region "File Methods"

    ''' <summary>
    ''' Prmopt to over-write, and store the response
    ''' </summary>
    ''' <param name="s_Prompt">The prompt to display</param>
    ''' <param name="b_Permission">The current state of permission flag</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetOverwritePermission(ByVal s_Prompt As String, ByRef b_Permission As TriState) As Boolean

        Dim b_Retval As Boolean = False

        ' Any value other than True or False means there is no standing answer yet, so the user is
        ' asked.
        Select Case b_Permission
            Case TriState.True
                b_Retval = True
            Case TriState.False
                b_Retval = False
            Case Else
                Using o_YesNoForm As New YesNoForm(s_Prompt, "")
                    FormShowDialog(o_YesNoForm)
                    o_YesNoForm.Activate()
                    Select Case o_YesNoForm.UserResponse
                        Case YesNoForm.enumYesNoResponse.ynr_Yes
                            b_Retval = True
                        Case YesNoForm.enumYesNoResponse.ynr_YesToAll
                            b_Retval = True
                            ' Yes to All and No to All are written back through the ByRef flag.
                            ' Later calls that share the flag return without prompting.
                            b_Permission = TriState.True
                        Case YesNoForm.enumYesNoResponse.ynr_No
                            b_Retval = False
                        Case YesNoForm.enumYesNoResponse.ynr_NoToAll
                            b_Retval = False
                            b_Permission = TriState.False
                    End Select
                End Using
        End Select

        ' A closed dialog or any other response counts as No and leaves the flag unchanged.
        Return b_Retval

    End Function

    ''' <summary>
    ''' Check if a File is Read-Only
    ''' </summary>
    ''' <param name="s_FileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function FileIsReadOnly(ByVal s_FileName As String) As Boolean

        Dim b_Retval As Boolean = False

        Try

            ' A missing file counts as not read-only.
            If System.IO.File.Exists(s_FileName) Then
                ' Only the ReadOnly bit is tested, so other attributes such as Hidden or Archive
                ' do not affect the result.
                b_Retval = (System.IO.File.GetAttributes(s_FileName) And IO.FileAttributes.ReadOnly) = IO.FileAttributes.ReadOnly
            End If

        Catch ex As Exception
            ' After the error dialog, False is returned.
            ErrorFormShow(Reflection.MethodBase.GetCurrentMethod.Name(), _
                          String.Format("Reading attributes for {0}", s_FileName), ex, InfoForm.EnumInfoFormType.ift_Error, True)
        End Try

        Return b_Retval

    End Function

    ''' <summary>
    ''' Set or Reset the Read-Only Attribute on a file
    ''' </summary>
    ''' <param name="s_Filename"></param>
    ''' <param name="b_ReadOnly"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function FileSetReadOnly(ByVal s_Filename As String, ByVal b_ReadOnly As Boolean) As Boolean

        ' Returns False only when asked to set read-only on a missing file. Clearing read-only on
        ' a missing file counts as success because the wanted state already holds. There is no Try
        ' here, so attribute errors reach the caller.
        Dim b_Retval As Boolean = False

        ' Does the file exist?
        If b_ReadOnly Then
            ' Set ReadOnly
            If System.IO.File.Exists(s_Filename) Then
                ' Only the ReadOnly bit is added or removed, and the file's other attributes are
                ' kept.
                If Not FileIsReadOnly(s_Filename) Then System.IO.File.SetAttributes(s_Filename, System.IO.File.GetAttributes(s_Filename) Or System.IO.FileAttributes.ReadOnly)
                b_Retval = True
            End If
        Else
            ' Reset ReadOnly
            If System.IO.File.Exists(s_Filename) Then
                If FileIsReadOnly(s_Filename) Then System.IO.File.SetAttributes(s_Filename, System.IO.File.GetAttributes(s_Filename) And Not System.IO.FileAttributes.ReadOnly)
                b_Retval = True
            Else
                b_Retval = True
            End If
        End If

        Return b_Retval

    End Function

    ''' <summary>
    ''' Delete a file
    ''' </summary>
    ''' <param name="s_Filename">The name of the file to be deleted</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function FileDelete(ByVal s_Filename As String, ByVal b_OverrideReadOnly As Boolean) As Boolean

        ' True only when the file existed and was actually deleted. A missing, blocked or still
        ' read-only file gives False.
        Dim b_Retval As Boolean = False

        ' Nothing is deleted when the file's folder holds the "-block install.txt" marker
        ' (AppIsReadWrite returns True). Read-only is checked again after clearing, so a file
        ' whose attribute could not be cleared is kept.
        Try

            ' Make sure it exists
            If System.IO.File.Exists(s_Filename) Then

                ' Make sure we are not installing to the Installer we are running from
                ' Check is based on the concept that the Installer will alway be located in the root of the App Folder,
                '    and a simple File.Exists will eliminate all other cases of file copy
                ' NOTE: For WebApps, this test is reall NA, bt will do not harm
                If Not AppIsReadWrite(IO.Path.GetDirectoryName(s_Filename)) Then

                    ' If we have a Read-Only file, might we be overriding that?
                    If FileIsReadOnly(s_Filename) And b_OverrideReadOnly Then
                        ' Make the file non-Read-Only
                        FileSetReadOnly(s_Filename, False)
                    End If

                    ' If the file is not Read-Only
                    If Not FileIsReadOnly(s_Filename) Then
                        ' Delete the file
                        System.IO.File.Delete(s_Filename)
                        b_Retval = True
                    End If

                End If

            End If

        Catch ex As Exception
            ErrorFormShow(Reflection.MethodBase.GetCurrentMethod.Name(), _
                          String.Format("Deleting file {0}", s_Filename), ex, InfoForm.EnumInfoFormType.ift_Error, True)
        End Try

        Return b_Retval

    End Function

    ''' <summary>
    ''' Delete a Folder
    ''' </summary>
    ''' <param name="s_Folder"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Will only Delete an Empty Folder
    ''' </remarks>
    Friend Function FolderDelete(ByVal s_Folder As String) As Boolean

        ' True only if the folder existed, had no subfolders or files, and was removed. A
        ' non-empty folder is left in place, so deleting a tree needs its children removed first.
        Dim b_Retval As Boolean = False

        Try
            If System.IO.Directory.Exists(s_Folder) Then
                If System.IO.Directory.GetDirectories(s_Folder).Length = 0 Then
                    ' No SubFolders
                    If System.IO.Directory.GetFiles(s_Folder).Length = 0 Then
                        ' No files
                        System.IO.Directory.Delete(s_Folder)
                        b_Retval = True
                    End If
                End If
            End If
        Catch ex As Exception
            ErrorFormShow(Reflection.MethodBase.GetCurrentMethod.Name(), _
                          String.Format("Deleting folder {0}", s_Folder), ex, InfoForm.EnumInfoFormType.ift_Error, True)
        End Try

        Return b_Retval

    End Function

    ''' <summary>
    ''' Check a Topic has a location Property, and return the value of that property
    ''' </summary>
    ''' <param name="m_Topic">The Topic to check</param>
    ''' <param name="s_Location">If set True, the Location</param>
    ''' <returns>True if set, False if not or empy</returns>
    ''' <remarks></remarks>
    Friend Function TopicHasLocation(ByVal m_Topic As MindManager.Interop.Topic, ByRef s_Location As String) As Boolean

        ' Set default return values
        TopicHasLocation = False
        ' Cleared first, so a missing or empty property always yields an empty string and False.
        s_Location = String.Empty

        If TopicHasCustomProperty(m_Topic, "location") Then

            ' Get the Location
            s_Location = TopicGetConfigPropertyAsString(m_Topic, "location")
            If s_Location.Length > 0 _
               Then
                ' Text tokens are resolved only here. TopicGetLocation returns the raw, trimmed
                ' value.
                s_Location = o__BaseApp.TextTokens.StringResolveThis(s_Location, False, False)
                TopicHasLocation = True
            End If

        End If

    End Function

    ''' <summary>
    ''' Get the DefaultLocation for a Topic from its Location Property
    ''' </summary>
    ''' <param name="m_Topic">The Topic</param>
    ''' <param name="s_Location">Will be set to the resolved value of the Location Property, or String.Empty</param>
    ''' <returns>True if we can get a Location, False if not</returns>
    ''' <remarks></remarks>
    Friend Function TopicGetLocation(ByVal m_Topic As MindManager.Interop.Topic, _
                                     ByRef s_Location As String) As Boolean

        ' Set defaults
        s_Location = String.Empty

        ' Process for selected ConfigType
        Select Case TopicGetConfigElementType(m_Topic)

            ' Other element types, including AppInstallNode, never get a location here and give
            ' False.
            Case EnumConfigElementType.cet_FolderInstallNode, _
                 EnumConfigElementType.cet_FileInstallNode, _
                 EnumConfigElementType.cet_FileUninstallNode

                If TopicHasCustomProperty(m_Topic, "location") Then
                    s_Location = TopicGetConfigPropertyAsString(m_Topic, "location").Trim
                End If

        End Select

        ' A value made only of spaces is trimmed to empty and gives False.
        Return Not String.IsNullOrEmpty(s_Location)

    End Function

    Friend Function AttachmentTimestampRead(ByVal m_Topic As MindManager.Interop.Topic, _
                                            ByVal s_AttachmentName As String) As System.DateTime

        ' MinValue means there is no recorded timestamp when the property is missing.
        AttachmentTimestampRead = System.DateTime.MinValue

        If TopicHasCustomProperty(m_Topic, s_AttachmentName) Then
            AttachmentTimestampRead = TopicGetPropertyValueAsDateTime(m_Topic, s_AttachmentName)
        End If

    End Function

    Friend Function AttachmentTimestampWrite(ByVal m_Topic As MindManager.Interop.Topic, _
                                             ByVal s_Attachment As String, _
                                             ByVal d_Date As System.DateTime) As String

        ' Stores the date as a custom property named after the attachment, which
        ' AttachmentTimestampRead reads back.
        TopicAssertCustomProperty(m_Topic, s_Attachment, d_Date, True, False, True)

        Return String.Format("Timestamp {0} {1}", s_Attachment, d_Date.ToString())

    End Function

    ''' <summary>
    ''' When a file was installed, for the edited-since-install tests: its creation time (set on
    ''' install), or the last install of the timestamp file when that is earlier, since a file
    ''' system without a settable creation time reports the last write time instead.
    ''' </summary>
    Friend Function FileInstalledTime(ByVal s_Filename As String, ByVal d_LastInstall As System.DateTime) As System.DateTime

        FileInstalledTime = System.IO.File.GetCreationTime(s_Filename).ToUniversalTime
        If d_LastInstall > System.DateTime.MinValue AndAlso d_LastInstall < FileInstalledTime Then FileInstalledTime = d_LastInstall

    End Function

    ''' <summary>
    ''' Write (or over-write) a TimestampFile
    ''' </summary>
    ''' <param name="s_AppFolder"></param>
    ''' <param name="d_LastInstall"></param>
    ''' <param name="d_NewestFile"></param>
    ''' <remarks></remarks>
    Friend Sub TimestampFileWrite(ByVal s_AppFolder As String, ByVal d_LastInstall As System.DateTime, ByVal d_NewestFile As System.DateTime)

        Dim o_XmlWriter As XmlTextWriter = Nothing

        Try

            ' Any existing file of this name in the app folder is overwritten.
            o_XmlWriter = New XmlTextWriter(System.IO.Path.Combine(s_AppFolder, T_TimestampFile), System.Text.Encoding.UTF8)
            o_XmlWriter.WriteStartDocument(True)
            o_XmlWriter.Formatting = Formatting.Indented
            o_XmlWriter.Indentation = 2

            ' Write the usual header information
            o_XmlWriter.WriteStartElement("updated")
            ' The "s" format (yyyy-MM-ddTHH:mm:ss) keeps no time zone or fractional seconds, so
            ' values read back by TimestampFileRead are truncated to whole seconds.
            o_XmlWriter.WriteAttributeString("newestFile", d_NewestFile.ToString("s"))
            o_XmlWriter.WriteAttributeString("lastInstall", d_LastInstall.ToString("s"))

            With o_XmlWriter
                .WriteEndElement()
                .WriteEndDocument()
                .Close()
            End With

        Catch ex As Exception
            ErrorFormShow(Reflection.MethodBase.GetCurrentMethod.Name(), _
                          "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
        Finally
            ' Covers the case where an exception skipped the Close above.
            If Not o_XmlWriter Is Nothing Then
                o_XmlWriter.Dispose()
                o_XmlWriter = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Read and extract Timestamps from a Timestamp-file
    ''' </summary>
    ''' <param name="s_AppFolder">The Folder to search in</param>
    ''' <param name="d_LastInstall">Will be set to the Install Timestamp - or System.DateTime.MinValue</param>
    ''' <param name="d_Newestfile">Will be set to the newestFile Timestamp - or System.DateTime.MinValue</param>
    ''' <remarks></remarks>
    Friend Sub TimestampFileRead(ByVal s_AppFolder As String, ByRef d_LastInstall As System.DateTime, ByRef d_Newestfile As System.DateTime)

        Dim s_TimestampFilename As String = IO.Path.Combine(s_AppFolder, T_TimestampFile)

        Try

            ' When the file is missing or empty, or an attribute is absent, the ByRef values keep
            ' what the caller passed in.
            If System.IO.File.Exists(s_TimestampFilename) Then
                ' Read fully into a string first, so the file is not held open while parsing.
                Dim s_TimestampText As String = System.IO.File.ReadAllText(s_TimestampFilename)
                If Not String.IsNullOrEmpty(s_TimestampText) Then
                    Using o_XmlReader As XmlReader = XmlReader.Create(New IO.StringReader(s_TimestampText))
                        Do While o_XmlReader.Read()
                            Select Case o_XmlReader.NodeType
                                Case XmlNodeType.Element
                                    Select Case o_XmlReader.Name
                                        Case "updated"
                                            If o_XmlReader.MoveToAttribute("lastInstall") Then
                                                ' Must match the writer's "s" format with invariant
                                                ' culture. A malformed value throws and is reported.
                                                ' If lastInstall fails, newestFile keeps its
                                                ' incoming value.
                                                d_LastInstall = System.DateTime.ParseExact(o_XmlReader.ReadContentAsString, "s", System.Globalization.CultureInfo.InvariantCulture)
                                            End If
                                            If o_XmlReader.MoveToAttribute("newestFile") Then
                                                d_Newestfile = System.DateTime.ParseExact(o_XmlReader.ReadContentAsString, "s", System.Globalization.CultureInfo.InvariantCulture)
                                            End If
                                    End Select
                            End Select
                        Loop
                        o_XmlReader.Close()
                    End Using
                End If
            End If

        Catch ex As Exception
            ErrorFormShow(Reflection.MethodBase.GetCurrentMethod.Name(), _
                          "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
        End Try

    End Sub

#End Region

#Region "Attachments Methods"

    ''' <summary>
    ''' Get a temporary App from a Config Attachment of an InstallerMap Document
    ''' </summary>
    ''' <param name="m_Document">The installerMap Document</param>
    ''' <param name="o_App">The temporary App created - Nothing if failed</param>
    ''' <returns>True if successful, False if not or error</returns>
    ''' <remarks></remarks>
    Friend Function GetTemporaryApp(ByVal m_Document As MindManager.Interop.Document, ByRef o_App As App) As Boolean

        ' Set default return value
        GetTemporaryApp = False

        ' Go....
        If DocumentIsInstallerMap(m_Document) Then

            ' Get the App name
            ' -- You cannot use CurrentApp.Name, as we are still in UnInit state
            Dim s_AppName As String = TopicGetConfigPropertyAsString(m_Document.CentralTopic, "name")

            ' Without a name no config attachment can match, so the result stays False.
            If s_AppName.Length > 0 Then

                Dim o_AppInfo As AppInfo = Nothing

                ' Look for the App to remove
                ' -- Performance is a massive issue here, as we will be checking every atachment on every topic - the only thing to try to optimise here is to check the right type of file
                For Each m_Topic As MindManager.Interop.Topic In m_Document.Range(MindManager.Interop.MmRange.mmRangeAllTopics, True)
                    ' Every topic in the map is visited. TopicHasConfigAttachment only inspects
                    ' FileInstallNode topics.
                    If TopicHasConfigAttachment(m_Topic, s_AppName) Then
                        ' The first topic with a matching attachment ends the search whether or
                        ' not extraction succeeds, so later topics are never tried.
                        If Not TopicExtractApp(m_Topic, s_AppName, o_App, o_AppInfo) Then
                            ' NOTE: Exit here without setting the return value to True
                            '       In any case, this logic is there to ensure we get the right ConfigAttachment,
                            '         and exit immediately once processed
                            Exit For
                        Else
                            GetTemporaryApp = True
                            Exit For
                        End If
                    End If
                Next

                ' Clean-up
                o_AppInfo = Nothing

            End If

        End If

    End Function

    ''' <summary>
    ''' Extract a Temporary App and AppInfo from a ConfigAttcahment, for use by DetectContent
    ''' </summary>
    ''' <param name="m_Topic">The Topic to extract from</param>
    ''' <param name="s_AppName">The Name of the App</param>
    ''' <param name="o_App">The App to extract</param>
    ''' <param name="o_AppInfo">The AppInfo object to use</param>
    ''' <returns>True if successful - False if not or error</returns>
    ''' <remarks></remarks>
    Friend Function TopicExtractApp(ByVal m_Topic As MindManager.Interop.Topic, _
                                    ByVal s_AppName As String, _
                                    ByRef o_App As App, _
                                    ByRef o_AppInfo As AppInfo) As Boolean

        ' Set defaults
        Dim m_Attachment As MindManager.Interop.Attachment = Nothing
        Dim s_TempFilename As String = String.Empty
        Dim s_RawData As String = String.Empty
        Dim s_Name As String = String.Empty
        Dim s_Data As String = String.Empty
        TopicExtractApp = False

        Try
            ' The temp copy uses the attachment's own file name in the temp folder. A leftover
            ' file of that name is deleted first so a stale copy is never read, and Finally
            ' removes the copy on every exit path.
            If TopicGetConfigAttachment(m_Topic, s_AppName, m_Attachment) Then
                ' Get a local temporary Filename
                s_TempFilename = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetFileName(m_Attachment.FileName))
                ' Make sure it doesn't exist
                If System.IO.File.Exists(s_TempFilename) Then System.IO.File.Delete(s_TempFilename)
                ' Save the Attachment as the temp file
                m_Attachment.SaveAs(s_TempFilename)
                If System.IO.File.Exists(s_TempFilename) Then

                    ' Extract 
                    o_AppInfo = New AppInfo(Nothing, IO.Path.Combine(o__CommonAppInfos.AppsFolder, s_AppName), 0, Nothing, False)
                    ' The App is built before import, so when Import returns False, o_App and
                    ' o_AppInfo are still set. Callers must judge success by the return value.
                    o_App = New App(o__BaseApp, s_AppName, 1)
                    o_App.AppInfo = o_AppInfo
                    o_App.Folder = o_AppInfo.Folder

                    ' Populate from the File
                    s_RawData = System.IO.File.ReadAllText(s_TempFilename)
                    If Not String.IsNullOrEmpty(s_RawData) Then
                        ' Create the XmlReader
                        Using o_XmlReader As XmlReader = XmlReader.Create(New IO.StringReader(s_RawData))

                            ' Import from the XML
                            If o_App.Import(o_XmlReader, o_AppInfo, s_Name, s_Data) Then TopicExtractApp = True

                            ' And clean-up
                            o_XmlReader.Close()
                        End Using
                    End If

                End If

            End If

        Catch ex As Exception
            ' Only an exception clears the ByRef outputs.
            o_App = Nothing
            o_AppInfo = Nothing
            TopicExtractApp = False
        Finally
            If System.IO.File.Exists(s_TempFilename) Then System.IO.File.Delete(s_TempFilename)
            m_Attachment = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Check if a Topic has a ConfigAttachment
    ''' </summary>
    ''' <param name="m_Topic"></param>
    ''' <param name="s_AppName">The Name of the App</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function TopicHasConfigAttachment(ByVal m_Topic As MindManager.Interop.Topic, _
                                                ByVal s_AppName As String) As Boolean

        Dim b_Retval As Boolean = False

        ' Topics of any other type return False without reading their attachments.
        If TopicGetConfigElementType(m_Topic) = EnumConfigElementType.cet_FileInstallNode Then

            ' Look for the ConfigFile
            Dim m_ConfigAttachment As MindManager.Interop.Attachment = Nothing
            b_Retval = TopicGetConfigAttachment(m_Topic, s_AppName, m_ConfigAttachment)
            m_ConfigAttachment = Nothing

        End If

        Return b_Retval

    End Function

    ''' <summary>
    ''' Get the Config Attachment from a Topic
    ''' </summary>
    ''' <param name="m_Topic">The Topic to get a ConfigAttachment from</param>
    ''' <param name="s_AppName">The AppName for which to get a ConfigAttachmen</param>
    ''' <param name="m_Attachment">Will be set to the ConfigAttachment - or Nothing in case of error</param>
    ''' <returns>True if found, False if not</returns>
    ''' <remarks></remarks>
    Friend Function TopicGetConfigAttachment(ByVal m_Topic As MindManager.Interop.Topic, _
                                             ByVal s_AppName As String, _
                                             ByRef m_Attachment As MindManager.Interop.Attachment) As Boolean

        ' Example: app "Tools" looks for "Tools configuration.xml". The name is compared
        ' case-insensitively.
        Dim s_AttachmentName As String = String.Format("{0} configuration", s_AppName) & ".xml"


        ' Get the selected ConfigFile
        TopicGetConfigAttachment = False
        m_Attachment = Nothing

        ' The first matching attachment wins, and later duplicates are ignored.
        For Each m_Item As MindManager.Interop.Attachment In m_Topic.Attachments

            If String.Compare(m_Item.FileName, s_AttachmentName, True) = 0 Then
                m_Attachment = m_Item
                TopicGetConfigAttachment = True
                Exit For
            End If

        Next

    End Function

#End Region

#Region "Read-Write"

    ''' <summary>
    ''' True when the existing folder holds the "-block install.txt" marker file. A missing folder
    ''' gives False. FileDelete refuses to delete in folders where this returns True.
    ''' </summary>
    Friend Function AppIsReadWrite(ByVal s_AppFolder As String) As Boolean

        AppIsReadWrite = False

        ' Has to be a valid Folder
        If System.IO.Directory.Exists(s_AppFolder) Then

            ' does the file exist?
            AppIsReadWrite = System.IO.File.Exists(System.IO.Path.Combine(s_AppFolder, "-block install.txt"))

        End If

    End Function

    ''' <summary>
    ''' Creates an empty marker only if none exists, so an existing marker is never rewritten.
    ''' Nothing happens when the folder does not exist.
    ''' </summary>
    Friend Sub AppSetReadWrite(ByVal s_AppFolder As String)

        Dim s_ReadWritefile As String = System.IO.Path.Combine(s_AppFolder, "-block install.txt")

        If System.IO.Directory.Exists(s_AppFolder) Then
            ' Does a the ReadWriteFile exist?
            If Not System.IO.File.Exists(s_ReadWritefile) Then

                ' Create a new ReadWriteFile and write to it
                System.IO.File.WriteAllText(s_ReadWritefile, "")

            End If
        End If

    End Sub

#End Region

End Module
