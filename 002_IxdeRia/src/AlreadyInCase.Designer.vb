<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AlreadyInCase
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
        Me.lblExplain = New System.Windows.Forms.Label()
        Me.lblDocName = New System.Windows.Forms.Label()
        Me.txtDocName = New System.Windows.Forms.TextBox()
        Me.txtDocPath = New System.Windows.Forms.TextBox()
        Me.lblDocPath = New System.Windows.Forms.Label()
        Me.lblTrackRef = New System.Windows.Forms.Label()
        Me.txtTrackRef = New System.Windows.Forms.TextBox()
        Me.txtCase = New System.Windows.Forms.TextBox()
        Me.lblCase = New System.Windows.Forms.Label()
        Me.txtAction = New System.Windows.Forms.TextBox()
        Me.lblAction = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnSaveNew = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnSaveExisting = New System.Windows.Forms.Button()
        Me.btnSaveNewVersion = New System.Windows.Forms.Button()
        Me.tbVersionComment = New System.Windows.Forms.TextBox()
        Me.lblVersionComment = New System.Windows.Forms.Label()
        Me.btnNewVersionOK = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblExplain
        '
        Me.lblExplain.AutoSize = True
        Me.lblExplain.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblExplain.Location = New System.Drawing.Point(13, 13)
        Me.lblExplain.Name = "lblExplain"
        Me.lblExplain.Size = New System.Drawing.Size(339, 17)
        Me.lblExplain.TabIndex = 0
        Me.lblExplain.Text = "A matching document was found in the Case system."
        '
        'lblDocName
        '
        Me.lblDocName.AutoSize = True
        Me.lblDocName.Location = New System.Drawing.Point(13, 45)
        Me.lblDocName.Name = "lblDocName"
        Me.lblDocName.Size = New System.Drawing.Size(90, 13)
        Me.lblDocName.TabIndex = 1
        Me.lblDocName.Text = "Document Name:"
        '
        'txtDocName
        '
        Me.txtDocName.BackColor = System.Drawing.SystemColors.Info
        Me.txtDocName.Location = New System.Drawing.Point(127, 42)
        Me.txtDocName.Name = "txtDocName"
        Me.txtDocName.ReadOnly = True
        Me.txtDocName.Size = New System.Drawing.Size(613, 20)
        Me.txtDocName.TabIndex = 2
        Me.txtDocName.TabStop = False
        '
        'txtDocPath
        '
        Me.txtDocPath.BackColor = System.Drawing.SystemColors.Info
        Me.txtDocPath.Location = New System.Drawing.Point(127, 68)
        Me.txtDocPath.Name = "txtDocPath"
        Me.txtDocPath.ReadOnly = True
        Me.txtDocPath.Size = New System.Drawing.Size(613, 20)
        Me.txtDocPath.TabIndex = 4
        Me.txtDocPath.TabStop = False
        '
        'lblDocPath
        '
        Me.lblDocPath.AutoSize = True
        Me.lblDocPath.Location = New System.Drawing.Point(13, 71)
        Me.lblDocPath.Name = "lblDocPath"
        Me.lblDocPath.Size = New System.Drawing.Size(84, 13)
        Me.lblDocPath.TabIndex = 3
        Me.lblDocPath.Text = "Document Path:"
        '
        'lblTrackRef
        '
        Me.lblTrackRef.AutoSize = True
        Me.lblTrackRef.Location = New System.Drawing.Point(13, 98)
        Me.lblTrackRef.Name = "lblTrackRef"
        Me.lblTrackRef.Size = New System.Drawing.Size(91, 13)
        Me.lblTrackRef.TabIndex = 5
        Me.lblTrackRef.Text = "Track Reference:"
        '
        'txtTrackRef
        '
        Me.txtTrackRef.BackColor = System.Drawing.SystemColors.Info
        Me.txtTrackRef.Location = New System.Drawing.Point(127, 95)
        Me.txtTrackRef.Name = "txtTrackRef"
        Me.txtTrackRef.ReadOnly = True
        Me.txtTrackRef.Size = New System.Drawing.Size(128, 20)
        Me.txtTrackRef.TabIndex = 6
        Me.txtTrackRef.TabStop = False
        '
        'txtCase
        '
        Me.txtCase.BackColor = System.Drawing.SystemColors.Info
        Me.txtCase.Location = New System.Drawing.Point(127, 121)
        Me.txtCase.Name = "txtCase"
        Me.txtCase.ReadOnly = True
        Me.txtCase.Size = New System.Drawing.Size(613, 20)
        Me.txtCase.TabIndex = 8
        Me.txtCase.TabStop = False
        '
        'lblCase
        '
        Me.lblCase.AutoSize = True
        Me.lblCase.Location = New System.Drawing.Point(13, 124)
        Me.lblCase.Name = "lblCase"
        Me.lblCase.Size = New System.Drawing.Size(34, 13)
        Me.lblCase.TabIndex = 7
        Me.lblCase.Text = "Case:"
        '
        'txtAction
        '
        Me.txtAction.BackColor = System.Drawing.SystemColors.Info
        Me.txtAction.Location = New System.Drawing.Point(127, 147)
        Me.txtAction.Name = "txtAction"
        Me.txtAction.ReadOnly = True
        Me.txtAction.Size = New System.Drawing.Size(613, 20)
        Me.txtAction.TabIndex = 10
        Me.txtAction.TabStop = False
        '
        'lblAction
        '
        Me.lblAction.AutoSize = True
        Me.lblAction.Location = New System.Drawing.Point(13, 150)
        Me.lblAction.Name = "lblAction"
        Me.lblAction.Size = New System.Drawing.Size(40, 13)
        Me.lblAction.TabIndex = 9
        Me.lblAction.Text = "Action:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(13, 191)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(165, 17)
        Me.Label1.TabIndex = 11
        Me.Label1.Text = "What do you want to do?"
        '
        'btnSaveNew
        '
        Me.btnSaveNew.Location = New System.Drawing.Point(12, 211)
        Me.btnSaveNew.Name = "btnSaveNew"
        Me.btnSaveNew.Size = New System.Drawing.Size(157, 27)
        Me.btnSaveNew.TabIndex = 12
        Me.btnSaveNew.Text = "Save a New copy to Case"
        Me.btnSaveNew.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(642, 211)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(98, 27)
        Me.btnCancel.TabIndex = 14
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnSaveExisting
        '
        Me.btnSaveExisting.Location = New System.Drawing.Point(175, 211)
        Me.btnSaveExisting.Name = "btnSaveExisting"
        Me.btnSaveExisting.Size = New System.Drawing.Size(157, 27)
        Me.btnSaveExisting.TabIndex = 13
        Me.btnSaveExisting.Text = "Save the existing document"
        Me.btnSaveExisting.UseVisualStyleBackColor = True
        '
        'btnSaveNewVersion
        '
        Me.btnSaveNewVersion.Location = New System.Drawing.Point(338, 211)
        Me.btnSaveNewVersion.Name = "btnSaveNewVersion"
        Me.btnSaveNewVersion.Size = New System.Drawing.Size(211, 27)
        Me.btnSaveNewVersion.TabIndex = 15
        Me.btnSaveNewVersion.Text = "Save a new Version of this document"
        Me.btnSaveNewVersion.UseVisualStyleBackColor = True
        '
        'tbVersionComment
        '
        Me.tbVersionComment.Location = New System.Drawing.Point(338, 244)
        Me.tbVersionComment.Multiline = True
        Me.tbVersionComment.Name = "tbVersionComment"
        Me.tbVersionComment.Size = New System.Drawing.Size(298, 94)
        Me.tbVersionComment.TabIndex = 16
        Me.tbVersionComment.Visible = False
        '
        'lblVersionComment
        '
        Me.lblVersionComment.AutoSize = True
        Me.lblVersionComment.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVersionComment.Location = New System.Drawing.Point(261, 245)
        Me.lblVersionComment.Name = "lblVersionComment"
        Me.lblVersionComment.Size = New System.Drawing.Size(71, 17)
        Me.lblVersionComment.TabIndex = 17
        Me.lblVersionComment.Text = "Comment:"
        Me.lblVersionComment.Visible = False
        '
        'btnNewVersionOK
        '
        Me.btnNewVersionOK.Location = New System.Drawing.Point(642, 311)
        Me.btnNewVersionOK.Name = "btnNewVersionOK"
        Me.btnNewVersionOK.Size = New System.Drawing.Size(98, 27)
        Me.btnNewVersionOK.TabIndex = 18
        Me.btnNewVersionOK.Text = "Ok"
        Me.btnNewVersionOK.UseVisualStyleBackColor = True
        Me.btnNewVersionOK.Visible = False
        '
        'AlreadyInCase
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(752, 247)
        Me.Controls.Add(Me.btnNewVersionOK)
        Me.Controls.Add(Me.lblVersionComment)
        Me.Controls.Add(Me.tbVersionComment)
        Me.Controls.Add(Me.btnSaveNewVersion)
        Me.Controls.Add(Me.btnSaveExisting)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSaveNew)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtAction)
        Me.Controls.Add(Me.lblAction)
        Me.Controls.Add(Me.txtCase)
        Me.Controls.Add(Me.lblCase)
        Me.Controls.Add(Me.txtTrackRef)
        Me.Controls.Add(Me.lblTrackRef)
        Me.Controls.Add(Me.txtDocPath)
        Me.Controls.Add(Me.lblDocPath)
        Me.Controls.Add(Me.txtDocName)
        Me.Controls.Add(Me.lblDocName)
        Me.Controls.Add(Me.lblExplain)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AlreadyInCase"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Document may already be in Case"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblExplain As System.Windows.Forms.Label
    Friend WithEvents lblDocName As System.Windows.Forms.Label
    Friend WithEvents txtDocName As System.Windows.Forms.TextBox
    Friend WithEvents txtDocPath As System.Windows.Forms.TextBox
    Friend WithEvents lblDocPath As System.Windows.Forms.Label
    Friend WithEvents lblTrackRef As System.Windows.Forms.Label
    Friend WithEvents txtTrackRef As System.Windows.Forms.TextBox
    Friend WithEvents txtCase As System.Windows.Forms.TextBox
    Friend WithEvents lblCase As System.Windows.Forms.Label
    Friend WithEvents txtAction As System.Windows.Forms.TextBox
    Friend WithEvents lblAction As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnSaveNew As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnSaveExisting As System.Windows.Forms.Button
    Friend WithEvents btnSaveNewVersion As System.Windows.Forms.Button
    Friend WithEvents tbVersionComment As System.Windows.Forms.TextBox
    Friend WithEvents lblVersionComment As System.Windows.Forms.Label
    Friend WithEvents btnNewVersionOK As System.Windows.Forms.Button
End Class
