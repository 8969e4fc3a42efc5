<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormOpzioni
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
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.CheckBoxAggiornaFast = New System.Windows.Forms.CheckBox()
        Me.CheckBoxAbilitaToolSpeciali = New System.Windows.Forms.CheckBox()
        Me.ButtonAnnulla = New System.Windows.Forms.Button()
        Me.ButtonOk = New System.Windows.Forms.Button()
        Me.CheckBoxEnLog = New System.Windows.Forms.CheckBox()
        Me.ComboBoxAddress = New System.Windows.Forms.ComboBox()
        Me.LabelCctalkAddress = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.CheckBoxCercaAddress = New System.Windows.Forms.CheckBox()
        Me.PanelAddress = New System.Windows.Forms.Panel()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.PanelAddress.SuspendLayout()
        Me.SuspendLayout()
        '
        'CheckBoxAggiornaFast
        '
        Me.CheckBoxAggiornaFast.AutoSize = True
        Me.CheckBoxAggiornaFast.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CheckBoxAggiornaFast.Location = New System.Drawing.Point(6, 19)
        Me.CheckBoxAggiornaFast.Name = "CheckBoxAggiornaFast"
        Me.CheckBoxAggiornaFast.Size = New System.Drawing.Size(184, 20)
        Me.CheckBoxAggiornaFast.TabIndex = 0
        Me.CheckBoxAggiornaFast.Text = "Aggiorna firmware a 38400"
        Me.CheckBoxAggiornaFast.UseVisualStyleBackColor = True
        '
        'CheckBoxAbilitaToolSpeciali
        '
        Me.CheckBoxAbilitaToolSpeciali.AutoSize = True
        Me.CheckBoxAbilitaToolSpeciali.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CheckBoxAbilitaToolSpeciali.Location = New System.Drawing.Point(6, 45)
        Me.CheckBoxAbilitaToolSpeciali.Name = "CheckBoxAbilitaToolSpeciali"
        Me.CheckBoxAbilitaToolSpeciali.Size = New System.Drawing.Size(309, 20)
        Me.CheckBoxAbilitaToolSpeciali.TabIndex = 1
        Me.CheckBoxAbilitaToolSpeciali.Text = "Strumenti: Abilita menù impostazione tipo lettore"
        Me.CheckBoxAbilitaToolSpeciali.UseVisualStyleBackColor = True
        '
        'ButtonAnnulla
        '
        Me.ButtonAnnulla.Location = New System.Drawing.Point(208, 194)
        Me.ButtonAnnulla.Name = "ButtonAnnulla"
        Me.ButtonAnnulla.Size = New System.Drawing.Size(130, 31)
        Me.ButtonAnnulla.TabIndex = 7
        Me.ButtonAnnulla.Text = "ANNULLA"
        Me.ButtonAnnulla.UseVisualStyleBackColor = True
        '
        'ButtonOk
        '
        Me.ButtonOk.Location = New System.Drawing.Point(72, 195)
        Me.ButtonOk.Name = "ButtonOk"
        Me.ButtonOk.Size = New System.Drawing.Size(130, 31)
        Me.ButtonOk.TabIndex = 6
        Me.ButtonOk.Text = "OK"
        Me.ButtonOk.UseVisualStyleBackColor = True
        '
        'CheckBoxEnLog
        '
        Me.CheckBoxEnLog.AutoSize = True
        Me.CheckBoxEnLog.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CheckBoxEnLog.Location = New System.Drawing.Point(6, 71)
        Me.CheckBoxEnLog.Name = "CheckBoxEnLog"
        Me.CheckBoxEnLog.Size = New System.Drawing.Size(99, 20)
        Me.CheckBoxEnLog.TabIndex = 8
        Me.CheckBoxEnLog.Text = "Log: Enable"
        Me.CheckBoxEnLog.UseVisualStyleBackColor = True
        '
        'ComboBoxAddress
        '
        Me.ComboBoxAddress.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ComboBoxAddress.FormattingEnabled = True
        Me.ComboBoxAddress.Location = New System.Drawing.Point(109, 3)
        Me.ComboBoxAddress.MaxLength = 2
        Me.ComboBoxAddress.Name = "ComboBoxAddress"
        Me.ComboBoxAddress.Size = New System.Drawing.Size(65, 24)
        Me.ComboBoxAddress.TabIndex = 9
        '
        'LabelCctalkAddress
        '
        Me.LabelCctalkAddress.AutoSize = True
        Me.LabelCctalkAddress.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelCctalkAddress.Location = New System.Drawing.Point(6, 6)
        Me.LabelCctalkAddress.Name = "LabelCctalkAddress"
        Me.LabelCctalkAddress.Size = New System.Drawing.Size(101, 16)
        Me.LabelCctalkAddress.TabIndex = 10
        Me.LabelCctalkAddress.Text = "Address (hex) ="
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.PanelAddress)
        Me.GroupBox1.Controls.Add(Me.CheckBoxCercaAddress)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(388, 56)
        Me.GroupBox1.TabIndex = 11
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "ccTalk"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.CheckBoxAggiornaFast)
        Me.GroupBox2.Controls.Add(Me.CheckBoxAbilitaToolSpeciali)
        Me.GroupBox2.Controls.Add(Me.CheckBoxEnLog)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 68)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(388, 116)
        Me.GroupBox2.TabIndex = 12
        Me.GroupBox2.TabStop = False
        '
        'CheckBoxCercaAddress
        '
        Me.CheckBoxCercaAddress.AutoSize = True
        Me.CheckBoxCercaAddress.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CheckBoxCercaAddress.Location = New System.Drawing.Point(6, 17)
        Me.CheckBoxCercaAddress.Name = "CheckBoxCercaAddress"
        Me.CheckBoxCercaAddress.Size = New System.Drawing.Size(173, 20)
        Me.CheckBoxCercaAddress.TabIndex = 11
        Me.CheckBoxCercaAddress.Text = "Automatic search (40-47)"
        Me.CheckBoxCercaAddress.UseVisualStyleBackColor = True
        '
        'PanelAddress
        '
        Me.PanelAddress.Controls.Add(Me.ComboBoxAddress)
        Me.PanelAddress.Controls.Add(Me.LabelCctalkAddress)
        Me.PanelAddress.Location = New System.Drawing.Point(196, 12)
        Me.PanelAddress.Name = "PanelAddress"
        Me.PanelAddress.Size = New System.Drawing.Size(186, 35)
        Me.PanelAddress.TabIndex = 13
        '
        'FormOpzioni
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(411, 237)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.ButtonAnnulla)
        Me.Controls.Add(Me.ButtonOk)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "FormOpzioni"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "FormOpzioni"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.PanelAddress.ResumeLayout(False)
        Me.PanelAddress.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents CheckBoxAggiornaFast As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxAbilitaToolSpeciali As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonAnnulla As System.Windows.Forms.Button
    Friend WithEvents ButtonOk As System.Windows.Forms.Button
    Friend WithEvents CheckBoxEnLog As System.Windows.Forms.CheckBox
    Friend WithEvents ComboBoxAddress As System.Windows.Forms.ComboBox
    Friend WithEvents LabelCctalkAddress As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBoxCercaAddress As System.Windows.Forms.CheckBox
    Friend WithEvents PanelAddress As System.Windows.Forms.Panel
End Class
