<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class OptionsForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(OptionsForm))
        Me.BtnOK = New System.Windows.Forms.Button()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.lstApps = New System.Windows.Forms.CheckedListBox()
        Me.linkMyAppsFolder = New System.Windows.Forms.LinkLabel()
        Me.btnBrowseAppsFolder = New System.Windows.Forms.Button()
        Me.grpAppsFolder = New System.Windows.Forms.GroupBox()
        Me.grpApps = New System.Windows.Forms.GroupBox()
        Me.chkEnableAll = New System.Windows.Forms.CheckBox()
        Me.chkInstallUnsignedApps = New System.Windows.Forms.CheckBox()
        Me.chkAutoInstallApps = New System.Windows.Forms.CheckBox()
        Me.lblAppTip = New System.Windows.Forms.Label()
        Me.chkDisableUnloadableApps = New System.Windows.Forms.CheckBox()
        Me.chkAppLoadEvents = New System.Windows.Forms.CheckBox()
        Me.grpDeveloper = New System.Windows.Forms.GroupBox()
        Me.lblPreviousBuilds = New System.Windows.Forms.Label()
        Me.updPreviousBuilds = New System.Windows.Forms.NumericUpDown()
        Me.chkEditPropertiesOnInsert = New System.Windows.Forms.CheckBox()
        Me.chkPeriodicEvents = New System.Windows.Forms.CheckBox()
        Me.lblLoggingHistory = New System.Windows.Forms.Label()
        Me.updLoggingHistory = New System.Windows.Forms.NumericUpDown()
        Me.lblLoggingLevel = New System.Windows.Forms.Label()
        Me.updLoggingLevel = New System.Windows.Forms.NumericUpDown()
        Me.btnReset = New System.Windows.Forms.Button()
        Me.grpExtended = New System.Windows.Forms.GroupBox()
        Me.lblLoadRate = New System.Windows.Forms.Label()
        Me.updLoadRate = New System.Windows.Forms.NumericUpDown()
        Me.btnAbout = New System.Windows.Forms.Button()
        Me.grpAppsFolder.SuspendLayout()
        Me.grpApps.SuspendLayout()
        Me.grpDeveloper.SuspendLayout()
        CType(Me.updPreviousBuilds, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updLoggingHistory, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updLoggingLevel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpExtended.SuspendLayout()
        CType(Me.updLoadRate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BtnOK
        '
        resources.ApplyResources(Me.BtnOK, "BtnOK")
        Me.BtnOK.Name = "BtnOK"
        Me.BtnOK.UseVisualStyleBackColor = True
        '
        'BtnCancel
        '
        resources.ApplyResources(Me.BtnCancel, "BtnCancel")
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'lstApps
        '
        resources.ApplyResources(Me.lstApps, "lstApps")
        Me.lstApps.FormattingEnabled = True
        Me.lstApps.Name = "lstApps"
        '
        'linkMyAppsFolder
        '
        resources.ApplyResources(Me.linkMyAppsFolder, "linkMyAppsFolder")
        Me.linkMyAppsFolder.Name = "linkMyAppsFolder"
        Me.linkMyAppsFolder.TabStop = True
        '
        'btnBrowseAppsFolder
        '
        resources.ApplyResources(Me.btnBrowseAppsFolder, "btnBrowseAppsFolder")
        Me.btnBrowseAppsFolder.Name = "btnBrowseAppsFolder"
        Me.btnBrowseAppsFolder.UseVisualStyleBackColor = True
        '
        'grpAppsFolder
        '
        resources.ApplyResources(Me.grpAppsFolder, "grpAppsFolder")
        Me.grpAppsFolder.Controls.Add(Me.linkMyAppsFolder)
        Me.grpAppsFolder.Controls.Add(Me.btnBrowseAppsFolder)
        Me.grpAppsFolder.Name = "grpAppsFolder"
        Me.grpAppsFolder.TabStop = False
        '
        'grpApps
        '
        resources.ApplyResources(Me.grpApps, "grpApps")
        Me.grpApps.Controls.Add(Me.chkEnableAll)
        Me.grpApps.Controls.Add(Me.chkInstallUnsignedApps)
        Me.grpApps.Controls.Add(Me.chkAutoInstallApps)
        Me.grpApps.Controls.Add(Me.lblAppTip)
        Me.grpApps.Controls.Add(Me.chkDisableUnloadableApps)
        Me.grpApps.Controls.Add(Me.chkAppLoadEvents)
        Me.grpApps.Controls.Add(Me.lstApps)
        Me.grpApps.Name = "grpApps"
        Me.grpApps.TabStop = False
        '
        'chkEnableAll
        '
        resources.ApplyResources(Me.chkEnableAll, "chkEnableAll")
        Me.chkEnableAll.Name = "chkEnableAll"
        Me.chkEnableAll.UseVisualStyleBackColor = True
        '
        'chkInstallUnsignedApps
        '
        resources.ApplyResources(Me.chkInstallUnsignedApps, "chkInstallUnsignedApps")
        Me.chkInstallUnsignedApps.Name = "chkInstallUnsignedApps"
        Me.chkInstallUnsignedApps.UseVisualStyleBackColor = True
        '
        'chkAutoInstallApps
        '
        resources.ApplyResources(Me.chkAutoInstallApps, "chkAutoInstallApps")
        Me.chkAutoInstallApps.Name = "chkAutoInstallApps"
        Me.chkAutoInstallApps.UseVisualStyleBackColor = True
        '
        'lblAppTip
        '
        resources.ApplyResources(Me.lblAppTip, "lblAppTip")
        Me.lblAppTip.Name = "lblAppTip"
        '
        'chkDisableUnloadableApps
        '
        resources.ApplyResources(Me.chkDisableUnloadableApps, "chkDisableUnloadableApps")
        Me.chkDisableUnloadableApps.Name = "chkDisableUnloadableApps"
        Me.chkDisableUnloadableApps.UseVisualStyleBackColor = True
        '
        'chkAppLoadEvents
        '
        resources.ApplyResources(Me.chkAppLoadEvents, "chkAppLoadEvents")
        Me.chkAppLoadEvents.Name = "chkAppLoadEvents"
        Me.chkAppLoadEvents.UseVisualStyleBackColor = True
        '
        'grpDeveloper
        '
        resources.ApplyResources(Me.grpDeveloper, "grpDeveloper")
        Me.grpDeveloper.Controls.Add(Me.lblPreviousBuilds)
        Me.grpDeveloper.Controls.Add(Me.updPreviousBuilds)
        Me.grpDeveloper.Controls.Add(Me.chkEditPropertiesOnInsert)
        Me.grpDeveloper.Name = "grpDeveloper"
        Me.grpDeveloper.TabStop = False
        '
        'lblPreviousBuilds
        '
        resources.ApplyResources(Me.lblPreviousBuilds, "lblPreviousBuilds")
        Me.lblPreviousBuilds.Name = "lblPreviousBuilds"
        '
        'updPreviousBuilds
        '
        resources.ApplyResources(Me.updPreviousBuilds, "updPreviousBuilds")
        Me.updPreviousBuilds.Maximum = New Decimal(New Integer() {9, 0, 0, 0})
        Me.updPreviousBuilds.Name = "updPreviousBuilds"
        '
        'chkEditPropertiesOnInsert
        '
        resources.ApplyResources(Me.chkEditPropertiesOnInsert, "chkEditPropertiesOnInsert")
        Me.chkEditPropertiesOnInsert.Name = "chkEditPropertiesOnInsert"
        Me.chkEditPropertiesOnInsert.UseVisualStyleBackColor = True
        '
        'chkPeriodicEvents
        '
        resources.ApplyResources(Me.chkPeriodicEvents, "chkPeriodicEvents")
        Me.chkPeriodicEvents.Name = "chkPeriodicEvents"
        Me.chkPeriodicEvents.UseVisualStyleBackColor = True
        '
        'lblLoggingHistory
        '
        resources.ApplyResources(Me.lblLoggingHistory, "lblLoggingHistory")
        Me.lblLoggingHistory.Name = "lblLoggingHistory"
        '
        'updLoggingHistory
        '
        resources.ApplyResources(Me.updLoggingHistory, "updLoggingHistory")
        Me.updLoggingHistory.Maximum = New Decimal(New Integer() {9, 0, 0, 0})
        Me.updLoggingHistory.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.updLoggingHistory.Name = "updLoggingHistory"
        Me.updLoggingHistory.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lblLoggingLevel
        '
        resources.ApplyResources(Me.lblLoggingLevel, "lblLoggingLevel")
        Me.lblLoggingLevel.Name = "lblLoggingLevel"
        '
        'updLoggingLevel
        '
        resources.ApplyResources(Me.updLoggingLevel, "updLoggingLevel")
        Me.updLoggingLevel.Maximum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.updLoggingLevel.Name = "updLoggingLevel"
        '
        'btnReset
        '
        resources.ApplyResources(Me.btnReset, "btnReset")
        Me.btnReset.Name = "btnReset"
        Me.btnReset.UseVisualStyleBackColor = True
        '
        'grpExtended
        '
        resources.ApplyResources(Me.grpExtended, "grpExtended")
        Me.grpExtended.Controls.Add(Me.lblLoadRate)
        Me.grpExtended.Controls.Add(Me.updLoadRate)
        Me.grpExtended.Controls.Add(Me.lblLoggingHistory)
        Me.grpExtended.Controls.Add(Me.chkPeriodicEvents)
        Me.grpExtended.Controls.Add(Me.updLoggingHistory)
        Me.grpExtended.Controls.Add(Me.lblLoggingLevel)
        Me.grpExtended.Controls.Add(Me.updLoggingLevel)
        Me.grpExtended.Name = "grpExtended"
        Me.grpExtended.TabStop = False
        '
        'lblLoadRate
        '
        resources.ApplyResources(Me.lblLoadRate, "lblLoadRate")
        Me.lblLoadRate.Name = "lblLoadRate"
        '
        'updLoadRate
        '
        resources.ApplyResources(Me.updLoadRate, "updLoadRate")
        Me.updLoadRate.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.updLoadRate.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.updLoadRate.Name = "updLoadRate"
        Me.updLoadRate.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'btnAbout
        '
        resources.ApplyResources(Me.btnAbout, "btnAbout")
        Me.btnAbout.Name = "btnAbout"
        Me.btnAbout.UseVisualStyleBackColor = True
        '
        'OptionsForm
        '
        Me.AcceptButton = Me.BtnOK
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.CancelButton = Me.BtnCancel
        Me.Controls.Add(Me.btnAbout)
        Me.Controls.Add(Me.grpExtended)
        Me.Controls.Add(Me.btnReset)
        Me.Controls.Add(Me.grpDeveloper)
        Me.Controls.Add(Me.grpApps)
        Me.Controls.Add(Me.grpAppsFolder)
        Me.Controls.Add(Me.BtnCancel)
        Me.Controls.Add(Me.BtnOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "OptionsForm"
        Me.grpAppsFolder.ResumeLayout(False)
        Me.grpApps.ResumeLayout(False)
        Me.grpApps.PerformLayout()
        Me.grpDeveloper.ResumeLayout(False)
        Me.grpDeveloper.PerformLayout()
        CType(Me.updPreviousBuilds, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updLoggingHistory, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updLoggingLevel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpExtended.ResumeLayout(False)
        CType(Me.updLoadRate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents BtnOK As Button
    Friend WithEvents BtnCancel As Button
    Friend WithEvents lstApps As CheckedListBox
    Friend WithEvents linkMyAppsFolder As LinkLabel
    Friend WithEvents btnBrowseAppsFolder As Button
    Friend WithEvents grpAppsFolder As GroupBox
    Friend WithEvents grpApps As GroupBox
    Friend WithEvents grpDeveloper As GroupBox
    Friend WithEvents chkEditPropertiesOnInsert As CheckBox
    Friend WithEvents chkAppLoadEvents As CheckBox
    Friend WithEvents btnReset As Button
    Friend WithEvents chkDisableUnloadableApps As CheckBox
    Friend WithEvents lblAppTip As Label
    Friend WithEvents chkAutoInstallApps As CheckBox
    Friend WithEvents chkInstallUnsignedApps As CheckBox
    Friend WithEvents lblPreviousBuilds As Label
    Friend WithEvents updPreviousBuilds As NumericUpDown
    Friend WithEvents lblLoggingLevel As Label
    Friend WithEvents updLoggingLevel As NumericUpDown
    Friend WithEvents lblLoggingHistory As Label
    Private WithEvents updLoggingHistory As NumericUpDown
    Friend WithEvents chkPeriodicEvents As CheckBox
    Friend WithEvents grpExtended As GroupBox
    Friend WithEvents chkEnableAll As CheckBox
    Friend WithEvents lblLoadRate As Label
    Private WithEvents updLoadRate As NumericUpDown
    Friend WithEvents btnAbout As Button
End Class
