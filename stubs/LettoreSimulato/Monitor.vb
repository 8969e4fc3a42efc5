' Stand-in for the banknote reader (a device, not rebuilt): its monitor (bootloader) mode.
' In monitor mode the serial loop (Lettore.vb) still echoes every byte but hands it here instead
' of to the ccTalk framing, so frames get no answer. Single bytes:
'   V -> the bare board string (no CR/LF)
'   X -> '0'; if a complete image was received, back to the application 500 ms later
'   & -> '0' (the host then moves its port to 38400: nothing to do on a pty)
' A firmware line: 2 ASCII characters, then bytes [count][count bytes] (S-record shape) ->
'   '0' OK, '1' file mismatch (the host stops), anything else makes the host retry.
' In application mode FF 06 -> ACK, then the monitor. Start in monitor with --monitor 1.
' >>> The reader firmware upgrade goes in GestisciRiga (image, checks) and LunghezzaRiga (line
'     shape), plus C5 (CRC of the image) and F1 (version from the image) in application mode.
Public Class Monitor
    Inherits AreaLettore

    Public Shared ReadOnly Righe As New List(Of Byte())
    Public Shared ImmagineCompleta As Boolean
    Private Shared uscitaMs As Long = -1 ' Orologio time of the return to the application, -1 none

    ''' <summary>Called by the serial loop in monitor mode: buf holds the bytes since the last pause,
    ''' pezzo the ones just read (already echoed). Consumes what it can answer.</summary>
    Public Shared Sub Elabora(buf As List(Of Byte), pezzo As Byte())
        ' A byte written alone by the host (V, X, &) arrives alone; frames and lines arrive whole.
        If pezzo.Length = 1 AndAlso "VX&".IndexOf(ChrW(pezzo(0))) >= 0 AndAlso (buf.Count = 1 OrElse LunghezzaRiga(buf) < 0) Then
            buf.Clear()
            Log("RX " & pezzo(0).ToString("X2") & "  '" & ChrW(pezzo(0)) & "' (monitor)")
            Select Case ChrW(pezzo(0))
                Case "V"c : Invia(Text.Encoding.ASCII.GetBytes(Identita.Scheda), "  """ & Identita.Scheda & """")
                Case "X"c
                    Invia({AscW("0"c)}, "  '0'")
                    If ImmagineCompleta Then uscitaMs = Orologio.ElapsedMilliseconds + 500
                Case "&"c
                    BaudRichiesto = 38400
                    Invia({AscW("0"c)}, "  '0'")
            End Select
            Return
        End If
        Dim lunghezza = LunghezzaRiga(buf)
        While lunghezza > 0 AndAlso buf.Count >= lunghezza
            Dim riga = buf.Take(lunghezza).ToArray()
            buf.RemoveRange(0, lunghezza)
            Log("RX " & Esadecimale(riga) & "  (riga firmware)")
            Dim esito = GestisciRiga(riga)
            Invia({esito}, "  '" & ChrW(esito) & "'")
            lunghezza = LunghezzaRiga(buf)
        End While
    End Sub

    ''' <summary>Length of the line at the start of buf: -1 not a line, 0 not known yet.</summary>
    Public Shared Function LunghezzaRiga(buf As List(Of Byte)) As Integer
        If buf.Count = 0 OrElse buf(0) <> AscW("S"c) Then Return -1
        If buf.Count < 3 Then Return 0
        Return 3 + buf(2)
    End Function

    ''' <summary>>>> Firmware upgrade: one line received; return the answer byte.
    ''' For now: S-record checksum (count..checksum add up to FF), the line is kept, S7/S8/S9 end
    ''' the image.</summary>
    Public Shared Function GestisciRiga(riga As Byte()) As Byte
        If (riga.Skip(2).Sum(Function(b) CInt(b)) And &HFF) <> &HFF Then Return AscW("2"c)
        Righe.Add(riga)
        If riga(1) >= AscW("7"c) AndAlso riga(1) <= AscW("9"c) Then ImmagineCompleta = True
        Return AscW("0"c)
    End Function

    ''' <summary>Bytes left over when the line goes quiet for PAUSA_MS.</summary>
    Public Shared Sub Pausa(buf As List(Of Byte))
        Log("scartati dopo una pausa (monitor): " & Esadecimale(buf))
    End Sub

    Public Shared Sub EntraInMonitor()
        InMonitor = True
        Righe.Clear()
        ImmagineCompleta = False
        uscitaMs = -1
        Log("in monitor")
    End Sub

    Public Shared Sub TornaInApplicazione()
        InMonitor = False
        uscitaMs = -1
        Log("in applicazione")
        ResetLettore()
    End Sub

    Public Overrides Function GestisciFrame(r As Richiesta) As Risposta
        If r.Comando(&HFF, 6) Then Return New Risposta With {.Dopo = AddressOf EntraInMonitor}
        Return Nothing
    End Function

    Public Overrides Function GestisciComando(parole As String()) As Boolean
        Select Case parole(0)
            Case "monitor" : EntraInMonitor()
            Case "applicazione" : TornaInApplicazione()
            Case Else : Return False
        End Select
        Return True
    End Function

    Public Overrides Sub Tick()
        If uscitaMs >= 0 AndAlso Orologio.ElapsedMilliseconds >= uscitaMs Then TornaInApplicazione()
    End Sub
End Class
