' Maps a fixed set of phrase identifiers to user-interface text in Italian, English or French, and
' picks the text for the language currently selected. Callers pass a FRASI value to Traduci, which
' asks TraduciLingua for the text in lingua_impostata. TraduciLingua dispatches to one of three
' Select Case tables, and each table returns an empty string for any phrase it does not list. When
' the chosen language yields nothing, Traduci retries with LINGUA_DEFAULT, then trims the text and
' can change its letter case. GetLinguaDaStringa turns a language name such as "ENG" back into a
' LINGUE value, and the two module-level fields are the shared state read on every Traduci call.
Imports TeldeNor.ModulePublic

Module ModuleLanguage

    ''' <summary>
    ''' Fallback language for two cases: names that GetLinguaDaStringa cannot match, and phrases
    ''' that come back empty in Traduci. It has no As clause, so it is held as Object and converted
    ''' to LINGUE wherever it is assigned to lingua_impostata, returned as LINGUE or passed to
    ''' TraduciLingua. It is public and writable, so changing it alters both fallbacks at once.
    ''' </summary>
    Public LINGUA_DEFAULT = LINGUE.ITA 'Lingua di default
    ''' <summary>
    ''' Language read by every Traduci call, so setting this field is what switches the interface
    ''' text. It copies LINGUA_DEFAULT once, when the module is initialised, so a later change to
    ''' LINGUA_DEFAULT does not move it. Strings already returned by Traduci keep the language they
    ''' were produced in.
    ''' </summary>
    Public lingua_impostata As LINGUE = LINGUA_DEFAULT 'Lingua impostata
    
