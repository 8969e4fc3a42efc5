''' <summary>
''' Modal dialog that lets the user pick the reader device type, the ccTalk checksum type and,
''' optionally, the pulse on/off times in ms. Apri copies the caller's values into private fields,
''' then shows the form with ShowDialog. The Load handler presets the controls from those fields.
''' The OK handler reads the controls back into the fields and records OK. When the dialog closes,
''' Apri copies the fields back to the caller's ByRef arguments only if OK was recorded.
''' </summary>
Public Class FormConfiguraParametriFlash

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Apri la dialog
    ''' </summary>
    ''' <param name="tipo_dispositivo">tipo_dispositivo</param>
    ''' <returns>
    ''' DialogResult (INT):
    ''' </returns>
    ''' -----------------------------------------------------------------------------
    Public Function Apri(ByRef tipo_dispositivo As Integer, ByRef tipo_checksum As Integer, ByRef pulse_time_on_ms As Byte, _
                         ByRef pulse_time_off_ms As Byte, _
                         ByVal abilita_modifica_time As Boolean) As DialogResult
        Try
            ' Starting at Cancel means closing the window without either button, which leaves the
            ' FormClosed handler empty, is treated as Cancel.
            Me.bottone_premuto = DialogResult.Cancel
            ' These fields must be set before ShowDialog, because the Load handler reads them to
            ' preset the radio buttons and numeric controls.
            Me.tipo_dispositivo_scelto = CType(tipo_dispositivo, TIPO_DISPOSITIVO_LETTORE)
            Me.tipo_checksum_scelto = CType(tipo_checksum, TIPO_CHECKSUM_CCTALK)
            Me.time_on_ms_scelto = pulse_time_on_ms
            Me.time_off_ms_scelto = pulse_time_off_ms
            Me.flag_enable_modifica_time = abilita_modifica_time
            '
            Me.ShowDialog()
            '
            log.Msg("FormConfiguraParametriFlash.Apri: bottone_premuto=" & Me.bottone_premuto, True)
            ' The caller's arguments are overwritten only on OK; on Cancel they keep the values
            ' passed in.
            If (Me.bottone_premuto = DialogResult.OK) Then
                '
                tipo_dispositivo = CInt(Me.tipo_dispositivo_scelto)
                tipo_checksum = CInt(Me.tipo_checksum_scelto)
                pulse_time_on_ms = Me.time_on_ms_scelto
                pulse_time_off_ms = Me.time_off_ms_scelto
                log.Msg("tipo_dispositivo=" & tipo_dispositivo.ToString, True)
                log.Msg("tipo_checksum_scelto=" & Me.tipo_checksum_scelto.ToString, True)
                log.Msg("pulse witdh=" & pulse_time_on_ms.ToString & " " & Me.time_off_ms_scelto.ToString, True)
                '
            Else
                '
            End If

            ' Returns the result recorded by the button handlers, not the value returned by
            ' ShowDialog.
            Return Me.bottone_premuto
        Catch ex As Exception
            '
            log.Ex("Apri", ex)
        End Try
        '
        Return DialogResult.Cancel
    End Function

    Private Sub FormConfiguraParametriFlash_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed

    End Sub

    Private Sub FormConfiguraParametriFlash_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        On Error Resume Next
        '
        Me.Text = Traduci(FRASI.MODIFICA_PARAMETRI_LETTORE, OPZIONI_TRADUCI_FRASE.AS_IT_IS)
        Me.LabelMsg.Text = Traduci(FRASI.MODIFICA_PARAMETRI_PREMI_OK_PER_SALVARE, OPZIONI_TRADUCI_FRASE.AS_IT_IS)
        Me.LabelPulseWidth.Text = Traduci(FRASI.IMPOSTAZIONE_PULSE_WIDTH_SW5, OPZIONI_TRADUCI_FRASE.AS_IT_IS)
        Me.ButtonOk.Text = Traduci(FRASI.OK, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)
        Me.ButtonAnnulla.Text = Traduci(FRASI.ANNULLA, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)
        ' Any checksum value other than CRC_16_BIT shows the simple checksum button, so pressing
        ' OK turns such a value into SIMPLE_CHECKSUM_8_BIT.
        If (Me.tipo_checksum_scelto = TIPO_CHECKSUM_CCTALK.CRC_16_BIT) Then
            Me.RadioButtonCrc16.Checked = True
        Else
            Me.RadioButtonChecksum.Checked = True
        End If
        ' Any device other than ORY_ONE shows as BILLY_ONE, and pressing OK saves it as BILLY_ONE.
        If (Me.tipo_dispositivo_scelto = TIPO_DISPOSITIVO_LETTORE.ORY_ONE) Then
            Me.RadioButtonOryOne.Checked = True
        Else
            Me.RadioButtonBillyOne.Checked = True
        End If
        ' A Byte cannot be negative, so this fires when either time is zero, and then both are
        ' reset. For example, on=50 and off=0 becomes 200/200. This reset also happens with the
        ' time controls hidden, so OK returns 200/200 to the caller.
        If Me.time_on_ms_scelto <= 0 Or Me.time_off_ms_scelto <= 0 Then
            '
            ' Valore di default
            Me.time_on_ms_scelto = VALORE_PULSE_WIDTH_DEF
            Me.time_off_ms_scelto = VALORE_PULSE_WIDTH_DEF
            '
        End If
        If (Me.flag_enable_modifica_time = True) Then
            Me.GroupBoxPulse.Visible = True
            ' If the value lies outside the control's Minimum/Maximum, the assignment throws, and
            ' On Error Resume Next skips it.
            Me.NumericUpDownPulseOn.Value = CDec(Me.time_on_ms_scelto)
            Me.NumericUpDownPulseOff.Value = CDec(Me.time_off_ms_scelto)
        Else
            Me.GroupBoxPulse.Visible = False
        End If
    End Sub

    Private Sub ButtonOk_Click(sender As Object, e As EventArgs) Handles ButtonOk.Click
        On Error Resume Next
        '
        Me.tipo_checksum_scelto = TIPO_CHECKSUM_CCTALK.SIMPLE_CHECKSUM_8_BIT
        ' Starts from the simple checksum and switches only if the CRC16 button is checked.
        If (Me.RadioButtonCrc16.Checked = True) Then Me.tipo_checksum_scelto = TIPO_CHECKSUM_CCTALK.CRC_16_BIT
        '
        Me.tipo_dispositivo_scelto = TIPO_DISPOSITIVO_LETTORE.BILLY_ONE
        If (Me.RadioButtonOryOne.Checked = True) Then Me.tipo_dispositivo_scelto = TIPO_DISPOSITIVO_LETTORE.ORY_ONE
        '
        ' With time editing off the controls are hidden and never loaded, so the times passed in
        ' are kept.
        If Me.flag_enable_modifica_time Then
            ' CByte rounds the decimal control value to a whole number.
            Me.time_on_ms_scelto = CByte(Me.NumericUpDownPulseOn.Value)
            Me.time_off_ms_scelto = CByte(Me.NumericUpDownPulseOff.Value)
        End If
        '
        Me.bottone_premuto = DialogResult.OK
        ' Closing ends ShowDialog, and control returns to Apri, which then reads the fields.
        Me.Close()
    End Sub

    Private Sub ButtonAnnulla_Click(sender As Object, e As EventArgs) Handles ButtonAnnulla.Click
        ' Apri then ignores any control changes and leaves the caller's arguments untouched.
        Me.bottone_premuto = DialogResult.Cancel
        Me.Close()
    End Sub

    ' ---------------------------------------
    ' M E M B E R
    ' ---------------------------------------
    Private tipo_dispositivo_scelto As TIPO_DISPOSITIVO_LETTORE
    Private tipo_checksum_scelto As TIPO_CHECKSUM_CCTALK
    Private bottone_premuto As DialogResult
    ' ms
    Private Const VALORE_PULSE_WIDTH_DEF As Byte = 200
    ' Durata ON (ms) scelta
    Private time_on_ms_scelto As Byte
    Private time_off_ms_scelto As Byte
    ''' <summary>
    ''' Controls whether Load shows the pulse group and whether OK reads the numeric controls.
    ''' </summary>
    Private flag_enable_modifica_time As Boolean
End Class
