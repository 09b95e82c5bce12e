' Shows a resizable dialog with a rich text box that either displays information or error text, or
' runs one long administrative action and reports into that box. A caller builds the form,
' optionally sets ExecutionMode, StringParam and ObjectParam, then shows it, and the Shown event
' calls Execute once. While a mode other than ifem_Ready is set, the OK, Cancel and Copy handlers
' do nothing and closing is refused. Execute resets the mode afterwards and ExecutionResult holds
' the outcome. Text reaches the box as plain text, appended lines, raw RTF or a token-resolved RTF
' file.
Imports Mindjet.MindManager.Interop


Friend Class InfoForm
    ''' <summary>
    ''' ifem_Ready means no action is pending, and HasExecutionMode tests against it.
    ''' </summary>
    Friend Enum enumInfoFormExecutionMode As Integer
        ifem_Ready = 0
        ifem_Test = 1
        ifem_Rebuild = 2
        ifem_Install = 3
        ifem_Uninstall = 4
        ifem_FactoryReset = 5
    End Enum

    ''' <summary>
    ''' ift_Default is only the starting value of the field, which makes the constructor's first
    ''' InfoFormType assignment differ and run the styling code.
    ''' </summary>
    Friend Enum EnumInfoFormType As Integer
        ift_Info = 0
        ift_Error = 1
        ift_Default = 99
    End Enum

#Region "Variables"

    ''' <summary>
    ''' Records whether Cancel was requested, so btnCancel_Click can report Cancel rather than OK.
    ''' </summary>
    Private b__CancelButton As Boolean = False
    Private e__InfoFormType As EnumInfoFormType = EnumInfoFormType.ift_Default
    Private e__ExecutionMode As enumInfoFormExecutionMode = enumInfoFormExecutionMode.ifem_Ready
    Private o__ObjectParam As Object = Nothing
    Private s__StringParam As String = String.Empty
    ''' <summary>
    ''' Set to False at the start of each Execute run, so a skipped or unmet action reads as
    ''' failure.
    ''' </summary>
    Private b__ExecutionResult As Boolean = False

