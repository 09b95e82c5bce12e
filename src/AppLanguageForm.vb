Option Explicit On
Option Strict On
Option Infer On

''' <summary>
''' Shows the languages of an App and sets the chosen one on its Localiser.
''' </summary>
Public Class AppLanguageForm

    ' Form Local Objects.
    Private o__App As App = Nothing

    ' Form Local Strings.
    Private s__AppLang As String = String.Empty


    Friend Sub New(ByVal o_App As App)

        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.o__App = o_App

        Me.grpAppName.Text = Commons.ConfigElementTypeToString(Commons.EnumConfigElementType.cet_Application)
        Me.lblAppName.Text = Me.o__App.Caption

        Me.btnOK.Text = My.Resources.AppStudio.T_Common_OK
        Me.btnCancel.Text = My.Resources.AppStudio.T_Common_Cancel

        ' If values cannot be resolved the list stays empty and OK is disabled, so the dialog can
        ' only be cancelled.
        If Me.o__App.Localiser.CanResolveValues() Then

            If Me.o__App.TextTokens.HasToken("this.app.lang") Then
                Me.s__AppLang = Me.o__App.TextTokens.TokenResolveThis("this.app.lang", False)
            End If
            ' An empty or missing app token falls back to the base app's "mm.lang".
            If String.IsNullOrEmpty(Me.s__AppLang) Then
                ' In case the App object has not yet been initialized.
                Me.s__AppLang = Commons.o__BaseApp.TextTokens.TokenResolveThis("mm.lang", False)
            End If

            For Each s_Language As String In Me.o__App.Localiser.AppLangs
                ' Item text is "<tag> (<name>)". btnOK_Click takes the text before the first
                ' space, so a tag must not contain a space.
                Me.listLanguages.Items.Add(String.Format("{0} ({1})", s_Language, Commons.IETFToString(s_Language)))
                If s_Language = Me.s__AppLang Then Me.listLanguages.SelectedIndex = Me.listLanguages.Items.Count - 1
            Next
        Else
            Me.btnOK.Enabled = False
        End If

    End Sub


    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click

        ' OK is returned only when a different language was chosen and set. The current language
        ' or no selection gives Cancel. Set last: under Mono setting it closes the form at once.
        If Me.listLanguages.SelectedIndex >= 0 Then
            Dim s_Language As String = Split(CStr(Me.listLanguages.SelectedItem), " ")(0).Trim()
            If s_Language <> Me.s__AppLang Then
                ' Do not change same language settings.
                Me.o__App.Localiser.AppLang = s_Language
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If
        End If
        If Me.DialogResult <> Windows.Forms.DialogResult.OK Then Me.DialogResult = Windows.Forms.DialogResult.Cancel

        Me.Close()

    End Sub


    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()

    End Sub


    Private Sub AppLanguageForm_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        Me.o__App = Nothing

    End Sub

End Class
