<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormLettoreProgrBanconote
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata usando Progettazione Windows Form.  
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ButtonAbort = New System.Windows.Forms.Button()
        Me.LabelMsg = New System.Windows.Forms.Label()
        Me.LabelCounter = New System.Windows.Forms.Label()
        Me.LabelNomeFile = New System.Windows.Forms.Label()
        Me.ProgressBarUpgrade = New System.Windows.Forms.ProgressBar()
        Me.SuspendLayout()
        '
        'Timer1
        '
        '
        'ButtonAbort
        '
        Me.ButtonAbort.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonAbort.Location = New System.Drawing.Point(143, 101)
        Me.ButtonAbort.Name = "ButtonAbort"
        Me.ButtonAbort.Size = New System.Drawing.Size(190, 40)
        Me.ButtonAbort.TabIndex = 64
        Me.ButtonAbort.Text = "ANNULLA"
        Me.ButtonAbort.UseVisualStyleBackColor = True
        '
        'LabelMsg
        '
        Me.LabelMsg.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelMsg.Location = New System.Drawing.Point(12, 78)
        Me.LabelMsg.Name = "LabelMsg"
        Me.LabelMsg.Size = New System.Drawing.Size(450, 20)
        Me.LabelMsg.TabIndex = 68
        Me.LabelMsg.Text = "..."
        Me.LabelMsg.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LabelCounter
        '
        Me.LabelCounter.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelCounter.Location = New System.Drawing.Point(371, 40)
        Me.LabelCounter.Name = "LabelCounter"
        Me.LabelCounter.Size = New System.Drawing.Size(91, 35)
        Me.LabelCounter.TabIndex = 67
        Me.LabelCounter.Text = "..."
        Me.LabelCounter.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'LabelNomeFile
        '
        Me.LabelNomeFile.AutoSize = True
        Me.LabelNomeFile.Location = New System.Drawing.Point(12, 40)
        Me.LabelNomeFile.Name = "LabelNomeFile"
        Me.LabelNomeFile.Size = New System.Drawing.Size(16, 13)
        Me.LabelNomeFile.TabIndex = 66
        Me.LabelNomeFile.Text = "..."
        '
        'ProgressBarUpgrade
        '
        Me.ProgressBarUpgrade.Location = New System.Drawing.Point(12, 12)
        Me.ProgressBarUpgrade.Maximum = 3
        Me.ProgressBarUpgrade.Name = "ProgressBarUpgrade"
        Me.ProgressBarUpgrade.Size = New System.Drawing.Size(450, 25)
        Me.ProgressBarUpgrade.Step = 1
        Me.ProgressBarUpgrade.TabIndex = 65
        '
        'FormLettoreProgrBanconote
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Khaki
        Me.ClientSize = New System.Drawing.Size(477, 177)
        Me.Controls.Add(Me.LabelMsg)
        Me.Controls.Add(Me.LabelCounter)
        Me.Controls.Add(Me.LabelNomeFile)
        Me.Controls.Add(Me.ProgressBarUpgrade)
        Me.Controls.Add(Me.ButtonAbort)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "FormLettoreProgrBanconote"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "FormLettoreProgrBanconote"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents ButtonAbort As System.Windows.Forms.Button
    Friend WithEvents LabelMsg As System.Windows.Forms.Label
    Friend WithEvents LabelCounter As System.Windows.Forms.Label
    Friend WithEvents LabelNomeFile As System.Windows.Forms.Label
    Friend WithEvents ProgressBarUpgrade As System.Windows.Forms.ProgressBar
End Class
