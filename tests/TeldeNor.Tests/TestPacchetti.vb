Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports Ionic.Zip

' Pacchetti e strumenti file, attraverso il codice del programma. StartupPath è la cartella del
' runner, che tests/esegui.sh copia in quella dei test: Files\ e ConfigCalibrazione.dat1 vengono
' creati e tolti lì. Stato globale e finestre modali sono del processo, quindi la collezione è
' quella degli altri test che li usano.
<Collection("StatoGlobale")>
Public Class TestPacchetti
    Implements IDisposable

    ''' <summary>
    ''' Includes both instance and shared non-public members, so the same flags reach FormMain's
    ''' private fields, private methods and private constants through reflection.
    ''' </summary>
    Const NASCOSTO As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static
    ''' <summary>
    ''' Files\ under StartupPath is where imports land and where package lists are read from; the
    ''' constructor empties it, so each test starts with only the packages it creates itself.
    ''' </summary>
    ReadOnly files As String = Path.Combine(Application.StartupPath, "Files")
    ''' <summary>
    ''' A new temporary folder for each test instance, named with a GUID without dashes, so sources
    ''' and archives from different runs never share a path.
    ''' </summary>
    ReadOnly prova As String = Path.Combine(Path.GetTempPath(), "tn_pacchetti_" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' xUnit builds a new instance of the class for each Fact, so each test gets its own form and
    ''' its own private state.
    ''' </summary>
    ReadOnly frm As New FormMain()

    Sub New()
        ' Deleting before creating removes anything left by a run that stopped before Dispose.
        If Directory.Exists(files) Then Directory.Delete(files, True)
        Directory.CreateDirectory(files)
        Directory.CreateDirectory(prova)
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        frm.Dispose()
        Directory.Delete(files, True)
        Directory.Delete(prova, True)
        ' Also removes the encrypted calibration file that an import may have written, so the next
        ' test does not start with it; File.Delete does not throw when the file is absent.
        File.Delete(FILE_CONFIG_CALIBRAZIONE_CRIPTATO_DAT1)
    End Sub

    ' Cartella pacchetto con Impostazioni.txt e i file nominati (un nome con "\" crea la sottocartella)
    Private Function Pacchetto(cartella As String, impostazioni As String, ParamArray nomi() As String) As String
        Directory.CreateDirectory(cartella)
        ' "|" stands for a line break, so the settings fit on one line; for example,
        ' "[pacchetto]|nome=X" becomes two lines joined by CRLF.
        File.WriteAllText(Path.Combine(cartella, "Impostazioni.txt"), impostazioni.Replace("|", vbCrLf))
        For Each n In nomi
            ' The name is made into a relative path whose folder GetDirectoryName creates; for
            ' example, "EU_1_2_3\EU5_par.txt" creates cartella/EU_1_2_3, and the file text keeps
            ' the name as written, which is the text later compared after an import.
            Dim f = Path.Combine(cartella, n.Replace("\", "/"))
            Directory.CreateDirectory(Path.GetDirectoryName(f))
            File.WriteAllText(f, "dati " & n)
        Next
        Return cartella
    End Function

    ''' <summary>
    ''' fw names the firmware file and pb the banknote folder; tests that use these settings create
    ''' files with the same names so the package is complete. The trailing "|" gives a final line
    ''' break.
    ''' </summary>
    Private Const FW_MDB As String = "[pacchetto]|nome=EUR MDB|note=Nota EUR|[files]|fw=BLN_MDB_relA4.2.u19|pb=EU_1_2_3|"

    ' Archivio con la password dei pacchetti del programma: la cartella sorgente o le entry date
    Private Function Alb(nome As String, sorgente As String, ParamArray entry() As String) As String
        Dim f = Path.Combine(prova, nome)
        Using z As New ZipFile()
            ' The password is read from FormMain's private constant with GetRawConstantValue, so
            ' the archive opens with whatever value the program itself uses.
            z.Password = CStr(GetType(FormMain).GetField("PASSWORD_PACCHETTO", NASCOSTO).GetRawConstantValue())
            ' AddDirectory without an archive path puts the folder's contents at the archive root,
            ' not inside a folder of the same name.
            If sorgente IsNot Nothing Then z.AddDirectory(sorgente)
            For Each e In entry
                ' Each extra entry holds the text "x"; a name such as "../../fuori.txt" gives an
                ' entry whose path leaves the extraction folder.
                z.AddEntry(e, "x")
            Next
            z.Save(f)
        End Using
        Return f
    End Function

    Private Function Chiama(nome As String, ParamArray args() As Object) As Object
        ' Calls a private instance or shared method on this test's form; args must match the
        ' parameter list, and an exception from the method comes back wrapped in
        ' TargetInvocationException.
        Return GetType(FormMain).GetMethod(nome, NASCOSTO).Invoke(frm, args)
    End Function

    ' Scrive un campo di una struttura privata di FormMain (infoIdentificazioneSave, pacchetto_selezionato)
    Private Sub Imposta(struttura As String, campo As String, valore As Object)
        Dim fi = GetType(FormMain).GetField(struttura, NASCOSTO)
        Dim v As ValueType = CType(fi.GetValue(frm), ValueType) ' ValueType: VB non copia la struttura inscatolata
        v.GetType().GetField(campo).SetValue(v, valore)
        ' The field was read as a copy, so the changed box has to be written back; without this
        ' step the form would keep the old value.
        fi.SetValue(frm, v)
    End Sub

    ' Risponde come l'utente alle finestre modali, in ordine: testo di un pulsante, file da scrivere
    ' nel dialogo Apri, o cartella da scegliere nell'albero del dialogo cartelle.
    Private Sub Rispondi(ParamArray risposte() As String)
        ' Each answer is consumed by one modal form, in the order given; ultimo stops the same
        ' form from being answered twice while its click is still closing it.
        Dim coda As New Queue(Of String)(risposte)
        Dim ultimo As Form = Nothing
        ' A WinForms Timer ticks through the UI message loop, which keeps running while the code
        ' under test waits inside ShowDialog, so the handler can act on the open modal box.
        Dim t As New Timer With {.Interval = 150}
        AddHandler t.Tick,
            Sub()
                Dim f = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(x) x.Modal AndAlso x.Visible)
                ' The last visible modal form in OpenForms is taken as the one on top; if it is
                ' the one answered last time, the handler waits for it to close.
                If f Is Nothing OrElse f Is ultimo Then Return
                Dim r = coda.Peek()
                ' A TreeView identifies the folder dialog, and the focused ComboBox identifies the
                ' file name field of the Open dialog.
                Dim tv = Tutti(Of TreeView)(f).FirstOrDefault()
                Dim cb = Tutti(Of ComboBox)(f).FirstOrDefault(Function(c) c.Focused)
                If tv IsNot Nothing Then
                    Dim n = tv.Nodes(0).Nodes.Cast(Of TreeNode)().First(Function(x) CStr(x.Tag) = "MyComputer://")
                    Do Until CStr(n.Tag) = r
                        n.Expand()
                        n = n.Nodes.Cast(Of TreeNode)().First(Function(x) r = CStr(x.Tag) OrElse r.StartsWith(CStr(x.Tag).TrimEnd("/"c) & "/"))
                    Loop
                    tv.SelectedNode = n
                    r = "OK"
                ElseIf r.Contains("/") Then
                    If cb Is Nothing Then Return
                    cb.Text = r
                    r = "Open"
                End If
                ' The marker, the queue and the timer are updated before the click, so their state
                ' is already final if the click runs further code inside this handler.
                ultimo = f
                coda.Dequeue()
                If coda.Count = 0 Then t.Stop()
                ' Button text is compared with the "&" mnemonic markers removed, so "&Yes" matches
                ' the answer "Yes".
                Tutti(Of Button)(f).First(Function(b) b.Text.Replace("&", "") = r).PerformClick()
            End Sub
        t.Start()
    End Sub

    ''' <summary>
    ''' Walks the control tree depth-first, yielding each parent before its children; c itself is
    ''' never yielded.
    ''' </summary>
    Friend Shared Iterator Function Tutti(Of T As Control)(c As Control) As IEnumerable(Of T)
        For Each x As Control In c.Controls
            If TypeOf x Is T Then Yield CType(x, T)
            For Each y In Tutti(Of T)(x)
                Yield y
            Next
        Next
    End Function

    <Fact>
    Sub ImportAllAvvio_EstraeECaricaLaCalibrazione_ArchivioRottoOFuori_Errore()
        ' Answers in order: Yes, the archive in the Open dialog, and OK on the error. Extracted
        ' under Files\FUORI, the entry "../../fuori.txt" would point at StartupPath, and the next
        ' assert checks that no file appears there.
        Rispondi("Yes", Alb("FUORI.Alb", Nothing, "a.txt", "../../fuori.txt"), "OK")
        Assert.False(frm.ProceduraImportFiles())
        Assert.False(File.Exists(Path.Combine(Application.StartupPath, "fuori.txt")))
        Dim rotto = Path.Combine(prova, "ROTTO.Alb")
        ' The first 30 bytes of a valid archive give a truncated file that the import must report
        ' as an error.
        File.WriteAllBytes(rotto, File.ReadAllBytes(Alb("X.Alb", Nothing, "a.txt")).Take(30).ToArray())
        Rispondi("Yes", rotto, "OK")
        Assert.False(frm.ProceduraImportFiles())

        ' A complete package source: firmware, one banknote file in a subfolder, and an encrypted
        ' calibration file built below.
        Dim sorgente = Pacchetto(Path.Combine(prova, "EUR_T"), FW_MDB, "BLN_MDB_relA4.2.u19", "EU_1_2_3\EU5_par.txt")
        Dim chiaro = Path.Combine(prova, "calib.txt")
        ' The calibration text uses CR as its line separator, and each key the loop lists is
        ' appended with the value 1 before it is encrypted as ConfigCalibrazione.dat inside the
        ' package.
        File.WriteAllText(chiaro, "[info]|version=v.1.3|data=prova|[parametri]".Replace("|", vbCr))
        For Each k In "calibrazione_con_cartina calibrazione_a_vuoto limiti_min_tensione limiti_max_tensione limiti_min_corrente limiti_max_corrente flag_pre_test_sensori_enable pre_test_sensori_correnti pre_test_sensori_tensioni_min pre_test_sensori_tensioni_perc_max ottiche_aperto ottiche_start flag_calibra_trasm_a_vuoto_loop_pc".Split(" "c)
            File.AppendAllText(chiaro, vbCr & k & "=1")
        Next
        Assert.True(CreaFileCriptatoDaFile_DAT1(chiaro, Path.Combine(sorgente, "ConfigCalibrazione.dat"), GenerateKey()))
        ' The final "No" answers the last question the import asks; after that come checks on the
        ' extracted files, on last_imported_pacchetto_fname, and on sInfoData taken from data= in
        ' the [info] section.
        Rispondi("Yes", Alb("EUR_T.Alb", sorgente), "No")
        Assert.True(frm.ProceduraImportFiles())
        Assert.Equal("dati EU_1_2_3\EU5_par.txt", File.ReadAllText(Path.Combine(files, "EUR_T", "EU_1_2_3", "EU5_par.txt")))
        Assert.Equal("EUR_T", Path.GetFileName(frm.last_imported_pacchetto_fname))
        Assert.Equal("prova", prmConfigCalibrazione.sInfoData)
    End Sub

    <Fact>
    Sub ImportaDalMenu_PacchettoNellaComboESelezionato()
        ' The imported archive holds only an Impostazioni.txt with the text "x", and no nome= key;
        ' the combo is expected to show EUR_MENU for it, before Ultimo from Files\ZZZ.
        Pacchetto(Path.Combine(files, "ZZZ"), FW_MDB.Replace("EUR MDB", "Ultimo"), "BLN_MDB_relA4.2.u19")
        Imposta("infoIdentificazioneSave", "tipo_scheda", CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM3_MDB)
        ' This menu asks no question first: only the Open dialog and the OK that follows.
        Rispondi(Alb("EUR_MENU.Alb", Nothing, "Impostazioni.txt"), "OK")
        frm.ImportFilesToolStripMenuItem.PerformClick()
        Assert.Equal(New Object() {"EUR_MENU", "Ultimo"}, frm.ComboBoxPacchetti.Items.Cast(Of Object)().ToArray())
        Assert.Equal("EUR_MENU", frm.ComboBoxPacchetti.SelectedItem)
    End Sub

    <Fact>
    Sub ComboPacchetti_SoloCompatibili_NoteAllaScelta()
        Pacchetto(Path.Combine(files, "A_MDB"), FW_MDB, "BLN_MDB_relA4.2.u19", "EU_1_2_3\EU5_par.txt")
        ' B_ARM1 uses BLN_rel2.0 firmware, so with an ARM3_MDB board only "EUR MDB" remains in the
        ' combo.
        Pacchetto(Path.Combine(files, "B_ARM1"), "[pacchetto]|nome=ARM1|[files]|fw=BLN_rel2.0.u19", "BLN_rel2.0.u19")
        Imposta("infoIdentificazioneSave", "tipo_scheda", CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM3_MDB)
        Assert.True(CBool(Chiama("LoadListaPacchetti", "")))
        Assert.Equal(New Object() {"EUR MDB"}, frm.ComboBoxPacchetti.Items.Cast(Of Object)().ToArray())
        frm.ComboBoxPacchetti.SelectedIndex = 0
        Assert.Equal("Nota EUR", frm.LabelNotePacchetto.Text)
        Assert.Equal(Color.Black, frm.LabelNotePacchetto.ForeColor)
    End Sub

    <Fact>
    Sub EliminaFile_CancellaLaCartellaERicarica()
        Pacchetto(Path.Combine(files, "A"), FW_MDB, "BLN_MDB_relA4.2.u19")
        Pacchetto(Path.Combine(files, "B"), FW_MDB.Replace("EUR MDB", "B"), "BLN_MDB_relA4.2.u19")
        Imposta("infoIdentificazioneSave", "tipo_scheda", CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM3_MDB)
        Chiama("LoadListaPacchetti", "")
        frm.ComboBoxPacchetti.SelectedIndex = 0
        ' OK confirms the deletion; the list is then reloaded from Files\, leaving only B.
        Rispondi("OK")
        frm.EliminaFileToolStripMenuItem.PerformClick()
        Assert.False(Directory.Exists(Path.Combine(files, "A")))
        Assert.Equal(New Object() {"B"}, frm.ComboBoxPacchetti.Items.Cast(Of Object)().ToArray())
    End Sub

    <Fact>
    Sub GeneraPacchettoAlb_ImportatoRidaGliStessiFile()
        Dim cartella = Pacchetto(Path.Combine(prova, "GEN"), FW_MDB, "BLN_MDB_relA4.2.u19", "EU_1_2_3\EU5_par.txt")
        ' Answers for the generation: the GEN folder in the folder dialog, then OK, then No; the
        ' archive is expected next to the folder, as prova\GEN.Alb.
        Rispondi(cartella, "OK", "No")
        frm.GeneraPacchettoALBToolStripMenuItem.PerformClick()
        Rispondi(Path.Combine(prova, "GEN.Alb"), "OK")
        frm.ImportFilesToolStripMenuItem.PerformClick()
        For Each f In Directory.GetFiles(cartella, "*", SearchOption.AllDirectories)
            ' Replacing prova with files maps prova\GEN\x onto Files\GEN\x, so every source file
            ' must come back with the same text.
            Assert.Equal(File.ReadAllText(f), File.ReadAllText(f.Replace(prova, files)))
        Next
    End Sub

    <Fact>
    Sub DecriptaFile_Dat_VecchioMetodo()
        Dim testo = Path.Combine(prova, "banconote.txt")
        File.WriteAllText(testo, "EUR5;100" & vbCrLf)
        ' The older DAT format comes from BrateviaClassLibrary; the menu writes the decrypted text
        ' next to it as vecchio_*.txt, and Single requires exactly one such file.
        Assert.True(BrateviaClassLibrary.ModuleCifratura.CreaFileCriptatoDaFile_DAT(testo, Path.Combine(prova, "vecchio.DAT")))
        Rispondi(Path.Combine(prova, "vecchio.DAT"), "OK")
        frm.DecriptaFileBanconoteToolStripMenuItem.PerformClick()
        Assert.Equal("EUR5;100" & vbCrLf, File.ReadAllText(Directory.GetFiles(prova, "vecchio_*.txt").Single()))
    End Sub

    <Fact>
    Sub DecriptaDat1_GliStessiByteEFileLibero()
        Dim testo = Path.Combine(prova, "banconote.txt"), criptato = Path.Combine(prova, "nuovo.DAT1"), decriptato = Path.Combine(prova, "nuovo.txt")
        File.WriteAllBytes(testo, {&H45, &H55, &H52, &H20, &H35, &H80, &HE8, &HD, &HA}) ' "EUR 5€è" in ANSI
        ' Both calls use a fresh GenerateKey, so the round trip only matches if that function
        ' returns the same key each time.
        Assert.True(CreaFileCriptatoDaFile_DAT1(testo, criptato, GenerateKey()))
        Assert.True(CreaFileDecriptato_DAT1(criptato, decriptato, GenerateKey()))
        ' The comparison is byte for byte, including the non-ASCII bytes and CRLF, so any encoding
        ' conversion on the way would fail it.
        Assert.Equal(File.ReadAllBytes(testo), File.ReadAllBytes(decriptato))
        ' Opening with FileShare.None throws if either call has left a handle on the file.
        Using New FileStream(criptato, FileMode.Open, FileAccess.ReadWrite, FileShare.None) ' non più aperto
        End Using
    End Sub

    <Fact>
    Sub EntryDentroCartella_RifiutaRisalitaEPercorsoAssoluto()
        ' A relative path inside P is accepted; a ".." that climbs out and an absolute path
        ' elsewhere are rejected.
        Assert.True(CBool(Chiama("EntryDentroCartella", files & "\P", "sub\a.txt")))
        Assert.False(CBool(Chiama("EntryDentroCartella", files & "\P", "..\x")))
        Assert.False(CBool(Chiama("EntryDentroCartella", files & "\P", Path.Combine(prova, "x"))))
    End Sub

    <Fact>
    Sub Is_An_ALL_FILE_SoloConSuffissoFILES()
        Assert.True(frm.Is_An_ALL_FILE("PC1_ALL_FILES"))
        ' Only the plural suffix counts, so "_ALL_FILE" is rejected.
        Assert.False(frm.Is_An_ALL_FILE("PC1_ALL_FILE"))
    End Sub

    <Fact>
    Sub LoadListaPacchetti_FasiDelPacchetto()
        ' The numeric prefixes set the order. The first package has settings only, the second has
        ' a pb folder that holds only a subfolder, and the third has a file directly in its pb
        ' folder; two entries are expected, so the second is dropped.
        Pacchetto(Path.Combine(files, "1_SOLO_IMPOSTAZIONI"), "[pacchetto]|note=n")
        Pacchetto(Path.Combine(files, "2_SCARTATO"), "[opzioni]|cal_ott=false|[files]|pb=VUOTA", "VUOTA\sub\f.txt")
        Pacchetto(Path.Combine(files, "3_PB"), "[opzioni]|cal_ott=false|[files]|pb=PIENA", "PIENA\f.txt")
        Chiama("LoadListaPacchetti", "")
        ' lista_pacchetti is a private array of structures, read as objects so that fase_abilitata
        ' can be taken from each one by reflection.
        Dim lista = CType(GetType(FormMain).GetField("lista_pacchetti", NASCOSTO).GetValue(frm), Array).Cast(Of Object)()
        Dim fasi = lista.Select(Function(p) CType(p.GetType().GetField("fase_abilitata").GetValue(p), Boolean())).ToArray()
        ' indici FASI_COLLAUDO: 3 = PROGRAM_BANCONOTE, 7 = CAL_OTT_VELOCE
        Assert.Equal(2, fasi.Length)
        Assert.True(fasi(0)(7) And Not fasi(0)(3))
        Assert.True(fasi(1)(3) And Not fasi(1)(7))
    End Sub

    <Fact>
    Sub VersioneMinimaRichiesta_ConfrontoPerParti()
        ' An empty minimum passes. "1.11.4" is above "1.9" because the parts are compared as
        ' numbers (11 > 9), not as text. An equal version passes.
        ModuleVersione.VERSIONE_SW = "1.9"
        Imposta("pacchetto_selezionato", "min_versione_sw", "")
        Assert.True(frm.VerificaSeQuestaVersioneMaggioreUgualeDellaMinimaRichiesta())
        Imposta("pacchetto_selezionato", "min_versione_sw", "1.11.4")
        Assert.False(frm.VerificaSeQuestaVersioneMaggioreUgualeDellaMinimaRichiesta())
        Imposta("pacchetto_selezionato", "min_versione_sw", "1.9")
        Assert.True(frm.VerificaSeQuestaVersioneMaggioreUgualeDellaMinimaRichiesta())
    End Sub
End Class
