' Builds a fixed-width MAV payment file for one batch of customer instalments, and also holds a
' GenBonifEst overload that only forwards its call. GenMav checks the date, payment type, option
' and currency, and loads the company, the batch instalments and the bank of the first instalment
' through oCldComm. It writes an IM header, then a block of records 14, 20, 30, 40, 51, one or
' more 59 and 70 for each instalment, and then an EF trailer. Counters and the amount total build
' up across the loop and feed the trailer, so IM must come first and EF last. It may then copy the
' finished file to a folder named by a company setting.
Imports System.IO
Imports SytaVan.CLN__STD

Partial Public Class CLELBMENU
    Inherits CLE__BASN


#Region "Estensioni Funzioni Business"

    ''' <summary>
    ''' Returns False and appends a translated message to strErr when the date, type, currency or
    ''' instalment checks fail. It returns False with no message when GetDataScadenDistinta fails.
    ''' On success it returns True with strNomeFile holding the full path, plus a note if a copy was
    ''' made. Any exception is rethrown wrapped in NTSException.
    ''' </summary>
    Public Overridable Function GenMav(ByVal strDitta As String, ByVal strOperat As String, ByVal strDtdist As String, ByVal strDtvalbon As String, _
                                        ByRef strNomeFile As String, ByVal strTipoScadenze As String, ByVal strTippaga As String, _
                                        ByVal nDistAnno As Integer, ByVal lDistNum As Integer, ByVal strPnint As String, ByVal bPrefissaFileAbiConDitta As Boolean, _
                                        ByVal bGestMav As Boolean, ByVal bGestMavExt As Boolean, _
                                        ByVal strPathFileAbi As String, ByRef strErr As String) As Boolean

        ' bSistemaCBI chooses whether the tails of the IM and EF records are filled with spaces or
        ' with zeros.
        Dim bSistemaCBI, bNumDoc9Char As Boolean
        ' Amounts are held in cents, so 123.45 becomes 12345, and dImportoTot adds them up for EF.
        Dim dImportoDett, dImportoTot As Decimal
        Dim dttAzie As New DataTable
        Dim dttBanc As New DataTable
        Dim dttScaden As New DataTable
        Dim dttClie As New DataTable
        Dim dttDestDiv As New DataTable
        Dim dttMovMag As New DataTable
        Dim rows() As DataRow = Nothing
        Dim nRow As Integer = 0, nRow1 As Integer = 0
        Dim lNumeff, nProgRec, iLenNDR As Integer
        Dim strANA_CAP, strANA_CITTA, strANA_RS, strANA_RS2, strEstensione, strANA_IND As String
        Dim strNomeFileAbi As String = "", strNomeFileOpen As String = ""
        Dim ev As NTSEventArgs = Nothing
        Dim strRifDistinta, strANA_CF, strANA_PROV, strRiapriPartiteRaggPartita As String
        Dim strRifer21, strRifer22, strRecord, strANA_ST As String
        Dim swFile As StreamWriter = Nothing

        strRifDistinta = ""
        lNumeff = 0
        nProgRec = 0
        dImportoTot = 0
        dImportoDett = 0
        strRecord = ""
        strANA_RS = ""
        strANA_RS2 = ""
        strANA_IND = ""
        strANA_CAP = ""
        strANA_CITTA = ""
        strANA_PROV = ""
        strANA_ST = ""
        strANA_CF = ""
        strEstensione = ".asc"
        strRiapriPartiteRaggPartita = ""
        bNumDoc9Char = CBool(oCldComm.GetSettingBusDitt(strDittaCorrente, "OPZIONI", ".", ".", _
              "FileCBInumdoc9Char", "0", " ", "0"))
        ' Record 59 right-aligns the document number in this many characters. Number 42 becomes
        ' four spaces followed by "42", and a longer number keeps only its last six characters.
        iLenNDR = 6
        ' Record 59 uses the first prefix when the document letter matches the
        ' RiapriPartiteRaggPartita setting, and the second prefix otherwise.
        strRifer21 = "RF.ES.CONTO N. "
        strRifer22 = "RIF.NS.FATT.N. "
        bSistemaCBI = CBool(oCldComm.GetSettingBusDitt(strDittaCorrente, "OPZIONI", ".", ".", _
              "CaratteriCodaRecordsIM_EF", "0", " ", "0"))

        Try
            ' Defaults to "X". It is later compared, ignoring case, with the first character of
            ' sc_alfdoc, or with a single space when sc_alfdoc is blank.
            strRiapriPartiteRaggPartita = oCldComm.GetSettingBusDitt(strDitta, "BSCGINSO", "OPZIONI", ".", _
                "RiapriPartiteRaggPartita", "X", " ", "X")

            ' The distinta date must parse, because IM and EF both format it as ddMMyy through
            ' NTSCDate.
            If Not IsDate(strDtdist) Then
                strErr &= vbNewLine & oApp.Tr(Me, 128939606989240789, "Data distinta obbligatoria per la generazione dei file MAV")
                Return False
            End If

            ' Any combination other than payment type "4", due type "A" and bGestMav set is
            ' rejected before any data is loaded.
            If Not (strTippaga = "4" And strTipoScadenze = "A" And bGestMav = True) Then
                strErr &= vbNewLine & oApp.Tr(Me, 128238821578811172, "Generazione file M.AV. prevista solo su clienti, per scadenze di tipo 'Contanti' e con apposita opzione di registro di Business abilitata.")
                Return False
            End If

            ' Row 0 of dttAzie supplies the creditor data that record 20 repeats for every
            ' instalment.
            oCldComm. _
                ValCodiceDb(strDitta, strDitta, "TABANAZ", "S", "", dttAzie, "", "", "")

            If Not oCldComm. _
                GetDataScadenDistinta(strDitta, strTippaga, nDistAnno, lDistNum, strPnint, False, dttScaden) Then
                Return False
            End If

            ' Select with no filter returns every row the batch query produced.
            rows = dttScaden.Select()
            If rows.Length = 0 Then
                strErr &= vbNewLine & oApp.Tr(Me, 128939605979364724, "Nessuna scadenza autorizzata")
                Return False
            End If

            If rows.Length > 0 Then
                ' The bank code comes from the first instalment only, so ABI, CAB, tb_csbf and
                ' tb_rifriba are the same in every record of the file.
                oCldComm.ValCodiceDb(rows(0)("sc_codbanc").ToString, strDitta, "TABBANC", "N", "", dttBanc, "", "", "")
            End If


            ' Only a company in EUR with instalment currency 0 is accepted. The check runs after
            ' the data has been loaded but before the file is created.
            If oApp.ValutaCorrente <> "EUR" Or Me.nValuta <> 0 Then
                strErr &= vbNewLine & oApp.Tr(Me, 128238828598076790, "E' possibile emettere M.AV. solo su aziende con valuta di conto = EURO e su scadenze in valuta 0")
                Return False
            End If

            'Si costruisce il  nome  del file di testo ABI
            strEstensione = oCldComm.GetSettingBusDitt(strDitta, "OPZIONI", ".", ".", _
                  "FileABICBIEstensioneFile", ".asc", " ", ".asc")

            ' With company "ABC", batch 15 and ".asc" this gives "ABC_Mav00015.asc", and without
            ' the prefix "Mav00015.asc". A number above 99999 keeps all its digits.
            If bPrefissaFileAbiConDitta = True Then
                strNomeFileAbi = strDitta & "_Mav" & _
                                Format(lDistNum, "00000") & strEstensione       'Nome Provvisorio
            Else
                strNomeFileAbi = "Mav" & _
                                Format(lDistNum, "00000") & strEstensione       'Nome Provvisorio
            End If

            ' The folder and name are joined without a separator, so strPathFileAbi has to end
            ' with one.
            strNomeFile = strPathFileAbi & strNomeFileAbi

            If File.Exists(strNomeFile) = True Then
                File.Delete(strNomeFile)
            End If

            ' This constructor writes UTF-8 without a byte order mark. Text fields pass through
            ' ConvStrFileAbi before they are written.
            swFile = New StreamWriter(strNomeFile, False)

            'BENEFICIARIO
            'Record IM
            ' The batch reference is the year and the number joined and fitted to 20 characters.
            ' For year 7 and number 15 it is "715" followed by 17 spaces. EF repeats it so that
            ' header and trailer match.
            strRifDistinta = Left(nDistAnno.ToString & lDistNum.ToString & Space(20), 20)
            ' The IM header is 120 characters: " IM", rifriba padded to 5, ABI zero-padded to 5
            ' (3069 becomes 03069), the date, the 20-character batch reference, 74 spaces, "E "
            ' and a 5-character tail.
            swFile.WriteLine(" IM" & _
                            Left(NTSCStr(dttBanc.Rows(0).Item("tb_rifriba")) & "     ", 5) & _
                            Right("00000" & NTSCStr(dttBanc.Rows(0).Item("tb_abi")), 5) & _
                            NTSCDate(strDtdist).ToString("ddMMyy") & _
                            strRifDistinta & _
                            Space(74) & _
                            "E " & _
                            IIf(bSistemaCBI, "".PadLeft(5), "".PadLeft(5, "0"c)).ToString)

            ' nProgRec already counts IM, and lNumeff starts at 1, so the first instalment's
            ' records carry 0000001.
            nProgRec = 1
            lNumeff = 1
            dImportoTot = 0

            For nRow = 0 To rows.Length - 1
                With rows(nRow)
                    dImportoDett = NTSCDec(.Item("sc_importoda")) * 100
                    ' For payment types 1 or 2 on the debit side the debtor is the counter-account
                    ' sc_controp. Otherwise it is sc_conto. The same choice is used for the
                    ' delivery address lookup below.
                    If (.Item("sc_tippaga").ToString = "1" Or .Item("sc_tippaga").ToString = "2") _
                      And .Item("sc_darave").ToString = "D" Then
                        oCldComm.ValCodiceDb(.Item("sc_controp").ToString, _
                                             strDitta, "ANAGRA", "N", "", dttClie, "", "", "")
                    Else
                        oCldComm.ValCodiceDb(.Item("sc_conto").ToString, _
                                             strDitta, "ANAGRA", "N", "", dttClie, "", "", "")
                    End If
                    ' When no customer row is found, every debtor field is cleared, so no value
                    ' carries over from the previous instalment.
                    If dttClie.Rows.Count > 0 Then 'solo se trova un codice valido si mette questo , altrimenti bianco
                        strANA_RS = ConvStrFileAbi(NTSCStr(dttClie.Rows(0).Item("an_descr1")))
                        strANA_RS2 = ConvStrFileAbi(NTSCStr(dttClie.Rows(0).Item("an_descr2")))
                        strANA_IND = ConvStrFileAbi(NTSCStr(dttClie.Rows(0).Item("an_indir")))
                        strANA_CAP = NTSCStr(dttClie.Rows(0).Item("an_cap"))
                        strANA_CITTA = ConvStrFileAbi(NTSCStr(dttClie.Rows(0).Item("an_citta")))
                        strANA_PROV = NTSCStr(dttClie.Rows(0).Item("an_prov"))
                        strANA_ST = NTSCStr(dttClie.Rows(0).Item("an_stato"))

                        ' strANA_CF receives the VAT number, or the tax code when the VAT number
                        ' is empty, and is written in record 30. strANA_IND holds the street
                        ' address and strANA_CAP the postcode, both written in record 40.
                        If NTSCStr(dttClie.Rows(0).Item("an_pariva")) <> "" Then
                            strANA_CF = NTSCStr(dttClie.Rows(0).Item("an_pariva"))
                        Else
                            strANA_CF = NTSCStr(dttClie.Rows(0).Item("an_codfis"))
                        End If

                        ' A delivery address replaces the name, address, postcode, city and
                        ' province. strANA_RS2 and strANA_ST become a single space, and the tax
                        ' identifier stays the customer's.
                        If NTSCInt(.Item("sc_coddest")) > 0 Then
                            If (.Item("sc_tippaga").ToString = "1" Or .Item("sc_tippaga").ToString = "2") _
                                And .Item("sc_darave").ToString = "D" Then
                                oCldComm.ValCodiceDb(.Item("sc_coddest").ToString, strDitta, _
                                                      "DESTDIV", "N", "", dttDestDiv, .Item("sc_controp").ToString, "", "")
                            Else
                                oCldComm.ValCodiceDb(.Item("sc_coddest").ToString, strDitta, _
                                                      "DESTDIV", "N", "", dttDestDiv, .Item("sc_conto").ToString, "", "")
                            End If
                            If dttDestDiv.Rows.Count > 0 Then 'solo se trova un codice valido si mette questo , altrimenti bianco
                                strANA_RS = ConvStrFileAbi(NTSCStr(dttDestDiv.Rows(0).Item("dd_nomdest")))
                                strANA_RS2 = " "
                                strANA_IND = ConvStrFileAbi(NTSCStr(dttDestDiv.Rows(0).Item("dd_inddest")))
                                strANA_CAP = NTSCStr(dttDestDiv.Rows(0).Item("dd_capdest"))
                                strANA_CITTA = ConvStrFileAbi(NTSCStr(dttDestDiv.Rows(0).Item("dd_locdest")))
                                strANA_PROV = NTSCStr(dttDestDiv.Rows(0).Item("dd_prodest"))
                                strANA_ST = " "
                            End If
                        End If ' dest.Merce
                    Else
                        strANA_RS = ""
                        strANA_RS2 = ""
                        strANA_IND = ""
                        strANA_CAP = ""
                        strANA_CITTA = ""
                        strANA_PROV = ""
                        strANA_ST = ""
                        strANA_CF = ""
                    End If
                    ' Record 14 uses this value in cents. Format rounds any fraction of a cent, so
                    ' 250.5 gives 25050.
                    dImportoDett = NTSCDec(.Item("sc_importoda")) * 100

                    'Record 14
                    strRecord = " 14" & _
                                (Format(lNumeff, "0000000")) & _
                                Space(12) & _
                                NTSCDate(.Item("sc_datsca")).ToString("ddMMyy") & _
                                "07000"
                    'imponibile
                    strRecord = strRecord & Format(dImportoDett, "0000000000000") & _
                                "-" & Right("00000" & NTSCStr(dttBanc.Rows(0).Item("tb_abi")), 5)
                    ' Record 14 comes to 120 characters: instalment number, 12 spaces, due date,
                    ' "07000", amount in 13 digits, "-", ABI, CAB, tb_csbf in 12, 22 spaces,
                    ' rifriba, "4", the account in 16, 6 spaces and "E".
                    strRecord = strRecord & Right("00000" & NTSCStr(dttBanc.Rows(0).Item("tb_cab")), 5) _
                    & Left(dttBanc.Rows(0).Item("tb_csbf").ToString & "".PadLeft(12), 12)
                    strRecord = strRecord & Space(22) & _
                             Left(dttBanc.Rows(0).Item("tb_rifriba").ToString & "     ", 5) & "4" & _
                             Left((.Item("sc_conto").ToString) & Space(16), 16)
                    strRecord = strRecord & Space(6) & "E"

                    ' Every written record adds one to nProgRec so that the EF record count stays
                    ' right.
                    nProgRec = nProgRec + 1
                    swFile.WriteLine(strRecord)

                    'Record 20
                    strRecord = " 20" & Format(lNumeff, "0000000") & _
                    Left(ConvStrFileAbi(NTSCStr(dttAzie.Rows(0).Item("tb_azrags1"))) & "".PadLeft(24), 24) & _
                    Left(ConvStrFileAbi(NTSCStr(dttAzie.Rows(0).Item("tb_azrags2"))) & "".PadLeft(24), 24) & _
                    Left(ConvStrFileAbi(NTSCStr(dttAzie.Rows(0).Item("tb_azindir"))) & "".PadLeft(24), 24) & _
                    Left(ConvStrFileAbi(NTSCStr(dttAzie.Rows(0).Item("tb_azcitta"))) & "".PadLeft(24), 24) & _
                    "".PadLeft(14)
                    ' Record 20 holds four company fields of 24 characters each, plus 14 spaces,
                    ' for 120 characters in total.
                    nProgRec = nProgRec + 1
                    swFile.WriteLine(strRecord)

                    'DEBITORE
                    'Record 30
                    If bGestMavExt = False Then
                        ' In standard mode record 30 holds the name in 30 characters, the second
                        ' name in 30, the VAT or tax code in 16 and 34 spaces.
                        strRecord = " 30" & Format(lNumeff, "0000000") & _
                            Left(strANA_RS & "".PadLeft(30), 30)
                        strRecord = strRecord & Left(strANA_RS2 & "".PadLeft(30), 30)
                        strRecord = strRecord & Left(strANA_CF & "".PadLeft(16), 16)
                        strRecord = strRecord & "".PadLeft(34)
                    Else
                        ' In extended mode record 30 holds only the second name. The main name
                        ' moves to the first record 59.
                        strRecord = " 30" & Format(lNumeff, "0000000") & _
                            Left(strANA_RS2 & "".PadLeft(30), 30)
                        strRecord = strRecord & "".PadLeft(80)
                    End If

                    nProgRec = nProgRec + 1
                    swFile.WriteLine(strRecord)

                    'Record 40   '"INDIRIZZO, CAP, CITTA, PROVINCIA"
                    strRecord = " 40" & Format(lNumeff, "0000000") & _
                             Left(strANA_IND & "".PadLeft(30), 30)
                    ' The postcode is fitted to five characters: "123" becomes "00123" and
                    ' "123456" becomes "12345". Val then stops at the first non-digit, so "12A45"
                    ' becomes "00012" and an empty value becomes "00000".
                    strANA_CAP = strANA_CAP.PadLeft(5, "0"c).Substring(0, 5)
                    strRecord = strRecord & Format(Val(strANA_CAP), "00000") & _
                    Left(strANA_CITTA & "".PadLeft(23), 23)
                    ' Record 40 comes to 120 characters: address 30, postcode 5, city 23, province
                    ' 2 and 50 spaces.
                    strRecord = strRecord & Left(strANA_PROV & "".PadLeft(2), 2) & _
                    Space(50)
                    nProgRec = nProgRec + 1
                    swFile.WriteLine(strRecord)

                    'Record 51 CAB e Abi banca Debitore
                    'Record non obbligatorio
                    strRecord = " 51" & Format(lNumeff, "0000000") & "0000000000" & Space(54)
                    ' Record 51 is written every time, filled only with zeros and spaces, for 120
                    ' characters.
                    strRecord = strRecord & "000000000000" & Space(34)

                    nProgRec = nProgRec + 1
                    swFile.WriteLine(strRecord)

                    'Record 59     RIFERIMENTI DELL'OPERAZIONE
                    strRecord = " 59" & Format(lNumeff, "0000000")

                    ' The reference part is 55 characters in each branch when the setting is one
                    ' character long. For document 42 with letter "B" and no match it reads
                    ' "RIF.NS.FATT.N.     42/B DEL " followed by the document date.
                    If bGestMavExt = False Then
                        If IIf(Trim(NTSCStr(.Item("sc_alfdoc"))) = "", " ", Left(.Item("sc_alfdoc").ToString, 1)).ToString.ToUpper = strRiapriPartiteRaggPartita.ToUpper Then
                            strRecord = strRecord & strRifer21 & Right("".PadLeft(iLenNDR) & CStr(.Item("sc_numdoc")), iLenNDR) & "/" & strRiapriPartiteRaggPartita & " DEL " & NTSCDate(.Item("sc_datdoc")).ToString("dd/MM/yy") & Space(19)
                        Else
                            strRecord = strRecord & strRifer22 & Right("".PadLeft(iLenNDR) & CStr(.Item("sc_numdoc")), iLenNDR) & IIf(Trim(NTSCStr(.Item("sc_alfdoc"))) = "", "  ", "/" & Left(.Item("sc_alfdoc").ToString, 1)).ToString & " DEL " & NTSCDate(.Item("sc_datdoc")).ToString("dd/MM/yy") & Space(19)
                        End If
                    Else
                        strRecord = strRecord & Left(strANA_RS & Space(55), 55)
                    End If
                    ' The rest of the record identifies the item: account in 9 digits, year and
                    ' letter as stored, item number in 6 digits and instalment number in 2.
                    ' Instalment 3 gives "03" and 123 gives "23".
                    strRecord = strRecord & Right(Format(.Item("sc_conto"), "000000000"), 9) & _
                             .Item("sc_annpar").ToString & _
                             .Item("sc_alfpar").ToString & _
                             Right(Format(.Item("sc_numpar"), "000000"), 6) & _
                             Right("00" & .Item("sc_numrata").ToString, 2) & _
                             Space(33)

                    nProgRec = nProgRec + 1
                    swFile.WriteLine(strRecord)

                    ' In standard mode a second 59 record is written only for a non-blank
                    ' description. In extended mode a "RIF.N." record is always written, followed
                    ' by one record per stock movement line.
                    If bGestMavExt = False Then
                        ' The extra description record is 55 converted characters followed by 55
                        ' spaces.
                        If Trim(NTSCStr(.Item("sc_descr"))) <> "" Then
                            strRecord = " 59" & Format(lNumeff, "0000000")
                            strRecord = strRecord & Left(ConvStrFileAbi(NTSCStr(.Item("sc_descr"))) & "".PadLeft(55), 55) & _
                                                 Space(55)
                            nProgRec = nProgRec + 1
                            swFile.WriteLine(strRecord)
                        End If
                    Else
                        strRecord = " 59" & Format(lNumeff, "0000000")
                        ' "RIF.N. " and the raw document number are padded or cut to 110
                        ' characters, so the record is 120 long.
                        strRecord = strRecord & Left("RIF.N. " & CStr(.Item("sc_numdoc")) & Space(110), 110)

                        nProgRec = nProgRec + 1
                        swFile.WriteLine(strRecord)
                        ' Stock movement lines are looked up by company, the year of the document
                        ' date, the letter and the number. When the call returns False, only the
                        ' RIF.N. record is written.
                        If oCldComm.GenMavGetMovmag(strDitta, NTSCDate(.Item("sc_datdoc")).Year, _
                                                    .Item("sc_alfdoc").ToString, _
                                                    NTSCInt(.Item("sc_numdoc")), dttMovMag) Then

                            For nRow1 = 0 To dttMovMag.Rows.Count - 1
                                strRecord = " 59" & Format(lNumeff, "0000000")
                                ' Each line holds the description in 40 characters, the unit in 3,
                                ' the quantity as text and the value in oApp.FormatImporti. The
                                ' whole line is cut to 110 characters.
                                strRecord = strRecord & Left(Left(dttMovMag.Rows(nRow1).Item("mm_descr").ToString & Space(40), 40) & _
                                         " " & Left(dttMovMag.Rows(nRow1).Item("mm_ump").ToString & Space(3), 3) & " " & _
                                         dttMovMag.Rows(nRow1).Item("mm_quant").ToString & " " & _
                                         NTSCDec(dttMovMag.Rows(nRow1).Item("mm_valore")).ToString(oApp.FormatImporti) & _
                                         Space(110), 110)

                                nProgRec = nProgRec + 1
                                swFile.WriteLine(strRecord)
                            Next nRow1
                            ' The table is cleared only after its lines are printed, so they are
                            ' not carried into the next instalment's block.
                            dttMovMag.Clear()
                        End If
                    End If

                    'Record 70
                    swFile.WriteLine(" 70" & Format(lNumeff, "0000000") & Space(110))

                    ' Two instalments of 100.00 and 50.25 give 10000 + 5025 = 15025, which EF
                    ' prints in 15 digits.
                    dImportoTot = dImportoTot + dImportoDett
                    ' nProgRec counts every record written, starting at 1 for IM. With one
                    ' instalment in standard mode and no description it reaches 8, and EF writes 9
                    ' so that the trailer counts itself.
                    nProgRec = nProgRec + 1

                    ' lNumeff numbers the instalments, and every record of one instalment
                    ' carries the same value. EF writes lNumeff - 1, the number of instalments.
                    lNumeff = lNumeff + 1
                End With
            Next 'SCADEN LOOP

            'Record EF
            swFile.WriteLine(" EF" & _
                             Left(NTSCStr(dttBanc.Rows(0).Item("tb_rifriba")) & "     ", 5) & _
                             Right("00000" & NTSCStr(dttBanc.Rows(0).Item("tb_abi")), 5) & _
                             NTSCDate(strDtdist).ToString("ddMMyy") & _
                             Left(strRifDistinta & Space(20), 20) & _
                             "".PadLeft(6) & Format(lNumeff - 1, "0000000") & _
                             Format(dImportoTot, "000000000000000") & _
                             "".PadLeft(15, "0"c) & Format(nProgRec + 1, "0000000") & _
                             "".PadLeft(24) & "E" & _
                             IIf(bSistemaCBI, "".PadLeft(6), "".PadLeft(6, "0"c)).ToString)
            ' EF repeats the rifriba, ABI, date and reference of IM. It then adds 6 spaces, the
            ' instalment count, the total in cents, 15 zeros, the record count, 24 spaces, "E" and
            ' a 6-character tail, for 120 characters. Closing the writer here completes the file
            ' before it is copied.
            swFile.Flush()
            swFile.Close()

            'Aggiunta opzione per la copia del file destinato al commercialista..
            strEstensione = oCldComm.GetSettingBusDitt(strDitta, "OPZIONI", ".", ".", "FileABICBICopiaIn", "", " ", "").Trim
            ' strEstensione now holds the copy folder, and an empty value means no copy. Its
            ' trailing backslash is dropped before the join, and an existing copy is overwritten.
            If strEstensione <> "" Then
                Try
                    ' A copy failure is caught and ignored. The generated file remains, and
                    ' strNomeFile keeps only the original path.
                    File.Copy(strNomeFile, strEstensione.TrimEnd("\"c) & "\" & strNomeFileAbi, True)
                    ' On success strNomeFile gains a line break and a note naming the copy, so
                    ' callers get message text as well as the path.
                    strNomeFile &= vbCrLf & "e copiato in " & strEstensione.TrimEnd("\"c) & "\" & strNomeFileAbi
                Catch ex As Exception
                End Try
            End If

            Return True

        Catch ex As Exception
            ' The writer is closed so the file handle is released. Whatever part of the file was
            ' already written stays on disk.
            If swFile Is Nothing = False Then swFile.Close()
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))

        Finally
            ' The Finally block also runs after the early validation returns, so these three
            ' tables are emptied on every exit path.
            dttScaden.Clear()
            dttAzie.Clear()
            dttBanc.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Passes every argument unchanged to the GenBonifEst overload that takes one more parameter,
    ''' with False as the final argument, and wraps any exception the same way GenMav does.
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
