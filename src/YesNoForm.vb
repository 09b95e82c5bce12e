''' <summary>
''' Standard form for Yes/No/YesToAll/NoToAll dialogs.
''' </summary>
Public Class YesNoForm
   Friend Enum enumYesNoResponse
      ynr_Yes
      ynr_YesToAll
      ynr_No
      ynr_NoToAll
   End Enum

   Private b__CancelButton As Boolean = False
   ''' <summary>
   ''' Default answer: if the form is closed without pressing any of the four buttons, such as from
   ''' the title bar, UserResponse stays No.
   ''' </summary>
   Private e__UserResponse As enumYesNoResponse = enumYesNoResponse.ynr_No

   Friend Sub New(ByVal s_Prompt As String, Optional ByVal s_Caption As String = "")
      MyBase.New()

      ' This call is required by the designer.
      InitializeComponent()

      ' Add any initialization after the InitializeComponent() call.
      If String.IsNullOrEmpty(s_Caption) Then
         ' An empty or Nothing caption falls back to the resource title, so the window never opens
         ' untitled.
         Me.Text = My.Resources.AppStudio.T_Apps
      Else
         Me.Text = s_Caption
      End If
      Me.lblPrompt.Text = s_Prompt
      Me.btnYes.Text = My.Resources.AppStudio.T_YesNoForm_Yes
      Me.btnYesToAll.Text = My.Resources.AppStudio.T_YesNoForm_YesAll
      Me.btnNo.Text = My.Resources.AppStudio.T_YesNoForm_No
      Me.btnNoToAll.Text = My.Resources.AppStudio.T_YesNoForm_NoAll

   End Sub

   ''' <summary>
   ''' Meant to be read once the form has closed; until a button is pressed it returns the No
   ''' default.
   ''' </summary>
   Friend ReadOnly Property UserResponse() As enumYesNoResponse
      Get
         Return Me.e__UserResponse
      End Get
   End Property

   Private Sub btnYes_Click(sender As Object, e As EventArgs) Handles btnYes.Click
      ' Each handler stores its answer before calling Close, so the choice is already recorded
      ' when the form closes.
      Me.e__UserResponse = enumYesNoResponse.ynr_Yes
      Me.Close()
   End Sub

   Private Sub btnYesToAll_Click(sender As Object, e As EventArgs) Handles btnYesToAll.Click
      Me.e__UserResponse = enumYesNoResponse.ynr_YesToAll
      Me.Close()
   End Sub

   Private Sub btnNo_Click(sender As Object, e As EventArgs) Handles btnNo.Click
      Me.e__UserResponse = enumYesNoResponse.ynr_No
      Me.Close()
   End Sub

   Private Sub btnNoToAll_Click(sender As Object, e As EventArgs) Handles btnNoToAll.Click
      Me.e__UserResponse = enumYesNoResponse.ynr_NoToAll
      Me.Close()
   End Sub
End Class
