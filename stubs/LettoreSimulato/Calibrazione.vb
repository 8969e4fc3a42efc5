' Stand-in for the banknote reader (a device, not rebuilt): calibration and the live analog values.
' Calibration status, FF 04 04 00 -> [status]; FF 04 04 enters (255 -> 12) or leaves (any -> 255);
' FF 04 04 01 advances: 12 -> 1 -> 2; 4 -> 6; 9 -> 10. By itself the reader goes
'   2 (optics regulated to the targets at 0248) -> 3 (asks for the sample card) -> card in -> 4,
'   6 (sensors regulated to 0238, card in) -> 8 (asks to take it out) -> card out -> 9.
' FF 04 -> [20] live voltages, 16 sensors then 4 optics, from the live currents and the card:
'   sensors V = k*I*f: transmissive (0, 1, 10, 11) k 0.5, f 1 empty / 0.1 with the card;
'   reflective k 0.4, f 0.9 empty / 1 with the card;
'   optics, inverted, V = 255 - g*I*(1 - sporco%): g 0.5 optic 0, 1 the others; the card blocks
'   optics 0 and 1 (V 255).
' FF 04 06 pp nn + nn x u16 BE sets the live currents from step pp (1-16 sensors, 17-20 optics);
' FF 04 07 pp nn -> nn x u16 BE reads them. The live currents come from the page (0210, 0230) at
' reset and when calibration starts; outside calibration the reader keeps its optics on the 0248
' targets, so with some dirt (option sporco, %) the quick optics check finds higher currents.
' The card goes in ritardo_carta ms after the host has read status 3, and out ritardo_carta ms
' after it has read status 8 (carta_automatica=0: only by the commands carta_in / carta_out);
' a regulation takes regolazione_ms. FF 0C reads 17 (in calibration) while calibrating.
Public Class Calibrazione
    Inherits AreaLettore

    Public Shared Stato As Byte = 255
    ''' <summary>Live currents: 0-15 sensors, 16-19 optics (steps 1-20).</summary>
    Public Shared ReadOnly Correnti(19) As Integer
    Public Shared CartaDentro As Boolean
    Private Shared ReadOnly partenza(19) As Integer
    Private Shared istanteStato, istanteLetto As Long
    Private Shared ritardoCarta, regolazioneMs As Integer
    Private Shared sporco As Double
    Private Shared cartaAutomatica As Boolean

    Public Sub New()
        ritardoCarta = CInt(Impostazione("ritardo_carta", "3000"))
        regolazioneMs = CInt(Impostazione("regolazione_ms", "1500"))
        sporco = CInt(Impostazione("sporco", "4")) / 100.0
        cartaAutomatica = SiNo(Impostazione("carta_automatica", "1"))
    End Sub

    Private Shared Function Guadagno(i As Integer) As Double
        If i >= 16 Then Return If(CartaDentro AndAlso i <= 17, 0, If(i = 16, 0.5, 1.0) * (1 - sporco))
        If {0, 1, 10, 11}.Contains(i) Then Return If(CartaDentro, 0.05, 0.5)
        Return If(CartaDentro, 0.4, 0.36)
    End Function

    Public Shared Function Tensione(i As Integer) As Byte
        Dim v = Guadagno(i) * Correnti(i)
        Return CByte(Math.Max(0, Math.Min(255, Math.Round(If(i >= 16, 255 - v, v)))))
    End Function

    ''' <summary>The current that brings i to its target (page 0238 + i) with the card as it is.</summary>
    Private Shared Function Regolata(i As Integer) As Integer
        Dim g = Guadagno(i), v As Integer = Parametri.Leggi(&H238 + i, 1)(0)
        If g = 0 Then Return Correnti(i)
        Return CInt(Math.Min(4000, Math.Round(If(i >= 16, 255 - v, v) / g)))
    End Function

    Private Shared Sub CaricaCorrenti(pagina As Byte())
        For i = 0 To 19
            Correnti(i) = pagina(&H10 + 2 * i) * 256 + pagina(&H11 + 2 * i) ' 0210 sensors, 0230 optics
        Next
    End Sub

    Private Shared Sub CambiaStato(s As Byte)
        Log("calibrazione: stato " & Stato & " -> " & s)
        Stato = s
        istanteStato = Orologio.ElapsedMilliseconds
        istanteLetto = -1
        Array.Copy(Correnti, partenza, 20)
        Diagnostica.StatoAutomaForzato = If(s = 255, -1, 17)
    End Sub

    Private Shared Sub Carta(dentro As Boolean)
        CartaDentro = dentro
        Log("calibrazione: carta campione " & If(dentro, "inserita", "tolta"))
    End Sub

    Public Overrides Function GestisciFrame(r As Richiesta) As Risposta
        If Not r.Comando(&HFF, 4) Then Return Nothing
        Dim d = r.Dati
        If d.Length = 1 Then Return Risposta.ConDati(Enumerable.Range(0, 20).Select(Function(i) Tensione(i)).ToArray())
        If r.Comando(&HFF, 4, 4) Then
            If d.Length = 2 Then
                If Stato = 255 Then CaricaCorrenti(Parametri.Leggi(&H200, &H40)) Else Carta(False)
                CambiaStato(If(Stato = 255, CByte(12), CByte(255)))
            ElseIf d.Length = 3 AndAlso d(2) = 0 Then
                If istanteLetto < 0 Then istanteLetto = Orologio.ElapsedMilliseconds
                Return Risposta.ConDati(Stato)
            ElseIf d.Length = 3 AndAlso d(2) = 1 Then
                Dim dopo = {12, 1, 1, 2, 4, 6, 9, 10}
                For k = 0 To dopo.Length - 1 Step 2
                    If Stato = dopo(k) Then CambiaStato(CByte(dopo(k + 1))) : Exit For
                Next
            Else
                Return Risposta.Nak()
            End If
            Return Risposta.Ack()
        End If
        If (r.Comando(&HFF, 4, 6) OrElse r.Comando(&HFF, 4, 7)) AndAlso d.Length >= 4 Then
            Dim primo = d(2) - 1, n As Integer = d(3)
            If primo < 0 OrElse n < 1 OrElse primo + n > 20 Then Return Risposta.Nak()
            If d(1) = 7 Then Return Risposta.ConDati(Enumerable.Range(primo, n).SelectMany(Function(i) {CByte(Correnti(i) >> 8), CByte(Correnti(i) And &HFF)}).ToArray())
            If d.Length <> 4 + 2 * n Then Return Risposta.Nak()
            For i = 0 To n - 1
                Correnti(primo + i) = d(4 + 2 * i) * 256 + d(5 + 2 * i)
            Next
            Return Risposta.Ack()
        End If
        Return Nothing
    End Function

    Public Overrides Function GestisciComando(parole As String()) As Boolean
        If parole(0) <> "carta_in" AndAlso parole(0) <> "carta_out" Then Return False
        Carta(parole(0) = "carta_in")
        Return True
    End Function

    Public Overrides Sub Reset()
        CartaDentro = False
        CaricaCorrenti(Parametri.Flash)
        Stato = 255
        istanteLetto = -1
    End Sub

    Public Overrides Sub Tick()
        Dim attesa = Orologio.ElapsedMilliseconds - istanteLetto
        Select Case Stato
            Case 255 ' normal run: the optics kept on their targets
                For i = 16 To 19
                    Correnti(i) = Regolata(i)
                Next
            Case 2, 6
                Dim f = Math.Min(1.0, (Orologio.ElapsedMilliseconds - istanteStato) / Math.Max(1, regolazioneMs))
                For i = If(Stato = 2, 16, 0) To If(Stato = 2, 19, 15)
                    Correnti(i) = partenza(i) + CInt((Regolata(i) - partenza(i)) * f)
                Next
                If f >= 1 Then CambiaStato(If(Stato = 2, CByte(3), CByte(8)))
            Case 3
                If cartaAutomatica AndAlso Not CartaDentro AndAlso istanteLetto >= 0 AndAlso attesa >= ritardoCarta Then Carta(True)
                If CartaDentro Then CambiaStato(4)
            Case 8
                If cartaAutomatica AndAlso CartaDentro AndAlso istanteLetto >= 0 AndAlso attesa >= ritardoCarta Then Carta(False)
                If Not CartaDentro Then CambiaStato(9)
        End Select
    End Sub
End Class
