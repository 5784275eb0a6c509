<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRun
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRun))
        Me.grpSubbasins = New System.Windows.Forms.GroupBox
        Me.btnSelectNoneSubbasins = New System.Windows.Forms.Button
        Me.btnSelectAllSubbasins = New System.Windows.Forms.Button
        Me.lblSubbasins = New System.Windows.Forms.Label
        Me.lstSubbasins = New System.Windows.Forms.CheckedListBox
        Me.lblSpecification = New System.Windows.Forms.Label
        Me.btnRunSustainopt = New System.Windows.Forms.Button
        Me.btnWriteInp = New System.Windows.Forms.Button
        Me.chkRewriteTimeseries = New System.Windows.Forms.CheckBox
        Me.txtReport = New System.Windows.Forms.RichTextBox
        Me.btnRunHSPF = New System.Windows.Forms.Button
        Me.txtFolder = New System.Windows.Forms.TextBox
        Me.lblFolder = New System.Windows.Forms.Label
        Me.lblSpec1 = New System.Windows.Forms.Label
        Me.txtSolutionsPerExceedance = New System.Windows.Forms.TextBox
        Me.lblSolutionsPerExceedance = New System.Windows.Forms.Label
        Me.grpSubbasins.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpSubbasins
        '
        Me.grpSubbasins.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpSubbasins.Controls.Add(Me.btnSelectNoneSubbasins)
        Me.grpSubbasins.Controls.Add(Me.btnSelectAllSubbasins)
        Me.grpSubbasins.Controls.Add(Me.lblSubbasins)
        Me.grpSubbasins.Controls.Add(Me.lstSubbasins)
        Me.grpSubbasins.Location = New System.Drawing.Point(12, 51)
        Me.grpSubbasins.Name = "grpSubbasins"
        Me.grpSubbasins.Size = New System.Drawing.Size(723, 361)
        Me.grpSubbasins.TabIndex = 36
        Me.grpSubbasins.TabStop = False
        Me.grpSubbasins.Text = "Select Subbasins to Run"
        '
        'btnSelectNoneSubbasins
        '
        Me.btnSelectNoneSubbasins.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnSelectNoneSubbasins.Location = New System.Drawing.Point(92, 332)
        Me.btnSelectNoneSubbasins.Name = "btnSelectNoneSubbasins"
        Me.btnSelectNoneSubbasins.Size = New System.Drawing.Size(75, 23)
        Me.btnSelectNoneSubbasins.TabIndex = 3
        Me.btnSelectNoneSubbasins.Text = "Select None"
        Me.btnSelectNoneSubbasins.UseVisualStyleBackColor = True
        '
        'btnSelectAllSubbasins
        '
        Me.btnSelectAllSubbasins.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnSelectAllSubbasins.Location = New System.Drawing.Point(11, 332)
        Me.btnSelectAllSubbasins.Name = "btnSelectAllSubbasins"
        Me.btnSelectAllSubbasins.Size = New System.Drawing.Size(75, 23)
        Me.btnSelectAllSubbasins.TabIndex = 2
        Me.btnSelectAllSubbasins.Text = "Select All"
        Me.btnSelectAllSubbasins.UseVisualStyleBackColor = True
        '
        'lblSubbasins
        '
        Me.lblSubbasins.AutoSize = True
        Me.lblSubbasins.Location = New System.Drawing.Point(12, 17)
        Me.lblSubbasins.Name = "lblSubbasins"
        Me.lblSubbasins.Size = New System.Drawing.Size(366, 13)
        Me.lblSubbasins.TabIndex = 1
        Me.lblSubbasins.Text = "Each subbasin is run separately in SUSTAINOPT, then all together in HSPF."
        '
        'lstSubbasins
        '
        Me.lstSubbasins.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstSubbasins.CheckOnClick = True
        Me.lstSubbasins.FormattingEnabled = True
        Me.lstSubbasins.IntegralHeight = False
        Me.lstSubbasins.Location = New System.Drawing.Point(11, 35)
        Me.lstSubbasins.MultiColumn = True
        Me.lstSubbasins.Name = "lstSubbasins"
        Me.lstSubbasins.Size = New System.Drawing.Size(699, 291)
        Me.lstSubbasins.TabIndex = 0
        '
        'lblSpecification
        '
        Me.lblSpecification.AutoSize = True
        Me.lblSpecification.Location = New System.Drawing.Point(146, 7)
        Me.lblSpecification.Name = "lblSpecification"
        Me.lblSpecification.Size = New System.Drawing.Size(78, 13)
        Me.lblSpecification.TabIndex = 37
        Me.lblSpecification.Text = "lblSpecification"
        '
        'btnRunSustainopt
        '
        Me.btnRunSustainopt.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRunSustainopt.AutoSize = True
        Me.btnRunSustainopt.Location = New System.Drawing.Point(545, 418)
        Me.btnRunSustainopt.Name = "btnRunSustainopt"
        Me.btnRunSustainopt.Size = New System.Drawing.Size(109, 23)
        Me.btnRunSustainopt.TabIndex = 38
        Me.btnRunSustainopt.Text = "Run SUSTAINOPT"
        Me.btnRunSustainopt.UseVisualStyleBackColor = True
        '
        'btnWriteInp
        '
        Me.btnWriteInp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnWriteInp.Location = New System.Drawing.Point(464, 418)
        Me.btnWriteInp.Name = "btnWriteInp"
        Me.btnWriteInp.Size = New System.Drawing.Size(75, 23)
        Me.btnWriteInp.TabIndex = 39
        Me.btnWriteInp.Text = "Write .inp"
        Me.btnWriteInp.UseVisualStyleBackColor = True
        '
        'chkRewriteTimeseries
        '
        Me.chkRewriteTimeseries.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkRewriteTimeseries.AutoSize = True
        Me.chkRewriteTimeseries.Checked = True
        Me.chkRewriteTimeseries.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkRewriteTimeseries.Location = New System.Drawing.Point(330, 422)
        Me.chkRewriteTimeseries.Name = "chkRewriteTimeseries"
        Me.chkRewriteTimeseries.Size = New System.Drawing.Size(115, 17)
        Me.chkRewriteTimeseries.TabIndex = 40
        Me.chkRewriteTimeseries.Text = "Rewrite Timeseries"
        Me.chkRewriteTimeseries.UseVisualStyleBackColor = True
        Me.chkRewriteTimeseries.Visible = False
        '
        'txtReport
        '
        Me.txtReport.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtReport.Location = New System.Drawing.Point(12, 51)
        Me.txtReport.Name = "txtReport"
        Me.txtReport.Size = New System.Drawing.Size(723, 361)
        Me.txtReport.TabIndex = 41
        Me.txtReport.Text = ""
        Me.txtReport.Visible = False
        Me.txtReport.WordWrap = False
        '
        'btnRunHSPF
        '
        Me.btnRunHSPF.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRunHSPF.AutoSize = True
        Me.btnRunHSPF.Location = New System.Drawing.Point(660, 418)
        Me.btnRunHSPF.Name = "btnRunHSPF"
        Me.btnRunHSPF.Size = New System.Drawing.Size(75, 23)
        Me.btnRunHSPF.TabIndex = 42
        Me.btnRunHSPF.Text = "Run HSPF"
        Me.btnRunHSPF.UseVisualStyleBackColor = True
        '
        'txtFolder
        '
        Me.txtFolder.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFolder.Location = New System.Drawing.Point(148, 25)
        Me.txtFolder.Margin = New System.Windows.Forms.Padding(2)
        Me.txtFolder.Name = "txtFolder"
        Me.txtFolder.Size = New System.Drawing.Size(588, 20)
        Me.txtFolder.TabIndex = 43
        '
        'lblFolder
        '
        Me.lblFolder.AutoSize = True
        Me.lblFolder.Location = New System.Drawing.Point(12, 28)
        Me.lblFolder.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblFolder.Name = "lblFolder"
        Me.lblFolder.Size = New System.Drawing.Size(135, 13)
        Me.lblFolder.TabIndex = 44
        Me.lblFolder.Text = "SUSTAINOPT Input Folder"
        '
        'lblSpec1
        '
        Me.lblSpec1.AutoSize = True
        Me.lblSpec1.Location = New System.Drawing.Point(12, 7)
        Me.lblSpec1.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblSpec1.Name = "lblSpec1"
        Me.lblSpec1.Size = New System.Drawing.Size(87, 13)
        Me.lblSpec1.TabIndex = 46
        Me.lblSpec1.Text = "Specification File"
        '
        'txtSolutionsPerExceedance
        '
        Me.txtSolutionsPerExceedance.AllowDrop = True
        Me.txtSolutionsPerExceedance.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtSolutionsPerExceedance.Location = New System.Drawing.Point(267, 420)
        Me.txtSolutionsPerExceedance.Name = "txtSolutionsPerExceedance"
        Me.txtSolutionsPerExceedance.Size = New System.Drawing.Size(45, 20)
        Me.txtSolutionsPerExceedance.TabIndex = 47
        Me.txtSolutionsPerExceedance.Text = "20"
        Me.txtSolutionsPerExceedance.Visible = False
        '
        'lblSolutionsPerExceedance
        '
        Me.lblSolutionsPerExceedance.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblSolutionsPerExceedance.AutoSize = True
        Me.lblSolutionsPerExceedance.Location = New System.Drawing.Point(12, 423)
        Me.lblSolutionsPerExceedance.Name = "lblSolutionsPerExceedance"
        Me.lblSolutionsPerExceedance.Size = New System.Drawing.Size(240, 13)
        Me.lblSolutionsPerExceedance.TabIndex = 48
        Me.lblSolutionsPerExceedance.Text = "Solutions per Exceedance to run for entire period:"
        Me.lblSolutionsPerExceedance.Visible = False
        '
        'frmRun
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(747, 453)
        Me.Controls.Add(Me.lblSpec1)
        Me.Controls.Add(Me.lblFolder)
        Me.Controls.Add(Me.txtFolder)
        Me.Controls.Add(Me.btnRunHSPF)
        Me.Controls.Add(Me.chkRewriteTimeseries)
        Me.Controls.Add(Me.btnWriteInp)
        Me.Controls.Add(Me.btnRunSustainopt)
        Me.Controls.Add(Me.lblSpecification)
        Me.Controls.Add(Me.grpSubbasins)
        Me.Controls.Add(Me.txtReport)
        Me.Controls.Add(Me.txtSolutionsPerExceedance)
        Me.Controls.Add(Me.lblSolutionsPerExceedance)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmRun"
        Me.Text = "Run SUSTAINOPT and HSPF"
        Me.grpSubbasins.ResumeLayout(False)
        Me.grpSubbasins.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents grpSubbasins As System.Windows.Forms.GroupBox
    Friend WithEvents btnSelectNoneSubbasins As System.Windows.Forms.Button
    Friend WithEvents btnSelectAllSubbasins As System.Windows.Forms.Button
    Friend WithEvents lblSubbasins As System.Windows.Forms.Label
    Friend WithEvents lstSubbasins As System.Windows.Forms.CheckedListBox
    Friend WithEvents lblSpecification As System.Windows.Forms.Label
    Friend WithEvents btnRunSustainopt As System.Windows.Forms.Button
    Friend WithEvents btnWriteInp As System.Windows.Forms.Button
    Friend WithEvents chkRewriteTimeseries As System.Windows.Forms.CheckBox
    Friend WithEvents txtReport As System.Windows.Forms.RichTextBox
    Friend WithEvents btnRunHSPF As System.Windows.Forms.Button
    Friend WithEvents txtFolder As System.Windows.Forms.TextBox
    Friend WithEvents lblFolder As System.Windows.Forms.Label
    Friend WithEvents lblSpec1 As System.Windows.Forms.Label
    Friend WithEvents txtSolutionsPerExceedance As System.Windows.Forms.TextBox
    Friend WithEvents lblSolutionsPerExceedance As System.Windows.Forms.Label

End Class
