<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ElementEditorForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ElementEditorForm))
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.lblElementTip = New System.Windows.Forms.Label()
        Me.lblPropertyTip = New System.Windows.Forms.Label()
        Me.lblValueTip = New System.Windows.Forms.Label()
        Me.lblElement = New System.Windows.Forms.Label()
        Me.lblProperty = New System.Windows.Forms.Label()
        Me.lblValue = New System.Windows.Forms.Label()
        Me.cboElement = New System.Windows.Forms.ComboBox()
        Me.cboValue = New System.Windows.Forms.ComboBox()
        Me.grpTopicInfo = New System.Windows.Forms.GroupBox()
        Me.listProperty = New System.Windows.Forms.ListBox()
        Me.LinkPaste = New System.Windows.Forms.LinkLabel()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.mnuBrowse = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.btnBrowseTokens = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnBrowseMacros = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnBrowseFiles = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnPwEncode = New System.Windows.Forms.Button()
        Me.grpTopicInfo.SuspendLayout()
        Me.mnuBrowse.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(501, 517)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 0
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblElementTip
        '
        Me.lblElementTip.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblElementTip.Location = New System.Drawing.Point(21, 66)
        Me.lblElementTip.Name = "lblElementTip"
        Me.lblElementTip.Size = New System.Drawing.Size(525, 35)
        Me.lblElementTip.TabIndex = 5
        Me.lblElementTip.Text = "lblElementTip       "
        '
        'lblPropertyTip
        '
        Me.lblPropertyTip.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblPropertyTip.Location = New System.Drawing.Point(21, 198)
        Me.lblPropertyTip.Name = "lblPropertyTip"
        Me.lblPropertyTip.Size = New System.Drawing.Size(525, 92)
        Me.lblPropertyTip.TabIndex = 6
        Me.lblPropertyTip.Text = "lblPropertyTip"
        '
        'lblValueTip
        '
        Me.lblValueTip.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblValueTip.Location = New System.Drawing.Point(21, 344)
        Me.lblValueTip.Name = "lblValueTip"
        Me.lblValueTip.Size = New System.Drawing.Size(525, 151)
        Me.lblValueTip.TabIndex = 7
        Me.lblValueTip.Text = "lblValueTip"
        '
        'lblElement
        '
        Me.lblElement.AutoSize = True
        Me.lblElement.Location = New System.Drawing.Point(15, 22)
        Me.lblElement.Name = "lblElement"
        Me.lblElement.Size = New System.Drawing.Size(55, 13)
        Me.lblElement.TabIndex = 8
        Me.lblElement.Text = "lblElement"
        '
        'lblProperty
        '
        Me.lblProperty.Location = New System.Drawing.Point(15, 106)
        Me.lblProperty.Name = "lblProperty"
        Me.lblProperty.Size = New System.Drawing.Size(56, 13)
        Me.lblProperty.TabIndex = 9
        Me.lblProperty.Text = "lblProperty"
        '
        'lblValue
        '
        Me.lblValue.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblValue.AutoSize = True
        Me.lblValue.Location = New System.Drawing.Point(15, 300)
        Me.lblValue.Name = "lblValue"
        Me.lblValue.Size = New System.Drawing.Size(44, 13)
        Me.lblValue.TabIndex = 10
        Me.lblValue.Text = "lblValue"
        '
        'cboElement
        '
        Me.cboElement.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboElement.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboElement.FormattingEnabled = True
        Me.cboElement.Location = New System.Drawing.Point(15, 42)
        Me.cboElement.Name = "cboElement"
        Me.cboElement.Size = New System.Drawing.Size(534, 21)
        Me.cboElement.TabIndex = 11
        '
        'cboValue
        '
        Me.cboValue.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboValue.FormattingEnabled = True
        Me.cboValue.Location = New System.Drawing.Point(15, 319)
        Me.cboValue.Name = "cboValue"
        Me.cboValue.Size = New System.Drawing.Size(533, 21)
        Me.cboValue.Sorted = True
        Me.cboValue.TabIndex = 13
        '
        'grpTopicInfo
        '
        Me.grpTopicInfo.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpTopicInfo.Controls.Add(Me.listProperty)
        Me.grpTopicInfo.Controls.Add(Me.LinkPaste)
        Me.grpTopicInfo.Controls.Add(Me.lblProperty)
        Me.grpTopicInfo.Controls.Add(Me.cboValue)
        Me.grpTopicInfo.Controls.Add(Me.lblElement)
        Me.grpTopicInfo.Controls.Add(Me.cboElement)
        Me.grpTopicInfo.Controls.Add(Me.lblElementTip)
        Me.grpTopicInfo.Controls.Add(Me.lblValueTip)
        Me.grpTopicInfo.Controls.Add(Me.lblPropertyTip)
        Me.grpTopicInfo.Controls.Add(Me.lblValue)
        Me.grpTopicInfo.Location = New System.Drawing.Point(8, 7)
        Me.grpTopicInfo.Name = "grpTopicInfo"
        Me.grpTopicInfo.Size = New System.Drawing.Size(568, 504)
        Me.grpTopicInfo.TabIndex = 18
        Me.grpTopicInfo.TabStop = False
        Me.grpTopicInfo.Text = "grpTopic"
        '
        'listProperty
        '
        Me.listProperty.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.listProperty.FormattingEnabled = True
        Me.listProperty.Location = New System.Drawing.Point(15, 122)
        Me.listProperty.Name = "listProperty"
        Me.listProperty.Size = New System.Drawing.Size(533, 69)
        Me.listProperty.Sorted = True
        Me.listProperty.TabIndex = 15
        '
        'LinkPaste
        '
        Me.LinkPaste.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LinkPaste.Location = New System.Drawing.Point(478, 298)
        Me.LinkPaste.Name = "LinkPaste"
        Me.LinkPaste.Size = New System.Drawing.Size(70, 15)
        Me.LinkPaste.TabIndex = 14
        Me.LinkPaste.TabStop = True
        Me.LinkPaste.Text = "Paste"
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Location = New System.Drawing.Point(420, 517)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 23)
        Me.btnSave.TabIndex = 19
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnBrowse
        '
        Me.btnBrowse.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnBrowse.Location = New System.Drawing.Point(12, 518)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(75, 23)
        Me.btnBrowse.TabIndex = 20
        Me.btnBrowse.Text = "Browse..."
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'mnuBrowse
        '
        Me.mnuBrowse.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.mnuBrowse.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnBrowseTokens, Me.btnBrowseMacros, Me.btnBrowseFiles})
        Me.mnuBrowse.Name = "BrowseMenu"
        Me.mnuBrowse.Size = New System.Drawing.Size(145, 70)
        '
        'btnBrowseTokens
        '
        Me.btnBrowseTokens.Name = "btnBrowseTokens"
        Me.btnBrowseTokens.Size = New System.Drawing.Size(144, 22)
        Me.btnBrowseTokens.Text = "Tokens"
        Me.btnBrowseTokens.ToolTipText = "Browse Text Tokens in this App"
        '
        'btnBrowseMacros
        '
        Me.btnBrowseMacros.Name = "btnBrowseMacros"
        Me.btnBrowseMacros.Size = New System.Drawing.Size(144, 22)
        Me.btnBrowseMacros.Text = "Local Macros"
        Me.btnBrowseMacros.ToolTipText = "Browse Macro files in the Application folder"
        '
        'btnBrowseFiles
        '
        Me.btnBrowseFiles.Name = "btnBrowseFiles"
        Me.btnBrowseFiles.Size = New System.Drawing.Size(144, 22)
        Me.btnBrowseFiles.Text = "Other files"
        Me.btnBrowseFiles.ToolTipText = "Browse all files in the Application folder"
        '
        'btnPwEncode
        '
        Me.btnPwEncode.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnPwEncode.Location = New System.Drawing.Point(93, 518)
        Me.btnPwEncode.Name = "btnPwEncode"
        Me.btnPwEncode.Size = New System.Drawing.Size(75, 23)
        Me.btnPwEncode.TabIndex = 21
        Me.btnPwEncode.Text = "PwEncode"
        Me.btnPwEncode.UseVisualStyleBackColor = True
        '
        'ElementEditorForm
        '
        Me.AcceptButton = Me.btnSave
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoValidate = System.Windows.Forms.AutoValidate.EnablePreventFocusChange
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(591, 551)
        Me.Controls.Add(Me.btnPwEncode)
        Me.Controls.Add(Me.btnBrowse)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.grpTopicInfo)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(409, 573)
        Me.Name = "ElementEditorForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Property Editor"
        Me.grpTopicInfo.ResumeLayout(False)
        Me.grpTopicInfo.PerformLayout()
        Me.mnuBrowse.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblElementTip As System.Windows.Forms.Label
    Friend WithEvents lblPropertyTip As System.Windows.Forms.Label
    Friend WithEvents lblValueTip As System.Windows.Forms.Label
    Friend WithEvents lblElement As System.Windows.Forms.Label
    Friend WithEvents lblProperty As System.Windows.Forms.Label
    Friend WithEvents lblValue As System.Windows.Forms.Label
    Friend WithEvents cboElement As System.Windows.Forms.ComboBox
    Friend WithEvents cboValue As System.Windows.Forms.ComboBox
    Friend WithEvents grpTopicInfo As System.Windows.Forms.GroupBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents LinkPaste As System.Windows.Forms.LinkLabel
    Friend WithEvents mnuBrowse As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents btnBrowseTokens As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnBrowseMacros As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnBrowseFiles As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents listProperty As System.Windows.Forms.ListBox
    Friend WithEvents btnPwEncode As System.Windows.Forms.Button
End Class
