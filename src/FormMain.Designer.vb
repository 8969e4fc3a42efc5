Partial Public Class FormMain
    Inherits System.Windows.Forms.Form


#Region "STRUMENTI"

    Private Sub AdvancedToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AdvancedToolStripMenuItem.Click
        FormOpzioni.ShowDialog()

        ' The options dialog is modal, so these lines run only after it closes and pick up any
        ' change to flag_abilita_tools made there. Both flash-parameter tools are enabled or
        ' disabled together by the same flag.
        ConfiguraParamLettoreToolStripMenuItem.Enabled = prmConfig.flag_abilita_tools
        LeggiParametriFlashToolStripMenuItem.Enabled = prmConfig.flag_abilita_tools

        ' The log setting is assigned only when it differs from the stored option, so an unchanged
        ' option leaves the logger untouched.
        If log.EnableLog <> prmConfig.flag_enable_log Then
            log.EnableLog = prmConfig.flag_enable_log
        End If
    End Sub

    Private Sub LeggiParametriFlashToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LeggiParametriFlashToolStripMenuItem.Click
        StartOperazione(TIPO_OPERAZIONE.SOLO_LETTURA_FLASH)
    End Sub

    Private Sub TestBanconoteToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TestBanconoteToolStripMenuItem.Click
        Try
            StartOperazione(TIPO_OPERAZIONE.SOLO_TEST_BANCONOTE)
        Catch ex As Exception
            log.Ex("CalibrazioneToolStripMenuItem_Click", ex)
        End Try
    End Sub

    Private Sub ConfiguraParamLettoreToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConfiguraParamLettoreToolStripMenuItem.Click
        StartOperazione(TIPO_OPERAZIONE.SOLO_MODIFICA_PARAMETRI_DISPOSITIVO_BY_USER)
    End Sub

    Private Sub PreparaCartellaPBToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PreparaCartellaPBToolStripMenuItem.Click
        PreparaCartellaBanconoteConFileCriptati(True)

    End Sub

#End Region


#Region "OPZIONI"

    Private Sub CambiaLingua()
        ' Errors are skipped statement by statement, so a failure inside TraduciForm still leaves
        ' the new language stored in prmConfig.
        On Error Resume Next
        Dim lingua_selezionata As LINGUE = prmConfig.language

        If FormLingua.ApriForm(lingua_selezionata) = DialogResult.OK Then
            ' Cancel, or picking the language already in use, leaves the configuration and the
            ' form text unchanged.
            If prmConfig.language <> lingua_selezionata Then
                prmConfig.language = lingua_selezionata
                ' Both language values are updated before TraduciForm runs.
                lingua_impostata = lingua_selezionata
                TraduciForm()
            End If
        End If
    End Sub

    Private Sub LinguaLanguageToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinguaLanguageToolStripMenuItem.Click
        CambiaLingua()
    End Sub

    Private Sub OpzLanguageLinguaToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpzLanguageLinguaToolStripMenuItem.Click
        CambiaLingua()
    End Sub

#End Region

#Region "FILE"

    Private Sub EliminaFileToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EliminaFileToolStripMenuItem.Click
        EliminaFile()

    End Sub

#End Region

