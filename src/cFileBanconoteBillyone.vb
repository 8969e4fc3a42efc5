' Loads a parameter file into the public DatiFile structure. A file with a .txt extension is read
' as plain text; any other file is decrypted first. DatiFile holds header values and, for each of
' the four sides FF, FB, BF and BB, three parameter sets: W (128 value/tolerance pairs), histogram
' (40 pairs) and MAG (16 five-byte entries), each with two error thresholds and two counts. The
' constructor only stores FileName, and nothing is read until Refresh calls LeggiDatiDaFile. That
' method clears DatiFile, takes an optional line prefix from the first BAN_ID line, then
' dispatches each line on its first field to a CopiaValori* helper. It ends by checking
' quale_banco, tipo_param and valuta, and returns False on any failed check or exception.
Imports System.IO
''' <summary>
''' modello per il file backup tipo parametri per BILLYONE
''' </summary>
Public Class cFileBanconoteBillyone
    ''' <summary>
    ''' Stored from TIPO_PARAM as its numeric value, 0, 1 and 2 in declaration order; only 0 and 2
    ''' pass the final check in LeggiDatiDaFile.
    ''' </summary>
    Public Enum TIPI_ALGORITMO_PARAMETRI
        PARAM_W_HISTO
        PARAM_W_AVGNORM
        PARAM_W_MAGN
    End Enum
    ''' <summary>
    ''' Index into tDatiFile.datiVerso; NUMERO_VERSI equals 4, the count of the members before it,
    ''' and sizes that array.
    ''' </summary>
    Public Enum INDICI_VERSI
        FF
        FB
        BF
        BB
        NUMERO_VERSI
    End Enum
    ''' <summary>
    ''' One W or histogram entry: val comes from a -xxW or -xxH line and toll from the matching
    ''' -xxWT or -xxHT line, so the two halves are filled by separate lines.
    ''' </summary>
    Public Structure tRangePrm
        Dim val As Integer
        Dim toll As Byte
    End Structure
    ''' <summary>
    ''' One MAG entry, filled from five consecutive fields of a -xx_MAG line in the order declared
    ''' here; each field must fit in a Byte, 0 to 255.
    ''' </summary>
    Public Structure tRangePrmMag
        Dim qualeElab As Byte
        Dim indexFrom As Byte
        Dim indexTo As Byte
        Dim valMin As Byte
        Dim valMax As Byte
    End Structure
    ''' <summary>
    ''' Parameter set used for both W and histogram; sogliaErr and sogliaErrCount each hold two
    ''' entries, filled from fields 1 and 2 of the -xxMDy and -xxMDCy lines.
    ''' </summary>
    Public Structure tDatiPrm
        Dim range() As tRangePrm
        Dim sogliaErr() As UInt16
        Dim sogliaErrCount() As Byte
        ''' <summary>
        ''' Reallocates all three arrays and drops earlier values; ReDim takes the upper bound, so
        ''' range gets numero_dati elements and the two threshold arrays get two each.
        ''' </summary>
        Sub InitDati(ByVal numero_dati As Integer)
            ReDim range(numero_dati - 1)
            ReDim sogliaErr(1)
            ReDim sogliaErrCount(1)
        End Sub
    End Structure
    Public Structure tDatiPrmMag
        Dim range() As tRangePrmMag
        Dim sogliaErr() As UInt16
        Dim sogliaErrCount() As Byte
        Sub InitDati(ByVal numero_dati As Integer)
            ReDim range(numero_dati - 1)
            ReDim sogliaErr(1)
            ReDim sogliaErrCount(1)
        End Sub
    End Structure
    Public Structure tDatiFileVerso
        Dim w As tDatiPrm
        Dim histo As tDatiPrm
        Dim mag As tDatiPrmMag
        ''' <summary>
        ''' Must run before any CopiaValori* helper indexes these arrays, since a fresh structure
        ''' holds Nothing in them.
        ''' </summary>
        Sub InitDati()
            w.InitDati(NUMERO_DATI_W)
            histo.InitDati(NUMERO_DATI_H)
            mag.InitDati(NUMERO_DATI_MAG)
        End Sub
    End Structure
    Public Structure tDatiFile
        Dim versione_file As String
        Dim quale_banco As Byte
        Dim tipo_param As TIPI_ALGORITMO_PARAMETRI
        Dim lunghezza As Byte
        Dim lunghezza_toll As Byte
        Dim ban_id As Byte
        Dim valore As Integer
        Dim typeAABBCC As String
        Dim valuta As String
        Dim finestra As Integer
        Dim descrizione_per_utente As String
        Dim datiVerso() As tDatiFileVerso
        ''' <summary>
        ''' Runs at the start of every read, so values from a previous Refresh do not survive and a
        ''' key missing from the new file keeps the default set here. With on an array element works
        ''' on the stored element, so InitDati fills it in place.
        ''' </summary>
        Sub Clear()
            ReDim datiVerso(INDICI_VERSI.NUMERO_VERSI - 1)
            For nIndiceVerso As Integer = 0 To UBound(datiVerso)
                With datiVerso(nIndiceVerso)
                    .InitDati()
                End With
            Next
            versione_file = ""
            quale_banco = 0
            lunghezza = 0
            lunghezza_toll = 0
            ban_id = 0
            valore = 0
            typeAABBCC = ""
            valuta = ""
            ' PARAM_W_HISTO is 0 and passes validation, so a file without TIPO_PARAM is accepted
            ' as that type.
            tipo_param = TIPI_ALGORITMO_PARAMETRI.PARAM_W_HISTO
            finestra = 0
            descrizione_per_utente = ""
        End Sub
    End Structure
    ''' <summary>
    ''' These sizes must match the loop bounds 127, 39 and 15 written into the CopiaValori* helpers.
    ''' </summary>
    Const NUMERO_DATI_W As Integer = 128
    Const NUMERO_DATI_H As Integer = 40
    Const NUMERO_DATI_MAG As Integer = 16

    ''' <summary>
    ''' Filled by LeggiDatiDaFile; after a failed read it keeps whatever lines were parsed before
    ''' the failure.
    ''' </summary>
    Public DatiFile As tDatiFile
    Public FileName As String

    ''' <summary>
    ''' Only stores the path; DatiFile stays unallocated until Refresh is called.
    ''' </summary>
    Sub New(ByVal fName As String)
        FileName = fName
    End Sub
    'ora non serve piu', se file cambiano daranno errore
    Function Refresh() As Boolean
        Return LeggiDatiDaFile()
    End Function

    ''' <summary>
    ''' Field 0 is the keyword, and entry k takes fields 1+5k to 5+5k; entry 2, for example, reads
    ''' fields 11 to 15, so a line needs at least 81 fields. Fewer fields, or a value outside 0 to
    ''' 255, throws, and the exception reaches the Catch in LeggiDatiDaFile.
    ''' </summary>
    Private Sub CopiaValoriMag(ByVal campi() As String, ByVal indiceVerso As INDICI_VERSI)
        Dim nIndexCampo As Integer
        For index As Integer = 0 To 15
            nIndexCampo = 1 + index * 5
            With DatiFile.datiVerso(indiceVerso).mag.range(index)
                .qualeElab = CByte(campi(nIndexCampo))
                .indexFrom = CByte(campi(nIndexCampo + 1))
                .indexTo = CByte(campi(nIndexCampo + 2))
                .valMin = CByte(campi(nIndexCampo + 3))
                .valMax = CByte(campi(nIndexCampo + 4))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Fields 1 and 2 become the two thresholds; CUShort limits each to 0 to 65535.
    ''' </summary>
    Private Sub CopiaValoriMagSoglieErrore(ByVal campi() As String, ByVal indiceVerso As INDICI_VERSI)
        For index As Integer = 0 To 1
            DatiFile.datiVerso(indiceVerso).mag.sogliaErr(index) = CUShort(campi(1 + index))
        Next
    End Sub
    ''' <summary>
    ''' Fields 1 and 2 become the two counts, each limited to 0 to 255 by CByte.
    ''' </summary>
    Private Sub CopiaValoriMagSoglieErroreCount(ByVal campi() As String, ByVal indiceVerso As INDICI_VERSI)
        For index As Integer = 0 To 1
            DatiFile.datiVerso(indiceVerso).mag.sogliaErrCount(index) = CByte(campi(1 + index))
        Next
    End Sub
    ''' <summary>
    ''' Fields 1 to 40 set only the toll half of the histogram entries and leave val as the -xxH
    ''' line set it.
    ''' </summary>
    Private Sub CopiaValoriHToll(ByVal campi() As String, ByVal indiceVerso As INDICI_VERSI)
        For index As Integer = 0 To 39
            DatiFile.datiVerso(indiceVerso).histo.range(index).toll = CByte(campi(1 + index))
        Next
    End Sub
    ''' <summary>
    ''' val is Integer, so histogram values may be negative or above 255, unlike the Byte
    ''' tolerances.
    ''' </summary>
    Private Sub CopiaValoriH(ByVal campi() As String, ByVal indiceVerso As INDICI_VERSI)
        For index As Integer = 0 To 39
            DatiFile.datiVerso(indiceVerso).histo.range(index).val = CInt(campi(1 + index))
        Next
    End Sub
    Private Sub CopiaValoriHSoglieErrore(ByVal campi() As String, ByVal indiceVerso As INDICI_VERSI)
        For index As Integer = 0 To 1
            DatiFile.datiVerso(indiceVerso).histo.sogliaErr(index) = CUShort(campi(1 + index))
        Next
    End Sub
    Private Sub CopiaValoriHSoglieErroreCount(ByVal campi() As String, ByVal indiceVerso As INDICI_VERSI)
        For index As Integer = 0 To 1
            DatiFile.datiVerso(indiceVerso).histo.sogliaErrCount(index) = CByte(campi(1 + index))
        Next
    End Sub
    ''' <summary>
    ''' Needs 129 fields: the keyword plus 128 tolerances.
    ''' </summary>
    Private Sub CopiaValoriWToll(ByVal campi() As String, ByVal indiceVerso As INDICI_VERSI)
        For index As Integer = 0 To 127
            DatiFile.datiVerso(indiceVerso).w.range(index).toll = CByte(campi(1 + index))
        Next
    End Sub
    ''' <summary>
    ''' Fields 1 to 128 set val of the 128 W entries; toll comes from the -xxWT line.
    ''' </summary>
    Private Sub CopiaValoriW(ByVal campi() As String, ByVal indiceVerso As INDICI_VERSI)
        For index As Integer = 0 To 127
            DatiFile.datiVerso(indiceVerso).w.range(index).val = CInt(campi(1 + index))
        Next
    End Sub
    Private Sub CopiaValoriWSoglieErrore(ByVal campi() As String, ByVal indiceVerso As INDICI_VERSI)
        For index As Integer = 0 To 1
            DatiFile.datiVerso(indiceVerso).w.sogliaErr(index) = CUShort(campi(1 + index))
        Next
    End Sub
    Private Sub CopiaValoriWSoglieErroreCount(ByVal campi() As String, ByVal indiceVerso As INDICI_VERSI)
        For index As Integer = 0 To 1
            DatiFile.datiVerso(indiceVerso).w.sogliaErrCount(index) = CByte(campi(1 + index))
        Next
    End Sub
    ''' <summary>
    ''' Parses FileName into DatiFile in two passes over the lines. It returns False if decryption
    ''' fails, a final check fails, or any conversion or index throws; exceptions are logged, not
    ''' rethrown.
    ''' </summary>
    Private Function LeggiDatiDaFile() As Boolean

        Dim vRighe() As String
        Dim vCampi() As String
        ' Each tab or space splits a field. Two separators in a row yield an empty field, which
        ' shifts the fixed positions the CopiaValori* helpers read, and CInt or CByte on an empty
        ' field throws.
        Dim sep As Char() = New Char() {vbTab, " "c}
        Dim sTag As String = ""

        Try
            Dim file_criptato As Boolean

            DatiFile.Clear()
            file_criptato = False

            'per vedere se devo leggere file criptato
            If Path.GetExtension(FileName).ToLower = ".txt" Then file_criptato = False Else file_criptato = True

            If file_criptato Then
                Dim testo_decriptato As String = ""
                ' LeggiFileCriptato fills testo_decriptato by reference, and a False result ends
                ' the read.
                If Not LeggiFileCriptato(FileName, testo_decriptato) Then
                    Return False
                End If
                'devo splittare la stringa prima
                vRighe = testo_decriptato.Split(vbLf)
            Else
                vRighe = File.ReadAllLines(FileName)
            End If


            ' First pass: finds the prefix that comes before BAN_ID. Only the first matching line
            ' counts, comment lines included, and the match ignores case.
            For Each s As String In vRighe

                Try
                    ' Changes only the loop copy; vRighe itself keeps its CR characters.
                    s = s.Replace(vbCr, "")
                Catch ex As Exception

                End Try

                If s.Trim.ToUpper Like "*BAN_ID*" Then
                    Dim i As Integer
                    ' InStr is 1-based, so i - 1 characters precede the match: for the line X1
                    ' BAN_ID 7, i is 4 and the prefix is X1 followed by a space. If BAN_ID starts
                    ' the line, the prefix is empty.
                    i = InStr(s.ToUpper, "BAN_ID")
                    ' Upper case, as the lines it is matched against below.
                    sTag = s.Substring(0, i - 1).ToUpper
                    Exit For
                End If

            Next

            ' Second pass: each line, minus the prefix, is split and dispatched on field 0. A
            ' repeated key overwrites the earlier value, except DESCRIZIONE, which appends, and an
            ' unknown key is ignored.
            For Each s As String In vRighe

                If IsEmpty(s) Then Continue For
                If s.Trim.StartsWith(";") Then Continue For
                s = s.Trim
                ' With an empty prefix, as when no line holds BAN_ID, StartsWith is true and
                ' Remove(0, 0) changes nothing.
                If s.ToUpper.StartsWith(sTag) Then s = s.Remove(0, sTag.Length)

                vCampi = s.Split(sep)

                ' A lone keyword with no value is skipped, which keeps vCampi(1) below in range.
                If UBound(vCampi) = 0 Then Continue For

                Select Case vCampi(0).Trim.ToUpper

                    Case "FILEVERS"
                        DatiFile.versione_file = vCampi(1).Trim.ToUpper

                    Case "TIPO_PARAM"
                        ' The String to enum assignment goes through implicit numeric conversion,
                        ' so the text must be a number, such as 2 for PARAM_W_MAGN; a member name
                        ' as text throws.
                        DatiFile.tipo_param = vCampi(1).Trim.ToUpper

                    Case "SEL_BANCO"
                        ' CByte accepts 0 to 255 here; values above 1 are rejected only after the
                        ' loop.
                        DatiFile.quale_banco = CByte(vCampi(1).Trim.ToUpper)

                    Case "LENG"
                        DatiFile.lunghezza = CByte(vCampi(1).Trim.ToUpper)

                    Case "LENGT"
                        DatiFile.lunghezza_toll = CByte(vCampi(1).Trim.ToUpper)

                        'prima si controllava l'unicita' del ban_id, ora controllo no, basta che sia dentro il file
                    Case "BAN_ID"
                        DatiFile.ban_id = CByte(vCampi(1).Trim.ToUpper)

                    Case "VALORE"
                        DatiFile.valore = CInt(vCampi(1).Trim.ToUpper)

                    Case "TYPE"
                        DatiFile.typeAABBCC = vCampi(1).Trim.ToUpper

                    Case "CURR"
                        DatiFile.valuta = vCampi(1).Trim.ToUpper

                    Case "FINESTRA"
                        DatiFile.finestra = CInt(vCampi(1).Trim.ToUpper)

                    Case "DESCRIZIONE"
                        ' Fields from 1 on are rejoined with single spaces, so tabs become spaces
                        ' and an empty field between two separators keeps an extra space. Case is
                        ' kept, unlike the other text fields, and a second DESCRIZIONE line is
                        ' appended with no space in between.
                        For i As Integer = 1 To UBound(vCampi)
                            If i > 1 Then
                                DatiFile.descrizione_per_utente &= " "
                            End If
                            DatiFile.descrizione_per_utente &= vCampi(i)
                        Next

                    ' The two letters after the dash pick the side FF, FB, BF or BB, and the
                    ' suffix picks the helper: W values, WT tolerances, MDW thresholds, MDCW
                    ' threshold counts.
                    Case "-FFW"
                        CopiaValoriW(vCampi, INDICI_VERSI.FF)
                    Case "-FFWT"
                        CopiaValoriWToll(vCampi, INDICI_VERSI.FF)
                    Case "-FFMDW"
                        CopiaValoriWSoglieErrore(vCampi, INDICI_VERSI.FF)
                    Case "-FFMDCW"
                        CopiaValoriWSoglieErroreCount(vCampi, INDICI_VERSI.FF)

                    Case "-FBW"
                        CopiaValoriW(vCampi, INDICI_VERSI.FB)
                    Case "-FBWT"
                        CopiaValoriWToll(vCampi, INDICI_VERSI.FB)
                    Case "-FBMDW"
                        CopiaValoriWSoglieErrore(vCampi, INDICI_VERSI.FB)
                    Case "-FBMDCW"
                        CopiaValoriWSoglieErroreCount(vCampi, INDICI_VERSI.FB)

                    Case "-BFW"
                        CopiaValoriW(vCampi, INDICI_VERSI.BF)
                    Case "-BFWT"
                        CopiaValoriWToll(vCampi, INDICI_VERSI.BF)
                    Case "-BFMDW"
                        CopiaValoriWSoglieErrore(vCampi, INDICI_VERSI.BF)
                    Case "-BFMDCW"
                        CopiaValoriWSoglieErroreCount(vCampi, INDICI_VERSI.BF)

                    Case "-BBW"
                        CopiaValoriW(vCampi, INDICI_VERSI.BB)
                    Case "-BBWT"
                        CopiaValoriWToll(vCampi, INDICI_VERSI.BB)
                    Case "-BBMDW"
                        CopiaValoriWSoglieErrore(vCampi, INDICI_VERSI.BB)
                    Case "-BBMDCW"
                        CopiaValoriWSoglieErroreCount(vCampi, INDICI_VERSI.BB)

                        'HISTOGRAM-----------------------------
                    Case "-FFH"
                        ' Same scheme for the histogram, with H in place of W.
                        CopiaValoriH(vCampi, INDICI_VERSI.FF)
                    Case "-FFHT"
                        CopiaValoriHToll(vCampi, INDICI_VERSI.FF)
                    Case "-FFMDH"
                        CopiaValoriHSoglieErrore(vCampi, INDICI_VERSI.FF)
                    Case "-FFMDCH"
                        CopiaValoriHSoglieErroreCount(vCampi, INDICI_VERSI.FF)

                    Case "-FBH"
                        CopiaValoriH(vCampi, INDICI_VERSI.FB)
                    Case "-FBHT"
                        CopiaValoriHToll(vCampi, INDICI_VERSI.FB)
                    Case "-FBMDH"
                        CopiaValoriHSoglieErrore(vCampi, INDICI_VERSI.FB)
                    Case "-FBMDCH"
                        CopiaValoriHSoglieErroreCount(vCampi, INDICI_VERSI.FB)

                    Case "-BFH"
                        CopiaValoriH(vCampi, INDICI_VERSI.BF)
                    Case "-BFHT"
                        CopiaValoriHToll(vCampi, INDICI_VERSI.BF)
                    Case "-BFMDH"
                        CopiaValoriHSoglieErrore(vCampi, INDICI_VERSI.BF)
                    Case "-BFMDCH"
                        CopiaValoriHSoglieErroreCount(vCampi, INDICI_VERSI.BF)

                    Case "-BBH"
                        CopiaValoriH(vCampi, INDICI_VERSI.BB)
                    Case "-BBHT"
                        CopiaValoriHToll(vCampi, INDICI_VERSI.BB)
                    Case "-BBMDH"
                        CopiaValoriHSoglieErrore(vCampi, INDICI_VERSI.BB)
                    Case "-BBMDCH"
                        CopiaValoriHSoglieErroreCount(vCampi, INDICI_VERSI.BB)
                        'MAG_________________
                    Case "-FF_MAG"
                        ' MAG uses the _MAG, MD_MAG and MDC_MAG suffixes and has no separate
                        ' tolerance line; each five-byte entry is read whole.
                        CopiaValoriMag(vCampi, INDICI_VERSI.FF)
                    Case "-FFMD_MAG"
                        CopiaValoriMagSoglieErrore(vCampi, INDICI_VERSI.FF)
                    Case "-FFMDC_MAG"
                        CopiaValoriMagSoglieErroreCount(vCampi, INDICI_VERSI.FF)

                    Case "-FB_MAG"
                        CopiaValoriMag(vCampi, INDICI_VERSI.FB)
                    Case "-FBMD_MAG"
                        CopiaValoriMagSoglieErrore(vCampi, INDICI_VERSI.FB)
                    Case "-FBMDC_MAG"
                        CopiaValoriMagSoglieErroreCount(vCampi, INDICI_VERSI.FB)
                    Case "-BF_MAG"
                        CopiaValoriMag(vCampi, INDICI_VERSI.BF)
                    Case "-BFMD_MAG"
                        CopiaValoriMagSoglieErrore(vCampi, INDICI_VERSI.BF)
                    Case "-BFMDC_MAG"
                        CopiaValoriMagSoglieErroreCount(vCampi, INDICI_VERSI.BF)
                    Case "-BB_MAG"
                        CopiaValoriMag(vCampi, INDICI_VERSI.BB)
                    Case "-BBMD_MAG"
                        CopiaValoriMagSoglieErrore(vCampi, INDICI_VERSI.BB)
                    Case "-BBMDC_MAG"
                        CopiaValoriMagSoglieErroreCount(vCampi, INDICI_VERSI.BB)
                End Select

            Next

            ' The checks run only after every line is parsed; quale_banco must be 0 or 1.
            If DatiFile.quale_banco > 1 Then
                log.Err(String.Format("LeggiDatiDaFile: quale_banco={0}", DatiFile.quale_banco))
                Return False
            End If
            ' Only PARAM_W_HISTO (0) and PARAM_W_MAGN (2) pass; PARAM_W_AVGNORM (1) and any
            ' out-of-range number, such as 5, are rejected.
            If (DatiFile.tipo_param = TIPI_ALGORITMO_PARAMETRI.PARAM_W_HISTO) Or (DatiFile.tipo_param = TIPI_ALGORITMO_PARAMETRI.PARAM_W_MAGN) Then
                'tutto
            Else
                log.Err(String.Format("LeggiDatiDaFile: tipo_param={0}", DatiFile.tipo_param))
                Return False
            End If

            ' CURR is required and, after trimming and upper-casing, must be exactly two
            ' characters; a CURR value of three letters fails the length check below.
            If IsEmpty(DatiFile.valuta) Then
                log.Err(String.Format("LeggiDatiDaFile: valuta={0}", DatiFile.valuta))
                Return False
            End If
            If DatiFile.valuta.Length <> 2 Then
                log.Err(String.Format("LeggiDatiDaFile: valuta={0}", DatiFile.valuta))
                Return False
            End If

            Return True
        Catch ex As Exception
            ' Any conversion or index error from the loop lands here, and DatiFile keeps the
            ' values set before the failing line.
            log.Ex("LeggiDatiDaFile", ex)
            Return False
        Finally
        End Try

    End Function

End Class
