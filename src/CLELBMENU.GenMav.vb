Imports System.IO
Imports SytaVan.CLN__STD

Partial Public Class CLELBMENU
    Inherits CLE__BASN


#Region "Estensioni Funzioni Business"

    ''' <summary>
    ''' Writes the MAV file for one approved batch: IM header, then records 14, 20, 30, 40, 51, one
    ''' or more 59 and 70 per instalment, then the EF trailer. Returns False with a message appended
    ''' to strErr when the input is rejected. Other errors are raised as NTSException.
    ''' </summary>
    Public Overridable Function GenMav(ByVal strDitta As String, ByVal strOperat As String, ByVal strDtdist As String, ByVal strDtvalbon As String, _
                                        ByRef strNomeFile As String, ByVal strTipoScadenze As String, ByVal strTippaga As String, _
                                        ByVal nDistAnno As Integer, ByVal lDistNum As Integer, ByVal strPnint As String, ByVal bPrefissaFileAbiConDitta As Boolean, _
                                        ByVal bGestMav As Boolean, ByVal bGestMavExt As Boolean, _
                                        ByVal strPathFileAbi As String, ByRef strErr As String) As Boolean

        Dim bSistemaCBI, bNumDoc9Char As Boolean
        Dim cImportoDett, nImportoTot6 As Decimal
        Dim dtAzie As New DataTable
        Dim dtBanc As New DataTable
        Dim dtScaden As New DataTable
        Dim dtClie As New DataTable
        Dim rstDestDiv As New DataTable
        Dim dtMovMag As New DataTable
        Dim rows() As DataRow = Nothing
        Dim nRow As Integer = 0, nRow1 As Integer = 0
        Dim cProgFile, cProgRec, iLenNDR As Integer
        Dim strANA_RE, strANA_ND, strANA_RS, strANA_V, strEstensione113, strANA_CF As String
        Dim m_nomeFileTmp As String = "", strNomeFileOpen As String = ""
        Dim ev As NTSEventArgs = Nothing
        Dim dtMovMagFields, strANA_CAP, ProgFil, strANA_R, strRiapriPartiteRaggPartita As String
        Dim strRifer21, strRifer22, str113, strANA_ST As String
        Dim Stream As StreamWriter = Nothing

        ProgFil = ""
        dtMovMagFields = ""
        cProgFile = 0
        cProgRec = 0
        nImportoTot6 = 0
        cImportoDett = 0
        str113 = ""
        strANA_RS = ""
        strANA_V = ""
        strANA_CF = ""
        strANA_RE = ""
        strANA_ND = ""
        strANA_R = ""
        strANA_ST = ""
        strANA_CAP = ""
        strEstensione113 = ".asc"
        strRiapriPartiteRaggPartita = ""
        bNumDoc9Char = CBool(oCldComm.GetSettingBusDitt(strDittaCorrente, "OPZIONI", ".", ".", _
              "FileCBInumdoc9Char", "0", " ", "0"))
        iLenNDR = 6
        strRifer21 = "RF.ES.CONTO N. "
        strRifer22 = "RIF.NS.FATT.N. "
        ' This option chooses spaces instead of zeros for the filler at the end of IM (5
        ' characters) and EF (6 characters).
        bSistemaCBI = CBool(oCldComm.GetSettingBusDitt(strDittaCorrente, "OPZIONI", ".", ".", _
              "CaratteriCodaRecordsIM_EF", "0", " ", "0"))

        Try
            strRiapriPartiteRaggPartita = oCldComm.GetSettingBusDitt(strDitta, "BSCGINSO", "OPZIONI", ".", _
                "RiapriPartiteRaggPartita", "X", " ", "X")

            If Not IsDate(strDtdist) Then
                strErr &= vbNewLine & oApp.Tr(Me, 128939606989240789, "Data distinta obbligatoria per la generazione dei file MAV")
                Return False
            End If

            ' Only type "4" payments on "A" instalments with the MAV option enabled are accepted.
            If Not (strTippaga = "4" And strTipoScadenze = "A" And bGestMav = True) Then
                strErr &= vbNewLine & oApp.Tr(Me, 128238821578811172, "Generazione file M.AV. prevista solo su clienti, per scadenze di tipo 'Contanti' e con apposita opzione di registro di Business abilitata.")
                Return False
            End If

            oCldComm. _
                ValCodiceDb(strDitta, strDitta, "TABANAZ", "S", "", dtAzie, "", "", "")

            If Not oCldComm. _
                GetDataScadenDistinta(strDitta, strTippaga, nDistAnno, lDistNum, strPnint, False, dtScaden) Then
                Return False
            End If

            rows = dtScaden.Select()
            If rows.Length = 0 Then
                strErr &= vbNewLine & oApp.Tr(Me, 128939605979364724, "Nessuna scadenza autorizzata")
                Return False
            End If

            ' The bank of the first instalment is used for the header, for every record 14 and for
            ' the trailer.
            If rows.Length > 0 Then
                oCldComm.ValCodiceDb(rows(0)("sc_codbanc").ToString, strDitta, "TABBANC", "N", "", dtBanc, "", "", "")
            End If


            ' All checks come before the file is opened, so a False return leaves any earlier file
            ' of the same name untouched.
            If oApp.ValutaCorrente <> "EUR" Or Me.nValuta <> 0 Then
                strErr &= vbNewLine & oApp.Tr(Me, 128238828598076790, "E' possibile emettere M.AV. solo su aziende con valuta di conto = EURO e su scadenze in valuta 0")
                Return False
            End If

            'Si costruisce il  nome  del file di testo ABI
            strEstensione113 = oCldComm.GetSettingBusDitt(strDitta, "OPZIONI", ".", ".", _
                  "FileABICBIEstensioneFile", ".asc", " ", ".asc")

            If bPrefissaFileAbiConDitta = True Then
                ' Batch 42 with extension ".asc" gives "Mav00042.asc", prefixed by the company
                ' code and "_" when requested.
                m_nomeFileTmp = strDitta & "_Mav" & _
                                Format(lDistNum, "00000") & strEstensione113       'Nome Provvisorio
            Else
                m_nomeFileTmp = "Mav" & _
                                Format(lDistNum, "00000") & strEstensione113       'Nome Provvisorio
            End If

            ' The folder is concatenated directly, so strPathFileAbi must end with a path
            ' separator.
            strNomeFile = strPathFileAbi & m_nomeFileTmp

            If File.Exists(strNomeFile) = True Then
                File.Delete(strNomeFile)
            End If

            Stream = New StreamWriter(strNomeFile, False)

            'BENEFICIARIO
            'Record IM
            ProgFil = " IM"
            ' The batch reference is the year and the number joined and fitted to 20 characters.
            ' For year 7 and number 15 it is "715" followed by 17 spaces. EF repeats it so that
            ' header and trailer match.
            dtMovMagFields = Left(nDistAnno.ToString & lDistNum.ToString & Space(20), 20)
            ' Every record except 59 is 120 characters wide. Left(x & spaces, n) and Right(zeros &
            ' x, n) both pad and truncate. Here: 3 + 5 + 5 + 6 + 20 + 74 + 2 + 5.
            Stream.WriteLine(ProgFil & _
                            Left(NTSCStr(dtBanc.Rows(0).Item("tb_rifriba")) & "     ", 5) & _
                            Right("00000" & NTSCStr(dtBanc.Rows(0).Item("tb_abi")), 5) & _
                            NTSCDate(strDtdist).ToString("ddMMyy") & _
                            dtMovMagFields & _
                            Space(74) & _
                            "E " & _
                            IIf(bSistemaCBI, "".PadLeft(5), "".PadLeft(5, "0"c)).ToString)

            cProgRec = 1
            cProgFile = 1
            nImportoTot6 = 0

            For nRow = 0 To rows.Length - 1
                With rows(nRow)
                    ' Amounts go into the file in cents: 12.34 becomes 1234, written as 13 digits
                    ' in record 14.
                    cImportoDett = NTSCDec(.Item("sc_importoda")) * 100
                    If (.Item("sc_tippaga").ToString = "1" Or .Item("sc_tippaga").ToString = "2") _
                      And .Item("sc_darave").ToString = "D" Then
                        oCldComm.ValCodiceDb(.Item("sc_controp").ToString, _
                                             strDitta, "ANAGRA", "N", "", dtClie, "", "", "")
                    Else
                        oCldComm.ValCodiceDb(.Item("sc_conto").ToString, _
                                             strDitta, "ANAGRA", "N", "", dtClie, "", "", "")
                    End If
                    If dtClie.Rows.Count > 0 Then 'solo se trova un codice valido si mette questo , altrimenti bianco
                        strANA_RS = ConvStrFileAbi(NTSCStr(dtClie.Rows(0).Item("an_descr1")))
                        strANA_V = ConvStrFileAbi(NTSCStr(dtClie.Rows(0).Item("an_descr2")))
                        strANA_CF = ConvStrFileAbi(NTSCStr(dtClie.Rows(0).Item("an_indir")))
                        strANA_RE = NTSCStr(dtClie.Rows(0).Item("an_cap"))
                        strANA_ND = ConvStrFileAbi(NTSCStr(dtClie.Rows(0).Item("an_citta")))
                        strANA_R = NTSCStr(dtClie.Rows(0).Item("an_prov"))
                        strANA_ST = NTSCStr(dtClie.Rows(0).Item("an_stato"))

                        ' strANA_CAP receives the VAT number, or the tax code when the VAT number
                        ' is empty, and is written in record 30. strANA_CF holds the street
                        ' address and strANA_RE the postcode, both written in record 40.
                        If NTSCStr(dtClie.Rows(0).Item("an_pariva")) <> "" Then
                            strANA_CAP = NTSCStr(dtClie.Rows(0).Item("an_pariva"))
                        Else
                            strANA_CAP = NTSCStr(dtClie.Rows(0).Item("an_codfis"))
                        End If

                        ' A delivery destination replaces name, address, postcode, city and
                        ' province, and blanks the second name line and the state. The VAT or tax
                        ' code stays the customer's. If the destination is not found, the customer
                        ' data is kept.
                        If NTSCInt(.Item("sc_coddest")) > 0 Then
                            If (.Item("sc_tippaga").ToString = "1" Or .Item("sc_tippaga").ToString = "2") _
                                And .Item("sc_darave").ToString = "D" Then
                                oCldComm.ValCodiceDb(.Item("sc_coddest").ToString, strDitta, _
                                                      "DESTDIV", "N", "", rstDestDiv, .Item("sc_controp").ToString, "", "")
                            Else
                                oCldComm.ValCodiceDb(.Item("sc_coddest").ToString, strDitta, _
                                                      "DESTDIV", "N", "", rstDestDiv, .Item("sc_conto").ToString, "", "")
                            End If
                            If rstDestDiv.Rows.Count > 0 Then 'solo se trova un codice valido si mette questo , altrimenti bianco
                                strANA_RS = ConvStrFileAbi(NTSCStr(rstDestDiv.Rows(0).Item("dd_nomdest")))
                                strANA_V = " "
                                strANA_CF = ConvStrFileAbi(NTSCStr(rstDestDiv.Rows(0).Item("dd_inddest")))
                                strANA_RE = NTSCStr(rstDestDiv.Rows(0).Item("dd_capdest"))
                                strANA_ND = ConvStrFileAbi(NTSCStr(rstDestDiv.Rows(0).Item("dd_locdest")))
                                strANA_R = NTSCStr(rstDestDiv.Rows(0).Item("dd_prodest"))
                                strANA_ST = " "
                            End If
                        End If ' dest.Merce
                    Else
                        ' Without this reset the names and address of the previous instalment
                        ' would be written for a customer that is not found, because these
                        ' variables are reused across the loop.
                        strANA_RS = ""
                        strANA_V = ""
                        strANA_CF = ""
                        strANA_RE = ""
                        strANA_ND = ""
                        strANA_R = ""
                        strANA_ST = ""
                        strANA_CAP = ""
                    End If
                    cImportoDett = NTSCDec(.Item("sc_importoda")) * 100

                    'Record 14
                    str113 = " 14" & _
                                (Format(cProgFile, "0000000")) & _
                                Space(12) & _
                                NTSCDate(.Item("sc_datsca")).ToString("ddMMyy") & _
                                "07000"
                    'imponibile
                    str113 = str113 & Format(cImportoDett, "0000000000000") & _
                                "-" & Right("00000" & NTSCStr(dtBanc.Rows(0).Item("tb_abi")), 5)
                    str113 = str113 & Right("00000" & NTSCStr(dtBanc.Rows(0).Item("tb_cab")), 5) _
                    & Left(dtBanc.Rows(0).Item("tb_csbf").ToString & "".PadLeft(12), 12)
                    str113 = str113 & Space(22) & _
                             Left(dtBanc.Rows(0).Item("tb_rifriba").ToString & "     ", 5) & "4" & _
                             Left((.Item("sc_conto").ToString) & Space(16), 16)
                    str113 = str113 & Space(6) & "E"

                    cProgRec = cProgRec + 1
                    Stream.WriteLine(str113)

                    'Record 20
                    str113 = " 20" & Format(cProgFile, "0000000") & _
                    Left(ConvStrFileAbi(NTSCStr(dtAzie.Rows(0).Item("tb_azrags1"))) & "".PadLeft(24), 24) & _
                    Left(ConvStrFileAbi(NTSCStr(dtAzie.Rows(0).Item("tb_azrags2"))) & "".PadLeft(24), 24) & _
                    Left(ConvStrFileAbi(NTSCStr(dtAzie.Rows(0).Item("tb_azindir"))) & "".PadLeft(24), 24) & _
                    Left(ConvStrFileAbi(NTSCStr(dtAzie.Rows(0).Item("tb_azcitta"))) & "".PadLeft(24), 24) & _
                    "".PadLeft(14)
                    cProgRec = cProgRec + 1
                    Stream.WriteLine(str113)

                    'DEBITORE
                    'Record 30
                    If bGestMavExt = False Then
                        str113 = " 30" & Format(cProgFile, "0000000") & _
                            Left(NTSCStr(strANA_RS) & "".PadLeft(30), 30)
                        str113 = str113 & Left(NTSCStr(strANA_V) & "".PadLeft(30), 30)
                        str113 = str113 & Left(NTSCStr(strANA_CAP) & "".PadLeft(16), 16)
                        str113 = str113 & "".PadLeft(34)
                    Else
                        str113 = " 30" & Format(cProgFile, "0000000") & _
                            Left(NTSCStr(strANA_V) & "".PadLeft(30), 30)
                        str113 = str113 & "".PadLeft(80)
                    End If

                    cProgRec = cProgRec + 1
                    Stream.WriteLine(str113)

                    'Record 40   '"INDIRIZZO, CAP, CITTA, PROVINCIA"
                    str113 = " 40" & Format(cProgFile, "0000000") & _
                             Left(NTSCStr(strANA_CF) & "".PadLeft(30), 30)
                    ' The postcode is left-padded with zeros and cut to five characters, then
                    ' passed through Val, so "123" becomes "00123", "12A45" becomes "00012" and an
                    ' empty or non-numeric postcode becomes "00000".
                    strANA_RE = strANA_RE.PadLeft(5, "0"c).Substring(0, 5)
                    str113 = str113 & Format(Val(NTSCStr(strANA_RE)), "00000") & _
                    Left(NTSCStr(strANA_ND) & "".PadLeft(23), 23)
                    str113 = str113 & Left(NTSCStr(strANA_R) & "".PadLeft(2), 2) & _
                    Space(50)
                    cProgRec = cProgRec + 1
                    Stream.WriteLine(str113)

                    'Record 51 CAB e Abi banca Debitore
                    'Record non obbligatorio
                    str113 = " 51" & Format(cProgFile, "0000000") & "0000000000" & Space(54)
                    str113 = str113 & "000000000000" & Space(34)

                    cProgRec = cProgRec + 1
                    Stream.WriteLine(str113)

                    'Record 59     RIFERIMENTI DELL'OPERAZIONE
                    str113 = " 59" & Format(cProgFile, "0000000")

                    If bGestMavExt = False Then
                        ' The first letter of the document series, or a space when blank, is
                        ' compared without case with the RiapriPartiteRaggPartita option (default
                        ' "X"). A match writes the account reference, otherwise the invoice
                        ' reference. The document number is right-aligned in six characters, so
                        ' 1234567 becomes "234567".
                        If IIf(Trim(NTSCStr(.Item("sc_alfdoc"))) = "", " ", Left(.Item("sc_alfdoc").ToString, 1)).ToString.ToUpper = strRiapriPartiteRaggPartita.ToUpper Then
                            str113 = str113 & strRifer21 & Right("".PadLeft(iLenNDR) & CStr(.Item("sc_numdoc")), iLenNDR) & "/" & strRiapriPartiteRaggPartita & " DEL " & NTSCDate(.Item("sc_datdoc")).ToString("dd/MM/yy") & Space(19)
                        Else
                            str113 = str113 & strRifer22 & Right("".PadLeft(iLenNDR) & CStr(.Item("sc_numdoc")), iLenNDR) & IIf(Trim(NTSCStr(.Item("sc_alfdoc"))) = "", "  ", "/" & Left(.Item("sc_alfdoc").ToString, 1)).ToString & " DEL " & NTSCDate(.Item("sc_datdoc")).ToString("dd/MM/yy") & Space(19)
                        End If
                    Else
                        str113 = str113 & Left(strANA_RS & Space(55), 55)
                    End If
                    str113 = str113 & Right(Format(.Item("sc_conto"), "000000000"), 9) & _
                             .Item("sc_annpar").ToString & _
                             .Item("sc_alfpar").ToString & _
                             Right(Format(.Item("sc_numpar"), "000000"), 6) & _
                             Right("00" & .Item("sc_numrata").ToString, 2) & _
                             Space(33)

                    cProgRec = cProgRec + 1
                    Stream.WriteLine(str113)

                    ' In standard mode a second 59 record is written only for a non-blank
                    ' description. In extended mode a "RIF.N." record is always written, followed
                    ' by one record per stock movement line.
                    If bGestMavExt = False Then
                        If Trim(NTSCStr(.Item("sc_descr"))) <> "" Then
                            str113 = " 59" & Format(cProgFile, "0000000")
                            str113 = str113 & Left(ConvStrFileAbi(NTSCStr(.Item("sc_descr"))) & "".PadLeft(55), 55) & _
                                                 Space(55)
                            cProgRec = cProgRec + 1
                            Stream.WriteLine(str113)
                        End If
                    Else
                        str113 = " 59" & Format(cProgFile, "0000000")
                        str113 = str113 & Left("RIF.N. " & CStr(.Item("sc_numdoc")) & Space(110), 110)

                        cProgRec = cProgRec + 1
                        Stream.WriteLine(str113)
                        If oCldComm.GenMavGetMovmag(strDitta, NTSCDate(.Item("sc_datdoc")).Year, _
                                                    .Item("sc_alfdoc").ToString, _
                                                    NTSCInt(.Item("sc_numdoc")), dtMovMag) Then

                            For nRow1 = 0 To dtMovMag.Rows.Count - 1
                                str113 = " 59" & Format(cProgFile, "0000000")
                                ' Each movement line is description (40), unit (3), quantity and
                                ' value, cut to 110 characters.
                                str113 = str113 & Left(Left(dtMovMag.Rows(nRow1).Item("mm_descr").ToString & Space(40), 40) & _
                                         " " & Left(dtMovMag.Rows(nRow1).Item("mm_ump").ToString & Space(3), 3) & " " & _
                                         dtMovMag.Rows(nRow1).Item("mm_quant").ToString & " " & _
                                         NTSCDec(dtMovMag.Rows(nRow1).Item("mm_valore")).ToString(oApp.FormatImporti) & _
                                         Space(110), 110)

                                cProgRec = cProgRec + 1
                                Stream.WriteLine(str113)
                            Next nRow1
                            ' Cleared so that the next instalment does not repeat these movement
                            ' lines.
                            dtMovMag.Clear()
                        End If
                    End If

                    'Record 70
                    Stream.WriteLine(" 70" & Format(cProgFile, "0000000") & Space(110))

                    ' The running total is in cents. EF writes it in 15 digits.
                    nImportoTot6 = nImportoTot6 + cImportoDett
                    ' cProgRec counts every record written, starting at 1 for IM. With one
                    ' instalment in standard mode and no description it reaches 8, and EF writes 9
                    ' so that the trailer counts itself.
                    cProgRec = cProgRec + 1

                    ' cProgFile numbers the instalments, and every record of one instalment
                    ' carries the same value. EF writes cProgFile - 1, the number of instalments.
                    cProgFile = cProgFile + 1
                End With
            Next 'SCADEN LOOP

            'Record EF
            Stream.WriteLine(" EF" & _
                             Left(NTSCStr(dtBanc.Rows(0).Item("tb_rifriba")) & "     ", 5) & _
                             Right("00000" & NTSCStr(dtBanc.Rows(0).Item("tb_abi")), 5) & _
                             NTSCDate(strDtdist).ToString("ddMMyy") & _
                             Left(dtMovMagFields & Space(20), 20) & _
                             "".PadLeft(6) & Format(cProgFile - 1, "0000000") & _
                             Format(nImportoTot6, "000000000000000") & _
                             "".PadLeft(15, "0"c) & Format(cProgRec + 1, "0000000") & _
                             "".PadLeft(24) & "E" & _
                             IIf(bSistemaCBI, "".PadLeft(6), "".PadLeft(6, "0"c)).ToString)
            Stream.Flush()
            ' The file is closed here so that it is complete and released before the copy below
            ' reads it.
            Stream.Close()

            'Aggiunta opzione per la copia del file destinato al commercialista..
            strEstensione113 = oCldComm.GetSettingBusDitt(strDitta, "OPZIONI", ".", ".", "FileABICBICopiaIn", "", " ", "").Trim
            ' strEstensione113 now holds the copy folder, and an empty value means no copy. Its
            ' trailing backslash is dropped before the join, and an existing copy is overwritten.
            If strEstensione113 <> "" Then
                ' A failed copy is ignored: the main file exists and True is still returned,
                ' without the extra line.
                Try
                    File.Copy(strNomeFile, strEstensione113.TrimEnd("\"c) & "\" & m_nomeFileTmp, True)
                    ' strNomeFile gains a second line for display. The path is only its first
                    ' line.
                    strNomeFile &= vbCrLf & "e copiato in " & strEstensione113.TrimEnd("\"c) & "\" & m_nomeFileTmp
                Catch ex As Exception
                End Try
            End If

            Return True

        Catch ex As Exception
            ' Closing releases the file on error. The partly written file stays on disk.
            If Stream Is Nothing = False Then Stream.Close()
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))

        Finally
            ' Runs on every exit, including the early False returns.
            dtScaden.Clear()
            dtAzie.Clear()
            dtBanc.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Calls the wider overload with False as its last argument.
    ''' </summary>
    Public Overridable Function GenBonifEst(ByVal strDitta As String, ByVal strOperat As String, ByVal strDtdist As String, ByVal strDtvalbon As String, _
                                         ByRef strNomeFile As String, ByVal strTipoScadenze As String, ByVal strTippaga As String, _
                                         ByVal nDistAnno As Integer, ByVal lDistNum As Integer, ByVal strPnint As String, ByVal bPrefissaFileAbiConDitta As Boolean, _
                                         ByVal strPathFileAbi As String, ByRef strErr As String) As Boolean

        Try
            Return GenBonifEst(strDitta, strOperat, strDtdist, strDtvalbon, strNomeFile, strTipoScadenze, strTippaga, _
                                         nDistAnno, lDistNum, strPnint, bPrefissaFileAbiConDitta, strPathFileAbi, strErr, False)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

End Class
