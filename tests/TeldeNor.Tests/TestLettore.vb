' I lavori sul lettore (Leggi info, Log: Read Flash Parameters, Modifica parametri lettore)
' e le regole su cui poggiano. FormMain lavora come al clic dell'utente: StartOperazione e poi i tick
' del suo automa, sul CLettoreBanconote di LettoreDiProva. Il log va in una cartella temporanea.
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Base for the FormMain tests: its constructor points prmConfig at the simulated reader's port
''' with address 28 and automatic search, and sends ModulePublic.log to a temporary folder; Dispose
''' puts both globals back and deletes that folder and any package folders made. xUnit creates and
''' disposes a new test-class instance for each test, so each test gets its own FormMain and log
''' folder. Private members are reached through Chiama, Campo and Imposta. Passi runs AutomaMain
''' steps directly, Avvia starts an operation and steps to a given state, and Rispondi answers a
''' modal dialog from a timer.
''' </summary>
Public MustInherit Class ConFormMain
    Implements IDisposable

    Protected Const NASCOSTO = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance
    Protected ReadOnly frm As New FormMain()
    ''' <summary>
    ''' A random folder under the temporary directory for the log file, deleted in Dispose.
    ''' </summary>
    Protected ReadOnly cartellaLog As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Field initializers run before the body of Sub New, so these two hold the global values from
    ''' before the constructor changes them; Dispose assigns them back.
    ''' </summary>
    Private ReadOnly config As tPrmConfig = prmConfig
    Private ReadOnly logSalvato As CMyLog = ModulePublic.log
    ''' <summary>
    ''' Used only by Rispondi, ticking every 50 ms.
    ''' </summary>
    Private ReadOnly timer As New Timer With {.Interval = 50}
    ''' <summary>
    ''' Package folders created by PacchettoInFiles, removed in Dispose.
    ''' </summary>
    Private ReadOnly pacchetti As New List(Of String)

    Sub New()
        ' The simulated reader's port, with address "28" and automatic search on, so a test with
        ' the reader at another address relies on the search.
        prmConfig.num_porta_com = CStr(LettoreDiProva.NUM_PORTA)
        prmConfig.cct_address = "28"
        prmConfig.flag_en_cct_address_automatic_search = True
        prmConfig.flag_log_comunicazioni = False
        ' The log goes to cartellaLog, where the flash test reads it back.
        ModulePublic.log = New CMyLog(True, 90, cartellaLog, "")
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        ' The timer goes first so no Rispondi tick runs against a disposed form.
        timer.Dispose()
        frm.Dispose()
        prmConfig = config
        ModulePublic.log = logSalvato
        Directory.Delete(cartellaLog, True)
        For Each p In pacchetti
            Directory.Delete(p, True)
            ' Files\ itself is removed only once it is empty, so package folders that were there
            ' before the test stay.
            If Not Directory.EnumerateFileSystemEntries(Path.GetDirectoryName(p)).Any() Then Directory.Delete(Path.GetDirectoryName(p))
        Next
    End Sub

    ' Cartella pacchetto in Files\ con le righe date in Impostazioni.txt; Dispose la toglie, e Files\ se resta vuota.
    Protected Function PacchettoInFiles(nome As String, ParamArray impostazioni() As String) As String
        ' Created under Application.StartupPath\Files\nome, with the given lines joined by CRLF in
        ' Impostazioni.txt.
        Dim cartella = Directory.CreateDirectory(Path.Combine(Application.StartupPath, "Files", nome)).FullName
        File.WriteAllText(Path.Combine(cartella, "Impostazioni.txt"), String.Join(vbCrLf, impostazioni))
        pacchetti.Add(cartella)
        Return cartella
    End Function

    ''' <summary>
    ''' ByRef parameters of the invoked method are written back into args, which is how the tests
    ''' read result codes.
    ''' </summary>
    Protected Function Chiama(nome As String, ParamArray args() As Object) As Object
        Return GetType(FormMain).GetMethod(nome, NASCOSTO).Invoke(frm, args)
    End Function

    Protected Shared Function Campo(o As Object, nome As String) As Object
        Return o.GetType().GetField(nome, NASCOSTO).GetValue(o)
    End Function

    ' Scrive un campo di FormMain o, con "struttura.campo", di una sua struttura privata.
    Protected Sub Imposta(campo As String, valore As Object)
        ' One name is a field of FormMain; two names, split at the dot, are a field inside one of
        ' its structure fields.
        Dim nomi = campo.Split("."c)
        Dim fi = GetType(FormMain).GetField(nomi(0), NASCOSTO)
        If nomi.Length = 2 Then
            Dim v As ValueType = CType(fi.GetValue(frm), ValueType) ' inscatolata, non copiata
            ' SetValue changes the boxed structure; valore then becomes that box, so the SetValue
            ' below stores the whole updated structure in the form.
            v.GetType().GetField(nomi(1)).SetValue(v, valore)
            valore = v
        End If
        ' Enum fields take their value as a name: Imposta("stato_automa_main", "BOOT") goes
        ' through Enum.Parse.
        fi.SetValue(frm, If(fi.FieldType.IsEnum, [Enum].Parse(fi.FieldType, CStr(valore)), valore))
    End Sub

    ' I tick del timer di FormMain finche` l'automa arriva nello stato dato (o torna in IDLE).
    Protected Sub Passi(finoA As String)
        Dim t = Stopwatch.StartNew()
        ' Each iteration is one step of the state machine, what one tick of the form's timer would
        ' do.
        Do
            Chiama("AutomaMain")
        Loop Until {finoA, "IDLE"}.Contains(Campo(frm, "stato_automa_main").ToString()) OrElse t.ElapsedMilliseconds > 30000
        Assert.Equal(finoA, Campo(frm, "stato_automa_main").ToString())
    End Sub

    ' Come il pulsante o la voce di menu, con FormMain in IDLE.
    Protected Sub Avvia(p As LettoreDiProva, op As FormMain.TIPO_OPERAZIONE, Optional finoA As String = "IDLE")
        ' The reader is set before StartOperazione, and the state machine uses it in every step.
        Imposta("objLettore", p.Lettore)
        Chiama("StartOperazione", op)
        Passi(finoA)
    End Sub

    ' Risponde come l'utente, dal suo ciclo modale, alla prima finestra modale scelta da quale.
    Protected Sub Rispondi(quale As Func(Of Form, Boolean), azione As Action(Of Form))
        AddHandler timer.Tick,
            Sub()
                ' Looks for a visible modal form that quale accepts.
                Dim f = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Modal AndAlso x.Visible AndAlso quale(x))
                If f Is Nothing Then Return
                ' Stopped before the action, so one call answers one dialog once even if the
                ' action takes longer than a tick.
                timer.Stop()
                azione(f)
            End Sub
        ' Started before the caller opens the dialog: the Windows Forms timer then ticks inside
        ' the dialog's modal loop on the same thread.
        timer.Start()
    End Sub

    Protected Shared Function Esa(b As Byte(), inizio As Integer, n As Integer) As String
        ' BitConverter gives "0A-1B"; removing the dashes leaves "0A1B".
        Return BitConverter.ToString(b, inizio, n).Replace("-", "")
    End Function
