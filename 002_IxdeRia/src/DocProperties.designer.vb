<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DocProperties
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DocProperties))
        Me.tabProperties = New System.Windows.Forms.TabControl()
        Me.TabStandard = New System.Windows.Forms.TabPage()
        Me.txtVersion = New System.Windows.Forms.TextBox()
        Me.lblVersionSlash = New System.Windows.Forms.Label()
        Me.txtTrackReference = New System.Windows.Forms.TextBox()
        Me.lblTRVersion = New System.Windows.Forms.Label()
        Me.txtDocType = New System.Windows.Forms.TextBox()
        Me.lblDocType = New System.Windows.Forms.Label()
        Me.txtDocClass = New System.Windows.Forms.TextBox()
        Me.lblDocClass = New System.Windows.Forms.Label()
        Me.txtDocDate = New System.Windows.Forms.TextBox()
        Me.lblDocDate = New System.Windows.Forms.Label()
        Me.txtDocName = New System.Windows.Forms.TextBox()
        Me.lblDocName = New System.Windows.Forms.Label()
        Me.TabFileInfo = New System.Windows.Forms.TabPage()
        Me.txtAccessedBy = New System.Windows.Forms.TextBox()
        Me.lblAccessedBy = New System.Windows.Forms.Label()
        Me.txtAccessedOn = New System.Windows.Forms.TextBox()
        Me.lblAccessedOn = New System.Windows.Forms.Label()
        Me.txtEnteredBy = New System.Windows.Forms.TextBox()
        Me.lblEnteredBy = New System.Windows.Forms.Label()
        Me.txtEnteredOn = New System.Windows.Forms.TextBox()
        Me.lblEnteredOn = New System.Windows.Forms.Label()
        Me.txtDocPath = New System.Windows.Forms.TextBox()
        Me.lblDocPath = New System.Windows.Forms.Label()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.txtCase = New System.Windows.Forms.TextBox()
        Me.lblCase = New System.Windows.Forms.Label()
        Me.txtCaseDescription = New System.Windows.Forms.TextBox()
        Me.lblCaseDescription = New System.Windows.Forms.Label()
        Me.tabProperties.SuspendLayout()
        Me.TabStandard.SuspendLayout()
        Me.TabFileInfo.SuspendLayout()
        Me.SuspendLayout()
        '
        'tabProperties
        '
        Me.tabProperties.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.tabProperties.Controls.Add(Me.TabStandard)
        Me.tabProperties.Controls.Add(Me.TabFileInfo)
        Me.tabProperties.Location = New System.Drawing.Point(2, 1)
        Me.tabProperties.Name = "tabProperties"
        Me.tabProperties.SelectedIndex = 0
        Me.tabProperties.Size = New System.Drawing.Size(624, 218)
        Me.tabProperties.TabIndex = 0
        '
        'TabStandard
        '
        Me.TabStandard.Controls.Add(Me.txtCaseDescription)
        Me.TabStandard.Controls.Add(Me.lblCaseDescription)
        Me.TabStandard.Controls.Add(Me.txtCase)
        Me.TabStandard.Controls.Add(Me.lblCase)
        Me.TabStandard.Controls.Add(Me.txtVersion)
        Me.TabStandard.Controls.Add(Me.lblVersionSlash)
        Me.TabStandard.Controls.Add(Me.txtTrackReference)
        Me.TabStandard.Controls.Add(Me.lblTRVersion)
        Me.TabStandard.Controls.Add(Me.txtDocType)
        Me.TabStandard.Controls.Add(Me.lblDocType)
        Me.TabStandard.Controls.Add(Me.txtDocClass)
        Me.TabStandard.Controls.Add(Me.lblDocClass)
        Me.TabStandard.Controls.Add(Me.txtDocDate)
        Me.TabStandard.Controls.Add(Me.lblDocDate)
        Me.TabStandard.Controls.Add(Me.txtDocName)
        Me.TabStandard.Controls.Add(Me.lblDocName)
        Me.TabStandard.Location = New System.Drawing.Point(4, 22)
        Me.TabStandard.Name = "TabStandard"
        Me.TabStandard.Padding = New System.Windows.Forms.Padding(3)
        Me.TabStandard.Size = New System.Drawing.Size(616, 192)
        Me.TabStandard.TabIndex = 0
        Me.TabStandard.Text = "Details"
        Me.TabStandard.UseVisualStyleBackColor = True
        '
        'txtVersion
        '
        Me.txtVersion.BackColor = System.Drawing.SystemColors.Info
        Me.txtVersion.Location = New System.Drawing.Point(258, 113)
        Me.txtVersion.Name = "txtVersion"
        Me.txtVersion.ReadOnly = True
        Me.txtVersion.Size = New System.Drawing.Size(42, 20)
        Me.txtVersion.TabIndex = 11
        Me.txtVersion.TabStop = False
        '
        'lblVersionSlash
        '
        Me.lblVersionSlash.Location = New System.Drawing.Point(239, 116)
        Me.lblVersionSlash.Name = "lblVersionSlash"
        Me.lblVersionSlash.Size = New System.Drawing.Size(13, 17)
        Me.lblVersionSlash.TabIndex = 10
        Me.lblVersionSlash.Text = "/"
        Me.lblVersionSlash.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtTrackReference
        '
        Me.txtTrackReference.BackColor = System.Drawing.SystemColors.Info
        Me.txtTrackReference.Location = New System.Drawing.Point(158, 113)
        Me.txtTrackReference.Name = "txtTrackReference"
        Me.txtTrackReference.ReadOnly = True
        Me.txtTrackReference.Size = New System.Drawing.Size(75, 20)
        Me.txtTrackReference.TabIndex = 9
        Me.txtTrackReference.TabStop = False
        Me.txtTrackReference.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblTRVersion
        '
        Me.lblTRVersion.Location = New System.Drawing.Point(6, 116)
        Me.lblTRVersion.Name = "lblTRVersion"
        Me.lblTRVersion.Size = New System.Drawing.Size(146, 17)
        Me.lblTRVersion.TabIndex = 8
        Me.lblTRVersion.Text = "Track Reference / Version:"
        Me.lblTRVersion.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtDocType
        '
        Me.txtDocType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDocType.BackColor = System.Drawing.SystemColors.Info
        Me.txtDocType.Location = New System.Drawing.Point(158, 87)
        Me.txtDocType.Name = "txtDocType"
        Me.txtDocType.ReadOnly = True
        Me.txtDocType.Size = New System.Drawing.Size(449, 20)
        Me.txtDocType.TabIndex = 7
        Me.txtDocType.TabStop = False
        '
        'lblDocType
        '
        Me.lblDocType.Location = New System.Drawing.Point(6, 90)
        Me.lblDocType.Name = "lblDocType"
        Me.lblDocType.Size = New System.Drawing.Size(146, 17)
        Me.lblDocType.TabIndex = 6
        Me.lblDocType.Text = "Document Type:"
        Me.lblDocType.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtDocClass
        '
        Me.txtDocClass.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDocClass.BackColor = System.Drawing.SystemColors.Info
        Me.txtDocClass.Location = New System.Drawing.Point(158, 61)
        Me.txtDocClass.Name = "txtDocClass"
        Me.txtDocClass.ReadOnly = True
        Me.txtDocClass.Size = New System.Drawing.Size(449, 20)
        Me.txtDocClass.TabIndex = 5
        Me.txtDocClass.TabStop = False
        '
        'lblDocClass
        '
        Me.lblDocClass.Location = New System.Drawing.Point(6, 64)
        Me.lblDocClass.Name = "lblDocClass"
        Me.lblDocClass.Size = New System.Drawing.Size(146, 17)
        Me.lblDocClass.TabIndex = 4
        Me.lblDocClass.Text = "Document Class:"
        Me.lblDocClass.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtDocDate
        '
        Me.txtDocDate.BackColor = System.Drawing.SystemColors.Info
        Me.txtDocDate.Location = New System.Drawing.Point(158, 35)
        Me.txtDocDate.Name = "txtDocDate"
        Me.txtDocDate.ReadOnly = True
        Me.txtDocDate.Size = New System.Drawing.Size(142, 20)
        Me.txtDocDate.TabIndex = 3
        Me.txtDocDate.TabStop = False
        '
        'lblDocDate
        '
        Me.lblDocDate.Location = New System.Drawing.Point(6, 38)
        Me.lblDocDate.Name = "lblDocDate"
        Me.lblDocDate.Size = New System.Drawing.Size(146, 17)
        Me.lblDocDate.TabIndex = 2
        Me.lblDocDate.Text = "Document Date:"
        Me.lblDocDate.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtDocName
        '
        Me.txtDocName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDocName.BackColor = System.Drawing.SystemColors.Info
        Me.txtDocName.Location = New System.Drawing.Point(158, 9)
        Me.txtDocName.Name = "txtDocName"
        Me.txtDocName.ReadOnly = True
        Me.txtDocName.Size = New System.Drawing.Size(449, 20)
        Me.txtDocName.TabIndex = 1
        Me.txtDocName.TabStop = False
        '
        'lblDocName
        '
        Me.lblDocName.Location = New System.Drawing.Point(6, 12)
        Me.lblDocName.Name = "lblDocName"
        Me.lblDocName.Size = New System.Drawing.Size(146, 17)
        Me.lblDocName.TabIndex = 0
        Me.lblDocName.Text = "Document Name:"
        Me.lblDocName.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'TabFileInfo
        '
        Me.TabFileInfo.Controls.Add(Me.txtAccessedBy)
        Me.TabFileInfo.Controls.Add(Me.lblAccessedBy)
        Me.TabFileInfo.Controls.Add(Me.txtAccessedOn)
        Me.TabFileInfo.Controls.Add(Me.lblAccessedOn)
        Me.TabFileInfo.Controls.Add(Me.txtEnteredBy)
        Me.TabFileInfo.Controls.Add(Me.lblEnteredBy)
        Me.TabFileInfo.Controls.Add(Me.txtEnteredOn)
        Me.TabFileInfo.Controls.Add(Me.lblEnteredOn)
        Me.TabFileInfo.Controls.Add(Me.txtDocPath)
        Me.TabFileInfo.Controls.Add(Me.lblDocPath)
        Me.TabFileInfo.Location = New System.Drawing.Point(4, 22)
        Me.TabFileInfo.Name = "TabFileInfo"
        Me.TabFileInfo.Padding = New System.Windows.Forms.Padding(3)
        Me.TabFileInfo.Size = New System.Drawing.Size(616, 142)
        Me.TabFileInfo.TabIndex = 1
        Me.TabFileInfo.Text = "File Information"
        Me.TabFileInfo.UseVisualStyleBackColor = True
        '
        'txtAccessedBy
        '
        Me.txtAccessedBy.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAccessedBy.BackColor = System.Drawing.SystemColors.Info
        Me.txtAccessedBy.Location = New System.Drawing.Point(158, 113)
        Me.txtAccessedBy.Name = "txtAccessedBy"
        Me.txtAccessedBy.ReadOnly = True
        Me.txtAccessedBy.Size = New System.Drawing.Size(449, 20)
        Me.txtAccessedBy.TabIndex = 11
        Me.txtAccessedBy.TabStop = False
        '
        'lblAccessedBy
        '
        Me.lblAccessedBy.Location = New System.Drawing.Point(6, 116)
        Me.lblAccessedBy.Name = "lblAccessedBy"
        Me.lblAccessedBy.Size = New System.Drawing.Size(146, 17)
        Me.lblAccessedBy.TabIndex = 10
        Me.lblAccessedBy.Text = "Accessed By:"
        Me.lblAccessedBy.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtAccessedOn
        '
        Me.txtAccessedOn.BackColor = System.Drawing.SystemColors.Info
        Me.txtAccessedOn.Location = New System.Drawing.Point(158, 87)
        Me.txtAccessedOn.Name = "txtAccessedOn"
        Me.txtAccessedOn.ReadOnly = True
        Me.txtAccessedOn.Size = New System.Drawing.Size(142, 20)
        Me.txtAccessedOn.TabIndex = 9
        Me.txtAccessedOn.TabStop = False
        '
        'lblAccessedOn
        '
        Me.lblAccessedOn.Location = New System.Drawing.Point(6, 90)
        Me.lblAccessedOn.Name = "lblAccessedOn"
        Me.lblAccessedOn.Size = New System.Drawing.Size(146, 17)
        Me.lblAccessedOn.TabIndex = 8
        Me.lblAccessedOn.Text = "Accessed On:"
        Me.lblAccessedOn.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtEnteredBy
        '
        Me.txtEnteredBy.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtEnteredBy.BackColor = System.Drawing.SystemColors.Info
        Me.txtEnteredBy.Location = New System.Drawing.Point(158, 61)
        Me.txtEnteredBy.Name = "txtEnteredBy"
        Me.txtEnteredBy.ReadOnly = True
        Me.txtEnteredBy.Size = New System.Drawing.Size(449, 20)
        Me.txtEnteredBy.TabIndex = 7
        Me.txtEnteredBy.TabStop = False
        '
        'lblEnteredBy
        '
        Me.lblEnteredBy.Location = New System.Drawing.Point(6, 64)
        Me.lblEnteredBy.Name = "lblEnteredBy"
        Me.lblEnteredBy.Size = New System.Drawing.Size(146, 17)
        Me.lblEnteredBy.TabIndex = 6
        Me.lblEnteredBy.Text = "Entered By:"
        Me.lblEnteredBy.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtEnteredOn
        '
        Me.txtEnteredOn.BackColor = System.Drawing.SystemColors.Info
        Me.txtEnteredOn.Location = New System.Drawing.Point(158, 35)
        Me.txtEnteredOn.Name = "txtEnteredOn"
        Me.txtEnteredOn.ReadOnly = True
        Me.txtEnteredOn.Size = New System.Drawing.Size(142, 20)
        Me.txtEnteredOn.TabIndex = 5
        Me.txtEnteredOn.TabStop = False
        '
        'lblEnteredOn
        '
        Me.lblEnteredOn.Location = New System.Drawing.Point(6, 38)
        Me.lblEnteredOn.Name = "lblEnteredOn"
        Me.lblEnteredOn.Size = New System.Drawing.Size(146, 17)
        Me.lblEnteredOn.TabIndex = 4
        Me.lblEnteredOn.Text = "Entered On:"
        Me.lblEnteredOn.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtDocPath
        '
        Me.txtDocPath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDocPath.BackColor = System.Drawing.SystemColors.Info
        Me.txtDocPath.Location = New System.Drawing.Point(158, 9)
        Me.txtDocPath.Name = "txtDocPath"
        Me.txtDocPath.ReadOnly = True
        Me.txtDocPath.Size = New System.Drawing.Size(449, 20)
        Me.txtDocPath.TabIndex = 3
        Me.txtDocPath.TabStop = False
        '
        'lblDocPath
        '
        Me.lblDocPath.Location = New System.Drawing.Point(6, 12)
        Me.lblDocPath.Name = "lblDocPath"
        Me.lblDocPath.Size = New System.Drawing.Size(146, 17)
        Me.lblDocPath.TabIndex = 2
        Me.lblDocPath.Text = "Document Path:"
        Me.lblDocPath.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'btnOk
        '
        Me.btnOk.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btnOk.Location = New System.Drawing.Point(259, 225)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(101, 31)
        Me.btnOk.TabIndex = 1
        Me.btnOk.Text = "Ok"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'txtCase
        '
        Me.txtCase.BackColor = System.Drawing.SystemColors.Info
        Me.txtCase.Location = New System.Drawing.Point(158, 139)
        Me.txtCase.Name = "txtCase"
        Me.txtCase.ReadOnly = True
        Me.txtCase.Size = New System.Drawing.Size(142, 20)
        Me.txtCase.TabIndex = 13
        Me.txtCase.TabStop = False
        '
        'lblCase
        '
        Me.lblCase.Location = New System.Drawing.Point(6, 142)
        Me.lblCase.Name = "lblCase"
        Me.lblCase.Size = New System.Drawing.Size(146, 17)
        Me.lblCase.TabIndex = 12
        Me.lblCase.Text = "Case:"
        Me.lblCase.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtCaseDescription
        '
        Me.txtCaseDescription.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtCaseDescription.BackColor = System.Drawing.SystemColors.Info
        Me.txtCaseDescription.Location = New System.Drawing.Point(158, 165)
        Me.txtCaseDescription.Multiline = True
        Me.txtCaseDescription.Name = "txtCaseDescription"
        Me.txtCaseDescription.ReadOnly = True
        Me.txtCaseDescription.Size = New System.Drawing.Size(449, 20)
        Me.txtCaseDescription.TabIndex = 15
        Me.txtCaseDescription.TabStop = False
        '
        'lblCaseDescription
        '
        Me.lblCaseDescription.Location = New System.Drawing.Point(6, 168)
        Me.lblCaseDescription.Name = "lblCaseDescription"
        Me.lblCaseDescription.Size = New System.Drawing.Size(146, 17)
        Me.lblCaseDescription.TabIndex = 14
        Me.lblCaseDescription.Text = "Description:"
        Me.lblCaseDescription.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'DocProperties
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(625, 261)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.tabProperties)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DocProperties"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Properties"
        Me.tabProperties.ResumeLayout(False)
        Me.TabStandard.ResumeLayout(False)
        Me.TabStandard.PerformLayout()
        Me.TabFileInfo.ResumeLayout(False)
        Me.TabFileInfo.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tabProperties As System.Windows.Forms.TabControl
    Friend WithEvents TabStandard As System.Windows.Forms.TabPage
    Friend WithEvents TabFileInfo As System.Windows.Forms.TabPage
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents txtDocName As System.Windows.Forms.TextBox
    Friend WithEvents lblDocName As System.Windows.Forms.Label
    Friend WithEvents txtDocDate As System.Windows.Forms.TextBox
    Friend WithEvents lblDocDate As System.Windows.Forms.Label
    Friend WithEvents txtDocClass As System.Windows.Forms.TextBox
    Friend WithEvents lblDocClass As System.Windows.Forms.Label
    Friend WithEvents txtDocType As System.Windows.Forms.TextBox
    Friend WithEvents lblDocType As System.Windows.Forms.Label
    Friend WithEvents txtTrackReference As System.Windows.Forms.TextBox
    Friend WithEvents lblTRVersion As System.Windows.Forms.Label
    Friend WithEvents lblVersionSlash As System.Windows.Forms.Label
    Friend WithEvents txtVersion As System.Windows.Forms.TextBox
    Friend WithEvents txtDocPath As System.Windows.Forms.TextBox
    Friend WithEvents lblDocPath As System.Windows.Forms.Label
    Friend WithEvents txtEnteredOn As System.Windows.Forms.TextBox
    Friend WithEvents lblEnteredOn As System.Windows.Forms.Label
    Friend WithEvents txtEnteredBy As System.Windows.Forms.TextBox
    Friend WithEvents lblEnteredBy As System.Windows.Forms.Label
    Friend WithEvents txtAccessedBy As System.Windows.Forms.TextBox
    Friend WithEvents lblAccessedBy As System.Windows.Forms.Label
    Friend WithEvents txtAccessedOn As System.Windows.Forms.TextBox
    Friend WithEvents lblAccessedOn As System.Windows.Forms.Label
    Friend WithEvents txtCaseDescription As System.Windows.Forms.TextBox
    Friend WithEvents lblCaseDescription As System.Windows.Forms.Label
    Friend WithEvents txtCase As System.Windows.Forms.TextBox
    Friend WithEvents lblCase As System.Windows.Forms.Label
End Class
