' Drives a banknote reader's factory interface over ccTalk through one CMyCCTalk instance held in
' objCCTalk. Requests are either built as a tCCTalkMsg with the FACTORY_COMAND header, a subheader
' and hex-string data, or sent through SendComandoFactory; replies are then checked for length and
' unpacked into ByRef outputs. Parameter access is layered: Tx_CCTalk_Leggi_Parametri and
' Tx_CCTalk_Scrivi_Parametri address the parameter area by a four-digit hex address, the typed
' getters and setters sit on top of them, and a write can be committed by a SCRIVI_PARAMETRI
' request with no data. ResetSw chains reset, port reopen, factory unlock, baud and checksum
' negotiation and a power-up wait, in that order, and stacker queries go through TxCommandTunnel,
' which grades the first reply byte. Most methods catch exceptions, log them and return False.
Imports System.Threading
Imports System.IO.Ports
Imports System.Runtime.InteropServices

Public Class CLettoreBanconote
    ''' <summary>
    ''' Subheader codes sent as the first byte of a FACTORY_COMAND request, either as the first
    ''' argument of SendComandoFactory or as msgTx.subheader.
    ''' </summary>
    Public Const ABILITA_FACTORY_COMAND As String = "01"
    ''' <summary>
    ''' Sent as the data of ABILITA_FACTORY_COMAND by Tx_CCTalk_Abilita_Comandi_Fabbrica; ResetSw
    ''' stops with esito 4 when that unlock fails.
    ''' </summary>
    Public Const ABILITA_FACTORY_COMAND_PASSWORD As String = "EE23E911EC97"
    Public Const LEGGI_PARAMETRI As String = "02"
    Public Const SCRIVI_PARAMETRI As String = "03"
    Public Const FACTORY_UPGRADE As String = "06"
    Public Const RISPRISTINA_PAR_DEFAULT_TUTTI As String = "07"

    ''' <summary>
    ''' The three tunnel stacker queries write this same 0A prefix literally at the start of their
    ''' sData.
    ''' </summary>
    Public Const COMANDI_STACKER As String = "0A"
    Public Const SUB_REQ_STATISTICHE_ERRORI As String = "10"
    Public Const SUB_REQ_ERROR_MASK As String = "12"


    ''' <summary>
    ''' Subheader of the analog family: requests built with it carry an ANALOG_SUB_* code as their
    ''' first data, for example subheader 04 with data C1 reads the dip-switches.
    ''' </summary>
    Public Const FACTORY_ANALOGICA As String = "04"
    ''' <summary>
    ''' Sent with empty data by Tx_CCTalk_Leggi_Tensioni_Istantanee; its value equals
    ''' FACTORY_ANALOGICA, so that request differs from the analog sub-commands only by carrying no
    ''' data.
    ''' </summary>
    Public Const LEGGI_TENSIONI_ISTANTANEE As String = "04"
    ''' <summary>
    ''' Sent with CCT_CHKSUM as data by Tx_SettaChksumBaudRate and
    ''' Tx_CCTalk_Set_Protocollo_Con_Chksum.
    ''' </summary>
    Public Const SEL_CCT_TYPE As String = "25"

    Public Const LEGGI_STATO_AUTOMA As String = "0C"
    Public Const RESET_TENTATIVI_ANTIFRODE As String = "26"

    Public Const SCRIVI_PARAMETRI_BANCONOTA_ARM1 As String = "30"
    Public Const LEGGI_CRC_PARAMETRI_BANCONOTA_ARM1 As String = "31"
    Public Const RISPRISTINA_PAR_DEFAULT_HW As String = "35"
    Public Const RISPRISTINA_PAR_DEFAULT_SW As String = "36"
    Public Const RISPRISTINA_DATI_BANK_DEFAULT_ARM1 As String = "37"

    Public Const SUB_REQ_STORICO_ERRORI As String = "38"
    Public Const SUB_RESET_STORICO_ERRORI As String = "39"
    Public Const SUB_REQ_COUNTER_ACCENSIONI As String = "3A"
    Public Const SCRIVI_PARAMETRI_BANCONOTA_ARM2 As String = "3B"
    Public Const LEGGI_CRC_PARAMETRI_BANCONOTA_ARM2 As String = "3C"
    Public Const RISPRISTINA_DATI_BANK_DEFAULT_ARM2 As String = "3D"
    Public Const SUB_FACTORY_ALL_DATA_BANK_RESET As String = "3E"

    ''' <summary>
    ''' Data values for SEL_CCT_TYPE.
    ''' </summary>
    Public Const CCT_CHKSUM As String = "00"
    Public Const CCT_CRC As String = "01"
    ''' <summary>
    ''' Two-digit codes are one data byte; the four-digit ones add a second byte, such as 0400 read
    ''' by Tx_CCTalk_Leggi_Stato_Calibrazione_Lettore and the 0300/0301 motor pair that differs only
    ''' in its last byte.
    ''' </summary>
    Public Const ANALOG_SUB_CALIBRA As String = "04"
    Public Const ANALOG_SUB_AVANZA_CALIBRA As String = "0401"
    Public Const ANALOG_SUB_STATO_CALIBRA As String = "0400"
    Public Const ANALOG_SUB_SCRIVI_CORRENTI_ISTA As String = "06"
    Public Const ANALOG_SUB_LEGGI_CORRENTI_ISTA As String = "07"
    Public Const ANALOG_SUB_LEGGI_TENSIONE_PASSO As String = "05"
    Public Const ANALOG_SUB_MOTORE_FORW As String = "0300"
    Public Const ANALOG_SUB_MOTORE_REW As String = "0301"
    Public Const ANALOG_SUB_LEGGI_DIPSWITCH As String = "C1"
    Public Const ANALOG_SUB_READ_VLOG As String = "C0"

    ''' <summary>
    ''' Baud-change sub-command and its two data codes; Tx_SettaChksumBaudRate and
    ''' Tx_CCTalk_Cambia_Baud send the code for the new rate while the port is still at the old one,
    ''' then move the port.
    ''' </summary>
    Public Const CAMBIO_BAUD_CCT As String = "20"
    Public Const CAMBIO_BAUD_9600 As String = "00"
    Public Const CAMBIO_BAUD_38400 As String = "01"

    ''' <summary>
    ''' Counts written as hex strings: 0x10 = 16 sensor values plus 0x04 = 4 optic values gives 0x14
    ''' = 20, the number of bytes Tx_CCTalk_Leggi_Tensioni_Istantanee copies.
    ''' </summary>
    Public Const NUM_TENSIONI_SENSORI As String = "10"
    Public Const NUM_TENSIONI_OTTICHE As String = "04"
    Public Const NUM_TENSIONI_TOTALI As String = "14"

    ''' <summary>
    ''' Byte counts in hex for two-byte currents: 0x20 = 32 bytes for 16 values, 0x08 = 8 bytes for
    ''' 4, 0x28 = 40 in all; the two current readers check for 32 and 8.
    ''' </summary>
    Public Const NUM_CORRENTI_SENSORI As String = "20"
    Public Const NUM_CORRENTI_OTTICHE As String = "08"
    Public Const NUM_CORRENTI_TOTALI As String = "28"

    ''' <summary>
    ''' Step counts sent as the last data byte of a current read: 0x10 = 16 steps from step 01, or
    ''' 0x04 = 4 steps from step 0x11 = 17.
    ''' </summary>
    Public Const NUM_PASSI_SENSORI As String = "10"
    Public Const NUM_PASSI_OTTICHE As String = "04"

    Public Const LETTORE_NO_CALIB As Byte = 255
    Public Const LETTORE_CALIBRA_IDLE As Byte = 12
    Public Const LETTORE_CALIBRA_INSER_DATI As Byte = 1
    Public Const LETTORE_CALIBRAZIONE_OTTICHE As Byte = 2
    Public Const LETTORE_ATTESA_INSERIMENTO_CARTA As Byte = 3
    Public Const LETTORE_ATTESA_START_SENSORI As Byte = 4
    Public Const LETTORE_CALIBRA_BANC_AUTO As Byte = 6
    Public Const LETTORE_CAMBIO_MISURA_IDLE As Byte = 7
    Public Const LETTORE_ATTESA_RIMOZIONE_CARTA As Byte = 8
    Public Const LETTORE_CALIBRAZIONE_A_VUOTO As Byte = 9
    Public Const LETTORE_ATTESA_RILETTURA_DATI As Byte = 10


    ''' <summary>
    ''' Parameter addresses as four hex digits, passed to Tx_CCTalk_Leggi_Parametri and
    ''' Tx_CCTalk_Scrivi_Parametri, which pad them to four digits and send them right after the read
    ''' or write subheader.
    ''' </summary>
    Public Const IND_NUMERO_SERIALE As String = "0200"
    Public Const IND_VELOCITA_MOTORE As String = "020D"
    Public Const IND_STACKER_PRESENTE As String = "020E"
    Public Const IND_CHECKSUM_TYPE As String = "020F"
    Public Const IND_CORRENTI_CALIB_SENSORI As String = "0210"
    Public Const IND_CORRENTI_CALIB_OTTICHE As String = "0230"
    Public Const IND_TENSIONI_CALIB_SENSORI As String = "0238"
    Public Const IND_TENSIONI_CALIB_OTTICHE As String = "0248"

    Public Const IND_FATTORE_DI_SCALA_VALUTA As String = "0254"
    Public Const IND_NUMERO_DECIMALI_VALUTA As String = "0256"
    Public Const IND_MASCHERA_BANCONOTE_ABILITATE As String = "0257"
    Public Const IND_TIPI_BANCONOTA_CANALE1 As String = "0258"
    Public Const IND_ID_BANCONOTA_CANALE1 As String = "0260"
    Public Const IND_ID_BANCONOTA_CANALE5 As String = "0280"
    Public Const IND_SOGLIA_MIN_RILEVAMENTO_AF As String = "02A0"
    Public Const IND_VERSIONE_TABELLE_PRM_BANCONOTE As String = "02A2"

    Public Const IND_TABELLA_IMPULSI_VALORE As String = "02AA"
    ''' <summary>
    ''' Unlike the IND_ addresses around them, these two are one-byte step numbers, 01 and 0x11 =
    ''' 17, used as the start step in the current-read requests.
    ''' </summary>
    Public Const IND_CORRENTI_ISTA_PASSO1 As String = "01"
    Public Const IND_CORRENTI_ISTA_PASSO17 As String = "11"

    Public Const IND_PERCENTUALE_CALIB_OTTICA_AF_CENTRALE As String = "02CA"
    Public Const IND_ARM2_GUADAGNO_OP_AMP As String = "02CB"

    Public Const IND_PULSE_TIME_ON_ALT As String = "02CC"
    Public Const IND_PULSE_TIME_OFF_ALT As String = "02CD"
    Public Const IND_PERCENTUALE_CALIB_OTTICA_AF_LATERALE As String = "02AA"

    Public Const IND_DATA_COLLAUDO_FORNITORE As String = "02F9"
    Public Const IND_ESITO_COLLAUDO_FORNITORE As String = "02FD"
    Public Const IND_CRC_PAGINA_PARAMETRI_ARM1 As String = "02FE"
    Public Const IND_PRESENZA_MAGNETICO As String = "0376"
    Public Const IND_FINESTRA As String = "0386" 'indirizzo parametro finestra di acquisizione
    Public Const IND_FINESTRA_PASSO2_SCOPERTO As String = "038A"


    Public Const MONITOR_ANSWER_OK As Integer = 48
    Public Const MONITOR_ANSWER_UPG_FILE_MISMATCH As Integer = 49

    ''' <summary>
    ''' Added to a bank-0 address to reach the matching field of bank 1: 0x02A2 + 0xAC = 0x034E for
    ''' the note-table version.
    ''' </summary>
    Public Const OFFSET_PARAM_BANCO_1 As Long = &HAC
    ''' <summary>
    ''' Tx_CCTalk_Reset_Banco_Parametri_Banconote accepts a bank reset only when the first reply
    ''' byte equals this count.
    ''' </summary>
    Public Const NUMERO_POSIZIONI_PER_OGNI_BANCO As Integer = 29

    ''' <summary>
    ''' Being a Structure field, calls such as diagnostica.add change it in place; a copy made by
    ''' assignment keeps its own count and list and does not see later adds.
    ''' </summary>
    Public diagnostica As tDiagnosticaLettore
    ''' <summary>
    ''' Carries every frame this class sends; the methods assume New managed to create it.
    ''' </summary>
    Public objCCTalk As CMyCCTalk
    ''' <summary>
    ''' Copied from objCCTalk once in New and not reassigned anywhere in this class, even when
    ''' ResetSw closes and reopens the port.
    ''' </summary>
    Public objSerialPort As SerialPort

    ''' <summary>
    ''' Wraps the given port, or Nothing, in a CMyCCTalk. A failure is only logged: objCCTalk then
    ''' stays Nothing, so later methods fail, those with a Try returning False and the three
    ''' pass-throughs below throwing to the caller.
    ''' </summary>
    Public Sub New(Optional ByRef objSeriale As SerialPort = Nothing)
        Try
            objCCTalk = New CMyCCTalk(objSeriale)
            objSerialPort = objCCTalk.objSerialPort
        Catch ex As Exception
            log.Ex("CLettoreBanconote.New()", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Stores the address on objCCTalk as destination_address; nothing else in this class sets it.
    ''' </summary>
    Public Sub SetIndirizzoCCTalk(ByVal indirizzo_cctalk As Byte)
        objCCTalk.destination_address = indirizzo_cctalk
    End Sub

    ''' <summary>
    ''' Changes only the local port rate through objCCTalk; unlike Tx_CCTalk_Cambia_Baud no command
    ''' is sent to the reader.
    ''' </summary>
    Public Function SettaBaudSeriale(ByVal baud As Integer) As Boolean
        SettaBaudSeriale = objCCTalk.ComSetBaudRate(baud)
    End Function

    Public Function ChiudiSeriale() As Boolean
        Return objCCTalk.ComClose()
    End Function

    ''' <summary>
    ''' Runs the restart sequence and returns True only if every stage passes, reporting the failing
    ''' stage through esito. Order matters: the reset goes first, a virtual USB COM port is closed
    ''' and reopened, factory commands are unlocked before the baud and checksum requests that need
    ''' them, and last the reader is polled until it leaves power-up. On success esito keeps the
    ''' caller's value, 2 by default; an exception returns False without changing it.
    ''' </summary>
    Public Function ResetSw(Optional ByRef esito As Integer = 2, Optional ByVal flagDopoIlResetForzaComunicazioneInChiaro As Boolean = False, Optional ByVal flagWaitForLettoreReady As Boolean = True) As Boolean
        Try
            '0 = OK
            '2 = cancel
            '3 = errore aprendo la seriale ovvero aprendo la virtual com
            '4 = errore generico inviando il reset
            '25 = il lettore non esce dal power up
            Dim myCrono As New CMyCrono
            ' Read only for the debug log; its value does not affect the outcome.
            Dim stato_automa_lettore As Byte

            ResetSw = True

            ' A failed reset sets esito 4, and the later stages that test ResetSw are all skipped.
            If Not Me.Tx_CCTalk_Reset() Then
                log.Err("ResetSw: Tx_CCTalk_Reset=false")
                ResetSw = False
                esito = 4
            Else
                log.Msg("ResetSw: Tx_CCTalk_Reset: ok", 1)
            End If
            ' On a virtual COM port the handle is closed and reopened with retries; a failed close
            ' is only logged, and only a failed reopen, esito 3, stops the sequence. A plain
            ' serial port gets Aspetta(1000) instead.
            If objCCTalk.flag_virtual_com_usb Then
                If ResetSw Then
                    If Not objCCTalk.ComClose Then
                        log.Err("ResetSw: ComClose=false")
                    Else
                        log.Msg("ResetSw: ComClose: ok!", 1)
                    End If
                End If
                If ResetSw Then
                    Aspetta(500)
                    If Not objCCTalk.ComOpenConRetry(0, 0, False, True, 1000) Then
                        log.Err("ResetSw: objCCTalk.ComOpenConRetry=false")
                        ResetSw = False
                        esito = 3
                    Else
                        log.Msg("ResetSw: objCCTalk.ComOpenConRetry: ok!", 1)
                    End If
                End If
            Else
                Aspetta(1000)

            End If
            If ResetSw Then
                If Not Me.Tx_CCTalk_Abilita_Comandi_Fabbrica() Then
                    esito = 4
                    log.Err("ResetSw: Tx_CCTalk_Abilita_Comandi_Fabbrica=false")
                    ResetSw = False
                Else
                    log.Msg("ResetSw: Tx_CCTalk_Abilita_Comandi_Fabbrica: ok", 1)
                End If
            End If

            If ResetSw Then
                ' A failed state read here is logged and the sequence carries on.
                If Me.Tx_CCTalk_Leggi_Stato_Automa_Lettore(stato_automa_lettore) Then
                    log.Msg("Debug: stato=" & stato_automa_lettore, 1)
                Else
                    log.Err("Debug: Tx_CCTalk_Leggi_Stato_Automa_Lettore=false")
                End If

                ' Cleared after the unlock and before the baud/checksum negotiation, so every
                ' request from here on goes out with the flag off.
                If flagDopoIlResetForzaComunicazioneInChiaro Then
                    objCCTalk.flag_comunicazione_cripto = False
                End If

                ' ResetSw is reused as the loop's success flag: reset to False, then
                ' Tx_SettaChksumBaudRate(9600, 200) is retried with Aspetta(50) between attempts
                ' until one succeeds or 5000 passes on the CMyCrono timer; running out of time
                ' gives esito 4.
                ResetSw = False
                myCrono.Timeout(5000)
                While Not myCrono.TimeoutExpired And Not ResetSw
                    ResetSw = False
                    If Me.Tx_SettaChksumBaudRate(9600, 200) Then
                        ResetSw = True
                    Else
                        log.Err("ResetSw: Tx_SettaChksumBaudRate=false")
                        Aspetta(50)
                    End If
                End While
                If Not ResetSw Then
                    ResetSw = False
                    esito = 4
                Else
                    log.Msg("ResetSw: Tx_SettaChksumBaudRate: ok", 1)
                End If
            End If

            ' A second call with a 100 reply wait repeats the same 9600/checksum setting after the
            ' loop succeeded; its failure alone also gives esito 4.
            If ResetSw Then
                If Not Me.Tx_SettaChksumBaudRate(9600, 100) Then
                    esito = 4
                    log.Err("ResetSw: Tx_SettaChksumBaudRate=false")
                    ResetSw = False
                Else
                    log.Msg("ResetSw: Tx_SettaChksumBaudRate: ok", 1)
                End If

            End If

            ' Skipped when flagWaitForLettoreReady is False; otherwise waits up to 12000 for the
            ' state to turn nonzero, and a timeout gives esito 25. oStatus gets the last state
            ' read and is not used further.
            If ResetSw And flagWaitForLettoreReady Then
                Dim timeout_ms As Integer = 12000
                Dim oStatus As Byte = 0
                If Not Wait_Lettore_Esce_Da_PowerUp(timeout_ms, oStatus) Then
                    esito = 25
                    log.Err("ResetSw: Wait_Lettore_Esce_Da_PowerUp=false")
                    ResetSw = False
                End If
            End If

        Catch ex As Exception
            log.Ex("ResetSw", ex)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Leaves the port and the reader at valore_baud with checksum framing selected. If the port
    ''' already runs at valore_baud, the checksum selection is tried directly first. Otherwise, or
    ''' if that fails, the reader is taken to be at the other rate: the port moves there, the
    ''' baud-change code for valore_baud is sent, the port follows, and checksum is selected again.
    ''' That is tried three times (retry 0, 1, 2) before the port goes back to its starting rate and
    ''' False is returned. Any value other than 9600 is handled as 38400.
    ''' </summary>
    Public Function Tx_SettaChksumBaudRate(ByVal valore_baud As Long, Optional ByVal attesaRxMs As Long = 100) As Boolean
        Try
            Dim retry As Byte
            Dim flagBaudAttualeDiversa As Boolean = False
            Dim baud_attuale As Long = objCCTalk.GetMyBaudrate()
            log.Msg("Tx_SettaChksumBaudRate: baud_attuale=" & baud_attuale & "; valore_baud=" & valore_baud & "; flagBaudAttualeDiversa=" & flagBaudAttualeDiversa, True)

            If baud_attuale <> valore_baud Then
                flagBaudAttualeDiversa = True
            End If

            If flagBaudAttualeDiversa = False Then
                Aspetta(50)
                ' attesaRxMs is used for this direct attempt and for the baud-change requests; the
                ' checksum selections that follow a baud change pass a fixed 500.
                If objCCTalk.SendComandoFactory(SEL_CCT_TYPE, CCT_CHKSUM, "", attesaRxMs, False, 5) Then
                    Return True
                End If
            End If

            retry = 0
            Do
                ' Example: target 9600 with the port at 38400 skips the direct try; the port is
                ' set to 38400, the 9600 code is sent, the port drops to 9600, and SEL_CCT_TYPE
                ' with CCT_CHKSUM must then be answered at 9600.
                If valore_baud = 9600 Then
                    log.Msg("Provo a trasmettere a 38400...", 1)
                    objCCTalk.ComSetBaudRate(38400)
                    Aspetta(50)

                    ' Passes 1 as the last argument where the other calls here pass 5; the
                    ' surrounding Do loop supplies up to three attempts.
                    If objCCTalk.SendComandoFactory(CAMBIO_BAUD_CCT, CAMBIO_BAUD_9600, "", attesaRxMs, False, 1) Then
                        objCCTalk.ComSetBaudRate(9600)
                        log.Msg("Tx_SettaChksumBaudRate: ComSetBaudRate(9600)=ok", 1)
                        Aspetta(50)

                        If objCCTalk.SendComandoFactory(SEL_CCT_TYPE, CCT_CHKSUM, "", 500, False, 5) = True Then
                            Return True
                        End If
                        log.Err("Tx_SettaChksumBaudRate: objCCTalk.SendComandoFactory(SEL_CCT_TYPE, CCT_CHKSUM)=false")
                    End If
                Else
                    log.Msg("Provo a trasmettere a 9600...", 1)
                    objCCTalk.ComSetBaudRate(9600)
                    Aspetta(50)

                    If objCCTalk.SendComandoFactory(CAMBIO_BAUD_CCT, CAMBIO_BAUD_38400, "", attesaRxMs, False, 1) Then
                        objCCTalk.ComSetBaudRate(38400)
                        log.Msg("Tx_SettaChksumBaudRate: ComSetBaudRate(38400)=ok", 1)
                        Aspetta(50)

                        If objCCTalk.SendComandoFactory(SEL_CCT_TYPE, CCT_CHKSUM, "", 500, False, 5) = True Then
                            Return True
                        End If
                        log.Err("Tx_SettaChksumBaudRate: objCCTalk.SendComandoFactory(SEL_CCT_TYPE, CCT_CHKSUM)=false")
                    End If
                End If

                log.Err("Tx_SettaChksumBaudRate: retry=" & retry)

                retry += 1
            Loop While retry <= 2

            log.Err("TxSettaChksumBaudRate(" & valore_baud & ")=false")

            ' Reached only after all three attempts fail; the port returns to the rate read at
            ' entry, whatever rate the reader was left at.
            objCCTalk.ComSetBaudRate(baud_attuale)
            log.Msg("Ripristino baud=" & baud_attuale, 1)
        Catch ex As Exception
            log.Ex("TxSettaChksumBaudRate", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' A SCRIVI_PARAMETRI request with no data; Tx_CCTalk_Scrivi_NSeriale and
    ''' Calibrazione_Guadagno_AF commit through this, and Tx_CCTalk_Scrivi_Parametri sends the same
    ''' request inline.
    ''' </summary>
    Public Function Tx_CCTalk_Conferma_In_Flash() As Boolean
        Try
            If objCCTalk.SendComandoFactory(SCRIVI_PARAMETRI, "", "", 500, False, 5) Then
                log.Msg("Tx_CCTalk_Conferma_In_Flash: Ok!", True)
                Return True
            End If
        Catch ex As Exception
            log.Err("Tx_CCTalk_Conferma_In_Flash: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Every factory request in ResetSw after the reset depends on this unlock succeeding first.
    ''' </summary>
    Public Function Tx_CCTalk_Abilita_Comandi_Fabbrica() As Boolean
        Try
            If objCCTalk.SendComandoFactory(ABILITA_FACTORY_COMAND, ABILITA_FACTORY_COMAND_PASSWORD, "", 500, False, 5) Then
                Return True
            End If
        Catch ex As Exception
            log.Err("Tx_CCTalk_Abilita_Comandi_Fabbrica: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Writes the serial as the address 0200 followed by the HexConv text of num_seriale in one
    ''' SCRIVI_PARAMETRI request, then commits through Tx_CCTalk_Conferma_In_Flash when asked; both
    ''' steps must succeed for True.
    ''' </summary>
    Public Function Tx_CCTalk_Scrivi_NSeriale(ByVal num_seriale As Long, ByVal flag_conferma_flash As Boolean) As Boolean
        Try
            Dim sSeriale As String = ""
            sSeriale = HexConv(num_seriale, 8, True)
            If objCCTalk.SendComandoFactory(SCRIVI_PARAMETRI, IND_NUMERO_SERIALE & sSeriale, "", 500, False, 5) Then
                If flag_conferma_flash Then
                    If Tx_CCTalk_Conferma_In_Flash() Then Return True
                Else
                    Return True
                End If
            End If
        Catch ex As Exception
            log.Err("Tx_CCTalk_Scrivi_NSeriale: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Encodes the request as the address padded to four hex digits followed by two hex digits per
    ''' byte, so address 20E with bytes {1} gives 020E01. Only the first num_byte entries are sent;
    ''' a num_byte larger than the array raises an exception, which is logged and returns False.
    ''' With flag_conferma_flash a second, data-less SCRIVI_PARAMETRI commits the write, and both
    ''' requests must succeed.
    ''' </summary>
    Public Function Tx_CCTalk_Scrivi_Parametri(ByVal indirizzo As String, ByVal num_byte As Long, ByVal dati_da_scrivere() As Byte, ByVal flag_conferma_flash As Boolean) As Boolean
        Try
            Dim sDati As String = indirizzo.PadLeft(4, "0"c)
            For i As Long = 0 To num_byte - 1
                sDati &= Hex(dati_da_scrivere(i)).PadLeft(2, "0"c)
            Next
            If objCCTalk.SendComandoFactory(SCRIVI_PARAMETRI, sDati, "", 1000, False, 5) Then
                If flag_conferma_flash Then
                    If objCCTalk.SendComandoFactory(SCRIVI_PARAMETRI, "", "", 500, False, 5) Then Return True
                Else
                    Return True
                End If
            End If
        Catch ex As Exception
            log.Err("Tx_CCTalk_Scrivi_Parametri: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Reads num_byte bytes with one request whose data is 02, the four-digit address and the count
    ''' as two hex digits: address 0200 with 3 bytes gives 02020003. The reply must hold exactly
    ''' num_byte bytes; dati_letti is then resized one slot at a time to the length of bufferData
    ''' and filled from it, so whatever size the caller passed in is replaced.
    ''' </summary>
    Public Function Tx_CCTalk_Leggi_Parametri(ByVal indirizzo As String, ByVal num_byte As Long, ByRef dati_letti() As Byte) As Boolean
        Dim result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE
        Try
            Dim msgRx As CMyCCTalk.tCCTalkMsg
            msgRx = New CMyCCTalk.tCCTalkMsg
            Dim msgTx As CMyCCTalk.tCCTalkMsg
            msgTx = New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.FACTORY_COMAND
            msgTx.sData = LEGGI_PARAMETRI.PadLeft(2, "0"c) & indirizzo.PadLeft(4, "0"c) & Hex(num_byte).PadLeft(2, "0"c)
            If objCCTalk.TxCommand(msgTx, msgRx, result_comunicazione) Then
                ' A reply of the wrong length is rejected before any copying, so dati_letti is
                ' left as the caller passed it.
                If msgRx.numByteData <> num_byte Then
                    log.Err("Tx_CCTalk_Leggi_Parametri: msgRx.numByteData=" & msgRx.numByteData)
                    Return False
                End If
                For i As Integer = 0 To UBound(msgRx.bufferData)
                    ReDim Preserve dati_letti(i)
                    dati_letti(i) = msgRx.bufferData(i)
                Next
                Return True
            End If
        Catch ex As Exception
            log.Err("Tx_CCTalk_Leggi_Parametri: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Reads three bytes at 0200 and builds the number least significant byte first: the loop runs
    ''' from the last byte down, multiplying by 256 each step, so bytes {0x01, 0x02, 0x03} give
    ''' 0x030201 = 197121. num_seriale is 0 whenever the read fails.
    ''' </summary>
    Public Function Tx_CCTalk_Leggi_NSeriale(ByRef num_seriale As Long) As Boolean
        Try
            num_seriale = 0
            Dim dati_letti() As Byte = Nothing
            If Tx_CCTalk_Leggi_Parametri(IND_NUMERO_SERIALE, 3, dati_letti) Then
                Dim valore As Long = 0
                For i As Integer = UBound(dati_letti) To 0 Step -1
                    valore = valore * 256
                    valore = valore + dati_letti(i)
                Next
                num_seriale = valore
                Return True
            End If
        Catch ex As Exception
            log.Err("Tx_CCTalk_Scrivi_NSeriale: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sends analog data C1 and accepts only a reply of exactly one byte; on any other outcome
    ''' stato_dipswitch stays 0.
    ''' </summary>
    Public Function Tx_CCTalk_Leggi_Dipswitch(ByRef stato_dipswitch As Byte) As Boolean
        Dim result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE
        Try
            stato_dipswitch = 0
            Dim msgRx As CMyCCTalk.tCCTalkMsg
            msgRx = New CMyCCTalk.tCCTalkMsg
            Dim msgTx As CMyCCTalk.tCCTalkMsg
            msgTx = New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.FACTORY_COMAND
            msgTx.subheader = FACTORY_ANALOGICA
            msgTx.sData = ANALOG_SUB_LEGGI_DIPSWITCH
            If objCCTalk.TxCommand(msgTx, msgRx, result_comunicazione) Then
                If msgRx.numByteData = 1 Then
                    stato_dipswitch = msgRx.bufferData(0)
                    Return True
                End If
            End If
        Catch ex As Exception
            log.Err("Tx_CCTalk_Leggi_Dipswitch: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sends sub-command 15 under the analog subheader with the step one-based and the current as
    ''' four hex digits: passo 0 with corrente 300 gives data 1501012C. The reply must be a single
    ''' byte, the voltage; the reply wait is 1000 with num_max_retry 1.
    ''' </summary>
    Public Function Tx_CCTalk_Test_Sensori_Seq_Predefinita(ByVal passo As Integer, ByVal corrente As Integer, ByRef tensione As Byte) As Boolean
        Dim result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE
        Try
            tensione = 0
            Dim msgRx As CMyCCTalk.tCCTalkMsg
            msgRx = New CMyCCTalk.tCCTalkMsg
            Dim msgTx As CMyCCTalk.tCCTalkMsg
            msgTx = New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.FACTORY_COMAND
            msgTx.subheader = FACTORY_ANALOGICA
            msgTx.sData = "15" & Hex(passo + 1).PadLeft(2, "0"c) & Hex(corrente).PadLeft(4, "0"c)
            msgTx.rx_timeout_ms = 1000
            msgTx.num_max_retry = 1
            If objCCTalk.TxCommand(msgTx, msgRx, result_comunicazione) Then
                If msgRx.numByteData = 1 Then
                    tensione = msgRx.bufferData(0)
                    Return True
                End If
            End If
        Catch ex As Exception
            log.Err("Tx_CCTalk_Test_Sensori_Seq_Predefinita: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' One-byte state read with a 100 reply wait and num_max_retry 1; ResetSw logs it and
    ''' Wait_Lettore_Esce_Da_PowerUp treats any nonzero value as the end of power-up. stato is 0 on
    ''' any failure.
    ''' </summary>
    Public Function Tx_CCTalk_Leggi_Stato_Automa_Lettore(ByRef stato As Byte) As Boolean
        Dim result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE
        Try
            stato = 0
            Dim msgRx As CMyCCTalk.tCCTalkMsg
            msgRx = New CMyCCTalk.tCCTalkMsg
            Dim msgTx As CMyCCTalk.tCCTalkMsg
            msgTx = New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.FACTORY_COMAND
            msgTx.subheader = LEGGI_STATO_AUTOMA
            msgTx.num_max_retry = 1
            msgTx.rx_timeout_ms = 100
            If objCCTalk.TxCommand(msgTx, msgRx, result_comunicazione) Then
                If msgRx.numByteData = 1 Then
                    stato = msgRx.bufferData(0)
                    Return True
                End If
            End If
        Catch ex As Exception
            log.Err("Tx_CCTalk_Leggi_Stato_Automa_Lettore: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sends analog data 0400 with a 200 reply wait and num_max_retry 2; a reply of any length
    ''' other than one byte gives False with stato 0.
    ''' </summary>
    Public Function Tx_CCTalk_Leggi_Stato_Calibrazione_Lettore(ByRef stato As Byte) As Boolean
        Dim result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE
        Try
            stato = 0
            Dim msgRx As CMyCCTalk.tCCTalkMsg
            msgRx = New CMyCCTalk.tCCTalkMsg
            Dim msgTx As CMyCCTalk.tCCTalkMsg
            msgTx = New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.FACTORY_COMAND
            msgTx.subheader = FACTORY_ANALOGICA
            msgTx.sData = ANALOG_SUB_STATO_CALIBRA
            msgTx.rx_timeout_ms = 200
            msgTx.num_max_retry = 2
            If objCCTalk.TxCommand(msgTx, msgRx, result_comunicazione) Then
                If msgRx.numByteData = 1 Then
                    stato = msgRx.bufferData(0)
                    Return True
                End If
            End If
        Catch ex As Exception
            log.Err("Tx_CCTalk_Leggi_Stato_Calibrazione_Lettore: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Accepts a reply of one byte or more and keeps only the first; vlog is optional, so a call
    ''' without an argument only checks that the reader answers.
    ''' </summary>
    Public Function Tx_CCTalk_Leggi_Vlog(Optional ByRef vlog As Byte = 0) As Boolean
        Dim result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE
        Try
            vlog = 0
            Dim msgRx As CMyCCTalk.tCCTalkMsg
            msgRx = New CMyCCTalk.tCCTalkMsg
            Dim msgTx As CMyCCTalk.tCCTalkMsg
            msgTx = New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.FACTORY_COMAND
            msgTx.subheader = FACTORY_ANALOGICA
            msgTx.sData = ANALOG_SUB_READ_VLOG
            If objCCTalk.TxCommand(msgTx, msgRx, result_comunicazione) Then
                If msgRx.numByteData >= 1 Then
                    vlog = msgRx.bufferData(0)
                    log.Msg("Tx_CCTalk_Leggi_Vlog: vlog=" & vlog, True)
                    Return True
                End If
            End If
        Catch ex As Exception
            log.Err("Tx_CCTalk_Leggi_Vlog: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Reads 020E first only to log its current value, then overwrites the byte with 1 or 0 in the
    ''' same array and writes it back; if the read fails nothing is written. The read must return
    ''' exactly one byte, so index 0 stays valid after Tx_CCTalk_Leggi_Parametri resizes the array.
    ''' </summary>
    Public Function Tx_CCTalk_Scrivi_Stacker_Presente(ByVal flagPresente As Boolean, ByVal flag_conferma_flash As Boolean) As Boolean
        Try
            Dim flagEsito As Boolean = False
            Dim dati_da_scrivere() As Byte = New Byte(0) {}
            flagEsito = Me.Tx_CCTalk_Leggi_Parametri(CLettoreBanconote.IND_STACKER_PRESENTE, 1, dati_da_scrivere)
            If flagEsito Then
                log.Msg("Valore attuale parametro 0x020E = 0x" & Hex(dati_da_scrivere(0)).PadLeft(2, "0"c), True)
                dati_da_scrivere(0) = 0
                If flagPresente Then
                    dati_da_scrivere(0) = 1
                End If
                flagEsito = Me.Tx_CCTalk_Scrivi_Parametri(CLettoreBanconote.IND_STACKER_PRESENTE, 1, dati_da_scrivere, flag_conferma_flash)
            End If
            If flagEsito Then
                log.Msg("Scrittura ok parametro 0x020E = 0x" & Hex(dati_da_scrivere(0)).PadLeft(2, "0"c), True)
            End If
            Return flagEsito
        Catch ex As Exception
            log.Err("Tx_CCTalk_Scrivi_Stacker_Presente: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Only a stored byte of exactly 1 counts as present; 0, 2 or any other value reads as absent
    ''' while the call still returns True.
    ''' </summary>
    Public Function Tx_CCTalk_Leggi_Parametro_Stacker_Presente(ByRef flagPresente As Boolean) As Boolean
        Try
            flagPresente = False
            Dim flagEsito As Boolean = False
            Dim dati_da_leggere() As Byte = New Byte(0) {}
            flagEsito = Me.Tx_CCTalk_Leggi_Parametri(CLettoreBanconote.IND_STACKER_PRESENTE, 1, dati_da_leggere)
            If flagEsito Then
                If dati_da_leggere(0) = 1 Then flagPresente = True
                Return True
            End If
        Catch ex As Exception
            log.Err("Tx_CCTalk_Leggi_Parametro_Stacker_Presente: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Runs the motor forward (0300) or backward (0301) under the analog subheader with a 2000
    ''' reply wait. The first two reply bytes form the pulse count high byte first, so 0x01, 0x2C
    ''' gives 300, and the third is the motor current. A reply shorter than three bytes turns a
    ''' transport success into ERRORE_RISPOSTA_NON_VALIDA in res.
    ''' </summary>
    Public Function Tx_CCTalk_Muovi_Motore(ByVal flagAvanti As Boolean, ByRef impulsi_letti As Long, ByRef corrente_motore As Byte, ByRef res As CMyCCTalk.RISULTATO_COMUNICAZIONE) As Boolean
        Try
            Dim msgRx As CMyCCTalk.tCCTalkMsg
            msgRx = New CMyCCTalk.tCCTalkMsg
            Dim msgTx As CMyCCTalk.tCCTalkMsg
            msgTx = New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.FACTORY_COMAND
            msgTx.subheader = FACTORY_ANALOGICA
            If flagAvanti Then
                msgTx.sData = ANALOG_SUB_MOTORE_FORW
            Else
                msgTx.sData = ANALOG_SUB_MOTORE_REW
            End If
            msgTx.rx_timeout_ms = 2000
            msgTx.num_max_retry = 1
            If objCCTalk.TxCommand(msgTx, msgRx, res) Then
                If msgRx.numByteData >= 3 Then
                    impulsi_letti = msgRx.bufferData(0) * 256 + msgRx.bufferData(1)
                    corrente_motore = msgRx.bufferData(2)
                    Return True
                End If
                res = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE_RISPOSTA_NON_VALIDA
            End If
            log.Err("Tx_CCTalk_Muovi_Motore: res=" & res.ToString)
        Catch ex As Exception
            log.Err("Tx_CCTalk_Muovi_Motore: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Same SEL_CCT_TYPE/CCT_CHKSUM request as the direct path of Tx_SettaChksumBaudRate, without
    ''' touching the port rate.
    ''' </summary>
    Public Function Tx_CCTalk_Set_Protocollo_Con_Chksum() As Boolean
        Try
            If objCCTalk.SendComandoFactory(SEL_CCT_TYPE, CCT_CHKSUM, "", 500, False, 5) Then
                Return True
            End If
        Catch ex As Exception
            log.Ex("Tx_CCTalk_Set_Protocollo_Con_Chksum", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Uses the single-argument TxCommand, so success rests only on what that call returns; no
    ''' reply data is examined.
    ''' </summary>
    Public Function Tx_CCTalk_Reset_Tentativi_Frode() As Boolean
        Try
            Dim msgTx As CMyCCTalk.tCCTalkMsg
            msgTx = New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.FACTORY_COMAND
            msgTx.subheader = RESET_TENTATIVI_ANTIFRODE
            If objCCTalk.TxCommand(msgTx) Then Return True
        Catch ex As Exception
            log.Err("Tx_CCTalk_Leggi_Parametro_Stacker_Presente: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' A single request, analog subheader with data 04, passing 0 as the last SendComandoFactory
    ''' argument where most callers here pass 5.
    ''' </summary>
    Public Function Tx_CCTalk_EntraEsci_Calibrazione() As Boolean
        Try
            If objCCTalk.SendComandoFactory(FACTORY_ANALOGICA, ANALOG_SUB_CALIBRA, "", 500, False, 0) Then
                Return True
            End If
        Catch ex As Exception
            log.Ex("Tx_CCTalk_EntraEsci_Calibrazione", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Subheader 07 with no data; the SW variant below sends 36 instead. Neither is followed by a
    ''' flash commit in this class.
    ''' </summary>
    Public Function Tx_CCTalk_Ripristina_Parametri_Flash_Default_Tutti() As Boolean
        Try
            If objCCTalk.SendComandoFactory(RISPRISTINA_PAR_DEFAULT_TUTTI, "", "", 500, False, 5) Then
                Return True
            End If
        Catch ex As Exception
            log.Ex("Tx_CCTalk_Ripristina_Parametri_Flash_Default_Tutti", ex)
        End Try
        Return False
    End Function

    Public Function Tx_CCTalk_Ripristina_Parametri_Flash_Default_SW() As Boolean
        Try
            If objCCTalk.SendComandoFactory(RISPRISTINA_PAR_DEFAULT_SW, "", "", 500, False, 5) Then
                Return True
            End If
        Catch ex As Exception
            log.Ex("Tx_CCTalk_Ripristina_Parametri_Flash_Default_SW", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Subheader 04 with empty data and a 100 reply wait. It needs at least 20 reply bytes (0x14,
    ''' as in NUM_TENSIONI_TOTALI) and copies exactly the first 20, ignoring any extra; the array
    ''' grows one slot at a time and ends with 20 elements.
    ''' </summary>
    Public Function Tx_CCTalk_Leggi_Tensioni_Istantanee(ByRef tensioni() As Byte) As Boolean
        Dim result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE
        Try
            Dim msgRx As CMyCCTalk.tCCTalkMsg
            msgRx = New CMyCCTalk.tCCTalkMsg
            Dim msgTx As CMyCCTalk.tCCTalkMsg
            msgTx = New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.FACTORY_COMAND
            msgTx.subheader = LEGGI_TENSIONI_ISTANTANEE
            msgTx.sData = ""
            msgTx.rx_timeout_ms = 100
            msgTx.num_max_retry = 1
            If objCCTalk.TxCommand(msgTx, msgRx, result_comunicazione) Then
                If msgRx.numByteData >= 20 Then
                    For i As Integer = 0 To 19
                        ReDim Preserve tensioni(i)
                        tensioni(i) = msgRx.bufferData(i)
                    Next
                    Return True
                End If
            End If
        Catch ex As Exception
            log.Err("Tx_CCTalk_Leggi_Tensioni_Istantanee: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Requests data 07 11 04: currents from step 0x11 = 17 for 4 steps. Each value is two bytes,
    ''' high byte first, so 0x02, 0x26 gives 550; eight bytes fill correnti(0) to correnti(3).
    ''' </summary>
    Public Function Tx_CCTalk_Leggi_Correnti_Istantanee_Ottiche(ByRef correnti() As UShort) As Boolean
        Dim result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE
        Try
            Dim msgRx As CMyCCTalk.tCCTalkMsg
            msgRx = New CMyCCTalk.tCCTalkMsg
            Dim msgTx As CMyCCTalk.tCCTalkMsg
            msgTx = New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.FACTORY_COMAND
            msgTx.subheader = FACTORY_ANALOGICA
            msgTx.sData = ANALOG_SUB_LEGGI_CORRENTI_ISTA & IND_CORRENTI_ISTA_PASSO17 & NUM_PASSI_OTTICHE
            msgTx.rx_timeout_ms = 100
            msgTx.num_max_retry = 2
            If objCCTalk.TxCommand(msgTx, msgRx, result_comunicazione) Then
                If msgRx.numByteData >= 8 Then
                    Dim j As Integer = 0
                    For i As Integer = 0 To 3
                        ReDim Preserve correnti(i)
                        correnti(i) = msgRx.bufferData(j) * 256
                        correnti(i) += msgRx.bufferData(j + 1)
                        j += 2
                    Next
                    Return True
                End If
            End If
        Catch ex As Exception
            log.Err("Tx_CCTalk_Leggi_Correnti_Istantanee_Ottiche: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Same layout as the optic read, but from step 01 for 0x10 = 16 steps, so 32 bytes fill
    ''' correnti(0) to correnti(15).
    ''' </summary>
    Public Function Tx_CCTalk_Leggi_Correnti_Istantanee_Sensori(ByRef correnti() As UShort) As Boolean
        Dim result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE
        Try
            Dim msgRx As CMyCCTalk.tCCTalkMsg
            msgRx = New CMyCCTalk.tCCTalkMsg
            Dim msgTx As CMyCCTalk.tCCTalkMsg
            msgTx = New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.FACTORY_COMAND
            msgTx.subheader = FACTORY_ANALOGICA
            msgTx.sData = ANALOG_SUB_LEGGI_CORRENTI_ISTA & IND_CORRENTI_ISTA_PASSO1 & NUM_PASSI_SENSORI
            msgTx.rx_timeout_ms = 100
            msgTx.num_max_retry = 2
            If objCCTalk.TxCommand(msgTx, msgRx, result_comunicazione) Then
                If msgRx.numByteData >= 32 Then
                    Dim j As Integer = 0
                    For i As Integer = 0 To 15
                        ReDim Preserve correnti(i)
                        correnti(i) = msgRx.bufferData(j) * 256
                        correnti(i) += msgRx.bufferData(j + 1)
                        j += 2
                    Next
                    Return True
                End If
            End If
        Catch ex As Exception
            log.Err("Tx_CCTalk_Leggi_Correnti_Istantanee_Sensori: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Asks the reader to switch to baud_desiderata, trying at most twice; after a failed send the
    ''' port is toggled between 9600 and 38400 so the second try reaches a reader still at the other
    ''' rate. If both fail the port goes back to its initial rate and False is returned; on success
    ''' the port moves to baud_desiderata, or back to the initial rate when
    ''' flag_cambia_anche_la_seriale is False. A failing ComSetBaudRate also makes the result False.
    ''' Any rate other than 9600 sends the 38400 code.
    ''' </summary>
    Public Function Tx_CCTalk_Cambia_Baud(ByVal baud_desiderata As Long, Optional ByVal flag_cambia_anche_la_seriale As Boolean = True) As Boolean
        Try
            Dim baud_iniziale As Long = objCCTalk.GetMyBaudrate()
            Dim baud_attuale As Long = objCCTalk.GetMyBaudrate()
            Dim esito As Boolean = False
            Dim retry As Integer = 0
            Do
                If baud_desiderata = 9600 Then
                    If objCCTalk.SendComandoFactory(CAMBIO_BAUD_CCT, CAMBIO_BAUD_9600, "", 500, False, 0) Then
                        esito = True
                    End If
                Else
                    If objCCTalk.SendComandoFactory(CAMBIO_BAUD_CCT, CAMBIO_BAUD_38400, "", 500, False, 0) Then
                        esito = True
                    End If
                End If
                ' Re-read on each pass so the toggle follows the port's current rate: port at 9600
                ' and a failed send moves it to 38400 for the retry.
                baud_attuale = objCCTalk.GetMyBaudrate()
                If Not esito Then
                    If baud_attuale = 9600 Then
                        objCCTalk.ComSetBaudRate(38400)
                    Else
                        objCCTalk.ComSetBaudRate(9600)
                    End If
                End If
                If esito Then
                    Exit Do
                End If
                retry += 1
            Loop While retry <= 1
            If Not esito Then flag_cambia_anche_la_seriale = False
            If Not flag_cambia_anche_la_seriale Then baud_desiderata = baud_iniziale
            If Not objCCTalk.ComSetBaudRate(baud_desiderata) Then esito = False
            Return esito
        Catch ex As Exception
            log.Ex("Tx_CCTalk_Cambia_Baud", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sends the RESET_DEVICE header with no data through the single-argument TxCommand; ResetSw
    ''' calls this first.
    ''' </summary>
    Public Function Tx_CCTalk_Reset() As Boolean
        Try
            Dim msgTx As CMyCCTalk.tCCTalkMsg
            msgTx = New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.RESET_DEVICE
            Return objCCTalk.TxCommand(msgTx)
        Catch ex As Exception
            log.Err("Tx_CCTalk_Reset: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Reads six bytes at 0x02A2 plus the bank offset (bank 1: 0x034E). quale_banco must be 0 or 1;
    ''' any other index throws inside the Try and returns False. A zero in either of the first two
    ''' bytes leaves sVersione empty yet returns True. Otherwise the text is two characters, three
    ''' hex fields without leading zeros, then the last byte: {0x41, 0x42, 0x01, 0x02, 0x10, 0x03}
    ''' gives AB.1.2.10.3.
    ''' </summary>
    Public Function Tx_CCTalk_Leggi_Versione_Parametri_Banconote(ByRef sVersione As String, Optional ByVal quale_banco As Byte = 0) As Boolean
        Try
            sVersione = ""
            Dim dati_letti() As Byte = Nothing
            Dim indirizzo As Long
            Dim sIndirizzo As String
            Dim offset_banco() As Long = {0, OFFSET_PARAM_BANCO_1}
            indirizzo = Val("&H02A2") + offset_banco(quale_banco)
            sIndirizzo = HexConv(indirizzo, 4, False)
            If Not Me.Tx_CCTalk_Leggi_Parametri(sIndirizzo, 6, dati_letti) Then
                log.Err("Tx_CCTalk_Leggi_Versione_Parametri_Banconote: Tx_CCTalk_Leggi_Parametri=false")
                Return False
            End If
            If dati_letti(0) = 0 Or dati_letti(1) = 0 Then
            Else
                sVersione = Chr(dati_letti(0)) & Chr(dati_letti(1))
                sVersione = sVersione & "." & Hex(dati_letti(2))
                sVersione = sVersione & "." & Hex(dati_letti(3))
                sVersione = sVersione & "." & Hex(dati_letti(4))
                ' Bytes up to 15 fit a single hex digit and are shown that way; larger ones are
                ' rendered as a character, so 0x61 gives a.
                If dati_letti(5) > 15 Then
                    sVersione = sVersione & "." & Chr(dati_letti(5))
                Else
                    sVersione = sVersione & "." & Hex(dati_letti(5))
                End If
            End If
            Return True
        Catch ex As Exception
            log.Err("Tx_CCTalk_Leggi_Versione_Parametri_Banconote: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Needs exactly eight reply bytes and splits them into two four-byte values at offsets 0 and 4
    ''' through NumeroDaBufferStartNumByte with the True flag; both outputs stay 0 otherwise.
    ''' </summary>
    Public Function Tx_CCTalk_Req_Error_Mask(ByRef errori_1 As Long, ByRef errori_2 As Long) As Boolean
        Dim result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE
        Try
            errori_1 = 0
            errori_2 = 0
            Dim msgRx As CMyCCTalk.tCCTalkMsg
            msgRx = New CMyCCTalk.tCCTalkMsg
            Dim msgTx As CMyCCTalk.tCCTalkMsg
            msgTx = New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.FACTORY_COMAND
            msgTx.subheader = SUB_REQ_ERROR_MASK
            msgTx.num_max_retry = 2
            If objCCTalk.TxCommand(msgTx, msgRx, result_comunicazione) Then
                If msgRx.numByteData = 8 Then
                    errori_1 = NumeroDaBufferStartNumByte(msgRx.bufferData, 0, 4, True)
                    errori_2 = NumeroDaBufferStartNumByte(msgRx.bufferData, 4, 4, True)
                    Return True
                End If
            End If
        Catch ex As Exception
            log.Err("Tx_CCTalk_Req_Error_Mask: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sends one raw byte through SendToMonitor and collects the reply as text, trying up to
    ''' num_retry times; num_retry 0 makes no attempt and returns False.
    ''' </summary>
    Public Function Tx_Monitor_V(ByRef sRxAscii As String, Optional ByVal num_retry As Integer = 3) As Boolean
        Try
            sRxAscii = ""
            For iRetry As Integer = 0 To num_retry - 1
                Dim sRisposta As String
                Dim bufferTx(0) As Byte
                bufferTx(0) = 86
                Dim bufferRx() As Byte = Nothing
                sRisposta = objCCTalk.SendToMonitor(bufferTx, 50, bufferRx, 0)
                If sRisposta.Trim.Length > 0 Then
                    ' Characters are taken only from the bytes after the first one, as many as
                    ' were sent, so a one-byte reply counts as a failed try. A Nothing bufferRx
                    ' makes UBound throw, which ends all retries with False.
                    If UBound(bufferRx) > UBound(bufferTx) Then
                        For i As Integer = UBound(bufferTx) + 1 To UBound(bufferRx)
                            sRxAscii &= Chr(bufferRx(i))
                        Next
                        Return True
                    End If
                End If
                log.Err("Tx_Monitor_V: sRxAscii=" & sRxAscii & "; retry=" & iRetry)
            Next
        Catch ex As Exception
            log.Ex("Tx_Monitor_V", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Subheader 13 with a 200 reply wait and num_max_retry 2. The reply's data string is parsed as
    ''' hexadecimal, so sData 012C gives 300; num_impulsi stays -1 on any failure, including an
    ''' empty or non-hex sData, which makes CLng throw.
    ''' </summary>
    Public Function Tx_CCTalk_Leggi_Num_Impulsi_Encoder_Startup(Optional ByRef num_impulsi As Long = 0) As Boolean
        Dim msgTx As CMyCCTalk.tCCTalkMsg
        Dim msgRx As CMyCCTalk.tCCTalkMsg
        Dim result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE
        Try
            msgTx = New CMyCCTalk.tCCTalkMsg
            msgRx = New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.FACTORY_COMAND
            msgTx.subheader = "13"
            msgTx.num_max_retry = 2
            msgTx.rx_timeout_ms = 200
            num_impulsi = -1
            If Not objCCTalk.TxCommand(msgTx, msgRx, result_comunicazione) Then
                log.Err("Tx_CCtalk_Leggi_Num_Impulsi_Encode_Startup: result=" & result_comunicazione.ToString)
            Else
                num_impulsi = CLng("&H" & msgRx.sData)
                log.Msg("Tx_CCtalk_Leggi_Num_Impulsi_Encode_Startup: numero impulsi=0x" & msgRx.sData, True)
                Return True
            End If
        Catch ex As Exception
            log.Ex("Tx_CCtalk_Leggi_Num_Impulsi_Encode_Startup", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Polls the reader state every 500 until it reads nonzero or max_wait_ms passes; a timeout
    ''' with the state still 0 returns False. After it leaves power-up the encoder startup pulse
    ''' count is also read, and that read's failure is only logged. status holds the last state
    ''' read.
    ''' </summary>
    Public Function Wait_Lettore_Esce_Da_PowerUp(Optional ByVal max_wait_ms As Integer = 12000, Optional ByRef status As Byte = 0) As Boolean
        Dim flagUscito As Boolean
        Try
            Dim myCrono As New CMyCrono
            myCrono.Timeout(max_wait_ms)
            While Not myCrono.TimeoutExpired
                If Not Me.Tx_CCTalk_Leggi_Stato_Automa_Lettore(status) Then
                    log.Err("Wait_Lettore_Esce_Da_PowerUp: Tx_CCTalk_Leggi_Stato_Automa_Lettore=false")
                    Return True
                End If
                log.Msg("Wait_Lettore_Esce_Da_PowerUp: Tx_CCTalk_Leggi_Stato_Automa_Lettore: status=0x" & status, True)
                If status <> 0 Then
                    flagUscito = True
                    Exit While
                End If
                Aspetta(500)
            End While
            If Not flagUscito Then
                Return False
            End If
            Dim num_impulsi As Long = 0
            If Not Me.Tx_CCTalk_Leggi_Num_Impulsi_Encoder_Startup(num_impulsi) Then
                log.Err("Wait_Lettore_Esce_Da_PowerUp: Tx_CCTalk_Leggi_Num_Impulsi_Encoder_Startup=false")
            End If
            Return True
        Catch ex As Exception
            log.Ex("Wait_Lettore_Esce_Da_PowerUp", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sends msgTx through TxCommand and then grades a transport success by the first reply byte,
    ''' so the Boolean and result_comunicazione reflect the tunneled device's answer rather than
    ''' just delivery.
    ''' </summary>
    Public Function TxCommandTunnel(ByVal msgTx As CMyCCTalk.tCCTalkMsg, ByRef msgRx As CMyCCTalk.tCCTalkMsg, ByRef result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE) As Boolean
        Try
            If objCCTalk.TxCommand(msgTx, msgRx, result_comunicazione) Then
                If msgRx.numByteData > 0 Then
                    ' Bit 7 of the first byte means success: a lone 0x80 gives ACK_TUNNEL,
                    ' anything else with bit 7 set gives OK, such as 0x81 0x05. A first byte of 15
                    ' (0x0F) gives ERRORE_NACK_TUNNEL and any other pattern
                    ' ERRORE_RISPOSTA_NON_VALIDA; when TxCommand itself fails its own result is
                    ' kept.
                    If (msgRx.bufferData(0) And 128) <> 0 Then
                        If msgRx.numByteData = 1 And msgRx.bufferData(0) = Val("&h80") Then
                            result_comunicazione = CMyCCTalk.RISULTATO_COMUNICAZIONE.ACK_TUNNEL
                        Else
                            result_comunicazione = CMyCCTalk.RISULTATO_COMUNICAZIONE.OK
                        End If
                        Return True
                    End If
                    If msgRx.bufferData(0) = 15 Then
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
    ''' Reads the voltage on one step, with the first request also setting the current and, for step
    ''' 17 with gain above 0, a gain byte. It then sends num_letture more requests carrying just the
    ''' step, so num_letture 0 means one request and tensione ends with the last reading. Each reply
    ''' must be exactly one byte; any failure returns False at once with res set. num_max_retry and
    ''' rx_timeout_ms go straight into every message.
    ''' </summary>
    Public Function Tx_CCTalk_Test_Corrente_Tensione_Passo(ByVal passo As Integer, ByVal corrente As Integer, ByRef tensione As Integer, _
                                                           Optional ByVal num_letture As Integer = 0, _
                                                           Optional ByVal flag_en_log As Boolean = True, _
                                                           Optional ByVal num_max_retry As Integer = 0, _
                                                           Optional ByVal rx_timeout_ms As Integer = 0, _
                                                           Optional ByRef res As CMyCCTalk.RISULTATO_COMUNICAZIONE = CMyCCTalk.RISULTATO_COMUNICAZIONE.OK, _
                                                           Optional ByVal gain As Byte = 0) As Boolean
        Try
            For i As Integer = 0 To num_letture
                Dim msgRx As CMyCCTalk.tCCTalkMsg
                msgRx = New CMyCCTalk.tCCTalkMsg
                Dim msgTx As CMyCCTalk.tCCTalkMsg
                msgTx = New CMyCCTalk.tCCTalkMsg
                msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
                msgTx.header = CCTALK_HEADER.FACTORY_COMAND
                ' No subheader field is set here; the data itself starts with 04 05, followed by
                ' the step from HexConv.
                msgTx.sData = FACTORY_ANALOGICA & ANALOG_SUB_LEGGI_TENSIONE_PASSO & HexConv(passo, 2, False)
                msgTx.num_max_retry = num_max_retry
                msgTx.rx_timeout_ms = rx_timeout_ms
                If i = 0 Then
                    msgTx.sData &= HexConv(corrente, 4, False)
                    If passo = 17 And gain > 0 Then
                        msgTx.sData &= HexConv(gain, 2, False)
                    End If
                End If
                If Not objCCTalk.TxCommand(msgTx, msgRx, res) Then
                    log.Err("Tx_CCTalk_Test_Corrente_Tensione_Passo: res=" & res.ToString)
                    Return False
                End If
                If msgRx.numByteData <> 1 Then
                    res = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE_RISPOSTA_NON_VALIDA
                    log.Err("Tx_CCTalk_Test_Corrente_Tensione_Passo: msgRx.numByteData=" & msgRx.numByteData)
                    Return False
                End If
                tensione = msgRx.bufferData(0)
                If flag_en_log Then
                    log.Msg(passo & ";" & corrente & ";" & tensione, False)
                End If
            Next
            Return True
        Catch ex As Exception
            log.Ex("Tx_CCTalk_Test_Corrente_Tensione_Passo", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sends data 2100 and requires exactly three reply bytes; length comes from a one-byte read at
    ''' offset 0 through NumeroDaBufferStartNumByte.
    ''' </summary>
    Public Function Tx_CCTalk_Leggi_Scan_Length(ByRef length As Integer) As Boolean
        Dim result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE
        Try
            length = 0
            Dim msgRx As CMyCCTalk.tCCTalkMsg
            msgRx = New CMyCCTalk.tCCTalkMsg
            Dim msgTx As CMyCCTalk.tCCTalkMsg
            msgTx = New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.FACTORY_COMAND
            msgTx.sData = "2100"
            If Not objCCTalk.TxCommand(msgTx, msgRx, result_comunicazione) Then
                log.Err("Tx_CCTalk_Leggi_Scan_Length: res=" & result_comunicazione.ToString)
                Return False
            End If
            If msgRx.numByteData <> 3 Then
                log.Err("Tx_CCTalk_Leggi_Scan_Length: msgRx.numByteData=" & msgRx.numByteData)
                Return False
            End If
            length = NumeroDaBufferStartNumByte(msgRx.bufferData, 0, 1, True)
            Return True
        Catch ex As Exception
            log.Err("Tx_CCTalk_Leggi_Scan_Length: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Appends the enum value as one decimal digit to 04C30, giving data 04C300 for OFF up to
    ''' 04C303 for BLU; only the transport result is checked, not the reply content.
    ''' </summary>
    Public Function AccendiLed(ByVal come As QUALE_LED) As Boolean
        Dim result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE
        Try
            Dim msgRx As CMyCCTalk.tCCTalkMsg
            msgRx = New CMyCCTalk.tCCTalkMsg
            Dim msgTx As CMyCCTalk.tCCTalkMsg
            msgTx = New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.FACTORY_COMAND
            msgTx.sData = "04C30" & CInt(come)
            If Not objCCTalk.TxCommand(msgTx, msgRx, result_comunicazione) Then
                log.Err("AccendiLed: res=" & result_comunicazione.ToString)
                Return False
            End If
            Return True
        Catch ex As Exception
            log.Ex("", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sends six requests, data 0408 followed by the index 00 to 05, with a 200 reply wait and
    ''' num_max_retry 2. Each needs at least one reply byte, stored as the state for that index; the
    ''' first failure returns False with res set, and an exception sets res to ERRORE.
    ''' </summary>
    Public Function Tx_CCTalk_Diagnostica_Leggi_Stato_Ottiche(Optional ByRef stato_ottiche() As DIAGN_STATO_OTTICHE = Nothing, _
                                                              Optional ByRef res As CMyCCTalk.RISULTATO_COMUNICAZIONE = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE) As Boolean
        Try
            For i As Integer = 0 To 5
                Dim msgRx As CMyCCTalk.tCCTalkMsg
                msgRx = New CMyCCTalk.tCCTalkMsg
                Dim msgTx As CMyCCTalk.tCCTalkMsg
                msgTx = New CMyCCTalk.tCCTalkMsg
                msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
                msgTx.header = CCTALK_HEADER.FACTORY_COMAND
                msgTx.sData = "0408" & Hex(i).PadLeft(2, "0"c)
                msgTx.rx_timeout_ms = 200
                msgTx.num_max_retry = 2
                If Not objCCTalk.TxCommand(msgTx, msgRx, res) Then
                    log.Err("Tx_CCTalk_Diagnostica_Leggi_Stato_Ottiche: res=" & res.ToString)
                    Return False
                End If
                If Not (msgRx.numByteData > 0) Then
                    res = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE_RISPOSTA_NON_VALIDA
                    log.Err("Tx_CCTalk_Diagnostica_Leggi_Stato_Ottiche: msgRx.numByteData=" & msgRx.numByteData)
                    Return False
                End If
                ' A byte outside the enum range still converts; its ToString in the log is then
                ' just the number.
                Dim stato As DIAGN_STATO_OTTICHE = msgRx.bufferData(0)
                ReDim Preserve stato_ottiche(i)
                stato_ottiche(i) = stato
                Dim tipo As DIAGN_TIPO_OTTICHE = i
                log.Msg("Tx_CCTalk_Diagnostica_Leggi_Stato_Ottiche: " & CInt(tipo) & ") " & tipo.ToString & "=" & stato.ToString, True)
            Next
            Return True
        Catch ex As Exception
            log.Err("Tx_CCTalk_Diagnostica_Leggi_Stato_Ottiche: " & ex.ToString)
            res = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Needs at least ten reply bytes and decodes five two-byte counters at offsets 0, 2, 4, 6 and
    ''' 8 with the True flag; the log labels them in that order. statistiche is Nothing after any
    ''' failure.
    ''' </summary>
    Public Function Tx_CCTalk_Req_Statistiche_Errori(Optional ByRef statistiche() As Long = Nothing) As Boolean
        Dim result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE
        Try
            statistiche = Nothing
            Dim msgRx As CMyCCTalk.tCCTalkMsg
            msgRx = New CMyCCTalk.tCCTalkMsg
            Dim msgTx As CMyCCTalk.tCCTalkMsg
            msgTx = New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.FACTORY_COMAND
            msgTx.subheader = SUB_REQ_STATISTICHE_ERRORI
            If objCCTalk.TxCommand(msgTx, msgRx, result_comunicazione) Then
                If msgRx.numByteData >= 10 Then
                    Dim sLog As String
                    For i As Integer = 0 To 4
                        ReDim Preserve statistiche(i)
                        statistiche(i) = NumeroDaBufferStartNumByte(msgRx.bufferData, i * 2, 2, True)
                    Next
                    sLog = "Rom: " & statistiche(0) & "; "
                    sLog = sLog & "Banconota inceppata: " & statistiche(1) & "; "
                    sLog = sLog & "Motore/Encoder: " & statistiche(2) & "; "
                    sLog = sLog & "Tentativi frode: " & statistiche(3) & "; "
                    sLog = sLog & "Sensori ottici: " & statistiche(4)
                    log.Msg("Tx_CCTalk_Req_Statistiche_Errori: " & sLog, True)
                    Return True
                End If
                log.Err("Tx_CCTalk_Req_Statistiche_Errori:  msgRx.numByteData=" & msgRx.numByteData)
            Else
                log.Err("Tx_CCTalk_Req_Statistiche_Errori: res=" & result_comunicazione.ToString)
            End If
        Catch ex As Exception
            log.Err("Tx_CCTalk_Req_Statistiche_Errori: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Turns a bit index of the first error mask into the ERROR_MASK_1 member name, returning False
    ''' for any index with no member. result is set to 107 on entry.
    ''' </summary>
    Public Function ConvertErrMask1(ByVal bit_index As Long, ByRef descrizione As String, Optional ByRef result As Long = 107, _
                                    Optional ByVal flag_en_log As Boolean = True) As Boolean
        Try
            ' 2 ^ bit_index is a Double converted to Long: bit 5 gives 32, while a negative index
            ' gives 0, which no Case matches.
            Dim valutaMask As Long = 2 ^ bit_index
            descrizione = ""
            result = 107
            ' The enum member is &H80000000 in an Integer enum, that is -2147483648, while 2 ^ 31
            ' is +2147483648, so bit 31 is mapped by hand or it would fall to Case Else.
            If bit_index = 31 Then valutaMask = ERROR_MASK_1.ER_MASK_STACKER_NOT_CASH_BOX_ACCREDITO_TOUT

            ' The empty Case arms cover all 32 ERROR_MASK_1 values and serve only to route
            ' anything else to Case Else, so every index from 0 to 31 is accepted.
            Select Case valutaMask
                Case ERROR_MASK_1.ER_MASK_ANTIFRODE_MEASURE, ERROR_MASK_1.ER_MASK_ANTIFRODE_REC_1, _
                            ERROR_MASK_1.ER_MASK_ANTIFRODE_REC_2, ERROR_MASK_1.ER_MASK_ANTIFRODE_ROUTE_BILL, ERROR_MASK_1.ER_MASK_ANTIFRODE_ACCREDITO, _
                            ERROR_MASK_1.ER_MASK_ANTIFRODE_MEDIA_LUNGA
                Case ERROR_MASK_1.ER_MASK_ERRORE_CRC_PARAM_ROM, ERROR_MASK_1.ER_MASK_ERRORE_CRC_BANCONOTE_ROM
                Case ERROR_MASK_1.ER_MASK_ERRORE_TEST_MOTORE_PW_UP, ERROR_MASK_1.ER_MASK_ERRORE_TEST_ENCODER_PW_UP
                Case ERROR_MASK_1.ER_MASK_BANCONOTA_INCEPPATA_PW_UP, ERROR_MASK_1.ER_MASK_OTTICHE_OSTRUITE_PW_UP
                Case ERROR_MASK_1.ER_MASK_FRODE_SU_CREDIT_PW_UP
                Case ERROR_MASK_1.ER_MASK_REGOLAZIONE_SENSORI_PW_UP
                Case ERROR_MASK_1.ER_MASK_STACKER_PIENO_PW_UP, ERROR_MASK_1.ER_MASK_STACKER_OVERCURENT_PW_UP, ERROR_MASK_1.ER_MASK_STACKER_TIMEOUT_MOTO_PW_UP, ERROR_MASK_1.ER_MASK_STACKER_ERRORE_COMUNICAZIONE_PW_UP
                Case ERROR_MASK_1.ER_MASK_ANTIFRODE_INIT
                Case ERROR_MASK_1.ER_MASK_STACKER_SEND_STANBY_ERROR
                Case ERROR_MASK_1.ER_MASK_ANTIFRODE_WAIT_BANC_IN
                Case ERROR_MASK_1.ER_MASK_STACKER_COM_ERROR_WAIT_BANK_IN, ERROR_MASK_1.ER_MASK_STACKER_OVERCURENT_WAIT_BANK_IN, _
                        ERROR_MASK_1.ER_MASK_STACKER_TIMEOUT_MOTO_WAIT_BANK_IN
                Case ERROR_MASK_1.ER_MASK_STACKER_COM_ERROR_BANCONOTA_IN
                Case ERROR_MASK_1.ER_MASK_ERRORE_MOTORE_ACCREDITO, ERROR_MASK_1.ER_MASK_OTTICA_CREDIT_OSCURATA_ACCREDITO, _
                        ERROR_MASK_1.ER_MASK_STACKER_NOT_CASH_BOX_ACCREDITO, ERROR_MASK_1.ER_MASK_STACKER_OVERCURRENT_ACCREDITO, _
                        ERROR_MASK_1.ER_MASK_STACKER_TIMEOUT_MOTO_ACCREDITO, ERROR_MASK_1.ER_MASK_STACKER_COM_ERROR_ACCREDITO, _
                        ERROR_MASK_1.ER_MASK_STACKER_NOT_CASH_BOX_ACCREDITO_TOUT
                Case Else
                    log.Err("ConvertErrMask1: codice sconosciuto! mask=0x" & Hex(valutaMask))
                    Return False
            End Select
            ' Narrowing the Long to the Integer-based enum stays in range for every accepted
            ' value, including the bit 31 case; ToString then gives the member name.
            Dim enumMask As ERROR_MASK_1 = valutaMask
            descrizione = enumMask.ToString
            If flag_en_log Then
                log.Msg("ConvertErrMask1: mask=0x" & Hex(valutaMask) & _
                    "; descrizione=" & descrizione, True)
            End If
            Return True
        Catch exception As Exception
            log.Ex("ConvertErrMask1", exception)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Same scheme for the second mask, accepting bit indexes 0 to 8 only: bit 4 gives 16,
    ''' ER_MASK2_ERRORE_MOTORE_RESTITUZIONE. No special case is needed because the largest value is
    ''' 0x100.
    ''' </summary>
    Public Function ConvertErrMask2(ByVal bit_index As Long, ByRef descrizione As String, _
                                    Optional ByRef result As Long = 107, Optional ByVal flag_en_log As Boolean = True) As Boolean
        Try
            Dim valutaMask As Long = 2 ^ bit_index
            descrizione = ""
            result = 107

            Select Case valutaMask
                Case ERROR_MASK_2.ER_MASK2_STACKER_OVERCURRENT_ACCREDITO_TOUT, ERROR_MASK_2.ER_MASK2_STACKER_TIMEOUT_MOTO_ACCREDITO_TOUT, _
                            ERROR_MASK_2.ER_MASK2_STACKER_COM_ERROR_ACCREDITO_TOUT, ERROR_MASK_2.ER_MASK2_STACKER_FRODE_ACCREDITO_TOUT, _
                            ERROR_MASK_2.ER_MASK2_ERRORE_MOTORE_RESTITUZIONE, ERROR_MASK_2.ER_MASK2_ERRORE_ENCODER_RESTITUZIONE, _
                            ERROR_MASK_2.ER_MASK2_BANCONOTA_INCEPPATA_RESTITUZIONE, ERROR_MASK_2.ER_MASK2_FRODE_RESTITUZIONE, _
                            ERROR_MASK_2.ER_MASK2_REGOLAZIONE_POWER_UP
                Case Else
                    log.Err("ConvertErrMask1: codice sconosciuto! mask=0x" & Hex(valutaMask))
                    Return False
            End Select
            Dim enumMask As ERROR_MASK_2 = valutaMask
            descrizione = enumMask.ToString
            If flag_en_log Then
                log.Msg("ConvertErrMask2: mask=0x" & Hex(valutaMask) & _
                    "; descrizione=" & descrizione, True)
            End If
            Return True
        Catch exception As Exception
            result = 2
            log.Ex("ConvertErrMask2", exception)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Reads the error history, a ring of 16 records, and returns two texts: sLogStoricoErrori with
    ''' every record as code,counter; and sListaErroriConDescrizione with one line per used record,
    ''' ordered from the smallest counter on.
    ''' </summary>
    Public Function Tx_CCTalk_Req_Storico_Errori(Optional ByRef sLogStoricoErrori As String = "", Optional ByRef sListaErroriConDescrizione As String = "") As Boolean
        Dim result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE
        Try
            Dim msgTx As CMyCCTalk.tCCTalkMsg
            Dim msgRx As CMyCCTalk.tCCTalkMsg
            sLogStoricoErrori = ""
            sListaErroriConDescrizione = ""
            msgRx = New CMyCCTalk.tCCTalkMsg
            msgTx = New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.FACTORY_COMAND
            msgTx.subheader = SUB_REQ_STORICO_ERRORI
            msgTx.rx_timeout_ms = 500

            If Not objCCTalk.TxCommand(msgTx, msgRx, result_comunicazione) Then
                log.Err("Tx_CCTalk_Req_Storico_Errori: res=" & result_comunicazione.ToString)
                Return False
            End If
            ' 0x31 = 49 bytes: 16 records of 3 bytes fill offsets 0 to 47, and the byte at 0x30 is
            ' appended as i=.
            If Not ((msgRx.numByteData >= &H31)) Then
                log.Err("Tx_CCTalk_Req_Storico_Errori: msgRx.numByteData=" & msgRx.numByteData)
                Return False
            End If
            Dim iElementMinReset As Integer = -1
            Dim num_eventi_registrati As Integer = 0
            Dim codici_errori(15) As Byte
            Dim counter_reset(15) As Long
            ' Each record is a code byte followed by a two-byte counter read with the False flag;
            ' a counter of 0 marks an empty slot. The loop counts used slots and keeps the slot
            ' with the smallest nonzero counter, the earliest on a tie.
            For k As Integer = 0 To 15

                codici_errori(k) = msgRx.bufferData(k * 3)
                counter_reset(k) = NumeroDaBufferStartNumByte(msgRx.bufferData, (k * 3) + 1, 2, False)
                If counter_reset(k) > 0 Then
                    num_eventi_registrati += 1
                    If iElementMinReset < 0 Then
                        iElementMinReset = k
                    Else
                        If counter_reset(k) < counter_reset(iElementMinReset) Then
                            iElementMinReset = k
                        End If
                    End If
                End If
            Next
            log.Msg("Tx_CCTalk_Req_Storico_Errori: numero eventi registrati=" & num_eventi_registrati, True)
            ' Output walks all 16 slots circularly from that slot, so with the minimum at slot 5
            ' the order is 5 to 15 then 0 to 4; with no used slot it starts at 0.
            Dim index_top_value As Integer = iElementMinReset
            If (index_top_value < 0) Then index_top_value = 0
            For k As Integer = 0 To 15
                sLogStoricoErrori &= codici_errori(index_top_value) & "," & counter_reset(index_top_value) & ";"
                If (counter_reset(index_top_value) > 0) Then
                    Dim sDescrizione As String = ""

                    ' Codes above 32 map to mask-2 bit code minus 33, others to mask-1 bit code
                    ' minus 1: code 1 gives bit 0, ANTIFRODE MEASURE after trimming, and code 33
                    ' gives mask-2 bit 0. A code the converters reject leaves the description
                    ' empty but is still listed.
                    If (codici_errori(index_top_value) > 32) Then
                        ConvertErrMask2((codici_errori(index_top_value)) - 1 - 32, sDescrizione, , False)
                    Else
                        ConvertErrMask1(codici_errori(index_top_value) - 1, sDescrizione, , False)
                    End If
                    ' ER_MASK_ is removed first; it does not occur inside ER_MASK2_ names, which
                    ' the second Replace handles, and underscores then become spaces.
                    sDescrizione = sDescrizione.Replace("ER_MASK_", "")
                    sDescrizione = sDescrizione.Replace("ER_MASK2_", "")
                    sDescrizione = sDescrizione.Replace("_", " ")

                    ' A line break is placed only between entries, never before the first.
                    If IsEmpty(sListaErroriConDescrizione) = False Then sListaErroriConDescrizione &= vbNewLine
                    sListaErroriConDescrizione &= "reset " & counter_reset(index_top_value) & ": " & sDescrizione & _
                        " (" & codici_errori(index_top_value) & ")"
                End If
                index_top_value = (index_top_value + 1) Mod 16
            Next
            sLogStoricoErrori &= "i=" & (msgRx.bufferData(&H30))
            log.Msg(sLogStoricoErrori, True)
            log.Msg(sListaErroriConDescrizione, False)
            Return True
        Catch ex As Exception
            log.Err("Tx_CCTalk_Req_Storico_Errori: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sends subheader 39 and treats any successful transport as done; the reply bytes are not
    ''' examined.
    ''' </summary>
    Public Function Tx_CCTalk_Reset_Storico_Errori() As Boolean
        Dim result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE
        Try
            Dim msgRx As CMyCCTalk.tCCTalkMsg
            Dim msgTx As CMyCCTalk.tCCTalkMsg
            msgRx = New CMyCCTalk.tCCTalkMsg()
            msgTx = New CMyCCTalk.tCCTalkMsg()
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.FACTORY_COMAND
            msgTx.subheader = SUB_RESET_STORICO_ERRORI

            If Me.objCCTalk.TxCommand(msgTx, msgRx, result_comunicazione) Then
                log.Msg("Tx_CCTalk_Reset_Storico_Errori: ok!", True)
                Return True
            End If
            log.Err("Tx_CCTalk_Reset_Storico_Errori: res=" & result_comunicazione.ToString)
        Catch ex As Exception
            log.Err("Tx_CCTalk_Reset_Storico_Errori: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Needs at least two reply bytes and reads the counter from the first two with the False flag,
    ''' the same as the counters in the error history.
    ''' </summary>
    Public Function Tx_CCTalk_Req_Contatore_Accensioni(Optional ByRef counter_accensioni As Long = 0) As Boolean
        Dim result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE
        Try
            Dim msgTx As CMyCCTalk.tCCTalkMsg
            Dim msgRx As CMyCCTalk.tCCTalkMsg
            counter_accensioni = 0
            msgTx = New CMyCCTalk.tCCTalkMsg()
            msgRx = New CMyCCTalk.tCCTalkMsg()
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.FACTORY_COMAND
            msgTx.subheader = SUB_REQ_COUNTER_ACCENSIONI

            If Not Me.objCCTalk.TxCommand(msgTx, msgRx, result_comunicazione) Then
                log.Err("Tx_CCTalk_Req_Contatore_Accensioni: res=" & result_comunicazione.ToString)
                Return False
            End If
            If msgRx.numByteData < 2 Then
                log.Err("Tx_CCTalk_Req_Contatore_Accensioni: msgRx.numByteData=" & msgRx.numByteData)
                Return False
            End If

            counter_accensioni = NumeroDaBufferStartNumByte(msgRx.bufferData, 0, 2, False)
            log.Msg("Tx_CCTalk_Req_Contatore_Accensioni: count_reset=" & counter_accensioni, True)

            Return True
        Catch ex As Exception
            log.Err("Tx_CCTalk_Req_Contatore_Accensioni: " & ex.ToString)

        End Try
        Return False
    End Function


    ''' <summary>
    ''' Repeats the tunnel request 0AC0 every 250 until the timeout, stopping at the first
    ''' TxCommandTunnel success; a lone 0x80 acknowledgement counts, since it has one byte. sStato
    ''' is the reply's hex data string. On timeout result_comunicazione holds the last attempt's
    ''' outcome.
    ''' </summary>
    Public Function Tx_CCTalk_Tunnel_Leggi_Stato_Stacker(ByRef sStato As String, ByRef result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE, Optional tempo_attesa_max_ms As Integer = 1000) As Boolean
        Try
            sStato = ""
            Dim msgTx As CMyCCTalk.tCCTalkMsg
            Dim msgRx As CMyCCTalk.tCCTalkMsg
            Dim myCrono As New CMyCrono
            Dim done As Boolean
            myCrono.Timeout(tempo_attesa_max_ms)
            done = False
            While Not myCrono.TimeoutExpired
                msgRx = New CMyCCTalk.tCCTalkMsg()
                msgTx = New CMyCCTalk.tCCTalkMsg()
                msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
                msgTx.header = CCTALK_HEADER.FACTORY_COMAND
                msgTx.sData = "0AC0"
                If TxCommandTunnel(msgTx, msgRx, result_comunicazione) Then
                    If msgRx.numByteData > 0 Then
                        sStato = msgRx.sData
                        done = True
                        Exit While
                    End If
                    log.Err("Tx_CCTalk_Tunnel_Leggi_Stato_Stacker: msgRx.numByteData =" & msgRx.numByteData)
                    result_comunicazione = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE_RISPOSTA_NON_VALIDA
                Else
                    If IsEmpty(msgRx.sData) = False Then
                        log.Err("Tx_CCTalk_Tunnel_Leggi_Stato_Stacker: msgRx.sData=" & msgRx.sData)
                    End If
                    log.Err("Tx_CCTalk_Tunnel_Leggi_Stato_Stacker: result_comunicazione =" & result_comunicazione.ToString)
                End If
                Aspetta(250)
            End While
            If done = False Then
                log.Err("Tx_CCTalk_Tunnel_Leggi_Stato_Stacker: myCrono.TimeoutExpired")
                Return False
            Else
                log.Msg("Tx_CCTalk_Tunnel_Leggi_Stato_Stacker: ok! sStato=" & sStato, True)
                Return True
            End If
        Catch ex As Exception
            log.Err("Tx_CCTalk_Tunnel_Leggi_Stato_Stacker: " & ex.ToString)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Same polling loop as the stacker state query, with request 0AD003000000 and a 5000 default;
    ''' success needs at least three reply bytes, and the ASCII form of the reply without its first
    ''' character becomes sScheda.
    ''' </summary>
    Public Function Tx_CCTalk_Tunnel_Leggi_Tipo_Stacker(ByRef sScheda As String, ByRef result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE, Optional tempo_attesa_max_ms As Integer = 5000) As Boolean
        Try
            sScheda = ""
            Dim msgTx As CMyCCTalk.tCCTalkMsg
            Dim msgRx As CMyCCTalk.tCCTalkMsg
            Dim myCrono As New CMyCrono
            Dim done As Boolean
            myCrono.Timeout(tempo_attesa_max_ms)
            done = False
            While Not myCrono.TimeoutExpired
                msgRx = New CMyCCTalk.tCCTalkMsg()
                msgTx = New CMyCCTalk.tCCTalkMsg()
                msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
                msgTx.header = CCTALK_HEADER.FACTORY_COMAND
                msgTx.sData = "0AD003000000"
                If TxCommandTunnel(msgTx, msgRx, result_comunicazione) Then
                    If msgRx.numByteData >= &H3 Then
                        sScheda = Mid(msgRx.sRxDataAscii, 2)
                        done = True
                        Exit While
                    End If
                    log.Err("Tx_CCTalk_Tunnel_Leggi_Tipo_Stacker: msgRx.numByteData =" & msgRx.numByteData)
                    result_comunicazione = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE_RISPOSTA_NON_VALIDA
                Else
                    If IsEmpty(msgRx.sData) = False Then
                        log.Err("Tx_CCTalk_Tunnel_Leggi_Tipo_Stacker: msgRx.sData=" & msgRx.sData)
                    End If
                    log.Err("Tx_CCTalk_Tunnel_Leggi_Tipo_Stacker: result_comunicazione =" & result_comunicazione.ToString)
                End If
                Aspetta(250)
            End While
            If done = False Then
                log.Err("Tx_CCTalk_Tunnel_Leggi_Tipo_Stacker: myCrono.TimeoutExpired")
                Return False
            Else
                log.Msg("Tx_CCTalk_Tunnel_Leggi_Tipo_Stacker: ok! sScheda=" & sScheda, True)
                Return True
            End If
        Catch ex As Exception
            log.Err("Tx_CCTalk_Tunnel_Leggi_Tipo_Stacker: " & ex.ToString)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Same as the stacker type query except the last data byte, 03 instead of 00.
    ''' </summary>
    Public Function Tx_CCTalk_Tunnel_Leggi_Versione_Stacker(ByRef sSwRev As String, ByRef result_comunicazione As CMyCCTalk.RISULTATO_COMUNICAZIONE, Optional tempo_attesa_max_ms As Integer = 5000) As Boolean
        Try
            sSwRev = ""
            Dim msgTx As CMyCCTalk.tCCTalkMsg
            Dim msgRx As CMyCCTalk.tCCTalkMsg
            Dim myCrono As New CMyCrono
            Dim done As Boolean
            myCrono.Timeout(tempo_attesa_max_ms)
            done = False
            While Not myCrono.TimeoutExpired
                msgRx = New CMyCCTalk.tCCTalkMsg()
                msgTx = New CMyCCTalk.tCCTalkMsg()
                msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
                msgTx.header = CCTALK_HEADER.FACTORY_COMAND
                msgTx.sData = "0AD003000003"
                If TxCommandTunnel(msgTx, msgRx, result_comunicazione) Then
                    If msgRx.numByteData >= &H3 Then
                        sSwRev = Mid(msgRx.sRxDataAscii, 2)
                        done = True
                        Exit While
                    End If
                    log.Err("Tx_CCTalk_Tunnel_Leggi_Versione_Stacker: msgRx.numByteData =" & msgRx.numByteData)
                    result_comunicazione = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE_RISPOSTA_NON_VALIDA
                Else
                    If IsEmpty(msgRx.sData) = False Then
                        log.Err("Tx_CCTalk_Tunnel_Leggi_Versione_Stacker: msgRx.sData=" & msgRx.sData)
                    End If
                    log.Err("Tx_CCTalk_Tunnel_Leggi_Versione_Stacker: result_comunicazione =" & result_comunicazione.ToString)
                End If
                Aspetta(250)
            End While
            If done = False Then
                log.Err("Tx_CCTalk_Tunnel_Leggi_Versione_Stacker: myCrono.TimeoutExpired")
                Return False
            Else
                log.Msg("Tx_CCTalk_Tunnel_Leggi_Versione_Stacker: ok! sSwRev=" & sSwRev, True)
                Return True
            End If
        Catch ex As Exception
            log.Err("Tx_CCTalk_Tunnel_Leggi_Versione_Stacker: " & ex.ToString)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' No data is sent; any nonempty reply is accepted and its ASCII text, trimmed, becomes
    ''' sScheda.
    ''' </summary>
    Public Function Tx_CCTalk_Leggi_Modello_Scheda(ByRef sScheda As String, Optional ByRef res As CMyCCTalk.RISULTATO_COMUNICAZIONE = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE) As Boolean
        Try

            sScheda = ""
            Dim msgTx As CMyCCTalk.tCCTalkMsg
            Dim msgRx As CMyCCTalk.tCCTalkMsg
            msgRx = New CMyCCTalk.tCCTalkMsg
            msgTx = New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.FACTORY_COMAND
            ' The request goes out with subheader 08.
            msgTx.subheader = "08"

            If objCCTalk.TxCommand(msgTx, msgRx, res) Then
                If Not ((msgRx.numByteData > 0)) Then
                    log.Err("Tx_CCTalk_Leggi_Modello_Scheda: msgRx.numByteData=" & msgRx.numByteData)
                    Return False
                End If
                sScheda = msgRx.sRxDataAscii.Trim
                Return True
            End If
            log.Err("Tx_CCTalk_Leggi_Modello_Scheda: res=" & res.ToString)
        Catch ex As Exception
            log.Err("Tx_CCTalk_Leggi_Modello_Scheda: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Resets bank 0 or 1 of the note parameters by sending the bank index as the single data byte,
    ''' placed in bufferData rather than sData. The default reply wait is 10000, well above the
    ''' other calls. Success needs a reply whose first byte is 29; an empty reply or a different
    ''' count sets res to ERRORE_RISPOSTA_NON_VALIDA, and an exception sets ERRORE.
    ''' </summary>
    Public Function Tx_CCTalk_Reset_Banco_Parametri_Banconote( _
            ByVal quale_banco_0_1 As Byte, _
            Optional ByRef res As CMyCCTalk.RISULTATO_COMUNICAZIONE = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE, _
            Optional ByVal rx_timeout_ms As Integer = 10000, _
            Optional ByVal num_max_retry As Integer = 1 _
            ) As Boolean
        Try

            Dim msgTx As CMyCCTalk.tCCTalkMsg
            Dim msgRx As CMyCCTalk.tCCTalkMsg
            msgRx = New CMyCCTalk.tCCTalkMsg
            msgTx = New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.FACTORY_COMAND
            msgTx.subheader = CLettoreBanconote.SUB_FACTORY_ALL_DATA_BANK_RESET

            msgTx.numByteData = 1
            ReDim msgTx.bufferData(0)
            msgTx.bufferData(0) = quale_banco_0_1
            msgTx.rx_timeout_ms = rx_timeout_ms
            msgTx.num_max_retry = num_max_retry


            If objCCTalk.TxCommand(msgTx, msgRx, res) Then
                If Not ((msgRx.numByteData > 0)) Then
                    res = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE_RISPOSTA_NON_VALIDA
                    log.Err("Tx_CCTalk_Reset_Banco_Parametri_Banconote: msgRx.numByteData=" & msgRx.numByteData)
                    Return False
                End If
                If (msgRx.bufferData(0) <> CLettoreBanconote.NUMERO_POSIZIONI_PER_OGNI_BANCO) Then
                    res = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE_RISPOSTA_NON_VALIDA
                    log.Err("Tx_CCTalk_Reset_Banco_Parametri_Banconote: msgRx.bufferData(0)=" & msgRx.bufferData(0))
                    Return False
                End If
                Return True
            End If
            log.Err("Tx_CCTalk_Reset_Banco_Parametri_Banconote: res=" & res.ToString)
            Return False
        Catch ex As Exception
            log.Ex("Tx_CCTalk_Reset_Banco_Parametri_Banconote", ex)
        End Try
        res = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE
        Return False
    End Function

    ''' <summary>
    ''' Reads two bytes starting at 02CC: the first becomes time_on_ms and the second, at 02CD
    ''' (IND_PULSE_TIME_OFF_ALT), time_off_ms. Both stay 0 on failure.
    ''' </summary>
    Public Function Tx_CCTalk_Leggi_Parametro_Durata_Impulso(ByRef time_on_ms As Byte, ByRef time_off_ms As Byte) As Boolean
        Try
            time_on_ms = 0
            time_off_ms = 0
            Dim flagEsito As Boolean = False
            Dim dati_letti() As Byte = Nothing
            flagEsito = Me.Tx_CCTalk_Leggi_Parametri(CLettoreBanconote.IND_PULSE_TIME_ON_ALT, 2, dati_letti)
            If flagEsito Then
                time_on_ms = dati_letti(0)
                time_off_ms = dati_letti(1)
                Return True
            End If
        Catch ex As Exception
            log.Err("Tx_CCTalk_Leggi_Parametro_Durata_Impulso: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Writes both bytes in one request from 02CC, so 20 and 30 give data 02CC141E; unlike the
    ''' stacker and checksum setters there is no read beforehand.
    ''' </summary>
    Public Function Tx_CCTalk_Scrivi_Parametro_Durata_Impulso(ByVal time_on_ms As Byte, ByVal time_off_ms As Byte, ByVal flag_conferma_flash As Boolean) As Boolean
        Try
            Dim flagEsito As Boolean = False
            Dim dati_da_scrivere() As Byte = New Byte(1) {}
            dati_da_scrivere(0) = time_on_ms
            dati_da_scrivere(1) = time_off_ms
            flagEsito = Me.Tx_CCTalk_Scrivi_Parametri(CLettoreBanconote.IND_PULSE_TIME_ON_ALT, 2, dati_da_scrivere, flag_conferma_flash)
            If flagEsito Then Return True
        Catch ex As Exception
            log.Err("Tx_CCTalk_Scrivi_Parametro_Durata_Impulso: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Reads 020F first only for the log, then overwrites the byte in the same array and writes it
    ''' back; nothing is written if the read fails.
    ''' </summary>
    Public Function Tx_CCTalk_Scrivi_Parametro_Checksum_vs_Crc16(ByVal tipo_checksum As Integer, ByVal flag_conferma_flash As Boolean) As Boolean
        Try
            Dim flagEsito As Boolean = False
            Dim dati_da_scrivere() As Byte = New Byte(0) {}
            flagEsito = Me.Tx_CCTalk_Leggi_Parametri(CLettoreBanconote.IND_CHECKSUM_TYPE, 1, dati_da_scrivere)
            If flagEsito Then
                log.Msg("Valore attuale parametro 0x020F = 0x" & Hex(dati_da_scrivere(0)).PadLeft(2, "0"c), True)
                dati_da_scrivere(0) = 0
                ' Only tipo_checksum = 1 writes 1; every other value writes 0.
                If tipo_checksum = 1 Then
                    dati_da_scrivere(0) = 1
                End If
                flagEsito = Me.Tx_CCTalk_Scrivi_Parametri(CLettoreBanconote.IND_CHECKSUM_TYPE, 1, dati_da_scrivere, flag_conferma_flash)
            End If
            If flagEsito Then
                log.Msg("Valore attuale parametro 0x020F = 0x" & Hex(dati_da_scrivere(0)).PadLeft(2, "0"c), True)
            End If
            Return flagEsito
        Catch ex As Exception
            log.Err("Tx_CCTalk_Scrivi_Parametro_Checksum_vs_Crc16: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Normalises the stored byte: 1 gives 1, any other value 0. tipo_checksum is left unchanged
    ''' when the read fails.
    ''' </summary>
    Public Function Tx_CCTalk_Leggi_Parametro_Checksum_vs_Crc16(ByRef tipo_checksum As Integer) As Boolean
        Try
            Dim flagEsito As Boolean = False
            Dim dati_da_leggere() As Byte = New Byte(0) {}
            flagEsito = Me.Tx_CCTalk_Leggi_Parametri(CLettoreBanconote.IND_CHECKSUM_TYPE, 1, dati_da_leggere)
            If flagEsito Then
                If dati_da_leggere(0) = 1 Then
                    tipo_checksum = 1
                Else
                    tipo_checksum = 0
                End If
                Return True
            End If
        Catch ex As Exception
            log.Err("Tx_CCTalk_Leggi_Parametro_Checksum_vs_Crc16: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Reads one byte at 0x0376, the same address as IND_PRESENZA_MAGNETICO, here built through Val
    ''' and HexConv; only a value of 1 means present.
    ''' </summary>
    Public Function Tx_CCTalk_Leggi_Presenza_Magnetico(ByRef flagPresenzaMagnetico As Boolean) As Boolean
        Try
            Dim dati_da_leggere() As Byte = Nothing
            flagPresenzaMagnetico = False
            Dim indirizzo As Long = Val("&H0376")
            Dim sIndirizzo As String = HexConv(indirizzo, 4, False)
            Dim flagEsito As Boolean = Me.Tx_CCTalk_Leggi_Parametri(sIndirizzo, 1, dati_da_leggere)
            If flagEsito = False Then
                log.Err("Tx_CCTalk_Leggi_Presenza_Magnetico: Tx_CCTalk_Leggi_Parametri=false")
                Return False
            End If
            If dati_da_leggere(0) = 1 Then
                flagPresenzaMagnetico = True
            Else
                flagPresenzaMagnetico = False
            End If
            log.Msg(String.Format("flagPresenzaMagnetico=True={0}", flagPresenzaMagnetico), 1)
            Return True
        Catch ex As Exception
            log.Err("Tx_CCTalk_Leggi_Presenza_Magnetico: " & ex.ToString)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Searches the op-amp gain by doubling until a reading at current 550 on step 17 drops below
    ''' 100, then optionally commits it to flash. gain returns the value reached; cod_ritorno is 0
    ''' on success, 39 on a write or commit failure, 106 when no gain up to 8 qualifies, the
    ''' callee's code when a reading fails, and 2 on an exception.
    ''' </summary>
    Public Function Calibrazione_Guadagno_AF(ByRef gain As Byte, _
                                              ByRef cod_ritorno As Integer, _
                                               Optional ByVal flagEnConfirmFlash As Boolean = True _
                                              ) As Boolean
        Dim tensione As Byte
        Try
            Dim correnti(0) As Integer
            correnti(0) = 550
            Dim dati_da_scrivere(0) As Byte
            gain = 1
            Dim esito As Boolean
            Dim corr As Integer
            esito = False

            ' gain runs 1, 2, 4, 8, 16; each value is written to 02CB without a commit, then after
            ' Aspetta(200) one reading is taken. The first voltage below 100 stops the search; if
            ' none qualifies, gain is 32 when the loop exits.
            Do While gain <= 16
                dati_da_scrivere(0) = gain
                If Not Tx_CCTalk_Scrivi_Parametri(IND_ARM2_GUADAGNO_OP_AMP, 1, dati_da_scrivere, False) Then
                    cod_ritorno = 39
                    log.Err("Calibrazione_Guadagno_AF: Tx_CCTalk_Scrivi_Parametri=false")
                    Return False
                End If
                Aspetta(200)
                esito = False
                For i = 0 To UBound(correnti)
                    corr = correnti(i)
                    ' cod_ritorno is passed straight through, so a reader that stops answering
                    ' ends calibration with that method's code, 4, 26 or 2, instead of 106.
                    If Not Tx_CCTalk_Set_Corrente_Leggi_Tensione_AF(corr, tensione, cod_ritorno) Then
                        log.Err("Calibrazione_Guadagno_AF: Tx_CCTalk_Set_Corrente_Leggi_Tensione_AF=false")
                        Return False
                    End If
                    log.Msg("gain=" & gain & "; i=" & correnti(i) & "; v=" & tensione, 1)
                    If tensione < 100 Then
                        esito = True
                        Exit For
                    End If
                    Aspetta(100)
                Next
                If esito = False Then
                    gain = gain * 2
                Else
                    Exit Do
                End If
            Loop
            ' Only gains 1 to 8 count; stopping at 16 is treated like no result and gives 106.
            ' Example: readings 180, 120, 90 stop at gain 4 and succeed; readings all at or above
            ' 100 give 106 with gain 32.
            If esito Then
                If gain > 8 Then esito = False
            End If

            If esito = False Then
                cod_ritorno = 106
            End If

            ' The commit runs once after the search, so the trial gains from the loop are only
            ' stored in flash through this final commit; a failed commit gives 39.
            If esito And flagEnConfirmFlash Then
                If Not Tx_CCTalk_Conferma_In_Flash() Then
                    cod_ritorno = 39
                    esito = False
                End If
            End If
            If esito Then
                cod_ritorno = 0
                log.Msg("Calibrazione_Guadagno_AF: ok! gain=" & gain, 1)
            Else
                log.Err("Calibrazione_Guadagno_AF: cod_ritorno=" & cod_ritorno.ToString)
            End If
            Return esito
        Catch ex As Exception
            log.Ex("Calibrazione_Guadagno_AF", ex)
            cod_ritorno = 2
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Retries for up to 1000, Aspetta(50) apart. ERRORE_NESSUNA_RISPOSTA ends at once with code 4;
    ''' OK gives 0 and True; any other result, such as a reply of the wrong length, is retried, and
    ''' running out of time gives 26. Step 17 is fixed, with no extra reads, no logging,
    ''' num_max_retry 1, rx_timeout 0 and gain 0.
    ''' </summary>
    Public Function Tx_CCTalk_Set_Corrente_Leggi_Tensione_AF(ByVal corr_da_impostare As Integer, ByRef tensione_letta As Integer, ByRef cod_ritorno As Integer) As Boolean
        Try
            Dim esito As Boolean
            Dim result As CMyCCTalk.RISULTATO_COMUNICAZIONE
            Dim myCrono As New CMyCrono

            myCrono.Timeout(1000)
            While Not myCrono.TimeoutExpired
                ' Reset on every pass so an OK from an earlier pass cannot be mistaken for this
                ' one.
                result = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE
                esito = Me.Tx_CCTalk_Test_Corrente_Tensione_Passo(17, corr_da_impostare, tensione_letta, 0, False, 1, 0, result, 0)
                If Not esito Then
                    If result = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE_NESSUNA_RISPOSTA Then
                        cod_ritorno = 4
                        Return False
                    End If
                End If
                If result = CMyCCTalk.RISULTATO_COMUNICAZIONE.OK Then
                    cod_ritorno = 0
                    Return True
                End If
                Aspetta(50)
            End While
            log.Err("Tx_CCTalk_Set_Corrente_Leggi_Tensione_AF: myCrono.TimeoutExpired")
            cod_ritorno = 26
        Catch ex As Exception
            log.Ex("Tx_CCTalk_Set_Corrente_Leggi_Tensione_AF", ex)
            cod_ritorno = 2
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Growable list of CODICI_DIAGNOSTICA_LETTORE codes with count kept equal to the list length;
    ''' clear sets both back to empty.
    ''' </summary>
    Public Structure tDiagnosticaLettore

        Dim count As Integer
        Dim list() As CODICI_DIAGNOSTICA_LETTORE

        ''' <summary>
        ''' Starts a one-element array when IsEmpty reports the list empty, otherwise grows it by
        ''' one with ReDim Preserve; count is recomputed from UBound, so adding three codes gives
        ''' count 3.
        ''' </summary>
        Public Sub add(ByVal codice As CODICI_DIAGNOSTICA_LETTORE)
            If IsEmpty(list) Then
                ReDim list(0)
            Else
                ReDim Preserve list(UBound(list) + 1)
            End If
            list(UBound(list)) = codice

            count = UBound(list) + 1
        End Sub

        Public Sub clear()
            list = Nothing
            count = 0
        End Sub

        ''' <summary>
        ''' Joins the names with +, as in ANOMALIA+SCHEDINA_TOP_OFF, and gives NESSUNA_ANOMALIA for
        ''' an empty list; the function's own return variable serves as the accumulator.
        ''' </summary>
        Public Function to_string() As String
            If IsEmpty(list) Then
                Return CODICI_DIAGNOSTICA_LETTORE.NESSUNA_ANOMALIA.ToString
            Else
                to_string = ""
                For i As Integer = 0 To UBound(list)
                    If Not IsEmpty(to_string) Then to_string &= "+"
                    to_string &= list(i).ToString
                Next
            End If
        End Function

    End Structure

    ''' <summary>
    ''' Codes stored by tDiagnosticaLettore.add; their names are what its to_string prints.
    ''' </summary>
    Public Enum CODICI_DIAGNOSTICA_LETTORE As Integer
        NESSUNA_ANOMALIA = 0
        ANOMALIA = 1
        ANOMALIA_SCHEDINA_BOTTOM = 2
        ANOMALIA_SCHEDINA_TOP = 3
        SCHEDINA_BOTTOM_OFF = 4
        SCHEDINA_TOP_OFF = 5
        SCHEDINA_BOTTOM_DL_1 = 6
        SCHEDINA_BOTTOM_DL_2 = 7
        SCHEDINA_BOTTOM_DL_3 = 8
        SCHEDINA_BOTTOM_DL_4 = 9
        SCHEDINA_BOTTOM_DL_5 = 10
        SCHEDINA_BOTTOM_DL_6 = 11
        SCHEDINA_BOTTOM_PD_1 = 12
        SCHEDINA_BOTTOM_PD_2 = 13
        SCHEDINA_BOTTOM_PD_3 = 14
        SCHEDINA_TOP_DL_1 = 15
        SCHEDINA_TOP_DL_2 = 16
        SCHEDINA_TOP_DL_3 = 17
        SCHEDINA_TOP_DL_4 = 18
        SCHEDINA_TOP_DL_5 = 19
        SCHEDINA_TOP_DL_6 = 20
        SCHEDINA_TOP_PD_1 = 21
        SCHEDINA_TOP_PD_2 = 22
        SCHEDINA_TOP_PD_3 = 23
        ASSEMBLAGGIO = 24
    End Enum

    ''' <summary>
    ''' Values of the first reply byte in Tx_CCTalk_Diagnostica_Leggi_Stato_Ottiche.
    ''' </summary>
    Public Enum DIAGN_STATO_OTTICHE As Integer
        DEBOUNCING_IN_CORSO = 0
        OTTICA_LIBERA = 1
        OTTICA_OCCUPATA = 2
        ERRORE_IN_PREACCENSIONE = 3
        ERRORE_IN_ACCENSIONE = 4
    End Enum

    ''' <summary>
    ''' Matches the loop index of Tx_CCTalk_Diagnostica_Leggi_Stato_Ottiche: request i, 0 to 5,
    ''' reads the item with value i.
    ''' </summary>
    Public Enum DIAGN_TIPO_OTTICHE As Integer
        OTTICA_FRONT_RIGHT = 0
        OTTICA_FRONT_LEFT = 1
        OTTICA_CREDIT = 2
        SENSORE_PASSO1_L = 3
        SENSORE_PASSO2_R = 4
        OTTICA_ANTIFRODE = 5
    End Enum

    ''' <summary>
    ''' One bit per member; ConvertErrMask1 maps bit index n to value 2 ^ n, and the error history
    ''' maps record code c, up to 32, to bit c minus 1.
    ''' </summary>
    Public Enum ERROR_MASK_1 As Integer
        ER_MASK_ANTIFRODE_MEASURE = &H1
        ER_MASK_ANTIFRODE_REC_1 = &H2
        ER_MASK_ANTIFRODE_REC_2 = &H4
        ER_MASK_ANTIFRODE_ROUTE_BILL = &H8
        ER_MASK_ANTIFRODE_ACCREDITO = &H10
        ER_MASK_ANTIFRODE_MEDIA_LUNGA = &H20

        ER_MASK_ERRORE_CRC_PARAM_ROM = &H40
        ER_MASK_ERRORE_CRC_BANCONOTE_ROM = &H80

        ER_MASK_ERRORE_TEST_MOTORE_PW_UP = &H100
        ER_MASK_ERRORE_TEST_ENCODER_PW_UP = &H200

        ER_MASK_BANCONOTA_INCEPPATA_PW_UP = &H400
        ER_MASK_OTTICHE_OSTRUITE_PW_UP = &H800

        ER_MASK_FRODE_SU_CREDIT_PW_UP = &H1000
        ER_MASK_REGOLAZIONE_SENSORI_PW_UP = &H2000

        ER_MASK_STACKER_PIENO_PW_UP = &H4000
        ER_MASK_STACKER_OVERCURENT_PW_UP = &H8000
        ER_MASK_STACKER_TIMEOUT_MOTO_PW_UP = &H10000
        ER_MASK_STACKER_ERRORE_COMUNICAZIONE_PW_UP = &H20000

        ER_MASK_ANTIFRODE_INIT = &H40000

        ER_MASK_STACKER_SEND_STANBY_ERROR = &H80000
        ER_MASK_ANTIFRODE_WAIT_BANC_IN = &H100000

        ER_MASK_STACKER_COM_ERROR_WAIT_BANK_IN = &H200000
        ER_MASK_STACKER_OVERCURENT_WAIT_BANK_IN = &H400000
        ER_MASK_STACKER_TIMEOUT_MOTO_WAIT_BANK_IN = &H800000

        ER_MASK_STACKER_COM_ERROR_BANCONOTA_IN = &H1000000

        ER_MASK_ERRORE_MOTORE_ACCREDITO = &H2000000
        ER_MASK_OTTICA_CREDIT_OSCURATA_ACCREDITO = &H4000000
        ER_MASK_STACKER_NOT_CASH_BOX_ACCREDITO = &H8000000
        ER_MASK_STACKER_OVERCURRENT_ACCREDITO = &H10000000
        ER_MASK_STACKER_TIMEOUT_MOTO_ACCREDITO = &H20000000
        ER_MASK_STACKER_COM_ERROR_ACCREDITO = &H40000000
        ''' <summary>
        ''' Negative as an Integer, which is why ConvertErrMask1 maps bit 31 to it by hand.
        ''' </summary>
        ER_MASK_STACKER_NOT_CASH_BOX_ACCREDITO_TOUT = &H80000000
    End Enum

    ''' <summary>
    ''' Bits 0 to 8; history codes 33 to 41 land here through code minus 33.
    ''' </summary>
    Public Enum ERROR_MASK_2 As Integer
        ER_MASK2_STACKER_OVERCURRENT_ACCREDITO_TOUT = &H1
        ER_MASK2_STACKER_TIMEOUT_MOTO_ACCREDITO_TOUT = &H2
        ER_MASK2_STACKER_COM_ERROR_ACCREDITO_TOUT = &H4
        ER_MASK2_STACKER_FRODE_ACCREDITO_TOUT = &H8
        ER_MASK2_ERRORE_MOTORE_RESTITUZIONE = &H10
        ER_MASK2_ERRORE_ENCODER_RESTITUZIONE = &H20
        ER_MASK2_BANCONOTA_INCEPPATA_RESTITUZIONE = &H40
        ER_MASK2_FRODE_RESTITUZIONE = &H80
        ER_MASK2_REGOLAZIONE_POWER_UP = &H100
    End Enum

    ''' <summary>
    ''' AccendiLed appends the value as one decimal digit to its request, and each of these four
    ''' fits one digit.
    ''' </summary>
    Public Enum QUALE_LED As Integer
        OFF = 0
        ROSSO = 1
        VERDE = 2
        BLU = 3
    End Enum

    Public Enum TIPI_DI_SCHEDE As Integer
        NON_LO_SO = 0
        SCHEDA_ARM1_DX = 1
        SCHEDA_ARM1 = 2
        SCHEDA_ARM2 = 3
        SCHEDA_ARM3_PULSE = 4
        SCHEDA_ARM3_MDB = 5
        Numero_Campi = 6
    End Enum

    Public Enum TIPI_DI_SCHEDE_STACKER As Integer
        NON_LO_SO = 0
        SCHEDA_FREESCALE = 1
        SCHEDA_ARM = 2
        Numero_Campi = 3
    End Enum

End Class
