' Stand-in per la libreria BrateviaClassLibrary del produttore, scritta a partire dai suoi
' chiamanti in questo programma (TeldeNor). Contiene solo i membri che il programma usa.
Imports System.Collections.Generic
Imports System.IO

Namespace BrateviaClassLibrary
    Public Module ModuleIniFile

        ' File INI di testo: righe [sezione] e chiave=valore; sezioni e chiavi senza distinzione
        ' maiuscole/minuscole. Le Get* restituiscono il default se manca file, sezione o chiave.
        Public Class cIniFiles
            Public Sub New(ByVal fileName As String)
                Me.FileName = fileName
            End Sub

            Public ReadOnly Property FileName As String

            Public Function GetString(ByVal section As String, ByVal key As String, ByVal defaultValue As String) As String
                Dim valore As String = Nothing
                If LeggiValore(section, key, valore) Then Return valore
                Return defaultValue
            End Function

            Public Function GetInteger(ByVal section As String, ByVal key As String, ByVal defaultValue As Integer) As Integer
                Dim valore As String = Nothing
                Dim n As Integer
                If LeggiValore(section, key, valore) AndAlso Integer.TryParse(valore.Trim, n) Then Return n
                Return defaultValue
            End Function

            Public Function GetBoolean(ByVal section As String, ByVal key As String, ByVal defaultValue As Boolean) As Boolean
                Dim valore As String = Nothing
                If Not LeggiValore(section, key, valore) Then Return defaultValue
                Dim b As Boolean
                Dim n As Integer
                valore = valore.Trim
                If Boolean.TryParse(valore, b) Then Return b
                If Integer.TryParse(valore, n) Then Return n <> 0 ' anche 1/0
                Return defaultValue
            End Function

            Public Function WriteString(ByVal section As String, ByVal key As String, ByVal value As String) As Boolean
                Return ScriviValore(section, key, value)
            End Function

            Public Function WriteInteger(ByVal section As String, ByVal key As String, ByVal value As Integer) As Boolean
                Return ScriviValore(section, key, value.ToString)
            End Function

            Public Function WriteBoolean(ByVal section As String, ByVal key As String, ByVal value As Boolean) As Boolean
                Return ScriviValore(section, key, If(value, "True", "False"))
            End Function

            ' Nome della sezione se la riga è "[sezione]", altrimenti Nothing
            Private Shared Function NomeSezione(ByVal riga As String) As String
                Dim r As String = riga.Trim
                If r.StartsWith("[") AndAlso r.EndsWith("]") Then Return r.Substring(1, r.Length - 2).Trim
                Return Nothing
            End Function

            ' True se la riga è "chiave=..." per la chiave data
            Private Shared Function RigaDellaChiave(ByVal riga As String, ByVal key As String) As Boolean
                Dim p As Integer = riga.IndexOf("="c)
                Return p > 0 AndAlso String.Equals(riga.Substring(0, p).Trim, key.Trim, StringComparison.OrdinalIgnoreCase)
            End Function

            Private Function LeggiValore(ByVal section As String, ByVal key As String, ByRef valore As String) As Boolean
                Try
                    If Not File.Exists(FileName) Then Return False
                    Dim inSezione As Boolean = False
                    For Each riga As String In File.ReadAllLines(FileName)
                        Dim s As String = NomeSezione(riga)
                        If s IsNot Nothing Then
                            inSezione = String.Equals(s, section.Trim, StringComparison.OrdinalIgnoreCase)
                        ElseIf inSezione AndAlso RigaDellaChiave(riga, key) Then
                            valore = riga.Substring(riga.IndexOf("="c) + 1).Trim
                            Return True
                        End If
                    Next
                Catch ex As Exception
                    System.Diagnostics.Debug.WriteLine("cIniFiles.LeggiValore: " & ex.Message)
                End Try
                Return False
            End Function

            Private Function ScriviValore(ByVal section As String, ByVal key As String, ByVal value As String) As Boolean
                Try
                    Dim righe As New List(Of String)
                    If File.Exists(FileName) Then righe.AddRange(File.ReadAllLines(FileName))
                    Dim nuovaRiga As String = key.Trim & "=" & value
                    Dim inSezione As Boolean = False
                    Dim fineSezione As Integer = -1 ' indice dopo l'ultima riga non vuota della sezione
                    For i As Integer = 0 To righe.Count - 1
                        Dim s As String = NomeSezione(righe(i))
                        If s IsNot Nothing Then
                            If inSezione Then Exit For
                            inSezione = String.Equals(s, section.Trim, StringComparison.OrdinalIgnoreCase)
                            If inSezione Then fineSezione = i + 1
                        ElseIf inSezione Then
                            If RigaDellaChiave(righe(i), key) Then
                                righe(i) = righe(i).Substring(0, righe(i).IndexOf("="c)).Trim & "=" & value ' sostituisce il valore
                                File.WriteAllLines(FileName, righe)
                                Return True
                            End If
                            If righe(i).Trim.Length > 0 Then fineSezione = i + 1
                        End If
                    Next
                    If fineSezione >= 0 Then
                        righe.Insert(fineSezione, nuovaRiga) ' chiave nuova in sezione esistente
                    Else
                        If righe.Count > 0 AndAlso righe(righe.Count - 1).Trim.Length > 0 Then righe.Add("")
                        righe.Add("[" & section.Trim & "]")
                        righe.Add(nuovaRiga)
                    End If
                    File.WriteAllLines(FileName, righe)
                    Return True
                Catch ex As Exception
                    System.Diagnostics.Debug.WriteLine("cIniFiles.ScriviValore: " & ex.Message)
                End Try
                Return False
            End Function
        End Class

    End Module
End Namespace
