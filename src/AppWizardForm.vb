''' <summary>
''' Shows a modal dialog that offers to install, update or refresh an app and reports which one the
''' user picked. The caller sets the write-only properties first, then calls SetAndShow. SetAndShow
''' builds the signature text, enables options from those fields and from the licence, menu-token
''' and settings checks, preselects one option and shows the form. Afterwards GetChoice maps the
''' checked option to an enumAppWizardAction, rechecking the validity and refresh fields rather than
''' which options were enabled.
''' </summary>
Friend Class AppWizardForm

    Friend Enum enumAppWizardAction
        apw_None = 0
        apw_Auto = 1
        apw_Install = 2
        apw_Update = 3
        apw_Refresh = 4
        apw_InstallCopy = 5
    End Enum

    Private s__AppName As String = String.Empty
    Private b__IsInstalled As Boolean = False
    Private b__FolderIsBlocked As Boolean = False
    Private b__IsValid As Boolean = False
    Private b__CanRefresh As Boolean = False
    Private b__CanInstall As Boolean = False
    ''' <summary>
    ''' Starts at sig_Error, so if SigStatus is never set, SetAndShow takes the invalid-signature
    ''' branch and leaves Install and Update disabled.
    ''' </summary>
    Private e__SigStatus As Commons.enumSigStatus = Commons.enumSigStatus.sig_Error
    Private i__SigHash As Int64 = 0
    Private s__SigName As String = String.Empty
    Private s__SigComments As String = String.Empty


    ''' <summary>
    ''' An empty caption keeps the designer's title. The caption must not be Nothing, because its
    ''' Length is read directly.
    ''' </summary>
    Friend Sub New(ByVal s_Caption As String)
        MyBase.New()

        'This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If s_Caption.Length > 0 Then
            Me.Text = s_Caption
        End If
        btnOK.Text = My.Resources.AppStudio.T_Common_OK
        btnCancel.Text = My.Resources.AppStudio.T_Common_Cancel
    End Sub

    Friend WriteOnly Property AppName() As String
        Set(ByVal value As String)
            s__AppName = value
        End Set
    End Property
    Friend WriteOnly Property IsInstalled() As Boolean
        Set(ByVal value As Boolean)
            b__IsInstalled = value
        End Set
    End Property
    Friend WriteOnly Property IsValid() As Boolean
        Set(ByVal value As Boolean)
            b__IsValid = value
        End Set
    End Property
    Friend WriteOnly Property FolderIsBlocked() As Boolean
        Set(ByVal value As Boolean)
            b__FolderIsBlocked = value
        End Set
    End Property
    Friend WriteOnly Property CanRefresh() As Boolean
        Set(ByVal value As Boolean)
            b__CanRefresh = value
        End Set
    End Property
    ''' <summary>
    ''' The getter ANDs the stored value with the AppsMenu_CanAddRemove menu token. Because And does
    ''' not short-circuit, the token lookup runs even when the field is False.
    ''' </summary>
    Friend Property CanInstall As Boolean
        Get
            Return b__CanInstall And AppsMenuFunctions.GetAppsMenuTokenBool("AppsMenu_CanAddRemove", True)
        End Get
        Set(ByVal value As Boolean)
            b__CanInstall = value
        End Set
    End Property
    ''' <summary>
    ''' There is no setter: this is True only for an installed app whose AppsMenu_CanUpdate token
    ''' allows updates.
    ''' </summary>
    Friend ReadOnly Property CanUpdate As Boolean
        Get
            Return b__IsInstalled And AppsMenuFunctions.GetAppsMenuTokenBool("AppsMenu_CanUpdate", True)
        End Get
    End Property
    Friend WriteOnly Property SigStatus() As Commons.enumSigStatus
        Set(ByVal value As Commons.enumSigStatus)
            e__SigStatus = value
        End Set
    End Property
    Friend WriteOnly Property SigHash() As Int64
        Set(ByVal value As Int64)
            i__SigHash = value
        End Set
    End Property
    Friend WriteOnly Property SigName() As String
        Set(ByVal value As String)
            s__SigName = value
        End Set
    End Property
    Friend WriteOnly Property SigComments() As String
        Set(ByVal value As String)
            s__SigComments = value
        End Set
    End Property



    ''' <summary>
    ''' Reads only the fields filled by the properties, so it must be called after they are set.
    ''' Returns whatever Utilities.FormShowDialog returns for this form.
    ''' </summary>
    Friend Function SetAndShow() As System.Windows.Forms.DialogResult
        Dim s_SigInfo As String = String.Empty
        ' This licence feature check decides whether Refresh is shown at all.
        Dim b_CanUseAppSharing As Boolean = Commons.o__Licences.FeatureLevelCheck("M126", Licence.enumFeatureLevel.flv_CorporateDeveloper)
        Select Case Me.e__SigStatus
            Case Commons.enumSigStatus.sig_Unsigned
                Me.picSignature.Image = My.Resources.signature_unsigned
                s_SigInfo = String.Format(My.Resources.AppStudio.T_AppWizard_NotSigned, vbNewLine, s__AppName)
                ' With InstallUnsignedApps off, any caller-supplied comments are replaced by the
                ' install-unsigned notice. The Install and Update tests below then fail on their
                ' signature clause.
                If My.Settings.InstallUnsignedApps = False Then
                    s__SigComments = String.Format(My.Resources.AppStudio.T_AppWizard_InstallUnsigned, vbNewLine, My.Resources.AppStudio.T_Apps)
                End If
                If s__SigComments.Length > 0 Then
                    s_SigInfo &= $"{vbNewLine}{vbNewLine}{s__SigComments}"
                End If
                Me.lblSigInfo.Text = s_SigInfo
            Case Commons.enumSigStatus.sig_Signed
                Me.picSignature.Image = My.Resources.signature_signed
                s_SigInfo = String.Format(My.Resources.AppStudio.T_AppWizard_Signed, vbNewLine, s__AppName, s__SigName, i__SigHash.ToString)
                If s__SigComments.Length > 0 Then
                    s_SigInfo &= $"{vbNewLine}{vbNewLine}{s__SigComments}"
                End If
                Me.lblSigInfo.Text = s_SigInfo
            Case Else
                Me.picSignature.Image = My.Resources.signature_invalid
                Me.lblSigInfo.Text = String.Format(My.Resources.AppStudio.T_AppWizard_Invalid, vbNewLine, s__AppName)
        End Select

        Me.radInstall.Text = String.Format(My.Resources.AppStudio.T_AppWizard_Install, vbNewLine, s__AppName)
        Me.radUpdate.Text = String.Format(My.Resources.AppStudio.T_AppWizard_Update, vbNewLine, s__AppName)
        Me.radRefresh.Text = String.Format(My.Resources.AppStudio.T_AppWizard_Refresh, vbNewLine, s__AppName)

        ' Every option starts disabled and Refresh starts hidden, so OK ends up enabled only if a
        ' test below enables an option.
        Me.btnOK.Enabled = False
        Me.radInstall.Enabled = False
        Me.radUpdate.Enabled = False
        Me.radRefresh.Visible = False
        Me.radRefresh.Enabled = False

        ' Example: a valid, not installed app with CanInstall True and an unblocked folder, but
        ' unsigned while InstallUnsignedApps is off, leaves Install disabled.
        If b__IsValid And Not b__IsInstalled And Me.CanInstall And Not b__FolderIsBlocked AndAlso (Me.e__SigStatus = Commons.enumSigStatus.sig_Signed Or (Me.e__SigStatus = Commons.enumSigStatus.sig_Unsigned And My.Settings.InstallUnsignedApps)) Then
            Me.radInstall.Enabled = True
            Me.btnOK.Enabled = True
        End If
        ' Uses the same folder and signature rules as Install, but through CanUpdate, which
        ' already requires the app to be installed.
        If b__IsValid And Me.CanUpdate And Not b__FolderIsBlocked AndAlso (Me.e__SigStatus = Commons.enumSigStatus.sig_Signed Or (Me.e__SigStatus = Commons.enumSigStatus.sig_Unsigned And My.Settings.InstallUnsignedApps)) Then
            Me.radUpdate.Enabled = True
            Me.btnOK.Enabled = True
        End If
        ' Refresh ignores signature and folder state: it is visible with the licence feature and
        ' enabled when CanRefresh was set.
        If b_CanUseAppSharing Then
            Me.radRefresh.Visible = True
            If b__CanRefresh Then
                Me.radRefresh.Enabled = True
                Me.btnOK.Enabled = True
            End If
        End If
        ' Picks the default selection; only the installed case checks whether Update was enabled above.
        If b__IsValid Then
            If b_CanUseAppSharing Then
                If b__IsInstalled Then
                    ' When Update is not enabled (for example a blocked folder), Refresh is preselected instead.
                    If Not Me.radUpdate.Enabled Then
                        Me.radRefresh.Checked = True
                    Else
                        Me.radUpdate.Checked = True
                    End If
                Else
                    ' This choice rests only on CanInstall, not on the signature or folder tests
                    ' above, so Install is checked here even when those tests left it disabled.
                    If Me.CanInstall Then
                        Me.radInstall.Checked = True
                    Else
                        Me.radRefresh.Checked = True
                    End If
                End If
            Else
                ' Without the licence feature, Refresh is hidden, so the fallback order is Update,
                ' then Install. If neither holds, no option is checked.
                If CanUpdate Then
                    radUpdate.Checked = True
                ElseIf CanInstall Then
                    radInstall.Checked = True
                End If
            End If
        Else
            ' An invalid app gets Refresh preselected even when Refresh is hidden or disabled.
            Me.radRefresh.Checked = True
        End If


        SetAndShow = Utilities.FormShowDialog(Me)
    End Function

    ''' <summary>
    ''' Install and Update count only for a valid app, and Refresh only when CanRefresh was set.
    ''' Anything else yields apw_None, and apw_Auto and apw_InstallCopy are never returned here.
    ''' </summary>
    Friend Function GetChoice() As AppWizardForm.enumAppWizardAction
        Dim e_Choice As AppWizardForm.enumAppWizardAction = AppWizardForm.enumAppWizardAction.apw_None

        If b__IsValid And Me.radInstall.Checked Then
            e_Choice = AppWizardForm.enumAppWizardAction.apw_Install
        ElseIf b__IsValid And Me.radUpdate.Checked Then
            e_Choice = AppWizardForm.enumAppWizardAction.apw_Update
        ElseIf b__CanRefresh And Me.radRefresh.Checked Then
            e_Choice = AppWizardForm.enumAppWizardAction.apw_Refresh
        End If
        Return e_Choice
    End Function

    ''' <summary>
    ''' GetChoice does not look at DialogResult, so callers must check the dialog result themselves
    ''' before acting on the choice.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
End Class