End Class

''' <summary>
''' Whole operations run as after the user's click, each test starting with FormMain in IDLE.
''' </summary>
<Collection("StatoGlobale")>
Public Class LavoriLettore
    Inherits ConFormMain

    Sub New()
        ' Drives FormMain from its initial state to IDLE so every test can start operations at
        ' once.
        Passi("IDLE") ' BOOT
    End Sub

    <Fact>
    Public Sub LeggiInfo_TrovaIlLettoreSu29EMostraLeInfo_SenzaLettoreErroreDiComunicazione()
        ' The package is created before BOOT runs again, so the list filled during BOOT contains
        ' PROVA, as asserted further on.
        PacchettoInFiles("TN_PROVA_LETTORE", "[pacchetto]", "nome=PROVA")
        Imposta("stato_automa_main", "BOOT")
        Passi("IDLE")
        ' Start stays disabled until a reader has been read.
        Assert.False(frm.ButtonStart.Enabled)
        ' The reader answers at 29 while the configured address is 28, so only the automatic
        ' search reaches it; 0x29 is the 41 shown in the info text.
        Using p As New LettoreDiProva("--indirizzo", "29")
            ' Stepping stops at FINE_OK so the flag can change before the remaining steps.
            Avvia(p, FormMain.TIPO_OPERAZIONE.SOLO_LETTURA_INFO, "FINE_OK")
            ' Ricerca finita: ora il flag decide solo il MessageBox con l'indirizzo trovato.
            prmConfig.flag_en_cct_address_automatic_search = False
            Passi("IDLE")
            Assert.Equal(&H29, CInt(p.Lettore.objCCTalk.destination_address))
            For Each riga In {"ORYONE", "Micro Serial Number = 123456", "Micro Fw Version = u2.1p2.1.8",
                              "Stacker Fw Version = 1.0.3", "ccTalk address = 41 (0x29)"}
                Assert.Contains(riga, frm.LabelInfo.Text)
            Next
            Assert.True(frm.ButtonStart.Enabled)
            Assert.Contains("PROVA", frm.ComboBoxPacchetti.Items.Cast(Of String)())

            prmConfig.flag_en_cct_address_automatic_search = True
            ' The reader stops answering, so the second read must end with a communication error
            ' in LabelMsg.
            p.Comando("stop")
            Avvia(p, FormMain.TIPO_OPERAZIONE.SOLO_LETTURA_INFO)
            Assert.Contains("(ERR_COMUNICAZIONE #", frm.LabelMsg.Text)
            ' Anche se il lettore tace dopo la ricerca, LEGGI_INFO_DISPOSITIVO riceve il codice.
            Dim codice() As Object = {CODICI_RESULT_COLLAUDO.OK}
            ' The code starts at OK so that ERR_COMUNICAZIONE proves the method wrote it.
            Assert.False(CBool(Chiama("LeggiInfoDalLettore", codice)))
            Assert.Equal(CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE, CType(codice(0), CODICI_RESULT_COLLAUDO))
        End Using
    End Sub

    <Fact>
    Public Sub LeggiParametriFlash_OgniVoceDellaMappaNelLogComeInFlash_ECalibrazioneSuFile()
        Using p As New LettoreDiProva()
            ' Il primo commit scrive il file della flash: quello che il lettore tiene.
            Assert.True(p.Lettore.Tx_CCTalk_Abilita_Comandi_Fabbrica() AndAlso p.Lettore.Tx_CCTalk_Conferma_In_Flash())
            ' The flash file as the reader holds it, the reference for every log line.
            Dim flash = File.ReadAllBytes(Path.Combine(p.Cartella, "lettore_flash.bin"))
            Dim calib = Path.Combine(Application.StartupPath, "dati_calibrazioni")
            ' Calibration files already present are remembered so only the new one is checked and
            ' deleted.
            Dim prima = If(Directory.Exists(calib), Directory.GetFiles(calib), New String() {})

            Try
                Avvia(p, FormMain.TIPO_OPERAZIONE.SOLO_LETTURA_FLASH)
                ' Flash entries in the log start with four hex digits and a semicolon; the first
                ' file in the log folder is read.
                Dim righe = File.ReadAllLines(Directory.GetFiles(cartellaLog)(0)).Where(Function(r) r Like "[0-9A-F][0-9A-F][0-9A-F][0-9A-F];*").ToArray()
                ' The map resource has one entry per line that is neither blank nor a ';' comment,
                ' and each entry must appear once in the log.
                Dim voci = Global.TeldeNor.My.Resources.MappaFlashBillyOne.Split(ControlChars.Cr).Count(Function(r) r.Trim() <> "" AndAlso Not r.Trim().StartsWith(";"))
                Assert.Equal(voci, righe.Length)
                ' Address 02A0 is offset 0xA0 in the flash file, which starts at address 0x200.
                Assert.Contains("02A0;" & Esa(flash, &HA0, 2), righe) ' soglia AF a 2 byte, come la scrive la calibrazione ARM2
                For Each r In righe
                    ' Each line is the address, a semicolon and the bytes in hex from offset
                    ' address-0x200: "0210;0154" checks 2 bytes at offset 0x10.
                    Assert.Equal(r.Substring(0, 5) & Esa(flash, Convert.ToInt32(r.Substring(0, 4), 16) - &H200, (r.Length - 5) \ 2), r)
                Next
                Dim nuovi = Directory.GetFiles(calib).Except(prima).ToArray()
                ' Reading the flash also writes exactly one calibration file.
                Assert.Single(nuovi)
                ' Correnti dei sensori (0210, 16 u16) e delle ottiche (0230, 4 u16), di seguito in flash.
                Dim correnti = String.Concat(Enumerable.Range(0, 20).Select(Function(i) Esa(flash, &H10 + 2 * i, 2) & " "))
                ' The third line of that file lists the 20 currents as hex words each followed by
                ' a space, from offset 0x10, address 0210 minus 0x200.
                Assert.Equal(correnti, File.ReadAllLines(nuovi(0))(2))
            Finally
                ' Only the files this test created are deleted, and the folder only if it held no
                ' files before.
                If Directory.Exists(calib) Then Array.ForEach(Directory.GetFiles(calib).Except(prima).ToArray(), Sub(f) File.Delete(f))
                If prima.Length = 0 AndAlso Directory.Exists(calib) Then Directory.Delete(calib)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ModificaParametri_DialogoComeIlLettore_ValoriInFlashERilettiDopoIlRiavvio()
        Using p As New LettoreDiProva()
            ' The reader is set to pulse 90 and 80 first, so the dialog must open with what the
            ' reader holds.
            Assert.True(p.Lettore.Tx_CCTalk_Abilita_Comandi_Fabbrica() AndAlso p.Lettore.Tx_CCTalk_Scrivi_Parametro_Durata_Impulso(90, 80, True))
            Dim letti As String = Nothing
            ' Registered before Avvia, because the dialog opens as a modal form inside the
            ' operation and Avvia does not return until it is answered.
            Rispondi(Function(f) TypeOf f Is FormConfiguraParametriFlash,
                Sub(f)
                    Dim d = CType(f, FormConfiguraParametriFlash)
                    ' Records what the dialog opened with, then picks the other device, CRC16 and
                    ' pulse 150/120, and confirms.
                    letti = String.Join(";", d.RadioButtonOryOne.Checked, d.RadioButtonChecksum.Checked, d.NumericUpDownPulseOn.Value, d.NumericUpDownPulseOff.Value)
                    d.RadioButtonBillyOne.Checked = True
                    d.RadioButtonCrc16.Checked = True
                    d.NumericUpDownPulseOn.Value = 150
                    d.NumericUpDownPulseOff.Value = 120
                    d.ButtonOk.PerformClick()
                End Sub)
            Avvia(p, FormMain.TIPO_OPERAZIONE.SOLO_MODIFICA_PARAMETRI_DISPOSITIVO_BY_USER)
            Assert.Equal("True;True;90;80", letti)
            Dim flash = File.ReadAllBytes(Path.Combine(p.Cartella, "lettore_flash.bin"))
            ' Written straight to flash: 0x96 and 0x78 at offset 0xCC are 150 and 120.
            Assert.Equal("0001", Esa(flash, &HE, 2))
            Assert.Equal("9678", Esa(flash, &HCC, 2))

            ' After a restart the reader answers from its flash, so the read below sees what was
            ' written there.
            p.Riavvia()
            Avvia(p, FormMain.TIPO_OPERAZIONE.SOLO_LETTURA_INFO)
            Assert.Equal("BILLY_ONE", Campo(Campo(frm, "infoIdentificazione"), "tipo_dispositivo").ToString())
            ' Checksum type 1 with times 150 and 120, as read back from the restarted reader.
            Assert.Equal("1 150 120", String.Join(" ", CInt(Campo(frm, "tipo_checksum_lettore")), Campo(frm, "time_on_ms"), Campo(frm, "time_off_ms")))
            Assert.Contains("ccTalk checksum = crc_16_bit", frm.LabelInfo.Text)
        End Using
    End Sub
End Class

''' <summary>
''' Rules under those operations: board identification, the flash map parser, hex parsing and
''' communication error codes.
''' </summary>
<Collection("StatoGlobale")>
Public Class RegoleLettore
    Inherits ConFormMain

    ' IdentificaLettoreDaScheda su un'identificazione nuova: "tipo_scheda tipo_dispositivo impulsi".
    Private Function Identifica(scheda As String, revisione As String, stacker As Boolean, monitor As Boolean) As String
        ' A fresh default instance of the structure's type, so no field from the previous case
        ' carries over.
        Imposta("infoIdentificazione", Activator.CreateInstance(Campo(frm, "infoIdentificazione").GetType()))
        Imposta("infoIdentificazione.sSchedaFF08", scheda)
        Imposta("infoIdentificazione.flagInMonitor", monitor)
        Imposta("info_lette_lettore.sSoftwareRevision", revisione)
        Imposta("flag_presenza_stacker_lettore", stacker)
        ' The code starts as ERRORE; after the call it must be OK on success and
        ' ERR_IDENTIFICAZIONE_DISPOSITIVO on failure.
        Dim codice() As Object = {CODICI_RESULT_COLLAUDO.ERRORE}
        Dim ok = CBool(Chiama("IdentificaLettoreDaScheda", codice))
        Assert.Equal(If(ok, CODICI_RESULT_COLLAUDO.OK, CODICI_RESULT_COLLAUDO.ERR_IDENTIFICAZIONE_DISPOSITIVO), CType(codice(0), CODICI_RESULT_COLLAUDO))
        Dim info = Campo(frm, "infoIdentificazione")
        Return String.Join(" ", Campo(info, "tipo_scheda"), Campo(info, "tipo_dispositivo"), Campo(info, "flagQuestaVersioneImplementaParamPulseWidth"))
    End Function

    <Fact>
    Public Sub IdentificaLettoreDaScheda_TabellaSchede_StackerEMonitor()
        Assert.Equal("SCHEDA_ARM2 BILLY_ONE True", Identifica("LB BLN 2", "A4.0.5", False, False))
        ' "02" gives the same board as "2"; with the stacker the device is ORY_ONE rather than
        ' BILLY_ONE.
        Assert.Equal("SCHEDA_ARM2 ORY_ONE True", Identifica("LB BLN 02", "A4.0.5", True, False))
        ' In monitor with no revision the device stays NON_LO_SO.
        Assert.Equal("SCHEDA_ARM2 NON_LO_SO True", Identifica("LB BLN 2", "", True, True))
        Assert.Equal("SCHEDA_ARM3_PULSE ORY_ONE True", Identifica("LB BLN 3", "A4.0.5", True, False))
        Assert.Equal("SCHEDA_ARM3_MDB BILLY_ONE True", Identifica("LB BLNM3", "A4.0.5", False, False))
        ' For "LB BLN 1" the revision decides: u2.1p2.1.8 gives SCHEDA_ARM1 with pulse width,
        ' u2.0p1.1.1 gives SCHEDA_ARM1_DX without it.
        Assert.Equal("SCHEDA_ARM1 ORY_ONE True", Identifica("LB BLN 1", "u2.1p2.1.8", True, False))
        Assert.Equal("SCHEDA_ARM1_DX NON_LO_SO False", Identifica("LB BLN 1", "u2.0p1.1.1", True, False))
        ' An unknown board string leaves both types NON_LO_SO.
        Assert.Equal("NON_LO_SO NON_LO_SO False", Identifica("LB BLN 9", "A4.0.5", True, False))
    End Sub

    ' Leggi_File_Parametri sul testo dato al posto della risorsa MappaFlashBillyOne.
    Private Function LeggiMappa(testo As String) As String()
        ' resourceMan is the cached ResourceManager of the generated My.Resources class; once set,
        ' resource properties read through it, so MappaDiProva's text takes the map's place.
        Dim risorse = GetType(FormMain).Assembly.GetType("TeldeNor.My.Resources.Resources").GetField("resourceMan", BindingFlags.NonPublic Or BindingFlags.Static)
        risorse.SetValue(Nothing, New MappaDiProva With {.Testo = testo})
        Try
            Dim ok = CBool(Chiama("Leggi_File_Parametri", True))
            Dim voci = CType(Campo(frm, "parametri_file"), Array)
            Assert.Equal(ok, voci IsNot Nothing)
            ' Each entry's indirizzo_hex_full, or Nothing when the map was refused.
            Return voci?.Cast(Of Object)().Select(Function(v) CStr(Campo(v, "indirizzo_hex_full"))).ToArray()
        Finally
            ' Back to Nothing so the next access builds the real ResourceManager again.
            risorse.SetValue(Nothing, Nothing)
        End Try
    End Function

    Private Class MappaDiProva
        Inherits Global.System.Resources.ResourceManager
        Public Testo As String
        ''' <summary>
        ''' Returns the same text for any resource name.
        ''' </summary>
        Public Overrides Function GetString(name As String, culture As Global.System.Globalization.CultureInfo) As String
            Return Testo
        End Function
    End Class

    <Fact>
    Public Sub LeggiFileParametri_IndirizziCortiInPagina02_DatiDiLunghezzaErrataRespinti()
        ' The header line starting with ';' is skipped; short addresses become four digits, "5"
        ' into page 02 as "0205" and "310" as "0310"; "0102" is two bytes, matching num_byte 2.
        Assert.Equal({"0205", "0310"}, LeggiMappa(";indirizzo;num_byte;descrizione" & vbCrLf & "5;1;a" & vbCrLf & "310;2;b;0102"))
        ' Il file non valido apre il suo MessageBox: lo chiude l'utente.
        Rispondi(Function(f) True, Sub(f) f.Close())
        ' Here the data "01" is one byte for num_byte 2, so the whole map is refused and no
        ' entries are kept.
        Assert.Null(LeggiMappa("5;1;a" & vbCrLf & "310;2;b;01"))
    End Sub

    ' ARM1 senza revisione: il tipo di bocca lo sceglie l'operatore nel dialogo, con azione.
    Private Function IdentificaArm1(azione As Action(Of FormAvvisoTipoAcquisizione)) As String
        ' frm is never shown, so Modale's timer ticks inside the dialog's modal loop, and each
        ' step waits for a visible FormAvvisoTipoAcquisizione.
        Return LavoriCalibrazioneEBanconote.Modale(frm, Sub()
                                                            Dim d = Application.OpenForms.OfType(Of FormAvvisoTipoAcquisizione)().FirstOrDefault(Function(x) x.Visible)
                                                            If d IsNot Nothing Then azione(d)
                                                        End Sub,
                                                   Function() Identifica("LB BLN 1", "", False, False))
    End Function

    <Fact>
    Public Sub IdentificaArm1SenzaRevisione_BoccaDalDialogo_OkSpentoAncheAllaRiapertura()
        ' Choosing RadioButtonLaterale gives SCHEDA_ARM1_DX.
        Assert.Equal("SCHEDA_ARM1_DX NON_LO_SO False", IdentificaArm1(Sub(d)
                                                                          d.RadioButtonLaterale.Checked = True
                                                                          d.ButtonOk.PerformClick()
                                                                      End Sub))
        ' Starts True so only a disabled OK at the second opening makes the final assert pass.
        Dim okAllApertura = True
        ' RadioButtonCentrale gives SCHEDA_ARM1; OK is read before any choice is made.
        Assert.Equal("SCHEDA_ARM1 NON_LO_SO False", IdentificaArm1(Sub(d)
                                                                       okAllApertura = d.ButtonOk.Enabled
                                                                       d.RadioButtonCentrale.Checked = True
                                                                       d.ButtonOk.PerformClick()
                                                                   End Sub))
        Assert.False(okAllApertura)
    End Sub

    <Fact>
    Public Sub HexSenzaSeparatori_SpaziEsterni_CoppieDalTestoRipulito()
        Dim b() As Byte = Nothing
        ' Outer spaces are trimmed before pairing: " 0A1B " gives 0x0A and 0x1B, the 2 bytes asked
        ' for.
        Assert.True(RicostruisciArrayDaStringaHexSenzaSeparatori(" 0A1B ", b, 2))
        Assert.Equal(New Byte() {&HA, &H1B}, b)
    End Sub

    <Fact>
    Public Sub CodiceDaErrComunicazione_NakENessunaRisposta()
        ' A NACK maps to its own code, no answer to the general communication error.
        Assert.Equal(CODICI_RESULT_COLLAUDO.ERR_COMUN_NACK, Get_Codice_Da_Err_Comunicazione(CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE_NACK))
        Assert.Equal(CODICI_RESULT_COLLAUDO.ERR_COMUNICAZIONE, Get_Codice_Da_Err_Comunicazione(CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE_NESSUNA_RISPOSTA))
    End Sub
End Class
