Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Module ModuleCryptoFile

    Public Const ESTENSIONE_FILE_BANCONOTE_CRIPTATE_OLD As String = "DAT"
    Public Const ESTENSIONE_FILE_BANCONOTE_CRIPTATE_NEW As String = "DAT1"
    ''' <summary>
    ''' Eight ASCII characters give exactly the 8 bytes DES needs for both key and IV, so this value
    ''' passes the length checks done on the Key and IV setters below.
    ''' </summary>
    Public Const MY_SECRET_KEY As String = "CHANGEME"

    ''' <summary>
    ''' Always returns the same constant rather than producing new material, so a file encrypted in
    ''' one run can be decrypted in any later run with the key from another call.
    ''' </summary>
    Public Function GenerateKey() As String
        GenerateKey = MY_SECRET_KEY
    End Function

    Public Function CreaFileCriptatoDaFile_DAT1(ByVal sInputFilename As String, ByVal sOutputFilename As String, ByVal sKey As String) As Boolean
        Try
            ' Create the file streams to handle the input and output files.
            Using fsInputFile As New System.IO.FileStream(sInputFilename, System.IO.FileMode.Open, System.IO.FileAccess.Read),
                  fsOutputFile As New System.IO.FileStream(sOutputFilename, System.IO.FileMode.Create, System.IO.FileAccess.Write)

                ' Create variables to help with read and write.
                Dim des As New System.Security.Cryptography.DESCryptoServiceProvider() 'Declare DES Encryption Provider.

                ' The key and IV are both set from the ASCII bytes of sKey, so sKey must be
                ' exactly 8 characters; any other length makes a setter throw, which ends in the
                ' catch and a False result.
                des.Key = System.Text.ASCIIEncoding.ASCII.GetBytes(sKey)
                des.IV = System.Text.ASCIIEncoding.ASCII.GetBytes(sKey)

                Dim desencrypt As ICryptoTransform = des.CreateEncryptor()
                Dim cryptostream As New CryptoStream(fsOutputFile, desencrypt, System.Security.Cryptography.CryptoStreamMode.Write)

                ' The upper bound is Length - 1, so the array holds the whole file, and a
                ' zero-length file gives an empty array.
                Dim bytearrayinput(fsInputFile.Length - 1) As Byte
                fsInputFile.Read(bytearrayinput, 0, bytearrayinput.Length)
                cryptostream.Write(bytearrayinput, 0, bytearrayinput.Length)
                ' Closing writes the final padded block; with the default PKCS7 padding a 20-byte
                ' input becomes 24 bytes, and a 16-byte input also becomes 24.
                cryptostream.Close()
            End Using


            log.Msg("CreaFileCriptatoDaFile_DAT1: ok", True)

            Return True
        Catch ex As Exception
            log.Ex("CreaFileCriptatoDaFile_DAT1", ex)
        End Try
        ' Reached only when an exception was caught and logged.
        Return False
    End Function

    ' Decripta da file DAT1
    Public Function CreaFileDecriptato_DAT1(ByVal sInputFilename As String, ByVal sOutputFilename As String, ByVal sKey As String) As Boolean
        Try
            ' The key and IV must match the ones used by CreaFileCriptatoDaFile_DAT1, or the final
            ' block's padding check normally fails with an exception.
            Dim des As New System.Security.Cryptography.DESCryptoServiceProvider() 'Declare DES Encryption Provider.

            des.Key = System.Text.ASCIIEncoding.ASCII.GetBytes(sKey)
            des.IV = System.Text.ASCIIEncoding.ASCII.GetBytes(sKey)

            Using fsInputFile As New System.IO.FileStream(sInputFilename, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Dim desdecrypt As ICryptoTransform = des.CreateDecryptor()
                Dim cryptostream As New CryptoStream(fsInputFile, desdecrypt, System.Security.Cryptography.CryptoStreamMode.Read)
                ' The bytes are copied as they are, so the file comes back identical to the original.
                Using fsOutputFile As New System.IO.FileStream(sOutputFilename, System.IO.FileMode.Create, System.IO.FileAccess.Write)
                    ' The output file is created before any bytes are decrypted, so a failure
                    ' part-way can leave a partial file behind even though the function returns
                    ' False.
                    cryptostream.CopyTo(fsOutputFile)
                End Using
            End Using

            log.Msg("CreaFileDecriptato_DAT1: ok", True)

            Return True
        Catch ex As Exception
            log.Ex("CreaFileDecriptato_DAT1", ex)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Decrypts in memory and returns the text through sTestoInChiaro, which is assigned only on
    ''' success and keeps its earlier value on failure.
    ''' </summary>
    Public Function LeggiFileCriptato_DAT1(ByVal sInputFilename As String, ByRef sTestoInChiaro As String, ByVal sKey As String) As Boolean
        Try
            Dim des As New System.Security.Cryptography.DESCryptoServiceProvider() 'Declare DES Encryption Provider.

            des.Key = System.Text.ASCIIEncoding.ASCII.GetBytes(sKey)
            des.IV = System.Text.ASCIIEncoding.ASCII.GetBytes(sKey)

            Using fsInputFile As New System.IO.FileStream(sInputFilename, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Dim desdecrypt As ICryptoTransform = des.CreateDecryptor()
                Dim cryptostream As New CryptoStream(fsInputFile, desdecrypt, System.Security.Cryptography.CryptoStreamMode.Read)

                ' StreamReader decodes as UTF-8 by default unless a byte-order mark names another
                ' encoding.
                Dim fsinput As New System.IO.StreamReader(cryptostream)
                sTestoInChiaro = fsinput.ReadToEnd
                ' Closing the reader also closes the crypto stream and the input file beneath it.
                fsinput.Close()
            End Using

            log.Msg("LeggiFileCriptato_DAT1: ok", True)

            Return True
        Catch ex As Exception
            log.Ex("LeggiFileCriptato_DAT1", ex)
        End Try
        Return False

    End Function

    Public Sub TestCriptazione()
        Dim key As String
        key = GenerateKey()
        ' Round trip with one key; return values are ignored, so decryption is attempted even if
        ' encryption failed.
        CreaFileCriptatoDaFile_DAT1("C:\VS2012\BrateviaUpgrader\AUD10_serie_1_parametri_banconota.txt",
                                    "C:\VS2012\BrateviaUpgrader\AUD10_serie_1_parametri_banconota.xxx",
                                    key)
        CreaFileDecriptato_DAT1("C:\VS2012\BrateviaUpgrader\AUD10_serie_1_parametri_banconota.xxx",
                                "C:\VS2012\BrateviaUpgrader\decrypted.txt",
                                key)


    End Sub
End Module
