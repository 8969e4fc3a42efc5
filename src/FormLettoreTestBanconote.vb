''' <summary>
''' Runs a banknote reader test as a modal dialog that a timer-paced state machine drives.
''' StartTestBanconote stores the reader and options, then blocks in ShowDialog while Timer1_Tick
''' calls Automa again and again. Automa sets up the reader over ccTalk through InitTestBanconote
''' and builds one counter row per channel. On each later pass it polls buffered bill events with
''' RunTestBanconote and reads the error mask from time to time. The Annulla and Ripeti buttons only
''' set flags that Automa acts on, and the outcome returns through the shared risultato field, which
''' StartTestBanconote hands to its caller once the form closes.
''' </summary>
Public Class FormLettoreTestBanconote
    Private Enum STATI_AUTOMA
        START
        TEST_INIT_COMUNICAZIONE
        TEST_RUN
        FINE_ERROR
        FINE_ABORT
        CHIUDI_FORM
    End Enum
    ''' <summary>
    ''' Result code shared by the state machine and the reading methods; StartTestBanconote returns
    ''' it to the caller once the dialog closes.
    ''' </summary>
    Dim risultato As ModulePublic.CODICI_RESULT_COLLAUDO
    Dim objLettore As CLettoreBanconote
    ''' <summary>
    ''' StartTestBanconote sets this so the first Automa pass jumps to START, and START clears it.
    ''' </summary>
    Dim flag_req_start As Boolean
    ''' <summary>
    ''' The click handlers set these flags and TEST_RUN clears them, but only after a successful
    ''' poll.
    ''' </summary>
    Dim flag_bottone_annulla As Boolean
    Dim flag_bottone_ripeti As Boolean
    ''' <summary>
    ''' When True, a non-zero error mask ends the test with an error; when False, the mask is still
    ''' read and its code recorded, but the test keeps running.
    ''' </summary>
    Dim flag_exit_if_error_mask_not_zero As Boolean
    Dim myCronoReadErrMask As New CMyCrono
    ''' <summary>
    ''' Interval between periodic error-mask reads; after a bill event the next read is pushed
    ''' TIMEOUT_LEGGI_ERROR_MASK_DOPO_EVENTO out instead.
    ''' </summary>
    Const TIMEOUT_LEGGI_ERROR_MASK As Integer = 2500
    Const TIMEOUT_LEGGI_ERROR_MASK_DOPO_EVENTO = 5000
    ''' <summary>
    ''' Armed for 10 s in START; once it expires, TEST_RUN shows the insert-banknotes prompt on
    ''' every pass.
    ''' </summary>
    Dim myCronoAvvisoInserire As New CMyCrono
    Dim EventCounterBill As Byte
    Dim Result1ABill As Byte
    Dim Result1BBill As Byte
    Dim Result2ABill As Byte
    Dim Result2BBill As Byte
    ''' <summary>
    ''' Last processed event counter and results; a poll is acted on only when the new event counter
    ''' differs from OldEventCounterBill.
    ''' </summary>
    Dim OldEventCounterBill As Byte
    Dim OldResult1ABill As Byte
    Dim OldResult1BBill As Byte
    Dim OldResult2ABill As Byte
    ''' <summary>
    ''' Both counts restart at zero in START.
    ''' </summary>
    Dim numero_banconote_accettate As Integer
    Dim numero_scansioni_non_valide As Integer
    ''' <summary>
    ''' Eight entries, indices 0 to 7, one per bill channel; channel n in the reader's 1-based
    ''' numbering maps to index n-1.
    ''' </summary>
    Dim counter(7) As Long
    Dim sDescrizioneCanaleLettaDaDispositivo(7) As String
    ''' <summary>
    ''' Index of the last channel whose value field parsed as a number during InitTestBanconote.
    ''' </summary>
    Dim max_index_programmato As Integer
    ''' <summary>
    ''' Read from the reader in InitTestBanconote and used to turn each channel's value field into
    ''' the amount shown.
    ''' </summary>
    Dim iScalingFactor As Long
    Dim iDecimalPlaces As Long
    ''' <summary>
    ''' Counts InitTestBanconote calls since StartTestBanconote; every call after the first resets
    ''' the reader first.
    ''' </summary>
    Dim countInit As Integer

    ''' <summary>
    ''' Sets up shared state, shows the form modally and blocks until Automa closes it. result
    ''' starts as ERRORE and then receives whatever code the test left in risultato; the Boolean is
    ''' True only for OK. An exception is logged and gives False.
    ''' </summary>
    Public Function StartTestBanconote(ByRef objMyLettore As CLettoreBanconote, ByRef result As Integer, ByVal flag_esci_se_error_mask As Boolean) As Boolean
        Try
            result = ModulePublic.CODICI_RESULT_COLLAUDO.ERRORE
            objLettore = objMyLettore
            risultato = result
            flag_req_start = True
            countInit = 0
            flag_exit_if_error_mask_not_zero = flag_esci_se_error_mask
            max_index_programmato = 0
            Me.ShowDialog()
            result = risultato
            If result = ModulePublic.CODICI_RESULT_COLLAUDO.OK Then
                Return True
            End If
        Catch ex As Exception
            log.Ex("StartTestBanconote", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Rebuilds the counter panel with one description label and one counter label per entry of
    ''' sDescrizioneCanaleLettaDaDispositivo. The labels are named LabelDescCh&lt;i&gt; and
    ''' LabelCounterCh&lt;i&gt; so the other methods can find them by name. Rows sit 35 pixels
    ''' apart, so index 3 has Top 3*35+10 = 115. It also sets counter to zero for every index.
    ''' </summary>
    Private Sub CreaRigheBanconote()
        ' On Error Resume Next makes any failing statement skip to the next one instead of leaving
        ' the method.
        On Error Resume Next
        GroupBoxCounter.Controls.Clear()
        For index As Integer = 0 To UBound(sDescrizioneCanaleLettaDaDispositivo)
            Dim l_counter As New Label
            Dim l_desc As New Label
            Dim labelfont As New Font("Microsoft Sans Serif", 16)
            With l_desc
                .ForeColor = Color.Blue
                .Name = "LabelDescCh" & index
                .Width = 200
                .Height = 40
                .Top = index * 35 + 10
                .Left = 10
                .Font = labelfont
                .TextAlign = ContentAlignment.MiddleLeft
            End With

            counter(index) = 0

            With l_counter
                .ForeColor = Color.Black
                .Name = "LabelCounterCh" & index
                .Text = 0
                .Width = 100
                .Height = 40
                .Top = l_desc.Top
                .Left = l_desc.Left + l_desc.Width + 10
                .Font = labelfont
                .TextAlign = ContentAlignment.MiddleLeft
            End With
            ' A channel without a description gets a gray placeholder row. The numbers shown to
            ' the user start at 1, so index 0 reads "1)".
            If IsEmpty(sDescrizioneCanaleLettaDaDispositivo(index)) Then
                l_counter.ForeColor = Color.Gray
                l_desc.ForeColor = Color.Gray
                l_desc.Text = index + 1 & ") ..... "
            Else
                l_desc.Text = index + 1 & ") " & sDescrizioneCanaleLettaDaDispositivo(index)
            End If
            GroupBoxCounter.Controls.Add(l_counter)
            GroupBoxCounter.Controls.Add(l_desc)
        Next
    End Sub

    ''' <summary>
    ''' Prepares the reader and reads its channel table. It sends two ccTalk inhibit commands, reads
    ''' the country scaling factor, then requests the bill id of channels 1 to 8. Any failed command
    ''' or short reply returns False, which Automa turns into ERR_COMUNICAZIONE. The channel
    ''' descriptions land in sDescrizioneCanaleLettaDaDispositivo for CreaRigheBanconote.
    ''' </summary>
    Private Function InitTestBanconote() As Boolean
        Dim ris As CMyCCTalk.RISULTATO_COMUNICAZIONE
        Try
            ' On a repeated init, after Ripeti sends Automa back to START, the reader gets ResetSw
            ' and Aspetta(2000) before the commands; the first init after StartTestBanconote skips
            ' this.
            If (countInit > 0) Then
                If Not objLettore.ResetSw(2, False, True) Then
                    log.Err("InitTestBanconote: objLettore.ResetSw=false")
                    Return False
                End If
                Aspetta(2000)
            End If
            countInit += 1

            Dim msgTx As New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.MODIFY_INHIBIT_STATUS  'modify inhibit status
            msgTx.sData = "FF00"
            msgTx.rx_timeout_ms = 1000
            If Not objLettore.objCCTalk.TxCommand(msgTx) Then
                log.Err("InitTestBanconote: Modify inhibit status=false")
                Return False
            End If

            msgTx = New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = CCTALK_HEADER.MODIFY_MASTER_INHIBIT_STATUS  'modify master inhibit status
            msgTx.sData = "01"
            msgTx.rx_timeout_ms = 1000
            If Not objLettore.objCCTalk.TxCommand(msgTx) Then
                log.Err("InitTestBanconote: Modify master inhibit status=false")
                Return False
            End If

            msgTx = New CMyCCTalk.tCCTalkMsg
            msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTx.header = "9C"  'request country scaling factor
            msgTx.sData = ""
            msgTx.rx_timeout_ms = 1000
            Dim msgRX As New CMyCCTalk.tCCTalkMsg
            If Not objLettore.objCCTalk.TxCommand(msgTx, msgRX, ris) Then
                log.Err("InitTestBanconote:  Request country scaling factor=false: result=" & ris.ToString)
                Return False
            End If
            ' The reply must carry at least three data bytes: the scaling factor comes from the
            ' first two and the decimal places from the third.
            If (msgRX.numByteData < 3) Then
                log.Err("InitTestBanconote:  Request country scaling factor=false: msgRx.numByteData=" & msgRX.numByteData)
                Return False
            End If
            iScalingFactor = NumeroDaBufferStartNumByte(msgRX.bufferData, 0, 2, False)
            iDecimalPlaces = msgRX.bufferData(2)
            log.Msg("iScalingFactor=" & iScalingFactor & "; iDecimalPlaces=" & iDecimalPlaces, True)
            ' The request numbers channels from 1, so indice 0 sends "01" and indice 7 sends "08".
            For indice = 0 To 7
                msgTx = New CMyCCTalk.tCCTalkMsg
                msgTx.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
                msgTx.header = "9D"  'request bill id
                msgTx.sData = Hex(indice + 1).PadLeft(2, "0")
                msgTx.rx_timeout_ms = 500
                msgRX = New CMyCCTalk.tCCTalkMsg
                If Not objLettore.objCCTalk.TxCommand(msgTx, msgRX, ris) Then
                    log.Err("InitTestBanconote:  Request bill id=false: result=" & ris.ToString)
                    Return False
                End If
                ' Cleared first so a channel whose value field is not numeric keeps an empty
                ' description. The reply text is split into a two-character prefix and a
                ' four-character value.
                sDescrizioneCanaleLettaDaDispositivo(indice) = ""
                Dim sDesc = msgRX.sRxDataAscii.Substring(0, 2)
                Dim sVal = msgRX.sRxDataAscii.Substring(2, 4)
                ' Example: value "0050" with scaling factor 100 and 2 decimal places gives 50 *
                ' 100 = 5000, then 5000 / 10^2 = 50, so the description is the prefix followed by
                ' " 50". Because the loop counts upward, max_index_programmato ends at the highest
                ' numeric channel.
                If IsNumeric(sVal) Then
                    Dim valore As Long = CLng(sVal)
                    valore = valore * iScalingFactor
                    valore = valore / (10 ^ iDecimalPlaces)
                    sDescrizioneCanaleLettaDaDispositivo(indice) = sDesc & " " & valore
                    max_index_programmato = indice
                End If
                log.Msg(indice & ": " & msgRX.sRxDataAscii & " " & sDescrizioneCanaleLettaDaDispositivo(indice), True)
            Next
            Return True
        Catch ex As Exception
            log.Err("InitTestBanconote: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sets every label named LabelCounterCh0 to LabelCounterCh7 back to "0" by searching the
    ''' panel's controls by name, then zeroes the counter array.
    ''' </summary>
    Private Sub AzzeraContatoriBanconote()
        On Error Resume Next
        For i = 0 To 7
            For index As Integer = 0 To GroupBoxCounter.Controls.Count - 1
                Dim ctrl As Object = GroupBoxCounter.Controls(index)
                If ctrl.name = "LabelCounterCh" & i Then
                    ctrl.text = "0"
                    Exit For
                End If
            Next
        Next
        For index As Integer = 0 To UBound(counter)
            counter(index) = 0
        Next
    End Sub

    ''' <summary>
    ''' Polls the reader once for buffered bill events and handles the newest one. It returns True
    ''' with esito OK whenever the poll succeeds, new event or not. A failed command, a reply that
    ''' is not 11 bytes, a full stacker or an exception returns False with esito set to the matching
    ''' code.
    ''' </summary>
    Private Function RunTestBanconote(Optional ByRef esito As ModulePublic.CODICI_RESULT_COLLAUDO = ModulePublic.CODICI_RESULT_COLLAUDO.ERRORE) As Boolean
        Dim ris As CMyCCTalk.RISULTATO_COMUNICAZIONE
        Dim str As String
        Try
            str = ""
            Dim msgTX As New CMyCCTalk.tCCTalkMsg
            Dim msgrx As New CMyCCTalk.tCCTalkMsg

            msgTX = New CMyCCTalk.tCCTalkMsg
            msgTX.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
            msgTX.header = "9F"  'Read buffered bill events
            If Not objLettore.objCCTalk.TxCommand(msgTX, msgrx, ris) Then
                esito = CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE
                log.Err("RunTestBanconote: Read buffered bill events=false! result=" & ris.ToString)
                Return False
            End If
            ' Only the first three of the 11 data bytes are used: the event counter, then the two
            ' result bytes of the newest event.
            If msgrx.numByteData <> 11 Then
                ris = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE_RISPOSTA_NON_VALIDA
                esito = CODICI_RESULT_COLLAUDO.ERR_COMUN_RISPOSTA_NON_VALIDA
                log.Err("RunTestBanconote: Read buffered bill events=false! result=" & ris.ToString)
                Return False
            End If
            EventCounterBill = msgrx.bufferData(0)
            Result1ABill = msgrx.bufferData(1)
            Result2ABill = msgrx.bufferData(2)

            ' An unchanged counter means no new event since the last poll, so nothing is counted
            ' twice.
            If (EventCounterBill <> OldEventCounterBill) Then
                str = "Result1ABill=" & (Result1ABill) & _
                    "; Result2ABill=" & (Result2ABill) & _
                    "; EventCounterBill=" & (EventCounterBill)
                log.Msg(str, True)

                ' When Result2A is 1, a Route bill command is sent and the next error-mask read
                ' moves 5000 ms past the event.
                If (Result2ABill = 1) Then
                    msgTX = New CMyCCTalk.tCCTalkMsg
                    msgTX.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
                    msgTX.header = "9A"  ' Route bill
                    msgTX.sData = "01" 'abilito default
                    If Not objLettore.objCCTalk.TxCommand(msgTX, msgrx, ris) Then
                        log.Err("RunTestBanconote: Route bill=false! result=" & ris.ToString)
                        esito = CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE
                        Return False
                    End If
                    myCronoReadErrMask.Timeout(TIMEOUT_LEGGI_ERROR_MASK_DOPO_EVENTO)
                End If

                ' An accepted bill, where Result1A is the channel in 1-based numbering. For
                ' example, Result1A 3 increments counter(2) and updates LabelCounterCh2.
                ' UltimaBanconota stays "???" if the channel lies past index 7 or no label
                ' matches.
                If ((Result2ABill = 0) And (Result1ABill <> 0)) Then
                    LabelBillId.Text = ""
                    UltimaBanconota.Text = "???"
                    Dim channel_number As Integer = Result1ABill - 1
                    If Not IsEmpty(counter) Then
                        If channel_number <= UBound(counter) Then
                            counter(channel_number) += 1
                            For index As Integer = 0 To GroupBoxCounter.Controls.Count - 1
                                Dim ctrl As Object = GroupBoxCounter.Controls(index)
                                If ctrl.name = "LabelCounterCh" & channel_number Then
                                    ctrl.text = counter(channel_number)
                                    UltimaBanconota.Text = sDescrizioneCanaleLettaDaDispositivo(channel_number)
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                    numero_banconote_accettate += 1
                    log.Msg("Accettata! numero_banconote_accettate=" & numero_banconote_accettate, True)
                    myCronoReadErrMask.Timeout(TIMEOUT_LEGGI_ERROR_MASK_DOPO_EVENTO)

                    'Leggi bill id
                    msgTX = New CMyCCTalk.tCCTalkMsg
                    msgTX.tipoMsg = CMyCCTalk.TIPO_CCT_MSG.CHECKSUM
                    msgTX.header = "9D"  'Request bill id
                    ' The channel is sent as two hex digits, so Result1ABill 10 sends "0A".
                    msgTX.sData = Hex(Result1ABill).PadLeft(2, "0")
                    If Not objLettore.objCCTalk.TxCommand(msgTX, msgrx, ris) Then
                        log.Err("RunTestBanconote: Request bill id =false! result=" & ris.ToString)
                        esito = CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE
                        Return False
                    End If
                    log.Msg("Request bill id: msgRx.sRxDataAscii=" & msgrx.sRxDataAscii, True)
                    LabelBillId.Text = msgrx.sRxDataAscii

                Else
                End If
                ' Result2A 2 with no channel counts as an invalid scan, and the test goes on.
                If ((Result2ABill = 2) And (Result1ABill = 0)) Then
                    numero_scansioni_non_valide += 1
                    log.Msg("numero_scansioni_non_valide=" & numero_scansioni_non_valide, True)
                End If
                ' Result2A 14 with no channel ends the poll with ERR_STACKER_PIENO and returns
                ' before the old values are stored.
                If ((Result2ABill = 14) And (Result1ABill = 0)) Then
                    esito = CODICI_RESULT_COLLAUDO.ERR_STACKER_PIENO
                    log.Err("RunTestBanconote: Stacker Pieno!")
                    Return False
                End If
                OldEventCounterBill = EventCounterBill
                OldResult1ABill = Result1ABill
                OldResult2ABill = Result2ABill
            End If

            esito = CODICI_RESULT_COLLAUDO.OK
            Return True
        Catch ex As Exception
            log.Err(ex.ToString)
        End Try
        esito = CODICI_RESULT_COLLAUDO.ERRORE
        Return False
    End Function

    ''' <summary>
    ''' Shows and enables Ripeti with the default look; TEST_RUN calls it on every pass.
    ''' </summary>
    Private Sub Abilita_Bottone_Ripeti()
        ButtonRipeti.Enabled = True
        ButtonRipeti.Visible = True
        ButtonRipeti.UseVisualStyleBackColor = True
    End Sub

    ''' <summary>
    ''' Enables and shows Annulla. flag_evidenzia True paints it yellow, and False restores the
    ''' default look.
    ''' </summary>
    Private Sub Abilita_Bottone_ANNULLA(Optional ByVal flag_evidenzia As Boolean = True)
        ButtonAnnulla.Enabled = True
        ButtonAnnulla.Visible = True
        If (flag_evidenzia = True) Then
            ButtonAnnulla.BackColor = Color.Yellow
        Else
            ButtonAnnulla.UseVisualStyleBackColor = True
        End If
    End Sub

    ''' <summary>
    ''' Appends Testo on a new line and sets the background color. The text is cut to its first 1000
    ''' characters, so once that length is reached, newer lines no longer show.
    ''' </summary>
    Private Sub Status_Bar(ByRef NewColor As System.Drawing.Color, ByRef Testo As String)
        Dim s = Status.Text
        If s <> "" Then
            Status.Text = s & vbNewLine & Testo
        Else
            Status.Text = Testo
        End If
        If Len(Status.Text) > 1000 Then Status.Text = Mid(Status.Text, 1, 1000)
        Status.BackColor = NewColor
    End Sub
    Private Sub ResetStatus_Bar()
        Status.Text = ""
    End Sub
    ''' <summary>
    ''' Replaces the text rather than appending, so a message written on every pass does not pile
    ''' up.
    ''' </summary>
    Private Sub ScriviNuovoMessaggioStatusBar(ByVal color As Color, ByVal testo As String)
        ResetStatus_Bar()
        Status_Bar(color, testo)
    End Sub
    Private stato_automa As STATI_AUTOMA
    Private prec_stato_automa As STATI_AUTOMA
    ''' <summary>
    ''' Runs one step of the test state machine per timer tick. START resets counters and buttons,
    ''' and TEST_INIT_COMUNICAZIONE sets up the reader and builds the rows. TEST_RUN polls until a
    ''' button, a failed poll or a non-zero mask (when requested) ends it. The FINE states fix the
    ''' result, then CHIUDI_FORM closes the form. Any exception leads to FINE_ERROR with ERRORE.
    ''' </summary>
    Private Sub Automa()
        Dim buf As String
        Try
            If flag_req_start Then
                stato_automa = STATI_AUTOMA.START
            End If

            ' prec_stato_automa keeps the last logged state, so each state change is logged once.
            If prec_stato_automa <> stato_automa Then
                log.Msg("Automa Test Banconote: stato=" & stato_automa.ToString, True)
                prec_stato_automa = stato_automa
            End If
            Select Case stato_automa
                Case STATI_AUTOMA.START
                    log.Msg("--- Start Test Banconote ---", True)
                    buf = Traduci(FRASI.ATTENDERE_PREGO, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)
                    ScriviNuovoMessaggioStatusBar(Color.White, buf)
                    flag_req_start = False
                    ' Starting from OK lets FINE_ERROR tell whether an error code was already
                    ' recorded.
                    risultato = ModulePublic.CODICI_RESULT_COLLAUDO.OK
                    GroupBoxCounter.Controls.Clear()
                    Call AzzeraContatoriBanconote()
                    numero_banconote_accettate = 0
                    numero_scansioni_non_valide = 0
                    flag_bottone_ripeti = False
                    flag_bottone_annulla = False
                    ButtonAnnulla.Enabled = False
                    ButtonAnnulla.UseVisualStyleBackColor = True
                    ButtonRipeti.Enabled = False
                    ButtonRipeti.Visible = False
                    ButtonRipeti.UseVisualStyleBackColor = True
                    GroupBoxTestBanconote.BackColor = Color.Silver
                    ' Annulla stays disabled through initialization until TEST_RUN enables it.
                    myCronoAvvisoInserire.Timeout(10 * 1000)

                    stato_automa = STATI_AUTOMA.TEST_INIT_COMUNICAZIONE

                Case STATI_AUTOMA.TEST_INIT_COMUNICAZIONE
                    Aspetta(5000)
                    If InitTestBanconote() Then
                        CreaRigheBanconote()
                        stato_automa = STATI_AUTOMA.TEST_RUN
                        Aspetta(2000)
                    Else
                        risultato = CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE
                        stato_automa = STATI_AUTOMA.FINE_ERROR
                    End If

                Case STATI_AUTOMA.TEST_RUN
                    If myCronoAvvisoInserire.TimeoutExpired Then
                        buf = Traduci(FRASI.INSERIRE_BANCONOTE_NEL_LETTORE, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)
                        ScriviNuovoMessaggioStatusBar(Color.White, buf)
                    End If
                    Abilita_Bottone_Ripeti()
                    Abilita_Bottone_ANNULLA(False)
                    ' RunTestBanconote writes risultato on every pass, so it becomes OK again
                    ' after any earlier mask error that did not end the test. The button flags are
                    ' checked only after a successful poll.
                    If RunTestBanconote(risultato) Then
                        If flag_bottone_annulla Then
                            log.Msg("Premuto Annulla!", True)
                            flag_bottone_annulla = False
                            stato_automa = STATI_AUTOMA.FINE_ABORT
                        ElseIf flag_bottone_ripeti Then
                            log.Msg("Premuto Ripeti", True)
                            flag_bottone_ripeti = False
                            stato_automa = STATI_AUTOMA.START
                        Else
                            ' The mask is read only when myCronoReadErrMask has expired, and it is
                            ' re-armed with TIMEOUT_LEGGI_ERROR_MASK. A False result leaves its
                            ' code in risultato; with flag_exit_if_error_mask_not_zero off, the
                            ' state stays TEST_RUN.
                            If myCronoReadErrMask.TimeoutExpired Then
                                myCronoReadErrMask.Timeout(TIMEOUT_LEGGI_ERROR_MASK)
                                Dim sDescErrori() As String = Nothing
                                If LeggiErrMaskDaLettore(risultato, sDescErrori) = False Then
                                    If flag_exit_if_error_mask_not_zero Then
                                        stato_automa = STATI_AUTOMA.FINE_ERROR
                                    End If
                                End If
                            End If
                        End If
                    Else
                        stato_automa = STATI_AUTOMA.FINE_ERROR
                    End If

                ' Annulla is a normal user exit, so the result is OK.
                Case STATI_AUTOMA.FINE_ABORT
                    log.Msg("Fine Test Banconote: Esci!", True)
                    risultato = CODICI_RESULT_COLLAUDO.OK
                    stato_automa = STATI_AUTOMA.CHIUDI_FORM

                Case STATI_AUTOMA.FINE_ERROR
                    log.Err("Fine Test Banconote")
                    ' An error code already recorded, such as ERR_COMUNICAZIONE or
                    ' ERR_STACKER_PIENO, is kept; only OK is replaced, so an error exit never
                    ' reports success.
                    If risultato = CODICI_RESULT_COLLAUDO.OK Then risultato = CODICI_RESULT_COLLAUDO.ERR_TEST_BANCONOTE
                    stato_automa = STATI_AUTOMA.CHIUDI_FORM

                Case STATI_AUTOMA.CHIUDI_FORM
                    Aspetta(500)
                    log.Msg("Chiudo il form!", True)
                    ' Closing ends ShowDialog in StartTestBanconote, which then reads risultato.
                    Me.Close()

                Case Else
                    log.Err("stato_automa=" & stato_automa)
                    risultato = CODICI_RESULT_COLLAUDO.ERRORE
                    stato_automa = STATI_AUTOMA.CHIUDI_FORM
            End Select

        Catch ex As Exception
            log.Err(ex.ToString)
            stato_automa = STATI_AUTOMA.FINE_ERROR
            risultato = CODICI_RESULT_COLLAUDO.ERRORE
        End Try
    End Sub

    ''' <summary>
    ''' Reads the reader's internal state byte through Tx_CCTalk_Leggi_Stato_Automa_Lettore and logs
    ''' it with its FormLettoreCalibrazione enum name. The inner Try keeps a failure while naming
    ''' the value from turning a successful read into False.
    ''' </summary>
    Private Function LeggiStatoAutomaLettore(Optional ByRef status As Byte = Nothing) As Boolean
        Try
            If objLettore.Tx_CCTalk_Leggi_Stato_Automa_Lettore(status) = False Then
                log.Err("LeggiStatoAutomaLettore: comunicazione.Tx_CCTalk_Leggi_Stato_Automa_Lettore()=false")
                Return False
            End If
            Try
                Dim stato As FormLettoreCalibrazione.StatiLettoreAutomaInterno = status
                log.Msg("LeggiStatoAutomaLettore: status=" & (stato) & " " & stato.ToString, True)
            Catch ex As Exception
                log.Msg("LeggiStatoAutomaLettore: status=" & status & " (?)", True)
            End Try
            Return True

        Catch ex As Exception
            log.Err("LeggiStatoAutomaLettore: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Reads two error masks and turns each set bit from 0 to 31 into a description. It returns
    ''' True with esito OK only when both masks are zero. Otherwise esito becomes ERR_MASK_NOT_ZERO,
    ''' or whatever a converter sets, and the result is False. sDescErrori grows by one entry per
    ''' set bit, with the Err_1 bits first.
    ''' </summary>
    Private Function LeggiErrMaskDaLettore(ByRef esito As ModulePublic.CODICI_RESULT_COLLAUDO, ByRef sDescErrori() As String) As Boolean
        Dim Err_1 As Long
        Dim Err_2 As Long
        Try
            esito = CODICI_RESULT_COLLAUDO.ERRORE

            Dim count_descrizione As Integer = 0
            sDescErrori = Nothing
            If Not objLettore.Tx_CCTalk_Req_Error_Mask(Err_1, Err_2) Then
                log.Err("Tx_CCTalk_Req_Error_Mask=false!")
                esito = CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE
                Return False
            End If
            If Err_1 = 0 And Err_2 = 0 Then
                esito = CODICI_RESULT_COLLAUDO.OK
                Return True
            End If
            log.Msg("LeggiErrMaskDaLettore: errori_1=0x" & Hex(Err_1) & "; errori_2=0x" & Hex(Err_2), True)
            esito = CODICI_RESULT_COLLAUDO.ERR_MASK_NOT_ZERO

            'Vedi 1
            For i = 0 To 31
                ' Example: Err_1 = 5 has bits 0 and 2 set, so ConvertErrMask1 is called with 0 and
                ' then with 2, giving two descriptions. A failed conversion stops at once and
                ' returns False.
                Dim mask As Long = 2 ^ i
                If (Err_1 And mask) Then
                    Dim s = ""
                    If objLettore.ConvertErrMask1(i, s, esito) = False Then
                        Return False
                    End If
                    ReDim Preserve sDescErrori(count_descrizione)
                    sDescErrori(count_descrizione) = s
                    count_descrizione += 1
                End If
            Next

            For i = 0 To 31
                Dim mask As Long = 2 ^ i
                If (Err_2 And mask) Then
                    Dim s = ""
                    If objLettore.ConvertErrMask2(i, s, esito) = False Then
                        Return False
                    End If
                    ReDim Preserve sDescErrori(count_descrizione)
                    sDescErrori(count_descrizione) = s
                    count_descrizione += 1
                End If
            Next

            log.Err("LeggiErrMask: count errori=" & count_descrizione)
            Return False
        Catch ex As Exception
            log.Ex("LeggiErrMask", ex)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' After this Dispose, the Timer1_Tick that called Automa leaves the timer disabled, which ends
    ''' the loop.
    ''' </summary>
    Private Sub FormLettoreTestBanconote_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Sets the translated captions and starts Timer1 with a 100 ms first interval; from then on
    ''' Timer1_Tick drives Automa.
    ''' </summary>
    Private Sub FormLettoreTestBanconote_Load(sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = Traduci(FRASI.TEST_BANCONOTE, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)
        ButtonAnnulla.Text = Traduci(FRASI.ESCI, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)
        GroupBoxCounter.Text = Traduci(FRASI.CONTATORI, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)
        GroupBoxUltimaBanconota.Text = Traduci(FRASI.LAST_BANCONOTA, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)

        Me.CenterToScreen()
        Timer1.Interval = 100
        Timer1.Enabled = True
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' The timer stays off while Automa runs, so no tick enters it again during its waits.
        ' After the first 100 ms tick it runs again as soon as the timer allows, unless Automa
        ' closed the form.
        Timer1.Enabled = False
        Automa()
        Timer1.Interval = 1
        Timer1.Enabled = Not IsDisposed
    End Sub

    ''' <summary>
    ''' Only records the request. TEST_RUN acts on it after a successful poll and enables the button
    ''' again on each of its passes.
    ''' </summary>
    Private Sub ButtonAnnulla_Click(sender As System.Object, e As System.EventArgs) Handles ButtonAnnulla.Click
        flag_bottone_annulla = True

        ButtonAnnulla.Enabled = False
        ButtonAnnulla.UseVisualStyleBackColor = True
    End Sub

    ''' <summary>
    ''' Only records the request. TEST_RUN then sends Automa back to START, which starts the test
    ''' over and resets the reader during the next init.
    ''' </summary>
    Private Sub ButtonRipeti_Click(sender As System.Object, e As System.EventArgs) Handles ButtonRipeti.Click
        flag_bottone_ripeti = True

        ButtonRipeti.Enabled = False
        ButtonRipeti.UseVisualStyleBackColor = True
    End Sub


End Class
