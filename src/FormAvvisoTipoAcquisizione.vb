Public Class FormAvvisoTipoAcquisizione

    Dim bottone_premuto As DialogResult
    Dim flag_centrale As Boolean

    Private Sub FormAvvisoTipoAcquisizione_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = Traduci(FRASI.NOME_APPLICAZIONE, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)

        ButtonAnnulla.Text = Traduci(FRASI.ANNULLA, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)

        RadioButtonCentrale.Text = Traduci(FRASI.ALLINEAMENTO_CX, OPZIONI_TRADUCI_FRASE.PRIMA_LETTERA_MAIUSCOLA)
        RadioButtonLaterale.Text = Traduci(FRASI.ALLINEAMENTO_DX, OPZIONI_TRADUCI_FRASE.PRIMA_LETTERA_MAIUSCOLA)

        LabelMsg.Text = Traduci(FRASI.SCEGLI_IL_TIPO_DI_BOCCA_LETTORE_ARM1, OPZIONI_TRADUCI_FRASE.PRIMA_LETTERA_MAIUSCOLA)

        bottone_premuto = DialogResult.Cancel 'Di default è premuto il tasto annulla
    End Sub

    Public Function Apri(ByRef flag_bocca_centrale As Boolean) As DialogResult
        Try

            ' Reset on every call, because Load runs only before the first showing. Closing with
            ' the title-bar button also leaves Cancel.
            bottone_premuto = DialogResult.Cancel 'Di default è premuto il tasto annulla
            flag_centrale = flag_bocca_centrale ' Memorizzo il valore che mi è stato passato

            ' Nothing is preselected, so OK waits until the operator picks a mouth type. OK is
            ' disabled after the unchecks, whose CheckedChanged enables it.
            RadioButtonCentrale.Checked = False
            RadioButtonLaterale.Checked = False
            ButtonOk.Enabled = False

            Me.ShowDialog()

            ' On Cancel, flag_centrale still holds the value passed in, so the caller's flag comes
            ' back unchanged.
            flag_bocca_centrale = flag_centrale ' Ritorno il valore di ingresso

            Return bottone_premuto

        Catch ex As Exception
            ModulePublic.log.Ex("FormAvvisoTipoAcquisizione.Apri", ex)
        End Try
        ' Reached only after a logged exception; in that case the caller's flag is not written.
        Return DialogResult.Cancel
    End Function

    Private Sub ButtonOk_Click(sender As Object, e As EventArgs) Handles ButtonOk.Click

        bottone_premuto = DialogResult.OK

        If RadioButtonCentrale.Checked = True Then
            flag_centrale = True
        Else
            flag_centrale = False
        End If

        Me.Close()

    End Sub

    Private Sub ButtonAnnulla_Click(sender As Object, e As EventArgs) Handles ButtonAnnulla.Click

        bottone_premuto = DialogResult.Cancel

        Me.Close()

    End Sub

    Private Sub RadioButtonCentrale_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonCentrale.CheckedChanged

        ' CheckedChanged also fires when a button becomes unchecked.
        ButtonOk.Enabled = True

    End Sub

    Private Sub RadioButtonLaterale_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonLaterale.CheckedChanged

        ButtonOk.Enabled = True

    End Sub
End Class
