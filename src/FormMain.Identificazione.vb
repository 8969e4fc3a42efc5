' Identifies the connected banknote reader and its optional stacker over ccTalk, then checks
' whether the selected package's firmware file and banknote parameter file suit the identified
' board. LeggiInfoDalLettore drives the sequence: it reads device info and the stacker-present
' flag, calls IdentificaLettoreDaScheda to fill infoIdentificazione from the board string and
' software revision, then reads magnetic presence, parameter version, checksum type, statistics,
' pulse timing and stacker data. VerificaCompatibilita later relies on the tipo_scheda,
' tipo_dispositivo and flagPresenzaMagnetico stored there, so it must run after a successful
' identification. Failures come back as False plus a ByRef CODICI_RESULT_COLLAUDO code.
Imports System.IO

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Maps infoIdentificazione.sSchedaFF08 to a board type, feature flags, device type and
    ''' description. It reads info_lette_lettore and flag_presenza_stacker_lettore, so both must be
    ''' filled first, as LeggiInfoDalLettore does. It returns True with OK, False with
    ''' ERR_IDENTIFICAZIONE_DISPOSITIVO for an unknown board string, or False with ABORT if the
    ''' operator cancels the dialog. On an exception it returns False and leaves codice_ritorno as
    ''' the caller set it.
    ''' </summary>
    Private Function IdentificaLettoreDaScheda(ByRef codice_ritorno As ModulePublic.CODICI_RESULT_COLLAUDO) As Boolean
        Try
            ' The revision is only consulted in the ARM1 branch; the other boards enable their
            ' features without looking at it.
            Dim revisione As String = info_lette_lettore.sSoftwareRevision

            Select Case infoIdentificazione.sSchedaFF08

                ' Each board accepts two spellings of its identification string. For ARM3 MDB all
                ' three feature flags are set without checking the firmware revision.
                Case "LB BLNM03", "LB BLNM3"
                    With infoIdentificazione
                        .tipo_scheda = CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM3_MDB
                        .flagQuestaVersioneImplementaParamPulseWidth = True
                        .flagQuestaVersioneImplementaStorico = True
                        .flagQuestaVersioneImplementaPercentualeMaxCalibAF = True
                        ' In monitor mode the reader cannot be told apart, so the device type is
                        ' left NON_LO_SO, which the tunnel check in VerificaCompatibilita lets
                        ' through.
                        If .flagInMonitor Then
                            .sDescrizioneDispositivo = "BillyOne/OryOne UN1"
                            .tipo_dispositivo = ModulePublic.TIPO_DISPOSITIVO_LETTORE.NON_LO_SO
                        Else
                            ' IIf evaluates both arguments and returns Object; the assignment
                            ' converts the result back to the enum.
                            .tipo_dispositivo = IIf(flag_presenza_stacker_lettore, ModulePublic.TIPO_DISPOSITIVO_LETTORE.ORY_ONE, ModulePublic.TIPO_DISPOSITIVO_LETTORE.BILLY_ONE)
                            ' The colon puts two statements on one line: the BillyOne text is
                            ' assigned first and replaced only when a stacker was detected.
                            .sDescrizioneDispositivo = "BillyOne UN1 MDB/ccTalk" : If flag_presenza_stacker_lettore Then .sDescrizioneDispositivo = "OryOne UN1 MDB/ccTalk"
                        End If
                    End With

                ' Same handling as the MDB board; only the board type and the "Pulse" wording
                ' differ.
                Case "LB BLN 3", "LB BLN 03"
                    With infoIdentificazione
                        .tipo_scheda = CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM3_PULSE
                        .flagQuestaVersioneImplementaParamPulseWidth = True
                        .flagQuestaVersioneImplementaStorico = True
                        .flagQuestaVersioneImplementaPercentualeMaxCalibAF = True
                        If .flagInMonitor Then
                            .sDescrizioneDispositivo = "BillyOne/OryOne UN1"
                            .tipo_dispositivo = ModulePublic.TIPO_DISPOSITIVO_LETTORE.NON_LO_SO
                        Else
                            .tipo_dispositivo = IIf(flag_presenza_stacker_lettore, ModulePublic.TIPO_DISPOSITIVO_LETTORE.ORY_ONE, ModulePublic.TIPO_DISPOSITIVO_LETTORE.BILLY_ONE)
                            .sDescrizioneDispositivo = "BillyOne UN1 Pulse/ccTalk" : If flag_presenza_stacker_lettore Then .sDescrizioneDispositivo = "OryOne UN1 Pulse/ccTalk"
                        End If
                    End With

                ' ARM2 boards get all feature flags too, with descriptions that name no interface.
                Case "LB BLN 2", "LB BLN 02"
                    With infoIdentificazione
                        .tipo_scheda = CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM2
                        .flagQuestaVersioneImplementaParamPulseWidth = True
                        .flagQuestaVersioneImplementaStorico = True
                        .flagQuestaVersioneImplementaPercentualeMaxCalibAF = True
                        If .flagInMonitor Then
                            .sDescrizioneDispositivo = "BillyOne/OryOne UN1"
                            .tipo_dispositivo = ModulePublic.TIPO_DISPOSITIVO_LETTORE.NON_LO_SO
                        Else
                            .tipo_dispositivo = IIf(flag_presenza_stacker_lettore, ModulePublic.TIPO_DISPOSITIVO_LETTORE.ORY_ONE, ModulePublic.TIPO_DISPOSITIVO_LETTORE.BILLY_ONE)
                            .sDescrizioneDispositivo = "BillyOne UN1" : If flag_presenza_stacker_lettore Then .sDescrizioneDispositivo = "OryOne UN1"
                        End If
                    End With

                ' For ARM1 the features depend on the firmware revision, so all three flags are
                ' cleared first and switched on only by the version checks below.
                Case "LB BLN 1", "LB BLN 01"
                    ' Filled by the dialog through its ByRef argument: True selects ARM1, False
                    ' selects ARM1_DX.
                    Dim flagRichiestaArm1DxOArm1Sx As Boolean

                    'Per schede diverse da, non vado a popolare questi flag
                    infoIdentificazione.flagQuestaVersioneImplementaStorico = False
                    infoIdentificazione.flagQuestaVersioneImplementaParamPulseWidth = False
                    infoIdentificazione.flagQuestaVersioneImplementaPercentualeMaxCalibAF = False

                    If Not ModuloUtility.IsEmpty(revisione) Then
                        ' A revision that matches 2.0 on this comparison marks the ARM1_DX board;
                        ' any other non-empty revision is ARM1. The DX branch assigns no
                        ' tipo_dispositivo, so that field keeps its previous value.
                        If Confronta_Versioni_U_Monitor(revisione, "=", "2.0") Then
                            infoIdentificazione.tipo_scheda = CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1_DX
                            ' On ARM1_DX, version 1.1.1 or later enables history and AF
                            ' calibration; pulse width stays False for this board.
                            If Confronta_Versioni_P_Applicativo(revisione, ">=", "1.1.1") Then
                                infoIdentificazione.flagQuestaVersioneImplementaStorico = True
                                infoIdentificazione.flagQuestaVersioneImplementaPercentualeMaxCalibAF = True
                            End If
                            infoIdentificazione.sDescrizioneDispositivo = "BillyOne"
                        Else
                            infoIdentificazione.tipo_scheda = CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1
                            ' Two thresholds apply on ARM1. For example, revision 2.1.5 passes the
                            ' 2.1.1 check but not 2.1.8, so history and AF calibration are on and
                            ' pulse width is off.
                            If Confronta_Versioni_P_Applicativo(revisione, ">=", "2.1.1") Then
                                infoIdentificazione.flagQuestaVersioneImplementaStorico = True
                                infoIdentificazione.flagQuestaVersioneImplementaPercentualeMaxCalibAF = True
                            End If
                            If Confronta_Versioni_P_Applicativo(revisione, ">=", "2.1.8") Then
                                infoIdentificazione.flagQuestaVersioneImplementaParamPulseWidth = True
                            End If
                            infoIdentificazione.tipo_dispositivo = IIf(flag_presenza_stacker_lettore, ModulePublic.TIPO_DISPOSITIVO_LETTORE.ORY_ONE, ModulePublic.TIPO_DISPOSITIVO_LETTORE.BILLY_ONE)
                            infoIdentificazione.sDescrizioneDispositivo = "BillyOne" : If flag_presenza_stacker_lettore Then infoIdentificazione.sDescrizioneDispositivo = "OryOne"
                        End If
                    Else
                        ' With no revision read, the board cannot be derived, so the operator is
                        ' asked to choose the variant.
                        infoIdentificazione.sDescrizioneDispositivo = "BillyOne/OryOne"
                        ' Only OK continues. Any other dialog result ends identification with
                        ' ABORT, and tipo_dispositivo is not set on either path.
                        Select Case FormAvvisoTipoAcquisizione.Apri(flagRichiestaArm1DxOArm1Sx)
                            Case Windows.Forms.DialogResult.OK
                                If flagRichiestaArm1DxOArm1Sx Then
                                    infoIdentificazione.tipo_scheda = CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1
                                Else
                                    infoIdentificazione.tipo_scheda = CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1_DX
                                End If
                            Case Else
                                codice_ritorno = CODICI_RESULT_COLLAUDO.ABORT
                                Return False
                        End Select
                    End If
                ' An unrecognised board string clears the type, device and description, so later
                ' compatibility checks see NON_LO_SO and reject.
                Case Else
                    infoIdentificazione.tipo_scheda = CLettoreBanconote.TIPI_DI_SCHEDE.NON_LO_SO
                    infoIdentificazione.tipo_dispositivo = ModulePublic.TIPO_DISPOSITIVO_LETTORE.NON_LO_SO
                    infoIdentificazione.sDescrizioneDispositivo = ""
                    codice_ritorno = ModulePublic.CODICI_RESULT_COLLAUDO.ERR_IDENTIFICAZIONE_DISPOSITIVO
                    log.Err("IdentificaLettoreDaScheda: sScheda=" & infoIdentificazione.sSchedaFF08)
                    Return False
            End Select
            ' Reached by every recognised board branch that did not return early.
            codice_ritorno = ModulePublic.CODICI_RESULT_COLLAUDO.OK
            Return True
        Catch ex As Exception
            log.Ex("IdentificaLettoreDaScheda", ex)
        End Try
        Return False
    End Function

    'Se le info sullo stacker sono gia' lette allora non le rileggo qui
    'Se mi serve anche la verrsione firmware, aggiungila in infoIdentificazione e invoca comando cctalk TX_CCTalk_Tunnel_Leggi_Stato_Stacer
    Public Function IdentificaStacker() As Boolean
        ' Turns the stacker type string read by LeggiInfoDalloStacker into a stacker board type.
        ' It returns True only when that string is non-empty; an empty string or an exception
        ' gives False with the type left NON_LO_SO.
        Try
            ' The reset comes first so that an empty string or a failure leaves no stale stacker
            ' type behind.
            infoIdentificazione.tipo_stacker = CLettoreBanconote.TIPI_DI_SCHEDE_STACKER.NON_LO_SO
            If Not ModuloUtility.IsEmpty(infoIdentificazione.sTipoStacker) Then
                Select Case infoIdentificazione.sTipoStacker
                    ' Only "SL STK 2" counts as an ARM stacker; any other non-empty string is
                    ' taken as Freescale.
                    Case "SL STK 2" 'con 41 cctalk.cDK_PRODUCT_TYPE_STACKER_30_VDC_
                        infoIdentificazione.tipo_stacker = CLettoreBanconote.TIPI_DI_SCHEDE_STACKER.SCHEDA_ARM
                    Case Else   'Siamo per difetto
                        infoIdentificazione.tipo_stacker = CLettoreBanconote.TIPI_DI_SCHEDE_STACKER.SCHEDA_FREESCALE
                End Select
                Return True
            End If
        Catch ex As Exception
            log.Ex("IdentificaStacker", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Queries the stacker through the reader's ccTalk tunnel in three steps: version, type, then
    ''' status. The version and type strings are cleared first, so a failed step leaves them empty.
    ''' esito is changed only on failure and is never set to OK here.
    ''' </summary>
    Private Function LeggiInfoDalloStacker(Optional ByRef esito As ModulePublic.CODICI_RESULT_COLLAUDO = ModulePublic.CODICI_RESULT_COLLAUDO.ERRORE) As Boolean
        Try
            Dim esito_com As CMyCCTalk.RISULTATO_COMUNICAZIONE
            infoIdentificazione.sTipoStacker = ""
            infoIdentificazione.sFwStacker = ""
            Dim sFW_stacker As String = ""
            Dim sTipo_stacker As String = ""
            ' The version and type reads wait 5000 and the status read waits 1000, passed as each
            ' call's third argument.
            If Not objLettore.Tx_CCTalk_Tunnel_Leggi_Versione_Stacker(sFW_stacker, esito_com, 5000) Then
                esito = ModulePublic.CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE_STACKER
                log.Err("Tx_CCTalk_Tunnel_Leggi_Versione_Stacker: res=" & esito_com.ToString)
                Return False
            End If
            ' Stored right after its read, so a later failure of the type read keeps the version
            ' already obtained.
            infoIdentificazione.sFwStacker = sFW_stacker
            If Not objLettore.Tx_CCTalk_Tunnel_Leggi_Tipo_Stacker(sTipo_stacker, esito_com, 5000) Then
                esito = ModulePublic.CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE_STACKER
                log.Err("Tx_CCTalk_Tunnel_Leggi_Tipo_Stacker: res=" & esito_com.ToString)
                Return False
            End If
            infoIdentificazione.sTipoStacker = sTipo_stacker
            log.Msg(String.Format("Stacker: {0}; {1}", sTipo_stacker, sFW_stacker), True)

            Dim sRisposta As String = ""
            ' The status reply is discarded; this call only checks that the stacker answers in
            ' normal mode.
            If Not objLettore.Tx_CCTalk_Tunnel_Leggi_Stato_Stacker(sRisposta, esito_com, 1000) Then
                ' No answer or a tunnel NACK is reported as ERR_STACKER_IN_MONITOR. Any other
                ' communication result returns False with esito left at its earlier value.
                If esito_com = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE_NESSUNA_RISPOSTA Or esito_com = CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE_NACK_TUNNEL Then esito = ModulePublic.CODICI_RESULT_COLLAUDO.ERR_STACKER_IN_MONITOR
                Return False
            End If
            Return True
        Catch ex As Exception
            log.Ex("LeggiInfoDalloStacker", ex)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Runs the full reader interrogation and fills the shared fields. The reads up to the pulse
    ''' timing are required: any of them failing returns False with ERR_COMUNICAZIONE. Statistics,
    ''' history and stacker reads are only logged when they fail.
    ''' </summary>
    Private Function LeggiInfoDalLettore(ByRef codice_ritorno As ModulePublic.CODICI_RESULT_COLLAUDO) As Boolean
        Try
            ' ERRORE is the default, so every early exit without a more specific code still
            ' reports a failure.
            codice_ritorno = ModulePublic.CODICI_RESULT_COLLAUDO.ERRORE
            ' All per-reader state is reset so that nothing carries over from a previously tested
            ' unit.
            info_lette_lettore = New CMyCCTalk.tInfoDispositivo
            flag_presenza_stacker_lettore = False
            sVersioneParametriBanconote_lettore = ""
            time_on_ms = 0
            time_off_ms = 0

            If Not objLettore.objCCTalk.Tx_Leggi_Info_Dispositivo(info_lette_lettore, CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE, False) Then
                codice_ritorno = ModulePublic.CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE
                log.Err("Tx_CCTalk_Leggi_Info_Lettore=false")
                Return False
            End If

            ' The stacker flag has to be read before identification, which uses it to choose
            ' between OryOne and BillyOne.
            If Not objLettore.Tx_CCTalk_Leggi_Parametro_Stacker_Presente(flag_presenza_stacker_lettore) Then
                codice_ritorno = ModulePublic.CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE
                log.Err("Tx_CCTalk_Leggi_Parametro_Stacker_Presente=false")
                Return False
            End If

            'Qui discrimino tra scheda ARM1 prima redazione o versione successiva
            If Not IdentificaLettoreDaScheda(codice_ritorno) Then
                ' codice_ritorno already holds the identification's own code (ABORT or
                ' ERR_IDENTIFICAZIONE_DISPOSITIVO), so it is passed up unchanged.
                log.Err("IdentificaLettoreDaScheda=false!")
                Return False
            End If

            ' Cleared before the read so that a failed read cannot leave a True from an earlier
            ' unit.
            infoIdentificazione.flagPresenzaMagnetico = False
            ' This value is needed later by VerificaSeBanconoteValidePerScheda to accept magnetic
            ' 2018 parameter files on ARM3.
            If Not objLettore.Tx_CCTalk_Leggi_Presenza_Magnetico(infoIdentificazione.flagPresenzaMagnetico) Then  'CMD_R202
                codice_ritorno = ModulePublic.CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE
                log.Err("Tx_CCTalk_Leggi_Presenza_Magnetico=false")
                Return False
            End If

            If Not objLettore.Tx_CCTalk_Leggi_Versione_Parametri_Banconote(sVersioneParametriBanconote_lettore, 0) Then   '(CMD=7)
                codice_ritorno = ModulePublic.CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE
                log.Err("Tx_CCTalk_Leggi_Info_Lettore=false")
                Return False
            End If

            If Not objLettore.Tx_CCTalk_Leggi_Parametro_Checksum_vs_Crc16(tipo_checksum_lettore) Then  'CMD_R202
                codice_ritorno = ModulePublic.CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE
                log.Err("Tx_CCTalk_Leggi_Parametro_Checksum_vs_Crc16=false")
                Return False
            End If

            ' Statistics are optional: a failure is logged and the sequence continues.
            If Not objLettore.Tx_CCTalk_Req_Statistiche_Errori Then
                log.Err("Tx_CCTalk_Req_Statistiche_Errori=false")
            End If
            Dim cont_accens As Long = 0
            ' History exists only on firmware flagged by identification. It is requested only
            ' after the power-on counter read succeeds; the counter value itself is not used
            ' further here.
            If infoIdentificazione.flagQuestaVersioneImplementaStorico Then
                If Not objLettore.Tx_CCTalk_Req_Contatore_Accensioni(cont_accens) Then
                    log.Err("Tx_CCTalk_Req_Contatore_Accensioni=false")
                Else
                    If Not objLettore.Tx_CCTalk_Req_Storico_Errori Then
                        log.Err("Tx_CCTalk_Req_Storico_Errori=false")
                    End If
                End If
            End If

            ' When the firmware supports pulse width, failing to read it is fatal; otherwise both
            ' times stay at zero.
            If infoIdentificazione.flagQuestaVersioneImplementaParamPulseWidth Then
                If Not objLettore.Tx_CCTalk_Leggi_Parametro_Durata_Impulso(time_on_ms, time_off_ms) Then  'CMD_241
                    codice_ritorno = ModulePublic.CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE
                    log.Err("Tx_CCTalk_Leggi_Parametro_Durata_Impulso=false")
                    Return False
                End If
            Else
                time_on_ms = 0
                time_off_ms = 0
            End If

            If flag_presenza_stacker_lettore Then
                ' A stacker failure changes codice_ritorno only long enough to log it, because the
                ' value is overwritten with OK below, so it never fails the reader identification.
                If Not LeggiInfoDalloStacker(codice_ritorno) Then log.Err("LeggiInfoDalloStacker: codice_ritorno=" & codice_ritorno.ToString)
            End If

            ' Builds one multi-line summary of everything read, logged in a single message.
            Dim sDebugInfo As String = ""
            With info_lette_lettore
                sDebugInfo &= "Manufacturer Id = " & .sManufacturerId & vbCrLf
                sDebugInfo &= "Equipment CategoryId = " & .sEquipCategoryId & vbCrLf
                sDebugInfo &= "Product Code = " & .sProductCode & vbCrLf
                sDebugInfo &= "Micro Serial Number = " & .sSerialNumber & vbCrLf
                sDebugInfo &= "Micro Fw Version = " & .sSoftwareRevision & vbCrLf
                sDebugInfo &= "Parametri Banconote = " & sVersioneParametriBanconote_lettore & vbCrLf
                sDebugInfo &= "Presenza Stacker = " & flag_presenza_stacker_lettore.ToString & vbCrLf
                sDebugInfo &= "Tipo Checksum = " & tipo_checksum_lettore.ToString & vbCrLf
                sDebugInfo &= "Scheda = " & infoIdentificazione.sSchedaFF08 & vbCrLf
                ' The enum is concatenated into the string, so the board type is logged as its
                ' numeric value.
                sDebugInfo &= "Tipo Scheda = " & infoIdentificazione.tipo_scheda
                log.Msg(sDebugInfo)
            End With

            codice_ritorno = ModulePublic.CODICI_RESULT_COLLAUDO.OK
            Return True
        Catch ex As Exception
            log.Ex("LeggiInfoDalLettore", ex)
            ' Any exception reports ERRORE, whatever code an earlier step had set.
            codice_ritorno = ModulePublic.CODICI_RESULT_COLLAUDO.ERRORE
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Checks the acquisition type of the banknote parameter set against the board. ARM1 accepts
    ''' only 2014 files, ARM1_DX only NON_LO_SO, ARM2 2014 or 2017, and ARM3 2014, 2017 or 2018. Any
    ''' other board type returns False.
    ''' </summary>
    Private Function VerificaSeBanconoteValidePerScheda(pb As FormLettoreProgrBanconote.tSetParametriBanconote, tipo_scheda As CLettoreBanconote.TIPI_DI_SCHEDE) As Boolean
        Try
            'In base al tipo di scheda identificato verifico che il tipo di acquisizione delle banconote sia valido
            Select Case tipo_scheda
                Case CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1
                    If pb.TipoAcquisizione <> FormLettoreProgrBanconote.tSetParametriBanconote.TIPO_ACQUISIZIONE.FILE_2014_PER_ARM1 Then Return False
                Case CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1_DX
                    If pb.TipoAcquisizione <> FormLettoreProgrBanconote.tSetParametriBanconote.TIPO_ACQUISIZIONE.NON_LO_SO Then Return False
                Case CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM2
                    If pb.TipoAcquisizione <> FormLettoreProgrBanconote.tSetParametriBanconote.TIPO_ACQUISIZIONE.FILE_2017_PER_ARM2 AndAlso pb.TipoAcquisizione <> FormLettoreProgrBanconote.tSetParametriBanconote.TIPO_ACQUISIZIONE.FILE_2014_PER_ARM1 Then Return False
                Case CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM3_MDB, CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM3_PULSE
                    Select Case pb.TipoAcquisizione
                        ' An empty Case: 2014 and 2017 files are accepted on ARM3 as they are.
                        Case FormLettoreProgrBanconote.tSetParametriBanconote.TIPO_ACQUISIZIONE.FILE_2014_PER_ARM1, FormLettoreProgrBanconote.tSetParametriBanconote.TIPO_ACQUISIZIONE.FILE_2017_PER_ARM2
                        Case FormLettoreProgrBanconote.tSetParametriBanconote.TIPO_ACQUISIZIONE.FILE_2018_PER_ARM3
                            ' The Return False after the colon belongs to the single-line If. For
                            ' example, a 2018 file with COM_MAGNETICO sensors on a reader whose
                            ' flagPresenzaMagnetico is False is logged and rejected; without
                            ' magnetic sensors it is accepted.
                            If pb.TipoSensori = FormLettoreProgrBanconote.tSetParametriBanconote.TIPO_SENSORI.COM_MAGNETICO AndAlso Not infoIdentificazione.flagPresenzaMagnetico Then log.Err(String.Format("TipoSensori={0}; flagPresenzaMagnetico={1}", pb.TipoSensori, infoIdentificazione.flagPresenzaMagnetico)) : Return False
                        Case Else
                            Return False
                    End Select
                Case Else
                    Return False
            End Select
            Return True
        Catch ex As Exception
            log.Ex("VerificaSeBanconoteValidePerDispositivo", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Checks the firmware file name against the board by the text from "rel" onward. ARM1_DX needs
    ''' rel1, ARM1 needs rel2, ARM2 needs relA3, and both ARM3 boards need relA4. The MDB board also
    ''' needs "MDB" in the name and the Pulse board must not have it.
    ''' </summary>
    Private Function VerificaSeNomeFileUpgValidoPerScheda(fname As String, tipo_scheda As CLettoreBanconote.TIPI_DI_SCHEDE) As Boolean
        Try
            Dim flagOk As Boolean = True
            Dim sVerSwPFile As String = ""
            log.Msg(String.Format("VerificaSeNomeFileUpgValidoPerScheda: fname={0}; tipo_scheda={1}", fname, tipo_scheda), True)
            ' InStr is 1-based and finds the first "rel". k>1 requires it after the first
            ' character, so a name that starts with "rel" yields an empty version and fails.
            ' Substring(k - 1) changes to a 0-based index: "LB_MDB_relA4.2" gives k=8 and
            ' "relA4.2".
            Dim k As Integer = InStr(fname, "rel")
            If k > 1 Then
                sVerSwPFile = fname.Substring(k - 1).Trim
            End If
            log.Msg(String.Format("VerificaSeNomeFileUpgValidoPerScheda: sVerSwPFile={0}", sVerSwPFile), True)
            If ModuloUtility.IsEmpty(sVerSwPFile) Then
                log.Err("VerificaSeNomeFileUpgValidoPerScheda: nome file upgrade non valido! fname=" & fname)
                Return False
            End If

            Select Case tipo_scheda
                Case CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1_DX
                    If sVerSwPFile Like "rel1*" = False Then flagOk = False
                Case CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1
                    If sVerSwPFile Like "rel2*" = False Then flagOk = False
                Case CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM2
                    If sVerSwPFile Like "relA3*" = False Then flagOk = False
                Case CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM3_MDB
                    If sVerSwPFile Like "relA4*" = False Then flagOk = False
                    ' Upper-casing the name makes the MDB test ignore case. That name passes for
                    ' ARM3_MDB and fails for ARM3_PULSE.
                    If fname.ToUpper Like "*MDB*" = False Then flagOk = False
                Case CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM3_PULSE
                    If sVerSwPFile Like "relA4*" = False Then flagOk = False
                    If fname.ToUpper Like "*MDB*" = True Then flagOk = False
                ' Unknown board types, including NON_LO_SO, are never compatible.
                Case Else
                    flagOk = False
            End Select

            If Not flagOk Then log.Err("VerificaSeNomeFileUpgValidoPerScheda: File upgrade non valido! fname=" & fname)
            Return flagOk

        Catch ex As Exception
            log.Ex("VerificaSeNomeFileUpgValidoPerScheda", ex)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Runs the compatibility checks for each enabled test phase, using the board and device found
    ''' by identification. Two switches, one per package and one global, each skip all checks with
    ''' OK. The first failing check sets ERR_FILES_NON_COMPATIBILI and returns False.
    ''' </summary>
    Private Function VerificaCompatibilita(ByRef esito As ModulePublic.CODICI_RESULT_COLLAUDO) As Boolean
        Try
            If pacchetto_selezionato.flag_enable_controlli_compatibility = False Then
                log.Msg("VerificaCompatibilita: Attenzione! flag_enable_controlli_compatibility=false", True)
                esito = ModulePublic.CODICI_RESULT_COLLAUDO.OK
                Return True
            End If

            If prmConfig.flag_enable_controlli_compatibility_all = False Then
                log.Msg("VerificaCompatibilita: Attenzione! flag_enable_controlli_compatibility_all=false", True)
                esito = ModulePublic.CODICI_RESULT_COLLAUDO.OK
                Return True
            End If

            If fase_abilitata(FASI_COLLAUDO.UPGRADE_MAIN) Then
                '=============================================================
                'Controllo compatibilita con scheda
                Dim fname As String = IO.Path.GetFileNameWithoutExtension(pacchetto_selezionato.fw_fname)
                If VerificaSeNomeFileUpgValidoPerScheda(fname, infoIdentificazione.tipo_scheda) = False Then
                    esito = ModulePublic.CODICI_RESULT_COLLAUDO.ERR_FILES_NON_COMPATIBILI
                    log.Err("VerificaCompatibilita: VerificaSeNomeFileUpgValidoPerScheda=false! fname=" & fname)
                    Return False
                End If
            End If

            ' The parameter check reads infoIdentificazione.flagPresenzaMagnetico, so the magnetic
            ' read in LeggiInfoDalLettore must already have run.
            If fase_abilitata(FASI_COLLAUDO.PROGRAM_BANCONOTE) Then
                If VerificaSeBanconoteValidePerScheda(pacchetto_selezionato.pb, infoIdentificazione.tipo_scheda) = False Then
                    esito = ModulePublic.CODICI_RESULT_COLLAUDO.ERR_FILES_NON_COMPATIBILI
                    log.Err("VerificaCompatibilita: VerificaSeBanconoteValidePerScheda=false")
                    Return False
                End If
            End If

            ' For a tunnel upgrade, ORY_ONE and NON_LO_SO pass. Any other device type, such as
            ' BILLY_ONE, is rejected as not compatible.
            If fase_abilitata(FASI_COLLAUDO.UPGRADE_TUNNEL) Then
                'Entro anche se non sa... non lo posso sapere se piazzo un lettore senza stacker.. scheda_originale
                If infoIdentificazione.tipo_dispositivo = ModulePublic.TIPO_DISPOSITIVO_LETTORE.ORY_ONE Then   'Solo se stacker c'e'
                Else
                    'Qui effettuo le verifiche a controlli di compatibilita per stacker piazzati su CPU originale, Billy o non so
                    If infoIdentificazione.tipo_dispositivo <> ModulePublic.TIPO_DISPOSITIVO_LETTORE.NON_LO_SO Then
                        '=============================================================
                        'Controllo compatibilita con tipo di banconote
                        esito = ModulePublic.CODICI_RESULT_COLLAUDO.ERR_FILES_NON_COMPATIBILI
                        log.Err("VerificaCompatibilita: VerificaSeBanconoteValidePerScheda=false")
                        Return False
                    End If
                End If
            End If

            log.Msg("VerificaCompatibilita: OK!", True)
            esito = ModulePublic.CODICI_RESULT_COLLAUDO.OK
            Return True

        Catch ex As Exception
            log.Ex("VerificaCompatibilita", ex)
            ' An exception reports ERRORE instead of leaving the caller's previous value.
            esito = ModulePublic.CODICI_RESULT_COLLAUDO.ERRORE
        End Try
        Return False
    End Function

End Class
