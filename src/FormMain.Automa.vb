' Drives a full service run on a ccTalk banknote reader as a state machine. Each call of
' AutomaMain handles only the current state of stato_automa_main and sets the next one, so the
' main timer advances the run one step per tick. A run starts in IDLE when flag_req_start is set,
' then identifies the reader and goes through upgrade, parameter, calibration, banknote and test
' states; most are skipped when their fase_abilitata entry is off. Failures set a result code and
' go to FINE_ERROR. Success and error paths both end in FINE, which closes the port and returns to
' IDLE.
Imports System.IO
Imports System.Threading

Imports TeldeNor.ModuleVersione
Imports TeldeNor.ModulePublic
Imports TeldeNor.ModuloUtility
Imports TeldeNor.CMyCCTalk
Imports TeldeNor.ModuleLanguage
Imports TeldeNor.FormMain

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

    '
    'Questa funzione gestisce un automa che viene invocato periodicamente dal timer del main.
    'Ogni stato corrisponde ad una fase della procedura.
    '
    Private Sub AutomaMain()

        ' Result code of the identification and banknote-prompt steps. When one of them fails, it
        ' carries the most specific code found and is passed to SetResultError on the way to
        ' FINE_ERROR.
        Dim esito_tx As ModulePublic.CODICI_RESULT_COLLAUDO
        ' Static, so it keeps the last logged state between timer ticks. A state is logged once
        ' when it is entered, not on every call that stays in it.
        Static stato_save As Integer
        ' Receives the ccTalk outcome of Tx_CCTalk_Leggi_Modello_Scheda, so
        ' Get_Codice_Da_Err_Comunicazione can turn it into a result code.
        Dim res_comm As CMyCCTalk.RISULTATO_COMUNICAZIONE

        ' Any exception raised while handling a state is caught at the end and turned into a
        ' generic error that sends the run to FINE_ERROR. One example is a configured address that
        ' CByte cannot parse.
        Try

            'Traccia il cambio di stato
            If stato_save <> stato_automa_main Then
                log.Msg("AutomaMain: stato=" + stato_automa_main.ToString, True)
                stato_save = stato_automa_main
            End If

            ' Only the case for the current state runs on each call. Most phase states assign
            ' their default successor first and overwrite it only on failure. A skipped or
            ' successful phase therefore falls through to the next one on the following tick.
            Select Case stato_automa_main

                ' BOOT runs at start-up and again whenever an unknown state is met. It prepares
                ' the package list and then leaves the machine waiting in IDLE.
                Case STATI_AUTOMA_MAIN.BOOT '=========================================================================================
                    log.Msg("=================================================== Lettore Upgrader v." + VERSIONE_SW, True)

                    ' Discards any start request raised before boot, so a run only starts from a
                    ' request seen while in IDLE.
                    flag_req_start = False

                    'Il flagAggiornaSempre verrà resettato nel caso in cui il firmware a video è alla versione minima implementata
                    opzioni.flagAggiornaSempre = True

                    'Carica la lista dei pacchetti leggendoli dal file LISTA_PACCHETTI.TXT.
                    'Crea le combobox con i pacchetti compatibili col dispositivo identificato.
                    If LoadListaPacchetti(last_imported_pacchetto_fname) = False Then
                        ' A failed package load is reported but does not stop BOOT. The form is
                        ' still enabled and the state still moves to IDLE. A package-driven run
                        ' will then stop at the combo check in START.
                        log.Err("LoadListaPacchetti=false")
                        SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ERR_IMPOSTAZIONI, False)
                    End If

                    ' Controls enabled here stay enabled until START disables them for a run.
                    AbilitaControlliForm(True)

                    stato_automa_main = STATI_AUTOMA_MAIN.IDLE


                ' IDLE does nothing until flag_req_start is set elsewhere. The flag is cleared on
                ' the same tick, so one request starts exactly one run.
                Case STATI_AUTOMA_MAIN.IDLE '===============================================================================

                    If flag_req_start = True Then

                        flag_req_start = False
                        log.Msg("----------------------------------------------------", True)
                        log.Msg("operazione_scelta=" + operazione_scelta.ToString, True)
                        Status_Bar(Color.White, Traduci(FRASI.ATTENDERE_PREGO, OPZIONI_TRADUCI_FRASE.PRIMA_LETTERA_MAIUSCOLA), False)
                        stato_automa_main = STATI_AUTOMA_MAIN.START

                    End If


                ' START resets per-run state, resolves the selected package and opens the serial
                ' port. Any failure here goes to FINE_ERROR before any command is sent to the
                ' device.
                Case STATI_AUTOMA_MAIN.START '=================================================================================

                    ' Form controls stay disabled for the whole run and are enabled again only in
                    ' FINE.
                    AbilitaControlliForm(False)

                    ' The configured address is a hex string, and the "&H" prefix lets CByte parse
                    ' it: "28" becomes 40, which is 0x28. A non-hex string or a value above 0xFF
                    ' throws, and the run ends through the Catch.
                    objLettore.SetIndirizzoCCTalk(CByte("&H" + prmConfig.cct_address))
                    log.Msg("Indirizzo CCTalk = 0x" + prmConfig.cct_address, True)

                    objLettore.objCCTalk.flag_log_comunicazione = prmConfig.flag_log_comunicazioni

                    ' The result starts as a generic error. If no later step sets a more specific
                    ' code, FINE_ERROR reports this one.
                    esito_automa = CODICI_RESULT_COLLAUDO.ERRORE
                    ' Clears what the previous run read from the reader, so data from another
                    ' device is not reused in this run's checks.
                    info_lette_lettore = Nothing
                    flag_presenza_stacker_lettore = False
                    sVersioneParametriBanconote_lettore = ""
                    infoIdentificazione.Clear()

                    LabelInfo.Text = ""

                    ' Set again in LEGGI_INFO_DISPOSITIVO when the identified device differs from
                    ' the saved one. FINE uses it to decide whether to rebuild the package combo.
                    flagIlDispositivoECambiato = False

                    Dim valid = True

                    ' Only the COME_DA_PACCHETTO branch below assigns a package. For other
                    ' operations it stays Nothing.
                    pacchetto_selezionato = Nothing

                    If valid = True Then
                        If operazione_scelta = TIPO_OPERAZIONE.COME_DA_PACCHETTO Then
                            ' With no package chosen the run stops with ERR_IMPOSTAZIONI. valid
                            ' turns False, so the version check and the serial port opening are
                            ' skipped.
                            If ComboBoxPacchetti.SelectedIndex < 0 Then
                                SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ERR_IMPOSTAZIONI, False)
                                log.Err("ComboBoxPacchetti.SelectedIndex<0")
                                valid = False
                                MostraMessageBox(ModuleLanguage.FRASI.ERRORE, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Else
                                ' The combo lists only compatible packages, so its index is mapped
                                ' through indici_pacchetto_combo to find the entry in
                                ' lista_pacchetti.
                                pacchetto_selezionato = lista_pacchetti(indici_pacchetto_combo(ComboBoxPacchetti.SelectedIndex))
                                ' Stored in the configuration. FINE passes it to
                                ' CreaComboBoxConFileCompatibili when the combo has to be rebuilt.
                                prmConfig.pacchetto_path_last = pacchetto_selezionato.nome_dir
                                log.Msg("pacchetto_selezionato=" + pacchetto_selezionato.nome_da_visualizzare, True)
                            End If

                            If valid = True Then
                                ' A package can require a newer version of this program. The
                                ' message fills $1 with the running version and $2 with the
                                ' package minimum.
                                If Not VerificaSeQuestaVersioneMaggioreUgualeDellaMinimaRichiesta() Then
                                    SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ERR_SW_VERSION_OLD, False)
                                    log.Err("Versione sw=" & VERSIONE_SW & " < min_versione_sw=" & pacchetto_selezionato.min_versione_sw)
                                    valid = False
                                    Dim s As String
                                    s = ""
                                    s = Traduci(FRASI.ERRORE_VERSIONE_PROGRAMMA_MINIMA_RICHIESTA, OPZIONI_TRADUCI_FRASE.AS_IT_IS)
                                    s = s.Replace("$1", ModuleVersione.VERSIONE_SW)
                                    s = s.Replace("$2", pacchetto_selezionato.min_versione_sw)
                                    MostraMessageBox(s, MessageBoxButtons.OK, MessageBoxIcon.Error, "")
                                End If
                            End If

                        End If
                    End If

                    If valid = True Then
                        ' Opens the configured COM port at 9600 baud. On failure esito_automa is
                        ' set directly to ERR_SERIALE, which FINE_ERROR then reports because it is
                        ' not OK.
                        If objLettore.objCCTalk.ComOpen(CInt(ModulePublic.prmConfig.num_porta_com), 9600, True, False) = False Then
                            log.Err("Impossibile aprire la seriale!")
                            esito_automa = ModulePublic.CODICI_RESULT_COLLAUDO.ERR_SERIALE
                            valid = False
                        Else
                            log.Msg("ComOpen: num_porta_com=" + ModulePublic.prmConfig.num_porta_com, True)
                        End If
                    End If

                    If valid = True Then
                        ' AbilitaFasi runs only after all checks pass. It comes before
                        ' LEGGI_INFO_DISPOSITIVO, the first state in this method that reads
                        ' fase_abilitata.
                        AbilitaFasi()
                    End If

                    If valid = True Then
                        stato_automa_main = STATI_AUTOMA_MAIN.LEGGI_INFO_DISPOSITIVO
                    Else
                        stato_automa_main = STATI_AUTOMA_MAIN.FINE_ERROR
                    End If


                ' Shared by the first identification and the reread after a main firmware upgrade.
                ' The branches below test stato_automa_main to tell them apart; the two differ in
                ' the compatibility check, the banknote prompt and the next state.
                Case STATI_AUTOMA_MAIN.LEGGI_INFO_DISPOSITIVO, STATI_AUTOMA_MAIN.RILEGGI_INFO_DOPO_UPGRADE  '================================================

                    Dim valid As Boolean = True

                    ' Receives the address found by the automatic search. It becomes the ccTalk
                    ' destination only when the search succeeds.
                    Dim scheda As Byte = 0
                    Dim flagReset As Boolean = False

                    log.Msg("Reset!", True)

                    log.Msg("flag_en_cct_address_automatic_search=" & CStr(prmConfig.flag_en_cct_address_automatic_search), True)
                    ' With automatic search, one call probes for the reader's address and reads
                    ' the board model string into sSchedaFF08.
                    If prmConfig.flag_en_cct_address_automatic_search = True Then
                        ' Preset to ERRORE before the search. After a failure it is mapped to the
                        ' result code kept in esito_tx.
                        Dim r As CMyCCTalk.RISULTATO_COMUNICAZIONE = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE

                        If objLettore.objCCTalk.CercoIndirizzoELeggiSchedaDelBilly(scheda, infoIdentificazione.sSchedaFF08, r) = False Then
                            ' The failure is converted to a result code now, but the monitor probe
                            ' below can still let the run continue.
                            esito_tx = ModulePublic.Get_Codice_Da_Err_Comunicazione(r)
                            log.Err("CercoIndirizzoDelBilly=false; res=" & r.ToString)
                            valid = False
                        Else
                            valid = True
                            ' All later ccTalk commands of the run go to the found address.
                            ' FINE_OK shows it to the user when it is not 0x28.
                            objLettore.objCCTalk.destination_address = scheda
                        End If

                        log.Msg("objLettore.objCCTalk.destination_address=" & CStr(objLettore.objCCTalk.destination_address), True)
                    Else
                        ' Without automatic search the model is read at the address set in START.
                        ' A failure leaves valid False, but the monitor probe below is still
                        ' tried.
                        If objLettore.Tx_CCTalk_Leggi_Modello_Scheda(infoIdentificazione.sSchedaFF08, res_comm) = False Then
                            esito_tx = ModulePublic.Get_Codice_Da_Err_Comunicazione(res_comm)
                            log.Err("Tx_CCTalk_Leggi_Modello_Scheda: res=" + res_comm.ToString)
                            valid = False 'In ogni caso tento lo stesso di leggere le info del dispositivo
                        End If
                    End If

                    ' The monitor probe is tried only after a failed ccTalk identification. A
                    ' reader that answers Tx_Monitor_V is marked as in monitor and is identified
                    ' from its board string instead.
                    If valid = False Then
                        If objLettore.Tx_Monitor_V(infoIdentificazione.sSchedaFF08, 3) = True Then
                            log.Msg("E' in monitor! sScheda=" & infoIdentificazione.sSchedaFF08, True)
                            infoIdentificazione.flagInMonitor = True
                            ' In monitor, the reset, factory-command, baud-rate and info reads of
                            ' the normal path are all skipped.
                            If IdentificaLettoreDaScheda(esito_tx) = False Then
                                log.Err("IdentificaLettoreDaScheda=false!")
                                valid = False
                            Else
                                'Se è in fase 2, allora riesce a proseguire. Il lettore ne risulta erroneamente in monitor:
                                'questo è il caso in cui è stato aggiornato l'ARM3 e viene Killato il boot loader.
                                If (stato_automa_main = STATI_AUTOMA_MAIN.LEGGI_INFO_DISPOSITIVO) And (fase_abilitata(FASI_COLLAUDO.UPGRADE_MAIN) = True) Then
                                    valid = True
                                Else
                                    ' The run cannot continue when the reader is still in monitor
                                    ' after the upgrade, or on the first read with main upgrade
                                    ' off. valid stays False and this code is reported.
                                    esito_tx = CODICI_RESULT_COLLAUDO.ERR_DISPOSITIVO_IN_MONITOR
                                End If
                            End If
                        Else
                            ' Neither ccTalk nor monitor answered. valid stays False and esito_tx
                            ' keeps the communication code from the failed read.
                            infoIdentificazione.flagInMonitor = False
                        End If
                    Else
                        infoIdentificazione.flagInMonitor = False

                        'Reset
                        If objLettore.Tx_CCTalk_Reset() = True Then
                            Aspetta(500)
                        Else
                            log.Err("Tx_CCTalk_Reset=false")
                        End If

                        If valid = True Then
                            ' Factory commands are enabled before the baud-rate change and the
                            ' info reads. Each later step runs only if this step and all earlier
                            ' ones succeeded.
                            If objLettore.Tx_CCTalk_Abilita_Comandi_Fabbrica() = False Then
                                esito_tx = CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE
                                log.Err("Tx_CCTalk_Abilita_Comandi_Fabbrica=false")
                                valid = False
                            Else
                                log.Msg("Tx_CCTalk_Abilita_Comandi_Fabbrica=true", True)
                            End If
                        End If

                        'Forza il baud rate alla velocità della seriale in modo da essere indifferenti
                        'al dispoistivo che deve andare in adeguamento.
                        If valid = True Then
                            ' 9600 matches the rate the port was opened with in START, so the link
                            ' stays usable after the change.
                            If objLettore.Tx_SettaChksumBaudRate(9600, 100) = False Then
                                log.Err("SettaChksumBaudRate(9600)=false")
                                esito_tx = CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE
                                valid = False
                            End If
                        End If

                        If valid = True Then
                            ' On failure LeggiInfoDalLettore supplies the code in esito_tx that is
                            ' reported on the way to FINE_ERROR.
                            If LeggiInfoDalLettore(esito_tx) = False Then
                                log.Err("LeggiInfoDalLettore=false!")
                                valid = False
                            End If
                        End If
                    End If

                    If stato_automa_main = STATI_AUTOMA_MAIN.LEGGI_INFO_DISPOSITIVO Then
                        ' Compatibility is checked only on the first read of a package-driven run.
                        ' An incompatible device type gets its own message box; other failures
                        ' only set their result code.
                        If (valid = True And operazione_scelta = TIPO_OPERAZIONE.COME_DA_PACCHETTO) Then
                            If VerificaCompatibilita(esito_tx) = False Then
                                valid = False
                                log.Err("VerificaCompatibilita=false! esito=" + esito_tx.ToString)
                                If esito_tx = CODICI_RESULT_COLLAUDO.ERR_FILES_NON_COMPATIBILI Then
                                    MostraMessageBox(ModuleLanguage.FRASI.ERRORE_TIPO_DISPOSITIVO_NON_COMPATIBILE, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End If
                            End If
                        End If
                    End If

                    'Controlla che non sia cambiato e quindi vada riaggiornata la combobox
                    If valid = True Or infoIdentificazione.flagInMonitor = True Then
                        ' Only board type, magnetic sensor presence and device type decide whether
                        ' the device changed. flagInMonitor is copied into the saved record but
                        ' never compared. This check also runs for a reader found in monitor when
                        ' valid is False.
                        If (infoIdentificazioneSave.tipo_scheda <> infoIdentificazione.tipo_scheda) Or _
                            (infoIdentificazioneSave.flagPresenzaMagnetico <> infoIdentificazione.flagPresenzaMagnetico) Or _
                            (infoIdentificazioneSave.tipo_dispositivo <> infoIdentificazione.tipo_dispositivo) Then
                            flagIlDispositivoECambiato = True
                            infoIdentificazioneSave.tipo_scheda = infoIdentificazione.tipo_scheda
                            infoIdentificazioneSave.tipo_dispositivo = infoIdentificazione.tipo_dispositivo
                            infoIdentificazioneSave.flagInMonitor = infoIdentificazione.flagInMonitor
                            infoIdentificazioneSave.flagPresenzaMagnetico = infoIdentificazione.flagPresenzaMagnetico
                        End If
                    End If


                    ' On the first read the user chooses the banknotes to enable, from the
                    ' selected package, before any upgrade starts. A refusal or failure stops the
                    ' run with the code left in esito_tx.
                    If valid = True And stato_automa_main = STATI_AUTOMA_MAIN.LEGGI_INFO_DISPOSITIVO Then
                        If fase_abilitata(FASI_COLLAUDO.PROGRAM_BANCONOTE) = True Then
                            If CBool(FormLettoreProgrBanconote.ChiediAbilitazioneBanconoteAUtente(esito_tx, pacchetto_selezionato.pb, infoIdentificazione.tipo_scheda, pacchetto_selezionato.listaFileBanconoteDaNonProgrammare)) = True Then

                            Else
                                log.Err("PrecaricaFileBanconote: esito=" & CInt(esito_tx))
                                valid = False
                            End If
                        End If
                    End If

                    ' The first read goes on to UPGRADE_FW; the reread after an upgrade goes on to
                    ' FIX_PARAMETRI_FLASH. In both cases a failure reports esito_tx before going
                    ' to FINE_ERROR.
                    If stato_automa_main = STATI_AUTOMA_MAIN.LEGGI_INFO_DISPOSITIVO Then
                        If valid = True Then
                            stato_automa_main = STATI_AUTOMA_MAIN.UPGRADE_FW
                        Else
                            SetResultError(esito_tx, False)
                            stato_automa_main = STATI_AUTOMA_MAIN.FINE_ERROR
                        End If
                    Else
                        If valid = True Then
                            stato_automa_main = STATI_AUTOMA_MAIN.FIX_PARAMETRI_FLASH
                        Else
                            SetResultError(esito_tx, False)
                            stato_automa_main = STATI_AUTOMA_MAIN.FINE_ERROR
                        End If
                    End If


                ' Runs the main firmware upgrade with the package file. On success the reader is
                ' identified again, now running the new firmware.
                Case STATI_AUTOMA_MAIN.UPGRADE_FW '==================================================================================

                    If fase_abilitata(FASI_COLLAUDO.UPGRADE_MAIN) = True Then

                        Dim valid As Boolean = True

                        Dim nome_file_fw As String = pacchetto_selezionato.fw_fname

                        'Avvia la procedura di upgrade fw.
                        If valid = True Then
                            ' Config saving in the upgrade form is turned off whenever
                            ' flagAggiornaSempre is set; BOOT sets that flag to True. The same
                            ' flag is negated into the upgrade call below.
                            FormUpgradeFw.disable_save_config = False
                            If opzioni.flagAggiornaSempre = True Then
                                FormUpgradeFw.disable_save_config = True
                            End If
                            Dim esito_upgrade As FormUpgradeFw.RISULTATO_UPGRADE
                            ' After esito_upgrade the call passes the negated flagAggiornaSempre,
                            ' the negated flag_aggiorna_slow, LETTORE as the target and False.
                            If FormUpgradeFw.StartUpgradeFwMain(nome_file_fw, objLettore.objCCTalk, esito_upgrade, Not opzioni.flagAggiornaSempre, Not ModulePublic.prmConfig.flag_aggiorna_slow, FormUpgradeFw.TIPOLOGIA_DISPOSITIVO_DA_AGGIORNARE.LETTORE, False) = True Then

                            Else
                                log.Err("StartUpgradeFwMain: esito_upgrade=" + esito_upgrade.ToString)
                                ' Each upgrade outcome maps to a result code; any outcome not
                                ' listed becomes the generic ERRORE.
                                Select Case esito_upgrade
                                    Case FormUpgradeFw.RISULTATO_UPGRADE.ERRORE_COMUNICAZIONE
                                        SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE, False)
                                    Case FormUpgradeFw.RISULTATO_UPGRADE.ERRORE_SERIALE
                                        SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ERR_SERIALE, False)
                                    Case FormUpgradeFw.RISULTATO_UPGRADE.ERRORE_IMPOSTAZIONI
                                        SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ERR_IMPOSTAZIONI, False)
                                    Case FormUpgradeFw.RISULTATO_UPGRADE.ERRORE_CRC
                                        SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ERR_CRC, False)
                                    Case FormUpgradeFw.RISULTATO_UPGRADE.ABORT
                                        SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ABORT, False)
                                    Case Else
                                        SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ERRORE, False)
                                End Select
                                valid = False
                            End If

                        End If

                        If valid = True Then
                            stato_automa_main = STATI_AUTOMA_MAIN.RILEGGI_INFO_DOPO_UPGRADE
                        Else
                            stato_automa_main = STATI_AUTOMA_MAIN.FINE_ERROR
                        End If
                    Else
                        ' With main upgrade disabled, the reread, the flash fix and the
                        ' fraud-counter reset are skipped, and the run jumps to UPGRADE_FW_FINE.
                        stato_automa_main = STATI_AUTOMA_MAIN.UPGRADE_FW_FINE
                    End If


                ' Reached only from FIX_PARAMETRI_FLASH. The next state is set before the command,
                ' because a failed reset is only logged and never stops the run.
                Case STATI_AUTOMA_MAIN.RESET_NUM_TENTATIVI_FRODE '=================================================================
                    stato_automa_main = STATI_AUTOMA_MAIN.UPGRADE_FW_FINE
                    If objLettore.Tx_CCTalk_Reset_Tentativi_Frode() = True Then
                        log.Msg("Reset numero tentativi frode: ok", True)
                    Else
                        log.Err("Reset numero tentativi frode: Tx_CCTalk_Reset_Tentativi_Frode=false")
                    End If


                ' Repairs two flash parameters after a main upgrade: a zero banknote mask is
                ' rebuilt, and a stacker value of 0x02 is rewritten. The flash is confirmed only
                ' if one of these writes happened.
                Case STATI_AUTOMA_MAIN.FIX_PARAMETRI_FLASH    '========================================================================
                    Dim res As Boolean = False
                    Dim flag_scritto_parametro As Boolean = False

                    ' Nine bytes, indices 0 to 8. The mask read fills all of them; the later
                    ' stacker read fills only the first and overwrites it.
                    Dim buf_letto(8) As Byte

                    '#######################################################################################
                    'Leggo i parametri della programmazione flash
                    '       "0257" - Maschera banconote abilitate
                    '       "020E" - Presenza stacker
                    '#######################################################################################
                    If objLettore.Tx_CCTalk_Leggi_Parametri(CLettoreBanconote.IND_MASCHERA_BANCONOTE_ABILITATE, 9, buf_letto) = True Then

                        'Se è a zero, aggiorna la maschera in base alle fasi abilitate.
                        If buf_letto(0) = &H0 Then

                            ' Byte 0 is the mask itself. The eight bytes read after it are used as
                            ' one flag per mask bit to rebuild it.
                            log.Msg("Maschera banconote abilitate NON VALIDA = 0x" + Hex(buf_letto(0)), True)

                            Dim maschera As Byte = 0

                            ' Bit i is set when byte i+1 is nonzero. For example, bytes 1 to 8
                            ' holding 1,1,0,0,0,0,0,1 give 1+2+128 = 0x83.
                            For i = 0 To 7

                                If buf_letto(i + 1) Then
                                    maschera = maschera Or CLng(2 ^ i)
                                End If

                            Next i

                            ' Only byte 0 is written back; the length argument is 1, so the flag
                            ' bytes stay as read.
                            buf_letto(0) = maschera

                            ' If this write fails, res stays False and the run ends with
                            ' ERR_COMUNICAZIONE. A successful write marks flag_scritto_parametro,
                            ' so the flash confirmation is sent below.
                            If objLettore.Tx_CCTalk_Scrivi_Parametri(CLettoreBanconote.IND_MASCHERA_BANCONOTE_ABILITATE, 1, buf_letto, False) = True Then
                                log.Msg("Aggiornata maschera banconote abilitate: bytMaskBancAbilitate= 0x" + Hex(maschera), True)
                                flag_scritto_parametro = True
                                res = True
                            Else
                                log.Err("Tx_CCTalk_Scrivi_Parametri(IND_MASCHERA_BANCONOTE_ABILITATE)=false")
                            End If
                        Else
                            ' A nonzero mask is kept as it is.
                            res = True
                            log.Msg("Maschera banconote abilitate = 0x" + Hex(buf_letto(0)), True)
                        End If


                    End If

                    ' The stacker check runs only if the mask step succeeded. A failed mask read
                    ' leaves res False and skips straight to the error branch.
                    If res = True Then
                        If objLettore.Tx_CCTalk_Leggi_Parametri(CLettoreBanconote.IND_STACKER_PRESENTE, 1, buf_letto) = False Then
                            log.Err("Tx_CCTalk_Leggi_Parametro_Stacker_Presente=false")
                            res = False
                        Else
                            ' Only the value 0x02 is rewritten, to not-present. Any other stored
                            ' value is left untouched.
                            If buf_letto(0) = &H2 Then
                                If objLettore.Tx_CCTalk_Scrivi_Stacker_Presente(False, False) = False Then
                                    log.Err("Tx_CCTalk_Scrivi_Stacker_Presente()=false")
                                    res = False
                                Else
                                    log.Msg("Fix presenza stacker: Ok", True)
                                    flag_scritto_parametro = True
                                End If
                            End If
                        End If
                    End If

                    If res = True Then
                        ' Confirmation is sent only when one of the two fixes wrote something. A
                        ' reader that needed no fix receives no confirmation command.
                        If flag_scritto_parametro = True Then
                            If objLettore.Tx_CCTalk_Conferma_In_Flash() = False Then
                                log.Err("Tx_CCTalk_Conferma_In_Flash=false")
                                res = False
                            Else
                                log.Msg("Conferma flash: Ok", True)
                            End If
                        End If
                    End If

                    If res = True Then
                        ' Every failure in this state is reported as ERR_COMUNICAZIONE, whichever
                        ' command failed.
                        stato_automa_main = STATI_AUTOMA_MAIN.RESET_NUM_TENTATIVI_FRODE
                    Else
                        SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE, False)
                        stato_automa_main = STATI_AUTOMA_MAIN.FINE_ERROR
                    End If


                ' Junction state: the upgrade path and the skip path both pass through here before
                ' the parameter dialog.
                Case STATI_AUTOMA_MAIN.UPGRADE_FW_FINE '============================================================================

                    stato_automa_main = STATI_AUTOMA_MAIN.CHIEDI_A_UTENTE_INPUT_PARAMETRI


                Case STATI_AUTOMA_MAIN.CHIEDI_A_UTENTE_INPUT_PARAMETRI  '============================================================
                    ' The default successor is set first; only a cancelled dialog redirects to
                    ' FINE_ERROR with ABORT.
                    stato_automa_main = STATI_AUTOMA_MAIN.AGGIORNA_PARAMETRI_FLASH
                    If fase_abilitata(FASI_COLLAUDO.UPGRADE_PARAM_FLASH) = True Then
                        'Pre-imposta i parametri
                        tipo_dispositivo_desiderato = TIPO_DISPOSITIVO_LETTORE.BILLY_ONE
                        ' The dialog is preset to BILLY_ONE, or to ORY_ONE when the reader
                        ' reported a stacker. The checksum preset is the reader's current type.
                        If flag_presenza_stacker_lettore = True Then
                            tipo_dispositivo_desiderato = TIPO_DISPOSITIVO_LETTORE.ORY_ONE
                        End If

                        tipo_checksum_desiderato = tipo_checksum_lettore

                        ' The dialog gets the desired device type, checksum, pulse on and off
                        ' times, and whether this firmware supports pulse width.
                        ' AGGIORNA_PARAMETRI_FLASH later writes whatever these fields hold.
                        Dim res_if_form_params As System.Windows.Forms.DialogResult = FormConfiguraParametriFlash.Apri(tipo_dispositivo_desiderato, tipo_checksum_desiderato, time_on_ms, time_off_ms, infoIdentificazione.flagQuestaVersioneImplementaParamPulseWidth)

                        'Chiede all'utente di impostare i parametri
                        If res_if_form_params = DialogResult.OK Then

                        Else
                            SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ABORT, False)
                            stato_automa_main = STATI_AUTOMA_MAIN.FINE_ERROR
                        End If

                    End If


                ' Writes the chosen parameters in order: stacker presence, pulse width, then
                ' checksum type. The first failure skips the rest and ends with ERR_COMUNICAZIONE.
                Case STATI_AUTOMA_MAIN.AGGIORNA_PARAMETRI_FLASH '=================================================================

                    stato_automa_main = STATI_AUTOMA_MAIN.UPGRADE_FW_STACKER
                    If fase_abilitata(FASI_COLLAUDO.UPGRADE_PARAM_FLASH) = True Then

                        Dim valid As Boolean = True

                        'Aggiorna la presenza stacker e il protocollo
                        If valid = True Then
                            Dim flagStackerPresente As Boolean = False
                            ' Stacker presence follows the chosen device: ORY_ONE means present,
                            ' and any other type means not present.
                            If tipo_dispositivo_desiderato = TIPO_DISPOSITIVO_LETTORE.ORY_ONE Then
                                flagStackerPresente = True
                            End If
                            If objLettore.Tx_CCTalk_Scrivi_Stacker_Presente(flagStackerPresente, False) = True Then
                                log.Msg("Aggiornato parametro presenza stacker: flagStackerPresente=" + CStr(flagStackerPresente), True)
                            Else
                                valid = False
                                log.Err("Tx_CCTalk_Scrivi_Stacker_Presente=false")
                            End If
                        End If

                        'Aggiorna i parametri PULSE WIDTH
                        If valid = True And infoIdentificazione.flagQuestaVersioneImplementaParamPulseWidth = True Then
                            ' Pulse width is written only when infoIdentificazione says this
                            ' firmware implements it; otherwise it is skipped without error.
                            If objLettore.Tx_CCTalk_Scrivi_Parametro_Durata_Impulso(time_on_ms, time_off_ms, False) = True Then
                                log.Msg("Aggiornato parametro pulse width: time_on_ms=" + CStr(time_on_ms) + "; time_off_ms=" + CStr(time_off_ms), True)
                            Else
                                valid = False
                                log.Err("Tx_CCTalk_Scrivi_Parametro_Durata_Impulso=false")
                            End If
                        End If

                        'Aggiorna il tipo di checksum
                        If valid = True Then
                            ' The checksum type is written last. Only this write passes True as
                            ' its final argument; the two earlier writes pass False.
                            If objLettore.Tx_CCTalk_Scrivi_Parametro_Checksum_vs_Crc16(tipo_checksum_desiderato, True) = True Then
                                log.Msg("Aggiornato parametro tipo checksum: " + tipo_checksum_desiderato.ToString, True)
                            Else
                                valid = False
                                log.Err("Tx_CCTalk_Scrivi_Parametro_Checksum_vs_Crc16=false")
                            End If
                        End If

                        If valid = False Then
                            SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE, False)
                            stato_automa_main = STATI_AUTOMA_MAIN.FINE_ERROR
                        End If

                    Else
                        'Non fa nulla
                    End If


                ' Upgrades the stacker firmware through the reader tunnel. With this phase off, or
                ' after a good upgrade, the run goes to CALIBRAZIONE.
                Case STATI_AUTOMA_MAIN.UPGRADE_FW_STACKER '========================================================================

                    ' CALIBRAZIONE follows both with the stacker phase off and after a stacker phase
                    ' that went well.
                    If fase_abilitata(FASI_COLLAUDO.UPGRADE_TUNNEL) = True Then

                        Dim valid As Boolean = True
                        Dim nome_file_fw_stacker As String = ""

                        'LEGGI GLI INFO DELLO STACKER

                        If valid = True Then
                            ' Starts at OK. If the read fails because the stacker is in monitor,
                            ' the run still goes on to identification and the upgrade; any other
                            ' failure stops the run.
                            Dim res_leggi_info_stacker As ModulePublic.CODICI_RESULT_COLLAUDO = CODICI_RESULT_COLLAUDO.OK
                            If LeggiInfoDalloStacker(res_leggi_info_stacker) = False Then
                                log.Err("LeggiInfoDalloStacker: retval=" & res_leggi_info_stacker.ToString)
                                If res_leggi_info_stacker = CODICI_RESULT_COLLAUDO.ERR_STACKER_IN_MONITOR Then
                                    'Lo fa dopo
                                Else
                                    SetResultError(res_leggi_info_stacker, False)
                                    valid = False
                                End If
                            End If

                            If valid = True Then
                                ' A failed identification is always reported as
                                ' ERR_IDENTIFICAZIONE_STACKER, whatever caused it.
                                If IdentificaStacker() = False Then
                                    log.Err("IdentificaStacker=false")
                                    SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ERR_IDENTIFICAZIONE_STACKER, False)
                                    valid = False
                                End If
                            End If

                        End If

                        Dim flag_file_stacker_presente As Boolean = True
                        If valid = True Then
                            ' ARM stacker boards take the package's ARM file; every other stacker
                            ' type takes the Freescale file.
                            Select Case infoIdentificazione.tipo_stacker
                                Case CLettoreBanconote.TIPI_DI_SCHEDE_STACKER.SCHEDA_ARM
                                    nome_file_fw_stacker = pacchetto_selezionato.fw_stacker_fname_arm
                                Case Else
                                    nome_file_fw_stacker = pacchetto_selezionato.fw_stacker_fname_freescale
                            End Select
                            log.Msg(String.Format("{0}", nome_file_fw_stacker), True)
                        End If

                        If valid = True Then
                            ' A package with no stacker file for this board only shows a warning.
                            ' The upgrade is skipped but the state still moves to CALIBRAZIONE.
                            If IsEmpty(nome_file_fw_stacker) Then
                                flag_file_stacker_presente = False
                                MostraMessageBox_Warning(ModuleLanguage.Traduci(FRASI.STACKER_COMPATIBILITA_FILE, OPZIONI_TRADUCI_FRASE.AS_IT_IS), "Stacker")
                            End If
                        End If

                        'AGGIORNA IL FIRMWARE
                        'Avvia la procedura di upgrade fw.
                        If valid = True And flag_file_stacker_presente = True Then
                            ' Same config-save rule as for the main upgrade, driven by
                            ' flagAggiornaSempre.
                            FormUpgradeFw.disable_save_config = False
                            If opzioni.flagAggiornaSempre = True Then
                                FormUpgradeFw.disable_save_config = True
                            End If
                            Dim esito_upgrade As FormUpgradeFw.RISULTATO_UPGRADE
                            ' After a successful tunnel upgrade the stacker info is read again. A
                            ' failed read reports the code left in esito_upgrade.
                            If FormUpgradeFw.StartUpgradeFwTunnel(nome_file_fw_stacker, objLettore.objCCTalk, esito_upgrade, Not opzioni.flagAggiornaSempre, FormUpgradeFw.TIPOLOGIA_DISPOSITIVO_DA_AGGIORNARE.STACKER, False) = True Then
                                'RILEGGI GLI INFO DELLO STACKER
                                If LeggiInfoDalloStacker(esito_upgrade) = False Then
                                    log.Err("LeggiInfoDalloStacker: codice_ritorno=" & esito_upgrade.ToString)
                                    SetResultError(esito_upgrade, False)
                                    valid = False
                                End If
                            Else
                                'Errore procedura upgrade
                                log.Err("StartUpgradeFwTunnel: esito_upgrade=" + esito_upgrade.ToString)
                                ' Same outcome-to-result mapping as for the main upgrade.
                                Select Case esito_upgrade
                                    Case FormUpgradeFw.RISULTATO_UPGRADE.ERRORE_COMUNICAZIONE
                                        SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE, False)
                                    Case FormUpgradeFw.RISULTATO_UPGRADE.ERRORE_SERIALE
                                        SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ERR_SERIALE, False)
                                    Case FormUpgradeFw.RISULTATO_UPGRADE.ERRORE_IMPOSTAZIONI
                                        SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ERR_IMPOSTAZIONI, False)
                                    Case FormUpgradeFw.RISULTATO_UPGRADE.ERRORE_CRC
                                        SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ERR_CRC, False)
                                    Case FormUpgradeFw.RISULTATO_UPGRADE.ABORT
                                        SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ABORT, False)
                                    Case Else
                                        SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ERRORE, False)
                                End Select
                                valid = False
                            End If
                        End If

                        If valid = True Then
                            stato_automa_main = STATI_AUTOMA_MAIN.CALIBRAZIONE
                        Else
                            stato_automa_main = STATI_AUTOMA_MAIN.FINE_ERROR
                        End If

                    Else
                        ' With the stacker phase off, the run goes straight to calibration.
                        stato_automa_main = STATI_AUTOMA_MAIN.CALIBRAZIONE
                    End If


                ' The default successor is SCRITTURA_DATI. A cancelled setup dialog or a failed
                ' calibration goes to FINE_ERROR with the code in esito.
                Case STATI_AUTOMA_MAIN.CALIBRAZIONE  '=============================================================================

                    stato_automa_main = STATI_AUTOMA_MAIN.SCRITTURA_DATI
                    If fase_abilitata(FASI_COLLAUDO.CALIBRAZIONE) = True Then

                        Dim valid As Boolean = True
                        ' Starts as ERRORE. It becomes ABORT when the setup dialog is cancelled;
                        ' otherwise StartCalibrazione receives it.
                        Dim esito As ModulePublic.CODICI_RESULT_COLLAUDO = CODICI_RESULT_COLLAUDO.ERRORE

                        If valid = True Then

                            ' The calibration setup dialog is shown only with tools enabled and on
                            ' boards other than ARM1_DX. Otherwise the AF sensitivity is forced to
                            ' ALTA_DEF.
                            If (prmConfig.flag_abilita_tools = True) And (infoIdentificazione.tipo_scheda <> CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1_DX) Then
                                If FormConfigCalibrazione.Apri() <> DialogResult.OK Then
                                    esito = CODICI_RESULT_COLLAUDO.ABORT
                                    valid = False
                                End If
                            Else
                                prmConfig.livello_sens_af = FormLettoreCalibrazione.LIVELLI_SENSI_AF.ALTA_DEF
                            End If

                        End If

                        If valid = True Then
                            ' Calibration receives the reader, prmConfigCalibrazione and the board
                            ' type, with both flags passed as False.
                            If FormLettoreCalibrazione.StartCalibrazione(objLettore, esito, prmConfigCalibrazione, False, False, infoIdentificazione.tipo_scheda) = True Then

                            Else
                                valid = False
                                log.Err("StartCalibrazione: esito=" & esito)
                            End If
                        End If

                        If valid = False Then
                            log.Err("StartCalibrazione: esito=" & esito)
                            SetResultError(esito, False)
                            stato_automa_main = STATI_AUTOMA_MAIN.FINE_ERROR
                        End If

                    Else
                    End If


                ' Optical check between banknote programming and parameter read-back. When its
                ' phase condition is not met, res_quick_ver stays True and the run moves on to
                ' LETTURA_PARAM_FLASH.
                Case STATI_AUTOMA_MAIN.QUICK_VER_OTT '=============================================================================

                    'Per prima cosa fa una veloce verifica dei dati ottiche
                    Dim res_quick_ver As Boolean = True
                    ' Runs only when full calibration is off and the fast optical calibration
                    ' phase is on.
                    If fase_abilitata(FASI_COLLAUDO.CALIBRAZIONE) = False And fase_abilitata(FASI_COLLAUDO.CAL_OTT_VELOCE) = True Then
                        'Chiedo all'utente se sicuro di voler procedere
                        If operazione_scelta = TIPO_OPERAZIONE.SOLO_CALIBRAZIONE_OTTICHE Then
                            ' For an optical-only calibration the user must confirm first;
                            ' cancelling ends the run with ABORT.
                            If MostraMessageBox_Warning_OkCancel(ModuleLanguage.Traduci(FRASI.RICHIESTA_CONFERMA_INIZIO_CALIBRAZIONE_PARZIALE, OPZIONI_TRADUCI_FRASE.PRIMA_LETTERA_MAIUSCOLA), ModuleLanguage.Traduci(FRASI.CALIBRAZIONE_PARZIALE, OPZIONI_TRADUCI_FRASE.AS_IT_IS)) = DialogResult.OK Then

                            Else
                                SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ABORT, False)
                                res_quick_ver = False
                            End If
                        End If

                        If res_quick_ver = True Then
                            If operazione_scelta = TIPO_OPERAZIONE.SOLO_CALIBRAZIONE_OTTICHE Then
                                ' Same rule as in CALIBRAZIONE: the dialog only with tools enabled
                                ' and a board that is not ARM1_DX, otherwise ALTA_DEF.
                                If (prmConfig.flag_abilita_tools = True) And (infoIdentificazione.tipo_scheda <> CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1_DX) Then
                                    If FormConfigCalibrazione.Apri() <> DialogResult.OK Then
                                        SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ABORT, False)
                                        res_quick_ver = False
                                    End If
                                Else
                                    prmConfig.livello_sens_af = FormLettoreCalibrazione.LIVELLI_SENSI_AF.ALTA_DEF
                                End If
                            Else

                            End If
                        End If

                        'Abilita i comandi di fabbrica e imposta la velocità della seriale aperta con quella dell' arm.
                        If res_quick_ver = True Then
                            ' Factory commands and the 9600 baud setting are applied here as in
                            ' identification, before VerFixOtt talks to the reader.
                            If objLettore.Tx_CCTalk_Abilita_Comandi_Fabbrica() = False Then
                                SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE, False)
                                log.Err("Tx_CCTalk_Abilita_Comandi_Fabbrica=false")
                                res_quick_ver = False
                            Else
                                log.Msg("Tx_CCTalk_Abilita_Comandi_Fabbrica=true", True)
                            End If
                        End If

                        'Forza il baud rate alla velocità della seriale in modo da essere indifferenti
                        'al dispoistivo che deve andare in adeguamento.
                        If res_quick_ver = True Then
                            If objLettore.Tx_SettaChksumBaudRate(9600, 100) = False Then
                                log.Err("SettaChksumBaudRate(9600)=false")
                                SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE, False)
                                res_quick_ver = False
                            End If
                        End If

                        'Pre-settaggio parametri del dispositivo ( parametri di fabbrica, etc.)
                        If res_quick_ver = True Then

                            Dim res_fix_ott As CODICI_RESULT_COLLAUDO

                            ' iniziarullo is True only for SOLO_CALIBRAZIONE_OTTICHE; the second
                            ' argument of VerFixOtt is always True.
                            Dim iniziarullo As Boolean = False
                            If operazione_scelta = TIPO_OPERAZIONE.SOLO_CALIBRAZIONE_OTTICHE Then
                                iniziarullo = True
                            End If

                            ' On failure the code from VerFixOtt is reported.
                            ' ERR_STATO_DISPOSITIVO also shows a message asking the user to check
                            ' the device and retry.
                            If VerFixOtt(res_fix_ott, True, iniziarullo) = False Then
                                log.Err("VerFixOtt()=false")
                                res_quick_ver = False
                                SetResultError(res_fix_ott, False)
                                If res_fix_ott = CODICI_RESULT_COLLAUDO.ERR_STATO_DISPOSITIVO Then
                                    Dim id_frase As ModuleLanguage.FRASI = ModuleLanguage.FRASI.VERIFICA_STATO_DISPOSITIVO_E_RIPROVA
                                    Dim sFrase As String
                                    sFrase = Traduci(id_frase, OPZIONI_TRADUCI_FRASE.AS_IT_IS)
                                    MostraMessageBox_Error(sFrase, "")
                                End If
                            Else

                            End If

                        End If

                    End If

                    ' For an optical-only calibration the success box is shown here, once the
                    ' check is done. Every success path then continues to LETTURA_PARAM_FLASH.
                    If res_quick_ver = True Then
                        If operazione_scelta = TIPO_OPERAZIONE.SOLO_CALIBRAZIONE_OTTICHE Then
                            MostraMessageBox(Traduci(FRASI.FINE_CALIBRAZIONE_OK, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO), MessageBoxButtons.OK, MessageBoxIcon.Information, Traduci(FRASI.CALIBRAZIONE_PARZIALE, OPZIONI_TRADUCI_FRASE.AS_IT_IS))
                        End If
                        stato_automa_main = STATI_AUTOMA_MAIN.LETTURA_PARAM_FLASH
                    Else
                        stato_automa_main = STATI_AUTOMA_MAIN.FINE_ERROR
                    End If

                ' Programs the banknote data of the selected package; the default successor is
                ' QUICK_VER_OTT.
                Case STATI_AUTOMA_MAIN.SCRITTURA_DATI '==============================================================================

                    stato_automa_main = STATI_AUTOMA_MAIN.QUICK_VER_OTT

                    If fase_abilitata(FASI_COLLAUDO.PROGRAM_BANCONOTE) = True Then
                        Dim valid As Boolean = True

                        If valid = True Then
                            ' FILE_2018_PER_ARM3 acquisitions are checked against reader software
                            ' "4.0.4". Confronta_Versioni_A_Applicativo compares sSoftwareRevision
                            ' using "<", and a True result stops the run with ERR_FW_VERSION_OLD.
                            If pacchetto_selezionato.pb.TipoAcquisizione() = FormLettoreProgrBanconote.tSetParametriBanconote.TIPO_ACQUISIZIONE.FILE_2018_PER_ARM3 Then
                                If ModuloUtility.Confronta_Versioni_A_Applicativo(info_lette_lettore.sSoftwareRevision, "<", "4.0.4") = True Then
                                    log.Err("info_lette_lettore.sSoftwareRevision=" & info_lette_lettore.sSoftwareRevision)
                                    SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ERR_FW_VERSION_OLD, False)
                                    stato_automa_main = STATI_AUTOMA_MAIN.FINE_ERROR
                                    valid = False
                                End If
                            End If
                        End If

                        If valid = True Then
                            Dim esito As ModulePublic.CODICI_RESULT_COLLAUDO = ModulePublic.CODICI_RESULT_COLLAUDO.ERRORE
                            'il flag_aggiorna_slow indica quale file usare
                            If FormLettoreProgrBanconote.StartProgrammazioneBanconote(objLettore, esito, pacchetto_selezionato.pb, infoIdentificazione.tipo_scheda, Not ModulePublic.prmConfig.flag_aggiorna_slow, info_lette_lettore.sSoftwareRevision, pacchetto_selezionato.listaFileBanconoteDaNonProgrammare) = True Then
                                ' After successful programming the reader is reset and
                                ' Aspetta(500) pauses before the optical check. A failed reset is
                                ' only logged.
                                log.Msg("Reset!", True)
                                If objLettore.Tx_CCTalk_Reset() = True Then
                                    Aspetta(500)
                                Else
                                    log.Err("Tx_CCTalk_Reset=false")
                                End If
                            Else
                                log.Err("StartProgrammazioneBanconote: esito=" & esito)
                                SetResultError(esito, False)
                                valid = False
                                stato_automa_main = STATI_AUTOMA_MAIN.FINE_ERROR
                            End If
                        End If

                        If valid = True Then

                        Else
                            'Imposta il risultato della funzione "colore" in FINE
                            stato_automa_main = STATI_AUTOMA_MAIN.FINE_ERROR
                        End If
                    End If


                ' The default successor is FINE_OK. A failed banknote test replaces it with
                ' FINE_ERROR and reports its result code.
                Case STATI_AUTOMA_MAIN.TEST_BANCONOTA  '=============================================================================
                    stato_automa_main = STATI_AUTOMA_MAIN.FINE_OK
                    If fase_abilitata(FASI_COLLAUDO.TEST_BANCONOTE) = True Then

                        Dim esito As ModulePublic.CODICI_RESULT_COLLAUDO = ModulePublic.CODICI_RESULT_COLLAUDO.ERRORE
                        If FormLettoreTestBanconote.StartTestBanconote(objLettore, esito, True) = False Then
                            SetResultError(esito, False)
                            stato_automa_main = STATI_AUTOMA_MAIN.FINE_ERROR
                            log.Err("StartTestBanconote: esito=" & esito)
                        End If

                    End If


                ' Reads back, in order, the parameter file, the device parameter area and the
                ' calibration log, and the first failure stops the chain. A file failure is
                ' ERR_IMPOSTAZIONI; a failure of either device read is ERR_COMUNICAZIONE.
                Case STATI_AUTOMA_MAIN.LETTURA_PARAM_FLASH  '=============================================================================

                    stato_automa_main = STATI_AUTOMA_MAIN.TEST_BANCONOTA
                    If fase_abilitata(FASI_COLLAUDO.LETTURA_PARAM_FLASH) = True Then
                        If Leggi_File_Parametri(False) = False Then
                            SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ERR_IMPOSTAZIONI, False)
                            stato_automa_main = STATI_AUTOMA_MAIN.FINE_ERROR
                        Else
                            If Leggi_Area_Parametri() = False Then
                                SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE, False)
                                stato_automa_main = STATI_AUTOMA_MAIN.FINE_ERROR
                            Else
                                If FormLettoreCalibrazione.LeggiDatiCalibrazioneLog(objLettore) = False Then
                                    SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE, False)
                                    stato_automa_main = STATI_AUTOMA_MAIN.FINE_ERROR
                                End If
                            End If
                        End If
                    End If


                ' An info-only run just clears the status bar and records OK; every other
                ' operation goes through SetResultOk.
                Case STATI_AUTOMA_MAIN.FINE_OK  '===================================================================================

                    If operazione_scelta = TIPO_OPERAZIONE.SOLO_LETTURA_INFO Then
                        Status_Bar(Color.White, "", False)
                        esito_automa = CODICI_RESULT_COLLAUDO.OK
                    Else
                        SetResultOk(CODICI_RESULT_COLLAUDO.OK)
                    End If

                    ' The found ccTalk address is shown to the user only after a main upgrade
                    ' phase or an info-only run. It is shown when automatic search is on and the
                    ' address is not 0x28. For example, a reader found at 0x29 shows "address=41",
                    ' followed by its hex form from HexConv.
                    If (fase_abilitata(FASI_COLLAUDO.UPGRADE_MAIN) = True) Or (operazione_scelta = TIPO_OPERAZIONE.SOLO_LETTURA_INFO) Then

                        If prmConfig.flag_en_cct_address_automatic_search = True And objLettore.objCCTalk.destination_address <> &H28 Then
                            Dim sFrase As String
                            sFrase = "ccTalk: address=" & CStr(objLettore.objCCTalk.destination_address) & " (0x" & HexConv(objLettore.objCCTalk.destination_address, 2, False) & ")"
                            MostraMessageBox(sFrase, MessageBoxButtons.OK, MessageBoxIcon.Information, "")
                        End If

                    End If

                    stato_automa_main = STATI_AUTOMA_MAIN.FINE


                ' An esito_automa still at OK would hide the failure, so it is replaced by the
                ' generic ERRORE. Otherwise the stored code, such as ERR_SERIALE set in START, is
                ' reported.
                Case STATI_AUTOMA_MAIN.FINE_ERROR '=================================================================================
                    If esito_automa = CODICI_RESULT_COLLAUDO.OK Then
                        SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ERRORE, False)
                    Else
                        SetResultError(esito_automa, False)
                    End If
                    stato_automa_main = STATI_AUTOMA_MAIN.FINE


                ' Common end of every run: back to IDLE for the next request, form enabled again,
                ' ccTalk message counters logged and serial port closed.
                Case STATI_AUTOMA_MAIN.FINE '=======================================================================================
                    stato_automa_main = STATI_AUTOMA_MAIN.IDLE

                    'Abilita i controlli della form
                    AbilitaControlliForm(True)

                    log.Msg("esito_automa=" & esito_automa.ToString & " #" & CStr(esito_automa), True)
                    log.Msg("counter_msg_tx=" & objLettore.objCCTalk.counter_msg_tx, True)
                    log.Msg("counter_msg_rx=" & objLettore.objCCTalk.counter_msg_rx, True)

                    ' FINE is reached on success and on every error path, including START failures
                    ' that happen before the port was opened.
                    objLettore.ChiudiSeriale()

                    log.Msg("#dbg0) flagIlDispositivoECambiato=" & flagIlDispositivoECambiato & "; countCreaComboBox=" & countCreaComboBox, True)
                    ' Together with flagIlDispositivoECambiato and countCreaComboBox, this count
                    ' decides below whether the combo is rebuilt. A rebuild happens if the device
                    ' changed, the combo was never built, or it is empty.
                    Dim comboItemsCount As Integer = 0
                    ' Reading the count has its own Try. A failure is only logged and leaves the
                    ' count at 0, which forces a rebuild.
                    Try
                        comboItemsCount = ComboBoxPacchetti.Items.Count
                        log.Msg("comboItemsCount=" & comboItemsCount, True)
                    Catch ex As Exception
                        log.Ex("ComboBoxPacchetti.Items.Count", ex)
                    End Try

                    'Se è cambiato qualcosa, la combobox va riaggiornata
                    If flagIlDispositivoECambiato = True Or countCreaComboBox <= 0 Or comboItemsCount = 0 Then
                        log.Msg("#dbg1) flagIlDispositivoECambiato=" & flagIlDispositivoECambiato, True)
                        ' Rebuilt around prmConfig.pacchetto_path_last, which START set to this
                        ' run's package for package-driven runs. A failure is only logged.
                        If CreaComboBoxConFileCompatibili(ModulePublic.prmConfig.pacchetto_path_last) = False Then
                            log.Err("LoadListaPacchetti: CreaComboBoxConFileCompatibili=false")
                        End If
                    Else
                        log.Msg("#dbg2) flagIlDispositivoECambiato=" & flagIlDispositivoECambiato, True)
                    End If

                    ' CInt of the saved board type is used as the condition: a nonzero type shows
                    ' the reader info, and zero shows nothing.
                    If CInt(infoIdentificazioneSave.tipo_scheda) Then
                        MettiAVideoInfoLettore()
                    End If


                ' An unknown state restarts from BOOT, which reloads the package list and returns
                ' to IDLE.
                Case Else   '=======================================================================================
                    log.Err("stato_automa_main=" & CInt(stato_automa_main))
                    stato_automa_main = STATI_AUTOMA_MAIN.BOOT


            End Select

        Catch ex As Exception
            ' Any exception during a state sets a generic error and routes to FINE_ERROR. The next
            ' ticks still reach FINE, which closes the serial port and enables the form again.
            log.Ex("AutomaMain", ex)
            SetResultError(ModulePublic.CODICI_RESULT_COLLAUDO.ERRORE, False)
            stato_automa_main = STATI_AUTOMA_MAIN.FINE_ERROR
        End Try

    End Sub

End Class
