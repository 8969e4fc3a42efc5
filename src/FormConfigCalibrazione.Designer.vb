<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormConfigCalibrazione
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
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.GroupBoxAF = New System.Windows.Forms.GroupBox()
        Me.RadioButtonSensAFMedia = New System.Windows.Forms.RadioButton()
        Me.RadioButtonSensAFLow = New System.Windows.Forms.RadioButton()
        Me.RadioButtonSensAFHigh = New System.Windows.Forms.RadioButton()
        Me.ButtonAnnulla = New System.Windows.Forms.Button()
        Me.ButtonOk = New System.Windows.Forms.Button()
        Me.GroupBoxAF.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBoxAF
        '
        Me.GroupBoxAF.Controls.Add(Me.RadioButtonSensAFMedia)
        Me.GroupBoxAF.Controls.Add(Me.RadioButtonSensAFLow)
        Me.GroupBoxAF.Controls.Add(Me.RadioButtonSensAFHigh)
        Me.GroupBoxAF.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBoxAF.Location = New System.Drawing.Point(3, 7)
        Me.GroupBoxAF.Name = "GroupBoxAF"
        Me.GroupBoxAF.Size = New System.Drawing.Size(390, 106)
        Me.GroupBoxAF.TabIndex = 0
        Me.GroupBoxAF.TabStop = False
        Me.GroupBoxAF.Text = "SENSIBILITA' SENSORI AF"
        '
        'RadioButtonSensAFMedia
        '
        Me.RadioButtonSensAFMedia.AutoSize = True
        Me.RadioButtonSensAFMedia.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RadioButtonSensAFMedia.Location = New System.Drawing.Point(10, 49)
        Me.RadioButtonSensAFMedia.Name = "RadioButtonSensAFMedia"
        Me.RadioButtonSensAFMedia.Size = New System.Drawing.Size(129, 20)
        Me.RadioButtonSensAFMedia.TabIndex = 2
        Me.RadioButtonSensAFMedia.Text = "Sensibilità Media"
        Me.RadioButtonSensAFMedia.UseVisualStyleBackColor = True
        '
        'RadioButtonSensAFLow
        '
        Me.RadioButtonSensAFLow.AutoSize = True
        Me.RadioButtonSensAFLow.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RadioButtonSensAFLow.Location = New System.Drawing.Point(10, 75)
        Me.RadioButtonSensAFLow.Name = "RadioButtonSensAFLow"
        Me.RadioButtonSensAFLow.Size = New System.Drawing.Size(130, 20)
        Me.RadioButtonSensAFLow.TabIndex = 1
        Me.RadioButtonSensAFLow.Text = "Sensibilità Bassa"
        Me.RadioButtonSensAFLow.UseVisualStyleBackColor = True
        '
        'RadioButtonSensAFHigh
        '
        Me.RadioButtonSensAFHigh.AutoSize = True
        Me.RadioButtonSensAFHigh.Checked = True
        Me.RadioButtonSensAFHigh.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RadioButtonSensAFHigh.Location = New System.Drawing.Point(10, 23)
        Me.RadioButtonSensAFHigh.Name = "RadioButtonSensAFHigh"
        Me.RadioButtonSensAFHigh.Size = New System.Drawing.Size(114, 20)
        Me.RadioButtonSensAFHigh.TabIndex = 0
        Me.RadioButtonSensAFHigh.TabStop = True
        Me.RadioButtonSensAFHigh.Text = "Sensibilità Alta"
        Me.RadioButtonSensAFHigh.UseVisualStyleBackColor = True
        '
        'ButtonAnnulla
        '
        Me.ButtonAnnulla.Location = New System.Drawing.Point(196, 133)
        Me.ButtonAnnulla.Name = "ButtonAnnulla"
        Me.ButtonAnnulla.Size = New System.Drawing.Size(130, 31)
        Me.ButtonAnnulla.TabIndex = 9
        Me.ButtonAnnulla.Text = "ANNULLA"
        Me.ButtonAnnulla.UseVisualStyleBackColor = True
        '
        'ButtonOk
        '
        Me.ButtonOk.Location = New System.Drawing.Point(60, 134)
        Me.ButtonOk.Name = "ButtonOk"
        Me.ButtonOk.Size = New System.Drawing.Size(130, 31)
        Me.ButtonOk.TabIndex = 8
        Me.ButtonOk.Text = "OK"
        Me.ButtonOk.UseVisualStyleBackColor = True
        '
        'FormConfigCalibrazione
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Beige
        Me.ClientSize = New System.Drawing.Size(398, 176)
        Me.Controls.Add(Me.ButtonAnnulla)
        Me.Controls.Add(Me.ButtonOk)
        Me.Controls.Add(Me.GroupBoxAF)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "FormConfigCalibrazione"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Calibrazione"
        Me.GroupBoxAF.ResumeLayout(False)
        Me.GroupBoxAF.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBoxAF As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonSensAFLow As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonSensAFHigh As System.Windows.Forms.RadioButton
    Friend WithEvents ButtonAnnulla As System.Windows.Forms.Button
    Friend WithEvents ButtonOk As System.Windows.Forms.Button
    Friend WithEvents RadioButtonSensAFMedia As System.Windows.Forms.RadioButton
End Class
