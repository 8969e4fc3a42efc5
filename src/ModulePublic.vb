' Holds the application's shared configuration state and the routines that fill it. Load_Config
' and Save_Config move prmConfig to and from Config.ini through cIniFiles.
' Load_Config_Calibrazione_Criptato and Create_File_Config_Calibrazione_Criptato read and write
' prmConfigCalibrazione as an INI-style text kept in the .dat1 file, through LeggiFileCriptato and
' CreaFileCriptatoDaFile_DAT1. Load_Parametri_Da_File_Criptato uses the same line parser to fill a
' 32-byte pulse table for its caller. The rest are message box helpers that translate text before
' showing it, a map from CCTalk communication results to test result codes, and the enums and
' structure these share; every routine catches its own exceptions, logs them through log and
' reports failure by its return value.
Imports System.IO

Module ModulePublic
    ''' <summary>
    ''' Single logger shared by every routine in this module; each Catch block here reports through
    ''' it instead of rethrowing.
    ''' </summary>
    Public log As CMyLog = New CMyLog(True, 90, "LOG", "")
    ''' <summary>
    ''' Written into sInfoVersioneFile when the calibration file is missing, so the built-in
    ''' defaults still carry a version and pass as a configuration.
    ''' </summary>
    Public Const VERSIONE_FILE_CONFIG As String = "1.3"

    ''' <summary>
    ''' Filled by Load_Config and read back by Save_Config. Being a structure held in a module
    ''' field, the With blocks below edit it in place rather than a copy.
    ''' </summary>
    Public prmConfig As tPrmConfig
    ''' <summary>
    ''' Filled by Load_Config_Calibrazione_Criptato and serialized by
    ''' Create_File_Config_Calibrazione_Criptato. It is never cleared before a load, so a key
    ''' missing from the file keeps whatever value an earlier load or the defaults left.
    ''' </summary>
    Public prmConfigCalibrazione As FormLettoreCalibrazione.tPrmCalibrazione

#Region "CONFIG CALIBRAZIONE"
    'serve solo per trasformare i dati 
    Public FILE_CONFIG As String = System.Windows.Forms.Application.StartupPath & "\Config.ini"
    ''' <summary>
    ''' Both calibration paths are built from the executable's folder when the module initializes,
    ''' so they don't follow the process's current directory.
    ''' </summary>
    Public FILE_CONFIG_CALIBRAZIONE_CRIPTATO_DAT As String = System.Windows.Forms.Application.StartupPath & "\ConfigCalibrazione.dat"
    Public FILE_CONFIG_CALIBRAZIONE_CRIPTATO_DAT1 As String = System.Windows.Forms.Application.StartupPath & "\ConfigCalibrazione.dat1"

    ''' <summary>
    ''' Copies up to four pulse tables of eight bytes each from a decrypted INI-style text into
    ''' bytTabellaImpulsi. The array is reallocated to 32 zeroed bytes first, so a missing file
    ''' returns True with that zero table. An unreadable file, a table with fewer than eight values
    ''' or a value CByte rejects returns False. Only the [pulse] keys tabella_impulsi_1 to _4 fill
    ''' the table; desc under [info] only goes to the log.
    ''' </summary>
    Public Function Load_Parametri_Da_File_Criptato(ByVal fname As String, ByRef bytTabellaImpulsi() As Byte) As Boolean
        Try
            'BUFFER Per contenere la tabella impulsi letti dal file criptato
            ReDim bytTabellaImpulsi(31)

            Dim sDescFile As String = ""
            Dim sBufferDAT As String = ""
            If Not File.Exists(fname) Then
                log.Msg("Load_Parametri_Da_File_Criptato: File not exists! fname=" & fname, True)
                Return True
            End If
            If LeggiFileCriptato(fname, sBufferDAT) = False Then
                log.Err("Load_Parametri_Da_File_Criptato: LeggiFileCriptato=false")
                Return False
            End If

            ' Splitting on CR alone leaves the LF of a CRLF pair at the start of the next line.
            ' The Trim below removes it along with spaces, and ToLower makes keys, sections and
            ' values case-insensitive, so every stored value ends up lowercase.
            Dim righe As String() = sBufferDAT.Split(ControlChars.Cr)
            Dim r As String
            Dim section_name As String = ""
            For Each r In righe
                If IsEmpty(r) = False Then
                    ' A value that itself contains '=' splits into more than two parts, and only
                    ' the text before its second '=' is kept in kv(1).
                    Dim kv As String() = r.Split("=")
                    Dim i As Integer
                    For i = 0 To UBound(kv)
                        kv(i) = kv(i).Trim().ToLower
                    Next
                    'vedi se e` la section name
                    If UBound(kv) = 0 Then
                        If kv(0) Like "[[]*[]]" Then
                            section_name = kv(0).Trim.ToLower
                        End If
                    Else
                        Dim k As String = kv(1)
                        Dim bConverted As Boolean = False
                        Select Case kv(1)
                            Case "y", "yes", "s", "si", "sì", "1", "t", "true", "v", "vero", "ya"
                                bConverted = True
                        End Select
                        Dim val_int As Integer = 0
                        If IsNumeric(kv(1)) Then
                            Try
                                val_int = CInt(kv(1))
                            Catch ex As Exception

                            End Try
                        End If
                        If section_name = "[info]" Then
                            Select Case kv(0)
                                Case "desc"
                                    sDescFile = k
                            End Select
                        End If

                        If section_name = "[pulse]" Then
                            Dim tab_imp As Integer = -1
                            ' Maps tabella_impulsi_N to the zero-based table index N-1 for N from
                            ' 1 to 4. Any other suffix leaves tab_imp at -1, and the line is
                            ' ignored.
                            If kv(0) Like "tabella_impulsi_*" Then
                                For i = 0 To 3
                                    If kv(0) = "tabella_impulsi_" & (i + 1) Then
                                        tab_imp = i
                                        Exit For
                                    End If
                                Next
                            End If
                            If tab_imp >= 0 Then
                                Dim sBuffer As String() = Nothing
                                Dim s As String = k
                                'teniamo spazi davanti.
                                If IsEmpty(s) = False Then
                                    sBuffer = s.Split(";")
                                    If IsEmpty(sBuffer) = False Then
                                        ' Only the first eight ';'-separated values are used.
                                        ' Example: tabella_impulsi_3=10;20;30;40;50;60;70;80 gives
                                        ' tab_imp 2 and writes bytes 16 to 23. CByte throws for
                                        ' text or for values outside 0-255, and the outer Catch
                                        ' turns that into False.
                                        If sBuffer.Length >= 8 Then
                                            For i = 0 To 7
                                                bytTabellaImpulsi(tab_imp * 8 + i) = CByte(sBuffer(i))
                                            Next
                                        Else
                                            log.Err("sBuffer.Length=" & sBuffer.Length)
                                            Return False
                                        End If
                                    End If
                                End If

                            End If

                        End If
                    End If
                End If

            Next

            log.Msg("Load_Parametri_Da_File_Criptato: ok! sDescFile=" & sDescFile, True)
            Return True
        Catch ex As Exception
            log.Err("Load_Parametri_Da_File_Criptato: " & ex.ToString)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Serializes prmConfigCalibrazione into the [info]/[parametri] text that
    ''' Load_Config_Calibrazione_Criptato parses, one key=value per line.
    ''' CreaFileCriptatoDaFile_DAT1 then produces the .dat1 file from it with the key from
    ''' GenerateKey.
    ''' </summary>
    Public Function Create_File_Config_Calibrazione_Criptato() As Boolean
        Try
            Dim sGenericBuffer As String = ""
            sGenericBuffer &= "[info]" & vbCrLf
            ' The version is written with a v. prefix, so after a save and reload
            ' sInfoVersioneFile reads back as, for example, v.1.3 rather than 1.3.
            sGenericBuffer &= "version=v." & prmConfigCalibrazione.sInfoVersioneFile & vbCrLf
            ' DateTime.Now is formatted by the current culture; the loader keeps it only as text
            ' in sInfoData.
            sGenericBuffer &= "data=" & DateTime.Now & vbCrLf
            sGenericBuffer &= "[parametri]" & vbCrLf
            ' These key names must match the loader's Select Case exactly. Each of the thirteen
            ' [parametri] lines written here counts toward the loader's minimum of 13 recognized
            ' parameters.
            sGenericBuffer &= "calibrazione_con_cartina=" & prmConfigCalibrazione.parametri_tensioni_non_vuoto & vbCrLf
            sGenericBuffer &= "calibrazione_a_vuoto=" & prmConfigCalibrazione.parametri_tensioni_a_vuoto & vbCrLf

            sGenericBuffer &= "limiti_min_tensione=" & prmConfigCalibrazione.parametri_tensioni_min & vbCrLf
            sGenericBuffer &= "limiti_max_tensione=" & prmConfigCalibrazione.parametri_tensioni_max & vbCrLf
            sGenericBuffer &= "limiti_min_corrente=" & prmConfigCalibrazione.parametri_correnti_min & vbCrLf
            sGenericBuffer &= "limiti_max_corrente=" & prmConfigCalibrazione.parametri_correnti_max & vbCrLf

            ' Booleans concatenate as True or False. The loader lowercases them, treats true as
            ' set and treats anything outside its yes-list, such as false, as not set.
            sGenericBuffer &= "flag_pre_test_sensori_enable=" & prmConfigCalibrazione.pre_test_sensori_enable & vbCrLf
            sGenericBuffer &= "pre_test_sensori_correnti=" & prmConfigCalibrazione.pre_test_sensori_correnti & vbCrLf
            sGenericBuffer &= "pre_test_sensori_tensioni_min=" & prmConfigCalibrazione.pre_test_sensori_tensioni_min & vbCrLf
            sGenericBuffer &= "pre_test_sensori_tensioni_perc_max=" & prmConfigCalibrazione.pre_test_sensori_tensioni_perc_max & vbCrLf

            sGenericBuffer &= "ottiche_aperto=" & prmConfigCalibrazione.ottiche_aperte & vbCrLf
            sGenericBuffer &= "ottiche_start=" & prmConfigCalibrazione.correnti_ottiche_start & vbCrLf
            ' This last line has no trailing newline, but the loader splits on CR, so it still
            ' reads as a complete key=value line.
            sGenericBuffer &= "flag_calibra_trasm_a_vuoto_loop_pc=" & prmConfigCalibrazione.flag_calibra_ir_trasm_con_loop

            ' Written to the .dat1 path that Load_Config_Calibrazione_Criptato reads. The DAT1
            ' method encrypts a file, so the text goes through a temporary file.
            Dim fname As String = FILE_CONFIG_CALIBRAZIONE_CRIPTATO_DAT1
            ' GetTempFileName creates an empty file with a unique name, and WriteAllText
            ' overwrites it. It is deleted right after the encryption call, whether that call
            ' succeeded or not.
            Dim fname_testo As String = Path.GetTempFileName()
            File.WriteAllText(fname_testo, sGenericBuffer)
            Dim ok As Boolean = CreaFileCriptatoDaFile_DAT1(fname_testo, fname, GenerateKey())
            File.Delete(fname_testo)
            If ok Then
                log.Msg("Create_File_Config_Calibrazione_Criptato: ok! fname=" & fname, True)
                Return True
            End If
            log.Err("Create_File_Config_Calibrazione_Criptato: CreaFileCriptatoDaFile_DAT1=false")

        Catch ex As Exception
            log.Err("Create_File_Config_Calibrazione_Criptato: " & ex.ToString)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Fills prmConfigCalibrazione from the .dat1 file, or from built-in defaults when that file is
    ''' absent; in that case it returns True without writing anything. It returns False for a file
    ''' that LeggiFileCriptato can't read, a file with no version, or one that yields fewer than 13
    ''' recognized [parametri] lines; fields already parsed stay in place.
    ''' </summary>
    Public Function Load_Config_Calibrazione_Criptato() As Boolean
        Try
            Dim sBufferDAT As String = ""
            If System.IO.File.Exists(FILE_CONFIG_CALIBRAZIONE_CRIPTATO_DAT) Then
                Try
                    ' The .dat file is removed on every load and is never read here. Only the
                    ' .dat1 file below is parsed, the one Create_File_Config_Calibrazione_Criptato
                    ' writes.
                    File.Delete(FILE_CONFIG_CALIBRAZIONE_CRIPTATO_DAT)
                    log.Msg("Load_Config_Calibrazione_Criptato: delete old file=" & FILE_CONFIG_CALIBRAZIONE_CRIPTATO_DAT, True)

                Catch ex As Exception
                    log.Ex("Load_Config_Calibrazione_Criptato: delete old file=" & FILE_CONFIG_CALIBRAZIONE_CRIPTATO_DAT, ex)
                End Try
            End If
            ' Only the presence of the .dat1 file decides between the defaults and a parsed file.
            Dim fname As String = FILE_CONFIG_CALIBRAZIONE_CRIPTATO_DAT1

            If Not System.IO.File.Exists(fname) Then
                log.Msg("Load_Config_Calibrazione_Criptato: File not exists!", True)
                '--------------CONFIG x Lettori ORY_ONE
                With prmConfigCalibrazione
                    .sInfoVersioneFile = VERSIONE_FILE_CONFIG
                    ' Each voltage and current list holds 20 comma-separated values, each pre-test
                    ' list 16 and each optics list 4. Strings read from a file replace these with
                    ' no count check here.
                    .parametri_tensioni_non_vuoto = "15,15,115,115,115,115,115,115,115,115,15,15,115,115,115,115,0,0,0,0"
                    .parametri_tensioni_a_vuoto = "170,160,0,0,0,0,0,0,0,0,170,160,0,0,0,0,30,32,32,32"
                    .parametri_tensioni_min = "0,0,70,70,70,70,70,70,70,70,15,15,70,70,70,70,0,0,0,0"
                    .parametri_tensioni_max = "1000,1000,190,190,190,190,190,190,190,190,1000,1000,190,190,190,190,1000,1000,1000,1000"
                    .parametri_correnti_min = "300,300,100,100,100,100,100,100,100,100,300,300,100,100,100,100,100,20,20,20"
                    .parametri_correnti_max = "1400,1400,700,700,700,700,700,700,700,700,1400,1400,700,700,700,700,1100,900,900,900"

                    .pre_test_sensori_enable = True
                    .pre_test_sensori_correnti = "300,300,300,300,300,300,300,300,300,300,300,300,300,300,300,300"
                    .pre_test_sensori_tensioni_min = "10,10,10,10,10,10,10,10,10,10,10,10,10,10,10,10"
                    .pre_test_sensori_tensioni_perc_max = 85

                    .ottiche_aperte = "200,200,200,200"
                    .correnti_ottiche_start = "400,100,100,100"
                    .flag_calibra_ir_trasm_con_loop = True
                End With
                Return True
            End If

            If LeggiFileCriptato(fname, sBufferDAT) = False Then
                log.Err("Load_Config_Calibrazione_Criptato: LeggiFileBanconoteCriptato=false")
                Return False
            End If

            ' Same line parsing as Load_Parametri_Da_File_Criptato: split on CR, trim and
            ' lowercase, then treat the line as a section or as key=value.
            Dim righe As String() = sBufferDAT.Split(ControlChars.Cr)
            Dim r As String
            Dim count_parametri_riconosciuti As Integer = 0
            Dim section_name As String = ""
            For Each r In righe
                If IsEmpty(r) = False Then
                    Dim kv As String() = r.Split("=")
                    Dim i As Integer
                    For i = 0 To UBound(kv)
                        kv(i) = kv(i).Trim().ToLower
                    Next
                    'vedi se e` la section name
                    If UBound(kv) = 0 Then
                        If kv(0) Like "[[]*[]]" Then
                            section_name = kv(0).Trim.ToLower
                        End If
                    Else
                        Dim k As String = kv(1)
                        Dim bConverted As Boolean = False
                        ' The yes-list accepts several spellings of true, so a hand-edited file
                        ' may use yes, si or 1 as well as the True that
                        ' Create_File_Config_Calibrazione_Criptato writes. Everything else reads
                        ' as False.
                        Select Case kv(1)
                            Case "y", "yes", "s", "si", "sì", "1", "t", "true", "v", "vero", "ya"
                                bConverted = True
                        End Select
                        Dim val_int As Integer = 0
                        ' Only pre_test_sensori_tensioni_perc_max uses this value. A non-numeric
                        ' value, or one too large for CInt, leaves it at 0 instead of failing the
                        ' load.
                        If IsNumeric(kv(1)) Then
                            Try
                                val_int = CInt(kv(1))
                            Catch ex As Exception

                            End Try
                        End If
                        If section_name = "[info]" Then
                            Select Case kv(0)
                                Case "version"
                                    ' Stored lowercased and with any v. prefix the writer added.
                                    prmConfigCalibrazione.sInfoVersioneFile = k
                                Case "data"
                                    prmConfigCalibrazione.sInfoData = k
                            End Select
                        End If
                        If section_name = ("[parametri]") Then
                            ' Any [parametri] key outside this list sets b_found_param to False
                            ' and is not counted, so unknown keys are ignored rather than
                            ' rejected.
                            Dim b_found_param As Boolean = True
                            Select Case kv(0)
                                Case "calibrazione_con_cartina"
                                    prmConfigCalibrazione.parametri_tensioni_non_vuoto = k
                                Case "calibrazione_a_vuoto"
                                    prmConfigCalibrazione.parametri_tensioni_a_vuoto = k
                                Case "limiti_min_tensione"
                                    prmConfigCalibrazione.parametri_tensioni_min = k
                                Case "limiti_max_tensione"
                                    prmConfigCalibrazione.parametri_tensioni_max = k
                                Case "limiti_min_corrente"
                                    prmConfigCalibrazione.parametri_correnti_min = k
                                Case "limiti_max_corrente"
                                    prmConfigCalibrazione.parametri_correnti_max = k

                                Case "flag_pre_test_sensori_enable"
                                    prmConfigCalibrazione.pre_test_sensori_enable = bConverted
                                Case "pre_test_sensori_correnti"
                                    prmConfigCalibrazione.pre_test_sensori_correnti = k
                                Case "pre_test_sensori_tensioni_min"
                                    prmConfigCalibrazione.pre_test_sensori_tensioni_min = k
                                Case "pre_test_sensori_tensioni_perc_max"
                                    prmConfigCalibrazione.pre_test_sensori_tensioni_perc_max = val_int

                                Case "ottiche_aperto"
                                    prmConfigCalibrazione.ottiche_aperte = k
                                Case "ottiche_start"
                                    prmConfigCalibrazione.correnti_ottiche_start = k
                                Case "flag_calibra_trasm_a_vuoto_loop_pc"
                                    prmConfigCalibrazione.flag_calibra_ir_trasm_con_loop = bConverted
                                Case Else
                                    b_found_param = False
                            End Select
                            If b_found_param Then
                                ' Counts matching lines, not distinct keys, so a file that repeats
                                ' one key thirteen times also reaches the threshold.
                                count_parametri_riconosciuti += 1
                            End If
                        End If
                    End If
                End If
            Next
            ' The structure isn't reset before parsing, so a version left by an earlier load in
            ' the same run also satisfies this check.
            If IsEmpty(prmConfigCalibrazione.sInfoVersioneFile) Then
                log.Err("Load_Config_Calibrazione_Criptato: sInfoVersioneFile=" & prmConfigCalibrazione.sInfoVersioneFile)
                Return False
            End If
            ' 13 equals the number of [parametri] keys in the Select above, so a file written by
            ' Create_File_Config_Calibrazione_Criptato, which writes each key once, meets it
            ' exactly.
            If count_parametri_riconosciuti < 13 Then
                log.Err("Load_Config_Calibrazione_Criptato: count_parametri_riconosciuti=" & count_parametri_riconosciuti)
                Return False
            End If

            log.Msg("Load_Config_Calibrazione_Criptato: ok! sInfoVersioneFile=" & prmConfigCalibrazione.sInfoVersioneFile & "; sInfoData=" & prmConfigCalibrazione.sInfoData, True)
            Return True
        Catch ex As Exception
            log.Err("Load_Config_Calibrazione_Criptato: " & ex.ToString)
        End Try
        Return False
    End Function


