Imports System.IO

Imports Mindjet.MindManager.Interop
Imports AppStudio.DataExchange

''' <summary>
''' Represents one file inside an installer folder. It keeps the path as written, which may be a
''' token, and resolves it on demand. It links to a file-install topic in the map lazily, and on
''' export it attaches the file to that topic when the file is new or noticeably newer than the
''' recorded timestamp.
''' </summary>
Friend Class InstallerFile : Implements IDisposable

    Private o__Installer As InstallerClass = Nothing
    Private o__Parent As InstallerFolder = Nothing
    ''' <summary>
    ''' This is the linked map topic. It is either set by MapImport or found or created on first
    ''' read of the Topic property.
    ''' </summary>
    Private m__Topic As Mindjet.MindManager.Interop.Topic = Nothing
    Private s__Name As String = String.Empty
    ''' <summary>
    ''' The path as written, which may contain a token. FullName(True) resolves it, while
    ''' FullName(False) returns this text unchanged.
    ''' </summary>
    Private s__FullName As String = String.Empty
    ''' <summary>
    ''' Cached on first read of LocalName. Reset does not clear it, so it keeps the first computed
    ''' value for the object's lifetime.
    ''' </summary>
    Private s__LocalName As String = String.Empty             'Name of the sandbox copy of the file
    ''' <summary>
    ''' Cached file details, created only once the file exists on disk.
    ''' </summary>
    Private o__FileInfo As FileInfo = Nothing

#Region "Create, Sync, Export"

    '========================================================================================================================
    ' The various Sub New() constructor cases are detailed below:
    '========================================================================================================================
    Friend Sub New(ByVal o_Installer As InstallerClass, ByVal o_Parent As InstallerFolder, ByVal s_FullName As String)
        'Creator for Export

        MyBase.New()

        ' Reset runs before the fields are assigned, so every object reference starts from
        ' Nothing.
        Reset()

        o__Installer = o_Installer
        o__Parent = o_Parent
        s__FullName = s_FullName
        ' Name is the last path segment, so "C:\apps\tool.exe" gives "tool.exe". MapExport matches
        ' attachments against this name.
        s__Name = System.IO.Path.GetFileName(s_FullName)

    End Sub

    ''' <summary>
    ''' Clears only the object references. The name strings and the cached local name survive, and
    ''' Dispose relies on this same routine.
    ''' </summary>
    Private Sub Reset()

        o__Installer = Nothing
        o__Parent = Nothing
        m__Topic = Nothing
        o__FileInfo = Nothing

    End Sub
#End Region

#Region "Property Methods - Read Only"
    '========================================================================================================================
    ' This region has property methods that are used to retrieve system information.
    '========================================================================================================================
    Friend ReadOnly Property Parent() As InstallerFolder
        Get
            Return o__Parent
        End Get
    End Property

    Private ReadOnly Property ParentFullName() As String
        Get
            Dim sParent As String = String.Empty

            If o__Parent IsNot Nothing Then
                ' Returns the parent folder's path with tokens resolved, or an empty string when
                ' there is no parent.
                sParent = o__Parent.FullName(True)
            End If

            Return sParent
        End Get
    End Property

    '========================================================================================================================
    Friend ReadOnly Property HasTopic() As Boolean
        '------------------------------------------------------------------------------------------------------------------------
        Get
            Return m__Topic IsNot Nothing
        End Get
    End Property

    '========================================================================================================================
    Friend Property Topic() As Mindjet.MindManager.Interop.Topic
        '------------------------------------------------------------------------------------------------------------------------
        Get
            If Not HasTopic Then
                ' On first access the installer is asked to find a file-install topic keyed by
                ' LocalName. Only when that lookup fails is a new node inserted under the parent
                ' folder's topic and tagged, so a later lookup by the same local name can find it.
                If Not o__Installer.TopicFind(m__Topic, Commons.EnumConfigElementType.cet_FileInstallNode, LocalName, Nothing) Then

                    'Locate the correct position within the installer folder.  
                    m__Topic = InstallerUtilities.TopicInsertInstallerNode(o__Parent.Topic, Commons.EnumConfigElementType.cet_FileInstallNode, Name)

                    'Map the topic to the file
                    Utilities.TopicSetAttribute(m__Topic, "", "GenericID", LocalName)

                    'Make reconcile easier using topic notes
                    m__Topic.Notes.Text = LocalName
                    ' The notes text is written first and then committed, so the local name also
                    ' appears in the topic notes.
                    m__Topic.Notes.Commit()

                End If
            End If

            Return m__Topic

        End Get
        Set(value As Mindjet.MindManager.Interop.Topic)
            ' MapImport assigns an existing topic through this setter, which bypasses the lookup
            ' and insertion done by the getter.
            m__Topic = value
        End Set

    End Property

    '========================================================================================================================
    Friend ReadOnly Property Name() As String
        '------------------------------------------------------------------------------------------------------------------------
        Get
            Return s__Name
        End Get
    End Property

    '========================================================================================================================
    Friend ReadOnly Property FullName(ByVal b_Resolve As Boolean) As String
        '------------------------------------------------------------------------------------------------------------------------
        Get
            ' The name is resolved only when asked and only when the stored name is a token. The
            ' unresolved form is used for LocalName and Dump, and the resolved form for
            ' file-system access.
            If b_Resolve And Utilities.StringIsToken(s__FullName) Then
                Return Commons.o__BaseApp.TextTokens.StringResolveThis(s__FullName, False, False)
            Else
                Return s__FullName
            End If
        End Get
    End Property

    '========================================================================================================================
    Private ReadOnly Property LocalName() As String
        '------------------------------------------------------------------------------------------------------------------------
        Get
            'Name in the sandbox directory: app_root\<charcount>_<uniquename>

            If String.IsNullOrEmpty(s__LocalName) Then
                ' The local name is computed once from the unresolved name, so later changes to
                ' token values do not alter the sandbox name.
                s__LocalName = o__Installer.GetLocalName(Me.FullName(False))
            End If

            Return s__LocalName

        End Get
    End Property
#End Region

#Region "Indicators and tests"
    '========================================================================================================================
    ' This region has methods that test for specific conditions.
    '========================================================================================================================
    Friend Function FileExists() As Boolean
        '------------------------------------------------------------------------------------------------------------------------
        Return System.IO.File.Exists(Me.FullName(True))
    End Function

    '========================================================================================================================
    Private ReadOnly Property FileInfo() As FileInfo
        '------------------------------------------------------------------------------------------------------------------------
        Get
            ' The details are cached only after the file exists. While the file is missing, each
            ' read returns Nothing and checks again on the next call.
            If o__FileInfo Is Nothing Then
                If Me.FileExists Then
                    o__FileInfo = New FileInfo(Me.FullName(True))
                End If
            End If

            Return o__FileInfo
        End Get
    End Property

    '========================================================================================================================
    Friend Function FileIsOpen() As Boolean
        '------------------------------------------------------------------------------------------------------------------------
        Dim b_Open As Boolean = False

        ' The installer document itself is skipped, so its own file never counts as open. The
        ' comparison is case-sensitive.
        If String.Compare(Me.FullName(True), o__Installer.Document.FullName) <> 0 Then
            If DocumentIsLoaded(Me.FullName(True)) Then
                b_Open = True
            End If
        End If

        Return b_Open
    End Function

#End Region

#Region "Export (Project/Generate)"

    '========================================================================================================================
    '========================================================================================================================
    Friend Sub MapImport(ByVal m_Topic As Mindjet.MindManager.Interop.Topic)
        '------------------------------------------------------------------------------------------------------------------------
        Me.Topic = m_Topic  'links to the installer nodes

        ' The location property takes precedence, and an empty or missing location falls back to
        ' the topic's text.
        Dim s_FileLocation As String = Utilities.TopicGetPropertyValueAsString(m_Topic, "location", "")
        If String.IsNullOrEmpty(s_FileLocation) Then
            s_FileLocation = Utilities.TopicGetText(m_Topic)
        End If

        ' Path.Combine returns the location unchanged when it is rooted. Otherwise it joins the
        ' location to the parent folder's resolved path.
        s__FullName = System.IO.Path.Combine(o__Parent.FullName(True), s_FileLocation)

    End Sub

    '========================================================================================================================
    ' The file shares the timestamp of the topic that it is attached to.
    '========================================================================================================================
    Friend Sub MapExport()
        '------------------------------------------------------------------------------------------------------------------------
        Dim m_Attachment As Mindjet.MindManager.Interop.Attachment = Nothing
        ' A 1-based index into the attachments collection, kept after the loop so the matched
        ' attachment can be removed by position.
        Dim i_Index As Integer
        ' Placeholder timestamp, overwritten whenever a matching attachment is found.
        Dim t_FileCreated As DateTime = New DateTime(2000, 1, 1)
        Dim b_Replace As Boolean
        Dim s_Prompt As String
        Dim s_LogMessage As String = String.Empty
        Dim i_Difference As Long = 0

        Try
            'Find the attachment, if it exists
            For i_Index = 1 To Me.Topic.Attachments.Count
                ' Attachments are matched by exact, case-sensitive file name, and the first match
                ' wins.
                If Me.Topic.Attachments.Item(i_Index).FileName = Me.Name Then
                    m_Attachment = Me.Topic.Attachments.Item(i_Index)
                    Exit For
                End If
            Next

            If m_Attachment IsNot Nothing Then
                Utilities.SessionLogLineAppend(s_LogMessage, Utilities.StringQuote(m_Attachment.FileName), True)
                ' The recorded timestamp stored on the topic is compared with the file's last
                ' write time converted to UTC.
                t_FileCreated = InstallerUtilities.AttachmentTimestampRead(Me.Topic, Me.FileInfo.Name)
                i_Difference = DateAndTime.DateDiff(DateInterval.Second, t_FileCreated, Me.FileInfo.LastWriteTime.ToUniversalTime)

                ' The attachment is replaced only when the file is at least 5 seconds newer than
                ' the record. Recorded 10:00:00 against a write at 10:00:07 gives 7 and triggers
                ' replacement, while a file older than the record gives a negative difference and
                ' is left alone.
                If i_Difference >= 5 Then
                    Utilities.SessionLogLineAppend(s_LogMessage, String.Format("DateDiff = {0}s", i_Difference.ToString), False)
                    b_Replace = True

                    ' A blocked topic asks for permission using the installer's shared Permission
                    ' setting, while an unblocked one is replaced without asking.
                    If Utilities.TopicIsBlocked(Me.Topic) Then
                        s_Prompt = String.Format("Update blocked attached file {0}?", m_Attachment.FileName)
                        b_Replace = InstallerUtilities.GetOverwritePermission(s_Prompt, o__Installer.Permission)
                    End If

                    'back end strategy of delete and refresh is considered to be better design
                    If b_Replace Then
                        Utilities.SessionLogLineAppend(s_LogMessage, "Replaced", False)
                        ' The attachment is removed by its index and the reference is cleared, so
                        ' the branch below attaches the current file again.
                        Me.Topic.Attachments.Remove(i_Index)
                        m_Attachment = Nothing
                    End If
                Else
                    Utilities.SessionLogLineAppend(s_LogMessage, "DateDiff < 5s", False)
                End If
            End If

            If m_Attachment Is Nothing Then
                ' This branch runs for a new file or a replaced one. It attaches the file, records
                ' its UTC write time on the topic for the next comparison, and adds a line to the
                ' installer's update list.
                m_Attachment = Me.Topic.Attachments.Add(Me.FileInfo.FullName)
                Utilities.SessionLogLineAppend(s_LogMessage, InstallerUtilities.AttachmentTimestampWrite(Me.Topic, Me.FileInfo.Name, _
                                                                            Me.FileInfo.LastWriteTime.ToUniversalTime), False)
                o__Installer.UpdateList.Add(String.Format("{0}  File: {1} ({2} UTC)", vbNewLine, Me.FileInfo.Name, CStr(Me.FileInfo.LastWriteTime.ToUniversalTime)))
            End If

            ' The accumulated log lines for this file are posted once, whatever the outcome.
            Utilities.SessionLogPost(1, "AppExportFile()", s_LogMessage)

        Catch ex As Exception
            ' Any exception is shown in an error form and not rethrown, so the caller continues
            ' after this file.
            ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)

        Finally
            m_Attachment = Nothing

        End Try

    End Sub
#End Region

#Region "Debug functions"
    '========================================================================================================================
    ' The various diagnostic methods for use during development.
    '========================================================================================================================
    Friend Function Dump(ByVal i_Indent As Integer) As String
        '------------------------------------------------------------------------------------------------------------------------
        Const I_BASEINDENT = 4
        Dim s_Dump As String

        ' Indents by four spaces per level, so level 2 gives eight spaces. It shows the unresolved
        ' full name.
        s_Dump = StrDup(i_Indent * I_BASEINDENT, " ") & _
                 String.Format("InstallerFile: Parent=""{0}"", Name=""{1}"", FullName=""{2}""", Me.Parent.Name, Me.Name, Me.FullName(False))

        Return s_Dump
    End Function
#End Region

#Region "IDisposable Support"
    '========================================================================================================================
    ' A standard block of code added by the VB.NET framework to provide a mechanism for releasing resources.
    '========================================================================================================================
    Private b_DisposedValue As Boolean    ' To detect redundant calls

    '========================================================================================================================
    Protected Overridable Sub Dispose(ByVal b_Disposing As Boolean)
        '------------------------------------------------------------------------------------------------------------------------
        If Not Me.b_DisposedValue Then
            ' References are cleared only on explicit disposal. The flag is set either way, so any
            ' later call does nothing.
            If b_Disposing Then
                Reset()
            End If
        End If
        Me.b_DisposedValue = True
    End Sub

    '========================================================================================================================
    ' This code added by the VB.NET framework to correctly implement Dispose
    ' This is the code to call to clean up the resources when the class is no longer needed.
    Public Sub Dispose() Implements IDisposable.Dispose
        '------------------------------------------------------------------------------------------------------------------------
        Dispose(True)
        ' Tells the garbage collector that no finalizer needs to run for this object.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
