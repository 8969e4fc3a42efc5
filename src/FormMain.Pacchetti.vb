' Manages upgrade packages for the main form. LoadListaPacchetti scans the packages folder under
' the startup path, reads each subfolder's settings file and builds lista_pacchetti with the
' phases each package can run. CreaComboBoxConFileCompatibili then filters that list against the
' identified board and device and fills ComboBoxPacchetti, keeping indici_pacchetto_combo in step
' with the items. Packages travel as password-protected zip archives with the .Alb extension:
' ChiediProduzioneAggiornamenti builds them from a folder, and ProceduraImportFiles drives
' ImportFilesCompressi to extract them into the packages folder. Because the list, its count, the
' combo map and infoIdentificazioneSave are shared fields, the list must be loaded before the
' combo is built; TraduciForm sets the visible texts for the current language.
Imports System.IO
Imports Ionic.Zip
Imports System.Threading

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The same constant is set as the archive password when packages are created and on every
    ''' entry when they are extracted, so changing it makes extraction of archives built with the
    ''' old value fail.
    ''' </summary>
    Const PASSWORD_PACCHETTO As String = "<PACKAGE_PASSWORD>"

    ''' <summary>
    ''' Only records the requested operation in flag_req_start and operazione_scelta for other code
    ''' to act on; nothing is started here.
    ''' </summary>
    Private Function StartOperazione(ByVal operazione As TIPO_OPERAZIONE) As Boolean
        Try
            flag_req_start = True
            operazione_scelta = operazione

        Catch ex As Exception
            log.Ex("StartOperazione", ex)
        End Try
        Return False
    End Function

    'definisce lista_pacchetti() cercando nella subdir Files e legge tutte le dir al suo interno
    '[in]  nome_dir_da_selezionare: se specificato seleziona la dir in combobox corrispondente
    Private Function LoadListaPacchetti(Optional ByVal nome_dir_da_selezionare As String = "") As Boolean
        Try
            Dim root_list() As String
            Dim root_dir As String
            Dim generic_dir As tPacchettoUpg
            Dim flag_file_validati As Boolean
            Dim ini_file As cIniFiles
            ' Packages are the immediate subfolders of this folder; GetDirectories throws if it is
            ' missing, which lands in the Catch and returns False (ProceduraImportFiles creates
            ' it).
            Dim root_pacchetti As String = Application.StartupPath & "\" & NOME_CARTELLA_PACCHETTI

            ' Every piece of list and combo state is reset before the scan, so a reload never
            ' mixes old and new packages; an early Return or exception leaves the list only partly
            ' rebuilt.
            count_lista_pacchetti = 0
            lista_pacchetti = Nothing
            ComboBoxPacchetti.Items.Clear()
            Erase indici_pacchetto_combo
            LabelNotePacchetto.Text = ""

            ' With no name passed, the last package path saved in the configuration is used, so
            ' the previous choice is reselected after a reload.
            If IsEmpty(nome_dir_da_selezionare) Then
                nome_dir_da_selezionare = prmConfig.pacchetto_path_last      'set da file_configurazione.dat
            End If

            root_list = Directory.GetDirectories(root_pacchetti)
            If Not IsEmpty(root_list) Then
                If root_list.Length > 0 Then
                    ' Sorting by folder name fixes the list order, which also decides the default
                    ' selection, since the combo falls back to its last item.
                    Array.Sort(root_list)
                End If
            End If

            For Each root_dir In root_list
                flag_file_validati = False

                Dim file_prm_settings As String = ""
                ' Settings files are tried in this order: Impostazioni.txt, settings,
                ' settings.txt; only the first one found is read, and a folder with none of them
                ' is skipped without a log entry.
                If File.Exists(root_dir & "\Impostazioni.txt") Then
                    file_prm_settings = root_dir & "\Impostazioni.txt"
                    flag_file_validati = True
                ElseIf File.Exists(root_dir & "\settings") Then
                    file_prm_settings = root_dir & "\settings"          'vecchio
                    flag_file_validati = True
                ElseIf File.Exists(root_dir & "\settings.txt") Then
                    file_prm_settings = root_dir & "\settings.txt"
                    flag_file_validati = True
                End If


                If flag_file_validati Then
                    ini_file = New cIniFiles(file_prm_settings)
                    generic_dir = New tPacchettoUpg
                    ' Missing keys take these defaults: empty file names, scaling factor 100, 2
                    ' decimal places, finestra_passo2_scoperto 0, enable_controlli True and
                    ' cal_ott True.
                    generic_dir.nome_da_visualizzare = ini_file.GetString("pacchetto", "nome", "")
                    generic_dir.note = ini_file.GetString("pacchetto", "note", "")
                    generic_dir.fw_fname = ini_file.GetString("files", "fw", "")
                    generic_dir.fw_stacker_fname_freescale = ini_file.GetString("files", "fw_stacker", "")
                    generic_dir.fw_stacker_fname_arm = ini_file.GetString("files", "fw_stacker_arm", "")
                    generic_dir.pb = New FormLettoreProgrBanconote.tSetParametriBanconote
                    generic_dir.pb.sPath = ini_file.GetString("files", "pb", "")
                    generic_dir.pb.iScalingFactor = ini_file.GetInteger("files", "pb_scaling_factor", 100)
                    generic_dir.pb.iDecimalPlaces = ini_file.GetInteger("files", "pb_decimal_places", 2)
                    generic_dir.pb.finestra_passo2_scoperto = ini_file.GetInteger("files", "finestra_passo2_scoperto", 0)
                    generic_dir.flag_enable_controlli_compatibility = ini_file.GetBoolean("opzioni", "enable_controlli", True)
                    generic_dir.min_versione_sw = ini_file.GetString("opzioni", "vers_upgrader_min", "")
                    generic_dir.flag_en_calib_veloce_ottiche = ini_file.GetBoolean("opzioni", "cal_ott", True)

                    ' nome_dir keeps the full folder path; CreaComboBoxConFileCompatibili compares
                    ' only its last segment with the folder to select.
                    generic_dir.nome_dir = root_dir

                    If IsEmpty(generic_dir.nome_da_visualizzare) Then
                        ' Without a "nome" key the folder name is shown;
                        ' GetFileNameWithoutExtension drops anything after the last dot, so a
                        ' folder "Rel.3" is shown as "Rel".
                        generic_dir.nome_da_visualizzare = Path.GetFileNameWithoutExtension(generic_dir.nome_dir)
                    End If

                    ' ReDim with bound 7 gives eight flags indexed by FASI_COLLAUDO values, all
                    ' cleared first so a phase is enabled only by the checks below.
                    ReDim generic_dir.fase_abilitata(7)
                    For i = 0 To UBound(generic_dir.fase_abilitata)
                        generic_dir.fase_abilitata(i) = False
                    Next

                    ' A package is kept only if at least one phase ends up enabled.
                    Dim flag_pacchetto_valido As Boolean = False

                    ' File names in the settings are relative to the package folder and are
                    ' rewritten to full paths; the phase is enabled only when the file actually
                    ' exists.
                    If Not IsEmpty(generic_dir.fw_fname) Then
                        generic_dir.fw_fname = root_dir & "\" & generic_dir.fw_fname
                        If File.Exists(generic_dir.fw_fname) Then
                            generic_dir.fase_abilitata(FASI_COLLAUDO.UPGRADE_MAIN) = True
                            flag_pacchetto_valido = True
                        End If
                    End If

                    ' Both the Freescale and the ARM stacker firmware enable the same
                    ' UPGRADE_TUNNEL phase, so either one is enough.
                    If Not IsEmpty(generic_dir.fw_stacker_fname_freescale) Then
                        generic_dir.fw_stacker_fname_freescale = root_dir & "\" & generic_dir.fw_stacker_fname_freescale
                        If File.Exists(generic_dir.fw_stacker_fname_freescale) Then
                            generic_dir.fase_abilitata(FASI_COLLAUDO.UPGRADE_TUNNEL) = True
                            flag_pacchetto_valido = True
                        End If
                    End If

                    If Not IsEmpty(generic_dir.fw_stacker_fname_arm) Then
                        generic_dir.fw_stacker_fname_arm = root_dir & "\" & generic_dir.fw_stacker_fname_arm
                        If File.Exists(generic_dir.fw_stacker_fname_arm) Then
                            generic_dir.fase_abilitata(FASI_COLLAUDO.UPGRADE_TUNNEL) = True
                            flag_pacchetto_valido = True
                        End If
                    End If

                    ' The pb entry names a folder, not a file; its last segment becomes the
                    ' version with underscores turned into dots, e.g. "1_2_3" gives sVersione
                    ' "1.2.3".
                    If Not IsEmpty(generic_dir.pb.sPath) Then
                        generic_dir.pb.sPath = root_dir & "\" & generic_dir.pb.sPath
                        generic_dir.pb.sVersione = Path.GetFileName(generic_dir.pb.sPath)
                        generic_dir.pb.sVersione = generic_dir.pb.sVersione.Replace("_", ".")   'tolgo eventuali _ che sugar sync assegna ai nomi dir che si chiamano solo con numeri e puntini
                        'verifico se file pb esistono
                        If Directory.Exists(generic_dir.pb.sPath) Then
                            Dim nr_file_pb As Integer = 0
                            ' Only files directly in the folder are counted (GetFiles without a
                            ' search option does not recurse); one is enough to enable
                            ' PROGRAM_BANCONOTE.
                            For Each filename_pb As String In Directory.GetFiles(generic_dir.pb.sPath)
                                nr_file_pb += 1
                            Next
                            If nr_file_pb > 0 Then
                                generic_dir.fase_abilitata(FASI_COLLAUDO.PROGRAM_BANCONOTE) = True
                                flag_pacchetto_valido = True
                            End If
                        End If
                    End If

                    ' Since cal_ott defaults to True, a folder with only a settings file and no
                    ' cal_ott=false key still counts as a valid package.
                    If generic_dir.flag_en_calib_veloce_ottiche Then
                        generic_dir.fase_abilitata(FASI_COLLAUDO.CAL_OTT_VELOCE) = True
                        flag_pacchetto_valido = True
                    End If

                    If flag_pacchetto_valido Then
                        ' prm.dat1 is read for every valid package; if it cannot be loaded the
                        ' whole listing stops with False and the combo is not rebuilt.
                        Dim file_cripted_name As String = root_dir & "\" & "prm.dat1"
                        Dim bytSavedPrmFromFile() As Byte = Nothing
                        'se validato file, carica il file criptato di prm (tabelle driver ed altri parametri)
                        If Not Load_Parametri_Da_File_Criptato(file_cripted_name, bytSavedPrmFromFile) Then
                            log.Err("LoadListaPacchetti: Load_Parametri_Criptati=false")
                            Return False
                        End If
                        ' The loaded tables are attached only when a pb folder is configured.
                        If Not IsEmpty(generic_dir.pb.sPath) Then
                            generic_dir.pb.bytTabelleImpulsi = bytSavedPrmFromFile
                        End If

                        ' For LATERALE_DX acquisition the impulse tables are always dropped; the
                        ' error is logged only when non-empty tables were about to be discarded.
                        If generic_dir.pb.TipoAcquisizione = FormLettoreProgrBanconote.tSetParametriBanconote.TIPO_ACQUISIZIONE.LATERALE_DX Then
                            If Not generic_dir.pb.TabellaImpulsiIsEmpty Then
                                log.Err("Attenzione! Tabella impulsi non applicabile a versione laterale!")
                            End If
                            generic_dir.pb.bytTabelleImpulsi = Nothing
                        End If
                    End If

                    If flag_pacchetto_valido Then
                        ' The array grows by one per kept package, with count_lista_pacchetti
                        ' always equal to its length, so the new slot index is the old count.
                        ReDim Preserve lista_pacchetti(count_lista_pacchetti)
                        lista_pacchetti(count_lista_pacchetti) = generic_dir
                        count_lista_pacchetti += 1
                        log.Msg("Ok: " & root_dir & "", True)
                    Else
                        log.Err(root_dir & " NON VALIDO!")
                    End If

                Else
                End If
            Next

            log.Msg("count_lista_pacchetti=" & count_lista_pacchetti, True)
            'carica la lista nella combo
            If Not CreaComboBoxConFileCompatibili(nome_dir_da_selezionare) Then
                log.Err("LoadListaPacchetti: CreaComboBoxConFileCompatibili=false")
                Return False
            End If

            Return True

        Catch ex As Exception
            log.Ex("LoadListaPacchetti", ex)
        End Try
        Return False
    End Function

    '[in] nome_dir_da_selezionare = nome_dir di cui fare la select nella combobox
    Private Function CreaComboBoxConFileCompatibili(Optional ByVal nome_dir_da_selezionare As String = "") As Boolean
        Try
            Dim countItemCombo As Integer = 0
            Dim iStart As Integer
            Dim nome As String
            Dim nome_dir_last As String
            Dim flagPacchettoValido As Boolean


            log.Msg("CreaComboBoxConFileCompatibili: start", True)
            log.Msg(String.Format("count_lista_pacchetti={0}", count_lista_pacchetti), True)
            log.Msg(String.Format("infoIdentificazioneSave.tipo_scheda={0}", infoIdentificazioneSave.tipo_scheda), True)
            ' The combo and its index map are cleared here as well, so this method can be called
            ' on its own to refilter an already loaded list.
            ComboBoxPacchetti.Items.Clear()
            Erase indici_pacchetto_combo

            ' With no packages or an unknown board (NON_LO_SO) nothing is added and
            ' countCreaComboBox becomes 0.
            If count_lista_pacchetti > 0 And infoIdentificazioneSave.tipo_scheda <> CLettoreBanconote.TIPI_DI_SCHEDE.NON_LO_SO Then

                'legge lista_pacchetti
                For iStart = 0 To count_lista_pacchetti - 1
                    log.Msg("lista_pacchetti(" & iStart & ").fw_fname: " & lista_pacchetti(iStart).fw_fname, True)
                    ' Each package starts valid; every following check can only clear the flag,
                    ' and later checks are skipped once it is False.
                    flagPacchettoValido = True

                    'verifica se le valute definite in paccheto pb sono riconosciute come pb valide (dimens standard ed impulsi)
                    If lista_pacchetti(iStart).fase_abilitata(FASI_COLLAUDO.PROGRAM_BANCONOTE) Then
                        ' Only packages with banknote programming are checked against the board
                        ' type.
                        If Not VerificaSeBanconoteValidePerScheda(lista_pacchetti(iStart).pb, infoIdentificazioneSave.tipo_scheda) Then
                            log.Msg(String.Format("VerificaSeBanconoteValidePerScheda: flagPacchettoValido = False!  {0}", lista_pacchetti(iStart).pb.sVersione), True)
                            flagPacchettoValido = False
                        End If
                    End If

                    If flagPacchettoValido Then
                        If lista_pacchetti(iStart).fase_abilitata(FASI_COLLAUDO.UPGRADE_MAIN) Then
                            ' The firmware file name is checked without its extension.
                            Dim file_upg_name As String = Path.GetFileNameWithoutExtension(lista_pacchetti(iStart).fw_fname)
                            If Not VerificaSeNomeFileUpgValidoPerScheda(file_upg_name, infoIdentificazioneSave.tipo_scheda) Then
                                log.Msg(String.Format("VerificaSeNomeFileUpgValidoPerScheda: flagPacchettoValido = False!  {0}", lista_pacchetti(iStart).fw_fname), True)
                                flagPacchettoValido = False
                            End If
                        End If
                    End If

                    If flagPacchettoValido Then
                        If lista_pacchetti(iStart).fase_abilitata(FASI_COLLAUDO.UPGRADE_TUNNEL) Then
                            ' A tunnel upgrade is accepted when the device is still unknown or is
                            ' ORY_ONE; any other known device rejects the package.
                            If infoIdentificazioneSave.tipo_dispositivo <> ModulePublic.TIPO_DISPOSITIVO_LETTORE.NON_LO_SO Then
                                If infoIdentificazioneSave.tipo_dispositivo <> ModulePublic.TIPO_DISPOSITIVO_LETTORE.ORY_ONE Then
                                    log.Msg(String.Format("fase_abilitata(FASI_COLLAUDO.UPGRADE_TUNNEL): flagPacchettoValido = False!  {0}", infoIdentificazioneSave.tipo_dispositivo), True)
                                    flagPacchettoValido = False
                                End If
                            End If
                        End If
                    End If


                    log.Msg(String.Format("flagPacchettoValido={0}", flagPacchettoValido), True)
                    If flagPacchettoValido Then
                        log.Msg(String.Format("infoIdentificazioneSave.flagInMonitor={0}", infoIdentificazioneSave.flagInMonitor), True)
                        ' In monitor mode a package is offered only if it upgrades the main
                        ' firmware, whatever other phases it has.
                        If infoIdentificazioneSave.flagInMonitor Then
                            flagPacchettoValido = lista_pacchetti(iStart).fase_abilitata(FASI_COLLAUDO.UPGRADE_MAIN)
                        End If
                    End If

                    log.Msg(String.Format("flagPacchettoValido={0}", flagPacchettoValido), True)
                    If flagPacchettoValido Then
                        'inserisce voce nella combobox
                        Dim strItem As String = lista_pacchetti(iStart).nome_da_visualizzare
                        ComboBoxPacchetti.Items.Add(strItem)

                        ' indici_pacchetto_combo maps a combo index to a lista_pacchetti index
                        ' and must grow in step with Items.Add. For example, if only packages 0
                        ' and 2 pass, combo item 1 maps to index 2.
                        ReDim Preserve indici_pacchetto_combo(countItemCombo)
                        indici_pacchetto_combo(countItemCombo) = iStart


                        log.Msg("lista_pacchetti(" & iStart & ").descrizione: " & strItem, True)
                        If Not IsEmpty(nome_dir_da_selezionare) Then
                            'aggiorna indice combobox
                            nome = Path.GetFileName(nome_dir_da_selezionare)
                            nome_dir_last = Path.GetFileName(lista_pacchetti(iStart).nome_dir)
                            If nome = nome_dir_last Then
                                ComboBoxPacchetti.SelectedIndex = countItemCombo
                            End If
                        End If

                        countItemCombo += 1
                        log.Msg("CreaComboBoxConFileCompatibili: countItemCombo=" & countItemCombo, True)
                    End If
                Next
                ' With no match, the last item, i.e. the highest sorted folder name, is selected
                ' by default.
                If countItemCombo > 0 Then
                    If ComboBoxPacchetti.SelectedIndex < 0 Then
                        ComboBoxPacchetti.SelectedIndex = countItemCombo - 1
                    End If
                End If

            End If

            ' countCreaComboBox keeps the number of offered packages for use elsewhere in the
            ' form.
            countCreaComboBox = countItemCombo
            log.Msg("CreaComboBoxConFileCompatibili: fine! countItemCombo=" & countItemCombo, True)
            Return True
        Catch ex As Exception
            log.Ex("CreaComboBoxConFileCompatibili", ex)
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Loops through the RIPETI label, packing one chosen folder per pass into an .Alb archive,
    ''' until the user answers No or cancels a dialog.
    ''' </summary>
    Private Sub ChiediProduzioneAggiornamenti()
        Try
            Dim folderChoiceDlg As FolderBrowserDialog = Nothing
            Dim dir_da_comprimere As String
            Dim nome_file_zip As String
            Dim nome_dir As String
RIPETI:
            folderChoiceDlg = New FolderBrowserDialog
            folderChoiceDlg.Description = "Seleziona la cartella completa di file upgrade ed eventuale file di configurazione"
            folderChoiceDlg.ShowNewFolderButton = False
            folderChoiceDlg.SelectedPath = Application.StartupPath

            If folderChoiceDlg.ShowDialog() <> DialogResult.OK Then Exit Sub

            dir_da_comprimere = ""
            dir_da_comprimere = folderChoiceDlg.SelectedPath
            If Not Directory.Exists(dir_da_comprimere) Then
                MostraMessageBox(FRASI.ERRORE, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            ' The archive is written next to the chosen folder with the folder's name, e.g.
            ' "D:\Rel\PkgA" gives "D:\Rel\PkgA.Alb".
            nome_dir = Path.GetFileNameWithoutExtension(dir_da_comprimere)
            nome_file_zip = Path.GetDirectoryName(dir_da_comprimere) & "\" & nome_dir & ".Alb"
            dir_da_comprimere &= "\"

            Using zip1 As ZipFile = New ZipFile()
                zip1.CompressionLevel = Ionic.Zlib.CompressionLevel.BestCompression
                ' The password is set before entries are added, because DotNetZip applies it to
                ' entries added afterwards.
                zip1.Password = PASSWORD_PACCHETTO
                ' AddDirectory puts the folder's contents at the archive root, so on import they
                ' land directly in the target folder.
                zip1.AddDirectory(dir_da_comprimere)
                zip1.Save(nome_file_zip)
            End Using

            If Not File.Exists(nome_file_zip) Then
                MostraMessageBox(FRASI.ERRORE, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            MessageBox.Show("ok! File creato! " & vbCrLf & nome_file_zip, "Cripta File", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Yes restarts from a new folder dialog; the previous archive is kept.
            If MsgBoxResult.Yes = MsgBox("Hai altri aggiornamenti da produrre?", MsgBoxStyle.YesNo) Then
                GoTo RIPETI
            End If

            Exit Sub

        Catch ex As Exception
            log.Ex("ChiediProduzioneAggiornamenti", ex)
        End Try
        ' Reached only after an exception, since every normal path leaves with Exit Sub.
        MostraMessageBox(FRASI.ERRORE, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    'Riconosce file del tipo nomepc XXXXXXX_ALL_FILE 'dat o anche sia dat che dat1
    Public Function Is_An_ALL_FILE(ByVal fname As String) As Boolean
        ' Matches names containing "_ALL_FILES", e.g. "PC01_ALL_FILES" is True while
        ' "PC01_ALL_FILE" is False.
        On Error Resume Next
        If fname Like "*_ALL_FILES*" Then
            Return True
        End If
        Return False
    End Function

    '[out] new_fname: percorso dir dove cercare files
    Private Function ImportFilesCompressi(ByRef new_fname As String, ByRef esito As CODICI_RESULT_COLLAUDO) As Boolean
        Try
            ' Outputs are reset first, so any failure without a more specific code reports ERRORE
            ' with an empty path.
            new_fname = ""
            esito = CODICI_RESULT_COLLAUDO.ERRORE

            Dim openFileDialog1 As New OpenFileDialog()

            Dim fnameFrom As String
            Dim fnameTo As String

            openFileDialog1.FileName = ""
            openFileDialog1.Title = Traduci(FRASI.SELEZIONA_PACCHETTO_SCARICATO, OPZIONI_TRADUCI_FRASE.AS_IT_IS)
            openFileDialog1.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.Desktop
            openFileDialog1.Filter = "File (*.ALB)|*.ALB|Tutti i file (*.*)|*.*"
            ' The dialog result is not checked; a cancel leaves FileName empty, which is reported
            ' as ABORT below.
            openFileDialog1.ShowDialog()

            fnameFrom = openFileDialog1.FileName
            log.Msg("ImportFilesCompressi: fnameFrom=" & fnameFrom, True)
            If IsEmpty(fnameFrom) Then
                ' ABORT separates a user cancel from an error, so ProceduraImportFiles ends
                ' quietly instead of showing an error message.
                esito = CODICI_RESULT_COLLAUDO.ABORT
                Return False
            End If
            If Not File.Exists(fnameFrom) Then
                Return False
            End If

            '-----------------------------------------------------
            fnameTo = ""
            fnameTo = Path.GetFileNameWithoutExtension(fnameFrom)
            Dim dir_files As String = Application.StartupPath & "\" & NOME_CARTELLA_PACCHETTI

            'Se all file lo metto in files, altrimenti in sottodir con nome zip
            If Is_An_ALL_FILE(fnameTo) Then
                fnameTo = dir_files
            Else
                fnameTo = dir_files & "\" & fnameTo
            End If

            Using zip1 As ZipFile = ZipFile.Read(fnameFrom)
                Const opz As ExtractExistingFileAction = ExtractExistingFileAction.OverwriteSilently

                For Each e As ZipEntry In zip1
                    ' The password must be set on each entry before Extract, matching the one used
                    ' when the archive was created.
                    e.Password = PASSWORD_PACCHETTO
                    ' Every entry's destination is checked before it is written; the first entry
                    ' that resolves outside the target stops the import, leaving entries already
                    ' extracted in place.
                    If Not EntryDentroCartella(fnameTo, e.FileName) Then
                        log.Err("ImportFilesCompressi: percorso entry non valido: " & e.FileName)
                        esito = CODICI_RESULT_COLLAUDO.ERR_IMPORT_FILE
                        Return False
                    End If
                    Dim success As Boolean = False
                    'provo piu volte in caso di file protetti o altro tipo di problema
                    For k = 0 To 3
                        Try
                            log.Msg(e.FileName & "", True)
                            ' OverwriteSilently replaces files left by an earlier import of the
                            ' same package.
                            e.Extract(fnameTo, opz)
                            success = True
                            Exit For
                        Catch ex As Exception
                            log.Ex("ImportFilesCompressi", ex)
                        End Try
                    Next
                    If Not success Then
                        log.Err("ImportFilesCompressi: e.Extract() fallita!")
                        esito = CODICI_RESULT_COLLAUDO.ERR_IMPORT_FILE
                        Return False
                    End If
                Next
            End Using


            log.Msg("ImportFilesCompressi: fnameTo=" & fnameTo, True)
            ' Only the first calibration file returned is used (Exit For); it replaces the default
            ' encrypted calibration file and is loaded at once, and a load failure yields
            ' ERRORE_FILE_CALIB_NON_CARICABILE.
            Dim list_calibs As String() = Directory.GetFiles(fnameTo, "*ConfigCalib*dat")
            For Each calib_file As String In list_calibs
                Dim file_to As String = FILE_CONFIG_CALIBRAZIONE_CRIPTATO_DAT1    'questo e' il file default dove cerca config calibrazione
                If File.Exists(file_to) Then
                    File.Delete(file_to)
                End If
                File.Copy(calib_file, file_to)
                log.Msg("Importato nuovo file di calibrazione: " & Path.GetFileName(calib_file), True)
                If Not Load_Config_Calibrazione_Criptato() Then
                    esito = CODICI_RESULT_COLLAUDO.ERRORE_FILE_CALIB_NON_CARICABILE
                    Return False
                End If

                Exit For
            Next

            If Not Directory.Exists(fnameTo) Then
                Return False
            End If

            new_fname = fnameTo
            esito = CODICI_RESULT_COLLAUDO.OK
            Return True
        Catch ex As Exception
            log.Ex("ImportFilesCompressi", ex)
            esito = CODICI_RESULT_COLLAUDO.ERRORE
        End Try
        Return False
    End Function

    'verifica che il percorso di destinazione della entry resti dentro dir_base
    Private Function EntryDentroCartella(ByVal dir_base As String, ByVal nome_entry As String) As Boolean
        Dim base_full As String = Path.GetFullPath(dir_base).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim dest_full As String = Path.GetFullPath(Path.Combine(base_full, nome_entry))
        Return dest_full.StartsWith(base_full, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function ProceduraImportFiles() As Boolean
        Try
            Dim result As CODICI_RESULT_COLLAUDO
            Dim root_pacchetti As String = Application.StartupPath & "\" & NOME_CARTELLA_PACCHETTI
            ' The packages folder is created up front so both the extraction here and a later
            ' LoadListaPacchetti find it.
            If Not Directory.Exists(root_pacchetti) Then
                Directory.CreateDirectory(root_pacchetti)
            End If

            If MostraMessageBox(FRASI.IMPORTAZIONE_CHIEDI_SE_IMPORTARE_NUOVI_FILES, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                ' Declining the import is not a failure, so True is returned.
                Return True
            End If

            Dim repeat_choice_operation As Boolean = True
            While repeat_choice_operation

                Dim selected_new_pacchetto As String = ""
                If ImportFilesCompressi(selected_new_pacchetto, result) Then
                    ' Keeps the folder of the most recent successful import; each further import
                    ' in the loop overwrites it.
                    last_imported_pacchetto_fname = selected_new_pacchetto 'dir del pacchetto importato che deve essere utilizzato da calligategui
                    If MostraMessageBox(FRASI.IMPORTAZIONE_OK_CHIEDI_SE_IMPORTARE_ALTRI_FILES, MessageBoxButtons.YesNo, MessageBoxIcon.Information) <> DialogResult.Yes Then
                        repeat_choice_operation = False
                    End If
                Else
                    repeat_choice_operation = False
                    ' A user cancel ends the loop and still returns True; any other failure shows
                    ' an error and returns False.
                    If result <> CODICI_RESULT_COLLAUDO.ABORT Then
                        MostraMessageBox(FRASI.ERRORE, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        log.Err("ProceduraImportFiles: ImportFilesCompressi=false")
                        Return False
                    End If
                End If
            End While
            Return True
        Catch ex As Exception
            log.Ex("ProceduraImportFiles", ex)
            ' Only exceptions whose text mentions the Ionic zip library are shown to the user in
            ' full; others are just logged.
            If ex.ToString() Like "*Ionic.*" Then
                MostraMessageBox_Error(ex.ToString(), "")
            End If
        End Try
        Return False
    End Function

    Private Sub TraduciForm()
        Try
            ' The title is the translated application name followed by " v." and VERSIONE_SW.
            Dim TestoPrincipale As String = Traduci(FRASI.NOME_APPLICAZIONE, OPZIONI_TRADUCI_FRASE.AS_IT_IS) & " v." & VERSIONE_SW

            Me.Text = TestoPrincipale
            ImportFilesToolStripMenuItem.Text = Traduci(FRASI.IMPORT_FILES_MENU, OPZIONI_TRADUCI_FRASE.PRIMA_LETTERA_MAIUSCOLA)
            ExitToolStripMenuItem.Text = Traduci(FRASI.ESCI_MENU, OPZIONI_TRADUCI_FRASE.PRIMA_LETTERA_MAIUSCOLA)

            Try
                ' The image is cleared first so a language without a case shows no flag, and the
                ' inner Try keeps a resource failure from stopping the remaining texts.
                LinguaLanguageToolStripMenuItem.Image = Nothing
                Select Case lingua_impostata
                    Case LINGUE.ENG
                        LinguaLanguageToolStripMenuItem.Image = My.Resources.Resources.inglese
                    Case LINGUE.ITA
                        LinguaLanguageToolStripMenuItem.Image = My.Resources.Resources.italiano
                    Case LINGUE.FRA
                        LinguaLanguageToolStripMenuItem.Image = My.Resources.Resources.francese
                End Select
            Catch ex As Exception
            End Try

            ConfiguraParamLettoreToolStripMenuItem.Text = Traduci(FRASI.SET_PARAMETRI_LETTORE_MENU, OPZIONI_TRADUCI_FRASE.PRIMA_LETTERA_MAIUSCOLA)
            VerificaVersioneLettoreToolStripMenuItem.Text = Traduci(FRASI.VERSION_CHECK_MENU, OPZIONI_TRADUCI_FRASE.PRIMA_LETTERA_MAIUSCOLA)
            CalibrazioneCompletaToolStripMenuItem.Text = Traduci(FRASI.CALIBRAZIONE_FULL, OPZIONI_TRADUCI_FRASE.PRIMA_LETTERA_MAIUSCOLA) & "..."
            CalibrazioneParzialeToolStripMenuItem.Text = Traduci(FRASI.CALIBRAZIONE_PARZIALE, OPZIONI_TRADUCI_FRASE.PRIMA_LETTERA_MAIUSCOLA)
            CalibrazioneToolStripMenuItem1.Text = Traduci(FRASI.MENU_CALIBRAZIONE, OPZIONI_TRADUCI_FRASE.PRIMA_LETTERA_MAIUSCOLA)
            AdvancedToolStripMenuItem.Text = Traduci(FRASI.OPZIONI_AVANZATE, OPZIONI_TRADUCI_FRASE.AS_IT_IS) & "..."
            OptionsToolStripMenuItem.Text = Traduci(FRASI.OPZIONI, OPZIONI_TRADUCI_FRASE.PRIMA_LETTERA_MAIUSCOLA)
            StrumentiToolStripMenuItem.Text = Traduci(FRASI.STRUMENTI, OPZIONI_TRADUCI_FRASE.PRIMA_LETTERA_MAIUSCOLA)

            ButtonStart.Text = Traduci(FRASI.START, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)
            ButtonLeggiInfo.Text = Traduci(FRASI.BUTTON_LEGGI_INFO, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)
            TestBanconoteToolStripMenuItem.Text = Traduci(FRASI.TEST_BANCONOTE, OPZIONI_TRADUCI_FRASE.PRIMA_LETTERA_MAIUSCOLA) & "..."
            EliminaFileToolStripMenuItem.Text = Traduci(FRASI.FILE_ELIMINA_MENU, OPZIONI_TRADUCI_FRASE.PRIMA_LETTERA_MAIUSCOLA)

            ' The connect-and-read prompt is shown only while the board is still unidentified;
            ' otherwise the label is emptied.
            If infoIdentificazioneSave.tipo_scheda = CLettoreBanconote.TIPI_DI_SCHEDE.NON_LO_SO Then
                LabelMsg.Text = Traduci(FRASI.COLLEGARE_E_PREMERE_LEGGI_DATI, OPZIONI_TRADUCI_FRASE.AS_IT_IS)
            Else
                LabelMsg.Text = ""
            End If

        Catch ex As Exception
            log.Ex("TraduciForm", ex)
        End Try
    End Sub


End Class
