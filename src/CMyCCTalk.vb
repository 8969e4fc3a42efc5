Imports System.IO.Ports
Imports System.Threading
Imports System.Collections.Generic

''' <summary>
''' Collegamento ccTalk su porta seriale (System.IO.Ports.SerialPort).
''' Trama inviata: [dest][n dati][src=1][header][dati...][checksum], con il checksum che rende
''' nulla (mod 256) la somma di tutti i byte. Risposta: [1][n][indirizzo disp.][0][dati][chk];
''' NACK = header 5. Sul bus a filo unico il dispositivo (o il bus stesso) ci rimanda l'eco di
''' quanto inviato: se i byte ricevuti cominciano con la nostra trama, questa viene scartata;
''' se l'eco non arriva si lavora lo stesso.
''' La lettura è a polling (BytesToRead/Read con brevi Sleep): gli eventi DataReceived sotto
''' Mono non sono affidabili.
''' </summary>
Public Class CMyCCTalk

    Public Enum RISULTATO_COMUNICAZIONE
        ERRORE = 0
        OK
        ACK
        ACK_TUNNEL
        ERRORE_SERIALE
        ERRORE_NACK
        ERRORE_NACK_TUNNEL
        ERRORE_RISPOSTA_NON_VALIDA
        ERRORE_IN_MONITOR
        ERRORE_NESSUNA_RISPOSTA
    End Enum

    ' Tipo di trama: l'host usa solo CHECKSUM (8 bit).
    Public Enum TIPO_CCT_MSG
        CHECKSUM = 0
    End Enum

    ''' <summary>
    ''' In TX: header (2 cifre hex), subheader (hex, facoltativo), sData (hex) oppure, se sData è
    ''' vuoto, bufferData(0..numByteData-1). In RX: sData = dati della risposta in hex maiuscolo,
    ''' bufferData = esattamente i byte dei dati, sRxDataAscii = gli stessi byte come caratteri.
    ''' rx_timeout_ms = 0 vuol dire il default (500 ms); num_max_retry = 0 vuol dire un solo invio.
    ''' </summary>
    Public Structure tCCTalkMsg
        Public tipoMsg As TIPO_CCT_MSG
        Public header As String
        Public subheader As String
        Public sData As String
        Public rx_timeout_ms As Integer
        Public num_max_retry As Integer
        Public numByteData As Integer
        Public bufferData() As Byte
        Public sRxDataAscii As String
    End Structure

    ''' <summary>
    ''' Deve restare una Structure: lo START la azzera con Nothing e poi ne legge i campi.
    ''' </summary>
    Public Structure tInfoDispositivo
        Public sManufacturerId As String
        Public sEquipCategoryId As String
        Public sProductCode As String
        Public sSerialNumber As String
        Public sSoftwareRevision As String
    End Structure

    Public Const INDIRIZZO_HOST As Byte = 1
    Public Const INDIRIZZO_BROADCAST As Byte = 0
    Private Const HEADER_ACK As Byte = 0
    Private Const HEADER_NACK As Byte = 5
    Public Const RX_TIMEOUT_DEFAULT_MS As Integer = 500
    Public Const GAP_FINE_RISPOSTA_MS As Integer = 50
    Public Const TIMEOUT_RICERCA_INDIRIZZO_MS As Integer = 60

    Public objSerialPort As SerialPort
    Public destination_address As Byte = &H28
    Public flag_virtual_com_usb As Boolean = False
    Public flag_comunicazione_cripto As Boolean = False
    Public flag_log_comunicazione As Boolean = False
    Public sPasswordComandiFabbricaFissa As String = CLettoreBanconote.ABILITA_FACTORY_COMAND_PASSWORD
    Public counter_msg_tx As Long = 0
    Public counter_msg_rx As Long = 0

    Private ultimo_num_porta As Integer = 0
    Private ultimo_baud As Integer = 9600

    Public Sub New(Optional ByRef objSeriale As SerialPort = Nothing)
        If objSeriale Is Nothing Then objSeriale = New SerialPort()
        objSerialPort = objSeriale
    End Sub

#Region "PORTA SERIALE"

    ''' <summary>
    ''' Apre "COM" &amp; num_porta a baud, 8N1, senza handshake. num_porta = 0 riusa l'ultima porta,
    ''' baud = 0 l'ultimo baud. Sotto Mono "COMn" è il collegamento con quel nome nella cartella
    ''' del programma: se esiste lì si apre quel percorso, altrimenti il nome semplice (Windows).
    ''' </summary>
    Public Function ComOpen(ByVal num_porta As Integer, ByVal baud As Integer, ByVal flag_en_log As Boolean, ByVal flag_virtual_com As Boolean) As Boolean
        Try
            If num_porta <= 0 Then num_porta = ultimo_num_porta
            If baud <= 0 Then baud = ultimo_baud
            If objSerialPort Is Nothing Then objSerialPort = New SerialPort()
            If objSerialPort.IsOpen Then objSerialPort.Close()

            Dim nome As String = "COM" & num_porta
            Try
                Dim percorso As String = System.IO.Path.Combine(Application.StartupPath, nome)
                If System.IO.File.Exists(percorso) Then nome = percorso
            Catch
            End Try

            With objSerialPort
                .PortName = nome : .BaudRate = baud : .DataBits = 8 : .Parity = Parity.None
                .StopBits = StopBits.One : .Handshake = Handshake.None
                .ReadTimeout = 500 : .WriteTimeout = 2000
                .Open()
            End With

            ultimo_num_porta = num_porta
            ultimo_baud = baud
            SvuotaIngresso()
            If flag_en_log Then log.Msg("ComOpen: " & nome & " @" & baud & "; virtual_com=" & flag_virtual_com, True)
            Return True
        Catch ex As Exception
            If flag_en_log Then log.Ex("ComOpen", ex)
        End Try
        Return False
    End Function

    ' Ritenta ComOpen ogni 100 ms finché non riesce o finché scade timeout_ms.
    Public Function ComOpenConRetry(ByVal num_porta As Integer, ByVal baud As Integer, ByVal flag_en_log As Boolean, ByVal flag_virtual_com As Boolean, ByVal timeout_ms As Integer) As Boolean
        Try
            Dim crono As Stopwatch = Stopwatch.StartNew()
            Do
                If ComOpen(num_porta, baud, flag_en_log, flag_virtual_com) Then Return True
                If crono.ElapsedMilliseconds >= timeout_ms Then Exit Do
                Thread.Sleep(100)
            Loop
            log.Err("ComOpenConRetry: porta non aperta entro " & timeout_ms & " ms")
        Catch ex As Exception
            log.Ex("ComOpenConRetry", ex)
        End Try
        Return False
    End Function

    Public Function ComClose() As Boolean
        Try
            If objSerialPort IsNot Nothing AndAlso objSerialPort.IsOpen Then objSerialPort.Close()
            Return True
        Catch ex As Exception
            log.Ex("ComClose", ex)
        End Try
        Return False
    End Function

    Public ReadOnly Property ComIsOpen As Boolean
        Get
            Return objSerialPort IsNot Nothing AndAlso objSerialPort.IsOpen
        End Get
    End Property

    Public Function ComSetBaudRate(ByVal baud As Long) As Boolean
        Try
            If baud <= 0 Then
                log.Err("ComSetBaudRate: baud non valido=" & baud)
                Return False
            End If
            objSerialPort.BaudRate = CInt(baud)
            ultimo_baud = CInt(baud)
            Return True
        Catch ex As Exception
            log.Ex("ComSetBaudRate", ex)
        End Try
        Return False
    End Function

    Public Function GetMyBaudrate() As Long
        Try
            Return objSerialPort.BaudRate
        Catch ex As Exception
            log.Ex("GetMyBaudrate", ex)
        End Try
        Return ultimo_baud
    End Function

    ' La linea RTS alimenta il lettore: la imposta e poi aspetta attesa_ms.
    Public Function SetRtsEnable(ByVal stato As Boolean, ByVal attesa_ms As Integer) As Boolean
        Try
            objSerialPort.RtsEnable = stato
            Aspetta(attesa_ms)
            Return True
        Catch ex As Exception
            log.Ex("SetRtsEnable", ex)
        End Try
        Return False
    End Function

    ' Butta via tutto quello che è rimasto nel buffer di ricezione.
    Private Sub SvuotaIngresso()
        Try
            objSerialPort.DiscardInBuffer()
        Catch
        End Try
        LeggiDisponibili(New List(Of Byte))
    End Sub

    ' Accoda a lista i byte già arrivati, senza attendere. Ritorna quanti ne ha letti.
    Private Function LeggiDisponibili(ByVal lista As List(Of Byte)) As Integer
        Dim n As Integer = objSerialPort.BytesToRead
        If n <= 0 Then Return 0
        Dim buf(n - 1) As Byte
        Dim letti As Integer = objSerialPort.Read(buf, 0, n)
        For i As Integer = 0 To letti - 1
            lista.Add(buf(i))
        Next
        Return letti
    End Function

