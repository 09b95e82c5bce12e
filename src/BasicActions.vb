' Evaluates and carries out the add-in's built-in menu actions against the MindManager application
' object. BasicActionEvaluateCondition turns a condition mode and string arguments into a
' show-or-enable verdict. BasicActionExecute sends an action type to file, document, browser,
' macro, licence, language and app-install handlers further down. When no document or object is
' passed, both use the active document and its primary selected topic, and both read action values
' from index 1 onward. Macro runs exchange data through the module-level s__Current globals, which
' are set before RunMacro and read back after it returns. Language and licence changes enqueue an
' admin reload on o__AdminActionQueue instead of reloading in place.
#Region "Imports"

Imports Mindjet.MindManager.Interop
Imports System.Reflection
Imports System.Windows.Forms
#End Region ' Imports

''' <summary>
''' As a module, every member is shared and can be called unqualified from anywhere in the assembly,
''' with no instance to create or keep.
''' </summary>
Friend Module BasicActions

#Region "Actions - Action Logic"

    ''' <summary>
    ''' General interface for evaluating basic actions prior to displaying menu items
    ''' or executing action event.
    ''' </summary>
    ''' <param name="m_Document">An existing Document instance or Nothing</param>
    ''' <param name="m_Object">An existing DocumentObject instance or Nothing</param>
    ''' <returns>True if the condition mode was evaluated, else false</returns>
    ''' <remarks>This is a static (Shared) function.</remarks>
    Friend Function BasicActionEvaluateCondition(m_Document As Document, _
        m_Object As DocumentObject, ByVal o_App As App, _
        ByVal e_ActionType As EnumActionTypes, _
        ByVal e_ConditionMode As EnumConditionMode, _
        ByVal s_ConditionArgs As String(), _
        ByRef b_Result As Boolean) As Boolean

        ' b_Success reports whether the mode, or failing that the action type, was recognised, and
        ' b_Result carries the verdict back through ByRef. An exception inside the Try is shown by
        ' ErrorFormShow and the function still returns True. b_Result is then left as the failing
        ' branch last set it, or as the caller passed it in.
        Dim b_Success As Boolean
        Dim m_Topic As Topic = Nothing
        Dim m_Att As Attachment = Nothing
        Dim s_AppName As String = String.Empty
        Dim s_Token As String = String.Empty
        Dim s_TokenValue As String = String.Empty

        ' Assign default document object (if any)
        If m_Document Is Nothing Then
            ' Only the local parameter is replaced, because it is passed ByVal by default, so the
            ' caller's variable stays Nothing.
            m_Document = ConnectFunctions.m__MindManager.ActiveDocument
        End If
        ' With no object given, the primary topic of the selection is used even when several
        ' objects are selected. A passed object that is not a topic leaves m_Topic as Nothing, and
        ' every topic-based mode then reports False.
        If m_Object Is Nothing Then
            If m_Document IsNot Nothing Then
                m_Topic = m_Document.Selection.PrimaryTopic
            End If
        ElseIf m_Object.Type = MmDocumentObjectType.mmDocumentObjectTypeTopic Then
            m_Topic = DirectCast(m_Object, Topic)
        End If

        'Prepare for success
        b_Success = True

        Try

            ' Evaluate condition based on mode
            Select Case e_ConditionMode

                ' con_Always and con_Never ignore the document, topic and arguments entirely.
                Case EnumConditionMode.con_Always
                    b_Result = True
                Case EnumConditionMode.con_Never
                    b_Result = False

                ' True whenever a document was passed in or MindManager has an active one.
                Case EnumConditionMode.con_Map
                    b_Result = m_Document IsNot Nothing

                Case EnumConditionMode.con_MacrosEnabled
                    b_Result = MindManagerHasMacros()

                ' True only for an open document whose selection is empty. No document at all
                ' gives False, not True.
                Case EnumConditionMode.con_MapNoSelection
                    b_Result = False
                    If m_Document IsNot Nothing Then
                        b_Result = (m_Document.Selection.Count = 0)
                    End If

                Case EnumConditionMode.con_SavedMap
                    b_Result = DocumentIsSaved(m_Document)

                ' Needs exactly one selected object and a resolved topic. When m_Object was passed
                ' in, the selection count still comes from m_Document, not from that object.
                Case EnumConditionMode.con_Topic
                    b_Result = False
                    If m_Document IsNot Nothing Then
                        If m_Document.Selection.Count = 1 Then
                            b_Result = (m_Topic IsNot Nothing)
                        End If
                    End If

                ' The count check comes first, so the central topic selected together with any
                ' other object gives False.
                Case EnumConditionMode.con_CentralTopic
                    b_Result = False
                    If m_Document IsNot Nothing Then
                        If m_Document.Selection.Count = 1 Then
                            b_Result = (m_Document.CentralTopic.IsSelected)
                        End If
                    End If

                ' Unlike con_Topic, the guard here is m_Topic rather than m_Document, but the
                ' single-selection rule is the same. The selected topic must report itself as a
                ' main topic.
                Case EnumConditionMode.con_MainTopic
                    b_Result = False
                    If m_Topic IsNot Nothing Then
                        If m_Document.Selection.Count = 1 Then
                            b_Result = m_Topic.IsMainTopic
                        End If
                    End If

                ' Same single-selection rule as con_MainTopic, with the test made against the
                ' topic's callout flag.
                Case EnumConditionMode.con_CalloutTopic
                    b_Result = False
                    If m_Topic IsNot Nothing Then
                        If m_Document.Selection.Count = 1 Then
                            b_Result = m_Topic.IsCalloutTopic
                        End If
                    End If

                ' Unlike the neighbouring cases, the selection count here is read from
                ' MindManager's active document rather than from m_Document.
                Case EnumConditionMode.con_FloatingTopic
                    b_Result = False
                    If m_Topic IsNot Nothing Then
                        If ConnectFunctions.m__MindManager.ActiveDocument.Selection.Count = 1 Then
                            b_Result = m_Topic.IsFloatingTopic
                        End If
                    End If

                ' The single selected object must be a relationship, since PrimaryRelationship is
                ' Nothing when the selection holds no relationship.
                Case EnumConditionMode.con_Relationship
                    b_Result = False
                    If m_Document IsNot Nothing Then
                        If m_Document.Selection.Count = 1 Then
                            b_Result = (m_Document.Selection.PrimaryRelationship IsNot Nothing)
                        End If
                    End If

                ' con_DocObject means exactly one selected object of any type, and con_DocObjects
                ' below means two or more. Both are False without a document.
                Case EnumConditionMode.con_DocObject
                    b_Result = False
                    If m_Document IsNot Nothing Then
                        b_Result = (m_Document.Selection.Count = 1)
                    End If

                Case EnumConditionMode.con_DocObjects
                    b_Result = False
                    If m_Document IsNot Nothing Then
                        b_Result = (m_Document.Selection.Count > 1)
                    End If

                ' True only when the single selected object resolves to a topic whose notes are
                ' not empty.
                Case EnumConditionMode.con_TopicNotes
                    b_Result = False
                    If m_Document IsNot Nothing Then
                        If m_Document.Selection.Count = 1 Then
                            If m_Topic IsNot Nothing Then
                                b_Result = Not m_Topic.Notes.IsEmpty
                            End If
                        End If
                    End If

                ' Selection items are indexed from 1 here, so items 1 and 2 are the two selected
                ' objects, and both must be topics.
                Case EnumConditionMode.con_2Topics
                    b_Result = False
                    If m_Document IsNot Nothing Then
                        If m_Document.Selection.Count = 2 Then
                            b_Result = (m_Document.Selection(1).Type = MmDocumentObjectType.mmDocumentObjectTypeTopic) _
                                And (m_Document.Selection(2).Type = MmDocumentObjectType.mmDocumentObjectTypeTopic)
                        End If
                    End If

                ' Only needs a resolved topic and ignores the selection count, so it stays True
                ' for a multi-selection whose primary object is a topic.
                Case EnumConditionMode.con_Topics
                    b_Result = (m_Topic IsNot Nothing)

                ' Arguments are [1] namespace, [2] attribute name and [3] expected value, looked
                ' up in application-level attributes. Each missing trailing argument widens the
                ' test: a namespace alone needs only that namespace, adding a name needs the
                ' attribute, and a value adds a case-insensitive compare of trimmed text. A blank
                ' namespace or name gives False. Example: args {x, "Ns", "Mode", "on"} with a
                ' stored value of " ON " gives True.
                Case EnumConditionMode.con_MMAttribute
                    b_Result = False
                    If s_ConditionArgs.Length >= 2 Then
                        Dim s_AttNS As String = s_ConditionArgs(1).Trim
                        If s_AttNS.Length > 0 Then
                            If ConnectFunctions.m__MindManager.ContainsAttributesNamespace(s_AttNS) Then
                                If s_ConditionArgs.Length >= 3 Then
                                    Dim s_AttName As String = s_ConditionArgs(2).Trim
                                    If s_AttName.Length > 0 Then
                                        If ConnectFunctions.m__MindManager.GetAttributes(s_AttNS).HasAttribute(s_AttName) Then
                                            If s_ConditionArgs.Length >= 4 Then
                                                Dim s_AttValue As String = s_ConditionArgs(3).Trim
                                                Dim s_TestName As String _
                                                    = ConnectFunctions.m__MindManager.GetAttributes(s_AttNS).GetAttributeValue(s_AttName).Trim
                                                b_Result = (String.Compare(s_TestName, s_AttValue, True) = 0)
                                            Else
                                                b_Result = True
                                            End If
                                        End If
                                    End If
                                Else
                                    b_Result = True
                                End If
                            End If
                        End If
                    End If

                ' Same argument rules as con_MMAttribute, but the attributes are read from the
                ' document's own namespaces, so the result is False without a document.
                Case EnumConditionMode.con_MapAttribute ' Property attribute condition
                    b_Result = False
                    If m_Document IsNot Nothing Then
                        If s_ConditionArgs.Length >= 2 Then
                            Dim s_AttNS As String = s_ConditionArgs(1).Trim
                            If s_AttNS.Length > 0 Then
                                If m_Document.HasAttributesNamespace(s_AttNS) Then
                                    If s_ConditionArgs.Length >= 3 Then
                                        Dim s_AttName As String = s_ConditionArgs(2).Trim
                                        If s_AttName.Length > 0 Then
                                            If m_Document(s_AttNS).HasAttribute(s_AttName) Then
                                                If s_ConditionArgs.Length >= 4 Then
                                                    Dim s_AttValue As String = s_ConditionArgs(3).Trim
                                                    Dim s_TestName As String _
                                                        = m_Document(s_AttNS).GetAttributeValue(s_AttName).Trim
                                                    b_Result = (String.Compare(s_TestName, s_AttValue, True) = 0)
                                                Else
                                                    b_Result = True
                                                End If
                                            End If
                                        End If
                                    Else
                                        b_Result = True
                                    End If
                                End If
                            End If
                        End If
                    End If

                ' Map classification is delegated to the helpers, which receive m_Document even
                ' when it is Nothing.
                Case EnumConditionMode.con_ConfigurationMap
                    b_Result = DocumentIsConfigurationMap(m_Document)

                Case EnumConditionMode.con_InstallerMap
                    b_Result = DocumentIsInstallerMap(m_Document)

                ' An installer map that has not been saved counts as unblocked. Once it is saved,
                ' the result is the negation of AppIsReadWrite for the folder that holds the map.
                Case EnumConditionMode.con_InstallerMapNoBlock
                    b_Result = False
                    If DocumentIsInstallerMap(m_Document) Then
                        b_Result = True
                        'Only check block if document is saved
                        If DocumentIsSaved(m_Document) Then
                            b_Result = Not AppIsReadWrite(IO.Path.GetDirectoryName(m_Document.FullName))
                        End If
                    End If

                ' Missing namespace, name or value arguments are passed on as empty strings, and
                ' the helpers decide what an empty part means. con_TopicAttribute goes to
                ' TopicTestAttribute and con_TreeAttribute to TreeTestAttribute, both with the
                ' same topic.
                Case EnumConditionMode.con_TopicAttribute, EnumConditionMode.con_TreeAttribute ' TopicTestAttribute
                    b_Result = False
                    If m_Topic IsNot Nothing Then
                        Dim s_Namespace As String = String.Empty
                        Dim s_Name As String = String.Empty
                        Dim s_Value As String = String.Empty
                        If s_ConditionArgs.Length >= 2 Then
                            s_Namespace = s_ConditionArgs(1).Trim
                        End If
                        If s_ConditionArgs.Length >= 3 Then
                            s_Name = s_ConditionArgs(2).Trim
                        End If
                        If s_ConditionArgs.Length >= 4 Then
                            s_Value = s_ConditionArgs(3).Trim
                        End If
                        If e_ConditionMode = EnumConditionMode.con_TopicAttribute Then
                            b_Result = TopicTestAttribute(m_Topic, s_Namespace, s_Name, s_Value)
                        Else
                            'assume con_TreeAttribute 
                            b_Result = TreeTestAttribute(m_Topic, s_Namespace, s_Name, s_Value)
                        End If
                    End If

                ' Arguments are [1] property name and [2] expected value. With only [0] present,
                ' any custom property on the single selected topic gives True. A named property
                ' that is missing gives False even when no value is given. The name is trimmed but
                ' the expected value is not, and the value compare is case-insensitive.
                Case EnumConditionMode.con_TopicProperty
                    b_Result = False
                    If m_Topic IsNot Nothing Then
                        If m_Document.Selection.Count = 1 Then
                            If TopicHasCustomProperties(m_Topic) Then
                                If s_ConditionArgs.Length >= 2 Then
                                    Dim s_Name As String = s_ConditionArgs(1).Trim
                                    If s_Name.Length > 0 Then
                                        If TopicHasCustomProperty(m_Topic, s_Name) Then
                                            If s_ConditionArgs.Length >= 3 Then
                                                If String.Compare(s_ConditionArgs(2), _
                                                                  TopicGetPropertyValueAsString( _
                                                        m_Topic, s_Name, ""), _
                                                    True) = 0 Then
                                                    b_Result = True
                                                End If
                                            Else
                                                b_Result = True
                                            End If
                                        End If
                                    End If
                                Else
                                    b_Result = True
                                End If
                            End If
                        End If
                    End If

                ' Resolution uses the base application's tokens, and a Nothing base app gives
                ' False. The token name is copied into s_TokenValue and read back after
                ' TokenResolve as the resolved text. A [2] of "*" needs any non-empty value, any
                ' other [2] is compared case-insensitively without trimming, and with no [2] a
                ' resolvable token is enough.
                Case EnumConditionMode.con_Token
                    b_Result = False
                    If s_ConditionArgs.Length >= 2 Then
                        Dim s_TokenName As String = s_ConditionArgs(1).Trim
                        If s_TokenName.Length > 0 Then
                            If o__BaseApp IsNot Nothing Then
                                s_TokenValue = s_TokenName
                                If o__BaseApp.TextTokens.TokenResolve(s_TokenValue, True, False) Then
                                    If s_ConditionArgs.Length >= 3 Then
                                        Dim s_Required As String = s_ConditionArgs(2)
                                        If s_Required = "*" Then
                                            b_Result = (s_TokenValue.Length > 0)
                                        Else
                                            b_Result = (String.Compare(s_TokenValue, s_Required, True) = 0)
                                        End If
                                    Else
                                        b_Result = True
                                    End If
                                End If
                            End If
                        End If
                    End If

                ' Arguments are [1] app caption, [2] token and [3] required value, which is
                ' trimmed here, unlike in con_Token. An unknown or blank caption keeps the passed
                ' o_App, and a Nothing o_App falls back to the base app. This branch never sets
                ' b_Result to False first, so with fewer than three arguments, or an unresolved
                ' token, the caller's incoming value is returned.
                Case EnumConditionMode.con_AppToken
                    If s_ConditionArgs.Length >= 3 Then
                        s_AppName = s_ConditionArgs(1).Trim
                        s_Token = s_ConditionArgs(2).Trim
                        If s_AppName.Length > 0 Then
                            If o__BaseApp.Apps.HasItemByCaption(s_AppName) Then
                                o_App = o__BaseApp.Apps(s_AppName)
                            End If
                        End If
                        If o_App Is Nothing Then
                            o_App = o__BaseApp
                        End If
                        If s_Token.Length > 0 Then
                            If o_App IsNot Nothing Then
                                s_TokenValue = s_Token
                                If o_App.TextTokens.TokenResolve(s_TokenValue, True, False) Then
                                    If s_ConditionArgs.Length >= 4 Then
                                        Dim s_Required As String = s_ConditionArgs(3).Trim
                                        If s_Required = "*" Then
                                            b_Result = (s_TokenValue.Length > 0)
                                        Else
                                            b_Result = (String.Compare(s_TokenValue, s_Required, True) = 0)
                                        End If
                                    Else
                                        b_Result = True
                                    End If
                                End If
                            End If
                        End If
                    End If

                ' The level comes from [1] and defaults to 1 only when [1] is missing or blank. A
                ' non-numeric value gives 0, because Integer.TryParse sets its output to 0 when it
                ' fails. A number outside 0..15 is clamped, so "20" checks level 15. The check is
                ' made against o_App's Fla(True).
                Case EnumConditionMode.con_FeatureLevel
                    Dim i_FeatureLevel As Integer = 1
                    If s_ConditionArgs.Length >= 2 Then
                        Dim s_Value As String = s_ConditionArgs(1).Trim
                        If s_Value.Length > 0 Then
                            If Integer.TryParse(s_Value, i_FeatureLevel) Then
                                i_FeatureLevel = IntegerClamp(i_FeatureLevel, 0, 15) ' Clamp to UI or feature list range
                            End If
                        End If
                    End If
                    b_Result = o__Licences.FeatureLevelCheck(o_App.Fla(True), CType(i_FeatureLevel, Licence.enumFeatureLevel))

                ' [1] is token-resolved through o_App to name the macro attachment, and without it
                ' an empty name goes to TopicGetAttachedMacro. con_AttachedMacro searches the
                ' resolved topic and con_CentralTopicMacro searches the document's central topic.
                ' The result is True only when MindManager has macros and an attachment is found.
                Case EnumConditionMode.con_AttachedMacro, EnumConditionMode.con_CentralTopicMacro
                    b_Result = False
                    If MindManagerHasMacros() Then
                        s_Token = String.Empty ' In case condition arg null
                        If s_ConditionArgs.Length >= 2 Then
                            s_Token = o_App.TextTokens.StringResolveThis(s_ConditionArgs(1).Trim, False, False)
                        End If
                        If e_ConditionMode = EnumConditionMode.con_AttachedMacro Then
                            m_Att = TopicGetAttachedMacro(m_Topic, s_Token)
                        ElseIf e_ConditionMode = EnumConditionMode.con_CentralTopicMacro AndAlso m_Document IsNot Nothing Then
                            m_Att = TopicGetAttachedMacro(m_Document.CentralTopic, s_Token)
                        End If
                        If m_Att IsNot Nothing Then
                            b_Result = True
                        End If
                    End If

                ' A Nothing session log gives False rather than an error.
                Case EnumConditionMode.con_SessionLogActive
                    b_Result = False
                    If o__SessionLog IsNot Nothing Then
                        b_Result = o__SessionLog.IsActive
                    End If

                ' The result is whatever o__CommonAppInfos returns when indexed with the outcome
                ' of a corporate-developer feature-level check on o_App's Fla.
                Case EnumConditionMode.con_ReadWriteApps
                    b_Result = (o__CommonAppInfos(o__Licences.FeatureLevelCheck(o_App.Fla(True), Licence.enumFeatureLevel.flv_CorporateDeveloper)))

                ' Same pattern as con_ReadWriteApps, but o_App's own AppInfo is indexed with the
                ' check's outcome.
                Case EnumConditionMode.con_ReadWriteApp
                    b_Result = o_App.AppInfo(o__Licences.FeatureLevelCheck(o_App.Fla(True), Licence.enumFeatureLevel.flv_CorporateDeveloper))

                Case EnumConditionMode.con_ReadOnlyApps
                    b_Result = (o__CommonAppInfos.HasReadOnlyApps)

                ' [1] is token-resolved before its caption is looked up among all known apps.
                ' Without [1] the result is False.
                Case EnumConditionMode.con_HasApp
                    b_Result = False
                    s_AppName = String.Empty
                    If s_ConditionArgs.Length >= 2 Then
                        s_AppName = o_App.TextTokens.StringResolveThis(s_ConditionArgs(1).Trim, False, False)
                        b_Result = o__CommonAppInfos.HasItemByCaption(s_AppName)
                    End If

                ' [1] and [2] are token-resolved, and "*" in either stands for the current
                ' AppLang. Four cases follow. Both empty compares AppLang with the empty string.
                ' Only [2] gives True when AppLang differs from it. Only [1] gives True when the
                ' localiser is not at its default. Both given needs AppLang equal to [1] and
                ' different from [2]. Example: AppLang "en" with args {x, "", "fr"} gives True.
                Case EnumConditionMode.con_AppLang
                    s_AppName = String.Empty 'In case arg omitted
                    Dim s_Lang As String = String.Empty
                    If s_ConditionArgs.Length >= 2 Then
                        s_AppName = o_App.TextTokens.StringResolveThis(s_ConditionArgs(1).Trim, False, False)
                        If s_ConditionArgs.Length >= 3 Then
                            s_Lang = o_App.TextTokens.StringResolveThis(s_ConditionArgs(2).Trim, False, False)
                        End If
                    End If
                    If s_AppName = "*" Then
                        s_AppName = o_App.Localiser.AppLang
                    End If
                    If s_Lang = "*" Then
                        s_Lang = o_App.Localiser.AppLang
                    End If
                    If String.IsNullOrEmpty(s_AppName) Then
                        If String.IsNullOrEmpty(s_Lang) Then
                            b_Result = (String.Compare(o_App.Localiser.AppLang, s_AppName, True) = 0)
                        Else
                            b_Result = (String.Compare(o_App.Localiser.AppLang, s_Lang, True) <> 0)
                        End If
                    Else
                        If String.IsNullOrEmpty(s_Lang) Then
                            b_Result = Not o_App.Localiser.IsDefault
                        Else
                            b_Result = (String.Compare(o_App.Localiser.AppLang, s_AppName, True) = 0) _
                                 And (String.Compare(o_App.Localiser.AppLang, s_Lang, True) <> 0)
                        End If
                    End If

                ' An unknown mode reports failure unless the action type has a fixed answer.
                ' Conditional runs are always allowed, resetting the language needs a non-default
                ' localiser, and browsing languages needs resolvable values. For any other type
                ' b_Result is left as the caller passed it.
                Case Else
                    b_Success = False
                    Select Case e_ActionType
                        Case EnumActionTypes.act_ConditionalRun, EnumActionTypes.act_ConditionalRunApp
                            'Never needs evaluation
                            b_Result = True
                            b_Success = True
                        Case EnumActionTypes.act_ResetAppLang
                            b_Result = Not o_App.Localiser.IsDefault
                            b_Success = True
                        Case EnumActionTypes.act_BrowseAppLangs
                            b_Result = o_App.Localiser.CanResolveValues()
                            b_Success = True
                    End Select

            End Select

        Catch ex As Exception
            ErrorFormShow(MethodInfo.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
        Finally

            'Resolve object references
            m_Document = Nothing
            ' Clearing the locals drops this call's references to MindManager objects, and the
            ' caller's own variables are unaffected.
            m_Topic = Nothing
            m_Att = Nothing

        End Try

        Return b_Success

    End Function

    ''' <summary>
    ''' General interface for executing basic (built-in) actions.
    ''' </summary>
    ''' <param name="o_App">Resolved App object</param>
    ''' <param name="e_ActionType">EnumActionTypes value</param>
    ''' <param name="s_ActionArgs">String array</param>
    ''' <returns>True if action successfull, else false</returns>
    ''' <remarks>Some action arguments may contain Command tokens, if so, replace them with appropriate text.</remarks>
    Friend Function BasicActionExecute(ByVal o_App As App, _
            ByVal e_ActionType As EnumActionTypes, _
            ByVal s_Caption As String, _
            ByVal s_ActionArgs As String(), _
            ByVal m_Document As Document, _
            ByVal m_Object As DocumentObject) As Boolean

        'Return value
        Dim b_Success As Boolean
        ' m_Obj is reused as the loop variable when package topics are added, and that loop also
        ' overwrites m_Topic.
        Dim m_Topic As Topic = Nothing
        Dim m_Obj As DocumentObject = Nothing
        Dim m_MacroAtt As Attachment = Nothing

#Region "Actions - Execution params"

        ' Scratch parameters start empty so that an omitted argument reads as an empty string.
        ' Each case fills only the ones its argument list uses.
        Dim s_Token As String = String.Empty
        Dim s_Param1 As String = String.Empty
        Dim s_Param2 As String = String.Empty
        Dim s_Param3 As String = String.Empty
        Dim s_Param4 As String = String.Empty
        Dim s_Param5 As String = String.Empty
        Dim s_Result As String = String.Empty

        ' i_Value receives the parsed feature level in act_OpenFile. b_AttExecuted records that
        ' the macro came from a map attachment, which changes how it is named in status messages.
        Dim i_Value As Integer
        Dim b_AttExecuted As Boolean = False

#Region "Actions - Action Params - dialogs"
        Dim s_Test As String
        Dim s_Filter As String = String.Empty
        Dim m_BrowserDialog As BrowserDialog

#End Region  ' Actions - Action Params - dialogs

#End Region  'Actions - Execution params

        ' Holds a macro name that may be registered and not yet deregistered. The Finally block
        ' deregisters whatever name is still stored here, so a completed run clears it.
        Dim s_MacroFile As String = String.Empty

        'Assign default document object(s) (if any)
        If m_Document Is Nothing Then
            ' Default document and topic follow the rule used in BasicActionEvaluateCondition,
            ' except that PrimaryTopic is read only when something is selected.
            If ConnectFunctions.m__MindManager.ActiveDocument IsNot Nothing Then
                m_Document = ConnectFunctions.m__MindManager.ActiveDocument
            End If
        End If
        If m_Object Is Nothing Then
            If m_Document IsNot Nothing Then
                If m_Document.Selection.Count >= 1 Then
                    m_Topic = m_Document.Selection.PrimaryTopic
                End If
            End If
        ElseIf m_Object.Type = MmDocumentObjectType.mmDocumentObjectTypeTopic Then
            m_Topic = DirectCast(m_Object, Topic)
        End If

        'Prepare for success
        b_Success = True

        'Prepare macro globals
        s__CurrentGUID = String.Empty
        ' The macro globals are reset before every action, not only macro runs. This keeps
        ' arguments, status or success from an earlier macro from being read by a later one, and
        ' UseDefault means the macro reported nothing.
        s__CurrentActionArgs = New String() {""}
        b__CurrentSuccess = TriState.UseDefault
        s__CurrentStatus = String.Empty

        ' Any exception in a case is shown by ErrorFormShow and makes the result False. The
        ' Finally block still deregisters a pending macro.
        Try

            Select Case e_ActionType

#Region "Actions - Execution logic"

                ' Needs at least [1]. A missing message fails the action, while a present but
                ' empty one shows nothing and still succeeds. The message and the optional title
                ' are both token-resolved against o_App.
                Case EnumActionTypes.act_MessageBox
                    'CommandMessageBox.(Msg[,Title])
                    If s_ActionArgs.Length > 1 Then
                        If Not String.IsNullOrEmpty(s_ActionArgs(1)) Then
                            ' "&#10;" in the message becomes a line break, so one argument can
                            ' carry several lines.
                            Dim s_Msg As String = o_App.TextTokens.StringResolveThis(s_ActionArgs(1), False, False).Replace("&#10;", ControlChars.CrLf)
                            Dim s_Title As String = String.Empty 'In case arg omitted
                            If s_ActionArgs.Length > 2 Then
                                If Not String.IsNullOrEmpty(s_ActionArgs(2)) Then
                                    s_Title = o_App.TextTokens.StringResolveThis(s_ActionArgs(2), False, False)
                                End If
                            End If
                            Utilities.MessageBox(s_Msg, MsgBoxStyle.Information, s_Title)
                        End If
                    Else
                        b_Success = False
                    End If

                ' [1] names the macro, trimmed and token-resolved. The three types differ only in
                ' how s_MacroFile is found. After that an empty s_MacroFile means failure, and a
                ' non-empty one is registered and run.
                Case EnumActionTypes.act_RunMacro, EnumActionTypes.act_RunAttachedMacro, EnumActionTypes.act_RunCentralTopicMacro
                    'CommandRunMacro.File
                    If s_ActionArgs.Length > 1 Then
                        s_Token = o_App.TextTokens.StringResolveThis(s_ActionArgs(1).Trim, False, False)
                    End If
                    Select Case e_ActionType
                        ' The attachment's file name is combined with s__TempPath to predict where
                        ' TopicSaveAttachments writes it. All of the topic's attachments are saved
                        ' there, not only the macro.
                        Case EnumActionTypes.act_RunAttachedMacro
                            'CommandRunAttachedTopicMacro.[File]
                            If m_Topic IsNot Nothing Then
                                m_MacroAtt = TopicGetAttachedMacro(m_Topic, s_Token)
                                If m_MacroAtt IsNot Nothing Then
                                    'Save attached macro(s) to temp folder executing last ('File' attachment)
                                    s_MacroFile = IO.Path.Combine(s__TempPath, IO.Path.GetFileName(m_MacroAtt.FileName))
                                    TopicSaveAttachments(m_Topic, s__TempPath)
                                    b_AttExecuted = True
                                End If
                            End If
                        ' Same as the attached-macro case, but the document's central topic is
                        ' searched, so a document must be available.
                        Case EnumActionTypes.act_RunCentralTopicMacro
                            If m_Document IsNot Nothing Then
                                m_MacroAtt = TopicGetAttachedMacro(m_Document.CentralTopic, s_Token)
                                If m_MacroAtt IsNot Nothing Then
                                    'Save attached macro(s) to temp folder executing last ('File' attachment)
                                    s_MacroFile = IO.Path.Combine(s__TempPath, IO.Path.GetFileName(m_MacroAtt.FileName))
                                    TopicSaveAttachments(m_Document.CentralTopic, s__TempPath)
                                    b_AttExecuted = True
                                End If
                            End If
                        ' Only names that FileIsMacro accepts go through FileResolve against the
                        ' app folder, and a failed resolve empties s_MacroFile. Any other
                        ' non-empty token is passed on to registration unchanged.
                        Case EnumActionTypes.act_RunMacro
                            If Not String.IsNullOrEmpty(s_Token) Then
                                If Utilities.MindManagerHasMacros() Then
                                    'Resolve macro file syntax
                                    s_MacroFile = s_Token
                                    If Not String.IsNullOrEmpty(s_MacroFile) Then
                                        If FileIsMacro(s_MacroFile, True) Then
                                            If Not FileResolve(s_MacroFile, o_App.AppInfo) Then
                                                s_MacroFile = String.Empty
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                    End Select
                    ' The register test uses And, which evaluates both operands, so MacroRegister
                    ' runs even when macros are unavailable. In that case s_MacroFile stays set
                    ' and the Finally block deregisters it.
                    If Not String.IsNullOrEmpty(s_MacroFile) Then
                        ' Run macro if file found and the MM macros are available
                        If MacroRegister(s_MacroFile) And MindManagerHasMacros() Then
                            'Initialise globals
                            s__CurrentAppname = o_App.Caption
                            ' These globals are the macro's inputs: app caption, Fla, action type
                            ' (act_RunMacro even for attached macros), caption, a new GUID for
                            ' this run, and the action arguments. s__CurrentActionArgs refers to
                            ' the caller's array, so any in-place trimming or decoding is also
                            ' seen by the caller.
                            s__CurrentFLA = o_App.Fla(True)
                            e__CurrentAction = EnumActionTypes.act_RunMacro
                            s__CurrentCaption = s_Caption
                            s__CurrentGUID = Guid.NewGuid.ToString
                            s__CurrentActionArgs = s_ActionArgs
                            StringArrayTrim(s__CurrentActionArgs)
                            'Check for encrypted password arguments
                            StringArrayPwDecode(s__CurrentActionArgs)
                            ' The globals are read straight after RunMacro returns, so only values
                            ' the macro has set by then are seen.
                            ConnectFunctions.m__MindManager.RunMacro(s_MacroFile)
                            'Macro should set s__CurrentStatus text to return if caller awaits a message box response
                            MacroDeregister(s_MacroFile)
                            '(Note that the called macro will have set the global b__CurrentSuccess)
                            If b__CurrentSuccess <> TriState.UseDefault Then
                                ' A dialog appears only when the macro set success to True or
                                ' False and also left status text. Otherwise the run is silent.
                                ' The action's own result stays True either way, unlike
                                ' BasicActionRunMacro, which returns what the macro reported.
                                If Not String.IsNullOrEmpty(s__CurrentStatus) Then
                                    ' For an attachment the temp path would be meaningless to the
                                    ' user, so the message names the file and the map it came from
                                    ' instead.
                                    If b_AttExecuted Then
                                        'Amend macroFile for display
                                        s_MacroFile = String.Format("attachment ""{0}"" in {1}",
                                              IO.Path.GetFileName(s_MacroFile), m_Document.FullName)
                                    End If
                                    If Utilities.TriStateToBoolean(b__CurrentSuccess) Then
                                        'Runtime success
                                        Using m_InfoForm _
                                            = New InfoForm(InfoForm.EnumInfoFormType.ift_Info, "", True, False, False)
                                            ' Example: a macro at path P that leaves status "Done"
                                            ' shows "Completion status from Macro P:" followed by
                                            ' "Done" on the next line.
                                            s__CurrentStatus = String.Format("Completion status from Macro {1}:{0}{2}",
                                                  ControlChars.CrLf, s_MacroFile, s__CurrentStatus)
                                            m_InfoForm.InfoText = s__CurrentStatus
                                            m_InfoForm.btnCopy.Select()
                                            Utilities.FormShowDialog(m_InfoForm)
                                        End Using
                                    Else
                                        'Runtime error
                                        Using m_InfoForm _
                                            = New InfoForm(InfoForm.EnumInfoFormType.ift_Error, "", True, False, False)
                                            s__CurrentStatus = String.Format("Runtime error from Macro {1}:{0}{2}",
                                                  ControlChars.CrLf, s_MacroFile, s__CurrentStatus)
                                            ' Failures are also written to the session log at
                                            ' level 1 before the dialog is shown.
                                            o__SessionLog.Write(1, s__CurrentStatus)
                                            m_InfoForm.InfoText = s__CurrentStatus
                                            m_InfoForm.btnCopy.Select()
                                            Utilities.FormShowDialog(m_InfoForm)
                                        End Using
                                    End If
                                End If
                            End If
                            ' Cleared so that the Finally block does not deregister the macro a
                            ' second time.
                            s_MacroFile = String.Empty
                        End If
                    Else
                        'No file found or macros disabled
                        b_Success = False
                    End If

                ' Arguments are [1] source, [2] destination and [3] the overwrite keyword. An
                ' unresolvable source does nothing and still succeeds. A blank destination means
                ' the source file name in MindManager's My Maps folder, and a relative one is
                ' placed under the app folder. Example: source Plan.mmap with no [2] copies to <My
                ' Maps>\Plan.mmap. Only a TriState.False copy result fails the action.
                Case EnumActionTypes.act_CopyFile
                    'CommandCopyFile.Source[,[Dest][,Overwrite]]
                    If s_ActionArgs.Length > 1 Then
                        s_Param1 = s_ActionArgs(1).Trim
                        If FileResolve(s_Param1, o_App.AppInfo) Then
                            If s_ActionArgs.Length > 2 Then
                                s_Param2 = s_ActionArgs(2).Trim
                            End If
                            If String.IsNullOrEmpty(s_Param2) Then
                                s_Param2 = IO.Path.Combine(ConnectFunctions.m__MindManager.Path(MmDirectory.mmDirectoryMyMaps),
                                    IO.Path.GetFileName(s_Param1))
                            Else
                                If Not IO.Path.IsPathRooted(s_Param2) Then
                                    s_Param2 = IO.Path.Combine(o_App.AppInfo.Folder, s_Param2)
                                End If
                            End If
                            'Overwrite flag
                            Dim b_Overwrite As Boolean = False
                            If s_ActionArgs.Length > 3 Then
                                ' Both sides pass through StringCleanKeyword, so the match follows
                                ' that helper's normalisation rather than an exact string compare.
                                b_Overwrite = (Utilities.StringCleanKeyword(s_ActionArgs(3)) = _
                                               Utilities.StringCleanKeyword("overwrite"))
                            End If
                            Select Case Utilities.FileCopy(s_Param1, s_Param2, b_Overwrite)
                                Case TriState.False
                                    b_Success = False
                            End Select
                        End If
                    End If

                ' A URL in [1] is opened directly and the other arguments are ignored. Otherwise
                ' the file is copied as in act_CopyFile, with [4] and [5] passed to DocumentOpen
                ' as marker and group for navigation.
                Case EnumActionTypes.act_AssertFile
                    'CommandAssertFile.Source[,[Dest][,Overwrite[,Marker[,Group[,GUID]]]]]
                    If s_ActionArgs.Length > 1 Then
                        If StringIsURL(s_ActionArgs(1)) Then
                            'Remove any redundant single and double quotes - some text arguments may require them on input
                            DocumentOpen(String.Empty, Utilities.StringCleanURL(s_ActionArgs(1)), "")
                        Else
                            s_Param1 = s_ActionArgs(1).Trim
                            If Utilities.FileResolve(s_Param1, o_App.AppInfo) Then
                                If s_ActionArgs.Length > 2 Then
                                    s_Param2 = s_ActionArgs(2).Trim
                                End If
                                If String.IsNullOrEmpty(s_Param2) Then
                                    s_Param2 = IO.Path.Combine(ConnectFunctions.m__MindManager.Path(MmDirectory.mmDirectoryMyMaps),
                                        IO.Path.GetFileName(s_Param1))
                                Else
                                    If Not IO.Path.IsPathRooted(s_Param2) Then
                                        s_Param2 = IO.Path.Combine(o_App.AppInfo.Folder, s_Param2)
                                    End If
                                End If
                                'Overwrite flag
                                Dim b_Overwrite As Boolean = False
                                If s_ActionArgs.Length > 3 Then
                                    b_Overwrite = (Utilities.StringCleanKeyword(s_ActionArgs(3)) =
                                                   Utilities.StringCleanKeyword("overwrite"))
                                End If
                                If s_ActionArgs.Length > 4 Then
                                    s_Param4 = s_ActionArgs(4).Trim
                                End If
                                If s_ActionArgs.Length > 5 Then
                                    s_Param5 = s_ActionArgs(5).Trim
                                End If
                                Dim s_GUID As String
                                If s_ActionArgs.Length > 6 Then
                                    'GUID not used in this version
                                    s_GUID = s_ActionArgs(6).Trim
                                End If
                                ' A FileCopy result that is neither True nor False means the
                                ' target was kept. The existing copy is then opened without its
                                ' version being changed.
                                Select Case Utilities.FileCopy(s_Param1, s_Param2, b_Overwrite)
                                    Case TriState.True
                                        'Copy ok so open the copy
                                        If IO.File.Exists(s_Param2) Then
                                            m_Document = DocumentOpen(s_Param2, "", "", False, s_Param4, s_Param5)
                                            ' Only a fresh copy that opened as a map gets its
                                            ' version property set to 1. An existing newer copy
                                            ' is opened unchanged below.
                                            If m_Document IsNot Nothing Then m_Document.Properties.Version = 1
                                        End If
                                    Case TriState.False
                                        b_Success = False
                                    Case Else
                                        'No copy, already exists and is newer
                                        If IO.File.Exists(s_Param2) Then
                                            DocumentOpen(s_Param2, "", "", False, s_Param4, s_Param5)
                                        End If
                                End Select
                            End If
                        End If
                    End If

                ' Arguments are [1] file, [2] password, [3] feature level, [4] marker and [5]
                ' group. The trimmed file name is written back into the caller's array, then
                ' handed to FileResolve and used afterwards as resolved.
                Case EnumActionTypes.act_OpenFile
                    'CommandOpenFile.FullFilePathSpec[,[ReadOnlyOverride][,FeatureLevel[,Marker[,Group[,GUID]]]]
                    If s_ActionArgs.Length > 1 Then
                        s_ActionArgs(1) = s_ActionArgs(1).Trim
                        If Not String.IsNullOrEmpty(s_ActionArgs(1)) Then
                            'Convert any supplied passwords which may be encrypted
                            If s_ActionArgs.Length > 2 Then
                                s_Param2 = s_ActionArgs(2).Trim
                                ' A non-empty PwEncode output for the wrapped value replaces the
                                ' password, and an empty output leaves the argument as typed.
                                s_Test = (o__Licences.PwEncode("??" & s_Param2 & "??")).Trim
                                If s_Test.Length > 0 Then s_Param2 = s_Test
                            End If
                            ' Without a numeric [3] the required level is flv_Unlicensed. If o_App
                            ' passes the check the map opens normally. Otherwise DocumentOpen gets
                            ' b_ReadOnly True and opens it through AddFromTemplate.
                            Dim e_FeatureLevel As Licence.enumFeatureLevel = Licence.enumFeatureLevel.flv_Unlicensed
                            If s_ActionArgs.Length > 3 Then
                                s_Param3 = s_ActionArgs(3).Trim
                                If Integer.TryParse(s_ActionArgs(3).Trim, i_Value) Then
                                    e_FeatureLevel = IntegerToFeatureLevel(i_Value)
                                End If
                            End If
                            If s_ActionArgs.Length > 4 Then
                                s_Param4 = s_ActionArgs(4).Trim
                            End If
                            If s_ActionArgs.Length > 5 Then
                                s_Param5 = s_ActionArgs(5).Trim
                            End If
                            If Utilities.FileResolve(s_ActionArgs(1), o_App.AppInfo) Then
                                If o__Licences.FeatureLevelCheck(o_App.Fla(True), e_FeatureLevel) Then
                                    DocumentOpen(s_ActionArgs(1), "", s_Param2, False, s_Param4, s_Param5)
                                Else
                                    'Override readonly feature level
                                    DocumentOpen(s_ActionArgs(1), "", s_Param2, True, s_Param4, s_Param5)
                                End If
                            Else : b_Success = False
                            End If
                        End If
                    End If

                ' Up to three command-line arguments are each passed through StringQuoteSpaced,
                ' joined with single spaces and trimmed as one string. FileResolve's return value
                ' is ignored, so an unresolved name is still handed to FileShell.
                Case EnumActionTypes.act_RunFile
                    'CommandRunFile.FullFilePathSpec[,CmdLineArg1[,CmdLineArg2[,CmdLineArg3]]]
                    If s_ActionArgs.Length > 1 Then
                        s_ActionArgs(1) = s_ActionArgs(1).Trim
                        If Not String.IsNullOrEmpty(s_ActionArgs(1)) Then
                            If s_ActionArgs.Length > 2 Then
                                s_Param2 = Utilities.StringQuoteSpaced(s_ActionArgs(2))
                                If s_ActionArgs.Length > 3 Then
                                    s_Param3 = Utilities.StringQuoteSpaced(s_ActionArgs(3))
                                    If s_ActionArgs.Length > 4 Then
                                        s_Param4 = Utilities.StringQuoteSpaced(s_ActionArgs(4))
                                    End If
                                End If
                            End If
                            'Resolve file syntax
                            Utilities.FileResolve(s_ActionArgs(1), o_App.AppInfo)
                            Utilities.FileShell("", s_ActionArgs(1), String.Format("{0} {1} {2}", s_Param2, s_Param3, s_Param4).Trim, "")
                        End If
                    End If

                ' Arguments are [1] location token, [2] password (converted as in act_OpenFile),
                ' [3] template file resolved against the app folder and [4] subcommand. The action
                ' result is BasicActionFileOpenfromToken's result.
                Case EnumActionTypes.act_OpenFilefromToken
                    'CommandOpenFromToken.LocationToken[,[Archive|Password|Newlocation[,[Template[,SubCmd]]]]]
                    If s_ActionArgs.Length > 1 Then
                        s_Param1 = s_ActionArgs(1).Trim
                        If s_ActionArgs.Length > 2 Then
                            s_Param2 = s_ActionArgs(2).Trim
                            s_Test = (o__Licences.PwEncode("??" & s_Param2 & "??")).Trim
                            If s_Test.Length > 0 Then s_Param2 = s_Test
                        End If
                        s_Param3 = String.Empty 'In case command arg omitted
                        If s_ActionArgs.Length > 3 Then
                            s_Param3 = s_ActionArgs(3).Trim
                            Utilities.FileResolve(s_Param3, o_App.AppInfo)
                        End If
                        s_Param4 = String.Empty 'In case command arg omitted
                        If s_ActionArgs.Length > 4 Then
                            s_Param4 = s_ActionArgs(4).Trim
                        End If
                        b_Success = BasicActionFileOpenfromToken(o_App, s_Param1, s_Param2, s_Param3, s_Param4)
                    End If

                ' The toggle's return value is the action result, and a blank token name leaves
                ' success True.
                Case EnumActionTypes.act_ToggleToken
                    'CommandToggleToken.Token
                    If s_ActionArgs.Length > 1 Then
                        s_ActionArgs(1) = s_ActionArgs(1).Trim
                        If Not String.IsNullOrEmpty(s_ActionArgs(1)) Then
                            b_Success = o_App.TextTokens.ToggleToken(s_ActionArgs(1))
                        End If
                    End If

                ' The trim happens after the empty check, so a whitespace-only name reaches
                ' FolderResolve. An unresolvable folder fails the action.
                Case EnumActionTypes.act_OpenFolder
                    'CommandOpenFolder.Foldername
                    If s_ActionArgs.Length > 1 Then
                        If Not String.IsNullOrEmpty(s_ActionArgs(1)) Then
                            s_ActionArgs(1) = s_ActionArgs(1).Trim
                            If Utilities.FolderResolve(s_ActionArgs(1), o_App.AppInfo) Then
                                FolderOpen(s_ActionArgs(1))
                            Else : b_Success = False
                            End If
                        End If
                    End If

                ' [1] must pass FolderResolve, so it names a folder. [2] description and [3] types
                ' add a filter entry only when both are present and non-empty, and [4] is a
                ' token-resolved title. An all-files entry is always appended last, so the dialog
                ' never gets an empty filter.
                Case EnumActionTypes.act_BrowseFiles
                    'CommandBrowseFiles.FullFilePathSpec[,[FileDesc[,FileTypes[,Title]]]
                    If s_ActionArgs.Length > 1 Then
                        s_Param1 = s_ActionArgs(1).Trim
                        s_Filter = String.Empty
                        If Not String.IsNullOrEmpty(s_Param1) Then
                            If Utilities.FolderResolve(s_Param1, o_App.AppInfo) Then
                                s_Param2 = String.Empty
                                s_Param3 = String.Empty
                                If s_ActionArgs.Length > 3 Then
                                    s_Param2 = s_ActionArgs(2).Trim
                                    s_Param3 = s_ActionArgs(3).Trim
                                End If
                                If (s_Param2.Length > 0) And (s_Param3.Length > 0) Then
                                    Utilities.FileBuildFilter(s_Filter, s_Param2, s_Param3)
                                End If
                                If s_ActionArgs.Length > 4 Then
                                    s_Param4 = s_ActionArgs(4).Trim
                                End If
                                s_Param4 = o_App.TextTokens.StringResolveThis(s_Param4, False, False)
                                Utilities.FileBuildFilter(s_Filter, My.Resources.AppStudio.T_Common_AllFiles, "*")
                                ActionEditFiles(s_Param1, s_Filter, s_Param4, "", "")
                            Else : b_Success = False
                            End If
                        End If
                    End If

                ' [1] is the folder that holds the files, and [2] is a title token-resolved in
                ' place. The filter is fixed to MindManager map and template extensions.
                Case EnumActionTypes.act_NewFromFiles
                    'CommandNewFromFiles.File[,Title]
                    If s_ActionArgs.Length > 1 Then
                        If s_ActionArgs(1) Is Nothing Then
                            s_ActionArgs(1) = String.Empty
                        End If
                        s_Param1 = s_ActionArgs(1).Trim
                        s_Filter = String.Empty
                        If Not String.IsNullOrEmpty(s_Param1) Then
                            If Utilities.FolderResolve(s_Param1, o_App.AppInfo) Then
                                Utilities.FileBuildFilter(s_Filter, My.Resources.AppStudio.T_Common_MindManagerFiles, ".mmap;.mmat;.mmatr")
                                If s_ActionArgs.Length > 2 Then
                                    s_Param2 = s_ActionArgs(2).Trim
                                End If
                                o_App.TextTokens.StringResolve(s_Param2, False, False)
                                ActionNewFromFiles(s_Param1, s_Filter, s_Param2, "", "", "")
                            Else : b_Success = False
                            End If
                        End If
                    End If

                ' With no [1], or a blank one, a new empty map is created and handed to
                ' DocumentNavigateToMarker with no marker. Otherwise [2] marker, [3] group and [4]
                ' UID are read, and the resolved file's extension chooses the handling. Any other
                ' extension fails the action.
                Case EnumActionTypes.act_AddFile
                    'CommandAddFile.File[,[Marker[,[Group[,UID]]]]]
                    If s_ActionArgs.Length = 1 Then
                        'Create new .mmap if MMFile command with no File= parameter
                        Utilities.DocumentNavigateToMarker(ConnectFunctions.m__MindManager.Documents(False).Add(True), Nothing, "", "", "")
                    ElseIf s_ActionArgs.Length > 1 Then
                        If s_ActionArgs(1) Is Nothing Then s_ActionArgs(1) = String.Empty
                        s_ActionArgs(1) = s_ActionArgs(1).Trim
                        If s_ActionArgs(1).Length = 0 Then
                            'Create new .mmap if MMFile command with no File= parameter
                            Utilities.DocumentNavigateToMarker(ConnectFunctions.m__MindManager.Documents(False).Add(True), Nothing, "", "", "")
                        Else
                            'If not blank file specified, try to resolve it (may be unsigned relative path to AppTemplate folder)
                            If Utilities.FileResolve(s_ActionArgs(1), o_App.AppInfo) Then
                                If s_ActionArgs.Length > 2 Then
                                    s_Param2 = s_ActionArgs(2).Trim
                                End If
                                If s_ActionArgs.Length > 3 Then
                                    s_Param3 = s_ActionArgs(3).Trim
                                End If
                                If s_ActionArgs.Length > 4 Then
                                    s_Param4 = s_ActionArgs(4).Trim
                                End If
                                ' Navigation data counts as present when a marker or UID is given,
                                ' and a group alone does not count. Example: [2] empty and [4]
                                ' "u1" gives True.
                                Dim b_Marker As Boolean = Not String.IsNullOrEmpty(s_Param2 & s_Param4)
                                Select Case IO.Path.GetExtension(s_ActionArgs(1)).ToLower
                                    Case Is = (".mmap").ToLower, Is = (".mmat").ToLower, Is = (".mmatr").ToLower
                                        If b_Marker Then
                                            'Don't prompt user to re-open the new node data file
                                            'each time one is re-set to trigger navigation
                                            o__CommonEventInfos.AddIgnoredType(EnumEventType.evt_DocumentOpen)
                                        End If
                                        ' Map and template files open as a new document from the
                                        ' template, then navigate using the marker, group and UID.
                                        Utilities.DocumentNavigateToMarker(ConnectFunctions.m__MindManager.Documents(False).AddFromTemplate(s_ActionArgs(1), "", True),
                                            Nothing, s_Param2, s_Param3, s_Param4)
                                    ' A package file is added as a subtopic under every selected
                                    ' topic, but navigation targets only the copy under the
                                    ' primary topic. With nothing selected nothing is added and
                                    ' the action still succeeds.
                                    Case Is = (".mmmp").ToLower
                                        If ConnectFunctions.m__MindManager.ActiveDocument.Selection.Count >= 1 Then
                                            Dim m_MMPackage As Topic = Nothing
                                            For Each m_Obj In ConnectFunctions.m__MindManager.ActiveDocument.Selection
                                                If m_Obj.Type = MmDocumentObjectType.mmDocumentObjectTypeTopic Then
                                                    m_Topic = DirectCast(m_Obj, Topic)
                                                    If m_Topic Is ConnectFunctions.m__MindManager.ActiveDocument.Selection.PrimaryTopic Then
                                                        m_MMPackage = m_Topic.SubTopics(False).Add(s_ActionArgs(1))
                                                    Else
                                                        m_Topic.SubTopics(False).Add(s_ActionArgs(1))
                                                    End If
                                                End If
                                            Next
                                            If m_MMPackage IsNot Nothing Then
                                                Utilities.DocumentNavigateToMarker(ConnectFunctions.m__MindManager.ActiveDocument, m_MMPackage, s_Param2, s_Param3, s_Param4)
                                            End If
                                        End If
                                    Case Else
                                        b_Success = False
                                End Select
                            End If
                        End If
                    End If

                ' Arguments are [1] file, [2] dialog title, which replaces s_Caption, and [3]
                ' exactly "resolvetokens" after trimming, case-sensitive. Extensions are compared
                ' upper-cased, so ".TXT" and ".txt" both match. An unresolvable file does nothing
                ' and still succeeds, while an unsupported extension fails.
                Case EnumActionTypes.act_ViewFile
                    'CommandViewFile.File[,Title[,ResolveTokens]]
                    If s_ActionArgs.Length > 1 Then
                        If s_ActionArgs(1) Is Nothing Then
                            s_ActionArgs(1) = String.Empty
                        End If
                        s_ActionArgs(1) = s_ActionArgs(1).Trim
                        If Utilities.FileResolve(s_ActionArgs(1), o_App.AppInfo) Then
                            If s_ActionArgs.Length > 2 Then
                                s_Caption = s_ActionArgs(2).Trim
                            End If
                            Dim b_ResolveTokens As Boolean = False
                            If s_ActionArgs.Length > 3 Then
                                b_ResolveTokens = (s_ActionArgs(3).Trim = "resolvetokens")
                            End If
                            Select Case IO.Path.GetExtension(s_ActionArgs(1)).ToUpper
                                Case Is = (".txt").ToUpper
                                    ' The text file is read whole and token-resolved in place
                                    ' before display only when requested.
                                    Dim s_Text As String = IO.File.ReadAllText(s_ActionArgs(1))
                                    Using m_InfoForm _
                                        = New InfoForm(InfoForm.EnumInfoFormType.ift_Info, s_Caption, b_ResolveTokens, False, b_ResolveTokens)
                                        If b_ResolveTokens Then
                                            o_App.TextTokens.StringResolve(s_Text, False, False)
                                        End If
                                        m_InfoForm.InfoText = s_Text
                                        m_InfoForm.btnOK.Select()
                                        Utilities.FormShowDialog(m_InfoForm)
                                    End Using
                                Case Is = (".rtf").ToUpper
                                    Using m_InfoForm _
                                        = New InfoForm(InfoForm.EnumInfoFormType.ift_Info, s_Caption, False, False, False)
                                        If b_ResolveTokens Then
                                            ' For RTF, tokens are resolved only when o_App is
                                            ' passed to LoadRTFFile, and Nothing shows the file as
                                            ' stored.
                                            m_InfoForm.LoadRTFFile(s_ActionArgs(1), o_App)
                                        Else
                                            m_InfoForm.LoadRTFFile(s_ActionArgs(1), Nothing)
                                        End If
                                        m_InfoForm.btnOK.Select()
                                        Utilities.FormShowDialog(m_InfoForm)
                                    End Using
                                Case Else
                                    b_Success = False
                            End Select
                        End If
                    End If

                ' The result is FileArchive's, and an unresolvable file does nothing and counts as
                ' success.
                Case EnumActionTypes.act_ArchiveFile
                    'CommandArchiveFile.file
                    If s_ActionArgs.Length > 1 Then
                        s_Param1 = s_ActionArgs(1).Trim
                        If Utilities.FileResolve(s_Param1, o_App.AppInfo) Then
                            b_Success = Utilities.FileArchive(s_Param1)
                        End If
                    End If

                Case EnumActionTypes.act_OpenLink
                    ' CommandBrowserDirect.reference
                    If s_ActionArgs.Length > 1 Then
                        s_ActionArgs(1) = s_ActionArgs(1).Trim
                        If Not String.IsNullOrEmpty(s_ActionArgs(1)) Then
                            ' The file argument is empty, so DocumentOpen treats the cleaned
                            ' reference as a URL and hands it to FileShell.
                            DocumentOpen(String.Empty, Utilities.StringCleanURL(s_ActionArgs(1)), "")
                        Else : b_Success = False
                        End If
                    End If

                ' Uses MindManager's browser pane when it is available. Otherwise the URL opens
                ' through DocumentOpen, as for act_OpenLink.
                Case EnumActionTypes.act_BrowserPane
                    ' CommandBrowserPane.reference
                    If s_ActionArgs.Length > 1 Then
                        s_ActionArgs(1) = s_ActionArgs(1).Trim
                        If Not String.IsNullOrEmpty(s_ActionArgs(1)) Then
                            Dim m_MMBrowser As New MMBrowser
                            If m_MMBrowser.IsAvailable Then
                                m_MMBrowser.URL = Utilities.StringCleanURL(s_ActionArgs(1))
                                m_MMBrowser.IsActive = True
                            Else
                                DocumentOpen(String.Empty, Utilities.StringCleanURL(s_ActionArgs(1)), "")
                            End If
                            m_MMBrowser = Nothing
                        Else : b_Success = False
                        End If
                    End If

                Case EnumActionTypes.act_BrowserDialog
                    ' CommandBrowserDialog. a window showing a web page, set to a URL.
                    If s_ActionArgs.Length > 1 Then
                        s_ActionArgs(1) = s_ActionArgs(1).Trim
                        If Not String.IsNullOrEmpty(s_ActionArgs(1)) Then
                            ' The title [2] is optional. The URL is set before the dialog is made
                            ' visible, and the local reference is dropped afterwards.
                            m_BrowserDialog = ConnectFunctions.m__MindManager.BrowserDialog
                            If s_ActionArgs.Length > 2 Then
                                If Not String.IsNullOrEmpty(s_ActionArgs(2)) Then
                                    m_BrowserDialog.Title = s_ActionArgs(2)
                                End If
                            End If
                            m_BrowserDialog.Url = s_ActionArgs(1)
                            m_BrowserDialog.IsVisible = True
                            m_BrowserDialog = Nothing
                        Else : b_Success = False
                        End If
                    End If

                Case EnumActionTypes.act_ViewAbout
                    If Not BasicActionAbout(s_Caption) Then
                        b_Success = False
                    End If

                ' The one-argument form edits o_App's licence. The four-argument form passes [1]
                ' app name, [2] Fla and [3] product code. Any other count, or a non-integer
                ' product code, does nothing and leaves success True.
                Case EnumActionTypes.act_EditLicence
                    ' May be version with/without args
                    If s_ActionArgs.Length = 1 Then
                        b_Success = BasicActionEditLicence(o_App, s_Caption)
                    ElseIf s_ActionArgs.Length = 4 Then
                        Dim i_ProductCode As Integer = 0
                        If Integer.TryParse(s_ActionArgs(3).Trim, i_ProductCode) Then
                            b_Success = BasicActionEditLicence(s_ActionArgs(1), s_ActionArgs(2), i_ProductCode, s_Caption)
                        End If
                    End If

                Case EnumActionTypes.act_AppInstall
                    ' CommandInstall (app menu)
                    b_Success = BasicActionAppWizard(AppWizardForm.enumAppWizardAction.apw_Install)

                Case EnumActionTypes.act_AppUninstall
                    ' CommandUninstall (app menu)
                    Using m_AppInfos As New AppInfos
                        ' With no apps to list, a message is shown and success stays True. A
                        ' cancelled chooser also leaves success True.
                        If m_AppInfos.ItemCount(False, TriState.False, TriState.UseDefault) = 0 Then
                            Utilities.MessageBox(String.Format(My.Resources.AppStudio.T_AppWizard_NoApps, ControlChars.CrLf), MsgBoxStyle.Exclamation, "")
                        Else
                            m_AppInfos.IndentOffset = -100
                            Using m_AppChooserForm _
                                    = New AppChooserForm(m_AppInfos, False, TriState.False, TriState.UseDefault,
                                                         TriState.True, TriState.UseDefault, "", _
                                                         String.Format(My.Resources.AppStudio.T_AppRemove_Prompt))
                                Utilities.FormShowDialog(m_AppChooserForm)
                                If m_AppChooserForm.DialogResult = DialogResult.OK Then
                                    Using m_InfoForm = New InfoForm(InfoForm.EnumInfoFormType.ift_Info, String.Format(My.Resources.AppStudio.T_AppWizard_Uninstall), True, False, False)
                                        ' o__CommonForm points at the progress form only while it
                                        ' is shown. The chosen app name goes in as its string
                                        ' parameter, and its ExecutionResult becomes the action
                                        ' result.
                                        o__CommonForm = m_InfoForm
                                        m_InfoForm.ExecutionMode = InfoForm.enumInfoFormExecutionMode.ifem_Uninstall
                                        m_InfoForm.ObjectParam = Nothing
                                        m_InfoForm.StringParam = m_AppChooserForm.AppName
                                        Utilities.FormShowDialog(m_InfoForm)
                                        b_Success = m_InfoForm.ExecutionResult
                                        o__CommonForm = Nothing
                                    End Using
                                End If
                            End Using
                        End If
                    End Using

                Case EnumActionTypes.act_AppWizard
                    ' CommandAppWizard
                    b_Success = BasicActionAppWizard(AppWizardForm.enumAppWizardAction.apw_Auto)

                Case EnumActionTypes.act_SetAppLang
                    'CommandLoadLanguage.Language or empty to reset to default
                    Dim s_Lang As String = String.Empty
                    ' A blank or missing [1] means the localiser's default language.
                    If s_ActionArgs.Length > 1 Then
                        If s_ActionArgs(1) Is Nothing Then
                            s_ActionArgs(1) = String.Empty
                        End If
                        s_Lang = s_ActionArgs(1).Trim
                    End If
                    If String.IsNullOrEmpty(s_Lang) Then
                        s_Lang = o_App.Localiser.DefaultAppLang
                    End If
                    ' The compare with the current language uses <>, and a reload is enqueued only
                    ' when the value really changes, carrying the original arguments.
                    If o_App.Localiser.AppLang <> s_Lang Then
                        o_App.Localiser.AppLang = s_Lang
                        o__AdminActionQueue.Enqueue(Nothing, Nothing, EnumEventType.evt_None, o_App, EnumActionTypes.act_AdminReload, s_Caption, s_ActionArgs)
                    End If

                Case EnumActionTypes.act_ResetAppLang
                    ' Same as act_SetAppLang with the default language forced.
                    Dim s_Lang As String = o_App.Localiser.DefaultAppLang
                    If o_App.Localiser.AppLang <> s_Lang Then
                        o_App.Localiser.AppLang = s_Lang
                        o__AdminActionQueue.Enqueue(Nothing, Nothing, EnumEventType.evt_None, o_App, EnumActionTypes.act_AdminReload, s_Caption, s_ActionArgs)
                    End If

                Case EnumActionTypes.act_BrowseAppLangs
                    ' CommandLanguage
                    Using m_AppLanguageForm _
                            = New AppLanguageForm(o_App)
                        ' A reload is queued whenever the form returns OK, whether or not the
                        ' language was actually changed.
                        If Utilities.FormShowDialog(m_AppLanguageForm) = DialogResult.OK Then
                            o__AdminActionQueue.Enqueue(Nothing, Nothing, EnumEventType.evt_None, o_App, EnumActionTypes.act_AdminReload, s_Caption, s_ActionArgs)
                        End If
                    End Using

                Case Else
                    ' Action types not handled here fail.
                    b_Success = False

#End Region  'Actions - Execution logic

            End Select

        Catch ex As Exception
            ErrorFormShow(MethodInfo.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            b_Success = False
        Finally

            'If a specified running macro did not register ok, deregister it
            If Not String.IsNullOrEmpty(s_MacroFile) Then
                MacroDeregister(s_MacroFile)
            End If

            'Resolve object references
            m_Topic = Nothing
            m_MacroAtt = Nothing
            m_Document = Nothing

        End Try

        Return b_Success

    End Function

#Region "Actions - Execution support"

    ''' <summary>
    ''' Runs a resolved macro file with the same globals that act_RunMacro sets in
    ''' BasicActionExecute, but returns what the macro reported. The result is False when
    ''' registration fails, when macros are unavailable, or when the macro leaves b__CurrentSuccess
    ''' at UseDefault. s__CurrentStatus and b__CurrentSuccess are not reset here, so they hold
    ''' whatever they held before the call.
    ''' </summary>
    Friend Function BasicActionRunMacro(ByVal o_App As App, _
            ByVal s_MacroFile As String, _
            ByVal s_Caption As String, _
            ByVal s_ActionArgs As String()) As Boolean

        'Prepare for failure
        Dim b_Success As Boolean = False

        ' Run macro if file found and the MM macros are available
        If MacroRegister(s_MacroFile) And MindManagerHasMacros() Then
            'Initialise globals
            s__CurrentAppname = o_App.Caption
            ' The register test uses And, which evaluates both operands, so MacroRegister runs
            ' even when macros are unavailable. The argument array is then trimmed and decoded
            ' through s__CurrentActionArgs, which refers to the caller's array.
            s__CurrentFLA = o_App.Fla(True)
            e__CurrentAction = EnumActionTypes.act_RunMacro
            s__CurrentCaption = s_Caption
            s__CurrentGUID = Guid.NewGuid.ToString
            s__CurrentActionArgs = s_ActionArgs
            StringArrayTrim(s__CurrentActionArgs)
            'Check for encrypted password arguments
            StringArrayPwDecode(s__CurrentActionArgs)
            ConnectFunctions.m__MindManager.RunMacro(s_MacroFile)
            'Macro should set s__CurrentStatus text to return if caller awaits a message box response
            MacroDeregister(s_MacroFile)
            '(Note that the called macro will have set the global b__CurrentSuccess)
            If b__CurrentSuccess <> TriState.UseDefault Then
                ' A macro without status text shows nothing and returns what it reported.
                If String.IsNullOrEmpty(s__CurrentStatus) Then
                    b_Success = Utilities.TriStateToBoolean(b__CurrentSuccess)
                Else
                    ' Reported success with status text shows the completion dialog and returns
                    ' True. Reported failure shows and logs the error and returns False.
                    If Utilities.TriStateToBoolean(b__CurrentSuccess) Then
                        'Runtime success
                        Using m_InfoForm As New InfoForm(InfoForm.EnumInfoFormType.ift_Info, "", True, False, False)
                            s__CurrentStatus = String.Format("Completion status from Macro {1}:{0}{2}", _
                                                             ControlChars.CrLf, _
                                                             s_MacroFile, _
                                                             s__CurrentStatus)
                            m_InfoForm.InfoText = s__CurrentStatus
                            m_InfoForm.btnCopy.Select()
                            Utilities.FormShowDialog(m_InfoForm)
                        End Using
                        b_Success = True
                    Else
                        'Runtime error
                        Using m_InfoForm As New InfoForm(InfoForm.EnumInfoFormType.ift_Error, "", True, False, False)
                            s__CurrentStatus = String.Format("Runtime error from Macro {1}:{0}{2}", _
                                                             ControlChars.CrLf, _
                                                             s_MacroFile, _
                                                             s__CurrentStatus)
                            o__SessionLog.Write(1, s__CurrentStatus)
                            m_InfoForm.InfoText = s__CurrentStatus
                            m_InfoForm.btnCopy.Select()
                            Utilities.FormShowDialog(m_InfoForm)
                        End Using
                    End If
                End If
            End If
        End If

        Return b_Success

    End Function

    ''' <summary>
    ''' Resolves a location token to a file and opens it, asking the user to choose or create the
    ''' file on first use. The subcommand picks the mode. "auto" opens without prompting, "update"
    ''' forces a fresh choice, "reset" clears the token, and "archive" archives the current file
    ''' first. Any other value opens the stored file. Whenever a file is chosen and opened, its path
    ''' is written back into the token so later calls find it. Returns False only when an exception
    ''' was shown.
    ''' </summary>
    Friend Function BasicActionFileOpenfromToken(o_App As App, s_LocationToken As String, s_Password As String,
                                               s_Template As String, _
            ByVal s_Subcommand As String) As Boolean

        Dim b_Success As Boolean
        Dim b_Open As Boolean = False
        Dim b_HasFilespec As Boolean = False
        Dim s_Filespec As String = String.Empty
        Dim s_Filter As String = String.Empty

        'Prepare for success
        b_Success = True

        Try

            'Resolve location token in full
            s_Filespec = o_App.TextTokens.TokenResolveThis(s_LocationToken, False)

            'Location token has a value?
            b_HasFilespec = s_Filespec.Length > 0

            'Handle subcommands if present
            If s_Subcommand = "auto" Then
                ' "auto" is matched exactly before keyword cleaning, then emptied so it falls into
                ' the default branch with the first-use prompt skipped.
                b_Open = True
                s_Subcommand = String.Empty
            End If

            Select Case Utilities.StringCleanKeyword(s_Subcommand)

                ' The current file's extension picks a map or macro filter for the chooser. With
                ' no current file, only the all-files entry that FileBrowseToOpen appends is
                ' offered. The token changes only if the user picks a file.
                Case Utilities.StringCleanKeyword("update")
                    'Force user to pick a file
                    If b_HasFilespec Then
                        Select Case IO.Path.GetExtension(s_Filespec).ToUpper
                            Case Is = (".mmap").ToUpper, Is = (".mmat").ToUpper, Is = (".mmatr").ToUpper, _
                                 Is = (".mmmp").ToUpper
                                Utilities.FileBuildFilter(s_Filter, My.Resources.AppStudio.T_Common_MindManagerFiles, _
                                    Join(New String() {".mmap", ".mmat", ".mmatr", ".mmmp"}, ";"))
                            Case Is = (".mmbas").ToUpper
                                Utilities.FileBuildFilter(s_Filter, My.Resources.AppStudio.T_Common_MindManagerMacros, _
                                    Join(New String() {".mmbas"}, ";"))
                        End Select
                    End If
                    'Store the chosen file in the token and open it using the supplied open password if any
                    If FileBrowseToOpen("Choose existing file", s_Filespec, s_Filter) Then
                        o_App.TextTokens.TokenSet(s_LocationToken, s_Filespec)
                        DocumentOpen(s_Filespec, String.Empty, s_Password)
                    End If

                ' Only a token that currently has a non-empty value is cleared.
                Case Utilities.StringCleanKeyword("reset")
                    'Clear existing app mapfile value
                    If o_App.TextTokens.TokenResolveThis(s_LocationToken, False).Length > 0 Then
                        o_App.TextTokens.TokenSet(s_LocationToken, String.Empty)
                    End If

                Case Else
                    ' A successful archive removes the file, so the code below treats it as
                    ' missing and goes on to create or choose a new one.
                    If Utilities.StringCleanKeyword(s_Subcommand) = Utilities.StringCleanKeyword("archive") Then
                        If Utilities.FileArchive(s_Filespec) Then
                            'File no longer exists
                            s_Filespec = String.Empty
                        End If
                    End If

                    If Not IO.File.Exists(s_Filespec) Then
                        ' With a template, the proposed file is the template's name in the My Maps
                        ' folder, and a .mmat template is saved as .mmap. Example: template
                        ' C:\T\Plan.mmat proposes <My Maps>\Plan.mmap. Outside auto mode the user
                        ' confirms and may pick another name, while in auto mode the proposed name
                        ' is used without asking.
                        If IO.File.Exists(s_Template) Then
                            'Must be creating a new file from template
                            s_Filespec = IO.Path.Combine(ConnectFunctions.m__MindManager.Path(MmDirectory.mmDirectoryMyMaps), _
                                                    IO.Path.GetFileName(s_Template))
                            If IO.Path.GetExtension(s_Filespec).ToLower = (".mmat").ToLower Then
                                'Save it as default .mmap
                                s_Filespec = IO.Path.Combine(IO.Path.GetDirectoryName(s_Filespec), _
                                    String.Concat(IO.Path.GetFileNameWithoutExtension(s_Filespec), ".mmap"))
                            End If
                            If Not b_Open Then
                                If Utilities.MessageBox(String.Format("A file must be specified on the first use of this button.{0}{0}{1} can create a new one from a template.{0}Please choose the name and location when prompted.", _
                                                                      ControlChars.CrLf, My.Resources.AppStudio.T_Apps), _
                                                        MsgBoxStyle.OkCancel Or MsgBoxStyle.Information, "") = _
                                MsgBoxResult.Ok Then
                                    'Invoke file save dialogue
                                    If FileBrowseToSave("Create new or select existing document", s_Filespec, s_Filter, False) Then
                                        b_Open = True
                                    Else
                                        s_Filespec = String.Empty
                                    End If
                                Else
                                    s_Filespec = String.Empty
                                End If
                            End If
                            ' Creation happens only when the target is still missing, so choosing
                            ' an existing file in the save dialog opens it rather than replacing
                            ' it. Map templates go through AddFromTemplate and SaveAs, and other
                            ' types are copied as files.
                            If b_Open AndAlso Not IO.File.Exists(s_Filespec) Then
                                'Create it from the template file
                                Select Case IO.Path.GetExtension(s_Template).ToLower
                                    Case Is = (".mmat").ToLower, Is = (".mmap").ToLower
                                        ConnectFunctions.m__MindManager.Documents(False).AddFromTemplate(s_Template, "", True).SaveAs(s_Filespec, False)
                                    Case Else
                                        '.doc,.mmbas,.xls
                                        IO.File.Copy(s_Template, s_Filespec)
                                End Select
                            End If
                        Else
                            'No template had been specified
                            If Utilities.MessageBox(String.Format("A file must be specified on the first use of this button.{0}{0}Please choose an existing file when prompted.", _
                                    ControlChars.CrLf), _
                                    MsgBoxStyle.OkCancel Or MsgBoxStyle.Information, "") = _
                                    MsgBoxResult.Ok Then
                                ' Without a template the user must pick an existing file. A cancel
                                ' empties s_Filespec through FileBrowseToOpen, so nothing is
                                ' opened or stored.
                                b_HasFilespec = FileBrowseToOpen("Choose existing file", s_Filespec, "")
                            Else
                                s_Filespec = String.Empty
                            End If
                        End If
                    End If

                    ' The token is set after opening, using whatever path survived the steps
                    ' above. A missing file leaves the token unchanged.
                    If IO.File.Exists(s_Filespec) Then
                        'Open locationfile passing open password and store it in the token
                        DocumentOpen(s_Filespec, String.Empty, s_Password)
                        o_App.TextTokens.TokenSet(s_LocationToken, s_Filespec)
                    End If

            End Select

        Catch ex As Exception
            ErrorFormShow(MethodInfo.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            b_Success = False
        End Try

        Return b_Success

    End Function

    ''' <summary>
    ''' Shows an open-file dialog for a single existing file. s_FileName seeds the folder and name
    ''' and receives the choice. Cancel clears it, and any other result leaves it unchanged and
    ''' returns False. An empty seed starts in My Maps. The filter passed in is extended locally
    ''' with an all-files entry before use.
    ''' </summary>
    Public Function FileBrowseToOpen(ByVal s_Title As String, _
            ByRef s_FileName As String, _
            ByVal s_Filter As String) As Boolean

        'Prepare for failure
        Dim b_Success As Boolean = False

        Using fd = New System.Windows.Forms.OpenFileDialog
            With fd
                .CheckFileExists = True
                .CheckPathExists = True
                If s_FileName.Length > 0 Then
                    .InitialDirectory = IO.Path.GetDirectoryName(s_FileName)
                    .FileName = IO.Path.GetFileName(s_FileName)
                Else
                    .InitialDirectory = ConnectFunctions.m__MindManager.Path(MmDirectory.mmDirectoryMyMaps)
                End If
                .Multiselect = False
                FileBuildFilter(s_Filter,
                    My.Resources.AppStudio.T_Common_AllFiles, "*")
                .Filter = s_Filter
                .Title = s_Title
                Select Case Utilities.FormShowDialog(fd)
                    Case DialogResult.OK
                        s_FileName = .FileName
                        b_Success = True
                    Case DialogResult.Cancel
                        s_FileName = String.Empty
                End Select
            End With
        End Using

        Return b_Success

    End Function

    ''' <summary>
    ''' Same pattern as FileBrowseToOpen but for saving. The file need not exist, and
    ''' b_OverwritePrompt controls whether picking an existing file asks for confirmation.
    ''' </summary>
    Public Function FileBrowseToSave(ByVal s_Title As String,
            ByRef s_FileName As String,
            ByVal s_Filter As String, _
            ByVal b_OverwritePrompt As Boolean) As Boolean

        'Prepare for failure
        Dim b_Success As Boolean = False

        Using fd = New System.Windows.Forms.SaveFileDialog
            With fd
                .CheckFileExists = False
                .CheckPathExists = True
                .OverwritePrompt = b_OverwritePrompt
                If s_FileName.Length > 0 Then
                    .InitialDirectory = IO.Path.GetDirectoryName(s_FileName)
                    .FileName = IO.Path.GetFileName(s_FileName)
                Else
                    .InitialDirectory = ConnectFunctions.m__MindManager.Path(MmDirectory.mmDirectoryMyMaps)
                End If
                FileBuildFilter(s_Filter,
                    My.Resources.AppStudio.T_Common_AllFiles, "*")
                .Filter = s_Filter
                .Title = s_Title
                Select Case Utilities.FormShowDialog(fd)
                    Case DialogResult.OK
                        s_FileName = .FileName
                        b_Success = True
                    Case DialogResult.Cancel
                        s_FileName = String.Empty
                End Select
            End With
        End Using

        Return b_Success

    End Function

    ''' <summary>
    ''' Shows the licence form for o_App. After OK, it enqueues a reload of the base app only when
    ''' o_App now has a licence whose value differs from the one held before. It returns True
    ''' whatever the user did.
    ''' </summary>
    Friend Function BasicActionEditLicence(ByVal o_App As App, _
            ByVal s_Caption As String) As Boolean

        'Prepare for success
        Dim b_Success As Boolean = True

        Dim s_OldLicence As String = String.Empty
        If o__Licences.HasLicence(o_App.Fla(True), False) Then
            s_OldLicence = o__Licences.LicenceItems(o_App.Fla(True)).LValue
        End If

        Using m_LicenceForm _
                = New LicenceForm(o_App, s_Caption)
            If Utilities.FormShowDialog(m_LicenceForm) = DialogResult.OK Then
                If o__Licences.HasLicence(o_App.Fla(True), False) Then
                    If s_OldLicence <> o__Licences.LicenceItems(o_App.Fla(True)).LValue Then
                        'Reload app with new licence entry
                        o__AdminActionQueue.Enqueue(Nothing, Nothing, EnumEventType.evt_None, o__BaseApp, EnumActionTypes.act_AdminReload, s_Caption, {"admin.Reload"})
                    End If
                End If
            End If
        End Using

        Return b_Success

    End Function

    ''' <summary>
    ''' Overload for a licence identified by app name, Fla and product code rather than by an App
    ''' object. The change test and the reload rule are the same as above.
    ''' </summary>
    Friend Function BasicActionEditLicence(ByVal s_AppName As String, ByVal s_FLA As String, _
                                           ByVal i_ProductCode As Integer, ByVal s_Caption As String) As Boolean

        'Prepare for success
        Dim b_Success As Boolean = True

        Dim s_OldLicence As String = String.Empty
        If o__Licences.HasLicence(s_FLA, False) Then
            s_OldLicence = o__Licences.LicenceItems(s_FLA).LValue
        End If

        Using m_LicenceForm _
                = New LicenceForm(s_AppName, s_FLA, i_ProductCode, s_Caption)
            If Utilities.FormShowDialog(m_LicenceForm) = DialogResult.OK Then
                If o__Licences.HasLicence(s_FLA, False) Then
                    If s_OldLicence <> o__Licences.LicenceItems(s_FLA).LValue Then
                        'Reload app with new licence entry
                        o__AdminActionQueue.Enqueue(Nothing, Nothing, EnumEventType.evt_None, o__BaseApp, EnumActionTypes.act_AdminReload, s_Caption, {"admin.Reload"})
                    End If
                End If
            End If
        End Using

        Return b_Success

    End Function

    ''' <summary>
    ''' Shows AddInAbout's report in an info form. Returns False only if building or showing it
    ''' threw, after the error is displayed.
    ''' </summary>
    Friend Function BasicActionAbout(ByVal s_Caption As String) As Boolean

        'Prepare for failure
        Dim b_Success As Boolean = False

        Try
            Using m_InfoForm As New InfoForm(InfoForm.EnumInfoFormType.ift_Info, s_Caption, True, False, True)
                m_InfoForm.InfoText = AddInAbout()
                m_InfoForm.btnCopy.Select()
                Utilities.FormShowDialog(m_InfoForm)
            End Using
            b_Success = True
        Catch ex As Exception
            ErrorFormShow(MethodInfo.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
        End Try

        Return b_Success

    End Function

    ''' <summary>
    ''' Builds a plain-text diagnostic report in a fixed order: host and product versions, licence
    ''' keys, option settings, optional dumps when LoggingLevel is above 0, then details for each
    ''' app with its events and macros. An exception stops the report where it is and returns the
    ''' text built so far.
    ''' </summary>
    Friend Function AddInAbout() As String

        Dim s_Text As String
        Dim s_Value As String
        Dim i_Start As Integer
        Dim i_End As Integer

        Dim m_Attribute As KeyValuePair(Of String, Licence)

        ' A fixed en-US culture makes the Boolean settings print the same way whatever the user's
        ' locale is.
        Dim m_Culture As Globalization.CultureInfo _
            = Globalization.CultureInfo.CreateSpecificCulture("en-US")

        s_Text = String.Empty

        Try
            s_Text = s_Text & String.Format("{1}{0}{0}{2}",
                ControlChars.CrLf, ConnectFunctions.AppInfo(), ConnectFunctions.AppHostVersions())
            ' The installed product line takes its version and build date from the base app's
            ' this.app tokens, resolved without side effects.
            s_Text = s_Text & String.Format("{0}{0}Installed product: {1} ({2}), Product Code {3}, Version ""{4}"", Built {5}",
                  ControlChars.CrLf, o__BaseApp.Caption, o__BaseApp.Fla(True), o__BaseApp.ProductCode.ToString, o__BaseApp.TextTokens.TokenResolveThis("this.app.version", False), o__BaseApp.TextTokens.TokenResolveThis("this.app.date", False))
            s_Text = s_Text & String.Format("{0}{1} Licence key(s)",
                 ControlChars.CrLf, o__Licences.LicenceItems.Count.ToString)

            ' A key value is shown in full when password masking is off or the key is invalid.
            ' Otherwise each character becomes "*", so a 20-character key prints as 20 asterisks.
            ' Product code and level lines appear for any status other than lst_None.
            For Each m_Attribute In o__Licences.LicenceItems
                If Not My.Settings.UseSystemPasswordChar Or
                        m_Attribute.Value.Status = Licence.EnumLStatus.lst_Invalid Then
                    s_Value = m_Attribute.Value.LValue
                Else
                    s_Value = StrDup(m_Attribute.Value.LValue.Length, "*")
                End If
                s_Text = s_Text & String.Format("{0}  Licence key <{1}> ({2})",
                    ControlChars.CrLf, s_Value, m_Attribute.Value.StatusAsString)
                If m_Attribute.Value.Status <> Licence.EnumLStatus.lst_None Then
                    s_Text = s_Text & String.Format("{0}    Licensed product code {1} at level {2}",
                        ControlChars.CrLf, m_Attribute.Value.LProductCode.ToString, CInt(m_Attribute.Value.LFeatureLevel).ToString)
                End If
            Next m_Attribute

            s_Text = s_Text & String.Format("{0}{0}Options", ControlChars.CrLf)

            If My.Settings.LoggingLevel > 0 Then
                s_Text = s_Text & String.Format("{0}{1}",
                    ControlChars.CrLf, DumpSettingsFile())
            End If
            ' AppsFolder is quoted so that an empty or space-containing folder is still visible in
            ' the report.
            s_Text = s_Text & String.Format("{0}  {1} = ""{2}"" ({3} = {4})",
                                            ControlChars.CrLf, "AppsFolder", o__CommonAppInfos.AppsFolder,
                                            "CanAssertAppsFolder", CStr(o__CommonAppInfos.CanAssertAppsFolder))
            s_Text = s_Text & String.Format("{0}  {1} = {2}", ControlChars.CrLf, "DisableUnloadableApps", My.Settings.DisableUnloadableApps.ToString(m_Culture))
            s_Text = s_Text & String.Format("{0}  {1} = {2}", ControlChars.CrLf, "AppLoadEvents", My.Settings.AppLoadEvents.ToString(m_Culture))
            s_Text = s_Text & String.Format("{0}  {1} = {2}", ControlChars.CrLf, "InstallUnsignedApps", My.Settings.InstallUnsignedApps.ToString(m_Culture))
            ' EditElementsOnInsert is listed only when the fixed code passes the
            ' personal-developer check.
            If o__Licences.FeatureLevelCheck("M126", Licence.enumFeatureLevel.flv_PersonalDeveloper) Then
                s_Text = s_Text & String.Format("{0}  {1} = {2}", ControlChars.CrLf, "EditElementsOnInsert", My.Settings.EditElementsOnInsert.ToString(m_Culture))
            End If

            ' Each of the dumps below is added only when LoggingLevel is above 0, so default
            ' reports stay short.
            If My.Settings.LoggingLevel > 0 Then
                s_Text = s_Text & String.Format("{0}{0}{1}{0}", ControlChars.CrLf, AdminListTokens("{0} AppsMenu_ Token(s) found", True, "AppsMenu_*"))
            End If

            If My.Settings.LoggingLevel > 0 Then
                s_Text = s_Text & String.Format("{0}{0}Disabled Apps Configuration file{0}{1}{0}",
                                                ControlChars.CrLf, o__CommonAppInfos.DisabledApps.DumpFile())
                s_Text = s_Text & String.Format("{0}  {1} {2}(s) disabled in Options{0}{3}",
                                                ControlChars.CrLf, o__CommonAppInfos.DisabledApps.Count.ToString, ConfigElementTypeToString(EnumConfigElementType.cet_Application), Utilities.SpecialisedListToString(o__CommonAppInfos.DisabledApps.AppList, "    "))
            End If

            If My.Settings.LoggingLevel > 0 Then
                s_Text = s_Text & String.Format("{0}{0}{1}{0}",
                  ControlChars.CrLf, o__UriRegistry.Dump())
            End If

            If My.Settings.LoggingLevel > 0 Then
                s_Text = s_Text & String.Format("{0}{0}{1}{0}",
                    ControlChars.CrLf, o__CommonEventInfos.Dump(""))
            End If

            ' The two lists are reused for every app and cleared before GetEvents and GetMacros
            ' fill them for the next app.
            Dim as_Macros As New List(Of String)
            Dim as_Events As New List(Of String)
            ' Each app from AllItems gets a heading with caption, publisher, tip, the version and
            ' date tokens, and read and write schema values, followed by optional version limits.
            For Each o_App As App In o__BaseApp.Apps.AllItems()
                s_Text = s_Text & String.Format("{0}{0}{1} ""{2}"" (Publisher: {3}){0}Tip: ""{4}""  Version: ""{5}"" {6}{0}  {7} : {8}   {9} : {10}",
                    ControlChars.CrLf, ConfigElementTypeToString(EnumConfigElementType.cet_Application), _
                    o_App.Caption, _
                    o_App.Publisher, _
                    o_App.Tip, _
                    o_App.TextTokens.TokenResolveThis("this.app.version", False),
                    o_App.TextTokens.TokenResolveThis("this.app.date", False), _
                    "readSchema", o_App.ReadSchema(False).ToString, _
                    "writeSchema", o_App.WriteSchema(False).ToString _
                    )
                If Not String.IsNullOrEmpty(o_App.MinMMVersion) Then
                    s_Text = s_Text & String.Format("{0}Minimum MindManager version required: {1}",
                        ControlChars.CrLf, o_App.MinMMVersion)
                End If
                If Not String.IsNullOrEmpty(o_App.MaxMMVersion) Then
                    s_Text = s_Text & String.Format("{0}Maximum MindManager version supported: {1}",
                        ControlChars.CrLf, o_App.MaxMMVersion)
                End If
                'Echo any events it uses
                as_Events.Clear()
                o_App.GetEvents(as_Events)
                s_Text = s_Text & String.Format("{0}  Uses {1} Events(s)",
                    ControlChars.CrLf, as_Events.Count.ToString)
                For Each s_Event As String In as_Events
                    s_Text = s_Text & String.Format("{0}    {1}",
                        ControlChars.CrLf, s_Event)
                Next
                'Echo any macros it uses
                as_Macros.Clear()
                o_App.GetMacros(as_Macros)
                s_Text = s_Text & String.Format("{0}  Uses {1} Macro(s)",
                    ControlChars.CrLf, as_Macros.Count.ToString)
                For Each s_MacroFile As String In as_Macros
                    ' Each macro shows "not found" when FileResolve fails. Otherwise it shows the
                    ' tip text taken from the file, or "T_MacroTip not found" when none is found.
                    ' Every line that holds the marker is parsed, so the last such line with a
                    ' quoted value wins.
                    s_Value = "not found"
                    If FileResolve(s_MacroFile, o_App.AppInfo) Then
                        s_Value = "T_MacroTip not found"
                        For Each s_line As String In IO.File.ReadLines(s_MacroFile)
                            If s_line.Contains("T_MacroTip") Then
                                ' Takes the text between the first pair of double quotes after
                                ' the marker. For the line x T_MacroTip = "Abc", IndexOf gives
                                ' 2 and adding 10 gives 12. The first quote is at 15, so i_Start
                                ' becomes 16. The closing quote is at 19, so Substring(16, 3)
                                ' yields Abc.
                                i_Start = s_line.IndexOf("T_MacroTip", 0) + ("T_MacroTip").Length
                                If i_Start >= 1 Then
                                    i_Start = s_line.IndexOf("""", i_Start) + 1
                                    ' If no quote follows the marker, IndexOf returns -1 and
                                    ' i_Start becomes 0, so this check stops. A missing closing
                                    ' quote leaves the earlier value.
                                    If i_Start >= 1 Then
                                        i_End = s_line.IndexOf("""", i_Start)
                                        If i_End >= 0 Then
                                            s_Value = s_line.Substring(i_Start, i_End - i_Start)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                    s_Text = s_Text & String.Format("{0}    {1} : {2}",
                        ControlChars.CrLf, IO.Path.GetFileName(s_MacroFile), s_Value)
                Next
            Next
            as_Macros.Clear()
            as_Macros = Nothing
        Catch ex As Exception
            ErrorFormShow(MethodInfo.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
        Finally
            m_Culture = Nothing
        End Try

        Return s_Text

    End Function

#End Region ' Actions - Action Execution support

#Region "Uninstall support"

    ''' <summary>
    ''' Uninstalls by app name, always passing True as AppUninstall's second argument.
    ''' </summary>
    Friend Function BasicActionUninstall(ByVal s_AppName As String) As Boolean

        Return AppUninstall(s_AppName, True)

    End Function

#End Region ' Uninstall support

#Region "AppWizard support"

    ''' <summary>
    ''' Installs, updates, copies or refreshes an app from an installer map, asking the user to open one
    ''' when the active map is not suitable. Returns the install or refresh result, and True
    ''' when nothing was run.
    ''' </summary>
    Friend Function BasicActionAppWizard(ByRef e_AppWizardAction As AppWizardForm.enumAppWizardAction) As Boolean

        ' The active map is the first candidate source. b_CanRefresh comes from a
        ' corporate-developer check for the fixed code, and it lets an installer map without an
        ' app name still be accepted.
        Dim m_SourceDoc As Document = ConnectFunctions.m__MindManager.ActiveDocument
        Dim s_AppName As String = String.Empty
        Dim s_AppNameForm As String = String.Empty
        Dim b_CanRefresh As Boolean = o__Licences.FeatureLevelCheck("M126", Licence.enumFeatureLevel.flv_CorporateDeveloper)
        Dim b_IsLocked As Boolean = False
        Dim b_SourceIsValid As Boolean = False
        Dim b_IsInstalled As Boolean = False
        Dim b_CanInstall As Boolean = True
        Dim b_CanForm As Boolean = False
        Dim b_AppWizard As Boolean = False
        Dim b_Confirmed As Boolean = False
        Dim b_EventState As Boolean

        'Sig info vars
        Dim s_SigResult As String = String.Empty
        Dim i_SigAppHash As Long = 0
        Dim s_SigName As String = String.Empty
        Dim s_SigComments As String = String.Empty

        'Prepare for success
        Dim b_Success As Boolean
        b_Success = True

        ' The installer-map-open event is suspended while this wizard opens maps itself, and the
        ' earlier suspension state is restored at the end.
        b_EventState = o__BaseApp.AppEvents.IsSuspended(EnumEventType.evt_InstallerMapOpen)
        o__BaseApp.AppEvents.IsSuspended(EnumEventType.evt_InstallerMapOpen) = True
        ' Loops until the candidate is an installer map with a found app name, or with refresh
        ' allowed, or until the user declines or cancels. A newly opened map is activated and
        ' re-checked on the next pass. A dialog result other than OK or Cancel also repeats the
        ' loop.
        Do
            InstallerModule.DocumentFindAppName(m_SourceDoc, s_AppName)
            b_SourceIsValid = (s_AppName.Length > 0)
            If DocumentIsInstallerMap(m_SourceDoc) AndAlso _
             (b_SourceIsValid Or b_CanRefresh) Then
                'Is for us to process
                b_AppWizard = True
                Exit Do
            Else
                'Option to open an installer map
                b_CanForm = True
                ' With no active map the confirmation prompt is skipped and the file dialog opens
                ' directly.
                If m_SourceDoc IsNot Nothing Then
                    b_CanForm = (Utilities.MessageBox(String.Format(My.Resources.AppStudio.T_AppWizard_NoInstaller, ControlChars.CrLf, _
                                                                    m_SourceDoc.Name), _
                                                      MsgBoxStyle.OkCancel Or _
                                                      MsgBoxStyle.Question, "" _
                                                      ) = MsgBoxResult.Ok)
                End If
                If Not b_CanForm Then
                    Exit Do
                End If
                Dim s_Filter As String = String.Empty
                Using m_OpenFileDialog = New System.Windows.Forms.OpenFileDialog
                    With m_OpenFileDialog
                        .CheckFileExists = True
                        .CheckPathExists = True
                        'Open the dialog at the most recently used installer folder (if valid)
                        If Not IO.Directory.Exists(My.Settings.MRUInstallerDirectory) Then
                            .InitialDirectory = ConnectFunctions.m__MindManager.Path(MmDirectory.mmDirectoryMyMaps)
                        Else
                            .InitialDirectory = My.Settings.MRUInstallerDirectory
                        End If
                        .Multiselect = False
                        FileBuildFilter(s_Filter, _
                            My.Resources.AppStudio.T_Common_MindManagerMaps, "mmap")
                        .Filter = s_Filter
                        .Title = String.Format(My.Resources.AppStudio.T_AppWizard_Select)
                        Select Case Utilities.FormShowDialog(m_OpenFileDialog)
                            Case DialogResult.OK
                                ' The chosen file's folder is remembered in settings and saved at
                                ' once, so the next run starts there.
                                My.Settings.MRUInstallerDirectory = _
                                         IO.Path.GetDirectoryName(.FileName)
                                My.Settings.Save()
                                m_SourceDoc = ConnectFunctions.m__MindManager.Documents(False).Open(.FileName, "", True)
                                m_SourceDoc.Activate()
                            Case DialogResult.Cancel
                                Exit Do
                        End Select
                    End With
                End Using
            End If
        Loop

        If b_AppWizard Then
            'm_SourceDoc is a valid configuration or installer map
            If b_SourceIsValid Then
                s_AppNameForm = String.Format("""{0}"" ", s_AppName)
            End If
            ' An installed app's folder is tested with AppIsReadWrite. A True result marks it
            ' locked and disables installing.
            If o__CommonAppInfos.HasItemByCaption(s_AppName) Then
                b_IsInstalled = True
                'check the folder is available before continuing
                b_IsLocked = AppIsReadWrite(o__CommonAppInfos.ItemByCaption(s_AppName).Folder)
                If b_IsLocked Then
                    b_CanInstall = False
                End If
            End If

            ' In auto mode the wizard form chooses the action. b_CanInstall is cleared only for
            ' installed apps, so the Or condition holds in every case and the form is shown. The
            ' choice is written back through the ByRef parameter. Cancelling leaves apw_Auto,
            ' which no case below matches, so nothing runs and True is returned.
            If (e_AppWizardAction = AppWizardForm.enumAppWizardAction.apw_Auto) AndAlso _
                    (b_IsInstalled Or b_CanRefresh Or b_CanInstall) Then
                Using m_AppWizardForm = New AppWizardForm(My.Resources.AppStudio.T_Apps)
                    With m_AppWizardForm
                        .AppName = s_AppNameForm
                        .IsValid = b_SourceIsValid
                        .IsInstalled = b_IsInstalled
                        .FolderIsBlocked = b_IsLocked
                        ' Refresh is offered on the form only when it is allowed and the app
                        ' folder is locked.
                        .CanRefresh = (b_CanRefresh And b_IsLocked)
                        .CanInstall = b_CanInstall
                        ' The source map's signature status, hash, name and comments are checked
                        ' once and handed to the form for display.
                        .SigStatus _
                             = DocumentCheckSignature(m_SourceDoc, s_SigResult, i_SigAppHash, s_SigName, s_SigComments)
                        .SigHash = i_SigAppHash
                        .SigName = s_SigName
                        .SigComments = s_SigComments
                        If .SetAndShow() = DialogResult.OK Then
                            e_AppWizardAction = .GetChoice()
                            b_Confirmed = True
                        End If
                    End With
                End Using
            End If

            Select Case e_AppWizardAction

                ' Install-type requests that did not come through the form ask for confirmation in
                ' a message box, while the form's OK already counts as confirmation.
                Case AppWizardForm.enumAppWizardAction.apw_Install, AppWizardForm.enumAppWizardAction.apw_InstallCopy, AppWizardForm.enumAppWizardAction.apw_Update
                    If Not b_Confirmed Then
                        b_Confirmed = (Utilities.MessageBox(String.Format(My.Resources.AppStudio.T_AppWizard_InstallPrompt, _
                                                                          ControlChars.CrLf, s_AppNameForm), _
                                     MsgBoxStyle.OkCancel Or _
                                     MsgBoxStyle.Question, "" _
                                     ) = MsgBoxResult.Ok)
                    End If
                    If b_Confirmed Then
                        'Attempt to install and display results
                        Using m_InfoForm _
                                = New InfoForm(InfoForm.EnumInfoFormType.ift_Info, _
                                               My.Resources.AppStudio.T_AppWizard_InstallCaption, _
                                               True, False, False)
                            ' o__CommonForm points at the progress form only while it runs. The
                            ' source map and app name are handed over as parameters, and its
                            ' ExecutionResult becomes the result.
                            o__CommonForm = m_InfoForm
                            m_InfoForm.ExecutionMode = InfoForm.enumInfoFormExecutionMode.ifem_Install
                            m_InfoForm.ObjectParam = m_SourceDoc
                            m_InfoForm.StringParam = s_AppName
                            Utilities.FormShowDialog(m_InfoForm)
                            b_Success = m_InfoForm.ExecutionResult
                            o__CommonForm = Nothing
                        End Using
                    End If

                ' Refresh runs only at the corporate-developer level, passing on whether the user
                ' already confirmed.
                Case AppWizardForm.enumAppWizardAction.apw_Refresh
                    If b_CanRefresh Then
                        ' CommandAppExportInstaller
                        b_Success = AdminActionExportAppInstaller(Nothing, b_Confirmed)
                    End If

            End Select
        End If

        m_SourceDoc = Nothing
        ' Restoring the saved state, rather than clearing it, keeps an outer suspension of the
        ' event in place.
        o__BaseApp.AppEvents.IsSuspended(EnumEventType.evt_InstallerMapOpen) = b_EventState

        Return b_Success

    End Function

#End Region  'AppWizard support

#End Region 'Actions - Action Logic

#Region "Document Support"

    ''' <summary>
    ''' Opens a map, another file or a URL, and can navigate to a marker. A file DocumentFind cannot
    ''' locate is dropped, and s_URL becomes the path instead. Native documents already open are
    ''' activated rather than reopened. New ones open normally, read-only through AddFromTemplate,
    ''' or through DocumentOpenEncrypted when FileIsMap accepts them. Non-native targets go to
    ''' FileShell with the marker as argument. Returns the Document, or Nothing for shelled targets
    ''' and failures.
    ''' </summary>
    Friend Function DocumentOpen(ByVal s_File As String, ByVal s_URL As String, _
                                 ByVal s_Password As String, _
               Optional ByVal b_ReadOnly As Boolean = False, _
               Optional ByVal s_Marker As String = "", _
               Optional ByVal s_Group As String = "", _
               Optional ByVal s_Guid As String = "") As Document

        Dim s_Path As String = ""
        Dim b_Native As Boolean = Utilities.FileIsNativeDocument(s_File)

        ' New navigation data means a marker or GUID, and the group alone does not count. Reusing
        ' an already open map clears the flag, so no open event is ignored for it.
        Dim b_NewData As Boolean = (Not String.IsNullOrEmpty(s_Marker.Trim & s_Guid.Trim))

        DocumentOpen = Nothing

        s_File = s_File.Trim
        If s_File.Length > 0 Then
            ' A file DocumentFind cannot locate is cleared together with its path, so the call
            ' falls back to the URL.
            If Not DocumentFind(s_Path, s_File) Then
                s_Path = ""
                s_File = ""
            End If
        End If
        If (s_Path & s_File).Length = 0 Then
            'Web URL must be given
            s_Path = s_URL.Trim
        End If

        If (s_Path & s_File).Length > 0 Then
            If b_Native Then
                Try
                    ' Combining and then applying GetFullPath normalises the path so that it can
                    ' be matched against the FullName of every open document.
                    s_Path = IO.Path.GetFullPath(IO.Path.Combine(s_Path, s_File))
                    For Each oMap As Document In ConnectFunctions.m__MindManager.AllDocuments
                        If oMap.FullName = s_Path Then
                            'File already open
                            DocumentOpen = oMap
                            DocumentOpen.Activate()
                            b_NewData = False
                            Exit For
                        End If
                    Next
                    If DocumentOpen Is Nothing Then
                        If b_NewData Then
                            'Don't prompt user to re-open the new node data file
                            'each time one is re-set to trigger navigation
                            o__CommonEventInfos.AddIgnoredType(EnumEventType.evt_DocumentOpen)
                        End If
                        If b_ReadOnly Then
                            ' The read-only route opens the file as a new document from the
                            ' template, so the original file is not the one being edited.
                            DocumentOpen = ConnectFunctions.m__MindManager.Documents(False).AddFromTemplate(s_Path, s_Password, True)
                        Else
                            'Open either a native .mmap or (encrypted) .mmat/r file 
                            If FileIsMap(s_Path) Then
                                DocumentOpen = DocumentOpenEncrypted(s_Path, s_Password)
                            Else
                                DocumentOpen = ConnectFunctions.m__MindManager.Documents(False).Open(s_Path, s_Password, True)
                            End If
                        End If
                    End If
                    If DocumentOpen IsNot Nothing Then
                        DocumentNavigateToMarker(DocumentOpen, Nothing, s_Marker, s_Group, s_Guid)
                    End If
                Catch ex As Exception
                    ErrorFormShow(MethodInfo.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
                Finally
                End Try
            Else
                ' For a URL, s_Path holds the URL and s_File is empty, so FileShell receives the
                ' URL as its path.
                FileShell(s_Path, s_File, s_Marker, "")
            End If
        End If

    End Function

#Region "Document navigation and marker support"

    ''' <summary>
    ''' Looks for s_File in the assembly folder and then in its Resources subfolder, setting s_Path
    ''' to the folder where it was found. Path.Combine returns s_File itself when it is rooted. An
    ''' existing absolute path is therefore found at the first candidate, with s_Path set to the
    ''' assembly folder. When nothing is found, s_Path keeps the last candidate and False is
    ''' returned.
    ''' </summary>
    Friend Function DocumentFind(ByRef s_Path As String, ByVal s_File As String) As Boolean

        Dim s_Paths() As String = New String() {ConnectFunctions.AppAssemblyPath()}
        Dim s_Postfixes() As String = New String() {"", "Resources"}

        'Prepare for failure
        Dim b_Exists As Boolean = False

        For Each s_Path1 As String In s_Paths
            For Each s_Postfix As String In s_Postfixes
                s_Path = IO.Path.Combine(s_Path1, s_Postfix)
                b_Exists = IO.File.Exists(IO.Path.Combine(s_Path, s_File))
                If b_Exists Then Exit For
            Next
            If b_Exists Then Exit For
        Next

        Return b_Exists

    End Function

    ''' <summary>
    ''' A trailing backslash is added before the folder is passed to Process.Start. Failures are
    ''' shown with the folder name instead of being thrown.
    ''' </summary>
    Friend Sub FolderOpen(ByVal s_Foldername As String)

        Try
            System.Diagnostics.Process.Start(Utilities.FolderAssertTrailingBackslash(s_Foldername))
        Catch ex As Exception
            ErrorFormShow(MethodInfo.GetCurrentMethod.Name, "Exception opening " & s_Foldername, ex, InfoForm.EnumInfoFormType.ift_Error, True)
        End Try

    End Sub

#End Region 'Document navigation support

#End Region 'Document Support

End Module
