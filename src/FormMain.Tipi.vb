' Declares the data types the main form keeps: a record of what was identified on a connected
' device, the phases and states of its automaton, the operations a run can be limited to, a flash
' parameter map entry, automaton options and an upgrade package description. These types only hold
' data. The one behaviour is the reset of the identification record. None of the enums gives
' explicit values, so each member's number follows from its position.
Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

#Region "STRUTTURE DATI"

    Private Structure tInfoIdentificazione
        Dim flagInMonitor As Boolean 'FF08 supportata o no?
        Dim sSchedaFF08 As String 'se c'è FF08, scheda FF08 letta da lettore
        Dim tipo_scheda As CLettoreBanconote.TIPI_DI_SCHEDE
        Dim flagQuestaVersioneImplementaStorico As Boolean
        Dim flagQuestaVersioneImplementaParamPulseWidth As Boolean
        Dim flagQuestaVersioneImplementaPercentualeMaxCalibAF As Boolean
        Dim tipo_dispositivo As TIPO_DISPOSITIVO_LETTORE
        Dim sDescrizioneDispositivo As String

        Dim flagPresenzaMagnetico As Boolean 'True se presente modulo magnetico
        Dim tipo_stacker As CLettoreBanconote.TIPI_DI_SCHEDE_STACKER
        Dim sFwStacker As String
        Dim sTipoStacker As String

        ''' <summary>
        ''' Resets the record to its unknown state: strings become empty, capability flags False and
        ''' each type field NON_LO_SO. flagPresenzaMagnetico is not touched here, so it keeps
        ''' whatever value it had.
        ''' </summary>
        Public Sub Clear()
            sSchedaFF08 = ""
            sDescrizioneDispositivo = ""
            flagQuestaVersioneImplementaParamPulseWidth = False
            flagQuestaVersioneImplementaStorico = False
            flagQuestaVersioneImplementaPercentualeMaxCalibAF = False
            tipo_scheda = CLettoreBanconote.TIPI_DI_SCHEDE.NON_LO_SO
            tipo_dispositivo = TIPO_DISPOSITIVO_LETTORE.NON_LO_SO
            flagInMonitor = False
            tipo_stacker = CLettoreBanconote.TIPI_DI_SCHEDE_STACKER.NON_LO_SO
            sFwStacker = ""
            sTipoStacker = ""
        End Sub

    End Structure

    ''' <summary>
    ''' With implicit values, UPGRADE_MAIN is 0 and CAL_OTT_VELOCE is 7, so Numero_Fasi, declared
    ''' last, equals 8, the number of phases before it.
    ''' </summary>
    Private Enum FASI_COLLAUDO
        UPGRADE_MAIN
        UPGRADE_TUNNEL
        UPGRADE_PARAM_FLASH
        PROGRAM_BANCONOTE
        CALIBRAZIONE
        TEST_BANCONOTE
        LETTURA_PARAM_FLASH
        CAL_OTT_VELOCE
        Numero_Fasi
    End Enum

    ''' <summary>
    ''' Values run from 0 (BOOT) to 19 (FINE) in declaration order, so inserting a member shifts the
    ''' value of every later one.
    ''' </summary>
    Private Enum STATI_AUTOMA_MAIN
        BOOT
        IDLE
        START
        LEGGI_INFO_DISPOSITIVO
        RILEGGI_INFO_DOPO_UPGRADE
        UPGRADE_FW
        RESET_NUM_TENTATIVI_FRODE
        FIX_PARAMETRI_FLASH
        UPGRADE_FW_FINE
        CHIEDI_A_UTENTE_INPUT_PARAMETRI
        AGGIORNA_PARAMETRI_FLASH
        UPGRADE_FW_STACKER
        CALIBRAZIONE
        QUICK_VER_OTT
        SCRITTURA_DATI
        TEST_BANCONOTA
        LETTURA_PARAM_FLASH
        FINE_OK
        FINE_ERROR
        FINE
    End Enum

    ''' <summary>
    ''' COME_DA_PACCHETTO is value 0, so it is what an uninitialised variable of this type holds.
    ''' </summary>
    Public Enum TIPO_OPERAZIONE
        COME_DA_PACCHETTO
        SOLO_LETTURA_INFO
        SOLO_CALIBRAZIONE
        SOLO_TEST_BANCONOTE
        SOLO_LETTURA_FLASH
        SOLO_MODIFICA_PARAMETRI_DISPOSITIVO_BY_USER
        SOLO_CALIBRAZIONE_OTTICHE
    End Enum

    Private Structure tMappaParametri
        Dim indirizzo_hex_full As String
        Dim indirizzo_hex_parziale As String
        Dim num_byte As Integer
        Dim descrizione As String
        Dim dati() As Byte
    End Structure

    ''' <summary>
    ''' In a new instance flagAggiornaSempre is False, the Boolean default.
    ''' </summary>
    Public Structure tOpzioniAutoma
        Dim flagAggiornaSempre As Boolean
    End Structure

    'info pacchetto di upgrade
    Private Structure tPacchettoUpg
        Dim nome_dir As String
        Dim nome_da_visualizzare As String
        Dim note As String
        Dim fw_fname As String 'x FW main (mar, SAS e protocollo)
        Dim fw_stacker_fname_freescale As String 'x upg stacker per i nuovi dispositivi
        Dim fw_stacker_fname_arm As String 'x upg stacker per i nuovi dispositivi
        Dim pb As FormLettoreProgrBanconote.tSetParametriBanconote 'parametri x programmazione e calibrazione
        Dim flag_enable_controlli_compatibility As Boolean 'abilita o meno controlli compatibilita hw/fw
        Dim min_versione_sw As String 'versione minima sw in lettore

        Dim flag_en_calib_veloce_ottiche As Boolean
        Dim listaFileBanconoteDaNonProgrammare() As String
        ''' <summary>
        ''' Both array fields are Nothing in a new structure until assigned, and copying the
        ''' structure copies the array references, so the copies share the same arrays.
        ''' </summary>
        Dim fase_abilitata() As Boolean
    End Structure

#End Region

End Class
