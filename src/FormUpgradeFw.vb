' Runs a modal dialog that flashes firmware into a device over a CMyCCTalk serial link, either
' straight through the device monitor (.u19 files) or as tunnelled factory commands (.hex or .DAT1
' files). StartUpgradeFwMain and StartUpgradeFwTunnel copy their arguments into fields and call
' ShowDialog. Timer1_Tick then advances one of two state machines by one step per tick until a
' CHIUDI_FORM state closes the form. Both machines load the file into linesUpg, compare the device
' CRC with one stored per file name in ConfigUpgrade.ini, send one line per tick, and re-read the
' CRC to check or save it. The outcome travels back through the risultato field.
Imports System.IO

''' <summary>
''' Each instance serves one ShowDialog call, because FormClosed disposes the form. StartUpgrade
''' reads the result fields after the dialog returns, and those fields stay readable after disposal.
''' </summary>
Public Class FormUpgradeFw
    ''' <summary>
    ''' Picks which automaton Timer1_Tick drives and how Form_Load builds the window title.
    ''' </summary>
    Private Enum CHI_AGGIORNARE
        DISPOSITIVO_MAIN = 0
        DISPOSITIVO_IN_TUNNEL = 1
    End Enum
    ''' <summary>
    ''' Outcome handed back to the caller. It is ERRORE until FINE_OK sets OK. ABORT is set only by
    ''' FINE_ABORT, which is reached through the abort button.
    ''' </summary>
    Public Enum RISULTATO_UPGRADE
        OK = 0
        ERRORE
        ERRORE_COMUNICAZIONE
        ERRORE_SERIALE
        ERRORE_IMPOSTAZIONI
        ERRORE_CRC
        ABORT
    End Enum
    ''' <summary>
    ''' States of the direct monitor upgrade, roughly in the order of the normal path. Each failure
    ''' goes to FINE_ERROR, and every end state moves on to CHIUDI_FORM.
    ''' </summary>
    Private Enum STATI_AUTOMA_UPG_MAIN
        IDLE = 0
        START
        LOAD_FILE
        APRO_SERIALE
        POWER_ON
        VERIFICO_CRC
        TX_START_UPGRADE
        TX_CAMBIA_BAUD
        TX_NEXT_LINE
        TX_REBOOT
        END_POWER_OFF
        END_POWER_ON
        END_POWER_ON_ERROR
        RILEGGO_CRC
        FINE_OK
        FINE_ERROR
        FINE_ABORT
        CHIUDI_FORM
    End Enum
    ''' <summary>
    ''' States of the tunnel upgrade. It has no baud switch and no power cycle at the end, and it
    ''' ends with a device reset instead.
    ''' </summary>
    Private Enum STATI_AUTOMA_UPG_TUNNEL
        IDLE = 0
        START
        LOAD_FILE
        APRO_SERIALE
        STATI_AUTOMA_UPG_MAIN
        POWER_ON
        INIT_COMUNICAZIONE
        VERIFICO_CRC
        LEGGO_VERSIONE_ATTUALE
        GO_TO_MONITOR
        TX_NEXT_LINE
        TX_REBOOT
        RILEGGO_CRC
        FINE_OK
        FINE_ERROR
        FINE_ABORT
        CHIUDI_FORM
    End Enum
    ''' <summary>
    ''' In the code shown, LETTORE is the only value that changes steps of the main automaton, and
    ''' STACKER is the only one that changes tunnel steps. Any other value takes the default path.
    ''' </summary>
    Public Enum TIPOLOGIA_DISPOSITIVO_DA_AGGIORNARE
        NON_LO_SO = 0
        LETTORE
        HOPPER
        STACKER
        SEPARATORE
    End Enum
    ''' <summary>
    ''' INI file next to the executable. It maps each firmware file name to the CRC the device
    ''' reported after that file was flashed.
    ''' </summary>
    Private FILE_CONFIG_UPGRADE As String = Application.StartupPath + "\ConfigUpgrade.ini"
    ''' <summary>
    ''' Written by the automaton while it runs and read by StartUpgrade once ShowDialog returns.
    ''' </summary>
    Private risultato As RISULTATO_UPGRADE
    ''' <summary>
    ''' Set only in the main automaton's TX_START_UPGRADE state. StartUpgrade passes it back as
    ''' flag_upgrade_eseguito when the run ends OK.
    ''' </summary>
    Private flag_upgrade_avviato As Boolean
    Private chi_devo_aggiornare As CHI_AGGIORNARE
    Private nome_file_upgrade As String
    ''' <summary>
    ''' Inverse of the caller's "only if necessary" option. When true, a matching CRC does not skip
    ''' the upgrade, and the CRC read after flashing is saved instead of being checked.
    ''' </summary>
    Private flag_aggiorna_sempre As Boolean
    ''' <summary>
    ''' Main path only. It decides whether TX_CAMBIA_BAUD moves the monitor and the port to 38400
    ''' before the lines are sent.
    ''' </summary>
    Private flag_cambia_baud_38400 As Boolean
    ''' <summary>
    ''' When true, Save_Crc_File reports success without writing, so the INI keeps its previous
    ''' contents.
    ''' </summary>
    Public disable_save_config As Boolean

    ''' <summary>
    ''' CRC stored for the current file, loaded in VERIFICO_CRC. RILEGGO_CRC compares against it, so
    ''' it must survive the states in between.
    ''' </summary>
    Private crc_file As String
    ''' <summary>
    ''' Lines of the firmware file, one array element per line sent. Both automata fill it in
    ''' LOAD_FILE, which rejects an empty array.
    ''' </summary>
    Private linesUpg() As String
    ''' <summary>
    ''' Index of the next line to send. Tx_CCTalk_Tunnel_Write_Next_Line reads linesUpg(indiceLinea)
    ''' directly, so the automaton must set it before each call.
    ''' </summary>
    Private indiceLinea As Integer
    Private numero_linee_tot As Integer
    ''' <summary>
    ''' Copied from indiceLinea after each send attempt. Timer1_Tick uses it for the progress bar
    ''' and the counter label.
    ''' </summary>
    Private numero_linee_trasmesse As Integer = 0
    Private objCCTalk As CMyCCTalk
    ''' <summary>
    ''' Monitor reply byte that ends the main line transfer at once, without the usual retries.
    ''' </summary>
    Private Const MONITOR_ANSWER_UPG_FILE_MISMATCH As Integer = &H31
    ''' <summary>
    ''' Shared pause timer. AutomaPausa arms it, and each tick skips its step until TimeoutExpired
    ''' reports true.
    ''' </summary>
    Dim rolexPausa As New CMyCrono
    ''' <summary>
    ''' Set in START. Timer1_Tick uses it to show the abort button and to spin the LED control.
    ''' </summary>
    Private flag_running As Boolean
    ''' <summary>
    ''' Raised by StartUpgrade before ShowDialog. The next tick forces the automaton into START,
    ''' which clears the flag.
    ''' </summary>
    Private flag_req_start As Boolean
    ''' <summary>
    ''' Raised by the abort button. The automaton turns it into FINE_ABORT on the next tick.
    ''' </summary>
    Private flag_req_stop As Boolean
    ''' <summary>
    ''' Retry counter shared by several states. Each state that uses it resets it on entry or after
    ''' a success, so counts never carry over between states.
    ''' </summary>
    Private retry_automa As Integer
    ''' <summary>
    ''' TX_NEXT_LINE fails once the counter exceeds this value, so a line gets four attempts in a
    ''' row before the run ends.
    ''' </summary>
    Private Const MAX_RETRY_TX_NEXT_LINE As Integer = 3
    Private Const MAX_RETRY_TX_CAMBIA_A_38400 As Integer = 3
    ''' <summary>
    ''' LED control created in code. Form_Load places it under the abort button.
    ''' </summary>
    Private objSpione As New UserControlLed
    Private tipo_dispositivo_da_aggiornare As TIPOLOGIA_DISPOSITIVO_DA_AGGIORNARE

    ''' <summary>
    ''' Extension of the tunnel upgrade file. LOAD_FILE uses it to choose between encrypted and
    ''' plain reading, and it is passed on to the line writer.
    ''' </summary>
    Private tipo_file_aggiornamento As String

    ''' <summary>
    ''' Direct upgrade entry point. It forwards everything to StartUpgrade with DISPOSITIVO_MAIN and
    ''' returns True only when the result is OK.
    ''' </summary>
    Public Function StartUpgradeFwMain(ByVal nome_file_u19 As String, ByRef objMyCCTalk As CMyCCTalk, ByRef result As RISULTATO_UPGRADE, Optional ByVal flag_aggiorna_solo_se_necessario As Boolean = True, Optional ByVal flag_aggiorna_a_38400 As Boolean = True, Optional ByVal tipo_device_da_aggiornare As TIPOLOGIA_DISPOSITIVO_DA_AGGIORNARE = TIPOLOGIA_DISPOSITIVO_DA_AGGIORNARE.LETTORE, Optional ByRef flag_upgrade_eseguito As Boolean = False) As Boolean
        Return StartUpgrade(nome_file_u19, objMyCCTalk, result, flag_aggiorna_solo_se_necessario, CHI_AGGIORNARE.DISPOSITIVO_MAIN, flag_aggiorna_a_38400, tipo_device_da_aggiornare, flag_upgrade_eseguito)
    End Function
    ''' <summary>
    ''' Tunnel entry point. The 38400 switch is always off here because the tunnel automaton never
    ''' changes baud during the transfer.
    ''' </summary>
    Public Function StartUpgradeFwTunnel(ByVal nome_file_u19 As String, ByRef objMyCCTalk As CMyCCTalk, ByRef result As RISULTATO_UPGRADE, Optional ByVal flag_aggiorna_solo_se_necessario As Boolean = True, Optional ByVal tipo_device_da_aggiornare As TIPOLOGIA_DISPOSITIVO_DA_AGGIORNARE = TIPOLOGIA_DISPOSITIVO_DA_AGGIORNARE.STACKER, Optional ByRef flag_upgrade_eseguito As Boolean = False) As Boolean
        Return StartUpgrade(nome_file_u19, objMyCCTalk, result, flag_aggiorna_solo_se_necessario, CHI_AGGIORNARE.DISPOSITIVO_IN_TUNNEL, False, tipo_device_da_aggiornare, flag_upgrade_eseguito)
    End Function

    ''' <summary>
    ''' Stores all run parameters in fields, because the automata run later from Timer1_Tick and
    ''' take no arguments. It then blocks in ShowDialog until CHIUDI_FORM closes the form.
    ''' </summary>
    Private Function StartUpgrade(ByVal nome_file_u19 As String, ByRef objMyCCTalk As CMyCCTalk, ByRef result As RISULTATO_UPGRADE, Optional ByVal flag_aggiorna_solo_se_necessario As Boolean = True, Optional ByVal chi As CHI_AGGIORNARE = CHI_AGGIORNARE.DISPOSITIVO_MAIN, Optional ByVal flag_aggiorna_a_38400 As Boolean = True, Optional ByVal tipo_device_da_aggiornare As TIPOLOGIA_DISPOSITIVO_DA_AGGIORNARE = TIPOLOGIA_DISPOSITIVO_DA_AGGIORNARE.LETTORE, Optional ByRef flag_upgrade_eseguito As Boolean = False) As Boolean
        Try
            ' Preset so that an exception before or during ShowDialog still returns ERRORE to the
            ' caller.
            result = RISULTATO_UPGRADE.ERRORE
            nome_file_upgrade = nome_file_u19
            chi_devo_aggiornare = chi
            objCCTalk = objMyCCTalk
            flag_aggiorna_sempre = Not flag_aggiorna_solo_se_necessario
            flag_cambia_baud_38400 = flag_aggiorna_a_38400
            tipo_dispositivo_da_aggiornare = tipo_device_da_aggiornare
            flag_upgrade_eseguito = False
            flag_upgrade_avviato = False
            ' Must be raised before ShowDialog. Without it, the Static state left in the automaton
            ' would not be forced back to START.
            flag_req_start = True
            flag_req_stop = False
            risultato = RISULTATO_UPGRADE.ERRORE
            ' Blocks here while the timer ticks drive the whole upgrade on the UI thread.
            Me.ShowDialog()
            ' An upgrade counts as done only if one was started and the run ended OK. A run that
            ' skipped flashing because the CRC matched reports False.
            If risultato = RISULTATO_UPGRADE.OK Then
                flag_upgrade_eseguito = flag_upgrade_avviato
            End If
            result = risultato
            If result = RISULTATO_UPGRADE.OK Then
                Return True
            End If
        Catch ex As Exception
            log.Ex("StartUpgrade", ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Non-blocking pause. It returns at once, and the automaton then idles on the following ticks
    ''' until msec have passed.
    ''' </summary>
    Private Sub AutomaPausa(ByVal msec As Integer)
        rolexPausa.Timeout(msec)
    End Sub
    ''' <summary>
    ''' Writes the CRC under key "crc" in a section named after the upgrade file. It returns False
    ''' only when the INI access throws.
    ''' </summary>
    Private Function Save_Crc_File(ByVal crc As String) As Boolean
        Try
            If disable_save_config Then
                log.Msg("disable_save_config=" & disable_save_config, True)
                Return True
            End If
            ' The section uses only the file name, trimmed and in lower case. For example,
            ' "C:\fw\Reader.u19" becomes section "reader.u19", so the same file taken from another
            ' folder shares one stored CRC.
            Dim s As String = Path.GetFileName(nome_file_upgrade)
            s = s.Trim.ToLower
            Dim objIniFile As New cIniFiles(FILE_CONFIG_UPGRADE)
            objIniFile.WriteString(s, "crc", crc)
            Return True
        Catch ex As Exception
            log.Ex("Save_Crc_File", ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Reads the CRC saved for the current file, using the same section naming as Save_Crc_File. It
    ''' returns an empty string when nothing is stored or the read throws.
    ''' </summary>
    Private Function Load_Crc_File() As String
        Try
            Dim s As String = Path.GetFileName(nome_file_upgrade)
            s = s.Trim.ToLower
            Dim objIniFile As New cIniFiles(FILE_CONFIG_UPGRADE)
            Return objIniFile.GetString(s, "crc", "")
        Catch ex As Exception
            log.Ex("Load_Config_File_Crc", ex)
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Powers the device by raising RTS. The wait in milliseconds is handed on to SetRtsEnable.
    ''' </summary>
    Private Function PowerOn(ByVal attesa_dopo_power_on_msec As Integer) As Boolean
        Return objCCTalk.SetRtsEnable(True, attesa_dopo_power_on_msec)
    End Function
    ''' <summary>
    ''' Removes power by dropping RTS, with the given wait handed on to SetRtsEnable.
    ''' </summary>
    Private Function PowerOff(ByVal attesa_dopo_power_off_msec As Integer) As Boolean
        Return objCCTalk.SetRtsEnable(False, attesa_dopo_power_off_msec)
    End Function
    ''' <summary>
    ''' Changes only the local port speed; the device is not told about it.
    ''' </summary>
    Private Function SettaBaudSeriale(ByVal baud As Integer) As Boolean
        Return objCCTalk.ComSetBaudRate(baud)
    End Function
    ''' <summary>
    ''' One step of the direct upgrade per call. Timer1_Tick calls it repeatedly. The normal path is
    ''' START, LOAD_FILE, APRO_SERIALE, POWER_ON, VERIFICO_CRC, TX_START_UPGRADE, TX_CAMBIA_BAUD,
    ''' TX_NEXT_LINE once per line, TX_REBOOT, END_POWER_OFF, END_POWER_ON, RILEGGO_CRC, FINE_OK and
    ''' finally CHIUDI_FORM.
    ''' </summary>
    Private Sub AutomaUpgMain()
        ' Static locals keep the state between ticks. The copy in stato_automa_upg_old makes each
        ' state change get logged only once.
        Static stato_automa_upg As STATI_AUTOMA_UPG_MAIN
        Static stato_automa_upg_old As STATI_AUTOMA_UPG_MAIN
        Try
            ' A start request takes priority over a stop. A stop replaces the current state with
            ' FINE_ABORT even while a pause is running, and that state takes effect once the pause
            ' has expired.
            If flag_req_start Then
                stato_automa_upg = STATI_AUTOMA_UPG_MAIN.START
            ElseIf flag_req_stop Then
                log.Msg("ATTENZIONE! flag_req_stop=true", True)
                flag_req_stop = False
                stato_automa_upg = STATI_AUTOMA_UPG_MAIN.FINE_ABORT
            End If
            Dim flag_debug As Boolean = False
            If stato_automa_upg_old <> stato_automa_upg Then
                log.Msg("Automa Upgrade: stato=" + stato_automa_upg.ToString, True)
                flag_debug = True
                stato_automa_upg_old = stato_automa_upg
            End If

            ' A new start cancels any pause left over from a previous run, so START runs on the
            ' very first tick.
            If flag_req_start Then
                rolexPausa.Timeout(0)
            End If
            If (Not rolexPausa.TimeoutExpired()) Then
                Return
            End If
            Select Case stato_automa_upg
                ' IDLE is the default value of the Static state and only waits for a start
                ' request.
                Case STATI_AUTOMA_UPG_MAIN.IDLE
                    flag_running = False
                    If flag_req_start Then
                        stato_automa_upg = STATI_AUTOMA_UPG_MAIN.START
                    End If
                    numero_linee_tot = 0
                ' Clears the per-run values. Setting risultato back to ERRORE means only FINE_OK
                ' can produce OK.
                Case STATI_AUTOMA_UPG_MAIN.START
                    log.Msg("--> Start upgrade", True)
                    log.Msg("nome_file upgrade = " + nome_file_upgrade, True)
                    flag_running = True
                    LabelMsg.Text = ""
                    crc_file = ""
                    flag_req_start = False
                    flag_req_stop = False
                    stato_automa_upg = STATI_AUTOMA_UPG_MAIN.LOAD_FILE
                    risultato = RISULTATO_UPGRADE.ERRORE
                Case STATI_AUTOMA_UPG_MAIN.LOAD_FILE
                    Dim errore As Boolean = False
                    ' File errors end the run with ERRORE_IMPOSTAZIONI before the port or the
                    ' device is touched.
                    If Not File.Exists(nome_file_upgrade) Then
                        errore = True
                        log.Err("File upgrade " + nome_file_upgrade + " non esiste!")
                    End If
                    If Not errore Then
                        Dim exte As String = Path.GetExtension(nome_file_upgrade)
                        ' Only the exact extension ".u19" is accepted on this path.
                        If exte <> ".u19" Then
                            errore = True
                            log.Err("File upgrade non di tipo .u19!")
                        End If
                    End If
                    If Not errore Then
                        linesUpg = Nothing
                        ' Every line of the file becomes one transfer step. numero_linee_tot also
                        ' feeds the progress bar.
                        linesUpg = File.ReadAllLines(nome_file_upgrade)
                        numero_linee_tot = 0
                        numero_linee_trasmesse = 0
                        If Not IsNothing(linesUpg) Then
                            If linesUpg.GetLength(0) > 0 Then
                                numero_linee_tot = linesUpg.GetLength(0)
                                log.Msg("numero_linee_tot=" & numero_linee_tot, True)
                            Else
                                log.Err("File upgrade vuoto!")
                                errore = True
                            End If
                        Else
                            log.Err("File upgrade non valido (nothing)!")
                            errore = True
                        End If
                    End If
                    If errore Then
                        risultato = RISULTATO_UPGRADE.ERRORE_IMPOSTAZIONI
                        stato_automa_upg = STATI_AUTOMA_UPG_MAIN.FINE_ERROR
                    Else
                        stato_automa_upg = STATI_AUTOMA_UPG_MAIN.APRO_SERIALE
                    End If
                Case STATI_AUTOMA_UPG_MAIN.APRO_SERIALE
                    Dim errore As Boolean = False
                    ' The port is opened at 9600 only if it is closed. The speed is then set to
                    ' 9600 in every case, because an open port may still be at 38400.
                    If Not objCCTalk.ComIsOpen Then
                        If Not objCCTalk.ComOpen(0, 9600, True, False) Then
                            errore = True
                            log.Err("objCCTalk.ComOpen=false")
                        End If
                    End If
                    If Not errore Then
                        If Not objCCTalk.ComSetBaudRate(9600) Then
                            errore = True
                            log.Err("objCCTalk.ComSetBaudRate=false")
                        End If
                    End If
                    If errore Then
                        risultato = RISULTATO_UPGRADE.ERRORE_SERIALE
                        stato_automa_upg = STATI_AUTOMA_UPG_MAIN.FINE_ERROR
                    Else
                        stato_automa_upg = STATI_AUTOMA_UPG_MAIN.POWER_ON
                    End If
                Case STATI_AUTOMA_UPG_MAIN.POWER_ON
                    ' A failure to raise RTS ends the run with ERRORE_SERIALE.
                    If PowerOn(250) Then
                        stato_automa_upg = STATI_AUTOMA_UPG_MAIN.VERIFICO_CRC
                    Else
                        risultato = RISULTATO_UPGRADE.ERRORE_SERIALE
                        stato_automa_upg = STATI_AUTOMA_UPG_MAIN.FINE_ERROR
                    End If
                ' Decides whether flashing is needed. If the device CRC differs from the stored
                ' one, including when none is stored, or if the update is forced, the run goes to
                ' TX_START_UPGRADE. Otherwise it goes straight to FINE_OK.
                Case STATI_AUTOMA_UPG_MAIN.VERIFICO_CRC
                    Dim errore As Boolean = False
                    ' For LETTORE only, the device is first moved to 9600 and to the checksum
                    ' protocol before the CRC query.
                    If tipo_dispositivo_da_aggiornare = TIPOLOGIA_DISPOSITIVO_DA_AGGIORNARE.LETTORE Then
                        If Not Tx_CCTalk_Cambia_Baud(9600, True) Then
                            log.Err("Tx_CCTalk_Cambia_Baud=false")
                            errore = True
                        End If
                        If Not errore Then
                            If Not Tx_CCTalk_Set_Protocollo_Con_Chksum() Then
                                log.Err("Tx_CCTalk_Set_Protocollo_Con_Chksum=false")
                                errore = True
                            End If
                        End If
                    End If
                    If Not errore Then
                        crc_file = Load_Crc_File()
                        Dim sMyCrc As String = ""
                        If Tx_CCTalk_Calculate_Crc_Applicazione(sMyCrc) Then
                            log.Msg("Crc dispositivo = 0x" + sMyCrc, True)
                            If sMyCrc.Trim.Length <= 0 Then
                                errore = True
                                log.Err("Tx_CCTalk_Calculate_Crc_Applicazione: sMyCrc=" & sMyCrc)
                            Else
                                If flag_aggiorna_sempre Then
                                    log.Msg("Attenzione: flag_aggiorna_sempre=true", True)
                                End If
                                ' The comparison is plain string equality against the four hex
                                ' digits built by Tx_CCTalk_Calculate_Crc_Applicazione.
                                If (sMyCrc <> crc_file) Or flag_aggiorna_sempre Then
                                    stato_automa_upg = STATI_AUTOMA_UPG_MAIN.TX_START_UPGRADE
                                Else
                                    log.Msg("Upgrade non necessario!", True)
                                    stato_automa_upg = STATI_AUTOMA_UPG_MAIN.FINE_OK
                                End If
                            End If
                        Else
                            log.Err("Tx_CCTalk_Calculate_Crc_Applicazione=false")
                            errore = True
                        End If
                    End If
                    ' A failure in this state does not end the run. The automaton carries on to
                    ' TX_START_UPGRADE, so a device that cannot report its CRC is flashed anyway.
                    If errore Then
                        stato_automa_upg = STATI_AUTOMA_UPG_MAIN.TX_START_UPGRADE
                        log.Msg("Provo a continuare... ", True)
                    End If

                ' Gets the device into its monitor. Afterwards the port runs at 9600 on every path
                ' that reaches TX_CAMBIA_BAUD.
                Case STATI_AUTOMA_UPG_MAIN.TX_START_UPGRADE
                    ' Set before the command is sent, so it is true for any run that got this far.
                    flag_upgrade_avviato = True
                    retry_automa = 0
                    If Tx_CCTalk_Cmd_Upgrade() Then
                        Aspetta(500)
                        Dim sScheda As String = ""
                        ' The monitor version is only logged; a failure here does not change the
                        ' path.
                        If Tx_Monitor_V(sScheda, 3) Then
                            log.Msg("Tx_Monitor_V: sScheda=" + sScheda, True)
                        Else
                            log.Err("Tx_Monitor_V=false")
                        End If
                        stato_automa_upg = STATI_AUTOMA_UPG_MAIN.TX_CAMBIA_BAUD
                    Else
                        log.Err("Tx_CCTalk_Cmd_Upgrade: failed!")
                        ' If the upgrade command gets no positive answer, the device is probed in
                        ' case it already sits in its monitor: first at 9600, then at 38400. Only
                        ' if neither answers does the run end with ERRORE_COMUNICAZIONE.
                        If Tx_Monitor_X(5, 100) Then
                            log.Msg("Ok, era già in monitor (a 9600)", True)
                            stato_automa_upg = STATI_AUTOMA_UPG_MAIN.TX_CAMBIA_BAUD
                            AutomaPausa(250)
                        Else
                            If SettaBaudSeriale(38400) Then
                                If Tx_Monitor_X(5, 100) Then
                                    log.Msg("Ok, era già in monitor (a 38400)", True)
                                    AutomaPausa(250)
                                    ' After a reply at 38400, the port goes back to 9600 so that
                                    ' TX_CAMBIA_BAUD starts from the same port speed as on the
                                    ' normal path.
                                    If SettaBaudSeriale(9600) Then
                                        stato_automa_upg = STATI_AUTOMA_UPG_MAIN.TX_CAMBIA_BAUD
                                    Else
                                        risultato = RISULTATO_UPGRADE.ERRORE_SERIALE
                                        log.Err("comunicazione.SettaBaudSeriale(9600): failed")
                                        stato_automa_upg = STATI_AUTOMA_UPG_MAIN.FINE_ERROR
                                    End If
                                Else
                                    log.Err("comunicazione.Tx_Monitor_X: failed")
                                    risultato = RISULTATO_UPGRADE.ERRORE_COMUNICAZIONE
                                    stato_automa_upg = STATI_AUTOMA_UPG_MAIN.FINE_ERROR
                                End If
                            Else
                                log.Err("comunicazione.SettaBaudSeriale(38400): failed")
                                risultato = RISULTATO_UPGRADE.ERRORE_SERIALE
                                stato_automa_upg = STATI_AUTOMA_UPG_MAIN.FINE_ERROR
                            End If
                        End If
                    End If
                Case STATI_AUTOMA_UPG_MAIN.TX_CAMBIA_BAUD
                    ' Here ok is True when the baud switch succeeds or is skipped, and False
                    ' when it fails. True leads on to TX_NEXT_LINE. False stays in this state and
                    ' retries on the next tick, for MAX_RETRY_TX_CAMBIA_A_38400 = 3 attempts in
                    ' all.
                    Dim ok As Boolean = True
                    ' The monitor is asked to switch first, and the port follows only after a
                    ' positive reply, so the two ends never run at different speeds while a
                    ' command is pending.
                    If flag_cambia_baud_38400 Then
                        Aspetta(100)
                        If Tx_Monitor_Baud38400(5, 100) Then
                            log.Msg("comunicazione.Tx_Monitor_Baud38400: ok!", True)
                            If SettaBaudSeriale(38400) Then
                            Else
                                log.Err("SettaBaudSeriale(38400): failed!")
                                risultato = RISULTATO_UPGRADE.ERRORE_SERIALE
                                ok = False
                            End If
                        Else
                            log.Err("Tx_Monitor_Baud38400(38400): failed!")
                            risultato = RISULTATO_UPGRADE.ERRORE_COMUNICAZIONE
                            ok = False
                        End If
                    Else
                        log.Msg("Attenzione! flag_cambia_baud_38400=" & flag_cambia_baud_38400, True)
                    End If
                    If ok Then
                        ' Index and retry counter start from zero for the line transfer.
                        indiceLinea = 0
                        retry_automa = 0
                        stato_automa_upg = STATI_AUTOMA_UPG_MAIN.TX_NEXT_LINE
                    Else
                        log.Err("retry_automa=" & retry_automa)
                        retry_automa += 1
                        If retry_automa >= MAX_RETRY_TX_CAMBIA_A_38400 Then
                            stato_automa_upg = STATI_AUTOMA_UPG_MAIN.FINE_ERROR
                        End If
                    End If
                ' Sends one line per tick and waits up to 3000 ms for the monitor reply. After the
                ' last line it moves to TX_REBOOT.
                Case STATI_AUTOMA_UPG_MAIN.TX_NEXT_LINE
                    Dim bufferTx() As Byte = New Byte(1) {}
                    ' The first two characters of the line go out as raw character codes, and
                    ' every later pair of hex digits becomes one byte. An empty line makes Asc
                    ' throw, and the Catch then ends the run.
                    bufferTx(0) = Asc(Mid(linesUpg(indiceLinea), 1, 1))
                    bufferTx(1) = Asc(Mid(linesUpg(indiceLinea), 2, 1))
                    Dim c As Integer = 2
                    ' For example, the line "AB0A1B" (length 6) gives x = 3 and 5, so the bytes
                    ' are the codes of A and B, then 10 and 27. In a line of odd length, the last
                    ' character is not sent.
                    For x As Integer = 3 To (Len(linesUpg(indiceLinea)) - 1) Step 2
                        ReDim Preserve bufferTx(UBound(bufferTx) + 1)
                        bufferTx(c) = Val("&h" + Mid(linesUpg(indiceLinea), x, 2))
                        c += 1
                    Next
                    Dim answer_upg_file As Byte = 0
                    ' answer_upg_file receives the monitor's last reply byte even when the line is
                    ' refused, so a file mismatch can be told apart from a plain failure.
                    If Tx_Monitor_Next_Line_Upg(bufferTx, answer_upg_file) Then
                        retry_automa = 0
                        indiceLinea += 1
                        ' The last valid index is UBound. With 1000 lines, a success on index 999
                        ' makes indiceLinea 1000, which is above 999, so the state becomes
                        ' TX_REBOOT.
                        If indiceLinea > UBound(linesUpg) Then
                            stato_automa_upg = STATI_AUTOMA_UPG_MAIN.TX_REBOOT
                        End If
                        ' Logs progress every 250 lines and once at the end.
                        If (indiceLinea Mod 250) = 0 Or indiceLinea > UBound(linesUpg) Then
                            log.Msg(indiceLinea & "/" & numero_linee_tot & " ...", True)
                        End If
                    Else
                        log.Err("Tx_Monitor_Next_Line_Upg: failed! retry=" & retry_automa)
                        retry_automa += 1
                        ' The counter goes 1, 2, 3 on the first failures, each followed by a 50 ms
                        ' pause and a resend of the same line. The fourth failure, or any mismatch
                        ' reply, ends the run.
                        If retry_automa > MAX_RETRY_TX_NEXT_LINE Or answer_upg_file = MONITOR_ANSWER_UPG_FILE_MISMATCH Then
                            risultato = RISULTATO_UPGRADE.ERRORE_COMUNICAZIONE
                            stato_automa_upg = STATI_AUTOMA_UPG_MAIN.FINE_ERROR
                        Else
                            AutomaPausa(50)
                        End If
                    End If
                    ' Published for the progress display, which Timer1_Tick refreshes on every
                    ' tick.
                    numero_linee_trasmesse = indiceLinea
                ' Sends the monitor exit command. A failure is only logged, because the power
                ' cycle that follows restarts the device anyway.
                Case STATI_AUTOMA_UPG_MAIN.TX_REBOOT
                    If Tx_Monitor_X(5, 100) Then
                    Else
                        log.Msg("Tx_Monitor_X: failed!", True)
                    End If
                    stato_automa_upg = STATI_AUTOMA_UPG_MAIN.END_POWER_OFF
                    AutomaPausa(100)
                ' Puts the port back to 9600 before power is removed for 500 ms. If the baud
                ' change fails, END_POWER_ON_ERROR still powers the device back on before ending
                ' the run with an error.
                Case STATI_AUTOMA_UPG_MAIN.END_POWER_OFF
                    If SettaBaudSeriale(9600) Then
                        stato_automa_upg = STATI_AUTOMA_UPG_MAIN.END_POWER_ON
                    Else
                        log.Err("SettaBaudSeriale(9600): failed!")
                        risultato = RISULTATO_UPGRADE.ERRORE_SERIALE
                        stato_automa_upg = STATI_AUTOMA_UPG_MAIN.END_POWER_ON_ERROR
                    End If
                    log.Msg("Power off", True)
                    PowerOff(500)
                Case STATI_AUTOMA_UPG_MAIN.END_POWER_ON
                    log.Msg("Power on", True)
                    PowerOn(500)
                    stato_automa_upg = STATI_AUTOMA_UPG_MAIN.RILEGGO_CRC
                Case STATI_AUTOMA_UPG_MAIN.END_POWER_ON_ERROR
                    log.Msg("Power on", True)
                    PowerOn(500)
                    stato_automa_upg = STATI_AUTOMA_UPG_MAIN.FINE_ERROR
                ' Checks the flashed firmware. The device must answer at 9600 with its CRC, and
                ' for LETTORE it must first be reached again and put back into factory mode and
                ' checksum protocol.
                Case STATI_AUTOMA_UPG_MAIN.RILEGGO_CRC
                    ' The result is ignored; a port that stays at the wrong speed shows up later
                    ' as a failed CRC query.
                    SettaBaudSeriale(9600)
                    Dim err As Boolean = False
                    ' With automatic address search enabled, the address found becomes objCCTalk's
                    ' destination for every later command.
                    If (tipo_dispositivo_da_aggiornare = TIPOLOGIA_DISPOSITIVO_DA_AGGIORNARE.LETTORE) And prmConfig.flag_en_cct_address_automatic_search Then
                        Dim indirizzo As Byte
                        If Not objCCTalk.CercoIndirizzoELeggiSchedaDelBilly(indirizzo, "", CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE) Then
                            log.Err("RILEGGO_CRC: CercoIndirizzoDelBilly=false")
                            err = True
                        Else
                            objCCTalk.destination_address = indirizzo
                        End If
                    End If
                    If (tipo_dispositivo_da_aggiornare = TIPOLOGIA_DISPOSITIVO_DA_AGGIORNARE.LETTORE) And Not err Then
                        ' The factory password property is set on objCCTalk before factory
                        ' commands are enabled, and the checksum protocol is selected only after
                        ' that succeeds.
                        objCCTalk.sPasswordComandiFabbricaFissa = "<FACTORY_PASSWORD>"
                        If Not objCCTalk.Abilitazione_Comandi_Fabbrica(False, CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE, False) Then
                            log.Err("Abilitazione_Comandi_Fabbrica=false")
                            err = True
                        End If
                        If Not err Then
                            If Not Tx_CCTalk_Set_Protocollo_Con_Chksum() Then
                                log.Err("Tx_CCTalk_Set_Protocollo_Con_Chksum=false")
                                risultato = RISULTATO_UPGRADE.ERRORE_COMUNICAZIONE
                                err = True
                            End If
                        End If
                    End If
                    If Not err Then
                        Dim sMyCrc As String = ""
                        If Tx_CCTalk_Calculate_Crc_Applicazione(sMyCrc) Then
                            log.Msg("Crc dispositivo = 0x" + sMyCrc, True)
                            If sMyCrc.Trim.Length <= 0 Then
                                err = True
                                log.Err("Tx_CCTalk_Calculate_Crc_Applicazione: sMyCrc nullo!")
                                risultato = RISULTATO_UPGRADE.ERRORE_CRC
                            Else
                                ' With a stored CRC and no forced update, the device must report
                                ' exactly that CRC, otherwise the result is ERRORE_CRC. With no
                                ' stored CRC, or when forced, the device CRC is saved for this
                                ' file name. The next run with the same file then matches in
                                ' VERIFICO_CRC and skips flashing.
                                If crc_file <> "" And Not flag_aggiorna_sempre Then
                                    If sMyCrc <> crc_file Then
                                        err = True
                                        log.Err("sMyCrc <> crc_file")
                                        risultato = RISULTATO_UPGRADE.ERRORE_CRC
                                    Else
                                        log.Msg("Rilettura crc=OK!", True)
                                    End If
                                Else
                                    Save_Crc_File(sMyCrc)
                                    log.Msg("Salvo il crc nel config!", True)
                                    stato_automa_upg = STATI_AUTOMA_UPG_MAIN.FINE_OK
                                End If
                            End If
                        Else
                            log.Err("Tx_CCTalk_Calculate_Crc_Applicazione=false")
                            risultato = RISULTATO_UPGRADE.ERRORE_COMUNICAZIONE
                            err = True
                        End If
                    End If
                    ' The final state is decided here from err alone.
                    stato_automa_upg = STATI_AUTOMA_UPG_MAIN.FINE_OK
                    If err Then
                        stato_automa_upg = STATI_AUTOMA_UPG_MAIN.FINE_ERROR
                    End If
                ' The only place in this automaton that sets risultato to OK.
                Case STATI_AUTOMA_UPG_MAIN.FINE_OK
                    LabelMsg.Text = "OK"
                    log.Msg("Fine Upgrade", True)
                    risultato = RISULTATO_UPGRADE.OK
                    stato_automa_upg = STATI_AUTOMA_UPG_MAIN.CHIUDI_FORM
                ' ABORT overrides any earlier code, and a leftover OK becomes ERRORE, so this path
                ' never returns OK. It then tries to take the device out of the monitor and
                ' restore 9600, ignoring the results.
                Case STATI_AUTOMA_UPG_MAIN.FINE_ERROR, STATI_AUTOMA_UPG_MAIN.FINE_ABORT
                    LabelMsg.Text = "ERRORE"
                    log.Err("Fine Upgrade")
                    If stato_automa_upg = STATI_AUTOMA_UPG_MAIN.FINE_ABORT Then
                        risultato = RISULTATO_UPGRADE.ABORT
                    End If
                    If risultato = RISULTATO_UPGRADE.OK Then
                        risultato = RISULTATO_UPGRADE.ERRORE
                    End If
                    stato_automa_upg = STATI_AUTOMA_UPG_MAIN.CHIUDI_FORM
                    Tx_Monitor_X(5, 100)
                    SettaBaudSeriale(9600)


                ' Close raises FormClosed, which disposes the form. ShowDialog then returns in
                ' StartUpgrade, and Timer1_Tick stops re-arming the timer.
                Case STATI_AUTOMA_UPG_MAIN.CHIUDI_FORM
                    Aspetta(1000)
                    log.Msg("Chiudo il form!", True)
                    Me.Close()

                ' Any state value without a case here closes the dialog with ERRORE.
                Case Else
                    log.Err("stato_automa=" & stato_automa_upg)
                    risultato = RISULTATO_UPGRADE.ERRORE
                    stato_automa_upg = STATI_AUTOMA_UPG_MAIN.CHIUDI_FORM
            End Select

        Catch ex As Exception
            ' Any exception inside a step, such as an empty line in TX_NEXT_LINE, sends the
            ' automaton to FINE_ERROR with ERRORE. The port is then reset on a later tick.
            log.Err(ex.ToString)
            stato_automa_upg = STATI_AUTOMA_UPG_MAIN.FINE_ERROR
            risultato = RISULTATO_UPGRADE.ERRORE
        End Try
    End Sub

    ''' <summary>
    ''' Tunnel counterpart of AutomaUpgMain, with the same tick, pause and start/stop handling. It
    ''' reads CRC and version through tunnelled factory commands, enters the monitor with
    ''' Tx_CCTalk_Tunnel_Goto_Monitor, and sends each line through Tx_CCTalk_Tunnel_Write_Next_Line.
    ''' It finishes with a reset instead of a power cycle.
    ''' </summary>
    Private Sub AutomaUpgTunnel()

        Static stato_automa_upg_syle As STATI_AUTOMA_UPG_TUNNEL
        Static stato_automa_upg_syle_old As STATI_AUTOMA_UPG_TUNNEL
        Try
            ' Same rule as the main automaton: a start request takes priority, and a stop becomes
            ' FINE_ABORT.
            If flag_req_start Then
                stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.START
            ElseIf flag_req_stop Then
                log.Msg("ATTENZIONE! flag_req_stop=true", True)
                flag_req_stop = False
                stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.FINE_ABORT
            End If
            Dim flag_debug As Boolean = False
            If stato_automa_upg_syle_old <> stato_automa_upg_syle Then
                log.Msg("Automa Upgrade: stato=" + stato_automa_upg_syle.ToString, True)
                flag_debug = True
                stato_automa_upg_syle_old = stato_automa_upg_syle
            End If

            ' Clears a leftover pause on start; while a pause is pending, the tick does nothing.
            If flag_req_start Then
                rolexPausa.Timeout(0)
            End If
            If (Not rolexPausa.TimeoutExpired()) Then
                Return
            End If
            Select Case stato_automa_upg_syle
                Case STATI_AUTOMA_UPG_TUNNEL.IDLE
                    flag_running = False
                    If flag_req_start Then
                        stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.START
                    End If
                    numero_linee_tot = 0
                Case STATI_AUTOMA_UPG_TUNNEL.START
                    risultato = RISULTATO_UPGRADE.ERRORE
                    log.Msg("--> Start upgrade Tunnel", True)
                    log.Msg("nome_file upgrade = " + nome_file_upgrade, True)
                    LabelMsg.Text = ""
                    crc_file = ""
                    flag_req_start = False
                    flag_req_stop = False
                    flag_running = True
                    ' Cleared so that LOAD_FILE sets the extension again for each run.
                    tipo_file_aggiornamento = ""
                    stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.LOAD_FILE

                Case STATI_AUTOMA_UPG_TUNNEL.LOAD_FILE
                    Dim errore As Boolean = False
                    If Not File.Exists(nome_file_upgrade) Then
                        errore = True
                        log.Err("File upgrade " + nome_file_upgrade + " non esiste!")
                    End If
                    If Not errore Then
                        tipo_file_aggiornamento = Path.GetExtension(nome_file_upgrade)
                        ' The check ignores case: "fw.HEX" and "fw.dat1" are both accepted, and
                        ' any other extension ends with ERRORE_IMPOSTAZIONI.
                        If (tipo_file_aggiornamento.ToLower <> ".hex") And (tipo_file_aggiornamento.ToUpper <> ".DAT1") Then
                            errore = True
                            log.Err(String.Format("File upgrade (.{0}) non riconosciuto!", tipo_file_aggiornamento))
                        End If
                    End If
                    If Not errore Then
                        linesUpg = Nothing
                        ' .DAT1 content goes through LeggiFileCriptato and is then split into
                        ' linesUpg. A split count of zero or less counts as a read failure. .hex
                        ' files are read as plain text lines.
                        If tipo_file_aggiornamento.ToUpper = ".DAT1" Then
                            Dim testo_in_chiaro As String = ""
                            If LeggiFileCriptato(nome_file_upgrade, testo_in_chiaro) Then
                                If SplitTestoInRighe(testo_in_chiaro, linesUpg) <= 0 Then
                                    errore = True
                                    log.Err(String.Format("Lettura File upgrade (.{0}) fallita", tipo_file_aggiornamento))
                                End If
                            Else
                                errore = True
                                log.Err(String.Format("Lettura File upgrade (.{0}) fallita", tipo_file_aggiornamento))
                            End If
                        Else
                            linesUpg = File.ReadAllLines(nome_file_upgrade)
                        End If
                    End If
                    If Not errore Then
                        numero_linee_tot = 0
                        numero_linee_trasmesse = 0
                        If Not IsNothing(linesUpg) Then
                            If linesUpg.GetLength(0) > 0 Then
                                numero_linee_tot = linesUpg.GetLength(0)
                                log.Msg("numero_linee_tot=" & numero_linee_tot, True)
                            Else
                                log.Err("File upgrade vuoto!")
                                errore = True
                            End If
                        Else
                            log.Err("File upgrade non valido (nothing)!")
                            errore = True
                        End If
                    End If
                    If errore Then
                        risultato = RISULTATO_UPGRADE.ERRORE_IMPOSTAZIONI
                        stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.FINE_ERROR
                    Else
                        stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.APRO_SERIALE
                    End If
                Case STATI_AUTOMA_UPG_TUNNEL.APRO_SERIALE
                    Dim errore As Boolean = False
                    If Not objCCTalk.ComIsOpen Then
                        If Not objCCTalk.ComOpen(0, 9600, True, False) Then
                            errore = True
                            log.Err("objCCTalk.ComOpen=false")
                        End If
                    End If
                    If Not errore Then
                        If Not objCCTalk.ComSetBaudRate(9600) Then
                            errore = True
                            log.Err("objCCTalk.ComSetBaudRate=false")
                        End If
                    End If
                    If errore Then
                        risultato = RISULTATO_UPGRADE.ERRORE_SERIALE
                        stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.FINE_ERROR
                    Else
                        stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.POWER_ON
                    End If

                Case STATI_AUTOMA_UPG_TUNNEL.POWER_ON
                    If PowerOn(250) Then
                        stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.INIT_COMUNICAZIONE
                    Else
                        stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.FINE_ERROR
                        risultato = RISULTATO_UPGRADE.ERRORE_SERIALE
                    End If
                ' Only for STACKER is the device first moved to 9600. Unlike the main path, a
                ' failure here ends the run.
                Case STATI_AUTOMA_UPG_TUNNEL.INIT_COMUNICAZIONE
                    Dim errore As Boolean = False
                    If tipo_dispositivo_da_aggiornare = TIPOLOGIA_DISPOSITIVO_DA_AGGIORNARE.STACKER Then
                        If Not Tx_CCTalk_Cambia_Baud(9600, True) Then
                            log.Err("Tx_CCTalk_Cambia_Baud=false")
                            errore = True
                        End If
                    End If
                    stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.VERIFICO_CRC
                    If errore Then
                        stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.FINE_ERROR
                        risultato = RISULTATO_UPGRADE.ERRORE_COMUNICAZIONE
                    End If
                ' If the device CRC is blank, differs from the stored one, or the update is
                ' forced, the run goes on to read the version and then flash. An equal CRC ends
                ' with FINE_OK.
                Case STATI_AUTOMA_UPG_TUNNEL.VERIFICO_CRC
                    Dim sMyCrc As String = ""
                    Dim result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE
                    crc_file = Load_Crc_File()
                    If Tx_CCTalk_Tunnel_Calc_Crc(sMyCrc, result_comunicazione) Then
                        log.Msg("Crc dispositivo = 0x" + sMyCrc, True)
                        If sMyCrc.Trim.Length <= 0 Then
                            log.Err("Crc stacker = nullo!")
                            stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.LEGGO_VERSIONE_ATTUALE
                        Else
                            If flag_aggiorna_sempre Then
                                log.Msg("Attenzione: flag_aggiorna_sempre=true", True)
                            End If
                            If (sMyCrc <> crc_file) Or flag_aggiorna_sempre Then
                                stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.LEGGO_VERSIONE_ATTUALE
                            Else
                                log.Msg("Upgrade non necessario!", True)
                                stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.FINE_OK
                            End If
                        End If
                    Else
                        log.Err("Tx_CCTalk_Tunnel_Calc_Crc: result_comunicazione=" + result_comunicazione.ToString)
                        ' A tunnel NACK still leads to entering the monitor, skipping the version
                        ' read. Any other failure ends with ERRORE_COMUNICAZIONE.
                        If result_comunicazione = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE_NACK_TUNNEL Then
                            stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.GO_TO_MONITOR
                        Else
                            stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.FINE_ERROR
                            risultato = RISULTATO_UPGRADE.ERRORE_COMUNICAZIONE
                        End If
                    End If
                ' The current version is only logged before entering the monitor. A NACK is
                ' treated the same way as in VERIFICO_CRC.
                Case STATI_AUTOMA_UPG_TUNNEL.LEGGO_VERSIONE_ATTUALE
                    Dim sVersione As String = ""
                    Dim result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE
                    If Tx_CCTalk_Tunnel_Leggi_Versione(sVersione, result_comunicazione) Then
                        log.Msg(tipo_dispositivo_da_aggiornare.ToString + ": versione=" + sVersione, True)
                        stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.GO_TO_MONITOR
                    Else
                        log.Err("Tx_CCTalk_Tunnel_Leggi_Versione: result_comunicazione=" + result_comunicazione.ToString)
                        If result_comunicazione = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE_NACK_TUNNEL Then
                            stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.GO_TO_MONITOR
                        Else
                            stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.FINE_ERROR
                            risultato = RISULTATO_UPGRADE.ERRORE_COMUNICAZIONE
                        End If
                    End If
                Case STATI_AUTOMA_UPG_TUNNEL.GO_TO_MONITOR
                    ' The monitor version is only logged. Success resets the line index and the
                    ' retry counter for the transfer.
                    If Tx_CCTalk_Tunnel_Goto_Monitor() Then
                        Dim sVersione As String = ""
                        If Tx_CCTalk_Tunnel_Leggi_Versione_Monitor(sVersione) Then
                            log.Msg("Versione Monitor: " & sVersione, True)
                        End If
                        indiceLinea = 0
                        retry_automa = 0
                        stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.TX_NEXT_LINE
                    Else
                        stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.FINE_ERROR
                        risultato = RISULTATO_UPGRADE.ERRORE_COMUNICAZIONE
                    End If

                Case STATI_AUTOMA_UPG_TUNNEL.TX_NEXT_LINE
                    ' The writer takes the line at indiceLinea itself, so only the index moves
                    ' between calls.
                    Dim ok As Boolean = Tx_CCTalk_Tunnel_Write_Next_Line(Me.tipo_file_aggiornamento)
                    If ok Then
                        retry_automa = 0
                        indiceLinea += 1
                        ' As in the main path, passing UBound moves the run to TX_REBOOT.
                        If indiceLinea > UBound(linesUpg) Then
                            stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.TX_REBOOT
                        End If
                        ' Logs progress every 50 lines and once at the end.
                        If (indiceLinea Mod 50) = 0 Or indiceLinea > UBound(linesUpg) Then
                            log.Msg(indiceLinea & "/" & numero_linee_tot & " ...", True)
                        End If
                    Else
                        log.Err("retry=" & retry_automa)
                        retry_automa += 1
                        ' Each failure pauses 100 ms and resends the same line; the fourth failure
                        ' in a row ends the run.
                        If retry_automa > MAX_RETRY_TX_NEXT_LINE Then
                            stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.FINE_ERROR
                            risultato = RISULTATO_UPGRADE.ERRORE_COMUNICAZIONE
                        Else
                            AutomaPausa(100)
                        End If
                    End If
                    numero_linee_trasmesse = indiceLinea
                ' Restarts the device after flashing. For STACKER, the checksum protocol must be
                ' set again, and a failure stops the run. Other devices get a fixed tunnelled
                ' factory command whose result is only logged.
                Case STATI_AUTOMA_UPG_TUNNEL.TX_REBOOT
                    Dim errore As Boolean = False
                    If tipo_dispositivo_da_aggiornare = TIPOLOGIA_DISPOSITIVO_DA_AGGIORNARE.STACKER Then
                        If Not Tx_CCTalk_Set_Protocollo_Con_Chksum() Then
                            log.Err("Tx_CCTalk_Set_Protocollo_Con_Chksum=false")
                            errore = True
                        End If
                    Else
                        Dim msgRx As New CMyCCTalk.tCCTalkMsg
                        Dim msgTx As New CMyCCTalk.tCCTalkMsg
                        msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
                        msgTx.header = CCTALK_HEADER.FACTORY_COMAND
                        msgTx.sData = "0AEA00"
                        Dim result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE
                        If TxCommandTunnel(msgTx, msgRx, result_comunicazione) Then
                        End If
                        log.Msg("res=" & result_comunicazione.ToString, True)
                    End If
                    ' The reset and then the factory command enable run only if the previous step
                    ' worked, each after Aspetta(500).
                    If Not errore Then
                        Aspetta(500)
                        If Not Tx_CCTalk_Reset() Then
                            log.Err("Tx_CCTalk_Reset=false")
                            errore = True
                        Else
                            log.Msg("Tx_CCTalk_Reset: ok!", True)
                        End If
                    End If
                    If Not errore Then
                        Aspetta(500)
                        If Not objCCTalk.Abilitazione_Comandi_Fabbrica(False, CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE, False) Then
                            log.Err("Tx_CCTalk_Abilita_Comandi_Fabbrica=false")
                            errore = True
                        End If
                    End If
                    ' A 500 ms pause lets the device come up before the CRC is read again, and the
                    ' retry counter starts at zero for RILEGGO_CRC.
                    If Not errore Then
                        AutomaPausa(500)
                        retry_automa = 0
                        stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.RILEGGO_CRC
                    Else
                        stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.FINE_ERROR
                        risultato = RISULTATO_UPGRADE.ERRORE_COMUNICAZIONE
                    End If
                ' Reads the CRC of the flashed firmware, retrying on failure, then checks or saves
                ' it with the same rule as the main path. Finally it reads the version.
                Case STATI_AUTOMA_UPG_TUNNEL.RILEGGO_CRC
                    Dim sMyCrc As String = ""
                    Dim ok As Boolean = False
                    Dim result_rx_Cct As CMyCCTalk.RISULTATO_COMUNICAZIONE
                    sMyCrc = ""
                    If Tx_CCTalk_Tunnel_Calc_Crc(sMyCrc, result_rx_Cct) Then
                        ok = True
                        log.Msg("Tx_CCTalk_Tunnel_Calc_Crc: Crc = 0x" + sMyCrc, True)
                    Else
                        log.Err("Tx_CCTalk_Tunnel_Calc_Crc=false")
                    End If
                    ' A failed query and a blank CRC both count as a failure. Each one pauses 100
                    ' ms, and the fourth ends with ERRORE_COMUNICAZIONE.
                    If sMyCrc.Trim.Length <= 0 Or Not ok Then
                        log.Err("retry=" & retry_automa)
                        retry_automa += 1
                        If retry_automa > 3 Then
                            stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.FINE_ERROR
                            risultato = RISULTATO_UPGRADE.ERRORE_COMUNICAZIONE
                        Else
                            AutomaPausa(100)
                        End If
                    Else
                        ' With a stored CRC and no forced update, a mismatch gives ERRORE_CRC.
                        ' Otherwise the device CRC is saved as the reference for this file name.
                        If crc_file <> "" And Not flag_aggiorna_sempre Then
                            If sMyCrc <> crc_file Then
                                stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.FINE_ERROR
                                log.Err("sMyCrc <> crc_file")
                                risultato = RISULTATO_UPGRADE.ERRORE_CRC
                            Else
                                log.Msg("Rilettura crc=OK!", True)
                                stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.FINE_OK
                            End If
                        Else
                            log.Msg("Salvo il crc nei settings!", True)
                            Save_Crc_File(sMyCrc)
                            stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.FINE_OK
                        End If
                        Dim sVers As String = ""
                        Aspetta(50)
                        ' The version read runs after the CRC has already been saved, and a
                        ' failure here turns even a matching CRC into FINE_ERROR.
                        If Tx_CCTalk_Tunnel_Leggi_Versione(sVers, result_rx_Cct) Then
                            log.Msg(tipo_dispositivo_da_aggiornare.ToString + ": versione=" + sVers, True)
                        Else
                            log.Err("Tx_CCTalk_Tunnel_Leggi_Versione=false")
                            stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.FINE_ERROR
                            risultato = RISULTATO_UPGRADE.ERRORE_COMUNICAZIONE
                        End If

                    End If

                Case STATI_AUTOMA_UPG_TUNNEL.FINE_OK
                    ' The only place in this automaton that sets risultato to OK, shown in green.
                    LabelMsg.Text = Traduci(FRASI.OK, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)
                    LabelMsg.ForeColor = Color.DarkGreen
                    log.Msg("Fine Upgrade", True)
                    risultato = RISULTATO_UPGRADE.OK
                    stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.CHIUDI_FORM
                Case STATI_AUTOMA_UPG_TUNNEL.FINE_ERROR, STATI_AUTOMA_UPG_TUNNEL.FINE_ABORT
                    ' ABORT overrides, and a leftover OK becomes ERRORE. The device is then sent
                    ' the monitor exit command and the port goes back to 9600, with results
                    ' ignored.
                    LabelMsg.Text = Traduci(FRASI.ERRORE, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)
                    LabelMsg.ForeColor = Color.Red
                    log.Err("Fine Upgrade")
                    If stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.FINE_ABORT Then
                        risultato = RISULTATO_UPGRADE.ABORT
                    End If
                    If risultato = RISULTATO_UPGRADE.OK Then
                        risultato = RISULTATO_UPGRADE.ERRORE
                    End If
                    stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.CHIUDI_FORM
                    Tx_Monitor_X(5, 100)
                    SettaBaudSeriale(9600)

                Case STATI_AUTOMA_UPG_TUNNEL.CHIUDI_FORM
                    ' Close leads to disposal through FormClosed, ending ShowDialog in
                    ' StartUpgrade.
                    Aspetta(1000)
                    log.Msg("Chiudo il form!", True)
                    Me.Close()

                Case Else
                    ' Any state value without a case here closes the dialog with ERRORE.
                    log.Err("stato_automa=" & stato_automa_upg_syle)
                    risultato = RISULTATO_UPGRADE.ERRORE
                    stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.CHIUDI_FORM
            End Select

        Catch ex As Exception
            ' Any exception in a step sends the run to FINE_ERROR with ERRORE.
            log.Err(ex.ToString)
            stato_automa_upg_syle = STATI_AUTOMA_UPG_TUNNEL.FINE_ERROR
            risultato = RISULTATO_UPGRADE.ERRORE
        End Try
    End Sub

    Private Sub FormUpgradeFw_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Disposes the form as soon as it closes. Timer1_Tick checks IsDisposed for this reason
        ' before re-arming.
        MyBase.Dispose()
    End Sub

    Private Sub FormUpgradeFw_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Fills labels and the title from the fields set by StartUpgrade, so the form must be
        ' shown only through StartUpgrade.
        Me.LabelNomeFile.Text = Path.GetFileName(nome_file_upgrade)
        Me.LabelCounter.Text = ""
        Me.LabelMsg.Text = ""
        Me.ButtonAbort.Visible = False
        ButtonAbort.Text = Traduci(FRASI.ANNULLA, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)
        ButtonAbort.Left = (Me.Width - ButtonAbort.Width) / 2
        If chi_devo_aggiornare = CHI_AGGIORNARE.DISPOSITIVO_IN_TUNNEL Then
            ' The tunnel title carries "(SPI)" and the device type; the main title carries only
            ' the device type.
            Me.Text = Traduci(FRASI.AGGIORNAMENTO_FW, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO) + " (SPI) " + tipo_dispositivo_da_aggiornare.ToString
        Else
            Me.Text = Traduci(FRASI.AGGIORNAMENTO_FW, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO) + " " + tipo_dispositivo_da_aggiornare.ToString
        End If
        ' The LED control is placed in code, centred below the abort button.
        objSpione.Top = ButtonAbort.Top + ButtonAbort.Height + 5
        objSpione.Left = (Me.Width - objSpione.Width) / 2
        objSpione.SetLed(UserControlLed.LED_STATUS.OFF)
        Me.Controls.Add(objSpione)
        ' The first tick comes 100 ms after load; Timer1_Tick then shortens the interval to 1 ms.
        Timer1.Interval = 100
        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' Refreshes progress and the abort button, then advances the selected automaton by one step.
    ''' Pacing comes from rolexPausa and the blocking serial calls, not from the timer interval.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' The timer stops for the length of the step, so no further tick is queued while a slow
        ' serial exchange runs.
        Timer1.Enabled = False
        If numero_linee_tot > 0 Then
            ProgressBarUpgrade.Maximum = numero_linee_tot
            ' Value is set only while it stays within Maximum, because WinForms throws if Value
            ' exceeds Maximum.
            If numero_linee_trasmesse <= ProgressBarUpgrade.Maximum Then
                ProgressBarUpgrade.Value = numero_linee_trasmesse
            End If
            LabelCounter.Text = numero_linee_trasmesse & "/" & numero_linee_tot
        Else
            LabelCounter.Text = ""
        End If
        ' While a run is active the abort button is visible and the LED spins; otherwise the
        ' button is hidden and the LED is off.
        If flag_running = True Then
            ButtonAbort.Visible = True
            objSpione.SetLed(UserControlLed.LED_STATUS.ROTATE)
        Else
            ButtonAbort.Visible = False
            objSpione.SetLed(UserControlLed.LED_STATUS.OFF)
        End If
        If chi_devo_aggiornare = CHI_AGGIORNARE.DISPOSITIVO_IN_TUNNEL Then
            AutomaUpgTunnel()
        Else
            AutomaUpgMain()
        End If
        ' After the first tick, steps follow each other almost at once.
        Timer1.Interval = 1
        ' Not re-armed once CHIUDI_FORM has closed and disposed the form.
        Timer1.Enabled = Not Me.IsDisposed
    End Sub

    Private Sub ButtonAbort_Click(sender As Object, e As EventArgs) Handles ButtonAbort.Click
        ' Only raises the request; the automaton switches to FINE_ABORT on its next tick.
        flag_req_stop = True
    End Sub

#Region "FUNZIONI MONITOR CON LA CPU"

    ''' <summary>
    ''' Sends a one-byte monitor query with a 50 ms wait and returns the reply as text, trying up to
    ''' num_retry times. It fails when every attempt gets an empty or too-short answer.
    ''' </summary>
    Private Function Tx_Monitor_V(ByRef sRxAscii As String, Optional ByVal num_retry As Integer = 3) As Boolean
        Try
            sRxAscii = ""
            For i As Integer = 0 To num_retry - 1
                Dim bufferTx() As Byte = New Byte() {&H56}
                Dim answer_monitor() As Byte = Nothing
                Dim monitor_ascii_answer As String = objCCTalk.SendToMonitor(bufferTx, 50, answer_monitor, 0)
                If monitor_ascii_answer.Trim.Length > 0 Then
                    ' Reply bytes that are not beyond the length of the sent buffer are skipped. A
                    ' 5-byte reply (UBound 4) to a 1-byte command yields the characters of bytes 1
                    ' to 4.
                    If UBound(answer_monitor) > UBound(bufferTx) Then
                        Dim k As Integer = 0
                        For k = UBound(bufferTx) + 1 To UBound(answer_monitor)
                            sRxAscii += Chr(answer_monitor(k))
                        Next
                        Return True
                    End If
                End If
                log.Err("Tx_Monitor_V: sRxAscii=" & sRxAscii & "; retry=" & i)
            Next
        Catch ex As Exception
            log.Ex("Tx_Monitor_V", ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Sends a one-byte monitor command up to numMaxRetry times, waiting maxWaitRxMs for each
    ''' reply. Success needs the reply's last byte to equal MONITOR_ANSWER_OK.
    ''' </summary>
    Private Function Tx_Monitor_X(Optional ByVal numMaxRetry As Integer = 5, Optional ByVal maxWaitRxMs As Integer = 100) As Boolean
        Dim c As Integer
        Try
            While c < numMaxRetry
                Dim bufferTx() As Byte = New Byte() {&H58}
                Dim answer_monitor() As Byte = Nothing
                Dim monitor_ascii_answer As String = objCCTalk.SendToMonitor(bufferTx, maxWaitRxMs, answer_monitor)
                If monitor_ascii_answer.Trim.Length > 0 Then
                    ' Exceptions, such as an empty reply array, are swallowed by the Catch, and
                    ' the function returns False.
                    If answer_monitor(UBound(answer_monitor)) = CLettoreBanconote.MONITOR_ANSWER_OK Then
                        Return True
                    End If
                End If
                c += 1
                log.Err("Tx_Monitor_X: retry=" & c)
            End While
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Same retry pattern as Tx_Monitor_X with a different command byte. A True result means the
    ''' monitor accepted the switch, and the caller must then change the port speed itself.
    ''' </summary>
    Private Function Tx_Monitor_Baud38400(Optional ByVal numMaxRetry As Integer = 5, Optional ByVal maxWaitRxMs As Integer = 100) As Boolean
        Dim c As Integer
        Try
            While c < numMaxRetry
                Dim bufferTx() As Byte = New Byte() {&H26}
                Dim answer_monitor() As Byte = Nothing
                Dim monitor_ascii_answer As String = objCCTalk.SendToMonitor(bufferTx, maxWaitRxMs, answer_monitor)
                If monitor_ascii_answer.Trim.Length > 0 Then
                    If answer_monitor(UBound(answer_monitor)) = CLettoreBanconote.MONITOR_ANSWER_OK Then 'risposta positiva
                        Return True
                    End If
                End If
                c += 1
                log.Err("Tx_Monitor_Baud38400: retry=" & c)
            End While
        Catch ex As Exception
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Single attempt with a 3000 ms wait. answer receives the last reply byte even when it is not
    ''' OK, so the caller can detect MONITOR_ANSWER_UPG_FILE_MISMATCH. Without a reply, answer keeps
    ''' the caller's value.
    ''' </summary>
    Private Function Tx_Monitor_Next_Line_Upg(ByVal bufferTx() As Byte, ByRef answer As Byte) As Boolean
        Try
            Dim answer_monitor() As Byte = Nothing
            Dim monitor_ascii_answer As String = objCCTalk.SendToMonitor(bufferTx, 3000, answer_monitor)
            If monitor_ascii_answer.Trim.Length > 0 Then
                answer = answer_monitor(UBound(answer_monitor))
                If answer = CLettoreBanconote.MONITOR_ANSWER_OK Then 'risposta positiva
                    Return True
                End If
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function
#End Region

#Region "FUNZIONI CCTALK SU UI"
    ''' <summary>
    ''' Sends a reset header in checksum mode and returns whatever TxCommand returns.
    ''' </summary>
    Private Function Tx_CCTalk_Reset() As Boolean
        Try
            Dim msgTx As New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.RESET_DEVICE
            Return objCCTalk.TxCommand(msgTx)
        Catch ex As Exception
            log.Err("Tx_CCTalk_Reset: " + ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Asks the running firmware to enter its monitor through a factory command with a 500 ms wait.
    ''' </summary>
    Private Function Tx_CCTalk_Cmd_Upgrade() As Boolean
        Try
            If objCCTalk.SendComandoFactory(CLettoreBanconote.FACTORY_UPGRADE, "", "", 500, False, 0) Then
                Return True
            End If
            log.Err("Tx_CCTalk_Cmd_Upgrade=false")
        Catch ex As Exception
            log.Err("Tx_CCTalk_Cmd_Upgrade: " + ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Asks the device for its ROM checksum and needs at least two data bytes in the reply. It
    ''' returns False, with sCrc empty, on a failed exchange or a short reply.
    ''' </summary>
    Private Function Tx_CCTalk_Calculate_Crc_Applicazione(ByRef sCrc As String) As Boolean
        Dim result_rx_Cct As CMyCCTalk.RISULTATO_COMUNICAZIONE
        Try
            sCrc = ""
            Dim msgRx As New CMyCCTalk.tCCTalkMsg
            Dim msgTx As New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.CALCULATE_ROM_CHECKSUM
            If objCCTalk.TxCommand(msgTx, msgRx, result_rx_Cct) Then
                If msgRx.numByteData >= 2 Then
                    ' Each byte becomes two uppercase hex digits. Hex gives "A" for 0x0A, and
                    ' padding makes it "0A", so bytes 0x0A and 0xF3 give "0AF3".
                    sCrc = Hex(msgRx.bufferData(0)).PadLeft(2, "0"c) + Hex(msgRx.bufferData(1)).PadLeft(2, "0"c)
                    Return True
                End If
            End If
        Catch ex As Exception
            log.Err("Tx_CCTalk_Scrivi_NSeriale: " + ex.ToString)
        End Try
        Return False
    End Function

    Private Function Tx_CCTalk_Set_Protocollo_Con_Chksum() As Boolean
        Try
            ' Selects the checksum protocol on the device through a factory command, with a 500 ms
            ' wait.
            If objCCTalk.SendComandoFactory(CLettoreBanconote.SEL_CCT_TYPE, CLettoreBanconote.CCT_CHKSUM, "", 500, False, 5) Then
                Return True
            End If
        Catch ex As Exception
            log.Ex("Tx_CCTalk_Set_Protocollo_Con_Chksum", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Asks the device to change speed and then sets the port to match. Any baud_desiderata other
    ''' than 9600 sends the 38400 command. If flag_cambia_anche_la_seriale is False, or the command
    ''' fails, the port returns to its original speed.
    ''' </summary>
    Private Function Tx_CCTalk_Cambia_Baud(ByVal baud_desiderata As Long, Optional ByVal flag_cambia_anche_la_seriale As Boolean = True) As Boolean
        Try
            Dim orig_baud, mio_baud As Long
            orig_baud = objCCTalk.GetMyBaudrate
            mio_baud = objCCTalk.GetMyBaudrate

            Dim result As Boolean = False
            ' Two attempts. After a failure, the port toggles between 9600 and 38400, so the
            ' second attempt talks at the other speed. For example: port at 9600, device at 38400,
            ' target 9600. The first try fails, the port moves to 38400, the second try succeeds,
            ' and the port ends at 9600.
            For i As Integer = 0 To 1
                If baud_desiderata = 9600 Then
                    If objCCTalk.SendComandoFactory(CLettoreBanconote.CAMBIO_BAUD_CCT, CLettoreBanconote.CAMBIO_BAUD_9600, "", 500, False, 0) Then
                        result = True
                    End If
                Else
                    If objCCTalk.SendComandoFactory(CLettoreBanconote.CAMBIO_BAUD_CCT, CLettoreBanconote.CAMBIO_BAUD_38400, "", 500, False, 0) Then
                        result = True
                    End If
                End If
                mio_baud = objCCTalk.GetMyBaudrate
                If result = False Then
                    If (mio_baud = 9600) Then
                        objCCTalk.ComSetBaudRate(38400)
                    Else
                        objCCTalk.ComSetBaudRate(9600)
                    End If
                End If
                If result Then
                    Exit For
                End If
            Next i

            If Not result Then
                flag_cambia_anche_la_seriale = False
            End If


            If flag_cambia_anche_la_seriale = False Then
                baud_desiderata = orig_baud
            End If
            ' Even a successful device command yields False if the final port change fails.
            If Not objCCTalk.ComSetBaudRate(baud_desiderata) Then
                result = False
            End If
            Return result
        Catch ex As Exception
            log.Ex("Tx_CCTalk_Cambia_Baud", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sends a command and classifies the reply by its first data byte. With &amp;H80 it returns
    ''' True, as ACK_TUNNEL when that is the only byte and as OK when more bytes follow. &amp;HF
    ''' gives ERRORE_NACK_TUNNEL, and anything else or no data gives ERRORE_RISPOSTA_NON_VALIDA.
    ''' </summary>
    Private Function TxCommandTunnel(msgTx As CMyCCTalk.tCCTalkMsg, ByRef msgRx As CMyCCTalk.tCCTalkMsg, ByRef result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE) As Boolean
        Try
            If objCCTalk.TxCommand(msgTx, msgRx, result_comunicazione) Then
                If msgRx.numByteData > 0 Then
                    If msgRx.bufferData(0) = &H80 Then
                        If msgRx.numByteData = 1 Then
                            result_comunicazione = CMyCCTalk.RISULTATO_COMUNICAZIONE.ACK_TUNNEL
                        Else
                            result_comunicazione = CMyCCTalk.RISULTATO_COMUNICAZIONE.OK
                        End If
                        Return True
                    ElseIf msgRx.bufferData(0) = &HF Then
                        result_comunicazione = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE_NACK_TUNNEL
                    Else
                        result_comunicazione = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE_RISPOSTA_NON_VALIDA
                    End If
                Else
                    result_comunicazione = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE_RISPOSTA_NON_VALIDA
                End If
            End If
        Catch ex As Exception
            log.Err("TxCommandTunnel: " & ex.ToString)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Reads the tunnelled device CRC and needs at least three data bytes. The CRC is the four
    ''' characters of sData starting at its second character. A short reply is reported as
    ''' ERRORE_RISPOSTA_NON_VALIDA.
    ''' </summary>
    Private Function Tx_CCTalk_Tunnel_Calc_Crc(ByRef sCrc As String, ByRef result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE) As Boolean
        Try
            sCrc = ""
            Dim ok As Boolean = False
            Dim msgRx As New CMyCCTalk.tCCTalkMsg
            Dim msgTx As New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.FACTORY_COMAND
            msgTx.sData = "0AD003000002"
            If TxCommandTunnel(msgTx, msgRx, result_comunicazione) Then
                If msgRx.numByteData >= 3 Then
                    sCrc = Mid(msgRx.sData, 2, 4)
                    ok = True
                Else
                    result_comunicazione = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE_RISPOSTA_NON_VALIDA
                End If
            End If
            If Not ok Then
                log.Err("msgRx.sData=" & msgRx.sData)
            End If
            Return ok
        Catch ex As Exception
            log.Err("Tx_CCTalk_Tunnel_Calc_Crc: " & ex.ToString)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Reads the tunnelled firmware version as the ASCII reply without its first character. Replies
    ''' shorter than three bytes count as invalid.
    ''' </summary>
    Private Function Tx_CCTalk_Tunnel_Leggi_Versione(ByRef sSwRev As String, ByRef result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE) As Boolean
        Try
            sSwRev = ""
            Dim ok As Boolean = False
            Dim msgRx As New CMyCCTalk.tCCTalkMsg
            Dim msgTx As New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.FACTORY_COMAND
            msgTx.sData = "0AD003000003"
            If TxCommandTunnel(msgTx, msgRx, result_comunicazione) Then
                If msgRx.numByteData >= 3 Then
                    sSwRev = Mid(msgRx.sRxDataAscii, 2)
                    ok = True
                Else
                    result_comunicazione = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE_RISPOSTA_NON_VALIDA
                End If
            End If
            If Not ok Then
                log.Err("msgRx.sData=" & msgRx.sData)
            End If
            Return ok
        Catch ex As Exception
            log.Err("Tx_CCTalk_Tunnel_Leggi_Versione: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Up to five attempts to switch the tunnelled device into its monitor, calling Aspetta(50)
    ''' between attempts. Any reply accepted by TxCommandTunnel counts as success.
    ''' </summary>
    Private Function Tx_CCTalk_Tunnel_Goto_Monitor() As Boolean
        Dim msgRx As New CMyCCTalk.tCCTalkMsg
        Dim result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE
        Try
            Dim msgTx As New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.FACTORY_COMAND
            msgTx.sData = "0AE000"
            For i As Integer = 1 To 5
                If TxCommandTunnel(msgTx, msgRx, result_comunicazione) Then
                    Return True
                End If
                Aspetta(50)
            Next
        Catch ex As Exception
            log.Err("Tx_CCTalk_Tunnel_Leggi_Versione: " & ex.ToString)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Same reply handling as Tx_CCTalk_Tunnel_Leggi_Versione, but with different command data;
    ''' used only for logging in GO_TO_MONITOR.
    ''' </summary>
    Private Function Tx_CCTalk_Tunnel_Leggi_Versione_Monitor(ByRef sSwRev As String) As Boolean
        Dim result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE
        Try
            sSwRev = ""
            Dim ok As Boolean = False
            Dim msgRx As New CMyCCTalk.tCCTalkMsg
            Dim msgTx As New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.FACTORY_COMAND
            msgTx.sData = "0AD003000001"
            If TxCommandTunnel(msgTx, msgRx, result_comunicazione) Then
                If msgRx.numByteData >= 3 Then
                    sSwRev = Mid(msgRx.sRxDataAscii, 2)
                    ok = True
                Else
                    result_comunicazione = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE_RISPOSTA_NON_VALIDA
                End If
            End If
            If Not ok Then
                log.Err("msgRx.sData=" & msgRx.sData)
            End If
            Return ok
        Catch ex As Exception
            log.Err("Tx_CCTalk_Tunnel_Leggi_Versione: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sends linesUpg(indiceLinea) as one tunnelled factory command with a 1000 ms reply timeout
    ''' and up to 3 retries set on the message. Success is whatever TxCommandTunnel accepts.
    ''' </summary>
    Private Function Tx_CCTalk_Tunnel_Write_Next_Line(ByVal tipo_file As String) As Boolean
        Try
            Dim sLinea As String = linesUpg(indiceLinea)
            ' The first character of the line is dropped, and the rest is sent unchanged as text.
            sLinea = sLinea.Substring(1)
            ' The first two hex digits after the dropped character are read as a number, 5 is
            ' added, and HexConv writes the sum as two digits. For example, "10" gives 16 + 5 =
            ' 21.
            Dim byteCount As String = HexConv(Val("&h" + Mid(sLinea, 1, 2)) + 5, 2, False)
            Dim msgRx As New CMyCCTalk.tCCTalkMsg
            Dim msgTx As New CMyCCTalk.tCCTalkMsg
            Dim result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.FACTORY_COMAND
            ' The payload is the fixed prefix, then the computed count, then the rest of the line.
            msgTx.sData = "0AE1" + byteCount + sLinea
            msgTx.rx_timeout_ms = 1000
            msgTx.num_max_retry = 3
            If TxCommandTunnel(msgTx, msgRx, result_comunicazione) Then
                Return True
            End If
            log.Err("msgRx.sData=" & msgRx.sData)
        Catch ex As Exception
            log.Err("Tx_CCTalk_Tunnel_Write_Line: " & ex.ToString)
        End Try
        Return False
    End Function

#End Region

End Class
