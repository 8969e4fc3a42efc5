' Stand-in for the banknote reader (a device, not rebuilt): the stacker behind its tunnel.
' FF 0A ... goes through the reader to the stacker; only when page 0x020E = 1 (OryOne), else NAK.
' Every tunnel reply starts with a status byte: 80 = OK (80 alone = tunnel ACK), 0F = stacker NAK.
'   FF 0A D0 03 00 00 00 -> 80 + type ("SL STK 2")
'   FF 0A D0 03 00 00 01 -> 80 + monitor (bootloader) version
'   FF 0A D0 03 00 00 02 -> 80 + CRC of the stacker firmware, 2 bytes MSB first
'   FF 0A D0 03 00 00 03 -> 80 + firmware version
'   FF 0A C0             -> 80 + state byte
' The stacker firmware upgrade (FF 0A E0 00 -> stacker monitor, FF 0A E1 <Intel HEX line> -> 80,
' new CRC and version after the reader's reset 01) goes here: add it to GestisciFrame and keep
' its state (image, monitor flag) in StatoStacker.
Public Class StatoStacker
    Public Versione As String
    Public VersioneMonitor As String
    Public Tipo As String
    Public Crc As Integer
    Public InMonitor As Boolean
    ''' <summary>State byte of FF 0A C0 (after the 80).</summary>
    Public StatoMotore As Byte
End Class

Public Class Stacker
    Inherits AreaLettore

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
        If r.Comando(&HFF, &HA, &HC0) Then Return Risposta.ConDati(&H80, Stato.StatoMotore)
        If r.Comando(&HFF, &HA, &HD0, 3, 0, 0) AndAlso r.Dati.Length = 6 Then
            Select Case r.Dati(5)
                Case 0 : Return Risposta.Testo(Stato.Tipo, &H80)
                Case 1 : Return Risposta.Testo(Stato.VersioneMonitor, &H80)
                Case 2 : Return Risposta.ConDati(&H80, CByte((Stato.Crc >> 8) And &HFF), CByte(Stato.Crc And &HFF))
                Case 3 : Return Risposta.Testo(Stato.Versione, &H80)
            End Select
        End If
        Return Nothing ' other tunnel commands: not (yet) known, the dispatcher NAKs them
    End Function
End Class
