''' <summary>
''' Dialog for choosing the anti-fraud sensitivity level, which is saved to the shared prmConfig
''' only when OK is pressed. Apri shows the form modally and returns the result that the button
''' handlers recorded. On load, the form translates its captions through Traduci and checks the
''' radio button that matches the stored level.
''' </summary>
Public Class FormConfigCalibrazione

    ''' <summary>
    ''' Result that Apri returns; the button handlers set it just before Close.
    ''' </summary>
    Private bottone_premuto As DialogResult


    Public Function Apri() As DialogResult

        ' Reset on every call, so closing the window without a button, even after an earlier OK,
        ' reports Cancel.
        bottone_premuto = DialogResult.Cancel

        ' ShowDialog blocks until Close, so the next line reads the value the handler stored.
        ShowDialog()

        Return bottone_premuto

    End Function


    Private Sub FormConfigCalibrazione_Load(ByVal sender As System.Object, _
                                            ByVal e As System.EventArgs) _
                                            Handles MyBase.Load

        Me.Text = Traduci(FRASI.OPZIONI, OPZIONI_TRADUCI_FRASE.AS_IT_IS)
        ButtonOk.Text = Traduci(FRASI.OK, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)
        ButtonAnnulla.Text = Traduci(FRASI.ANNULLA, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)

        GroupBoxAF.Text = Traduci(FRASI.ANTI_FRODE, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)

        RadioButtonSensAFHigh.Text = Traduci(FRASI.HIGH_SENSIBILITY_AF, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)
        RadioButtonSensAFLow.Text = Traduci(FRASI.LOW_SENSIBILITY_AF, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)
        RadioButtonSensAFMedia.Text = Traduci(FRASI.MEDIUM_SENSIBILITY_AF, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)

        ' Any stored level other than BASSA or MEDIA selects High, so pressing OK rewrites it as
        ' ALTA_DEF.
        If prmConfig.livello_sens_af = FormLettoreCalibrazione.LIVELLI_SENSI_AF.BASSA Then
            RadioButtonSensAFLow.Checked = True
        ElseIf prmConfig.livello_sens_af = FormLettoreCalibrazione.LIVELLI_SENSI_AF.MEDIA Then
            RadioButtonSensAFMedia.Checked = True
        Else
            RadioButtonSensAFHigh.Checked = True
        End If

    End Sub


    Private Sub ButtonOk_Click(ByVal sender As System.Object, _
                               ByVal e As System.EventArgs) _
                               Handles ButtonOk.Click


        ' High is the fallback branch, written whenever neither Low nor Medium is checked.
        If RadioButtonSensAFLow.Checked Then
            prmConfig.livello_sens_af = FormLettoreCalibrazione.LIVELLI_SENSI_AF.BASSA
        ElseIf RadioButtonSensAFMedia.Checked Then
            prmConfig.livello_sens_af = FormLettoreCalibrazione.LIVELLI_SENSI_AF.MEDIA
        Else
            prmConfig.livello_sens_af = FormLettoreCalibrazione.LIVELLI_SENSI_AF.ALTA_DEF
        End If

        ' Set before Close so that Apri sees OK once ShowDialog returns.
        bottone_premuto = DialogResult.OK

        Close()

    End Sub


    Private Sub ButtonAnnulla_Click(ByVal sender As System.Object, _
                                    ByVal e As System.EventArgs) _
                                    Handles ButtonAnnulla.Click
        ' prmConfig stays unchanged; only the OK handler writes the level.
        bottone_premuto = DialogResult.Cancel
        Close()
    End Sub

End Class
