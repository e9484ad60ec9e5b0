' Writes one fixed-width bank collection file for a distinta. The file has a header record, then
' seven records (14, 20, 30, 40, 50, 51, 70) for each row of dttScaden, then an EF trailer holding
' the counts and the total. Company data comes from dttAnaz and the creditor bank from the first
' row of dttTabbanc. Each debtor's name and address comes from an ANAGRA lookup, which a DESTDIV
' address can replace. Data problems are appended to strErr as warnings and the file is still
' written; only an unaccepted currency returns False, and it does so before any file exists.
Imports System.IO
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__STD
Imports SytaVan.CLN__CNF
Imports SytaVan.CLE__CNF
Imports SytaVan.CLA__APP
Imports SytaVan.CLE__APP
Imports SytaVan.CLE__LOG
Imports SytaVan.CLN__SQL
Imports SytaVan.CLE__SQL
Imports SytaVan.CLN__STRINGNTS
Imports SytaVan.NTSCore
Imports SytaVan.CLN__PATCH
Imports SytaVan.CLE__PATCH

Partial Public Class CLELBMENU
    Inherits CLE__BASN

	'TORNA TRUE SE LA FUNZIONE HA GENERATO FILE VERI E PROPRI
    Public Overridable Function GenAbiRiba(ByVal strDitta As String, ByVal strOperat As String, ByVal strDtdist As String, ByRef strNomeFile As String, ByVal strTipoScadenze As String, ByVal strTippaga As String, ByVal nDistAnno As Integer, ByVal lDistNum As Integer, ByVal strPnint As String, ByVal bPrefissaFileAbiConDitta As Boolean, ByVal bOldPrefixRiba As Boolean, ByVal bRaggruppaBonificiForn As Boolean, ByRef dttAnaz As DataTable, ByRef dttTabbanc As DataTable, ByRef dttScaden As DataTable, ByVal bStampaRiferimentiFatture As Boolean, ByVal strPathFileAbi As String, ByRef strErr As String) As Boolean
		Dim dttAnagra As New DataTable
		Dim dttDestdiv As New DataTable
		Dim drwScaden() As DataRow = Nothing
		Dim arg As NTSEventArgs = Nothing
		Dim i As Integer = 0
		' lNumeff numbers the effects from 1, and lNumscad counts the records written so far,
		' starting with the header. Both feed the EF trailer.
		Dim lNumeff As Integer = 0
		Dim lNumscad As Integer = 0
		Dim dImpDare As Decimal = 0
		Dim dTotDista As Decimal = 0
		Dim strNumCC As String = ""
		Dim strCCControp As String = ""
		Dim strRagsoc1 As String = ""
		Dim strRagsoc2 As String = ""
		Dim strIndir As String = ""
		Dim strLocal As String = ""
		Dim strCAP As String = ""
		Dim strSiglaProv As String = ""
		Dim strPIvaCodFis As String = ""
		Dim strCodiceValuta As String = ""
		Dim strCodiceAssociato As String = ""
		Dim strPrefisso As String = ""
		Dim strDescriz As String = ""
		Dim strCodStatoOrigine As String = ""
		Dim strNomeFileAbi As String = ""
		Dim bAccodaCIGCUPPinDescr As Boolean

		Dim writer As StreamWriter = Nothing

		lNumeff = 0
		lNumscad = 0
		dImpDare = 0
		dTotDista = 0
		strRagsoc1 = ""
		strRagsoc2 = ""
		strIndir = ""
		strCCControp = ""
		strLocal = ""
		strCodStatoOrigine = ""
		strPIvaCodFis = ""
		strNumCC = ""
		strCodiceAssociato = ""
		strPrefisso = ""
		strDescriz = ""
		Dim strEstensione As String = ".asc"
		Dim strRiapriPartiteRaggPartita As String = ""

		Dim strRifDistinta As String, strRootDescrizione As String
		Dim bFileCBInumdoc9Char As Boolean, strRiga As String, bCodFisPrimaDiPiva As Boolean


		' Settings here default to "0", which leaves the option off. The 9-character document
		' number option is read for the current company rather than strDitta.
		bFileCBInumdoc9Char = (oCldComm.GetSettingBusDitt(strDittaCorrente, "OPZIONI", ".", ".", "FileCBInumdoc9Char", "0", " ", "0"))

		Dim nDimCamponeNumDoc As Integer = 5
		strRootDescrizione = "RIF.ESTR.CONTO N. "
		strDescriz = "RIF. NS. FATT. N. "

		bCodFisPrimaDiPiva = oCldComm.GetSettingBusDitt(strDittaCorrente, "OPZIONI", ".", ".", "FileRibaCodFisElsePiva", "0", " ", "0")
		bAccodaCIGCUPPinDescr = False
		strRiga = ""

		Try
			' The shorter wording offsets the wider number field, so record 50 keeps its width.
			' "RIF.ESTR.CONTO N. " is 18 characters and 18 + 5 = 23, while "RF.ES.CONTO N " is 14
			' characters and 14 + 9 = 23. The invoice prefixes are 18 and 14 characters in the
			' same way.
			If bFileCBInumdoc9Char Then
				nDimCamponeNumDoc = 9
				strRootDescrizione = "RF.ES.CONTO N "
				strDescriz = "RIF.NS.FAT.N. "
			End If

			strRiapriPartiteRaggPartita = oCldComm.GetSettingBusDitt(strDitta, "BSCGINSO", "OPZIONI", ".", "RiapriPartiteRaggPartita", "X", " ", "X")

			strEstensione = oCldComm.GetSettingBusDitt(strDitta, "OPZIONI", ".", ".", "FileABICBIEstensioneFile", ".asc", " ", ".asc")

			bAccodaCIGCUPPinDescr = oCldComm.GetSettingBusDitt(strDitta, "BSCGDIST", "OPZIONI", ".", "AccodaCIGCUPPinDescr", "0", " ", "0")

			' For example, with strDitta "D1", lDistNum 42 and the default extension, the name is
			' "D1_Abi00042.asc", or "Abi00042.asc" without the company prefix.
			If bPrefissaFileAbiConDitta Then
				strNomeFileAbi = strDitta & "_Abi" & Format(lDistNum, "00000") & strEstensione
			Else
				strNomeFileAbi = "Abi" & Format(lDistNum, "00000") & strEstensione
			End If

			strNomeFile = strPathFileAbi & strNomeFileAbi

			' Only EUR is accepted as the current currency. nValuta 0 gives the code "E" and
			' nValuta 100 gives "I". Every other case adds a message and returns False before the
			' file is created.
			If oApp.ValutaCorrente = "EUR" Then
				Select Case nValuta
					Case 0
						strCodiceValuta = "E"
					Case 100
						strCodiceValuta = "I"
					Case Else
						strErr &= vbCrLf & oApp.Tr(Me, 128939614857617569, "Codice valuta non valido per generazione file Abi." & vbCrLf & "Codici valuta consentiti: '0' o '100'.")
						Return False
				End Select
			Else
				strErr &= vbCrLf & oApp.Tr(Me, 128939614921994629, "Codice valuta non valido per generazione file Abi." & vbCrLf & "Codici valuta consentiti: '0' o '100'.")
				Return False
			End If

			strCodiceAssociato = ""
			' The company's VAT number is preferred. Its fiscal code is used only when the VAT
			' field is empty.
			If NTSCStr(dttAnaz.Rows(0).Item("tb_azpiva")) <> "" Then
				strCodiceAssociato = NTSCStr(dttAnaz.Rows(0).Item("tb_azpiva"))
			Else
				strCodiceAssociato = NTSCStr(dttAnaz.Rows(0).Item("tb_azcodf"))
			End If

			' Any existing file with the same name is replaced, not appended to.
			If File.Exists(strNomeFile) Then File.Delete(strNomeFile)
			writer = New StreamWriter(strNomeFile, False)

			If bOldPrefixRiba Then
				strPrefisso = " RB"
			Else
				strPrefisso = " IB"
			End If

			' A distinta number of 42 gives "Dist. 000000042-" (16 characters), so a four-digit
			' year fills the 20 characters exactly. Longer text is cut at 20.
			strRifDistinta = Left(("Dist. " & Format(lDistNum, "000000000")) & "-" & nDistAnno.ToString, 20)

			' Header record fields: the bank reference, left-justified to 5 characters; the bank's
			' ABI, zero-padded from the left to 5; the distinta date as ddMMyy; the 20-character
			' reference; filler; and the currency code.
			writer.WriteLine(strPrefisso & Left(NTSCStr(dttTabbanc.Rows(0).Item("tb_rifriba")) & "     ", 5) & Right("00000" & NTSCStr(dttTabbanc.Rows(0).Item("tb_abi")), 5) & NTSCDate(strDtdist).ToString("ddMMyy") & Left(strRifDistinta & Space(20), 20) & "".PadLeft(6) & "".PadLeft(68) & strCodiceValuta & "".PadLeft(6))

			lNumscad = 1
			lNumeff = 1
			dTotDista = 0
			' Select with no filter returns every row, in the table's current order. That order
			' decides the effect numbers.
			drwScaden = dttScaden.Select
			For i = 0 To drwScaden.Length - 1
				With drwScaden(i)
					'CHECK SCADENZA ANOMALA
					If NTSCInt(.Item("sc_abi")) = 0 Or NTSCInt(.Item("sc_cab")) = 0 Then
						strErr &= vbCrLf & oApp.Tr(Me, 128939605564976464, "Attenzione! Codice ABI e/o CAB mancante per la scadenza al |" & NTSCDate(drwScaden(i).Item("sc_datsca")).ToShortDateString & "| di conto/controp. |" & drwScaden(i).Item("sc_conto").ToString & "/" & drwScaden(i).Item("sc_controp").ToString & "|.")
					End If

					strCCControp = " "
					strNumCC = UCase(NTSCStr(.Item("sc_numcc")))
					' The text after "#" is split off the account number. "123ab#x" becomes
					' "123AB" with "X" split off. A lone "#" leaves the account empty and the
					' one-character field as a space.
					If InStr(strNumCC, "#") > 0 Then
						If InStr(strNumCC, "#") < Len(strNumCC) Then strCCControp = Mid(strNumCC, InStr(strNumCC, "#") + 1, 1)
						If InStr(strNumCC, "#") > 1 Then strNumCC = Left(strNumCC, InStr(strNumCC, "#") - 1) Else strNumCC = ""
					End If

					' Values are written as whole numbers. With nValuta 0, 12.34 becomes 1234,
					' written as "0000000001234". With nValuta 100, sc_impvalda is taken as
					' stored. Any other value cannot reach this point.
					Select Case nValuta
						Case 0
							dImpDare = NTSCDec(drwScaden(i).Item("sc_importoda")) * 100
						Case 100
							dImpDare = NTSCDec(drwScaden(i).Item("sc_impvalda"))
					End Select

					' A debit due date of payment type 1 or 2 with a non-zero counterpart takes
					' its debtor from the counterpart. All other rows use sc_conto. The DESTDIV
					' lookup below follows the same rule.
					If (.Item("sc_tippaga").ToString = "1" Or .Item("sc_tippaga").ToString = "2") And .Item("sc_darave").ToString = "D" And NTSCInt(.Item("sc_controp")) <> 0 Then
						oCldComm.ValCodiceDb(.Item("sc_controp").ToString, strDitta, "ANAGRA", "N", "", dttAnagra, "", "", "")
					Else
						oCldComm.ValCodiceDb(.Item("sc_conto").ToString, strDitta, "ANAGRA", "N", "", dttAnagra, "", "", "")
					End If

					If dttAnagra.Rows.Count > 0 Then
						strRagsoc1 = ConvStrFileAbi(NTSCStr(dttAnagra.Rows(0).Item("an_descr1")))
						strRagsoc2 = ConvStrFileAbi(NTSCStr(dttAnagra.Rows(0).Item("an_descr2")))
						strIndir = ConvStrFileAbi(NTSCStr(dttAnagra.Rows(0).Item("an_indir")))
						strCAP = NTSCStr(dttAnagra.Rows(0).Item("an_cap"))
						strLocal = ConvStrFileAbi(NTSCStr(dttAnagra.Rows(0).Item("an_citta")))
						strSiglaProv = NTSCStr(dttAnagra.Rows(0).Item("an_prov"))
						strCodStatoOrigine = NTSCStr(dttAnagra.Rows(0).Item("an_stato"))
						' By default the VAT number wins and the fiscal code is the fallback. The
						' FileRibaCodFisElsePiva setting reverses that order.
						If Not bCodFisPrimaDiPiva Then
							If NTSCStr(dttAnagra.Rows(0).Item("an_pariva")) <> "" Then
								strPIvaCodFis = NTSCStr(dttAnagra.Rows(0).Item("an_pariva"))
							Else
								strPIvaCodFis = NTSCStr(dttAnagra.Rows(0).Item("an_codfis"))
							End If
						Else
							If NTSCStr(dttAnagra.Rows(0).Item("an_codfis")) <> "" Then
								strPIvaCodFis = NTSCStr(dttAnagra.Rows(0).Item("an_codfis"))
							Else
								strPIvaCodFis = NTSCStr(dttAnagra.Rows(0).Item("an_pariva"))
							End If
						End If

						' A delivery destination replaces the name, address, CAP, town and
						' province, and blanks the second name line and the country. The VAT or
						' fiscal code from the ANAGRA row is kept.
						If NTSCInt(.Item("sc_coddest")) > 0 Then
							If (.Item("sc_tippaga").ToString = "1" Or .Item("sc_tippaga").ToString = "2") And .Item("sc_darave").ToString = "D" And NTSCInt(.Item("sc_controp")) <> 0 Then
								oCldComm.ValCodiceDb(.Item("sc_coddest").ToString, strDitta, "DESTDIV", "N", "", dttDestdiv, .Item("sc_controp").ToString, "", "")
							Else
								oCldComm.ValCodiceDb(.Item("sc_coddest").ToString, strDitta, "DESTDIV", "N", "", dttDestdiv, .Item("sc_conto").ToString, "", "")
							End If
							If dttDestdiv.Rows.Count > 0 Then
								strRagsoc1 = ConvStrFileAbi(NTSCStr(dttDestdiv.Rows(0).Item("dd_nomdest")))
								strRagsoc2 = " "
								strIndir = ConvStrFileAbi(NTSCStr(dttDestdiv.Rows(0).Item("dd_inddest")))
								strCAP = NTSCStr(dttDestdiv.Rows(0).Item("dd_capdest"))
								strLocal = ConvStrFileAbi(NTSCStr(dttDestdiv.Rows(0).Item("dd_locdest")))
								strSiglaProv = NTSCStr(dttDestdiv.Rows(0).Item("dd_prodest"))
								strCodStatoOrigine = " "
							End If
						End If
					Else
						' With no ANAGRA row every debtor field is blank. This triggers the
						' VAT/fiscal code warning below, and the blank CAP is written as zeros.
						strRagsoc1 = ""
						strRagsoc2 = ""
						strIndir = ""
						strCAP = ""
						strLocal = ""
						strSiglaProv = ""
						strCodStatoOrigine = ""
						strPIvaCodFis = ""
					End If

					If NTSCInt(.Item("sc_abi")) = 0 Then
						strErr &= vbCrLf & oApp.Tr(Me, 128238715135798820, "Attenzione: non è stato indicato il codice ABI nella scadenza relativa al conto/contropartita |" & .Item("sc_conto").ToString & "/" & .Item("sc_controp").ToString & "|, partita numero |" & .Item("sc_numpar").ToString & "|, serie |'" & .Item("sc_alfpar").ToString & "'|, anno |" & .Item("sc_annpar").ToString & "|. Il file generato non sarà corretto.")
					End If
					If Trim(strPIvaCodFis) = "" Then
						strErr &= vbCrLf & oApp.Tr(Me, 128939604907767934, "Attenzione: non è stato indicato il codice fiscale/partita IVA sul conto/contropartita |" & .Item("sc_conto").ToString & "/" & .Item("sc_controp").ToString & "|, partita numero |" & .Item("sc_numpar").ToString & "|, serie |'" & .Item("sc_alfpar").ToString & "'|, anno |" & .Item("sc_annpar").ToString & "|. Il file generato non sarà corretto.")
					End If
					If Trim(strCodiceAssociato) = "" Then
						strErr &= vbCrLf & oApp.Tr(Me, 128939604974332564, "Attenzione: non è stato indicato il codice fiscale/partita IVA in anagrafica ditta, relativa alla ditta corrente |" & strDitta & "| . Il file generato non sarà corretto.")
					End If
					' -- Record  14 --
					writer.WriteLine(" 14" & Format(lNumeff, "0000000") & "".PadLeft(12) & NTSCDate(.Item("sc_datsca")).ToString("ddMMyy") & "30000" & Format(dImpDare, "0000000000000") & "-" & Right("00000" & NTSCStr(dttTabbanc.Rows(0).Item("tb_abi")), 5) & Right("00000" & NTSCStr(dttTabbanc.Rows(0).Item("tb_cab")), 5) & Right("".PadLeft(12, "0"c) & dttTabbanc.Rows(0).Item("tb_csbf").ToString, 12) & Right(Format(.Item("sc_abi"), "00000"), 5) & Right(Format(.Item("sc_cab"), "00000"), 5) & Right("".PadLeft(12, "0"c) & strNumCC, 12) & Left(dttTabbanc.Rows(0).Item("tb_rifriba").ToString & "     ", 5) & "4" & Format(.Item("sc_controp"), "0000000000000000") & "".PadLeft(6) & strCodiceValuta)

					' -- Record  20 --
					writer.WriteLine(" 20" & Format(lNumeff, "0000000") & Left(ConvStrFileAbi(dttAnaz.Rows(0).Item("tb_azrags1").ToString) & "".PadLeft(24), 24) & Left(ConvStrFileAbi(dttAnaz.Rows(0).Item("tb_azrags2").ToString) & "".PadLeft(24), 24) & Left(ConvStrFileAbi(dttAnaz.Rows(0).Item("tb_azindir").ToString) & "".PadLeft(24), 24) & Left(ConvStrFileAbi(dttAnaz.Rows(0).Item("tb_azcitta").ToString) & "".PadLeft(24), 24) & "".PadLeft(14))

					' -- Record  30 --
					writer.WriteLine(" 30" & Format(lNumeff, "0000000") & Left(strRagsoc1 & "".PadLeft(30), 30) & Left(strRagsoc2 & "".PadLeft(30), 30) & Left(strPIvaCodFis & "".PadLeft(16), 16) & "".PadLeft(34))


					' -- Record  40 --
					If Not IsNumeric(strCAP) Then
						strErr &= vbCrLf & oApp.Tr(Me, 129307660379297291, "Attenzione: il CAP relativo al Conto/controp. '|" & .Item("sc_conto").ToString & "/" & .Item("sc_controp").ToString & "|' è sbagliato (non è un numero reale). Pertanto sarà generato il file con un CAP a zero.")
						strCAP = "00000"
					Else
						strCAP = strCAP.PadLeft(5, "0"c).Substring(0, 5)
					End If
					writer.WriteLine(" 40" & Format(lNumeff, "0000000") & Left(strIndir & "".PadLeft(30), 30) & Format(Val(strCAP), "00000") & Left(strLocal & "".PadLeft(23), 23) & Left(strSiglaProv & "".PadLeft(2), 2) & Left(ConvStrFileAbi(NTSCStr(.Item("sc_banc1"))) & "".PadLeft(20), 20) & Left(ConvStrFileAbi(NTSCStr(.Item("sc_banc2"))) & "".PadLeft(20), 20) & "".PadLeft(10))

					' A blank document series compares as a single space. If the series' first
					' letter matches the RiapriPartiteRaggPartita setting (default "X", case
					' ignored), record 50 uses the statement wording with "/" and that letter.
					' Otherwise it uses the invoice wording.
					If IIf(Trim(NTSCStr(.Item("sc_alfdoc"))) = "", " ", Left(.Item("sc_alfdoc").ToString, 1)).ToString.ToUpper = strRiapriPartiteRaggPartita.ToUpper Then
						' When invoice references are on and CIG/CUP appending is off, record 50
						' carries the due-date description (80 characters) in place of the
						' document reference.
						If bStampaRiferimentiFatture And Not bAccodaCIGCUPPinDescr Then
							writer.WriteLine(" 50" & Format(lNumeff, "0000000") & Left(NTSCStr(.Item("sc_descr")) & Space(80), 80) & Space(10) & Left(strCodiceAssociato & Space(16), 16) & Space(4))
						Else
							' The CUP/CIG text, or the description after a space, is always padded
							' or cut to 42 characters. This keeps the company code at a fixed
							' position.
							If NTSCStr(.Item("sc_cup")).Trim <> "" Or NTSCStr(.Item("sc_cig")).Trim <> "" Then
								strRiga = " " & oApp.Tr(Me, 130474020661944044, "CUP:") & NTSCStr(.Item("sc_cup")).Trim & " " & oApp.Tr(Me, 130474020682296458, "CIG:") & NTSCStr(.Item("sc_cig")).Trim
								strRiga = strRiga.PadRight(42).Substring(0, 42)
							Else
								If bAccodaCIGCUPPinDescr Then
									strRiga = " " & NTSCStr(.Item("sc_descr")).PadRight(41).Substring(0, 41)
								Else
									strRiga = "".PadLeft(42)
								End If
							End If
							' Right-justifies the document number in its field, so 42 in 5
							' characters is "   42" and 1234567 keeps "34567". The whole setting
							' value follows the "/".
							strRiga = " 50" & Format(lNumeff, "0000000") & strRootDescrizione & Right("".PadLeft(nDimCamponeNumDoc) & CStr(.Item("sc_numdoc")), nDimCamponeNumDoc) & "/" & strRiapriPartiteRaggPartita & " DEL " & NTSCDate(.Item("sc_datdoc")).ToString("dd/MM/yy") & strRiga & "".PadLeft(10) & Left(strCodiceAssociato & "".PadLeft(16), 16) & "".PadLeft(4)
							writer.WriteLine(strRiga)
						End If
					Else
						If NTSCStr(.Item("sc_cup")).Trim <> "" Or NTSCStr(.Item("sc_cig")).Trim <> "" Then
							strRiga = " " & oApp.Tr(Me, 130474020748645217, "CUP:") & NTSCStr(.Item("sc_cup")).Trim & " " & oApp.Tr(Me, 130474020764109574, "CIG:") & NTSCStr(.Item("sc_cig")).Trim
							strRiga = strRiga.PadRight(42).Substring(0, 42)
						Else
							If bAccodaCIGCUPPinDescr Then
								strRiga = " " & NTSCStr(.Item("sc_descr")).PadRight(41).Substring(0, 41)
							Else
								strRiga = "".PadLeft(42)
							End If
						End If
						' The suffix is two spaces for a blank series, or "/" plus the series'
						' first letter. Both are 2 characters, so the layout stays the same.
						strRiga = " 50" & Format(lNumeff, "0000000") & strDescriz & Right("".PadLeft(nDimCamponeNumDoc) & CStr(.Item("sc_numdoc")), nDimCamponeNumDoc) & IIf(Trim(NTSCStr(.Item("sc_alfdoc"))) = "", "  ", "/" & Left(NTSCStr(.Item("sc_alfdoc")), 1)).ToString & " DEL " & NTSCDate(.Item("sc_datdoc")).ToString("dd/MM/yy") & strRiga & "".PadLeft(10) & Left(strCodiceAssociato & "".PadLeft(16), 16) & "".PadLeft(4)
						writer.WriteLine(strRiga)
					End If

					' Record 51 holds the effect number in 10 digits and the company's first name
					' line in 20 characters. Record 70 that follows is filler only.
					writer.WriteLine(" 51" & Format(lNumeff, "0000000") & Format(.Item("sc_numeff"), "0000000000") & Left(ConvStrFileAbi(dttAnaz.Rows(0).Item("tb_azrags1").ToString) & "".PadLeft(20), 20) & "".PadLeft(15) & "".PadLeft(16, "0"c) & "".PadLeft(49))
					writer.WriteLine(" 70" & Format(lNumeff, "0000000") & "".PadLeft(110))

					' The total uses the same whole-number units as the amounts in record 14.
					' lNumscad grows by 7, one for each record written for this due date.
					dTotDista = dTotDista + dImpDare
					lNumscad = lNumscad + 7
					lNumeff = lNumeff + 1

				End With
			Next

			' -- Record Ef --
			writer.WriteLine(" EF" & Left(NTSCStr(dttTabbanc.Rows(0).Item("tb_rifriba")) & "     ", 5) & Right("00000" & NTSCStr(dttTabbanc.Rows(0).Item("tb_abi")), 5) & NTSCDate(strDtdist).ToString("ddMMyy") & Left(strRifDistinta & Space(20), 20) & "".PadLeft(6) & Format(lNumeff - 1, "0000000") & Format(dTotDista, "000000000000000") & "".PadLeft(15, "0"c) & Format(lNumscad + 1, "0000000") & "".PadLeft(24) & strCodiceValuta & "".PadLeft(6))

			' The writer is closed before the copy, so File.Copy reads the complete file.
			writer.Flush()
			writer.Close()

			' strEstensione is reused here as the copy folder. A folder ending in "\" loses that
			' backslash before the join, so a "\\server" share keeps its own. The copy overwrites,
			' and any failure is ignored, which leaves strNomeFile without the copy note.
			strEstensione = oCldComm.GetSettingBusDitt(strDitta, "OPZIONI", ".", ".", "FileABICBICopiaIn", "", " ", "").Trim
			If strEstensione <> "" Then
				Try
					File.Copy(strNomeFile, strEstensione.TrimEnd("\"c) & "\" & strNomeFileAbi, True)
					strNomeFile &= vbCrLf & "e copiato in " & strEstensione.TrimEnd("\"c) & "\" & strNomeFileAbi
				Catch ex As Exception
				End Try
			End If

			Return True
		Catch ex As Exception
			' On failure the writer is closed and the error is rethrown wrapped. Whatever was
			' written before the failure stays in the file.
			If Not writer Is Nothing Then
				writer.Close()
			End If
			Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
		Finally
			' The three tables are emptied whether the call succeeds or fails. Callers must reload
			' them before calling again.
			dttScaden.Clear()
			dttAnaz.Clear()
			dttTabbanc.Clear()
		End Try
    End Function

End Class
