''' <summary>
''' Asks the operator to confirm they hold the sample card before calibration, returning OK only
''' when the OK button closes the dialog. Apri resets the stored result to Cancel and blocks in
''' ShowDialog. The button handlers set the result and close the form, so closing the window any
''' other way yields Cancel.
''' </summary>
Public Class FormAvvisoCartinaCampione

    Dim bottone_premuto As DialogResult
    Public Function Apri() As DialogResult
        Try

            bottone_premuto = DialogResult.Cancel 'Di default è premuto il tasto annulla

            ShowDialog()

            Return bottone_premuto

        Catch ex As Exception
            ModulePublic.log.Ex("FormAvvisoCartinaCampione.Apri", ex)
        End Try
        ' Reached only after an exception has been logged.
        Return DialogResult.Cancel
    End Function

    Private Sub FormAvvisoCartinaCampione_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Me.Text = Traduci(FRASI.CALIBRAZIONE_FULL, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)
        ButtonAnnulla.Text = Traduci(FRASI.ANNULLA, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)
        LabelMsg.Text = Traduci(FRASI.VERIFICA_POSSESSO_CARTA_CAMPIONE_AA_0233, OPZIONI_TRADUCI_FRASE.AS_IT_IS)

        bottone_premuto = DialogResult.Cancel 'Di default è premuto il tasto annulla

    End Sub

    Private Sub ButtonOk_Click(sender As Object, e As EventArgs) Handles ButtonOk.Click

        bottone_premuto = DialogResult.OK

        Me.Close()

    End Sub

    Private Sub ButtonAnnulla_Click(sender As Object, e As EventArgs) Handles ButtonAnnulla.Click

        bottone_premuto = DialogResult.Cancel

        Me.Close()

    End Sub
End Class