#End Region

    Friend Sub New(e_InfoFormType As EnumInfoFormType, Optional s_Caption As String = "", Optional b_CopyButton As Boolean = True, Optional b_CancelButton As Boolean = False, Optional b_SaveButton As Boolean = False)
        MyBase.New()
        InitializeComponent()

        ' An empty caption falls back to the resource title.
        If s_Caption.Length = 0 Then s_Caption = My.Resources.AppStudio.T_Apps
        Me.Text = s_Caption
        Me.InfoFormType = e_InfoFormType

        btnCopy.Visible = b_CopyButton
        btnCopy.Text = My.Resources.AppStudio.T_InfoForm_Copy
        btnSave.Visible = b_SaveButton
        btnSave.Text = My.Resources.AppStudio.T_InfoForm_Save
        btnOK.Text = My.Resources.AppStudio.T_Common_OK

        Me.b__CancelButton = b_CancelButton
        btnCancel.Text = My.Resources.AppStudio.T_Common_Cancel
        ' Without a Cancel button, OK moves into Cancel's place, so the right-hand slot is not
        ' left empty.
        If Not Me.b__CancelButton Then
            btnCancel.Visible = False
            btnOK.Left = btnCancel.Left
        End If
    End Sub

    Private Sub InfoForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'remember location and size
        If Not My.Settings.InfoFormLocation.IsEmpty Then Me.Location = My.Settings.InfoFormLocation
        If Not My.Settings.InfoFormSize.IsEmpty Then Me.Size = My.Settings.InfoFormSize
    End Sub

    ''' <summary>
    ''' Once the type is ift_Error it never changes again; any value other than ift_Error is stored
    ''' as ift_Info. For example, passing ift_Default styles the box white on black with URL
    ''' detection and stores ift_Info.
    ''' </summary>
    Friend Property InfoFormType As EnumInfoFormType
        Get
            InfoFormType = Me.e__InfoFormType
        End Get
        Set(value As EnumInfoFormType)
            If Not Me.e__InfoFormType = value Then
                If Not Me.e__InfoFormType = EnumInfoFormType.ift_Error Then
                    'init rtf infoform control
                    Select Case value
                        Case EnumInfoFormType.ift_Error
                            Me.rtfInfo.BackColor = Color.RoyalBlue
                            Me.rtfInfo.ForeColor = Color.White
                            Me.rtfInfo.DetectUrls = False
                            Me.rtfInfo.Refresh()
                        Case Else
                            value = EnumInfoFormType.ift_Info
                            Me.rtfInfo.BackColor = Color.White
                            Me.rtfInfo.ForeColor = Color.Black
                            Me.rtfInfo.DetectUrls = True
                            Me.rtfInfo.Refresh()
                    End Select
                    Me.e__InfoFormType = value
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Running from Shown lets the form paint before the action starts. The action runs on the UI
    ''' thread, so the form does not react to input until it finishes.
    ''' </summary>
    Private Sub InfoForm_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Execute()
    End Sub

#Region "Execution"

    Friend Property ExecutionMode As enumInfoFormExecutionMode
        Get
            ExecutionMode = Me.e__ExecutionMode
        End Get
        Set(value As enumInfoFormExecutionMode)
            Me.e__ExecutionMode = value
        End Set
    End Property

    Public ReadOnly Property HasExecutionMode() As Boolean
        Get
            ' True while an action is pending or running, and it gates closing and the OK, Cancel
            ' and Copy buttons.
            HasExecutionMode = Not Me.ExecutionMode = enumInfoFormExecutionMode.ifem_Ready
        End Get
    End Property

    Friend Property ObjectParam As Object
        Get
            ObjectParam = Me.o__ObjectParam
        End Get
        Set(value As Object)
            Me.o__ObjectParam = value
        End Set
    End Property

    Friend Property StringParam As String
        Get
            StringParam = Me.s__StringParam
        End Get
        Set(value As String)
            Me.s__StringParam = value
        End Set
    End Property

    Private Sub Execute()
        Dim i_Step As Integer

        ' In ifem_Ready nothing runs, but ObjectParam is still cleared below.
        If Not Me.ExecutionMode = enumInfoFormExecutionMode.ifem_Ready Then
            btnCancel.Enabled = False
            btnOK.Enabled = False
            btnCopy.Enabled = False
            rtfInfo.Clear()
            Me.b__ExecutionResult = False

            Me.UseWaitCursor = True
            Select Case Me.ExecutionMode
                Case enumInfoFormExecutionMode.ifem_Rebuild
                    Me.b__ExecutionResult = AdminActions.AdminActionRebuild
                Case enumInfoFormExecutionMode.ifem_Install
                    Me.b__ExecutionResult = False
                    ' Install needs both a Document object and a non-empty string, otherwise the
                    ' result stays False; the object is cast directly, so it must be a Document.
                    If Not Me.ObjectParam Is Nothing Then
                        If Not String.IsNullOrEmpty(Me.StringParam) Then
                            Me.b__ExecutionResult = InstallerModule.DocumentInstall(DirectCast(Me.ObjectParam, Document), Me.StringParam)
                        End If
                    End If
                Case enumInfoFormExecutionMode.ifem_Uninstall
                    Me.b__ExecutionResult = False
                    If Not String.IsNullOrEmpty(Me.StringParam) Then Me.b__ExecutionResult = BasicActions.BasicActionUninstall(Me.StringParam)
                Case enumInfoFormExecutionMode.ifem_FactoryReset
                    Me.b__ExecutionResult = AdminActions.AdminActionFactoryReset
                Case enumInfoFormExecutionMode.ifem_Test
                    ' Test mode waits 0.8 s per step for ten steps, about 8 s, then switches the
                    ' box to error styling.
                    For i_Step = 1 To 10
                        System.Threading.Thread.Sleep(800)
                        InfoTextAppendLine("Step " & i_Step.ToString)
                    Next
                    Me.InfoFormType = EnumInfoFormType.ift_Error
                    Me.b__ExecutionResult = True
            End Select

            Me.UseWaitCursor = False
            Me.UseWaitCursor = False
            btnCopy.Enabled = True
            btnOK.Enabled = True
            btnCancel.Enabled = True
            ' Going back to ifem_Ready is what allows the form to close again.
            Me.ExecutionMode = enumInfoFormExecutionMode.ifem_Ready
        End If
        ' Dropping the object reference after each run means a second run needs ObjectParam set
        ' again.
        Me.ObjectParam = Nothing
    End Sub

    Friend ReadOnly Property ExecutionResult As Boolean
        Get
            ExecutionResult = Me.b__ExecutionResult
        End Get
    End Property

#End Region

#Region "Text"

    Friend Property InfoText() As String
        Get
            InfoText = rtfInfo.Text
        End Get
        Set(value As String)
            ' Selecting OK keeps the keyboard focus on the button after the text changes.
            rtfInfo.Text = value
            btnOK.Select()
        End Set
    End Property

    Friend Sub InfoTextAppendText(s_Text As String)
        ' Empty text is skipped entirely, so focus and repaint are left as they were.
        If s_Text.Length > 0 Then
            rtfInfo.AppendText(s_Text)
            rtfInfo.Refresh()
            btnOK.Select()
        End If
    End Sub

    Friend Sub InfoTextAppendLine(s_Text As String)
        ' A line break goes before the new text only when the box already has text, so the first
        ' line has no leading blank line.
        If rtfInfo.Text.Length > 0 Then
            s_Text = vbCrLf & s_Text
        End If
        rtfInfo.AppendText(s_Text)
        rtfInfo.Refresh()
        btnOK.Select()
    End Sub

    Public WriteOnly Property InfoRTF() As String
        Set(value As String)
            rtfInfo.Rtf = value
            btnOK.Select()
        End Set
    End Property

    ''' <summary>
    ''' Nothing happens when the file is missing or its extension is not .rtf, compared without
    ''' regard to case. Without an App, the base app resolves the tokens.
    ''' </summary>
    Public Sub LoadRTFFile(s_Filename As String, Optional o_App As App = Nothing)
        Dim s_RTF As String = String.Empty

        Try
            If System.IO.File.Exists(s_Filename) Then
                If System.IO.Path.GetExtension(s_Filename).ToUpper = ".rtf".ToUpper Then
                    If o_App Is Nothing Then o_App = Commons.o__BaseApp
                    'load file
                    s_RTF = System.IO.File.ReadAllText(s_Filename)
                    'resolve text
                    ResolveRTF(s_RTF, o_App)
                    'update infoform
                    Me.InfoRTF = s_RTF
                End If
            End If
        Catch ex As Exception
            ' On failure the box switches to error styling for good and shows the method name, the
            ' file name in parentheses, the message, a blank line and the RTF text as far as it
            ' was processed.
            Me.InfoFormType = EnumInfoFormType.ift_Error
            Me.InfoText = String.Format("{1}({2}){0}{3}{0}{0}{4}", vbCrLf _
                                        , Reflection.MethodBase.GetCurrentMethod.Name _
                                        , s_Filename _
                                        , ex.Message _
                                        , s_RTF)
        End Try
    End Sub

    ''' <summary>
    ''' Hides RTF group braces behind placeholders and turns escaped braces into bare ones, so the
    ''' resolver sees only the literal braces of the text. Afterwards every bare brace, including
    ''' any from resolved text, is escaped again and the groups are restored. For example, "{\b
    ''' \{x\}}" becomes "#RTFOB;\b {x}#RTFCB;" before resolving and "{\b \{x\}}" after.
    ''' </summary>
    Private Sub ResolveRTF(ByRef s_RTF As String, o_App As App)
        'remove braces
        s_RTF = s_RTF.Replace("\{", "#M126TSD;")
        s_RTF = s_RTF.Replace("\}", "#M126TED;")
        s_RTF = s_RTF.Replace("{", "#RTFOB;")
        s_RTF = s_RTF.Replace("}", "#RTFCB;")
        s_RTF = s_RTF.Replace("#M126TSD;", "{")
        s_RTF = s_RTF.Replace("#M126TED;", "}")
        'resolve text
        o_App.TextTokens.StringResolve(s_RTF, False, True)
        'restore braces
        s_RTF = s_RTF.Replace("{", "\{")
        s_RTF = s_RTF.Replace("}", "\}")
        s_RTF = s_RTF.Replace("#RTFOB;", "{")
        s_RTF = s_RTF.Replace("#RTFCB;", "}")
        ' A space after \line separates the control word from the text that follows. The next line
        ' turns the doubled space back into one where a space was already there.
        s_RTF = s_RTF.Replace("\line", "\line ")
        s_RTF = s_RTF.Replace("\line  ", "\line ")
    End Sub

#End Region

#Region "Buttons"

    Private Sub btnCopy_Click(sender As Object, e As EventArgs) Handles btnCopy.Click
        If Not Me.HasExecutionMode Then
            ' Copies only the plain text, without RTF formatting.
            Clipboard.SetText(InfoText)
        End If
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim s_Title As String = "Save About info"
        Dim s_Filter As String
        Dim s_Directory As String
        Dim s_Filename As String

        ' The filter offers .txt files first and all files second.
        s_Filter = $"{My.Resources.AppStudio.T_Common_TextFiles} (*{".txt"})|*{".txt"}|{My.Resources.AppStudio.T_Common_AllFiles} (*.*)|*.*"

        s_Directory = My.Settings.MRUAboutDirectory
        ' The last-used directory is used when it still exists, otherwise the resolved
        ' my.documents token.
        If Not IO.Directory.Exists(s_Directory) Then s_Directory = Commons.o__BaseApp.TextTokens.TokenResolveThis("my.documents", False)
        ' The default name is the app title, the form caption and the current time in yyyy-MM-dd
        ' HH-mm-ss format in parentheses, with a .txt extension.
        s_Filename = $"{My.Resources.AppStudio.T_Apps} {Me.Text} {"("}{Now.ToString("yyyy-MM-dd HH-mm-ss")}{")"}{".txt"}"
        s_Filename = IO.Path.Combine(s_Directory, s_Filename)

        If BasicActions.FileBrowseToSave(s_Title, s_Filename, s_Filter, True) Then
            System.IO.File.WriteAllText(s_Filename, Me.InfoText)
            ' Only a confirmed save updates the remembered directory.
            My.Settings.MRUAboutDirectory = IO.Path.GetDirectoryName(s_Filename)
            My.Settings.Save()
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        If Not Me.HasExecutionMode Then
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        If Not Me.HasExecutionMode Then
            ' If the form was built without a Cancel button, a click here still reports OK.
            If Me.b__CancelButton Then
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Else
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
            End If
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Cancelling the close while an action runs keeps the form open until Execute resets the mode.
    ''' Only a normal close saves the window position and size that Load restores.
    ''' </summary>
    Private Sub InfoForm_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If Not Me.HasExecutionMode Then
            'remember location and size
            My.Settings.InfoFormLocation = Me.Location
            My.Settings.InfoFormSize = Me.Size
            My.Settings.Save()
        Else
            e.Cancel = True
        End If
    End Sub

    Private Sub rtfInfo_LinkClicked(sender As Object, e As LinkClickedEventArgs) Handles rtfInfo.LinkClicked
        ' Links can only appear in info styling, because error styling turns URL detection off.
        BasicActions.DocumentOpen("", e.LinkText, "", False, "", "", "")
    End Sub

#End Region

End Class
