' Stand-in for the banknote reader (a device, not rebuilt) that TeldeNor services over ccTalk.
' It sits on the device end of a socat pty pair and answers the frames the program sends; every
' answer comes from the settings or from what the program itself sent (page writes, resets, ...).
'
' This file: Main, settings (lettore.ini + --options), the serial loop, ccTalk framing (8-bit
' checksum), the echo, the dispatch of frames and control commands to the areas.
' Each area is a class inheriting AreaLettore in its own file (Parametri.vb, Identita.vb,
' Diagnostica.vb, Stacker.vb, Monitor.vb, ...). Main finds them all by reflection, so adding an
' area means adding a file, nothing here.
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.IO
Imports System.IO.Ports
Imports System.Linq
Imports System.Text

''' <summary>One ccTalk frame from the host: [dest][n][src][header][data][chk].</summary>
Public Class Richiesta
    Public Destinazione As Byte
    Public Sorgente As Byte
    Public Header As Byte
    ''' <summary>The data after the header; for header FF the subheader is Dati(0).</summary>
    Public Dati As Byte()

    ''' <summary>True when the header is h and the data start with the given bytes.</summary>
    Public Function Comando(h As Byte, ParamArray prefisso As Byte()) As Boolean
        If Header <> h OrElse Dati.Length < prefisso.Length Then Return False
        For i = 0 To prefisso.Length - 1
            If Dati(i) <> prefisso(i) Then Return False
        Next
        Return True
    End Function

    ''' <summary>The data bytes from index inizio on (empty when there are none).</summary>
    Public Function Da(inizio As Integer) As Byte()
        Return Dati.Skip(inizio).ToArray()
    End Function
End Class

''' <summary>An area's answer: ACK (no data), data, NAK (header 5) or nothing at all.</summary>
Public Class Risposta
    Public Nack As Boolean
    Public Muta As Boolean
    Public Dati As Byte() = New Byte() {}
    ''' <summary>Run after the reply has been written (reset, entering the monitor, ...).</summary>
    Public Dopo As Action

    Public Shared Function Ack() As Risposta
        Return New Risposta()
    End Function
    Public Shared Function Nak() As Risposta
        Return New Risposta With {.Nack = True}
    End Function
    Public Shared Function Silenzio() As Risposta
        Return New Risposta With {.Muta = True}
    End Function
    Public Shared Function ConDati(ParamArray b As Byte()) As Risposta
        Return New Risposta With {.Dati = b}
    End Function
    ''' <summary>The given leading bytes (e.g. the tunnel status 80) followed by s as ASCII.</summary>
    Public Shared Function Testo(s As String, ParamArray prima As Byte()) As Risposta
        Return ConDati(prima.Concat(Encoding.ASCII.GetBytes(s)).ToArray())
    End Function
End Class

''' <summary>
''' One area of the reader, in its own file: a class that inherits AreaLettore and overrides what
''' it needs. Every such class is created once at start (after the settings are read) and asked
''' in turn, in the order of the class names; the first non-Nothing answer wins, so an area must
''' return Nothing for anything that is not its own. A frame nobody answers gets a NAK.
''' </summary>
Public MustInherit Class AreaLettore
    ''' <summary>A frame addressed to the reader in application mode. Nothing = not mine.</summary>
    Public Overridable Function GestisciFrame(r As Richiesta) As Risposta
        Return Nothing
    End Function
    ''' <summary>A control command line split into words, the first in lower case. True = handled.</summary>
    Public Overridable Function GestisciComando(parole As String()) As Boolean
        Return False
    End Function
    ''' <summary>Back to the power-on state, at start and after header 01. The areas are reset in
    ''' name order, so read the parameter page when answering, not here.</summary>
    Public Overridable Sub Reset()
    End Sub
    ''' <summary>Called about every 10 ms, for timed behaviour.</summary>
    Public Overridable Sub Tick()
    End Sub
End Class

