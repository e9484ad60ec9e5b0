' Builds SEPA credit-transfer XML files for a payment batch and writes one file per requested
' execution date. GenAbiBonifSepa first checks the currency and the ordering bank's data. It then
' groups the due items (scadenze) by date and, for each date, streams the header, the ordering
' party and one transaction per item into a StringBuilder. The transaction count and the control
' sum are known only after the loop, so the header holds placeholder tokens that are replaced
' before the text is written to disk. The foreign mode (bBonifEst) loads its own items and bank,
' and reads the beneficiary IBAN whole; the domestic mode composes the IBAN from its parts.
Option Strict Off
Option Explicit On

Imports System.Text

Partial Public Class CLELBMENU
    Inherits CLE__BASN

    ''' <summary>
    ''' Returns True once every per-date file is written; strNomeFileOut then lists each path
    ''' produced. Returns False when a precondition fails, with the reason appended to strErr, or
    ''' when a helper call reports failure. Problems found in single items are only appended to
    ''' strErr as warnings, and the file is still produced. Runtime errors are rethrown wrapped
    ''' rather than turned into False.
    ''' </summary>
    Public Overridable Function GenAbiBonifSepa(ByVal strDitta As String, ByVal strOperat As String, ByVal strDtdist As String, ByVal strDtvalbon As String, ByRef strNomeFileOut As String, _
                                      ByVal strTipoScadenze As String, ByVal strTippaga As String, _
                                    ByVal nDistAnno As Integer, ByVal lDistNum As Integer, ByVal strPnint As String, ByVal bPrefissaFileAbiConDitta As Boolean, ByVal bRaggruppaBonificiForn As Boolean, _
                                    ByRef dttAnaz As DataTable, ByRef dttTabbanc As DataTable, ByRef dttScaden As DataTable, ByVal strPathFileAbi As String, ByVal bBonifEst As Boolean, ByRef strErr As String) As Boolean


        ' Name of the current file without its folder; it is reused for the optional copy into a
        ' second folder.
        Dim strNomeFileXml As String = ""

        'variabili nuova gestione xml 30/09/2022
        Dim dtrRighe() As DataRow = Nothing
        Dim bAccodaCIGCUPPinDescr As Boolean = False
        ' Progressive number of the transaction inside the current file; it forms the suffix of
        ' InstrId and EndToEndId.
        Dim nProgrRec As Integer = 0
        Dim strCausale As String = ""
        Dim sbXml As New System.Text.StringBuilder
        Dim strContenutoFile As String = ""
        Dim swrWriterFileAbi As System.IO.StreamWriter = Nothing
        Dim strNomeFileBigliett As String = ""
        Dim strNomeFileCompleto As String = ""
        Dim strPIVAAzie As String = ""
        Dim strIbanOrd As String = ""
        Dim strNumContoBenef As String = ""
        Dim strBenefRagsoc1 As String = ""
        Dim strBenefRagsoc2 As String = ""
        Dim strBenefIndir As String = ""
        Dim strBenefCap As String = ""
        Dim strBenefCitta As String = ""
        Dim strBenefProv As String = ""
        Dim strBenefStato As String = ""
        Dim strIBAN As String = ""
        Dim strCinBenef As String = ""
        Dim nCont As Integer = 0

        ' Count and sum of the current file's transactions, substituted into the header
        ' placeholders after the item loop.
        Dim nContDisp As Integer = 0
        Dim decTotDisp As Decimal = 0
        ' Message id for the current file. It is declared outside the date loop on purpose, so the
        ' next iteration can compare against the previous value and wait for a different one.
        Dim strNumeroApplic As String = ""

        Dim dttAnagra As New DataTable
        ' Holds one row per execution date to process, with a single sc_datsca column; each row
        ' yields one XML file.
        Dim dttData_SCA = New DataTable
        Dim clsGroupByDTTDataBon = New CLEGROUPBY
        ' Alternate-destination record of the beneficiary, used to override name and address when
        ' the item points to one.
        Dim dttDestDiv As New DataTable
        ' Scratch table shared by the country-code lookups and the grouped-reference query; it is
        ' cleared around each use so stale rows never leak between them.
        Dim dttPaese As New DataTable

        'carica parametri utente
        Dim bFileCBInumdoc9Char As Boolean = oCldComm.GetSettingBusDitt(strDittaCorrente, "OPZIONI", ".", ".", "FileCBInumdoc9Char", "0", " ", "0")
        ' Fixed opening of the remittance text; the setting read just above swaps it for a compact
        ' form.
        Dim strPrefCausDoc As String = "RIF. VS. FATT. N. "
        Dim nLenghtNumDocCausale As Integer = 5

        Try
            ' In foreign mode the caller's tables are replaced with fresh instances and filled
            ' here. In domestic mode the caller must pass dttScaden and dttTabbanc already loaded,
            ' since row 0 of the bank table is read unconditionally later.
            If bBonifEst = True Then
                dttScaden = New DataTable
                dttTabbanc = New DataTable
                dttAnaz = New DataTable
            End If
            If bFileCBInumdoc9Char = True Then
                nLenghtNumDocCausale = 9
                strPrefCausDoc = "RIF.VS.FAT.N. "
            End If

            ' The batch date is mandatory. Without it nothing is generated, and the message is
            ' appended to any text already in strErr.
            If IsDate(strDtdist) = False Then
                GenAbiBonifSepa = False
                strErr = strErr & vbCrLf & (oApp.Tr(Me, 130220861969773973, "Data distinta obbligatoria per la generazione dei file BONIFICO SEPA"))
                Exit Function
            End If

            ' SEPA output requires both the application currency to be EUR and nValuta to be zero.
            ' Either mismatch stops generation with the same message.
            If oApp.ValutaCorrente = "EUR" Then
                If nValuta = 0 Then

                Else
                    GenAbiBonifSepa = False
                    strErr = strErr & vbCrLf & (oApp.Tr(Me, 128939605192933309, "I bonifici secondo il tracciato SEPA possono essere realizzati solo con valuta EURO"))
                    Exit Function
                End If

            Else
                GenAbiBonifSepa = False
                strErr = strErr & vbCrLf & (oApp.Tr(Me, 130220863073083746, "I bonifici secondo il tracciato SEPA possono essere realizzati solo con valuta EURO"))
                Exit Function
            End If


            ' Loads the company record. Row 0 supplies the ordering party's name, address, country
            ' and VAT or tax code for every file.
            oCldComm.ValCodiceDb(strDitta, strDitta, "TABANAZ", "S", , dttAnaz)

            If bBonifEst = True Then
                ' Loads the batch's items; a False from the helper is returned as is, with no
                ' message added here.
                If oCldComm.GetDataScadenDistinta(strDitta, strTippaga, nDistAnno, lDistNum, strPnint, bRaggruppaBonificiForn, dttScaden) = False Then
                    Return False
                End If
                If dttScaden.Rows.Count = 0 Then
                    GenAbiBonifSepa = False
                    strErr = strErr & vbCrLf & (oApp.Tr(Me, 128939606065929994, "Nessuna scadenza autorizzata"))
                    Exit Function
                End If
                ' The presenting bank is taken from the first item, so all files of a foreign
                ' batch use that one bank's data.
                oCldComm.ValCodiceDb(dttScaden.Rows(0).Item("sc_codbanc").ToString, strDitta, "TABBANC", "N", , dttTabbanc)
            Else
                ' Read only on the domestic path. It decides whether an item's free description is
                ' appended when it has neither CUP nor CIG.
                bAccodaCIGCUPPinDescr = ocldBase.GetSettingBus("BSCGDIST", "OPZIONI", ".", "AccodaCIGCUPPinDescr", "0", " ", "0")
            End If


            ' With an explicit value date, one single-row table makes one file that contains all
            ' items. Otherwise the items are grouped by sc_datsca: three items due on two distinct
            ' dates give two rows, hence two files.
            If (strDtvalbon <> "") Then
                dttData_SCA.Columns.Add("sc_datsca", GetType(Date))
                dttData_SCA.Rows.Add(CLN__STD.NTSCDate(strDtvalbon))
            Else
                ' A Nothing argument also lands in this branch, because VB compares Nothing equal
                ' to an empty string; the assignment turns it into a real empty string for later
                ' checks.
                strDtvalbon = ""
                If clsGroupByDTTDataBon.NTSGroupBy(dttScaden, dttData_SCA, "sc_datsca", "", "sc_datsca") = False Then Return False
            End If


            ' The ordering bank must carry a CUC code, which is later written as the initiating
            ' party's identifier.
            If CLN__STD.NTSCStr(dttTabbanc.Rows(0)("tb_codcuc")).Trim = "" Then
                GenAbiBonifSepa = False
                strErr = strErr & vbCrLf & (oApp.Tr(Me, 130220875860154569, "Nella tabella BANCHE della banca di presentazione BONIFICO non è stato indicato il codice CUC"))
                Exit Function
            End If
            ' Together, these prefix checks require exactly four characters beginning with IT or
            ' SM, the same layout the ordering IBAN is built from.
            If CLN__STD.NTSCStr(dttTabbanc.Rows(0)("tb_prefiban")) = "" Then
                GenAbiBonifSepa = False
                strErr = strErr & vbCrLf & (oApp.Tr(Me, 130221475883276220, "Non è indicato il 'prefisso IBAN' nel cod. ns. banca |" + dttTabbanc.Rows(0).Item("tb_codbanc").ToString + "|"))
                Exit Function
            End If
            If Len(CLN__STD.NTSCStr(dttTabbanc.Rows(0)("tb_prefiban"))) <> 4 Then
                GenAbiBonifSepa = False
                strErr = strErr & vbCrLf & (oApp.Tr(Me, 130221475857604896, "Il 'prefisso IBAN' nel cod. ns. banca |" + dttTabbanc.Rows(0).Item("tb_codbanc").ToString + "| deve essere di 4 caratteri"))
                Exit Function
            End If
            If Left(CLN__STD.NTSCStr(dttTabbanc.Rows(0)("tb_prefiban")), 2) <> "IT" And Left(CLN__STD.NTSCStr(dttTabbanc.Rows(0)("tb_prefiban")), 2) <> "SM" Then
                GenAbiBonifSepa = False
                strErr = strErr & vbCrLf & (oApp.Tr(Me, 130221475832398898, "Il 'prefisso IBAN' nel cod. ns. banca |" + dttTabbanc.Rows(0).Item("tb_codbanc").ToString + "| deve iniziare con i caratteri IT o SM."))
                Exit Function
            End If

            If CLN__STD.NTSCStr(dttTabbanc.Rows(0)("tb_cin")) = "" Then
                GenAbiBonifSepa = False
                strErr = strErr & vbCrLf & (oApp.Tr(Me, 130221475801273691, "Non è indicato il 'CIN' nel cod. ns. banca |" + dttTabbanc.Rows(0).Item("tb_codbanc").ToString + "|"))
                Exit Function
            End If

            ' ABI and CAB are stored as integers, so zero means missing; they are left-padded to
            ' five digits when the IBAN is composed.
            If CLN__STD.NTSCInt(dttTabbanc.Rows(0)("tb_abi")) = 0 Then
                GenAbiBonifSepa = False
                strErr = strErr & vbCrLf & (oApp.Tr(Me, 130221475781829731, "Non è indicato il cod. 'ABI banca' nel cod. ns. banca |" + dttTabbanc.Rows(0).Item("tb_codbanc").ToString + "|"))
                Exit Function
            End If
            If CLN__STD.NTSCInt(dttTabbanc.Rows(0)("tb_cab")) = 0 Then
                GenAbiBonifSepa = False
                strErr = strErr & vbCrLf & (oApp.Tr(Me, 130221475764388903, "Non è indicato il cod. 'CAB filiale' nel cod. ns. banca |" + dttTabbanc.Rows(0).Item("tb_codbanc").ToString + "|"))
                Exit Function
            End If
            ' The account number is trimmed before the emptiness check, so an all-blank field
            ' counts as missing.
            If Trim(CLN__STD.NTSCStr(dttTabbanc.Rows(0)("tb_csbf"))) = "" Then
                GenAbiBonifSepa = False
                strErr = strErr & vbCrLf & (oApp.Tr(Me, 130221475747748734, "Non è indicato il 'N° C/C' nel cod. ns. banca |" + dttTabbanc.Rows(0).Item("tb_codbanc").ToString + "|"))
                Exit Function
            End If


            ' Ordering IBAN = 4-character prefix + CIN + ABI and CAB as five digits each + account
            ' as twelve digits. For example, ABI 3069 becomes 03069 and account 1234 becomes
            ' 000000001234. Right() keeps the last twelve characters, so a longer account loses
            ' its leading characters.
            strIbanOrd = CLN__STD.NTSCStr(dttTabbanc.Rows(0).Item("tb_prefiban")) + CLN__STD.NTSCStr(dttTabbanc.Rows(0).Item("tb_cin")) + Right("00000" & CLN__STD.NTSCInt(dttTabbanc.Rows(0).Item("tb_abi")), 5) + Right("00000" & CLN__STD.NTSCInt(dttTabbanc.Rows(0).Item("tb_cab")), 5) + Right("000000000000" + Trim(CLN__STD.NTSCStr(dttTabbanc.Rows(0).Item("tb_csbf"))), 12)
            strPIVAAzie = ""
            ' The VAT number is preferred, and the tax code is used only when the VAT field is
            ' empty.
            If CLN__STD.NTSCStr(dttAnaz.Rows(0).Item("tb_azpiva")) <> "" Then
                strPIVAAzie = CLN__STD.NTSCStr(dttAnaz.Rows(0).Item("tb_azpiva"))
            Else
                strPIVAAzie = CLN__STD.NTSCStr(dttAnaz.Rows(0).Item("tb_azcodf"))
            End If


            ' Builder, counters and total are reset for each value date, so each file counts
            ' and sums only its own rows. The id is kept, so the next file waits for a new one.
            For Each drRowDtBon As DataRow In dttData_SCA.Rows

                ' A new builder per date keeps files independent; reusing the old one would carry
                ' the previous file's XML into the next.
                sbXml = New System.Text.StringBuilder
                strContenutoFile = ""
                nProgrRec = 0
                nContDisp = 0
                decTotDisp = 0

                If strDtvalbon <> "" Then
                    ' With an explicit value date the empty filter selects every item. Otherwise
                    ' only the items due on this group's date are taken, using the date formatted
                    ' for the query by CDataSQL.
                    dtrRighe = dttScaden.Select("")
                Else
                    dtrRighe = dttScaden.Select("sc_datsca = " & CLN__STD.CDataSQL(CLN__STD.NTSCDate(drRowDtBon.Item("sc_datsca"))))
                End If


                ' The id is the company code cut to eight characters and trimmed, plus a
                ' yyMMddHHmmss stamp. For example, code AB gives "AB" followed by twelve digits.
                ' Its resolution is one second, so this polls every 100 ms until the stamp differs
                ' from the previous file's. On the first file the previous id is empty, so there
                ' is no wait.
                While strNumeroApplic = strDitta.PadRight(10).Substring(0, 8).Trim + System.DateTime.Now.ToString("yyMMddHHmmss")
                    System.Threading.Thread.Sleep(100)
                End While

                strNumeroApplic = strDitta.PadRight(10).Substring(0, 8).Trim + System.DateTime.Now.ToString("yyMMddHHmmss")
                ' The declared UTF-8 matches the StreamWriter used below, whose default encoding
                ' is UTF-8.
                sbXml.Append("<?xml version=""1.0"" encoding=""UTF-8""?>" + vbCrLf)
                sbXml.Append("<CBIBdyPaymentRequest xmlns=""urn:CBI:xsd:CBIBdyPaymentRequest.00.04.00"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:PMRQ=""urn:CBI:xsd:CBIPaymentRequest.00.04.00"">" + vbCrLf)

                sbXml.Append("<CBIEnvelPaymentRequest>" + vbCrLf)
                'inizio file
                sbXml.Append("<CBIPaymentRequest>" + vbCrLf)
                ' Gruppo di intestazione
                sbXml.Append("<PMRQ:GrpHdr xmlns:PMRQ=""urn:CBI:xsd:CBIPaymentRequest.00.04.00"">" + vbCrLf)
                ' Identificazione messaggio D.U.I. N.C.
                sbXml.Append(" <PMRQ:MsgId>" + strNumeroApplic + "</PMRQ:MsgId>" + vbCrLf)
                'Data e Ora della creazione corrente
                sbXml.Append(" <PMRQ:CreDtTm>" + System.DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss").Replace(".", ":") + "</PMRQ:CreDtTm>" + vbCrLf)
                ' Numero di transazioni relative al lotto BONIFICO
                sbXml.Append(" <PMRQ:NbOfTxs>°NUM_DISP°</PMRQ:NbOfTxs>" + vbCrLf)
                ' Importo totale autorizzazioni di pagamento
                sbXml.Append(" <PMRQ:CtrlSum>°TOT_DISP°</PMRQ:CtrlSum>" + vbCrLf)
                ' Nome commerciale dell'"Committente del bonifico"
                sbXml.Append(" <PMRQ:InitgPty>" + vbCrLf)
                ' The two name parts are joined, cut to 70 characters and trimmed. If the second
                ' part is empty, the joining space is dropped by Trim, and a 90-character name
                ' keeps only its first 70.
                sbXml.Append("  <PMRQ:Nm>" + (ConvStrFileAbi(CLN__STD.NTSCStr(dttAnaz.Rows(0).Item("tb_azrags1"))) + " " + ConvStrFileAbi(CLN__STD.NTSCStr(dttAnaz.Rows(0).Item("tb_azrags2")))).PadRight(70).Substring(0, 70).Trim + "</PMRQ:Nm>" + vbCrLf)
                ' Identificazione ente creditore (codice CUC "rilasciato da plurimandatarie per SDD")
                sbXml.Append("  <PMRQ:Id>" + vbCrLf)
                sbXml.Append("   <PMRQ:OrgId>" + vbCrLf)
                sbXml.Append("    <PMRQ:Othr>" + vbCrLf)
                ' The CUC checked earlier is the organisation identifier, with CBI as issuer.
                sbXml.Append("     <PMRQ:Id>" + CLN__STD.NTSCStr(dttTabbanc.Rows(0).Item("tb_codcuc")).Trim + "</PMRQ:Id>" + vbCrLf)
                sbXml.Append("     <PMRQ:Issr>CBI</PMRQ:Issr>" + vbCrLf)
                sbXml.Append("    </PMRQ:Othr>" + vbCrLf)
                sbXml.Append("   </PMRQ:OrgId>" + vbCrLf)
                sbXml.Append("  </PMRQ:Id>" + vbCrLf)
                sbXml.Append(" </PMRQ:InitgPty>" + vbCrLf)
                sbXml.Append("</PMRQ:GrpHdr>" + vbCrLf)
                'Dati relativi alla transazione di bonifico
                sbXml.Append("<PMRQ:PmtInf xmlns:PMRQ=""urn:CBI:xsd:CBIPaymentRequest.00.04.00"">" + vbCrLf)
                ' Identificazione Messaggio 
                sbXml.Append(" <PMRQ:PmtInfId>" + strNumeroApplic + "</PMRQ:PmtInfId>" + vbCrLf)
                ' Modalita' di pagamento
                sbXml.Append(" <PMRQ:PmtMtd>TRA</PMRQ:PmtMtd>" + vbCrLf)
                ' Per il parametro BtchBookg di tipo Boolean, settato a "true" rappresenta il fatto che l’ordinante richiede una singola registrazione contabile per una singola operazione mentre il valore "false" rappresenta il fatto che l’ordinante richiede una singola registrazione contabile per ogni singola operazione
                sbXml.Append(" <PMRQ:BtchBookg>true</PMRQ:BtchBookg>" + vbCrLf)
                sbXml.Append(" <PMRQ:PmtTpInf>" + vbCrLf)
                sbXml.Append("  <PMRQ:SvcLvl>" + vbCrLf)
                sbXml.Append("   <PMRQ:Cd>SEPA</PMRQ:Cd>" + vbCrLf)
                sbXml.Append("  </PMRQ:SvcLvl>" + vbTab + vbCrLf)
                sbXml.Append(" </PMRQ:PmtTpInf>" + vbCrLf)
                ' The execution date comes from the explicit value date when present, otherwise
                ' from this group's due date, written in ISO yyyy-MM-dd form.
                If (strDtvalbon <> "") Then
                    sbXml.Append(" <PMRQ:ReqdExctnDt>" + CLN__STD.NTSCDate(strDtvalbon).ToString("yyyy-MM-dd") + "</PMRQ:ReqdExctnDt>" + vbCrLf)
                Else
                    sbXml.Append(" <PMRQ:ReqdExctnDt>" + CLN__STD.NTSCDate(drRowDtBon.Item("sc_datsca")).ToString("yyyy-MM-dd") + "</PMRQ:ReqdExctnDt>" + vbCrLf)
                End If
                ' Informazioni commerciali dell'ordinante / ( Ragione sociale - indirizzo completo - CF ) 
                sbXml.Append(" <PMRQ:Dbtr>" + vbCrLf)
                sbXml.Append("  <PMRQ:Nm>" + (ConvStrFileAbi(CLN__STD.NTSCStr(dttAnaz.Rows(0).Item("tb_azrags1"))) + " " + ConvStrFileAbi(CLN__STD.NTSCStr(dttAnaz.Rows(0).Item("tb_azrags2")))).PadRight(70).Substring(0, 70).Trim + "</PMRQ:Nm>" + vbCrLf)
                sbXml.Append("  <PMRQ:PstlAdr>" + vbCrLf)
                'alternativa 1 campo libero 140
                'alternativa 2 campi strutturati
                If CLN__STD.NTSCStr(dttAnaz.Rows(0).Item("tb_azstato")) = "IT" Or CLN__STD.NTSCStr(dttAnaz.Rows(0).Item("tb_azstato")).Trim = "I" Or CLN__STD.NTSCStr(dttAnaz.Rows(0).Item("tb_azstato")).Trim = "" Then
                    sbXml.Append("   <PMRQ:Ctry>IT</PMRQ:Ctry>" + vbCrLf)
                ElseIf CLN__STD.NTSCStr(dttAnaz.Rows(0).Item("tb_azstato")) = "RSM" Then
                    sbXml.Append("   <PMRQ:Ctry>SM</PMRQ:Ctry>" + vbCrLf)
                Else
                    sbXml.Append("   <PMRQ:Ctry>" + CLN__STD.NTSCStr(dttAnaz.Rows(0).Item("tb_azstato")) + "</PMRQ:Ctry>" + vbCrLf)
                End If
                sbXml.Append("   <PMRQ:AdrLine>" + ConvStrFileAbi(CLN__STD.NTSCStr(dttAnaz.Rows(0).Item("tb_azindir"))).Trim() + "</PMRQ:AdrLine>" + vbCrLf)
                ' Postcode, city and province are joined and capped at 70 characters, like the
                ' name.
                sbXml.Append("   <PMRQ:AdrLine>" + (CLN__STD.NTSCStr(dttAnaz.Rows(0).Item("tb_azcap")) + " " + ConvStrFileAbi(CLN__STD.NTSCStr(dttAnaz.Rows(0).Item("tb_azcitta"))) + " " + ConvStrFileAbi(CLN__STD.NTSCStr(dttAnaz.Rows(0).Item("tb_azprov")))).PadRight(70).Substring(0, 70).Trim() + "</PMRQ:AdrLine>" + vbCrLf)
                sbXml.Append("  </PMRQ:PstlAdr>" + vbCrLf)
                sbXml.Append(" </PMRQ:Dbtr>" + vbCrLf)
                sbXml.Append(" <PMRQ:DbtrAcct>" + vbCrLf)
                sbXml.Append("  <PMRQ:Id>" + vbCrLf)
                sbXml.Append("   <PMRQ:IBAN>" + strIbanOrd.Trim + "</PMRQ:IBAN>" + vbCrLf)
                sbXml.Append("  </PMRQ:Id>" + vbCrLf)
                sbXml.Append(" </PMRQ:DbtrAcct>" + vbCrLf)
                sbXml.Append(" <PMRQ:DbtrAgt>" + vbCrLf)
                sbXml.Append("  <PMRQ:FinInstnId>" + vbCrLf)
                sbXml.Append("   <PMRQ:BIC>" + CLN__STD.NTSCStr(dttTabbanc.Rows(0).Item("tb_swift")).Trim + "</PMRQ:BIC>" + vbCrLf)
                sbXml.Append("   <PMRQ:ClrSysMmbId>" + vbCrLf)
                ' The ABI is repeated as the clearing-system member id, padded to five digits as
                ' in the IBAN.
                sbXml.Append("    <PMRQ:MmbId>" + Right("00000" & CLN__STD.NTSCInt(dttTabbanc.Rows(0).Item("tb_abi")), 5) + "</PMRQ:MmbId>" + vbCrLf)
                sbXml.Append("   </PMRQ:ClrSysMmbId>" + vbCrLf)
                sbXml.Append("  </PMRQ:FinInstnId>" + vbCrLf)
                sbXml.Append(" </PMRQ:DbtrAgt>" + vbCrLf)
                sbXml.Append(" <PMRQ:ChrgBr>SLEV</PMRQ:ChrgBr>" + vbCrLf)

                ' Each selected item becomes exactly one transaction. The beneficiary variables
                ' are reassigned for every item, so no values carry over from the previous one.
                For nCont = 0 To dtrRighe.Length - 1

                    ' In foreign mode the IBAN is used exactly as stored. A blank one only
                    ' produces a warning, and an empty IBAN element is then written.
                    If bBonifEst = True Then
                        strIBAN = CLN__STD.NTSCStr(dtrRighe(nCont).Item("sc_iban"))
                        If Trim(strIBAN) = "" Then
                            strErr = strErr & vbCrLf & oApp.Tr(Me, 130408994300646531, "Attenzione: codice IBAN beneficiario (ossia il campo 'IBAN estero') non indicato per la scadenza: |" + dtrRighe(nCont).Item("sc_conto").ToString + "| - |" + dtrRighe(nCont).Item("sc_annpar").ToString + "| - |" + dtrRighe(nCont).Item("sc_alfpar").ToString + "| - |" + dtrRighe(nCont).Item("sc_numpar").ToString + "| - |" + dtrRighe(nCont).Item("sc_numrata").ToString + "|.Si procedere comunque.")
                        End If
                    Else

                        ' From here on every check only appends a warning to strErr; the item is
                        ' still emitted with whatever IBAN the parts produce.
                        If CLN__STD.NTSCInt(dtrRighe(nCont)("sc_abi")) = 0 Or CLN__STD.NTSCInt(dtrRighe(nCont)("sc_cab")) = 0 Then
                            strErr = strErr & vbCrLf & (oApp.Tr(Me, 130408994318085807, "Attenzione! Codice ABI e/o CAB mancante per la scadenza al |" + CLN__STD.NTSCDate(dtrRighe(nCont)("sc_datsca")).ToShortDateString + "| di conto/controp. |" + dtrRighe(nCont)("sc_conto").ToString + "/" + dtrRighe(nCont)("sc_controp").ToString + "|."))
                        End If
                        strCinBenef = Trim(CLN__STD.NTSCStr(dtrRighe(nCont)("sc_cin")))
                        strNumContoBenef = UCase(CLN__STD.NTSCStr((dtrRighe(nCont).Item("sc_numcc")))).Trim
                        ' Accounts may be stored as number#CIN. For 123456#X, the # is at position
                        ' 7 of 8, so X becomes the CIN unless the stored CIN is already a single
                        ' letter, and the account becomes 123456. A trailing # takes no CIN, and a
                        ' leading # leaves the account empty.
                        If InStr(strNumContoBenef, "#") > 0 Then
                            If InStr(strNumContoBenef, "#") < Len(strNumContoBenef) Then
                                If strCinBenef Like "[A-Z]" = False Or strNumContoBenef = "" Then
                                    strCinBenef = Mid(strNumContoBenef, InStr(strNumContoBenef, "#") + 1, 1)
                                End If
                            End If
                            If InStr(strNumContoBenef, "#") > 1 Then
                                strNumContoBenef = Left(strNumContoBenef, InStr(strNumContoBenef, "#") - 1)
                            Else
                                strNumContoBenef = ""
                            End If
                        End If

                        ' An account over twelve characters would be cut by the Right() below, so
                        ' it is flagged here.
                        If strNumContoBenef = "" Or Len(strNumContoBenef) > 12 Then
                            strErr = strErr & vbCrLf & (oApp.Tr(Me, 130408994492637929, "Attenzione! numero conto corrente non corretto |'" + CLN__STD.NTSCStr(dtrRighe(nCont)("sc_numcc")) + "'| per la scadenza al |" + CLN__STD.NTSCStr(dtrRighe(nCont)("sc_datsca")) + "| di conto/controp. |" + dtrRighe(nCont)("sc_conto").ToString + "/" + dtrRighe(nCont)("sc_controp").ToString + "|." + vbCrLf + vbCrLf + "Non rispetta la convenzione adottata: max 12 caratteri per il num. conto corrente."))
                        End If
                        If strCinBenef Like "[A-Z]" = False Then
                            strErr = strErr & vbCrLf & oApp.Tr(Me, 130408994472960167, "Attenzione! il carattere di controllo CIN deve essere un carattere alfabetico A-Z per la scadenza al |" + CLN__STD.NTSCStr(dtrRighe(nCont)("sc_datsca")) + "| di conto/controp. |" + dtrRighe(nCont)("sc_conto").ToString + "/" + dtrRighe(nCont)("sc_controp").ToString + "|.")
                        End If
                        ' The beneficiary prefix is upper-cased before the IT/SM check, so
                        ' lower-case input passes.
                        strIBAN = Trim(CLN__STD.NTSCStr(dtrRighe(nCont)("sc_prefiban"))).ToUpper
                        If strIBAN = "" Then
                            strErr = strErr & vbCrLf & (oApp.Tr(Me, 130408994455992716, "Attenzione! Non è indicato il 'prefisso IBAN' per la scadenza al |" + CLN__STD.NTSCStr(dtrRighe(nCont)("sc_datsca")) + "| di conto/controp. |" + dtrRighe(nCont)("sc_conto").ToString + "/" + dtrRighe(nCont)("sc_controp").ToString + "|."))
                        End If
                        If Len(strIBAN) <> 4 Then
                            strErr = strErr & vbCrLf & (oApp.Tr(Me, 130408994438876294, "Attenzione! Il 'prefisso IBAN', per la scadenza al |" + CLN__STD.NTSCStr(dtrRighe(nCont)("sc_datsca")) + "| di conto/controp. |" + dtrRighe(nCont)("sc_conto").ToString + "/" + dtrRighe(nCont)("sc_controp").ToString + "| deve essere di 4 caratteri"))
                        End If
                        If Left(strIBAN, 2) <> "IT" And Left(strIBAN, 2) <> "SM" Then
                            strErr = strErr & vbCrLf & (oApp.Tr(Me, 130408994423513035, "Attenzione! Il 'prefisso IBAN', per la scadenza al |" + CLN__STD.NTSCStr(dtrRighe(nCont)("sc_datsca")) + "| di conto/controp. |" + dtrRighe(nCont)("sc_conto").ToString + "/" + dtrRighe(nCont)("sc_controp").ToString + "|, deve iniziare con i caratteri IT o SM."))
                        End If
                        ' Composed in the same layout as the ordering IBAN: prefix, CIN,
                        ' five-digit ABI, five-digit CAB and twelve-digit account.
                        strIBAN = strIBAN + strCinBenef + Right("00000" & CLN__STD.NTSCInt(dtrRighe(nCont)("sc_abi")), 5) + Right("00000" & CLN__STD.NTSCInt(dtrRighe(nCont)("sc_cab")), 5) + Right("000000000000" + strNumContoBenef, 12)
                    End If


                    'ricerca la destinazione alternativa

                    If ((dtrRighe(nCont)("sc_tippaga").ToString = "1" Or dtrRighe(nCont)("sc_tippaga").ToString = "2") And dtrRighe(nCont)("sc_darave").ToString = "D") Then
                        oCldComm.ValCodiceDb(dtrRighe(nCont)("sc_controp").ToString, strDitta, "ANAGRA", "N", , dttAnagra)
                    Else
                        oCldComm.ValCodiceDb(dtrRighe(nCont)("sc_conto").ToString, strDitta, "ANAGRA", "N", , dttAnagra)
                    End If

                    If dttAnagra.Rows.Count > 0 Then
                        strBenefRagsoc1 = ConvStrFileAbi(CLN__STD.NTSCStr(dttAnagra.Rows(0).Item("an_descr1")))
                        strBenefRagsoc2 = ConvStrFileAbi(CLN__STD.NTSCStr(dttAnagra.Rows(0).Item("an_descr2")))
                        strBenefIndir = ConvStrFileAbi(CLN__STD.NTSCStr(dttAnagra.Rows(0).Item("an_indir")))
                        strBenefCap = CLN__STD.NTSCStr(dttAnagra.Rows(0).Item("an_cap"))
                        strBenefCitta = ConvStrFileAbi(CLN__STD.NTSCStr(dttAnagra.Rows(0).Item("an_citta")))
                        strBenefProv = CLN__STD.NTSCStr(dttAnagra.Rows(0).Item("an_prov"))
                        strBenefStato = CLN__STD.NTSCStr(dttAnagra.Rows(0).Item("an_stato"))
                        If strBenefStato.ToUpper = "I" Then
                            ' se lo stato fiscale è Italia lo valorizzo a IT
                            strBenefStato = "IT"
                        End If
                        If strBenefStato <> "IT" And strBenefStato.Trim <> "" Then
                            oCldComm.ValCodiceDb(strBenefStato, strDittaCorrente, "TABSTAT", "S", , dttPaese)
                            If dttPaese.Rows.Count > 0 Then
                                If CLN__STD.NTSCStr(dttPaese.Rows(0).Item("tb_siglacee")).ToUpper.Trim <> "" Then strBenefStato = CLN__STD.NTSCStr(dttPaese.Rows(0).Item("tb_siglacee")).ToUpper
                            End If
                            dttPaese.Clear()
                        End If
                        If strBenefStato = "RSM" Then
                            ' se lo stato fiscale è San Marino lo valorizzo a SM
                            strBenefStato = "SM"
                        End If
                        'se e estero
                        If CLN__STD.NTSCInt(dtrRighe(nCont).Item("sc_coddest")) > 0 Then
                            If ((dtrRighe(nCont)("sc_tippaga").ToString = "1" Or dtrRighe(nCont)("sc_tippaga").ToString = "2") And dtrRighe(nCont)("sc_darave").ToString = "D") Then
                                oCldComm.ValCodiceDb(dtrRighe(nCont)("sc_coddest").ToString, strDitta, "DESTDIV", "N", , dttDestDiv, dtrRighe(nCont)("sc_controp").ToString)
                            Else
                                oCldComm.ValCodiceDb(dtrRighe(nCont)("sc_coddest").ToString, strDitta, "DESTDIV", "N", , dttDestDiv, dtrRighe(nCont)("sc_conto").ToString)
                            End If
                            If dttDestDiv.Rows.Count > 0 Then
                                strBenefRagsoc1 = ConvStrFileAbi(CLN__STD.NTSCStr(dttDestDiv.Rows(0).Item("dd_nomdest")))
                                strBenefRagsoc2 = " "
                                strBenefIndir = ConvStrFileAbi(CLN__STD.NTSCStr(dttDestDiv.Rows(0).Item("dd_inddest")))
                                strBenefCap = CLN__STD.NTSCStr(dttDestDiv.Rows(0).Item("dd_capdest"))
                                strBenefCitta = ConvStrFileAbi(CLN__STD.NTSCStr(dttDestDiv.Rows(0).Item("dd_locdest")))
                                strBenefProv = CLN__STD.NTSCStr(dttDestDiv.Rows(0).Item("dd_prodest"))
                                strBenefStato = CLN__STD.NTSCStr(dttDestDiv.Rows(0).Item("dd_stato"))
                                If strBenefStato.ToUpper = "I" Then
                                    ' se lo stato fiscale è Italia lo valorizzo a IT
                                    strBenefStato = "IT"
                                End If
                                If strBenefStato <> "IT" And strBenefStato.Trim <> "" Then
                                    oCldComm.ValCodiceDb(strBenefStato, strDittaCorrente, "TABSTAT", "S", , dttPaese)
                                    If dttPaese.Rows.Count > 0 Then
                                        If CLN__STD.NTSCStr(dttPaese.Rows(0).Item("tb_siglacee")).ToUpper.Trim <> "" Then strBenefStato = CLN__STD.NTSCStr(dttPaese.Rows(0).Item("tb_siglacee")).ToUpper
                                    End If
                                    dttPaese.Clear()
                                End If
                                If strBenefStato = "RSM" Then
                                    ' se lo stato fiscale è San Marino lo valorizzo a SM
                                    strBenefStato = "SM"
                                End If
                            End If
                        End If
                    Else
                        ' Without a master record all beneficiary fields are blanked; the country
                        ' then defaults to IT below.
                        strBenefRagsoc1 = ""
                        strBenefRagsoc2 = ""
                        strBenefIndir = ""
                        strBenefCap = ""
                        strBenefCitta = ""
                        strBenefProv = ""
                        strBenefStato = ""
                    End If

                    ' A missing BIC is flagged only for a known non-Italian country. Blank counts
                    ' as Italian here, and it is set to IT right after.
                    If CLN__STD.NTSCStr(dtrRighe(nCont).Item("sc_swift")).Trim = "" And strBenefStato.Trim <> "" And strBenefStato.Trim <> "IT" Then
                        strErr = strErr & vbCrLf & (oApp.Tr(Me, 130221491459576766, "Attenzione: codice 'BIC/SWIFT' beneficiario non indicato per la scadenza: |" + dtrRighe(nCont).Item("sc_conto").ToString + "| - |" + dtrRighe(nCont).Item("sc_annpar").ToString + "| - |" + dtrRighe(nCont).Item("sc_alfpar").ToString + "| - |" + dtrRighe(nCont).Item("sc_numpar").ToString + "| - |" + dtrRighe(nCont).Item("sc_numrata").ToString + "|.Si procedere comunque."))
                    End If
                    If strBenefStato.Trim = "" Then
                        strBenefStato = "IT"
                    End If


                    'causale delle scadenze
                    strCausale = strPrefCausDoc
                    ' With no causal code the reference uses the document number and series;
                    ' otherwise it uses the entry number and series. For example, numdoc 123 with
                    ' series A gives "RIF. VS. FATT. N. 123/A DEL dd/MM/yy".
                    If CLN__STD.NTSCInt(dtrRighe(nCont).Item("sc_causale")) = 0 Then
                        strCausale = strCausale + CLN__STD.NTSCInt(dtrRighe(nCont).Item("sc_numdoc")).ToString
                        If CLN__STD.NTSCStr(dtrRighe(nCont).Item("sc_alfdoc")).Trim <> "" Then
                            strCausale = strCausale & "/" & CLN__STD.NTSCStr(dtrRighe(nCont).Item("sc_alfdoc"))
                        End If
                    Else
                        strCausale = strCausale + CLN__STD.NTSCInt(dtrRighe(nCont).Item("sc_numpar")).ToString
                        If CLN__STD.NTSCStr(dtrRighe(nCont).Item("sc_alfpar")).Trim <> "" Then
                            strCausale = strCausale & "/" & CLN__STD.NTSCStr(dtrRighe(nCont).Item("sc_alfpar"))
                        End If
                    End If
                    strCausale = strCausale + (" DEL " + CLN__STD.NTSCDate(dtrRighe(nCont).Item("sc_datdoc")).ToString("dd/MM/yy"))
                    '13/10/2021
                    'bonifici raggruppati
                    If bRaggruppaBonificiForn = True Then
                        'se almeno una scadenza
                        If CLN__STD.NTSCInt(dtrRighe(nCont).Item("nrec")) > 1 Then
                            dttPaese.Clear()
                            If oCldComm.GetAbiBonifSepaRiferim(strDitta, IIf(strDtvalbon <> "", True, False), nDistAnno, lDistNum, strPnint, dtrRighe(nCont), dttPaese) = False Then
                                Return False
                            End If
                            'aggiunge la parte fissa causale
                            strCausale = strPrefCausDoc
                            For Each drRowBon As DataRow In dttPaese.Rows
                                ' The choice between document and entry numbers follows the
                                ' current grouped item's causal code and is applied to all
                                ' referenced rows alike.
                                If CLN__STD.NTSCInt(dtrRighe(nCont).Item("sc_causale")) = 0 Then
                                    strCausale = strCausale + CLN__STD.NTSCInt(drRowBon.Item("sc_numdoc")).ToString
                                    If CLN__STD.NTSCStr(drRowBon.Item("sc_alfdoc")).Trim <> "" Then
                                        strCausale = strCausale & "/" & CLN__STD.NTSCStr(drRowBon.Item("sc_alfdoc"))
                                    End If
                                Else
                                    strCausale = strCausale + CLN__STD.NTSCInt(drRowBon.Item("sc_numpar")).ToString
                                    If CLN__STD.NTSCStr(drRowBon.Item("sc_alfpar")).Trim <> "" Then
                                        strCausale = strCausale & "/" & CLN__STD.NTSCStr(drRowBon.Item("sc_alfpar"))
                                    End If
                                End If
                                strCausale = strCausale + (" DEL " + CLN__STD.NTSCDate(drRowBon.Item("sc_datdoc")).ToString("dd/MM/yy")) + ", "
                            Next
                            dttPaese.Clear()
                            ' Removes the trailing comma and space left by the last iteration.
                            strCausale = strCausale.Substring(0, strCausale.Length - 2)
                            ' Texts over 140 characters are cut to 130 and end with " e altre",
                            ' leaving room for the marker within the 140 limit applied below.
                            If strCausale.Length > 140 Then
                                strCausale = strCausale.Substring(0, 130) + oApp.Tr(Me, 130984716195425980, " e altre")
                            End If
                        End If
                    Else
                        ' CUP and CIG are appended only to non-grouped transfers; the description
                        ' is appended only when the setting is on and both codes are blank.
                        If CLN__STD.NTSCStr(dtrRighe(nCont).Item("sc_cup")).Trim <> "" Then
                            strCausale = strCausale & " " & oApp.Tr(Me, 130474020611072098, "CUP:") & CLN__STD.NTSCStr(dtrRighe(nCont).Item("sc_cup")).Trim
                        End If
                        If CLN__STD.NTSCStr(dtrRighe(nCont).Item("sc_cig")).Trim <> "" Then
                            strCausale = strCausale & " " & oApp.Tr(Me, 130474020626382893, "CIG:") & CLN__STD.NTSCStr(dtrRighe(nCont).Item("sc_cig")).Trim
                        End If
                        If bAccodaCIGCUPPinDescr = True And CLN__STD.NTSCStr(dtrRighe(nCont).Item("sc_cig")).Trim = "" And CLN__STD.NTSCStr(dtrRighe(nCont).Item("sc_cup")).Trim = "" Then
                            strCausale = strCausale & " " & CLN__STD.NTSCStr(dtrRighe(nCont).Item("sc_descr"))
                        End If
                    End If
                    strCausale = ConvStrFileAbi(strCausale.Trim)
                    ' Final cap: the remittance text is padded, cut to 140 characters and trimmed.
                    strCausale = strCausale.PadRight(140).Substring(0, 140).Trim


                    ' Counter and total grow together with each emitted transaction, so they
                    ' always match what is written into the file.
                    nProgrRec = nProgrRec + 1
                    nContDisp = nContDisp + 1
                    decTotDisp = decTotDisp + CLN__STD.NTSCDec(dtrRighe(nCont)("sc_importoda"))
                    sbXml.Append(" <PMRQ:CdtTrfTxInf>" + vbCrLf)
                    sbXml.Append("  <PMRQ:PmtId>" + vbCrLf)
                    ' The instruction and end-to-end ids are the file id plus the progressive
                    ' number, for example <id>-1 and <id>-2, so they are unique inside the file.
                    sbXml.Append("   <PMRQ:InstrId>" + strNumeroApplic + "-" + nProgrRec.ToString + "</PMRQ:InstrId>" + vbCrLf)
                    sbXml.Append("   <PMRQ:EndToEndId>" + strNumeroApplic + "-" + nProgrRec.ToString + "</PMRQ:EndToEndId>" + vbCrLf)
                    sbXml.Append("  </PMRQ:PmtId>" + vbCrLf)
                    ' The SUPP category purpose is added only for beneficiary IBANs starting with
                    ' IT.
                    If Left(strIBAN, 2) = "IT" Then
                        sbXml.Append("  <PMRQ:PmtTpInf>" + vbCrLf)
                        sbXml.Append("   <PMRQ:CtgyPurp>" + vbCrLf)
                        sbXml.Append("    <PMRQ:Cd>SUPP</PMRQ:Cd>" + vbCrLf)
                        sbXml.Append("   </PMRQ:CtgyPurp>" + vbCrLf)
                        sbXml.Append("  </PMRQ:PmtTpInf>" + vbCrLf)
                    End If

                    sbXml.Append("  <PMRQ:Amt>" + vbCrLf)
                    ' ToString("0.00") follows the current culture. Replacing the comma turns
                    ' 1234,5 into 1234.50 under an Italian culture, as XML decimals require.
                    sbXml.Append("   <PMRQ:InstdAmt Ccy=""EUR"">" + CLN__STD.NTSCDec(dtrRighe(nCont)("sc_importoda")).ToString("0.00").Replace(",", ".") + "</PMRQ:InstdAmt>" + vbCrLf)
                    sbXml.Append("  </PMRQ:Amt>" + vbCrLf)

                    ' The creditor agent BIC is written only for non-Italian IBANs that have one;
                    ' Italian transfers omit it.
                    If CLN__STD.NTSCStr(dtrRighe(nCont).Item("sc_swift")).Trim <> "" And Left(strIBAN, 2) <> "IT" Then
                        sbXml.Append("  <PMRQ:CdtrAgt>" + vbCrLf)
                        sbXml.Append("   <PMRQ:FinInstnId>" + vbCrLf)
                        sbXml.Append("    <PMRQ:BIC>" + CLN__STD.NTSCStr(dtrRighe(nCont).Item("sc_swift")).Trim + "</PMRQ:BIC>" + vbCrLf)
                        sbXml.Append("   </PMRQ:FinInstnId>" + vbCrLf)
                        sbXml.Append("  </PMRQ:CdtrAgt>" + vbCrLf)
                    End If

                    sbXml.Append("  <PMRQ:Cdtr>" + vbCrLf)
                    sbXml.Append("   <PMRQ:Nm>" + (strBenefRagsoc1 + " " + strBenefRagsoc2).PadRight(70).Substring(0, 70).Trim + "</PMRQ:Nm>" + vbCrLf)
                    sbXml.Append("   <PMRQ:PstlAdr>" + vbCrLf)
                    ' The address shape depends on the IBAN country. Non-Italian IBANs get a town
                    ' name with no address lines, and Italian ones get the street plus a postcode,
                    ' city and province line.
                    If Left(strIBAN, 2).ToUpper <> "IT" Then
                        sbXml.Append("    <PMRQ:TwnNm>" + strBenefCitta.PadRight(70).Substring(0, 70).Trim + "</PMRQ:TwnNm>" + vbCrLf)
                    End If
                    sbXml.Append("    <PMRQ:Ctry>" + strBenefStato + "</PMRQ:Ctry>" + vbCrLf)
                    If Left(strIBAN, 2).ToUpper = "IT" Then
                        sbXml.Append("    <PMRQ:AdrLine>" + (strBenefIndir).Trim + "</PMRQ:AdrLine>" + vbCrLf)
                        sbXml.Append("    <PMRQ:AdrLine>" + (strBenefCap + " " + strBenefCitta + " " + strBenefProv).PadRight(70).Substring(0, 70).Trim + "</PMRQ:AdrLine>" + vbCrLf)
                    End If
                    sbXml.Append("   </PMRQ:PstlAdr>" + vbCrLf)
                    sbXml.Append("  </PMRQ:Cdtr>" + vbCrLf)
                    sbXml.Append("  <PMRQ:CdtrAcct>" + vbCrLf)
                    sbXml.Append("   <PMRQ:Id>" + vbCrLf)
                    sbXml.Append("    <PMRQ:IBAN>" + strIBAN.Trim + "</PMRQ:IBAN>" + vbCrLf)
                    sbXml.Append("   </PMRQ:Id>" + vbCrLf)
                    sbXml.Append("  </PMRQ:CdtrAcct>" + vbCrLf)
                    ' Regulatory reporting is added only in foreign mode.
                    If bBonifEst = True Then
                        sbXml.Append("  <PMRQ:RgltryRptg>" + vbCrLf)
                        sbXml.Append("   <PMRQ:DbtCdtRptgInd>DEBT</PMRQ:DbtCdtRptgInd>" + vbCrLf)
                        sbXml.Append("  </PMRQ:RgltryRptg>" + vbCrLf)
                    End If
                    '' Identificativo dell’operazione (CRO ossia numero fattura che andra' a schedulare in entrata in b.c.)
                    sbXml.Append("  <PMRQ:RmtInf>" + vbCrLf)
                    sbXml.Append("   <PMRQ:Ustrd>" + strCausale + "</PMRQ:Ustrd>" + vbCrLf)
                    sbXml.Append("  </PMRQ:RmtInf>" + vbCrLf)

                    sbXml.Append(" </PMRQ:CdtTrfTxInf>" + vbCrLf)


                Next


                ' Closes the elements in the reverse order they were opened in the header.
                sbXml.Append("</PMRQ:PmtInf>" + vbCrLf)

                sbXml.Append("</CBIPaymentRequest>" + vbCrLf)
                sbXml.Append("</CBIEnvelPaymentRequest>" + vbCrLf)

                sbXml.Append("</CBIBdyPaymentRequest>" + vbCrLf)
                strContenutoFile = sbXml.ToString
                ' The placeholders are filled now that the loop has counted every item. The total
                ' uses the same dot-decimal conversion as the single amounts.
                strContenutoFile = strContenutoFile.Replace("°NUM_DISP°", nContDisp.ToString)
                strContenutoFile = strContenutoFile.Replace("°TOT_DISP°", decTotDisp.ToString("0.00").Replace(",", "."))

                ' The file suffix is _ddMMyy.xml from the same date used as the execution date, so
                ' files of different dates in one batch get different names.
                If strDtvalbon <> "" Then
                    strNomeFileBigliett = "_" + (CLN__STD.NTSCDate(strDtvalbon)).ToString("ddMMyy") + ".xml"
                Else
                    strNomeFileBigliett = "_" + (CLN__STD.NTSCDate(drRowDtBon.Item("sc_datsca"))).ToString("ddMMyy") + ".xml"
                End If

                ' Foreign files use Bone plus a four-digit batch number, and domestic ones use Bon
                ' plus five digits; batch 42 gives Bone0042 or Bon00042. They are optionally
                ' prefixed with the company code and an underscore.
                If bBonifEst = True Then
                    If bPrefissaFileAbiConDitta = True Then
                        strNomeFileXml = strDitta + "_Bone" + Format(lDistNum, "0000") + strNomeFileBigliett
                    Else
                        strNomeFileXml = "Bone" + Format(lDistNum, "0000") + strNomeFileBigliett
                    End If
                Else
                    If bPrefissaFileAbiConDitta = True Then
                        strNomeFileXml = strDitta + "_Bon" + Format(lDistNum, "00000") + strNomeFileBigliett
                    Else
                        strNomeFileXml = "Bon" + Format(lDistNum, "00000") + strNomeFileBigliett
                    End If
                End If
                ' The folder string is concatenated directly, so it must already end with a
                ' separator.
                strNomeFileCompleto = strPathFileAbi & strNomeFileXml

                ' Any older file with the same name is removed and then overwritten, so rerunning
                ' a batch replaces its files.
                If System.IO.File.Exists(strNomeFileCompleto) Then
                    System.IO.File.Delete(strNomeFileCompleto)
                End If

                ' Append is False, so the file is created fresh and closed before the optional
                ' copy reads it.
                swrWriterFileAbi = New System.IO.StreamWriter(strNomeFileCompleto, False)
                swrWriterFileAbi.Write(strContenutoFile)
                swrWriterFileAbi.Flush()
                swrWriterFileAbi.Close()
                swrWriterFileAbi = Nothing

                ' copia del file in CBI + in 
                strNomeFileBigliett = oCldComm.GetSettingBusDitt(strDitta, "OPZIONI", ".", ".", "FileABICBICopiaIn", "", " ", "").Trim
                If strNomeFileBigliett <> "" Then
                    ' Copy failures are swallowed, and the copy note is added to the reported path
                    ' only after a successful copy.
                    Try
                        ' effettuo la copia del file attuale
                        System.IO.File.Copy(strNomeFileCompleto, strNomeFileBigliett.TrimEnd("\"c) + "\" + strNomeFileXml, True)
                        strNomeFileCompleto = strNomeFileCompleto & vbCrLf & "e copiato in " & strNomeFileBigliett.TrimEnd("\"c) + "\" + strNomeFileXml
                    Catch ex As Exception
                    End Try
                End If

                'setta i valori dei file prodotti
                strNomeFileOut = strNomeFileOut & vbCrLf & strNomeFileCompleto & vbCrLf

            Next

            Return True
        Catch ex As Exception
            ' Closes a writer left open by a failed write before rethrowing the error wrapped
            ' through GestError.
            If Not swrWriterFileAbi Is Nothing Then
                swrWriterFileAbi.Close()
            End If
            Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError))
        End Try


    End Function


End Class
