''' <summary>
''' COM add-in entry class whose IDTExtensibility2 lifecycle handlers pass straight through to
''' ConnectFunctions, while its other public members serve macros and outside callers. Macro support
''' runs through shared state in Commons: GetMacroParameters reads the pending action, GUID,
''' caption, app name and arguments, then clears most of them, and SetMacroResponse writes back an
''' outcome only for the matching GUID. Token and file members pick a target app by caption, falling
''' back to the base app, and hand off to that app's TextTokens or AppInfo. Most token members show
''' exceptions in an error form and return their default result instead of throwing.
''' </summary>
<System.Runtime.InteropServices.ProgId("AppStudio.26.Connect"), System.Runtime.InteropServices.Guid("2854ed03-de39-43e4-9102-a1700bcfb0c5")> Public Class Connect
    Implements Extensibility.IDTExtensibility2
    ' //////////////////////////////////////////////////
    ' //                                              //
    ' //                Public Consts                 //
    ' // (Some of these are used in other modules)    //
    ' //                                              //
    ' //////////////////////////////////////////////////
    ' Note! This MUST correlate to the below definition in "ConnectFunctions Class Module"
    Friend Const T_AddInProgIDProduct As String = "AppStudio.26" ' The 1st part of the ProgId (without a Version number)
    ''' <summary>
    ''' Matches the ProgId attribute on the class exactly; T_AddInProgIDProduct is this string
    ''' without its final ".Connect" part.
    ''' </summary>
    Public Const T_AddinProgIDAttr As String = "AppStudio.26.Connect" ' The ProgId as defined by a full ProgIDAttribute
    ' //////////////////////////////////////////////////
    ' //                                              //
    ' //      CONNECT CLASS (Unique per AddIn)        //
    ' //                                              //
    ' //////////////////////////////////////////////////
    ' Note! This MUST correlate to the below definition in "ConnectFunctions Class Module"
    Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown
        ' Each lifecycle handler passes its arguments through unchanged, including the ByRef
        ' custom array, so ConnectFunctions works on the host's own array.
        ConnectFunctions.AddInOnBeginShutdown(custom)
    End Sub
    ' Note! This MUST correlate to the below definition in "ConnectFunctions Class Module"
    Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate
        ConnectFunctions.AddInOnAddInsUpdate(custom)
    End Sub
    ' Note! This MUST correlate to the below definition in "ConnectFunctions Class Module"
    Public Sub OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
        ConnectFunctions.AddInOnStartupComplete(custom)
    End Sub
    ' Note! This MUST correlate to the below definition in "ConnectFunctions Class Module"
    Public Sub OnDisconnection(ByVal RemoveMode As Extensibility.ext_DisconnectMode, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnDisconnection
        ConnectFunctions.AddInOnDisconnection(RemoveMode, custom)
    End Sub
    ' Note! This MUST correlate to the below definition in "ConnectFunctions Class Module"
    Public Sub OnConnection(ByVal application As Object, ByVal connectMode As Extensibility.ext_ConnectMode, ByVal addInInst As Object, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnConnection
        ConnectFunctions.AddInOnConnection(application, connectMode, addInInst, custom)
    End Sub


    Public Shadows Function GetVersion() As String
        ' Return version number.
        Return ConnectFunctions.AddInGetVersion("M.N")
    End Function

    ''' <summary>
    ''' Builds the pipe-separated parameters for a pending macro run and then clears the pending
    ''' state, so only the first call after a macro action returns data and later calls return an
    ''' empty string until a new action is set. The GUID is not cleared, so SetMacroResponse can
    ''' still match it.
    ''' </summary>
    Public Function GetMacroParameters() As String
        Dim b_IsMacroResponse As Boolean = False
        Dim as_Params(0 To 9) As String
        ' Only the three macro-run actions count, and only with a command GUID present; any other
        ' action, including act_None after a reset, yields an empty string.
        If Commons.e__CurrentAction = Commons.EnumActionTypes.act_RunMacro Or _
                Commons.e__CurrentAction = Commons.EnumActionTypes.act_RunAttachedMacro Or _
                Commons.e__CurrentAction = Commons.EnumActionTypes.act_RunCentralTopicMacro Then
            If Not String.IsNullOrEmpty(Commons.s__CurrentGUID) Then
                b_IsMacroResponse = True
            End If
        End If
        GetMacroParameters = String.Empty
        If Not b_IsMacroResponse Then Exit Function
        as_Params(0) = Commons.s__CurrentGUID
        as_Params(1) = "0" ' Invalid code (should not occur)
        as_Params(2) = "0" ' Feature level
        as_Params(3) = "0" ' Days left
        ' Slots 1 to 3 stay "0" unless the current FLA is non-empty and HasLicence accepts it;
        ' then they take the product code, the feature level as an Integer and the days left from
        ' that licence item.
        If Commons.s__CurrentFLA.Length > 0 Then
            If Commons.o__Licences.HasLicence(Commons.s__CurrentFLA, False) Then
                as_Params(1) = Commons.o__Licences.LicenceItems(Commons.s__CurrentFLA).LProductCode.ToString
                as_Params(2) = CType(Commons.o__Licences.LicenceItems(Commons.s__CurrentFLA).LFeatureLevel, Integer).ToString
                as_Params(3) = Commons.o__Licences.LicenceItems(Commons.s__CurrentFLA).LDaysLeft.ToString
            End If
        End If
        as_Params(4) = Commons.s__CurrentCaption
        as_Params(5) = Commons.s__CurrentAppname
        as_Params(6) = Commons.s__CurrentFLA
        as_Params(7) = ""
        as_Params(8) = ""
        as_Params(9) = ""
        ' Ten fixed slots, then the action arguments. Example: GUID "g", caption "c", app "a", no
        ' FLA and arguments {"x","y"} give "g|0|0|0|c|a|||||x|y".
        GetMacroParameters = Join(as_Params, "|") & "|" & Join(Commons.s__CurrentActionArgs, "|")
        ' Reset to an event trigger
        Commons.s__CurrentAppname = String.Empty
        Commons.s__CurrentFLA = String.Empty
        Commons.e__CurrentAction = Commons.EnumActionTypes.act_None
        Commons.s__CurrentCaption = String.Empty
        ' Arguments reset to one empty element rather than an empty array, so a later Join still
        ' gives an empty trailing field after the ten slots.
        Commons.s__CurrentActionArgs = {""}
    End Function

    ''' <summary>
    ''' Returns 0 when HasLicence rejects the fixed key; otherwise the licence collection's default
    ''' value for that key, converted to Integer.
    ''' </summary>
    Public Function BaseAppFL() As Integer
        BaseAppFL = 0
        If Commons.o__Licences.HasLicence("M126", False) Then BaseAppFL = CInt(Commons.o__Licences("M126"))
    End Function

    ''' <summary>
    ''' A response whose GUID differs from the current one is dropped, so a reply for another
    ''' command cannot overwrite the current success flag and status.
    ''' </summary>
    Public Sub SetMacroResponse(ByVal s_CommandGuid As String, ByVal b_Success As Boolean, ByVal s_Status As String)
        If s_CommandGuid = Commons.s__CurrentGUID Then
            Commons.b__CurrentSuccess = Utilities.BooleanToTristate(b_Success)
            Commons.s__CurrentStatus = s_Status
        End If
    End Sub

    ' //////////////////////////////////////////////////
    ' //                                              //
    ' //          CONCEALED API INTERFACES            //
    ' //                                              //
    ' //////////////////////////////////////////////////

    Public Shadows Function RegisterToken( _
            ByVal s_Name As String, ByVal s_Caption As String, _
            ByVal s_Tip As String, ByVal s_Value As String, _
            ByVal b_IsNonVolatile As Boolean, ByVal s_Format As String, _
            Optional ByVal s_AppName As String = "") As Boolean ' Register a token (name, caption, tip, value, nonvolatile, format, appname)
        ' Starts at the base app; an app name that is blank after trimming, or not found by
        ' caption, registers the token on the base app instead of failing.
        Dim o_App As App = Commons.o__BaseApp
        RegisterToken = False
        s_AppName = s_AppName.Trim
        Try
            If s_AppName.Length > 0 Then
                If Commons.o__BaseApp.Apps.HasItemByCaption(s_AppName) Then ' External App name specified
                    o_App = Commons.o__BaseApp.Apps(s_AppName)
                End If
            End If
            ' An existing token is left as it is, with caption, value and format not updated, and
            ' the call still returns True.
            If Not o_App.TextTokens.HasToken(s_Name) Then
                o_App.TextTokens.TokenAdd(s_Name, s_Caption, s_Tip, s_Value, b_IsNonVolatile, _
                    Commons.StringToTokenEditFormat(s_Format), False, "", 0, 0)
            End If
            RegisterToken = True
        Catch ex As Exception
            ' Any exception is shown in an error form and the function returns False instead of
            ' throwing.
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                String.Format("Exception registering token ""{0}"" in App ""{1}""", s_Name, s_AppName), _
                ex, InfoForm.EnumInfoFormType.ift_Error, True)
        Finally
            o_App = Nothing
        End Try
    End Function

    Public Shadows Function SetToken( _
            ByVal s_TokenName As String, ByVal s_TokenValue As String, _
            Optional ByVal s_AppName As String = "") As Boolean ' Set a token value
        Dim o_App As App = Commons.o__BaseApp
        SetToken = False
        s_AppName = s_AppName.Trim
        Try
            If s_AppName.Length > 0 Then
                If Commons.o__BaseApp.Apps.HasItemByCaption(s_AppName) Then ' External App name specified
                    o_App = Commons.o__BaseApp.Apps(s_AppName)
                End If
            End If
            ' The token name passes through the target app's Localiser before the lookup, as in
            ' HasToken and GetTokenDetails; RegisterToken skips this step.
            o_App.Localiser.ResolveTokenName(s_TokenName)
            ' Returns what TextTokens.SetToken reports; after an exception the result is False.
            SetToken = o_App.TextTokens.SetToken(s_TokenName, s_TokenValue)
        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                String.Format("Exception setting token ""{0}"" in App ""{1}""", s_TokenName, s_AppName), _
                ex, InfoForm.EnumInfoFormType.ift_Error, True)
        Finally
            o_App = Nothing
        End Try
    End Function

    Public Shadows Function HasToken( _
            ByVal s_TokenName As String, _
            Optional ByVal s_AppName As String = "") As Boolean ' Check a token
        Dim o_App As App = Commons.o__BaseApp
        HasToken = False
        s_AppName = s_AppName.Trim
        Try
            If s_AppName.Length > 0 Then
                If Commons.o__BaseApp.Apps.HasItemByCaption(s_AppName) Then ' External App name specified
                    o_App = Commons.o__BaseApp.Apps(s_AppName)
                End If
            End If
            o_App.Localiser.ResolveTokenName(s_TokenName)
            Return o_App.TextTokens.HasToken(s_TokenName)
        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                String.Format("Exception checking token ""{0}"" in App ""{1}""", s_TokenName, s_AppName), _
                ex, InfoForm.EnumInfoFormType.ift_Error, True)
        Finally
            o_App = Nothing
        End Try
    End Function

    Public Shadows Function GetToken(ByVal s_TokenName As String, _
            Optional ByVal s_AppName As String = "") As String ' Get a token value
        ' Wraps the bare name with StringWrapToken and resolves it as a one-token string, so app
        ' choice, fallback and error handling are those of ResolveTokens.
        Return ResolveTokens(Utilities.StringWrapToken(s_TokenName, False), s_AppName)
    End Function

    Public Shadows Function ResolveTokens(
            ByVal s_String As String, _
            Optional ByVal s_AppName As String = "") As String ' Resolve tokens
        Dim o_App As App = Commons.o__BaseApp
        ResolveTokens = String.Empty
        s_AppName = s_AppName.Trim
        Try
            If s_AppName.Length > 0 Then
                If Commons.o__BaseApp.Apps.HasItemByCaption(s_AppName) Then ' External App name specified
                    o_App = Commons.o__BaseApp.Apps(s_AppName)
                End If
            End If
            ' Resolves the tokens in the string against the chosen app's TextTokens; after an
            ' exception the result is an empty string, not the input.
            ResolveTokens = o_App.TextTokens.StringResolveThis(s_String, True, False)
        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                String.Format("Exception resolving ""{0}"" in App ""{1}""", s_String, s_AppName), _
                ex, InfoForm.EnumInfoFormType.ift_Error, True)
        Finally
            o_App = Nothing
        End Try
    End Function

    Public Shadows Function GetTokenDetails(
            ByVal s_TokenName As String, _
            ByVal s_AppName As String, _
            ByRef s_Caption As String, _
            ByRef s_Tip As String, _
            ByRef b_IsNonvolatile As Boolean, _
            ByRef s_DefaultValue As String, _
            ByRef s_Format As String) As Boolean ' Get a token detail
        Dim o_App As App = Commons.o__BaseApp
        GetTokenDetails = False
        s_AppName = s_AppName.Trim
        Try

            If s_AppName.Length > 0 Then
                If Commons.o__BaseApp.Apps.HasItemByCaption(s_AppName) Then ' External App name specified
                    o_App = Commons.o__BaseApp.Apps(s_AppName)
                End If
            End If
            o_App.Localiser.ResolveTokenName(s_TokenName)
            ' On success the ByRef outputs are filled by TextTokens.GetTokenDetails; after an
            ' exception the function returns False once the error form has been shown.
            Return o_App.TextTokens.GetTokenDetails(s_TokenName, s_Caption, s_Tip, b_IsNonvolatile, s_DefaultValue, s_Format)
        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                String.Format("Exception getting token ""{0}"" details in App ""{1}""", s_TokenName, s_AppName), _
                ex, InfoForm.EnumInfoFormType.ift_Error, True)
        Finally
            o_App = Nothing
        End Try
    End Function

    Public Shadows Sub ResetToken(ByVal s_TokenName As String, ByVal s_AppName As String) ' Reset a token value
        Dim o_App As App = Commons.o__BaseApp
        s_AppName = s_AppName.Trim
        Try
            ' Unlike the other token members there is no base-app fallback: a blank or unknown app
            ' name does nothing and shows no error.
            If s_AppName.Length > 0 Then
                If Commons.o__BaseApp.Apps.HasItemByCaption(s_AppName) Then ' External App name specified
                    o_App = Commons.o__BaseApp.Apps(s_AppName)
                    o_App.TextTokens.TokenReset(s_TokenName)
                End If
            End If
        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                String.Format("Exception resetting token ""{0}"" in App ""{1}""", s_TokenName, s_AppName), _
                ex, InfoForm.EnumInfoFormType.ift_Error, True)
        Finally

        End Try
    End Sub

    Public Shadows Sub RemoveToken(ByVal s_TokenName As String, ByVal s_AppName As String) ' Remove a non-volatile token
        s_TokenName = Utilities.StringCleanTokenName(s_TokenName) ' stored under the token's key, as TextToken writes it
        ' Works on the non-volatile store through Utilities, keyed by app name, without looking
        ' the app up; a token that is not stored is simply skipped.
        If Utilities.NVTokenExists(s_AppName, s_TokenName) Then
            Utilities.NVTokenRemove(s_AppName, s_TokenName)
        End If
    End Sub

    Public Shadows Function ItemiseNVTokens() As String() ' Returns a string list of the current NV tokens
        ItemiseNVTokens = Utilities.NVTokenNames()
    End Function

    ''' <summary>
    ''' Encodes a non-empty ID in place: it is trimmed, wrapped in the same fixed marker on both
    ''' sides and passed to PwEncode, and the result is True only if the encoded text is non-empty.
    ''' A blank ID becomes an empty string and is accepted.
    ''' </summary>
    Public Shadows Function ResolveID(ByRef s_ID As String) As Boolean ' Take in a potential ID and encode it
        Try
            s_ID = s_ID.Trim
            If s_ID.Length = 0 Then Return True ' In fact any old input id will be acceptable
            s_ID = Commons.o__Licences.PwEncode("??" & s_ID & "??")
            Return s_ID.Length > 0
        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                String.Format("Exception resolving ""{0}""", s_ID), _
                ex, InfoForm.EnumInfoFormType.ift_Error, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as BaseAppFL but for a key the caller gives; 0 means HasLicence rejected it.
    ''' </summary>
    Public Shadows Function ResolveFLA(ByVal s_FLA As String) As Integer ' Take in a FLA and return the feature level (0 = not set)
        ResolveFLA = 0
        If Commons.o__Licences.HasLicence(s_FLA, False) Then
            ResolveFLA = CInt(Commons.o__Licences(s_FLA))
        End If
    End Function

    Public Shadows Function ResolveFile(ByRef s_FileName As String, _
            Optional ByVal s_AppName As String = "") As Boolean ' Take a filepath that contains file tokens, resolve all tokens and expand to full path if necessary and return success/failure
        Dim o_AppInfo As AppInfo = Nothing
        ResolveFile = False
        ' Tokens are resolved first, with the same app fallback; if that step fails the name
        ' becomes empty before FileResolve sees it.
        s_FileName = ResolveTokens(s_FileName, s_AppName)
        o_AppInfo = Commons.o__CommonAppInfos.BaseAppInfo
        ' The AppInfo comes from o__CommonAppInfos, a separate collection from the Apps used for
        ' tokens, falling back to BaseAppInfo; if neither exists the result stays False.
        If s_AppName.Length > 0 Then ' External App name specified
            If Commons.o__CommonAppInfos.HasItemByCaption(s_AppName) Then
                o_AppInfo = Commons.o__CommonAppInfos.ItemByCaption(s_AppName)
            End If
        End If
        If o_AppInfo IsNot Nothing Then ResolveFile = Utilities.FileResolve(s_FileName, o_AppInfo)
        o_AppInfo = Nothing
    End Function

    Public Shadows Function UnResolveFile(ByRef s_FileName As String, _
            Optional ByVal s_AppName As String = "") As Boolean ' Take a filepath and unexpand it to a relative path (token-based path) if necessary and return success/failure
        Dim o_AppInfo As AppInfo = Nothing
        UnResolveFile = False
        o_AppInfo = Commons.o__CommonAppInfos.BaseAppInfo
        If s_AppName.Length > 0 Then ' External App name specified
            If Commons.o__CommonAppInfos.HasItemByCaption(s_AppName) Then
                o_AppInfo = Commons.o__CommonAppInfos.ItemByCaption(s_AppName)
            End If
        End If
        ' No token step here; FileUnresolve alone turns the path back into a token-based one,
        ' using the chosen AppInfo.
        If o_AppInfo IsNot Nothing Then UnResolveFile = Utilities.FileUnresolve(s_FileName, o_AppInfo)
        o_AppInfo = Nothing
    End Function

    ''' <summary>
    ''' Shows the app chooser and writes the picked app name to s_AppName. It returns False, leaving
    ''' s_AppName unchanged, when there are too few apps or the dialog is not confirmed; with no
    ''' AppInfo collection at all it returns True without showing anything.
    ''' </summary>
    Public Shadows Function ChooseApp(ByRef s_AppName As String, _
        Optional ByVal b_IncludeBaseApp As Boolean = False, _
        Optional ByVal b_IsReadWrite As TriState = TriState.UseDefault, _
        Optional ByVal b_SuppressIndenting As Boolean = False, _
        Optional ByVal s_Prompt As String = "", _
        Optional ByVal s_Caption As String = "") As Boolean

        Dim b_ShowSpecifiedRW As TriState = TriState.UseDefault
        Dim b_ShowSpecifiedRW_Value As TriState = TriState.True
        Dim b_ShowExistingGroups As TriState = TriState.UseDefault
        ChooseApp = True

        If Commons.o__CommonAppInfos IsNot Nothing Then
            Dim i_ItemCount As Integer = Commons.o__CommonAppInfos.Items.Count
            If b_IncludeBaseApp Then
                ' Minimum counts: with the base app included one item is enough; without it the
                ' base app's own entry does not count, so a collection holding only the base app
                ' info returns False.
                If i_ItemCount < 1 Then ChooseApp = False
            Else
                If Commons.o__CommonAppInfos.HasBaseAppInfo Then
                    If i_ItemCount < 2 Then ChooseApp = False
                Else
                    If i_ItemCount < 1 Then ChooseApp = False
                End If
                b_ShowSpecifiedRW_Value = TriState.True
            End If
            If ChooseApp Then
                Dim i_OldIndentOffset As Integer = Commons.o__CommonAppInfos.IndentOffset
                ' The offset is changed for the dialog only and restored once the form closes, so
                ' the shared collection keeps its own offset after this call.
                If b_SuppressIndenting Then Commons.o__CommonAppInfos.IndentOffset = -100
                Using o_Form As New AppChooserForm(Commons.o__CommonAppInfos,
                        b_IncludeBaseApp, b_IsReadWrite,
                        b_ShowSpecifiedRW,
                        b_ShowSpecifiedRW_Value, b_ShowExistingGroups,
                        s_Caption, s_Prompt)
                    ' Any result other than OK, Cancel included, returns False and leaves
                    ' s_AppName untouched.
                    Select Case Utilities.FormShowDialog(o_Form)
                        Case DialogResult.OK
                            s_AppName = o_Form.AppName
                        Case Else
                            ChooseApp = False
                    End Select
                End Using
                If b_SuppressIndenting Then Commons.o__CommonAppInfos.IndentOffset = i_OldIndentOffset
            End If
        End If
    End Function

    Public Shadows Sub ShowInfoForm(ByVal i_InfoFormType As Integer, ByVal s_Caption As String, _
            ByVal b_CopyButton As Boolean, _
            ByVal s_InfoText As String, _
            Optional ByVal s_InfoRTF As String = "", _
            Optional ByVal b_ResolveTokens As Boolean = False)
        Dim e_InfoFormType As InfoForm.EnumInfoFormType = InfoForm.EnumInfoFormType.ift_Info
        ' Only 1 selects the error layout; every other integer, including 0, shows an info form.
        Select Case i_InfoFormType
            Case 1 : e_InfoFormType = InfoForm.EnumInfoFormType.ift_Error
        End Select
        ' Tokens of the base app are resolved in the plain text, as ViewFile does for a text file.
        If b_ResolveTokens Then Commons.o__BaseApp.TextTokens.StringResolve(s_InfoText, False, False)
        Using o_Form As New InfoForm(e_InfoFormType, s_Caption, b_CopyButton, False, False)
            ' Plain text wins over RTF: the RTF is used only when the text is empty, and with both
            ' empty neither is set on the form.
            If s_InfoText.Length > 0 Then
                o_Form.InfoText = s_InfoText
            ElseIf s_InfoRTF.Length > 0 Then
                o_Form.InfoRTF = s_InfoRTF
            End If
            Utilities.FormShowDialog(o_Form)
        End Using
    End Sub

    Public Shadows Function RaiseManualEvent(ByVal s_AppName As String, _
            Optional ByVal s_Action As String = "") As Boolean
        Dim o_App As App = Nothing
        RaiseManualEvent = False
        ' The app must be known by caption and already hold an App object, and the event is raised
        ' only if the app accepts the action; a failure at any step returns False.
        If Commons.o__CommonAppInfos.HasItemByCaption(s_AppName) Then
            If Commons.o__CommonAppInfos.ItemByCaption(s_AppName).HasApp Then
                o_App = Commons.o__CommonAppInfos.ItemByCaption(s_AppName).App
                If o_App.AppEvents.SetManualEventAction(s_Action) Then
                    RaiseManualEvent = o_App.EventHandle(Commons.EnumEventType.evt_Manual, Nothing, Nothing, False, Commons.enumEventHandling.evh_Now, "")
                End If
            End If
        End If
        o_App = Nothing
    End Function

    Public Shadows Sub IgnoreNextEvent(ByVal i_EventType As ULong)
        If Commons.o__CommonEventInfos Is Nothing Then Exit Sub
        ' With no event-info collection nothing happens; otherwise a value matching none of the
        ' cases below is ignored.
        Dim e_EventType As Commons.EnumEventType = CType(i_EventType, Commons.EnumEventType)

        Select Case e_EventType
            ' evt_None clears all ignored types, while each listed document, link and timer event
            ' is added to the ignored set.
            Case Commons.EnumEventType.evt_None
                Commons.o__CommonEventInfos.ResetIgnoredTypes()
            Case Commons.EnumEventType.evt_BeforeAttachment _
                , Commons.EnumEventType.evt_BeforeHyperlink _
                , Commons.EnumEventType.evt_BeforeURL _
                , Commons.EnumEventType.evt_DocumentActivate _
                , Commons.EnumEventType.evt_DocumentAfterSave _
                , Commons.EnumEventType.evt_DocumentFirstSave _
                , Commons.EnumEventType.evt_DocumentInsert _
                , Commons.EnumEventType.evt_DocumentNew _
                , Commons.EnumEventType.evt_DocumentOpen _
                , Commons.EnumEventType.evt_DocumentOpenVisible _
                , Commons.EnumEventType.evt_InstallerMapOpen _
                , Commons.EnumEventType.evt_30Seconds _
                , Commons.EnumEventType.evt_1Minute _
                , Commons.EnumEventType.evt_2Minutes _
                , Commons.EnumEventType.evt_5Minutes _
                , Commons.EnumEventType.evt_10Minutes
                Commons.o__CommonEventInfos.AddIgnoredType(e_EventType)
        End Select
    End Sub

End Class
