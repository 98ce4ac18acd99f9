<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FB_Router_Form
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ManagersLabel = New System.Windows.Forms.Label
        Me.SessionsLabel = New System.Windows.Forms.Label
        Me.LogTextBox = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'ManagersLabel
        '
        Me.ManagersLabel.Location = New System.Drawing.Point(8, 8)
        Me.ManagersLabel.Name = "ManagersLabel"
        Me.ManagersLabel.Size = New System.Drawing.Size(120, 20)
        Me.ManagersLabel.Text = "Managers: 0"
        '
        'SessionsLabel
        '
        Me.SessionsLabel.Location = New System.Drawing.Point(140, 8)
        Me.SessionsLabel.Name = "SessionsLabel"
        Me.SessionsLabel.Size = New System.Drawing.Size(120, 20)
        Me.SessionsLabel.Text = "Sessions: 0"
        '
        'LogTextBox
        '
        Me.LogTextBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LogTextBox.Location = New System.Drawing.Point(8, 32)
        Me.LogTextBox.Multiline = True
        Me.LogTextBox.Name = "LogTextBox"
        Me.LogTextBox.ReadOnly = True
        Me.LogTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.LogTextBox.Size = New System.Drawing.Size(484, 300)
        '
        'FB_Router_Form
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(500, 340)
        Me.Controls.Add(Me.ManagersLabel)
        Me.Controls.Add(Me.SessionsLabel)
        Me.Controls.Add(Me.LogTextBox)
        Me.Name = "FB_Router_Form"
        Me.Text = "FB Router"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ManagersLabel As System.Windows.Forms.Label
    Friend WithEvents SessionsLabel As System.Windows.Forms.Label
    Friend WithEvents LogTextBox As System.Windows.Forms.TextBox

End Class
