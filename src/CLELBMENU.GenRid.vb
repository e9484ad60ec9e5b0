' Builds a fixed-width RID collection file for one distinta of active due dates. It checks the
' inputs and settings, then loads the company data, the bank of the first due date and the due
' dates. It writes a header record, six records per due date (10, 20, 30, 40, 50 and 70) and a
' closing EF record with the count, the total and the line count. Settings read through oCldComm
' choose the currency letter, the V flag, the file extension, the record 10 variant, the record 50
' wording and an optional copy folder. Stopping errors are appended to strErr with a False result,
' and strNomeFile returns the path written.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Environment
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports SytaVan.CLE__CLDP
Imports SytaVan.CLDBEMENU
Imports SytaVan.CLESTREAM

Partial Public Class CLELBMENU
   Inherits CLE__BASN

   'Generazione procedure TR7 (Riba   , Rid   ) -----------------------------------------------------------------
   Overridable Function GenRid(ByVal strDitta As String, ByVal strOperat As String, ByVal strDtdist As String, ByRef strNomeFile As String, _
                               ByVal strTipoScadenze As String, ByVal strTippaga As String, ByVal nDistAnno As Integer, ByVal lDistNum As Integer, _
                               ByVal strPnint As String, ByVal bPrefissaFileAbiConDitta As Boolean, ByVal bGestRid As Boolean, ByVal bRidCodCLieDeb As Boolean, ByVal bRidCodClieDebTurnoDest As Boolean, ByVal bStampaRiferimentiFatture As Boolean, ByVal strPathFileAbi As String, ByRef strErr As String) As Boolean

      Dim rsDatiDitta As New DataTable
      Dim rsBanc As New DataTable
      Dim rsAnagra As New DataTable
      Dim rsDestDiv As New DataTable
      Dim rsScadenze As New DataTable
      Dim dtrScad() As DataRow = Nothing
      Dim lRighe As Integer = 0, i As Integer = 0
      Dim strFile As String = "", strRagsoc1 As String = ""
      Dim TMsgBox As NTSEventArgs = Nothing
      Dim strTmp As String = "", strRagsoc2 As String = ""
      Dim strCin As String = ""
      Dim strNumCC As String = ""
      Dim nPag As Integer = 0
      Dim swFile As System.IO.StreamWriter = Nothing
      Dim strRifDistinta As String = ""
      Dim dTotalRid As Decimal = 0
      Dim dImpori As Decimal = 0
      Dim strIndir As String = "", strContatt As String = ""
      Dim strCap As String = "", strLocal As String = "", strProv As String = "", strStato As String = ""
      Dim strPIvaCodFis As String = ""
      Dim strValuta As String = ""
      ' Default extension, replaced by the FileABICBIEstensioneFile setting; the variable is later
      ' reused to hold the copy folder read after the file is closed.
      Dim strExtFile As String = ".asc"
      Dim bRidVeloce As Boolean = False
      Dim strRiapriPartiteRaggPartita As String = ""
      Dim bNumDocX9C As Boolean = CBool(oCldComm.GetSettingBusDitt(strDittaCorrente, "OPZIONI", ".", ".", "FileCBInumdoc9Char", "0", " ", "0"))
      ' Widths of the right-aligned document number in the statement and invoice forms of record
      ' 50; longer numbers keep only their rightmost digits because Right cuts from the left.
      Dim nMaxLenRifDoc1 As Integer = 5
      Dim nMaxLenRifDoc2 As Integer = 6
      Dim strRifEstrConto As String = "RIF.ESTR.CONTO N. "
      Dim strRifNsFatt As String = "RIF. NS. FATT. N."
      Dim bRec10CodCliDebZeri As Boolean = False

      Try

         ' The wider document number is balanced by shorter labels, so record 50 keeps its width.
         ' strRifEstrConto loses 4 characters (18 to 14) while its number gains 4 (5 to 9).
         ' strRifNsFatt loses 3 (17 to 14) while its number gains 3 (6 to 9).
         If bNumDocX9C = True Then
            nMaxLenRifDoc1 = 9
            nMaxLenRifDoc2 = 9
            strRifEstrConto = "RF.ES.CONTO N "
            strRifNsFatt = "RIF.NS.FATT.N."
         End If

         ' Single-letter code compared with the first character of sc_alfdoc to choose the record
         ' 50 wording; it defaults to X and is compared ignoring case.
         strRiapriPartiteRaggPartita = oCldComm.GetSettingBusDitt(strDitta, "BSCGINSO", "OPZIONI", ".", "RiapriPartiteRaggPartita", "X", " ", "X")

         bRec10CodCliDebZeri = CBool(oCldComm.GetSettingBus("BSCGINSO", "OPZIONI", ".", "RIDRec10CodCliDebFillWithZeroLeft", "0", " ", "0"))

         ' These checks run before any lookup or file work, so a rejected call creates no file and
         ' only adds a line to strErr.
         If Not IsDate(strDtdist) Then
            strErr &= vbCrLf & oApp.Tr(Me, 130408994623181631, "Data distinta obbligatoria per la generazione dei file RID")
            GenRid = False : Exit Function
         End If

         ' Generation continues only for active due dates (A) with payment type 1, and only when
         ' the RID option passed in is on.
         If Not (strTippaga = "1" And strTipoScadenze = "A" And bGestRid) Then
            strErr &= vbCrLf & oApp.Tr(Me, 130408994600469049, _
                                       "Generazione file RID prevista solo per scadenze ATTIVE con tipo pagamento TRATTA e con apposita opzione di registro di Business abilitata")
            GenRid = False : Exit Function
         End If

         ' rsDatiDitta supplies the creditor's name, address and city for every record 20; its
         ' first row is read without a count check.
         Call oCldComm.ValCodiceDb(strDitta, strDitta, "TABANAZ", "S", "", rsDatiDitta, "", "", "")

         ' Fills rsScadenze with the due dates of the given year and number; on failure this
         ' method returns False without adding text to strErr.
         If Not oCldComm.GetDataScadenDistinta(strDitta, strTippaga, nDistAnno, lDistNum, strPnint, False, rsScadenze) Then
            GenRid = False : Exit Function
         End If

         ' Se non ho selezionato nessuna scadenza esco
         dtrScad = rsScadenze.Select()
         If dtrScad.Length = 0 Then
            strErr &= vbCrLf & oApp.Tr(Me, 128939606187808894, _
                                       "Nessuna scadenza autorizzata")
            GenRid = False : Exit Function
         End If
         If dtrScad.Length > 0 Then
            ' The bank of the first due date is used for the header, every record 10 and the EF
            ' record, so all due dates are written under that one bank.
            Call oCldComm.ValCodiceDb(dtrScad(0).Item("sc_codbanc").ToString, strDitta, "TABBANC", "N", "", rsBanc, "", "", "")
         End If

         strExtFile = oCldComm.GetSettingBusDitt(strDitta, "OPZIONI", ".", ".", "FileABICBIEstensioneFile", ".asc", " ", ".asc")

         'Anteponiamo il codice della ditta per identificare i flussi RID per la specifica ditta
         If bPrefissaFileAbiConDitta Then
            ' Example: lDistNum 42 gives Rid00042.asc, or the company code, an underscore and
            ' Rid00042.asc when prefixing is on; numbers above 99999 simply widen the name.
            strFile = strDitta & "_" & "Rid" & Format(lDistNum, "00000") & strExtFile
         Else
            strFile = "Rid" & Format(lDistNum, "00000") & strExtFile
         End If
         '*   Apre il file
         strNomeFile = strPathFileAbi & strFile

         ' When set, a V is written into the header, every record 10 and the EF record, at the
         ' character just before the currency letter.
         bRidVeloce = CBool(oCldComm.GetSettingBusDitt(strDitta, "BSCGDIST", "OPZIONI", ".", "RidVeloce", "0", " ", "0"))

         If oApp.ValutaCorrente = "EUR" Then
            Select Case Me.nValuta
               Case 0
                  strValuta = "E"
               Case 100
                  strValuta = "I"
               Case Else
                  strErr &= vbCrLf & oApp.Tr(Me, 130408994826378632, _
                                             "Codice valuta non valido per generazione file RID." & vbCrLf & _
                                             "Codici valuta consentiti: '0' o '100'.")
                  GenRid = False : Exit Function
            End Select
         Else
            strErr &= vbCrLf & oApp.Tr(Me, 130408994803982976, _
                                       "Codice valuta non valido per generazione file RID." & vbCrLf & _
                                       "Codici valuta consentiti: '0' o '100'.")
            GenRid = False : Exit Function
         End If

         ' Any earlier file with the same name is removed; the writer then opens the same path in
         ' overwrite mode.
         If File.Exists(strNomeFile) Then File.Delete(strNomeFile)

         swFile = New System.IO.StreamWriter(strNomeFile, False)

         ' Example: number 42 gives Dist. 000000042- followed by the year; a four-digit year makes
         ' exactly 20 characters, and the header and EF pad or cut it to 20.
         strRifDistinta = Left("Dist. " & Format(lDistNum, "000000000") & "-" & nDistAnno.ToString, 20)
         ' Header widths add to 120: 3 + 5 + 5 + 6 + 20 + 6 + 68 + 1 + 6. The substitution below
         ' replaces index 112, the last of the 68 spaces, so the V sits just before the currency
         ' letter at 113.
         strTmp = " IR" & Left(NTSCStr(rsBanc.Rows(0).Item("tb_rifriba")) + "     ", 5) & Right("00000" & NTSCStr(rsBanc.Rows(0).Item("tb_abi")), 5) & _
                  NTSCDate(strDtdist).ToString("ddMMyy") & Left(strRifDistinta + Space(20), 20) & "".PadLeft(6) & "".PadLeft(68) & strValuta & "".PadLeft(6)
         If bRidVeloce Then
            strTmp = strTmp.Substring(0, 112) & "V" & strTmp.Substring(113)
         End If
         swFile.WriteLine(strTmp)
         '* RECORD 20 Beneficiario --------------------------------------
         nPag = 1
         ' lRighe counts the header line, each due date adds six and the EF line is added when
         ' written; nPag numbers due dates from 1 and tags all six of their records.
         lRighe = 1
         dTotalRid = 0
         For i = 0 To dtrScad.Length - 1
            With dtrScad(i)

               ' A missing ABI or CAB only adds a warning; the due date is still written, with
               ' zeros in those fields.
               If NTSCInt(.Item("sc_abi")) = 0 Or NTSCInt(.Item("sc_cab")) = 0 Then
                  strErr &= vbCrLf & oApp.Tr(Me, 128939605798265179, "Attenzione! Codice ABI e/o CAB mancante per la scadenza al |" & NTSCDate(.Item("sc_datsca")).ToShortDateString & "| di conto/controp. |" & .Item("sc_conto").ToString & "/" & .Item("sc_controp").ToString & "|.")
               End If

               ' Example: sc_numcc "12345#x" gives strNumCC "12345" and strCin "X". "#X"
               ' gives an empty strNumCC. A trailing "#" leaves strCin as a space.
               strCin = " " : strNumCC = UCase(NTSCStr(.Item("sc_numcc")))
               If InStr(strNumCC, "#") > 0 Then
                  If InStr(strNumCC, "#") < Len(strNumCC) Then
                     strCin = Mid(strNumCC, InStr(strNumCC, "#") + 1, 1)
                  End If
                  If InStr(strNumCC, "#") > 1 Then
                     strNumCC = Left(strNumCC, InStr(strNumCC, "#") - 1)
                  Else
                     strNumCC = ""
                  End If
               End If
               ' With nValuta 0 the amount becomes cents, so 123.45 gives 12345, written as
               ' 0000000012345 in 13 digits; with 100 sc_impvalda is written unscaled. No other
               ' value reaches this point.
               Select Case Me.nValuta
                  Case 0
                     dImpori = NTSCDec(.Item("sc_importoda")) * 100
                  Case 100
                     dImpori = NTSCDec(.Item("sc_impvalda"))
               End Select

               ' For payment types 1 and 2 on the debit side the customer is the counter-account
               ' sc_controp, otherwise sc_conto; the same choice picks the owner of the alternate
               ' destination below.
               If (.Item("sc_tippaga").ToString = "1" Or .Item("sc_tippaga").ToString = "2") _
                  And .Item("sc_darave").ToString = "D" Then
                  Call oCldComm.ValCodiceDb(.Item("sc_controp").ToString, strDitta, "ANAGRA", "N", "", rsAnagra, "", "", "")
               Else
                  Call oCldComm.ValCodiceDb(.Item("sc_conto").ToString, strDitta, "ANAGRA", "N", "", rsAnagra, "", "", "")
               End If

               If rsAnagra.Rows.Count > 0 Then
                  strRagsoc1 = ConvStrFileAbi(NTSCStr(rsAnagra.Rows(0).Item("an_descr1")))
                  strRagsoc2 = ConvStrFileAbi(NTSCStr(rsAnagra.Rows(0).Item("an_descr2")))
                  strIndir = ConvStrFileAbi(NTSCStr(rsAnagra.Rows(0).Item("an_indir")))
                  strCap = NTSCStr(rsAnagra.Rows(0).Item("an_cap"))
                  strLocal = ConvStrFileAbi(NTSCStr(rsAnagra.Rows(0).Item("an_citta")))
                  strProv = NTSCStr(rsAnagra.Rows(0).Item("an_prov"))
                  strStato = NTSCStr(rsAnagra.Rows(0).Item("an_stato"))
                  strContatt = ConvStrFileAbi(NTSCStr(rsAnagra.Rows(0).Item("an_contatt")))
                  ' The VAT number takes precedence; the tax code is used only when the VAT field
                  ' is blank.
                  If NTSCStr(rsAnagra.Rows(0).Item("an_pariva")) <> "" Then
                     strPIvaCodFis = NTSCStr(rsAnagra.Rows(0).Item("an_pariva"))
                  Else
                     strPIvaCodFis = NTSCStr(rsAnagra.Rows(0).Item("an_codfis"))
                  End If

                  ' A destination that is found replaces name, address, postcode, city and
                  ' province, blanks the second name line and the country, and keeps the contact
                  ' from the customer record.
                  If NTSCInt(.Item("sc_coddest")) > 0 Then
                     If (.Item("sc_tippaga").ToString = "1" Or .Item("sc_tippaga").ToString = "2") _
                         And .Item("sc_darave").ToString = "D" Then
                        Call oCldComm.ValCodiceDb(.Item("sc_coddest").ToString, strDitta, "DESTDIV", "N", "", rsDestDiv, .Item("sc_controp").ToString, "", "")
                     Else
                        Call oCldComm.ValCodiceDb(.Item("sc_coddest").ToString, strDitta, "DESTDIV", "N", "", rsDestDiv, .Item("sc_conto").ToString, "", "")
                     End If

                     If rsDestDiv.Rows.Count > 0 Then
                        strRagsoc1 = ConvStrFileAbi(NTSCStr(rsDestDiv.Rows(0).Item("dd_nomdest")))
                        strRagsoc2 = " "
                        strIndir = ConvStrFileAbi(NTSCStr(rsDestDiv.Rows(0).Item("dd_inddest")))
                        strCap = NTSCStr(rsDestDiv.Rows(0).Item("dd_capdest"))
                        strLocal = ConvStrFileAbi(NTSCStr(rsDestDiv.Rows(0).Item("dd_locdest")))
                        strProv = NTSCStr(rsDestDiv.Rows(0).Item("dd_prodest"))

                        ' Only with RidCFPIdaDestDiv at -1 does the destination's VAT number, or
                        ' failing that its tax code, replace the customer's; if both are blank the
                        ' customer's value stays.
                        If Me.ocldBase.GetSettingBus("BSCGDIST", "OPZIONI", ".", "RidCFPIdaDestDiv", "0", ".", "0") = "-1" Then
                           If NTSCStr(rsDestDiv.Rows(0).Item("dd_pariva")) <> "" Then
                              strPIvaCodFis = NTSCStr(rsDestDiv.Rows(0).Item("dd_pariva"))
                           ElseIf NTSCStr(rsDestDiv.Rows(0).Item("dd_codfis")) <> "" Then
                              strPIvaCodFis = NTSCStr(rsDestDiv.Rows(0).Item("dd_codfis"))
                           End If
                        End If

                        strStato = " "
                     End If
                  End If
               Else
                  ' Without a customer record every text field is emptied, so records 30 and 40 go
                  ' out blank and the postcode check below falls back to 00000 with a warning.
                  strRagsoc1 = "" : strRagsoc2 = "" : strIndir = "" : strCap = "" : strLocal = "" : strProv = "" : strStato = "" : strPIvaCodFis = "" : strContatt = ""
               End If

               ' The layout choice goes in this priority: bRidCodClieDebTurnoDest, then
               ' bRidCodCLieDeb, then the zero-fill setting, then the default. The first two write
               ' tb_csbf left-aligned, the last two right-aligned with leading zeros. All four write
               ' the debtor account strNumCC right-aligned with leading zeros.
               If bRidCodClieDebTurnoDest Then
                  ' Widths add to 120 in every variant. Here the last 16-character field is
                  ' sc_descr padded right with zeros, so AB becomes AB plus fourteen zeros. The
                  ' debtor account keeps its rightmost 12 characters, so 12345 becomes
                  ' 000000012345.
                  strTmp = " 10" & Format(nPag, "0000000") & NTSCDate(.Item("sc_datsca")).ToString("ddMMyy") & "      " & NTSCDate(.Item("sc_datsca")).ToString("ddMMyy") & "50000" & Format(dImpori, "0000000000000") & "-" & Right("00000" & NTSCStr(rsBanc.Rows(0).Item("tb_abi")), 5) & Right("00000" & NTSCStr(rsBanc.Rows(0).Item("tb_cab")), 5) & Left(rsBanc.Rows(0).Item("tb_csbf").ToString + "".PadLeft(12), 12) & _
                        Right("00000" & NTSCStr(.Item("sc_abi")), 5) & Right("00000" & NTSCStr(.Item("sc_cab")), 5) & Right("".PadLeft(16, "0"c) + strNumCC, 12) & Left(rsBanc.Rows(0).Item("tb_rifriba").ToString + "     ", 5) & "4" & Left(NTSCStr(.Item("sc_descr")) & "".PadLeft(16, "0"c), 16) & "".PadLeft(6) & strValuta
               Else
                  If bRidCodCLieDeb Then
                     ' Same layout, but the last 16-character field is the customer's contact,
                     ' padded right with spaces.
                     strTmp = " 10" & Format(nPag, "0000000") & NTSCDate(.Item("sc_datsca")).ToString("ddMMyy") & "      " & NTSCDate(.Item("sc_datsca")).ToString("ddMMyy") & "50000" & Format(dImpori, "0000000000000") & "-" & Right("00000" & NTSCStr(rsBanc.Rows(0).Item("tb_abi")), 5) & Right("00000" & NTSCStr(rsBanc.Rows(0).Item("tb_cab")), 5) & Left(rsBanc.Rows(0).Item("tb_csbf").ToString + "".PadLeft(12), 12) & _
                        Right("00000" & NTSCStr(.Item("sc_abi")), 5) & Right("00000" & NTSCStr(.Item("sc_cab")), 5) & Right("".PadLeft(16, "0"c) + strNumCC, 12) & Left(rsBanc.Rows(0).Item("tb_rifriba").ToString + "     ", 5) & "4" & Left(strContatt & "".PadLeft(16, " "c), 16) & "".PadLeft(6) & strValuta
                  Else

                     If bRec10CodCliDebZeri Then
                        ' The counter-account fills the last field right-aligned in zeros, so 123
                        ' becomes thirteen zeros then 123.
                        strTmp = " 10" & Format(nPag, "0000000") & NTSCDate(.Item("sc_datsca")).ToString("ddMMyy") & "      " & NTSCDate(.Item("sc_datsca")).ToString("ddMMyy") & "50000" & Format(dImpori, "0000000000000") & "-" & Right("00000" & NTSCStr(rsBanc.Rows(0).Item("tb_abi")), 5) & Right("00000" & NTSCStr(rsBanc.Rows(0).Item("tb_cab")), 5) & Right("".PadLeft(12, "0"c) + rsBanc.Rows(0).Item("tb_csbf").ToString, 12) & _
                           Right("00000" & NTSCStr(.Item("sc_abi")), 5) & Right("00000" & NTSCStr(.Item("sc_cab")), 5) & Right("".PadLeft(16, "0"c) + strNumCC, 12) & Left(rsBanc.Rows(0).Item("tb_rifriba").ToString + "     ", 5) & "4" & Right(NTSCStr(.Item("sc_controp")).PadLeft(16, "0"c), 16) & "".PadLeft(6) & strValuta
                     Else
                        ' Default: the counter-account is left-aligned in 16 characters and padded
                        ' with spaces.
                        strTmp = " 10" & Format(nPag, "0000000") & NTSCDate(.Item("sc_datsca")).ToString("ddMMyy") & "      " & NTSCDate(.Item("sc_datsca")).ToString("ddMMyy") & "50000" & Format(dImpori, "0000000000000") & "-" & Right("00000" & NTSCStr(rsBanc.Rows(0).Item("tb_abi")), 5) & Right("00000" & NTSCStr(rsBanc.Rows(0).Item("tb_cab")), 5) & Right("".PadLeft(12, "0"c) + rsBanc.Rows(0).Item("tb_csbf").ToString, 12) & _
                           Right("00000" & NTSCStr(.Item("sc_abi")), 5) & Right("00000" & NTSCStr(.Item("sc_cab")), 5) & Right("".PadLeft(16, "0"c) + strNumCC, 12) & Left(rsBanc.Rows(0).Item("tb_rifriba").ToString + "     ", 5) & "4" & Left(NTSCStr(.Item("sc_controp")) & "".PadLeft(16), 16) & "".PadLeft(6) & strValuta
                     End If

                  End If
               End If
               If bRidVeloce Then
                  ' Index 118 is the last of the six spaces before the currency letter at 119.
                  strTmp = strTmp.Substring(0, 118) & "V" & strTmp.Substring(119)
               End If
               swFile.WriteLine(strTmp)
               ' Record 20 carries the creditor from rsDatiDitta: name, address and city in 30
               ' characters each, then 20 spaces, 120 in all.
               swFile.WriteLine(" 20" & Format(nPag, "0000000") & Left(ConvStrFileAbi(rsDatiDitta.Rows(0).Item("tb_azrags1").ToString) & "".PadLeft(30), 30) & Left(ConvStrFileAbi(rsDatiDitta.Rows(0).Item("tb_azindir").ToString) & "".PadLeft(30), 30) & Left(ConvStrFileAbi(rsDatiDitta.Rows(0).Item("tb_azcitta").ToString) & "".PadLeft(30), 30) & "".PadLeft(20))
               ' Record 30 holds the debtor's two name lines, 30 blank characters and the VAT
               ' number or tax code in 16.
               swFile.WriteLine(" 30" & Format(nPag, "0000000") & Left(strRagsoc1 & "".PadLeft(30), 30) & Left(strRagsoc2 & "".PadLeft(30), 30) & "".PadLeft(30) & Left(strPIvaCodFis & "".PadLeft(16), 16) & "".PadLeft(4))
               ' A non-numeric postcode becomes 00000 with a warning; a numeric one is left-padded
               ' with zeros and cut to five, so 123 becomes 00123 and 1234567 becomes 12345.
               If Not IsNumeric(strCap) Then
                  strErr &= vbCrLf & oApp.Tr(Me, 129973853643801964, "Attenzione: il CAP relativo al Conto/controp. '|" & .Item("sc_conto").ToString & "/" & .Item("sc_controp").ToString & "|' è sbagliato (non è un numero reale). Pertanto sarà generato il file con un CAP a zero.")
                  strCap = "00000"
               Else
                  strCap = strCap.PadLeft(5, "0"c).Substring(0, 5)
               End If
               swFile.WriteLine(" 40" & Format(nPag, "0000000") & Left(strIndir & "".PadLeft(30), 30) & Format(Val(strCap), "00000") & Left(strLocal & "".PadLeft(23), 23) & Left(strProv & "".PadLeft(2), 2) & "".PadLeft(50))
               ' The first letter of sc_alfdoc, or a space when blank, is compared ignoring case
               ' with the reopen setting; a match gives the statement wording, otherwise the
               ' invoice wording.
               If IIf(Trim(NTSCStr(.Item("sc_alfdoc"))) = "", " ", Left(.Item("sc_alfdoc").ToString, 1)).ToString.ToUpper = strRiapriPartiteRaggPartita.ToUpper Then

                  If bStampaRiferimentiFatture Then
                     ' With invoice references requested, sc_descr fills 40 characters followed by
                     ' 70 spaces.
                     swFile.WriteLine(" 50" & Format(nPag, "0000000") & Left(NTSCStr(.Item("sc_descr")) & Space(40), 40) & Space(40) & Space(30))
                  Else
                     ' Example: document number 123 at width 5 gives two spaces then 123; the
                     ' setting value follows the slash and the document date is written dd/MM/yy.
                     swFile.WriteLine(" 50" & Format(nPag, "0000000") & strRifEstrConto & Right("".PadLeft(nMaxLenRifDoc1) & CStr(.Item("sc_numdoc")), nMaxLenRifDoc1) & "/" & strRiapriPartiteRaggPartita & " DEL " & NTSCDate(.Item("sc_datdoc")).ToString("dd/MM/yy") & "".PadLeft(52) & "".PadLeft(20))
                  End If

               Else
                  ' A non-zero counter-account is appended after C: as nine zero-padded digits,
                  ' taking 12 of the 52 trailing blanks so the line length matches the variant
                  ' below.
                  If Not (NTSCInt(.Item("sc_controp")) = 0) Then
                     swFile.WriteLine(" 50" & Format(nPag, "0000000") & strRifNsFatt & Right("".PadLeft(nMaxLenRifDoc2) & CStr(.Item("sc_numdoc")), nMaxLenRifDoc2) & IIf(Trim(NTSCStr(.Item("sc_alfdoc"))) = "", "  ", "/" & Left(.Item("sc_alfdoc").ToString, 1)).ToString & " DEL " & NTSCDate(.Item("sc_datdoc")).ToString("dd/MM/yy") & " C:" & Right("".PadLeft(9, "0"c) & NTSCStr(.Item("sc_controp")), 9) & "".PadLeft(40) & "".PadLeft(20))
                  Else
                     swFile.WriteLine(" 50" & Format(nPag, "0000000") & strRifNsFatt & Right("".PadLeft(nMaxLenRifDoc2) & CStr(.Item("sc_numdoc")), nMaxLenRifDoc2) & IIf(Trim(NTSCStr(.Item("sc_alfdoc"))) = "", "  ", "/" & Left(.Item("sc_alfdoc").ToString, 1)).ToString & " DEL " & NTSCDate(.Item("sc_datdoc")).ToString("dd/MM/yy") & "".PadLeft(52) & "".PadLeft(20))
                  End If
               End If

               ' Record 70 holds only its type and number, followed by blanks.
               swFile.WriteLine(" 70" & Format(nPag, "0000000") & "".PadLeft(15) & "".PadLeft(69) & "".PadLeft(3, " "c) & "".PadLeft(23))

               ' dImpori is already scaled, so the total is in the same units as the record 10
               ' amounts.
               dTotalRid = dTotalRid + dImpori
               lRighe = lRighe + 6
               nPag = nPag + 1
            End With
         Next
         ' EF repeats the header key and adds the number of due dates (nPag - 1), the 15-digit
         ' total and the line count including itself. Example: two due dates give 2, the sum of
         ' both amounts and 13 + 1 = 14 lines.
         strTmp = " EF" & Left(NTSCStr(rsBanc.Rows(0).Item("tb_rifriba")) + "     ", 5) & Right("00000" & NTSCStr(rsBanc.Rows(0).Item("tb_abi")), 5) & NTSCDate(strDtdist).ToString("ddMMyy") & Left(strRifDistinta + Space(20), 20) & "".PadLeft(6) & Format(nPag - 1, "0000000") & Format(dTotalRid, "000000000000000") & "".PadLeft(15, "0"c) & Format(lRighe + 1, "0000000") & "".PadLeft(24) & strValuta & "".PadLeft(6)
         If bRidVeloce Then
            strTmp = strTmp.Substring(0, 112) & "V" & strTmp.Substring(113)
         End If
         swFile.WriteLine(strTmp)
         ' The file is complete and closed before the optional copy below.
         swFile.Flush()
         swFile.Close()

         ' Optional copy folder; a trailing backslash is trimmed before one is added, so both
         ' forms give the same target.
         strExtFile = oCldComm.GetSettingBusDitt(strDitta, "OPZIONI", ".", ".", "FileABICBICopiaIn", "", " ", "").Trim

         If Not strExtFile = "" Then
            Try
               ' The copy overwrites an existing file; if it throws, nothing is reported,
               ' strNomeFile keeps only the original path and the function still returns True.
               File.Copy(strNomeFile, strExtFile.TrimEnd("\"c) & "\" & strFile, True)
               strNomeFile &= ControlChars.NewLine & "e copiato in " & strExtFile.TrimEnd("\"c) & "\" & strFile
            Catch ex As Exception

            End Try
         End If

         Return True

      Catch ex As Exception
         ' Closing the writer releases the partly written file, which stays on disk.
         If Not swFile Is Nothing Then
            swFile.Close()
         End If
         ' The error is rethrown wrapped, so callers see an exception rather than a False result.
         Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Finally
         ' The tables are cleared on every exit path, including the early returns.
         rsScadenze.Clear()
         rsDatiDitta.Clear()
         rsBanc.Clear()
      End Try
   End Function

End Class
