<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormConfiguraParametriFlash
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
        Me.ButtonAnnulla = New System.Windows.Forms.Button()
        Me.ButtonOk = New System.Windows.Forms.Button()
        Me.GroupBoxSelectTipo = New System.Windows.Forms.GroupBox()
        Me.RadioButtonOryOne = New System.Windows.Forms.RadioButton()
        Me.RadioButtonBillyOne = New System.Windows.Forms.RadioButton()
        Me.GroupBoxChecksum = New System.Windows.Forms.GroupBox()
        Me.RadioButtonCrc16 = New System.Windows.Forms.RadioButton()
        Me.RadioButtonChecksum = New System.Windows.Forms.RadioButton()
        Me.LabelMsg = New System.Windows.Forms.Label()
        Me.GroupBoxPulse = New System.Windows.Forms.GroupBox()
        Me.NumericUpDownPulseOn = New System.Windows.Forms.NumericUpDown()
        Me.NumericUpDownPulseOff = New System.Windows.Forms.NumericUpDown()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.LabelPulseWidth = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.GroupBoxSelectTipo.SuspendLayout()
        Me.GroupBoxChecksum.SuspendLayout()
        Me.GroupBoxPulse.SuspendLayout()
        CType(Me.NumericUpDownPulseOn, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownPulseOff, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ButtonAnnulla
        '
        Me.ButtonAnnulla.Location = New System.Drawing.Point(206, 290)
        Me.ButtonAnnulla.Name = "ButtonAnnulla"
        Me.ButtonAnnulla.Size = New System.Drawing.Size(130, 31)
        Me.ButtonAnnulla.TabIndex = 208
        Me.ButtonAnnulla.Text = "ANNULLA"
        Me.ButtonAnnulla.UseVisualStyleBackColor = True
        '
        'ButtonOk
        '
        Me.ButtonOk.Location = New System.Drawing.Point(70, 290)
        Me.ButtonOk.Name = "ButtonOk"
        Me.ButtonOk.Size = New System.Drawing.Size(130, 31)
        Me.ButtonOk.TabIndex = 207
        Me.ButtonOk.Text = "AGGIORNA"
        Me.ButtonOk.UseVisualStyleBackColor = True
        '
        'GroupBoxSelectTipo
        '
        Me.GroupBoxSelectTipo.Controls.Add(Me.RadioButtonOryOne)
        Me.GroupBoxSelectTipo.Controls.Add(Me.RadioButtonBillyOne)
        Me.GroupBoxSelectTipo.Location = New System.Drawing.Point(3, 7)
        Me.GroupBoxSelectTipo.Name = "GroupBoxSelectTipo"
        Me.GroupBoxSelectTipo.Size = New System.Drawing.Size(404, 55)
        Me.GroupBoxSelectTipo.TabIndex = 206
        Me.GroupBoxSelectTipo.TabStop = False
        Me.GroupBoxSelectTipo.Text = "Device:"
        '
        'RadioButtonOryOne
        '
        Me.RadioButtonOryOne.AutoSize = True
        Me.RadioButtonOryOne.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RadioButtonOryOne.Location = New System.Drawing.Point(203, 19)
        Me.RadioButtonOryOne.Name = "RadioButtonOryOne"
        Me.RadioButtonOryOne.Size = New System.Drawing.Size(165, 24)
        Me.RadioButtonOryOne.TabIndex = 189
        Me.RadioButtonOryOne.Text = "ORYONE (Stacker)"
        Me.RadioButtonOryOne.UseVisualStyleBackColor = True
        '
        'RadioButtonBillyOne
        '
        Me.RadioButtonBillyOne.AutoSize = True
        Me.RadioButtonBillyOne.Checked = True
        Me.RadioButtonBillyOne.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RadioButtonBillyOne.Location = New System.Drawing.Point(19, 19)
        Me.RadioButtonBillyOne.Name = "RadioButtonBillyOne"
        Me.RadioButtonBillyOne.Size = New System.Drawing.Size(106, 24)
        Me.RadioButtonBillyOne.TabIndex = 188
        Me.RadioButtonBillyOne.TabStop = True
        Me.RadioButtonBillyOne.Text = "BILLYONE"
        Me.RadioButtonBillyOne.UseVisualStyleBackColor = True
        '
        'GroupBoxChecksum
        '
        Me.GroupBoxChecksum.Controls.Add(Me.RadioButtonCrc16)
        Me.GroupBoxChecksum.Controls.Add(Me.RadioButtonChecksum)
        Me.GroupBoxChecksum.Location = New System.Drawing.Point(3, 68)
        Me.GroupBoxChecksum.Name = "GroupBoxChecksum"
        Me.GroupBoxChecksum.Size = New System.Drawing.Size(404, 55)
        Me.GroupBoxChecksum.TabIndex = 209
        Me.GroupBoxChecksum.TabStop = False
        Me.GroupBoxChecksum.Text = "ccTalk message structure:"
        '
        'RadioButtonCrc16
        '
        Me.RadioButtonCrc16.AutoSize = True
        Me.RadioButtonCrc16.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RadioButtonCrc16.Location = New System.Drawing.Point(203, 19)
        Me.RadioButtonCrc16.Name = "RadioButtonCrc16"
        Me.RadioButtonCrc16.Size = New System.Drawing.Size(105, 24)
        Me.RadioButtonCrc16.TabIndex = 189
        Me.RadioButtonCrc16.Text = "16-bit CRC"
        Me.RadioButtonCrc16.UseVisualStyleBackColor = True
        '
        'RadioButtonChecksum
        '
        Me.RadioButtonChecksum.AutoSize = True
        Me.RadioButtonChecksum.Checked = True
        Me.RadioButtonChecksum.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RadioButtonChecksum.Location = New System.Drawing.Point(19, 19)
        Me.RadioButtonChecksum.Name = "RadioButtonChecksum"
        Me.RadioButtonChecksum.Size = New System.Drawing.Size(154, 24)
        Me.RadioButtonChecksum.TabIndex = 188
        Me.RadioButtonChecksum.TabStop = True
        Me.RadioButtonChecksum.Text = "Simple Checksum"
        Me.RadioButtonChecksum.UseVisualStyleBackColor = True
        '
        'LabelMsg
        '
        Me.LabelMsg.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelMsg.ForeColor = System.Drawing.Color.Black
        Me.LabelMsg.Location = New System.Drawing.Point(4, 194)
        Me.LabelMsg.Name = "LabelMsg"
        Me.LabelMsg.Size = New System.Drawing.Size(403, 72)
        Me.LabelMsg.TabIndex = 210
        Me.LabelMsg.Text = "Premi [OK] per confermare e modificare il dispositivo con le nuove impostazioni; " & _
    "premere [ANNULLA] per uscire senza modifiche."
        Me.LabelMsg.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'GroupBoxPulse
        '
        Me.GroupBoxPulse.Controls.Add(Me.Label5)
        Me.GroupBoxPulse.Controls.Add(Me.Label4)
        Me.GroupBoxPulse.Controls.Add(Me.Label2)
        Me.GroupBoxPulse.Controls.Add(Me.Label1)
        Me.GroupBoxPulse.Controls.Add(Me.NumericUpDownPulseOff)
        Me.GroupBoxPulse.Controls.Add(Me.NumericUpDownPulseOn)
        Me.GroupBoxPulse.Controls.Add(Me.LabelPulseWidth)
        Me.GroupBoxPulse.Location = New System.Drawing.Point(3, 129)
        Me.GroupBoxPulse.Name = "GroupBoxPulse"
        Me.GroupBoxPulse.Size = New System.Drawing.Size(404, 55)
        Me.GroupBoxPulse.TabIndex = 211
        Me.GroupBoxPulse.TabStop = False
        Me.GroupBoxPulse.Text = "Pulse mode:"
        '
        'NumericUpDownPulseOn
        '
        Me.NumericUpDownPulseOn.Location = New System.Drawing.Point(220, 29)
        Me.NumericUpDownPulseOn.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.NumericUpDownPulseOn.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDownPulseOn.Name = "NumericUpDownPulseOn"
        Me.NumericUpDownPulseOn.Size = New System.Drawing.Size(49, 20)
        Me.NumericUpDownPulseOn.TabIndex = 0
        Me.NumericUpDownPulseOn.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDownPulseOn.Value = New Decimal(New Integer() {200, 0, 0, 0})
        '
        'NumericUpDownPulseOff
        '
        Me.NumericUpDownPulseOff.Location = New System.Drawing.Point(303, 29)
        Me.NumericUpDownPulseOff.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.NumericUpDownPulseOff.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDownPulseOff.Name = "NumericUpDownPulseOff"
        Me.NumericUpDownPulseOff.Size = New System.Drawing.Size(49, 20)
        Me.NumericUpDownPulseOff.TabIndex = 1
        Me.NumericUpDownPulseOff.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDownPulseOff.Value = New Decimal(New Integer() {200, 0, 0, 0})
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(217, 13)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(49, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Time ON"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(300, 13)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(53, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Time OFF"
        '
        'LabelPulseWidth
        '
        Me.LabelPulseWidth.AutoSize = True
        Me.LabelPulseWidth.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelPulseWidth.Location = New System.Drawing.Point(15, 29)
        Me.LabelPulseWidth.Name = "LabelPulseWidth"
        Me.LabelPulseWidth.Size = New System.Drawing.Size(181, 16)
        Me.LabelPulseWidth.TabIndex = 4
        Me.LabelPulseWidth.Text = "Pulse width (Dip Switch 5 ON)"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(272, 29)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(26, 16)
        Me.Label4.TabIndex = 212
        Me.Label4.Text = "ms"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(355, 29)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(26, 16)
        Me.Label5.TabIndex = 213
        Me.Label5.Text = "ms"
        '
        'FormConfiguraParametriFlash
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(411, 347)
        Me.Controls.Add(Me.GroupBoxPulse)
        Me.Controls.Add(Me.LabelMsg)
        Me.Controls.Add(Me.GroupBoxChecksum)
        Me.Controls.Add(Me.ButtonAnnulla)
        Me.Controls.Add(Me.ButtonOk)
        Me.Controls.Add(Me.GroupBoxSelectTipo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "FormConfiguraParametriFlash"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Opzioni dispositivo:"
        Me.GroupBoxSelectTipo.ResumeLayout(False)
        Me.GroupBoxSelectTipo.PerformLayout()
        Me.GroupBoxChecksum.ResumeLayout(False)
        Me.GroupBoxChecksum.PerformLayout()
        Me.GroupBoxPulse.ResumeLayout(False)
        Me.GroupBoxPulse.PerformLayout()
        CType(Me.NumericUpDownPulseOn, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownPulseOff, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ButtonAnnulla As System.Windows.Forms.Button
    Friend WithEvents ButtonOk As System.Windows.Forms.Button
    Friend WithEvents GroupBoxSelectTipo As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonOryOne As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonBillyOne As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBoxChecksum As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonCrc16 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonChecksum As System.Windows.Forms.RadioButton
    Friend WithEvents LabelMsg As System.Windows.Forms.Label
    Friend WithEvents GroupBoxPulse As System.Windows.Forms.GroupBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownPulseOff As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumericUpDownPulseOn As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelPulseWidth As System.Windows.Forms.Label
End Class
