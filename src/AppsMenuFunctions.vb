' Reads, applies and resets the "AppsMenu_" text tokens that shape the apps menu, driven by one
' gateway app. AppsMenuTokensManage looks in the gateway app's folder for an enable file (when the
' app is not disabled) or else a disable file, preferring a macro over a config file, and hands it
' to GatewayFileExecute. A macro is run as is, while a config file is parsed line by line into
' key=value token assignments. If no gateway app exists or nothing succeeds, AppsMenuTokensReset
' returns the persisted prefixed tokens to their defaults. Other helpers read a prefixed value
' from the machine registry or as a Boolean token.
Imports Microsoft.Win32

Module AppsMenuFunctions
    Friend Const T_AppsMenuPrefix As String = "AppsMenu_"
    Friend Const T_AppsMenu_EnableMacro As String = T_AppsMenuPrefix & "Enable.mmbas"
    Friend Const T_AppsMenu_DisableMacro As String = T_AppsMenuPrefix & "Disable.mmbas"
    Friend Const T_AppsMenu_EnableConfig As String = T_AppsMenuPrefix & "Enable.txt"
    Friend Const T_AppsMenu_DisableConfig As String = T_AppsMenuPrefix & "Disable.txt"
    Friend Const T_AppsMenu_HasMacros As String = T_AppsMenuPrefix & "HasMacros"
    Friend Const T_AppsMenu_CanGateway As String = T_AppsMenuPrefix & "CanGateway"
    Friend Const T_AppsMenu_ActiveGateway As String = T_AppsMenuPrefix & "ActiveGateway"
    Friend Const T_AppsMenu_AppsFolder As String = T_AppsMenuPrefix & "AppsFolder"
    Friend Const T_AppsMenu_CanAddRemove As String = T_AppsMenuPrefix & "CanAddRemove"
    Friend Const T_AppsMenu_HasAddMenu As String = T_AppsMenuPrefix & "HasAddMenu"
    Friend Const T_AppsMenu_CanEditAddUnsigned As String = T_AppsMenuPrefix & "CanEditAddUnsigned"
    Friend Const T_AppsMenu_CanUpdate As String = T_AppsMenuPrefix & "CanUpdate"
    Friend Const T_AppsMenu_CanEditAppsFolder As String = T_AppsMenuPrefix & "CanEditAppsFolder"
    Friend Const T_AppsMenu_CanEnableDisable As String = T_AppsMenuPrefix & "CanEnableDisable"
    Friend Const T_AppsMenu_HelpFile As String = T_AppsMenuPrefix & "HelpFile"
    Friend Const T_AppsMenu_SupportFile As String = T_AppsMenuPrefix & "SupportFile"
    Friend Const T_AppsMenu_HasLicenceMenu As String = T_AppsMenuPrefix & "HasLicenceMenu"
    Friend Const T_AppsMenu_LicenceFile As String = T_AppsMenuPrefix & "LicenceFile"

    ''' <summary>
    ''' Reads a prefixed token's value from a fixed installer key under HKEY_LOCAL_MACHINE. It
    ''' returns True only when the name has the prefix, the key opens and the named value exists.
    ''' s_Value is left untouched whenever the result is False, so callers should preset it.
    ''' </summary>
    Friend Function GetAppsMenuTokenReg(s_TokenName As String, ByRef s_Value As String) As Boolean
        Dim o_RegKey As RegistryKey = Nothing
        Dim o_Value As Object = Nothing
        Dim b_Return As Boolean

        b_Return = False

        If TokenIsAppsMenuToken(s_TokenName) Then
            Try
                o_RegKey = Registry.LocalMachine.OpenSubKey("Software\Mindjet\MindManager\26\Installer")
                If Not o_RegKey Is Nothing Then
                    ' example: AppsMenu_Theme
                    o_Value = o_RegKey.GetValue(s_TokenName, Nothing)
                    If Not o_Value Is Nothing Then
                        ' Registry values of any type are turned into text here, for example a
                        ' DWORD 1 becomes "1".
                        s_Value = o_Value.ToString
                        b_Return = True
                    End If

                    ' close regkey
                    o_RegKey.Close()
                End If
            Catch ex As Exception
                Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
                b_Return = False
            Finally
                o_RegKey = Nothing
                o_Value = Nothing
            End Try
        End If

        Return b_Return
    End Function

    ''' <summary>
    ''' Returns b_Default when the token does not exist. Otherwise the resolved text is trimmed and
    ''' converted with StringValueToBool.
    ''' </summary>
    Friend Function GetAppsMenuTokenBool(s_TokenName As String, b_Default As Boolean) As Boolean
        Dim b_Return As Boolean = b_Default

        If Commons.o__BaseApp.TextTokens.HasToken(s_TokenName) Then
            b_Return = Utilities.StringValueToBool(Commons.o__BaseApp.TextTokens.TokenResolveThis(s_TokenName, False).Trim)
        End If

        Return b_Return
    End Function

    Friend Function TokenIsAppsMenuToken(s_TokenName As String) As Boolean
        ' The prefix test ignores case, so "appsmenu_HelpFile" counts as an apps menu token.
        Return s_TokenName.StartsWith(T_AppsMenuPrefix, StringComparison.InvariantCultureIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns True if a gateway file was applied or, failing that, if the reset changed at least
    ''' one token.
    ''' </summary>
    Friend Function AppsMenuTokensManage() As Boolean
        Dim o_GatewayApp As AppInfo = Nothing
        Dim b_Return As Boolean = False
        Dim s_GatewayFile As String = String.Empty

        o_GatewayApp = Commons.o__CommonAppInfos.GatewayApp

        If Not o_GatewayApp Is Nothing Then
            If Not o_GatewayApp.IsDisabled(False) Then
                ' Within each group the macro is tried before the config file, and only the first
                ' one found is executed.
                If GetGatewayFile(o_GatewayApp.Folder, T_AppsMenu_EnableMacro, s_GatewayFile) Then
                    b_Return = GatewayFileExecute(s_GatewayFile, o_GatewayApp.App)
                ElseIf GetGatewayFile(o_GatewayApp.Folder, T_AppsMenu_EnableConfig, s_GatewayFile) Then
                    b_Return = GatewayFileExecute(s_GatewayFile, o_GatewayApp.App)
                End If
            End If

            ' The disable files are also tried when the app is enabled but its enable file is
            ' missing or failed to execute.
            If Not b_Return Then
                If GetGatewayFile(o_GatewayApp.Folder, T_AppsMenu_DisableMacro, s_GatewayFile) Then
                    b_Return = GatewayFileExecute(s_GatewayFile, o_GatewayApp.App)
                ElseIf GetGatewayFile(o_GatewayApp.Folder, T_AppsMenu_DisableConfig, s_GatewayFile) Then
                    b_Return = GatewayFileExecute(s_GatewayFile, o_GatewayApp.App)
                End If
            End If

            o_GatewayApp = Nothing
        End If

        ' Falling back to a reset clears the token values applied by a gateway that is no longer
        ' present or no longer works.
        If Not b_Return Then
            ' Reset Gateway if the last one is lost...
            b_Return = AppsMenuTokensReset()
        End If

        Return b_Return
    End Function

    ''' <summary>
    ''' Only tokens with the prefix whose non-volatile value differs from their default are reset.
    ''' The result is True when at least one token changed, so it is False when the tokens already
    ''' hold their defaults.
    ''' </summary>
    Friend Function AppsMenuTokensReset() As Boolean
        Dim o_TextTokens As New List(Of TextToken)
        Dim i_Counter As Integer = 0
        Dim b_Return As Boolean = False

        ' The work happens on a separate list of tokens filled here, so resetting tokens does not
        ' change the list being looped over.
        Commons.o__BaseApp.TextTokens.GetTokenList(o_TextTokens, False)
        For Each o_TextToken As TextToken In o_TextTokens
            If TokenIsAppsMenuToken(o_TextToken.Name) _
               AndAlso o_TextToken(Commons.enumTokenDataSource.tds_NonVolatile) <> o_TextToken(Commons.enumTokenDataSource.tds_Default) Then
                o_TextToken.Reset()
                i_Counter += 1
                b_Return = True
            End If
        Next
        o_TextTokens.Clear()
        o_TextTokens = Nothing

        Return b_Return
    End Function

    ''' <summary>
    ''' The app folder is searched with the target name used as the file pattern, and the first
    ''' match is returned in s_Filepath. The CanGateway token counts as True when it is absent, so
    ''' only an explicit false value blocks every gateway file.
    ''' </summary>
    Friend Function GetGatewayFile(s_AppFolder As String, s_TargetFile As String, ByRef s_Filepath As String) As Boolean
        Dim b_Return As Boolean = False
        Dim s_Filepaths() As String

        If GetAppsMenuTokenBool(T_AppsMenu_CanGateway, True) AndAlso IO.Directory.Exists(s_AppFolder) Then
            s_Filepaths = IO.Directory.GetFiles(s_AppFolder, s_TargetFile)
            If s_Filepaths.Length > 0 Then
                s_Filepath = s_Filepaths(0)
                b_Return = True
            End If
        End If

        Return b_Return
    End Function

    ''' <summary>
    ''' The gateway app's name is the name of the folder that holds the file. A ".mmbas" file is run
    ''' as a macro with no arguments. A ".txt" file is applied only when no gateway is active yet or
    ''' the active one has this folder's name, ignoring case, and applying it makes that folder the
    ''' active gateway.
    ''' </summary>
    Friend Function GatewayFileExecute(s_GatewayFile As String, o_App As App) As Boolean
        Dim s_GatewayApp As String = String.Empty
        Dim s_MacroFullpath As String = String.Empty
        Dim s_Args As String()
        Dim b_Return As Boolean = False

        s_Args = {} ' no macro args needed

        If IO.File.Exists(s_GatewayFile) Then
            s_GatewayApp = IO.Directory.GetParent(s_GatewayFile).Name

            If IO.Path.GetExtension(s_GatewayFile).ToLower = ".mmbas".ToLower Then
                ' Is macro
                If BasicActions.BasicActionRunMacro(Commons.o__BaseApp, s_GatewayFile, s_MacroFullpath, s_Args) Then
                    b_Return = True
                End If

            ElseIf IO.Path.GetExtension(s_GatewayFile).ToLower = ".txt".ToLower _
                   AndAlso (Commons.o__BaseApp.TextTokens.TokenResolveThis(T_AppsMenu_ActiveGateway, False).Length = 0 _
                            Or Commons.o__BaseApp.TextTokens.TokenResolveThis(T_AppsMenu_ActiveGateway, False).ToLower = s_GatewayApp.ToLower) Then

                Try
                    Dim s_ConfigFile() As String = IO.File.ReadAllLines(s_GatewayFile)

                    ' current gateway token is set 
                    Commons.o__BaseApp.TextTokens.SetToken(T_AppsMenu_ActiveGateway, s_GatewayApp)

                    ' command=value
                    For Each s_Command As String In s_ConfigFile
                        ' Each line is scanned one character at a time. Characters before the
                        ' first "=" form the key, and everything after it, including any further
                        ' "=", forms the value.
                        Dim i_countchar As Integer = 0
                        Dim i_operator As Integer = 0
                        Dim s_key As String = String.Empty
                        Dim s_value As String = String.Empty
                        Dim b_command As Boolean = False
                        Dim s_char As String

                        For i_countchar = 0 To s_Command.Length - 1
                            s_char = s_Command.Substring(i_countchar, 1)
                            Select Case i_operator
                                Case 0
                                    If s_char = "=" Then
                                        s_key = s_key.Trim
                                        If s_key.Length > 0 Then
                                            i_operator += 1
                                        Else
                                            ' A line that begins with "=" (or only blanks and then
                                            ' "=") ends with an empty key and is skipped.
                                            Exit For
                                        End If
                                    Else
                                        s_key &= s_char
                                    End If
                                Case 1
                                    s_value &= s_char
                            End Select
                        Next

                        s_key = s_key.Trim
                        ' Keys that are not existing tokens are ignored. A line with no "=" yields
                        ' an empty value, so a line naming an existing token resets that token.
                        If s_key.Length > 0 AndAlso Commons.o__BaseApp.TextTokens.HasToken(s_key) Then
                            ' A quoted value keeps its inner spacing and turns doubled quotes into
                            ' single ones, for example "a""b" becomes a"b. An empty pair of quotes
                            ' still counts as a command and sets an empty value.
                            If s_value.Trim.StartsWith(Chr(34)) And s_value.Trim.EndsWith(Chr(34)) Then
                                s_value = s_value.Trim
                                s_value = s_value.Substring(1, s_value.Length - 1)
                                s_value = s_value.Substring(0, s_value.Length - 1)
                                s_value = s_value.Replace(Chr(34) & Chr(34), Chr(34))
                                b_command = True
                            Else
                                ' An unquoted value is trimmed, and "false" or "true" in any case
                                ' become "0" or "1". An empty unquoted value resets the token.
                                s_value = s_value.Trim
                                If s_value.ToLower = False.ToString.ToLower Then
                                    s_value = 0.ToString
                                ElseIf s_value.ToLower = True.ToString.ToLower Then
                                    s_value = 1.ToString
                                End If
                                b_command = Not String.IsNullOrEmpty(s_value)
                            End If

                            ' The three file tokens get their value passed to FileResolve together
                            ' with the owning app before the token is stored.
                            If s_key = T_AppsMenu_HelpFile _
                               OrElse s_key = T_AppsMenu_SupportFile _
                               OrElse s_key = T_AppsMenu_LicenceFile Then
                                Utilities.FileResolve(s_value, o_App)
                            End If

                            If b_command Then
                                ' The token is written only when its resolved value actually
                                ' differs.
                                If Not (Commons.o__BaseApp.TextTokens.TokenResolveThis(s_key, False) = s_value) Then
                                    Commons.o__BaseApp.TextTokens.SetToken(s_key, s_value)
                                End If
                            Else
                                Commons.o__BaseApp.TextTokens.TokenReset(s_key)
                            End If
                        End If
                    Next
                    b_Return = True

                Catch ex As Exception
                    Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
                    b_Return = False
                End Try
            End If
        End If

        Return b_Return
    End Function

    ''' <summary>
    ''' The key matches only when it equals the lower-cased HasLicenceMenu name exactly. The value
    ''' becomes "0", or "1" when the licence list exists and holds the licence "M126", and only that
    ''' second case returns True.
    ''' </summary>
    Public Function AppsMenuTokenIntercept(s_Key As String, ByRef s_Value As String) As Boolean
        ' This function can be used to avoid tokens apperar in Tokens MacroPro Dialog.
        ' The returned value is true if the token must be skipped.
        Dim b_Return As Boolean = False

        If s_Key = T_AppsMenu_HasLicenceMenu.ToLower Then
            s_Value = 0.ToString
            If Global.AppStudio.Commons.o__Licences IsNot Nothing _
               AndAlso Global.AppStudio.Commons.o__Licences.HasLicence("M126", True) Then
                s_Value = 1.ToString
                b_Return = True
            End If
        End If

        Return b_Return
    End Function
End Module
