' Runs a guided calibration of a reader device reached through CLettoreBanconote, can instead load
' calibration values from a text file, and also offers a standalone sensor diagnostic.
' StartCalibrazione stores its inputs in fields and opens the form modally. Timer1 then calls
' Automa again and again, and each call runs one step of the StatiCalibra state machine: it sends
' commands to the reader, reads its calibration phase, asks the operator to open, load, empty and
' close it, and shows progress in LabelMsg and in four check boxes that Timer2 colours. The steps
' share array fields for measured values, targets and limits, and fill them in a fixed order:
' config, optics, sensors with the sample card, sensors with the reader empty, then write and read
' back. The outcome stays in risultato, which StartCalibrazione returns once the form has closed.
Imports System.IO

Public Class FormLettoreCalibrazione

    ''' <summary>
    ''' Outcome returned by StartCalibrazione after the dialog closes. Steps store specific codes
    ''' here, such as ERR_SENSORI or ERR_IMPOSTAZIONI, and CALIBRA_FINE_ERRORE keeps such a code, so
    ''' the caller learns which step failed.
    ''' </summary>
    Private risultato As CODICI_RESULT_COLLAUDO
    ''' <summary>
    ''' Reader used by every communication helper. StartCalibrazione, LeggiDatiCalibrazioneLog or
    ''' DiagnosticaSensori must set it before any helper runs.
    ''' </summary>
    Private objLettore As CLettoreBanconote
    Private flag_running As Boolean
    ''' <summary>
    ''' Set before the dialog opens so that the first Automa tick forces the start state.
    ''' CALIBRA_INIT and CALIBRA_DA_FILE clear it again; while it stays set, each tick sends the
    ''' machine back to its first state.
    ''' </summary>
    Private flag_req_start As Boolean
    ''' <summary>
    ''' Raised by the ANNULLA button and consumed by the next Automa tick, which clears it and moves
    ''' to FINE_ABORT.
    ''' </summary>
    Private flag_req_stop As Boolean
    ''' <summary>
    ''' Picks the state the first tick forces: CALIBRA_DA_FILE when True, CALIBRA_INIT when False.
    ''' </summary>
    Private flag_calibrazione_da_file As Boolean
    ''' <summary>
    ''' Board type. SCHEDA_ARM1_DX skips the AF percentage write in CALIBRA_SALVA_CALIBRAZIONE, and
    ''' only SCHEDA_ARM2 gets its gain read back and an AF threshold written.
    ''' </summary>
    Private tipo_scheda As CLettoreBanconote.TIPI_DI_SCHEDE

    ''' <summary>
    ''' Parameters received from the caller. Load_Parametri_Config_Calibrazione turns its string
    ''' members into the numeric array fields below at the start of each guided run.
    ''' </summary>
    Private prmCalibrazione As tPrmCalibrazione

    ''' <summary>
    ''' The numbers in the trailing comments are the member values, and Automa quotes the same
    ''' numbers after each Case. They do not give the order of execution: for example, state 3
    ''' follows state 13 and state 19 comes before state 18.
    ''' </summary>
    Private Enum StatiCalibra As Integer
        CALIBRA_INIT                                        ' 0
        CALIBRA_TEST_CHIUSO                                 ' 1
        ATTESA_CONFERMA_LETTORE_CHIUSO_LIBERO               ' 2
        CHIEDI_CONFERMA_LETTORE_CHIUSO_CON_CARTA            ' 3
        ATTESA_CONFERMA_LETTORE_CHIUSO_CON_CARTA            ' 4
        ATTESA_CONFERMA_LETTORE_CHIUSO_LIBERO_FINALE        ' 5
        CALIBRA_TEST_SENSORI                                ' 6
        CALIBRA_PRE_OTTICHE                                 ' 7
        CALIBRA_OTTICHE                                     ' 8
        CALIBRA_VERIFICA_LETTORE_ATTESA_INSERIMENTO_CARTA   ' 9
        CALIBRA_IN_CALIBRAZIONE                             ' 10
        CALIBRA_CHECK_OPEN                                  ' 11
        CALIBRA_IN_CAMPIONE                                 ' 12
        CALIBRA_VERIFICA_LETTORE_HA_VISTO_CAMPIONE_IN       ' 13
        CALIBRA_PRE_SENSORI                                 ' 14
        CALIBRA_SENSORI                                     ' 15
        CALIBRA_RIMOZIONE_CAMPIONE                          ' 16
        CALIBRA_CHIUDI_LETTORE_A_VUOTO                      ' 17
        CALIBRA_CALIBRA_A_VUOTO                             ' 18
        CALIBRA_CALIBRA_IR_TRASM_A_VUOTO                    ' 19
        CALIBRA_SALVA_CALIBRAZIONE                          ' 20
        CALIBRA_SCRIVI_DATI                                 ' 21
        CALIBRA_FINE_CALIBRAZIONE_OK                        ' 22
        CALIBRA_FINE_ERRORE                                 ' 23
        CALIBRA_DA_FILE                                     ' 24
        FINE_ABORT                                          ' 25
        CHIUDI_FORM                                         ' 26
    End Enum

    ''' <summary>
    ''' Each list member here is handed to RicostruisciArrayDaStringa or RicostruisciArrayDaStringaW
    ''' together with an entry count of 20, 16 or 4. A False from either call makes CALIBRA_INIT end
    ''' with ERR_IMPOSTAZIONI.
    ''' </summary>
    Public Structure tPrmCalibrazione
        Dim sInfoVersioneFile As String
        Dim sInfoData As String
        Dim parametri_tensioni_a_vuoto As String
        Dim parametri_tensioni_non_vuoto As String
        Dim parametri_tensioni_min As String
        Dim parametri_tensioni_max As String
        Dim parametri_correnti_min As String
        Dim parametri_correnti_max As String
        Dim pre_test_sensori_correnti As String
        Dim pre_test_sensori_tensioni_min As String
        ''' <summary>
        ''' When False, TestaSensoriPreCalibra reports OK at once without sending anything to the
        ''' reader.
        ''' </summary>
        Dim pre_test_sensori_enable As Boolean
        ''' <summary>
        ''' Percentage of the full-current voltage that a sensor may still show at half current in
        ''' TestaSensoriPreCalibra. For example, 70 with a full reading of 120 gives a limit of 84.
        ''' </summary>
        Dim pre_test_sensori_tensioni_perc_max As Integer
        Dim ottiche_aperte As String
        Dim correnti_ottiche_start As String
        ''' <summary>
        ''' When True, the four IR_TRASM channels get the closed-loop current tuning of
        ''' CalibrazioneSensoriIRTrasmAVuoto. When False, their targets are copied from
        ''' parametri_calibra_a_vuoto in the save step.
        ''' </summary>
        Dim flag_calibra_ir_trasm_con_loop As Boolean
    End Structure


    ''' <summary>
    ''' Last state written to the log. Comparing it with stato_automa logs each transition exactly
    ''' once.
    ''' </summary>
    Private stato_automa_prec As StatiCalibra
    Private stato_automa As StatiCalibra
    ''' <summary>
    ''' Which of the four optics count in the open/closed tests, the optics calibration tally and
    ''' the range check. CALIBRA_INIT enables optics 0 to 2 and leaves optic 3 out, so three optics
    ''' decide the reader state.
    ''' </summary>
    Public enable_ottiche(3) As Boolean
    ''' <summary>
    ''' Retries left for the sensor pre-test. It is set to 3, so the pre-test may fail three times,
    ''' and the fourth failure ends the calibration.
    ''' </summary>
    Private retry_automa As Integer
    Private debug_on As Boolean
    ''' <summary>
    ''' Counts the passes of CalibrazioneSensoriIRTrasmAVuoto that missed the target. After more
    ''' than 10, the current correction is forced down to 2 per pass so the loop can settle.
    ''' </summary>
    Public retry_calibrazioneIrTrasmAvuoto As Integer
    ''' <summary>
    ''' Set when the first closed test saw anything other than a closed reader. Once the reader
    ''' reads closed, the operator must then confirm with OK that it is also empty, instead of the
    ''' run going on by itself.
    ''' </summary>
    Private flag_richiedi_conferma As Boolean
    ''' <summary>
    ''' Raised by ButtonOk_Click and polled by the three ATTESA_CONFERMA states. Each of them clears
    ''' it when acting on it, so one click confirms one prompt.
    ''' </summary>
    Public flag_bottone_ok As Boolean
    Private statoOtticheLettore_prec As Integer

    Private statoCalibrazioneLettore_prec As Integer
    ''' <summary>
    ''' Inactivity countdown in Timer1 ticks. CambiaStatoCalibrazione reloads it to
    ''' CONTATORE_USCITA_DA_CALIBRAZIONE, and outside debug mode Automa ends with
    ''' CALIBRA_FINE_ERRORE when it reaches zero. It starts at 0, which means no countdown is
    ''' running.
    ''' </summary>
    Private contatore_stati_calibra As Byte
    ''' <summary>
    ''' Number of consecutive DebouncingCambioStato calls that have seen the same value.
    ''' </summary>
    Private debouncing_cambio_stato As Byte


    ''' <summary>
    ''' Attempt number passed to TestaStatoOtticheLettore in CALIBRA_TEST_CHIUSO. It grows while the
    ''' reader is not seen closed, up to NUM_MAX_TENTATIVI_TEST_CHIUSO, and on even values it raises
    ''' the optics currents.
    ''' </summary>
    Private tentativi As Byte = 0
    Const NUM_MAX_TENTATIVI_TEST_CHIUSO As Integer = 20
    ''' <summary>
    ''' Calibration phase last reported by the reader. It is compared against the LETTORE_ constants
    ''' of CLettoreBanconote to decide when a step may move on.
    ''' </summary>
    Private stato_calibrazione_lettore As Byte
    Const DEBOUNCING_STATO As Byte = 2
    ''' <summary>
    ''' Value last seen by DebouncingCambioStato. CambiaStatoCalibrazione and a completed debounce
    ''' reset it to 255, so the next call always starts a new count.
    ''' </summary>
    Private precedente_risultato As CODICI_RESULT_COLLAUDO

    Private Property statoLettore_prec As Integer

    ''' <summary>
    ''' Optics currents. They are loaded from correnti_ottiche_start, raised during
    ''' CALIBRA_TEST_CHIUSO, replaced by the reader's values when the optics calibration ends, then
    ''' written back and checked in the save step. Entry 0 also sets the AF percentage and
    ''' threshold.
    ''' </summary>
    Private correnti_ottiche(3) As UShort
    Private tensioni_ottiche(3) As Byte
    ''' <summary>
    ''' Target voltages of the four optics, taken from entries 16 to 19 of
    ''' parametri_calibra_a_vuoto. They also serve as the centre of the ±25 window with which
    ''' TestaStatoOtticheLettore type 1 judges optics 1 to 3.
    ''' </summary>
    Private tensioni_calibrazione_ottiche(3) As Byte
    ''' <summary>
    ''' Per-optic threshold from the config: in TestaStatoOtticheLettore, a voltage below it counts
    ''' as 0 and one at or above it counts as 1.
    ''' </summary>
    Private ottiche_aperto(3) As Byte
    ''' <summary>
    ''' Target voltages of the 16 sensors. They are first filled from parametri_calibra_NON_a_vuoto
    ''' for the sample-card phase, then overwritten with the empty-reader averages, and finally
    ''' written to the reader and range-checked.
    ''' </summary>
    Private tensioni_calibrazione_sensori(15) As Byte
    ''' <summary>
    ''' Sensor currents written at the start of the pre-test, before they are halved.
    ''' </summary>
    Private pre_test_sensori_correnti_iniziali(15) As UShort
    ''' <summary>
    ''' Per-sensor lower limit for the half-current voltage in the pre-test. A zero entry also turns
    ''' off that sensor's upper check.
    ''' </summary>
    Private pre_test_sensori_tensioni_min(15) As UShort
    Private tensioni_sensori(15) As Byte
    ''' <summary>
    ''' Sensor currents, read from the reader after the sample-card and IR loop phases, then written
    ''' back and compared in the save step.
    ''' </summary>
    Private correnti_sensori(15) As UShort
    ''' <summary>
    ''' All the 20-entry arrays here use one layout: entries 0 to 15 are the sensors and entries 16
    ''' to 19 the optics. Optics lookups therefore use NumeroOttiche * 4 + i.
    ''' </summary>
    Public parametri_calibra_a_vuoto(19) As Byte
    Public parametri_calibra_NON_a_vuoto(19) As Byte
    Public parametri_tensioni_min(19) As UShort
    Public parametri_tensioni_max(19) As UShort
    Public parametri_correnti_min(19) As UShort
    Public parametri_correnti_max(19) As UShort
    ''' <summary>
    ''' Reset to 0 at start and read from the reader only for SCHEDA_ARM2. A value above 1 raises
    ''' the AF threshold base from 120 to 220.
    ''' </summary>
    Public guadagno_amplificatore As Byte
    ''' <summary>
    ''' Timer1 ticks allowed without a state change. 200 fits in the Byte counter it reloads.
    ''' </summary>
    Const CONTATORE_USCITA_DA_CALIBRAZIONE As Integer = 200

    ''' <summary>
    ''' Display mode requested by SetLed. GestisciLed reads it on its next refresh.
    ''' </summary>
    Private stato_led As LED_STATUS

    Private Enum LED_STATUS As Integer
        OFF = 0
        PULSE_ALL = 1
        ROTATE = 2
        ON_GREEN = 3
        ON_RED = 4
    End Enum

    ''' <summary>
    ''' Matched against prmConfig.livello_sens_af. BASSA adds the most to the AF threshold (+100)
    ''' and uses the highest factor (2.5) in Calcola_Perc_Calib_AF, and MEDIA sits between the two.
    ''' </summary>
    Public Enum LIVELLI_SENSI_AF As Integer
        ALTA_DEF = 0
        MEDIA = 1
        BASSA = 2
    End Enum

    ''' <summary>
    ''' Sixteen sensor steps, in the index order used by DiagnosticaSensori and by the tables in
    ''' QualeDlPasso and QualePdPasso. IsPassoTrasmissivo and IsPassoSensoreTop classify a step by
    ''' searching its member name for TRASM and TOP, so renaming or reordering members changes the
    ''' diagnostic.
    ''' </summary>
    Public Enum PASSI
        IR_TRASM_TOP_12 = 0
        IR_TRASM_BOT_12 = 1
        IR_RIFL_TOP_12_a = 2
        IR_RIFL_BOT_12_a = 3
        IR_RIFL_TOP_12_b = 4
        IR_RIFL_BOT_12_b = 5
        IR_RED_TOP_12_a = 6
        IR_RED_BOT_12_a = 7
        IR_RED_TOP_12_b = 8
        IR_RED_BOT_12_b = 9
        IR_TRASM_TOP_3 = 10
        IR_TRASM_BOT_3 = 11
        IR_RIFL_BOT_3 = 12
        IR_RIFL_TOP_3 = 13
        IR_GREEN_TOP_3 = 14
        IR_GREEN_BOT_3 = 15
    End Enum

    ''' <summary>
    ''' NumeroOttiche is the optics count, 4. It bounds the optics loops, and times 4 it gives
    ''' offset 16, where optics values follow the 16 sensor values in both the voltage packet and
    ''' the parameter arrays.
    ''' </summary>
    Public Enum TIPO_OTTICHE
        ANTIFRODE = 0
        CREDIT = 1
        FRONT_L = 2
        FRONT_R = 3
        NumeroOttiche
    End Enum

#Region "VERIFICA AUTOMA"

    ''' <summary>
    ''' Reader condition that TestaStatoOtticheLettore derives from the optics voltages.
    ''' </summary>
    Private Enum StateBilly As Integer
        LETTORE_APERTO
        LETTORE_CHIUSO
        LETTORE_CAMPIONE_IN
        LETTORE_NON_VUOTO
    End Enum

    ''' <summary>
    ''' Used only to print the reader's own state by name in LeggiStatoAutomaLettore.
    ''' </summary>
    Public Enum StatiLettoreAutomaInterno As Integer
        SM_BC_POWERUP
        SM_BC_INIT
        SM_BC_CHECK_FRONT_FREE
        SM_BC_SEND_STATUS_TO_STACKER
        SM_BC_WAIT_BANK_IN
        SM_BC_START_MOTOR_MEASURE
        SM_BC_ANTIFRODE
        SM_BC_PRE_MEASURE
        SM_BC_MEASURE
        SM_BC_RECOGNITION
        SM_BC_WAIT_CHANGE_MEASURE
        SM_BC_ATTESA_ROUTE_BILL
        SM_BC_ACCREDITA_BANCONOTA
        SM_BC_MOTOR_STOP
        SM_BC_RESTITUZIONE_BANCONOTA
        SM_BC_REMOVE_BANK_IN
        SM_BC_GOTO_CALIBRAZIONE
        SM_BC_IN_CALIBRAZIONE
        SM_BC_IN_REGOLAZIONE
        SM_BC_LETTORE_APERTO
        SM_BC_DISABILITAZIONE_PER_FRODE
        SM_BC_ERRORE

    End Enum
#End Region

#Region "COSTANTI STATUS BAR"

    ''' <summary>
    ''' Shows OK in green. ButtonOk_Click disables it again, so each prompt has to call this once
    ''' more.
    ''' </summary>
    Public Sub Abilita_Bottone_OK()
        ButtonOk.Enabled = True
        ButtonOk.Visible = True
        ButtonOk.BackColor = Color.Green
    End Sub

    ''' <summary>
    ''' With flag_evidenzia False the button stays enabled but goes back to its normal colour. The
    ''' states use this after a confirmation, so ANNULLA stays available during the automatic steps.
    ''' </summary>
    Public Sub Abilita_Bottone_ANNULLA(Optional ByVal flag_evidenzia As Boolean = True)
        ButtonAnnulla.Enabled = True
        ButtonAnnulla.Visible = True
        If flag_evidenzia = True Then
            ButtonAnnulla.BackColor = Color.Yellow
        Else
            ButtonAnnulla.UseVisualStyleBackColor = True
        End If
    End Sub

    ' STATUS BAR
    Public Sub Status_Bar(ByRef NewColor As Color, ByRef Testo As String)
        ' Appends the text as a new line after what is already shown. Only the first 1000
        ' characters are kept, so text beyond that limit is dropped, not the oldest lines. The
        ' whole label takes NewColor.
        Dim old_testo As String

        old_testo = LabelMsg.Text
        If (old_testo = "") Then
            LabelMsg.Text = Testo
        Else
            LabelMsg.Text = old_testo + vbCrLf + Testo
        End If
        If (Len(LabelMsg.Text) > 1000) Then LabelMsg.Text = Mid(LabelMsg.Text, 1, 1000)
        LabelMsg.BackColor = NewColor
    End Sub

    Public Sub ResetStatus_Bar()
        LabelMsg.Text = ""
    End Sub
