' Calibrazione completa, calibrazione parziale, calibrazione da file e test delle banconote:
' i lavori con le classi del programma sul lettore simulato, poi
' le regole su cui poggiano. I form girano modali: un Timer sullo stesso thread fa i clic
' dell'operatore (PerformClick) e i comandi al lettore simulato, e chiude il form se si blocca.
Imports System.Linq
Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms

''' <summary>
''' Drives FormLettoreCalibrazione and FormLettoreTestBanconote against a LettoreDiProva, then
''' checks the flash pages by reading them back through the same reader after a reset.
''' ConfigPredefinita provides the calibration configuration the program uses when no file exists.
''' Modale runs a step on each timer tick while a Start method holds the form modal, and Completa
''' builds the operator's OK clicks on top of Modale. The rule tests set private fields and call
''' private methods by reflection with NASCOSTO, reusing ConfigPredefinita and Modale from the first
''' class.
''' </summary>
<Collection("StatoGlobale")>
Public Class LavoriCalibrazioneEBanconote

    ''' <summary>
    ''' Public and non-public instance members in one set, so the same flags find a field whatever
    ''' its declared visibility; Friend so the other test classes use it too.
    ''' </summary>
    Friend Const NASCOSTO = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance

    ' La configurazione di calibrazione predefinita (nessun ConfigCalibrazione.dat1).
    Friend Shared Function ConfigPredefinita() As FormLettoreCalibrazione.tPrmCalibrazione
        Dim salvati = {FILE_CONFIG_CALIBRAZIONE_CRIPTATO_DAT, FILE_CONFIG_CALIBRAZIONE_CRIPTATO_DAT1}
        ' A random temporary name that is never created, with the .dat1 path made by appending
        ' "1"; with no file present Load_Config_Calibrazione_Criptato fills prmConfigCalibrazione
        ' with its defaults.
        FILE_CONFIG_CALIBRAZIONE_CRIPTATO_DAT = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        FILE_CONFIG_CALIBRAZIONE_CRIPTATO_DAT1 = FILE_CONFIG_CALIBRAZIONE_CRIPTATO_DAT & "1"
        Try
            Assert.True(Load_Config_Calibrazione_Criptato())
            ' The value is taken before Finally puts the real calibration paths back.
            Return prmConfigCalibrazione
        Finally
            FILE_CONFIG_CALIBRAZIONE_CRIPTATO_DAT = salvati(0)
            FILE_CONFIG_CALIBRAZIONE_CRIPTATO_DAT1 = salvati(1)
        End Try
    End Function

    ' Mostra il form modale (mostra()) e a ogni tick del timer chiama passo(); oltre 60 s lo chiude.
    Friend Shared Function Modale(Of T)(f As Form, passo As Action, mostra As Func(Of T)) As T
        Dim orologio = Stopwatch.StartNew()
        ' A Windows Forms Timer raises Tick on the UI thread from the message loop, so it keeps
        ' firing every 100 ms while mostra() is blocked inside the form's modal loop.
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       Try
                                           ' Past 60000 ms the form is closed instead of stepped,
                                           ' so a stuck form ends with a failed result rather than
                                           ' hanging the test run.
                                           If orologio.ElapsedMilliseconds > 60000 Then f.Close() Else passo()
                                       Catch
                                           ' Any exception from passo, a failed Assert included,
                                           ' closes the form; the exception ends here, so the test
                                           ' sees it only through the result of the Start call.
                                           f.Close()
                                       End Try
                                   End Sub
            ' Started before mostra because mostra returns only when the form closes; Using then
            ' disposes the timer, ending further ticks.
            timer.Start()
            Return mostra()
        End Using
    End Function

    ' Calibrazione completa ARM2 sul lettore l; a ogni tick con OK abilitato alOk(n) fa l'n-esima
    ' risposta dell'operatore.
    Private Shared Function Completa(l As LettoreDiProva, f As FormLettoreCalibrazione, alOk As Action(Of Integer), ByRef esito As Integer) As Boolean
        ' clic counts the ticks that found OK enabled; risultato receives the result code because
        ' a lambda cannot use the ByRef parameter esito directly.
        Dim clic = 0, risultato As Integer
        Dim ok = Modale(f, Sub()
                               ' Ticks while OK is disabled are skipped, so n advances only on
                               ' ticks where the form waits for the operator.
                               If Not f.ButtonOk.Enabled Then Return
                               clic += 1
                               alOk(clic)
                           End Sub,
                        Function() f.StartCalibrazione(l.Lettore, risultato, ConfigPredefinita(), False, False, CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM2))
        ' Copied only after the modal call has returned, when risultato holds the final code.
        esito = risultato
        Return ok
    End Function

    <Fact>
    Public Sub CalibrazioneCompleta_CartaEOk_ValoriScrittiERiletti()
        Using l As New LettoreDiProva("--ritardo_carta", "800", "--regolazione_ms", "200")
            Dim f As New FormLettoreCalibrazione()
            Dim esito As Integer, clic = 0
            ' Every prompt is answered with OK; clic keeps the number of the last one.
            Dim ok = Completa(l, f, Sub(n)
                                        clic = n
                                        f.ButtonOk.PerformClick()
                                    End Sub, esito)
            Assert.True(ok, "esito " & esito)
            Assert.Equal(2, clic) ' carta inserita, poi lettore vuoto

            ' I valori della calibrazione nel form, come li scriverebbe ScriviLogCalibrazione.
            Dim valori = Function(a As String, b As String) {a, b}.SelectMany(Function(n) CType(GetType(FormLettoreCalibrazione).GetField(n, NASCOSTO).GetValue(f), IEnumerable).Cast(Of Object)()).Select(Function(v) CInt(v))
            ' Dalla flash (dopo il reset): 0210 correnti sensori, 0230 ottiche, 0238 e 0248 tensioni.
            Assert.True(l.Lettore.Tx_CCTalk_Reset())
            Dim p() As Byte = Nothing
            ' 60 bytes from 0210: 20 two-byte currents in the first 40, then 20 one-byte voltages.
            Assert.True(l.Lettore.Tx_CCTalk_Leggi_Parametri("0210", 60, p))
            ' Each current is big-endian, high byte first: bytes 01 54 give 1*256+84 = 340; the 16
            ' sensor values come before the 4 optic values, the order valori joins its two fields
            ' in.
            Assert.Equal(valori("correnti_sensori", "correnti_ottiche"), Enumerable.Range(0, 20).Select(Function(i) p(2 * i) * 256 + p(2 * i + 1)))
            ' From byte 40 on there is one byte per voltage, sensors first and optics last.
            Assert.Equal(valori("tensioni_calibrazione_sensori", "tensioni_calibrazione_ottiche"), p.Skip(40).Select(Function(b) CInt(b)))
            ' Positions 0, 1, 10 and 11 of the sensor voltages and all four optic voltages must
            ' hold these exact values after calibrating this simulated reader.
            Assert.Equal({170, 160, 170, 160, 30, 32, 32, 32}, {0, 1, 10, 11, 16, 17, 18, 19}.Select(Function(i) CInt(p(40 + i))))
        End Using
    End Sub

    <Fact>
    Public Sub CalibrazioneCompleta_ChiusaDallaBarraDelTitolo_Abort()
        Using l As New LettoreDiProva("--ritardo_carta", "800", "--regolazione_ms", "200")
            Dim f As New FormLettoreCalibrazione()
            Dim esito As Integer
            ' The first prompt is accepted; at the second the form is closed as from its title
            ' bar, which must end the calibration with ABORT and a False result.
            Dim ok = Completa(l, f, Sub(n)
                                        If n = 1 Then f.ButtonOk.PerformClick() Else f.Close() ' chiusa alla richiesta di togliere la carta
                                    End Sub, esito)
            Assert.False(ok)
            Assert.Equal(CODICI_RESULT_COLLAUDO.ABORT, CType(esito, CODICI_RESULT_COLLAUDO))
        End Using
    End Sub

    <Fact>
    Public Sub CalibrazioneParziale_VerFixOtt_ScriveInFlashLeCorrentiMisurate()
        Using l As New LettoreDiProva(), f As New FormMain()
            ' FormMain is never shown; its private reader field is set directly so VerFixOtt talks
            ' to the simulated reader.
            GetType(FormMain).GetField("objLettore", NASCOSTO).SetValue(f, l.Lettore)
            Dim campo = GetType(FormMain).GetField("infoIdentificazione", NASCOSTO)
            ' GetValue returns the structure boxed; the two SetValue calls change that box and
            ' campo.SetValue stores it back, without which the form would keep the unchanged
            ' structure.
            Dim info As ValueType = CType(campo.GetValue(f), ValueType)
            info.GetType().GetField("tipo_scheda").SetValue(info, CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM2)
            info.GetType().GetField("flagQuestaVersioneImplementaPercentualeMaxCalibAF").SetValue(info, True)
            campo.SetValue(f, info)
            Dim prima() As Byte = Nothing, misurate() As UShort = Nothing, dopo() As Byte = Nothing
            ' The 8 bytes at 0230 are the four optic currents before the call, read alongside the
            ' currents the reader measures at this moment.
            Assert.True(l.Lettore.Tx_CCTalk_Leggi_Parametri("0230", 8, prima))
            Assert.True(l.Lettore.Tx_CCTalk_Leggi_Correnti_Istantanee_Ottiche(misurate))

            ' The first argument is the ByRef result code, starting at ERRORE; reflection writes
            ' ByRef results back into the args array, so args(0) becoming OK shows the method set
            ' it.
            Dim args = New Object() {CODICI_RESULT_COLLAUDO.ERRORE, True, True}
            Assert.True(CBool(GetType(FormMain).GetMethod("VerFixOtt", NASCOSTO).Invoke(f, args)))
            Assert.Equal(CODICI_RESULT_COLLAUDO.OK, args(0))

            Assert.True(l.Lettore.Tx_CCTalk_Reset()) ' quel che rilegge "Read Flash Parameters"
            Assert.True(l.Lettore.Tx_CCTalk_Leggi_Parametri("0230", 8, dopo))
            ' The page must change, so the equality below cannot hold merely from values already
            ' stored.
            Assert.NotEqual(prima, dopo)
            ' The four stored currents, decoded high byte first, equal the measured ones.
            Assert.Equal(misurate.Select(Function(c) CInt(c)), Enumerable.Range(0, 4).Select(Function(i) dopo(2 * i) * 256 + dopo(2 * i + 1)))
        End Using
    End Sub

    <Fact>
    Public Sub CalibrazioneDaFile_ValoriDelFileInFlash_UnSoloDialogo()
        Using l As New LettoreDiProva()
            ' Riga 3: correnti dei 16 sensori e delle 4 ottiche; riga 5: le tensioni; in esadecimale.
            Dim correnti = Enumerable.Range(300, 20).ToArray(), tensioni = Enumerable.Range(100, 20).ToArray()
            ' Nella cartella dove il dialogo si apre, che resta: Mono la ricorda per i dialoghi dopo.
            Dim dati = Path.Combine(Application.StartupPath, "dati_calibrazioni", "calibrazione_prova.txt")
            Directory.CreateDirectory(Path.GetDirectoryName(dati))
            ' Line indexes 2 and 4 of the file hold the values as space-separated hex, for example
            ' 300 written as "12C"; the other lines are empty.
            File.WriteAllLines(dati, {"", "", String.Join(" ", correnti.Select(Function(c) c.ToString("X"))), "", String.Join(" ", tensioni.Select(Function(t) t.ToString("X")))})
            Dim f As New FormLettoreCalibrazione()
            ' ultimo remembers the dialog already answered, because the same dialog stays open
            ' across several ticks and must be counted once.
            Dim esito As Integer, dialoghi = 0, ultimo As Form = Nothing
            Dim ok = Modale(f, Sub()
                                   ' The file dialog is the last visible modal form other than the
                                   ' calibration form itself.
                                   Dim d = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(x) x.Modal AndAlso x.Visible AndAlso x IsNot f)
                                   ' It is taken as ready only when one of its ComboBoxes has
                                   ' focus, and that ComboBox receives the file name.
                                   Dim nome = If(d Is Nothing, Nothing, TestPacchetti.Tutti(Of ComboBox)(d).FirstOrDefault(Function(c) c.Focused))
                                   If nome Is Nothing OrElse d Is ultimo Then Return
                                   ultimo = d
                                   dialoghi += 1
                                   ' Un dialogo in più vuol dire che si riapre a ogni tick: il ciclo si ferma qui.
                                   If dialoghi > 1 Then GetType(FormLettoreCalibrazione).GetField("flag_req_start", NASCOSTO).SetValue(f, False)
                                   ' The first dialog gets the file and Open; any later one gets
                                   ' an empty name and Cancel, so the count of 1 can be checked.
                                   nome.Text = If(dialoghi = 1, dati, "")
                                   TestPacchetti.Tutti(Of Button)(d).First(Function(b) b.Text.Replace("&", "") = If(dialoghi = 1, "Open", "Cancel")).PerformClick()
                               End Sub,
                            Function() f.StartCalibrazioneDaFile(l.Lettore, esito, ConfigPredefinita(), False, CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM2))
            ' Deleted before the asserts so a failing one does not leave the file behind.
            File.Delete(dati)
            Assert.Equal(1, dialoghi)
            Assert.True(ok, "esito " & esito)
            Dim p() As Byte = Nothing
            Assert.True(l.Lettore.Tx_CCTalk_Reset())
            Assert.True(l.Lettore.Tx_CCTalk_Leggi_Parametri("0210", 60, p))
            ' Flash now holds the currents and voltages written in the file, in the same layout as
            ' after a full calibration.
            Assert.Equal(correnti, Enumerable.Range(0, 20).Select(Function(i) p(2 * i) * 256 + p(2 * i + 1)))
            Assert.Equal(tensioni, p.Skip(40).Select(Function(b) CInt(b)))
        End Using
    End Sub

    ''' <summary>
    ''' The counter label of channel n is named LabelCounterCh(n-1); Nothing while the channel rows
    ''' do not exist yet.
    ''' </summary>
    Private Shared Function Contatore(f As FormLettoreTestBanconote, canale As Integer) As String
        Dim c = f.GroupBoxCounter.Controls.Find("LabelCounterCh" & (canale - 1), False)
        Return If(c.Length = 0, Nothing, c(0).Text)
    End Function

    <Fact>
    Public Sub TestBanconote_ContaPerCanaleEInvalide_RipetiRiparte_EsciFinisce()
        Using l As New LettoreDiProva()
            ' Gli id dei canali 1 e 2 nella pagina, come li scrive la programmazione banconote.
            Assert.True(l.Lettore.Tx_CCTalk_Scrivi_Parametri("0260", 16, Encoding.ASCII.GetBytes("EU0005A" & vbNullChar & "EU0010A" & vbNullChar), True))
            Dim f As New FormLettoreTestBanconote()
            ' fase is the tick's state machine: 0 waits for the test to run, 1 waits for the
            ' scans, 2 waits for the restart, 3 means Annulla was clicked.
            Dim fase = 0, visto As String = "", invalide = -1, esito As Integer
            Dim ok = Modale(f, Sub()
                                   Select Case fase
                                       Case 0 ' in prova: righe dei canali fatte e pulsanti attivi
                                           ' Contatore returns Nothing before the rows exist, and
                                           ' Nothing differs from "0", so this waits for both the
                                           ' rows and an enabled Ripeti.
                                           If Not f.ButtonRipeti.Enabled OrElse Contatore(f, 1) <> "0" Then Return
                                           ' Five scans: channel 1 once, channel 2 twice, one
                                           ' invalid and one on channel 5; the asserts below
                                           ' expect counts 1, 2 and 0 for channels 1 to 3 and two
                                           ' invalid scans.
                                           l.Comando("banconota 1" & vbLf & "banconota 2" & vbLf & "banconota 2" & vbLf & "invalida" & vbLf & "banconota 5")
                                           fase = 1
                                       Case 1
                                           invalide = CInt(GetType(FormLettoreTestBanconote).GetField("numero_scansioni_non_valide", NASCOSTO).GetValue(f))
                                           ' The counters are read only once both invalid scans
                                           ' are counted, so the snapshot includes every scan
                                           ' sent.
                                           If invalide < 2 Then Return
                                           ' Joins the counters without spaces, "1" "2" "0" giving
                                           ' "120", then the last valid bill id and the last bill
                                           ' text.
                                           visto = Contatore(f, 1) & Contatore(f, 2) & Contatore(f, 3) & " " & f.LabelBillId.Text & " " & f.UltimaBanconota.Text
                                           f.ButtonRipeti.PerformClick()
                                           fase = 2
                                       Case 2
                                           ' After Ripeti the channel 2 counter must read "0"
                                           ' again before the test is ended with Annulla.
                                           If Not f.ButtonRipeti.Enabled OrElse Contatore(f, 2) <> "0" Then Return
                                           f.ButtonAnnulla.PerformClick()
                                           fase = 3
                                   End Select
                               End Sub,
                            Function() f.StartTestBanconote(l.Lettore, esito, True))
            ' EU0010A is the id written for channel 2, the last valid scan; each id took 8 of the
            ' 16 bytes at 0260, 7 characters plus a null.
            Assert.Equal("120 EU0010A EU 10", visto)
            Assert.Equal(2, invalide)
            Assert.Equal(3, fase)
            Assert.True(ok, "esito " & esito)
            ' The timer state is read before it is switched off; switching it off keeps it from
            ' ticking after the test if it were still running.
            Dim gira = f.Timer1.Enabled
            f.Timer1.Enabled = False
            Assert.False(gira) ' chiuso, il form non gira piu`
        End Using
    End Sub
End Class

''' <summary>
''' Rule tests on private parts of the calibration and bill-test forms, reached by reflection.
''' </summary>
<Collection("StatoGlobale")>
Public Class RegoleCalibrazioneEBanconote

    <Fact>
    Public Sub Calibrazione_TensioniOCorrentiFuoriLimiti_Respinte()
        Dim f As New FormLettoreCalibrazione()
        Try
            Dim tipo = GetType(FormLettoreCalibrazione), n = LavoriCalibrazioneEBanconote.NASCOSTO
            ' The default configuration is given to the form and loaded first, so the range check
            ' works on it.
            tipo.GetField("prmCalibrazione", n).SetValue(f, LavoriCalibrazioneEBanconote.ConfigPredefinita())
            Assert.True(CBool(tipo.GetMethod("Load_Parametri_Config_Calibrazione", n).Invoke(f, Nothing)))
            ' The fourth optic is disabled, so its values must be ignored by the checks.
            f.enable_ottiche = {True, True, True, False}
            ' Every call resets all four arrays to the values of a passing calibration, so each
            ' case differs from it in one element only.
            Dim verifica = Function(campo As String, i As Integer, valore As Integer) As Boolean
                               ' Valori di una calibrazione riuscita, poi uno solo cambiato.
                               tipo.GetField("tensioni_calibrazione_ottiche", n).SetValue(f, New Byte() {30, 32, 32, 32})
                               tipo.GetField("correnti_ottiche", n).SetValue(f, New UShort() {450, 223, 223, 223})
                               tipo.GetField("tensioni_calibrazione_sensori", n).SetValue(f, New Byte() {170, 160, 104, 104, 104, 104, 104, 104, 104, 104, 170, 160, 104, 104, 104, 104})
                               tipo.GetField("correnti_sensori", n).SetValue(f, New UShort() {340, 320, 288, 288, 288, 288, 288, 288, 288, 288, 340, 320, 288, 288, 288, 288})
                               Dim a = CType(tipo.GetField(campo, n).GetValue(f), Array)
                               ' ChangeType converts the Integer to the array's element type, Byte
                               ' or UShort, which Array.SetValue needs exactly.
                               a.SetValue(Convert.ChangeType(valore, a.GetType().GetElementType()), i)
                               Return CBool(tipo.GetMethod("VerificaRangeDatiCalibrazione", n).Invoke(f, Nothing))
                           End Function
            Assert.True(verifica("correnti_sensori", 2, 700))             ' sul limite: passa
            Assert.False(verifica("tensioni_calibrazione_sensori", 2, 191)) ' sensore oltre 70..190
            Assert.False(verifica("correnti_ottiche", 1, 19))              ' ottica sotto 20..900
            Assert.True(verifica("correnti_ottiche", 3, 5000))             ' ottica 3 disabilitata
        Finally
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub StatoOttiche_TutteLeAbilitateSopraLaSoglia_LettoreAperto()
        Using l As New LettoreDiProva(), f As New FormLettoreCalibrazione()
            Dim tipo = GetType(FormLettoreCalibrazione), n = LavoriCalibrazioneEBanconote.NASCOSTO
            tipo.GetField("objLettore", n).SetValue(f, l.Lettore)
            f.enable_ottiche = {True, True, True, False}
            tipo.GetField("ottiche_aperto", n).SetValue(f, New Byte() {0, 0, 0, 0}) ' ogni tensione legge 1
            ' args(0) receives the optics state from the method and is read back after the call.
            Dim args = New Object() {Nothing, CByte(0), 0}
            Assert.True(CBool(tipo.GetMethod("TestaStatoOtticheLettore", n).Invoke(f, args)))
            ' With every threshold at 0 each enabled optic is above it, so the state is
            ' LETTORE_APERTO; the disabled fourth optic is not counted.
            Assert.Equal("LETTORE_APERTO", args(0).ToString())
        End Using
    End Sub

    <Fact>
    Public Sub TestBanconote_StackerPienoOMascheraErroriNonZero_FineConErrore()
        Using l As New LettoreDiProva()
            ' One case raises a stacker-full event, the other sets an error mask; each must stop
            ' the test with its own code.
            For Each caso In {"stacker_pieno", "maschere 4000 0"}
                Assert.True(l.Lettore.Tx_CCTalk_Reset()) ' eventi e contatore da zero
                l.Comando(caso) ' l'evento o la maschera ci sono dal primo giro del test
                ' A new form for each case with an empty step: the test must end on its own, or
                ' Modale closes it after 60 s.
                Dim f As New FormLettoreTestBanconote()
                Dim esito As Integer
                Dim ok = LavoriCalibrazioneEBanconote.Modale(f, Sub()
                                                                End Sub,
                                                             Function() f.StartTestBanconote(l.Lettore, esito, True))
                Assert.False(ok)
                ' Each case maps to its own result code.
                Assert.Equal(If(caso = "stacker_pieno", CODICI_RESULT_COLLAUDO.ERR_STACKER_PIENO, CODICI_RESULT_COLLAUDO.ERR_MASK_NOT_ZERO), CType(esito, CODICI_RESULT_COLLAUDO))
            Next
        End Using
    End Sub
End Class
