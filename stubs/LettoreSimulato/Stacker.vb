' Stand-in for the banknote reader (a device, not rebuilt): the stacker behind its tunnel.
' FF 0A ... goes through the reader to the stacker; only when page 0x020E = 1 (OryOne), else NAK.
' Every tunnel reply starts with a status byte: 80 = OK (80 alone = tunnel ACK), 0F = stacker NAK.
'   FF 0A D0 03 00 00 00 -> 80 + type ("SL STK 2")
'   FF 0A D0 03 00 00 01 -> 80 + monitor (bootloader) version
'   FF 0A D0 03 00 00 02 -> 80 + CRC of the stacker firmware, 2 bytes MSB first (0F in its monitor)
'   FF 0A D0 03 00 00 03 -> 80 + firmware version
'   FF 0A C0             -> 80 + state byte (0F in its monitor)
' Firmware upgrade:
'   FF 0A E0 00                      -> 80; the stacker enters its monitor, with an empty image
'   FF 0A E1 (LL+5) LL AH AL TT .. CC -> 80 when in the monitor and the Intel HEX record is whole
'                                       (bytes LL..CC add up to 0), else 0F; type 01 ends the image
' On the reader's reset (01) a stacker in its monitor with a complete image runs it: CRC = CRC-16
' CCITT (Programmazione.Crc) of the data of the type-00 records, version = the text at address
' IND_VERSIONE of the image (unchanged if the image has none).
Public Class StatoStacker
    Public Versione As String
    Public VersioneMonitor As String
    Public Tipo As String
    Public Crc As Integer
    Public InMonitor As Boolean
    ''' <summary>State byte of FF 0A C0 (after the 80).</summary>
    Public StatoMotore As Byte
    ''' <summary>Data of the image received in the monitor, by address; Completa after type 01.</summary>
    Public ReadOnly Immagine As New SortedDictionary(Of Integer, Byte)
    Public Completa As Boolean
End Class

Public Class Stacker
    Inherits AreaLettore

    Public Const IND_VERSIONE As Integer = &HFFF0
    Public Shared ReadOnly Stato As New StatoStacker

    Public Sub New()
        Stato.Versione = Impostazione("versione_stacker", "1.0.3")
        Stato.VersioneMonitor = Impostazione("versione_monitor_stacker", "1.0")
        Stato.Tipo = Impostazione("tipo_stacker", "SL STK 2")
        Stato.Crc = Convert.ToInt32(Impostazione("crc_stacker", "5A3C"), 16)
    End Sub

    Public Shared Function Presente() As Boolean
        Return Parametri.Leggi(&H20E, 1)(0) = 1
    End Function

    Public Overrides Function GestisciFrame(r As Richiesta) As Risposta
        If Not r.Comando(&HFF, &HA) Then Return Nothing
        If Not Presente() Then Return Risposta.Nak()
        If r.Comando(&HFF, &HA, &HC0) Then Return If(Stato.InMonitor, Risposta.ConDati(&HF), Risposta.ConDati(&H80, Stato.StatoMotore))
        If r.Comando(&HFF, &HA, &HD0, 3, 0, 0) AndAlso r.Dati.Length = 6 Then
            Select Case r.Dati(5)
                Case 0 : Return Risposta.Testo(Stato.Tipo, &H80)
                Case 1 : Return Risposta.Testo(Stato.VersioneMonitor, &H80)
                Case 2 : Return If(Stato.InMonitor, Risposta.ConDati(&HF), Risposta.ConDati(&H80, CByte((Stato.Crc >> 8) And &HFF), CByte(Stato.Crc And &HFF)))
                Case 3 : Return Risposta.Testo(Stato.Versione, &H80)
            End Select
        End If
        If r.Comando(&HFF, &HA, &HE0, 0) Then
            Stato.InMonitor = True
            Stato.Immagine.Clear()
            Stato.Completa = False
            Log("   stacker in monitor")
            Return Risposta.ConDati(&H80)
        End If
        If r.Comando(&HFF, &HA, &HE1) Then
            Dim d = r.Dati ' 0A E1 n LL AH AL TT data.. CC, n = LL + 5
            If Not Stato.InMonitor OrElse d.Length < 8 OrElse d(2) <> d.Length - 3 OrElse d(3) <> d.Length - 8 OrElse
               (d.Skip(3).Sum(Function(b) CInt(b)) And &HFF) <> 0 Then Return Risposta.ConDati(&HF)
            If d(6) = 0 Then
                For i = 0 To d(3) - 1
                    Stato.Immagine(d(4) * 256 + d(5) + i) = d(7 + i)
                Next
            ElseIf d(6) = 1 Then
                Stato.Completa = True
            End If
            Return Risposta.ConDati(&H80)
        End If
        Return Nothing ' other tunnel commands: not known, the dispatcher NAKs them
    End Function

    ''' <summary>The reader's reset restarts the stacker: into the new image if one is complete.</summary>
    Public Overrides Sub Reset()
        If Not Stato.InMonitor OrElse Not Stato.Completa Then Return
        Dim dati = Stato.Immagine.Values.ToArray()
        Stato.Crc = Programmazione.Crc(dati, 0, dati.Length)
        Dim testo = Stato.Immagine.Where(Function(kv) kv.Key >= IND_VERSIONE AndAlso kv.Value >= 32 AndAlso kv.Value < 127).Select(Function(kv) ChrW(kv.Value)).ToArray()
        If testo.Length > 0 Then Stato.Versione = New String(testo)
        Stato.InMonitor = False
        Log(String.Format("   stacker: nuova applicazione, {0} byte, CRC {1:X4}, versione {2}", dati.Length, Stato.Crc, Stato.Versione))
    End Sub
End Class
