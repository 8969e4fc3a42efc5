' Stand-in for the banknote reader (a device, not rebuilt): its parameter page 0x0200-0x03FF.
' The page lives twice: in RAM, which FF 02 reads and FF 03 aaaa writes, and in flash, a file on
' disk written by the bare FF 03 (commit) that survives a restart. Start and reset (01) reload
' RAM from flash. Reads or writes outside the page are NAKed.
' Other areas read and write the page through Parametri.Leggi / Scrivi / Ram.
Imports System.IO

Public Class Parametri
    Inherits AreaLettore

    Public Const INIZIO As Integer = &H200
    Public Const DIMENSIONE As Integer = &H200
    Public Shared ReadOnly Ram(DIMENSIONE - 1) As Byte
    Public Shared Flash(DIMENSIONE - 1) As Byte
    Public Shared FileFlash As String

    Public Sub New()
        Dim cartella = Path.GetDirectoryName(Path.GetFullPath(Impostazione("porta", "x")))
        FileFlash = Path.GetFullPath(Impostazione("flash", Path.Combine(cartella, "lettore_flash.bin")))
        If File.Exists(FileFlash) AndAlso New FileInfo(FileFlash).Length = DIMENSIONE Then
            Flash = File.ReadAllBytes(FileFlash)
            Log("flash letta da " & FileFlash)
        Else
            Flash = Predefiniti()
            Log("flash con i valori predefiniti; il commit (FF 03) la scrive in " & FileFlash)
        End If
        Array.Copy(Flash, Ram, DIMENSIONE)
    End Sub

    ''' <summary>n bytes of RAM from address ind, or Nothing if any of them is outside the page.</summary>
    Public Shared Function Leggi(ind As Integer, n As Integer) As Byte()
        If ind < INIZIO OrElse n < 1 OrElse ind + n > INIZIO + DIMENSIONE Then Return Nothing
        Dim b(n - 1) As Byte
        Array.Copy(Ram, ind - INIZIO, b, 0, n)
        Return b
    End Function

    ''' <summary>Writes into RAM at address ind; False (nothing written) if outside the page.</summary>
    Public Shared Function Scrivi(ind As Integer, dati As Byte()) As Boolean
        If ind < INIZIO OrElse ind + dati.Length > INIZIO + DIMENSIONE Then Return False
        Array.Copy(dati, 0, Ram, ind - INIZIO, dati.Length)
        Return True
    End Function

    ''' <summary>RAM to flash, and flash to its file.</summary>
    Public Shared Sub Conferma()
        Array.Copy(Ram, Flash, DIMENSIONE)
        Dim temporaneo = FileFlash & ".tmp"
        File.WriteAllBytes(temporaneo, Flash)
        If File.Exists(FileFlash) Then File.Delete(FileFlash)
        File.Move(temporaneo, FileFlash)
        Log("flash scritta in " & FileFlash)
    End Sub

    Public Overrides Function GestisciFrame(r As Richiesta) As Risposta
        If r.Comando(&HFF, 2) Then ' FF 02 aa aa nn -> exactly nn bytes
            If r.Dati.Length <> 4 Then Return Risposta.Nak()
            Dim b = Leggi(r.Dati(1) * 256 + r.Dati(2), r.Dati(3))
            Return If(b Is Nothing, Risposta.Nak(), Risposta.ConDati(b))
        End If
        If r.Comando(&HFF, 3) Then ' FF 03 aa aa data... -> RAM; bare FF 03 -> commit
            If r.Dati.Length = 1 Then
                Conferma()
                Return Risposta.Ack()
            End If
            If r.Dati.Length < 4 Then Return Risposta.Nak()
            Return If(Scrivi(r.Dati(1) * 256 + r.Dati(2), r.Da(3)), Risposta.Ack(), Risposta.Nak())
        End If
        Return Nothing
    End Function

    Public Overrides Sub Reset()
        Array.Copy(Flash, Ram, DIMENSIONE)
    End Sub

    ''' <summary>A fresh flash (no file yet): values a calibrated reader could hold.</summary>
    Private Shared Function Predefiniti() As Byte()
        Dim p(DIMENSIONE - 1) As Byte
        Dim seriale = CLng(Impostazione("seriale", "123456"))
        Metti(p, &H200, BitConverter.GetBytes(CUInt(seriale))) ' serial, LSB first
        Metti(p, &H20E, CByte(If(SiNo(Impostazione("stacker", "1")), 1, 0)))
        Metti(p, &H20F, 0) ' checksum framing
        For i = 0 To 15 ' sensor currents, u16 MSB first (transmissive 0, 1, 10, 11 higher)
            MettiU16(p, &H210 + 2 * i, If(i = 0 OrElse i = 10, 340, If(i = 1 OrElse i = 11, 320, 300)))
            Metti(p, &H238 + i, CByte(If(i = 0 OrElse i = 10, 170, If(i = 1 OrElse i = 11, 160, 104))))
        Next
        For i = 0 To 3 ' optic currents and voltage targets
            MettiU16(p, &H230 + 2 * i, If(i = 0, 400, 100))
            Metti(p, &H248 + i, CByte(If(i = 0, 30, 32)))
        Next
        For Each banco In {0, &HAC} ' scaling 100 (LSB first) and 2 decimals, both banks
            Metti(p, &H254 + banco, 100, 0, 2)
        Next
        Metti(p, &H2A0, 50) ' AF threshold
        Metti(p, &H2CA, 100) ' AF percentage
        Metti(p, &H2CC, 200, 200) ' pulse on / off, ms
        Metti(p, &H376, CByte(If(SiNo(Impostazione("magnetico", "0")), 1, 0)))
        Return p
    End Function

    Private Shared Sub Metti(p As Byte(), ind As Integer, ParamArray b As Byte())
        Array.Copy(b, 0, p, ind - INIZIO, b.Length)
    End Sub

    Private Shared Sub MettiU16(p As Byte(), ind As Integer, valore As Integer)
        Metti(p, ind, CByte(valore >> 8), CByte(valore And &HFF))
    End Sub
End Class
