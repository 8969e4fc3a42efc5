' Stand-in for the banknote reader (a device, not rebuilt): its monitor (bootloader) mode.
' In monitor mode the serial loop (Lettore.vb) still echoes every byte but hands it here instead
' of to the ccTalk framing, so frames get no answer. Single bytes:
'   V -> the bare board string (no CR/LF)
'   X -> '0'; if a complete image was received, back to the application 500 ms later
'   & -> '0' (the host then moves its port to 38400: nothing to do on a pty)
' A firmware line: 2 ASCII characters, then bytes [count][count bytes] (an S-record) ->
'   '0' OK, '1' a line that doesn't fit (the host stops): checksum wrong (count..checksum must add
'   up to FF), a type other than S0-S3/S5/S7-S9, or data past the end of the flash (FINE_FLASH).
' S0 starts a new image and carries its version text (the F1 answer once it runs); S1-S3 are
' the data; S7-S9 end the image. Back in the application C5 answers the CRC of the image's data
' (CRC-16 CCITT as in Programmazione.vb, 2 bytes MSB first); before any upgrade, the CRC of the
' revision text. In application mode FF 06 -> ACK, then the monitor. Start in monitor with
' --monitor 1.
Public Class Monitor
    Inherits AreaLettore

    Public Const FINE_FLASH As Integer = &H80000
    Public Shared ReadOnly Righe As New List(Of Byte())
    Public Shared ImmagineCompleta As Boolean
    ''' <summary>Version text of the S0 line of the image being received.</summary>
    Public Shared VersioneImmagine As String
    ''' <summary>C5: the CRC of the running application; -1 = that of the revision text.</summary>
    Public Shared CrcApplicazione As Integer = -1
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

    ''' <summary>One firmware line received: checked and kept; returns the answer byte.</summary>
    Public Shared Function GestisciRiga(riga As Byte()) As Byte
        Dim tipo = ChrW(riga(1))
        Dim lungInd = If(tipo = "2"c OrElse tipo = "8"c, 3, If(tipo = "3"c OrElse tipo = "7"c, 4, 2))
        If riga.Length < 4 + lungInd Then Return AscW("1"c)
        Dim ind As Long = 0
        For i = 3 To 2 + lungInd
            ind = ind * 256 + riga(i)
        Next
        If (riga.Skip(2).Sum(Function(b) CInt(b)) And &HFF) <> &HFF OrElse "01235789".IndexOf(tipo) < 0 OrElse
           ("123".IndexOf(tipo) >= 0 AndAlso ind + riga.Length - 4 - lungInd > FINE_FLASH) Then Return AscW("1"c)
        If tipo = "0"c Then
            Righe.Clear()
            ImmagineCompleta = False
            VersioneImmagine = Text.Encoding.ASCII.GetString(riga, 5, riga.Length - 6).Trim(ChrW(0), " "c)
        End If
        Righe.Add(riga)
        If "789".IndexOf(tipo) >= 0 Then ImmagineCompleta = True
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
        VersioneImmagine = Nothing
        uscitaMs = -1
        Log("in monitor")
    End Sub

    Public Shared Sub TornaInApplicazione()
        If ImmagineCompleta Then ' the new application: its CRC (data of S1-S3) and version
            Dim dati As New List(Of Byte)
            For Each riga In Righe.Where(Function(x) "123".IndexOf(ChrW(x(1))) >= 0)
                Dim lungInd = riga(1) - AscW("0"c) + 1
                dati.AddRange(riga.Skip(3 + lungInd).Take(riga.Length - 4 - lungInd))
            Next
            CrcApplicazione = Programmazione.Crc(dati.ToArray(), 0, dati.Count)
            If VersioneImmagine <> "" Then Identita.Revisione = VersioneImmagine
            Log(String.Format("nuova applicazione: {0} byte, CRC {1:X4}, versione {2}", dati.Count, CrcApplicazione, Identita.Revisione))
        End If
        InMonitor = False
        uscitaMs = -1
        Log("in applicazione")
        ResetLettore()
    End Sub

    Public Overrides Function GestisciFrame(r As Richiesta) As Risposta
        If r.Comando(&HFF, 6) Then Return New Risposta With {.Dopo = AddressOf EntraInMonitor}
        If r.Comando(&HC5) Then
            Dim testo = Text.Encoding.ASCII.GetBytes(Identita.Revisione)
            Dim c = If(CrcApplicazione >= 0, CrcApplicazione, Programmazione.Crc(testo, 0, testo.Length))
            Return Risposta.ConDati(CByte(c >> 8), CByte(c And &HFF))
        End If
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