#Region "Frasi"
    ''' <summary>
    ''' Identifiers of every translatable phrase. Members take implicit values 0, 1, 2 and so on in
    ''' declaration order, and the translation tables match on the member, not the number. A new
    ''' phrase goes before num_campi and needs a Case in each Traduci_ function. If the Case is
    ''' missing, Traduci falls back to the Italian text or, if that is missing too, returns an empty
    ''' string. The blank lines and banner comments inside only group members and do not affect
    ''' values.
    ''' </summary>
    Public Enum FRASI
        OK
        ERRORE
        ANNULLA
        START
        FINE
        ESCI
        OPZIONI
        STRUMENTI
        IMPORT_FILES_MENU
        ESCI_MENU
        LANGUAGE_MENU
        LANGUAGE
        SET_PARAMETRI_LETTORE_MENU
        VERSION_CHECK_MENU
        BUTTON_LEGGI_INFO
        INFORMAZIONI_SU
        CALIBRAZIONE_FULL
        CALIBRAZIONE_PARZIALE
        TEST_BANCONOTE
        FILE_ELIMINA_MENU

        ERRORE_FILE_CONFIG
        ERRORE_FILE_CONFIG_CALIB
        ERRORE_IMPOSSIBILE_ESEGUIRE_APPLICAZIONE
        ERRORE_IMPOSSIBILE_CONTINUARE
        ERRORE_TIPO_DISPOSITIVO_NON_COMPATIBILE
        ERRORE_VERSIONE_PROGRAMMA_MINIMA_RICHIESTA

        AGGIORNAMENTO_FW
        AGGIORNAMENTO_BANCONOTE

        NOME_APPLICAZIONE
        OK_PER_CONTINUARE
        IMPORTAZIONE_OK
        IMPORTAZIONE_CHIEDI_SE_IMPORTARE_NUOVI_FILES 'Hai scaricato nuovi aggiornamenti dal sito?
        IMPORTAZIONE_OK_CHIEDI_SE_IMPORTARE_ALTRI_FILES 'Importazione effettuata con successo! Hai altri aggiornamenti da importare?
        ATTENDERE_PREGO
        SELEZIONA_TIPO_LETTORE
        MODIFICA_PARAMETRI_LETTORE
        SELEZIONA_PACCHETTO_SCARICATO
        VERIFICA_POSSESSO_CARTA_CAMPIONE_AA_0233

        ABILITA_TUTTI_MENU_STRUMENTI
        AGGIORNA_A_38400
        OPZIONI_AVANZATE
        ABILITA_LOG


        LIBERA_E_CHIUDI_LETTORE


        RICHIESTA_CONFERMA_LETTORE_CHIUSO_E_LIBERO
        RICHIESTA_CONFERMA_LETTORE_CHIUSO_CON_CARTA_INSERITA
        RICHIESTA_CONFERMA_INIZIO_CALIBRAZIONE_PARZIALE

        APRI_E_INSERISCI_CARTA
        INSERISCI_CARTA_E_CHIUDI
        ESTRAI_CARTA_CAMPIONE_E_CHIUDI
        RICHIUDI_IL_LETTORE_VUOTO


        TEST_IN_CORSO
        CALIBRAZIONE_OTTICHE_IN_CORSO
        CALIBRAZIONE_SENSORI_IN_CORSO
        CALIBRAZIONE_A_VUOTO_IN_CORSO
        SCRITTURA_DATI_IN_CORSO

        FINE_CALIBRAZIONE_OK

        'VerificaStato (Scegliere tipo bocca lettore) ed eseguire test banconote da registratore
        SCEGLI_IL_TIPO_DI_BOCCA_LETTORE_ARM1 'Scegliere la bocca d'ingresso del lettore
        ALLINEAMENTO_DX ' Inserimento banconote a destra
        ALLINEAMENTO_CX ' Inserimento banconote al centro
        CONTATORI
        LAST_BANCONOTA

        INSERIRE_BANCONOTE_NEL_LETTORE

        MODIFICA_PARAMETRI_PREMI_OK_PER_SALVARE

        VERIFICA_STATO_DISPOSITIVO_E_RIPROVA
        RICHIESTA_CONFERMA_ELIMINA_FILE_SELEZIONATO

        IMPOSTAZIONE_PULSE_WIDTH_SW5
        COLLEGARE_E_PREMERE_LEGGI_DATI
        '-------------------------------------------------------
        'ANTIFRODE 2017- MODELLI LETTORE ARM-1 (MASCHINETTE)
        '-------------------------------------------------------
        ANTI_FRODE
        HIGH_SENSIBILITY_AF
        LOW_SENSIBILITY_AF
        '------------------------------------------------
        'CALIBRAZIONE (MENU' CALIBRAZIONE) - ARM-1 MODELLI TAKE-IN
        '------------------------------------------------
        MENU_CALIBRAZIONE
        BANCONOTE
        BANCONOTE_HSEL
        BANCONOTE_LSEL
        ERRORE_BANCONOTE_SELEZIONATE
        SELEZIONA_BANCONOTE
        MEDIUM_SENSIBILITY_AF


        'STACKER (2017)
        STACKER_COMPATIBILITA_FILE
        ''' <summary>
        ''' Count sentinel, equal to the number of real phrases declared before it. No table has a
        ''' Case for it, so translating it gives an empty string in every language.
        ''' </summary>
        num_campi
    End Enum

    ''' <summary>
    ''' Languages the tables cover. GetLinguaDaStringa walks them by integer value from 0 up to
    ''' num_campi - 1. Each member's name, for example "FRA", is the exact text that function
    ''' matches against.
    ''' </summary>
    Public Enum LINGUE
        ITA
        ENG
        FRA
        ''' <summary>
        ''' Count sentinel, here 3, used as the loop bound in GetLinguaDaStringa. It is not a
        ''' language, and TraduciLingua sends it to its Case Else.
        ''' </summary>
        num_campi
    End Enum

    ''' <summary>
    ''' Letter-case treatment Traduci applies after trimming. AS_IT_IS is the default and leaves the
    ''' table text as it is apart from the trim.
    ''' </summary>
    Public Enum OPZIONI_TRADUCI_FRASE
        TUTTO_MAIUSCOLO
        TUTTO_MINUSCOLO
        PRIMA_LETTERA_MAIUSCOLA
        AS_IT_IS
    End Enum

#End Region

#Region "Traduzione"
    ''' <summary>
    ''' Italian table, which also serves as the fallback: with LINGUA_DEFAULT set to ITA, Traduci
    ''' returns this function's text whenever the selected language has none. A phrase missing both
    ''' here and in the selected language ends up as an empty string.
    ''' </summary>
    Private Function Traduci_ITA(ByVal frase As FRASI) As String
        Select Case frase
            Case FRASI.OK
                Return "Ok"
            Case FRASI.ERRORE
                Return "Errore"
            Case FRASI.ANNULLA
                Return "Annulla"

            Case FRASI.ERRORE_FILE_CONFIG
                Return "File di configurazione non valido!"
            Case FRASI.ERRORE_FILE_CONFIG_CALIB
                Return "File di configurazione calibrazione non valido!"

            Case FRASI.NOME_APPLICAZIONE
                Return "BRATEVIA - AGGIORNAMENTO LETTORE BANCONOTE"
            Case FRASI.ERRORE_IMPOSSIBILE_ESEGUIRE_APPLICAZIONE
                Return "Impossibile proseguire!"
            Case FRASI.OK_PER_CONTINUARE
                Return "Confermi? Premere OK per continuare, ANNULLA per terminare"
            Case FRASI.IMPORTAZIONE_OK
                Return "OK! Importazione effettuata!"
            Case FRASI.IMPORTAZIONE_CHIEDI_SE_IMPORTARE_NUOVI_FILES
                Return "Hai scaricato nuovi aggiornamenti dal sito?"
            Case FRASI.IMPORTAZIONE_OK_CHIEDI_SE_IMPORTARE_ALTRI_FILES
                Return "Importazione effettuata! Hai altri aggiornamenti da importare?"
            Case FRASI.START
                Return "Aggiorna"
            Case FRASI.OPZIONI
                Return "Opzioni"
            Case FRASI.ATTENDERE_PREGO
                Return "Attendere..."
            Case FRASI.STRUMENTI
                Return "Strumenti"
            Case FRASI.ERRORE_TIPO_DISPOSITIVO_NON_COMPATIBILE
                Return "L'aggiornamento selezionato non è compatibile con il dispositivo"
            Case FRASI.AGGIORNAMENTO_BANCONOTE
                Return "Aggiornamento Dati Banconote"
            Case FRASI.AGGIORNAMENTO_FW
                Return "Aggiornamento Fw"
            Case FRASI.FINE
                Return "Fine"
            Case FRASI.SELEZIONA_TIPO_LETTORE
                Return "Selezionare il tipo di lettore"
            Case FRASI.MODIFICA_PARAMETRI_LETTORE
                Return "Modifica parametri lettore"
            Case FRASI.ERRORE_VERSIONE_PROGRAMMA_MINIMA_RICHIESTA
                ' $1 and $2 are placeholders left in the text, the current version first and the
                ' minimum version second. Traduci returns them unchanged, so the caller has to
                ' replace them.
                Return "L'aggiornamento selezionato non è compatibile con questa versione del programma!" & vbNewLine &
                       "La versione attuale è v.$1." & vbNewLine &
                       "La versione minima richiesta è v.$2"
            Case FRASI.ESCI_MENU
                Return "Esci"
            Case FRASI.IMPORT_FILES_MENU
                Return "Importazione file..."
            Case FRASI.LANGUAGE_MENU
                Return "Lingua..."
            Case FRASI.LANGUAGE
                Return "Lingua"
            Case FRASI.SET_PARAMETRI_LETTORE_MENU
                Return "Configura parametri lettore..."
            Case FRASI.VERSION_CHECK_MENU
                Return "Leggi dati da dispositivo"
            Case FRASI.BUTTON_LEGGI_INFO
                Return "Leggi dati"
            Case FRASI.INFORMAZIONI_SU
                Return "Informazioni su"
            Case FRASI.SELEZIONA_PACCHETTO_SCARICATO
                Return "Selezionare il file scaricato"
            Case FRASI.VERIFICA_POSSESSO_CARTA_CAMPIONE_AA_0233
                Return "Prima di proseguire, assicurati di avere la CARTA CAMPIONE DI CALIBRAZIONE"
            Case FRASI.ERRORE_IMPOSSIBILE_CONTINUARE
                Return "Impossibile proseguire!"

            Case FRASI.ABILITA_TUTTI_MENU_STRUMENTI
                Return "Abilita funzionalità avanzate"
            Case FRASI.AGGIORNA_A_38400
                Return "Aggiornamento Fw: Aggiorna ad alta velocità (baud=38400)"
            Case FRASI.OPZIONI_AVANZATE
                Return "Opzioni avanzate"
            Case FRASI.ABILITA_LOG
                Return "Debug: Abilita log su file"

            Case FRASI.RICHIESTA_CONFERMA_LETTORE_CHIUSO_CON_CARTA_INSERITA
                ' These calibration prompts are stored in capitals. Only the TUTTO_MINUSCOLO or
                ' PRIMA_LETTERA_MAIUSCOLA options of Traduci give them in mixed case.
                Return "PRIMA DI CONTINUARE, ASSICURARSI CHE IL LETTORE SIA BEN CHIUSO, CON LA CARTA DI CALIBRAZIONE BEN POSIZIONATA"
            Case FRASI.RICHIESTA_CONFERMA_LETTORE_CHIUSO_E_LIBERO
                Return "PRIMA DI CONTINUARE, ASSICURARSI CHE IL LETTORE SIA BEN CHIUSO, SENZA LA CARTA DI CALIBRAZIONE"
            Case FRASI.RICHIESTA_CONFERMA_INIZIO_CALIBRAZIONE_PARZIALE
                Return "PRIMA DI CONTINUARE, ASSICURARSI CHE IL LETTORE SIA LIBERO E BEN CHIUSO"
            Case FRASI.TEST_IN_CORSO
                Return "TEST IN CORSO..."
            Case FRASI.LIBERA_E_CHIUDI_LETTORE
                Return "LIBERARE IL LETTORE O CONTROLLARE CHE SIA CHIUSO"
            Case FRASI.CALIBRAZIONE_OTTICHE_IN_CORSO
                Return "CALIBRAZIONE OTTICHE..."
            Case FRASI.APRI_E_INSERISCI_CARTA
                Return "APRIRE IL LETTORE, INSERIRE LA CARTA CAMPIONE E RICHIUDERE IL LETTORE"
            Case FRASI.INSERISCI_CARTA_E_CHIUDI
                Return "INSERIRE LA CARTA CAMPIONE E RICHIUDERE IL LETTORE"
            Case FRASI.CALIBRAZIONE_SENSORI_IN_CORSO
                Return "CALIBRAZIONE SENSORI: ATTENDERE..."
            Case FRASI.ESTRAI_CARTA_CAMPIONE_E_CHIUDI
                Return "ESTRARRE CARTA CAMPIONE E RICHIUDERE IL LETTORE"
            Case FRASI.RICHIUDI_IL_LETTORE_VUOTO
                Return "RICHIUDI IL LETTORE VUOTO"
            Case FRASI.CALIBRAZIONE_A_VUOTO_IN_CORSO
                Return "CALIBRAZIONE A VUOTO: ATTENDERE..."
            Case FRASI.SCRITTURA_DATI_IN_CORSO
                Return "SCRITTURA DATI..."
            Case FRASI.FINE_CALIBRAZIONE_OK
                Return "CALIBRAZIONE TERMINATA: OK"
            Case FRASI.CALIBRAZIONE_FULL
                Return "Calibrazione completa (con carta di calibrazione)"
            Case FRASI.CALIBRAZIONE_PARZIALE
                Return "Calibrazione parziale"
            Case FRASI.SCEGLI_IL_TIPO_DI_BOCCA_LETTORE_ARM1
                Return "SELEZIONARE IL MODELLO DI LETTORE E PREMERE OK"
            Case FRASI.ALLINEAMENTO_DX
                Return "ALLINEAMENTO BANCONOTE A DESTRA"
            Case FRASI.ALLINEAMENTO_CX
                Return "INSERIMENTO CENTRALE BANCONOTE"
            Case FRASI.TEST_BANCONOTE
                Return "Test Banconote"
            Case FRASI.CONTATORI
                Return "Contatori"
            Case FRASI.LAST_BANCONOTA
                Return "Ultima banconota accettata"
            Case FRASI.ESCI
                Return "Esci"
            Case FRASI.INSERIRE_BANCONOTE_NEL_LETTORE
                Return "Inserire banconote nel lettore"
            Case FRASI.MODIFICA_PARAMETRI_PREMI_OK_PER_SALVARE
                ' Multi-line texts join their parts with vbNewLine. Trim in Traduci removes only
                ' leading and trailing white space, so the inner line breaks survive, while the
                ' case options apply to every line.
                Return "Premere OK per modificare il lettore con queste impostazioni;" & vbNewLine &
                       "premere ANNULLA per uscire senza modifiche."
            Case FRASI.VERIFICA_STATO_DISPOSITIVO_E_RIPROVA
                Return "Impossibile completare l'operazione! Verificare lo stato del dispositivo." &
                        " Il dispositivo deve essere correttamente chiuso e avere le ottiche libere."
            Case FRASI.FILE_ELIMINA_MENU
                Return "Elimina file selezionato"
            Case FRASI.RICHIESTA_CONFERMA_ELIMINA_FILE_SELEZIONATO
                ' The single placeholder $1 sits on its own line, between the question and the
                ' OK/ANNULLA hint. The caller substitutes it; Traduci does not.
                Return "Confermi di voler eliminare il file" & vbNewLine &
                       "$1 ?" & vbNewLine &
                       "Premere OK per continuare, ANNULLA per terminare"
            Case FRASI.IMPOSTAZIONE_PULSE_WIDTH_SW5
                Return "Durata impulsi (dip.switch 5=ON)"
            Case FRASI.COLLEGARE_E_PREMERE_LEGGI_DATI
                Return "Collegare il lettore e premere il pulsante LEGGI DATI"
            'ANTI FRODE
            Case FRASI.ANTI_FRODE
                Return "Anti-frode"
            Case FRASI.HIGH_SENSIBILITY_AF
                Return "Sensibilità ALTA"
            Case FRASI.LOW_SENSIBILITY_AF
                Return "Sensibilità BASSA"
            Case FRASI.MEDIUM_SENSIBILITY_AF
                Return "Sensibilità MEDIA"
            'Calibrazione (Menu')
            Case FRASI.MENU_CALIBRAZIONE
                Return "Calibrazione"
            Case FRASI.BANCONOTE
                Return "Banconote"
            Case FRASI.BANCONOTE_HSEL
                Return "Banconote (alta sicurezza - SW6 ON)"
            Case FRASI.BANCONOTE_LSEL
                Return "Banconote (sicurezza standard - SW6 OFF)"
            Case FRASI.ERRORE_BANCONOTE_SELEZIONATE
                Return "Non hai selezionato nessuna banconota!"
            Case FRASI.SELEZIONA_BANCONOTE
                Return "Lista banconote: togli la spunta alle banconote che NON vuoi programmare"
            Case FRASI.STACKER_COMPATIBILITA_FILE
                Return "Scheda Stacker: l'aggiornamento selezionato non è compatibile con questa scheda stacker. Aggiornamento Stacker non eseguito."
            ' Reached for num_campi and for any phrase this table omits. The empty string is the
            ' signal Traduci uses to retry in LINGUA_DEFAULT.
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' English table, used when lingua_impostata is ENG. A phrase left out here falls to Case Else,
    ''' and Traduci then shows the Italian text instead of an empty label.
    ''' </summary>
    Private Function Traduci_ENG(ByVal frase As FRASI) As String
        Select Case frase
            Case FRASI.OK
                Return "Ok"
            Case FRASI.ERRORE
                Return "Error"
            Case FRASI.ANNULLA
                Return "Cancel"
            Case FRASI.ERRORE_FILE_CONFIG
                Return "Configuration file not valid!"
            Case FRASI.ERRORE_FILE_CONFIG_CALIB
                Return "Configuration file not valid! (Calibration)"
            Case FRASI.NOME_APPLICAZIONE
                Return "BRATEVIA - UPGRADER"
            Case FRASI.ERRORE_IMPOSSIBILE_ESEGUIRE_APPLICAZIONE
                Return "Unable to run the application!"
            Case FRASI.OK_PER_CONTINUARE
                Return "Click OK to go on; Click CANCEL to quit"
            Case FRASI.IMPORTAZIONE_OK
                Return "OK: Files have been imported!"
            Case FRASI.IMPORTAZIONE_CHIEDI_SE_IMPORTARE_NUOVI_FILES
                Return "Have you downloaded new files?"
            Case FRASI.IMPORTAZIONE_OK_CHIEDI_SE_IMPORTARE_ALTRI_FILES
                Return "Ok, selected files imported! Have you other files to be imported?"
            Case FRASI.START
                Return "Start"
            Case FRASI.OPZIONI
                Return "Options"
            Case FRASI.ATTENDERE_PREGO
                Return "Please wait..."
            Case FRASI.STRUMENTI
                Return "Tools"
            Case FRASI.ERRORE_TIPO_DISPOSITIVO_NON_COMPATIBILE
                Return "The selected files are not valid for this device!"
            Case FRASI.AGGIORNAMENTO_BANCONOTE
                Return "Data Update"
            Case FRASI.AGGIORNAMENTO_FW
                Return "Fw Update"
            Case FRASI.FINE
                Return "End"
            Case FRASI.SELEZIONA_TIPO_LETTORE
                Return "Select the desired device"
            Case FRASI.MODIFICA_PARAMETRI_LETTORE
                Return "Set device parameters"
            Case FRASI.ERRORE_VERSIONE_PROGRAMMA_MINIMA_RICHIESTA
                ' Same $1 and $2 placeholders as the Italian text, in the same order, so the same
                ' values fit each language's text.
                Return "The selected files cannot be used with this version of the program!" & vbNewLine &
                       "This version is v.$1." & vbNewLine &
                       "The minimum required version is v.$2"
            Case FRASI.ESCI_MENU
                Return "Exit"
            Case FRASI.IMPORT_FILES_MENU
                Return "Import files..."
            Case FRASI.LANGUAGE_MENU
                Return "Language..."
            Case FRASI.LANGUAGE
                Return "Language"
            Case FRASI.SET_PARAMETRI_LETTORE_MENU
                Return "Set device parameters..."
            Case FRASI.VERSION_CHECK_MENU
                Return "Read data from device"
            Case FRASI.BUTTON_LEGGI_INFO
                Return "Read data"
            Case FRASI.SELEZIONA_PACCHETTO_SCARICATO
                Return "Select the downloaded file"
            Case FRASI.INFORMAZIONI_SU
                Return "About"
            Case FRASI.VERIFICA_POSSESSO_CARTA_CAMPIONE_AA_0233
                Return "Pay attention! In order to calibrate, you need to have the Calibration Card"
            Case FRASI.ERRORE_IMPOSSIBILE_CONTINUARE
                Return "Unable to continue!"
            Case FRASI.ABILITA_TUTTI_MENU_STRUMENTI
                Return "Enable advanced functionalities"
            Case FRASI.AGGIORNA_A_38400
                Return "Fw Update: Enable high speed (baud=38400)"
            Case FRASI.OPZIONI_AVANZATE
                Return "Advanced"
            Case FRASI.ABILITA_LOG
                Return "Debug: Enable log files"
            'CALIBRAZIONE
            Case FRASI.RICHIESTA_CONFERMA_LETTORE_CHIUSO_CON_CARTA_INSERITA
                Return "BEFORE GOING ON, PLEASE BE SURE THAT THE DEVICE IS PROPERLY CLOSED AND LOCKED, AND THE CALIBRATION CARD IS WELL INSERTED"
            Case FRASI.RICHIESTA_CONFERMA_LETTORE_CHIUSO_E_LIBERO
                Return "BEFORE GOING ON, PLEASE BE SURE THAT THE DEVICE IS PROPERLY CLOSED AND LOCKED, AND EMPTY (WITHOUT THE CALIBRATION CARD)"
            Case FRASI.RICHIESTA_CONFERMA_INIZIO_CALIBRAZIONE_PARZIALE
                Return "BEFORE GOING ON, PLEASE BE SURE THAT THE DEVICE IS PROPERLY CLOSED AND EMPTY"
            Case FRASI.TEST_IN_CORSO
                Return "TEST RUNNING..."
            Case FRASI.LIBERA_E_CHIUDI_LETTORE
                Return "TAKE THE CALIBRATION CARD OFF AND CLOSE THE DEVICE"
            Case FRASI.CALIBRAZIONE_OTTICHE_IN_CORSO
                Return "CALIBRATION IN PROCESS... (OPTO)"
            Case FRASI.APRI_E_INSERISCI_CARTA
                Return "OPEN, INSERT THE CALIBRATION CARD AND CLOSE THE DEVICE"
            Case FRASI.INSERISCI_CARTA_E_CHIUDI
                Return "INSERT THE CALIBRATION CARD AND CLOSE THE DEVICE"
            Case FRASI.CALIBRAZIONE_SENSORI_IN_CORSO
                Return "CALIBRATION IN PROCESS... (SENSORS)"
            Case FRASI.ESTRAI_CARTA_CAMPIONE_E_CHIUDI
                Return "TAKE THE CALIBRATION CARD OFF AND CLOSE THE DEVICE"
            Case FRASI.RICHIUDI_IL_LETTORE_VUOTO
                Return "CLOSE THE DEVICE WITHOUT THE CARD"
            Case FRASI.CALIBRAZIONE_A_VUOTO_IN_CORSO
                Return "CALIBRATION IN PROCESS..."
            Case FRASI.SCRITTURA_DATI_IN_CORSO
                Return "DATA WRITING..."
            Case FRASI.FINE_CALIBRAZIONE_OK
                Return "END! CALIBRATION OK"
            Case FRASI.CALIBRAZIONE_FULL
                Return "Full Calibration (with calibration card)"
            Case FRASI.CALIBRAZIONE_PARZIALE
                Return "Partial Calibration"
            Case FRASI.TEST_BANCONOTE
                Return "Banknotes Validation Test"
            Case FRASI.CONTATORI
                Return "Counters"
            Case FRASI.LAST_BANCONOTA
                Return "Last valid banknote"
            Case FRASI.ESCI
                Return "Close"
            'VerificaStato (Scegliere tipo bocca lettore) ed eseguire test banconote da registratore
            Case FRASI.SCEGLI_IL_TIPO_DI_BOCCA_LETTORE_ARM1
                Return "SELECT YOUR DEVICE MODEL AND PRESS OK"
            Case FRASI.ALLINEAMENTO_DX ' Inserimento banconote a destra
                Return "BANKNOTES RIGHT ALIGNMENT"
            Case FRASI.ALLINEAMENTO_CX ' Inserimento banconote al centro
                Return "BANKNOTES CENTRAL ALIGNMENT"
            Case FRASI.INSERIRE_BANCONOTE_NEL_LETTORE
                Return "Insert banknotes to be validated"
            Case FRASI.MODIFICA_PARAMETRI_PREMI_OK_PER_SALVARE
                Return "Press OK to apply the new settings." & vbNewLine &
                       "Press CANCEL to quit without saving any changes."
            Case FRASI.VERIFICA_STATO_DISPOSITIVO_E_RIPROVA
                Return "Unable to complete the operation. The device is in an invalid status." &
                        " Please be sure that the device is properly closed and locked."
            Case FRASI.FILE_ELIMINA_MENU
                Return "Delete selected files"
            Case FRASI.RICHIESTA_CONFERMA_ELIMINA_FILE_SELEZIONATO
                Return "You are going to delete the selected file" & vbNewLine &
                       "$1" & vbNewLine &
                       "Click OK to confirm and go on; Click CANCEL to quit"
            Case FRASI.IMPOSTAZIONE_PULSE_WIDTH_SW5
                Return "Pulse width (Dip Switch 5 ON)"
            Case FRASI.COLLEGARE_E_PREMERE_LEGGI_DATI
                Return "Connect your device and press READ DATA button"
            'ANTI FRODE
            Case FRASI.ANTI_FRODE
                Return "Anti-fraud"
            Case FRASI.HIGH_SENSIBILITY_AF
                Return "HIGH sensibility"
            Case FRASI.LOW_SENSIBILITY_AF
                Return "LOW sensibility"
            Case FRASI.MEDIUM_SENSIBILITY_AF
                ' Trim in Traduci removes the trailing space in this string, so callers receive
                ' "MEDIUM sensibility".
                Return "MEDIUM sensibility "
            'Calibrazione (Menu')
            Case FRASI.MENU_CALIBRAZIONE
                Return "Calibration"
            Case FRASI.BANCONOTE
                Return "Banknotes"
            Case FRASI.BANCONOTE_HSEL
                Return "Banknotes in high security mode (SW6 ON)"
            Case FRASI.BANCONOTE_LSEL
                Return "Banknotes in standard security mode (SW6 OFF)"
            Case FRASI.ERRORE_BANCONOTE_SELEZIONATE
                Return "Invalid banknotes selection!"
            Case FRASI.SELEZIONA_BANCONOTE
                Return "Uncheck the banknotes you want to remove. Press OK to confirm and go on."
            Case FRASI.STACKER_COMPATIBILITA_FILE
                Return "Stacker: The stacker firmware will not be updated. The selected files are not compatible for this hardware."
            ' An empty result here makes Traduci fall back to the Italian text.
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' French table, used when lingua_impostata is FRA. It follows the same contract as the other
    ''' two and returns an empty string for anything it does not list.
    ''' </summary>
    Private Function Traduci_FRA(ByVal frase As FRASI) As String
        Select Case frase
            Case FRASI.OK
                Return "Ok"
            Case FRASI.ERRORE
                Return "Erreur"
            Case FRASI.ANNULLA
                Return "Annuler"
            Case FRASI.ERRORE_FILE_CONFIG
                Return "Fichier de configuration incorrect!"
            Case FRASI.ERRORE_FILE_CONFIG_CALIB
                Return "Fichier de configuration incorrect! (Calibration)"
            Case FRASI.NOME_APPLICAZIONE
                Return "BRATEVIA - MISE à JOUR"
            Case FRASI.ERRORE_IMPOSSIBILE_ESEGUIRE_APPLICAZIONE
                Return "Impossible procèsser l'application!"
            Case FRASI.OK_PER_CONTINUARE
                Return "Pressez OK pour poursuivre; pressez ANNULER pour quitter"
            Case FRASI.IMPORTAZIONE_OK
                Return "OK: fichiers importés!"
            Case FRASI.IMPORTAZIONE_CHIEDI_SE_IMPORTARE_NUOVI_FILES
                Return "Avez vous importé des nouvelles fichiers?"
            Case FRASI.IMPORTAZIONE_OK_CHIEDI_SE_IMPORTARE_ALTRI_FILES
                Return "Ok, les fichiers sèlectionnés ont été importés! Y a-t-il d'autres fichiers à importer?"
            Case FRASI.START
                Return "Dèmarrer"
            Case FRASI.OPZIONI
                Return "Options"
            Case FRASI.ATTENDERE_PREGO
                Return "Attendez s.vp.p. ..."
            Case FRASI.STRUMENTI
                Return "Outils"
            Case FRASI.ERRORE_TIPO_DISPOSITIVO_NON_COMPATIBILE
                Return "Les fichiers choisis ne snt pas valides pour ce dispositif!"
            Case FRASI.AGGIORNAMENTO_BANCONOTE
                Return "Mise à jour des billets"
            Case FRASI.AGGIORNAMENTO_FW
                Return "Mise à jour du firmware"
            Case FRASI.FINE
                Return "Fin"
            Case FRASI.SELEZIONA_TIPO_LETTORE
                Return "Sèlectionnez le modèle de lecteur"
            Case FRASI.MODIFICA_PARAMETRI_LETTORE
                Return "Sèlectionnez les paramètres du lecteur"
            ' Placeholders in the same order as the Italian and English texts, current version as
            ' $1 and minimum version as $2.
            Case FRASI.ERRORE_VERSIONE_PROGRAMMA_MINIMA_RICHIESTA
                Return "Les fichiers sèlectionnés ne sont pas utilizables par la prèsente version du logiciel!" & vbNewLine &
                       "La version prèsente est v.$1." & vbNewLine &
                       "Version minimale requise: v.$2"
            Case FRASI.ESCI_MENU
                Return "Sortie"
            Case FRASI.IMPORT_FILES_MENU
                Return "Importer fichiers..."
            Case FRASI.LANGUAGE_MENU
                Return "Menu Langues..."
            Case FRASI.LANGUAGE
                Return "Langue"
            Case FRASI.SET_PARAMETRI_LETTORE_MENU
                Return "Configurer le paramètres..."
            Case FRASI.VERSION_CHECK_MENU
                Return "Lire donnés du menu"
            Case FRASI.BUTTON_LEGGI_INFO
                Return "Lire donnés"
            Case FRASI.SELEZIONA_PACCHETTO_SCARICATO
                Return "Sèlectionner le fichier à télécharger"
            Case FRASI.INFORMAZIONI_SU
                Return "Infos"
            Case FRASI.VERIFICA_POSSESSO_CARTA_CAMPIONE_AA_0233
                Return "Pay attention! In order to calibrate, you need to have the Calibration Card"
            Case FRASI.ERRORE_IMPOSSIBILE_CONTINUARE
                Return "Unable to continue!"
            Case FRASI.ABILITA_TUTTI_MENU_STRUMENTI
                Return "Enable advanced functionalities"
            Case FRASI.AGGIORNA_A_38400
                Return "Fw Upgrade: Enable high speed (baud=38400)"
            Case FRASI.OPZIONI_AVANZATE
                Return "Advanced"
            Case FRASI.ABILITA_LOG
                Return "Debug: Enable log files"
            'CALIBRAZIONE
            Case FRASI.RICHIESTA_CONFERMA_LETTORE_CHIUSO_CON_CARTA_INSERITA
                Return "S.V.P. ASSUREZ-VOUS QUE LE LECTEUR EST BIEN FERME' ET QUE LA CARTE DE CALIBRATION EST POSITIONNEE"
            Case FRASI.RICHIESTA_CONFERMA_LETTORE_CHIUSO_E_LIBERO
                Return "S.V.P. ASSUREZ-VOUS QUE LE LECTEUR EST BIEN FERME' ET VIDE (PAS DE CARTE A' L'INTERIEUR"
            Case FRASI.RICHIESTA_CONFERMA_INIZIO_CALIBRAZIONE_PARZIALE
                Return "S.V.P. ASSUREZ-VOUS QUE LE LECTEUR EST BIEN FERME' ET VIDE"
            Case FRASI.TEST_IN_CORSO
                Return "ESSAI EN COURS..."
            Case FRASI.LIBERA_E_CHIUDI_LETTORE
                Return "ENLEVEZ LA CARTE DE CALIBRATION (VIDEZ LE LECTEUR) OU VERIFIEZ FERMETURE"
            Case FRASI.CALIBRAZIONE_OTTICHE_IN_CORSO
                Return "CALIBRATION EN COURS... (OPTO)"
            Case FRASI.APRI_E_INSERISCI_CARTA
                Return "OUVRIR LE LECTEUR ET POSITIONNER LA CARTE DE CALIBRATION"
            Case FRASI.INSERISCI_CARTA_E_CHIUDI
                Return "POSITIONNER LA CARTE DE CALIBRATION ET FERMER LE LECTEUR"
            Case FRASI.CALIBRAZIONE_SENSORI_IN_CORSO
                Return "CALIBRATION EN COURS... (SENSEURS)"
            Case FRASI.ESTRAI_CARTA_CAMPIONE_E_CHIUDI
                Return "ENLEVEZ LA CARTE DE CALIBRATION ET FERMEZ LE LECTEUR"
            Case FRASI.RICHIUDI_IL_LETTORE_VUOTO
                Return "FERMEZ LE LECTEUR VIDE (SANS CARTE)"
            Case FRASI.CALIBRAZIONE_A_VUOTO_IN_CORSO
                Return "CALIBRATION EN COURS..."
            Case FRASI.SCRITTURA_DATI_IN_CORSO
                Return "ECRITURE DES DONNEES..."
            Case FRASI.FINE_CALIBRAZIONE_OK
                Return "FIN! CALIBRATION OK"
            Case FRASI.CALIBRAZIONE_FULL
                Return "Calibration complète (carte de calibration requise)"
            Case FRASI.CALIBRAZIONE_PARZIALE
                Return "Calibration Partiale"
            Case FRASI.TEST_BANCONOTE
                Return "Essai Validation Billets"
            Case FRASI.CONTATORI
                Return "Compteurs"
            Case FRASI.LAST_BANCONOTA
                Return "Dernier billet valide"
            Case FRASI.ESCI
                Return "Sortie"
            'VerificaStato (Scegliere tipo bocca lettore) ed eseguire test banconote da registratore
            Case FRASI.SCEGLI_IL_TIPO_DI_BOCCA_LETTORE_ARM1
                Return "CHOISISSEZ VOTRE MODELE ET APPURYEZ SUR OK"
            Case FRASI.ALLINEAMENTO_DX
                Return "INTRODUCTION DES BILLETS A' DROITE"
            Case FRASI.ALLINEAMENTO_CX
                Return "INTRODUCTION DES BILLETS SUR L'AXE"
            Case FRASI.INSERIRE_BANCONOTE_NEL_LETTORE
                Return "Insérez les billets à processer"
            Case FRASI.MODIFICA_PARAMETRI_PREMI_OK_PER_SALVARE
                Return "Appuyez sur OK pour activer les nouveaux paramètres." & vbNewLine &
                       "Appuyez sur ANNULER pour quitter sans sauver les modifs."
            Case FRASI.VERIFICA_STATO_DISPOSITIVO_E_RIPROVA
                Return "Impossible d'achever l'operation. Le dispositif se trouve en condition imvalide." &
                        " S.v.p. assurez-vous que le lecteur est bien fermé."
            Case FRASI.FILE_ELIMINA_MENU
                Return "Ratez les fichiers sélectionnés"
            Case FRASI.RICHIESTA_CONFERMA_ELIMINA_FILE_SELEZIONATO
                ' $1 here too is kept by Traduci for the caller to fill in.
                Return "Vous allez supprimer les fichiers sélectionnés" & vbNewLine &
                       "$1" & vbNewLine &
                       "Appuyez sur OK pour confirmer et poursuivre; Appuyez sur ANNULER pour quitter"
            Case FRASI.IMPOSTAZIONE_PULSE_WIDTH_SW5
                Return "Largeur de l'impulsion (Dip Switch 5 = ON)"
            Case FRASI.COLLEGARE_E_PREMERE_LEGGI_DATI
                Return "Branchez le dispositif et appuyez sur le bouton LIRE DONNEES"
            'ANTI FRODE
            Case FRASI.ANTI_FRODE
                Return "Antifraude"
            Case FRASI.HIGH_SENSIBILITY_AF
                Return "HAUTE sensibilité"
            Case FRASI.LOW_SENSIBILITY_AF
                Return "FAIBLE (standard) sensibilité"
            Case FRASI.MEDIUM_SENSIBILITY_AF
                ' Trim in Traduci removes this trailing space, as with the English entry.
                Return "MOYENNE sensibilité "
            'Calibrazione (Menu')
            Case FRASI.MENU_CALIBRAZIONE
                Return "Calibration"
            Case FRASI.BANCONOTE
                Return "Billets"
            Case FRASI.BANCONOTE_HSEL
                Return "Billets sous mode de Haute sensibilité (SW6 = ON)"
            Case FRASI.BANCONOTE_LSEL
                Return "Billets sous mode de Faible (standard) sensibilité  (SW6 = OFF)"
            Case FRASI.ERRORE_BANCONOTE_SELEZIONATE
                Return "Les billets sélectionnés sont invalides!"
            Case FRASI.SELEZIONA_BANCONOTE
                Return "Dècochez les billets dont vous souhaitez dèsactiver l'acceptation. Appuyer sur OK pour confirmer et poursuivre."
            Case FRASI.STACKER_COMPATIBILITA_FILE
                Return "Stacker: il n'est pas possible de mettre à jour ce Stacker. Son hardware n'est pas compatible avec les fichiers sélectionnés."
            ' Same empty-string signal for phrases this table does not list.
            Case Else
                Return ""
        End Select
    End Function
