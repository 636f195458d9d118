<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UpdateFormResponsive
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        Me.lblUpdate = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblUpdate
        '
        Me.lblUpdate.AutoSize = True
        Me.lblUpdate.Location = New System.Drawing.Point(46, 43)
        Me.lblUpdate.Name = "lblUpdate"
        Me.lblUpdate.Size = New System.Drawing.Size(59, 13)
        Me.lblUpdate.TabIndex = 0
        Me.lblUpdate.Text = "Updating..."
        '
        'UpdateForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(460, 115)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblUpdate)
        Me.Name = "UpdateForm"
        Me.Text = "SQL Express Upgrade"
        Me.UseWaitCursor = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblUpdate As System.Windows.Forms.Label

End Class
