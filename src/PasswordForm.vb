''' <summary>
''' Prompts for a file's password, showing only the file name and prefilling any given password; OK
''' trims the entry and returns OK only when something remains, otherwise Cancel, while Cancel
''' clears the stored value, so callers should read Password only after checking DialogResult.
''' </summary>
Friend Class PasswordForm

    Friend Sub New(s_File As String, Optional ByVal s_Password As String = "")

        InitializeComponent()

        Me.lblPrompt.Text = $"Enter password for file{vbNewLine}{System.IO.Path.GetFileName(s_File)}"
        Me.txtPassword.Text = s_Password

    End Sub

    Private s__Password As String = String.Empty

    Friend ReadOnly Property Password As String
        Get
            Return s__Password
        End Get
    End Property

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click

        s__Password = Me.txtPassword.Text.Trim
        If s__Password.Length > 0 Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Else
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If
        Me.Close()

    End Sub
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click

        s__Password = String.Empty
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()

    End Sub

End Class
