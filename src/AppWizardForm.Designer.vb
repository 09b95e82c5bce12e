<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AppWizardForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AppWizardForm))
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.grpAutoInstall = New System.Windows.Forms.GroupBox()
        Me.lblSigInfo = New System.Windows.Forms.Label()
        Me.picSignature = New System.Windows.Forms.PictureBox()
        Me.radRefresh = New System.Windows.Forms.RadioButton()
        Me.radUpdate = New System.Windows.Forms.RadioButton()
        Me.radInstall = New System.Windows.Forms.RadioButton()
        Me.grpAutoInstall.SuspendLayout()
        CType(Me.picSignature, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(209, 271)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(290, 271)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'grpAutoInstall
        '
        Me.grpAutoInstall.Controls.Add(Me.lblSigInfo)
        Me.grpAutoInstall.Controls.Add(Me.picSignature)
        Me.grpAutoInstall.Controls.Add(Me.radRefresh)
        Me.grpAutoInstall.Controls.Add(Me.radUpdate)
        Me.grpAutoInstall.Controls.Add(Me.radInstall)
        Me.grpAutoInstall.Location = New System.Drawing.Point(12, 2)
        Me.grpAutoInstall.Name = "grpAutoInstall"
        Me.grpAutoInstall.Size = New System.Drawing.Size(352, 263)
        Me.grpAutoInstall.TabIndex = 2
        Me.grpAutoInstall.TabStop = False
        '
        'lblSigInfo
        '
        Me.lblSigInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSigInfo.Location = New System.Drawing.Point(95, 19)
        Me.lblSigInfo.Name = "lblSigInfo"
        Me.lblSigInfo.Size = New System.Drawing.Size(242, 132)
        Me.lblSigInfo.TabIndex = 5
        Me.lblSigInfo.Text = "Label1"
        '
        'picSignature
        '
        Me.picSignature.Image = My.Resources.Resources.signature_unsigned
        Me.picSignature.InitialImage = CType(resources.GetObject("picSignature.InitialImage"), System.Drawing.Image)
        Me.picSignature.Location = New System.Drawing.Point(17, 19)
        Me.picSignature.Name = "picSignature"
        Me.picSignature.Size = New System.Drawing.Size(72, 72)
        Me.picSignature.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picSignature.TabIndex = 4
        Me.picSignature.TabStop = False
        '
        'radRefresh
        '
        Me.radRefresh.Location = New System.Drawing.Point(17, 221)
        Me.radRefresh.Name = "radRefresh"
        Me.radRefresh.Size = New System.Drawing.Size(329, 35)
        Me.radRefresh.TabIndex = 3
        Me.radRefresh.TabStop = True
        Me.radRefresh.Text = "Refresh from App"
        Me.radRefresh.UseVisualStyleBackColor = True
        '
        'radUpdate
        '
        Me.radUpdate.Location = New System.Drawing.Point(17, 186)
        Me.radUpdate.Name = "radUpdate"
        Me.radUpdate.Size = New System.Drawing.Size(329, 33)
        Me.radUpdate.TabIndex = 1
        Me.radUpdate.TabStop = True
        Me.radUpdate.Text = "Update"
        Me.radUpdate.UseVisualStyleBackColor = True
        '
        'radInstall
        '
        Me.radInstall.Location = New System.Drawing.Point(17, 151)
        Me.radInstall.Name = "radInstall"
        Me.radInstall.Size = New System.Drawing.Size(329, 33)
        Me.radInstall.TabIndex = 0
        Me.radInstall.TabStop = True
        Me.radInstall.Text = "Add"
        Me.radInstall.UseVisualStyleBackColor = True
        '
        'AppWizardForm
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(377, 306)
        Me.Controls.Add(Me.grpAutoInstall)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AppWizardForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "App sharing map Wizard"
        Me.grpAutoInstall.ResumeLayout(False)
        CType(Me.picSignature, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents grpAutoInstall As System.Windows.Forms.GroupBox
    Friend WithEvents radUpdate As System.Windows.Forms.RadioButton
    Friend WithEvents radInstall As System.Windows.Forms.RadioButton
    Friend WithEvents radRefresh As System.Windows.Forms.RadioButton
    Friend WithEvents picSignature As System.Windows.Forms.PictureBox
    Friend WithEvents lblSigInfo As System.Windows.Forms.Label
End Class
