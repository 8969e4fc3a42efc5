' START da pacchetto: le fasi del pacchetto attraverso le classi del
' programma contro il lettore simulato, poi le regole su cui poggiano.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Runs jobs against the simulated reader LettoreDiProva through the program's own forms; the
''' helpers build firmware files in S-record and Intel HEX form and banknote parameter files.
''' </summary>
<Collection("StatoGlobale")>
Public Class LavoriStart
    Inherits ConFormMain

    ' Riga S-record: tipo, indirizzo a 2 byte, dati, checksum (complemento a uno della somma)
    Friend Shared Function RigaS(tipo As Char, indirizzo As Integer, dati As Byte()) As String
        ' The count byte is the data length plus 3, for the two address bytes and the checksum;
        ' for example, RigaS("9"c, &H1000, {}) gives bytes 03 10 00, whose sum is 0x13 and whose
        ' complement is 0xEC, so the line is "S9031000EC".
        Dim b = {CByte(dati.Length + 3), CByte(indirizzo >> 8), CByte(indirizzo And &HFF)}.Concat(dati).ToArray()
        Return "S" & tipo & BitConverter.ToString(b).Replace("-", "") & ((Not b.Sum(Function(x) CInt(x))) And &HFF).ToString("X2")
    End Function

    ' Firmware .u19 di 4 righe dati con la versione nell'S0; la riga "guasta" ha il checksum sbagliato
    Friend Shared Function Firmware(cartella As String, versione As String, Optional guasta As Integer = -1) As String
        Dim righe As New List(Of String) From {RigaS("0"c, 0, Text.Encoding.ASCII.GetBytes(versione))}
        For i = 0 To 3
            ' Four 16-byte records at 0x1000, 0x1010, 0x1020 and 0x1030; record i holds the values
            ' i to i+15.
            righe.Add(RigaS("1"c, &H1000 + 16 * i, Enumerable.Range(i, 16).Select(Function(x) CByte(x)).ToArray()))
        Next
        righe.Add(RigaS("9"c, &H1000, {}))
        ' guasta indexes righe, so 0 is the S0 line, 1 to 4 are the data lines and 5 is the S9
        ' line; the last two hex digits, the checksum, become "00".
        If guasta >= 0 Then righe(guasta) = righe(guasta).Substring(0, righe(guasta).Length - 2) & "00"
        Dim f = Path.Combine(cartella, "BLN_rel" & versione & ".u19")
        File.WriteAllLines(f, righe)
        Return f
    End Function

    Private Shared Function RigaHex(indirizzo As Integer, tipo As Byte, dati As Byte()) As String
        Dim b = {CByte(dati.Length), CByte(indirizzo >> 8), CByte(indirizzo And &HFF), tipo}.Concat(dati).ToArray()
        ' The checksum is the two's complement of the byte sum; the outer Mod turns 256 into 0.
        ' For example, RigaHex(0, 1, {}) sums to 1, and 256 - 1 = 255 gives ":00000001FF".
        Return ":" & BitConverter.ToString(b).Replace("-", "") & ((256 - b.Sum(Function(x) CInt(x)) Mod 256) Mod 256).ToString("X2")
    End Function

    ' Il timer del form di un lavoro deve fermarsi quando il form si chiude
    Private Shared Function TimerAttivo(f As Form) As Boolean
        ' Timer1 is read as a property, since a WithEvents field in VB is exposed as one.
        Return CType(f.GetType().GetProperty("Timer1", NASCOSTO).GetValue(f), Timer).Enabled
    End Function

    <Fact>
    Sub Start_PacchettoConFirmwareLettore_RipartiNellaNuovaVersione()
        Dim pacchetto = PacchettoInFiles("TN_PROVA_START", "[pacchetto]", "nome=START", "[files]", "fw=BLN_rel2.9.0.u19", "[opzioni]", "cal_ott=false")
        ' Firmware names its file after the version, so the file is renamed to the fw= name in the
        ' settings; the version in S0 is what the reader must report afterwards.
        File.Move(Firmware(pacchetto, "u2.1p2.9.0"), Path.Combine(pacchetto, "BLN_rel2.9.0.u19")) ' rel2: firmware per ARM1
        ' Sequence: from BOOT to IDLE, an info-only read, back to IDLE, the START package selected
        ' by name, then the package operation; the revision read at the end must be the new one.
        Using l As New LettoreDiProva("--scheda", "LB BLN 1")
            Imposta("stato_automa_main", "BOOT")
            Passi("IDLE")
            Avvia(l, FormMain.TIPO_OPERAZIONE.SOLO_LETTURA_INFO, "FINE_OK")
            Passi("IDLE")
            frm.ComboBoxPacchetti.SelectedItem = "START"
            Avvia(l, FormMain.TIPO_OPERAZIONE.COME_DA_PACCHETTO, "FINE_OK")
            Dim info As New CMyCCTalk.tInfoDispositivo
            Assert.True(l.Lettore.objCCTalk.Tx_Leggi_Info_Dispositivo(info, CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE, False))
            Assert.Equal("u2.1p2.9.0", info.sSoftwareRevision)
        End Using
    End Sub

    <Fact>
    Sub FirmwareStacker_NelTunnel_NuovaVersioneRiletta()
        Using l As New LettoreDiProva("--scheda", "LB BLN 2", "--stacker", "1")
            ' Four data records from 0x800, each filled with its own index, then a record at
            ' 0xFFF0 with the ASCII version and a type-1 end record; after the tunnel upgrade the
            ' stacker must report that version.
            Dim righe = Enumerable.Range(0, 4).Select(Function(i) RigaHex(&H800 + 16 * i, 0, Enumerable.Repeat(CByte(i), 16).ToArray())).ToList()
            righe.Add(RigaHex(&HFFF0, 0, Text.Encoding.ASCII.GetBytes("2.4.1")))
            righe.Add(RigaHex(0, 1, {}))
            Dim fw = Path.Combine(l.Cartella, "STK_2.4.1.hex")
            File.WriteAllLines(fw, righe)
            Dim f As New FormUpgradeFw With {.disable_save_config = True}
            Dim esito As FormUpgradeFw.RISULTATO_UPGRADE
            Assert.True(f.StartUpgradeFwTunnel(fw, l.Lettore.objCCTalk, esito, False))
            Dim versione = ""
            Assert.True(l.Lettore.Tx_CCTalk_Tunnel_Leggi_Versione_Stacker(versione, CMyCCTalk.RISULTATO_COMUNICAZIONE.ERRORE, 1000))
            Assert.Equal("2.4.1", versione)
        End Using
    End Sub

    ' File parametri banconota nel formato di testo di cFileBanconoteBillyone
    Friend Shared Sub FileBanconota(f As String, banId As Integer, valore As Integer, banco As Integer)
        ' Header keys first, then for each of the blocks FF, FB, BF and BB a W row of 128 values
        ' starting at valore, a WT row of 128 tens and an H row of 40 values starting at banId.
        Dim r As New List(Of String) From {"FILEVERS EU.02.00.00.01", "SEL_BANCO " & banco, "TIPO_PARAM 0", "LENG 120",
                                           "LENGT 6", "BAN_ID " & banId, "VALORE " & valore, "TYPE AA", "CURR EU"}
        For Each v In {"FF", "FB", "BF", "BB"}
            r.Add("-" & v & "W " & String.Join(" ", Enumerable.Range(valore, 128)))
            r.Add("-" & v & "WT " & String.Join(" ", Enumerable.Repeat(10, 128)))
            r.Add("-" & v & "H " & String.Join(" ", Enumerable.Range(banId, 40)))
        Next
        File.WriteAllLines(f, r)
    End Sub

    <Fact>
    Sub Banconote_ScritteConCrc_IlTestLeggeGliIdProgrammati()
        Using l As New LettoreDiProva("--scheda", "LB BLN 2")
            ' The folder and sVersione use the form EU.02.00.00.01, while the reader is expected
            ' to report "EU.2.0.0.1" without leading zeros.
            Dim pb = Directory.CreateDirectory(Path.Combine(l.Cartella, "EU_02_00_00_01")).FullName
            FileBanconota(Path.Combine(pb, "EU5_par.txt"), 1, 5, 0)
            FileBanconota(Path.Combine(pb, "EU20_par.txt"), 3, 20, 1)
            Dim master As New FormLettoreProgrBanconote.tSetParametriBanconote With {
                .sPath = pb, .sVersione = "EU.02.00.00.01", .iScalingFactor = 100, .iDecimalPlaces = 2}
            Dim f As New FormLettoreProgrBanconote()
            Dim esito As Integer
            Assert.True(f.StartProgrammazioneBanconote(l.Lettore, esito, master, CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM2, False, "A4.0.5", Nothing))
            Assert.False(TimerAttivo(f))
            Assert.True(l.Lettore.Tx_CCTalk_Reset())
            ' The reader is reset and given a short pause before the queries.
            Threading.Thread.Sleep(300)
            ' Sends header 9D with the index as two hex digits and returns the ASCII of the reply.
            Dim id = Function(n As Integer)
                         Dim rx As New CMyCCTalk.tCCTalkMsg, res As CMyCCTalk.RISULTATO_COMUNICAZIONE
                         Assert.True(l.Lettore.objCCTalk.TxCommand(New CMyCCTalk.tCCTalkMsg With {.header = "9D", .sData = n.ToString("X2")}, rx, res))
                         Return rx.sRxDataAscii
                     End Function
            ' Only index 1 answers with an id; indexes 2 and 3 answer with dots, as the assertion
            ' fixes.
            Assert.Equal({"EU0005A", ".......", "......."}, {id(1), id(2), id(3)})
            Dim versione = ""
            Assert.True(l.Lettore.Tx_CCTalk_Leggi_Versione_Parametri_Banconote(versione, 1))
            Assert.Equal("EU.2.0.0.1", versione)
        End Using
    End Sub