Public Module Lettore
    ''' <summary>Inter-byte gap after which a partial frame (or monitor line) is dropped.</summary>
    Public Const PAUSA_MS As Integer = 50

    Public ReadOnly Impostazioni As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Aree As New List(Of AreaLettore)
    Public ReadOnly Orologio As Stopwatch = Stopwatch.StartNew()

    Public Indirizzo As Byte = &H28
    ''' <summary>Bootloader mode: ccTalk frames are echoed but not answered (see Monitor.vb).</summary>
    Public InMonitor As Boolean
    Public ContatoreAccensioni As Integer
    ''' <summary>Orologio time (ms) of the last reset.</summary>
    Public IstanteReset As Long
    Friend Fermati As Boolean

    Private porta As SerialPort
    Private fileComandi As String
    Private ReadOnly codaComandi As New ConcurrentQueue(Of String)
    Private ReadOnly ricevuti As New List(Of Byte)
    Private ultimoByteMs As Long
    Private silenzioso As Boolean
    Private ReadOnly bufVuoto As Byte() = {}

    Public Function Main(args As String()) As Integer
        Try
            If Not LeggiImpostazioni(args) Then Return 2
            Dim percorso = Impostazione("porta", "")
            If percorso = "" Then Uso() : Return 2
            Indirizzo = Convert.ToByte(Impostazione("indirizzo", "28").Replace("0x", "").Replace("&H", ""), 16)
            fileComandi = Impostazione("comandi", percorso & ".cmd")
            ContatoreAccensioni = CInt(Impostazione("accensioni", "0"))
            For Each t In GetType(Lettore).Assembly.GetTypes().OrderBy(Function(x) x.Name)
                If Not t.IsAbstract AndAlso t.IsSubclassOf(GetType(AreaLettore)) Then
                    Aree.Add(CType(Activator.CreateInstance(t), AreaLettore))
                End If
            Next
            ResetLettore()
            InMonitor = SiNo(Impostazione("monitor", "0"))
            porta = New SerialPort(percorso, 9600, Parity.None, 8, StopBits.One) With {.ReadTimeout = 10, .WriteTimeout = 2000}
            porta.Open()
            Riscalda()
            Dim lettoreStdin As New Threading.Thread(AddressOf LeggiStdin) With {.IsBackground = True}
            lettoreStdin.Start()
            Log(String.Format("pronto: porta {0}, indirizzo {1:X2}, scheda ""{2}"", revisione {3}, {4}, file comandi {5}",
                              percorso, Indirizzo, Identita.Scheda, Identita.Revisione, If(InMonitor, "in monitor", "in applicazione"), fileComandi))
            Ciclo()
            porta.Close()
            Log("fermato")
            Return 0
        Catch ex As Exception
            Log("errore: " & ex.ToString())
            Return 1
        End Try
    End Function

    ''' <summary>The serial loop: read, echo, frame, dispatch; commands and area ticks.</summary>
    Private Sub Ciclo()
        Dim buf(1023) As Byte
        Dim prossimoFileComandi As Long = 0
        While Not Fermati
            Dim n = -1
            Try
                n = porta.Read(buf, 0, buf.Length)
            Catch ex As TimeoutException
            End Try
            If n = 0 Then Log("la porta si è chiusa (socat terminato?)") : Exit While
            Dim ora = Orologio.ElapsedMilliseconds
            If ricevuti.Count > 0 AndAlso ora - ultimoByteMs > PAUSA_MS Then
                If InMonitor Then Monitor.Pausa(ricevuti) Else Log("scartati dopo una pausa: " & Esadecimale(ricevuti))
                ricevuti.Clear()
            End If
            If n > 0 Then
                Dim pezzo = buf.Take(n).ToArray()
                porta.Write(pezzo, 0, n) ' echo at once, like the single-wire bus, in every mode
                ultimoByteMs = ora
                ricevuti.AddRange(pezzo)
                If InMonitor Then Monitor.Elabora(ricevuti, pezzo) Else ElaboraFrame()
            End If
            If ora >= prossimoFileComandi Then
                prossimoFileComandi = ora + 100
                LeggiFileComandi()
            End If
            Dim riga As String = Nothing
            While codaComandi.TryDequeue(riga)
                EseguiComando(riga)
            End While
            For Each a In Aree
                a.Tick()
            Next
        End While
    End Sub

    ''' <summary>JIT warm-up: the host's address search gives the first FF 08 only ~60 ms.
    ''' Runs two read-only frames through the whole path, writing and logging nothing.</summary>
    Private Sub Riscalda()
        silenzioso = True
        For Each f In {New Byte() {Indirizzo, 0, 1, &HFF, 8, 0}, New Byte() {Indirizzo, 0, 1, &HFF, 2, 2, 0, 1, 0}}
            f(1) = CByte(f.Length - 5)
            f(f.Length - 1) = CByte((256 - f.Sum(Function(b) CInt(b)) Mod 256) Mod 256)
            ricevuti.AddRange(f)
            ElaboraFrame()
        Next
        porta.Write(bufVuoto, 0, 0)
        silenzioso = False
    End Sub

    ''' <summary>Takes every complete frame off the receive buffer.</summary>
    Private Sub ElaboraFrame()
        While ricevuti.Count >= 2 AndAlso ricevuti.Count >= ricevuti(1) + 5
            Dim f = ricevuti.Take(ricevuti(1) + 5).ToArray()
            ricevuti.RemoveRange(0, f.Length)
            If f.Sum(Function(b) CInt(b)) Mod 256 <> 0 Then
                ' (CRC16 framing, [dest][n][crc lo][hdr][data][crc hi], would be recognised here.)
                Log("RX " & Esadecimale(f) & "  checksum errato: scartato con il resto")
                ricevuti.Clear()
                Return
            End If
            GestisciFrame(f)
        End While
    End Sub

    Private Sub GestisciFrame(f As Byte())
        Dim r As New Richiesta With {.Destinazione = f(0), .Sorgente = f(2), .Header = f(3), .Dati = f.Skip(4).Take(f.Length - 5).ToArray()}
        If r.Destinazione <> Indirizzo AndAlso r.Destinazione <> 0 Then
            Log("RX " & Esadecimale(f) & "  (per l'indirizzo " & f(0).ToString("X2") & ": nessuna risposta)")
            Return
        End If
        Log("RX " & Esadecimale(f))
        ' Here the areas answer (one class per file, see AreaLettore): the first non-Nothing wins.
        Dim risp As Risposta = Nothing
        For Each a In Aree
            risp = a.GestisciFrame(r)
            If risp IsNot Nothing Then Exit For
        Next
        If risp Is Nothing Then risp = Risposta.Nak() ' nobody knows this command
        If risp.Muta Then
            Log("   nessuna risposta")
        Else
            Dim dati = If(risp.Nack, New Byte() {}, risp.Dati)
            Dim t As New List(Of Byte) From {r.Sorgente, CByte(dati.Length), Indirizzo, CByte(If(risp.Nack, 5, 0))}
            t.AddRange(dati)
            t.Add(CByte((256 - t.Sum(Function(b) CInt(b)) Mod 256) Mod 256))
            Invia(t.ToArray(), If(risp.Nack, "  NAK", Leggibile(dati)))
        End If
        If risp.Dopo IsNot Nothing Then risp.Dopo.Invoke()
    End Sub

    ''' <summary>Writes raw bytes to the host (framed replies, monitor answers) and logs them.</summary>
    Public Sub Invia(b As Byte(), Optional nota As String = "")
        If silenzioso Then Return
        porta.Write(b, 0, b.Length)
        Log("TX " & Esadecimale(b) & nota)
    End Sub

    ''' <summary>Header 01 and start-up: volatile state back to power-on, in every area.</summary>
    Public Sub ResetLettore()
        ContatoreAccensioni = (ContatoreAccensioni + 1) And &HFFFF
        IstanteReset = Orologio.ElapsedMilliseconds
        For Each a In Aree
            a.Reset()
        Next
        Log("reset: accensioni " & ContatoreAccensioni)
    End Sub

    ' ---------------------------------------------------------------- control commands
    ' One command a line, from the command file (polled every 100 ms, then deleted) or from stdin.

    Public Sub EseguiComando(riga As String)
        Dim parole = riga.Trim().Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        If parole.Length = 0 OrElse parole(0).StartsWith("#") Then Return
        parole(0) = parole(0).ToLowerInvariant()
        Log("comando: " & String.Join(" ", parole))
        ' Here the areas take their commands (banconota N, carta_in, ...): first True wins.
        For Each a In Aree
            If a.GestisciComando(parole) Then Return
        Next
        Log("comando sconosciuto: " & parole(0))
    End Sub

    Private Sub LeggiFileComandi()
        Try
            If Not File.Exists(fileComandi) Then Return
            Dim inCorso = fileComandi & ".in_corso"
            File.Delete(inCorso)
            File.Move(fileComandi, inCorso)
            For Each riga In File.ReadAllLines(inCorso)
                EseguiComando(riga)
            Next
            File.Delete(inCorso)
        Catch ex As IOException
            Log("file comandi: " & ex.Message)
        End Try
    End Sub

    ''' <summary>Stdin lines become commands; with stdin on /dev/null this ends at once.</summary>
    Private Sub LeggiStdin()
        Try
            Dim riga = Console.In.ReadLine()
            While riga IsNot Nothing
                codaComandi.Enqueue(riga)
                riga = Console.In.ReadLine()
            End While
        Catch
        End Try
    End Sub

    ' ---------------------------------------------------------------- settings

    ''' <summary>lettore.ini beside the exe, then --config FILE, then the other --key value options.</summary>
    Private Function LeggiImpostazioni(args As String()) As Boolean
        Dim opzioni As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim i = 0
        While i < args.Length
            Dim a = args(i)
            If a.StartsWith("--") Then
                Dim chiave = a.Substring(2), valore = "1"
                Dim uguale = chiave.IndexOf("="c)
                If uguale >= 0 Then
                    valore = chiave.Substring(uguale + 1)
                    chiave = chiave.Substring(0, uguale)
                ElseIf i + 1 < args.Length AndAlso Not args(i + 1).StartsWith("--") Then
                    i += 1
                    valore = args(i)
                End If
                opzioni(chiave) = valore
            Else
                opzioni("porta") = a
            End If
            i += 1
        End While
        If opzioni.ContainsKey("aiuto") OrElse opzioni.ContainsKey("help") Then Uso() : Return False
        CaricaIni(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "lettore.ini"))
        If opzioni.ContainsKey("config") Then
            If Not File.Exists(opzioni("config")) Then Throw New FileNotFoundException("--config " & opzioni("config"))
            CaricaIni(opzioni("config"))
        End If
        For Each kv In opzioni
            Impostazioni(kv.Key) = kv.Value
        Next
        Return True
    End Function

    Private Sub CaricaIni(file As String)
        If Not IO.File.Exists(file) Then Return
        For Each riga In IO.File.ReadAllLines(file)
            riga = riga.Trim()
            Dim uguale = riga.IndexOf("="c)
            If riga = "" OrElse ";#[".IndexOf(riga(0)) >= 0 OrElse uguale < 1 Then Continue For
            Impostazioni(riga.Substring(0, uguale).Trim()) = riga.Substring(uguale + 1).Trim().Trim(""""c)
        Next
    End Sub

    ''' <summary>A setting; an empty or missing one gives predefinito.</summary>
    Public Function Impostazione(chiave As String, predefinito As String) As String
        Dim v As String = Nothing
        If Impostazioni.TryGetValue(chiave, v) AndAlso v <> "" Then Return v
        Return predefinito
    End Function

    Public Function SiNo(s As String) As Boolean
        Return {"1", "si", "sì", "true", "yes", "on"}.Contains(s.Trim().ToLowerInvariant())
    End Function

    Private Sub Uso()
        Console.Error.WriteLine(
"Uso: mono LettoreSimulato.exe --porta <COMn.device> [--config file.ini] [--chiave valore ...]
Chiavi (anche in lettore.ini, chiave=valore): porta, indirizzo (esadecimale, 28), scheda (""LB BLN 2""),
revisione (vuota: secondo la scheda), seriale, stacker (0/1), magnetico (0/1), flash (file della pagina
parametri), monitor (0/1: parte in monitor), comandi (file comandi, <porta>.cmd), accensioni,
versione_stacker, tipo_stacker, versione_monitor_stacker, crc_stacker (esadecimale).
Comandi (file comandi o stdin, uno per riga): stop, reset, monitor, applicazione.")
    End Sub

    ' ---------------------------------------------------------------- log

    Public Sub Log(s As String)
        If silenzioso Then Return
        Console.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") & " " & s)
    End Sub

    Public Function Esadecimale(b As IEnumerable(Of Byte)) As String
        Return String.Join(" ", b.Select(Function(x) x.ToString("X2")))
    End Function

    ''' <summary>For the log: the printable text inside a reply, if it is mostly text.</summary>
    Private Function Leggibile(dati As Byte()) As String
        Dim testo = dati.Where(Function(b) b >= 32 AndAlso b < 127).ToArray()
        If testo.Length < 3 OrElse testo.Length < dati.Length - 1 Then Return ""
        Return "  """ & Encoding.ASCII.GetString(testo) & """"
    End Function
End Module

''' <summary>The reader's own commands: reset (01), factory enable (FF 01), framing (FF 25: replies
''' always use the checksum) and baud (FF 20: a pty has no speed); control commands stop and reset.</summary>
Public Class Sistema
    Inherits AreaLettore

    Public Overrides Function GestisciFrame(r As Richiesta) As Risposta
        If r.Comando(1) Then Return New Risposta With {.Dopo = AddressOf ResetLettore} ' ACK, then reset
        If r.Comando(&HFF, 1) Then Return Risposta.Ack() ' any password: the host's is a hidden string
        If (r.Comando(&HFF, &H25) OrElse r.Comando(&HFF, &H20)) AndAlso r.Dati.Length = 2 Then Return Risposta.Ack()
        Return Nothing
    End Function

    Public Overrides Function GestisciComando(parole As String()) As Boolean
        Select Case parole(0)
            Case "stop" : Fermati = True
            Case "reset" : ResetLettore()
            Case Else : Return False
        End Select
        Return True
    End Function
End Class