#End Region

#Region "INIT"

    ''' <summary>
    ''' Same as StartCalibrazione with the file flag set, so the first tick goes to CALIBRA_DA_FILE.
    ''' </summary>
    Public Function StartCalibrazioneDaFile(ByRef objMyLettore As CLettoreBanconote, ByRef result As Integer, ByVal prmDiCalibrazione As tPrmCalibrazione, ByVal flag_debug_mode As Boolean, ByVal tipo As CLettoreBanconote.TIPI_DI_SCHEDE) As Boolean
        Try
            Return StartCalibrazione(objMyLettore, result, prmDiCalibrazione, True, flag_debug_mode, tipo)
        Catch ex As Exception
            log.Ex("StartTest", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Copies the inputs into fields and then blocks in ShowDialog while Timer1 drives Automa.
    ''' result is preset to ERRORE and copied into risultato, then read back once the form closes.
    ''' The method returns True only when the machine passed through CALIBRA_FINE_CALIBRAZIONE_OK
    ''' and the form was not closed early.
    ''' </summary>
    Public Function StartCalibrazione(ByRef objMyLettore As CLettoreBanconote, ByRef result As Integer, ByVal prmDiCalibrazione As tPrmCalibrazione, ByVal flag_calibra_da_file As Boolean, ByVal flag_debug_mode As Boolean, ByVal tipo As CLettoreBanconote.TIPI_DI_SCHEDE) As Boolean
        Try
            result = CODICI_RESULT_COLLAUDO.ERRORE
            objLettore = objMyLettore
            risultato = result
            flag_req_start = True
            flag_req_stop = False
            flag_calibrazione_da_file = flag_calibra_da_file
            debug_on = flag_debug_mode
            tipo_scheda = tipo
            prmCalibrazione = prmDiCalibrazione
            ' Modal: control comes back only after Automa reaches CHIUDI_FORM or the operator
            ' closes the window.
            ShowDialog()
            result = risultato
            If result = CODICI_RESULT_COLLAUDO.OK Then Return True
        Catch ex As Exception
            log.Ex("StartTest", ex)
        End Try
        Return False
    End Function

#End Region

#Region "AUTOMA"

    ''' <summary>
    ''' Runs one step of the calibration per Timer1 tick. Before the Select, a start request forces
    ''' the first state, a stop request forces FINE_ABORT, and outside debug mode the countdown may
    ''' override either with CALIBRA_FINE_ERRORE. Each Case does a bounded piece of work and chooses
    ''' the next state, so the UI stays responsive between steps. Any exception becomes
    ''' CALIBRA_FINE_ERRORE with ERRORE on the next tick.
    ''' </summary>
    Private Sub Automa()
        Dim flag_msg_sm As Boolean
        Dim stato_ottiche, stato_ottiche_step1 As StateBilly


        Try
            ' A start request wins over a stop request on the same tick, because the stop branch
            ' is checked only when no start is pending.
            If flag_req_start Then
                If flag_calibrazione_da_file = False Then
                    stato_automa = StatiCalibra.CALIBRA_INIT
                Else
                    stato_automa = StatiCalibra.CALIBRA_DA_FILE
                End If
            Else
                If flag_req_stop Then
                    log.Msg("ATTENZIONE! flag_req_stop=true", True)
                    flag_req_stop = False
                    stato_automa = StatiCalibra.FINE_ABORT
                End If
            End If
            ' The states that wait for OK reload the counter on every tick, so only automatic
            ' steps and physical handling can time out. This check runs after the stop request, so
            ' on the tick where the counter reaches zero the error state replaces FINE_ABORT.
            If Not debug_on Then
                ' Se non c'è interazione con l'utente, allo scadere del contatore termino la calibrazione
                If contatore_stati_calibra > 0 Then
                    contatore_stati_calibra -= 1
                    If contatore_stati_calibra = 0 Then
                        stato_automa = StatiCalibra.CALIBRA_FINE_ERRORE
                    End If
                End If
            End If
            ' Gestione delle variabili ausiliarie per il comportamento di macchina a stati
            flag_msg_sm = False
            ' Both the log line and flag_msg_sm depend on this comparison, so they fire once per
            ' transition and not on every tick spent in a state.
            If stato_automa_prec <> stato_automa Then   ' MSG ad ogni variazione di stato
                log.Msg("Automa Calibrazione: stato=" + stato_automa.ToString, True)
                flag_msg_sm = True
                stato_automa_prec = stato_automa
            End If
            ' ==================== AUTOMA TEST STATI
            Select Case stato_automa
                ' Resets the run's fields and loads the config arrays, which also reloads
                ' correnti_ottiche from correnti_ottiche_start. It then puts the reader into
                ' calibration mode. tentativi starts at 1, so the first closed test leaves the
                ' currents unchanged.
                Case StatiCalibra.CALIBRA_INIT                  ' 00
                    flag_req_start = False
                    flag_running = True
                    enable_ottiche(0) = True
                    enable_ottiche(1) = True
                    enable_ottiche(2) = True
                    enable_ottiche(3) = False

                    flag_richiedi_conferma = False
                    ' -1 matches no StateBilly value or reader phase, so the first reading after
                    ' start is always logged as a change.
                    statoOtticheLettore_prec = -1
                    statoCalibrazioneLettore_prec = -1
                    guadagno_amplificatore = 0

                    ScriviNuovoMessaggioStatusBar(Color.White, FRASI.ATTENDERE_PREGO)
                    SetLed(LED_STATUS.ROTATE)

                    ' Without the config arrays, every later step would work with unset targets
                    ' and limits. The failure is therefore reported as ERR_IMPOSTAZIONI, which
                    ' CALIBRA_FINE_ERRORE keeps.
                    If Not Load_Parametri_Config_Calibrazione() Then
                        risultato = CODICI_RESULT_COLLAUDO.ERR_IMPOSTAZIONI
                        log.Err("Load_Parametri_Config_Calibrazione=false")
                        CambiaStatoCalibrazione(StatiCalibra.CALIBRA_FINE_ERRORE)
                        Return
                    End If

                    If CalibrazioneInit() Then
                        CambiaStatoCalibrazione(StatiCalibra.CALIBRA_TEST_CHIUSO)
                        tentativi = 1
                    Else
                        CambiaStatoCalibrazione(StatiCalibra.CALIBRA_FINE_ERRORE)
                    End If

                ' Type 0 compares every enabled optic with its ottiche_aperto threshold, because
                ' the calibrated optics targets do not exist yet. The reader must read closed
                ' before the sensor pre-test can run.
                Case StatiCalibra.CALIBRA_TEST_CHIUSO           ' 01 Test Chiuso
                    If TestaStatoOtticheLettore(stato_ottiche, 0, tentativi) Then
                        log.Msg("stato_ottiche=" + stato_ottiche.ToString + "; tentativi=" & tentativi, True)
                        If stato_ottiche <> StateBilly.LETTORE_CHIUSO Then
                            ' The new value is used on the next tick. On even values
                            ' TestaStatoOtticheLettore adds 30 * tentativi / 2 to each enabled
                            ' optic: 30 at 2, a further 60 at 4, and so on, up to its 4000 cap.
                            If tentativi < NUM_MAX_TENTATIVI_TEST_CHIUSO Then    '--> in modo da aumentare leggermente la corrente delle ottiche
                                tentativi += 1
                            End If
                        End If
                        ' The same reading must come back on four consecutive ticks before the
                        ' screen or the state changes. A brief reading while the operator moves
                        ' the lid therefore has no effect.
                        If DebouncingCambioStato(stato_ottiche) Then
                            Select Case stato_ottiche
                                Case StateBilly.LETTORE_CHIUSO
                                    immagini.Image = My.Resources.Lettore_chiuso
                                    ' After the operator had to intervene, the run stops for an
                                    ' explicit OK. If the reader was closed from the start, it
                                    ' goes straight to the pre-test.
                                    If flag_richiedi_conferma Then
                                        SetLed(LED_STATUS.PULSE_ALL)
                                        Abilita_Bottone_OK()
                                        Abilita_Bottone_ANNULLA(True)
                                        ScriviNuovoMessaggioStatusBar(Color.Yellow, Traduci(FRASI.RICHIESTA_CONFERMA_LETTORE_CHIUSO_E_LIBERO, OPZIONI_TRADUCI_FRASE.AS_IT_IS) + vbCrLf + Traduci(FRASI.OK_PER_CONTINUARE, OPZIONI_TRADUCI_FRASE.AS_IT_IS))
                                        CambiaStatoCalibrazione(StatiCalibra.ATTESA_CONFERMA_LETTORE_CHIUSO_LIBERO)
                                    Else
                                        ScriviNuovoMessaggioStatusBar(Color.White, Traduci(FRASI.TEST_IN_CORSO, OPZIONI_TRADUCI_FRASE.AS_IT_IS) + vbCrLf + Traduci(FRASI.ATTENDERE_PREGO, OPZIONI_TRADUCI_FRASE.AS_IT_IS))
                                        CambiaStatoCalibrazione(StatiCalibra.CALIBRA_TEST_SENSORI)
                                        retry_automa = 3
                                    End If
                                ' The states that are not closed only prompt and keep this state.
                                ' The countdown started on entry keeps running, so the reader must
                                ' be closed within the tick limit, or the run ends in error
                                ' outside debug mode.
                                Case StateBilly.LETTORE_NON_VUOTO
                                    immagini.Image = My.Resources.Estrai_campione_chiudi
                                    ScriviNuovoMessaggioStatusBar(Color.Yellow, FRASI.LIBERA_E_CHIUDI_LETTORE)
                                    SetLed(LED_STATUS.PULSE_ALL)
                                    flag_richiedi_conferma = True
                                Case StateBilly.LETTORE_CAMPIONE_IN
                                    immagini.Image = My.Resources.Estrai_campione_chiudi
                                    ScriviNuovoMessaggioStatusBar(Color.Yellow, FRASI.LIBERA_E_CHIUDI_LETTORE)
                                    SetLed(LED_STATUS.PULSE_ALL)
                                    flag_richiedi_conferma = True
                                Case StateBilly.LETTORE_APERTO
                                    immagini.Image = My.Resources.Chiudi_lettore_vuoto
                                    ScriviNuovoMessaggioStatusBar(Color.Yellow, FRASI.LIBERA_E_CHIUDI_LETTORE)
                                    SetLed(LED_STATUS.PULSE_ALL)
                                    flag_richiedi_conferma = True
                            End Select
                        End If
                    Else
                        log.Err("TestaStatoOtticheLettore=false")
                    End If

                ' Reloading the countdown on every tick means this wait for the operator never
                ' times out. Only ANNULLA or OK leaves it.
                Case StatiCalibra.ATTESA_CONFERMA_LETTORE_CHIUSO_LIBERO     ' 02
                    contatore_stati_calibra = CONTATORE_USCITA_DA_CALIBRAZIONE
                    If flag_bottone_ok Then
                        flag_bottone_ok = False
                        ScriviNuovoMessaggioStatusBar(Color.White, Traduci(FRASI.TEST_IN_CORSO, OPZIONI_TRADUCI_FRASE.AS_IT_IS) + vbCrLf + Traduci(FRASI.ATTENDERE_PREGO, OPZIONI_TRADUCI_FRASE.AS_IT_IS))
                        CambiaStatoCalibrazione(StatiCalibra.CALIBRA_TEST_SENSORI)
                        retry_automa = 3
                        Abilita_Bottone_ANNULLA(False)
                        SetLed(LED_STATUS.ROTATE)
                    End If

                ' A False pre-test result is retried on later ticks until retry_automa is used up.
                ' Only then is the code that TestaSensoriPreCalibra left in risultato reported.
                Case StatiCalibra.CALIBRA_TEST_SENSORI                      ' 06
                    immagini.Image = My.Resources.Lettore_chiuso
                    If TestaSensoriPreCalibra(risultato) Then
                        ScriviNuovoMessaggioStatusBar(Color.White, Traduci(FRASI.CALIBRAZIONE_SENSORI_IN_CORSO, OPZIONI_TRADUCI_FRASE.AS_IT_IS) + vbCrLf + Traduci(FRASI.ATTENDERE_PREGO, OPZIONI_TRADUCI_FRASE.AS_IT_IS))
                        CambiaStatoCalibrazione(StatiCalibra.CALIBRA_PRE_OTTICHE)
                    Else
                        If retry_automa <= 0 Then
                            log.Err("TestaSensoriPreCalibra: risultato=" & risultato)
                            CambiaStatoCalibrazione(StatiCalibra.CALIBRA_FINE_ERRORE)
                        Else
                            retry_automa -= 1
                        End If
                    End If

                ' A False leaves the state unchanged, so the entry sequence is sent again on the
                ' next tick until it succeeds or the countdown runs out.
                Case StatiCalibra.CALIBRA_PRE_OTTICHE                       ' 07 Pre-calibrazione ottiche
                    If IngressoCalibraOttiche(risultato) Then
                        ScriviNuovoMessaggioStatusBar(Color.White, Traduci(FRASI.CALIBRAZIONE_OTTICHE_IN_CORSO, OPZIONI_TRADUCI_FRASE.AS_IT_IS) + vbCrLf + Traduci(FRASI.ATTENDERE_PREGO, OPZIONI_TRADUCI_FRASE.AS_IT_IS))
                        CambiaStatoCalibrazione(StatiCalibra.CALIBRA_OTTICHE)
                    End If

                ' CalibrazioneOttiche must report OK on four ticks in a row, so a single pass
                ' where the voltages happen to fall in the window is not enough.
                Case StatiCalibra.CALIBRA_OTTICHE                           ' 08 Calibrazione Ottiche
                    If CalibrazioneOttiche(risultato) Then
                        If DebouncingCambioStato(risultato) Then
                            CambiaStatoCalibrazione(StatiCalibra.CALIBRA_VERIFICA_LETTORE_ATTESA_INSERIMENTO_CARTA)
                        End If
                    End If

                ' Waits for the reader itself to reach the phase where it expects the card.
                ' Reading the optics voltages here only refreshes tensioni_ottiche and the log.
                Case StatiCalibra.CALIBRA_VERIFICA_LETTORE_ATTESA_INSERIMENTO_CARTA         ' 09
                    If LeggiStatoCalibrazione(stato_calibrazione_lettore) Then
                        LeggiTensioniOttiche(tensioni_ottiche, 4)
                        If stato_calibrazione_lettore = CLettoreBanconote.LETTORE_ATTESA_INSERIMENTO_CARTA Then
                            log.Msg("Ok! Il lettore è in stato=LETTORE_ATTESA_INSERIMENTO_CARTA", True)
                            CambiaStatoCalibrazione(StatiCalibra.CALIBRA_CHECK_OPEN)
                        End If
                    End If

                ' Type 1 judges optic 0 by its threshold and optics 1 to 3 by how close they are
                ' to their new calibrated targets. A clear path reads 0, so only an open reader
                ' reads 1 on every optic.
                Case StatiCalibra.CALIBRA_CHECK_OPEN                       ' 11 attesa che l'operatore apra il lettore senza carta
                    If TestaStatoOtticheLettore(stato_ottiche_step1, 1) Then
                        If DebouncingCambioStato(stato_ottiche_step1) Then
                            Select Case stato_ottiche_step1
                                Case StateBilly.LETTORE_CHIUSO
                                    immagini.Image = My.Resources.Apri_lettore_vuoto
                                    ScriviNuovoMessaggioStatusBar(Color.Yellow, FRASI.APRI_E_INSERISCI_CARTA)
                                    SetLed(LED_STATUS.PULSE_ALL)
                                Case StateBilly.LETTORE_NON_VUOTO
                                    immagini.Image = My.Resources.Apri_lettore_vuoto
                                    ScriviNuovoMessaggioStatusBar(Color.Yellow, FRASI.APRI_E_INSERISCI_CARTA)
                                    SetLed(LED_STATUS.PULSE_ALL)
                                Case StateBilly.LETTORE_CAMPIONE_IN
                                    immagini.Image = My.Resources.Lettore_con_campione
                                    ScriviNuovoMessaggioStatusBar(Color.Yellow, FRASI.INSERISCI_CARTA_E_CHIUDI)
                                    ' A sample card already detected skips CALIBRA_IN_CAMPIONE and
                                    ' goes straight to the reader-side confirmation.
                                    CambiaStatoCalibrazione(StatiCalibra.CALIBRA_VERIFICA_LETTORE_HA_VISTO_CAMPIONE_IN)
                                    SetLed(LED_STATUS.PULSE_ALL)
                                Case StateBilly.LETTORE_APERTO
                                    immagini.Image = My.Resources.Inserisci_campione_chiudi
                                    ScriviNuovoMessaggioStatusBar(Color.Yellow, FRASI.INSERISCI_CARTA_E_CHIUDI)
                                    CambiaStatoCalibrazione(StatiCalibra.CALIBRA_IN_CAMPIONE)
                                    SetLed(LED_STATUS.PULSE_ALL)
                            End Select
                        End If
                    Else
                        log.Err("TestaStatoOtticheLettore(stato_ottiche, 1)=false")
                    End If


                ' Only LETTORE_CAMPIONE_IN moves on. Every other debounced reading just repeats
                ' the instruction to insert the card and close.
                Case StatiCalibra.CALIBRA_IN_CAMPIONE                       ' 12   attesa che l'operatore incastri la carta campione e chiuda il lettore
                    If TestaStatoOtticheLettore(stato_ottiche, 1) Then
                        If DebouncingCambioStato(stato_ottiche) Then
                            Select Case stato_ottiche
                                Case StateBilly.LETTORE_CHIUSO
                                    immagini.Image = My.Resources.Inserisci_campione_chiudi
                                    ScriviNuovoMessaggioStatusBar(Color.Yellow, FRASI.INSERISCI_CARTA_E_CHIUDI)
                                    SetLed(LED_STATUS.PULSE_ALL)
                                Case StateBilly.LETTORE_NON_VUOTO
                                    immagini.Image = My.Resources.Inserisci_campione_chiudi
                                    ScriviNuovoMessaggioStatusBar(Color.Yellow, FRASI.INSERISCI_CARTA_E_CHIUDI)
                                    SetLed(LED_STATUS.PULSE_ALL)
                                Case StateBilly.LETTORE_APERTO
                                    immagini.Image = My.Resources.Inserisci_campione_chiudi
                                    ScriviNuovoMessaggioStatusBar(Color.Yellow, FRASI.INSERISCI_CARTA_E_CHIUDI)
                                    SetLed(LED_STATUS.PULSE_ALL)
                                Case StateBilly.LETTORE_CAMPIONE_IN
                                    immagini.Image = My.Resources.Lettore_con_campione
                                    ScriviNuovoMessaggioStatusBar(Color.Yellow, FRASI.TEST_IN_CORSO)
                                    CambiaStatoCalibrazione(StatiCalibra.CALIBRA_VERIFICA_LETTORE_HA_VISTO_CAMPIONE_IN)
                                    SetLed(LED_STATUS.ROTATE)
                            End Select
                        End If
                    Else
                        log.Err("TestaStatoOtticheLettore(stato_ottiche, 1)=false")
                    End If

                ' The host's optics test is not enough: the run goes on only when the reader
                ' reports LETTORE_ATTESA_START_SENSORI itself. The voltage reads only refresh the
                ' arrays and the log.
                Case StatiCalibra.CALIBRA_VERIFICA_LETTORE_HA_VISTO_CAMPIONE_IN         ' 13
                    If LeggiStatoCalibrazione(stato_calibrazione_lettore) Then
                        LeggiTensioniOttiche(tensioni_ottiche, 4)
                        LeggiTensioniSensori(tensioni_sensori, 4)
                        If stato_calibrazione_lettore = CLettoreBanconote.LETTORE_ATTESA_START_SENSORI Then
                            SetLed(LED_STATUS.ROTATE)
                            log.Msg("Ok! Il lettore è in stato=LETTORE_ATTESA_START_SENSORI", True)
                            CambiaStatoCalibrazione(StatiCalibra.CHIEDI_CONFERMA_LETTORE_CHIUSO_CON_CARTA)
                        End If
                    End If

                ' Runs for a single tick per entry: it prompts and moves straight to the state
                ' that waits for OK, so the buttons are not enabled again on every tick.
                Case StatiCalibra.CHIEDI_CONFERMA_LETTORE_CHIUSO_CON_CARTA      ' 03
                    SetLed(LED_STATUS.PULSE_ALL)
                    Abilita_Bottone_OK()
                    Abilita_Bottone_ANNULLA(True)
                    ScriviNuovoMessaggioStatusBar(Color.Yellow, Traduci(FRASI.RICHIESTA_CONFERMA_LETTORE_CHIUSO_CON_CARTA_INSERITA, OPZIONI_TRADUCI_FRASE.AS_IT_IS) + vbCrLf + Traduci(FRASI.OK_PER_CONTINUARE, OPZIONI_TRADUCI_FRASE.AS_IT_IS))
                    CambiaStatoCalibrazione(StatiCalibra.ATTESA_CONFERMA_LETTORE_CHIUSO_CON_CARTA)

                ' As in state 2, the countdown is reloaded on every tick, so the wait for OK
                ' cannot time out.
                Case StatiCalibra.ATTESA_CONFERMA_LETTORE_CHIUSO_CON_CARTA      ' 04
                    contatore_stati_calibra = CONTATORE_USCITA_DA_CALIBRAZIONE
                    If flag_bottone_ok Then
                        flag_bottone_ok = False
                        ScriviNuovoMessaggioStatusBar(Color.White, FRASI.CALIBRAZIONE_SENSORI_IN_CORSO)
                        CambiaStatoCalibrazione(StatiCalibra.CALIBRA_PRE_SENSORI)
                        SetLed(LED_STATUS.ROTATE)
                        Abilita_Bottone_ANNULLA(False)
                    End If

                ' As with the optics, a failed entry leaves the state unchanged and the sequence
                ' is sent again on the next tick.
                Case StatiCalibra.CALIBRA_PRE_SENSORI       ' 14
                    If IngressoCalibraSensori(risultato) Then
                        CambiaStatoCalibrazione(StatiCalibra.CALIBRA_SENSORI)
                    End If

                ' CalibrazioneSensori turns True only when the reader has left its automatic
                ' phase. The debounce then needs four such ticks before the operator is asked to
                ' remove the card.
                Case StatiCalibra.CALIBRA_SENSORI          ' 15
                    If CalibrazioneSensori(risultato) Then
                        If DebouncingCambioStato(risultato) Then
                            CambiaStatoCalibrazione(StatiCalibra.CALIBRA_RIMOZIONE_CAMPIONE)
                        End If
                    End If

                ' A debounced closed or open reading means the card is out, and both go to
                ' CALIBRA_CHIUDI_LETTORE_A_VUOTO, which in turn waits for a debounced closed
                ' reading. Readings that still show the card only repeat the prompt.
                Case StatiCalibra.CALIBRA_RIMOZIONE_CAMPIONE                 ' 16 attesa che l'operatore rimuova la carta campione SEGUITO CHIUSURA
                    If TestaStatoOtticheLettore(stato_ottiche, 1) Then
                        If DebouncingCambioStato(stato_ottiche) Then
                            SetLed(LED_STATUS.PULSE_ALL)
                            Select Case stato_ottiche
                                Case StateBilly.LETTORE_CHIUSO
                                    immagini.Image = My.Resources.Estrai_campione_chiudi
                                    ScriviNuovoMessaggioStatusBar(Color.Yellow, FRASI.ESTRAI_CARTA_CAMPIONE_E_CHIUDI)
                                    CambiaStatoCalibrazione(StatiCalibra.CALIBRA_CHIUDI_LETTORE_A_VUOTO)
                                Case StateBilly.LETTORE_NON_VUOTO
                                    immagini.Image = My.Resources.Estrai_campione_chiudi
                                    ScriviNuovoMessaggioStatusBar(Color.Yellow, FRASI.ESTRAI_CARTA_CAMPIONE_E_CHIUDI)
                                Case StateBilly.LETTORE_APERTO
                                    immagini.Image = My.Resources.Chiudi_lettore_vuoto
                                    ScriviNuovoMessaggioStatusBar(Color.Yellow, FRASI.RICHIUDI_IL_LETTORE_VUOTO)
                                    CambiaStatoCalibrazione(StatiCalibra.CALIBRA_CHIUDI_LETTORE_A_VUOTO)
                                Case StateBilly.LETTORE_CAMPIONE_IN
                                    immagini.Image = My.Resources.Estrai_campione_chiudi
                                    ScriviNuovoMessaggioStatusBar(Color.Yellow, FRASI.ESTRAI_CARTA_CAMPIONE_E_CHIUDI)
                            End Select
                        End If
                    End If


                ' Even with the reader closed, the prompt for OK appears only once the reader
                ' reports LETTORE_CALIBRAZIONE_A_VUOTO. Until then the state stays, and the next
                ' debounced closed reading checks again.
                Case StatiCalibra.CALIBRA_CHIUDI_LETTORE_A_VUOTO            ' 17   : Aspetto che venga chiuso il lettore
                    If TestaStatoOtticheLettore(stato_ottiche, 1) Then
                        log.Msg("stato_ottiche=" + stato_ottiche.ToString, True)
                        If DebouncingCambioStato(stato_ottiche) Then
                            log.Msg("DebouncingCambioStato(" + stato_ottiche.ToString + ")=true", True)
                            Select Case stato_ottiche
                                Case StateBilly.LETTORE_CHIUSO
                                    immagini.Image = My.Resources.Lettore_chiuso
                                    ScriviNuovoMessaggioStatusBar(Color.White, FRASI.CALIBRAZIONE_A_VUOTO_IN_CORSO)
                                    SetLed(LED_STATUS.ROTATE)
                                    If LeggiStatoCalibrazione(stato_calibrazione_lettore) Then
                                        If stato_calibrazione_lettore = CLettoreBanconote.LETTORE_CALIBRAZIONE_A_VUOTO Then
                                            Abilita_Bottone_OK()
                                            Abilita_Bottone_ANNULLA(True)
                                            ScriviNuovoMessaggioStatusBar(Color.Yellow, Traduci(FRASI.RICHIESTA_CONFERMA_LETTORE_CHIUSO_E_LIBERO, OPZIONI_TRADUCI_FRASE.AS_IT_IS) + vbCrLf + Traduci(FRASI.OK_PER_CONTINUARE, OPZIONI_TRADUCI_FRASE.AS_IT_IS))
                                            CambiaStatoCalibrazione(StatiCalibra.ATTESA_CONFERMA_LETTORE_CHIUSO_LIBERO_FINALE)
                                            SetLed(LED_STATUS.PULSE_ALL)
                                        End If
                                    End If
                                Case StateBilly.LETTORE_NON_VUOTO
                                    immagini.Image = My.Resources.Chiudi_lettore_vuoto
                                    ScriviNuovoMessaggioStatusBar(Color.Yellow, FRASI.ESTRAI_CARTA_CAMPIONE_E_CHIUDI)
                                Case StateBilly.LETTORE_APERTO
                                    immagini.Image = My.Resources.Chiudi_lettore_vuoto
                                    ScriviNuovoMessaggioStatusBar(Color.Yellow, FRASI.LIBERA_E_CHIUDI_LETTORE)
                                Case StateBilly.LETTORE_CAMPIONE_IN
                                    immagini.Image = My.Resources.Chiudi_lettore_vuoto
                                    ScriviNuovoMessaggioStatusBar(Color.Yellow, FRASI.LIBERA_E_CHIUDI_LETTORE)
                            End Select
                        End If
                    Else
                        log.Err("TestaStatoOtticheLettore=false")
                    End If

                ' Resets retry_calibrazioneIrTrasmAvuoto before the IR loop, so its step size
                ' starts from the large correction again on every run.
                Case StatiCalibra.ATTESA_CONFERMA_LETTORE_CHIUSO_LIBERO_FINALE      ' 05
                    contatore_stati_calibra = CONTATORE_USCITA_DA_CALIBRAZIONE
                    If flag_bottone_ok Then
                        flag_bottone_ok = False
                        SetLed(LED_STATUS.ROTATE)
                        ScriviNuovoMessaggioStatusBar(Color.White, FRASI.CALIBRAZIONE_SENSORI_IN_CORSO)
                        CambiaStatoCalibrazione(StatiCalibra.CALIBRA_CALIBRA_IR_TRASM_A_VUOTO)
                        retry_calibrazioneIrTrasmAvuoto = 0
                        Abilita_Bottone_ANNULLA(False)
                    End If

                ' With the loop enabled, CalibrazioneSensoriIRTrasmAVuoto must report success on
                ' four ticks in a row. Without it, the state passes straight on and the save step
                ' supplies those four targets.
                Case StatiCalibra.CALIBRA_CALIBRA_IR_TRASM_A_VUOTO      ' 19
                    If prmCalibrazione.flag_calibra_ir_trasm_con_loop Then
                        If CalibrazioneSensoriIRTrasmAVuoto(risultato) Then
                            If DebouncingCambioStato(risultato) Then
                                CambiaStatoCalibrazione(StatiCalibra.CALIBRA_CALIBRA_A_VUOTO)
                            End If
                        End If
                    Else
                        CambiaStatoCalibrazione(StatiCalibra.CALIBRA_CALIBRA_A_VUOTO)
                    End If

                ' The reader must still be in LETTORE_CALIBRAZIONE_A_VUOTO. Otherwise the state
                ' waits and retries until the countdown runs out.
                Case StatiCalibra.CALIBRA_CALIBRA_A_VUOTO               ' 18
                    If CalibraSensoriAVuoto(risultato) Then
                        ScriviNuovoMessaggioStatusBar(Color.White, FRASI.SCRITTURA_DATI_IN_CORSO)
                        CambiaStatoCalibrazione(StatiCalibra.CALIBRA_SALVA_CALIBRAZIONE)
                    End If

                ' Finishes board-specific settings, then writes, advances, reads back and
                ' range-checks the calibration. comandi_ok decides between
                ' CALIBRA_FINE_CALIBRAZIONE_OK and CALIBRA_FINE_ERRORE.
                Case StatiCalibra.CALIBRA_SALVA_CALIBRAZIONE        ' 20
                    Dim comandi_ok As Boolean = True
                    If prmCalibrazione.flag_calibra_ir_trasm_con_loop = False Then
                        ' se NON li ho calibrati con il loop, ricopio dai parametri di calibrazione a vuoto i valori per: top 3, bottom 3
                        For i As Integer = 0 To 15
                            ' Indices 0, 1, 10 and 11 are the positions of the four IR_TRASM
                            ' members in PASSI. CalibraSensoriAVuoto has just overwritten them
                            ' with measured averages, which are replaced here.
                            If i = 1 Or i = 0 Or i = 11 Or i = 10 Then
                                tensioni_calibrazione_sensori(i) = parametri_calibra_a_vuoto(i)
                            End If
                        Next
                    End If
                    Dim perc_autset_af_max As Integer
                    ' Sends the percentage derived from the optic 0 current in one byte.
                    ' Calcola_Perc_Calib_AF already caps the value at 255, so it fits.
                    If tipo_scheda <> CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1_DX Then

                        ' determina in percentuale il limite max che verrà consentito in ottica af centrale
                        perc_autset_af_max = Calcola_Perc_Calib_AF(correnti_ottiche(0))

                        ' scrive sul lettore la percentuale con cui calibra l'ottica af centrale
                        Dim param_calib(0) As Byte
                        param_calib(0) = perc_autset_af_max
                        If objLettore.Tx_CCTalk_Scrivi_Parametri(CLettoreBanconote.IND_PERCENTUALE_CALIB_OTTICA_AF_CENTRALE, 1, param_calib, False) = False Then
                            log.Err("Tx_CCTalk_Scrivi_Parametri(IND_PERCENTUALE_CALIB_OTTICA_AF_CENTRALE)=false")
                            comandi_ok = False
                        End If
                    End If

                    ' comandi_ok stays True while every step succeeds. Any failure sets
                    ' it False and skips the remaining steps.
                    If comandi_ok Then
                        Select Case tipo_scheda
                            ' Only the ARM2 board has its gain read and an AF threshold written.
                            Case CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM2
                                Dim t() As Byte = Nothing
                                ' Reads one byte at IND_ARM2_GUADAGNO_OP_AMP. Only the first byte
                                ' of the returned array is used.
                                If objLettore.Tx_CCTalk_Leggi_Parametri(CLettoreBanconote.IND_ARM2_GUADAGNO_OP_AMP, 1, t) = False Then
                                    log.Err("Tx_CCTalk_Leggi_Parametri(IND_ARM2_GUADAGNO_OP_AMP)=false")
                                    comandi_ok = False
                                Else
                                    guadagno_amplificatore = t(0)
                                End If

                                If comandi_ok Then

                                    ' Base threshold 120, raised to 220 by a gain above 1 or an
                                    ' optic 0 current above 350. For example, gain 1 with current
                                    ' 300 keeps 120, and MEDIA then makes it 170, sent as 170, 0.
                                    Dim soglia_af As Integer
                                    soglia_af = 120
                                    If guadagno_amplificatore > 1 Or correnti_ottiche(0) > 350 Then
                                        soglia_af = 220
                                    End If


                                    ' Any level other than the three members leaves the threshold
                                    ' as it is.
                                    Select Case prmConfig.livello_sens_af
                                        Case LIVELLI_SENSI_AF.ALTA_DEF
                                            ' non modifico la sogli af
                                        Case LIVELLI_SENSI_AF.MEDIA
                                            soglia_af += 50
                                        Case LIVELLI_SENSI_AF.BASSA
                                            soglia_af += 100
                                    End Select

                                    ' scrive sul lettore la soglia di rilevazione di af
                                    Dim param_calib(1) As Byte
                                    ' This is written low byte first. For example, 320 (220 plus
                                    ' 100 for BASSA) is sent as 64, 1.
                                    param_calib(0) = soglia_af And 255
                                    param_calib(1) = soglia_af >> 8
                                    If objLettore.Tx_CCTalk_Scrivi_Parametri(CLettoreBanconote.IND_SOGLIA_MIN_RILEVAMENTO_AF, 2, param_calib, False) = False Then
                                        log.Err("Tx_CCTalk_Scrivi_Parametri(SOGLIA_RILEV_AF_ARM2)=false")
                                        comandi_ok = False
                                    End If
                                End If
                        End Select

                    End If

                    ' SalvaDatiCalibrazione takes its result ByVal, so the field risultato is not
                    ' changed by this call. The field becomes OK only in
                    ' CALIBRA_FINE_CALIBRAZIONE_OK.
                    If comandi_ok Then
                        If SalvaDatiCalibrazione(risultato) Then
                            log.Msg("LeggiCorrentiSensoriCalibrate=true", True)
                            ' The range check runs after the read-back, so it tests values that
                            ' the reader has confirmed as stored.
                            If VerificaRangeDatiCalibrazione() = False Then
                                log.Err("VerificaRangeDatiCalibrazione=false")
                                comandi_ok = False
                            Else
                                ScriviNuovoMessaggioStatusBar(Color.White, FRASI.FINE_CALIBRAZIONE_OK)
                                CambiaStatoCalibrazione(StatiCalibra.CALIBRA_FINE_CALIBRAZIONE_OK)
                                ' Pause before the next tick, which only sets the green LEDs and
                                ' moves to CHIUDI_FORM.
                                Aspetta(500)
                            End If
                        Else
                            log.Err("SalvaDatiCalibrazione: risultato=" & risultato.ToString)
                            comandi_ok = False
                        End If
                    End If
                    If comandi_ok = False Then
                        CambiaStatoCalibrazione(StatiCalibra.CALIBRA_FINE_ERRORE)
                    End If

                Case StatiCalibra.CALIBRA_DA_FILE       ' 24
                    ' As in CALIBRA_INIT, the request is cleared so the next tick does not force
                    ' this state again.
                    flag_req_start = False
                    ' In debug mode the reader's current calibration is saved to a
                    ' read_calibrazione_ file before the file values overwrite it.
                    If debug_on Then
                        LeggiDatiCalibrazione()
                    End If
                    If CalibrazioneDaFile() Then
                        CambiaStatoCalibrazione(StatiCalibra.CALIBRA_FINE_CALIBRAZIONE_OK)
                        Aspetta(500)
                    Else
                        CambiaStatoCalibrazione(StatiCalibra.CALIBRA_FINE_ERRORE)
                    End If

                ' Sets the state directly instead of through CambiaStatoCalibrazione, so the next
                ' tick closes the form without a new countdown or debounce.
                Case StatiCalibra.CALIBRA_FINE_CALIBRAZIONE_OK          ' 22
                    log.Msg("Fine Calibrazione: OK", True)
                    SetLed(LED_STATUS.ON_GREEN)
                    risultato = CODICI_RESULT_COLLAUDO.OK
                    stato_automa = StatiCalibra.CHIUDI_FORM

                ' CHIUDI_FORM follows on the next tick. There the form waits, closes, and
                ' FormClosed keeps this result, because the state is then CHIUDI_FORM.
                Case StatiCalibra.CALIBRA_FINE_ERRORE                   ' 23
                    log.Err("Fine Calibrazione")
                    ' SOLO se risultato principale=ok allora lo imposto altrimemti mantieni quello di prima
                    If risultato = CODICI_RESULT_COLLAUDO.OK Then
                        risultato = CODICI_RESULT_COLLAUDO.ERRORE
                    End If

                    SetLed(LED_STATUS.ON_RED)
                    stato_automa = StatiCalibra.CHIUDI_FORM

                ' Any code left by earlier steps is replaced with ABORT, because the operator
                ' stopped the run.
                Case StatiCalibra.FINE_ABORT            ' 25
                    log.Err("Fine Calibrazione")
                    SetLed(LED_STATUS.ON_RED)
                    risultato = CODICI_RESULT_COLLAUDO.ABORT
                    stato_automa = StatiCalibra.CHIUDI_FORM

                ' Me.Close raises FormClosed while stato_automa is CHIUDI_FORM, so risultato keeps
                ' the value set by the previous state.
                Case StatiCalibra.CHIUDI_FORM           ' 26
                    Aspetta(1000)
                    log.Msg("Chiudo il form!", True)
                    Me.Close()
                ' Any unlisted state counts as an error and closes the form on the next tick.
                Case Else
                    log.Err("stato_automa=" & stato_automa)
                    risultato = CODICI_RESULT_COLLAUDO.ERRORE
                    stato_automa = StatiCalibra.CHIUDI_FORM
            End Select
        Catch ex As Exception
            log.Err(ex.ToString)
            stato_automa = StatiCalibra.CALIBRA_FINE_ERRORE
            risultato = CODICI_RESULT_COLLAUDO.ERRORE
        End Try
    End Sub

