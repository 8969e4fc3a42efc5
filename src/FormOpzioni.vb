''' <summary>
''' Options dialog that loads settings from prmConfig into its controls and writes them back only
''' when OK accepts the address. The fast-update box is the inverse of flag_aggiorna_slow in both
''' directions. The device address combo lists hex 28 to 2F, plus the stored address if it falls
''' outside that range. A rejected address turns the combo red and keeps the form open. Cancel
''' closes without touching prmConfig.
''' </summary>
Public Class FormOpzioni

    Private Sub FormOpzioni_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Me.Text = Traduci(FRASI.OPZIONI, OPZIONI_TRADUCI_FRASE.AS_IT_IS)
        ButtonOk.Text = Traduci(FRASI.OK, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)
        ButtonAnnulla.Text = Traduci(FRASI.ANNULLA, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)

        'restituisce all'utente le opzioni caricate
        CheckBoxAggiornaFast.Checked = Not prmConfig.flag_aggiorna_slow
        CheckBoxAbilitaToolSpeciali.Checked = prmConfig.flag_abilita_tools
        CheckBoxEnLog.Checked = prmConfig.flag_enable_log

        CheckBoxAggiornaFast.Text = Traduci(FRASI.AGGIORNA_A_38400, OPZIONI_TRADUCI_FRASE.AS_IT_IS)
        CheckBoxAbilitaToolSpeciali.Text = Traduci(FRASI.ABILITA_TUTTI_MENU_STRUMENTI, OPZIONI_TRADUCI_FRASE.AS_IT_IS)
        CheckBoxEnLog.Text = Traduci(FRASI.ABILITA_LOG, OPZIONI_TRADUCI_FRASE.AS_IT_IS)

        ' i tracks the index of each added item, so after the loop it equals 8, the index an
        ' appended item will get.
        Dim i = 0
        ComboBoxAddress.Items.Clear()
        ' count runs in decimal, so Hex yields 28 to 2F; the stored address is parsed as hex to
        ' compare, e.g. "2A" becomes 42 and selects index 2.
        For count = 40 To 47
            ComboBoxAddress.Items.Add(Hex(count).PadLeft(2, "0"))
            If count = Int("&H" & prmConfig.cct_address) Then
                ComboBoxAddress.SelectedIndex = i
            End If
            i = i + 1
        Next

        ' A stored address with no match in 28-2F is appended as stored and selected at index 8.
        If ComboBoxAddress.SelectedIndex < 0 Then
            ComboBoxAddress.Items.Add(prmConfig.cct_address)
            ComboBoxAddress.SelectedIndex = i
        End If

        PanelAddress.Enabled = Not prmConfig.flag_en_cct_address_automatic_search
        CheckBoxCercaAddress.Checked = prmConfig.flag_en_cct_address_automatic_search

    End Sub

    Private Sub ButtonOk_Click(sender As Object, e As EventArgs) Handles ButtonOk.Click

        Dim addressHex = ComboBoxAddress.Text.Trim().ToUpper()
        ' A single digit is padded, so "A" is checked and saved as "0A".
        If addressHex.Length = 1 Then addressHex = addressHex.PadLeft(2, "0")

        ' Each rejection paints the combo red without saving or closing;
        ' ComboBoxAddress_TextChanged restores white on the next edit.
        If Not IsValidHex(addressHex) Then
            ComboBoxAddress.BackColor = Color.Red
        ElseIf addressHex.Trim.Length > 2 Then
            ComboBoxAddress.BackColor = Color.Red
        ElseIf addressHex = "00" Then
            ComboBoxAddress.BackColor = Color.Red
        Else

            prmConfig.cct_address = addressHex

            'vediamo le opzioni decise dall'utente
            prmConfig.flag_aggiorna_slow = Not CheckBoxAggiornaFast.Checked
            prmConfig.flag_abilita_tools = CheckBoxAbilitaToolSpeciali.Checked
            prmConfig.flag_enable_log = CheckBoxEnLog.Checked
            prmConfig.flag_en_cct_address_automatic_search = CheckBoxCercaAddress.Checked

            Me.Close()

        End If

    End Sub

    Private Sub ButtonAnnulla_Click(sender As Object, e As EventArgs) Handles ButtonAnnulla.Click
        Me.Close()
    End Sub

    ' Chiusa con Close e poi eliminata, come FormCom e FormLingua: un Dispose diretto dentro
    ' ShowDialog lascia disabilitata la finestra principale sotto Mono.
    Private Sub FormOpzioni_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Me.Dispose()
    End Sub

    Private Sub ComboBoxAddress_TextChanged(sender As Object, e As EventArgs) Handles ComboBoxAddress.TextChanged
        ComboBoxAddress.BackColor = Color.White
    End Sub

    Private Sub CheckBoxCercaAddress_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxCercaAddress.CheckedChanged
        ' Same rule as on load: the manual address panel is usable only while automatic search is
        ' off.
        PanelAddress.Enabled = Not CheckBoxCercaAddress.Checked
    End Sub
End Class