#End Region

#Region "TRAME CCTALK"

    Public Function TxCommand(ByVal msgTx As tCCTalkMsg) As Boolean
        Dim msgRx As New tCCTalkMsg
        Dim res As RISULTATO_COMUNICAZIONE = RISULTATO_COMUNICAZIONE.ERRORE
        Return TxCommand(msgTx, msgRx, res)
    End Function

    ''' <summary>
    ''' Invia msgTx a destination_address e attende la risposta. True solo se il dispositivo
    ''' indirizzato risponde con header 0 (result = OK con dati, ACK senza dati).
    ''' </summary>
    Public Function TxCommand(ByVal msgTx As tCCTalkMsg, ByRef msgRx As tCCTalkMsg, ByRef result As RISULTATO_COMUNICAZIONE) As Boolean
        Return EseguiComando(msgTx, msgRx, result, destination_address)
    End Function

    Private Function EseguiComando(ByVal msgTx As tCCTalkMsg, ByRef msgRx As tCCTalkMsg, ByRef result As RISULTATO_COMUNICAZIONE, ByVal indirizzo As Byte) As Boolean
        msgRx = NuovoMsgRx(msgTx.tipoMsg)
        result = RISULTATO_COMUNICAZIONE.ERRORE
        Try
            Dim header As Byte
            Dim dati() As Byte = Nothing
            If Not PreparaDatiTx(msgTx, header, dati) Then Return False
            If Not ComIsOpen Then
                result = RISULTATO_COMUNICAZIONE.ERRORE_SERIALE
                log.Err("TxCommand: seriale non aperta")
                Return False
            End If

            Dim frame() As Byte = CostruisciFrame(indirizzo, header, dati)
            Dim timeout As Integer = msgTx.rx_timeout_ms
            If timeout <= 0 Then timeout = RX_TIMEOUT_DEFAULT_MS
            ' Tempo di linea della nostra trama (eco): a 9600 baud 10 bit per byte.
            timeout += CInt(Math.Ceiling(frame.Length * 10000.0 / Math.Max(300, objSerialPort.BaudRate)))
            Dim tentativi As Integer = Math.Max(0, msgTx.num_max_retry) + 1

            For t As Integer = 1 To tentativi
                SvuotaIngresso()
                objSerialPort.Write(frame, 0, frame.Length)
                counter_msg_tx += 1
                If flag_log_comunicazione Then log.Msg("CCT TX: " & BytesInHex(frame, " "), True)

                Dim risposta() As Byte = Nothing
                result = AttendiRisposta(frame, timeout, indirizzo, risposta)
                If risposta IsNot Nothing Then
                    counter_msg_rx += 1
                    If flag_log_comunicazione Then log.Msg("CCT RX: " & BytesInHex(risposta, " "), True)
                End If

                Select Case result
                    Case RISULTATO_COMUNICAZIONE.OK, RISULTATO_COMUNICAZIONE.ACK
                        CompilaMsgRx(msgRx, risposta)
                        Return True
                    Case RISULTATO_COMUNICAZIONE.ERRORE_NACK
                        Return False
                End Select
                ' Nessuna risposta o risposta non valida: si ritenta (se previsto).
            Next
        Catch ex As Exception
            result = RISULTATO_COMUNICAZIONE.ERRORE_SERIALE
            log.Ex("TxCommand", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Legge fino a una trama di risposta completa (scartando l'eco della nostra trama) o fino
    ''' al timeout. In risposta torna la trama ricevuta (Nothing se non è arrivata).
    ''' </summary>
    Private Function AttendiRisposta(ByVal frame() As Byte, ByVal timeout_ms As Integer, ByVal indirizzo As Byte, ByRef risposta() As Byte) As RISULTATO_COMUNICAZIONE
        Dim ricevuti As New List(Of Byte)
        Dim ecoDeciso As Boolean = False
        Dim arrivatoQualcosa As Boolean = False
        Dim crono As Stopwatch = Stopwatch.StartNew()
        risposta = Nothing
        Do
            LeggiDisponibili(ricevuti)

            If Not ecoDeciso AndAlso ricevuti.Count > 0 Then
                ' È eco finché i byte coincidono con la trama inviata.
                Dim coincide As Boolean = True
                For i As Integer = 0 To Math.Min(ricevuti.Count, frame.Length) - 1
                    If ricevuti(i) <> frame(i) Then coincide = False : Exit For
                Next
                If Not coincide Then
                    ecoDeciso = True
                ElseIf ricevuti.Count >= frame.Length Then
                    ricevuti.RemoveRange(0, frame.Length)
                    ecoDeciso = True
                End If
            End If

            If ecoDeciso Then
                ' Riallineo: una risposta comincia sempre con l'indirizzo dell'host.
                While ricevuti.Count > 0 AndAlso ricevuti(0) <> INDIRIZZO_HOST
                    ricevuti.RemoveAt(0)
                    arrivatoQualcosa = True
                End While
                If ricevuti.Count > 0 Then arrivatoQualcosa = True
                If ricevuti.Count >= 2 Then
                    Dim lunghezza As Integer = ricevuti(1) + 5
                    If ricevuti.Count >= lunghezza Then
                        risposta = ricevuti.GetRange(0, lunghezza).ToArray()
                        If Not RispostaValida(risposta, indirizzo) Then
                            If flag_log_comunicazione Then log.Msg("CCT RX non valida: " & BytesInHex(risposta, " "), True)
                            risposta = Nothing
                            Return RISULTATO_COMUNICAZIONE.ERRORE_RISPOSTA_NON_VALIDA
                        End If
                        Select Case risposta(3)
                            Case HEADER_ACK
                                If risposta(1) > 0 Then Return RISULTATO_COMUNICAZIONE.OK
                                Return RISULTATO_COMUNICAZIONE.ACK
                            Case HEADER_NACK
                                Return RISULTATO_COMUNICAZIONE.ERRORE_NACK
                            Case Else
                                Return RISULTATO_COMUNICAZIONE.ERRORE_RISPOSTA_NON_VALIDA
                        End Select
                    End If
                End If
            End If

            If crono.ElapsedMilliseconds >= timeout_ms Then Exit Do
            Thread.Sleep(3)
        Loop
        If arrivatoQualcosa Then Return RISULTATO_COMUNICAZIONE.ERRORE_RISPOSTA_NON_VALIDA
        Return RISULTATO_COMUNICAZIONE.ERRORE_NESSUNA_RISPOSTA
    End Function

    Private Function RispostaValida(ByVal r() As Byte, ByVal indirizzo As Byte) As Boolean
        If r(0) <> INDIRIZZO_HOST Then Return False
        If (r.Sum(Function(b) CInt(b)) And &HFF) <> 0 Then Return False
        If indirizzo <> INDIRIZZO_BROADCAST AndAlso r(2) <> indirizzo Then Return False
        Return True
    End Function

    Private Function CostruisciFrame(ByVal indirizzo As Byte, ByVal header As Byte, ByVal dati() As Byte) As Byte()
        Dim n As Integer = dati.Length
        Dim frame(n + 4) As Byte
        frame(0) = indirizzo
        frame(1) = CByte(n)
        frame(2) = INDIRIZZO_HOST
        frame(3) = header
        Array.Copy(dati, 0, frame, 4, n)
        frame(n + 4) = CByte((256 - (frame.Sum(Function(b) CInt(b)) And &HFF)) And &HFF)
        Return frame
    End Function

    ''' <summary>
    ''' Header e dati da inviare: hex(subheader), poi hex(sData) se c'è, altrimenti
    ''' bufferData(0..numByteData-1).
    ''' </summary>
    Private Function PreparaDatiTx(ByVal msgTx As tCCTalkMsg, ByRef header As Byte, ByRef dati() As Byte) As Boolean
        Dim bHeader() As Byte = Nothing
        If Not HexInBytes(msgTx.header, bHeader) OrElse bHeader.Length <> 1 Then
            log.Err("TxCommand: header non valido=" & msgTx.header)
            Return False
        End If
        header = bHeader(0)
        Dim lista As New List(Of Byte)
        Dim parte() As Byte = Nothing
        If Not HexInBytes(msgTx.subheader, parte) Then
            log.Err("TxCommand: subheader non valido=" & msgTx.subheader)
            Return False
        End If
        lista.AddRange(parte)
        If Not String.IsNullOrEmpty(msgTx.sData) Then
            If Not HexInBytes(msgTx.sData, parte) Then
                log.Err("TxCommand: sData non valido=" & msgTx.sData)
                Return False
            End If
            lista.AddRange(parte)
        ElseIf msgTx.bufferData IsNot Nothing AndAlso msgTx.numByteData > 0 Then
            For i As Integer = 0 To Math.Min(msgTx.numByteData, msgTx.bufferData.Length) - 1
                lista.Add(msgTx.bufferData(i))
            Next
        End If
        dati = lista.ToArray()
        Return True
    End Function

    Private Function NuovoMsgTx(ByVal header As String, ByVal sSub As String, ByVal sDati As String, ByVal rx_timeout_ms As Integer, ByVal num_max_retry As Integer) As tCCTalkMsg
        Return New tCCTalkMsg With {.tipoMsg = TIPO_CCT_MSG.CHECKSUM, .header = header, .subheader = sSub,
                                    .sData = sDati, .rx_timeout_ms = rx_timeout_ms, .num_max_retry = num_max_retry}
    End Function

    Private Function NuovoMsgRx(ByVal tipo As TIPO_CCT_MSG) As tCCTalkMsg
        ' msgRx viene riusato dai chiamanti: ogni campo riparte da zero a ogni chiamata.
        Return New tCCTalkMsg With {.tipoMsg = tipo, .header = "", .subheader = "", .sData = "",
                                    .sRxDataAscii = "", .numByteData = 0, .bufferData = New Byte() {}}
    End Function

    Private Sub CompilaMsgRx(ByRef msgRx As tCCTalkMsg, ByVal risposta() As Byte)
        Dim n As Integer = risposta(1)
        Dim dati(n - 1) As Byte
        Array.Copy(risposta, 4, dati, 0, n)
        msgRx.numByteData = n
        msgRx.bufferData = dati
        msgRx.sData = BytesInHex(dati, "")
        msgRx.sRxDataAscii = BytesInAscii(dati)
    End Sub

#End Region

#Region "COMANDI"

    ''' <summary>
    ''' Comando di fabbrica: header FF, dati = hex(sSub &amp; sTxData). sRxData = dati della
    ''' risposta in hex. Broadcast = indirizzo 0.
    ''' </summary>
    Public Function SendComandoFactory(ByVal sSub As String, ByVal sTxData As String, ByRef sRxData As String, ByVal rx_timeout_ms As Integer, ByVal flagBroadcast As Boolean, ByVal num_max_retry As Integer) As Boolean
        Try
            Dim msgTx As tCCTalkMsg = NuovoMsgTx(CCTALK_HEADER.FACTORY_COMAND, sSub, sTxData, rx_timeout_ms, num_max_retry)
            Dim msgRx As New tCCTalkMsg
            Dim res As RISULTATO_COMUNICAZIONE
            Dim indirizzo As Byte = If(flagBroadcast, INDIRIZZO_BROADCAST, destination_address)
            Dim ok As Boolean = EseguiComando(msgTx, msgRx, res, indirizzo)
            sRxData = msgRx.sData
            If Not ok Then log.Err("SendComandoFactory(FF " & sSub & " " & sTxData & "): res=" & res.ToString)
            Return ok
        Catch ex As Exception
            log.Ex("SendComandoFactory", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Abilita i comandi di fabbrica: FF 01 + sPasswordComandiFabbricaFissa (coppie hex se la
    ''' stringa è esadecimale, altrimenti i byte dei suoi caratteri).
    ''' </summary>
    Public Function Abilitazione_Comandi_Fabbrica(ByVal flagBroadcast As Boolean, ByRef res As RISULTATO_COMUNICAZIONE, ByVal flag_en_log As Boolean) As Boolean
        Try
            Dim password As String = If(sPasswordComandiFabbricaFissa, "")
            Dim pw() As Byte = password.Select(Function(c) CByte(AscW(c) And &HFF)).ToArray()
            If IsValidHex(password) Then HexInBytes(password, pw)
            Dim msgTx As tCCTalkMsg = NuovoMsgTx(CCTALK_HEADER.FACTORY_COMAND, CLettoreBanconote.ABILITA_FACTORY_COMAND, "", 500, 5)
            Dim msgRx As New tCCTalkMsg
            msgTx.bufferData = pw
            msgTx.numByteData = pw.Length
            Dim indirizzo As Byte = If(flagBroadcast, INDIRIZZO_BROADCAST, destination_address)
            If EseguiComando(msgTx, msgRx, res, indirizzo) Then
                If flag_en_log Then log.Msg("Abilitazione_Comandi_Fabbrica: ok", True)
                Return True
            End If
            log.Err("Abilitazione_Comandi_Fabbrica: res=" & res.ToString)
        Catch ex As Exception
            log.Ex("Abilitazione_Comandi_Fabbrica", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Legge le informazioni standard ccTalk: F6 costruttore, F5 categoria, F4 codice prodotto,
    ''' F2 numero di serie (3 byte, LSB per primo, reso in decimale), F1 revisione software.
    ''' </summary>
    Public Function Tx_Leggi_Info_Dispositivo(ByRef info As tInfoDispositivo, ByRef res As RISULTATO_COMUNICAZIONE, ByVal flag_en_log As Boolean) As Boolean
        Try
            Dim msgRx As New tCCTalkMsg
            info = New tInfoDispositivo
            If Not LeggiInfo(CCTALK_HEADER.REQ_MANUFACTURER_ID, msgRx, res, info.sManufacturerId) Then Return False
            If Not LeggiInfo(CCTALK_HEADER.REQ_EQUIPMENT_CATEGORY_ID, msgRx, res, info.sEquipCategoryId) Then Return False
            If Not LeggiInfo(CCTALK_HEADER.REQ_PRODUCT_CODE, msgRx, res, info.sProductCode) Then Return False
            If Not LeggiInfo(CCTALK_HEADER.REQ_SERIAL_NUMBER, msgRx, res, "") Then Return False
            If msgRx.numByteData < 1 Then
                res = RISULTATO_COMUNICAZIONE.ERRORE_RISPOSTA_NON_VALIDA
                log.Err("Tx_Leggi_Info_Dispositivo: numero di serie senza dati")
                Return False
            End If
            Dim seriale As Long = 0
            For i As Integer = Math.Min(msgRx.numByteData, 4) - 1 To 0 Step -1
                seriale = seriale * 256 + msgRx.bufferData(i)
            Next
            info.sSerialNumber = seriale.ToString()
            If Not LeggiInfo(CCTALK_HEADER.REQ_SW_VERSION, msgRx, res, info.sSoftwareRevision) Then Return False
            If flag_en_log Then
                log.Msg("Info: costruttore=" & info.sManufacturerId & "; categoria=" & info.sEquipCategoryId &
                        "; prodotto=" & info.sProductCode & "; seriale=" & info.sSerialNumber &
                        "; sw=" & info.sSoftwareRevision, True)
            End If
            Return True
        Catch ex As Exception
            res = RISULTATO_COMUNICAZIONE.ERRORE
            log.Ex("Tx_Leggi_Info_Dispositivo", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Invia una richiesta d'informazione standard (nessun dato); sAscii = risposta in ASCII, Trim.
    ''' </summary>
    Private Function LeggiInfo(ByVal header As String, ByRef msgRx As tCCTalkMsg, ByRef res As RISULTATO_COMUNICAZIONE, ByRef sAscii As String) As Boolean
        If TxCommand(NuovoMsgTx(header, "", "", 500, 2), msgRx, res) Then
            sAscii = msgRx.sRxDataAscii.Trim
            Return True
        End If
        log.Err("Tx_Leggi_Info_Dispositivo: header " & header & " res=" & res.ToString)
        Return False
    End Function

    ''' <summary>
    ''' Cerca il lettore: FF 08 (modello scheda) prima a destination_address, poi a ogni
    ''' indirizzo della ricerca automatica (40-47 decimali, come dice FormOpzioni) con timeout
    ''' breve e un solo invio. Il primo che risponde diventa
    ''' destination_address.
    ''' </summary>
    Public Function CercoIndirizzoELeggiSchedaDelBilly(ByRef indirizzo As Byte, ByRef sScheda As String, ByRef res As RISULTATO_COMUNICAZIONE) As Boolean
        Try
            Dim msgTx As tCCTalkMsg = NuovoMsgTx(CCTALK_HEADER.FACTORY_COMAND, "08", "", 200, 1)
            Dim msgRx As New tCCTalkMsg
            Dim primo As Byte = destination_address
            Dim indirizzi = {primo}.Concat(Enumerable.Range(40, 8).Select(Function(a) CByte(a)).Where(Function(a) a <> primo))

            For Each a As Byte In indirizzi
                If a <> primo Then
                    msgTx.rx_timeout_ms = TIMEOUT_RICERCA_INDIRIZZO_MS
                    msgTx.num_max_retry = 0
                End If
                If EseguiComando(msgTx, msgRx, res, a) Then
                    destination_address = a
                    indirizzo = a
                    sScheda = msgRx.sRxDataAscii.Trim
                    log.Msg("CercoIndirizzo: trovato 0x" & a.ToString("X2") & " scheda=" & sScheda, True)
                    Return True
                End If
                If res = RISULTATO_COMUNICAZIONE.ERRORE_SERIALE Then Return False
            Next
            res = RISULTATO_COMUNICAZIONE.ERRORE_NESSUNA_RISPOSTA
            log.Err("CercoIndirizzo: nessun dispositivo ha risposto")
        Catch ex As Exception
            res = RISULTATO_COMUNICAZIONE.ERRORE_SERIALE
            log.Ex("CercoIndirizzoELeggiSchedaDelBilly", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Invia byte grezzi al monitor (bootloader), senza trama ccTalk. bufferRx = tutti i byte
    ''' ricevuti (prima l'eco, poi la risposta); ritorna gli stessi byte come stringa ("" se non
    ''' è arrivato niente). numByteRisposta &gt; 0: esce appena arrivati eco + numByteRisposta
    ''' byte; 0: risposta a lunghezza variabile, esce dopo 50 ms di silenzio dal primo byte di
    ''' risposta. In ogni caso esce a maxWaitRxMs.
    ''' </summary>
    Public Function SendToMonitor(ByVal bufferTx() As Byte, ByVal maxWaitRxMs As Integer, ByRef bufferRx() As Byte, Optional ByVal numByteRisposta As Integer = 1) As String
        bufferRx = New Byte() {}
        Try
            If Not ComIsOpen Then
                log.Err("SendToMonitor: seriale non aperta")
                Return ""
            End If
            If bufferTx Is Nothing Then bufferTx = New Byte() {}
            SvuotaIngresso()
            objSerialPort.Write(bufferTx, 0, bufferTx.Length)
            counter_msg_tx += 1
            If flag_log_comunicazione Then log.Msg("MON TX: " & BytesInHex(bufferTx, " "), True)

            Dim ricevuti As New List(Of Byte)
            Dim nTx As Integer = bufferTx.Length
            Dim eco As Integer = -1 ' -1 = non ancora deciso, 1 = presente, 0 = assente
            Dim crono As Stopwatch = Stopwatch.StartNew()
            Dim tUltimoByte As Long = 0
            Do
                If LeggiDisponibili(ricevuti) > 0 Then tUltimoByte = crono.ElapsedMilliseconds
                If eco = -1 AndAlso ricevuti.Count > 0 Then
                    For i As Integer = 0 To Math.Min(ricevuti.Count, nTx) - 1
                        If ricevuti(i) <> bufferTx(i) Then eco = 0 : Exit For
                    Next
                    If eco = -1 AndAlso ricevuti.Count >= nTx Then eco = 1
                End If
                If eco <> -1 Then
                    Dim nRisposta As Integer = ricevuti.Count - If(eco = 1, nTx, 0)
                    If numByteRisposta > 0 Then
                        If nRisposta >= numByteRisposta Then Exit Do
                    ElseIf nRisposta > 0 AndAlso crono.ElapsedMilliseconds - tUltimoByte >= GAP_FINE_RISPOSTA_MS Then
                        Exit Do
                    End If
                End If
                If crono.ElapsedMilliseconds >= maxWaitRxMs Then Exit Do
                Thread.Sleep(2)
            Loop

            bufferRx = ricevuti.ToArray()
            If bufferRx.Length > 0 Then
                counter_msg_rx += 1
                If flag_log_comunicazione Then log.Msg("MON RX: " & BytesInHex(bufferRx, " "), True)
            End If
            Return BytesInAscii(bufferRx)
        Catch ex As Exception
            log.Ex("SendToMonitor", ex)
        End Try
        Return ""
    End Function

#End Region

#Region "CONVERSIONI"

    ''' <summary>
    ''' Coppie hex in byte con RicostruisciArrayDaStringaHexSenzaSeparatori; Nothing o "" danno
    ''' un array vuoto (subheader e dati facoltativi).
    ''' </summary>
    Private Function HexInBytes(ByVal s As String, ByRef buf() As Byte) As Boolean
        buf = New Byte() {}
        If IsEmpty(s) Then Return True
        Return RicostruisciArrayDaStringaHexSenzaSeparatori(s, buf)
    End Function

    Private Function BytesInHex(ByVal buf() As Byte, ByVal separatore As String) As String
        If buf Is Nothing Then Return ""
        Return String.Join(separatore, buf.Select(Function(b) b.ToString("X2")))
    End Function

    Private Function BytesInAscii(ByVal buf() As Byte) As String
        If buf Is Nothing Then Return ""
        Return String.Concat(buf.Select(Function(b) Chr(b)))
    End Function

#End Region

End Class
