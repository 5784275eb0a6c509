<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.btnCreateNewSpecFile = New System.Windows.Forms.Button()
        Me.btnOpenSpecFile = New System.Windows.Forms.Button()
        Me.btnRun = New System.Windows.Forms.Button()
        Me.txtSpecFile = New System.Windows.Forms.TextBox()
        Me.btnWriteInputs = New System.Windows.Forms.Button()
        Me.pictureLogo = New System.Windows.Forms.PictureBox()
        Me.btnEditSpecFile = New System.Windows.Forms.Button()
        Me.grpSpecFile = New System.Windows.Forms.GroupBox()
        Me.panelEdit = New System.Windows.Forms.Panel()
        Me.lblEditing3 = New System.Windows.Forms.Label()
        Me.lblEditing2 = New System.Windows.Forms.Label()
        Me.lblEditing = New System.Windows.Forms.Label()
        Me.btnFinishedEditing = New System.Windows.Forms.Button()
        Me.btnHelp = New System.Windows.Forms.Button()
        Me.btnGraph = New System.Windows.Forms.Button()
        Me.btnCompile = New System.Windows.Forms.Button()
        CType(Me.pictureLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpSpecFile.SuspendLayout()
        Me.panelEdit.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnCreateNewSpecFile
        '
        Me.btnCreateNewSpecFile.Location = New System.Drawing.Point(5, 42)
        Me.btnCreateNewSpecFile.Name = "btnCreateNewSpecFile"
        Me.btnCreateNewSpecFile.Size = New System.Drawing.Size(106, 23)
        Me.btnCreateNewSpecFile.TabIndex = 18
        Me.btnCreateNewSpecFile.Text = "Create New"
        Me.btnCreateNewSpecFile.UseVisualStyleBackColor = True
        '
        'btnOpenSpecFile
        '
        Me.btnOpenSpecFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOpenSpecFile.Location = New System.Drawing.Point(425, 16)
        Me.btnOpenSpecFile.Name = "btnOpenSpecFile"
        Me.btnOpenSpecFile.Size = New System.Drawing.Size(72, 23)
        Me.btnOpenSpecFile.TabIndex = 19
        Me.btnOpenSpecFile.Text = "Open..."
        Me.btnOpenSpecFile.UseVisualStyleBackColor = True
        '
        'btnRun
        '
        Me.btnRun.Enabled = False
        Me.btnRun.Location = New System.Drawing.Point(12, 125)
        Me.btnRun.Name = "btnRun"
        Me.btnRun.Size = New System.Drawing.Size(192, 23)
        Me.btnRun.TabIndex = 20
        Me.btnRun.Text = "Run SUSTAINOPT and HSPF"
        Me.btnRun.UseVisualStyleBackColor = True
        '
        'txtSpecFile
        '
        Me.txtSpecFile.AllowDrop = True
        Me.txtSpecFile.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSpecFile.Enabled = False
        Me.txtSpecFile.Location = New System.Drawing.Point(5, 18)
        Me.txtSpecFile.Name = "txtSpecFile"
        Me.txtSpecFile.Size = New System.Drawing.Size(414, 20)
        Me.txtSpecFile.TabIndex = 25
        '
        'btnWriteInputs
        '
        Me.btnWriteInputs.Enabled = False
        Me.btnWriteInputs.Location = New System.Drawing.Point(12, 96)
        Me.btnWriteInputs.Name = "btnWriteInputs"
        Me.btnWriteInputs.Size = New System.Drawing.Size(192, 23)
        Me.btnWriteInputs.TabIndex = 27
        Me.btnWriteInputs.Text = "Write SUSTAINOPT Inputs"
        Me.btnWriteInputs.UseVisualStyleBackColor = True
        '
        'pictureLogo
        '
        Me.pictureLogo.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pictureLogo.Image = CType(resources.GetObject("pictureLogo.Image"), System.Drawing.Image)
        Me.pictureLogo.InitialImage = Nothing
        Me.pictureLogo.Location = New System.Drawing.Point(520, 12)
        Me.pictureLogo.Name = "pictureLogo"
        Me.pictureLogo.Size = New System.Drawing.Size(119, 81)
        Me.pictureLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pictureLogo.TabIndex = 28
        Me.pictureLogo.TabStop = False
        '
        'btnEditSpecFile
        '
        Me.btnEditSpecFile.Location = New System.Drawing.Point(117, 42)
        Me.btnEditSpecFile.Name = "btnEditSpecFile"
        Me.btnEditSpecFile.Size = New System.Drawing.Size(75, 23)
        Me.btnEditSpecFile.TabIndex = 29
        Me.btnEditSpecFile.Text = "Edit"
        Me.btnEditSpecFile.UseVisualStyleBackColor = True
        '
        'grpSpecFile
        '
        Me.grpSpecFile.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpSpecFile.Controls.Add(Me.txtSpecFile)
        Me.grpSpecFile.Controls.Add(Me.btnEditSpecFile)
        Me.grpSpecFile.Controls.Add(Me.btnCreateNewSpecFile)
        Me.grpSpecFile.Controls.Add(Me.btnOpenSpecFile)
        Me.grpSpecFile.Location = New System.Drawing.Point(12, 10)
        Me.grpSpecFile.Margin = New System.Windows.Forms.Padding(2)
        Me.grpSpecFile.Name = "grpSpecFile"
        Me.grpSpecFile.Padding = New System.Windows.Forms.Padding(2)
        Me.grpSpecFile.Size = New System.Drawing.Size(502, 72)
        Me.grpSpecFile.TabIndex = 30
        Me.grpSpecFile.TabStop = False
        Me.grpSpecFile.Text = "Specification File"
        '
        'panelEdit
        '
        Me.panelEdit.Controls.Add(Me.lblEditing3)
        Me.panelEdit.Controls.Add(Me.lblEditing2)
        Me.panelEdit.Controls.Add(Me.lblEditing)
        Me.panelEdit.Controls.Add(Me.btnFinishedEditing)
        Me.panelEdit.Location = New System.Drawing.Point(27, 173)
        Me.panelEdit.Margin = New System.Windows.Forms.Padding(2)
        Me.panelEdit.Name = "panelEdit"
        Me.panelEdit.Size = New System.Drawing.Size(514, 148)
        Me.panelEdit.TabIndex = 31
        Me.panelEdit.Visible = False
        '
        'lblEditing3
        '
        Me.lblEditing3.AutoSize = True
        Me.lblEditing3.Location = New System.Drawing.Point(16, 72)
        Me.lblEditing3.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblEditing3.Name = "lblEditing3"
        Me.lblEditing3.Size = New System.Drawing.Size(207, 13)
        Me.lblEditing3.TabIndex = 4
        Me.lblEditing3.Text = "Press the button below after closing Excel:"
        '
        'lblEditing2
        '
        Me.lblEditing2.AutoSize = True
        Me.lblEditing2.Location = New System.Drawing.Point(16, 45)
        Me.lblEditing2.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblEditing2.Name = "lblEditing2"
        Me.lblEditing2.Size = New System.Drawing.Size(219, 13)
        Me.lblEditing2.TabIndex = 3
        Me.lblEditing2.Text = "When finished editing, save and close Excel."
        Me.lblEditing2.Visible = False
        '
        'lblEditing
        '
        Me.lblEditing.AutoSize = True
        Me.lblEditing.Location = New System.Drawing.Point(16, 19)
        Me.lblEditing.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblEditing.Name = "lblEditing"
        Me.lblEditing.Size = New System.Drawing.Size(165, 13)
        Me.lblEditing.TabIndex = 1
        Me.lblEditing.Text = "Editing Specification File in Excel."
        '
        'btnFinishedEditing
        '
        Me.btnFinishedEditing.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnFinishedEditing.Location = New System.Drawing.Point(19, 113)
        Me.btnFinishedEditing.Margin = New System.Windows.Forms.Padding(2)
        Me.btnFinishedEditing.Name = "btnFinishedEditing"
        Me.btnFinishedEditing.Size = New System.Drawing.Size(114, 24)
        Me.btnFinishedEditing.TabIndex = 0
        Me.btnFinishedEditing.Text = "Finished Editing"
        Me.btnFinishedEditing.UseVisualStyleBackColor = True
        '
        'btnHelp
        '
        Me.btnHelp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnHelp.Location = New System.Drawing.Point(569, 126)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(72, 23)
        Me.btnHelp.TabIndex = 32
        Me.btnHelp.Text = "Help"
        Me.btnHelp.UseVisualStyleBackColor = True
        '
        'btnGraph
        '
        Me.btnGraph.AllowDrop = True
        Me.btnGraph.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnGraph.Location = New System.Drawing.Point(569, 96)
        Me.btnGraph.Name = "btnGraph"
        Me.btnGraph.Size = New System.Drawing.Size(72, 23)
        Me.btnGraph.TabIndex = 33
        Me.btnGraph.Text = "Graph"
        Me.btnGraph.UseVisualStyleBackColor = True
        '
        'btnCompile
        '
        Me.btnCompile.Location = New System.Drawing.Point(210, 96)
        Me.btnCompile.Name = "btnCompile"
        Me.btnCompile.Size = New System.Drawing.Size(166, 23)
        Me.btnCompile.TabIndex = 34
        Me.btnCompile.Text = "Compile for BMP Processor"
        Me.btnCompile.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AllowDrop = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(651, 160)
        Me.Controls.Add(Me.btnCompile)
        Me.Controls.Add(Me.panelEdit)
        Me.Controls.Add(Me.btnGraph)
        Me.Controls.Add(Me.btnHelp)
        Me.Controls.Add(Me.grpSpecFile)
        Me.Controls.Add(Me.pictureLogo)
        Me.Controls.Add(Me.btnWriteInputs)
        Me.Controls.Add(Me.btnRun)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "frmMain"
        Me.Text = "JALRIBEX Enhanced BMP Tool"
        CType(Me.pictureLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpSpecFile.ResumeLayout(False)
        Me.grpSpecFile.PerformLayout()
        Me.panelEdit.ResumeLayout(False)
        Me.panelEdit.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnCreateNewSpecFile As System.Windows.Forms.Button
    Friend WithEvents btnOpenSpecFile As System.Windows.Forms.Button
    Friend WithEvents btnRun As System.Windows.Forms.Button
    Friend WithEvents txtSpecFile As System.Windows.Forms.TextBox
    Friend WithEvents btnWriteInputs As System.Windows.Forms.Button
    Friend WithEvents pictureLogo As System.Windows.Forms.PictureBox
    Friend WithEvents btnEditSpecFile As System.Windows.Forms.Button
    Friend WithEvents grpSpecFile As System.Windows.Forms.GroupBox
    Friend WithEvents panelEdit As System.Windows.Forms.Panel
    Friend WithEvents lblEditing As System.Windows.Forms.Label
    Friend WithEvents btnFinishedEditing As System.Windows.Forms.Button
    Friend WithEvents btnHelp As System.Windows.Forms.Button
    Friend WithEvents btnGraph As System.Windows.Forms.Button
    Friend WithEvents lblEditing3 As System.Windows.Forms.Label
    Friend WithEvents lblEditing2 As System.Windows.Forms.Label
    Friend WithEvents btnCompile As System.Windows.Forms.Button
End Class
