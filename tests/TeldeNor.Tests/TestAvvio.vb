' L'avvio: i suoi lavori (configurazione, opzioni, lingua) e le regole su cui poggiano.
' Le classi condividono lo stato globale di ModulePublic, quindi stanno in una sola collezione.
Imports System.Drawing
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Tests the startup code against the globals it shares with the program: Save_Config and
''' Load_Config on a temporary FILE_CONFIG, the address check in FormOpzioni, FormMain's private
''' TraduciForm, the version comparisons and the encrypted calibration loader. Tests that point a
''' global path elsewhere keep the old path and put it back in Finally. Both classes carry the
''' "StatoGlobale" collection name because xUnit runs the tests of one collection one after the
''' other, never in parallel. These tests need that, since they all write the same shared fields.
''' </summary>
<Collection("StatoGlobale")>
Public Class LavoriAvvio

    <Fact>
    Public Sub Config_SalvataERiletta_TieneLeScelte()
        ' Kept so that Finally can point FILE_CONFIG back at the program's file whatever the
        ' asserts do.
        Dim salvato = FILE_CONFIG
        ' GetTempFileName creates the empty file, so the path exists before anything is written to
        ' it.
        FILE_CONFIG = Path.GetTempFileName()
        Try
            ' user non è scritto da Save_Config: si mette a mano e deve sopravvivere.
            File.WriteAllText(FILE_CONFIG, "[Admin]" & vbCrLf & "user=tecnico" & vbCrLf)
            ' Language, port, address and automatic search get values other than the defaults
            ' checked in Config_FileOChiaveMancante_DannoIDefault (ITA, "1", "28", True), so a key
            ' that Save_Config skipped or Load_Config ignored would come back as the default and
            ' fail its assert.
            prmConfig.language = LINGUE.ENG
            prmConfig.num_porta_com = "7"
            prmConfig.cct_address = "2B"
            prmConfig.flag_en_cct_address_automatic_search = False
            prmConfig.flag_abilita_tools = True
            prmConfig.flag_aggiorna_slow = False
            prmConfig.flag_enable_log = False
            Assert.True(Save_Config())

            ' A fresh structure discards the values set above, so every assert below can pass only
            ' through what Load_Config read from the file.
            prmConfig = New tPrmConfig()
            Assert.True(Load_Config())
            ' file_exist is True here because the temporary file is present; with a missing file
            ' it is False, as the defaults test shows.
            Assert.True(prmConfig.file_exist)
            Assert.Equal(LINGUE.ENG, prmConfig.language)
            Assert.Equal("7", prmConfig.num_porta_com)
            Assert.Equal("2B", prmConfig.cct_address)
            Assert.False(prmConfig.flag_en_cct_address_automatic_search)
            Assert.True(prmConfig.flag_abilita_tools)
            Assert.False(prmConfig.flag_aggiorna_slow)
            Assert.False(prmConfig.flag_enable_log)
            Assert.Equal("tecnico", prmConfig.user)
        Finally
            ' The file is deleted while FILE_CONFIG still holds the temporary path; swapping these
            ' two lines would delete the program's configuration file instead.
            File.Delete(FILE_CONFIG)
            FILE_CONFIG = salvato
        End Try
    End Sub

    <Fact>
    Public Sub OpzioniAvanzate_IndirizzoNonValido_CampoRossoEDialogoAperto()
        ' Starting from a valid stored address lets each rejected attempt be checked against it: a
        ' refused value must leave "28" unchanged.
        prmConfig.cct_address = "28"
        Dim f As New FormOpzioni()
        Try
            f.Show()
            ' Both values must be refused: the combo turns red, the form stays open and prmConfig
            ' keeps the old address.
            For Each sbagliato In {"G1", "00"}
                f.ComboBoxAddress.Text = sbagliato
                f.ButtonOk.PerformClick()
                Assert.Equal(Color.Red.ToArgb(), f.ComboBoxAddress.BackColor.ToArgb())
                Assert.False(f.IsDisposed, sbagliato)
                Assert.Equal("28", prmConfig.cct_address)
            Next
            ' Lowercase hex is accepted and stored uppercase, "2a" becoming "2A"; closing a form
            ' opened with Show disposes it, hence IsDisposed after the accepted OK.
            f.ComboBoxAddress.Text = "2a"
            f.ButtonOk.PerformClick()
            Assert.True(f.IsDisposed)
            Assert.Equal("2A", prmConfig.cct_address)
        Finally
            ' Covers a failed assert that leaves the form open; disposing a form that is already
            ' disposed does nothing more.
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub Lingua_TraduciForm_CambiaIMenu()
        Dim salvata = lingua_impostata
        Dim f As New FormMain()
        ' TraduciForm is private, so it is found by reflection with NonPublic and Instance; Invoke
        ' with Nothing passes it no arguments.
        Dim traduciForm = GetType(FormMain).GetMethod("TraduciForm", BindingFlags.NonPublic Or BindingFlags.Instance)
        Try
            lingua_impostata = LINGUE.ITA
            traduciForm.Invoke(f, Nothing)
            Assert.Equal("Esci", f.ExitToolStripMenuItem.Text)
            Assert.Equal("Opzioni", f.OptionsToolStripMenuItem.Text)

            ' Calling it a second time with the other language checks that the texts are rewritten
            ' on each call, not only on the first.
            lingua_impostata = LINGUE.ENG
            traduciForm.Invoke(f, Nothing)
            Assert.Equal("Exit", f.ExitToolStripMenuItem.Text)
            Assert.Equal("Options", f.OptionsToolStripMenuItem.Text)
        Finally
            lingua_impostata = salvata
            f.Dispose()
        End Try
    End Sub
