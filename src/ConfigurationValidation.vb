''' <summary>
''' Checks that a document is fit to use as a configuration map: it must be saved, and only then is
''' its app name checked. Each check adds a message to one list, and any messages are shown together
''' in a single error form, making validation fail.
''' </summary>
Friend Module ConfigurationValidation

    Friend Function ConfigurationMapValidate(ByVal m_Document As Mindjet.MindManager.Interop.Document) As Boolean
        Dim s_ErrorList As New List(Of String)

        If Not Utilities.DocumentIsSaved(m_Document) Then
            s_ErrorList.Add("Document is not saved")
        Else
            ValidateAppName(m_Document, s_ErrorList)
        End If

        If s_ErrorList.Count = 0 Then
            Return True
        End If

        Utilities.ErrorFormShow("Configuration map validation", _
            String.Join(vbCrLf, s_ErrorList.ToArray), _
            Nothing, InfoForm.EnumInfoFormType.ift_Error, True)
        Return False
    End Function

    Private Function ValidateAppName(ByVal m_Document As Mindjet.MindManager.Interop.Document, ByRef s_ErrorList As List(Of String)) As Boolean
        Dim b_AppNameOkay As Boolean = False
        Try
            ' A document that is not a configuration map, or an exception from the property
            ' lookups, leaves the flag False, so both give the same missing-name error.
            If Utilities.DocumentIsConfigurationMap(m_Document) Then
                If Utilities.TopicHasCustomProperty(m_Document.CentralTopic, "name") AndAlso _
                        Utilities.TopicGetConfigPropertyAsString(m_Document.CentralTopic, "name").Trim.Length > 0 Then
                    b_AppNameOkay = True
                End If
            End If
        Catch ex As Exception
            b_AppNameOkay = False
        End Try
        If Not b_AppNameOkay Then s_ErrorList.Add("No App name found")
        Return b_AppNameOkay
    End Function

End Module
