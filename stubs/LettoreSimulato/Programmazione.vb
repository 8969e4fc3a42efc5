' Stand-in for the banknote reader (a device, not rebuilt): the banknote data slots that the
' programming writes. Every slot holds a 2048-byte image sent in 64 chunks of 32 bytes, each with
' its CRC (CRC-16 CCITT, poly 1021, MSB first, initial value 0, no final xor: the host's CalcolaCrc),
' LSB first; a chunk whose CRC is wrong is NAKed. The slot CRC read back is the CRC of bytes 0..2045.
'   FF 36                        -> ACK; restore SW defaults: bill mask, channel records of both banks
'   FF 3E bb                     -> [29] (positions per bank); empties bank bb        (ARM2/ARM3)
'   FF 3B pp bb                  -> ACK; erases position pp of bank bb
'   FF 3B pp bb ii <32> lo hi    -> ACK; chunk ii of the image
'   FF 3C pp bb                  -> [CRC lo, CRC hi] of the image
'   FF 37 cc ss                  -> ACK; empties channel cc (ss 0..2)                 (ARM1)
'   FF 30 cc tt / FF 31 cc tt    -> as 3B / 3C, for channel cc and type slot tt (AA..HH = 0..7)
' The bill ids, scaling, masks and version go to the parameter page with FF 03 (Parametri.vb),
' which is where the banknote test reads them.
Imports System.Collections.Generic

Public Class Programmazione
    Inherits AreaLettore

    Public Const POSIZIONI_PER_BANCO As Byte = 29
    Public Const DIMENSIONE_IMMAGINE As Integer = 2048
    ''' <summary>Images by slot: "3B pp bb" or "30 cc tt". They survive the reset, like flash.</summary>
    Public Shared ReadOnly Slot As New Dictionary(Of String, Byte())

    ''' <summary>CRC-16 CCITT (poly 1021, MSB first, no final xor) of n bytes from inizio.</summary>
    Public Shared Function Crc(dati As Byte(), inizio As Integer, n As Integer) As Integer
        Dim c = 0
        For i = inizio To inizio + n - 1
            c = c Xor (CInt(dati(i)) << 8)
            For b = 0 To 7
                c = If((c And &H8000) <> 0, (c << 1) Xor &H1021, c << 1) And &HFFFF
            Next
        Next
        Return c
    End Function

    Public Overrides Function GestisciFrame(r As Richiesta) As Risposta
        If r.Header <> &HFF OrElse r.Dati.Length = 0 Then Return Nothing
        Dim d = r.Dati
        Select Case d(0)
            Case &H36
                For Each banco In {0, &HAC}
                    Parametri.Scrivi(&H257 + banco, New Byte(&H49 - 1) {}) ' mask, 0258, 8 channel records
                Next
                Return Risposta.Ack()
            Case &H3E
                If d.Length <> 2 OrElse d(1) > 1 Then Return Risposta.Nak()
                Svuota("3B", d(1), 2)
                Return Risposta.ConDati(POSIZIONI_PER_BANCO)
            Case &H37
                If d.Length <> 3 OrElse d(1) > 7 Then Return Risposta.Nak()
                Svuota("30", d(1), 1)
                Return Risposta.Ack()
            Case &H3B, &H30
                If d.Length < 3 OrElse d(1) >= If(d(0) = &H3B, POSIZIONI_PER_BANCO, 8) OrElse d(2) > If(d(0) = &H3B, 1, 7) Then Return Risposta.Nak()
                Dim chiave = String.Format("{0:X2} {1:X2} {2:X2}", d(0), d(1), d(2))
                If d.Length = 3 Then
                    Slot(chiave) = New Byte(DIMENSIONE_IMMAGINE - 1) {}
                    Return Risposta.Ack()
                End If
                If d.Length <> 4 + 32 + 2 OrElse d(3) > 63 OrElse Not Slot.ContainsKey(chiave) Then Return Risposta.Nak()
                If Crc(d, 4, 32) <> d(36) + 256 * d(37) Then
                    Log("   CRC del blocco " & d(3) & " errato")
                    Return Risposta.Nak()
                End If
                Array.Copy(d, 4, Slot(chiave), d(3) * 32, 32)
                Return Risposta.Ack()
            Case &H3C, &H31
                Dim immagine As Byte() = Nothing
                If d.Length <> 3 OrElse Not Slot.TryGetValue(String.Format("{0:X2} {1:X2} {2:X2}", If(d(0) = &H3C, &H3B, &H30), d(1), d(2)), immagine) Then Return Risposta.Nak()
                Dim c = Crc(immagine, 0, DIMENSIONE_IMMAGINE - 2)
                Return Risposta.ConDati(CByte(c And &HFF), CByte(c >> 8))
        End Select
        Return Nothing
    End Function

    ''' <summary>Removes the slots of one command family whose index number campo (1 or 2) is n.</summary>
    Private Shared Sub Svuota(famiglia As String, n As Byte, campo As Integer)
        For Each k In New List(Of String)(Slot.Keys)
            Dim p = k.Split(" "c)
            If p(0) = famiglia AndAlso Convert.ToByte(p(campo), 16) = n Then Slot.Remove(k)
        Next
    End Sub
End Class