End Class

''' <summary>
''' Rules under startup: version strings compared part by part, the keys the calibration file must
''' hold, and the defaults used when the configuration file or one of its keys is missing.
''' </summary>
<Collection("StatoGlobale")>
Public Class RegoleAvvio

    <Fact>
    Public Sub Versioni_ConfrontoNumericoPerParti()
        ' Come in IdentificaLettoreDaScheda: "U<monitor>P<applicativo>".
        Assert.True(Confronta_Versioni_U_Monitor("U2.0P1.1.1", "=", "2.0"))
        ' A missing part counts as zero: "U2P1.1.1" has monitor version 2, which equals 2.0.
        Assert.True(Confronta_Versioni_U_Monitor("U2P1.1.1", "=", "2.0"))
        Assert.False(Confronta_Versioni_U_Monitor("U2.1P1.1.1", "=", "2.0"))
        Assert.True(Confronta_Versioni_P_Applicativo("U1.0P2.1.8", ">=", "2.1.8"))
        ' Parts are compared as numbers, so 2.1.10 is above 2.1.8, whereas as text "10" would sort
        ' before "8".
        Assert.True(Confronta_Versioni_P_Applicativo("U1.0P2.1.10", ">=", "2.1.8"))
        Assert.False(Confronta_Versioni_P_Applicativo("U1.0P2.1.7", ">=", "2.1.8"))
        ' Come per i file ARM3: firmware "A" sotto 4.0.4 o sconosciuto è troppo vecchio.
        Assert.True(Confronta_Versioni_A_Applicativo("U1.0A4.0.3", "<", "4.0.4"))
        Assert.False(Confronta_Versioni_A_Applicativo("U1.0A4.0.10", "<", "4.0.4"))
        ' An empty version string, with no "A" part at all, counts as below 4.0.4.
        Assert.True(Confronta_Versioni_A_Applicativo("", "<", "4.0.4"))
    End Sub

    ''' <summary>
    ''' The 13 keys of the [parametri] section; several differ from the field names they fill, such
    ''' as ottiche_start for correnti_ottiche_start and flag_calibra_trasm_a_vuoto_loop_pc for
    ''' flag_calibra_ir_trasm_con_loop.
    ''' </summary>
    Private Shared ReadOnly ChiaviCalibrazione As String() = {
        "calibrazione_con_cartina", "calibrazione_a_vuoto", "limiti_min_tensione", "limiti_max_tensione",
        "limiti_min_corrente", "limiti_max_corrente", "flag_pre_test_sensori_enable", "pre_test_sensori_correnti",
        "pre_test_sensori_tensioni_min", "pre_test_sensori_tensioni_perc_max", "ottiche_aperto", "ottiche_start",
        "flag_calibra_trasm_a_vuoto_loop_pc"}

    ' azione(cartella) con i file della configurazione di calibrazione in una cartella temporanea.
    Private Shared Function ConCalibrazioneIn(Of T)(azione As Func(Of String, T)) As T
        ' A random subfolder of the temporary directory, deleted recursively in Finally together
        ' with the plain-text file and both calibration files.
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Dim salvati = {FILE_CONFIG_CALIBRAZIONE_CRIPTATO_DAT, FILE_CONFIG_CALIBRAZIONE_CRIPTATO_DAT1}
        Try
            FILE_CONFIG_CALIBRAZIONE_CRIPTATO_DAT = Path.Combine(dir, "c.dat")
            FILE_CONFIG_CALIBRAZIONE_CRIPTATO_DAT1 = Path.Combine(dir, "c.dat1")
            ' The action runs while both global paths point into the folder; its result is
            ' returned after Finally has restored them and removed the folder.
            Return azione(dir)
        Finally
            FILE_CONFIG_CALIBRAZIONE_CRIPTATO_DAT = salvati(0)
            FILE_CONFIG_CALIBRAZIONE_CRIPTATO_DAT1 = salvati(1)
            Directory.Delete(dir, True)
        End Try
    End Function

    ' Scrive il testo in chiaro e lo cripta in .dat1 con la chiave che usa il programma.
    Private Shared Function CaricaCalibrazione(chiavi As IEnumerable(Of String)) As Boolean
        Return ConCalibrazioneIn(Function(dir)
                                     Dim testo = "[info]" & vbCrLf & "version=v.9.9" & vbCrLf & "[parametri]" & vbCrLf
                                     For Each c In chiavi
                                         ' Like matches keys starting with "flag_": those get
                                         ' "True", every other key gets "77".
                                         testo &= c & "=" & If(c Like "flag_*", "True", "77") & vbCrLf
                                     Next
                                     File.WriteAllText(Path.Combine(dir, "chiaro.txt"), testo)
                                     Assert.True(CreaFileCriptatoDaFile_DAT1(Path.Combine(dir, "chiaro.txt"), FILE_CONFIG_CALIBRAZIONE_CRIPTATO_DAT1, GenerateKey()))
                                     ' Cleared so that the values checked afterwards can only come
                                     ' from the encrypted file; only the .dat1 path holds a file,
                                     ' c.dat is never written.
                                     prmConfigCalibrazione = Nothing
                                     Return Load_Config_Calibrazione_Criptato()
                                 End Function)
    End Function

    <Fact>
    Public Sub Calibrazione_ServonoTutteLe13Chiavi()
        Assert.True(CaricaCalibrazione(ChiaviCalibrazione))
        Assert.Equal("v.9.9", prmConfigCalibrazione.sInfoVersioneFile)
        ' Text fields keep "77" as a string, while pre_test_sensori_tensioni_perc_max becomes the
        ' number 77 and the flag key becomes True.
        Assert.Equal("77", prmConfigCalibrazione.parametri_tensioni_non_vuoto)
        Assert.Equal("77", prmConfigCalibrazione.correnti_ottiche_start)
        Assert.Equal(77, prmConfigCalibrazione.pre_test_sensori_tensioni_perc_max)
        Assert.True(prmConfigCalibrazione.flag_calibra_ir_trasm_con_loop)

        ' Skip(1) drops calibrazione_con_cartina; with one of the 13 keys missing the load reports
        ' failure.
        Assert.False(CaricaCalibrazione(ChiaviCalibrazione.Skip(1)))
    End Sub

    <Fact>
    Public Sub Calibrazione_SalvataERiletta()
        Assert.Equal("190,180,170,160", ConCalibrazioneIn(Function(dir)
                                                              Assert.True(Load_Config_Calibrazione_Criptato()) ' nessun file: i default
                                                              ' One field is changed between the default load and
                                                              ' the save, so reading it back proves the round trip
                                                              ' through the encrypted file.
                                                              prmConfigCalibrazione.ottiche_aperte = "190,180,170,160"
                                                              Assert.True(Create_File_Config_Calibrazione_Criptato())
                                                              prmConfigCalibrazione = Nothing
                                                              Assert.True(Load_Config_Calibrazione_Criptato())
                                                              Return prmConfigCalibrazione.ottiche_aperte
                                                          End Function))
    End Sub

    <Fact>
    Public Sub Config_FileOChiaveMancante_DannoIDefault()
        Dim salvato = FILE_CONFIG
        ' A random name that is never created, so Load_Config finds no file.
        FILE_CONFIG = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".ini")
        Try
            ' A missing file is not an error: Load_Config returns True with file_exist False and
            ' the fields at their defaults.
            Assert.True(Load_Config())
            Assert.False(prmConfig.file_exist)
            Assert.Equal(LINGUE.ITA, prmConfig.language)
            Assert.Equal("1", prmConfig.num_porta_com)
            Assert.Equal("28", prmConfig.cct_address)
            Assert.True(prmConfig.flag_en_cct_address_automatic_search)

            ' A file with only the address key: that key is read and the others keep their
            ' defaults, so automatic search stays on even though an address is given.
            File.WriteAllText(FILE_CONFIG, "[CCTalk]" & vbCrLf & "address=2C" & vbCrLf)
            Assert.True(Load_Config())
            Assert.Equal("2C", prmConfig.cct_address)
            Assert.True(prmConfig.flag_en_cct_address_automatic_search)
            Assert.Equal("1", prmConfig.num_porta_com)
        Finally
            File.Delete(FILE_CONFIG)
            FILE_CONFIG = salvato
        End Try
    End Sub
End Class
