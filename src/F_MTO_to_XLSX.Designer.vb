<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_MTO_to_XLSX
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
        Me.PG_Main = New System.Windows.Forms.PropertyGrid()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.CMD_OK = New System.Windows.Forms.Button()
        Me.CMD_Cancel = New System.Windows.Forms.Button()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'PG_Main
        '
        Me.PG_Main.CategoryForeColor = System.Drawing.SystemColors.InactiveCaptionText
        Me.PG_Main.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PG_Main.Location = New System.Drawing.Point(0, 0)
        Me.PG_Main.Name = "PG_Main"
        Me.PG_Main.PropertySort = System.Windows.Forms.PropertySort.Categorized
        Me.PG_Main.Size = New System.Drawing.Size(284, 334)
        Me.PG_Main.TabIndex = 0
        Me.PG_Main.ToolbarVisible = False
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.CMD_Cancel)
        Me.Panel1.Controls.Add(Me.CMD_OK)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 334)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(284, 28)
        Me.Panel1.TabIndex = 1
        '
        'CMD_OK
        '
        Me.CMD_OK.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_OK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.CMD_OK.Location = New System.Drawing.Point(89, 3)
        Me.CMD_OK.Name = "CMD_OK"
        Me.CMD_OK.Size = New System.Drawing.Size(192, 21)
        Me.CMD_OK.TabIndex = 0
        Me.CMD_OK.Text = "OK"
        Me.CMD_OK.UseVisualStyleBackColor = True
        '
        'CMD_Cancel
        '
        Me.CMD_Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CMD_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CMD_Cancel.Location = New System.Drawing.Point(3, 3)
        Me.CMD_Cancel.Name = "CMD_Cancel"
        Me.CMD_Cancel.Size = New System.Drawing.Size(80, 21)
        Me.CMD_Cancel.TabIndex = 1
        Me.CMD_Cancel.Text = "Cancel"
        Me.CMD_Cancel.UseVisualStyleBackColor = True
        '
        'F_MTO_to_XLSX
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 362)
        Me.Controls.Add(Me.PG_Main)
        Me.Controls.Add(Me.Panel1)
        Me.Name = "F_MTO_to_XLSX"
        Me.Text = "MTO to XLSX"
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents PG_Main As PropertyGrid
    Friend WithEvents Panel1 As Panel
    Friend WithEvents CMD_Cancel As Button
    Friend WithEvents CMD_OK As Button
End Class
