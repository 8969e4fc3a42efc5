''' <summary>
''' Shows the program name from Traduci, unchanged, as both window title and label, plus the product
''' version; the OK button closes the form.
''' </summary>
Public Class FormAbout

    Private Sub FormAbout_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim nome As String = Traduci(FRASI.NOME_APPLICAZIONE, OPZIONI_TRADUCI_FRASE.AS_IT_IS)
        Me.Text = nome
        LabelNome.Text = nome
        LabelVersione.Text = "v." & Application.ProductVersion
    End Sub

    Private Sub ButtonOk_Click(sender As Object, e As EventArgs) Handles ButtonOk.Click
        Me.Close()
    End Sub
End Class