#End Region

    ''' <summary>
    ''' Converts a language name into a LINGUE value by matching it against the enum member names
    ''' ITA, ENG and FRA, ignoring surrounding spaces. Any other text, including an empty string,
    ''' returns LINGUA_DEFAULT. A Nothing argument makes Trim throw; the exception is caught,
    ''' logged, and the function again returns LINGUA_DEFAULT.
    ''' </summary>
    Public Function GetLinguaDaStringa(sLingua As String) As LINGUE
        Try
            ' Walks the integer values 0 to num_campi - 1, that is 0 to 2, so the sentinel itself
            ' is never matched. A language added before num_campi is picked up with no change
            ' here.
            For c = 0 To LINGUE.num_campi - 1
                Dim l As LINGUE = CType(c, LINGUE)
                ' Compares the member name, for example "ENG" for value 1, with the trimmed input.
                ' " ENG " therefore matches on the second pass, while "English" matches nothing.
                If Not l.ToString.Trim = sLingua.Trim Then Continue For

                ' The first match wins. Member names are distinct, so at most one value can match.
                Return l
            Next
        Catch ex As Exception
            ' Any exception, such as the one from a Nothing argument, is logged under the tag
            ' "GetLingua" and ends the loop. Control then falls through to the default below.
            log.Ex("GetLingua", ex)
        End Try
        ' Reached when nothing matches or after an exception. For example, "DEU" goes through all
        ' three values without a match and returns ITA. Because LINGUA_DEFAULT has no declared
        ' type, its value is converted to LINGUE on return.
        Return LINGUA_DEFAULT
    End Function

    ''' <summary>
    ''' Picks the table for one language and returns its text as stored, with no trimming or
    ''' fallback. Those steps belong to Traduci, which calls this once or twice per phrase.
    ''' </summary>
    Private Function TraduciLingua(lingua As LINGUE, idfrase As FRASI) As String
        Dim stringa As String = ""
        Select Case lingua
            Case LINGUE.ITA
                stringa = Traduci_ITA(idfrase)
            Case LINGUE.ENG
                stringa = Traduci_ENG(idfrase)
            Case LINGUE.FRA
                stringa = Traduci_FRA(idfrase)
            ' Covers num_campi and any integer cast to LINGUE outside the three languages. The
            ' empty string makes Traduci fall back to LINGUA_DEFAULT.
            Case Else
                stringa = ""
        End Select
        Return stringa
    End Function


    ''' <summary>
    ''' Entry point for UI text. It returns the phrase in the selected language, falling back to
    ''' LINGUA_DEFAULT, then trims it and adjusts its case according to opzione. Exceptions raised
    ''' inside are logged and turned into an empty string.
    ''' </summary>
    Public Function Traduci(ByVal idfrase As FRASI, Optional opzione As OPZIONI_TRADUCI_FRASE = OPZIONI_TRADUCI_FRASE.AS_IT_IS) As String
        Try
            Dim s As String

            ' The first attempt uses the language currently set; for ENG and FRASI.CONTATORI this
            ' gives "Counters". When IsEmpty reports the result empty, the next step asks
            ' TraduciLingua again with LINGUA_DEFAULT, so a phrase missing from ENG or FRA shows
            ' the Italian text. The result is then trimmed, which drops, for example, the trailing
            ' space of "MEDIUM sensibility ".
            s = TraduciLingua(lingua_impostata, idfrase)

            'Se vuota, traduci nella lingua di default prima di uscire
            If IsEmpty(s) Then s = TraduciLingua(LINGUA_DEFAULT, idfrase)

            'Sistema per il giusto formato
            s = s.Trim
            ' Case options run only when IsEmpty reports that text is present. The Substring calls
            ' below need at least one character; an empty string reaching them would throw, and
            ' the handler below would catch it.
            If Not IsEmpty(s) Then
                ' ToLower and ToUpper without arguments use the current culture, so the result
                ' follows that culture's casing rules.
                Select Case opzione
                    Case OPZIONI_TRADUCI_FRASE.TUTTO_MINUSCOLO
                        s = s.ToLower
                    Case OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO
                        s = s.ToUpper
                    ' Upper-cases the first character and lower-cases the rest, so "BANKNOTES
                    ' RIGHT ALIGNMENT" becomes "Banknotes right alignment". Capitals inside the
                    ' text are lowered too: "Banknotes in high security mode (SW6 ON)" becomes
                    ' "Banknotes in high security mode (sw6 on)".
                    Case OPZIONI_TRADUCI_FRASE.PRIMA_LETTERA_MAIUSCOLA
                        Dim primo_carattere As String
                        primo_carattere = s.Substring(0, 1)
                        s = primo_carattere.ToUpper & s.Substring(1).ToLower
                    ' Covers AS_IT_IS, leaving the trimmed text as it is.
                    Case Else
                End Select
            End If

            ' Returns the trimmed, case-adjusted text. An empty string here means neither the
            ' selected language nor the default has the phrase.
            Return s
        Catch ex As Exception
            ' Exceptions from the table calls or the case conversion are logged under "Traduci",
            ' and the function falls through to the empty-string return below.
            log.Ex("Traduci", ex)
        End Try
        ' Reached only after an exception, and callers cannot tell this result from a phrase that
        ' has no text in any table.
        Return ""

    End Function


End Module
