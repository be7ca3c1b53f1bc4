<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_GlobalAttributes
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
        Me.CMD_DwgConvert = New System.Windows.Forms.Button()
        Me.PG_GlobalValues = New System.Windows.Forms.PropertyGrid()
        Me.SuspendLayout()
        '
        'CMD_DwgConvert
        '
        Me.CMD_DwgConvert.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_DwgConvert.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.CMD_DwgConvert.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_DwgConvert.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_DwgConvert.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_DwgConvert.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.CMD_DwgConvert.Location = New System.Drawing.Point(1, 235)
        Me.CMD_DwgConvert.Margin = New System.Windows.Forms.Padding(1)
        Me.CMD_DwgConvert.Name = "CMD_DwgConvert"
        Me.CMD_DwgConvert.Size = New System.Drawing.Size(303, 24)
        Me.CMD_DwgConvert.TabIndex = 29
        Me.CMD_DwgConvert.Text = "OK"
        Me.CMD_DwgConvert.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.CMD_DwgConvert.UseVisualStyleBackColor = True
        '
        'PG_GlobalValues
        '
        Me.PG_GlobalValues.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PG_GlobalValues.Location = New System.Drawing.Point(1, 2)
        Me.PG_GlobalValues.Name = "PG_GlobalValues"
        Me.PG_GlobalValues.Size = New System.Drawing.Size(303, 230)
        Me.PG_GlobalValues.TabIndex = 30
        Me.PG_GlobalValues.ToolbarVisible = False
        '
        'F_GlobalAttributes
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(305, 260)
        Me.Controls.Add(Me.PG_GlobalValues)
        Me.Controls.Add(Me.CMD_DwgConvert)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Name = "F_GlobalAttributes"
        Me.Text = "F_GlobalAttributes"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents CMD_DwgConvert As Button
    Friend WithEvents PG_GlobalValues As PropertyGrid
End Class
