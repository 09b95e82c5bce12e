<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AppLanguageForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AppLanguageForm))
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.listLanguages = New System.Windows.Forms.ListBox()
        Me.lblAppName = New System.Windows.Forms.Label()
        Me.grpAppName = New System.Windows.Forms.GroupBox()
        Me.grpAppName.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(18, 153)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "btnOK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(114, 153)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "btnCancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'listLanguages
        '
        Me.listLanguages.FormattingEnabled = True
        Me.listLanguages.Location = New System.Drawing.Point(6, 49)
        Me.listLanguages.Name = "listLanguages"
        Me.listLanguages.Size = New System.Drawing.Size(171, 82)
        Me.listLanguages.TabIndex = 2
        '
        'lblAppName
        '
        Me.lblAppName.AutoSize = True
        Me.lblAppName.Location = New System.Drawing.Point(8, 24)
        Me.lblAppName.Name = "lblAppName"
        Me.lblAppName.Size = New System.Drawing.Size(64, 13)
        Me.lblAppName.TabIndex = 3
        Me.lblAppName.Text = "lblAppName"
        '
        'grpAppName
        '
        Me.grpAppName.Controls.Add(Me.lblAppName)
        Me.grpAppName.Controls.Add(Me.listLanguages)
        Me.grpAppName.Location = New System.Drawing.Point(12, 5)
        Me.grpAppName.Name = "grpAppName"
        Me.grpAppName.Size = New System.Drawing.Size(183, 140)
        Me.grpAppName.TabIndex = 4
        Me.grpAppName.TabStop = False
        Me.grpAppName.Text = "grpAppName"
        '
        'AppLanguageForm
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(208, 188)
        Me.Controls.Add(Me.grpAppName)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AppLanguageForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Language"
        Me.grpAppName.ResumeLayout(False)
        Me.grpAppName.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents listLanguages As System.Windows.Forms.ListBox
    Friend WithEvents lblAppName As System.Windows.Forms.Label
    Friend WithEvents grpAppName As System.Windows.Forms.GroupBox
End Class