#End Region

#Region "FUNZIONI ELEMENTARI"

    ''' <summary>
    ''' Fills the numeric arrays from the string members of prmCalibrazione, with 20 entries for the
    ''' thresholds and limits, 16 for the pre-test and 4 for the optics. The first failure is logged
    ''' by name and stops the load. The caller then ends with ERR_IMPOSTAZIONI.
    ''' </summary>
    Private Function Load_Parametri_Config_Calibrazione()
        Try
            Dim param_integer(7) As Byte

            If RicostruisciArrayDaStringa(prmCalibrazione.parametri_tensioni_a_vuoto, parametri_calibra_a_vuoto, 20) = False Then
                log.Err("prmConfig.parametri_tensioni_a_vuoto")
                Return False
            End If
            If RicostruisciArrayDaStringa(prmCalibrazione.parametri_tensioni_non_vuoto, parametri_calibra_NON_a_vuoto, 20) = False Then
                log.Err("prmConfig.parametri_tensioni_non_vuoto")
                Return False
            End If
            If RicostruisciArrayDaStringa(prmCalibrazione.ottiche_aperte, ottiche_aperto, 4) = False Then
                log.Err("prmConfig.ottiche_aperte")
                Return False
            End If
            If RicostruisciArrayDaStringaW(prmCalibrazione.correnti_ottiche_start, correnti_ottiche, 4) = False Then
                log.Err("prmConfig.correnti_ottiche_start")
                Return False
            End If
            If RicostruisciArrayDaStringaW(prmCalibrazione.parametri_correnti_max, parametri_correnti_max, 20) = False Then
                log.Err("prmConfig.parametri_correnti_max")
                Return False
            End If
            If RicostruisciArrayDaStringaW(prmCalibrazione.parametri_correnti_min, parametri_correnti_min, 20) = False Then
                log.Err("prmConfig.parametri_correnti_min")
                Return False
            End If
            If RicostruisciArrayDaStringaW(prmCalibrazione.parametri_tensioni_max, parametri_tensioni_max, 20) = False Then
                log.Err("prmConfig.parametri_tensioni_max")
                Return False
            End If
            If RicostruisciArrayDaStringaW(prmCalibrazione.parametri_tensioni_min, parametri_tensioni_min, 20) = False Then
                log.Err("prmConfig.parametri_tensioni_min")
                Return False
            End If
            If RicostruisciArrayDaStringaW(prmCalibrazione.pre_test_sensori_correnti, pre_test_sensori_correnti_iniziali, 16) = False Then
                log.Err("prmConfig.pre_test_sensori_correnti")
                Return False
            End If

            If RicostruisciArrayDaStringaW(prmCalibrazione.pre_test_sensori_tensioni_min, pre_test_sensori_tensioni_min, 16) = False Then
                log.Err("prmConfig.pre_test_sensori_tensioni_min")
                Return False
            End If
            Return True
        Catch ex As Exception
            log.Err("Load_Parametri_Config_Calibrazione: " + ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Translates the phrase once and replaces the status text with it.
    ''' </summary>
    Private Sub ScriviNuovoMessaggioStatusBar(ByVal color As Drawing.Color, ByVal frase As FRASI)
        Dim testo As String
        testo = Traduci(frase, OPZIONI_TRADUCI_FRASE.AS_IT_IS)
        ScriviNuovoMessaggioStatusBar(color, testo)
    End Sub
    ''' <summary>
    ''' Clears before writing, so the label shows only the latest message instead of piling up lines
    ''' through Status_Bar.
    ''' </summary>
    Private Sub ScriviNuovoMessaggioStatusBar(ByVal color As Drawing.Color, ByVal testo As String)
        ResetStatus_Bar()
        Status_Bar(color, testo)
    End Sub

    ''' <summary>
    ''' Every state change that goes through here restarts the inactivity countdown and the
    ''' debounce. A state reached through a direct assignment to stato_automa keeps the old counter.
    ''' </summary>
    Private Sub CambiaStatoCalibrazione(ByVal nuovo_stato As StatiCalibra)
        stato_automa = nuovo_stato
        contatore_stati_calibra = CONTATORE_USCITA_DA_CALIBRAZIONE
        debouncing_cambio_stato = 0

        precedente_risultato = 255      ' non può essere il risultato presente in quanto devo fare il debouncing
    End Sub
    ''' <summary>
    ''' Trace with a new value V after a reset: call 1 stores V and sets the count to 0, calls 2 and
    ''' 3 raise it to 1 and 2, and call 4 raises it to 3, which is above DEBOUNCING_STATO. It then
    ''' returns True and resets to 255. Four equal values in a row are needed, and any different
    ''' value in between starts over. StateBilly values are passed in too, converted to the
    ''' parameter type.
    ''' </summary>
    Private Function DebouncingCambioStato(ByVal risultato As CODICI_RESULT_COLLAUDO) As Boolean
        ' La funzione ritorna TRUE solo dopo che il risultato è rimasto invariato per più di DEBOUNCING_STATO 
        ' applicazioni consecutive di questa funzione
        If risultato = precedente_risultato Then
            debouncing_cambio_stato += 1
            If debouncing_cambio_stato > DEBOUNCING_STATO Then
                precedente_risultato = 255
                debouncing_cambio_stato = 0
                Return True
            End If
        Else
            precedente_risultato = risultato
            debouncing_cambio_stato = 0
        End If
        Return False
    End Function

#End Region

#Region "SOPPORTO COMUNICAZIONE"

    ''' <summary>
    ''' Sends a factory command through the reader's objCCTalk, then always waits 30, success or
    ''' not. Consecutive commands from the helpers below are therefore spaced by at least that
    ''' pause.
    ''' </summary>
    Private Function InviaComandoFactory(ByVal header As String, Optional ByVal TxData As String = "", Optional ByVal MyRxTimeOut As Short = 500, Optional ByVal Broadcast As Boolean = False, Optional ByVal Tentmax As Byte = 5, Optional ByRef RxData As String = "") As Boolean
        Dim ris As Boolean
        ris = objLettore.objCCTalk.SendComandoFactory(header, TxData, RxData, MyRxTimeOut, Broadcast, Tentmax)
        Aspetta(30)
        Return ris
    End Function

    ''' <summary>
    ''' Used in CalibrazioneInit only to log the reader's internal state. The byte is logged through
    ''' StatiLettoreAutomaInterno so it shows in the log.
    ''' </summary>
    Private Function LeggiStatoAutomaLettore(ByRef status As Byte) As Boolean
        Try
            If objLettore.Tx_CCTalk_Leggi_Stato_Automa_Lettore(status) = False Then
                log.Err("LeggiStatoAutomaLettore: comunicazione.Tx_CCTalk_Leggi_Stato_Automa_Lettore()=false")
                Return False
            Else
                Try
                    Dim stato_pres As StatiLettoreAutomaInterno
                    stato_pres = status
                    log.Msg("LeggiStatoAutomaLettore: status=" & stato_pres, True)
                Catch ex As Exception
                    log.Msg("LeggiStatoAutomaLettore: status=" & status & " (?)", True)
                End Try
                Return True

            End If
        Catch ex As Exception
            log.Err("LeggiStatoAutomaLettore: " + ex.ToString)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns the reader's calibration phase and records it. On a failed read, status is set to 0
    ''' and False is returned.
    ''' </summary>
    Private Function LeggiStatoCalibrazione(ByRef status As Byte) As Boolean
        If objLettore.Tx_CCTalk_Leggi_Stato_Calibrazione_Lettore(status) Then
            log.Msg("LeggiStatoCalibrazione: status=" + status.ToString, True)
            statoCalibrazioneLettore_prec = status
            Return True
        Else
            log.Err("LeggiStatoCalibrazione: Tx_CCTalk_Leggi_Stato_Calibrazione_Lettore")
            status = 0
            Return False
        End If
    End Function
    ''' <summary>
    ''' Averages the optics voltages over medie readings of the instantaneous voltage packet. In
    ''' that packet the optics follow the 16 sensor bytes, at offsets 16 to 19. medie must be above
    ''' 0, or the loop bound and the division lose their meaning.
    ''' </summary>
    Private Function LeggiTensioniOttiche(ByRef Ottiche() As Byte, ByVal medie As Byte) As Boolean
        Dim j, i As Byte
        Dim tot(3) As UShort
        For j = 0 To medie - 1
            Dim param() As Byte = Nothing
            If objLettore.Tx_CCTalk_Leggi_Tensioni_Istantanee(param) = False Then
                log.Err("LeggiTensioniOttiche")
                Return False
            End If
            For i = 0 To TIPO_OTTICHE.NumeroOttiche - 1
                ' tot holds UShort sums, so four readings of up to 255 each (1020) cannot
                ' overflow.
                tot(i) += param(i + TIPO_OTTICHE.NumeroOttiche * 4)
            Next
        Next
        Dim stringa As String = ""
        For i = 0 To TIPO_OTTICHE.NumeroOttiche - 1
            ' The Double quotient is rounded when stored in a Byte. For example, a sum of 401 over
            ' 4 readings gives 100.25, which is stored as 100.
            Ottiche(i) = tot(i) / medie
            stringa += CStr(Ottiche(i)) + " "
        Next
        log.Msg("LeggiTensioniOttiche = " + stringa, True)
        Return True
    End Function
    ''' <summary>
    ''' Fills correnti with the reader's present optics currents and logs the first four.
    ''' </summary>
    Private Function LeggiCorrentiOttiche(ByRef correnti() As UShort) As Boolean
        Dim stringa As String = ""
        Dim i As Byte
        Dim ris As Boolean = False
        ris = objLettore.Tx_CCTalk_Leggi_Correnti_Istantanee_Ottiche(correnti)
        If ris Then
            For i = 0 To TIPO_OTTICHE.NumeroOttiche - 1
                stringa += CStr(correnti(i)) + " "
            Next
            log.Msg("LeggiCorrentiOttiche = " + stringa, True)
        Else
            log.Err("LeggiCorrentiOttiche")
        End If
        Return ris
    End Function

    ''' <summary>
    ''' Reads all 16 present sensor currents into the caller's array. An exception is logged and
    ''' returns False like a failed read.
    ''' </summary>
    Private Function LeggiCorrentiSensori(ByRef correnti_sens() As UShort) As Boolean
        Try
            Dim i As UShort
            Dim stringa As String = ""
            Dim ris As Boolean = False
            ris = objLettore.Tx_CCTalk_Leggi_Correnti_Istantanee_Sensori(correnti_sens)
            If ris Then
                For i = 0 To 15
                    stringa += CStr(correnti_sens(i)) + " "
                Next
                log.Msg("LeggiCorrentiSensori = " + stringa, True)
                Return True
            Else
                log.Err("LeggiCorrentiSensori")
            End If
        Catch ex As Exception
            log.Ex("LeggiCorrentiSensori", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sends the four optics currents in one factory analog command, each appended through HexConv
    ''' with width 4. The timeout is 100, with a single attempt.
    ''' </summary>
    Public Function ScriviCorrentiOttiche(ByVal correnti_ottiche() As UShort) As Boolean
        Dim ris As Boolean
        Dim i As Byte
        Dim stringa_uni As String = ""
        Dim stringa_hex As String = ""
        For i = 0 To TIPO_OTTICHE.NumeroOttiche - 1
            stringa_hex += HexConv(correnti_ottiche(i), 4, False)
            stringa_uni += CStr(correnti_ottiche(i)) + " "
        Next
        ris = InviaComandoFactory(CLettoreBanconote.FACTORY_ANALOGICA, "061104" & stringa_hex, 100, False, 1, "")
        If ris Then
            log.Msg("ScriviCorrentiOttiche =" + stringa_uni, True)
        Else
            log.Err("ScriviCorrentiOttiche =" + stringa_uni)
        End If
        Return ris
    End Function

    ''' <summary>
    ''' Averages the 16 sensor bytes at the start of the instantaneous voltage packet over medie
    ''' readings, storing each average rounded to a Byte. A failed reading returns False and leaves
    ''' Sensor unchanged.
    ''' </summary>
    Private Function LeggiTensioniSensori(ByRef Sensor() As Byte, ByVal medie As Byte) As Boolean
        Dim j As Byte
        Dim lett As Byte
        Dim tot(NUM_MAX_TENTATIVI_TEST_CHIUSO - 1) As UInt32
        Dim i As Byte
        Dim stringa As String = ""
        For j = 1 To medie
            Dim tensioni() As Byte = Nothing
            If objLettore.Tx_CCTalk_Leggi_Tensioni_Istantanee(tensioni) = False Then
                log.Err("LeggiTensioniSensori")
                Return False
            End If
            lett = 1
            For i = 0 To 15
                lett = tensioni(i)
                tot(i) += lett
            Next
        Next

        For i = 0 To 15
            Sensor(i) = tot(i) / medie
            stringa += Sensor(i).ToString.PadLeft(4, " ") + " "
        Next
        log.Msg("LeggiTensioniSensori = " + stringa, True)
        Return True
    End Function

    ''' <summary>
    ''' Like ScriviCorrentiOttiche, but for all 16 sensor currents, with a timeout of 200 and two
    ''' attempts.
    ''' </summary>
    Private Function ScriviCorrentiSensori(ByVal correnti_sens() As UShort) As Boolean
        Dim ris As Boolean
        Dim i As UInt32
        Dim stringa_uni As String = ""
        Dim stringa_hex As String = ""
        For i = 0 To 15
            stringa_hex += HexConv(correnti_sens(i), 4, False)
            stringa_uni += correnti_sens(i).ToString.PadLeft(4, " ") + " "
        Next
        ris = InviaComandoFactory(CLettoreBanconote.FACTORY_ANALOGICA, "060110" & stringa_hex, 200, False, 2, "")
        If ris Then
            log.Msg("ScriviCorrentiSensori =" + stringa_uni, True)
        Else
            log.Err("ScriviCorrentiSensori =" + stringa_uni)
        End If
        Return ris
    End Function

    ''' <summary>
    ''' Reads the 16 stored sensor target voltages, one byte each, from IND_TENSIONI_CALIB_SENSORI.
    ''' </summary>
    Private Function LeggiTensioniSensoriCalibrate(ByRef sensori() As Byte) As Boolean
        Dim i As Byte
        Dim stringa As String = ""
        If objLettore.Tx_CCTalk_Leggi_Parametri(CLettoreBanconote.IND_TENSIONI_CALIB_SENSORI, 16, sensori) Then
            For i = 0 To 15
                stringa += CStr(sensori(i)) + " "
            Next
            log.Msg("LeggiTensioniSensoriCalibrate = " + stringa, True)
            Return True
        Else
            log.Err("LeggiTensioniSensoriCalibrate")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reads the four stored optics target voltages, one byte each, from
    ''' IND_TENSIONI_CALIB_OTTICHE.
    ''' </summary>
    Private Function LeggiTensioniOtticheCalibrate(ByRef ottiche() As Byte) As Boolean
        Dim i As Byte
        Dim stringa As String = ""
        If objLettore.Tx_CCTalk_Leggi_Parametri(CLettoreBanconote.IND_TENSIONI_CALIB_OTTICHE, 4, ottiche) Then
            For i = 0 To TIPO_OTTICHE.NumeroOttiche - 1
                stringa += CStr(ottiche(i)) + " "
            Next
            log.Msg("LeggiTensioniOtticheCalibrate = " + stringa, True)
            Return True
        Else
            log.Err("LeggiTensioniOtticheCalibrate")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reads 8 bytes and builds each current from a high byte followed by a low byte. For example,
    ''' bytes 1, 44 give 300. This is the opposite order to the AF threshold written in the save
    ''' step.
    ''' </summary>
    Private Function LeggiCorrentiOtticheCalibrate(ByRef ottiche() As UShort) As Boolean
        Dim j As Byte
        Dim lett As Byte = 0
        Dim stringa As String = ""
        Dim data() As Byte = Nothing
        If objLettore.Tx_CCTalk_Leggi_Parametri(CLettoreBanconote.IND_CORRENTI_CALIB_OTTICHE, TIPO_OTTICHE.NumeroOttiche * 2, data) Then
            j = 0
            While j < TIPO_OTTICHE.NumeroOttiche
                Dim byte_alto As Byte = 0
                Dim byte_basso As Byte = 0
                byte_alto = data(lett + 0)
                byte_basso = data(lett + 1)
                lett += 2
                ottiche(j) = 256 * byte_alto + byte_basso
                stringa += CStr(ottiche(j)) + " "
                j += 1
            End While
            log.Msg("LeggiCorrentiOtticheCalibrate = " + stringa, True)

            Return True
        Else
            log.Err("LeggiCorrentiOtticheCalibrate")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same decoding as the optics currents, for 32 bytes that make 16 sensor currents, high byte
    ''' first.
    ''' </summary>
    Private Function LeggiCorrentiSensoriCalibrate(ByRef sensori() As UShort) As Boolean
        Dim data() As Byte = Nothing
        Dim i As Byte
        Dim lett As Byte = 0
        Dim stringa As String = ""
        If objLettore.Tx_CCTalk_Leggi_Parametri(CLettoreBanconote.IND_CORRENTI_CALIB_SENSORI, 32, data) Then
            i = 0
            While i < 16
                Dim byte_alto As Byte = 0
                Dim byte_basso As Byte = 0
                byte_alto = data(lett + 0)
                byte_basso = data(lett + 1)
                lett += 2
                sensori(i) = 256 * byte_alto + byte_basso
                stringa += CStr(sensori(i)) + " "
                i = i + 1
            End While
            log.Msg("LeggiCorrentiSensoriCalibrate = " + stringa, True)
            Return True
        Else
            log.Err("LeggiCorrentiSensoriCalibrate")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sends the 16 sensor currents as a SCRIVI_PARAMETRI factory command: the
    ''' IND_CORRENTI_CALIB_SENSORI address text followed by the HexConv text of each current.
    ''' </summary>
    Private Function ScriviCorrentiSensoriCalibrate(ByVal correnti() As UShort) As Boolean
        Dim i As Integer
        Dim stringa_hex As String = ""
        Dim stringa As String = ""
        For i = 0 To 15
            stringa_hex += HexConv(correnti(i), 4, False)
            stringa += CStr(correnti(i)) + " "
        Next
        If InviaComandoFactory(CLettoreBanconote.SCRIVI_PARAMETRI, CLettoreBanconote.IND_CORRENTI_CALIB_SENSORI & stringa_hex, 100, False, 1, "") Then
            log.Msg("ScriviCorrentiSensoriCalibrate = " + stringa, True)
            Return True
        Else
            log.Err("ScriviCorrentiSensoriCalibrate")
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same layout as ScriviCorrentiSensoriCalibrate, with the IND_CORRENTI_CALIB_OTTICHE address
    ''' and four currents.
    ''' </summary>
    Private Function ScriviCorrentiOtticheCalibrate(ByVal correnti() As UShort) As Boolean
        Dim i As Integer
        Dim stringa_hex As String = ""
        Dim stringa As String = ""
        For i = 0 To TIPO_OTTICHE.NumeroOttiche - 1
            stringa_hex += HexConv(correnti(i), 4, False)
            stringa += CStr(correnti(i)) + " "
        Next
        If InviaComandoFactory(CLettoreBanconote.SCRIVI_PARAMETRI, CLettoreBanconote.IND_CORRENTI_CALIB_OTTICHE & stringa_hex, 100, False, 1, "") Then
            log.Msg("ScriviCorrentiOtticheCalibrate = " + stringa, True)
            Return True
        Else
            log.Err("ScriviCorrentiOtticheCalibrate")
            Return False
        End If
    End Function
    ''' <summary>
    ''' The four bytes go to the reader through Tx_CCTalk_Scrivi_Parametri. The hex and decimal
    ''' strings are built only alongside the write, and only the decimal one is logged.
    ''' </summary>
    Private Function ScriviTensioniOtticheCalibrate(ByRef Ottiche() As Byte) As Boolean
        Dim ris As Boolean = False
        Dim i As Byte
        Dim stringa As String = ""
        Dim stringa_hex As String = ""
        For i = 0 To TIPO_OTTICHE.NumeroOttiche - 1
            stringa_hex += HexConv(Ottiche(i), 2, False)
            stringa += CStr(Ottiche(i)) + " "
        Next
        ris = objLettore.Tx_CCTalk_Scrivi_Parametri(CLettoreBanconote.IND_TENSIONI_CALIB_OTTICHE, 4, Ottiche, False)
        If ris Then
            log.Msg("ScriviTensioniOtticheCalibrate = " + stringa, True)
        Else
            log.Err("ScriviTensioniOtticheCalibrate")
        End If
        Return ris
    End Function

    ''' <summary>
    ''' Writes the 16 sensor target bytes to IND_TENSIONI_CALIB_SENSORI and logs them.
    ''' </summary>
    Private Function ScriviTensioniSensoriCalibrate(ByRef sensori() As Byte) As Boolean
        Dim ris As Boolean
        Dim i As Byte
        Dim stringa_hex As String = ""
        Dim stringa As String = ""
        For i = 0 To 15
            stringa_hex += HexConv(sensori(i), 2, False)
            stringa += CStr(sensori(i)) + " "
        Next
        ris = objLettore.Tx_CCTalk_Scrivi_Parametri(CLettoreBanconote.IND_TENSIONI_CALIB_SENSORI, 16, sensori, False)
        If ris Then
            log.Msg("ScriviTensioniSensoriCalibrate = " + stringa, True)
        Else
            log.Err("ScriviTensioniSensoriCalibrate")
        End If
        Return ris
    End Function

    ''' <summary>
    ''' Writes the optics voltages, sensor voltages, optics currents and sensor currents in that
    ''' order. It stops at the first failure, so the closing SCRIVI_PARAMETRI command is sent only
    ''' when all four writes succeeded.
    ''' </summary>
    Private Function ScriviTensioniCorrentiCalibrazione() As Boolean
        If ScriviTensioniOtticheCalibrate(tensioni_calibrazione_ottiche) Then
            If ScriviTensioniSensoriCalibrate(tensioni_calibrazione_sensori) Then
                If ScriviCorrentiOtticheCalibrate(correnti_ottiche) Then
                    If ScriviCorrentiSensoriCalibrate(correnti_sensori) Then

                        ' Conferma sul lettore le tensioni e le correnti scritte
                        If InviaComandoFactory(CLettoreBanconote.SCRIVI_PARAMETRI, "", 1000, False, 3, "") Then
                            Return True
                        End If
                    End If

                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Reads back the same four groups in the same order and stops at the first failure. Arrays not
    ''' yet reached at that point keep the caller's contents.
    ''' </summary>
    Private Function LeggiTensioniCorrentiCalibrazione(ByRef c_ottiche() As UShort, ByRef c_sensori() As UShort, ByRef t_ottiche() As Byte, ByRef t_sensori() As Byte) As Boolean
        If LeggiTensioniOtticheCalibrate(t_ottiche) Then
            If LeggiTensioniSensoriCalibrate(t_sensori) Then
                If LeggiCorrentiOtticheCalibrate(c_ottiche) Then
                    If LeggiCorrentiSensoriCalibrate(c_sensori) Then
                        Return True
                    End If
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Lets another caller save the reader's stored calibration to a file without going through the
    ''' state machine.
    ''' </summary>
    Public Function LeggiDatiCalibrazioneLog(ByRef objMyLettore As CLettoreBanconote) As Boolean
        objLettore = objMyLettore
        Return LeggiDatiCalibrazione()
    End Function

    ' Funzione per lo sviluppo del software
    Private Function LeggiDatiCalibrazione() As Boolean
        ' Reads the reader's stored calibration and writes it to a text file in the same five-line
        ' format as ScriviLogCalibrazione. CalibrazioneDaFile can therefore load the file back.
        Dim sensor(15) As Byte
        Dim corrente_sensor(15) As UShort
        Dim ottiche(3) As Byte
        Dim corrente_ottiche(3) As UShort

        If LeggiTensioniCorrentiCalibrazione(corrente_ottiche, corrente_sensor, ottiche, sensor) Then
            Dim dispositivo As StreamWriter
            Dim nomefileandout As String
            Dim percorso_file As String
            Dim datastr As String
            Dim ora As DateTime = TimeOfDay
            Dim today As DateTime = DateAndTime.Today

            If My.Computer.FileSystem.DirectoryExists(Application.StartupPath + "\dati_calibrazioni\") = False Then
                My.Computer.FileSystem.CreateDirectory(Application.StartupPath + "\dati_calibrazioni\")
            End If
            nomefileandout = ""
            datastr = ""
            datastr = CStr(today)
            ' Takes characters 1 to 2, 4 to 5 and 9 to 10 of the date text. With a dd/MM/yyyy
            ' culture format this gives day, month and the last two digits of the year. Other
            ' formats give other characters.
            nomefileandout = nomefileandout & "_" & Mid(datastr, 1, 2) & Mid(datastr, 4, 2) & Mid(datastr, 9, 2)
            datastr = CStr(ora)
            ' A seven-character time such as H:mm:ss gets a leading zero, so the hour, minute and
            ' second again fall at characters 1, 4 and 7.
            If datastr.Length = 7 Then datastr = "0" + datastr
            nomefileandout = nomefileandout + "_" & Mid(datastr, 1, 2) & Mid(datastr, 4, 2) & Mid(datastr, 7, 2)
            percorso_file = Application.StartupPath + "\dati_calibrazioni\read_calibrazione_" + nomefileandout + ".txt"
            ' Opened for appending, so two saves within the same second add to one file instead of
            ' replacing it.
            dispositivo = My.Computer.FileSystem.OpenTextFileWriter(percorso_file, True)
            dispositivo.WriteLine("Data Calibrazione: " + nomefileandout)
            dispositivo.WriteLine("Correnti di Calibrazione:")
            Dim stringa As String = ""
            Dim x As Integer
            For x = 0 To 15
                stringa = stringa & HexConv(corrente_sensor(x), 4, False) & " "
            Next
            For x = 0 To 3
                stringa = stringa & HexConv(corrente_ottiche(x), 4, False) & " "
            Next
            dispositivo.WriteLine(stringa)
            stringa = ""

            dispositivo.WriteLine("Tensioni di Calibrazione:")
            stringa = "  "
            For x = 0 To 15
                stringa = stringa & HexConv(sensor(x), 2, False) & "   "
            Next
            For x = 0 To 3
                stringa = stringa & HexConv(ottiche(x), 2, False) & "   "
            Next
            dispositivo.WriteLine(stringa)
            dispositivo.Close()
            Return True
        End If
        Return False
    End Function

#End Region

#Region "LETTURE STATI CALIBRAZIONE"

    Private Function SalvaDatiCalibrazione(ByVal risultato As CODICI_RESULT_COLLAUDO) As Boolean
        ' Writes the targets and currents, advances the reader, and reads back once the reader
        ' reports LETTORE_ATTESA_RILETTURA_DATI. All 40 values must match what the host holds.
        ' risultato is a ByVal copy, so the caller sees only the returned Boolean.
        Dim sensor(15) As Byte
        Dim corrente_sensor(15) As UShort
        Dim ottiche(3) As Byte
        Dim corrente_ottiche(3) As UShort

        risultato = CODICI_RESULT_COLLAUDO.ERRORE

        If ScriviTensioniCorrentiCalibrazione() Then
            ' The advance is sent only after all writes are confirmed, and the 500 pause gives the
            ' reader time to reach its read-back phase before it is polled.
            If AvanzaStato() Then
                Aspetta(500)

                If LeggiStatoCalibrazione(stato_calibrazione_lettore) Then
                    If stato_calibrazione_lettore = CLettoreBanconote.LETTORE_ATTESA_RILETTURA_DATI Then
                        If LeggiTensioniCorrentiCalibrazione(corrente_ottiche, corrente_sensor, ottiche, sensor) Then
                            Dim err As Byte = 0
                            ' err counts every mismatch over 4 optics and 16 sensors, voltages and
                            ' currents, so at most 40. Any count above zero fails the save.
                            For i As Integer = 0 To 3
                                If tensioni_calibrazione_ottiche(i) <> ottiche(i) Then err += 1
                                If correnti_ottiche(i) <> corrente_ottiche(i) Then err += 1
                            Next
                            For i As Integer = 0 To 15
                                If tensioni_calibrazione_sensori(i) <> sensor(i) Then err += 1
                                If correnti_sensori(i) <> corrente_sensor(i) Then err += 1
                            Next
                            If err = 0 Then
                                If debug_on Then
                                    ScriviLogCalibrazione()
                                End If
                                risultato = CODICI_RESULT_COLLAUDO.OK
                                Return True
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return False
    End Function


    ''' <summary>
    ''' Writes the host's own calibration arrays to a calibazione_ file, with the same name scheme
    ''' and layout as LeggiDatiCalibrazione. It is called only in debug mode after a verified write.
    ''' </summary>
    Private Sub ScriviLogCalibrazione()
        Dim dispositivo As StreamWriter
        Dim nomefileandout As String
        Dim percorso_file As String
        Dim datastr As String
        Dim ora As DateTime = TimeOfDay
        Dim today As DateTime = DateAndTime.Today
        If My.Computer.FileSystem.DirectoryExists(Application.StartupPath + "\dati_calibrazioni\") = False Then
            My.Computer.FileSystem.CreateDirectory(Application.StartupPath + "\dati_calibrazioni\")
        End If
        nomefileandout = ""
        datastr = ""
        datastr = CStr(today)
        nomefileandout = nomefileandout & "_" & Mid(datastr, 1, 2) & Mid(datastr, 4, 2) & Mid(datastr, 9, 2)
        datastr = CStr(ora)
        If datastr.Length = 7 Then datastr = "0" + datastr
        nomefileandout = nomefileandout + "_" & Mid(datastr, 1, 2) & Mid(datastr, 4, 2) & Mid(datastr, 7, 2)
        percorso_file = Application.StartupPath + "\dati_calibrazioni\calibazione_" + nomefileandout + ".txt"
        dispositivo = My.Computer.FileSystem.OpenTextFileWriter(percorso_file, True)
        dispositivo.WriteLine("Data Calibrazione: " + nomefileandout)
        dispositivo.WriteLine("Correnti di Calibrazione:")
        Dim stringa As String = ""
        Dim x As Integer
        For x = 0 To 15
            stringa = stringa & HexConv(correnti_sensori(x), 4, False) & " "
        Next
        For x = 0 To 3
            stringa = stringa & HexConv(correnti_ottiche(x), 4, False) & " "
        Next
        dispositivo.WriteLine(stringa)
        stringa = ""

        dispositivo.WriteLine("Tensioni di Calibrazione:")
        stringa = "  "
        For x = 0 To 15
            stringa = stringa & HexConv(tensioni_calibrazione_sensori(x), 2, False) & "   "
        Next
        For x = 0 To 3
            stringa = stringa & HexConv(tensioni_calibrazione_ottiche(x), 2, False) & "   "
        Next
        dispositivo.WriteLine(stringa)
        dispositivo.Close()
    End Sub

    ''' <summary>
    ''' Checks every enabled optic and every sensor against its min/max limits and logs each value
    ''' out of range. All values are checked before returning, so one run lists every failure.
    ''' Disabled optics are not checked.
    ''' </summary>
    Private Function VerificaRangeDatiCalibrazione() As Boolean
        Try
            Dim tutto_ok As Boolean = True
            Dim err As Boolean = False

            ' Controlla tensioni e correnti ottiche
            err = False
            For i As Integer = 0 To 3
                If enable_ottiche(i) Then
                    ' Optics limits sit at entry 16 + i. For example, optic 2 is checked against
                    ' parametri_tensioni_min(18) and parametri_tensioni_max(18).
                    If (tensioni_calibrazione_ottiche(i) < parametri_tensioni_min(TIPO_OTTICHE.NumeroOttiche * 4 + i)) Or (tensioni_calibrazione_ottiche(i) > parametri_tensioni_max(TIPO_OTTICHE.NumeroOttiche * 4 + i)) Then
                        log.Err("tensioni_calibrazione_ottiche(" & i & ") = " & tensioni_calibrazione_ottiche(i) & " [" & parametri_tensioni_min(TIPO_OTTICHE.NumeroOttiche * 4 + i) & "-" & parametri_tensioni_max(TIPO_OTTICHE.NumeroOttiche * 4 + i) & "]")
                        err = True
                    End If
                    If (correnti_ottiche(i) < parametri_correnti_min(TIPO_OTTICHE.NumeroOttiche * 4 + i)) Or (correnti_ottiche(i) > parametri_correnti_max(TIPO_OTTICHE.NumeroOttiche * 4 + i)) Then
                        log.Err("correnti_ottiche(" & i & ") = " & correnti_ottiche(i))
                        err = True
                    End If
                End If
            Next
            If err Then
                tutto_ok = False
            End If


            ' Controlla tensioni e correnti SENSORI
            err = False
            ' The sensor limits use entries 0 to 15 directly, in the same order as the sensor
            ' arrays.
            For i As Integer = 0 To 15
                If (tensioni_calibrazione_sensori(i) < parametri_tensioni_min(i)) Or (tensioni_calibrazione_sensori(i) > parametri_tensioni_max(i)) Then
                    log.Err("tensioni_calibrazione_sensori(" & i & ") = " & tensioni_calibrazione_sensori(i))
                    err = True
                End If
                If (correnti_sensori(i) < parametri_correnti_min(i)) Or (correnti_sensori(i) > parametri_correnti_max(i)) Then
                    log.Err("correnti_sensori(" & i & ") = " & correnti_sensori(i))
                    err = True
                End If
            Next
            If err Then
                tutto_ok = False
            End If
            Return tutto_ok
        Catch ex As Exception
            log.Err("VerificaRangeDatiCalibrazione=" & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Asks the operator for a calibration file and parses its currents and voltages into the
    ''' calibration arrays. It rejects any zero value, writes everything to the reader and reads it
    ''' back, and returns True only when all 40 values match. The reader's phase is neither checked
    ''' nor advanced here.
    ''' </summary>
    Private Function CalibrazioneDaFile() As Boolean
        Try
            Dim dircalibrazione As String = Application.StartupPath + "\dati_calibrazioni"
            Dim file_calibrazione As String = ""
            Dim OpenFileDialog1 As New System.Windows.Forms.OpenFileDialog
            OpenFileDialog1.FileName = ""
            OpenFileDialog1.Title = "Selezionare un file di calibrazione"
            OpenFileDialog1.InitialDirectory = ""
            OpenFileDialog1.InitialDirectory = dircalibrazione
            OpenFileDialog1.DefaultExt = "txt"
            If Not Directory.Exists(dircalibrazione) Then MkDir(dircalibrazione)
            ' If the dialog is closed without a choice, FileName stays empty, the length check
            ' fails, and the method returns False.
            OpenFileDialog1.ShowDialog()
            file_calibrazione = OpenFileDialog1.FileName
            If file_calibrazione.Trim.Length > 0 Then
                If System.IO.File.Exists(file_calibrazione) Then

                    Dim ris_split() As String = System.IO.File.ReadAllLines(file_calibrazione)
                    For i As Integer = 0 To ris_split.GetUpperBound(0)
                        If i = 2 Or i = 4 Then
                            Dim splitarray() As String = New String() {" ", vbTab}
                            Dim tok() As String = ris_split(i).Split()
                            Dim c As Integer = 0
                            For x As Integer = 0 To tok.GetUpperBound(0)
                                If (tok(x).Trim.Length > 0) Then
                                    Dim dato As String = tok(x).Trim
                                    ' Each token is read as hexadecimal. Tokens 0 to 15 go to the
                                    ' sensors and 16 to 19 to the optics. A token that is not hex,
                                    ' a voltage above 255 or more than 20 tokens raises an
                                    ' exception, which the Catch shows in a message box before
                                    ' returning False.
                                    Dim dato_esadec As UInt16 = Convert.ToUInt16(dato, 16)
                                    If i = 2 Then
                                        If c <= 15 Then
                                            correnti_sensori(c) = dato_esadec
                                        Else
                                            correnti_ottiche(c - 16) = dato_esadec
                                        End If
                                    Else
                                        If c <= 15 Then
                                            tensioni_calibrazione_sensori(c) = dato_esadec
                                        Else
                                            tensioni_calibrazione_ottiche(c - 16) = dato_esadec
                                        End If
                                    End If
                                    c += 1
                                End If
                            Next
                        End If
                    Next

                    ' The arrays are unsigned, so these checks reject exactly the value 0. A field
                    ' missing from a short line keeps its earlier value, so it passes only if that
                    ' value was not 0.
                    Dim tutto_ok As Byte = 0
                    For i As Integer = 0 To 3
                        If tensioni_calibrazione_ottiche(i) <= 0 Then
                            Return False
                        End If
                        If correnti_ottiche(i) <= 0 Then
                            Return False
                        End If
                    Next

                    For i As Integer = 0 To 15
                        If tensioni_calibrazione_sensori(i) <= 0 Then
                            Return False
                        End If
                        If correnti_sensori(i) <= 0 Then
                            Return False
                        End If
                    Next

                    ' The read-back compares what the reader stores with what was written, so
                    ' values the reader clamps or ignores fail the load.
                    If ScriviTensioniCorrentiCalibrazione() = False Then
                        Return False
                    Else
                        ' Rilegge cosa c'è effettivamente sul lettore
                        Dim sensor(15) As Byte
                        Dim corrente_sensor(15) As UShort
                        Dim ottiche(3) As Byte
                        Dim corrente_ottiche(3) As UShort


                        If LeggiTensioniCorrentiCalibrazione(corrente_ottiche, corrente_sensor, ottiche, sensor) = False Then
                            Return False
                        Else
                            Dim trovata_differenza As Boolean = False
                            For i As Integer = 0 To 3
                                ' trovata_differenza is set True on any difference between what was
                                ' written and what the reader returns.
                                If tensioni_calibrazione_ottiche(i) <> ottiche(i) Then trovata_differenza = True
                                If correnti_ottiche(i) <> corrente_ottiche(i) Then trovata_differenza = True
                            Next
                            For i As Integer = 0 To 15
                                If tensioni_calibrazione_sensori(i) <> sensor(i) Then trovata_differenza = True
                                If correnti_sensori(i) <> corrente_sensor(i) Then trovata_differenza = True
                            Next
                            If trovata_differenza Then
                                Return False
                            Else
                                If debug_on Then
                                    ScriviLogCalibrazione()
                                End If
                            End If
                        End If
                    End If
                    Return True
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.OkOnly)
        End Try
        Return False
    End Function

#End Region

#Region "CALIBRAZIONE"

    ''' <summary>
    ''' Switches the reader to the checksum protocol and then makes up to six attempts to bring it
    ''' into calibration at phase LETTORE_CALIBRA_IDLE. A reader left in another calibration phase
    ''' is first toggled out and re-entered on a later attempt, so each run starts the reader's
    ''' calibration from the beginning.
    ''' </summary>
    Private Function CalibrazioneInit() As Boolean
        Dim i As Byte = 0
        Dim stato_automa_lettore As Byte
        Dim lettura_ok As Boolean = False
        log.Msg("CalibrazioneInit...", True)
        If objLettore.Tx_CCTalk_Set_Protocollo_Con_Chksum() Then
            For i = 0 To 5
                Aspetta(100)
                log.Msg("i=" & i, True)
                lettura_ok = True
                If LeggiStatoAutomaLettore(stato_automa_lettore) = False Then log.Msg("Attenzione: LeggiStatoAutomaLettore failed", True)
                If lettura_ok And LeggiStatoCalibrazione(stato_calibrazione_lettore) Then
                    ' Only a reader outside calibration receives the enter command. Whether the
                    ' run can continue depends on reading LETTORE_CALIBRA_IDLE right after it.
                    If stato_calibrazione_lettore = CLettoreBanconote.LETTORE_NO_CALIB Then
                        Aspetta(500)
                        log.Msg("Lettore non in calibrazione: tx comando per entrare in calibrazione", True)
                        If objLettore.Tx_CCTalk_EntraEsci_Calibrazione() Then
                            Aspetta(500)
                            If LeggiStatoAutomaLettore(stato_automa_lettore) = False Then log.Msg("Attenzione: LeggiStatoAutomaLettore failed", True)
                            Aspetta(50)
                            If LeggiStatoCalibrazione(stato_calibrazione_lettore) Then
                                If stato_calibrazione_lettore = CLettoreBanconote.LETTORE_CALIBRA_IDLE Then Return True
                                log.Err("stato_calibrazione_lettore<>12 (LETTORE_CALIBRA_IDLE)")
                            Else
                                log.Err("LeggiStatoCalibrazione failed")
                            End If
                        Else
                            log.Err("Tx_CCTalk_EntraEsci_Calibrazione=false")
                        End If
                    Else
                        ' The same toggle command takes the reader out of calibration. The next
                        ' pass of the loop should then see LETTORE_NO_CALIB and enter again.
                        log.Msg("Lettore già in calibrazione: tx comando per uscire dalla calibrazione", True)
                        If objLettore.Tx_CCTalk_EntraEsci_Calibrazione() = False Then
                            log.Err("Tx_CCTalk_EntraEsci_Calibrazione=false")
                        End If
                    End If
                Else
                    log.Err("LeggiStatoCalibrazione failed")
                End If
            Next
        Else
            log.Err("Tx_CCTalk_Set_Protocollo_Con_Chksum=false")
        End If
        Return False
    End Function

    ''' <summary>
    ''' Averages the optics voltages and sorts each enabled optic into 0 or 1. With type 0 every
    ''' optic uses its ottiche_aperto threshold. With type 1 only optic 0 does, and optics 1 to 3
    ''' read 0 within ±25 of their calibrated target. Any other type returns False. The counts of 0s
    ''' and 1s then decide the StateBilly.
    ''' </summary>
    Private Function TestaStatoOtticheLettore(ByRef stato As StateBilly, ByVal type As Byte, Optional ByVal retry As Integer = 0) As Boolean
        Dim ris As Boolean = False
        Dim i As Integer
        Dim stato_ottica(3) As Integer
        log.Msg("---> TestaStatoOtticheLettore: retry=" & retry, True)
        Dim cont_zero, cont_uno, cont_abilitate As Integer
        Dim stringa As String
        ' Only even retry values change the currents. Because the increase grows with retry, the
        ' total added after retries 2, 4 and 6 is 30 + 60 + 90 = 180, capped at 4000.
        If retry > 0 Then
            If retry Mod 2 = 0 Then
                For i = 0 To 3
                    If enable_ottiche(i) Then
                        correnti_ottiche(i) += 30 * (retry / 2)
                        If correnti_ottiche(i) > 4000 Then correnti_ottiche(i) = 4000
                    End If
                Next
                If ScriviCorrentiOttiche(correnti_ottiche) = False Then
                    log.Err("TestaStatoOtticheLettore: ScriviCorrentiOttiche=false")
                    Return False
                End If
            End If
        End If
        If LeggiTensioniOttiche(tensioni_ottiche, 4) = False Then
            log.Err("TestaStatoOtticheLettore: LeggiTensioniOttiche=false")
            Return False
        Else
            ris = True
            For i = 0 To 3
                ' 255 marks an optic that is not enabled. It counts as neither 0 nor 1, so it does
                ' not take part in the closed/open vote.
                stato_ottica(i) = 255
                If enable_ottiche(i) Then
                    Select Case type
                        Case 0
                            If tensioni_ottiche(i) < ottiche_aperto(i) Then
                                stato_ottica(i) = 0
                            Else
                                stato_ottica(i) = 1
                            End If
                        Case 1
                            If i = 0 Then
                                If tensioni_ottiche(i) < ottiche_aperto(i) Then
                                    stato_ottica(i) = 0
                                Else
                                    stato_ottica(i) = 1
                                End If
                            Else
                                ' Example: with a target of 100 the window is 75 to 125, so a
                                ' reading of 90 counts as a clear path (0) and 140 does not (1).
                                If TestaCompresoTra(tensioni_ottiche(i), tensioni_calibrazione_ottiche(i), 25, 25) Then
                                    stato_ottica(i) = 0
                                Else
                                    stato_ottica(i) = 1
                                End If
                            End If
                        Case Else
                            log.Err("TestaStatoOtticheLettore: type=" & type)
                            Return False
                    End Select
                End If
            Next
            stringa = ""
            For i = 0 To 3
                Select Case stato_ottica(i)
                    Case 0
                        cont_zero += 1
                    Case 1
                        cont_uno += 1
                    Case 255
                End Select
                ' With optics 0 to 2 enabled this counts 3. Then 0;0;0 gives closed, 1;1;1 gives
                ' open, 1;1;0 gives the sample card and 0;1;1 gives not empty.
                If enable_ottiche(i) Then cont_abilitate += 1
                If enable_ottiche(i) = False Then
                    stringa = stringa & "(" & stato_ottica(i) & ");"
                Else
                    stringa = stringa & stato_ottica(i) & ";"
                End If
            Next
            log.Msg("TestaStatoOtticheLettore: stato ottiche= " + stringa, True)
            ' If all enabled optics read 0 the reader is closed, and if all read 1 it is open.
            ' Otherwise something is inside, and optics 0 and 1 both reading 1 mark the sample
            ' card.
            If cont_zero = cont_abilitate Then
                stato = StateBilly.LETTORE_CHIUSO
            ElseIf cont_uno = cont_abilitate Then
                stato = StateBilly.LETTORE_APERTO
            Else
                stato = StateBilly.LETTORE_NON_VUOTO
                If stato_ottica(0) = 1 And stato_ottica(1) = 1 Then stato = StateBilly.LETTORE_CAMPIONE_IN
            End If
            ' The log line is written only when the derived state changes from the previous call,
            ' not on every test.
            If statoOtticheLettore_prec <> stato Then
                log.Msg("TestaStatoOtticheLettore: stato=" + stato.ToString, True)
                statoOtticheLettore_prec = stato
            End If
            Return ris
        End If
    End Function

    ''' <summary>
    ''' True when ottica lies in [valore_libera − delta_min, valore_libera + delta_max], with the
    ''' top clamped at 255 and the bottom at 0. For example, a target of 100 with ±1 accepts 99 to
    ''' 101, and a target of 250 with ±25 accepts 225 to 255.
    ''' </summary>
    Private Function TestaCompresoTra(ByVal ottica As Byte, ByVal valore_libera As Byte, ByVal delta_min As Byte, ByVal delta_max As Byte) As Boolean
        Dim valore_min As Byte = 0
        Dim valore_max As Byte = 0
        If CInt(valore_libera) + delta_max > 255 Then
            valore_max = 255
        Else
            valore_max = valore_libera + delta_max
        End If
        If valore_libera < delta_min Then
            valore_libera = 0
        Else
            valore_min = valore_libera - delta_min
        End If
        If ottica >= valore_min And ottica <= valore_max Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Writes the configured currents and reads the full voltages, then halves the currents, writes
    ''' them and reads again. A sensor fails if its half-current voltage is above the allowed
    ''' percentage of the full one, or below its minimum. ERR_SENSORI is returned only when both
    ''' readings succeeded. A communication failure leaves ERRORE.
    ''' </summary>
    Private Function TestaSensoriPreCalibra(ByRef risultato As CODICI_RESULT_COLLAUDO) As Boolean
        If prmCalibrazione.pre_test_sensori_enable = False Then
            log.Msg("TestaSensoriPreCalibra: pre_test_sensori_enable=false", True)
            risultato = CODICI_RESULT_COLLAUDO.OK
            Return True
        Else
            Dim correnti(15) As UShort
            Dim i As Integer
            For i = 0 To 15
                correnti(i) = pre_test_sensori_correnti_iniziali(i)
            Next
            Dim tensioni_iniziali(16) As Byte
            ReDim tensioni_iniziali(15)
            risultato = CODICI_RESULT_COLLAUDO.ERRORE
            If ScriviCorrentiSensori(correnti) Then
                If LeggiTensioniSensori(tensioni_iniziali, 4) Then
                    For i = 0 To 15
                        ' Integer halving through a Double. Odd currents are rounded when stored
                        ' in a UShort, so 301 becomes 150.5, which is stored as 150.
                        correnti(i) = correnti(i) / 2
                    Next
                    If ScriviCorrentiSensori(correnti) Then
                        If LeggiTensioniSensori(tensioni_sensori, 4) Then
                            Dim errore As Boolean = False
                            For i = 0 To 15
                                ' Example: full voltage 120 with perc_max 70 gives a limit of 84,
                                ' so a half-current reading of 90 fails.
                                Dim limite As Long = tensioni_iniziali(i) * prmCalibrazione.pre_test_sensori_tensioni_perc_max / 100
                                ' The upper check applies only to sensors whose minimum is above
                                ' zero, so a 0 in pre_test_sensori_tensioni_min turns off both
                                ' checks for that sensor.
                                If tensioni_sensori(i) > limite And pre_test_sensori_tensioni_min(i) > 0 Then
                                    log.Err("tensioni_sensori(" & i & "): " & tensioni_sensori(i) & " > " & limite & " (= " & prmCalibrazione.pre_test_sensori_tensioni_perc_max & "% di " & tensioni_iniziali(i) & ")")
                                    errore = True
                                End If
                                If tensioni_sensori(i) < pre_test_sensori_tensioni_min(i) Then
                                    log.Err("tensioni_sensori(" & i & "): " & tensioni_sensori(i) & " < " & pre_test_sensori_tensioni_min(i) & " (pre_test_sensori_tensioni_min)")
                                    errore = True
                                End If
                            Next
                            If errore Then
                                risultato = CODICI_RESULT_COLLAUDO.ERR_SENSORI
                            Else
                                risultato = CODICI_RESULT_COLLAUDO.OK
                            End If
                            Return Not errore
                        End If
                    End If
                End If
            End If
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sends the factory analog command that moves the reader's calibration to its next phase. On
    ''' failure the phase is read once more, only so that it appears in the log.
    ''' </summary>
    Private Function AvanzaStato() As Boolean
        Dim ris As Boolean = False
        If InviaComandoFactory(CLettoreBanconote.FACTORY_ANALOGICA, CLettoreBanconote.ANALOG_SUB_AVANZA_CALIBRA, 100, False, 0, "") Then
            ris = True
            log.Msg("AvanzaStato: ok", True)
        Else
            log.Err("AvanzaStato=false")
            Dim stato As Byte = 0
            If Not LeggiStatoCalibrazione(stato) Then
                log.Err("AvanzaStato: LeggiStatoCalibrazione=false")
            End If
        End If
        Return ris
    End Function

    ''' <summary>
    ''' Advances the reader from idle, expects LETTORE_CALIBRA_INSER_DATI, writes the optics targets
    ''' from entries 16 to 19 of parametri_calibra_a_vuoto, and advances again. CalibrazioneOttiche
    ''' then only reads voltages and the phase, and takes the resulting currents from the reader.
    ''' </summary>
    Private Function IngressoCalibraOttiche(ByRef risultato As CODICI_RESULT_COLLAUDO) As Boolean
        risultato = CODICI_RESULT_COLLAUDO.ERRORE
        Dim ris As Boolean = False
        ris = AvanzaStato()
        If ris = False Then log.Err("AvanzaStato=false")
        If ris Then
            If Not LeggiStatoCalibrazione(stato_calibrazione_lettore) Then
                log.Err("LeggiStatoCalibrazione=false")
            End If
            If stato_calibrazione_lettore = CLettoreBanconote.LETTORE_CALIBRA_INSER_DATI Then
                For i As Integer = 0 To 3
                    tensioni_calibrazione_ottiche(i) = parametri_calibra_a_vuoto(16 + i)
                Next
                If ScriviTensioniOtticheCalibrate(tensioni_calibrazione_ottiche) Then
                    If AvanzaStato() Then
                        risultato = CODICI_RESULT_COLLAUDO.OK
                        Return True
                    End If
                    log.Err("AvanzaStato=false")
                Else
                    log.Err("ScriviTensioniOtticheCalibrate=false")
                End If
            Else
                log.Err("stato_calibrazione_lettore<>LETTORE_CALIBRA_INSER_DATI")
            End If
        End If
        log.Err("IngressoCalibraOttiche=false")
        Return False
    End Function

    ''' <summary>
    ''' Loads the 16 sample-card targets from parametri_calibra_NON_a_vuoto and writes them while
    ''' the reader waits in LETTORE_ATTESA_START_SENSORI. It then advances the reader and requires
    ''' LETTORE_CALIBRA_BANC_AUTO. Any other outcome leaves ERRORE.
    ''' </summary>
    Private Function IngressoCalibraSensori(ByRef risultato As CODICI_RESULT_COLLAUDO) As Boolean
        risultato = CODICI_RESULT_COLLAUDO.ERRORE
        Dim stringa As String = ""
        For i As Integer = 0 To 15
            tensioni_calibrazione_sensori(i) = parametri_calibra_NON_a_vuoto(i)
            stringa = stringa & tensioni_calibrazione_sensori(i) & " "
        Next
        log.Msg("IngressoCalibraSensori: " + stringa, True)
        If ScriviTensioniSensoriCalibrate(tensioni_calibrazione_sensori) Then
            If LeggiStatoCalibrazione(stato_calibrazione_lettore) Then
                If stato_calibrazione_lettore = CLettoreBanconote.LETTORE_ATTESA_START_SENSORI Then
                    If AvanzaStato() Then
                        If LeggiStatoCalibrazione(stato_calibrazione_lettore) Then
                            If stato_calibrazione_lettore = CLettoreBanconote.LETTORE_CALIBRA_BANC_AUTO Then
                                risultato = CODICI_RESULT_COLLAUDO.OK
                                Return True
                            End If
                        End If
                    End If
                End If
            End If
        End If
        risultato = CODICI_RESULT_COLLAUDO.ERRORE
        Return False
    End Function

    ''' <summary>
    ''' Monitors the optics calibration. It counts the enabled optics within ±6 of their targets and
    ''' shows the count, such as 2/3. It returns OK when all of them are in range or when the reader
    ''' has already moved on to waiting for the card. Each pass copies the reader's present optics
    ''' currents into correnti_ottiche.
    ''' </summary>
    Private Function CalibrazioneOttiche(ByRef risultato As CODICI_RESULT_COLLAUDO) As Boolean
        risultato = CODICI_RESULT_COLLAUDO.ERRORE
        If LeggiStatoCalibrazione(stato_calibrazione_lettore) Then
            If stato_calibrazione_lettore = CLettoreBanconote.LETTORE_CALIBRAZIONE_OTTICHE Or stato_calibrazione_lettore = CLettoreBanconote.LETTORE_ATTESA_INSERIMENTO_CARTA Then
                LeggiTensioniOttiche(tensioni_ottiche, 4)
                Dim i As Integer
                Dim num_abilitate As Integer = 0
                Dim num_calibrate As Integer = 0
                For i = 0 To 3
                    If enable_ottiche(i) Then
                        num_abilitate += 1
                        ' Example: a target of 100 accepts 94 to 106, so a reading of 107 is
                        ' logged as off target and not counted.
                        If tensioni_ottiche(i) >= tensioni_calibrazione_ottiche(i) - 6 And tensioni_ottiche(i) <= tensioni_calibrazione_ottiche(i) + 6 Then
                            num_calibrate += 1
                            log.Msg("tensioni_ottiche(" & i & ")=" & tensioni_ottiche(i), True)
                        Else
                            log.Err("tensioni_ottiche(" & i & ")=" & tensioni_ottiche(i) & " != " & tensioni_calibrazione_ottiche(i))
                        End If
                    End If
                Next
                ScriviNuovoMessaggioStatusBar(Color.White, Traduci(FRASI.CALIBRAZIONE_OTTICHE_IN_CORSO, OPZIONI_TRADUCI_FRASE.AS_IT_IS) & " " & num_calibrate & "/" & num_abilitate & vbCrLf & Traduci(FRASI.ATTENDERE_PREGO, OPZIONI_TRADUCI_FRASE.AS_IT_IS))
                ' Once the reader reports LETTORE_ATTESA_INSERIMENTO_CARTA, it is taken as
                ' finished even if some optics are still outside the ±6 window.
                If num_calibrate = num_abilitate Or stato_calibrazione_lettore = CLettoreBanconote.LETTORE_ATTESA_INSERIMENTO_CARTA Then
                    LeggiCorrentiOttiche(correnti_ottiche)
                    risultato = CODICI_RESULT_COLLAUDO.OK
                    Return True
                End If
                risultato = CODICI_RESULT_COLLAUDO.ERR_OTTICHE
                LeggiCorrentiOttiche(correnti_ottiche)
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Closed-loop tuning of the four IR_TRASM channels with the reader empty. It reads their
    ''' voltages against the targets from parametri_calibra_a_vuoto and, while a channel is off
    ''' target, moves that channel's current towards the target and writes the currents back. It
    ''' succeeds only when all four are within ±1 on the same pass.
    ''' </summary>
    Private Function CalibrazioneSensoriIRTrasmAVuoto(ByRef risultato As CODICI_RESULT_COLLAUDO) As Boolean
        Dim num_ok As Integer = 0
        risultato = CODICI_RESULT_COLLAUDO.ERRORE
        For i As Integer = 0 To 15
            ' Restores the four targets on every pass, so values changed elsewhere cannot shift
            ' the loop's goal.
            If i = 1 Or i = 0 Or i = 11 Or i = 10 Then tensioni_calibrazione_sensori(i) = parametri_calibra_a_vuoto(i)
        Next
        If LeggiTensioniSensori(tensioni_sensori, 4) Then
            If LeggiCorrentiSensori(correnti_sensori) Then
                If LeggiStatoCalibrazione(stato_calibrazione_lettore) Then
                    If stato_calibrazione_lettore = CLettoreBanconote.LETTORE_CALIBRAZIONE_A_VUOTO Then
                        For i As Integer = 0 To 15
                            If i = 0 Or i = 1 Or i = 10 Or i = 11 Then
                                If TestaCompresoTra(tensioni_sensori(i), tensioni_calibrazione_sensori(i), 1, 1) Then
                                    num_ok += 1
                                Else
                                    ' Only currents above 0 and below 1000 are adjusted. A channel
                                    ' outside that band stays unchanged and keeps failing, so the
                                    ' countdown ends the run.
                                    If correnti_sensori(i) > 0 And correnti_sensori(i) < 1000 Then
                                        Dim delta As Integer = CInt(tensioni_sensori(i)) - tensioni_calibrazione_sensori(i)
                                        delta = Math.Abs(delta)
                                        ' The step is twice the error. For example, target 100
                                        ' read at 108 lowers the current by 16, while a reading of
                                        ' 103 gives 6, which is under 10 and so becomes 2.
                                        Dim passo As Integer = delta * 2
                                        If passo < 10 Or retry_calibrazioneIrTrasmAvuoto > 10 Then passo = 2
                                        If tensioni_sensori(i) > tensioni_calibrazione_sensori(i) Then
                                            correnti_sensori(i) -= passo
                                        Else
                                            correnti_sensori(i) += passo
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        ' num_ok counts only the four IR_TRASM channels, so 4 means every one of
                        ' them is within ±1 at once.
                        If num_ok >= 4 Then
                            ScriviNuovoMessaggioStatusBar(Color.White, Traduci(FRASI.CALIBRAZIONE_SENSORI_IN_CORSO, OPZIONI_TRADUCI_FRASE.AS_IT_IS) + vbCrLf + Traduci(FRASI.ATTENDERE_PREGO, OPZIONI_TRADUCI_FRASE.AS_IT_IS))
                            risultato = CODICI_RESULT_COLLAUDO.OK
                            Return True
                        End If
                        retry_calibrazioneIrTrasmAvuoto += 1
                        ScriviNuovoMessaggioStatusBar(Color.White, Traduci(FRASI.CALIBRAZIONE_SENSORI_IN_CORSO, OPZIONI_TRADUCI_FRASE.AS_IT_IS) + vbCrLf + Traduci(FRASI.ATTENDERE_PREGO, OPZIONI_TRADUCI_FRASE.AS_IT_IS))
                        ' The corrected currents are sent before returning False, so the next tick
                        ' measures the effect of this correction.
                        ScriviCorrentiSensori(correnti_sensori)
                    End If
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Monitors the reader's automatic sensor calibration with the sample card in. While the reader
    ''' is in LETTORE_CALIBRA_BANC_AUTO, it shows how many of the 16 sensors are within ±1 of target
    ''' and copies the present currents. The step ends when the reader itself reaches
    ''' LETTORE_CAMBIO_MISURA_IDLE or LETTORE_ATTESA_RIMOZIONE_CARTA, whatever the count.
    ''' </summary>
    Private Function CalibrazioneSensori(ByRef risultato As CODICI_RESULT_COLLAUDO) As Boolean
        risultato = CODICI_RESULT_COLLAUDO.ERRORE
        If LeggiTensioniSensori(tensioni_sensori, 4) Then
            If LeggiStatoCalibrazione(stato_calibrazione_lettore) Then
                If stato_calibrazione_lettore = CLettoreBanconote.LETTORE_CALIBRA_BANC_AUTO Then
                    Dim num_ok As Byte = 0
                    For i As Integer = 0 To 15
                        If TestaCompresoTra(tensioni_sensori(i), tensioni_calibrazione_sensori(i), 1, 1) Then
                            num_ok += 1
                        Else
                            If debug_on Then log.Msg("Attenzione: tensioni_sensori(" & i & ") = " & tensioni_sensori(i), True)
                        End If
                    Next
                    LeggiCorrentiSensori(correnti_sensori)
                    ScriviNuovoMessaggioStatusBar(Color.White, Traduci(FRASI.CALIBRAZIONE_SENSORI_IN_CORSO, OPZIONI_TRADUCI_FRASE.AS_IT_IS) & " " & num_ok & "/16" & vbCrLf & Traduci(FRASI.ATTENDERE_PREGO, OPZIONI_TRADUCI_FRASE.AS_IT_IS))
                Else
                    ' Any other phase gives ERR_SENSORI but still returns False, so Automa keeps
                    ' polling until the countdown ends the run.
                    If stato_calibrazione_lettore = CLettoreBanconote.LETTORE_CAMBIO_MISURA_IDLE Or stato_calibrazione_lettore = CLettoreBanconote.LETTORE_ATTESA_RIMOZIONE_CARTA Then
                        ScriviNuovoMessaggioStatusBar(Color.White, Traduci(FRASI.CALIBRAZIONE_SENSORI_IN_CORSO, OPZIONI_TRADUCI_FRASE.AS_IT_IS) & " 16/16" & vbCrLf & Traduci(FRASI.ATTENDERE_PREGO, OPZIONI_TRADUCI_FRASE.AS_IT_IS))
                        risultato = CODICI_RESULT_COLLAUDO.OK
                        Return True
                    End If
                    risultato = CODICI_RESULT_COLLAUDO.ERR_SENSORI
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' With the reader empty and in LETTORE_CALIBRAZIONE_A_VUOTO, takes 16 single readings and
    ''' stores each sensor's average as its new target. All 16 targets are replaced, including the
    ''' IR_TRASM ones.
    ''' </summary>
    Private Function CalibraSensoriAVuoto(ByRef risultato As CODICI_RESULT_COLLAUDO) As Boolean
        Dim somma(15) As UShort
        risultato = CODICI_RESULT_COLLAUDO.ERRORE
        If LeggiStatoCalibrazione(stato_calibrazione_lettore) Then
            If stato_calibrazione_lettore = CLettoreBanconote.LETTORE_CALIBRAZIONE_A_VUOTO Then
                Dim i, j As Integer
                For j = 0 To 15
                    LeggiTensioniSensori(tensioni_sensori, 1)
                    For i = 0 To 15
                        somma(i) += tensioni_sensori(i)
                    Next
                Next
                For i = 0 To 15
                    ' somma is a UShort, and 16 readings of up to 255 (4080) fit. The average is
                    ' rounded when stored, with halves going to the even value, so 1608 / 16 =
                    ' 100.5 is stored as 100.
                    tensioni_calibrazione_sensori(i) = somma(i) / 16
                Next
                risultato = CODICI_RESULT_COLLAUDO.OK
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Computes the factor allowed for the AF optic current: 1.5, 2 or 2.5 by sensitivity level,
    ''' but at least (I + 120) / I. The factor is rounded to two decimals, multiplied by 32,
    ''' truncated and capped at 255. Examples: I = 200 with MEDIA gives 2 → 64; I = 100 with
    ''' ALTA_DEF gives 2.2 → 70; I = 10 gives 13 → 255. An exception returns 53.
    ''' </summary>
    Public Function Calcola_Perc_Calib_AF(ByVal corrente_ottica_af As UShort) As Integer
        Try
            Dim perc As Double = 2
            Select Case prmConfig.livello_sens_af
                Case LIVELLI_SENSI_AF.ALTA_DEF
                    perc = 1.5
                Case LIVELLI_SENSI_AF.MEDIA
                    perc = 2
                Case LIVELLI_SENSI_AF.BASSA
                    perc = 2.5
            End Select
            If perc * corrente_ottica_af < corrente_ottica_af + 120 Then perc = (corrente_ottica_af + 120) / corrente_ottica_af
            perc = Math.Round(perc, 2)
            Dim dato As Integer
            Dim valore As Double = perc * 32
            dato = Int(valore)
            If dato > 255 Then dato = 255
            log.Msg("percmax=" & perc * 100 & "% ; dato_da_scrivere_in_flash=" & dato, True)
            Return dato
        Catch ex As Exception
            log.Ex("Calcola_Perc_Calib_Af", ex)
        End Try
        Return 53
    End Function

#End Region

#Region "DIAGNOSTICA SENSORI"

    ''' <summary>
    ''' Every step that is not transmissive counts as reflective.
    ''' </summary>
    Public Function IsPassoRiflettivo(ByVal passo As PASSI) As Boolean
        Return Not IsPassoTrasmissivo(passo)
    End Function

    ''' <summary>
    ''' Matches the member name, so only PASSI members whose names contain TRASM count. These are 0,
    ''' 1, 10 and 11.
    ''' </summary>
    Public Function IsPassoTrasmissivo(ByVal passo As PASSI) As Boolean
        If passo.ToString Like "*TRASM*" Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function IsPassoSensoreTop(ByVal passo As PASSI) As Boolean
        If passo.ToString Like "*TOP*" Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function IsPassoSensoreBottom(ByVal passo As PASSI) As Boolean
        Return Not IsPassoSensoreTop(passo)
    End Function

    ''' <summary>
    ''' In a reflective step the LED is on the same side as the sensor, and in a transmissive step
    ''' on the opposite side. For example, IR_TRASM_TOP_12 has its sensor on top and its LED on the
    ''' bottom.
    ''' </summary>
    Public Function IsPassoLedTop(ByVal passo As PASSI) As Boolean
        If IsPassoRiflettivo(passo) Then
            Return IsPassoSensoreTop(passo)
        Else
            Return Not IsPassoSensoreTop(passo)
        End If
    End Function

    Public Function IsPassoLedBottom(ByVal passo As PASSI) As Boolean
        Return Not IsPassoLedTop(passo)
    End Function

    ''' <summary>
    ''' Looks up the step in a 16-entry table and returns a zero-based DL index from 0 to 5. For
    ''' example, IR_RED_TOP_12_a (6) finds 1 and returns 0. The table must follow the order of
    ''' PASSI.
    ''' </summary>
    Public Function QualeDlPasso(ByVal passo As PASSI) As Integer
        Dim dl() As Integer = New Integer() {4, 4, 2, 2, 4, 4, 1, 1, 3, 3, 5, 5, 5, 5, 6, 6}
        Return dl(passo) - 1
    End Function

    ''' <summary>
    ''' Same lookup for the PD, giving a zero-based index from 0 to 2. For example, IR_RIFL_TOP_12_b
    ''' (4) finds 2 and returns 1.
    ''' </summary>
    Public Function QualePdPasso(ByVal passo As PASSI) As Integer
        Dim pd() As Integer = New Integer() {1, 1, 1, 1, 2, 2, 1, 1, 2, 2, 3, 3, 3, 3, 3, 3}
        Return pd(passo) - 1
    End Function

    ''' <summary>
    ''' Runs each PASSI step at a full and at a half current, marks the steps whose voltages or
    ''' ratio are out of range, and tries to trace the marked steps to a whole board, a single PD or
    ''' DL, or a board side. Findings go into objLettore.diagnostica and a message box. esito is 0
    ''' when nothing was found, 4 on a communication failure, 6 on findings and 2 after an
    ''' exception. Only esito 0 returns True.
    ''' </summary>
    Public Function DiagnosticaSensori(ByRef objMyLettore As CLettoreBanconote, ByRef esito As Long) As Boolean
        Dim trovato_componente, errore_sensore_top, errore_sensore_bottom As Boolean
        Dim count_pd_in_errore, count_dl_in_errore As Integer
        Dim tensione_piena, tensione_dimezzata As Byte
        Try
            esito = 2
            objLettore = objMyLettore
            Dim messaggio As String = ""
            Dim passo, lato As Integer
            Dim tensioni_piene(15) As Byte
            Dim tensioni_dimezzate(15) As Byte
            Dim correnti_piene(15) As UShort
            Dim correnti_dimezzate(15) As UShort
            ' Reflective steps use 1500 and transmissive steps 300. The half currents are 750 and
            ' 150.
            For passo = 0 To 15
                If IsPassoRiflettivo(passo) Then
                    correnti_piene(passo) = 1500
                Else
                    correnti_piene(passo) = 300
                End If
                correnti_dimezzate(passo) = correnti_piene(passo) / 2
            Next
            ' All full-current readings are taken before any half-current reading, with 50 between
            ' steps and 500 between the two runs.
            For passo = 0 To 15
                Aspetta(50)
                If objLettore.Tx_CCTalk_Test_Sensori_Seq_Predefinita(passo, correnti_piene(passo), tensione_piena) = False Then
                    log.Err("DiagnosticaSensori: Tx_CCTalk_Test_Sensori_Seq_Predefinita=false")
                    esito = 4
                    Return False
                End If
                tensioni_piene(passo) = tensione_piena
            Next
            Aspetta(500)
            For passo = 0 To 15
                Aspetta(50)
                If objLettore.Tx_CCTalk_Test_Sensori_Seq_Predefinita(passo, correnti_dimezzate(passo), tensione_dimezzata) = False Then
                    log.Err("DiagnosticaSensori: Tx_CCTalk_Test_Sensori_Seq_Predefinita=false")
                    esito = 4
                    Return False
                End If
                tensioni_dimezzate(passo) = tensione_dimezzata
            Next

            Dim passo_in_errore(15) As Boolean
            Dim count_passi_in_errore As Integer = 0
            Dim ratio_min As Double = 1.5
            Dim ratio_max As Double = 2.8
            Dim tensione_max As Double = 200
            Dim tensione_min As Double = 20
            Dim ratio(15) As Double
            ' A step fails if full/half is outside 1.5 to 2.8, or if either voltage is above 200
            ' or below 20. For example, 120/60 = 2.0 passes and 120/100 = 1.2 fails. A half
            ' voltage of 0 leaves the ratio at 0 but fails the minimum check anyway.
            For passo = 0 To 15
                Dim nome_passo As PASSI = passo
                If tensioni_dimezzate(passo) > 0 Then
                    ratio(passo) = tensioni_piene(passo) / tensioni_dimezzate(passo)
                    If ratio(passo) < ratio_min Or ratio(passo) > ratio_max Then passo_in_errore(passo) = True
                End If
                If tensioni_piene(passo) > tensione_max Or tensioni_dimezzate(passo) > tensione_max Then passo_in_errore(passo) = True
                If tensioni_piene(passo) < tensione_min Or tensioni_dimezzate(passo) < tensione_min Then passo_in_errore(passo) = True
                If passo_in_errore(passo) Then count_passi_in_errore += 1
                log.Msg((passo + 1) & ";" & nome_passo.ToString & ";" & tensioni_piene(passo) & ";" & tensioni_dimezzate(passo) & ";" & Math.Round(ratio(passo), 2) & ";" & IIf(passo_in_errore(passo), "ERRORE", "OK"), False)
            Next
            log.Msg("ratio: min=" & Math.Round(ratio.Min(), 2) & "; max" & Math.Round(ratio.Max(), 2), False)
            log.Msg("countPassiiInErrore=" & count_passi_in_errore, False)
            If count_passi_in_errore <= 0 Then
                esito = 0
                MostraMessageBox("OK, nessuna anomalia rilevata!", MessageBoxButtons.OK, MessageBoxIcon.Information, "")
                Return True
            End If

            esito = 6
            ' Only failed reflective steps mark a side, the side of their sensor. The later
            ' fallback uses these flags to name a side.
            For passo = 0 To 15
                If passo_in_errore(passo) And IsPassoRiflettivo(passo) Then
                    If IsPassoSensoreTop(passo) Then
                        errore_sensore_top = True
                    Else
                        errore_sensore_bottom = True
                    End If
                End If
            Next

            ' Counts steps whose ratio rounds to 1.0, meaning halving the current changed nothing.
            ' Index 0 is bottom and 1 is top. Transmissive steps count on both sides.
            Dim passi_ratio_uno(1) As Integer
            For passo = 0 To 15
                If Math.Round(ratio(passo), 1) = 1 Then
                    If IsPassoRiflettivo(passo) Then
                        lato = IIf(IsPassoSensoreBottom(passo), 0, 1)
                        passi_ratio_uno(lato) += 1
                    Else
                        passi_ratio_uno(0) += 1
                        passi_ratio_uno(1) += 1
                    End If
                End If
            Next
            ' Each side has 6 reflective steps plus the 4 transmissive ones that count on both
            ' sides, so 10 means every step touching that side showed no response.
            If passi_ratio_uno(0) = 10 Then
                objLettore.diagnostica.add(CLettoreBanconote.CODICI_DIAGNOSTICA_LETTORE.SCHEDINA_BOTTOM_OFF)
                trovato_componente = True
            End If
            If passi_ratio_uno(1) = 10 Then
                objLettore.diagnostica.add(CLettoreBanconote.CODICI_DIAGNOSTICA_LETTORE.SCHEDINA_TOP_OFF)
                trovato_componente = True
            End If

            ' Counts per side, component index and step type (0 reflective, 1 transmissive), both
            ' in total and failed. LEDs are grouped by LED side and photodiodes by sensor side.
            Dim dl_errori(1, 5, 1) As Integer
            Dim pd_errori(1, 2, 1) As Integer
            Dim dl_totali(1, 5, 1) As Integer
            Dim pd_totali(1, 2, 1) As Integer
            Dim dl_guasto(1, 5) As Boolean
            Dim pd_guasto(1, 2) As Boolean
            Dim indice As Integer
            Dim dl, pd, lato_led, lato_sensore, tipo As Integer
            Dim codice_pd, codice_dl As CLettoreBanconote.CODICI_DIAGNOSTICA_LETTORE
            For passo = 0 To 15
                dl = QualeDlPasso(passo)
                pd = QualePdPasso(passo)
                lato_led = IIf(IsPassoLedBottom(passo), 0, 1)
                lato_sensore = IIf(IsPassoSensoreBottom(passo), 0, 1)
                tipo = IIf(IsPassoRiflettivo(passo), 0, 1)
                dl_totali(lato_led, dl, tipo) += 1
                pd_totali(lato_sensore, pd, tipo) += 1
                If passo_in_errore(passo) Then
                    dl_errori(lato_led, dl, tipo) += 1
                    pd_errori(lato_sensore, pd, tipo) += 1
                End If
            Next

            ' A PD is marked faulty when, for both step types, its failed count equals its step
            ' count.
            For lato = 0 To 1
                For indice = 0 To 2
                    pd_guasto(lato, indice) = True
                    For tipo = 0 To 1
                        If pd_totali(lato, indice, tipo) <> pd_errori(lato, indice, tipo) Then pd_guasto(lato, indice) = False
                    Next
                    If pd_guasto(lato, indice) Then count_pd_in_errore += 1
                    log.Msg("PD" & (indice + 1) & ";" & IIf(lato = 1, "T", "B") & ";" & pd_totali(lato, indice, 0) & ";" & pd_errori(lato, indice, 0) & ";" & pd_totali(lato, indice, 1) & ";" & pd_errori(lato, indice, 1) & ";" & IIf(pd_guasto(lato, indice), "ERR", "OK"), False)
                Next
            Next

            ' Same rule for the DLs, across both sides and all six indices.
            For lato = 0 To 1
                For indice = 0 To 5
                    dl_guasto(lato, indice) = True
                    For tipo = 0 To 1
                        If dl_totali(lato, indice, tipo) <> dl_errori(lato, indice, tipo) Then dl_guasto(lato, indice) = False
                    Next
                    If dl_guasto(lato, indice) Then count_dl_in_errore += 1
                    messaggio = IIf(dl_guasto(lato, indice), "ERR", "OK")
                    log.Msg("DL" & (indice + 1) & ";" & IIf(lato = 1, "T", "B") & ";" & dl_totali(lato, indice, 0) & ";" & dl_errori(lato, indice, 0) & ";" & dl_totali(lato, indice, 1) & ";" & dl_errori(lato, indice, 1) & ";" & messaggio, False)
                Next
            Next
            log.Msg("countPdInErrore=" & count_pd_in_errore & "; countDLInErrore=" & count_dl_in_errore, False)

            ' A single part is named only when failures do not touch the reflective sensors of
            ' both sides, and either exactly one PD with at most one DL is faulty, or no PD and at
            ' least one DL is.
            Dim componente_singolo As Boolean = False
            If Not (errore_sensore_top And errore_sensore_bottom) Then
                If count_pd_in_errore = 1 And count_dl_in_errore < 2 Then
                    componente_singolo = True
                ElseIf count_pd_in_errore = 0 And count_dl_in_errore > 0 Then
                    componente_singolo = True
                End If
            End If
            If componente_singolo Then
                If count_pd_in_errore > 0 Then
                    For lato = 0 To 1
                        For indice = 0 To 2
                            If pd_guasto(lato, indice) Then
                                If lato = 0 Then
                                    codice_pd = CLettoreBanconote.CODICI_DIAGNOSTICA_LETTORE.SCHEDINA_BOTTOM_PD_1
                                Else
                                    codice_pd = CLettoreBanconote.CODICI_DIAGNOSTICA_LETTORE.SCHEDINA_TOP_PD_1
                                End If
                                ' The code is found by adding the index to SCHEDINA_BOTTOM_PD_1 or
                                ' SCHEDINA_TOP_PD_1, so the PD codes, and the DL codes below, must
                                ' stay consecutive in CODICI_DIAGNOSTICA_LETTORE.
                                objLettore.diagnostica.add(CType(codice_pd + indice, CLettoreBanconote.CODICI_DIAGNOSTICA_LETTORE))
                                trovato_componente = True
                            End If
                        Next
                    Next
                Else
                    For lato = 0 To 1
                        For indice = 0 To 5
                            If dl_guasto(lato, indice) Then
                                If lato = 0 Then
                                    codice_dl = CLettoreBanconote.CODICI_DIAGNOSTICA_LETTORE.SCHEDINA_BOTTOM_DL_1
                                Else
                                    codice_dl = CLettoreBanconote.CODICI_DIAGNOSTICA_LETTORE.SCHEDINA_TOP_DL_1
                                End If
                                objLettore.diagnostica.add(CType(codice_dl + indice, CLettoreBanconote.CODICI_DIAGNOSTICA_LETTORE))
                                trovato_componente = True
                            End If
                        Next
                    Next
                End If
            End If

            ' Without a named part, the result falls back to the whole reader when both sides or
            ' neither side showed reflective failures, and otherwise to the board on the failing
            ' side.
            If trovato_componente = False Then
                If errore_sensore_top And errore_sensore_bottom Then
                    objLettore.diagnostica.add(CLettoreBanconote.CODICI_DIAGNOSTICA_LETTORE.ANOMALIA)
                ElseIf Not errore_sensore_top And Not errore_sensore_bottom Then
                    objLettore.diagnostica.add(CLettoreBanconote.CODICI_DIAGNOSTICA_LETTORE.ANOMALIA)
                Else
                    If errore_sensore_top Then
                        objLettore.diagnostica.add(CLettoreBanconote.CODICI_DIAGNOSTICA_LETTORE.ANOMALIA_SCHEDINA_TOP)
                    Else
                        objLettore.diagnostica.add(CLettoreBanconote.CODICI_DIAGNOSTICA_LETTORE.ANOMALIA_SCHEDINA_BOTTOM)
                    End If
                End If
            End If
            ' The collected findings are listed in the message box one per line, with "+" turned
            ' into line breaks.
            messaggio = objLettore.diagnostica.to_string().Replace("+", vbCrLf)
            MostraMessageBox_Warning(messaggio, "")
            Return False
        Catch ex As Exception
            log.Ex("DiagnosticaSensori", ex)
            esito = 2
        End Try
        Return False
    End Function

#End Region

#Region "EVENTI FORM"

    Private Sub FormLettoreCalibrazione_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Closed by the operator (title bar) before CHIUDI_FORM: the steps already passed may have
        ' left OK, but the calibration did not end, as with ANNULLA.
        If stato_automa <> StatiCalibra.CHIUDI_FORM Then risultato = CODICI_RESULT_COLLAUDO.ABORT
        ' After Dispose, Timer1_Tick sees IsDisposed and leaves the timer off, so Automa stops
        ' running.
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Starts Automa and the LED refresh 100 after load. Each handler then re-arms its own timer at
    ''' 1.
    ''' </summary>
    Private Sub FormLettoreCalibrazione_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        LabelMsg.Text = ""
        ButtonOk.Enabled = False
        ButtonAnnulla.Enabled = True
        ButtonOk.Visible = True
        ButtonAnnulla.Visible = True
        ButtonOk.UseVisualStyleBackColor = True
        ButtonAnnulla.UseVisualStyleBackColor = True
        Me.Text = Traduci(FRASI.CALIBRAZIONE_FULL, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)
        ButtonAnnulla.Text = Traduci(FRASI.ANNULLA, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)
        Timer1.Interval = 100
        Timer1.Enabled = True
        Timer2.Interval = 100
        Timer2.Enabled = True
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' The timer is off while Automa runs, so ticks cannot pile up. It is re-armed at 1 so the
        ' next step runs as soon as the message loop allows, unless Automa closed the form.
        Timer1.Enabled = False
        Automa()
        Timer1.Interval = 1
        Timer1.Enabled = Not IsDisposed
    End Sub

    ''' <summary>
    ''' Both buttons are disabled until the next prompt, so one confirmation cannot be counted twice
    ''' or be followed by a cancel.
    ''' </summary>
    Private Sub ButtonOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonOk.Click
        flag_bottone_ok = True
        ButtonOk.Enabled = False
        ButtonOk.UseVisualStyleBackColor = True
        ButtonAnnulla.Enabled = False
    End Sub

    ''' <summary>
    ''' Only a flag is raised here. The cancel takes effect on the next Automa tick, after any step
    ''' already running has finished.
    ''' </summary>
    Private Sub ButtonAnnulla_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonAnnulla.Click
        ButtonAnnulla.Enabled = False
        ButtonAnnulla.UseVisualStyleBackColor = True
        ButtonOk.Enabled = False
        flag_req_stop = True
    End Sub

    ''' <summary>
    ''' Runs GestisciLed as often as the message loop allows, while the 500 cycle kept by timer_led
    ''' decides how often the colours actually change.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        Timer2.Enabled = False
        GestisciLed()
        Timer2.Interval = 1
        Timer2.Enabled = True
    End Sub

#End Region

#Region "LED"

    ''' <summary>
    ''' Only stores the request. The check boxes change on GestisciLed's next cycle.
    ''' </summary>
    Private Sub SetLed(ByVal stato_desiderato As LED_STATUS)
        On Error Resume Next
        stato_led = stato_desiderato
    End Sub

    ''' <summary>
    ''' Every cycle clears all four boxes to white and then paints the current mode. passo_led goes
    ''' round from 1 to 4, and the static locals keep it and the timer between calls.
    ''' </summary>
    Private Sub GestisciLed()
        On Error Resume Next
        Static timer_led As New CMyCrono
        Static passo_led As Integer = 1
        If timer_led.TimeoutExpired() Then
            CheckBox1.BackColor = Color.White
            CheckBox2.BackColor = Color.White
            CheckBox3.BackColor = Color.White
            CheckBox4.BackColor = Color.White
            Select Case stato_led
                Case LED_STATUS.PULSE_ALL
                    ' Yellow on odd steps and white on even ones, so PULSE_ALL blinks all four
                    ' boxes once every two cycles.
                    If passo_led Mod 2 <> 0 Then
                        CheckBox1.BackColor = Color.Yellow
                        CheckBox2.BackColor = Color.Yellow
                        CheckBox3.BackColor = Color.Yellow
                        CheckBox4.BackColor = Color.Yellow
                    End If
                Case LED_STATUS.ROTATE
                    ' One box per step, moving from CheckBox1 to CheckBox4 and back, so ROTATE
                    ' shows a running light.
                    Select Case passo_led
                        Case 1
                            CheckBox1.BackColor = Color.SteelBlue
                        Case 2
                            CheckBox2.BackColor = Color.SteelBlue
                        Case 3
                            CheckBox3.BackColor = Color.SteelBlue
                        Case 4
                            CheckBox4.BackColor = Color.SteelBlue
                    End Select
                Case LED_STATUS.ON_GREEN
                    CheckBox1.BackColor = Color.Green
                    CheckBox2.BackColor = Color.Green
                    CheckBox3.BackColor = Color.Green
                    CheckBox4.BackColor = Color.Green
                Case LED_STATUS.ON_RED
                    CheckBox1.BackColor = Color.Red
                    CheckBox2.BackColor = Color.Red
                    CheckBox3.BackColor = Color.Red
                    CheckBox4.BackColor = Color.Red
            End Select
            ' The step advances in every mode, so switching to ROTATE starts from wherever the
            ' count stands.
            passo_led += 1
            If passo_led > 4 Then
                passo_led = 1
            End If
            timer_led.Timeout(500)
        End If
    End Sub

#End Region

End Class
