<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormUpgradeFw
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
        Me.components = New System.ComponentModel.Container()
        Me.ProgressBarUpgrade = New System.Windows.Forms.ProgressBar()
        Me.LabelNomeFile = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.LabelCounter = New System.Windows.Forms.Label()
        Me.LabelMsg = New System.Windows.Forms.Label()
        Me.ButtonAbort = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'ProgressBarUpgrade
        '
        Me.ProgressBarUpgrade.Location = New System.Drawing.Point(12, 12)
        Me.ProgressBarUpgrade.Maximum = 3
        Me.ProgressBarUpgrade.Name = "ProgressBarUpgrade"
        Me.ProgressBarUpgrade.Size = New System.Drawing.Size(450, 25)
        Me.ProgressBarUpgrade.Step = 1
        Me.ProgressBarUpgrade.TabIndex = 58
        '
        'LabelNomeFile
        '
        Me.LabelNomeFile.AutoSize = True
        Me.LabelNomeFile.Location = New System.Drawing.Point(12, 40)
        Me.LabelNomeFile.Name = "LabelNomeFile"
        Me.LabelNomeFile.Size = New System.Drawing.Size(16, 13)
        Me.LabelNomeFile.TabIndex = 59
        Me.LabelNomeFile.Text = "..."
        '
        'Timer1
        '
        '
        'LabelCounter
        '
        Me.LabelCounter.Location = New System.Drawing.Point(371, 40)
        Me.LabelCounter.Name = "LabelCounter"
        Me.LabelCounter.Size = New System.Drawing.Size(91, 13)
        Me.LabelCounter.TabIndex = 60
        Me.LabelCounter.Text = "..."
        Me.LabelCounter.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'LabelMsg
        '
        Me.LabelMsg.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelMsg.Location = New System.Drawing.Point(12, 66)
        Me.LabelMsg.Name = "LabelMsg"
        Me.LabelMsg.Size = New System.Drawing.Size(450, 20)
        Me.LabelMsg.TabIndex = 61
        Me.LabelMsg.Text = "..."
        Me.LabelMsg.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ButtonAbort
        '
        Me.ButtonAbort.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonAbort.Location = New System.Drawing.Point(146, 87)
        Me.ButtonAbort.Name = "ButtonAbort"
        Me.ButtonAbort.Size = New System.Drawing.Size(190, 40)
        Me.ButtonAbort.TabIndex = 63
        Me.ButtonAbort.Text = "ANNULLA"
        Me.ButtonAbort.UseVisualStyleBackColor = True
        '
        'FormUpgradeFw
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(475, 156)
        Me.Controls.Add(Me.ButtonAbort)
        Me.Controls.Add(Me.LabelMsg)
        Me.Controls.Add(Me.LabelCounter)
        Me.Controls.Add(Me.LabelNomeFile)
        Me.Controls.Add(Me.ProgressBarUpgrade)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "FormUpgradeFw"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "FormUpgradeFw"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ProgressBarUpgrade As System.Windows.Forms.ProgressBar
    Friend WithEvents LabelNomeFile As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents LabelCounter As System.Windows.Forms.Label
    Friend WithEvents LabelMsg As System.Windows.Forms.Label
    Friend WithEvents ButtonAbort As System.Windows.Forms.Button
End Class
