<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormAvvisoTipoAcquisizione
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
    Friend WithEvents ButtonAnnulla As System.Windows.Forms.Button
    Friend WithEvents ButtonOk As System.Windows.Forms.Button

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormAvvisoTipoAcquisizione))
        Me.ButtonAnnulla = New System.Windows.Forms.Button()
        Me.ButtonOk = New System.Windows.Forms.Button()
        Me.LabelMsg = New System.Windows.Forms.Label()
        Me.RadioButtonLaterale = New System.Windows.Forms.RadioButton()
        Me.RadioButtonCentrale = New System.Windows.Forms.RadioButton()
        Me.SuspendLayout()
        '
        'ButtonAnnulla
        '
        Me.ButtonAnnulla.Location = New System.Drawing.Point(224, 400)
        Me.ButtonAnnulla.Name = "ButtonAnnulla"
        Me.ButtonAnnulla.Size = New System.Drawing.Size(130, 31)
        Me.ButtonAnnulla.TabIndex = 12
        Me.ButtonAnnulla.Text = "ANNULLA"
        Me.ButtonAnnulla.UseVisualStyleBackColor = True
        '
        'ButtonOk
        '
        Me.ButtonOk.Location = New System.Drawing.Point(88, 401)
        Me.ButtonOk.Name = "ButtonOk"
        Me.ButtonOk.Size = New System.Drawing.Size(130, 31)
        Me.ButtonOk.TabIndex = 11
        Me.ButtonOk.Text = "OK"
        Me.ButtonOk.UseVisualStyleBackColor = True
        '
        'LabelMsg
        '
        Me.LabelMsg.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelMsg.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.LabelMsg.Location = New System.Drawing.Point(12, 291)
        Me.LabelMsg.Name = "LabelMsg"
        Me.LabelMsg.Size = New System.Drawing.Size(427, 84)
        Me.LabelMsg.TabIndex = 10
        Me.LabelMsg.Text = "..."
        Me.LabelMsg.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'RadioButtonLaterale
        '
        Me.RadioButtonLaterale.CheckAlign = System.Drawing.ContentAlignment.TopLeft
        Me.RadioButtonLaterale.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RadioButtonLaterale.Image = CType(resources.GetObject("RadioButtonLaterale.Image"), System.Drawing.Image)
        Me.RadioButtonLaterale.Location = New System.Drawing.Point(18, 153)
        Me.RadioButtonLaterale.Name = "RadioButtonLaterale"
        Me.RadioButtonLaterale.Size = New System.Drawing.Size(422, 135)
        Me.RadioButtonLaterale.TabIndex = 16
        Me.RadioButtonLaterale.TabStop = True
        Me.RadioButtonLaterale.Text = "Laterale"
        Me.RadioButtonLaterale.TextImageRelation = System.Windows.Forms.TextImageRelation.TextAboveImage
        Me.RadioButtonLaterale.UseVisualStyleBackColor = True
        '
        'RadioButtonCentrale
        '
        Me.RadioButtonCentrale.CheckAlign = System.Drawing.ContentAlignment.TopLeft
        Me.RadioButtonCentrale.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RadioButtonCentrale.ForeColor = System.Drawing.Color.Black
        Me.RadioButtonCentrale.Image = CType(resources.GetObject("RadioButtonCentrale.Image"), System.Drawing.Image)
        Me.RadioButtonCentrale.Location = New System.Drawing.Point(17, 12)
        Me.RadioButtonCentrale.Name = "RadioButtonCentrale"
        Me.RadioButtonCentrale.Size = New System.Drawing.Size(422, 135)
        Me.RadioButtonCentrale.TabIndex = 17
        Me.RadioButtonCentrale.TabStop = True
        Me.RadioButtonCentrale.Text = "Centrale"
        Me.RadioButtonCentrale.TextImageRelation = System.Windows.Forms.TextImageRelation.TextAboveImage
        Me.RadioButtonCentrale.UseVisualStyleBackColor = True
        '
        'FormAvvisoTipoAcquisizione
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(448, 432)
        Me.Controls.Add(Me.RadioButtonCentrale)
        Me.Controls.Add(Me.RadioButtonLaterale)
        Me.Controls.Add(Me.ButtonAnnulla)
        Me.Controls.Add(Me.ButtonOk)
        Me.Controls.Add(Me.LabelMsg)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "FormAvvisoTipoAcquisizione"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "FormAvvisoTipoAcquisizione"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LabelMsg As System.Windows.Forms.Label
    Friend WithEvents RadioButtonLaterale As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonCentrale As System.Windows.Forms.RadioButton
End Class
