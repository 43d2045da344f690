<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fAbout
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
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.lblConsole = New System.Windows.Forms.Label()
        Me.lblConsoleData = New System.Windows.Forms.Label()
        Me.lblSett = New System.Windows.Forms.Label()
        Me.lblSAM = New System.Windows.Forms.Label()
        Me.lblServer = New System.Windows.Forms.Label()
        Me.lblSvr = New System.Windows.Forms.Label()
        Me.lblDatabase = New System.Windows.Forms.Label()
        Me.lblDB = New System.Windows.Forms.Label()
        Me.lblSaveToPath = New System.Windows.Forms.Label()
        Me.lblSTP = New System.Windows.Forms.Label()
        Me.lblUNCEquivalent = New System.Windows.Forms.Label()
        Me.lblUNC = New System.Windows.Forms.Label()
        Me.lblOfficeVersion = New System.Windows.Forms.Label()
        Me.lblOFC = New System.Windows.Forms.Label()
        Me.lblAddin = New System.Windows.Forms.Label()
        Me.lblD = New System.Windows.Forms.Label()
        Me.lblAddinVersion = New System.Windows.Forms.Label()
        Me.lblDV = New System.Windows.Forms.Label()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.lblDLLVersion = New System.Windows.Forms.Label()
        Me.lblDLL = New System.Windows.Forms.Label()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = Global.IxdeRia.My.Resources.Resources.SaveToCase250
        Me.PictureBox1.Location = New System.Drawing.Point(12, 12)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(150, 150)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'lblConsole
        '
        Me.lblConsole.AutoSize = True
        Me.lblConsole.Location = New System.Drawing.Point(168, 12)
        Me.lblConsole.Name = "lblConsole"
        Me.lblConsole.Size = New System.Drawing.Size(45, 13)
        Me.lblConsole.TabIndex = 1
        Me.lblConsole.Text = "Console"
        '
        'lblConsoleData
        '
        Me.lblConsoleData.AutoSize = True
        Me.lblConsoleData.Location = New System.Drawing.Point(280, 12)
        Me.lblConsoleData.Name = "lblConsoleData"
        Me.lblConsoleData.Size = New System.Drawing.Size(58, 13)
        Me.lblConsoleData.TabIndex = 2
        Me.lblConsoleData.Text = "Console.ini"
        '
        'lblSett
        '
        Me.lblSett.AutoSize = True
        Me.lblSett.Location = New System.Drawing.Point(168, 32)
        Me.lblSett.Name = "lblSett"
        Me.lblSett.Size = New System.Drawing.Size(61, 13)
        Me.lblSett.TabIndex = 3
        Me.lblSett.Text = "Settings file"
        '
        'lblSAM
        '
        Me.lblSAM.AutoSize = True
        Me.lblSAM.Location = New System.Drawing.Point(280, 32)
        Me.lblSAM.Name = "lblSAM"
        Me.lblSAM.Size = New System.Drawing.Size(43, 13)
        Me.lblSAM.TabIndex = 4
        Me.lblSAM.Text = "SAM.ini"
        '
        'lblServer
        '
        Me.lblServer.AutoSize = True
        Me.lblServer.Location = New System.Drawing.Point(280, 52)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Size = New System.Drawing.Size(38, 13)
        Me.lblServer.TabIndex = 6
        Me.lblServer.Text = "Server"
        '
        'lblSvr
        '
        Me.lblSvr.AutoSize = True
        Me.lblSvr.Location = New System.Drawing.Point(168, 52)
        Me.lblSvr.Name = "lblSvr"
        Me.lblSvr.Size = New System.Drawing.Size(38, 13)
        Me.lblSvr.TabIndex = 5
        Me.lblSvr.Text = "Server"
        '
        'lblDatabase
        '
        Me.lblDatabase.AutoSize = True
        Me.lblDatabase.Location = New System.Drawing.Point(280, 71)
        Me.lblDatabase.Name = "lblDatabase"
        Me.lblDatabase.Size = New System.Drawing.Size(53, 13)
        Me.lblDatabase.TabIndex = 8
        Me.lblDatabase.Text = "Database"
        '
        'lblDB
        '
        Me.lblDB.AutoSize = True
        Me.lblDB.Location = New System.Drawing.Point(168, 71)
        Me.lblDB.Name = "lblDB"
        Me.lblDB.Size = New System.Drawing.Size(53, 13)
        Me.lblDB.TabIndex = 7
        Me.lblDB.Text = "Database"
        '
        'lblSaveToPath
        '
        Me.lblSaveToPath.AutoSize = True
        Me.lblSaveToPath.Location = New System.Drawing.Point(280, 92)
        Me.lblSaveToPath.Name = "lblSaveToPath"
        Me.lblSaveToPath.Size = New System.Drawing.Size(67, 13)
        Me.lblSaveToPath.TabIndex = 10
        Me.lblSaveToPath.Text = "SaveToPath"
        '
        'lblSTP
        '
        Me.lblSTP.AutoSize = True
        Me.lblSTP.Location = New System.Drawing.Point(168, 92)
        Me.lblSTP.Name = "lblSTP"
        Me.lblSTP.Size = New System.Drawing.Size(105, 13)
        Me.lblSTP.TabIndex = 9
        Me.lblSTP.Text = "Save Documents To"
        '
        'lblUNCEquivalent
        '
        Me.lblUNCEquivalent.AutoSize = True
        Me.lblUNCEquivalent.Location = New System.Drawing.Point(280, 112)
        Me.lblUNCEquivalent.Name = "lblUNCEquivalent"
        Me.lblUNCEquivalent.Size = New System.Drawing.Size(30, 13)
        Me.lblUNCEquivalent.TabIndex = 12
        Me.lblUNCEquivalent.Text = "UNC"
        '
        'lblUNC
        '
        Me.lblUNC.AutoSize = True
        Me.lblUNC.Location = New System.Drawing.Point(168, 112)
        Me.lblUNC.Name = "lblUNC"
        Me.lblUNC.Size = New System.Drawing.Size(74, 13)
        Me.lblUNC.TabIndex = 11
        Me.lblUNC.Text = "UNC Location"
        '
        'lblOfficeVersion
        '
        Me.lblOfficeVersion.AutoSize = True
        Me.lblOfficeVersion.Location = New System.Drawing.Point(280, 132)
        Me.lblOfficeVersion.Name = "lblOfficeVersion"
        Me.lblOfficeVersion.Size = New System.Drawing.Size(70, 13)
        Me.lblOfficeVersion.TabIndex = 14
        Me.lblOfficeVersion.Text = "OfficeVersion"
        '
        'lblOFC
        '
        Me.lblOFC.AutoSize = True
        Me.lblOFC.Location = New System.Drawing.Point(168, 132)
        Me.lblOFC.Name = "lblOFC"
        Me.lblOFC.Size = New System.Drawing.Size(73, 13)
        Me.lblOFC.TabIndex = 13
        Me.lblOFC.Text = "Office Version"
        '
        'lblAddin
        '
        Me.lblAddin.AutoSize = True
        Me.lblAddin.Location = New System.Drawing.Point(281, 152)
        Me.lblAddin.Name = "lblAddin"
        Me.lblAddin.Size = New System.Drawing.Size(62, 13)
        Me.lblAddin.TabIndex = 16
        Me.lblAddin.Text = "AddinName"
        '
        'lblD
        '
        Me.lblD.AutoSize = True
        Me.lblD.Location = New System.Drawing.Point(169, 152)
        Me.lblD.Name = "lblD"
        Me.lblD.Size = New System.Drawing.Size(35, 13)
        Me.lblD.TabIndex = 15
        Me.lblD.Text = "AddIn"
        '
        'lblAddinVersion
        '
        Me.lblAddinVersion.AutoSize = True
        Me.lblAddinVersion.Location = New System.Drawing.Point(281, 172)
        Me.lblAddinVersion.Name = "lblAddinVersion"
        Me.lblAddinVersion.Size = New System.Drawing.Size(42, 13)
        Me.lblAddinVersion.TabIndex = 18
        Me.lblAddinVersion.Text = "Version"
        '
        'lblDV
        '
        Me.lblDV.AutoSize = True
        Me.lblDV.Location = New System.Drawing.Point(169, 172)
        Me.lblDV.Name = "lblDV"
        Me.lblDV.Size = New System.Drawing.Size(73, 13)
        Me.lblDV.TabIndex = 17
        Me.lblDV.Text = "AddIn Version"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(283, 217)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 19
        Me.btnOK.Text = "Ok"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'lblDLLVersion
        '
        Me.lblDLLVersion.AutoSize = True
        Me.lblDLLVersion.Location = New System.Drawing.Point(281, 192)
        Me.lblDLLVersion.Name = "lblDLLVersion"
        Me.lblDLLVersion.Size = New System.Drawing.Size(42, 13)
        Me.lblDLLVersion.TabIndex = 21
        Me.lblDLLVersion.Text = "Version"
        '
        'lblDLL
        '
        Me.lblDLL.AutoSize = True
        Me.lblDLL.Location = New System.Drawing.Point(169, 192)
        Me.lblDLL.Name = "lblDLL"
        Me.lblDLL.Size = New System.Drawing.Size(65, 13)
        Me.lblDLL.TabIndex = 20
        Me.lblDLL.Text = "DLL Version"
        '
        'fAbout
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(638, 247)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblDLLVersion)
        Me.Controls.Add(Me.lblDLL)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.lblAddinVersion)
        Me.Controls.Add(Me.lblDV)
        Me.Controls.Add(Me.lblAddin)
        Me.Controls.Add(Me.lblD)
        Me.Controls.Add(Me.lblOfficeVersion)
        Me.Controls.Add(Me.lblOFC)
        Me.Controls.Add(Me.lblUNCEquivalent)
        Me.Controls.Add(Me.lblUNC)
        Me.Controls.Add(Me.lblSaveToPath)
        Me.Controls.Add(Me.lblSTP)
        Me.Controls.Add(Me.lblDatabase)
        Me.Controls.Add(Me.lblDB)
        Me.Controls.Add(Me.lblServer)
        Me.Controls.Add(Me.lblSvr)
        Me.Controls.Add(Me.lblSAM)
        Me.Controls.Add(Me.lblSett)
        Me.Controls.Add(Me.lblConsoleData)
        Me.Controls.Add(Me.lblConsole)
        Me.Controls.Add(Me.PictureBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "fAbout"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "About Save to Case"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents lblConsole As System.Windows.Forms.Label
    Friend WithEvents lblConsoleData As System.Windows.Forms.Label
    Friend WithEvents lblSett As System.Windows.Forms.Label
    Friend WithEvents lblSAM As System.Windows.Forms.Label
    Friend WithEvents lblServer As System.Windows.Forms.Label
    Friend WithEvents lblSvr As System.Windows.Forms.Label
    Friend WithEvents lblDatabase As System.Windows.Forms.Label
    Friend WithEvents lblDB As System.Windows.Forms.Label
    Friend WithEvents lblSaveToPath As System.Windows.Forms.Label
    Friend WithEvents lblSTP As System.Windows.Forms.Label
    Friend WithEvents lblUNCEquivalent As System.Windows.Forms.Label
    Friend WithEvents lblUNC As System.Windows.Forms.Label
    Friend WithEvents lblOfficeVersion As System.Windows.Forms.Label
    Friend WithEvents lblOFC As System.Windows.Forms.Label
    Friend WithEvents lblAddin As System.Windows.Forms.Label
    Friend WithEvents lblD As System.Windows.Forms.Label
    Friend WithEvents lblAddinVersion As System.Windows.Forms.Label
    Friend WithEvents lblDV As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents lblDLLVersion As System.Windows.Forms.Label
    Friend WithEvents lblDLL As System.Windows.Forms.Label
End Class
