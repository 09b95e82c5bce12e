''' <summary>
''' Options dialog for the apps menu: the constructor loads the apps folder, each app's disabled
''' flag and the stored settings into the controls, the user edits them in memory, and OK writes
''' back only what changed. Each option has a Read/Test/Save trio: Read fills the control from the
''' stored value, Test compares the two, and Save writes only when Test is true. The app list keeps
''' a pending flag in IsDisabled(True) beside the stored one in IsDisabled(False).
''' ExtendedReturnStatus and EnabledApps tell the caller whether to reload apps, which apps were
''' enabled, or whether to factory reset. Closing disposes the form's own AppInfos.
''' </summary>
Friend Class OptionsForm
    ''' <summary>
    ''' What the caller must do once the dialog has closed: nothing, reload the apps, or run a
    ''' factory reset.
    ''' </summary>
    Public Enum enumExtendedReturnStatus
        ers_None
        ers_ReloadApps
        ers_FactoryReset
    End Enum

    ''' <summary>
    ''' Gate for the ItemCheck and Enable all handlers, turned off while code itself changes check
    ''' states so those handlers do not run again; it starts False so the constructor's control
    ''' setup runs no handler logic.
    ''' </summary>
    Private b__EnableFormEvents As Boolean = False
    ''' <summary>
    ''' Fixed once in the constructor from the licence feature check; it enables, rather than hides,
    ''' the developer controls.
    ''' </summary>
    Private b__DeveloperMode As Boolean = False
    ''' <summary>
    ''' Starts False and is toggled by Alt+X; while False the extended controls are hidden and are
    ''' neither tested nor saved.
    ''' </summary>
    Private b__ExtendedMode As Boolean = False
    ''' <summary>
    ''' OK resets this to None before saving, and any Save that needs a reload raises it to
    ''' ReloadApps; Alt+F and Alt+L set it directly.
    ''' </summary>
    Private e__ExtendedReturnStatus As enumExtendedReturnStatus = enumExtendedReturnStatus.ers_None
    ''' <summary>
    ''' The form's own app list, read from the apps folder, so pending enable/disable edits stay
    ''' separate until OK; disposed when the form closes.
    ''' </summary>
    Private o__AppInfos As AppInfos = New AppInfos
    ''' <summary>The apps enabled again on OK.</summary>
    Friend ReadOnly EnabledApps As New List(Of String)

    ''' <summary>
    ''' ReadDisabledAppList already turns form events back on at its end, so the final
    ''' FormEventsEnable(True) only confirms that state once every control is filled.
    ''' </summary>
    Friend Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        Text = String.Format(My.Resources.AppStudio.T_OptionsForm_Caption, My.Resources.AppStudio.T_Apps)

        grpAppsFolder.Text = String.Format(My.Resources.AppStudio.T_OptionsFormAppsFolder)
        ReadMyAppsFolder()

        grpApps.Text = String.Format(My.Resources.AppStudio.T_OptionsForm_EnabledApps)
        chkEnableAll.Text = My.Resources.AppStudio.T_OptionsForm_EnableAll
        ' chkEnableAllRefresh, called from ReadDisabledAppList, sets Enabled again and forces it
        ' False when there is no user app.
        chkEnableAll.Enabled = AppsMenuFunctions.GetAppsMenuTokenBool("AppsMenu_CanEnableDisable", True)
        ReadDisabledAppList()
        chkAutoInstallApps.Text = My.Resources.AppStudio.T_OptionsForm_AutoInstall
        ReadAutoInstallApps()
        chkDisableUnloadableApps.Text = My.Resources.AppStudio.T_OptionsForm_AutoDisable
        ReadDisableUnloadableApps()
        chkInstallUnsignedApps.Text = My.Resources.AppStudio.T_OptionsForm_InstallUnsigned
        chkInstallUnsignedApps.Enabled = AppsMenuFunctions.GetAppsMenuTokenBool("AppsMenu_CanEditAddUnsigned", True)
        ReadInstallUnsignedApps()
        chkAppLoadEvents.Text = My.Resources.AppStudio.T_OptionsForm_LoadEvents
        chkAppLoadEvents.Checked = My.Settings.AppLoadEvents

        ' Developer mode is decided once here and does not change while the form is open.
        b__DeveloperMode = Commons.o__Licences.FeatureLevelCheck("M126", Licence.enumFeatureLevel.flv_PersonalDeveloper)
        RefreshDeveloperOptions()
        ' Extended mode is still False here, so this only sets captions and hides the extended
        ' controls.
        RefreshExtendedOptions()

        btnReset.Text = My.Resources.AppStudio.T_OptionsForm_Reset
        btnAbout.Text = My.Resources.AppStudio.T_OptionsForm_About
        BtnOK.Text = My.Resources.AppStudio.T_Common_OK
        BtnCancel.Text = My.Resources.AppStudio.T_Common_Cancel

        FormEventsEnable(True)
    End Sub

    ''' <summary>
    ''' Values are read even when developer mode is off, so the controls match the settings and
    ''' TestDeveloperOptions finds no change for a user who cannot edit them.
    ''' </summary>
    Private Sub RefreshDeveloperOptions()
        grpDeveloper.Text = My.Resources.AppStudio.T_OptionsForm_DeveloperOptions

        grpDeveloper.Enabled = b__DeveloperMode

        chkEditPropertiesOnInsert.Text = My.Resources.AppStudio.T_OptionsForm_EditProperties
        chkEditPropertiesOnInsert.Enabled = b__DeveloperMode

        updPreviousBuilds.Enabled = b__DeveloperMode
        lblPreviousBuilds.Text = My.Resources.AppStudio.T_OptionsForm_PrevBuilds
        lblPreviousBuilds.Enabled = b__DeveloperMode

        ReadDeveloperOptions()
    End Sub

    ''' <summary>
    ''' Values are read only when the group is shown; TestExtendedOptions checks the mode, so
    ''' controls that were never read cannot count as edits.
    ''' </summary>
    Private Sub RefreshExtendedOptions()
        grpExtended.Visible = b__ExtendedMode
        grpExtended.Text = My.Resources.AppStudio.T_OptionsForm_ExtendedOptions

        chkPeriodicEvents.Visible = b__ExtendedMode
        chkPeriodicEvents.Text = My.Resources.AppStudio.T_OptionsForm_PeriodicEvents

        updLoadRate.Visible = b__ExtendedMode
        lblLoadRate.Visible = b__ExtendedMode
        lblLoadRate.Text = My.Resources.AppStudio.T_OptionsForm_LoadRate

        updLoggingLevel.Visible = b__ExtendedMode
        lblLoggingLevel.Visible = b__ExtendedMode
        lblLoggingLevel.Text = My.Resources.AppStudio.T_OptionsForm_LoggingLevel

        updLoggingHistory.Visible = b__ExtendedMode
        lblLoggingHistory.Visible = b__ExtendedMode
        lblLoggingHistory.Text = My.Resources.AppStudio.T_OptionsForm_LoggingHistory

        If b__ExtendedMode Then
            ReadExtendedOptions()
        End If
    End Sub

    Private Sub FormEventsEnable(ByVal b_EnableFormEvents As Boolean)
        b__EnableFormEvents = b_EnableFormEvents
    End Sub

    Friend ReadOnly Property ExtendedReturnStatus As enumExtendedReturnStatus
        Get
            Return e__ExtendedReturnStatus
        End Get
    End Property

    ''' <summary>
    ''' The link text is the pending folder; SaveMyAppsFolder and IsModified compare it with the
    ''' stored folder.
    ''' </summary>
    Private Sub ReadMyAppsFolder()
        linkMyAppsFolder.Text = Commons.o__CommonAppInfos.AppsFolder
        btnBrowseAppsFolder.Enabled = AppsMenuFunctions.GetAppsMenuTokenBool("AppsMenu_CanEditAppsFolder", True)
    End Sub

    ''' <summary>
    ''' A folder change only takes effect here on OK, and it asks the caller to reload the apps.
    ''' </summary>
    Private Sub SaveMyAppsFolder()
        If linkMyAppsFolder.Text <> Commons.o__CommonAppInfos.AppsFolder Then
            Commons.o__CommonAppInfos.SetAppsFolder(linkMyAppsFolder.Text, False)
            e__ExtendedReturnStatus = enumExtendedReturnStatus.ers_ReloadApps
        End If
    End Sub

    ''' <summary>
    ''' Browse passes the newly chosen folder, so the list shows that folder's apps before OK; each
    ''' rebuild copies stored flags over pending ones, so earlier pending edits are lost.
    ''' </summary>
    Private Sub ReadDisabledAppList(Optional ByVal s_AppsFolder As String = "")
        o__AppInfos.Reload(s_AppsFolder, False)

        ' Events stay off while the list is rebuilt, so filling it runs none of the check
        ' handlers.
        FormEventsEnable(False)
        lstApps.Items.Clear()
        For Each o_AppInfo As AppInfo In o__AppInfos.Items
            With o_AppInfo
                If Not .IsBaseApp Then
                    ' Pending starts equal to stored, so an untouched app never counts as changed.
                    .IsDisabled(True) = .IsDisabled(False)
                    ' A checked item means the app is enabled, so the check state is the inverse
                    ' of the pending disabled flag.
                    lstApps.Items.Add(o_AppInfo, Utilities.BoolToCheckstate(Not .IsDisabled(True)))
                End If
            End With
        Next
        chkEnableAllRefresh()
        FormEventsEnable(True)
    End Sub

    ''' <summary>
    ''' True when any non-base app has a pending flag that differs from its stored one.
    ''' </summary>
    Private Function TestDisabledAppList() As Boolean
        For Each o_AppInfo As AppInfo In o__AppInfos.Items
            With o_AppInfo
                If Not .IsBaseApp Then
                    If .IsDisabled(True) <> .IsDisabled(False) Then Return True
                End If
            End With
        Next
        Return False
    End Function

    Private Sub SaveDisabledAppList()
        For Each o_AppInfo As AppInfo In o__AppInfos.Items
            With o_AppInfo
                If Not .IsBaseApp Then
                    If .IsDisabled(True) <> .IsDisabled(False) Then
                        ' A disabled app hears AppDisabled while it is still loaded; an enabled one
                        ' hears AppEnabled once the reload has loaded it (the caller raises it).
                        If Not .IsDisabled(True) Then
                            ' Captions are only collected here; the caller reads EnabledApps after
                            ' the reload.
                            EnabledApps.Add(.Caption)
                        ElseIf .App IsNot Nothing Then
                            .App.EventHandle(EnumEventType.evt_AppDisable, Nothing, Nothing, False, enumEventHandling.evh_Now)
                        End If
                        ' Committing pending into stored means TestDisabledAppList reports no
                        ' change afterwards.
                        .IsDisabled(False) = .IsDisabled(True)
                        e__ExtendedReturnStatus = enumExtendedReturnStatus.ers_ReloadApps
                    End If
                End If
            End With
        Next
    End Sub

    Private Sub ReadDisableUnloadableApps()
        chkDisableUnloadableApps.Checked = My.Settings.DisableUnloadableApps
    End Sub

    ''' <summary>
    ''' Only turning the option on asks for a reload; turning it off is just saved.
    ''' </summary>
    Private Sub SaveDisableUnloadableApps()
        If TestDisableUnloadableApps() Then
            My.Settings.DisableUnloadableApps = chkDisableUnloadableApps.Checked
            My.Settings.Save()
            If chkDisableUnloadableApps.Checked Then e__ExtendedReturnStatus = enumExtendedReturnStatus.ers_ReloadApps
        End If
    End Sub

    Private Function TestDisableUnloadableApps() As Boolean
        Return chkDisableUnloadableApps.Checked <> My.Settings.DisableUnloadableApps
    End Function

    ''' <summary>
    ''' The box is usable when either adding/removing or updating is allowed and an add menu exists:
    ''' CanAddRemove False, CanUpdate True, HasAddMenu True gives enabled; HasAddMenu False gives
    ''' disabled whatever the others are.
    ''' </summary>
    Private Sub ReadAutoInstallApps()
        chkAutoInstallApps.Checked = Utilities.SettingsAutoInstallApps()
        chkAutoInstallApps.Enabled =
            (AppsMenuFunctions.GetAppsMenuTokenBool("AppsMenu_CanAddRemove", True) Or
            AppsMenuFunctions.GetAppsMenuTokenBool("AppsMenu_CanUpdate", True)) And
            AppsMenuFunctions.GetAppsMenuTokenBool("AppsMenu_HasAddMenu", True)
    End Sub

    ''' <summary>
    ''' Read and Test use Utilities.SettingsAutoInstallApps, while Save writes
    ''' My.Settings.AutoInstallApps directly.
    ''' </summary>
    Private Sub SaveAutoInstallApps()
        If TestAutoInstallApps() Then
            My.Settings.AutoInstallApps = chkAutoInstallApps.Checked
            My.Settings.Save()
        End If
    End Sub

    Private Function TestAutoInstallApps() As Boolean
        Return chkAutoInstallApps.Checked <> Utilities.SettingsAutoInstallApps()
    End Function

    Private Sub ReadInstallUnsignedApps()
        chkInstallUnsignedApps.Checked = My.Settings.InstallUnsignedApps
        chkInstallUnsignedApps.Enabled = AppsMenuFunctions.GetAppsMenuTokenBool("AppsMenu_CanEditAddUnsigned", True)
    End Sub

    Private Sub SaveInstallUnsignedApps()
        If TestInstallUnsignedApps() Then
            My.Settings.InstallUnsignedApps = chkInstallUnsignedApps.Checked
            My.Settings.Save()
        End If
    End Sub

    Private Function TestInstallUnsignedApps() As Boolean
        Return chkInstallUnsignedApps.Checked <> My.Settings.InstallUnsignedApps
    End Function

    Private Sub ReadDeveloperOptions()
        chkEditPropertiesOnInsert.Checked = My.Settings.EditElementsOnInsert
        updPreviousBuilds.Value = My.Settings.PreviousBuilds
    End Sub

    ''' <summary>
    ''' Either the build count or the edit-on-insert box differing counts as a change.
    ''' </summary>
    Private Function TestDeveloperOptions() As Boolean
        Return updPreviousBuilds.Value <> My.Settings.PreviousBuilds Or
            chkEditPropertiesOnInsert.Checked <> My.Settings.EditElementsOnInsert
    End Function

    Private Sub SaveDeveloperOptions()
        If TestDeveloperOptions() Then
            My.Settings.EditElementsOnInsert = chkEditPropertiesOnInsert.Checked
            My.Settings.PreviousBuilds = CInt(updPreviousBuilds.Value)
            My.Settings.Save()
        End If
    End Sub

    Private Sub ReadExtendedOptions()
        chkPeriodicEvents.Checked = My.Settings.PeriodicEvents
        updLoadRate.Value = My.Settings.LoadRate
        updLoggingLevel.Value = My.Settings.LoggingLevel
        updLoggingHistory.Value = My.Settings.LoggingHistory
    End Sub

    ''' <summary>
    ''' Returns False whenever extended mode is off, so hidden controls are never saved or counted
    ''' by IsModified.
    ''' </summary>
    Private Function TestExtendedOptions() As Boolean
        Dim b_Modified As Boolean = False

        If b__ExtendedMode Then
            b_Modified =
                chkPeriodicEvents.Checked <> My.Settings.PeriodicEvents Or
                updLoadRate.Value <> My.Settings.LoadRate Or
                updLoggingLevel.Value <> My.Settings.LoggingLevel Or
                updLoggingHistory.Value <> My.Settings.LoggingHistory
        End If
        Return b_Modified
    End Function

    ''' <summary>
    ''' After saving, the new PeriodicEvents value is applied to the periodic timers when they
    ''' exist, and the session log is reset once the new logging values are stored.
    ''' </summary>
    Private Sub SaveExtendedOptions()
        If TestExtendedOptions() Then
            My.Settings.PeriodicEvents = chkPeriodicEvents.Checked
            My.Settings.LoadRate = CInt(updLoadRate.Value)
            My.Settings.LoggingLevel = CInt(updLoggingLevel.Value)
            My.Settings.LoggingHistory = CInt(updLoggingHistory.Value)
            My.Settings.Save()
            If Not Commons.o__PeriodicTimers Is Nothing Then Commons.o__PeriodicTimers.Enabled = My.Settings.PeriodicEvents
            Commons.o__SessionLog.Reset()
        End If
    End Sub

    ''' <summary>
    ''' Any state but Checked, Indeterminate included, means disable all. The gate is turned off so
    ''' SetItemChecked and chkEnableAllRefresh do not run this or ItemCheck again. Items that
    ''' CanSetDisabled refuses keep their state, so the box can end Indeterminate: with three apps,
    ''' one of them read-only and enabled, unchecking leaves two disabled and one enabled.
    ''' </summary>
    Private Sub chkEnableAll_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableAll.CheckedChanged
        Dim b_Disable As Boolean = Not chkEnableAll.Checked

        If b__EnableFormEvents Then
            b__EnableFormEvents = False

            For i As Integer = 0 To lstApps.Items.Count - 1
                If Not CType(lstApps.Items(i), AppInfo).IsBaseApp AndAlso CanSetDisabled(CType(lstApps.Items(i), AppInfo), b_Disable) Then
                    CType(lstApps.Items(i), AppInfo).IsDisabled(True) = b_Disable
                    lstApps.SetItemChecked(i, Not b_Disable)
                End If
            Next
            chkEnableAllRefresh()

            b__EnableFormEvents = True
        End If
    End Sub

    ''' <summary>
    ''' The refusals that a single item and Enable all share: a read-only item, and enabling an app
    ''' with no config file.
    ''' </summary>
    Private Shared Function CanSetDisabled(o_AppInfo As AppInfo, b_Disable As Boolean) As Boolean
        ' Read-only items always refuse; otherwise disabling is allowed, and enabling is allowed
        ' only when the app has a config file, so b_Disable False with no config file gives False.
        Return Not o_AppInfo.IsDisabledIsReadOnly(True) AndAlso (b_Disable OrElse o_AppInfo.HasConfigFile)
    End Function

    ''' <summary>
    ''' Builds the tri-state from the pending flags of non-base apps: both kinds present gives
    ''' Indeterminate, all enabled gives Checked, all disabled gives Unchecked. With no user apps
    ''' the box is unchecked and disabled. Setting CheckState raises CheckedChanged, so callers turn
    ''' form events off first.
    ''' </summary>
    Private Sub chkEnableAllRefresh()
        Dim b_HasDisabled As Boolean = False
        Dim b_HasEnabled As Boolean = False
        Dim b_HasUserApp As Boolean = False

        For i As Integer = 0 To lstApps.Items.Count - 1
            If Not CType(lstApps.Items(i), AppInfo).IsBaseApp Then
                b_HasUserApp = True
                If CType(lstApps.Items(i), AppInfo).IsDisabled(True) Then
                    b_HasDisabled = True
                Else
                    b_HasEnabled = True
                End If
            End If
        Next
        If b_HasUserApp Then
            chkEnableAll.Enabled = AppsMenuFunctions.GetAppsMenuTokenBool("AppsMenu_CanEnableDisable", True)
            If b_HasEnabled And b_HasDisabled Then
                chkEnableAll.CheckState = CheckState.Indeterminate
            ElseIf b_HasEnabled Then
                chkEnableAll.CheckState = CheckState.Checked
            Else
                chkEnableAll.CheckState = CheckState.Unchecked
            End If
        Else
            chkEnableAll.CheckState = CheckState.Unchecked
            chkEnableAll.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' ItemCheck fires before the item's check changes. Putting e.CurrentValue back into e.NewValue
    ''' cancels a refused click, and any NewValue other than Checked is treated as disabling. The
    ''' other items are then set from their pending flags with events off; the clicked item is
    ''' skipped because the control applies e.NewValue itself after this handler returns.
    ''' </summary>
    Private Sub lstApps_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles lstApps.ItemCheck
        Dim b_EnableAllRefresh As Boolean = False

        If b__EnableFormEvents Then
            If Not AppsMenuFunctions.GetAppsMenuTokenBool("AppsMenu_CanEnableDisable", True) OrElse
            Not CanSetDisabled(CType(lstApps.Items(e.Index), AppInfo), e.NewValue <> CheckState.Checked) Then
                e.NewValue = e.CurrentValue
            Else
                CType(lstApps.Items(e.Index), AppInfo).IsDisabled(True) = Not Utilities.CheckStateToBoolean(e.NewValue)
                b_EnableAllRefresh = True
            End If
            FormEventsEnable(False)
            For i As Integer = 0 To lstApps.Items.Count - 1
                If i <> e.Index Then
                    lstApps.SetItemChecked(i, Not CType(lstApps.Items(i), AppInfo).IsDisabled(True))
                End If
            Next
            If b_EnableAllRefresh Then
                chkEnableAllRefresh()
            End If
            FormEventsEnable(True)
        End If
    End Sub

    ''' <summary>
    ''' Shows the app's tip and then its version, each with its own fallback text when empty; an app
    ''' with no loaded instance shows the not-loaded text, and no selection clears the label.
    ''' </summary>
    Private Sub lstApps_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstApps.SelectedIndexChanged
        Dim s_Application As String = String.Empty
        Dim s_Version As String

        If lstApps.SelectedIndex >= 0 Then
            With CType(lstApps.Items(lstApps.SelectedIndex), AppInfo)
                If .HasApp Then
                    s_Application = .App.Tip.Trim
                    s_Version = .App.TextTokens.TokenResolveThis("this.app.version", False).Trim
                    If s_Application.Length > 0 Then
                        s_Application &= vbNewLine
                    Else
                        s_Application &= My.Resources.AppStudio.T_OptionsForm_NoTip & vbNewLine
                    End If
                    If s_Version.Length > 0 Then
                        s_Application &= s_Version
                    Else
                        s_Application &= My.Resources.AppStudio.T_OptionsForm_NoVersion
                    End If
                Else
                    s_Application = My.Resources.AppStudio.T_OptionsForm_NotLoaded
                End If
            End With
        End If
        lblAppTip.Text = s_Application
    End Sub

    ''' <summary>
    ''' Opens the folder only when it exists.
    ''' </summary>
    Private Sub linkMyAppsFolder_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles linkMyAppsFolder.LinkClicked
        If System.IO.Directory.Exists(linkMyAppsFolder.Text) Then
            Call BasicActions.FolderOpen(linkMyAppsFolder.Text)
        End If
    End Sub

    ''' <summary>
    ''' The dialog starts at the pending folder when it exists. A different choice updates the link,
    ''' the recently used directory and the list, and reloading the list drops any pending
    ''' enable/disable edits.
    ''' </summary>
    Private Sub btnBrowseAppsFolder_Click(sender As Object, e As EventArgs) Handles btnBrowseAppsFolder.Click
        Using fbd As New FolderBrowserDialog
            With fbd
                If System.IO.Directory.Exists(linkMyAppsFolder.Text) Then
                    .SelectedPath = linkMyAppsFolder.Text
                End If
                .ShowNewFolderButton = True
                If Utilities.FormShowDialog(fbd) = DialogResult.OK Then
                    If .SelectedPath <> linkMyAppsFolder.Text Then
                        linkMyAppsFolder.Text = .SelectedPath
                        Call Utilities.SetMRUDirectory(.SelectedPath)
                        Call ReadDisabledAppList(.SelectedPath)
                    End If
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Every check that OK can save is combined here. AppLoadEvents has no Test method, so it is
    ''' compared inline.
    ''' </summary>
    Private Function IsModified() As Boolean
        Dim b_Modified As Boolean

        b_Modified = False
        If TestDisabledAppList() Then b_Modified = True
        If TestDisableUnloadableApps() Then b_Modified = True
        If Commons.o__CommonAppInfos.AppsFolder <> Me.linkMyAppsFolder.Text Then b_Modified = True
        If chkEditPropertiesOnInsert.Checked <> My.Settings.EditElementsOnInsert Then b_Modified = True
        If chkAppLoadEvents.Checked <> My.Settings.AppLoadEvents Then b_Modified = True
        If TestAutoInstallApps() Then b_Modified = True
        If TestInstallUnsignedApps() Then b_Modified = True
        If TestDeveloperOptions() Then b_Modified = True
        If TestExtendedOptions() Then b_Modified = True
        Return b_Modified
    End Function

    ''' <summary>
    ''' Setting the field to Nothing makes a second call do nothing.
    ''' </summary>
    Private Sub DisposePointers()
        If o__AppInfos IsNot Nothing Then
            o__AppInfos.Dispose()
            o__AppInfos = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Resets controls to defaults (previous builds 3, logging level 0, logging history 3), which
    ''' OK saves and Cancel discards. Developer and extended values change only when their group is
    ''' active. The window sizes and locations are cleared in My.Settings at once, are not seen by
    ''' IsModified, and are written by the next My.Settings.Save.
    ''' </summary>
    Private Sub btnReset_Click(sender As Object, e As EventArgs) Handles btnReset.Click
        chkAppLoadEvents.Checked = True
        chkDisableUnloadableApps.Checked = True
        chkAutoInstallApps.Checked = True
        chkInstallUnsignedApps.Checked = False

        If b__DeveloperMode Then
            chkEditPropertiesOnInsert.Checked = True
            updPreviousBuilds.Value = 3
        End If

        If b__ExtendedMode Then
            chkPeriodicEvents.Checked = True
            updLoadRate.Value = N_DefaultLoadRate
            updLoggingLevel.Value = 0
            updLoggingHistory.Value = 3
        End If

        My.Settings.ElementEditorSize = Nothing
        My.Settings.ElementEditorLocation = Nothing

        My.Settings.InfoFormSize = Nothing
        My.Settings.InfoFormLocation = Nothing

        My.Settings.AppChooserSize = Nothing
        My.Settings.AppChooserLocation = Nothing
    End Sub

    Private Sub btnAbout_Click(sender As Object, e As EventArgs) Handles btnAbout.Click
        Call BasicActions.BasicActionAbout(My.Resources.AppStudio.T_OptionsForm_About)
    End Sub

    ''' <summary>
    ''' Every Save runs after the status is reset to None, so any of them can raise it to
    ''' ReloadApps. AppLoadEvents is written every time, without a comparison. With DialogResult OK
    ''' the closing handler asks no discard question.
    ''' </summary>
    Private Sub BtnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnOK.Click
        e__ExtendedReturnStatus = enumExtendedReturnStatus.ers_None
        Call SaveMyAppsFolder()
        Call SaveDisabledAppList()
        Call SaveDisableUnloadableApps()
        Call SaveAutoInstallApps()
        Call SaveInstallUnsignedApps()
        Call SaveDeveloperOptions()
        If b__ExtendedMode Then Call SaveExtendedOptions()

        My.Settings.AppLoadEvents = chkAppLoadEvents.Checked
        My.Settings.Save()
        ' Set last: under Mono it closes the form at once, and closing disposes the app list.
        DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnCancel.Click
        ' The button's own DialogResult (Cancel, as the form's CancelButton) closes the form; under
        ' Mono setting it here again would close, and ask to discard, a second time.
    End Sub

    ''' <summary>
    ''' Alt+F closes with FactoryReset and OK, so no discard prompt appears and pending edits are
    ''' not saved.
    ''' </summary>
    Private Sub OptionsForm_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyUp
        If e.Alt Then
            ' KeyPreview is on, so these Alt shortcuts reach the form whichever control has focus.
            ' KeyCode: under Mono, KeyValue keeps the Alt bit.
            Select Case e.KeyCode
                Case Keys.F 'factory reset
                    e__ExtendedReturnStatus = enumExtendedReturnStatus.ers_FactoryReset
                    DialogResult = DialogResult.OK
                    Me.Close()
                    e.Handled = True

                ' The base app licence value is read before and after the licence dialog; s stays
                ' empty when there was no licence, so gaining one counts as a change. A change
                ' closes the form with ReloadApps without saving other edits.
                Case Keys.L 'licence
                    Dim s As String = String.Empty
                    Dim t As String = String.Empty

                    If Commons.o__Licences.HasLicence(Commons.o__BaseApp.FLA(True), False) Then s = Commons.o__Licences.LicenceItems(Commons.o__BaseApp.FLA(True)).LValue

                    Using f As New LicenceForm(Commons.o__BaseApp, My.Resources.AppStudio.T_LicenceForm_Caption)
                        If Utilities.FormShowDialog(f) = DialogResult.OK AndAlso Commons.o__Licences.HasLicence(Commons.o__BaseApp.FLA(True), False) Then
                            t = Commons.o__Licences.LicenceItems(Commons.o__BaseApp.FLA(True)).LValue
                            If s <> t Then ' If the base app licence changed, then reload menu
                                e__ExtendedReturnStatus = enumExtendedReturnStatus.ers_ReloadApps
                                DialogResult = DialogResult.OK
                                Me.Close()
                            End If
                        End If
                    End Using
                    e.Handled = True

                ' Leaving extended mode is refused, silently, while extended values have unsaved
                ' edits, so hidden edits can never be lost; entering it reads the values from
                ' settings.
                Case Keys.X 'toggle extended
                    If b__ExtendedMode Then
                        If TestExtendedOptions() = False Then
                            b__ExtendedMode = False
                            RefreshExtendedOptions()
                        End If
                    Else
                        b__ExtendedMode = True
                        RefreshExtendedOptions()
                    End If
                    e.Handled = True
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Cancel, the form's CancelButton and a close from the title bar all arrive here as Cancel;
    ''' with edits pending the user must confirm discarding them, and refusing keeps the form open.
    ''' The app list is disposed only when the close goes ahead.
    ''' </summary>
    Private Sub OptionsFormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If DialogResult = DialogResult.Cancel AndAlso IsModified() Then
            If Utilities.MessageBox(My.Resources.AppStudio.T_Common_DiscardChanges, MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, My.Resources.AppStudio.T_Apps) <> MsgBoxResult.Ok Then
                e.Cancel = True
            End If
        End If

        If Not e.Cancel Then
            Call DisposePointers()
        End If
    End Sub

End Class
