Imports System.Reflection

Friend Class LicenceForm

	' ''' <summary>
	' ''' Allow users to supply an invalid licence?
	' ''' </summary>
	' ''' <remarks></remarks>
	Private Const B_AcceptInvalidLicences As Boolean = False
	' ''' <summary>
	' ''' Users are given this many chances
	' ''' </summary>
	' ''' <remarks></remarks>
	Private Const N_MaxLicenceRetries As Integer = 10

	''' <summary>
	''' Caption
	''' </summary>
	''' <remarks></remarks>
	Private s__Caption As String = String.Empty
	''' <summary>
	''' The app in question
	''' </summary>
	''' <remarks></remarks>
	Private o__App As App = Nothing

	''' <summary>
	''' C'tor: edit an existing application
	''' </summary>
	''' <param name="o_App">App</param>
	''' <param name="s_Caption">Caption</param>
	''' <remarks></remarks>
	Friend Sub New(o_App As App, s_Caption As String)

		MyBase.New()
		Me.InitializeComponent()
		Me.o__App = o_App

		btnOK.Text = My.Resources.AppStudio.T_Common_OK
		btnCancel.Text = My.Resources.AppStudio.T_Common_Cancel
		btnGetLicence.Text = My.Resources.AppStudio.T_LicenceForm_GetLicence

		Me.CommonInitialisation(s_Caption)

	End Sub

	''' <summary>
	''' C'tor: Add a new Licence
	''' </summary>
	''' <param name="s_Caption">Popup form caption string</param>
	''' <remarks></remarks>
	Friend Sub New(s_Appname As String, s_FLA As String, i_ProductCode As Integer, s_Caption As String)

		MyBase.New()
		Me.InitializeComponent()

		' Make an app out of the data we've been given...
		Me.o__App = New App(Nothing, s_Appname, Commons.EnumConfigElementType.cet_Application)
		' This cleaned value is the key for every lookup and save in this form.
		Me.o__App.FLA = Utilities.StringCleanFLA(s_FLA)
		Me.o__App.ProductCode = i_ProductCode

		Me.CommonInitialisation(s_Caption)

	End Sub

	Private Sub CommonInitialisation(s_Caption As String)

		Dim s_UserEmail As String = Utilities.MindManagerUserEmail(True).Trim

		Me.s__Caption = s_Caption
		Me.Text = Me.s__Caption

		If s_UserEmail.Length = 0 Then
			Me.lblEmail.Text = String.Format(My.Resources.AppStudio.T_LicenceForm_NoEmail)
		Else
			Me.lblEmail.Text = String.Format(My.Resources.AppStudio.T_LicenceForm_Email, s_UserEmail)
		End If

		Me.lblAppName.Text = String.Format("{0}: {1} ({2})", Commons.ConfigElementTypeToString(Commons.EnumConfigElementType.cet_Application), Me.o__App.Caption, Me.o__App.FLA)

		Me.txtLicence.UseSystemPasswordChar = My.Settings.UseSystemPasswordChar

		' The locally held licence value is always the current value.
		' An external reference to the licence must store the current value somewhere.
		If Commons.o__Licences.HasLicence(Me.o__App.FLA, False) Then
			Me.txtLicence.Text = Commons.o__Licences.LicenceItems(Me.o__App.FLA).LValue
		Else
			Me.txtLicence.Text = String.Empty
		End If

		Me.SetStatus()

		Me.btnGetLicence.Visible = Me.o__App.HasAppEvent(Commons.EnumEventType.evt_GetLicence)

		If s_UserEmail.Length = 0 Then
			Me.txtLicence.Enabled = False
			Me.btnOK.Enabled = False
			' This message appears during construction, before the form is shown.
			Utilities.MessageBox(String.Format(My.Resources.AppStudio.T_LicenceForm_GetEmail, vbCrLf), MsgBoxStyle.Exclamation, "")
		End If

		' Init the retry counter
		BumpRetryCount(0)

	End Sub

	''' <summary>
	''' Check the validity of the licence that they've been supplied.
	''' </summary>
	''' <returns>T/F is the licence OK</returns>
	''' <remarks></remarks>
	Private Function SetStatus() As Boolean

		SetStatus = False

		' The status is worked out on a separate Licence, so checking a key never changes the
		' stored one.
		Dim o_License As New Licence(Me.o__App.FLA, Utilities.MindManagerUserEmail(True), 0, 0)

		o_License.LValue = Me.txtLicence.Text.Trim

		o_License.TProductCode = Me.o__App.ProductCode
		' Report the licence status
		Me.lblStatus.Text = String.Format(My.Resources.AppStudio.T_LicenceForm_Status, o_License.StatusAsString)

		Select Case o_License.Status
			' An empty key reports lst_None and still passes, so OK with a blank box saves an
			' empty key and resets the count.
			Case Licence.EnumLStatus.lst_None, Licence.EnumLStatus.lst_Valid
				Me.lblStatus.BackColor = Me.BackColor
				SetStatus = True
			Case Else
				Me.lblStatus.BackColor = Color.Yellow
		End Select

		o_License = Nothing

	End Function

	''' <summary>
	''' Set pointers to nothing
	''' </summary>
	''' <remarks></remarks>
	Private Sub DisposePointers()

		Me.o__App = Nothing

	End Sub

	Private Function InputsValidate(b_Verbose As Boolean) As Boolean

		InputsValidate = False

		' i.e. is it a valid licence - ask the user to fix it or cancel out
		InputsValidate = Me.SetStatus()

	End Function

	''' <summary>
	''' Check for any user changes
	''' </summary>
	''' <returns>True if there are any</returns>
	''' <remarks></remarks>
	Private Function InputsAreModified() As Boolean

		Dim s_LicenceValue As String = String.Empty

		InputsAreModified = False

		If Commons.o__Licences.HasLicence(Me.o__App.FLA, False) Then
			s_LicenceValue = Commons.o__Licences.LicenceItems(Me.o__App.FLA).LValue
		End If

		' Text is compared untrimmed while the stored value was trimmed, so leading or trailing
		' spaces count as a change.
		If Me.txtLicence.Text <> s_LicenceValue Then
			InputsAreModified = True
		End If

	End Function

	''' <summary>
	''' Save our data
	''' </summary>
	''' <remarks></remarks>
	Private Sub InputsSave()

		Try
			If Not (Commons.o__Licences.HasLicence(Me.o__App.FLA, False)) Then
				Commons.o__Licences.LicenceItems.Add(Me.o__App.FLA, New Licence(Me.o__App.FLA, Utilities.MindManagerUserEmail(True), 0, 0))
			End If
			Commons.o__Licences.LicenceItems(Me.o__App.FLA).LValue = Me.txtLicence.Text.Trim

			Commons.o__Licences.SaveToSettings()

		Catch ex As Exception
			Utilities.ErrorFormShow(MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
		End Try

	End Sub

	' Toggle visibility 
	Private Sub btnReveal_Click(sender As Object, e As EventArgs) Handles btnReveal.Click

		My.Settings.UseSystemPasswordChar = Not (My.Settings.UseSystemPasswordChar)
		' The setting is saved at once, so the reveal choice carries to later forms.
		My.Settings.Save()
		Me.txtLicence.UseSystemPasswordChar = My.Settings.UseSystemPasswordChar

	End Sub

	' 'Cancel' pressed
	Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click

		Me.DialogResult = Windows.Forms.DialogResult.Cancel

	End Sub

	' 'X' or Cancel
	Private Sub LicenceFormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

		If Me.InputsAreModified Then
			If Utilities.MessageBox(My.Resources.AppStudio.T_Common_DiscardChanges, MsgBoxStyle.Question Or MsgBoxStyle.OkCancel, My.Resources.Resources.T_BaseAppNameShort) <> MsgBoxResult.Ok Then
				e.Cancel = True
			End If
		End If

		If Not (e.Cancel) Then
			' Only cleared when the close goes ahead, because a cancelled close leaves the form in
			' use and needing the app.
			Me.DisposePointers()
		End If

	End Sub

	' 'OK' pressed
	Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click

		' Only the exact text 0 triggers this; " 0" with spaces goes through normal validation.
		If Me.txtLicence.Text = "0" Then
			' Special delete that's not allowed through the normal processing
			If Utilities.MessageBox(My.Resources.AppStudio.T_LicenceForm_DeleteAll, MsgBoxStyle.Question Or MsgBoxStyle.OkCancel, My.Resources.Resources.T_BaseAppNameShort) = MsgBoxResult.Ok Then
				' Clearing the box first means an empty value is stored and the closing check then
				' sees no change.
				Me.txtLicence.Text = String.Empty
				Me.InputsSave()
				Commons.o__Licences.Flush()
				' User can click on 'OK' as often as they like
				My.Settings.LicenceRetries = 0
				Me.DialogResult = Windows.Forms.DialogResult.OK
				Me.Close()
			End If
		Else
			If Me.InputsValidate(True) Then
				Me.InputsSave()
				' User can click on 'OK' as often as they like
				My.Settings.LicenceRetries = 0
				My.Settings.Save()
				Me.DialogResult = Windows.Forms.DialogResult.OK
				Me.Close()
			Else
				Me.BumpRetryCount(1)
			End If
		End If

	End Sub

	Private Sub BumpRetryCount(i_Increment As Integer)

		' The retry count lives in the settings, so it carries across sessions. With a limit of
		' 10, the eleventh failed OK disables the button.
		My.Settings.LicenceRetries += i_Increment
		' Only the count is saved: a refused key is never stored.
		My.Settings.Save()
		If My.Settings.LicenceRetries > N_MaxLicenceRetries Then
			Utilities.MessageBox(String.Format(My.Resources.AppStudio.T_LicenceForm_Retries, vbCrLf, N_MaxLicenceRetries.ToString), MsgBoxStyle.Exclamation, "")
			Me.btnOK.Enabled = False
		End If

	End Sub

	Private Sub btnGetLicence_Click(sender As Object, e As EventArgs) Handles btnGetLicence.Click

		If Me.o__App.HasAppEvent(Commons.EnumEventType.evt_GetLicence) Then
			Me.o__App.EventHandle(Commons.EnumEventType.evt_GetLicence, Nothing, Nothing, False, Commons.enumEventHandling.evh_Now, "")
			' Closing here still runs the closing check, which can ask about discarding a typed
			' key.
			Me.DialogResult = Windows.Forms.DialogResult.Cancel
			Me.Close()
		End If

	End Sub

End Class
