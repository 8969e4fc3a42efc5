<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormLettoreTestBanconote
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
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.GroupBoxTestBanconote = New System.Windows.Forms.GroupBox()
        Me.GroupBoxUltimaBanconota = New System.Windows.Forms.GroupBox()
        Me.LabelBillId = New System.Windows.Forms.Label()
        Me.UltimaBanconota = New System.Windows.Forms.Label()
        Me.GroupBoxCounter = New System.Windows.Forms.GroupBox()
        Me.ButtonRipeti = New System.Windows.Forms.Button()
        Me.ButtonAnnulla = New System.Windows.Forms.Button()
        Me.Status = New System.Windows.Forms.Label()
        Me.GroupBoxTestBanconote.SuspendLayout()
        Me.GroupBoxUltimaBanconota.SuspendLayout()
        Me.SuspendLayout()
        '
        'Timer1
        '
        '
        'GroupBoxTestBanconote
        '
        Me.GroupBoxTestBanconote.BackColor = System.Drawing.Color.White
        Me.GroupBoxTestBanconote.Controls.Add(Me.GroupBoxUltimaBanconota)
        Me.GroupBoxTestBanconote.Controls.Add(Me.GroupBoxCounter)
        Me.GroupBoxTestBanconote.Location = New System.Drawing.Point(6, 3)
        Me.GroupBoxTestBanconote.Name = "GroupBoxTestBanconote"
        Me.GroupBoxTestBanconote.Size = New System.Drawing.Size(675, 317)
        Me.GroupBoxTestBanconote.TabIndex = 66
        Me.GroupBoxTestBanconote.TabStop = False
        '
        'GroupBoxUltimaBanconota
        '
        Me.GroupBoxUltimaBanconota.Controls.Add(Me.LabelBillId)
        Me.GroupBoxUltimaBanconota.Controls.Add(Me.UltimaBanconota)
        Me.GroupBoxUltimaBanconota.Location = New System.Drawing.Point(354, 13)
        Me.GroupBoxUltimaBanconota.Name = "GroupBoxUltimaBanconota"
        Me.GroupBoxUltimaBanconota.Size = New System.Drawing.Size(315, 124)
        Me.GroupBoxUltimaBanconota.TabIndex = 286
        Me.GroupBoxUltimaBanconota.TabStop = False
        Me.GroupBoxUltimaBanconota.Text = "Ultima banconota accettata"
        '
        'LabelBillId
        '
        Me.LabelBillId.AutoSize = True
        Me.LabelBillId.Location = New System.Drawing.Point(10, 103)
        Me.LabelBillId.Name = "LabelBillId"
        Me.LabelBillId.Size = New System.Drawing.Size(16, 13)
        Me.LabelBillId.TabIndex = 289
        Me.LabelBillId.Text = "..."
        '
        'UltimaBanconota
        '
        Me.UltimaBanconota.Font = New System.Drawing.Font("Microsoft Sans Serif", 26.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UltimaBanconota.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.UltimaBanconota.Location = New System.Drawing.Point(6, 16)
        Me.UltimaBanconota.Name = "UltimaBanconota"
        Me.UltimaBanconota.Size = New System.Drawing.Size(303, 92)
        Me.UltimaBanconota.TabIndex = 281
        Me.UltimaBanconota.Text = "..."
        Me.UltimaBanconota.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'GroupBoxCounter
        '
        Me.GroupBoxCounter.BackColor = System.Drawing.Color.Transparent
        Me.GroupBoxCounter.Location = New System.Drawing.Point(9, 13)
        Me.GroupBoxCounter.Name = "GroupBoxCounter"
        Me.GroupBoxCounter.Size = New System.Drawing.Size(339, 297)
        Me.GroupBoxCounter.TabIndex = 285
        Me.GroupBoxCounter.TabStop = False
        Me.GroupBoxCounter.Text = "Contatori"
        '
        'ButtonRipeti
        '
        Me.ButtonRipeti.Location = New System.Drawing.Point(567, 412)
        Me.ButtonRipeti.Name = "ButtonRipeti"
        Me.ButtonRipeti.Size = New System.Drawing.Size(114, 48)
        Me.ButtonRipeti.TabIndex = 70
        Me.ButtonRipeti.Text = "RESET"
        Me.ButtonRipeti.UseVisualStyleBackColor = True
        '
        'ButtonAnnulla
        '
        Me.ButtonAnnulla.Font = New System.Drawing.Font("Microsoft Sans Serif", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonAnnulla.Location = New System.Drawing.Point(259, 412)
        Me.ButtonAnnulla.Name = "ButtonAnnulla"
        Me.ButtonAnnulla.Size = New System.Drawing.Size(174, 48)
        Me.ButtonAnnulla.TabIndex = 69
        Me.ButtonAnnulla.Text = "FINE"
        Me.ButtonAnnulla.UseVisualStyleBackColor = True
        '
        'Status
        '
        Me.Status.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Status.Location = New System.Drawing.Point(6, 328)
        Me.Status.Name = "Status"
        Me.Status.Size = New System.Drawing.Size(681, 77)
        Me.Status.TabIndex = 72
        Me.Status.Text = "..."
        Me.Status.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'FormLettoreTestBanconote
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(693, 465)
        Me.Controls.Add(Me.Status)
        Me.Controls.Add(Me.ButtonRipeti)
        Me.Controls.Add(Me.ButtonAnnulla)
        Me.Controls.Add(Me.GroupBoxTestBanconote)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "FormLettoreTestBanconote"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "FormLettoreTestBanconote"
        Me.GroupBoxTestBanconote.ResumeLayout(False)
        Me.GroupBoxUltimaBanconota.ResumeLayout(False)
        Me.GroupBoxUltimaBanconota.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents GroupBoxTestBanconote As System.Windows.Forms.GroupBox
    Friend WithEvents UltimaBanconota As System.Windows.Forms.Label
    Friend WithEvents ButtonRipeti As System.Windows.Forms.Button
    Friend WithEvents ButtonAnnulla As System.Windows.Forms.Button
    Friend WithEvents Status As System.Windows.Forms.Label
    Friend WithEvents GroupBoxCounter As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBoxUltimaBanconota As System.Windows.Forms.GroupBox
    Friend WithEvents LabelBillId As System.Windows.Forms.Label
End Class
