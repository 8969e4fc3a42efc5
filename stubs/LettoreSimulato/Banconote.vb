' Stand-in for the banknote reader (a device, not rebuilt): the standard ccTalk bill commands.
'   E7 m1 m2 -> ACK; inhibit masks, bit n-1 set = channel n enabled
'   E4 b     -> ACK; master inhibit, bit 0 set = enabled
'   9C       -> [scaling LSB, MSB, decimals] from the page at 0254
'   9D n     -> 7 ASCII bill id from the page at 0260 + (n-1)*8, "......." when the channel is empty
'   9F       -> [counter][1A][1B]..[5A][5B], newest event first (counter 1..255, 0 after a reset)
'   9A 01    -> ACK; the note in escrow is stacked: event [n, 0] (credit); 9A 02 returns it [0, 1]
' A note goes in on a command: "banconota N" on a programmed channel enabled by E7 and E4 is held
' in escrow, event [N, 1], until 9A; programmed but inhibited gives [0, 4], anything else [0, 2]
' (invalid bill); "invalida" -> [0, 2]; "stacker_pieno" -> [0, 14]. A command waits until the
' previous event has been read by 9F and no note is in escrow, so the host sees every event.
' Reset (01): every channel inhibited, no events, counter 0.
Public Class Banconote
    Inherits AreaLettore

    Private Shared ReadOnly eventi As New List(Of Byte)
    Private Shared ReadOnly coda As New Queue(Of String())
    Private Shared contatore As Byte
    Private Shared canaliAbilitati As Integer
    Private Shared abilitato, letto As Boolean
    Private Shared inEscrow As Byte

    Public Shared Function IdBanconota(n As Integer) As String
        Dim b = If(n >= 1 AndAlso n <= 8, Parametri.Leggi(&H260 + (n - 1) * 8, 7), Nothing)
        If b Is Nothing OrElse b(0) <= 32 OrElse b(0) >= 127 OrElse b(0) = AscW("."c) Then Return "......."
        Return Text.Encoding.ASCII.GetString(b)
    End Function

    Private Shared Sub Evento(a As Byte, b As Byte)
        contatore = If(contatore = 255, CByte(1), CByte(contatore + 1))
        eventi.InsertRange(0, {a, b})
        If eventi.Count > 10 Then eventi.RemoveRange(10, eventi.Count - 10)
        letto = False
        Log(String.Format("banconote: evento {0} [{1}, {2}]", contatore, a, b))
    End Sub

    Public Overrides Function GestisciFrame(r As Richiesta) As Risposta
        Select Case r.Header
            Case &HE7
                If r.Dati.Length <> 2 Then Return Risposta.Nak()
                canaliAbilitati = r.Dati(0) Or (CInt(r.Dati(1)) << 8)
            Case &HE4
                If r.Dati.Length <> 1 Then Return Risposta.Nak()
                abilitato = (r.Dati(0) And 1) = 1
            Case &H9C : Return Risposta.ConDati(Parametri.Leggi(&H254, 3))
            Case &H9D : Return If(r.Dati.Length = 1, Risposta.Testo(IdBanconota(r.Dati(0))), Risposta.Nak())
            Case &H9F
                letto = True
                Return Risposta.ConDati({contatore}.Concat(eventi).Concat(New Byte(9) {}).Take(11).ToArray())
            Case &H9A
                If r.Dati.Length <> 1 Then Return Risposta.Nak()
                If inEscrow > 0 Then
                    If r.Dati(0) = 1 Then Evento(inEscrow, 0) Else Evento(0, 1)
                    inEscrow = 0
                End If
            Case Else : Return Nothing
        End Select
        Return Risposta.Ack()
    End Function

    Public Overrides Function GestisciComando(parole As String()) As Boolean
        If {"banconota", "invalida", "stacker_pieno"}.Contains(parole(0)) Then coda.Enqueue(parole) : Return True
        Return False
    End Function

    Public Overrides Sub Tick()
        If coda.Count = 0 OrElse Not letto OrElse inEscrow > 0 Then Return
        Dim p = coda.Dequeue()
        Dim n = 0
        If p(0) = "banconota" AndAlso p.Length > 1 AndAlso Integer.TryParse(p(1), n) AndAlso IdBanconota(n) <> "......." Then
            If abilitato AndAlso (canaliAbilitati >> (n - 1) And 1) = 1 Then
                inEscrow = CByte(n)
                Evento(inEscrow, 1)
            Else
                Evento(0, 4)
            End If
        Else
            Evento(0, If(p(0) = "stacker_pieno", CByte(14), CByte(2)))
        End If
    End Sub

    Public Overrides Sub Reset()
        eventi.Clear()
        coda.Clear()
        contatore = 0
        canaliAbilitati = 0
        abilitato = False
        inEscrow = 0
        letto = True
    End Sub
End Class
