' Drives a bill reader through the CLettoreBanconote object and keeps the window's state for that
' work. Leggi_File_Parametri parses the embedded MappaFlashBillyOne resource into parametri_file
' and count_parametri_file. Leggi_Area_Parametri then reads each listed address from the reader
' and logs the bytes, so the map must be loaded first. AbilitaFasi turns operazione_scelta, or the
' selected package, into the fase_abilitata flags. SetResultError and SetResultOk record the
' outcome in esito_automa and show it through Status_Bar, and AbilitaControlliForm enables
' controls from the idle state, the package count and the identified board type.
Imports System
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports Microsoft.VisualBasic.FileIO

Imports BrateviaClassLibrary.ModuleIniFile
Imports BrateviaClassLibrary.ModuleCifratura
Imports BrateviaClassLibrary

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

    Private Const NOME_CARTELLA_PACCHETTI = "Files"
    Private Const ESTENSIONE_PACCHETTO = "ALB"

    Private stato_automa_main As STATI_AUTOMA_MAIN
    Private stato_save As Long
    Private flag_req_start As Boolean
    Private operazione_scelta As TIPO_OPERAZIONE
    ''' <summary>
    ''' Declared with upper bound 7, so it holds eight flags indexed by FASI_COLLAUDO values;
    ''' AbilitaFasi clears and refills all of them.
    ''' </summary>
    Private fase_abilitata(7) As Boolean
    Private tipo_dispositivo_desiderato As ModulePublic.TIPO_DISPOSITIVO_LETTORE
    Private tipo_checksum_desiderato As ModulePublic.TIPO_CHECKSUM_CCTALK
    Private esito_automa As ModulePublic.CODICI_RESULT_COLLAUDO
    Private opzioni As tOpzioniAutoma
    Private lista_pacchetti() As tPacchettoUpg
    ''' <summary>
    ''' When this is zero, AbilitaControlliForm keeps Start, the package combo and the delete menu
    ''' item disabled.
    ''' </summary>
    Private count_lista_pacchetti As Integer
    Private pacchetto_selezionato As tPacchettoUpg
    Private objLettore As New CLettoreBanconote(Nothing)
    Private last_path_open_file As String
    Public last_imported_pacchetto_fname As String
    Private info_lette_lettore As New CMyCCTalk.tInfoDispositivo
    Private flag_presenza_stacker_lettore As Boolean
    Private tipo_checksum_lettore As ModulePublic.TIPO_CHECKSUM_CCTALK
    Private time_on_ms As Byte
    Private time_off_ms As Byte
    Private sVersioneParametriBanconote_lettore As String
    Private infoIdentificazione As tInfoIdentificazione
    ''' <summary>
    ''' A tipo_scheda of NON_LO_SO here disables the same controls as an empty package list.
    ''' </summary>
    Private infoIdentificazioneSave As tInfoIdentificazione
    Private flagIlDispositivoECambiato As Boolean
    Private indici_pacchetto_combo() As Integer
    ''' <summary>
    ''' The array is grown one entry per accepted row, so it has exactly count_parametri_file
    ''' entries, or is Nothing when none were accepted; readers loop on the count and so never index
    ''' a Nothing array.
    ''' </summary>
    Private parametri_file() As tMappaParametri = Nothing
    Private count_parametri_file As Integer

    Public countCreaComboBox As Integer = 0

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OptionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ImportFilesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents LabelMsg As System.Windows.Forms.Label
    Friend WithEvents ButtonStart As System.Windows.Forms.Button
    Friend WithEvents ComboBoxPacchetti As System.Windows.Forms.ComboBox
    Friend WithEvents LabelNotePacchetto As System.Windows.Forms.Label
    Friend WithEvents StrumentiToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents VerificaVersioneLettoreToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StrumentiAvanzatiToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GeneraPacchettoALBToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CriptaFileDAT1ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DecriptaFileBanconoteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ComToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AdvancedToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PictureBoxBilly As System.Windows.Forms.PictureBox
    Friend WithEvents LeggiParametriFlashToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TestBanconoteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ConfiguraParamLettoreToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PreparaCartellaPBToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LinguaLanguageToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpzLanguageLinguaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents EliminaFileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ButtonLeggiInfo As System.Windows.Forms.Button
    Friend WithEvents LabelInfo As System.Windows.Forms.Label
    Friend WithEvents PictureBoxOry As System.Windows.Forms.PictureBox
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents CalibrazioneToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CalibrazioneCompletaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CalibrazioneParzialeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Splits the resource on CR and strips LF. Each row has the fields hex address, byte count,
    ''' description and optional hex data, separated by semicolons. Rows with fewer than three
    ''' fields or starting with ";" are skipped silently, and rows failing the numeric checks are
    ''' logged and skipped. The data field is parsed only when flagCaricaDati is True.
    ''' </summary>
    Private Function Leggi_File_Parametri(ByVal flagCaricaDati As Boolean) As Boolean
        Try
            ' Cleared up front and assigned only at the end, so any failure leaves an empty map
            ' rather than a partly built one.
            parametri_file = Nothing
            count_parametri_file = 0

            Dim testo As String = My.Resources.MappaFlashBillyOne
            Dim righe() As String = testo.Split(ControlChars.Cr)
            ' An upper bound below 1 means the text contained no CR at all, so a single-line
            ' resource is rejected.
            If UBound(righe, 1) < 1 Then
                MsgBox("Numero righe non valido!", MsgBoxStyle.OkOnly)
                Return False
            End If

            Dim lista() As tMappaParametri = Nothing
            Dim count As Integer = 0
            Dim riga As String = ""
            For Each riga In righe
                Dim campi() As String
                Try
                    riga = riga.Replace(vbLf, "")
                Catch ex As Exception
                End Try
                campi = riga.Split(";"c)
                If UBound(campi, 1) >= 2 And Not riga.StartsWith(";") Then
                    Dim ok As Boolean = True
                    ' The "&H" prefix makes IsNumeric accept hex digits, e.g. "1A" is tested as
                    ' "&H1A".
                    If Not IsNumeric("&H" & campi(0)) Then ok = False
                    If Not IsNumeric(campi(1)) Then ok = False
                    If ok Then
                        ReDim Preserve lista(count)
                        With lista(count)
                            .descrizione = campi(2).Trim
                            .indirizzo_hex_parziale = campi(0).Trim
                            .indirizzo_hex_full = campi(0).Trim
                            ' Short addresses get the "02" prefix: "1A" becomes "021A" and "3"
                            ' becomes "0203". Longer ones are only left-padded, so "1A2" becomes
                            ' "01A2". The full form is therefore always at least four characters.
                            If Not (campi(0).Trim.Length > 2) Then
                                .indirizzo_hex_full = "02" & .indirizzo_hex_full.Trim.PadLeft(2, "0"c)
                            Else
                                .indirizzo_hex_full = .indirizzo_hex_full.PadLeft(4, "0"c)
                            End If
                            .num_byte = CInt(campi(1))
                            .dati = Nothing
                            If flagCaricaDati Then
                                ' With fewer than four fields, dati stays Nothing even when data
                                ' loading was requested.
                                If Not (UBound(campi, 1) < 3) Then
                                    ReDim .dati(.num_byte - 1)
                                    Dim sDati As String = campi(3).Trim
                                    ' Two hex digits per byte are required, e.g. num_byte 3 needs
                                    ' six characters. A mismatch aborts the whole load with its
                                    ' own message box, skipping the generic one below.
                                    If Not (sDati.Length = .num_byte * 2) Then
                                        MostraMessageBox_Error("File non valido!", "")
                                        Return False
                                    End If
                                    For k As Integer = 0 To .num_byte - 1
                                        ' A non-hex pair makes CByte throw; the outer Catch logs
                                        ' it and the function returns False.
                                        .dati(k) = CByte("&H" & sDati.Substring(k * 2, 2))
                                    Next
                                End If
                            End If
                        End With
                        ' Counted only for accepted rows, so entries in lista stay contiguous from
                        ' index 0.
                        count += 1
                    Else
                        log.Err("Leggi_Area_Parametri: linea non valida: linea=" & riga)
                    End If
                End If
            Next

            parametri_file = lista
            count_parametri_file = count
            Return True
        Catch ex As Exception
            log.Err("Leggi_File: " & ex.ToString)
        End Try
        ' Reached only after an exception, since every successful or validated exit returns
        ' earlier.
        MsgBox("Errore! Vedi log per dettagli!", MsgBoxStyle.Exclamation)
        Return False
    End Function

    ''' <summary>
    ''' For each loaded entry, requests num_byte bytes at indirizzo_hex_full and logs one
    ''' "address;hexdata" line. It stops at the first failed read and returns False with only a log
    ''' entry, not the message box. With an empty map it returns True without contacting the reader.
    ''' </summary>
    Private Function Leggi_Area_Parametri() As Boolean
        Try
            If count_parametri_file > 0 Then
                For i As Integer = 0 To count_parametri_file - 1
                    Dim indirizzo As String
                    Dim dati() As Byte = Nothing
                    indirizzo = parametri_file(i).indirizzo_hex_full
                    If objLettore.Tx_CCTalk_Leggi_Parametri(indirizzo, parametri_file(i).num_byte, dati) Then
                        Dim k As Integer
                        Dim sDati As String = ""
                        For k = 0 To UBound(dati, 1)
                            ' Hex drops leading zeros, e.g. 10 gives "A", so padding to "0A" keeps
                            ' every byte at exactly two characters.
                            sDati &= Hex(dati(k)).PadLeft(2, "0"c)
                        Next
                        log.Msg(indirizzo.PadLeft(4, "0"c) & ";" & sDati, False)
                    Else
                        log.Err("Leggi_Area_Parametri: comunicazione.Tx_CCTalk_Leggi_Parametri failed!")
                        Return False
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            log.Err(ex.ToString)
        End Try
        MsgBox("Errore! Vedi log per dettagli!", MsgBoxStyle.Exclamation)
        Return False
    End Function

    ''' <summary>
    ''' The new text is placed above the earlier text, or replaces it when flag_append is False. The
    ''' label is cut to its first 100000 characters, so the oldest lines are the ones lost. The
    ''' background is set to white, Aspetta(100) is called, and then the requested color is applied.
    ''' </summary>
    Private Sub Status_Bar(ByRef NewColor As Color, ByRef Testo As String, Optional ByVal flag_append As Boolean = True)
        Try
            Dim testoPrecedente As String = LabelMsg.Text
            If Not flag_append Then testoPrecedente = ""
            LabelMsg.Text = Testo & vbCrLf & testoPrecedente
            If Len(LabelMsg.Text) > 100000 Then LabelMsg.Text = Mid(LabelMsg.Text, 1, 100000)
            LabelMsg.BackColor = Color.White
            Aspetta(100)
            LabelMsg.BackColor = NewColor
        Catch ex As Exception
            log.Ex("Status_Bar", ex)
        End Try
    End Sub

    ''' <summary>
    ''' esito_automa is always updated; non_mostrare_errore only suppresses the red status text. The
    ''' message carries both the enum name and its numeric value, as "(NAME #n)".
    ''' </summary>
    Private Sub SetResultError(ByVal codice As ModulePublic.CODICI_RESULT_COLLAUDO, Optional ByVal non_mostrare_errore As Boolean = False)
        Dim msg As String = Traduci(ModuleLanguage.FRASI.ERRORE, ModuleLanguage.OPZIONI_TRADUCI_FRASE.AS_IT_IS) & " (" & codice.ToString & " #" & CStr(codice) & ")"
        esito_automa = codice
        If Not non_mostrare_errore Then
            Status_Bar(Color.Red, msg, False)
        End If
    End Sub

    ''' <summary>
    ''' esito_automa is set to OK whatever code is passed, and the status text is replaced in green.
    ''' </summary>
    Private Sub SetResultOk(ByVal codice As ModulePublic.CODICI_RESULT_COLLAUDO)
        Dim msg As String = Traduci(ModuleLanguage.FRASI.FINE, ModuleLanguage.OPZIONI_TRADUCI_FRASE.AS_IT_IS) & ": " & Traduci(ModuleLanguage.FRASI.OK, ModuleLanguage.OPZIONI_TRADUCI_FRASE.AS_IT_IS)
        esito_automa = ModulePublic.CODICI_RESULT_COLLAUDO.OK
        Status_Bar(Color.Green, msg, False)
    End Sub

    ''' <summary>
    ''' All flags are cleared first. Each single-purpose operation then enables exactly one phase,
    ''' COME_DA_PACCHETTO copies the selected package's flags, and any other operation leaves every
    ''' phase disabled. Exceptions are only logged, which can leave the flags partly set.
    ''' </summary>
    Private Sub AbilitaFasi()
        Try
            Dim i As Integer
            For i = 0 To UBound(fase_abilitata, 1)
                fase_abilitata(i) = False
            Next
            Select Case operazione_scelta
                Case TIPO_OPERAZIONE.SOLO_MODIFICA_PARAMETRI_DISPOSITIVO_BY_USER
                    fase_abilitata(FASI_COLLAUDO.UPGRADE_PARAM_FLASH) = True
                Case TIPO_OPERAZIONE.SOLO_LETTURA_FLASH
                    fase_abilitata(FASI_COLLAUDO.LETTURA_PARAM_FLASH) = True
                Case TIPO_OPERAZIONE.SOLO_CALIBRAZIONE
                    fase_abilitata(FASI_COLLAUDO.CALIBRAZIONE) = True
                Case TIPO_OPERAZIONE.SOLO_TEST_BANCONOTE
                    fase_abilitata(FASI_COLLAUDO.TEST_BANCONOTE) = True
                Case TIPO_OPERAZIONE.SOLO_CALIBRAZIONE_OTTICHE
                    fase_abilitata(FASI_COLLAUDO.CAL_OTT_VELOCE) = True
                Case TIPO_OPERAZIONE.COME_DA_PACCHETTO
                    For i = 0 To UBound(fase_abilitata, 1)
                        fase_abilitata(i) = pacchetto_selezionato.fase_abilitata(i)
                    Next
            End Select
        Catch ex As Exception
            log.Ex("AbilitaFasi", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The menu and the info button follow only the idle flag. Start, the package combo and the
    ''' delete item also need at least one package and a board type other than NON_LO_SO.
    ''' </summary>
    Private Sub AbilitaControlliForm(ByVal flagSonoInIdle As Boolean)
        Try
            MenuStrip1.Enabled = flagSonoInIdle
            Dim abilita As Boolean = True
            If Not (count_lista_pacchetti > 0) Then abilita = False
            If infoIdentificazioneSave.tipo_scheda = CLettoreBanconote.TIPI_DI_SCHEDE.NON_LO_SO Then abilita = False
            ButtonLeggiInfo.Enabled = flagSonoInIdle
            ButtonStart.Enabled = flagSonoInIdle And abilita
            ComboBoxPacchetti.Enabled = flagSonoInIdle And abilita
            EliminaFileToolStripMenuItem.Enabled = flagSonoInIdle And abilita
        Catch ex As Exception
            log.Ex("AbilitaControlliForm", ex)
        End Try
    End Sub

End Class
