Imports System.Diagnostics

''' <summary>
''' Avvia il lettore simulato (stubs/avvia_lettore.sh) su una coppia pty in una cartella
''' temporanea e apre su di esso la porta di un CLettoreBanconote, come fa FormMain (COM7, 9600).
''' La cartella diventa la cartella corrente, cosi` "COM7" apre il link della coppia.
''' </summary>
Public Class LettoreDiProva
    Implements IDisposable

    Public Const NUM_PORTA As Integer = 7
    Public ReadOnly Cartella As String
    Public ReadOnly Lettore As CLettoreBanconote

    Public Shared Function Radice() As String
        Dim d = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not File.Exists(Path.Combine(d.FullName, "stubs", "avvia_lettore.sh"))
            d = d.Parent
        End While
        Return d.FullName
    End Function

    Public Sub New(ParamArray opzioni() As String)
        Cartella = Path.Combine(Path.GetTempPath(), "lettore_" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(Cartella)
        File.WriteAllText(Path.Combine(Cartella, "Config.ini"), "[Seriale]" & vbLf & "com=" & NUM_PORTA & vbLf)
        Avvia(opzioni)
        Environment.CurrentDirectory = Cartella
        Lettore = New CLettoreBanconote(Nothing)
        Lettore.objCCTalk.destination_address = &H28
        If Not Lettore.objCCTalk.ComOpen(NUM_PORTA, 9600, True, False) Then Throw New IOException("ComOpen COM" & NUM_PORTA)
    End Sub

    ''' <summary>Riavvia il lettore simulato (stesso file di flash nella cartella).</summary>
    Public Sub Riavvia(ParamArray opzioni() As String)
        Lettore.ChiudiSeriale()
        Esegui("ferma_lettore.sh", {})
        Threading.Thread.Sleep(500)
        Avvia(opzioni)
        Lettore.objCCTalk.ComOpen(NUM_PORTA, 9600, True, False)
    End Sub

    ''' <summary>Manda un comando al lettore simulato (es. "banconota 1") e attende che lo legga.</summary>
    Public Sub Comando(testo As String)
        Dim f = Path.Combine(Cartella, "COM" & NUM_PORTA & ".device.cmd")
        File.AppendAllText(f, testo & vbLf)
        Dim t = Stopwatch.StartNew()
        While File.Exists(f) AndAlso t.ElapsedMilliseconds < 3000
            Threading.Thread.Sleep(20)
        End While
    End Sub

    Private Sub Avvia(opzioni() As String)
        Esegui("avvia_lettore.sh", opzioni)
    End Sub

    Private Sub Esegui(script As String, opzioni() As String)
        Dim argomenti = """" & Path.Combine(Radice(), "stubs", script) & """ """ & Cartella & """"
        For Each o In opzioni
            argomenti &= " """ & o & """"
        Next
        ' Niente redirezione: socat e il lettore restano attivi e terrebbero aperta la pipe.
        Using p = Process.Start(New ProcessStartInfo("bash", argomenti) With {.UseShellExecute = False})
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception(script & ": uscita " & p.ExitCode)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Lettore.ChiudiSeriale()
        Catch
        End Try
        Esegui("ferma_lettore.sh", {})
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(Cartella, True)
    End Sub
End Class
