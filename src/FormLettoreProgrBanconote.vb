' Programs banknote parameter files into a bill reader through ccTalk factory commands, in two
' public steps. ChiediAbilitazioneBanconoteAUtente loads and checks the files under the master's
' folder, shows them per bank in the selection dialog and returns the file names the user
' unchecked. StartProgrammazioneBanconote takes a list in that same form (names without folder) as
' its blacklist and shows this form modally. Load starts Timer1, and each tick refreshes the
' progress display and advances Automa: reload the files, read the current version, write one file
' per tick through the ARM1 or ARM2 writer, write the version, restore 9600 baud, then close. The
' loader, the writers and the tick share fileBanconote, numFileBanconote,
' numero_banconote_parziale and the per-bank masks, and the outcome goes back to the caller
' through risultato.
Imports System.IO

Public Class FormLettoreProgrBanconote

#Region "PER_PROGRAMMAZIONE"
    ''' <summary>
    ''' Outcome of the current programming run. StartProgrammazioneBanconote seeds it with ERRORE,
    ''' the end states of Automa overwrite it with OK, ERRORE or ABORT, and it is handed back
    ''' through result after ShowDialog returns.
    ''' </summary>
    Dim risultato As ModulePublic.CODICI_RESULT_COLLAUDO
    ''' <summary>
    ''' For each loaded file on ARM2/ARM3 boards, the slot it occupies inside its bank. It is filled
    ''' on the first ScriviDatiBanconote_ARM2 call and used both for the 3B/3C slot address and for
    ''' the bit set in maskPosAbilitate.
    ''' </summary>
    Dim qualePosizioneMemoriaFile() As Integer
    ''' <summary>
    ''' Master parameter set from the caller: folder of files, version string the files must match,
    ''' scaling and decimal places for the bill ids, pulse table and window settings.
    ''' </summary>
    Dim masterBanconote As tSetParametriBanconote
    ''' <summary>
    ''' Files accepted by LeggiFilesBanconote, in sorted path order. On success its length equals
    ''' numFileBanconote, and its index is the write order.
    ''' </summary>
    Dim fileBanconote() As cFileBanconoteBillyone
    ''' <summary>
    ''' Reader connection handed in by StartProgrammazioneBanconote; every baud, read and write
    ''' command of the state machine goes through it.
    ''' </summary>
    Dim objLettore As CLettoreBanconote
    ''' <summary>
    ''' Status LED added to the form at Load; Timer1_Tick spins it while flag_running is set and
    ''' turns it off otherwise.
    ''' </summary>
    Dim objSpione As UserControlLed = New UserControlLed
    ''' <summary>
    ''' File names, without folder, that the user disabled. They are passed to LeggiFilesBanconote
    ''' in PROGRAM_INIT, so those files are neither written nor counted.
    ''' </summary>
    Dim listaFileDaIgnorareUtente() As String
    ''' <summary>
    ''' Display text for each entry of fileBanconote, at the same index; it is set only for files
    ''' that pass every check.
    ''' </summary>
    Dim descrizione_banconota() As String
    ''' <summary>
    ''' Marker put into fake-channel descriptions; ChiediAbilitazioneBanconoteAUtente finds it with
    ''' Like to lock that row's checkbox, so any description containing this text is locked too.
    ''' </summary>
    Dim LABEL_DESCRIZIONE_FAKE As String = "FAKE"
    ''' <summary>
    ''' ban_id of the fake channel on ARM1 boards. ARM1 accepts ban_id up to this value, so channel
    ''' 8 is both the last allowed channel and the fake one there.
    ''' </summary>
    Const INDICE_CANALI_FALSI_ARM1 As Integer = 8
    ''' <summary>
    ''' ban_id of the fake channel on ARM2/ARM3 boards. It is accepted there besides channels up to
    ''' 8, and it is written with no channel record.
    ''' </summary>
    Const INDICE_CANALI_FALSI_ARM2 As Integer = 16

    ''' <summary>
    ''' Builds the row text: currency, value right-aligned in 6 characters, then a bracketed kind.
    ''' Fake files get "(FAKE)". Otherwise the file's user description wins, then for EU the AA/BB
    ''' series in Italian or English, and last the lower-cased first letter of typeAABBCC. Example:
    ''' EU, 20, BB in English gives "EU     20 (2nd series)"; EU, 50, CC gives "EU     50 (c)".
    ''' </summary>
    Function GetDescrizioneBanconota(ByVal banconota As cFileBanconoteBillyone, ByVal flag_it_is_banconota_falsa As Boolean) As String
        ' On Error Resume Next makes a failing statement be skipped rather than abort the
        ' description, so an empty typeAABBCC just leaves the bracket off instead of raising.
        On Error Resume Next

        Dim s As String = ""
        Dim s_tipo As String = ""

        'costruisco descr
        s = banconota.DatiFile.valuta & " " & banconota.DatiFile.valore.ToString.PadLeft(6, " ") & " "
        If flag_it_is_banconota_falsa Then
            s &= "(" & LABEL_DESCRIZIONE_FAKE & ")"
        Else
            s_tipo = ""
            ' A user description overrides the built-in series names for any currency.
            If Not IsEmpty(banconota.DatiFile.descrizione_per_utente) Then
                s_tipo = banconota.DatiFile.descrizione_per_utente
            Else
                ' ToUpper makes the currency test case-insensitive; only EU has built-in names,
                ' and there only for AA and BB.
                Select Case banconota.DatiFile.valuta.ToUpper
                    Case "EU"

                        If prmConfig.language = ModuleLanguage.LINGUE.ITA Then
                            Select Case banconota.DatiFile.typeAABBCC.ToUpper
                                Case "AA"
                                    s_tipo = "serie 1"
                                Case "BB"
                                    s_tipo = "serie 2"
                            End Select
                        Else
                            Select Case banconota.DatiFile.typeAABBCC.ToUpper
                                Case "AA"
                                    s_tipo = "1st series"
                                Case "BB"
                                    s_tipo = "2nd series"
                            End Select
                        End If
                    Case Else

                End Select
            End If
            ' Any other EU type, or another currency without a user description, falls back to the
            ' single-letter form.
            If Not IsEmpty(s_tipo) Then
                s &= "(" & s_tipo & ")"
            Else
                s &= "(" & banconota.DatiFile.typeAABBCC.Chars(0).ToString.ToLower & ")"
            End If

        End If

        Return s
    End Function

    ''' <summary>
    ''' Master settings shared by all files of one run. sVersione is a dotted string whose fields,
    ''' in CAMPI_VERSIONE order, are VALUTA, TIPO_ACQ, TIPO_SENSORI, NO_5_EURO_DX and PROGRESSIVO.
    ''' The functions below read those fields, and the same string is compared with each file's
    ''' version and written to the reader as six bytes.
    ''' </summary>
    Structure tSetParametriBanconote
        Dim sDescrizione As String
        Dim sPath As String
        Dim sVersione As String
        Dim sTabellinaPerEtichetta As String
        ''' <summary>
        ''' iScalingFactor and iDecimalPlaces turn a face value into the four-digit bill id and are
        ''' also written to the reader at 0x254. CostruisciStringaBillId7Char refuses a scaling
        ''' factor of 0 or less and negative decimal places.
        ''' </summary>
        Dim iScalingFactor As Long
        Dim iDecimalPlaces As Long
        ''' <summary>
        ''' Pulse table; when present it must be exactly 32 bytes, and all-zero contents are treated
        ''' like no table.
        ''' </summary>
        Dim bytTabelleImpulsi() As Byte
        ''' <summary>
        ''' Sent to the reader only when it is 50 or more.
        ''' </summary>
        Dim finestra_passo2_scoperto As Integer
        Dim iTestCountMinCanali() As Integer
        ''' <summary>
        ''' Index of each dotted field of sVersione, so the enum value doubles as the Split index.
        ''' </summary>
        Enum CAMPI_VERSIONE
            VALUTA
            TIPO_ACQ
            TIPO_SENSORI
            NO_5_EURO_DX
            PROGRESSIVO
        End Enum
        ''' <summary>
        ''' Packs sVersione into the six bytes written at 0x2A2. Both characters of field 0 go in as
        ''' ASCII codes and fields 1 to 3 are parsed as hex bytes. Field 4 is parsed as hex, or
        ''' stored as the ASCII code of its first character when it sorts at or above "G". Example:
        ''' "EU.1.2.0.A" gives 'E','U',1,2,0,0x0A. Fewer than five fields, a field 0 shorter than
        ''' two characters or a hex field above FF all return False with buffer unchanged.
        ''' </summary>
        Public Function EstraiArrayByteVersione(ByRef buffer() As Byte) As Boolean
            Try

                Dim s() As String
                s = Me.sVersione.Split(".")
                If UBound(s) < 4 Then
                    log.Err("EstraiArrayByteVersione: sVersione: numero campi non valido!")
                    Return False
                End If

                Dim dati_out(0 To 5) As Byte
                dati_out(0) = Asc(s(0).Substring(0, 1))
                dati_out(1) = Asc(s(0).Substring(1, 1))
                dati_out(2) = Convert.ToByte(s(1), 16)
                dati_out(3) = Convert.ToByte(s(2), 16)
                dati_out(4) = Convert.ToByte(s(3), 16)
                ' This is a string comparison, so digits and "A".."F" go through hex, while a
                ' letter such as "P" is stored as its character code.
                If s(4) >= "G" Then
                    dati_out(5) = Asc(s(4))
                Else
                    dati_out(5) = Convert.ToByte(s(4), 16)
                End If


                ' Assigned only after all six bytes are built, so a failure part way never hands
                ' back a partial buffer.
                buffer = dati_out

            Catch ex As Exception
                log.Ex("EstraiArrayByteVersione", ex)
                Return False
            End Try
            Return True
        End Function
        ''' <summary>
        ''' Returns field quale_campo of sVersione, or "" when the string has fewer fields. Callers
        ''' run the result through Val, so a missing field reads as 0.
        ''' </summary>
        Function EstraiCampoVersione(ByVal quale_campo As CAMPI_VERSIONE) As String
            On Error Resume Next
            Dim s() As String
            s = Me.sVersione.Split(".")
            If quale_campo > UBound(s) Then Return ""

            Return s(quale_campo)
        End Function
        ''' <summary>
        ''' Acquisition types coded in field TIPO_ACQ; NON_LO_SO marks any value outside 0..3.
        ''' </summary>
        Enum TIPO_ACQUISIZIONE
            LATERALE_DX 'uso impulsi laterale destro
            FILE_2014_PER_ARM1
            FILE_2017_PER_ARM2 'senza impulsi laterali
            FILE_2018_PER_ARM3
            NON_LO_SO = &HFF
        End Enum
        ''' <summary>
        ''' Maps Val of the TIPO_ACQ field onto the enum. Because Val of "" or of non-numeric text
        ''' is 0, a missing or unreadable field gives LATERALE_DX, not NON_LO_SO. For example, "3"
        ''' gives FILE_2018_PER_ARM3 and "7" gives NON_LO_SO.
        ''' </summary>
        Function TipoAcquisizione() As TIPO_ACQUISIZIONE
            On Error Resume Next
            Dim tipo_acq As Integer

            tipo_acq = Val(EstraiCampoVersione(CAMPI_VERSIONE.TIPO_ACQ))
            Select Case tipo_acq
                Case TIPO_ACQUISIZIONE.LATERALE_DX
                    Return TIPO_ACQUISIZIONE.LATERALE_DX
                Case TIPO_ACQUISIZIONE.FILE_2014_PER_ARM1
                    Return TIPO_ACQUISIZIONE.FILE_2014_PER_ARM1
                Case TIPO_ACQUISIZIONE.FILE_2017_PER_ARM2
                    Return TIPO_ACQUISIZIONE.FILE_2017_PER_ARM2
                Case TIPO_ACQUISIZIONE.FILE_2018_PER_ARM3
                    Return TIPO_ACQUISIZIONE.FILE_2018_PER_ARM3
                Case Else
                    Return TIPO_ACQUISIZIONE.NON_LO_SO
            End Select
        End Function
        ''' <summary>
        ''' True when field NO_5_EURO_DX is 0, missing or not numeric; any other number gives False.
        ''' </summary>
        Function Accetta5EuroADestra() As Boolean
            On Error Resume Next
            If Val(EstraiCampoVersione(CAMPI_VERSIONE.NO_5_EURO_DX)) = 0 Then
                Return True
            End If
            Return False
        End Function
        ''' <summary>
        ''' True when the pulse table is absent, empty or all zero bytes. ScriviDatiBanconote_ARM1
        ''' uses it to refuse a non-zero table when the acquisition type is LATERALE_DX.
        ''' </summary>
        Function TabellaImpulsiIsEmpty() As Boolean
            On Error Resume Next
            If Not IsEmpty(Me.bytTabelleImpulsi) Then
                Dim i As Integer
                For i = 0 To UBound(Me.bytTabelleImpulsi)
                    If Me.bytTabelleImpulsi(i) > 0 Then Return False
                Next
            End If

            Return True
        End Function
        Enum TIPO_SENSORI
            SOLO_OTTICI
            COM_MAGNETICO
            NON_LO_SO = &HFF
        End Enum
        ''' <summary>
        ''' Same mapping as TipoAcquisizione, applied to field TIPO_SENSORI, so a missing field
        ''' gives SOLO_OTTICI.
        ''' </summary>
        Function TipoSensori() As TIPO_SENSORI
            On Error Resume Next
            Dim valore_sensori As Integer
            valore_sensori = Val(EstraiCampoVersione(CAMPI_VERSIONE.TIPO_SENSORI))
            Select Case valore_sensori
                Case TIPO_SENSORI.SOLO_OTTICI
                    Return TIPO_SENSORI.SOLO_OTTICI
                Case TIPO_SENSORI.COM_MAGNETICO
                    Return TIPO_SENSORI.COM_MAGNETICO
                Case Else
                    Return TIPO_SENSORI.NON_LO_SO
            End Select
        End Function
    End Structure
    Public sMasterParamBanconotePerEtichetta As String


    ''' <summary>
    ''' Copied from flag_aggiorna_a_38400; when true, the first write of a run switches the reader
    ''' to 38400 instead of 9600.
    ''' </summary>
    Dim flag_cambia_baud_38400 As Boolean
    ''' <summary>
    ''' Board type of the current run. It picks the ban_id rules in LeggiFilesBanconote and the
    ''' writer in ScriviDatiBanconote, so it must be set before either of them runs.
    ''' </summary>
    Dim tipo_scheda As CLettoreBanconote.TIPI_DI_SCHEDE

    ''' <summary>
    ''' Loads and checks the files as LeggiFilesBanconote does with no blacklist, fills the
    ''' selection dialog's 29-row by 2-bank grid and shows it. It returns in
    ''' listaFileDisabilitatiByUser the names of the files the user unchecked, or Nothing if none
    ''' were. result ends as OK, as the dialog's own code when that is not OK, as PATA_NON_CONNESSO
    ''' for an unsupported board, as OPERAZIONE_FALLITA for bad files, or as ERRORE otherwise.
    ''' </summary>
    Public Function ChiediAbilitazioneBanconoteAUtente(ByRef result As Integer, ByVal master_da_programmare As tSetParametriBanconote, ByVal tipo_scheda_lettore As CLettoreBanconote.TIPI_DI_SCHEDE, ByRef listaFileDisabilitatiByUser() As String)
        Try
            result = ModulePublic.CODICI_RESULT_COLLAUDO.ERRORE
            ' masterBanconote and tipo_scheda must be stored before LeggiFilesBanconote, which
            ' reads the folder, the version and the board type from these fields.
            masterBanconote = master_da_programmare
            tipo_scheda = tipo_scheda_lettore
            Dim n_banconote_disabilitate As Integer = 0

            listaFileDisabilitatiByUser = Nothing

            ' Only the five listed board types pass; the empty Case branches just let them through
            ' to the file reading.
            Select Case tipo_scheda
                Case CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM2
                Case CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1_DX, _
                    CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1

                Case CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM3_PULSE, _
                CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM3_MDB

                Case Else
                    result = ModulePublic.CODICI_RESULT_COLLAUDO.PATA_NON_CONNESSO
                    log.Err("ChiediAbilitazioneBanconoteAUtente: tipo_scheda=" & tipo_scheda.ToString)
                    Return False
            End Select

            If LeggiFilesBanconote() = False Then
                result = ModulePublic.CODICI_RESULT_COLLAUDO.OPERAZIONE_FALLITA
                log.Err("ChiediAbilitazioneBanconoteAUtente: LeggiFilesBanconote=false")
                Return False
            End If

            ' Upper bounds 28 and 1 give 29 rows for each of banks 0 and 1. A 30th file in one
            ' bank goes out of range, and the outer Catch returns ERRORE.
            FormSelezionaBanconote.banconote = New FormSelezionaBanconote.tBanconote(28, 1) {}
            Dim riga_banconota_file() As Integer
            ' numFileBanconote equals the length of fileBanconote here, because
            ' LeggiFilesBanconote fails when any kept file is invalid.
            ReDim riga_banconota_file(0 To numFileBanconote - 1)


            ' Next free row per bank. riga_banconota_file keeps each file's row so the second pass
            ' reads back the same cell.
            Dim prossima_riga_banco(0 To 1) As Integer

            Dim banco As Integer 'banco
            ' Every row starts checked; fake rows, found by the FAKE label, also get a locked
            ' checkbox. Example: files in banks 0, 1, 0 land in rows 0 and 1 of bank 0 and row 0
            ' of bank 1.
            For i As Integer = 0 To numFileBanconote - 1
                banco = fileBanconote(i).DatiFile.quale_banco
                riga_banconota_file(i) = prossima_riga_banco(banco)

                With FormSelezionaBanconote.banconote(prossima_riga_banco(banco), banco)
                    .flagCheckedByUser = True
                    .sDescrizione = descrizione_banconota(i)
                    .flagEnableCheckBox = True
                    If .sDescrizione Like "*" & LABEL_DESCRIZIONE_FAKE & "*" Then .flagEnableCheckBox = False
                End With
                prossima_riga_banco(banco) += 1
            Next

            Try

                FormSelezionaBanconote.ShowDialog()
                If FormSelezionaBanconote.codice_ritorno = CODICI_RETURN_FORM_SELEZIONA_BANCONOTE.OK Then
                    For i As Integer = 0 To numFileBanconote - 1

                        banco = fileBanconote(i).DatiFile.quale_banco


                        With FormSelezionaBanconote.banconote(riga_banconota_file(i), banco)


                            ' Locked rows are forced back to checked, so a fake file can never end
                            ' up in the disabled list.
                            If Not .flagEnableCheckBox Then .flagCheckedByUser = True

                            If Not .flagCheckedByUser Then
                                ' The output grows by one entry per unchecked file. Only the file
                                ' name is kept, matching how LeggiFilesBanconote compares names.
                                ReDim Preserve listaFileDisabilitatiByUser(0 To n_banconote_disabilitate)
                                listaFileDisabilitatiByUser(n_banconote_disabilitate) = Path.GetFileName(fileBanconote(i).FileName)
                                n_banconote_disabilitate += 1
                            End If
                            ' One log line per file: bank, file name and final checked state.
                            log.Msg(banco & ";" & Path.GetFileName(fileBanconote(i).FileName) & ";" & .flagCheckedByUser, True)

                        End With
                    Next
                Else
                    ' Cancel or any other non-OK code is passed to the caller as the result
                    ' instead of ERRORE.
                    result = FormSelezionaBanconote.codice_ritorno
                    Return False
                End If

            Catch ex As Exception
                result = ModulePublic.CODICI_RESULT_COLLAUDO.ERRORE
                Return False
            End Try

            log.Msg("ChiediAbilitazioneBanconoteAUtente: ok", True)
            result = ModulePublic.CODICI_RESULT_COLLAUDO.OK
            Return True

        Catch ex As Exception
            log.Ex("ChiediAbilitazioneBanconoteAUtente", ex)
        End Try
        result = ModulePublic.CODICI_RESULT_COLLAUDO.ERRORE
        Return False
    End Function
    ''' <summary>
    ''' Stores the run's inputs in the form's fields, shows the form modally and, once the state
    ''' machine closes it, returns True only if risultato is OK. result carries risultato either
    ''' way, or stays ERRORE when the board type is refused before the form opens.
    ''' </summary>
    Public Function StartProgrammazioneBanconote(ByRef objMyLettore As CLettoreBanconote, _
                                                 ByRef result As Integer, _
                                                 ByVal master_da_programmare As tSetParametriBanconote, _
                                                 ByVal tipo_scheda_lettore As CLettoreBanconote.TIPI_DI_SCHEDE, _
                                                 ByVal flag_aggiorna_a_38400 As Boolean, _
                                                 ByVal sSoftwareRevision As String, _
                                                 ByVal blackListFileByUser() As String) _
                                                 As Boolean
        Try

            result = ModulePublic.CODICI_RESULT_COLLAUDO.ERRORE

            ' flag_req_start makes the first Automa tick jump to START, whatever state a previous
            ' run left behind.
            flag_req_start = True
            flag_req_stop = False
            ' risultato starts as ERRORE, so a form closed without reaching FINE_OK reports an
            ' error.
            risultato = result
            objLettore = objMyLettore
            ' The list returned by ChiediAbilitazioneBanconoteAUtente fits here; Nothing means
            ' every valid file is written.
            listaFileDaIgnorareUtente = blackListFileByUser
            masterBanconote = master_da_programmare
            flag_cambia_baud_38400 = flag_aggiorna_a_38400

            tipo_scheda = tipo_scheda_lettore

            Select Case tipo_scheda
                Case CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM2
                Case CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1_DX, _
                    CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1

                Case CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM3_PULSE, _
                CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM3_MDB

                Case Else
                    log.Err("StartProgrammazioneBanconote: tipo_scheda=" & tipo_scheda.ToString)
                    Return False
            End Select
            ' Firmware revision text; ScriviDatiBanconote_ARM2 checks it for A3.0.1 to A3.0.3 to
            ' keep five bytes at 0x02CA across the default restore.
            sFW = sSoftwareRevision


            ' Blocks until CHIUDI_FORM closes the form; all programming happens in Timer1_Tick
            ' during this call.
            Me.ShowDialog()
            result = risultato

            If result = ModulePublic.CODICI_RESULT_COLLAUDO.OK Then
                Return True
            End If
        Catch ex As Exception
            log.Ex("StartProgrammazioneBanconote", ex)
        End Try
        Return False
    End Function

    '---------------------------
    'macchina a stati temporizzata
    '---------------------------
    Dim stato_automa As STATI_AUTOMA
    ''' <summary>
    ''' Last state logged; each state is logged once, when it first differs from this value.
    ''' </summary>
    Dim prec_stato_automa As STATI_AUTOMA
    ''' <summary>
    ''' True from START until an end state; Timer1_Tick shows the abort button and spins the LED
    ''' only while it is set.
    ''' </summary>
    Dim flag_running As Boolean
    ''' <summary>
    ''' States of the programming sequence, advanced one step per Timer1 tick. The normal path runs
    ''' START, PROGRAM_INIT, PROGRAM_LEGGI_VERSIONE, PROGRAM_WRITE (repeated once per file),
    ''' PROGRAM_SCRIVI_VERSIONE, RIPRISTINA_BAUD_9600, FINE_OK and CHIUDI_FORM. Failures go to
    ''' FINE_ERROR and an abort request goes to FINE_ABORT, both ending in CHIUDI_FORM.
    ''' </summary>
    Private Enum STATI_AUTOMA
        START

        PROGRAM_INIT
        PROGRAM_LEGGI_VERSIONE
        PROGRAM_WRITE
        PROGRAM_SCRIVI_VERSIONE
        RIPRISTINA_BAUD_9600
        FINE_OK
        FINE_ERROR
        FINE_ABORT
        CHIUDI_FORM
    End Enum
    ''' <summary>
    ''' Requests read at the top of Automa: start takes priority over stop, and START clears both.
    ''' </summary>
    Dim flag_req_start As Boolean
    Dim flag_req_stop As Boolean
    ''' <summary>
    ''' Number of files to write. It is a Byte, so a load of more than 255 files overflows and
    ''' LeggiFilesBanconote returns False.
    ''' </summary>
    Dim numFileBanconote As Byte
    ''' <summary>
    ''' Index of the next file to write. Each successful writer call advances it, and PROGRAM_WRITE
    ''' leaves when it reaches numFileBanconote; it also drives the progress bar.
    ''' </summary>
    Dim numero_banconote_parziale As Byte
    ''' <summary>
    ''' ARM1 only: for each channel (index ban_id-1), one bit per type AA..HH written so far. After
    ''' the last file these eight bytes are sent to 0x0258.
    ''' </summary>
    Dim tipi_abilitati(0 To 7) As Byte
    ''' <summary>
    ''' Runs one step of the state machine per call. A start request always resets to START, and a
    ''' stop request forces FINE_ABORT. Any exception moves to FINE_ERROR with risultato ERRORE, so
    ''' the next tick still ends the run and closes the form.
    ''' </summary>
    Private Sub Automa()
        Try


            ' Checked before the Select, so an abort clicked during a file write takes effect on
            ' the following tick, between files.
            If flag_req_start Then
                stato_automa = STATI_AUTOMA.START
            ElseIf flag_req_stop Then
                log.Msg("ATTENZIONE! flag_req_stop=true", True)
                flag_req_stop = False
                stato_automa = STATI_AUTOMA.FINE_ABORT
            End If
            Dim flag_nuovo_stato As Boolean = False
            If prec_stato_automa <> stato_automa Then
                log.Msg("Automa Programmazione Banconote: stato=" & stato_automa.ToString, True)
                flag_nuovo_stato = True
                prec_stato_automa = stato_automa
            End If

            Select Case stato_automa

                Case STATI_AUTOMA.START
                    log.Msg("--> Start Programmazione Banconote", True)
                    ' Counters are reset here, so the progress display shows nothing until
                    ' PROGRAM_INIT has reloaded the files.
                    numero_banconote_parziale = 0
                    numFileBanconote = 0
                    flag_req_start = False
                    flag_req_stop = False
                    flag_running = True
                    stato_automa = STATI_AUTOMA.PROGRAM_INIT

                Case STATI_AUTOMA.PROGRAM_INIT
                    ScriviNuovoMessaggioStatusBar(Color.Black, Traduci(FRASI.ATTENDERE_PREGO, OPZIONI_TRADUCI_FRASE.AS_IT_IS))
                    ' Files are reloaded with the user's blacklist, replacing the list
                    ' ChiediAbilitazioneBanconoteAUtente built; numFileBanconote now counts only
                    ' the files to write.
                    If LeggiFilesBanconote(listaFileDaIgnorareUtente) Then
                        stato_automa = STATI_AUTOMA.PROGRAM_LEGGI_VERSIONE
                    Else
                        stato_automa = STATI_AUTOMA.FINE_ERROR
                    End If
                Case STATI_AUTOMA.PROGRAM_LEGGI_VERSIONE
                    ' The link is set to 9600 before the version read; a False from this command
                    ' ends the run with an error.
                    If objLettore.Tx_SettaChksumBaudRate(9600, 100) = False Then
                        stato_automa = STATI_AUTOMA.FINE_ERROR
                        Exit Select
                    End If

                    Dim versione_attuale As String = ""
                    ' The version read here is only logged; nothing compares it with the master
                    ' version.
                    If objLettore.Tx_CCTalk_Leggi_Versione_Parametri_Banconote(versione_attuale, 0) Then
                        log.Msg("Versione attuale tabelle parametri banconote: " & versione_attuale, True)
                        stato_automa = STATI_AUTOMA.PROGRAM_WRITE
                    Else
                        stato_automa = STATI_AUTOMA.FINE_ERROR
                    End If

                Case STATI_AUTOMA.PROGRAM_WRITE
                    ' Writing one file per tick keeps the form responsive and lets an abort land
                    ' between files. The state stays here until the counter reaches
                    ' numFileBanconote.
                    If ScriviDatiBanconote() Then
                        If numero_banconote_parziale >= numFileBanconote Then
                            stato_automa = STATI_AUTOMA.PROGRAM_SCRIVI_VERSIONE
                        End If
                    Else
                        stato_automa = STATI_AUTOMA.FINE_ERROR
                    End If

                Case STATI_AUTOMA.PROGRAM_SCRIVI_VERSIONE
                    ' The version bytes and the flash confirm are written only after every file
                    ' has succeeded.
                    If Scrivi_Versione_Parametri_Banconote() Then
                        stato_automa = STATI_AUTOMA.RIPRISTINA_BAUD_9600
                    Else
                        stato_automa = STATI_AUTOMA.FINE_ERROR
                    End If
                Case STATI_AUTOMA.RIPRISTINA_BAUD_9600
                    ' FINE_OK is set first and is replaced by FINE_ERROR if the baud command
                    ' fails.
                    stato_automa = STATI_AUTOMA.FINE_OK
                    If objLettore.Tx_SettaChksumBaudRate(9600, 100) = False Then
                        stato_automa = STATI_AUTOMA.FINE_ERROR
                    End If
                Case STATI_AUTOMA.FINE_OK
                    Dim txt As String = Traduci(FRASI.OK, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)
                    ScriviNuovoMessaggioStatusBar(Color.Green, txt)
                    log.Msg("Fine Programmazione Banconote", True)
                    risultato = ModulePublic.CODICI_RESULT_COLLAUDO.OK
                    flag_running = False
                    stato_automa = STATI_AUTOMA.CHIUDI_FORM


                Case STATI_AUTOMA.FINE_ERROR
                    ' Both failure exits set the serial link back to 9600, since the writes may
                    ' have been running at 38400.
                    objLettore.SettaBaudSeriale(9600)
                    Dim txt As String = Traduci(FRASI.ERRORE, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)
                    ScriviNuovoMessaggioStatusBar(Color.Red, txt)
                    log.Err("Fine Programmazione Banconote")
                    risultato = ModulePublic.CODICI_RESULT_COLLAUDO.ERRORE
                    flag_running = False
                    stato_automa = STATI_AUTOMA.CHIUDI_FORM

                Case STATI_AUTOMA.FINE_ABORT
                    objLettore.SettaBaudSeriale(9600)
                    Dim txt As String = Traduci(FRASI.ERRORE, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)
                    ScriviNuovoMessaggioStatusBar(Color.Red, txt)
                    log.Err("Abort Programmazione Banconote")
                    ' An abort reports ABORT, distinct from ERRORE, to the caller of
                    ' StartProgrammazioneBanconote.
                    risultato = ModulePublic.CODICI_RESULT_COLLAUDO.ABORT
                    flag_running = False
                    stato_automa = STATI_AUTOMA.CHIUDI_FORM

                Case STATI_AUTOMA.CHIUDI_FORM
                    ' The one-second wait leaves the final status text on screen before the form
                    ' closes.
                    Aspetta(1000)
                    log.Msg("Chiudo il form!", True)
                    Me.Close()
                Case Else
                    log.Err("stato_automa=" & stato_automa)
                    risultato = ModulePublic.CODICI_RESULT_COLLAUDO.ERRORE
                    stato_automa = STATI_AUTOMA.CHIUDI_FORM
            End Select
        Catch ex As Exception
            log.Err(ex.ToString)
            ' An exception in any state leads to the error exit on the next tick, instead of
            ' repeating the same state.
            stato_automa = STATI_AUTOMA.FINE_ERROR
            risultato = ModulePublic.CODICI_RESULT_COLLAUDO.ERRORE
        End Try

    End Sub


    ''' <summary>
    ''' Writes the master version's six bytes into each bank that received files: at 0x2A2 for bank
    ''' 0 and at 0x2A2 + OFFSET_PARAM_BANCO_1 for bank 1. It then sends one flash confirm for
    ''' everything written in the run. Any failed step returns False before the confirm.
    ''' </summary>
    Private Function Scrivi_Versione_Parametri_Banconote() As Boolean

        Try

            ' The ARM1 writer never sets maskPosAbilitate, so for those boards bank 0 alone is
            ' marked to receive the version.
            If (Me.tipo_scheda = CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1) Or _
                (Me.tipo_scheda = CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1_DX) Then
                Me.maskPosAbilitate(0) = 1
                Me.maskPosAbilitate(1) = 0
            End If


            For i_banco As Integer = 0 To 1
                ' On ARM2/ARM3 a bank with no written position is skipped; a run with files only
                ' in bank 0 leaves bank 1 without a version.
                If Me.maskPosAbilitate(i_banco) <> 0 Then
                    Dim versione As String = Me.masterBanconote.sVersione

                    log.Msg("Banco=" & i_banco & ": Versione tabelle parametri banconote=" & versione, True)
                    Dim data() As Byte = Nothing

                    If Me.masterBanconote.EstraiArrayByteVersione(data) = False Then
                        log.Err("Scrivi_Versione_Parametri_Banconote: parametri.EstraiArrayByteVersione(dati)=false")
                        Return False
                    End If

                    Dim offset_start As Long = &H2A2

                    If i_banco = 1 Then
                        offset_start += CLettoreBanconote.OFFSET_PARAM_BANCO_1
                    End If


                    Dim sHex As String = HexConv(offset_start, 4, False)

                    'scrivo versioni parametri banconote del sottosistema
                    If objLettore.Tx_CCTalk_Scrivi_Parametri(sHex, data.Length, data, False) = False Then
                        log.Err("Scrivi_Versione_Parametri_Banconote: Tx_CCTalk_Scrivi_Parametri=false")
                        Return False
                    End If


                Else
                    log.Msg("Banco=" & i_banco & ": non programmato!", True)

                End If
            Next

            ' A single confirm covers both banks. The file writers are never called with
            ' flag_conferma_flash, so this is the only flash confirm of a normal run.
            If objLettore.Tx_CCTalk_Conferma_In_Flash() = False Then
                log.Err("Scrivi_Versione_Parametri_Banconote: Tx_CCTalk_Conferma_In_Flash=false")
                Return False
            End If

            Return True

        Catch ex As Exception
            log.Err("Scrivi_Versione_Parametri_Banconote: " & ex.ToString)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Riempo pacchetto da inviare (header + data) => tx_data (array)
    ''' invio tx_data => attendo risposta => mY_rx_data (array)
    ''' </summary>
    ''' <param name="header"></param>
    ''' <param name="TxData">Dati in stringa (HEX)</param>
    ''' <param name="MyRxTimeOut">TimeOut in msec</param>
    ''' <param name="Broadcast">indirizzo broadcast</param>
    ''' <param name="RxData">eventuali dati ricevuti</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function InviaComandoFactory(ByVal header As String, Optional ByVal TxData As String = "", Optional ByVal MyRxTimeOut As Int16 = 500, Optional ByVal Broadcast As Boolean = False, Optional ByVal Tentmax As Byte = 5, Optional ByRef RxData As String = "") As Boolean

        ' Thin wrapper over SendComandoFactory that passes every argument through, RxData included
        ' by reference, then waits 30 ms after each command; this pause paces the 64 chunk writes
        ' of each file.
        Dim ret As Boolean
        ret = objLettore.objCCTalk.SendComandoFactory(header, TxData, RxData, MyRxTimeOut, Broadcast, Tentmax)
        Aspetta(30)

        Return ret
    End Function


    ''' <summary>
    ''' ARM2/ARM3: per bank, one bit for each memory position written, bit n for position n;
    ''' positions 0 and 2, for example, give 5. Sent to 0x0258 after the last file and used by
    ''' Scrivi_Versione_Parametri_Banconote to pick banks.
    ''' </summary>
    Private maskPosAbilitate(0 To 1) As Long
    ''' <summary>
    ''' Per bank, bit ban_id-1 is set for each real channel written; channels 1 and 3, for example,
    ''' give 5. ARM1 uses bank 0 only.
    ''' </summary>
    Private maskBillIdAbilitati(0 To 1) As Byte
    Private sFW As String
    ''' <summary>
    ''' Largest window value among the files, kept only for values 1..255 and written to
    ''' IND_FINESTRA after the last file.
    ''' </summary>
    Private finestra_max As Byte
    ''' <summary>
    ''' Writes the file at numero_banconote_parziale with the routine for the board type; ARM3
    ''' boards use the ARM2 routine and layout.
    ''' </summary>
    Private Function ScriviDatiBanconote() As Boolean


        Try
            Select Case tipo_scheda

                Case CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM2
                    Return ScriviDatiBanconote_ARM2()
                Case CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM3_PULSE, _
           CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM3_MDB
                    Return ScriviDatiBanconote_ARM2()
                Case CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1_DX, _
                    CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1
                    Return ScriviDatiBanconote_ARM1()

                Case Else
                    log.Err("ScriviDatiBanconote: tipo_scheda=" & tipo_scheda)
                    Return False
            End Select

        Catch ex As Exception
            log.Ex("ScriviDatiBanconote", ex)
        End Try
        Return False

    End Function
    Sub ResetStatus_Bar()
        LabelMsg.Text = ""
    End Sub
    ''' <summary>
    ''' Replaces the status text: clears the label, then writes through Status_Bar, so the new
    ''' colour belongs to this message alone.
    ''' </summary>
    Sub ScriviNuovoMessaggioStatusBar(ByVal color As Color, ByVal testo As String)
        ResetStatus_Bar()
        Status_Bar(color, testo)
    End Sub

    ''' <summary>
    ''' Appends a line to the status label and keeps only the first 1000 characters, so once the
    ''' label is full the newest text is what gets cut. The colour applies to the whole label, older
    ''' lines included.
    ''' </summary>
    Sub Status_Bar(ByRef NewColor As Color, ByRef Testo As String)

        Select Case LabelMsg.Text
            Case ""
                LabelMsg.Text = Testo
            Case Else
                LabelMsg.Text &= vbCrLf & Testo
        End Select

        If Len(LabelMsg.Text) > 1000 Then
            LabelMsg.Text = Mid(LabelMsg.Text, 1, 1000)
        End If

        LabelMsg.ForeColor = NewColor

    End Sub

    ''' <summary>
    ''' Compares two dotted versions after normalising every field except the first: each is trimmed
    ''' and padded to at least two characters with leading zeros. Example: "EU.1.0.0.A" and
    ''' "EU.01.00.00.0A" are equal, while "EU.1" and "EU.001" are not, since padding never shortens
    ''' a field. Empty input or an exception gives False.
    ''' </summary>
    Public Function Versioni_Param_Banconote_Uguali(ByVal sVers1 As String, ByVal sVers2 As String) As Boolean
        Try

            If IsEmpty(sVers1) Or IsEmpty(sVers2) Then Return False
            Dim s_out = ""
            Dim campi() As String
            campi = sVers1.Split(".")
            s_out = campi(0)
            For i As Integer = 1 To UBound(campi)
                s_out &= "." & campi(i).Trim.PadLeft(2, "0")
            Next
            sVers1 = s_out


            campi = sVers2.Split(".")
            s_out = campi(0)
            For i As Integer = 1 To UBound(campi)
                s_out &= "." & campi(i).Trim.PadLeft(2, "0")
            Next
            sVers2 = s_out

            If sVers2 = sVers1 Then
                Return True
            End If

        Catch ex As Exception
            log.Err(ex.ToString)
        End Try

        Return False


    End Function

    ''' <summary>
    ''' Rebuilds fileBanconote, descrizione_banconota and numFileBanconote from the master folder.
    ''' Files whose name contains "par" are searched in all subfolders and sorted by full path. Only
    ''' the two banknote extensions and .txt are kept, minus names in listaFileDaIgnorare. It
    ''' returns True only if no kept file failed, at least one is valid, bank 0 has a file, and no
    ''' two files share channel, type and bank.
    ''' </summary>
    Private Function LeggiFilesBanconote(Optional ByVal listaFileDaIgnorare() As String = Nothing) As Boolean
        Try

            Dim sVersione_letta As String
            Dim num_files_ok_ As Int32 = 0

            ' Files per bank, counted before the ban_id and version checks; a bank number other
            ' than 0 or 1 raises here, and the Catch returns False.
            Dim numero_banconote_per_banco(0 To 1) As Integer
            Dim num_files_errore As Int32 = 0
            Dim num_files_ok As Int32 = 0

            ' Cleared first, so a failed read never leaves the previous run's list in place.
            numFileBanconote = 0
            fileBanconote = Nothing
            descrizione_banconota = Nothing


            sVersione_letta = masterBanconote.sVersione


            'cerco files su PC
            If Directory.Exists(masterBanconote.sPath) = False Then
                log.Err("LeggiFilesBanconote: non esiste cartella " & masterBanconote.sPath)
                Return False
            End If

            Dim array_fname() As String
            Dim fname As String
            Dim estensione As String

            ' The pattern "*par*" matches anywhere in the name; the extension filter below narrows
            ' the result.
            array_fname = Directory.GetFiles(masterBanconote.sPath, "*par*", SearchOption.AllDirectories)
            If IsEmpty(array_fname) Then
                log.Err("LeggiFilesBanconote: cartella vuota! " & masterBanconote.sPath)
                Return False
            End If

            ' Sorting fixes the write order, and so the bank positions, from run to run for the
            ' same folder.
            Array.Sort(array_fname)

            ' Byte index: a 256th kept file overflows it, and the Catch returns False.
            Dim i_file_banconote As Byte = 0

            For Each fname In array_fname
                'scarto files che non sono di tipo "DAT1", "DAT" o txt

                Dim skipThisFile As Boolean
                estensione = Path.GetExtension(fname).ToLower
                If estensione = "." & ESTENSIONE_FILE_BANCONOTE_CRIPTATE_NEW.ToLower Or _
                    estensione = "." & ESTENSIONE_FILE_BANCONOTE_CRIPTATE_OLD.ToLower Or _
                    estensione.ToLower = ".txt" Then
                    Dim trovato As Boolean = False


                    ' The match is on file name only, so a blacklisted name is skipped in every
                    ' subfolder.
                    If (IsEmpty(listaFileDaIgnorare) = False) Then
                        Dim i As Integer
                        For i = 0 To UBound(listaFileDaIgnorare)
                            If listaFileDaIgnorare(i) = Path.GetFileName(fname) Then
                                trovato = True
                                Exit For
                            End If
                        Next
                    End If

                    skipThisFile = trovato
                Else
                    skipThisFile = True
                    log.Msg("Attenzione: file non riconosciuto! fname=" & fname, True)
                End If


                ' A kept file is appended before any check, so even a failing file takes an index
                ' and is counted as an error.
                If skipThisFile = False Then
                    Dim s_descr As String = ""
                    Dim flag_banconota_fake As Boolean = False
                    Dim flag_file_archivo_ok As Boolean = True

                    ReDim Preserve fileBanconote(0 To i_file_banconote)
                    ReDim Preserve descrizione_banconota(0 To i_file_banconote)
                    fileBanconote(i_file_banconote) = New cFileBanconoteBillyone(fname)

                    ' Refresh loads the file's data; a failure marks the file bad, but processing
                    ' continues so that it is logged.
                    If fileBanconote(i_file_banconote).Refresh = False Then
                        log.Err("RicostruisciDatiDaFile: Refresh=false")
                        flag_file_archivo_ok = False
                    End If


                    If flag_file_archivo_ok Then
                        'riempio array
                        If fileBanconote(i_file_banconote).DatiFile.quale_banco < 0 Then
                            fileBanconote(i_file_banconote).DatiFile.quale_banco = 0
                        Else
                            num_files_ok_ += 1
                        End If
                        numero_banconote_per_banco(fileBanconote(i_file_banconote).DatiFile.quale_banco) += 1 'count num banconote
                    End If

                    'verifiche parametri salvati nel file
                    If flag_file_archivo_ok Then

                        ' ARM2/ARM3 accept channels up to 8 or exactly 16, with 16 marking the
                        ' fake file. ARM1 accepts channels up to 8, with 8 marking the fake one,
                        ' so channel 8 is real on ARM2/ARM3 but fake on ARM1.
                        If (tipo_scheda = CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM2) Or _
                        (tipo_scheda = CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM3_MDB) Or _
                        (tipo_scheda = CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM3_PULSE) Then
                            If (fileBanconote(i_file_banconote).DatiFile.ban_id <= INDICE_CANALI_FALSI_ARM1) Or _
                            (fileBanconote(i_file_banconote).DatiFile.ban_id = INDICE_CANALI_FALSI_ARM2) Then

                            Else
                                flag_file_archivo_ok = False
                            End If
                            If fileBanconote(i_file_banconote).DatiFile.ban_id = INDICE_CANALI_FALSI_ARM2 Then
                                flag_banconota_fake = True
                            End If
                        Else
                            If fileBanconote(i_file_banconote).DatiFile.ban_id <= INDICE_CANALI_FALSI_ARM1 Then

                            Else
                                flag_file_archivo_ok = False
                            End If
                            If fileBanconote(i_file_banconote).DatiFile.ban_id = INDICE_CANALI_FALSI_ARM1 Then
                                flag_banconota_fake = True
                            End If
                        End If

                        If flag_file_archivo_ok = False Then
                            log.Err("ban_id=" & fileBanconote(i_file_banconote).DatiFile.ban_id)
                        End If
                    End If

                    If flag_file_archivo_ok Then
                        ' The file's version must equal the master version after normalisation.
                        If Versioni_Param_Banconote_Uguali(fileBanconote(i_file_banconote).DatiFile.versione_file, sVersione_letta) = False Then
                            flag_file_archivo_ok = False
                            log.Err("versione_files=" & sVersione_letta)
                        End If
                    End If


                    If flag_file_archivo_ok Then
                        ' ARM1 boards accept only PARAM_W_HISTO, the only layout
                        ' ScriviDatiBanconote_ARM1 builds; for other boards the parameter type is
                        ' checked only when writing.
                        If tipo_scheda = CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1 Or _
                            tipo_scheda = CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1_DX Then
                            If fileBanconote(i_file_banconote).DatiFile.tipo_param <> cFileBanconoteBillyone.TIPI_ALGORITMO_PARAMETRI.PARAM_W_HISTO Then
                                flag_file_archivo_ok = False
                                log.Err("tipo_param=" & fileBanconote(i_file_banconote).DatiFile.tipo_param)
                            End If
                        End If
                    End If

                    If flag_file_archivo_ok Then
                        descrizione_banconota(i_file_banconote) = GetDescrizioneBanconota(fileBanconote(i_file_banconote), flag_banconota_fake)
                    End If

                    If flag_file_archivo_ok Then

                        log.Msg(String.Format("{0}: fname={1}", i_file_banconote, fname), True)
                        num_files_ok += 1
                    Else
                        log.Err(String.Format("{0}: fname={1}", i_file_banconote, fname))
                        num_files_errore += 1
                    End If
                    i_file_banconote += 1
                End If


            Next

            log.Msg(String.Format("Debug: numFileBanconoteOK={0}; numFileBanconoteErrore={1}; countFileBanco(0)=", num_files_ok, num_files_errore) & numero_banconote_per_banco(0) & "; countFileBanco(1)=" & numero_banconote_per_banco(1), True)

            ' All files are checked and logged before the load fails, so one run lists every bad
            ' file.
            If num_files_errore > 0 Then
                log.Err(String.Format("LeggiFilesBanconote: numFileBanconoteErrore={0}", num_files_errore))
                Return False
            End If

            If num_files_ok <= 0 Then
                log.Err("LeggiFilesBanconote: numero_banconote=0!")
                Return False
            End If

            ' Bank 0 must hold at least one file, even when bank 1 has some.
            If numero_banconote_per_banco(0) <= 0 Then
                log.Err("LeggiFilesBanconote: countFileBanco(0)=" & numero_banconote_per_banco(0))
                Return False
            End If

            'controllo se presenti piu files con identica valuta e stesso canale
            If num_files_ok > 1 Then
                Dim j As Integer
                For i_file_banconote = 0 To UBound(fileBanconote) - 1
                    For j = i_file_banconote + 1 To UBound(fileBanconote)
                        If fileBanconote(j).DatiFile.ban_id = fileBanconote(i_file_banconote).DatiFile.ban_id Then
                            If fileBanconote(j).DatiFile.typeAABBCC = fileBanconote(i_file_banconote).DatiFile.typeAABBCC Then
                                If fileBanconote(j).DatiFile.quale_banco = fileBanconote(i_file_banconote).DatiFile.quale_banco Then
                                    log.Err(String.Format("LeggiFilesBanconote: presenza files con stesso canale e stesso tipo! ban_id={0};typeAABBCC={1};banco={2}", _
                                                          fileBanconote(i_file_banconote).DatiFile.ban_id, _
                                                          fileBanconote(i_file_banconote).DatiFile.typeAABBCC, _
                                                          fileBanconote(i_file_banconote).DatiFile.quale_banco))
                                    Return False
                                End If
                            End If
                        End If
                    Next
                Next
            End If

            ' Equals the length of fileBanconote at this point, because any error has already
            ' returned False.
            numFileBanconote = num_files_ok
            Return True
        Catch ex As Exception
            log.Err("LeggiFilesBanconote: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Builds the 7-character bill id: the currency text, then the face value scaled as valore *
    ''' 10^iDecimalPlaces / iScalingFactor in four digits, then "A". Example: EU, 20, 2 decimals and
    ''' scaling 100 give 2000/100 = 20, so "EU0020A". It returns "" for bad settings, a scaled value
    ''' outside 1..9999, or a currency that is not two characters. After an exception it returns its
    ''' own name, which callers reject by length.
    ''' </summary>
    Private Function CostruisciStringaBillId7Char(ByVal valuta As String, ByVal valore As Integer) As String
        Try


            Dim sIdBill7char As String = ""
            Dim valore64 As Int64 = valore
            Dim valorescalato As Int64 = 0
            If (masterBanconote.iDecimalPlaces < 0 Or masterBanconote.iScalingFactor <= 0) Then
                log.Err("iDecimalPlaces=" & masterBanconote.iDecimalPlaces & _
                        "; iScalingFactor=" & masterBanconote.iScalingFactor)
                Return ""
            End If

            sIdBill7char = valuta

            ' The power and the division produce Double, so the result is rounded to a whole
            ' number when stored back into the Int64.
            valorescalato = valore64 * 10 ^ masterBanconote.iDecimalPlaces
            valorescalato /= masterBanconote.iScalingFactor

            'devono comparire max 4 cifre
            If valorescalato >= 10000 Or valorescalato <= 0 Then
                log.Err("valorescalato=" & valorescalato)
                Return ""
            End If

            Dim nZeri As Int64 = 1000
            Dim cifra As Int64
            Dim i As Int32
            ' Splits the value into thousands, hundreds, tens and units; 150, for example, gives
            ' digits 0, 1, 5, 0 appended as "0150".
            For i = 0 To 3
                cifra = valorescalato \ nZeri
                sIdBill7char &= CByte(cifra)
                valorescalato = valorescalato Mod nZeri
                nZeri \= 10
            Next
            sIdBill7char &= "A"
            ' Rejects a currency longer or shorter than two characters.
            If sIdBill7char.Length <> 7 Then Return ""

            Return sIdBill7char
        Catch ex As Exception
            log.Ex("CostruisciStringaBillId7Char", ex)

        End Try
        Return "CostruisciStringaBillId7Char"
    End Function
    ''' <summary>
    ''' Writes one file, the one at numero_banconote_parziale, into its bank position on an
    ''' ARM2/ARM3 board, and after the last file writes the per-bank settings and masks. The first
    ''' call also switches baud, restores defaults, resets both banks and assigns positions. Each
    ''' call builds a 2048-byte image, erases the slot with 3B, sends 64 chunks of 32 bytes, checks
    ''' the CRC read back with 3C, and writes the channel record for real channels.
    ''' </summary>
    Private Function ScriviDatiBanconote_ARM2(Optional ByVal flag_conferma_flash As Boolean = False) As Boolean
        Try
            Dim rx_data_str As String
            Dim crc_calcolato As UInt16 = 0
            Dim data_str = ""
            Dim c0 As Integer
            Dim offset() As Long = {0, CLettoreBanconote.OFFSET_PARAM_BANCO_1}
            Dim sIdBill7char As String = ""
            Dim sPosBanco As String
            Dim dati_finestra() As Byte
            Dim q_banco_scrittura As Integer
            Dim i_banco As Integer
            Dim result_messaggio_cctalk As CMyCCTalk.RISULTATO_COMUNICAZIONE
            Dim data_file(0 To 2047) As Byte

            ' fd is picked from the shared list by the counter, so calls must come in order, one
            ' per file.
            Dim fd As cFileBanconoteBillyone.tDatiFile = Me.fileBanconote(Me.numero_banconote_parziale).DatiFile

            Dim posizione_libera_banco() As Integer

            Dim i_control_byte As Integer

            Dim baud As Integer

            ' Setup done once per run, on the first file.
            If Me.numero_banconote_parziale = 0 Then

                Aspetta(50)
                baud = 9600
                If flag_cambia_baud_38400 Then
                    baud = 38400
                End If

                If objLettore.Tx_SettaChksumBaudRate(baud, 200) = False Then
                    log.Err("ScriviDatiBanconote: Tx_SettaChksumBaudRate(" & baud & ")=false")
                    Return False
                End If
                log.Msg("Ok, proseguo con baud=" & baud, True)

                Dim flag_calib_speciale As Boolean = False
                ' For firmware A3.0.1 to A3.0.3, five bytes at 0x02CA are read before the default
                ' restore and written back after it, so the restore does not lose them. With other
                ' firmware the restore decides those bytes.
                If sFW Like "*A3.0.1*" Or sFW Like "*A3.0.2*" Or sFW Like "*A3.0.3*" Then
                    flag_calib_speciale = True
                End If

                Dim dati_eeprom_app() As Byte = Nothing
                If flag_calib_speciale Then
                    If objLettore.Tx_CCTalk_Leggi_Parametri("02CA", 5, dati_eeprom_app) = False Then
                        log.Err("ScriviDatiBanconote: Tx_CCTalk_Leggi_Parametri=false")
                        Return False
                    End If
                End If

                If objLettore.Tx_CCTalk_Ripristina_Parametri_Flash_Default_SW() = False Then
                    log.Err("ScriviDatiBanconote: Tx_CCTalk_Ripristina_Parametri_Flash_Default_SW")
                    Return False
                End If


                If flag_calib_speciale Then
                    If objLettore.Tx_CCTalk_Scrivi_Parametri("02CA", 5, dati_eeprom_app, False) = False Then
                        log.Err("ScriviDatiBanconote: Tx_CCTalk_Leggi_Parametri=false")
                        Return False
                    End If
                End If


                For i_banco = 0 To 1
                    Me.maskPosAbilitate(i_banco) = 0
                    Me.maskBillIdAbilitati(i_banco) = 0

                    Dim flag_ok As Boolean = False
                    Dim i_tentativo As Integer
                    ' Up to six attempts per bank, each with a 10-second timeout and a 50 ms pause
                    ' between; a bank that never resets stops the run.
                    For i_tentativo = 0 To 5
                        result_messaggio_cctalk = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE
                        If objLettore.Tx_CCTalk_Reset_Banco_Parametri_Banconote(i_banco, result_messaggio_cctalk, 10000, 1) Then
                            flag_ok = True

                            Exit For
                        Else
                            Aspetta(50)
                        End If
                    Next

                    If flag_ok = False Then
                        log.Err(String.Format("ScriviDatiBanconote: Tx_CCTalk_Reset_Banco_Parametri_Banconote({0})", i_banco))
                        Return False
                    End If

                Next


                ' posizione_libera_banco is a per-bank counter. Each file takes the next
                ' free position of its bank in file order, e.g. banks 0,1,0 give positions 0,0,1.
                ReDim posizione_libera_banco(0 To 1)
                ReDim Me.qualePosizioneMemoriaFile(0 To Me.numFileBanconote - 1)
                Dim i As Integer
                For i = 0 To numFileBanconote - 1
                    Try
                        'mi posiziono nel giusto banco (0 o 1) e nella giusta posizione del banco per ogni file banconota
                        q_banco_scrittura = Me.fileBanconote(i).DatiFile.quale_banco
                        Me.qualePosizioneMemoriaFile(i) = posizione_libera_banco(q_banco_scrittura)
                        posizione_libera_banco(q_banco_scrittura) += 1
                    Catch ex As Exception
                        log.Err(String.Format("file#{0}", i))
                        Return False
                    End Try

                Next

                ' Reset per run, so the window written at the end reflects only this run's files.
                Me.finestra_max = 0
            End If

            ' Channel 16 is already fake. A channel 8 file is turned into 16 when the master
            ' acquisition type is FILE_2014_PER_ARM1 or LATERALE_DX, which includes a missing
            ' TIPO_ACQ field; with other types it stays a real channel 8.
            If fd.ban_id = INDICE_CANALI_FALSI_ARM2 Then

            ElseIf fd.ban_id = INDICE_CANALI_FALSI_ARM1 Then
                'VIENE CONSIDERATO SEMPRE FALSA_DX
                If (Me.masterBanconote.TipoAcquisizione = tSetParametriBanconote.TIPO_ACQUISIZIONE.FILE_2014_PER_ARM1 Or _
                    Me.masterBanconote.TipoAcquisizione = tSetParametriBanconote.TIPO_ACQUISIZIONE.LATERALE_DX) Then
                    fd.ban_id = INDICE_CANALI_FALSI_ARM2
                End If

            End If


            'abilito qui
            If fd.ban_id <= 8 Then
                Me.maskBillIdAbilitati(fd.quale_banco) = CByte(CLng(Me.maskBillIdAbilitati(fd.quale_banco)) Or (CLng(2 ^ (fd.ban_id - 1))))
            End If

            sIdBill7char = CostruisciStringaBillId7Char(fd.valuta, fd.valore)
            If IsEmpty(sIdBill7char) Then
                log.Err("IsEmpty(sIdBill7char)")
                Return False
            End If
            If sIdBill7char.Length <> 7 Then
                log.Err(String.Format("sIdBill7char={0}", sIdBill7char))
                Return False
            End If


            ' Windows of 0 or above 255 are ignored.
            If fd.finestra > 0 And fd.finestra <= &HFF Then
                If Me.finestra_max < fd.finestra Then
                    Me.finestra_max = CByte(fd.finestra)
                End If

            End If
            Dim index_start As Integer = 0

            ' The 14-byte header: length and tolerance as low bytes with zero high bytes, ban_id,
            ' a zero, the first six bill id characters (the final "A" is not stored here) and the
            ' two type letters.
            data_file(0) = fd.lunghezza 'lsb
            data_file(1) = 0 'msb
            data_file(2) = fd.lunghezza_toll 'lsb
            data_file(3) = 0 'msb
            data_file(4) = fd.ban_id
            data_file(5) = 0
            For c0 = 6 To 6 + 5
                data_file(c0) = Asc(sIdBill7char.Substring(c0 - 6, 1)) And &HFF
            Next

            data_file(12) = Asc(fd.typeAABBCC.Substring(0, 1)) And &HFF
            data_file(13) = Asc(fd.typeAABBCC.Substring(1, 1)) And &HFF

            index_start = 14
            ' Four blocks follow, one per datiVerso entry, each 508 bytes including its two-byte
            ' trailer, so 14 + 4 * 508 = 2046 bytes are filled before the CRC.
            For c0 = 0 To 3

                'tipi parametri comuni
                Select Case fd.tipo_param
                    ' HISTO block: 128 w values as two bytes, low byte first (256), 128
                    ' tolerances, 40 histogram values, 40 tolerances, two 16-bit and two 8-bit
                    ' thresholds for histo, the same again for w, then 30 bytes of 0xFF: 506
                    ' bytes.
                    Case cFileBanconoteBillyone.TIPI_ALGORITMO_PARAMETRI.PARAM_W_HISTO

                        Dim i_x As Integer
                        For i_x = 0 To 127
                            data_file(index_start) = fd.datiVerso(c0).w.range(i_x).val And &HFF
                            index_start += 1
                            data_file(index_start) = fd.datiVerso(c0).w.range(i_x).val >> 8
                            index_start += 1
                        Next
                        For i_x = 0 To 127
                            data_file(index_start) = fd.datiVerso(c0).w.range(i_x).toll
                            index_start += 1
                        Next
                        For i_x = 0 To 39
                            data_file(index_start) = fd.datiVerso(c0).histo.range(i_x).val
                            index_start += 1
                        Next
                        For i_x = 0 To 39
                            data_file(index_start) = fd.datiVerso(c0).histo.range(i_x).toll
                            index_start += 1
                        Next
                        For i_x = 0 To 1
                            data_file(index_start) = fd.datiVerso(c0).histo.sogliaErr(i_x) And &HFF
                            index_start += 1
                            data_file(index_start) = fd.datiVerso(c0).histo.sogliaErr(i_x) >> 8
                            index_start += 1
                        Next
                        For i_x = 0 To 1
                            data_file(index_start) = fd.datiVerso(c0).histo.sogliaErrCount(i_x)
                            index_start += 1
                        Next

                        For i_x = 0 To 1
                            data_file(index_start) = fd.datiVerso(c0).w.sogliaErr(i_x) And &HFF
                            index_start += 1
                            data_file(index_start) = fd.datiVerso(c0).w.sogliaErr(i_x) >> 8
                            index_start += 1
                        Next
                        For i_x = 0 To 1
                            data_file(index_start) = fd.datiVerso(c0).w.sogliaErrCount(i_x)
                            index_start += 1
                        Next

                        For i_x = 0 To 29
                            data_file(index_start) = &HFF
                            index_start += 1
                        Next

                    ' MAGN block: the same w part (256 + 128 + 6), 16 magnetic ranges of 5 bytes,
                    ' the mag thresholds (6) and 30 bytes of 0xFF. That is also 506 bytes, so both
                    ' layouts line up at the same offsets.
                    Case cFileBanconoteBillyone.TIPI_ALGORITMO_PARAMETRI.PARAM_W_MAGN
                        Dim i_x As Integer
                        With fd.datiVerso(c0)
                            For i_x = 0 To 127
                                data_file(index_start) = .w.range(i_x).val And &HFF
                                index_start += 1
                                data_file(index_start) = .w.range(i_x).val >> 8
                                index_start += 1
                            Next
                            For i_x = 0 To 127
                                data_file(index_start) = .w.range(i_x).toll
                                index_start += 1
                            Next
                            For i_x = 0 To 1
                                data_file(index_start) = .w.sogliaErr(i_x) And &HFF
                                index_start += 1
                                data_file(index_start) = .w.sogliaErr(i_x) >> 8
                                index_start += 1
                            Next
                            For i_x = 0 To 1
                                data_file(index_start) = .w.sogliaErrCount(i_x)
                                index_start += 1
                            Next

                            'mag x - y
                            For i_x = 0 To 15
                                data_file(index_start) = .mag.range(i_x).qualeElab
                                index_start += 1
                                data_file(index_start) = .mag.range(i_x).indexFrom
                                index_start += 1
                                data_file(index_start) = .mag.range(i_x).indexTo
                                index_start += 1
                                data_file(index_start) = .mag.range(i_x).valMin
                                index_start += 1
                                data_file(index_start) = .mag.range(i_x).valMax
                                index_start += 1
                            Next
                            With .mag
                                For i_x = 0 To 1
                                    data_file(index_start) = .sogliaErr(i_x) And &HFF
                                    index_start += 1
                                    data_file(index_start) = .sogliaErr(i_x) >> 8
                                    index_start += 1
                                Next
                                For i_x = 0 To 1
                                    data_file(index_start) = .sogliaErrCount(i_x)
                                    index_start += 1
                                Next
                            End With


                            For i_x = 0 To 29
                                data_file(index_start) = &HFF
                                index_start += 1
                            Next
                        End With

                    ' Any other parameter type stops the run before anything is sent for this
                    ' file.
                    Case Else
                        log.Err(String.Format("datiFile.tipo_param={0}", fd.tipo_param))
                        Return False
                End Select


                ' Block trailer: 0xFF, then the parameter type.
                data_file(index_start) = &HFF
                index_start += 1
                data_file(index_start) = fd.tipo_param
                index_start += 1

            Next

            crc_calcolato = CalcolaCrc(0, 2048 - 2, data_file) 'calcolato su 0..2045 compreso quindi poi 2 crc in 2046 e 2047
            ' The CRC is stored low byte first; these two bytes are what the 3C read-back must
            ' return.
            data_file(2046) = crc_calcolato And &HFF
            data_file(2047) = crc_calcolato >> 8

            ' Marks this file's position as used in its bank; position 3, for example, sets bit
            ' value 8.
            maskPosAbilitate(fd.quale_banco) = maskPosAbilitate(fd.quale_banco) Or CLng(2 ^ Me.qualePosizioneMemoriaFile(numero_banconote_parziale))

            ' Slot address: position, then bank, as two hex digits each; position 10 in bank 1
            ' gives "0A01".
            sPosBanco = Hex(Me.qualePosizioneMemoriaFile(numero_banconote_parziale)).PadLeft(2, "0") & Hex(fd.quale_banco).PadLeft(2, "0")

            '1 = invio cancellazione file parametri banconote
            If InviaComandoFactory("3B", sPosBanco, 1000) = False Then
                Return False
            End If

            ' 64 chunks of 32 bytes cover the 2048-byte image. Each command carries the slot
            ' address, the chunk number, 64 hex digits of data and the chunk's own CRC low byte
            ' first; chunk 5, for example, holds bytes 160 to 191.
            For i_control_byte = 0 To 63

                ' DoEvents keeps the form repainting and takes the abort click during the chunk
                ' loop; Timer1 is off during the tick, so Automa is not re-entered.
                Application.DoEvents()

                ReDim dati_finestra(0 To 31)

                data_str = ""

                For c0 = 0 To 31
                    data_str &= HexConv(data_file(i_control_byte * 32 + c0), 2, False)
                    dati_finestra(c0) = data_file(i_control_byte * 32 + c0)
                Next

                'calcolo crc della finestra di 32 byte
                crc_calcolato = CalcolaCrc(0, 32, dati_finestra)
                data_str &= HexConv(CByte(crc_calcolato And &HFF), 2, False)
                data_str &= HexConv(CByte(crc_calcolato >> 8), 2, False)

                data_str = HexConv(i_control_byte, 2, False) & data_str

                If InviaComandoFactory("3B", sPosBanco & data_str) = False Then
                    Return False
                End If

            Next

            'leggo 3C e verifico
            rx_data_str = ""
            ' 3C returns the stored file's CRC as hex, low byte first. A mismatch, or a reply too
            ' short to cut, fails this file.
            If InviaComandoFactory("3C", sPosBanco, , , , rx_data_str) = False Then
                Return False
            End If

            Dim cx As Byte = 0
            cx = CType("&H" & rx_data_str.Substring(0, 2), Byte)
            If cx <> data_file(2046) Then
                Return False
            End If
            cx = CType("&H" & rx_data_str.Substring(2, 2), Byte)
            If cx <> data_file(2047) Then
                Return False
            End If

            ' Channels above 8, that is the fake 16, get no channel record.
            If fd.ban_id > 8 Then

            Else
                'se canale reale:

                Dim s_prm_canale As String = ""
                ' Each channel has an 8-byte record starting at 0x260 in its bank: the 7 bill id
                ' characters and a zero. ban_id 3 in bank 0, for example, is at 0x270.
                Dim indirizzo_canale As UInt16 = &H260 + offset(fd.quale_banco)
                indirizzo_canale += (fd.ban_id - 1) * 8

                s_prm_canale = ""
                For i_control_byte = 0 To 6
                    s_prm_canale &= HexConv(Asc(sIdBill7char.Substring(i_control_byte, 1)), 2, False)
                Next
                s_prm_canale &= "00" 'connector type associato al canale

                If InviaComandoFactory("03", HexConv(indirizzo_canale, 4, False) & s_prm_canale) = False Then
                    Return False
                End If

            End If


            Me.numero_banconote_parziale += 1
            ' After the last file, the run-wide settings are written for both banks.
            If Me.numero_banconote_parziale >= Me.numFileBanconote Then
                'ho finito di programmare dati banconote (file parametri, finestre, maschere banconote, valuta)

                For cx = 0 To 1
                    ' A bank with no file gets its bill mask cleared and skips the scaling and
                    ' pulse writes, but still has 00 written at 0x257.
                    If maskPosAbilitate(cx) = 0 Then
                        maskBillIdAbilitati(cx) = 0
                    Else

                        Dim par As tSetParametriBanconote = Me.masterBanconote
                        Dim sFormatoImpulsi As String

                        ' Scaling factor and decimal places are written together at 0x254 of the
                        ' bank.
                        sFormatoImpulsi = HexConv(par.iScalingFactor, 4, True)
                        sFormatoImpulsi &= HexConv(par.iDecimalPlaces, 2, False)

                        Dim lx As Long = &H254 + offset(cx)


                        Dim sHex1 As String = HexConv(lx, 4, False)

                        If InviaComandoFactory("03", sHex1 & sFormatoImpulsi) = False Then
                            log.Err("SCRIVI_PARAMETRI=false")
                            Return False
                        End If


                        If Not IsEmpty(par.bytTabelleImpulsi) Then
                            ' A pulse table of any size other than 32 stops the run; an all-zero
                            ' table is not written.
                            If par.bytTabelleImpulsi.Length = 32 Then


                                sFormatoImpulsi = ""
                                Dim i As Integer
                                Dim flagTabellaVuota As Boolean = True
                                For i = 0 To UBound(par.bytTabelleImpulsi)
                                    sFormatoImpulsi &= HexConv(par.bytTabelleImpulsi(i), 2, False)
                                    If par.bytTabelleImpulsi(i) > 0 Then flagTabellaVuota = False
                                Next


                                If flagTabellaVuota = False Then
                                    log.Msg("bytTabelleImpulsi: s=" & sFormatoImpulsi, True)
                                    Dim lx1 As Long = &H2AA + offset(cx)


                                    Dim sHex As String = HexConv(lx1, 4, False)

                                    'scrivo
                                    If InviaComandoFactory("03", sHex & sFormatoImpulsi) = False Then
                                        log.Err("SCRIVI_PARAMETRI=false")
                                        Return False
                                    End If

                                Else
                                    log.Msg("bytTabelleImpulsi: flagTabellaVuota=true!", True)
                                End If

                            Else
                                log.Err("bytTabelleImpulsi.Length=" & par.bytTabelleImpulsi.Length)
                                Return False
                            End If
                        Else
                            log.Msg("bytTabelleImpulsi is empty", True)
                        End If

                    End If

                    Dim sHex2 As String

                    Dim lx2 As Long

                    lx2 = &H257 + offset(cx)

                    sHex2 = HexConv(lx2, 4, False)

                    'scrivo tipo banconote abilitate
                    Dim sData = Hex(maskBillIdAbilitati(cx)).PadLeft(2, "0")

                    If InviaComandoFactory("03", sHex2 & sData) = False Then
                        log.Err("SCRIVI_PARAMETRI=false")
                        Return False
                    End If
                Next


                'scrivo maschera valida posizioni finestre
                If InviaComandoFactory("03", "0258" & HexConv(maskPosAbilitate(0), 8, True) & HexConv(maskPosAbilitate(1), 8, True)) = False Then
                    log.Err("SCRIVI_PARAMETRI=false")
                    Return False
                End If

                log.Msg(String.Format("finestra_max={0}", Me.finestra_max), True)
                If InviaComandoFactory("03", CLettoreBanconote.IND_FINESTRA & HexConv(Me.finestra_max, 2, False)) = False Then
                    log.Err("SCRIVI_PARAMETRI=false")
                    Return False
                End If


                log.Msg(String.Format("finestra_passo2_scoperto={0}", masterBanconote.finestra_passo2_scoperto), True)
                ' Values under 50 leave the reader's own value in place.
                If masterBanconote.finestra_passo2_scoperto >= 50 Then

                    If InviaComandoFactory("03", CLettoreBanconote.IND_FINESTRA_PASSO2_SCOPERTO & HexConv(masterBanconote.finestra_passo2_scoperto, 4, True)) = False Then
                        log.Err("SCRIVI_PARAMETRI=false")
                        Return False
                    End If

                End If

                ' ScriviDatiBanconote never passes True, so in a normal run the flash confirm
                ' comes from Scrivi_Versione_Parametri_Banconote.
                If flag_conferma_flash Then
                    If InviaComandoFactory("03", "") = False Then
                        log.Err("SCRIVI_PARAMETRI=false")
                        Return False
                    End If
                End If

                log.Msg("ScriviDatiBanconote: fine ok! numero_banconote_parziale=" & Me.numero_banconote_parziale, True)
            End If

            Return True

        Catch ex As Exception
            log.Ex("ScriviDatiBanconote", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' ARM1 counterpart of ScriviDatiBanconote_ARM2, with a single bank. Slots are addressed by
    ''' channel and type letter instead of bank position, and the image has one layout. After the
    ''' last file, the type bitmasks in tipi_abilitati take the place of the position masks.
    ''' </summary>
    Private Function ScriviDatiBanconote_ARM1(Optional ByVal flag_conferma_flash As Boolean = False) As Boolean
        Try
            Dim crc_calcolato As UInt16 = 0
            Dim data_str = ""
            Dim c0 As Integer
            Dim sIdBill7char As String = ""
            Dim dati_finestra() As Byte
            Dim i_banco As Integer
            Dim data_file(0 To 2047) As Byte

            Dim fd As cFileBanconoteBillyone.tDatiFile = Me.fileBanconote(Me.numero_banconote_parziale).DatiFile

            Dim i_control_byte As Integer


            ' First-file setup: clears the masks, sets the baud, and keeps one byte at 0x02CA
            ' across the default restore whatever the firmware. It then sends command 37 for every
            ' channel 0..7 and type 0..2, 24 commands in all.
            If Me.numero_banconote_parziale = 0 Then

                Aspetta(50)

                For i_banco = 0 To UBound(tipi_abilitati)
                    tipi_abilitati(i_banco) = 0
                Next
                maskBillIdAbilitati(0) = 0


                Dim baud As Integer = 9600
                If flag_cambia_baud_38400 Then
                    baud = 38400
                End If


                If objLettore.Tx_SettaChksumBaudRate(baud, 200) = False Then
                    log.Err("ScriviDatiBanconote: Tx_SettaChksumBaudRate(" & baud & ")=false")
                    Return False
                End If
                log.Msg("Ok, proseguo con baud=" & baud, True)


                Dim dati_eeprom_app() As Byte = Nothing
                If objLettore.Tx_CCTalk_Leggi_Parametri("02CA", 1, dati_eeprom_app) = False Then
                    log.Err("ScriviDatiBanconote: Tx_CCTalk_Leggi_Parametri=false")
                    Return False
                End If

                If objLettore.Tx_CCTalk_Ripristina_Parametri_Flash_Default_SW() = False Then
                    Return False
                End If

                If objLettore.Tx_CCTalk_Scrivi_Parametri("02CA", 1, dati_eeprom_app, False) = False Then
                    log.Err("ScriviDatiBanconote: Tx_CCTalk_Leggi_Parametri=false")
                    Return False
                End If

                Dim c1 As Integer
                For c0 = 0 To 7
                    For c1 = 0 To 2
                        'RESTORE ANCHE CALIBRI E CANALI!
                        Dim sCommand2 As String = "37"
                        Dim sData2 As String = Hex(c0).PadLeft(2, "0") & Hex(c1).PadLeft(2, "0")

                        If InviaComandoFactory(sCommand2, sData2, 1000) = False Then
                            Return False
                        End If

                    Next
                Next

            End If

            sIdBill7char = CostruisciStringaBillId7Char(fd.valuta, fd.valore)
            If IsEmpty(sIdBill7char) Then
                log.Err("IsEmpty(sIdBill7char)")
                Return False
            End If
            If sIdBill7char.Length <> 7 Then
                log.Err(String.Format("sIdBill7char={0}", sIdBill7char))
                Return False
            End If


            ' Same 14-byte header as the ARM2 image.
            data_file(0) = fd.lunghezza 'lsb
            data_file(1) = 0 'msb
            data_file(2) = fd.lunghezza_toll 'lsb
            data_file(3) = 0 'msb
            data_file(4) = fd.ban_id
            data_file(5) = 0
            For c0 = 6 To 6 + 5
                data_file(c0) = Asc(sIdBill7char.Substring(c0 - 6, 1)) And &HFF
            Next

            data_file(12) = Asc(fd.typeAABBCC.Substring(0, 1)) And &HFF
            data_file(13) = Asc(fd.typeAABBCC.Substring(1, 1)) And &HFF


            Dim index_start As Integer = 14
            ' Four HISTO blocks of 508 bytes each, padded with 32 bytes of 0xFF and with no
            ' trailer, so the data again ends at byte 2045.
            For c0 = 0 To 3

                Dim i_x As Integer
                For i_x = 0 To 127
                    data_file(index_start) = fd.datiVerso(c0).w.range(i_x).val And &HFF
                    index_start += 1
                    data_file(index_start) = fd.datiVerso(c0).w.range(i_x).val >> 8
                    index_start += 1
                Next
                For i_x = 0 To 127
                    data_file(index_start) = fd.datiVerso(c0).w.range(i_x).toll
                    index_start += 1
                Next
                For i_x = 0 To 39
                    data_file(index_start) = fd.datiVerso(c0).histo.range(i_x).val
                    index_start += 1
                Next
                For i_x = 0 To 39
                    data_file(index_start) = fd.datiVerso(c0).histo.range(i_x).toll
                    index_start += 1
                Next
                For i_x = 0 To 1
                    data_file(index_start) = fd.datiVerso(c0).histo.sogliaErr(i_x) And &HFF
                    index_start += 1
                    data_file(index_start) = fd.datiVerso(c0).histo.sogliaErr(i_x) >> 8
                    index_start += 1
                Next
                For i_x = 0 To 1
                    data_file(index_start) = fd.datiVerso(c0).histo.sogliaErrCount(i_x)
                    index_start += 1
                Next

                For i_x = 0 To 1
                    data_file(index_start) = fd.datiVerso(c0).w.sogliaErr(i_x) And &HFF
                    index_start += 1
                    data_file(index_start) = fd.datiVerso(c0).w.sogliaErr(i_x) >> 8
                    index_start += 1
                Next
                For i_x = 0 To 1
                    data_file(index_start) = fd.datiVerso(c0).w.sogliaErrCount(i_x)
                    index_start += 1
                Next

                For i_x = 0 To 31
                    data_file(index_start) = &HFF
                    index_start += 1
                Next

            Next

            crc_calcolato = CalcolaCrc(0, 2048 - 2, data_file) 'calcolato su 0..2045 compreso quindi poi 2 crc in 2046 e 2047
            data_file(2046) = crc_calcolato And &HFF
            data_file(2047) = crc_calcolato >> 8


            Dim i_canale As Integer

            Dim bit_tipo As Byte = 0
            ' Type letters AA..HH pick slot 0..7 and bit 1..128; any other text leaves slot 0 and
            ' sets no type bit.
            Select Case fd.typeAABBCC
                Case "AA"
                    i_canale = 0
                    bit_tipo = 1
                Case "BB"
                    i_canale = 1
                    bit_tipo = 2
                Case "CC"
                    i_canale = 2
                    bit_tipo = 4
                Case "DD"
                    i_canale = 3
                    bit_tipo = 8
                Case "EE"
                    i_canale = 4
                    bit_tipo = 16
                Case "FF"
                    i_canale = 5
                    bit_tipo = 32
                Case "GG"
                    i_canale = 6
                    bit_tipo = 64
                Case "HH"
                    i_canale = 7
                    bit_tipo = 128
            End Select

            ' Example: ban_id 2 with type CC sets bit 4 in tipi_abilitati(1).
            Me.tipi_abilitati(fd.ban_id - 1) = CByte(Me.tipi_abilitati(fd.ban_id - 1) Or bit_tipo)


            If fd.ban_id <= 8 Then
                Me.maskBillIdAbilitati(0) = CByte(CLng(Me.maskBillIdAbilitati(0)) Or (CLng(2 ^ (fd.ban_id - 1))))
            End If


            ' Slot address: channel index ban_id-1, then type slot, two hex digits each; ban_id 2
            ' with CC gives "0102".
            Dim sCanaleTipo = Hex(fd.ban_id - 1).PadLeft(2, "0") & Hex(i_canale).PadLeft(2, "0")

            ' Command 30 with just the address comes first, then the same 64 chunks as on ARM2,
            ' then 31 reads back the CRC.
            If InviaComandoFactory("30", sCanaleTipo, 1000) = False Then
                Return False
            End If

            For i_control_byte = 0 To 63

                Application.DoEvents()

                ReDim dati_finestra(0 To 31)

                data_str = ""

                For c0 = 0 To 31
                    data_str &= HexConv(data_file(i_control_byte * 32 + c0), 2, False)
                    dati_finestra(c0) = data_file(i_control_byte * 32 + c0)
                Next

                'calcolo crc della finestra di 32 byte
                crc_calcolato = CalcolaCrc(0, 32, dati_finestra)
                data_str &= HexConv(CByte(crc_calcolato And &HFF), 2, False)
                data_str &= HexConv(CByte(crc_calcolato >> 8), 2, False)

                data_str = HexConv(i_control_byte, 2, False) & data_str

                If InviaComandoFactory("30", sCanaleTipo & data_str, 500) = False Then
                    Return False
                End If
            Next
            Dim rx_data_str = ""
            If InviaComandoFactory("31", sCanaleTipo, 500, , , rx_data_str) = False Then
                Return False
            End If

            Dim cx As Byte = 0
            cx = CType("&H" & rx_data_str.Substring(0, 2), Byte)
            If cx <> data_file(2046) Then
                Return False
            End If
            cx = CType("&H" & rx_data_str.Substring(2, 2), Byte)
            If cx <> data_file(2047) Then
                Return False
            End If

            ' Channel records sit at 0x260 + (ban_id-1)*8 with no bank offset; every accepted ARM1
            ' file, fake channel 8 included, gets one.
            If fd.ban_id <= 8 Then


                Dim s_prm_canale = ""
                Dim indirizzo_canale As UInt16 = &H260
                indirizzo_canale += (fd.ban_id - 1) * 8

                s_prm_canale = ""
                For i_control_byte = 0 To 6
                    s_prm_canale &= HexConv(Asc(sIdBill7char.Substring(i_control_byte, 1)), 2, False)
                Next
                s_prm_canale &= "00" 'connector type
                If InviaComandoFactory("03", HexConv(indirizzo_canale, 4, False) & s_prm_canale) = False Then
                    Return False
                End If

            End If

            Me.numero_banconote_parziale += 1
            If Me.numero_banconote_parziale >= Me.numFileBanconote Then
                'ho finito di programmare dati banconote (file parametri, maschere banconote, valuta)

                Dim par As tSetParametriBanconote = Me.masterBanconote
                Dim sFormatoImpulsi As String

                sFormatoImpulsi = HexConv(par.iScalingFactor, 4, True)
                sFormatoImpulsi &= HexConv(par.iDecimalPlaces, 2, False)


                If InviaComandoFactory("03", "0254" & sFormatoImpulsi) = False Then
                    log.Err("SCRIVI_PARAMETRI=false")
                    Return False
                End If


                ' With acquisition type LATERALE_DX, a pulse table that is present must be all
                ' zero, or the run fails.
                If Not IsEmpty(par.bytTabelleImpulsi) Then
                    If par.TipoAcquisizione = tSetParametriBanconote.TIPO_ACQUISIZIONE.LATERALE_DX Then
                        If par.TabellaImpulsiIsEmpty = False Then
                            log.Err("ScriviDatiBanconote: impostazioni non valide! (tabella_impulsi non vuota!)")
                            Return False
                        End If
                    End If
                    If par.bytTabelleImpulsi.Length = 32 Then


                        sFormatoImpulsi = ""
                        Dim i As Integer
                        Dim flagTabellaVuota As Boolean = True
                        For i = 0 To UBound(par.bytTabelleImpulsi)
                            sFormatoImpulsi &= HexConv(par.bytTabelleImpulsi(i), 2, False)
                            If par.bytTabelleImpulsi(i) > 0 Then flagTabellaVuota = False
                        Next


                        If flagTabellaVuota = False Then
                            log.Msg("bytTabelleImpulsi: s=" & sFormatoImpulsi, True)
                            If InviaComandoFactory("03", "02AA" & sFormatoImpulsi) = False Then
                                log.Err("SCRIVI_PARAMETRI=false")
                                Return False
                            End If

                        Else
                            log.Msg("bytTabelleImpulsi: flagTabellaVuota=true!", True)
                        End If

                    Else
                        log.Err("bytTabelleImpulsi.Length=" & par.bytTabelleImpulsi.Length)
                        Return False
                    End If
                Else
                    log.Msg("bytTabelleImpulsi is empty", True)
                End If

                'scrivo tipo banconote abilitate
                Dim s_banco As String = Hex(Me.maskBillIdAbilitati(0)).PadLeft(2, "0")
                If InviaComandoFactory("03", "0257" & s_banco) = False Then
                    log.Err("SCRIVI_PARAMETRI=false")
                    Return False
                End If


                ' The eight per-channel type masks, one byte each, written at 0x0258.
                Dim s_canale As String = ""
                For cx = 0 To 7
                    s_canale &= HexConv(Me.tipi_abilitati(cx), 2, False)
                Next

                If InviaComandoFactory("03", "0258" & s_canale) = False Then
                    log.Err("SCRIVI_PARAMETRI=false")
                    Return False
                End If

                If flag_conferma_flash Then
                    If InviaComandoFactory("03", "") = False Then
                        log.Err("SCRIVI_PARAMETRI=false")
                        Return False
                    End If
                End If

                log.Msg("ScriviDatiBanconote: fine ok! numero_banconote_parziale=" & Me.numero_banconote_parziale, True)
            End If

            Return True

        Catch ex As Exception
            log.Ex("ScriviDatiBanconote", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Disposes the form when it closes; Timer1_Tick reads IsDisposed so it stops re-arming.
    ''' </summary>
    Private Sub FormLettoreProgrBanconote_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        MyBase.Dispose()
    End Sub



    ''' <summary>
    ''' Lays out the abort button and the LED, sets the title and starts Timer1 at 100 ms; the first
    ''' tick starts the run.
    ''' </summary>
    Private Sub FormLettoreProgrBanconote_Load(sender As Object, e As EventArgs) Handles Me.Load

        LabelNomeFile.Text = ""
        LabelCounter.Text = ""
        LabelMsg.Text = ""

        ButtonAbort.Left = (Me.Width - ButtonAbort.Width) / 2

        objSpione.Top = ButtonAbort.Top + ButtonAbort.Height + 5
        objSpione.Left = (Me.Width - objSpione.Width) / 2

        objSpione.SetLed(UserControlLed.LED_STATUS.OFF)
        Me.Controls.Add(objSpione)

        Me.Text = Traduci(FRASI.AGGIORNAMENTO_BANCONOTE, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)

        Timer1.Interval = 100
        Timer1.Enabled = True

    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' The timer stays off while the tick runs, so DoEvents inside the writers cannot fire a
        ' nested tick.
        Timer1.Enabled = False

        ' Progress shows the files written so far against the total; the Value check keeps the bar
        ' within range.
        If numFileBanconote > 0 Then

            ProgressBarUpgrade.Maximum = numFileBanconote
            If numero_banconote_parziale <= ProgressBarUpgrade.Maximum Then
                ProgressBarUpgrade.Value = numero_banconote_parziale
            End If

            LabelCounter.Text = numero_banconote_parziale & "/" & numFileBanconote

            LabelNomeFile.Text = ""
            ' Shows the name and bank of the file to be written next. After the last file the
            ' index is past the end, and the empty Catch leaves the label blank.
            Try
                LabelNomeFile.Text = Path.GetFileName(Me.fileBanconote(numero_banconote_parziale).FileName) & " (" & Me.fileBanconote(numero_banconote_parziale).DatiFile.quale_banco & ")"
            Catch ex As Exception
            End Try


        Else
            LabelCounter.Text = ""
        End If

        If flag_running Then
            ButtonAbort.Visible = True
            objSpione.SetLed(UserControlLed.LED_STATUS.ROTATE)
        Else
            ButtonAbort.Visible = False
            objSpione.SetLed(UserControlLed.LED_STATUS.OFF)
        End If
        Automa()

        ' After the first 100 ms the tick re-arms at 1 ms, so states follow each other as fast as
        ' the message loop allows; not once CHIUDI_FORM has closed and disposed the form.
        Timer1.Interval = 1
        Timer1.Enabled = Not Me.IsDisposed

    End Sub

    ''' <summary>
    ''' Only raises the stop request. Automa acts on it at the next tick, so a file already being
    ''' sent finishes or fails first.
    ''' </summary>
    Private Sub ButtonAbort_Click(sender As Object, e As EventArgs) Handles ButtonAbort.Click
        flag_req_stop = True
    End Sub

#End Region


End Class
