Imports System.IO

' Lettura dei file criptati: .dat1 (metodo nuovo, ModuleCryptoFile) e .dat (vecchio metodo,
' BrateviaClassLibrary.ModuleCifratura), scelto dall'estensione del file.
Module ModuleFileCriptati

    ''' <summary>
    ''' Returns True and sets sTestoInChiaro only when decryption succeeds; on any failure or
    ''' exception it returns False and the caller's string keeps its previous value.
    ''' </summary>
    Public Function LeggiFileCriptato(ByVal fname As String, ByRef sTestoInChiaro As String) As Boolean
        Try
            ' The dot is stripped and the text uppercased, so "file.Dat1" yields "DAT1" and
            ' matches the Case value whatever the letter case in the file name.
            Dim estensione As String = Path.GetExtension(fname).TrimStart("."c).ToUpper
            Dim sTesto As String = ""
            Select Case estensione
                Case ESTENSIONE_FILE_BANCONOTE_CRIPTATE_NEW 'DAT1
                    ' Unlike the DAT branch, a failure here returns False without logging at this
                    ' level.
                    If Not LeggiFileCriptato_DAT1(fname, sTesto, GenerateKey()) Then Return False
                Case ESTENSIONE_FILE_BANCONOTE_CRIPTATE_OLD 'DAT, vecchio metodo
                    If Not BrateviaClassLibrary.ModuleCifratura.LeggiFileCriptato_DAT(fname, sTesto) Then
                        log.Err("LeggiFileCriptato: LeggiFileCriptato_DAT=false fname=" & fname)
                        Return False
                    End If
                Case Else
                    log.Err("LeggiFileCriptato: estensione non riconosciuta fname=" & fname)
                    Return False
            End Select
            sTestoInChiaro = sTesto
            Return True
        Catch ex As Exception
            log.Ex("LeggiFileCriptato", ex)
        End Try
        Return False
    End Function

End Module
