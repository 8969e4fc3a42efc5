''' <summary>
''' Lets the user pick a language from the LINGUE values and returns its numeric value. ApriForm
''' seeds the current value, shows the form modally and writes the choice back through its ByRef
''' argument. The load handler lists each value from 0 to num_campi - 1 by name and preselects the
''' current one. Only OK sets the OK result and a new value, so other closes report Cancel and keep
''' the caller's value.
''' </summary>
Public Class FormLingua
    Private bottone_premuto As DialogResult
    Private selected_lingua As Integer


    Public Function ApriForm(ByRef lingua As Integer) As DialogResult
        Try
            Me.selected_lingua = lingua
            Me.bottone_premuto = DialogResult.Cancel
            Me.ShowDialog()
            lingua = Me.selected_lingua

            Return bottone_premuto

        Catch ex As Exception
            log.Ex("ApriForm", ex)
        End Try
        Return DialogResult.Cancel

    End Function


    ''' <summary>
    ''' Disposing on close means an instance is shown only once.
    ''' </summary>
    Private Sub FormLingua_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Me.Dispose()
    End Sub

    Private Sub FormLingua_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Try
            Me.ButtonOk.Enabled = False

            Me.Text = Traduci(FRASI.LANGUAGE, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)
            Me.ButtonOk.Text = Traduci(FRASI.OK, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)
            Me.ButtonAnnulla.Text = Traduci(FRASI.ANNULLA, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)

            Me.ComboBoxLingua.Items.Clear()

            Dim c As Integer
            ' Items are added in order from 0, so a list index equals the LINGUE value it shows,
            ' which lets the OK handler store SelectedIndex directly.
            For c = 0 To LINGUE.num_campi - 1
                Dim l As LINGUE
                l = c
                Me.ComboBoxLingua.Items.Add(l.ToString)
                If l = Me.selected_lingua Then
                    Me.ComboBoxLingua.SelectedIndex = c
                End If
            Next

            ' After the loop c equals num_campi, so OK is enabled whenever at least one language
            ' is listed.
            If c > 0 Then
                Me.ButtonOk.Enabled = True
            End If

        Catch ex As Exception
            log.Ex("FormLingua_Load", ex)
        End Try
    End Sub

    Private Sub ButtonOk_Click(sender As Object, e As EventArgs) Handles ButtonOk.Click
        If Me.ComboBoxLingua.SelectedIndex < 0 Then Exit Sub

        Try
            Me.selected_lingua = Me.ComboBoxLingua.SelectedIndex

        Catch ex As Exception
            log.Ex("ButtonOk_Click", ex)
        End Try

        Me.bottone_premuto = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub ButtonAnnulla_Click(sender As Object, e As EventArgs) Handles ButtonAnnulla.Click
        Me.bottone_premuto = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
