Imports System.Globalization
Imports System.IO
Imports Mindjet.MindManager.Interop
Imports AppStudio.DataExchange

Friend Module AppSigning

    ''' <summary>
    ''' Runs an interactive loop where each answer to the prompt picks one action, and each pass
    ''' shows the resulting status, signer name and comments in a single message box. An empty
    ''' answer ends the loop, and a cancelled input box also returns an empty string.
    ''' </summary>
    Friend Sub DocumentDebugSignature(ByVal m_Document As Mindjet.MindManager.Interop.Document)

        Dim s_Prompt As String
        Dim s_Status As String = String.Empty
        ' These variables are declared outside the loop, so a pass whose action fails early keeps
        ' the name, comments and hash left by an earlier pass. For example, a failed installer-map
        ' test never reaches IsSigned, so s_SigName is not overwritten.
        Dim e_SigStatus As Commons.enumSigStatus
        Dim i_SigHash As Long = 0
        Dim s_SigName As String = String.Empty
        Dim s_SigComments As String = String.Empty

        Do
            s_Prompt = InputBox("C:check S:sign U:unsign")

            ' ToLower makes upper- and lower-case letters select the same action, so "S" and "s"
            ' both sign.
            Select Case s_Prompt.ToLower
                Case "s"
                    e_SigStatus = DocumentSign(m_Document, s_Status, i_SigHash, s_SigName, s_SigComments)
                Case "c"
                    e_SigStatus = DocumentCheckSignature(m_Document, s_Status, i_SigHash, s_SigName, s_SigComments)
                Case "u"
                    e_SigStatus = DocumentUnsign(m_Document, s_Status, i_SigHash, s_SigName, s_SigComments)
                Case ""
                    Exit Do
                ' Any other non-empty text is hashed with the same StringGetHash used for
                ' signatures. Setting sig_Signed sends the result to the information box rather
                ' than the exclamation box.
                Case Else
                    e_SigStatus = Commons.enumSigStatus.sig_Signed
                    s_Status = "Hash: " & StringGetHash(s_Prompt).ToString
            End Select

            ' Invalid and Error results use the exclamation icon, and all other results use the
            ' information icon. Both format strings put the status, signer name and comments on
            ' separate lines.
            Select Case e_SigStatus
                Case Commons.enumSigStatus.sig_Invalid, Commons.enumSigStatus.sig_Error
                    MessageBox(String.Format("{1}{0}{2}{0}{3}", vbNewLine, s_Status, s_SigName, s_SigComments), _
                        MsgBoxStyle.Exclamation, "")
                Case Else
                    MessageBox(String.Format("{1}{0}{2}{0}{3}", vbNewLine, s_Status, s_SigName, s_SigComments), _
                        MsgBoxStyle.Information, "")
            End Select

        Loop

    End Sub

    '========================================================================================================================
    ' Return TRUE if document is signed, FALSE otherwise. No sanity checking or user reporting. Used for logging.
    '========================================================================================================================
    Friend Function DocumentIsSigned(ByVal m_Document As Mindjet.MindManager.Interop.Document) As Boolean
        '----------------------------------------------------------------------------------------------------------------------
        Dim b_IsSigned As Boolean
        ' The status value and message are filled by the checks but then dropped, because callers
        ' only get the boolean.
        Dim e_SigStatus As Commons.enumSigStatus = Nothing
        Dim s_Status As String = String.Empty
        Dim s_SigName As String = String.Empty
        Dim s_SigComments As String = String.Empty

        b_IsSigned = False
        ' IsSigned runs only after the installer-map test passes. A Nothing document or a
        ' non-installer map therefore returns False without touching any attributes.
        If IsInstallerMap(m_Document, s_Status, e_SigStatus) Then
            If IsSigned(m_Document, s_Status, e_SigStatus, s_SigName, s_SigComments) Then
                b_IsSigned = True
            End If
        End If

        Return b_IsSigned

    End Function

    '========================================================================================================================
    ' Sign the document by storing a hash of its installer content as a document attribute.
    '========================================================================================================================
    Friend Function DocumentSign(ByVal m_Document As Mindjet.MindManager.Interop.Document, _
                                                ByRef s_Status As String, ByRef i_SigHash As Long, _
                                                ByRef s_SigName As String, ByRef s_SigComments As String) As Commons.enumSigStatus
        '------------------------------------------------------------------------------------------------------------------------
        Dim e_SigStatus As Commons.enumSigStatus

        '---- CONDITIONS: Licence number is present
        '                 Document is an installer map
        '                 User has write privileges
        '                 Document has been saved
        '                 There is a valid user name
        s_Status = ""

        ' AndAlso stops at the first failing condition, so s_Status and e_SigStatus describe only
        ' that failure and the later checks do not run. IsSaved and CanSign append lines with
        ' StringAppendLine, which is why s_Status is cleared just above. HasLicence runs before
        ' IsInstallerMap, so a missing licence is reported even for a Nothing document.
        If HasLicence(s_Status, e_SigStatus) AndAlso _
            IsInstallerMap(m_Document, s_Status, e_SigStatus) AndAlso _
            CanEdit(m_Document, s_Status, e_SigStatus) AndAlso _
            IsSaved(m_Document, s_Status, e_SigStatus) AndAlso _
            CanSign(m_Document, s_Status, e_SigStatus) Then

            If m_Document.IsModified Then
                m_Document.Save()
            End If

            ' DocumentHash writes the checksum into i_SigHash by reference, so the caller also
            ' receives the value that was stored.
            DocumentHash(m_Document, i_SigHash)

            ' The hash is stored as decimal text in the document's own attribute namespace under
            ' the name AppSignature. DocumentCheckSignature reads it back with StringToLong.
            m_Document("https://www.quavevikconsulting.com/attributes").SetAttributeValue("AppSignature", i_SigHash.ToString)

            s_Status = ""
            ' The signature is verified straight away by recomputing the hash and comparing it
            ' with the stored text. That check also fills s_SigName and s_SigComments, and the
            ' document yields sig_Signed when the stored value reads back equal.
            e_SigStatus = DocumentCheckSignature(m_Document, s_Status, i_SigHash, s_SigName, s_SigComments)

        End If

        ' e_SigStatus is set either by the first failing condition or by the re-check. It is never
        ' returned without one of those having assigned it.
        Return e_SigStatus

    End Function

    '========================================================================================================================
    Friend Function DocumentCheckSignature(ByVal m_Document As Mindjet.MindManager.Interop.Document, _
                                    ByRef s_Status As String, ByRef i_SigHash As Long, _
                                    ByRef s_SigName As String, ByRef s_SigComments As String) As Commons.enumSigStatus
        '------------------------------------------------------------------------------------------------------------------------
        Dim e_SigStatus As Commons.enumSigStatus
        ' This is the hash saved at signing time, parsed back from the attribute text.
        Dim i_OldHash As Long

        '---- CONDITIONS: Map is signed
        '                 Signature is valid
        s_Status = ""

        ' If the map is not an installer map, or has no non-blank AppSignature attribute, the
        ' function returns the status set by the failing test (sig_Error or sig_Unsigned). In that
        ' case no hash is computed and i_SigHash keeps the caller's value.
        If IsInstallerMap(m_Document, s_Status, e_SigStatus) AndAlso _
            IsSigned(m_Document, s_Status, e_SigStatus, s_SigName, s_SigComments) Then

            i_OldHash = StringToLong(m_Document("https://www.quavevikconsulting.com/attributes").GetAttributeValue("AppSignature"))
            ' The hash is recomputed over the map's current content, and i_SigHash receives this
            ' fresh value rather than the stored one.
            DocumentHash(m_Document, i_SigHash)

            ' Any change to a hashed document property, element setting or attachment metadata
            ' since signing changes the hash. For example, a stored 40123 against a recomputed
            ' 40987 gives sig_Invalid, while equal values give sig_Signed.
            If i_SigHash <> i_OldHash Then               'SIGNATURE INVALID
                e_SigStatus = Commons.enumSigStatus.sig_Invalid
                s_Status = String.Format("{0} signature is invalid", "App Sharing Map")

            Else
                e_SigStatus = Commons.enumSigStatus.sig_Signed              'SIGNATURE IS VALID
                s_Status = String.Format("{0} is signed", "App Sharing Map")

            End If
        End If

        Return e_SigStatus

    End Function

    '========================================================================================================================
    Public Function DocumentUnsign(ByVal m_Document As Mindjet.MindManager.Interop.Document, _
                                ByRef s_Status As String, ByRef i_SigHash As Long, _
                                ByRef s_SigName As String, ByRef s_SigComments As String) As Commons.enumSigStatus
        '------------------------------------------------------------------------------------------------------------------------
        Dim e_SigStatus As Commons.enumSigStatus

        '---- CONDITIONS: Licence number is present 
        '                 Document is an installer map
        '                 Document is signed
        '                 User has write privileges
        Dim s_Dummy As String = String.Empty

        ' Unsigning needs an existing signature, so an unsigned map fails at IsSigned and returns
        ' sig_Unsigned. The licence and edit-permission rules are the same as for signing, but the
        ' document does not have to be saved.
        If HasLicence(s_Status, e_SigStatus) AndAlso _
            IsInstallerMap(m_Document, s_Status, e_SigStatus) AndAlso _
            IsSigned(m_Document, s_Status, e_SigStatus, s_SigName, s_SigComments) AndAlso _
            CanEdit(m_Document, s_Status, e_SigStatus) Then

            ' Removing the attribute is what makes the map read as unsigned, since IsSigned tests
            ' for its presence and a non-blank value.
            m_Document("https://www.quavevikconsulting.com/attributes").DeleteAttribute("AppSignature")

            ' With the attribute gone, the re-check stops in IsSigned, so the expected result is
            ' sig_Unsigned with an "is not signed" status. s_Dummy takes the name and comments,
            ' which leaves the caller's values from the IsSigned call above intact.
            e_SigStatus = DocumentCheckSignature(m_Document, s_Status, i_SigHash, s_Dummy, s_Dummy)

        End If

        Return e_SigStatus

    End Function

    '========================================================================================================================
    ' CONDITION:       Document is an installer map
    ' PRECEDING TESTS: None
    '========================================================================================================================
    Private Function IsInstallerMap(ByVal m_Document As Mindjet.MindManager.Interop.Document, _
                                ByRef s_Status As String, ByRef e_Status As Commons.enumSigStatus) As Boolean
        '------------------------------------------------------------------------------------------------------------------------

        Dim b_IsInstallerMap As Boolean = False

        ' A Nothing document fails this test. CanSign and IsSaved dereference the document without
        ' checking for Nothing, so they must run only after this test has passed.
        If m_Document IsNot Nothing AndAlso DocumentIsInstallerMap(m_Document) Then
            b_IsInstallerMap = True
        End If

        If Not b_IsInstallerMap Then
            s_Status = String.Format("Document is not {0}", "App Sharing Map")
            ' Only a failure writes to the ByRef status pair, so a passing test leaves the earlier
            ' message and status unchanged.
            e_Status = Commons.enumSigStatus.sig_Error
        End If

        Return b_IsInstallerMap

    End Function

    '========================================================================================================================
    ' CONDITION:       Licence number is present
    ' PRECEDING TESTS: None
    '========================================================================================================================
    Private Function HasLicence(ByRef s_Status As String, ByRef e_Status As Commons.enumSigStatus) As Boolean
        '------------------------------------------------------------------------------------------------------------------------
        Dim b_HasLicence As Boolean = False

        ' This passes only when the licence allows the given feature at the commercial developer
        ' level. It does not depend on the document, so it is the same for every map in a session.
        If o__Licences.FeatureLevelCheck("M126", Licence.enumFeatureLevel.flv_CommercialDeveloper) Then
            b_HasLicence = True
        End If

        If Not b_HasLicence Then
            s_Status = String.Format("Invalid {0} licence key for this action", My.Resources.T_BaseAppNameShort)
            e_Status = Commons.enumSigStatus.sig_Error
        End If

        Return b_HasLicence

    End Function

    '========================================================================================================================
    ' CONDITION:       Document is signed & valid name
    ' PRECEDING TESTS: Document is an installer map
    '========================================================================================================================
    Private Function IsSigned(ByVal m_Document As Mindjet.MindManager.Interop.Document, _
                                ByRef s_Status As String, ByRef e_Status As Commons.enumSigStatus, _
                                ByRef s_SigName As String, ByRef s_SigComments As String) As Boolean
        '------------------------------------------------------------------------------------------------------------------------
        Dim b_IsSigned As Boolean = False

        '---- Signature status
        If m_Document IsNot Nothing Then
            With m_Document
                ' A map counts as signed only when the namespace exists, the attribute exists, and
                ' its value is non-blank after trimming. An attribute holding only spaces
                ' therefore counts as unsigned.
                If .HasAttributesNamespace("https://www.quavevikconsulting.com/attributes") Then
                    If m_Document("https://www.quavevikconsulting.com/attributes").HasAttribute("AppSignature") Then
                        If m_Document("https://www.quavevikconsulting.com/attributes").GetAttributeValue("AppSignature").Trim.Length > 0 Then
                            b_IsSigned = True
                        End If
                    End If
                End If

                '---- User Name & Organization for error messages
                s_SigName = String.Empty
                ' The display name is built from the author, email and company, each trimmed and
                ' skipped when blank. Author "Author", email "Email" and company "Org" give
                ' "Author (Email) of Org". Only a company "Org" gives "Org", and author plus
                ' company give "Author of Org".
                If .Properties.AuthorName.Trim.Length > 0 Then
                    s_SigName = .Properties.AuthorName.Trim
                End If
                If .Properties.EmailAddress.Trim.Length > 0 Then
                    If s_SigName.Length > 0 Then
                        s_SigName = String.Format("{0} ({1})", s_SigName, .Properties.EmailAddress.Trim)
                    Else
                        s_SigName = .Properties.EmailAddress.Trim
                    End If
                End If
                If .Properties.CompanyName.Trim.Length > 0 Then
                    If s_SigName.Length > 0 Then
                        s_SigName = String.Format("{0} of {1}", s_SigName, .Properties.CompanyName.Trim)
                    Else
                        s_SigName = .Properties.CompanyName.Trim
                    End If
                End If

                ' Comments are filled whether or not the map is signed, because this block runs
                ' whenever the document is not Nothing.
                s_SigComments = m_Document.Properties.Comments.Trim
            End With

        End If

        ' An unsigned map reports sig_Unsigned rather than sig_Error, which the debug loop shows
        ' with the information icon.
        If Not b_IsSigned Then
            s_Status = "Installer Map is not signed"
            e_Status = Commons.enumSigStatus.sig_Unsigned
        End If

        Return b_IsSigned

    End Function

    '========================================================================================================================
    ' CONDITION:       User has write privileges
    ' PRECEDING TESTS: Document is an installer map
    '========================================================================================================================
    Private Function CanEdit(ByVal m_Document As Mindjet.MindManager.Interop.Document, _
                                ByRef s_Status As String, ByRef e_Status As Commons.enumSigStatus) As Boolean
        '------------------------------------------------------------------------------------------------------------------------

        Dim b_CanEdit As Boolean = False

        If m_Document IsNot Nothing Then
            With m_Document
                ' Both permissions are required: adding attachments and editing properties. The
                ' attribute write in signing and the deletion in unsigning run only after this
                ' check passes.
                If .IsEditableFor(MmContributorPermissions.mmContributorAddAttachments) Then
                    If .IsEditableFor(MmContributorPermissions.mmContributorEditProperties) Then
                        b_CanEdit = True
                    End If
                End If
            End With
        End If

        If Not b_CanEdit Then
            e_Status = Commons.enumSigStatus.sig_Error
            s_Status = String.Format("{0} has insufficient contributor permissions", "App Sharing Map")
        End If

        Return b_CanEdit

    End Function

    '========================================================================================================================
    ' CONDITION:       User name is defined
    ' PRECEDING TESTS: Document is an installer map
    '========================================================================================================================
    Private Function CanSign(ByVal m_Document As Mindjet.MindManager.Interop.Document, _
                                ByRef s_Status As String, ByRef e_Status As Commons.enumSigStatus) As Boolean
        '------------------------------------------------------------------------------------------------------------------------
        Dim b_CanSign As Boolean = True

        ' The two checks are independent and both always run. With a blank application user name
        ' and a blank organization, s_Status gets two lines and the result is False. The user name
        ' comes from the application options, not from the document.
        If Len(Trim(ConnectFunctions.m__MindManager.Options.UserName)) = 0 Then
            StringAppendLine(s_Status, "User name not defined in MindManager Options")
            e_Status = Commons.enumSigStatus.sig_Error
            b_CanSign = False
        End If

        ' A blank organization name fails signing. IsSigned uses this name when it builds the
        ' signer's display name.
        If Len(Trim(m_Document.Properties.CompanyName)) = 0 Then
            StringAppendLine(s_Status, String.Format("Organization name is not defined in {0} Properties", "App Sharing Map"))
            e_Status = Commons.enumSigStatus.sig_Error
            b_CanSign = False
        End If

        Return b_CanSign

    End Function

    '========================================================================================================================
    ' CONDITION:       Document is saved
    ' PRECEDING TESTS: Document is an installer map
    '========================================================================================================================
    Private Function IsSaved(ByVal m_Document As Mindjet.MindManager.Interop.Document, _
                                ByRef s_Status As String, ByRef e_Status As Commons.enumSigStatus) As Boolean
        '------------------------------------------------------------------------------------------------------------------------
        Dim b_IsSaved As Boolean = True

        ' A document with an empty path has never been saved, and a modified one has unsaved
        ' changes. Either case fails, and Or evaluates both sides.
        If m_Document.Path.Length = 0 Or m_Document.IsModified Then
            StringAppendLine(s_Status, String.Format("{0} must be saved first", "App Sharing Map"))
            e_Status = Commons.enumSigStatus.sig_Error
            b_IsSaved = False
        End If

        Return b_IsSaved

    End Function

    '========================================================================================================================
    '========================================================================================================================
    Private Sub DocumentHash(ByVal m_Document As Mindjet.MindManager.Interop.Document, ByRef i_Hash As Long)
        '------------------------------------------------------------------------------------------------------------------------
        'Use the installer map element names and attachments to generate a checksum

        Dim s_CSItems As List(Of String) = New List(Of String)      'Elements for Checksum
        ' i_Items counts attachments only for the log message, while i_Topics counts the installer
        ' elements that TopicHash recognises.
        Dim i_Items As Integer = 0
        Dim i_Topics As Integer = 0

        '----Document level info
        s_CSItems.Add(m_Document.Properties.Subject)
        ' The document properties lead the list in a fixed order. Because the items are joined
        ' into a single string, adding, removing or reordering entries here changes every hash and
        ' breaks existing signatures.
        s_CSItems.Add(m_Document.Properties.Category)
        s_CSItems.Add(m_Document.Properties.AuthorName)
        s_CSItems.Add(m_Document.Properties.EmailAddress)
        s_CSItems.Add(m_Document.Properties.CompanyName)
        s_CSItems.Add(m_Document.Properties.ManagerName)
        s_CSItems.Add(m_Document.Properties.Comments)

        '----Sub-topics
        TopicHash(m_Document.CentralTopic, s_CSItems, i_Topics)

        ' The items are joined with "." before hashing, and a fixed offset is added to the result.
        ' For example, the items "A", "", "B" hash the string "A..B", so an empty property still
        ' shifts the positions of the items that follow it.
        i_Hash = StringGetHash(String.Join(".", s_CSItems.ToArray)) + 1972

        ' The debug entry is built only when the session log is active. It counts attachments
        ' separately over all topics, so it does not affect the hash.
        If o__SessionLog.IsActive Then
            For Each m_Topic As Mindjet.MindManager.Interop.Topic In m_Document.Range(MmRange.mmRangeAllTopics, True)
                i_Items += m_Topic.Attachments.Count
            Next
            Dim s_Message As String = String.Format("{1} hash values{0}{2}{0}{3}", _
                            vbNewLine, "App Sharing Map", String.Join(vbNewLine, s_CSItems.ToArray), _
                            String.Format("Signing checksum for {0}: {1} element(s), {2} Attachment(s), Hash {3}", _
                                            m_Document.Name, i_Topics.ToString, i_Items.ToString, i_Hash.ToString))
            o__SessionLog.Write(LogFile.EnumLogEntryType.lfl_Debug, s_Message)
        End If

        'Clean up
        s_CSItems.Clear()
        ' The list is released after the hash has already been copied into i_Hash, so clearing it
        ' does not affect the result.
        s_CSItems = Nothing

    End Sub

    '========================================================================================================================
    '========================================================================================================================
    Private Sub TopicHash(ByVal m_Topic As Mindjet.MindManager.Interop.Topic, _
                                ByRef s_CSItems As List(Of String), ByRef i_Elements As Integer)
        '------------------------------------------------------------------------------------------------------------------------
        Dim s_Property As String = String.Empty

        '---- Check custom properties for all installer elements (use Debug map to check that these agree).
        Select Case Utilities.TopicGetConfigElementType(m_Topic)
            ' Each installer element type adds its named custom properties in a fixed order. A
            ' property that is absent adds nothing, because the empty Then branch skips it. The
            ' 'REQUIRED' markers are not enforced here.
            Case Commons.EnumConfigElementType.cet_AppInstallNode
                If Not TopicReadProperty(m_Topic, "name", s_Property) Then    'REQUIRED
                Else
                    s_CSItems.Add(s_Property)
                End If

                If Not TopicReadProperty(m_Topic, "version", s_Property) Then    'REQUIRED
                Else
                    s_CSItems.Add(s_Property)
                End If

                If Not TopicReadProperty(m_Topic, "tip", s_Property) Then   'OPTIONAL
                Else
                    s_CSItems.Add(s_Property)
                End If

                If Not TopicReadProperty(m_Topic, "disabledOnInstall", s_Property) Then   'OPTIONAL
                Else
                    s_CSItems.Add(s_Property)
                End If

                ' i_Elements is passed ByRef through the whole recursion, so it ends up as the
                ' count of recognised installer elements in the map, which is used only for
                ' logging.
                i_Elements += 1

            Case Commons.EnumConfigElementType.cet_FolderInstallNode
                If Not TopicReadProperty(m_Topic, "location", s_Property) Then  'REQUIRED
                Else
                    s_CSItems.Add(s_Property)
                End If

                If Not TopicReadProperty(m_Topic, "canUninstall", s_Property) Then   'OPTIONAL
                Else
                    s_CSItems.Add(s_Property)
                End If

                i_Elements += 1

            Case Commons.EnumConfigElementType.cet_FileInstallNode
                If Not TopicReadProperty(m_Topic, "location", s_Property) Then  'REQUIRED
                Else
                    s_CSItems.Add(s_Property)
                End If

                If Not TopicReadProperty(m_Topic, "runPreInstall", s_Property) Then  'OPTIONAL
                Else
                    s_CSItems.Add(s_Property)
                End If

                If Not TopicReadProperty(m_Topic, "runPostInstall", s_Property) Then  'OPTIONAL
                Else
                    s_CSItems.Add(s_Property)
                End If

                If Not TopicReadProperty(m_Topic, "runPreUninstall", s_Property) Then  'OPTIONAL
                Else
                    s_CSItems.Add(s_Property)
                End If

                If Not TopicReadProperty(m_Topic, "readOnly", s_Property) Then 'OPTIONAL
                Else
                    s_CSItems.Add(s_Property)
                End If

                ' For file nodes, each attached file's name is also tried as a property name. A
                ' custom property named after an attachment therefore becomes part of the hash.
                For Each m_Attachment As Mindjet.MindManager.Interop.Attachment In m_Topic.Attachments
                    If Not TopicReadProperty(m_Topic, m_Attachment.FileName, s_Property) Then
                    Else
                        s_CSItems.Add(s_Property)
                    End If
                Next

                i_Elements += 1

            Case Commons.EnumConfigElementType.cet_FileUninstallNode
                If Not TopicReadProperty(m_Topic, "location", s_Property) Then  'REQUIRED
                Else
                    s_CSItems.Add(s_Property)
                End If

                If Not TopicReadProperty(m_Topic, "name", s_Property) Then  'REQUIRED
                Else
                    s_CSItems.Add(s_Property)
                End If

                i_Elements += 1
        End Select

        ' Every topic adds metadata for each of its attachments, whatever the topic's element
        ' type: GUID, name, invariant size, and creation and modification times in the sortable
        ' "s" format. File content is never read, so changing an attachment's bytes alters the
        ' hash only through its size or timestamps.
        For Each m_Attachment As Mindjet.MindManager.Interop.Attachment In m_Topic.Attachments
            s_CSItems.Add(m_Attachment.Guid)
            s_CSItems.Add(m_Attachment.FileName)
            s_CSItems.Add(m_Attachment.FileSize.ToString(CultureInfo.InvariantCulture))        'ignore file content - invariant culture avoids localisation differences
            s_CSItems.Add(m_Attachment.TimeCreated.ToString("s"))
            s_CSItems.Add(m_Attachment.TimeModified.ToString("s"))
        Next

        ' The walk is depth-first: sub-topics first, then callouts on relationships, then floating
        ' topics or the topic's own callouts. Item order feeds the joined string, so changing this
        ' order changes every hash.
        For Each m_SubTopic As Mindjet.MindManager.Interop.Topic In m_Topic.AllSubTopics
            TopicHash(m_SubTopic, s_CSItems, i_Elements)
        Next

        For Each m_Relationship As Mindjet.MindManager.Interop.Relationship In m_Topic.AllRelationships
            For Each m_CalloutTopic As Mindjet.MindManager.Interop.Topic In m_Relationship.AllCalloutTopics
                TopicHash(m_CalloutTopic, s_CSItems, i_Elements)
            Next
        Next

        ' Floating topics belong to the document, so only the central topic visits them. This
        ' includes them once per hash without repeating them at every level.
        If m_Topic.IsCentralTopic Then
            For Each m_FloatingTopic As Mindjet.MindManager.Interop.Topic In m_Topic.Document.AllFloatingTopics
                TopicHash(m_FloatingTopic, s_CSItems, i_Elements)
            Next
        Else
            For Each m_CalloutTopic As Mindjet.MindManager.Interop.Topic In m_Topic.AllCalloutTopics
                TopicHash(m_CalloutTopic, s_CSItems, i_Elements)
            Next
        End If


    End Sub

    '========================================================================================================================
    Private Function TopicReadProperty(ByVal m_Topic As Mindjet.MindManager.Interop.Topic, s_PropertyName As String, _
                ByRef s_PropertyValue As String) As Boolean
        '------------------------------------------------------------------------------------------------------------------------
        Dim b_PropertyFound As Boolean = False

        ' The output is cleared first, so a missing property returns False together with an empty
        ' value.
        s_PropertyValue = ""

        ' A topic whose data container is not a custom-properties container has nothing to read
        ' and returns False.
        If m_Topic.DataContainer.DataContainerType = MmDataContainerType.mmDataContainerTypeCustomProperties Then
            ' The loop does not exit after a match. If several properties share the name, the last
            ' matching value is the one returned.
            For Each m_CustomProperty As Mindjet.MindManager.Interop.CustomProperty In m_Topic.DataContainer.CustomProperties.CustomPropertyCollection       'assume UI and Script the same for UID
                If m_CustomProperty.CustomPropertyName = s_PropertyName Then
                    Select Case m_CustomProperty.CustomPropertyFormat.FormatType

                        ' Dates and times use the invariant "s" pattern, for example
                        ' 2001-02-03T04:05:06, so the hash does not depend on the user's regional
                        ' settings.
                        Case MmCustomPropertyFormatType.mmCustomPropertyFormatTypeDate, _
                            MmCustomPropertyFormatType.mmCustomPropertyFormatTypeTime, _
                            MmCustomPropertyFormatType.mmCustomPropertyFormatTypeDateAndTime

                            'Convert to ISO8601 format
                            s_PropertyValue = CType(m_CustomProperty.Value, Date).ToString("s")

                        ' Booleans, currencies, percentages and reals are converted to Double and
                        ' printed with the invariant culture. A value of 1.5 therefore becomes
                        ' "1.5" even under a locale that writes "1,5".
                        Case MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, _
                            MmCustomPropertyFormatType.mmCustomPropertyFormatTypeCurrency, _
                            MmCustomPropertyFormatType.mmCustomPropertyFormatTypePercentage, _
                            MmCustomPropertyFormatType.mmCustomPropertyFormatTypeReal

                            'Convert to unlocalised number
                            s_PropertyValue = CType(m_CustomProperty.Value, Double).ToString(CultureInfo.InvariantCulture)

                        ' Every other format is treated as text and hashed from its displayed
                        ' value after token substitution.
                        Case Else
                            'Text - resolve any tokens.
                            s_PropertyValue = TopicResolveProperty(m_Topic, m_CustomProperty.DisplayValue)
                    End Select
                    b_PropertyFound = True
                End If
            Next
        End If

        Return b_PropertyFound

    End Function

    '========================================================================================================================
    Private Function TopicResolveProperty(ByVal m_Topic As Mindjet.MindManager.Interop.Topic, s_Value As String) As String
        '------------------------------------------------------------------------------------------------------------------------

        s_Value = Replace(s_Value, StringWrapToken("this.text", False), m_Topic.Text)
        ' Each wrapped token is replaced by the topic's current text or notes, so renaming a topic
        ' or editing its notes changes the hash of any property that uses these tokens.
        s_Value = Replace(s_Value, StringWrapToken("this.notes", False), m_Topic.Notes.Text)

        Return s_Value

    End Function

End Module