#Region "PULSANTI"

    Private Sub ButtonLeggiInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonLeggiInfo.Click
        StartOperazione(TIPO_OPERAZIONE.SOLO_LETTURA_INFO)
    End Sub


    'calibrazione: se l'ottica è nuova, va prima fatta una calibrazione completa, poi si possono fare parziali

    Private Sub CalibrazioneParzialeToolStripMenuItem_Click(sender As System.Object, e As EventArgs) Handles CalibrazioneParzialeToolStripMenuItem.Click
        StartOperazione(TIPO_OPERAZIONE.SOLO_CALIBRAZIONE_OTTICHE)
    End Sub


    Private Sub CalibrazioneToolStripMenuItem_Click(sender As System.Object, e As EventArgs) Handles CalibrazioneCompletaToolStripMenuItem.Click
        Try
            ' The encrypted calibration configuration must load before the operator is asked for
            ' the sample card. If it fails to load, nothing is started.
            If Load_Config_Calibrazione_Criptato() = False Then
                MostraMessageBox(FRASI.ERRORE_FILE_CONFIG_CALIB, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            ' Any result other than OK from the sample-card notice aborts the operation, and the
            ' calibration is never started.
            If FormAvvisoCartinaCampione.Apri() <> DialogResult.OK Then
                MostraMessageBox_Error(Traduci(FRASI.ERRORE_IMPOSSIBILE_CONTINUARE, OPZIONI_TRADUCI_FRASE.AS_IT_IS), "")
                Exit Sub
            End If

            StartOperazione(TIPO_OPERAZIONE.SOLO_CALIBRAZIONE)

        Catch ex As Exception
            log.Ex("CalibrazioneToolStripMenuItem_Click", ex)
        End Try

    End Sub


#End Region

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' In Finally so the base form is disposed even if disposing the components throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormMain))
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImportFilesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.EliminaFileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OptionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ComToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AdvancedToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpzLanguageLinguaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StrumentiToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.VerificaVersioneLettoreToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TestBanconoteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.CalibrazioneToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.CalibrazioneCompletaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CalibrazioneParzialeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.ConfiguraParamLettoreToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LeggiParametriFlashToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.StrumentiAvanzatiToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GeneraPacchettoALBToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PreparaCartellaPBToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.CriptaFileDAT1ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DecriptaFileBanconoteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LinguaLanguageToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.LabelMsg = New System.Windows.Forms.Label()
        Me.ButtonStart = New System.Windows.Forms.Button()
        Me.ComboBoxPacchetti = New System.Windows.Forms.ComboBox()
        Me.LabelNotePacchetto = New System.Windows.Forms.Label()
        Me.PictureBoxBilly = New System.Windows.Forms.PictureBox()
        Me.ButtonLeggiInfo = New System.Windows.Forms.Button()
        Me.LabelInfo = New System.Windows.Forms.Label()
        Me.PictureBoxOry = New System.Windows.Forms.PictureBox()
        Me.MenuStrip1.SuspendLayout()
        CType(Me.PictureBoxBilly, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBoxOry, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.OptionsToolStripMenuItem, Me.StrumentiToolStripMenuItem, Me.LinguaLanguageToolStripMenuItem, Me.ToolStripMenuItem1})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(635, 24)
        Me.MenuStrip1.TabIndex = 0
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ImportFilesToolStripMenuItem, Me.ToolStripSeparator5, Me.EliminaFileToolStripMenuItem, Me.ToolStripSeparator4, Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'ImportFilesToolStripMenuItem
        '
        Me.ImportFilesToolStripMenuItem.Name = "ImportFilesToolStripMenuItem"
        Me.ImportFilesToolStripMenuItem.Size = New System.Drawing.Size(145, 22)
        Me.ImportFilesToolStripMenuItem.Text = "Import Files..."
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(142, 6)
        '
        'EliminaFileToolStripMenuItem
        '
        Me.EliminaFileToolStripMenuItem.Name = "EliminaFileToolStripMenuItem"
        Me.EliminaFileToolStripMenuItem.Size = New System.Drawing.Size(145, 22)
        Me.EliminaFileToolStripMenuItem.Text = "Elimina File"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(142, 6)
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(145, 22)
        Me.ExitToolStripMenuItem.Text = "Exit"
        '
        'OptionsToolStripMenuItem
        '
        Me.OptionsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ComToolStripMenuItem, Me.AdvancedToolStripMenuItem, Me.OpzLanguageLinguaToolStripMenuItem})
        Me.OptionsToolStripMenuItem.Name = "OptionsToolStripMenuItem"
        Me.OptionsToolStripMenuItem.Size = New System.Drawing.Size(61, 20)
        Me.OptionsToolStripMenuItem.Text = "Options"
        '
        'ComToolStripMenuItem
        '
        Me.ComToolStripMenuItem.Name = "ComToolStripMenuItem"
        Me.ComToolStripMenuItem.Size = New System.Drawing.Size(176, 22)
        Me.ComToolStripMenuItem.Text = "Com..."
        '
        'AdvancedToolStripMenuItem
        '
        Me.AdvancedToolStripMenuItem.Name = "AdvancedToolStripMenuItem"
        Me.AdvancedToolStripMenuItem.Size = New System.Drawing.Size(176, 22)
        Me.AdvancedToolStripMenuItem.Text = "Advanced..."
        '
        'OpzLanguageLinguaToolStripMenuItem
        '
        Me.OpzLanguageLinguaToolStripMenuItem.Name = "OpzLanguageLinguaToolStripMenuItem"
        Me.OpzLanguageLinguaToolStripMenuItem.Size = New System.Drawing.Size(176, 22)
        Me.OpzLanguageLinguaToolStripMenuItem.Text = "Language/Lingua..."
        '
        'StrumentiToolStripMenuItem
        '
        Me.StrumentiToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.VerificaVersioneLettoreToolStripMenuItem, Me.TestBanconoteToolStripMenuItem, Me.ToolStripSeparator6, Me.CalibrazioneToolStripMenuItem1, Me.ToolStripSeparator2, Me.ConfiguraParamLettoreToolStripMenuItem, Me.LeggiParametriFlashToolStripMenuItem, Me.ToolStripSeparator1, Me.StrumentiAvanzatiToolStripMenuItem})
        Me.StrumentiToolStripMenuItem.Name = "StrumentiToolStripMenuItem"
        Me.StrumentiToolStripMenuItem.Size = New System.Drawing.Size(71, 20)
        Me.StrumentiToolStripMenuItem.Text = "Strumenti"
        '
        'VerificaVersioneLettoreToolStripMenuItem
        '
        Me.VerificaVersioneLettoreToolStripMenuItem.Name = "VerificaVersioneLettoreToolStripMenuItem"
        Me.VerificaVersioneLettoreToolStripMenuItem.Size = New System.Drawing.Size(225, 22)
        Me.VerificaVersioneLettoreToolStripMenuItem.Text = "Leggi versione lettore"
        '
        'TestBanconoteToolStripMenuItem
        '
        Me.TestBanconoteToolStripMenuItem.Name = "TestBanconoteToolStripMenuItem"
        Me.TestBanconoteToolStripMenuItem.Size = New System.Drawing.Size(225, 22)
        Me.TestBanconoteToolStripMenuItem.Text = "Test Validazione Banconote..."
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(222, 6)
        '
        'CalibrazioneToolStripMenuItem1
        '
        Me.CalibrazioneToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CalibrazioneCompletaToolStripMenuItem, Me.CalibrazioneParzialeToolStripMenuItem})
        Me.CalibrazioneToolStripMenuItem1.Name = "CalibrazioneToolStripMenuItem1"
        Me.CalibrazioneToolStripMenuItem1.Size = New System.Drawing.Size(225, 22)
        Me.CalibrazioneToolStripMenuItem1.Text = "Calibrazione"
        '
        'CalibrazioneCompletaToolStripMenuItem
        '
        Me.CalibrazioneCompletaToolStripMenuItem.Name = "CalibrazioneCompletaToolStripMenuItem"
        Me.CalibrazioneCompletaToolStripMenuItem.Size = New System.Drawing.Size(194, 22)
        Me.CalibrazioneCompletaToolStripMenuItem.Text = "Calibrazione Completa"
        '
        'CalibrazioneParzialeToolStripMenuItem
        '
        Me.CalibrazioneParzialeToolStripMenuItem.Name = "CalibrazioneParzialeToolStripMenuItem"
        Me.CalibrazioneParzialeToolStripMenuItem.Size = New System.Drawing.Size(194, 22)
        Me.CalibrazioneParzialeToolStripMenuItem.Text = "Calibrazione Parziale"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(222, 6)
        '
        'ConfiguraParamLettoreToolStripMenuItem
        '
        Me.ConfiguraParamLettoreToolStripMenuItem.Name = "ConfiguraParamLettoreToolStripMenuItem"
        Me.ConfiguraParamLettoreToolStripMenuItem.Size = New System.Drawing.Size(225, 22)
        Me.ConfiguraParamLettoreToolStripMenuItem.Text = "Modifica parametri lettore..."
        '
        'LeggiParametriFlashToolStripMenuItem
        '
        Me.LeggiParametriFlashToolStripMenuItem.Name = "LeggiParametriFlashToolStripMenuItem"
        Me.LeggiParametriFlashToolStripMenuItem.Size = New System.Drawing.Size(225, 22)
        Me.LeggiParametriFlashToolStripMenuItem.Text = "Log: Read Flash Parameters"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(222, 6)
        '
        'StrumentiAvanzatiToolStripMenuItem
        '
        Me.StrumentiAvanzatiToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.GeneraPacchettoALBToolStripMenuItem, Me.PreparaCartellaPBToolStripMenuItem, Me.ToolStripSeparator3, Me.CriptaFileDAT1ToolStripMenuItem, Me.DecriptaFileBanconoteToolStripMenuItem})
        Me.StrumentiAvanzatiToolStripMenuItem.Name = "StrumentiAvanzatiToolStripMenuItem"
        Me.StrumentiAvanzatiToolStripMenuItem.Size = New System.Drawing.Size(225, 22)
        Me.StrumentiAvanzatiToolStripMenuItem.Text = "Strumenti Avanzati"
        '
        'GeneraPacchettoALBToolStripMenuItem
        '
        Me.GeneraPacchettoALBToolStripMenuItem.Name = "GeneraPacchettoALBToolStripMenuItem"
        Me.GeneraPacchettoALBToolStripMenuItem.Size = New System.Drawing.Size(206, 22)
        Me.GeneraPacchettoALBToolStripMenuItem.Text = "Genera Pacchetto .ALB ..."
        '
        'PreparaCartellaPBToolStripMenuItem
        '
        Me.PreparaCartellaPBToolStripMenuItem.Name = "PreparaCartellaPBToolStripMenuItem"
        Me.PreparaCartellaPBToolStripMenuItem.Size = New System.Drawing.Size(206, 22)
        Me.PreparaCartellaPBToolStripMenuItem.Text = "Prepara Cartella PB"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(203, 6)
        '
        'CriptaFileDAT1ToolStripMenuItem
        '
        Me.CriptaFileDAT1ToolStripMenuItem.Name = "CriptaFileDAT1ToolStripMenuItem"
        Me.CriptaFileDAT1ToolStripMenuItem.Size = New System.Drawing.Size(206, 22)
        Me.CriptaFileDAT1ToolStripMenuItem.Text = "Cripta File (.DAT1) ..."
        '
        'DecriptaFileBanconoteToolStripMenuItem
        '
        Me.DecriptaFileBanconoteToolStripMenuItem.Name = "DecriptaFileBanconoteToolStripMenuItem"
        Me.DecriptaFileBanconoteToolStripMenuItem.Size = New System.Drawing.Size(206, 22)
        Me.DecriptaFileBanconoteToolStripMenuItem.Text = "Decripta File ..."
        '
        'LinguaLanguageToolStripMenuItem
        '
        Me.LinguaLanguageToolStripMenuItem.Image = Global.TeldeNor.My.Resources.Resources.inglese
        Me.LinguaLanguageToolStripMenuItem.Name = "LinguaLanguageToolStripMenuItem"
        Me.LinguaLanguageToolStripMenuItem.Size = New System.Drawing.Size(28, 20)
        Me.LinguaLanguageToolStripMenuItem.TextImageRelation = System.Windows.Forms.TextImageRelation.TextBeforeImage
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(24, 20)
        Me.ToolStripMenuItem1.Text = "?"
        '
        'Timer1
        '
        '
        'LabelMsg
        '
        Me.LabelMsg.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LabelMsg.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelMsg.Location = New System.Drawing.Point(12, 421)
        Me.LabelMsg.Name = "LabelMsg"
        Me.LabelMsg.Size = New System.Drawing.Size(611, 75)
        Me.LabelMsg.TabIndex = 9
        Me.LabelMsg.Text = "..." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "..." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.LabelMsg.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ButtonStart
        '
        Me.ButtonStart.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonStart.Location = New System.Drawing.Point(223, 39)
        Me.ButtonStart.Name = "ButtonStart"
        Me.ButtonStart.Size = New System.Drawing.Size(400, 70)
        Me.ButtonStart.TabIndex = 205
        Me.ButtonStart.Text = "Start"
        Me.ButtonStart.UseVisualStyleBackColor = True
        '
        'ComboBoxPacchetti
        '
        Me.ComboBoxPacchetti.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxPacchetti.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ComboBoxPacchetti.FormattingEnabled = True
        Me.ComboBoxPacchetti.Location = New System.Drawing.Point(223, 113)
        Me.ComboBoxPacchetti.Name = "ComboBoxPacchetti"
        Me.ComboBoxPacchetti.Size = New System.Drawing.Size(400, 26)
        Me.ComboBoxPacchetti.TabIndex = 206
        '
        'LabelNotePacchetto
        '
        Me.LabelNotePacchetto.Location = New System.Drawing.Point(223, 142)
        Me.LabelNotePacchetto.Name = "LabelNotePacchetto"
        Me.LabelNotePacchetto.Size = New System.Drawing.Size(400, 249)
        Me.LabelNotePacchetto.TabIndex = 207
        Me.LabelNotePacchetto.Text = "..."
        '
        'PictureBoxBilly
        '
        Me.PictureBoxBilly.Image = CType(resources.GetObject("PictureBoxBilly.Image"), System.Drawing.Image)
        Me.PictureBoxBilly.Location = New System.Drawing.Point(498, 283)
        Me.PictureBoxBilly.Name = "PictureBoxBilly"
        Me.PictureBoxBilly.Size = New System.Drawing.Size(135, 135)
        Me.PictureBoxBilly.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBoxBilly.TabIndex = 208
        Me.PictureBoxBilly.TabStop = False
        '
        'ButtonLeggiInfo
        '
        Me.ButtonLeggiInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonLeggiInfo.Location = New System.Drawing.Point(12, 39)
        Me.ButtonLeggiInfo.Name = "ButtonLeggiInfo"
        Me.ButtonLeggiInfo.Size = New System.Drawing.Size(200, 100)
        Me.ButtonLeggiInfo.TabIndex = 209
        Me.ButtonLeggiInfo.Text = "Leggi Info"
        Me.ButtonLeggiInfo.UseVisualStyleBackColor = True
        '
        'LabelInfo
        '
        Me.LabelInfo.Location = New System.Drawing.Point(12, 142)
        Me.LabelInfo.Name = "LabelInfo"
        Me.LabelInfo.Size = New System.Drawing.Size(200, 263)
        Me.LabelInfo.TabIndex = 210
        Me.LabelInfo.Text = "..."
        '
        'PictureBoxOry
        '
        Me.PictureBoxOry.Image = CType(resources.GetObject("PictureBoxOry.Image"), System.Drawing.Image)
        Me.PictureBoxOry.Location = New System.Drawing.Point(507, 283)
        Me.PictureBoxOry.Name = "PictureBoxOry"
        Me.PictureBoxOry.Size = New System.Drawing.Size(116, 135)
        Me.PictureBoxOry.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBoxOry.TabIndex = 212
        Me.PictureBoxOry.TabStop = False
        '
        'FormMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(635, 502)
        Me.Controls.Add(Me.PictureBoxOry)
        Me.Controls.Add(Me.LabelInfo)
        Me.Controls.Add(Me.ButtonLeggiInfo)
        Me.Controls.Add(Me.PictureBoxBilly)
        Me.Controls.Add(Me.LabelNotePacchetto)
        Me.Controls.Add(Me.ComboBoxPacchetti)
        Me.Controls.Add(Me.ButtonStart)
        Me.Controls.Add(Me.LabelMsg)
        Me.Controls.Add(Me.MenuStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.Name = "FormMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Main"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        CType(Me.PictureBoxBilly, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBoxOry, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
