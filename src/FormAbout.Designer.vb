<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormAbout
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LabelNome = New System.Windows.Forms.Label()
        Me.LabelVersione = New System.Windows.Forms.Label()
        Me.ButtonOk = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LabelNome
        '
        Me.LabelNome.AutoSize = True
        Me.LabelNome.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold)
        Me.LabelNome.Location = New System.Drawing.Point(22, 15)
        Me.LabelNome.Name = "LabelNome"
        Me.LabelNome.TabIndex = 0
        '
        'LabelVersione
        '
        Me.LabelVersione.AutoSize = True
        Me.LabelVersione.Location = New System.Drawing.Point(22, 45)
        Me.LabelVersione.Name = "LabelVersione"
        Me.LabelVersione.TabIndex = 1
        '
        'ButtonOk
        '
        Me.ButtonOk.Location = New System.Drawing.Point(330, 70)
        Me.ButtonOk.Name = "ButtonOk"
        Me.ButtonOk.Size = New System.Drawing.Size(130, 31)
        Me.ButtonOk.TabIndex = 2
        Me.ButtonOk.Text = "OK"
        Me.ButtonOk.UseVisualStyleBackColor = True
        '
        'FormAbout
        '
        Me.AcceptButton = Me.ButtonOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Silver
        Me.ClientSize = New System.Drawing.Size(480, 115)
        Me.Controls.Add(Me.LabelNome)
        Me.Controls.Add(Me.LabelVersione)
        Me.Controls.Add(Me.ButtonOk)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.Name = "FormAbout"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LabelNome As System.Windows.Forms.Label
    Friend WithEvents LabelVersione As System.Windows.Forms.Label
    Friend WithEvents ButtonOk As System.Windows.Forms.Button
End Class
