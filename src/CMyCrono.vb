''' <summary>
''' Cronometro per i timeout: Timeout(ms) arma la scadenza, TimeoutExpired dice se e` passata.
''' Un cronometro mai armato risulta gia` scaduto.
''' </summary>
Public Class CMyCrono
    Private scadenza As Date = Date.MinValue

    Public Sub Timeout(ByVal ms As Long)
        scadenza = Date.Now.AddMilliseconds(ms)
    End Sub

    Public Function TimeoutExpired() As Boolean
        Return Date.Now >= scadenza
    End Function
End Class
