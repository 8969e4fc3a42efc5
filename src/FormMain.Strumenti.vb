' Implements the main form's tool actions and event handlers. These show the connected reader's
' identification, turn banknote .txt files into encrypted .DAT/.DAT1 files and back, check the
' program version against a package's minimum, re-tune the optical calibration currents over
' ccTalk, and manage the package list. Load starts a 1 ms timer whose tick runs AutomaMain with
' the timer paused, so it repeats without overlapping. The file helpers share last_path_open_file
' as the next dialog's starting folder. The package handlers share pacchetto_selezionato,
' lista_pacchetti and indici_pacchetto_combo, and rebuild the combo through LoadListaPacchetti
' after an import or a deletion.
Imports System.IO
Imports System.Threading
Imports TeldeNor.ModulePublic
Imports TeldeNor.ModuleLanguage
Imports TeldeNor.ModuloUtility
Imports TeldeNor.ModuleFileCriptati
Imports TeldeNor.ModuleCryptoFile

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds the reader summary text in LabelInfo, colours it and shows the picture box for the
    ''' device type; it uses infoIdentificazione and info_lette_lettore, which must already be
    ''' filled by the identification step.
    ''' </summary>
    Private Sub MettiAVideoInfoLettore()
        ' Any failing line is skipped, so a missing field leaves a gap in the text instead of
        ' stopping the whole update.
        On Error Resume Next

        Dim s As String

        s = ""
        With infoIdentificazione
            Select Case .tipo_scheda
                ' Only the two ARM1 board types are shown; for any other board the method returns
                ' here, so LabelInfo, its colour and the picture boxes all keep their previous
                ' state.
                Case CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1_DX, CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1
                Case Else
                    Exit Sub
            End Select

            s &= vbCrLf

            s &= .sDescrizioneDispositivo.ToUpper() & vbCrLf
            s &= vbCrLf

            With info_lette_lettore
                ' A reader in boot mode (flagInMonitor) reports only "Boot", because none of the
                ' identification fields below are listed in that state.
                If infoIdentificazione.flagInMonitor = True Then
                    s &= "Boot" & vbCrLf
                Else
                    s &= "Manufacturer Id = " & .sManufacturerId & vbCrLf
                    s &= "Equipment CategoryId = " & .sEquipCategoryId & vbCrLf
                    s &= "Product Code = " & .sProductCode & vbCrLf

                    s &= "Micro Serial Number = " & .sSerialNumber & vbCrLf
                    s &= "Micro Fw Version = " & .sSoftwareRevision & vbCrLf
                    s &= "Banknote Data Version = " & sVersioneParametriBanconote_lettore & vbCrLf

                    ' The stacker firmware line appears only when a stacker was detected;
                    ' otherwise the text says so explicitly.
                    If flag_presenza_stacker_lettore Then
                        s &= "Stacker Fw Version = " & infoIdentificazione.sFwStacker & vbCrLf
                    Else
                        s &= "No Stacker" & vbCrLf
                    End If

                    s &= "ccTalk checksum = " & Me.tipo_checksum_lettore.ToString().ToLower() & vbCrLf

                    If infoIdentificazione.flagPresenzaMagnetico Then
                        s &= "With Magnetic Sensor = true" & vbCrLf
                    End If

                    ' Shows the destination address in decimal and in two-digit hex, e.g. 40
                    ' becomes "40 (0x28)".
                    s &= String.Format("ccTalk address = {0} (0x{1})", objLettore.objCCTalk.destination_address.ToString(), HexConv(objLettore.objCCTalk.destination_address, 2, False)) & vbCrLf
                End If
            End With

        End With

        ' The text is assigned only after it is fully built, so the label never shows a partial
        ' list.
        LabelInfo.Text = s

        Select Case infoIdentificazione.tipo_scheda
            Case CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1_DX, CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1
                ' Dark green marks a reader with the magnetic sensor and blue one without it; only
                ' ARM1 boards get past the first Select, so this is the branch that applies here.
                If infoIdentificazione.flagPresenzaMagnetico Then
                    LabelInfo.ForeColor = Color.DarkGreen
                Else
                    LabelInfo.ForeColor = Color.Blue
                End If
            Case Else
                LabelInfo.ForeColor = Color.Black
        End Select

        ' Exactly one picture box is made visible for a recognised device type, and both are
        ' hidden for any other type.
        Select Case infoIdentificazione.tipo_dispositivo
            Case TIPO_DISPOSITIVO_LETTORE.BILLY_ONE
                PictureBoxBilly.Visible = True
                PictureBoxOry.Visible = False
            Case TIPO_DISPOSITIVO_LETTORE.ORY_ONE
                PictureBoxBilly.Visible = False
                PictureBoxOry.Visible = True
            Case Else
                PictureBoxBilly.Visible = False
                PictureBoxOry.Visible = False
        End Select


    End Sub

    ''' <summary>
    ''' Data la cartella scelta, procurati la lista di tutti i file .txt e
    '''                crea per ogniuno il file criptato 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub PreparaCartellaBanconoteConFileCriptati(Optional flagNuovoModo As Boolean = True)
        ' Encrypts every file matching *txt at the top level of a chosen folder, writing a .DAT1
        ' file (new mode) or a .DAT file beside each one and then deleting the source text file.
        Dim cartella As String
        Dim elenco_file() As String
        Dim fname_criptato As String
        Dim fname_decodificato As String


        Try
            Dim dlg As New FolderBrowserDialog

            dlg.Description = "Seleziona la cartella"
            dlg.ShowNewFolderButton = False
            dlg.SelectedPath = Application.StartupPath
            If dlg.ShowDialog <> System.Windows.Forms.DialogResult.OK Then
                Exit Sub
            End If

            cartella = ""
            cartella = dlg.SelectedPath

            If Directory.Exists(cartella) = False Then
                Call MostraMessageBox(ModuleLanguage.FRASI.ERRORE, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' Subfolders are not searched; the pattern *txt takes names that end in txt.
            elenco_file = Directory.GetFiles(cartella, "*txt", SearchOption.TopDirectoryOnly)
            For Each fname_decodificato In elenco_file
                ' Output keeps the base name and swaps the extension, e.g. "EUR.txt" becomes
                ' "EUR.DAT1" in new mode or "EUR.DAT" in old mode, in the same folder.
                fname_criptato = Path.GetFileNameWithoutExtension(fname_decodificato)
                If flagNuovoModo Then
                    fname_criptato &= ".DAT1"
                Else
                    fname_criptato &= ".DAT"
                End If

                Dim path_cripto As String
                path_cripto = Path.GetDirectoryName(fname_decodificato)

                ' The folder is remembered so the next single-file dialog opens in it.
                last_path_open_file = path_cripto

                If flagNuovoModo Then
                    If CreaFileCriptatoDaFile_DAT1(fname_decodificato, path_cripto & "/" & fname_criptato, "DAT1_PASSWORD_PLACEHOLDER") = False Then
                        Call MostraMessageBox_Error("Errore!", "")
                        ' On the first failure the loop stops: files already converted stay
                        ' encrypted with their .txt removed, and the rest are left untouched.
                        Exit Sub
                    End If
                Else
                    If CreaFileCriptatoDaFile_DAT(fname_decodificato, path_cripto & "/" & fname_criptato) = False Then
                        Call MostraMessageBox_Error("Errore!", "")
                        Exit Sub
                    End If
                End If

                'dopo aver criptato cancella il file decodificato
                File.Delete(fname_decodificato)

            Next

            Call MostraMessageBox("ok!", MessageBoxButtons.OK, MessageBoxIcon.Information, "")


        Catch ex As Exception
            log.Ex("PreparaCartellaBanconoteConFileCriptati", ex)
            Call MostraMessageBox(ModuleLanguage.FRASI.ERRORE, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try

    End Sub

    ''' <summary>
    ''' Repeatedly asks for one .txt file and writes its encrypted .DAT1 or .DAT beside it, until
    ''' the dialog is left without a file; unlike the folder variant, the source file is kept.
    ''' </summary>
    Private Sub CriptaFileBanconote(flagNuovoModo As Boolean)
        Dim exit_flag As Boolean
        Dim fname_input As String
        Dim fname_criptato As String
        Dim fname_decodificato As String

        Try
            exit_flag = False

            Do While exit_flag = False
                Dim dlg As New OpenFileDialog

                ' FileName is cleared before each dialog so that a cancel leaves it empty, which
                ' is what ends the loop below.
                dlg.FileName = ""
                dlg.Title = "Selezionare il file .txt da criptare!"
                ' Falls back to the program folder when no previous folder is known.
                If IsEmpty(last_path_open_file) Then
                    last_path_open_file = Application.StartupPath
                End If
                dlg.InitialDirectory = last_path_open_file
                dlg.Filter = "File (*.txt)|*.txt|Tutti i file (*.*)|*.*"
                dlg.ShowDialog()

                fname_input = dlg.FileName
                If IsEmpty(fname_input) Then
                    'gestisci uscire
                    exit_flag = True
                Else
                    fname_decodificato = fname_input
                    fname_criptato = Path.GetFileNameWithoutExtension(fname_input)
                    If flagNuovoModo Then
                        fname_criptato &= ".DAT1"
                    Else
                        fname_criptato &= ".DAT"
                    End If

                    Dim path_cripto As String
                    path_cripto = Path.GetDirectoryName(fname_input)

                    last_path_open_file = path_cripto

                    If flagNuovoModo Then
                        ' A failed encryption shows no message here; the loop simply asks for the
                        ' next file.
                        If CreaFileCriptatoDaFile_DAT1(fname_decodificato, path_cripto & "/" & fname_criptato, "DAT1_PASSWORD_PLACEHOLDER") Then
                            MessageBox.Show("ok! File creato! " & vbCrLf & fname_criptato, "Cripta File", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                    Else
                        If CreaFileCriptatoDaFile_DAT(fname_decodificato, path_cripto & "/" & fname_criptato) Then 'vecchio metodo,
                            MessageBox.Show("ok! File creato! " & vbCrLf & fname_criptato, "Cripta File", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                    End If
                End If

            Loop

            ' The normal end of the loop leaves here, so the error box below is reached only after
            ' an exception.
            Exit Sub

        Catch ex As Exception
            log.Ex("CriptaFileBanconote", ex)
        End Try

        Call MostraMessageBox(ModuleLanguage.FRASI.ERRORE, MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub

    ''' <summary>
    ''' Decrypts one .DAT or .DAT1 file chosen by the user into a new timestamped .txt file in the
    ''' same folder, choosing the decoder from the extension.
    ''' </summary>
    Private Sub DecriptaFileBanconote()
        Dim fname_input As String
        Dim ext As String
        Dim fname_criptato As String
        Dim fname_decodificato As String

        Try
            Dim dlg As New OpenFileDialog

            dlg.FileName = ""
            dlg.Title = "Selezionare il file da decriptare!"
            If IsEmpty(last_path_open_file) Then
                last_path_open_file = Application.StartupPath
            End If
            dlg.InitialDirectory = last_path_open_file
            dlg.Filter = "File (*.DAT;*.DAT1)|*.DAT;*.DAT1|Tutti i file (*.*)|*.*"
            dlg.ShowDialog()

            fname_input = dlg.FileName
            If IsEmpty(fname_input) Then
                'gestisci uscire
            Else
                fname_criptato = Path.GetFileNameWithoutExtension(fname_input)
                ' The timestamp keeps repeated decryptions from overwriting each other, e.g.
                ' "EUR.DAT1" becomes "EUR_<yyMMddHHmmss>.txt".
                fname_decodificato = fname_criptato & "_" & Format(Date.Now, "yyMMddHHmmss") & ".txt"    'aggiungi pure la data!

                Dim path_cripto As String
                path_cripto = Path.GetDirectoryName(fname_input)

                last_path_open_file = path_cripto

                ext = Path.GetExtension(fname_input)
                ' The extension is compared case-insensitively, so ".dat1" and ".DAT1" both use
                ' the DAT1 decoder.
                If ext.ToLower = "." & "DAT1".ToLower Then
                    If CreaFileDecriptato_DAT1(fname_input, path_cripto & "/" & fname_decodificato, "DAT1_PASSWORD_PLACEHOLDER") Then
                        MessageBox.Show("ok! File creato! " & vbCrLf & fname_decodificato, "Cripta File", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Sub
                    End If
                ElseIf ext.ToLower = "." & "DAT".ToLower Then
                    If CreaFileDecriptato_DAT(fname_input, path_cripto & "/" & fname_decodificato) Then 'vecchio metodo,
                        MessageBox.Show("ok! File creato! " & vbCrLf & fname_decodificato, "Cripta File", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Sub
                    End If
                End If
            End If

        Catch ex As Exception
            log.Ex("DecriptaFileBanconote", ex)
        End Try

        ' Only a successful decryption exits early; a cancelled dialog, an unknown extension, a
        ' failed decryption or an exception all end at this error message.
        Call MostraMessageBox(ModuleLanguage.FRASI.ERRORE, MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub


    ''' <summary>
    ''' Returns True when VERSIONE_SW is at least the selected package's min_versione_sw, or when
    ''' the package sets no minimum; returns False on a lower version or on any exception.
    ''' </summary>
    Public Function VerificaSeQuestaVersioneMaggioreUgualeDellaMinimaRichiesta() As Boolean
        Dim parti_min_rich() As String
        Dim parti_questa() As String
        Dim sMinRich As String
        Dim sQuesta As String
        Dim nn As Integer

        Try
            If IsEmpty(pacchetto_selezionato.min_versione_sw) Then
                Return True
            End If

            log.Msg("Pacchetto selezionato: minima versione richiesta = v." & pacchetto_selezionato.min_versione_sw, True)
            log.Msg("Versione programma = v." & VERSIONE_SW, True)

            ' Both versions are split on dots, and each part is left-padded to three digits and
            ' concatenated so that the two strings can be compared directly.
            parti_min_rich = pacchetto_selezionato.min_versione_sw.Split("."c)
            parti_questa = VERSIONE_SW.ToString.Split("."c)

            sMinRich = ""
            sQuesta = ""
            ' Only as many parts as the minimum has are compared: missing parts of this version
            ' count as "0" and extra parts are ignored. E.g. minimum "1.2" and program "1.10.3"
            ' give "001002" and "001010".
            For nn = 0 To UBound(parti_min_rich)
                If nn > UBound(parti_questa) Then
                    ReDim Preserve parti_questa(nn)
                    parti_questa(nn) = "0"
                End If
                sMinRich &= parti_min_rich(nn).PadLeft(3, "0"c)
                sQuesta &= parti_questa(nn).PadLeft(3, "0"c)
            Next

            ' Comparing as strings follows the numeric order while every part has at most three
            ' digits; in the example, "001010" is not below "001002", so the check passes.
            If sQuesta < sMinRich Then
                'questa versione del programma è minore della minima di richiesta
                Return False
            End If
            Return True

        Catch ex As Exception
            log.Ex("VerificaSeQuestaVersioneMaggioreUgualeDellaMinimaRichiesta", ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Resets the package notes label to black text on the form's own background.
    ''' </summary>
    Private Sub EvidenziaNoteImportanti()
        LabelNotePacchetto.ForeColor = Color.Black
        LabelNotePacchetto.BackColor = BackColor

    End Sub

    'inizio aggiustamento ottiche (MONETA 0.333 versione 1.11.4
    'riadattata a lettore cinesino, 08-09-2017
    Private Function VerFixOtt(ByRef codice_ritorno As CODICI_RESULT_COLLAUDO, flag_conferma_in_flash As Boolean, flag_correzione_aggressiva As Boolean) As Boolean
        ' Re-tunes the four optical channel currents stored in the reader. It averages five live
        ' readings, moves each flash current toward the live value when the channel voltage is
        ' within 5 of its flash value, and writes the new currents back. The calibration
        ' percentage is restored or recomputed along the way. It returns True with OK on success;
        ' otherwise it returns False with a communication, device-state or generic error code.
        Dim errori_1 As Long
        Dim errori_2 As Long
        Dim buffer_in() As Byte
        Dim elenco2 As String
        Dim buffer_in_asic() As Byte
        Dim flash_correnti_ott() As UShort
        Dim flash_tensioni() As Byte
        Dim vero_correnti_ott() As UShort
        Dim buffer_numeri() As Byte

        Try
            'leggi parametri dalla flash

            'se il lettore non ha percentuale di calibrazione esci subito!
            If infoIdentificazione.flagQuestaVersioneImplementaPercentualeMaxCalibAF = False Then
                ' Readers whose version lacks the calibration percentage are treated as passing,
                ' without any reading or writing.
                log.Msg("VerFixOtt: attenzione! sSoftwareRevision=" & info_lette_lettore.sSoftwareRevision, True)
                codice_ritorno = CODICI_RESULT_COLLAUDO.OK
                Return True
            End If

            Dim bufferPerc() As Byte
            Dim ind As String
            ' The laterally mounted board (ARM1_DX) keeps its percentage at a different parameter
            ' address from the central one.
            If Me.infoIdentificazione.tipo_scheda = CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1_DX Then
                ind = CLettoreBanconote.IND_PERCENTUALE_CALIB_OTTICA_AF_LATERALE
            Else
                ind = CLettoreBanconote.IND_PERCENTUALE_CALIB_OTTICA_AF_CENTRALE
            End If
            Dim percAF_save As Byte = 0
            If objLettore.Tx_CCTalk_Leggi_Parametri(ind, 1, bufferPerc) = False Then
                codice_ritorno = CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE
                log.Err("VerFixOtt: Tx_CCTalk_Leggi_Parametri(IND_PERCENTUALE_CALIB_OTTICA_AF)=false")
                Return False
            Else
                percAF_save = bufferPerc(0)
                ' A stored value of 0 or 255 is replaced by the fixed default 53 before being
                ' saved for the final restore.
                If percAF_save <= 0 Or percAF_save >= 255 Then
                    percAF_save = 53
                End If
                log.Msg("VerFixOtt: percAF_save=" & percAF_save, True)

                ReDim bufferPerc(0)
                ' The percentage is temporarily set to 160, without confirming to flash, before
                ' the readings are taken; the last step writes a final value back.
                bufferPerc(0) = 160
                If objLettore.Tx_CCTalk_Scrivi_Parametri(ind, 1, bufferPerc, False) = False Then
                    codice_ritorno = CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE
                    log.Err("VerFixOtt: Tx_CCTalk_Scrivi_Parametri(IND_PERCENTUALE_CALIB_OTTICA_AF)=false")
                    Return False
                Else
                    Aspetta(100)
                End If
            End If

            Dim stato_lettore As FormLettoreCalibrazione.StatiLettoreAutomaInterno = FormLettoreCalibrazione.StatiLettoreAutomaInterno.SM_BC_POWERUP
            ' A failed wait is only logged; the state it returns decides what happens next.
            If objLettore.Wait_Lettore_Esce_Da_PowerUp(13000, stato_lettore) = False Then
                log.Err("VerFixOtt: objLettore.Wait_Lettore_Esce_Da_PowerUp()=false")
            End If
            ' A reader still in power-up passes only if its error mask reads errori_1 = 0 and
            ' errori_2 = 256. A reader in INIT passes without checking, and any other state fails.
            If stato_lettore = FormLettoreCalibrazione.StatiLettoreAutomaInterno.SM_BC_POWERUP Then
                If objLettore.Tx_CCTalk_Req_Error_Mask(errori_1, errori_2) = False Then
                    log.Err("VerFixOtt: Tx_CCTalk_Req_Error_Mask=false!")
                    codice_ritorno = CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE
                    Return False
                Else
                    log.Msg("VerFixOtt: errori_1=0x" & Hex(errori_1) & "; errori_2=0x" & Hex(errori_2), True)

                    'Errori azzerati
                    If errori_1 = 0 And errori_2 = 256 Then
                    Else
                        codice_ritorno = CODICI_RESULT_COLLAUDO.ERR_STATO_DISPOSITIVO
                        log.Err("VerFixOtt: status=" & stato_lettore.ToString())
                        Return False
                    End If
                End If
            ElseIf stato_lettore = FormLettoreCalibrazione.StatiLettoreAutomaInterno.SM_BC_INIT Then

            Else
                codice_ritorno = CODICI_RESULT_COLLAUDO.ERR_STATO_DISPOSITIVO
                log.Err("VerFixOtt: status=" & stato_lettore.ToString())
                Return False
            End If

            log.Msg("stato_lettore=" & stato_lettore.ToString(), True)

            elenco2 = ""

            If objLettore.Tx_CCTalk_Leggi_Parametri(CLettoreBanconote.IND_TENSIONI_CALIB_OTTICHE, 4, flash_tensioni) = False Then
                codice_ritorno = CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE
                log.Err("VerFixOtt: Tx_CCTalk_Leggi_Parametri(IND_TENSIONI_CALIB_OTTICHE)=false")
                Return False
            End If
            ' The four stored voltages are read as single bytes, and the four stored currents as 8
            ' bytes, two per channel.
            For ii = 0 To 3
                elenco2 &= flash_tensioni(ii) & ";"
            Next

            If objLettore.Tx_CCTalk_Leggi_Parametri(CLettoreBanconote.IND_CORRENTI_CALIB_OTTICHE, 8, buffer_in) = False Then
                codice_ritorno = CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE
                log.Err("VerFixOtt: Tx_CCTalk_Leggi_Parametri(IND_CORRENTI_CALIB_OTTICHE)=false")
                Return False
            End If

            For ii = 0 To 3
                ReDim Preserve flash_correnti_ott(ii)
                flash_correnti_ott(ii) = NumeroDaBufferStartNumByte(buffer_in, ii * 2, 2, True)
                elenco2 &= flash_correnti_ott(ii) & ";"
            Next

            log.Msg("flash: " & elenco2, True)

            Dim somma_correnti_ott(3) As UShort
            Dim somma_tensioni(3) As UShort
            Dim nn_prove As Integer
            nn_prove = 0
            ' Takes five samples. Each one reads the instantaneous voltages (bytes 16 to 19 of the
            ' reply) and the four optical currents, adds them to per-channel sums, and is followed
            ' by Aspetta(50).
            For hh = 0 To 4
                buffer_in = Nothing
                If objLettore.Tx_CCTalk_Leggi_Tensioni_Istantanee(buffer_in) = False Then
                    log.Err("VerFixOtt: Tx_CCTalk_Leggi_Tensioni_Istantanee=false")
                    codice_ritorno = CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE
                    Return False
                End If
                elenco2 = hh & ";"
                For ii = 0 To 3
                    ReDim Preserve buffer_in_asic(ii)
                    buffer_in_asic(ii) = buffer_in(ii + 16)
                    elenco2 &= buffer_in_asic(ii) & ";"
                    somma_tensioni(ii) += buffer_in_asic(ii)
                Next

                If objLettore.Tx_CCTalk_Leggi_Correnti_Istantanee_Ottiche(vero_correnti_ott) = False Then
                    codice_ritorno = CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE
                    log.Err("VerFixOtt: Tx_CCTalk_Leggi_Correnti_Istantanee_Ottiche=false")
                    Return False
                End If

                For ii = 0 To 3
                    elenco2 &= vero_correnti_ott(ii) & ";"
                    somma_correnti_ott(ii) += vero_correnti_ott(ii)
                Next

                log.Msg(elenco2, True)
                nn_prove += 1

                Aspetta(50)
            Next

            Dim buf_txt As String = ""
            Dim buf_txt2 As String = ""
            For ii = 0 To 3
                ' Each sum is divided by the five samples and stored back with VB rounding, e.g. a
                ' current sum of 5012 averages 1002.4 and becomes 1002; buffer_in_asic is reused
                ' to hold the averaged voltages.
                vero_correnti_ott(ii) = somma_correnti_ott(ii) / nn_prove
                buffer_in_asic(ii) = somma_tensioni(ii) / nn_prove

                buf_txt2 &= vero_correnti_ott(ii) & ";"
                buf_txt &= buffer_in_asic(ii) & ";"
            Next

            log.Msg("now: " & buf_txt & buf_txt2, True)

            'analizza situazione
            'verifica intervalli (da flash+5!!!)
            Dim nuove_correnti(3) As UShort
            elenco2 = ""
            For ii = 0 To 3
                ' Each new current starts as the flash value, so a channel that fails the checks
                ' below is written back unchanged.
                nuove_correnti(ii) = flash_correnti_ott(ii)

                Dim diff_tens As Long
                diff_tens = CLng(buffer_in_asic(ii)) - CLng(flash_tensioni(ii))

                Dim diff_corr As Long
                diff_corr = CLng(vero_correnti_ott(ii)) - CLng(flash_correnti_ott(ii))

                'per non uscire dai limiti
                If Math.Abs(diff_tens) <= 5 And vero_correnti_ott(ii) < 2000 Then
                    ' In normal mode only an increase of more than 5 is corrected; in aggressive
                    ' mode any difference is applied, including a negative one that lowers the
                    ' current.
                    If diff_corr > 5 Or flag_correzione_aggressiva Then

                        Dim VARIAZIONE As Long
                        VARIAZIONE = diff_corr

                        ' Normal mode applies half the difference, e.g. flash 1000 and live 1040
                        ' give 40*50/100 = 20, so the new current is 1020. Aggressive mode applies
                        ' the full 40 and gives 1040. An odd half such as 3.5 is rounded to even
                        ' when it is stored back in the Long.
                        If flag_correzione_aggressiva = False Then
                            'normale: smorzo correzione al 50%
                            VARIAZIONE = VARIAZIONE * 50
                            VARIAZIONE /= 100
                        End If

                        ' The upward step is capped at 200; a negative step is not limited here.
                        VARIAZIONE = Math.Min(VARIAZIONE, 200)

                        'Necessaria correzione
                        nuove_correnti(ii) = flash_correnti_ott(ii) + VARIAZIONE
                    End If
                End If

                ' An asterisk in the log marks the channels whose current changed.
                If nuove_correnti(ii) <> flash_correnti_ott(ii) Then
                    elenco2 &= nuove_correnti(ii) & "*;"
                Else
                    elenco2 &= nuove_correnti(ii) & ";"
                End If
            Next

            ReDim buffer_numeri(0)
            ' Normal mode, and aggressive mode on the ARM1_DX board, restore the saved percentage.
            ' Aggressive mode on other boards recomputes it from the new current of channel 0.
            If flag_correzione_aggressiva = False Then
                buffer_numeri(0) = percAF_save

            ElseIf Me.infoIdentificazione.tipo_scheda = CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1_DX Then
                buffer_numeri(0) = percAF_save
            Else
                buffer_numeri(0) = CByte(FormLettoreCalibrazione.Calcola_Perc_Calib_AF(nuove_correnti(0)))
            End If

            log.Msg("Perc calib AF: new=" & buffer_numeri(0) & "; old=" & percAF_save, True)
            ' The percentage is written without confirming to flash; only the currents below use
            ' flag_conferma_in_flash.
            If objLettore.Tx_CCTalk_Scrivi_Parametri(ind, 1, buffer_numeri, False) = False Then
                codice_ritorno = CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE
                log.Err("VerFixOtt: Tx_CCTalk_Scrivi_Parametri(IND_PERCENTUALE_CALIB_OTTICA_AF)=false")
                Return False
            End If

            log.Msg("Corr.Ott.: new= " & elenco2, True)
            ReDim buffer_numeri(7)
            ' Each current is packed high byte first into two bytes, e.g. 1020 = 0x03FC becomes 3
            ' and 252; both halves are at most 255, so they fit the Byte array.
            For ii = 0 To 3
                Dim buff_num1 As UShort

                buff_num1 = nuove_correnti(ii)
                buff_num1 = buff_num1 >> 8
                buffer_numeri(ii * 2) = buff_num1
                buff_num1 = nuove_correnti(ii)
                buff_num1 = buff_num1 And &HFF
                buffer_numeri(ii * 2 + 1) = buff_num1
            Next

            If objLettore.Tx_CCTalk_Scrivi_Parametri(CLettoreBanconote.IND_CORRENTI_CALIB_OTTICHE, 8, buffer_numeri, flag_conferma_in_flash) = False Then
                log.Err("VerFixOtt: Tx_CCTalk_Scrivi_Parametri=false")
                codice_ritorno = CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE
                Return False
            End If
            ' A 200 ms wait follows the write before success is reported.
            Aspetta(200)

            codice_ritorno = CODICI_RESULT_COLLAUDO.OK
            Return True

        Catch ex As Exception
            log.Ex("VerFixOtt", ex)
        End Try

        ' This point is reached only after an exception, since every other path returns earlier.
        codice_ritorno = CODICI_RESULT_COLLAUDO.ERRORE
        Return False
    End Function


    ''' <summary>
    ''' Richiede conferma all'utente prima dell'eliminazione
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub EliminaFile()
        ' Deletes the whole folder of the package selected in the combo after the user confirms,
        ' then rebuilds the package list.
        Dim s As String

        Try
            If ComboBoxPacchetti.SelectedIndex < 0 Then
                Exit Sub
            End If

            ' indici_pacchetto_combo maps the combo position to the index in lista_pacchetti.
            pacchetto_selezionato = lista_pacchetti(indici_pacchetto_combo(ComboBoxPacchetti.SelectedIndex))

            s = ""
            s = Traduci(FRASI.RICHIESTA_CONFERMA_ELIMINA_FILE_SELEZIONATO, OPZIONI_TRADUCI_FRASE.AS_IT_IS)
            ' The translated confirmation text carries a "$1" placeholder that is replaced with
            ' the package's display name.
            s = s.Replace("$1", pacchetto_selezionato.nome_da_visualizzare)
            If MostraMessageBox(s, MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, "") = DialogResult.OK Then
                log.Msg("pacchetto_selezionato=" & pacchetto_selezionato.nome_da_visualizzare, True)

                ' The package folder is removed recursively with all its files, and the selection
                ' is cleared afterwards.
                Directory.Delete(pacchetto_selezionato.nome_dir, True)
                pacchetto_selezionato = Nothing
            End If

        Catch ex As Exception
            log.Ex("EliminaFile", ex)
        End Try

        ' The reload runs in its own Try, so the list is rebuilt even when the deletion threw or
        ' was cancelled.
        Try
            Dim pre_sel As String

            pre_sel = ""
            ' When no package folder is selected, the list preselects the last imported package
            ' instead.
            If IsEmpty(pacchetto_selezionato.nome_dir) Then
                pre_sel = last_imported_pacchetto_fname
            Else
                pre_sel = pacchetto_selezionato.nome_dir
            End If

            Call LoadListaPacchetti(pre_sel)

            Call AbilitaControlliForm(True)

        Catch ex As Exception
            log.Ex("EliminaFile", ex)
        End Try
    End Sub

    Private Sub FormMain_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' The form is disposed as soon as it closes.
        Call MyBase.Dispose()
    End Sub

    Private Sub FormMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        On Error Resume Next

        LabelMsg.Text = ""

        Me.PictureBoxBilly.Visible = True
        Me.PictureBoxOry.Visible = False

        ' The configuration and flash-reading tools are enabled by flag_abilita_tools, and the
        ' advanced tools menu is shown only with flag_enable_super_user; the separator follows the
        ' menu's visibility.
        ConfiguraParamLettoreToolStripMenuItem.Enabled = prmConfig.flag_abilita_tools
        LeggiParametriFlashToolStripMenuItem.Enabled = prmConfig.flag_abilita_tools
        StrumentiAvanzatiToolStripMenuItem.Visible = False
        If prmConfig.flag_enable_super_user Then
            StrumentiAvanzatiToolStripMenuItem.Visible = True
        End If
        ToolStripSeparator1.Visible = StrumentiAvanzatiToolStripMenuItem.Visible

        Me.CenterToScreen()
        Call TraduciForm()

        ' A 1 ms timer starts the main state machine right after the form loads.
        Timer1.Interval = 1
        Timer1.Enabled = True
    End Sub

    Private Sub ToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem1.Click
        FormAbout.ShowDialog()
    End Sub

    Private Sub ComToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ComToolStripMenuItem.Click
        Dim nn_porta As Integer

        ' The COM port is kept in the configuration as text, so it is converted to a number for
        ' the dialog and back to text when saved.
        nn_porta = CInt(prmConfig.num_porta_com)

        ' The configuration is updated only when the port dialog closes with OK.
        If FormCom.ApriForm(nn_porta) <> Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If

        prmConfig.num_porta_com = CStr(nn_porta)
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' The timer is stopped while AutomaMain runs so that ticks cannot re-enter it, and it is
        ' re-armed afterwards to call it again.
        Timer1.Enabled = False

        Call AutomaMain()

        Timer1.Interval = 1
        Timer1.Enabled = True
    End Sub


    Private Sub ButtonStartUpgrade_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonStart.Click
        Call StartOperazione(TIPO_OPERAZIONE.COME_DA_PACCHETTO)
    End Sub

    ''' <summary>
    ''' Dal menu File' -> Importa un file pacchetto ALB (.ALB)
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ImportFilesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ImportFilesToolStripMenuItem.Click
        Dim imported_dir As String
        Dim ris As CODICI_RESULT_COLLAUDO

        imported_dir = ""
        ' After a successful import, the list is reloaded with the imported folder preselected and
        ' the controls are enabled again.
        If ImportFilesCompressi(imported_dir, ris) = True Then

            Call MostraMessageBox(FRASI.IMPORTAZIONE_OK, MessageBoxButtons.OK, MessageBoxIcon.Information)

            LoadListaPacchetti(imported_dir)

            AbilitaControlliForm(True)
        Else
            ' An ABORT result shows no error message; any other failure does.
            If ris <> CODICI_RESULT_COLLAUDO.ABORT Then
                Call MostraMessageBox(FRASI.ERRORE, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If

    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Call MyBase.Dispose()
    End Sub

    Private Sub ComboBoxPacchetti_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxPacchetti.SelectedIndexChanged
        Dim pacchetto As tPacchettoUpg

        ' Shows the selected package's trimmed notes, or clears them when nothing is selected.
        If ComboBoxPacchetti.SelectedIndex >= 0 Then
            pacchetto = lista_pacchetti(indici_pacchetto_combo(ComboBoxPacchetti.SelectedIndex))
            LabelNotePacchetto.Text = pacchetto.note.Trim
        Else
            LabelNotePacchetto.Text = ""
        End If

        ' The notes style is reset on every selection change.
        EvidenziaNoteImportanti()
    End Sub

    'MENU STRUMENTI AVANZATI

    Private Sub GeneraPacchettoALBToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GeneraPacchettoALBToolStripMenuItem.Click

        ' Opens the update package generation flow from the advanced tools menu.
        ChiediProduzioneAggiornamenti()

    End Sub


    Private Sub VerificaVersioneLettoreToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles VerificaVersioneLettoreToolStripMenuItem.Click
        ' Runs the operation in read-only mode, reading only the reader's identification.
        Call StartOperazione(TIPO_OPERAZIONE.SOLO_LETTURA_INFO)
    End Sub


#Region "Master file cripta-decripta"

    Private Sub CriptaFileDAT1ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CriptaFileDAT1ToolStripMenuItem.Click
        ' The menu encrypts in the new DAT1 format; the old DAT format is reached only by calling
        ' the helper with False.
        CriptaFileBanconote(True)
    End Sub

    Private Sub DecriptaFileBanconoteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DecriptaFileBanconoteToolStripMenuItem.Click
        ' The decrypt helper chooses DAT or DAT1 from the file's own extension.
        DecriptaFileBanconote()
    End Sub

#End Region


End Class
