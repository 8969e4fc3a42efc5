' Stand-in for the banknote reader (a device, not rebuilt): its identity.
' FF 08 board string (answered without factory enable, the host's address search uses it),
' the standard ccTalk info headers F6/F5/F4/F2/F1. Values come from the settings;
' the serial number (F2) is read from the parameter page at 0x0200, 3 bytes LSB first.
Public Class Identita
    Inherits AreaLettore

    ''' <summary>FF 08 board string, e.g. "LB BLN 2" (ARM2), "LB BLN 1" (ARM1), "LB BLN 3" (ARM3
    ''' pulse), "LB BLNM3" (ARM3 MDB). The monitor's V answers it too.</summary>
    Public Shared Scheda As String
    ''' <summary>F1: ARM1 boards "u&lt;monitor&gt;p&lt;app&gt;", ARM2/ARM3 "A&lt;app&gt;".</summary>
    Public Shared Revisione As String
    Public Shared Produttore As String
    Public Shared Categoria As String
    Public Shared CodiceProdotto As String

    Public Sub New()
        Scheda = Impostazione("scheda", "LB BLN 2")
        Dim arm1 = {"LBBLN1", "LBBLN01"}.Contains(Scheda.Replace(" ", "").ToUpperInvariant())
        Revisione = Impostazione("revisione", If(arm1, "u2.1p2.1.8", "A4.0.5"))
        Produttore = Impostazione("produttore", "SIM")
        Categoria = Impostazione("categoria", "Bill Validator")
        CodiceProdotto = Impostazione("prodotto", "LETTORE SIM")
    End Sub

    Public Overrides Function GestisciFrame(r As Richiesta) As Risposta
        If r.Comando(&HFF, 8) Then Return Risposta.Testo(Scheda)
        Select Case r.Header
            Case &HF6 : Return Risposta.Testo(Produttore)
            Case &HF5 : Return Risposta.Testo(Categoria)
            Case &HF4 : Return Risposta.Testo(CodiceProdotto)
            Case &HF2 : Return Risposta.ConDati(Parametri.Leggi(&H200, 3))
            Case &HF1 : Return Risposta.Testo(Revisione)
        End Select
        Return Nothing
    End Function
End Class