End Class

<Collection("StatoGlobale")>
Public Class RegoleStart

    <Fact>
    Sub Monitor_Risposta1_FermaSubitoELasciaInMonitor()
        Using l As New LettoreDiProva("--scheda", "LB BLN 1")
            Dim f As New FormUpgradeFw With {.disable_save_config = True}
            Dim esito As FormUpgradeFw.RISULTATO_UPGRADE
            ' guasta = 2 breaks the checksum of the second data line. The upgrade must fail with
            ' ERRORE_COMUNICAZIONE, the log must show exactly one "TX 31 '1'" (the Split count
            ' minus one), and Monitor V must still answer with the board name.
            Assert.False(f.StartUpgradeFwMain(LavoriStart.Firmware(l.Cartella, "u2.1p2.9.1", 2), l.Lettore.objCCTalk, esito, False, False))
            Assert.Equal(FormUpgradeFw.RISULTATO_UPGRADE.ERRORE_COMUNICAZIONE, esito)
            Dim registro = File.ReadAllText(Path.Combine(l.Cartella, "lettore.log"))
            Assert.Equal(1, registro.Split({"TX 31  '1'"}, StringSplitOptions.None).Length - 1)
            Dim scheda = ""
            Assert.True(l.Lettore.Tx_Monitor_V(scheda, 3))
            Assert.Equal("LB BLN 1", scheda)
        End Using
    End Sub

    <Fact>
    Sub FileBanconota_ChiaviMinuscoleConPrefisso_Letto()
        Dim f = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".txt")
        LavoriStart.FileBanconota(f, 3, 20, 1)
        ' Every line is lowercased and given the prefix "eu20_", and the parser must still read
        ' ban_id 3.
        File.WriteAllLines(f, File.ReadAllLines(f).Select(Function(r) "eu20_" & r.ToLower()))
        Try
            Dim b As New cFileBanconoteBillyone(f)
            Assert.True(b.Refresh())
            Assert.Equal(3, CInt(b.DatiFile.ban_id))
        Finally
            File.Delete(f)
        End Try
    End Sub

    <Fact>
    Sub SelezionaBanconote_BancoSenzaSceltaRespinto_PoiChiuso_Codice2()
        ' Two banks, each with one enabled banknote and nothing chosen.
        Dim f As New FormSelezionaBanconote With {.banconote = New FormSelezionaBanconote.tBanconote(1, 0) {}}
        f.banconote(0, 0) = New FormSelezionaBanconote.tBanconote With {.flagEnableCheckBox = True, .sDescrizione = "EU 5"}
        f.banconote(1, 0) = New FormSelezionaBanconote.tBanconote With {.flagEnableCheckBox = True, .sDescrizione = "EU 10"}
        Dim passo = 0
        ' Each call of the step lambda moves one step. First OK is pressed with nothing chosen,
        ' through BeginInvoke so that the error box opens from the message loop rather than inside
        ' the tick. Then that box is closed as the last modal form other than f, and finally f is
        ' closed as from the title bar, which leaves codice_ritorno at 2.
        LavoriCalibrazioneEBanconote.Modale(f, Sub()
                                                   passo += 1
                                                   Select Case passo
                                                       Case 1 : f.BeginInvoke(New MethodInvoker(AddressOf f.ButtonOk.PerformClick)) ' nessuna scelta: il messaggio d'errore, fuori dal tick
                                                       Case 2 : Application.OpenForms.Cast(Of Form)().Last(Function(x) x.Modal AndAlso x IsNot f).Close()
                                                       Case 3 : f.Close() ' dalla barra del titolo
                                                   End Select
                                               End Sub, Function() f.ShowDialog())
        Assert.Equal(2, f.codice_ritorno)
        f.Dispose()
    End Sub

    <Fact>
    Sub CalcolaCrc_Ccitt_VettoreNoto()
        ' The check value of "123456789" is 0x31C3 for the CCITT CRC with a start value of 0; the
        ' 9 is the length of the bytes.
        Assert.Equal(&H31C3US, CalcolaCrc(0, 9, Text.Encoding.ASCII.GetBytes("123456789")))
    End Sub

    ' VerificaCompatibilita di FormMain con pacchetto, fasi e identificazione impostati
    Private Shared Function Compatibile(fw As String, faseStacker As Boolean, scheda As CLettoreBanconote.TIPI_DI_SCHEDE, dispositivo As TIPO_DISPOSITIVO_LETTORE) As Boolean
        Using frm As New FormMain()
            ' The firmware name is stored as a path, "x\" plus the name plus ".u19", with the
            ' compatibility checks enabled for the selected package.
            Imposta(frm, "pacchetto_selezionato", "fw_fname", "x\" & fw & ".u19")
            Imposta(frm, "pacchetto_selezionato", "flag_enable_controlli_compatibility", True)
            Imposta(frm, "infoIdentificazione", "tipo_scheda", scheda)
            Imposta(frm, "infoIdentificazione", "tipo_dispositivo", dispositivo)
            Dim fasi = CType(GetType(FormMain).GetField("fase_abilitata", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frm), Boolean())
            ' Index 0 is set from whether a firmware name is given and index 1 from faseStacker.
            fasi(0) = fw <> ""
            fasi(1) = faseStacker
            Dim args = New Object() {CODICI_RESULT_COLLAUDO.OK}
            Return CBool(GetType(FormMain).GetMethod("VerificaCompatibilita", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, args))
        End Using
    End Function

    ''' <summary>
    ''' Takes the form as a parameter because this class has no form of its own; only instance
    ''' fields are searched.
    ''' </summary>
    Private Shared Sub Imposta(frm As FormMain, struttura As String, campo As String, valore As Object)
        Dim fi = GetType(FormMain).GetField(struttura, BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim v As ValueType = CType(fi.GetValue(frm), ValueType)
        v.GetType().GetField(campo).SetValue(v, valore)
        fi.SetValue(frm, v)
    End Sub

    <Fact>
    Sub VerificaCompatibilita_FirmwarePerFamigliaStackerSoloConOryOne()
        ' The global switch must be on for the checks to run.
        prmConfig.flag_enable_controlli_compatibility_all = True
        Dim arm1 = CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM1, ory = TIPO_DISPOSITIVO_LETTORE.ORY_ONE
        ' rel2 firmware passes with ARM1, relA3 fails with ARM1 and passes with ARM2, and MDB
        ' firmware passes with ARM3_MDB and fails with ARM3_PULSE. With no firmware and the
        ' stacker phase on, ORY_ONE and NON_LO_SO pass and BILLY_ONE fails.
        Assert.True(Compatibile("BLN_rel2.2.0", False, arm1, ory))
        Assert.False(Compatibile("BLN_relA3.1", False, arm1, ory))
        Assert.True(Compatibile("BLN_relA3.1", False, CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM2, ory))
        Assert.True(Compatibile("BLN_MDB_relA4.2", False, CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM3_MDB, ory))
        Assert.False(Compatibile("BLN_MDB_relA4.2", False, CLettoreBanconote.TIPI_DI_SCHEDE.SCHEDA_ARM3_PULSE, ory))
        Assert.True(Compatibile("", True, arm1, ory))
        Assert.True(Compatibile("", True, arm1, TIPO_DISPOSITIVO_LETTORE.NON_LO_SO))
        Assert.False(Compatibile("", True, arm1, TIPO_DISPOSITIVO_LETTORE.BILLY_ONE))
    End Sub
End Class
