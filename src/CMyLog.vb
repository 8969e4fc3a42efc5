Imports System.IO

''' <summary>
''' Log del programma: un file al giorno nella cartella di log accanto al programma; i file piu`
''' vecchi dei giorni da tenere vengono cancellati all'avvio.
''' </summary>
Public Class CMyLog
    Public EnableLog As Boolean
    Private cartella As String
    Private prefisso As String
    Private ReadOnly lock_file As New Object

    Public Sub New(ByVal abilita As Boolean, ByVal giorni_da_tenere As Integer, ByVal nome_cartella As String, ByVal prefisso_file As String)
        EnableLog = abilita
        prefisso = prefisso_file
        cartella = Path.Combine(System.Windows.Forms.Application.StartupPath, nome_cartella)
        Try
            Directory.CreateDirectory(cartella)
            For Each f In Directory.GetFiles(cartella, prefisso & "*.log")
                If File.GetLastWriteTime(f) < Date.Now.AddDays(-giorni_da_tenere) Then File.Delete(f)
            Next
        Catch ex As Exception
            Debug.WriteLine("CMyLog: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' con_data_ora False scrive la riga cosi` com'e` (righe di dati, es. "indirizzo;dati").
    ''' </summary>
    Public Sub Msg(ByVal testo As String, Optional ByVal con_data_ora As Boolean = True)
        If Not EnableLog Then Exit Sub
        If con_data_ora Then testo = Date.Now.ToString("yyyy/MM/dd HH:mm:ss.fff") & " " & testo
        Try
            SyncLock lock_file
                File.AppendAllText(Path.Combine(cartella, prefisso & Date.Now.ToString("yyyyMMdd") & ".log"), testo & vbCrLf)
            End SyncLock
        Catch ex As Exception
            Debug.WriteLine("CMyLog: " & ex.Message)
        End Try
    End Sub

    Public Sub Err(ByVal testo As String)
        Msg("ERR: " & testo, True)
    End Sub

    Public Sub Ex(ByVal dove As String, ByVal e As Exception)
        Msg("EXC: " & dove & ": " & e.ToString, True)
    End Sub
End Class
