<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSpecifyGraph
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblFiles = New System.Windows.Forms.Label()
        Me.lstFiles = New System.Windows.Forms.ListBox()
        Me.lblConstituents = New System.Windows.Forms.Label()
        Me.lstConstituents = New System.Windows.Forms.CheckedListBox()
        Me.lblLegend = New System.Windows.Forms.Label()
        Me.txtLegendX = New System.Windows.Forms.TextBox()
        Me.txtLegendY = New System.Windows.Forms.TextBox()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblFiles
        '
        Me.lblFiles.AutoSize = True
        Me.lblFiles.Location = New System.Drawing.Point(12, 9)
        Me.lblFiles.Name = "lblFiles"
        Me.lblFiles.Text = "Solution files"
        '
        'lstFiles
        '
        Me.lstFiles.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstFiles.HorizontalScrollbar = True
        Me.lstFiles.Location = New System.Drawing.Point(12, 28)
        Me.lstFiles.Name = "lstFiles"
        Me.lstFiles.Size = New System.Drawing.Size(460, 95)
        '
        'lblConstituents
        '
        Me.lblConstituents.AutoSize = True
        Me.lblConstituents.Location = New System.Drawing.Point(12, 132)
        Me.lblConstituents.Name = "lblConstituents"
        Me.lblConstituents.Text = "Constituents to graph"
        '
        'lstConstituents
        '
        Me.lstConstituents.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstConstituents.CheckOnClick = True
        Me.lstConstituents.Location = New System.Drawing.Point(12, 151)
        Me.lstConstituents.Name = "lstConstituents"
        Me.lstConstituents.Size = New System.Drawing.Size(460, 124)
        '
        'lblLegend
        '
        Me.lblLegend.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblLegend.AutoSize = True
        Me.lblLegend.Location = New System.Drawing.Point(12, 290)
        Me.lblLegend.Name = "lblLegend"
        Me.lblLegend.Text = "Legend position (fraction of width, height)"
        '
        'txtLegendX
        '
        Me.txtLegendX.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtLegendX.Location = New System.Drawing.Point(250, 287)
        Me.txtLegendX.Name = "txtLegendX"
        Me.txtLegendX.Size = New System.Drawing.Size(50, 20)
        '
        'txtLegendY
        '
        Me.txtLegendY.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtLegendY.Location = New System.Drawing.Point(306, 287)
        Me.txtLegendY.Name = "txtLegendY"
        Me.txtLegendY.Size = New System.Drawing.Size(50, 20)
        '
        'btnOk
        '
        Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOk.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOk.Location = New System.Drawing.Point(316, 322)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 23)
        Me.btnOk.Text = "Graph"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(397, 322)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.Text = "Cancel"
        '
        'frmSpecifyGraph
        '
        Me.AcceptButton = Me.btnOk
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(484, 357)
        Me.Controls.Add(Me.lblFiles)
        Me.Controls.Add(Me.lstFiles)
        Me.Controls.Add(Me.lblConstituents)
        Me.Controls.Add(Me.lstConstituents)
        Me.Controls.Add(Me.lblLegend)
        Me.Controls.Add(Me.txtLegendX)
        Me.Controls.Add(Me.txtLegendY)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.btnCancel)
        Me.Name = "frmSpecifyGraph"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Specify Graph"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents lblFiles As System.Windows.Forms.Label
    Friend WithEvents lstFiles As System.Windows.Forms.ListBox
    Friend WithEvents lblConstituents As System.Windows.Forms.Label
    Friend WithEvents lstConstituents As System.Windows.Forms.CheckedListBox
    Friend WithEvents lblLegend As System.Windows.Forms.Label
    Friend WithEvents txtLegendX As System.Windows.Forms.TextBox
    Friend WithEvents txtLegendY As System.Windows.Forms.TextBox
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
