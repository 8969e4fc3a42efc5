' Stand-in for the banknote reader (a device, not rebuilt): state and diagnostics.
' FF 0C automa state (0 for 300 ms after a reset, then 1 = SM_BC_INIT), FF 13 encoder pulses at
' start-up, FF 12 two u32 error masks (MSB first), FF 10 five u16 error statistics (MSB first),
' FF 3A power-on counter (u16 LSB first), FF 38 error history (16 x (code, u16 LSB) + index),
' FF 26 reset of the fraud-attempt counter.
' Other areas change the state through the Shared fields (e.g. calibration sets
' StatoAutomaForzato = 17, a fault injection sets a bit in MaschereErrore).
' Command "maschere m1 m2" (hexadecimal) sets the two error masks of FF 12.
Public Class Diagnostica
    Inherits AreaLettore

    ''' <summary>ROM, jammed note, motor/encoder, fraud attempts, optic sensors.</summary>
    Public Shared ReadOnly Statistiche As Integer() = {0, 1, 0, 2, 0}
    Public Shared ReadOnly MaschereErrore As UInteger() = {0, 0}
    ''' <summary>16 records of (code, u16 reset counter LSB first) and the index byte: empty.</summary>
    Public Shared ReadOnly Storico(48) As Byte
    ''' <summary>When 0 or more, FF 0C answers this instead of the power-up sequence 0, 1.</summary>
    Public Shared StatoAutomaForzato As Integer = -1
    Public Shared ImpulsiEncoder As Byte = 100

    Public Shared Function StatoAutoma() As Byte
        If StatoAutomaForzato >= 0 Then Return CByte(StatoAutomaForzato)
        Return CByte(If(Orologio.ElapsedMilliseconds - IstanteReset < 300, 0, 1))
    End Function

    Public Overrides Function GestisciFrame(r As Richiesta) As Risposta
        If r.Header <> &HFF OrElse r.Dati.Length = 0 Then Return Nothing
        Select Case r.Dati(0)
            Case &HC : Return Risposta.ConDati(StatoAutoma())
            Case &H13 : Return Risposta.ConDati(ImpulsiEncoder)
            Case &H12
                Dim b As New List(Of Byte)
                For Each m In MaschereErrore
                    b.AddRange({CByte(m >> 24), CByte((m >> 16) And &HFF), CByte((m >> 8) And &HFF), CByte(m And &HFF)})
                Next
                Return Risposta.ConDati(b.ToArray())
            Case &H10
                Return Risposta.ConDati(Statistiche.SelectMany(Function(v) {CByte(v >> 8), CByte(v And &HFF)}).ToArray())
            Case &H3A : Return Risposta.ConDati(CByte(ContatoreAccensioni And &HFF), CByte(ContatoreAccensioni >> 8))
            Case &H38 : Return Risposta.ConDati(CType(Storico.Clone(), Byte()))
            Case &H26
                Statistiche(3) = 0
                Return Risposta.Ack()
        End Select
        Return Nothing
    End Function

    Public Overrides Function GestisciComando(parole As String()) As Boolean
        If parole(0) <> "maschere" OrElse parole.Length <> 3 Then Return False
        MaschereErrore(0) = Convert.ToUInt32(parole(1), 16)
        MaschereErrore(1) = Convert.ToUInt32(parole(2), 16)
        Return True
    End Function

    Public Overrides Sub Reset()
        StatoAutomaForzato = -1
    End Sub
End Class
