<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class YesNoForm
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
      Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(YesNoForm))
      Me.lblPrompt = New System.Windows.Forms.Label()
      Me.btnYes = New System.Windows.Forms.Button()
      Me.btnNo = New System.Windows.Forms.Button()
      Me.lblQuestion = New System.Windows.Forms.Label()
      Me.btnYesToAll = New System.Windows.Forms.Button()
      Me.btnNoToAll = New System.Windows.Forms.Button()
      Me.SuspendLayout()
      '
      'lblPrompt
      '
      Me.lblPrompt.Location = New System.Drawing.Point(86, 26)
      Me.lblPrompt.Name = "lblPrompt"
      Me.lblPrompt.Size = New System.Drawing.Size(285, 75)
      Me.lblPrompt.TabIndex = 0
      Me.lblPrompt.Text = "lblPrompt"
      '
      'btnYes
      '
      Me.btnYes.Location = New System.Drawing.Point(12, 139)
      Me.btnYes.Name = "btnYes"
      Me.btnYes.Size = New System.Drawing.Size(83, 23)
      Me.btnYes.TabIndex = 1
      Me.btnYes.Text = "btnYes"
      Me.btnYes.UseVisualStyleBackColor = True
      '
      'btnNo
      '
      Me.btnNo.Location = New System.Drawing.Point(204, 139)
      Me.btnNo.Name = "btnNo"
      Me.btnNo.Size = New System.Drawing.Size(83, 23)
      Me.btnNo.TabIndex = 2
      Me.btnNo.Text = "btnNo"
      Me.btnNo.UseVisualStyleBackColor = True
      '
      'lblQuestion
      '
      Me.lblQuestion.AutoSize = True
      Me.lblQuestion.Font = New System.Drawing.Font("Arial Rounded MT Bold", 48.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.lblQuestion.ForeColor = System.Drawing.Color.RoyalBlue
      Me.lblQuestion.Location = New System.Drawing.Point(11, 9)
      Me.lblQuestion.Margin = New System.Windows.Forms.Padding(0)
      Me.lblQuestion.Name = "lblQuestion"
      Me.lblQuestion.Size = New System.Drawing.Size(69, 75)
      Me.lblQuestion.TabIndex = 4
      Me.lblQuestion.Text = "?"
      '
      'btnYesToAll
      '
      Me.btnYesToAll.Location = New System.Drawing.Point(108, 139)
      Me.btnYesToAll.Name = "btnYesToAll"
      Me.btnYesToAll.Size = New System.Drawing.Size(83, 23)
      Me.btnYesToAll.TabIndex = 5
      Me.btnYesToAll.Text = "btnYesAll"
      Me.btnYesToAll.UseVisualStyleBackColor = True
      '
      'btnNoToAll
      '
      Me.btnNoToAll.Location = New System.Drawing.Point(300, 139)
      Me.btnNoToAll.Name = "btnNoToAll"
      Me.btnNoToAll.Size = New System.Drawing.Size(83, 23)
      Me.btnNoToAll.TabIndex = 6
      Me.btnNoToAll.Text = "btnNoAll"
      Me.btnNoToAll.UseVisualStyleBackColor = True
      '
      'YesNoForm
      '
      Me.AcceptButton = Me.btnYes
      Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Me.BackColor = System.Drawing.SystemColors.Window
      Me.ClientSize = New System.Drawing.Size(397, 176)
      Me.Controls.Add(Me.btnNoToAll)
      Me.Controls.Add(Me.btnYesToAll)
      Me.Controls.Add(Me.lblQuestion)
      Me.Controls.Add(Me.btnNo)
      Me.Controls.Add(Me.btnYes)
      Me.Controls.Add(Me.lblPrompt)
      Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
      Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
      Me.MaximizeBox = False
      Me.MinimizeBox = False
      Me.Name = "YesNoForm"
      Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
      Me.Text = "PermissionForm"
      Me.ResumeLayout(False)
      Me.PerformLayout()

   End Sub
   Friend WithEvents lblPrompt As System.Windows.Forms.Label
   Friend WithEvents btnYes As System.Windows.Forms.Button
   Friend WithEvents btnNo As System.Windows.Forms.Button
   Friend WithEvents lblQuestion As System.Windows.Forms.Label
   Friend WithEvents btnYesToAll As System.Windows.Forms.Button
   Friend WithEvents btnNoToAll As System.Windows.Forms.Button
End Class
