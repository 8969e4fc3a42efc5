' Stand-in per la libreria BrateviaClassLibrary del produttore, scritta a partire dai suoi
' chiamanti in questo programma (TeldeNor). Contiene solo i membri che il programma usa.
' "Vecchio metodo" .DAT: cifratura AES propria di questo stand-in (non è il formato del
' produttore). File = IV casuale (16 byte) seguito dai dati cifrati AES-256-CBC/PKCS7.
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

Namespace BrateviaClassLibrary
    Public Module ModuleCifratura

        ' Chiave propria dello stand-in, scritta in chiaro: serve solo a rendere reversibile il formato.
        Private Const CHIAVE_STAND_IN As String = "TeldeNor stand-in BrateviaClassLibrary DAT"

        Private Function CreaAes() As Aes
            Dim aesAlg As Aes = Aes.Create()
            Using sha As SHA256 = SHA256.Create()
                aesAlg.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(CHIAVE_STAND_IN))
            End Using
            aesAlg.Mode = CipherMode.CBC
            aesAlg.Padding = PaddingMode.PKCS7
            Return aesAlg
        End Function

        ' Cripta i byte e scrive il file .DAT (IV in testa); le eccezioni le gestisce il chiamante
        Private Function ScriviCriptato(ByVal dati() As Byte, ByVal sOutputFilename As String) As Boolean
            Using aesAlg As Aes = CreaAes()
                aesAlg.GenerateIV()
                Using fsOutputFile As New FileStream(sOutputFilename, FileMode.Create, FileAccess.Write)
                    fsOutputFile.Write(aesAlg.IV, 0, aesAlg.IV.Length)
                    Using cryptostream As New CryptoStream(fsOutputFile, aesAlg.CreateEncryptor(), CryptoStreamMode.Write)
                        cryptostream.Write(dati, 0, dati.Length)
                    End Using
                End Using
            End Using
            Return True
        End Function

        ' Decripta il file .DAT (IV in testa) e ne copia i byte in destinazione; le eccezioni le gestisce il chiamante
        Private Sub Decripta(ByVal sInputFilename As String, ByVal destinazione As Stream)
            Using aesAlg As Aes = CreaAes()
                Using fsInputFile As New FileStream(sInputFilename, FileMode.Open, FileAccess.Read)
                    Dim iv(15) As Byte
                    If fsInputFile.Read(iv, 0, iv.Length) <> iv.Length Then Throw New InvalidDataException("IV mancante")
                    aesAlg.IV = iv
                    Using cryptostream As New CryptoStream(fsInputFile, aesAlg.CreateDecryptor(), CryptoStreamMode.Read)
                        cryptostream.CopyTo(destinazione)
                    End Using
                End Using
            End Using
        End Sub

        ' Legge e decripta il file .DAT come testo (UTF-8, come StreamReader in LeggiFileCriptato_DAT1)
        Public Function LeggiFileCriptato_DAT(ByVal sInputFilename As String, ByRef sTestoInChiaro As String) As Boolean
            Try
                Using dati As New MemoryStream()
                    Decripta(sInputFilename, dati)
                    dati.Position = 0
                    Using fsinput As New StreamReader(dati)
                        sTestoInChiaro = fsinput.ReadToEnd
                    End Using
                End Using
                Return True
            Catch ex As Exception
                Debug.WriteLine("LeggiFileCriptato_DAT: " & ex.Message)
            End Try
            Return False
        End Function

        ' Cripta un file in chiaro (byte così come sono) nel file .DAT
        Public Function CreaFileCriptatoDaFile_DAT(ByVal sInputFilename As String, ByVal sOutputFilename As String) As Boolean
            Try
                Return ScriviCriptato(File.ReadAllBytes(sInputFilename), sOutputFilename)
            Catch ex As Exception
                Debug.WriteLine("CreaFileCriptatoDaFile_DAT: " & ex.Message)
            End Try
            Return False
        End Function

        ' Decripta il file .DAT nel file dato, byte per byte (come CreaFileDecriptato_DAT1)
        Public Function CreaFileDecriptato_DAT(ByVal sInputFilename As String, ByVal sOutputFilename As String) As Boolean
            Try
                Using dati As New MemoryStream()
                    Decripta(sInputFilename, dati)
                    File.WriteAllBytes(sOutputFilename, dati.ToArray())
                End Using
                Return True
            Catch ex As Exception
                Debug.WriteLine("CreaFileDecriptato_DAT: " & ex.Message)
            End Try
            Return False
        End Function

    End Module
End Namespace
