' Shows a dialog that lists apps from an AppInfos collection, filtered by caller-given tri-state
' conditions, and returns the chosen app's caption through AppName. The constructor filters and
' fills the list and preselects the most recently used app. The OK button stays enabled only while
' something is selected. Closing the form saves its position and size to the user settings, and
' Load puts them back. Confirming with OK or a double-click records the chosen app as the most
' recently used one.
Option Explicit On
Option Strict On

Friend Class AppChooserForm
    Friend Sub New(ByVal o_AppInfos As AppInfos, _
        ByVal b_IncludeBaseApp As Boolean, _
        ByVal b_IsReadWrite As TriState, _
        ByVal b_HasInstallerMap As TriState, _
        ByVal b_HasConfigFile As TriState, _
        ByVal b_HasConfigMap As TriState, _
        ByVal s_Caption As String, _
        ByVal s_Prompt As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If String.IsNullOrEmpty(s_Caption) Then
            ' An empty or Nothing caption falls back to the shared apps title resource.
            s_Caption = My.Resources.AppStudio.T_Apps
        End If
        Me.Text = s_Caption
        Me.btnOK.Text = My.Resources.AppStudio.T_Common_OK
        Me.btnCancel.Text = My.Resources.AppStudio.T_Common_Cancel
        If String.IsNullOrEmpty(s_Prompt) Then
            s_Prompt = String.Format(My.Resources.AppStudio.T_AppChooser_Prompt)
        End If
        Me.lblPrompt.Text = s_Prompt
        ' Each filter narrows b_HasItem in turn, and a TriState of UseDefault leaves that
        ' condition out. The installer-map Select covers all three TriState values, so it always
        ' gives b_HasItem a fresh value for each app. For example, with installer map UseDefault,
        ' config file True and the other two UseDefault, an app without a config file ends as True
        ' And False, so it is skipped.
        Me.listApps.Items.Clear()
        Dim b_HasItem As Boolean
        For Each o_Appinfo In o_AppInfos.Items
            ' Apps that report HasParentAppInfo always go through to the filters; other entries do
            ' so only when b_IncludeBaseApp is set.
            If (o_Appinfo.HasParentAppInfo) Or (b_IncludeBaseApp) Then
                Select Case b_HasInstallerMap
                    Case TriState.True
                        b_HasItem = o_Appinfo.HasInstallerMap
                    Case TriState.False
                        b_HasItem = Not o_Appinfo.HasInstallerMap
                    Case TriState.UseDefault
                        b_HasItem = True
                End Select
                Select Case b_HasConfigFile
                    Case TriState.True
                        b_HasItem = b_HasItem And o_Appinfo.HasConfigFile
                    Case TriState.False
                        b_HasItem = b_HasItem And Not o_Appinfo.HasConfigFile
                    Case TriState.UseDefault
                        ' Do nothing.
                End Select
                Select Case b_HasConfigMap
                    Case TriState.True
                        b_HasItem = b_HasItem And o_Appinfo.HasConfigMap
                    Case TriState.False
                        b_HasItem = b_HasItem And Not o_Appinfo.HasConfigMap
                    Case TriState.UseDefault
                        ' Do nothing.
                End Select
                Select Case b_IsReadWrite
                    Case TriState.True
                        ' b_IncludeBaseApp is passed on so the read/write test uses the same
                        ' base-app rule as the caller.
                        b_HasItem = b_HasItem And o_Appinfo.IsFolderReadWrite(b_IncludeBaseApp)
                    Case TriState.False
                        b_HasItem = b_HasItem And Not o_Appinfo.IsFolderReadWrite(b_IncludeBaseApp)
                    Case TriState.UseDefault
                        ' Do nothing.
                End Select
                If (b_HasItem) Then
                    With o_Appinfo
                        Dim i_Index As Integer = Me.listApps.Items.Add(o_Appinfo)
                        ' If several listed captions equal the saved MRU value, the last one added
                        ' stays selected. Setting SelectedIndex also raises SelectedIndexChanged,
                        ' which refreshes the buttons.
                        If .Caption = My.Settings.MRUApp Then
                            Me.listApps.SelectedIndex = i_Index
                        End If
                    End With
                End If
            End If
        Next
        ' Still needed after the loop, so OK starts disabled when no MRU match was selected.
        Me.UpdateButtons()
    End Sub
    Private Sub AppChooserForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Empty saved values mean nothing has been stored yet, so the designer's location and size
        ' are kept.
        If Not My.Settings.AppChooserLocation.IsEmpty Then
            Me.Location = My.Settings.AppChooserLocation
        End If
        If Not My.Settings.AppChooserSize.IsEmpty Then
            Me.Size = My.Settings.AppChooserSize
        End If
    End Sub

    Friend ReadOnly Property AppName() As String
        Get
            ' Gives Nothing when the list has no selection, and the caption of the selected
            ' AppInfo otherwise.
            AppName = Nothing
            If Me.listApps.SelectedIndex >= 0 Then
                AppName = CType(Me.listApps.SelectedItem, AppInfo).Caption
            End If
        End Get
    End Property
    ''' <summary>
    ''' An item with an empty caption counts as no selection as well.
    ''' </summary>
    Private Function HasSelection() As Boolean
        Return Not String.IsNullOrEmpty(AppName)
    End Function

    Private Sub UpdateButtons()
        Me.btnOK.Enabled = HasSelection()
    End Sub

    Private Sub listApps_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles listApps.SelectedIndexChanged
        UpdateButtons()
    End Sub
    Private Sub AppChooserForm_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        My.Settings.AppChooserLocation = Me.Location
        My.Settings.AppChooserSize = Me.Size
        My.Settings.Save()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Also runs on a list double-click. If nothing is selected, the form closes with Cancel, so
    ''' the OK result and the MRU update happen only for a real selection.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles listApps.DoubleClick, btnOK.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        If HasSelection() Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
            AppSetAsMRU(Me.AppName)
        End If
        Me.Close()
    End Sub

End Class
