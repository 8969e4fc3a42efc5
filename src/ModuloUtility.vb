' Gathers stand-alone helpers for hex text, parsing byte and word arrays from text, reading
' numbers from byte buffers, splitting text into lines, comparing firmware version strings,
' waiting while keeping the UI responsive, and a 16-bit CRC. The parsing routines grow the
' caller's ByRef array with ReDim Preserve, optionally check the element count, and report failure
' by logging and returning False rather than throwing. The IsEmpty overloads serve as null and
' blank guards for the rest of the module, and every NumeroDaBuffer variant ends in the overload
' that takes the byte-order flag second.
Imports VB = Microsoft.VisualBasic

Module ModuloUtility
    Public Function HexConv(ByVal Val As Long,
                            ByVal MyLen As Short,
                            Optional ByVal Inverted As Boolean = False) As String
        Dim S As String
        S = Hex(Val)

        ' A length below 1 becomes 1, so at least one digit is always returned.
        If (MyLen < 1) Then MyLen = 1

        ' Left-pads with zeros. For example, Val=255 and MyLen=4 gives "00FF", and with Inverted
        ' the result is "FF00".
        Do While S.Length < MyLen
            S = "0" & S
        Loop

        ' Keeps only the rightmost MyLen digits. For example, &H12345 with MyLen=2 becomes
        ' Mid("12345", 4) = "45", and one pass already reaches the length.
        Do While S.Length > MyLen
            S = Mid(S, S.Length - (MyLen - 1))
        Loop

        If Inverted Then Return (InvertHexString(S)) Else Return (S)
    End Function

    Public Function InvertHexString(ByVal Hex As String) As String
        Dim X As Short, S As String
        S = ""
        ' Takes two-character pairs starting from the end, which reverses the byte order. For
        ' example, "1234AB" becomes "AB3412".
        For X = Hex.Length - 2 To 0 Step -2
            S = S & Mid(Hex, X + 1, 2)
        Next X
        Return (S)
    End Function


    Public Function SwapNibble(ByRef inputByte As Byte) As String
        On Error Resume Next
        Dim LowNibble As Byte
        ' Exchanges the two halves of the byte. For example, &H12 gives &H21, and the result is
        ' returned as the decimal text "33", not as hex.
        LowNibble = inputByte And &HF
        Dim HighNibble As Byte
        HighNibble = inputByte And &HF0
        HighNibble = HighNibble >> 4

        Dim returnValue As Byte
        returnValue = LowNibble << 4
        returnValue = returnValue Or HighNibble

        Return CStr(returnValue)
    End Function


    Public Sub Aspetta(ByVal t_out As Long)
        Dim pausa As CMyCrono

        ' A value of zero or less returns at once. Otherwise the loop polls the timer and pumps
        ' window messages, so the UI keeps responding while this call blocks the caller.
        If t_out > 0 Then
            pausa = New CMyCrono()
            pausa.Timeout(t_out)
            While Not pausa.TimeoutExpired
                System.Windows.Forms.Application.DoEvents()
            End While
        End If
    End Sub

    Public Function IsValidHex(ByVal sHexString As String) As Boolean
        ' verifica che la stringa sia composta solo da caratteri validi da 0 - F
        ' e che sia di numero pari
        Try
            ' cancello eventuali spazi
            sHexString = sHexString.Trim

            ' After trimming, the text must have an even length of at least 2, so " 0A1F " passes
            ' and "A" or "ABC" fails. Each character is then checked on its own as a hex digit.
            If sHexString.Length < 2 Or sHexString.Length Mod 2 <> 0 Then Return False
            For i As Integer = 0 To sHexString.Length - 1
                Dim singlebyte As String = sHexString.Substring(i, 1)
                If Not IsNumeric("&H" & singlebyte) Then Return False
            Next
            Return True
        Catch ex As Exception

        End Try
        Return False
    End Function

    Public Function IsEmpty(ByVal s As String) As Boolean
        Try
            ' For a String, comparing with Nothing treats Nothing as "", so Nothing, "" and
            ' whitespace-only text all fall through to True.
            If (s <> Nothing) Then If (s.Trim.Length > 0) Then Return (False)
        Catch ex As Exception
        End Try
        Return (True)
    End Function

    Public Function IsEmpty(ByVal obj As Object) As Boolean
        Try
            ' This overload also receives arrays of value types such as Byte(), which cannot
            ' convert to Object(). For these it reports empty only when the array is Nothing, not
            ' when it has length 0.
            If Not IsNothing(obj) Then Return False ' EmptyClass
        Catch ex As Exception
            log.Err(ex.ToString)
        End Try
        Return True ' Empty
    End Function
    Public Function IsEmpty(ByVal array As Object()) As Boolean
        Try
            ' Both Nothing and a zero-length array count as empty.
            If IsNothing(array) Then Return (True) ' Empty
            If Not (array.Length > 0) Then Return (True) ' Empty
            Return (False) ' EmptyClass
        Catch ex As Exception
            log.Err(ex.ToString)
        End Try
        Return (True) ' Empty
    End Function

    Public Function RicostruisciArrayDaStringaHexSenzaSeparatori(sDati As String, ByRef b() As Byte, Optional numero_byte As Integer = 0) As Boolean
        Try
            If Not IsValidHex(sDati) Then
                log.Err("RicostruisciArrayDaStringaHexSenzaSeparatori: sDati=" & sDati)
                Return False
            End If
            ' IsValidHex accepts outer spaces, so the pairs are read from the trimmed text.
            sDati = sDati.Trim
            ' The counter is a Byte, so a 256th pair overflows it. The Catch then logs the error
            ' and returns False, leaving b partly filled.
            Dim contatore As Byte = 0
            For i As Integer = 0 To sDati.Length - 1 Step 2
                ' The array is resized on each pair, so after success b holds exactly the decoded
                ' bytes, whatever its previous length was.
                ReDim Preserve b(contatore)
                Dim singlebyte As String = sDati.Substring(i, 2)
                b(contatore) = Convert.ToByte(singlebyte, 16)
                contatore += 1
            Next
            ' A numero_byte of 0 disables the count check. Otherwise a mismatch fails even though
            ' b has already been filled.
            If numero_byte > 0 And contatore <> numero_byte Then
                log.Err("RicostruisciArrayDaStringaHexSenzaSeparatori: contatore=" & contatore)
                Return False
            End If
            Return True
        Catch ex As Exception
            log.Ex("RicostruisciArrayDaStringaHexSenzaSeparatori", ex)
        End Try
        Return False
    End Function

    Public Function RicostruisciArrayDaStringa(dati_stringa As String, ByRef destinazione() As Byte, Optional ByVal numero_byte As Integer = 0) As Boolean
        Try
            Dim temp_string As String = dati_stringa
            Dim separatori() As Char = {";", " ", ",", vbTab}
            Dim contatore As Byte = 0

            If temp_string.Trim.Length <= 0 Then
                log.Err("RicostruisciArrayDaStringa: dati_stringa=" & dati_stringa)
                Return False
            End If

            ' Consecutive separators produce empty parts, which are skipped. For example,
            ' "10;20,,30" gives {10, 20, 30}.
            Dim Stringhe As String() = temp_string.Split(separatori)
            Dim ContatoreStringhe As Integer

            For ContatoreStringhe = 0 To UBound(Stringhe)
                If Stringhe(ContatoreStringhe).Trim.Length > 0 Then
                    ReDim Preserve destinazione(contatore)
                    ' CByte parses each token as a number. A value outside 0–255, or text that is
                    ' not a number, throws and ends in the Catch returning False.
                    destinazione(contatore) = CByte(Stringhe(ContatoreStringhe))
                    contatore += 1
                End If
            Next ContatoreStringhe

            If numero_byte > 0 And contatore <> numero_byte Then
                log.Err("RicostruisciArrayDaStringa: contatore=" & contatore)
                Return False
            End If
            Return True

        Catch ex As Exception
            log.Ex("RicostruisciArrayDaStringa", ex)

        End Try
        Return False
    End Function

    Public Function RicostruisciArrayDaStringaW(dati_stringa As String, ByRef destinazione() As UInt16, numero_byte As Byte) As Boolean
        Try
            Dim temp_string As String = dati_stringa
            Dim separatori() As Char = {";", " ", ",", vbTab}
            ' As in the byte version, the Byte counter overflows on a 256th value. Here
            ' numero_byte is required, but 0 still disables the count check.
            Dim contatore As Byte = 0

            If temp_string.Trim.Length <= 0 Then
                log.Err("RicostruisciArrayDaStringaW: dati_stringa=" & dati_stringa)
                Return False
            End If

            Dim Stringhe As String() = temp_string.Split(separatori)
            Dim ContatoreStringhe As Integer

            For ContatoreStringhe = 0 To UBound(Stringhe)
                If Stringhe(ContatoreStringhe).Trim.Length > 0 Then
                    ReDim Preserve destinazione(contatore)
                    ' Each token must fit an unsigned 16-bit value (0–65535). Otherwise the
                    ' conversion throws and the function returns False.
                    destinazione(contatore) = CUShort(Stringhe(ContatoreStringhe))
                    contatore += 1
                End If
            Next ContatoreStringhe

            If numero_byte > 0 And contatore <> numero_byte Then
                log.Err("RicostruisciArrayDaStringaW: contatore=" & contatore)
                Return False
            End If
            Return True

        Catch ex As Exception
            log.Ex("RicostruisciArrayDaStringaW", ex)

        End Try
        Return False
    End Function

    Public Function EstraiNumeri(ByVal Txt As String) As String
        On Error Resume Next
        Dim X As Integer, S As String, Val As String
        Val = ""
        For X = 1 To Txt.Length
            S = Mid(Txt, X, 1)
            ' The pattern "#" matches one decimal digit, so "V1.2a3" gives "123".
            If (S Like "#") Then
                Val = Val & S
            End If
        Next X
        EstraiNumeri = Val
    End Function


    Public Function NumeroDaBufferStartNumByte(ByVal bufferIn() As Byte, ByVal index_from As Integer, ByVal num_byte As Integer, Optional ByVal flagMSBFirst As Boolean = True) As Double
        'restitituisce un numero da una stringa di byte, principio per importanza decrescente
        Try
            Dim index_to As Integer
            ' Converts a start index and a count into an inclusive range. For example, from 2 with
            ' 3 bytes reads indices 2..4.
            index_to = index_from + num_byte - 1
            Return NumeroDaBuffer(bufferIn, flagMSBFirst, index_from, index_to)
        Catch ex As Exception
            log.Err("NumeroDaBuffer: " & ex.ToString)
        End Try
        Return 0
    End Function

    Public Function NumeroDaBuffer(ByVal bufferIn() As Byte, ByVal index_from As Integer, ByVal index_to As Integer, Optional ByVal flagMSBFirst As Boolean = True) As Double
        'restitituisce un numero
        Try
            ' Passing the Boolean flag second picks the overload below. A call with two Integer
            ' arguments would instead resolve back to this overload.
            Return NumeroDaBuffer(bufferIn, flagMSBFirst, index_from, index_to)
        Catch ex As Exception
            log.Err("NumeroDaBuffer: " & ex.ToString)
        End Try
        Return 0
    End Function

    Public Function NumeroDaBuffer(ByVal bufferIn() As Byte, Optional ByVal flagMSBFirst As Boolean = True, Optional ByVal index_from As Integer = 0, Optional ByVal index_to As Integer = -1) As Double
        'restitituisce un numero
        Try
            ' A zero-length Byte() is not caught here, but index_to then becomes -1, the loops do
            ' not run, and the result is 0 anyway.
            If IsEmpty(bufferIn) Then Return (0) ' Empty

            If index_to < 0 Then index_to = UBound(bufferIn)
            Dim ris As Double = 0
            ' Each byte is folded in as one base-256 digit. For {&H12, &H34}, MSB-first gives
            ' 18*256+52 = 4660, and LSB-first reads from the end to give 52*256+18 = 13330. A
            ' Double holds integers exactly only up to 2^53, so long ranges lose precision.
            If flagMSBFirst Then    'ris=ris SHL 8 + bufferIn(index_from)
                For i As Integer = index_from To index_to
                    ris *= 256
                    ris += bufferIn(i)
                Next
            Else    'ris=ris SHL 8 + bufferIn(index_to)
                For i As Integer = index_to To index_from Step -1
                    ris *= 256
                    ris += bufferIn(i)
                Next
            End If
            Return ris

        Catch ex As Exception
            log.Err("NumeroDaBuffer: " & ex.ToString)
        End Try
        Return 0
    End Function

    'Confronta due versione di firmware: Ma-Jo-Reg
    Public Function Confronta_Versioni_U_Monitor(ByVal sFw_1 As String, ByVal sOperatoreConfronto As String, ByVal sFw_2 As String) As Boolean
        ' With the flag set, the version is the text between "u" and the application marker, or
        ' the end of the string when no marker is found.
        Return (Confronta_Versioni_Fw_U_oppure_P(sFw_1, sOperatoreConfronto, sFw_2, True, ""))
    End Function
    Public Function Confronta_Versioni_P_Applicativo(ByVal sFw_1 As String, ByVal sOperatoreConfronto As String, ByVal sFw_2 As String) As Boolean
        Return (Confronta_Versioni_Fw_U_oppure_P(sFw_1, sOperatoreConfronto, sFw_2, False, "p"))
    End Function
    Public Function Confronta_Versioni_A_Applicativo(ByVal sFw_1 As String, ByVal sOperatoreConfronto As String, ByVal sFw_2 As String) As Boolean
        Return (Confronta_Versioni_Fw_U_oppure_P(sFw_1, sOperatoreConfronto, sFw_2, False, "A"))
    End Function
    Private Function Confronta_Versioni_Fw_U_oppure_P(ByVal sFw_1 As String, ByVal sOperatoreConfronto As String, ByVal sFw_2 As String, ByVal flagConfrontaUelseP As Boolean, ByVal sCarattereApplicativo As String) As Boolean
        ' With On Error Resume Next, an error inside the parsing skips that statement instead of
        ' throwing, so malformed input still produces a Boolean result.
        On Error Resume Next
        Dim sFw(1) As String
        sFw(0) = sFw_1.ToLower
        sFw(1) = sFw_2.ToLower
        Dim FwVal() As String
        Dim TmpStr As String
        For i As Integer = 0 To 1
            If Not IsEmpty(sFw(i)) Then
                TmpStr = ""
                Dim posB As Integer
                ' When no marker is given, "p" is searched first and "a" is used only if there is
                ' no "p".
                If IsEmpty(sCarattereApplicativo) Then
                    posB = InStr(sFw(i), "p")
                    If posB <= 0 Then
                        posB = InStr(sFw(i), "a")
                    End If
                Else
                    posB = InStr(sFw(i), sCarattereApplicativo.ToLower)
                End If
                Dim posA As Integer = InStr(sFw(i), "u")
                Dim len_versione_u As Integer
                If flagConfrontaUelseP Then
                    If posB <= 0 Then posB = sFw(i).Length + 1
                    ' InStr is 1-based and Substring is 0-based, so Substring(posA) starts just
                    ' after the "u". For example, "u1.2p3.4" gives posA=1, posB=5, length 3, and
                    ' the text "1.2".
                    len_versione_u = posB - posA - 1
                    TmpStr = sFw(i).Substring(posA, len_versione_u).Trim
                Else
                    ' Without the marker, the whole string is used. With the marker, the text
                    ' after it is used, so "u1.2p3.4" gives "3.4".
                    If posB <= 0 Then posB = 0
                    TmpStr = sFw(i).Substring(posB).Trim
                End If
                FwVal = TmpStr.Split(".")
                TmpStr = ""
                For j As Integer = 0 To UBound(FwVal)
                    ' Pads each part to three digits and fills to at least four parts, so "1.2"
                    ' becomes ".001.002.000.000". This lets a plain string comparison order the
                    ' versions, provided no part exceeds three digits.
                    TmpStr &= "." & FwVal(j).Trim.PadLeft(3, "0")
                Next
                For j As Integer = UBound(FwVal) + 1 To 3
                    TmpStr &= ".000"
                Next
                sFw(i) = TmpStr
            Else
                sFw(i) = ""
            End If
        Next
        ' The operator is matched by the characters it contains, so ">=" is true for both greater
        ' and equal. An empty version stays "" and therefore compares below any non-empty one.
        If sFw(0) > sFw(1) Then ' Nuova release
            If sOperatoreConfronto Like "*>*" Then Return True
        ElseIf sFw(0) < sFw(1) Then 'Vecchia Release
            If sOperatoreConfronto Like "*<*" Then Return True
        Else 'Eguali
            If sOperatoreConfronto Like "*=*" Then Return True
        End If
        Return False
    End Function

    Function SplitTestoInRighe(ByVal testo As String, ByRef linee() As String) As Integer
        Dim line_count As Integer = 0
        Try
            ' Splits on LF only. Blank and whitespace-only lines are dropped, and on a line that
            ' ends in CR every CR is removed. linee stays Nothing when no line is kept.
            Dim lignes() As String = testo.Split(vbLf)
            linee = Nothing
            For Each ligne As String In lignes
                If Not IsEmpty(ligne) Then
                    If ligne Like "*" & vbCr Then ligne = ligne.Replace(vbCr, "")
                    ReDim Preserve linee(line_count)
                    linee(line_count) = ligne
                    line_count += 1
                End If
            Next
            Return (line_count)
        Catch ex As Exception
            log.Ex("SplitTestoInRighe", ex)
        End Try
        Return (0)
    End Function

    ''' <summary>
    ''' CRC a 16 bit (CCITT, polinomio &H1021) dei primi num_byte byte del buffer, partendo dal valore
    ''' crc_iniziale. Il lettore calcola lo stesso CRC sui dati banconote che riceve.
    ''' </summary>
    Public Function CalcolaCrc(ByVal crc_iniziale As UInt16, ByVal num_byte As Integer, ByVal buffer() As Byte) As UInt16
        ' Processes bits MSB-first, and the And &HFFFF keeps the value within 16 bits. For
        ' example, one byte &H01 from a start of 0 gives &H0100; after seven shifts this reaches
        ' &H8000, and the eighth shift XORs in the polynomial, giving &H1021.
        Dim crc As Integer = crc_iniziale
        ' Only the first num_byte bytes are read, so num_byte must not exceed the buffer length.
        For i As Integer = 0 To num_byte - 1
            crc = crc Xor (CInt(buffer(i)) << 8)
            For b As Integer = 0 To 7
                If (crc And &H8000) <> 0 Then
                    crc = ((crc << 1) Xor &H1021) And &HFFFF
                Else
                    crc = (crc << 1) And &HFFFF
                End If
            Next
        Next
        Return CUShort(crc)
    End Function
End Module
