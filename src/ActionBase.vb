''' <summary>
''' Holds a configured button's action text and enable condition, and turns the text into a cached
''' action type and argument arrays. Reading ActionType pulls ActionArgsResolved, which pulls
''' ActionResolved: the raw text is passed through text-token resolution and then the localiser, and
''' the result is deserialised with the app's read schema. Each result is cached behind a flag, and
''' setting Action clears every cache. Execute first runs UpdateEnabled. UpdateEnabled tries
''' AnyActionEnable, then the basic condition evaluator, then the admin one, and the first that
''' reports it handled the action decides. Execute then hands the action to the basic executor, then
''' the admin executor.
''' </summary>
Friend MustInherit Class ActionBase
    Inherits DisplayBase
    ''' <summary>
    ''' AnyActionEnable casts Me to MenuButton or RibbonButton according to this value, so a
    ''' subclass must set it to match its own type.
    ''' </summary>
    Protected e__ConfigElementType As EnumConfigElementType
    Protected e__EnabledMode As EnumConditionMode
    Protected s__EnabledArgs() As String
    Protected s__EnabledArgsResolved() As String
    Protected s__Action As String
    ''' <summary>
    ''' Each b__ flag marks its cached value as current. Reading a cached property refills the value
    ''' only while its flag is False, and ResetCachedArgs clears the flags.
    ''' </summary>
    Protected b__ActionResolved As Boolean
    Protected s__ActionResolved As String
    ''' <summary>
    ''' act_None also means "not yet derived", so ActionType re-derives the type whenever the field
    ''' holds act_None.
    ''' </summary>
    Protected e__ActionType As EnumActionTypes
    Protected s__ActionArgs() As String
    Protected b__ActionArgs As Boolean
    Protected s__ActionArgsResolved() As String
    Protected b__ActionArgsResolved As Boolean
    ''' <summary>
    ''' Every array starts as a single empty string, so index 0 can always be read, as ActionType
    ''' does with ActionArgsResolved(0).
    ''' </summary>
    Protected Sub New()
        MyBase.New()
        Me.e__ConfigElementType = EnumConfigElementType.cet_RibbonButton
        Me.e__EnabledMode = EnumConditionMode.con_None
        Me.s__EnabledArgs = {""}
        Me.s__EnabledArgsResolved = {""}
        Me.s__Action = String.Empty
        Me.b__ActionResolved = False
        Me.s__ActionResolved = String.Empty
        Me.e__ActionType = EnumActionTypes.act_None
        Me.s__ActionArgs = {""}
        Me.b__ActionArgs = False
        Me.s__ActionArgsResolved = {""}
        Me.b__ActionArgsResolved = False
        Return
    End Sub
    Friend ReadOnly Property ConfigElementType() As EnumConfigElementType
        Get
            Return Me.e__ConfigElementType
        End Get
    End Property
    Friend Overrides Sub SetDefaults()
        MyBase.SetDefaults()
        ' The default condition "Always" goes through the same parsing as a configured condition.
        Me.SetEnabledArgs("Always")
    End Sub
    Friend Function EnabledMode() As EnumConditionMode
        EnabledMode = Me.e__EnabledMode
    End Function
    Friend ReadOnly Property EnabledArgs() As String()
        Get
            Return Me.s__EnabledArgs
        End Get
    End Property
    Friend ReadOnly Property EnabledArgsResolved() As String()
        Get
            Return Me.s__EnabledArgsResolved
        End Get
    End Property
    Friend Sub SetEnabledArgs(ByVal s_Enabled As String)
        ' The mode and both argument fields are handed to SetConditionArgs together. UpdateEnabled
        ' later reads them back through EnabledMode and EnabledArgsResolved.
        Call SetConditionArgs(s_Enabled, Me.e__EnabledMode, Me.s__EnabledArgs, Me.s__EnabledArgsResolved)
    End Sub
    Friend Overridable Sub UpdateEnabled(ByVal m_Document As Mindjet.MindManager.Interop.Document, ByVal m_Object As Mindjet.MindManager.Interop.DocumentObject, ByRef b_Enabled As Boolean)
        ' Each evaluator returns True when it recognised the action type and has set b_Enabled,
        ' and False to pass the decision on. If no evaluator claims the action, the button is
        ' disabled.
        If Not Me.AnyActionEnable(m_Document, m_Object, Me.ActionType, Me.EnabledMode, Me.EnabledArgsResolved, b_Enabled) Then
            If Not BasicActionEvaluateCondition(m_Document, m_Object, Me.ThisApp, Me.ActionType, Me.EnabledMode, Me.EnabledArgsResolved, b_Enabled) Then
                If Not AdminActionEvaluateCondition(m_Document, m_Object, Me.ThisApp, Me.ActionType, Me.EnabledMode, Me.EnabledArgsResolved, b_Enabled) Then
                    b_Enabled = False
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Makes the checks that apply to every action. It returns True only when it has decided
    ''' b_Enabled itself. A failed level check disables the button. Unique-value and
    ''' conditional-args actions are always enabled. For any other action, an invalid app disables
    ''' the button, while a valid app leaves both the result False and b_Enabled untouched, so the
    ''' next evaluator decides.
    ''' </summary>
    Friend Function AnyActionEnable(ByVal m_Document As Mindjet.MindManager.Interop.Document, ByVal m_Object As Mindjet.MindManager.Interop.DocumentObject, ByVal e_ActionType As EnumActionTypes, ByVal e_EnableMode As EnumConditionMode, ByVal s_EnabledArgs() As String, ByRef b_Enabled As Boolean) As Boolean

        AnyActionEnable = False

        If Not Me.CanEnableByLevel Then
            b_Enabled = False
            AnyActionEnable = True
            Exit Function
        End If
        Select Case e_ActionType
            Case EnumActionTypes.act_GetUniqueValue, EnumActionTypes.act_SetArgsConditional
                b_Enabled = True
                AnyActionEnable = True
            Case Else
                If Me.ConfigElementType = EnumConfigElementType.cet_MenuButton Then
                    ' Element types other than menu and ribbon buttons skip the app check and stay
                    ' undecided.
                    If Not CType(Me, MenuButton).ThisApp.IsValid Then
                        b_Enabled = False
                        AnyActionEnable = True
                    End If
                Else
                    If Me.ConfigElementType = EnumConfigElementType.cet_RibbonButton Then
                        If Not CType(Me, RibbonButton).ThisApp.IsValid Then
                            b_Enabled = False
                            AnyActionEnable = True
                        End If
                    End If
                End If
        End Select


    End Function
    Friend Property Action() As String
        Get
            Return Me.s__Action
        End Get
        Set(ByVal value As String)
            Me.s__Action = value
            ' New action text makes the resolved text, both argument arrays and the action type
            ' stale.
            Call Me.ResetCachedArgs()
        End Set
    End Property
    Friend ReadOnly Property ActionResolved() As String
        Get
            ' Tokens are resolved before localising, so the localiser sees the expanded text. The
            ' result is kept until ResetCachedArgs.
            If Not Me.b__ActionResolved Then
                Me.s__ActionResolved = Me.Action
                Call Me.ThisApp.TextTokens.StringResolve(Me.s__ActionResolved, False, False)
                Call Me.ThisApp.Localiser.ResolveValue(Me.s__ActionResolved, TriState.UseDefault)
                Me.b__ActionResolved = True
            End If
            Return Me.s__ActionResolved
        End Get
    End Property
    Friend Overridable Sub ResetCachedArgs()
        Me.b__ActionResolved = False
        Me.b__ActionArgs = False
        Me.b__ActionArgsResolved = False
        ' Returning to act_None forces ActionType to parse the new arguments on its next read.
        Me.e__ActionType = EnumActionTypes.act_None
    End Sub
    Friend ReadOnly Property ActionType() As EnumActionTypes
        Get
            If Me.e__ActionType = EnumActionTypes.act_None Then
                ' The type comes from the first resolved argument after keyword cleanup.
                ' GetMacros, for example, expects the macro keyword at index 0 and the macro name
                ' at index 1.
                Me.e__ActionType = StringToActionType(StringCleanKeyword(Me.ActionArgsResolved(0)))
            End If
            Return Me.e__ActionType
        End Get
    End Property
    Friend ReadOnly Property ActionArgs() As String()
        Get
            If Not Me.b__ActionArgs Then
                ' Empty action text still yields a one-element array, so callers can index 0
                ' without a length check.
                If String.IsNullOrEmpty(Me.Action) Then
                    ReDim Me.s__ActionArgs(0)
                    Me.s__ActionArgs(0) = ""
                Else
                    ' This array is parsed from the raw text, while ActionArgsResolved parses the
                    ' token-resolved, localised text.
                    Call Utilities.ArgsDeserialise(Me.ThisApp.ReadSchema(False), Me.Action, Me.s__ActionArgs)
                End If
                Me.b__ActionArgs = True
            End If
            Return Me.s__ActionArgs
        End Get
    End Property
    Friend ReadOnly Property ActionArgsResolved() As String()
        Get
            If Not Me.b__ActionArgsResolved Then
                If String.IsNullOrEmpty(Me.ActionResolved) Then
                    ReDim Me.s__ActionArgsResolved(0)
                    Me.s__ActionArgsResolved(0) = ""
                Else
                    Call Utilities.ArgsDeserialise(Me.ThisApp.ReadSchema(False), Me.ActionResolved, Me.s__ActionArgsResolved)
                End If
                Me.b__ActionArgsResolved = True
            End If
            Return Me.s__ActionArgsResolved
        End Get
    End Property
    Friend ReadOnly Property HasAction() As Boolean
        Get
            ' Reading this runs the whole resolve, parse and type chain if nothing is cached yet.
            Return Me.ActionType <> EnumActionTypes.act_None
        End Get
    End Property
    ''' <summary>
    ''' Adds the macro name at argument 1 only when FileIsMacro accepts it and the list does not
    ''' already contain it. The caller must pass an existing list.
    ''' </summary>
    Friend Overridable Sub GetMacros(ByRef s_Macros As List(Of String))

        '   0   , 1
        'macro , macro name
        If Me.ActionType = EnumActionTypes.act_RunMacro Then
            If Me.ActionArgsResolved.Length > 1 Then
                Dim s_MacroName As String
                s_MacroName = Me.ActionArgsResolved(1)
                If Utilities.FileIsMacro(s_MacroName, True) Then
                    If Not Utilities.StringListContains(s_Macros, s_MacroName) Then
                        s_Macros.Add(s_MacroName)
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns False with no message when the button is disabled. It returns True when enabled and
    ''' one executor handled the action. When enabled but neither executor handles it, it shows an
    ''' error with the re-serialised arguments and returns False.
    ''' </summary>
    Friend Overridable Function Execute(ByVal m_Document As Mindjet.MindManager.Interop.Document, ByVal m_Object As Mindjet.MindManager.Interop.DocumentObject) As Boolean

        Dim b_Enabled As Boolean
        Execute = False
        b_Enabled = False
        Me.UpdateEnabled(m_Document, m_Object, b_Enabled)
        If b_Enabled Then
            Execute = True
            If Not BasicActionExecute(Me.ThisApp, Me.ActionType, Me.CaptionResolved, Me.ActionArgsResolved, m_Document, m_Object) Then
                If Not AdminActionExecute(Me.ThisApp, Me.ActionType, Me.CaptionResolved, Me.ActionArgsResolved, True, m_Document, m_Object) Then
                    Execute = False
                    Call ErrorFormShow(Reflection.MethodBase.GetCurrentMethod.Name, String.Format("Cannot find or execute {0} Action:  {1}", Me.CaptionResolved, ArgsSerialise(Me.ThisApp.WriteSchema(False), Me.ActionArgsResolved)), Nothing, InfoForm.EnumInfoFormType.ift_Error, True)
                End If
            End If
        End If
        Return Execute
    End Function
End Class
