' Drives application startup. On load the form sets its title from the product version, then runs
' Main, which loads the configuration and the encrypted calibration configuration, logs runtime
' details, and may unlock advanced functions with a password. When no config file exists it asks
' for language and COM port, then imports files, shows FormMain modally and saves the
' configuration afterwards. Any cancellation or exception ends in an error message and process
' termination.
Imports System.Windows.Forms

Public Class FormStart

    ' La password delle funzioni avanzate non sta in chiaro: solo il suo PBKDF2 (SHA-256, 100000
    ' iterazioni) con il sale qui sotto, entrambi in Base64.
    Const SALE_PASSWORD_SUPER_USER = "RCAbRNmMM24/yhYjtqilHT=="
    Const HASH_PASSWORD_SUPER_USER = "2ToZjR1nhoB0SkVygqwiUqSTcw2sGZXk5/3dqHKqtTd="
    Const USER_SUPER_USER = "bratevia"

    Private Sub Main()

        Try

            Me.Visible = True
            Aspetta(750)

            'carica la configurazione
            If Not Load_Config() Then
                MostraMessageBox(FRASI.ERRORE_FILE_CONFIG, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End If

            ' Logging can only be set after Load_Config, since the flag comes from the loaded
            ' configuration.
            If Not prmConfig.flag_enable_log Then
                log.EnableLog = False
            End If

            'logga le info sul dotNET
            Try
                log.Msg("===================================================", True)

                Dim str = "Environment.Version.ToString=" & Environment.Version.ToString
                log.Msg(str, True)

                str = "Environment.Is64BitOperatingSystem=" & Environment.Is64BitOperatingSystem
                log.Msg(str, True)

                str = "Environment.Is64BitProcess=" & Environment.Is64BitProcess
                log.Msg(str, True)

            Catch ex As Exception
                log.Ex("Main", ex)
            End Try

            Try
                Dim str As String = ""
                str = "Application.StartupPath=" & Application.StartupPath
                log.Msg(str, True)

            Catch ex As Exception
                log.Ex("Main", ex)
            End Try


            'carica la configurazione calibrazione
            If Not Load_Config_Calibrazione_Criptato() Then
                MostraMessageBox(FRASI.ERRORE_FILE_CONFIG_CALIB, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            ' Reset first, so the flag is true only after a matching password in this run.
            prmConfig.flag_enable_super_user = False
            If prmConfig.user.Trim = USER_SUPER_USER Then
                Dim str_password = ""
                Try
                    str_password = InputBox("Password per abilitare funzioni avanzate", "Password")
                Catch ex As Exception
                    Exit Sub
                End Try
                Dim hash_password As Byte()
                ' Derives 32 bytes with the same salt, iteration count and SHA-256 used for the
                ' stored value, then compares the Base64 forms.
                Using pbkdf2 As New Security.Cryptography.Rfc2898DeriveBytes(str_password, Convert.FromBase64String(SALE_PASSWORD_SUPER_USER), 100000, Security.Cryptography.HashAlgorithmName.SHA256)
                    hash_password = pbkdf2.GetBytes(32)
                End Using
                If Convert.ToBase64String(hash_password) = HASH_PASSWORD_SUPER_USER Then
                    prmConfig.flag_enable_super_user = True
                    ' Advanced mode forces logging on even when the configuration disabled it.
                    prmConfig.flag_enable_log = True
                    log.EnableLog = True

                End If
            End If

            'apre la form per la selezione della lingua, se il file non esiste
            If Not prmConfig.file_exist Then
                ' Asked only on first run, when no config file was found; cancelling leaves the
                ' Try and shows the fatal error.
                If FormLingua.ApriForm(prmConfig.language) <> DialogResult.OK Then
                    Exit Try
                End If
            End If
            ' Set whether the language came from the file or the dialog.
            lingua_impostata = prmConfig.language

            'apre la form per la selezione della porta com, se il file non esiste
            If Not prmConfig.file_exist Then
                If FormCom.ApriForm(prmConfig.num_porta_com) <> DialogResult.OK Then
                    Exit Try
                End If
            End If

            FormMain.last_imported_pacchetto_fname = ""

            If Not FormMain.ProceduraImportFiles() Then
                Exit Try
            End If

            ' Save_Config runs only after the modal FormMain has closed.
            Me.Visible = False
            FormMain.ShowDialog()

            'salva la configurazione
            Save_Config()

            ' Skips the fatal error message on the normal path.
            Exit Sub
        Catch ex As Exception
            log.Ex("Main: ", ex)
        End Try


        ' Reached after an Exit Try or a caught exception.
        MostraMessageBox(FRASI.ERRORE_IMPOSSIBILE_ESEGUIRE_APPLICAZIONE, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End

    End Sub

    Private Sub FormStart_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Set before Main so the title and later code see the version.
        VERSIONE_SW = Application.ProductVersion
        Dim titolo As String = Traduci(FRASI.NOME_APPLICAZIONE, OPZIONI_TRADUCI_FRASE.AS_IT_IS) & " v." & VERSIONE_SW
        Me.Text = titolo
        LabelTitolo.Text = titolo
        ' Main runs inside Load, so the End after it closes the process whatever the outcome.
        Me.Main()
        End
    End Sub

    Private Sub LabelTitolo_Click(sender As Object, e As EventArgs) Handles LabelTitolo.Click

    End Sub
End Class