#End Region


    ''' <summary>
    ''' Reads Config.ini into prmConfig, passing each key's default to cIniFiles. valid is cleared
    ''' first and set only after every read has succeeded, so an exception leaves it False and the
    ''' method returns False. file_exist only records whether the file was present.
    ''' </summary>
    Public Function Load_Config() As Boolean
        Try
            Dim objIniFile As cIniFiles = New cIniFiles(FILE_CONFIG)
            Dim fname As String = objIniFile.FileName
            With prmConfig
                'inizializza variabili
                .valid = False
                .file_name = fname
                .file_exist = System.IO.File.Exists(fname)
                'lingua
                .language = GetLinguaDaStringa(objIniFile.GetString("Opzioni", "Language", ""))

                .flag_log_comunicazioni = objIniFile.GetBoolean("Admin", "enable_log_comm", False)
                .flag_enable_controlli_compatibility_all = objIniFile.GetBoolean("Admin", "enable_controlli_pacchetto", True)
                ' The port number is read as an integer and kept as a string; Save_Config converts
                ' it back with CInt.
                .num_porta_com = CStr(objIniFile.GetInteger("Seriale", "com", 1))
                .flag_usa_rts_power_on = objIniFile.GetBoolean("Seriale", "usa_rts", False)
                .cct_address = objIniFile.GetString("CCTalk", "address", "28")
                .flag_en_cct_address_automatic_search = objIniFile.GetBoolean("CCTalk", "flag_en_cct_address_automatic_search", True)
                .pacchetto_path_last = objIniFile.GetString("Admin", "pacchetto", "")
                .flag_abilita_tools = objIniFile.GetBoolean("Admin", "enable_tools", False)
                .flag_aggiorna_slow = objIniFile.GetBoolean("Admin", "aggiorna_slow", True)
                .flag_enable_log = objIniFile.GetBoolean("Admin", "enable_log", True)
                .user = objIniFile.GetString("Admin", "user", "")

                ' Never read from the file, so super-user mode is always off after a load.
                .flag_enable_super_user = False
                ' The integer from the file is cast straight to the enum, so an out-of-range
                ' number is kept as it is.
                .livello_sens_af = CType(objIniFile.GetInteger("Calib", "livello_sens_af", 0), FormLettoreCalibrazione.LIVELLI_SENSI_AF)
            End With

            prmConfig.valid = True
            Return prmConfig.valid
        Catch ex As Exception
            log.Err("Load_ConfigLocal: " & ex.ToString)
        End Try
        prmConfig.valid = False
        Return False
    End Function

    ''' <summary>
    ''' Writes back only part of prmConfig: Load_Config reads enable_log_comm,
    ''' enable_controlli_pacchetto and user, but none of them is written here. A non-numeric
    ''' num_porta_com makes CInt throw, which is logged and returns False after the Language write
    ''' has already been made.
    ''' </summary>
    Public Function Save_Config() As Boolean
        Try
            Dim objIniFile As cIniFiles = New cIniFiles(FILE_CONFIG)
            Dim fname As String = objIniFile.FileName
            With prmConfig

                objIniFile.WriteString("Opzioni", "Language", .language.ToString.Trim)

                objIniFile.WriteInteger("Seriale", "com", CInt(.num_porta_com))
                objIniFile.WriteBoolean("Seriale", "usa_rts", .flag_usa_rts_power_on)
                objIniFile.WriteString("CCTalk", "address", .cct_address)
                objIniFile.WriteBoolean("CCTalk", "flag_en_cct_address_automatic_search", .flag_en_cct_address_automatic_search)

                objIniFile.WriteString("Admin", "pacchetto", .pacchetto_path_last)
                objIniFile.WriteBoolean("Admin", "enable_tools", .flag_abilita_tools)
                objIniFile.WriteBoolean("Admin", "aggiorna_slow", .flag_aggiorna_slow)
                objIniFile.WriteBoolean("Admin", "enable_log", .flag_enable_log)

                objIniFile.WriteInteger("Calib", "livello_sens_af", CInt(.livello_sens_af))

            End With

            Return True
        Catch ex As Exception
            log.Err("Save_Config: " & ex.ToString)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Translates the phrase code and passes an empty caption, so the string overload below fills
    ''' in the translated application name.
    ''' </summary>
    Public Function MostraMessageBox(ByVal codice_frase As FRASI, ByVal button As MessageBoxButtons, ByVal icon As MessageBoxIcon) As DialogResult
        Try
            Dim testo As String = Traduci(codice_frase, OPZIONI_TRADUCI_FRASE.AS_IT_IS)

            Return MostraMessageBox(testo, button, icon, "")
        Catch ex As Exception
            log.Ex("MostraMessageBox", ex)
        End Try
        Return DialogResult.Cancel
    End Function

    ''' <summary>
    ''' Shows text that is already translated, replacing an empty caption with the translated
    ''' application name. Any exception is logged and reported as DialogResult.Cancel, so callers
    ''' see a failure the same way as a dismissed box.
    ''' </summary>
    Public Function MostraMessageBox(ByVal testo_gia_tradotto As String, ByVal button As MessageBoxButtons, ByVal icon As MessageBoxIcon, Optional ByVal sCaption As String = "") As DialogResult
        Try
            If IsEmpty(sCaption) Then
                sCaption = Traduci(FRASI.NOME_APPLICAZIONE, OPZIONI_TRADUCI_FRASE.AS_IT_IS)
            End If
            Return MessageBox.Show(testo_gia_tradotto, sCaption, button, icon)
        Catch ex As Exception
            log.Ex("MostraMessageBox", ex)
        End Try

        Return DialogResult.Cancel
    End Function


    ''' <summary>
    ''' These wrappers only fix the button set and icon. They do not translate the text, so pass it
    ''' in already translated.
    ''' </summary>
    Public Function MostraMessageBox_Warning(ByVal testo As String, Optional ByVal caption As String = "") As DialogResult
        Return MostraMessageBox(testo, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, caption)
    End Function
    Public Function MostraMessageBox_Error(ByVal testo As String, Optional ByVal caption As String = "") As DialogResult
        Return MostraMessageBox(testo, MessageBoxButtons.OK, MessageBoxIcon.Error, caption)
    End Function
    Public Function MostraMessageBox_Question_OkCancel(ByVal testo As String, Optional ByVal caption As String = "") As DialogResult
        Return MostraMessageBox(testo, MessageBoxButtons.OKCancel, MessageBoxIcon.Question, caption)
    End Function
    Public Function MostraMessageBox_Question_YesNo(ByVal testo As String, Optional ByVal caption As String = "") As DialogResult
        Return MostraMessageBox(testo, MessageBoxButtons.YesNo, MessageBoxIcon.Question, caption)
    End Function
    Public Function MostraMessageBox_Warning_OkCancel(ByVal testo As String, Optional ByVal caption As String = "") As DialogResult
        Return MostraMessageBox(testo, MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, caption)
    End Function

    ''' <summary>
    ''' Collapses CCTalk communication results into test result codes. ACK, ACK_TUNNEL and OK all
    ''' become OK, and a NACK on the tunnel maps to ERR_COMUNICAZIONE_SPI. Any result not listed
    ''' becomes ERR_COMUNICAZIONE; ERRORE comes back only for an explicit ERRORE or an exception.
    ''' </summary>
    Public Function Get_Codice_Da_Err_Comunicazione(ByVal res As CMyCCTalk.RISULTATO_COMUNICAZIONE) As CODICI_RESULT_COLLAUDO
        Try
            Select Case res
                Case CMyCCTalk.RISULTATO_COMUNICAZIONE.ACK
                    Return CODICI_RESULT_COLLAUDO.OK
                Case CMyCCTalk.RISULTATO_COMUNICAZIONE.ACK_TUNNEL
                    Return CODICI_RESULT_COLLAUDO.OK
                Case CMyCCTalk.RISULTATO_COMUNICAZIONE.OK
                    Return CODICI_RESULT_COLLAUDO.OK
                Case CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE
                    Return CODICI_RESULT_COLLAUDO.ERRORE
                Case CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE_SERIALE
                    Return CODICI_RESULT_COLLAUDO.ERR_SERIALE

                Case CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE_NACK
                    Return CODICI_RESULT_COLLAUDO.ERR_COMUN_NACK
                Case CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE_NACK_TUNNEL
                    Return CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE_SPI
                Case CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE_RISPOSTA_NON_VALIDA
                    Return CODICI_RESULT_COLLAUDO.ERR_COMUN_RISPOSTA_NON_VALIDA
                Case CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE_IN_MONITOR
                    Return CODICI_RESULT_COLLAUDO.ERR_DISPOSITIVO_IN_MONITOR
                Case Else
                    Return CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE
            End Select

        Catch ex As Exception
            log.Ex("Get_Codice_Da_Err_Comunicazione", ex)
        End Try
        Return CODICI_RESULT_COLLAUDO.ERRORE
    End Function


    Public Enum TIPO_DISPOSITIVO_LETTORE
        NON_LO_SO = 0
        BILLY_ONE = 1
        ORY_ONE = 2
    End Enum

    ''' <summary>
    ''' Values are set explicitly and leave gaps, for example 17 jumps to 25 and 39 to 90, so the
    ''' numbers don't follow declaration order; give any new member its own explicit value.
    ''' </summary>
    Public Enum CODICI_RESULT_COLLAUDO
        OK = 0
        ABORT = 1
        ERRORE = 2
        ERR_SERIALE = 3
        ERR_COMUNICAZIONE = 4
        ERR_IMPOSTAZIONI = 5
        ERR_SENSORI = 6
        ERR_OTTICHE = 7
        ERR_CALIBRAZIONE = 8
        ERR_DIPSWITCH = 9
        ERR_CRC = 10
        ERR_MOTORE = 11
        ERR_TEST_BANCONOTE = 12
        ERR_FILES_NON_COMPATIBILI = 13
        ERR_SW_VERSION_OLD = 14
        ERR_DISPOSITIVO_IN_MONITOR = 15
        ERR_IDENTIFICAZIONE_DISPOSITIVO = 16
        ERR_IMPORT_FILE = 17

        ERR_STATO_DISPOSITIVO = 25
        ERR_COMUN_RISPOSTA_NON_VALIDA = 26
        ERR_COMUN_NACK = 27
        ERR_COMUNICAZIONE_SPI = 31
        ERR_SCRITTURA_FLASH = 39

        ERR_FW_VERSION_OLD = 90
        ERR_ANTIFRODE = 106
        ERR_MASK_NOT_ZERO = 107
        ERR_COMUNICAZIONE_STACKER = 108
        ERR_STACKER_PIENO = 109

        ERR_IDENTIFICAZIONE_STACKER = 129
        ERR_STACKER_IN_MONITOR = 130

        PATA_NON_CONNESSO = 131
        OPERAZIONE_FALLITA = 132
        ERRORE_FILE_CALIB_NON_CARICABILE = 133
    End Enum

    ''' <summary>
    ''' Codice di ritorno di FormSelezionaBanconote (codice_ritorno).
    ''' </summary>
    Public Enum CODICI_RETURN_FORM_SELEZIONA_BANCONOTE
        OK = 0
        ANNULLA = 1
        CHIUSO = 2
    End Enum

    Public Enum TIPO_CHECKSUM_CCTALK As Integer
        SIMPLE_CHECKSUM_8_BIT = 0
        CRC_16_BIT = 1
    End Enum


    ''' <summary>
    ''' Runtime copy of the Config.ini settings. valid and file_exist describe the last Load_Config
    ''' rather than coming from the file, and file_name is the path that cIniFiles reported.
    ''' </summary>
    Public Structure tPrmConfig
        Public file_exist As Boolean
        Public file_name As String

        Public valid As Boolean

        Public flag_log_comunicazioni As Boolean
        Public flag_enable_controlli_compatibility_all As Boolean

        Public language As LINGUE

        Public num_porta_com As String
        Public cct_address As String
        Public flag_en_cct_address_automatic_search As Boolean

        Public pacchetto_path_last As String
        Public flag_abilita_tools As Boolean
        Public flag_aggiorna_slow As Boolean
        Public flag_enable_log As Boolean

        Public flag_enable_super_user As Boolean

        Public user As String
        Public flag_usa_rts_power_on As Boolean

        Public livello_sens_af As FormLettoreCalibrazione.LIVELLI_SENSI_AF


    End Structure

End Module
