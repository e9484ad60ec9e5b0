' Builds a CBI SEPA direct-debit request as XML from the authorised items of one payment list,
' writes it to disk and, when a business setting names a folder, copies it there. GenRidSepa first
' checks the list date, the payment type, the direct-debit option and the presenting bank's data,
' returning False with a message appended to strErr on the first failure. It then writes one
' header and groups consecutive items into payment blocks, with one transaction per item inside
' each block. Per-item problems only add warnings to strErr and do not stop the file. The
' transaction count and total are filled in by text replacement after the loop.
#Region "Imports"

Imports System.IO
Imports System.Text

Imports SytaVan.CLN__STD

#End Region

Partial Public Class CLELBMENU
    Inherits CLE__BASN


    ''' <summary>
    ''' Returns True once the file is written, even when strErr has collected per-item warnings, so
    ''' callers must read strErr on success too. strNomeFile is ByRef: it returns the full path,
    ''' plus a note if the copy worked. Errors before the file is opened return False; unexpected
    ''' exceptions are rethrown as NTSException.
    ''' </summary>
    Public Overridable Function GenRidSepa _
    (strDitta As String, _
     strOperat As String, _
     strDtdist As String, _
     ByRef strNomeFile As String, _
     strTipoScadenze As String, _
     strTippaga As String, _
     nDistAnno As Integer, _
     lDistNum As Integer, _
     strPnint As String, _
     bPrefissaFileAbiConDitta As Boolean, _
     bGestRid As Boolean, _
     bRidCodCLieDeb As Boolean, _
     bRidCodClieDebTurnoDest As Boolean, _
     bStampaRiferimentiFatture As Boolean, _
     strPathFileAbi As String, _
     ByRef strErr As String) As Boolean

        'Generazione file RID CBI.
        Dim strAuxdoc As String = ""
        ' The whole document is built in memory and written in one go at the end, because the
        ' header's count and total are only known after every item has been processed.
        Dim sOut As New System.Text.StringBuilder
        Dim datDitta As New DataTable
        Dim datBankPresCbi As New DataTable
        Dim datScadDist As New DataTable
        Dim datAnagraf As New DataTable
        Dim datDestDiv As New DataTable
        ' Holds the items sorted by RID type and then by sequence type; the loop depends on this
        ' order to group items into payment blocks.
        Dim arrScade() As DataRow = Nothing
        Dim i As Integer = 0
        ' These "previous" values hold the grouping key of the open payment block. Their empty and
        ' current-time starting values make the first item always open a new block.
        Dim strTipoRidPrec As String = ""
        Dim strMsgId As String = ""

        Dim strAuxidoper As String = ""
        Dim sw As StreamWriter = Nothing
        Dim strNomeFileAbi As String = ""
        Dim strEstensFileAbi As String = ".asc"
        Dim strRiapriPartiteRaggPartita As String = ""
        ' Fixed prefixes for the remittance text. The statement prefix is used for items whose
        ' document letter matches the regrouping setting; the invoice prefix is used for every
        ' other item.
        Dim strRifEstrConto As String = "RIF.ESTR.CONTO N. "
        Dim strRifNsFatt As String = "RIF. NS. FATT. N."
        Dim strRiferimentoPagam As String = ""
        Dim strDenominazDeb As String = ""
        Dim strDenominazDeb2 As String = ""
        Dim strIndirDeb As String = ""
        Dim strCapDeb As String = ""
        Dim strLocDeb As String = ""
        Dim strProvDeb As String = ""
        Dim strIbanDeb As String = ""
        Dim strStatoDeb As String = ""
        Dim dtDataScadPrec As DateTime = System.DateTime.Now
        ' nNumPmtInf numbers the payment blocks. conDispCorrente and nNumeroDisposizEffettive both
        ' count transactions across the whole file and are never reset per block.
        Dim nNumPmtInf As Integer = 0
        Dim conDispCorrente As Integer = 0
        Dim nNumeroDisposizEffettive As Integer = 0
        Dim dTotImporto As Decimal = 0
        Dim strIbanCCNostro As String = ""
        Dim strTipoSeqRidPrec As String = ""
        Dim strTipoSeqRid As String = ""
        ' Starting value only; the business setting read inside the Try replaces it, with "CASH"
        ' as that setting's default.
        Dim strCausaleRidSepa As String = "CASH"  'come da standard CBI.
        Dim strLclIntrm As String = ""
        Dim strAuxCin As String = ""
        Dim strAuxCc As String = ""
        Dim datStato As New DataTable


        Try

            ' Default "X": an item whose document letter equals this value gets a statement
            ' reference instead of an invoice reference in its remittance text.
            strRiapriPartiteRaggPartita = oCldComm.GetSettingBusDitt(strDitta, "BSCGINSO", "OPZIONI", ".", "RiapriPartiteRaggPartita", "X", " ", "X")

            'Causale RID SEPA. Di default CASH.
            strCausaleRidSepa = oCldComm.GetSettingBusDitt(strDitta, "BSCGDIST", "OPZIONI", ".", "CausaleRidSepa", "CASH", " ", "CASH")

            'DATA DISTINTA obbligatoria.
            If Not IsDate(strDtdist) Then
                strErr &= vbCrLf & oApp.Tr(Me, 128939607121901284, "Data distinta obbligatoria per la generazione dei file RID")

                Return False
            End If

            ' All three conditions must hold: payment type "1", scope "A" and direct-debit
            ' handling enabled. If any one is missing, no file is produced.
            If Not (strTippaga = "1" And strTipoScadenze = "A" And bGestRid) Then
                strErr &= vbCrLf & oApp.Tr(Me, 128238810542828534, "Generazione file RID prevista solo per scadenze ATTIVE con tipo pagamento TRATTA e con apposita opzione di registro di Business abilitata")

                Return False
            End If

            'DITTA.
            oCldComm.ValCodiceDb(strDitta, strDitta, "TABANAZ", "S", , datDitta)

            'Recupero scadenze della distinta.
            If Not oCldComm.GetDataScadenDistinta(strDitta, strTippaga, nDistAnno, lDistNum, strPnint, False, datScadDist) Then
                Return False
            End If

            ' An empty filter selects every row, and the sort string orders by sc_tiporid and then
            ' sc_tiposeqrid. The collection date is not part of the sort, even though it is part
            ' of the block key.
            arrScade = datScadDist.Select("", "sc_tiporid, sc_tiposeqrid")
            If arrScade.Length = 0 Then
                strErr &= vbCrLf & oApp.Tr(Me, 130408994918212138, "Nessuna scadenza autorizzata")

                Return False
            End If

            'Banca presentazione RID (CBI) trovata dai dati della 1° scadenza.
            If arrScade.Length > 0 Then
                ' The presenting bank comes from the first sorted item only, and its data is used
                ' for the creditor account, agent and scheme id of every block in the file.
                oCldComm.ValCodiceDb(arrScade(0).Item("sc_codbanc").ToString, strDitta, "TABBANC", "N", , datBankPresCbi)
            End If
            ' The CUC code is required because it becomes the initiating party id in the group
            ' header.
            If NTSCStr(datBankPresCbi.Rows(0).Item("tb_codcuc")).Trim = "" Then
                strErr &= vbCrLf & oApp.Tr(Me, 130198340093715577, "Nella tabella BANCHE della banca di presentazione RID non è stato indicato il codice CUC")

                Return False
            End If

            ' Items with a blank RID type are rejected as a whole, so the later mapping only ever
            ' meets the types that passed this check.
            If datScadDist.Select("sc_tiporid = ' '").Length > 0 Then
                strErr &= vbCrLf & oApp.Tr(Me, 130198371471376786, "Tra le scadenze selezionate sono presenti alcune con 'Tipo RID' = 'NO RID'")

                Return False
            End If

            ' The header declares one message type, so B2B and CORE items can't share a file.
            If datScadDist.Select("sc_tiporid = 'C'").Length > 0 And datScadDist.Select("sc_tiporid <> 'C'").Length > 0 Then
                strErr &= vbCrLf & oApp.Tr(Me, 130198371471376787, "Tra le scadenze selezionate sono presenti sia RID B2B che CORE: generare distinte separate")

                Return False
            End If

            'Controlli su L'IBAN NS. BANCA : 
            If NTSCStr(datBankPresCbi.Rows(0).Item("tb_prefiban")) = "" Then
                strErr &= vbCrLf & oApp.Tr(Me, 130198383208670678, "Non è indicato il 'prefisso IBAN' nel cod. ns. banca |" & datBankPresCbi.Rows(0).Item("tb_codbanc").ToString & "|")

                Return False
            End If
            If Len(NTSCStr(datBankPresCbi.Rows(0).Item("tb_prefiban"))) <> 4 Then
                strErr &= vbCrLf & oApp.Tr(Me, 130198383227848814, "Il 'prefisso IBAN' nel cod. ns. banca |" & datBankPresCbi.Rows(0).Item("tb_codbanc").ToString & "| deve essere di 4 caratteri")

                Return False
            End If
            If Left(NTSCStr(datBankPresCbi.Rows(0).Item("tb_prefiban")), 2) <> "IT" And Left(NTSCStr(datBankPresCbi.Rows(0).Item("tb_prefiban")), 2) <> "SM" Then
                strErr &= vbCrLf & oApp.Tr(Me, 130198383246083750, "Il 'prefisso IBAN' nel cod. ns. banca |" & datBankPresCbi.Rows(0).Item("tb_codbanc").ToString & "| deve iniziare con i caratteri IT o SM.")

                Return False
            End If

            If NTSCStr(datBankPresCbi.Rows(0).Item("tb_cin")) = "" Then
                strErr &= vbCrLf & oApp.Tr(Me, 130198383262717880, "Non è indicato il 'CIN' nel cod. ns. banca |" & datBankPresCbi.Rows(0).Item("tb_codbanc").ToString & "|")

                Return False
            End If

            If NTSCInt(datBankPresCbi.Rows(0).Item("tb_abi")) = 0 Then
                strErr &= vbCrLf & oApp.Tr(Me, 130198383288839233, "Non è indicato il cod. 'ABI banca' nel cod. ns. banca |" & datBankPresCbi.Rows(0).Item("tb_codbanc").ToString & "|")

                Return False
            End If

            If NTSCInt(datBankPresCbi.Rows(0).Item("tb_cab")) = 0 Then
                strErr &= vbCrLf & oApp.Tr(Me, 130198383336649527, "Non è indicato il cod. 'CAB filiale' nel cod. ns. banca |" & datBankPresCbi.Rows(0).Item("tb_codbanc").ToString & "|")

                Return False
            End If

            If Trim(NTSCStr(datBankPresCbi.Rows(0).Item("tb_csbf"))) = "" Then
                strErr &= vbCrLf & oApp.Tr(Me, 130198383358600957, "Non è indicato il 'N° C/C' nel cod. ns. banca |" & datBankPresCbi.Rows(0).Item("tb_codbanc").ToString & "|")

                Return False
            End If

            ' The creditor IBAN is built as prefix, CIN, ABI padded to 5, CAB padded to 5 and
            ' account padded to 12. For example IT60 + X + 5428 + 11101 + 123456 gives
            ' IT60X0542811101000000123456.
            Dim vetSTR(4) As String
            vetSTR(0) = NTSCStr(datBankPresCbi.Rows(0).Item("tb_prefiban"))
            vetSTR(1) = NTSCStr(datBankPresCbi.Rows(0).Item("tb_cin"))
            vetSTR(2) = Right("00000" & NTSCInt(datBankPresCbi.Rows(0).Item("tb_abi")), 5)
            vetSTR(3) = Right("00000" & NTSCInt(datBankPresCbi.Rows(0).Item("tb_cab")), 5)
            vetSTR(4) = Right("000000000000" & Trim(NTSCStr(datBankPresCbi.Rows(0).Item("tb_csbf"))), 12)
            strIbanCCNostro = vetSTR(0) & vetSTR(1) & vetSTR(2) & vetSTR(3) & vetSTR(4)

            ' The creditor identifier is required because it fills the scheme id in every payment
            ' block.
            If Trim(NTSCStr(datBankPresCbi.Rows(0).Item("tb_rididcred"))) = "" Then
                strErr &= vbCrLf & oApp.Tr(Me, 130198385533053750, "Non è indicato il 'Identificativo Creditore' nel cod. ns. banca |" & datBankPresCbi.Rows(0).Item("tb_codbanc").ToString & "|")

                Return False
            End If

            strEstensFileAbi = ".xml"


            ' The name uses the list number padded to 5 digits. For list 42 it is "Rid00042.xml",
            ' or "D1_Rid00042.xml" when the company D1 is prefixed. The path is concatenated with
            ' no separator, so strPathFileAbi must already end with one.
            If bPrefissaFileAbiConDitta Then
                strNomeFileAbi = strDitta & "_Rid" & Format(lDistNum, "00000") & strEstensFileAbi
            Else
                strNomeFileAbi = "Rid" & Format(lDistNum, "00000") & strEstensFileAbi
            End If
            strNomeFile = strPathFileAbi & strNomeFileAbi

            'Valuta.
            ' in euro valore '0' (da specifiche)
            If oApp.ValutaCorrente = "EUR" Then
                ' The euro branch accepts only value 0. Every other currency setting returns False
                ' before any file is touched.
                Select Case nValuta
                    Case 0
                    Case Else
                        strErr &= vbCrLf & oApp.Tr(Me, 128939606793297019, "Codice valuta non valido per generazione file RID." & vbCrLf & "Codici valuta consentiti: '0'.")

                        Return False
                End Select
            Else
                strErr &= vbCrLf & oApp.Tr(Me, 128939606829391924, "Codice valuta non valido per generazione file RID." & vbCrLf & "Codici valuta consentiti: '0' o '100'.")

                Return False

            End If

            'Annullo il file se esistente...
            If File.Exists(strNomeFile) Then
                ' The old file is removed before generation, so a later failure leaves no file
                ' from a previous run at this path.
                File.Delete(strNomeFile)
            End If

            'Identificativo messaggio: ditta + data e ora.
            strMsgId = strDitta.PadRight(10).Substring(0, 8).Trim & DateTime.Now.ToString("yyMMddHHmmss")

            'Apre struttura XML File
            sOut.Append("<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf)
            ' The root element declares the BODY, RLM and SGNT prefixes used by every element
            ' written below. Renaming a prefix here would break every element that uses it.
            sOut.Append("<CBIBdySDDReq xsi:schemaLocation=""urn:CBI:xsd:CBIBdySDDReq.00.01.00 CBIBdySDDReq.00.01.00.xsd "" xmlns=""urn:CBI:xsd:CBIBdySDDReq.00.01.00"" xmlns:BODY=""urn:CBI:xsd:CBIBdySDDReq.00.01.00"" xmlns:RLM=""urn:CBI:xsd:CBISDDReqLogMsg.00.01.00"" xmlns:SGNT=""urn:CBI:xsd:CBISgnInf.001.04"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">" & vbCrLf)
            'Apre struttura XML header
            sOut.Append("<BODY:PhyMsgInf>" & vbCrLf)
            ' The message type code comes from the first item: all items share it.
            sOut.Append("<BODY:PhyMsgTpCd>INC-SDD" & NTSCStr(arrScade(0).Item("sc_tiporid")).ToUpper & "-01</BODY:PhyMsgTpCd>" & vbCrLf)
            sOut.Append("<BODY:NbOfLogMsg>1</BODY:NbOfLogMsg>" & vbCrLf)
            sOut.Append("</BODY:PhyMsgInf>" & vbCrLf)
            sOut.Append("<BODY:CBIEnvelSDDReqLogMsg>" & vbCrLf)
            sOut.Append("<BODY:CBISDDReqLogMsg>" & vbCrLf)

            'dati della ditta/INIZIO MESSAGGIO.
            sOut.Append("<RLM:GrpHdr>" & vbCrLf)
            sOut.Append(" <RLM:MsgId>" & strMsgId & "</RLM:MsgId>" & vbCrLf)
            ' The custom ":" in a .NET date format is the culture's time separator, which is not a
            ' colon in every culture. Replacing "." with ":" forces colons in the timestamp.
            sOut.Append(" <RLM:CreDtTm>" & DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss").Replace(".", ":") & "</RLM:CreDtTm>" & vbCrLf)
            ' The count and total markers are plain text, replaced in the finished string after
            ' the loop, when the real figures are known.
            sOut.Append(" <RLM:NbOfTxs>°NUM_DISP°</RLM:NbOfTxs>" & vbCrLf) 'valorizzato a fine elaborazione
            sOut.Append(" <RLM:CtrlSum>°TOT_DISP°</RLM:CtrlSum>" & vbCrLf) 'valorizzato a fine elaborazione
            sOut.Append(" <RLM:InitgPty>" & vbCrLf)
            sOut.Append("  <RLM:Nm>" & (ConvStrFileAbi(NTSCStr(datDitta.Rows(0).Item("tb_azrags1"))) & " " & ConvStrFileAbi(NTSCStr(datDitta.Rows(0).Item("tb_azrags2")))).PadRight(70).Substring(0, 70).Trim & "</RLM:Nm>" & vbCrLf)
            sOut.Append("  <RLM:Id>" & vbCrLf)
            sOut.Append("   <RLM:OrgId>" & vbCrLf)
            sOut.Append("    <RLM:Othr>" & vbCrLf)
            sOut.Append("     <RLM:Id>" & NTSCStr(datBankPresCbi.Rows(0).Item("tb_codcuc")).Trim & "</RLM:Id>" & vbCrLf)
            sOut.Append("     <RLM:Issr>CBI</RLM:Issr>" & vbCrLf)
            sOut.Append("    </RLM:Othr>" & vbCrLf)
            sOut.Append("   </RLM:OrgId>" & vbCrLf)
            sOut.Append("  </RLM:Id>" & vbCrLf)
            sOut.Append(" </RLM:InitgPty>" & vbCrLf)
            sOut.Append("</RLM:GrpHdr>" & vbCrLf)

            'ciclo x ogni: 
            'tipo rid.
            For i = 0 To arrScade.Length - 1

                ' +data scadenza +tipo sequenz rid (singolo/prima/ricorrente/ultima)
                If NTSCStr(arrScade(i).Item("sc_tiporid")) = strTipoRidPrec And _
                    NTSCStr(arrScade(i).Item("sc_tiposeqrid")) = strTipoSeqRidPrec And _
                    NTSCDate(arrScade(i).Item("sc_datsca")) = dtDataScadPrec Then
                Else
                    ' The previous block is only closed when one already exists. The last block is
                    ' closed after the loop, which assumes at least one item; the empty case
                    ' returned earlier.
                    If nNumPmtInf > 0 Then
                        sOut.Append("</RLM:PmtInf>" & vbCrLf)
                    End If

                    'Salvo il documento cmq....
                    strAuxdoc = sOut.ToString
                    'pulisco lo stream di output
                    sOut = New StringBuilder
                    'ricarico nel buffer quanto salvato...
                    sOut.Append(strAuxdoc)


                    strTipoRidPrec = NTSCStr(arrScade(i).Item("sc_tiporid"))
                    strTipoSeqRidPrec = NTSCStr(arrScade(i).Item("sc_tiposeqrid"))
                    dtDataScadPrec = NTSCDate(arrScade(i).Item("sc_datsca"))



                    'Scrivo opzioni e sotto opzioni...
                    ' A code other than C or B leaves the instrument from the previous block, or
                    ' empty in the first block. The sequence mapping below behaves the same way.
                    Select Case NTSCStr(arrScade(i).Item("sc_tiporid"))
                        Case " "
                        Case "C" 'CORE
                            strLclIntrm = "CORE"
                        Case "B"
                            strLclIntrm = "B2B"
                    End Select


                    ' Sequence mapping: blank means one-off (OOFF), "P" first (FRST), "R"
                    ' recurring (RCUR), "U" final (FNAL). Any other code keeps the previous
                    ' block's value.
                    Select Case NTSCStr(arrScade(i).Item("sc_tiposeqrid"))
                        Case " "
                            strTipoSeqRid = "OOFF"
                        Case "P"
                            strTipoSeqRid = "FRST"
                        Case "R"
                            strTipoSeqRid = "RCUR"
                        Case "U"
                            strTipoSeqRid = "FNAL"
                    End Select

                    nNumPmtInf += 1
                    sOut.Append("<RLM:PmtInf>" & vbCrLf)
                    ' The block id is the message id plus the block number, so the second block
                    ' reads MSGID-2.
                    sOut.Append(" <RLM:PmtInfId>" & strMsgId & "-" & nNumPmtInf.ToString & "</RLM:PmtInfId>" & vbCrLf)
                    sOut.Append(" <RLM:PmtMtd>DD</RLM:PmtMtd>" & vbCrLf) 'Direct Debit
                    sOut.Append(" <RLM:PmtTpInf>" & vbCrLf)
                    sOut.Append("  <RLM:SvcLvl>" & vbCrLf)
                    sOut.Append("   <RLM:Cd>SEPA</RLM:Cd>" & vbCrLf)
                    sOut.Append("  </RLM:SvcLvl>" & vbCrLf)
                    sOut.Append("  <RLM:LclInstrm>" & vbCrLf)
                    sOut.Append("   <RLM:Cd>" & strLclIntrm & "</RLM:Cd>" & vbCrLf) 'Codice standard SEPA direct debit....
                    sOut.Append("  </RLM:LclInstrm>" & vbCrLf)
                    sOut.Append("  <RLM:SeqTp>" & strTipoSeqRid & "</RLM:SeqTp>" & vbCrLf)
                    sOut.Append("  <RLM:CtgyPurp>" & vbCrLf)
                    sOut.Append("   <RLM:Cd>OTHR</RLM:Cd>" & vbCrLf) 'cbi - obbligatorio.
                    sOut.Append("  </RLM:CtgyPurp>" & vbCrLf)
                    sOut.Append(" </RLM:PmtTpInf>" & vbCrLf)
                    ' The block's collection date is the due date of the item that opened it,
                    ' which matches every item in the block because the date is part of the
                    ' grouping key.
                    sOut.Append(" <RLM:ReqdColltnDt>" & NTSCDate(arrScade(i).Item("sc_datsca")).ToString("yyyy-MM-dd") & "</RLM:ReqdColltnDt>" & vbCrLf)

                    'Fisso del creditore...
                    sOut.Append(" <RLM:Cdtr>" & vbCrLf)
                    sOut.Append("  <RLM:Nm>" & (ConvStrFileAbi(NTSCStr(datDitta.Rows(0).Item("tb_azrags1"))) & " " & ConvStrFileAbi(NTSCStr(datDitta.Rows(0).Item("tb_azrags2")))).PadRight(70).Substring(0, 70).Trim & "</RLM:Nm>" & vbCrLf)
                    sOut.Append("  <RLM:PstlAdr>" & vbCrLf)
                    ' Company country "IT", "I" or blank is written as IT, "RSM" as SM; any other
                    ' value is written unchanged.
                    If NTSCStr(datDitta.Rows(0).Item("tb_azstato")) = "IT" Or _
                        NTSCStr(datDitta.Rows(0).Item("tb_azstato")).Trim = "I" Or _
                        NTSCStr(datDitta.Rows(0).Item("tb_azstato")).Trim = "" Then
                        sOut.Append("   <RLM:Ctry>IT</RLM:Ctry>" & vbCrLf)
                    ElseIf NTSCStr(datDitta.Rows(0).Item("tb_azstato")) = "RSM" Then
                        sOut.Append("   <RLM:Ctry>SM</RLM:Ctry>" & vbCrLf)
                    Else
                        sOut.Append("   <RLM:Ctry>" & NTSCStr(datDitta.Rows(0).Item("tb_azstato")) & "</RLM:Ctry>" & vbCrLf)
                    End If

                    sOut.Append("   <RLM:AdrLine>" & ConvStrFileAbi(NTSCStr(datDitta.Rows(0).Item("tb_azindir"))).Trim & "</RLM:AdrLine>" & vbCrLf)
                    sOut.Append("   <RLM:AdrLine>" & (NTSCStr(datDitta.Rows(0).Item("tb_azcap")) & " " & ConvStrFileAbi(NTSCStr(datDitta.Rows(0).Item("tb_azcitta"))) & " " & ConvStrFileAbi(NTSCStr(datDitta.Rows(0).Item("tb_azprov")))).PadRight(70).Substring(0, 70).Trim & "</RLM:AdrLine>" & vbCrLf)
                    sOut.Append("  </RLM:PstlAdr>" & vbCrLf)
                    sOut.Append(" </RLM:Cdtr>" & vbCrLf)
                    sOut.Append(" <RLM:CdtrAcct>" & vbCrLf)
                    sOut.Append("  <RLM:Id>" & vbCrLf)
                    sOut.Append("   <RLM:IBAN>" & strIbanCCNostro.Trim & "</RLM:IBAN>" & vbCrLf)
                    sOut.Append("  </RLM:Id>" & vbCrLf)
                    sOut.Append(" </RLM:CdtrAcct>" & vbCrLf)
                    sOut.Append(" <RLM:CdtrAgt>" & vbCrLf)
                    sOut.Append("  <RLM:FinInstnId>" & vbCrLf)
                    sOut.Append("   <RLM:ClrSysMmbId>" & vbCrLf)
                    ' The creditor agent is identified only by the presenting bank's ABI, padded
                    ' to 5 digits.
                    sOut.Append("     <RLM:MmbId>" & NTSCInt(datBankPresCbi.Rows(0).Item("tb_abi")).ToString("00000") & "</RLM:MmbId>" & vbCrLf)
                    sOut.Append("   </RLM:ClrSysMmbId>" & vbCrLf)
                    sOut.Append("  </RLM:FinInstnId>" & vbCrLf)
                    sOut.Append(" </RLM:CdtrAgt>" & vbCrLf)
                    sOut.Append(" <RLM:ChrgBr>SLEV</RLM:ChrgBr>" & vbCrLf)
                    sOut.Append(" <RLM:CdtrSchmeId>" & vbCrLf)
                    sOut.Append("  <RLM:Id>" & vbCrLf)
                    sOut.Append("   <RLM:PrvtId>" & vbCrLf)
                    sOut.Append("    <RLM:Othr>" & vbCrLf)
                    sOut.Append("     <RLM:Id>" & NTSCStr(datBankPresCbi.Rows(0).Item("tb_rididcred")).Trim & "</RLM:Id>" & vbCrLf)
                    sOut.Append("     <RLM:SchmeNm>" & vbCrLf)
                    sOut.Append("      <RLM:Prtry>SEPA</RLM:Prtry>" & vbCrLf)
                    sOut.Append("     </RLM:SchmeNm>" & vbCrLf)
                    sOut.Append("    </RLM:Othr>" & vbCrLf)
                    sOut.Append("   </RLM:PrvtId>" & vbCrLf)
                    sOut.Append("  </RLM:Id>" & vbCrLf)
                    sOut.Append(" </RLM:CdtrSchmeId>" & vbCrLf)
                End If


                ' anagrafica del debitore: contropartita o conto
                If (arrScade(i).Item("sc_tippaga").ToString = "1" Or arrScade(i).Item("sc_tippaga").ToString = "2") And arrScade(i).Item("sc_darave").ToString = "D" Then
                    oCldComm.ValCodiceDb(arrScade(i).Item("sc_controp").ToString, strDitta, "ANAGRA", "N", , datAnagraf)
                Else
                    oCldComm.ValCodiceDb(arrScade(i).Item("sc_conto").ToString, strDitta, "ANAGRA", "N", , datAnagraf)
                End If
                ' When no master record is found, every debtor field is reset to empty, so nothing
                ' carries over from the previous item.
                If datAnagraf.Rows.Count > 0 Then
                    strDenominazDeb = ConvStrFileAbi(NTSCStr(datAnagraf.Rows(0).Item("an_descr1")))
                    strDenominazDeb2 = ConvStrFileAbi(NTSCStr(datAnagraf.Rows(0).Item("an_descr2")))
                    strIndirDeb = ConvStrFileAbi(NTSCStr(datAnagraf.Rows(0).Item("an_indir")))
                    strCapDeb = NTSCStr(datAnagraf.Rows(0).Item("an_cap"))
                    strLocDeb = ConvStrFileAbi(NTSCStr(datAnagraf.Rows(0).Item("an_citta")))
                    strProvDeb = NTSCStr(datAnagraf.Rows(0).Item("an_prov"))
                    strStatoDeb = NTSCStr(datAnagraf.Rows(0).Item("an_stato"))


                    'se c'è indicata la destinazione diversa allora leggo anagr dest.
                    If NTSCInt(arrScade(i).Item("sc_coddest")) > 0 Then
                        If (arrScade(i).Item("sc_tippaga").ToString = "1" Or arrScade(i).Item("sc_tippaga").ToString = "2") And arrScade(i).Item("sc_darave").ToString = "D" Then
                            oCldComm.ValCodiceDb(arrScade(i).Item("sc_coddest").ToString, strDitta, "DESTDIV", "N", , datDestDiv, arrScade(i).Item("sc_controp").ToString)
                        Else
                            oCldComm.ValCodiceDb(arrScade(i).Item("sc_coddest").ToString, strDitta, "DESTDIV", "N", , datDestDiv, arrScade(i).Item("sc_conto").ToString)
                        End If
                        If datDestDiv.Rows.Count > 0 Then
                            strDenominazDeb = ConvStrFileAbi(NTSCStr(datDestDiv.Rows(0).Item("dd_nomdest")))
                            strDenominazDeb2 = " "
                            strIndirDeb = ConvStrFileAbi(NTSCStr(datDestDiv.Rows(0).Item("dd_inddest")))
                            strCapDeb = NTSCStr(datDestDiv.Rows(0).Item("dd_capdest"))
                            strLocDeb = ConvStrFileAbi(NTSCStr(datDestDiv.Rows(0).Item("dd_locdest")))
                            strProvDeb = NTSCStr(datDestDiv.Rows(0).Item("dd_prodest"))
                            strStatoDeb = NTSCStr(datDestDiv.Rows(0).Item("dd_stato"))
                        End If
                    End If

                Else
                    strDenominazDeb = ""
                    strDenominazDeb2 = ""
                    strIndirDeb = ""
                    strCapDeb = ""
                    strLocDeb = ""
                    strProvDeb = ""
                    strStatoDeb = ""

                End If


                ' A missing mandate id or a mandate start date in the future only adds a warning;
                ' the transaction is still written with these values.
                If NTSCStr(arrScade(i).Item("sc_idmandrid")).Trim = "" Then
                    strErr &= vbCrLf & oApp.Tr(Me, 130198401314537523, "Attenzione: il Mandato RID sul Conto/controp. '|" & arrScade(i).Item("sc_conto").ToString & "/" & arrScade(i).Item("sc_controp").ToString & "|' non è stato impostato. Pertanto il file generato non sarà corretto.")
                End If

                If NTSCDate(arrScade(i).Item("sc_dtmandrid")) > DateTime.Now Then
                    strErr &= vbCrLf & oApp.Tr(Me, 130198401960205895, "Attenzione: la data inizio Mandato RID sul Conto/controp. '|" & arrScade(i).Item("sc_conto").ToString & "/" & arrScade(i).Item("sc_controp").ToString & "|' è successiva alla data odierna.")
                End If

                ' Blank or "I" is treated as Italy before deciding whether the country table needs
                ' to be looked up.
                Select Case strStatoDeb.Trim.ToUpper
                    Case "", "I"
                        strStatoDeb = "IT"
                End Select

                'dati coordinate banca debitore 
                If strStatoDeb <> "IT" Then
                    ' For non-Italian debtors the country code is replaced by the table's EU code
                    ' when that code is not blank. The table is cleared afterwards so the next
                    ' item's lookup starts empty.
                    oCldComm.ValCodiceDb(strStatoDeb, strDittaCorrente, "TABSTAT", "S", , datStato)

                    If datStato.Rows.Count > 0 Then
                        If NTSCStr(datStato.Rows(0).Item("tb_siglacee")).ToUpper.Trim <> "" Then
                            strStatoDeb = NTSCStr(datStato.Rows(0).Item("tb_siglacee")).ToUpper
                        End If
                    End If
                    datStato.Clear()
                End If

                If strStatoDeb = "RSM" Then strStatoDeb = "SM"
                If strStatoDeb.Trim = "" Then strStatoDeb = "IT" 'se è vuoto nel cred vale ITALIA.

                ' Outside Italy and San Marino the item's own IBAN is used as given. A missing
                ' IBAN or BIC only adds a warning.
                If strStatoDeb.ToUpper <> "IT" And strStatoDeb.ToUpper <> "SM" Then
                    'Qui non ci sono conti correnti "numerici"
                    'Sarà sempre un IBAN estero.
                    strIbanDeb = NTSCStr(arrScade(i).Item("sc_iban"))
                    If Trim(strIbanDeb) = "" Then
                        strErr &= vbCrLf & oApp.Tr(Me, 130221483605934265, "Attenzione: codice IBAN debitore (ossia il campo 'IBAN estero') non indicato per la scadenza: |" & _
                            arrScade(i).Item("sc_conto").ToString & "| - |" & _
                            arrScade(i).Item("sc_annpar").ToString & "| - |" & _
                            arrScade(i).Item("sc_alfpar").ToString & "| - |" & _
                            arrScade(i).Item("sc_numpar").ToString & "| - |" & _
                            arrScade(i).Item("sc_numrata").ToString & "|.Si procedere comunque.")
                    End If

                    If NTSCStr(arrScade(i).Item("sc_swift")).Trim = "" And strStatoDeb.Trim <> "" And strStatoDeb.Trim <> "IT" Then
                        strErr &= vbCrLf & oApp.Tr(Me, 130378794174829212, "Attenzione: codice 'BIC/SWIFT' debitore estero non indicato per la scadenza: |" & _
                            arrScade(i).Item("sc_conto").ToString & "| - |" & _
                            arrScade(i).Item("sc_annpar").ToString & "| - |" & _
                            arrScade(i).Item("sc_alfpar").ToString & "| - |" & _
                            arrScade(i).Item("sc_numpar").ToString & "| - |" & _
                            arrScade(i).Item("sc_numrata").ToString & "|.Si procedere comunque.")
                    End If
                Else
                    ' For Italian or San Marino debtors, ABI and CAB both zero with an IBAN filled
                    ' in means the stored IBAN is used directly; every other case rebuilds the
                    ' IBAN from its parts.
                    If (NTSCInt(arrScade(i).Item("sc_abi")) = 0) And (NTSCInt(arrScade(i).Item("sc_cab")) = 0) And NTSCStr(arrScade(i).Item("sc_iban")).Trim <> "" Then
                        'caso ABI-CC-CAB vuoti ma IBAN compilato, proseguo con IBAN estero
                        strIbanDeb = NTSCStr(arrScade(i).Item("sc_iban"))
                    Else
                        If NTSCInt(arrScade(i).Item("sc_abi")) = 0 Or NTSCInt(arrScade(i).Item("sc_cab")) = 0 Then
                            If NTSCStr(arrScade(i).Item("sc_iban")).Trim <> "" Then
                                'caso ABI o CAB mancante ma IBAN impostato, mostro warning e procedo
                                strErr &= vbCrLf & oApp.Tr(Me, 130662454384884621, "Attenzione! Codice ABI e/o CAB mancante MA indicato il codice IBAM estero per la scadenza al |" & _
                                    NTSCDate(arrScade(i).Item("sc_datsca")).ToShortDateString & "| di conto/controp. |" & _
                                    arrScade(i).Item("sc_conto").ToString & "/" & arrScade(i).Item("sc_controp").ToString & "|. Impostare correttamente ABI e CAB, oppure azzerarli per usare l'IBAN estero.")
                            Else
                                'caso ABI o CAB mancante e IBAN non impostato, segnalo l'errore
                                strErr &= vbCrLf & oApp.Tr(Me, 130221486246273818, "Attenzione! Codice ABI e/o CAB mancante per la scadenza al |" & _
                                    NTSCDate(arrScade(i).Item("sc_datsca")).ToShortDateString & "| di conto/controp. |" & _
                                    arrScade(i).Item("sc_conto").ToString & "/" & arrScade(i).Item("sc_controp").ToString & "|.")
                            End If
                        End If
                        strAuxCin = Trim(NTSCStr(arrScade(i).Item("sc_cin")))
                        strAuxCc = UCase(NTSCStr(arrScade(i).Item("sc_numcc"))).Trim
                        'TROVATO # quindi PESCO IL CARATTERE ALFANUMERICO INSERITO DOPO # COME CIN
                        If InStr(strAuxCc, "#") > 0 Then
                            If InStr(strAuxCc, "#") < Len(strAuxCc) Then
                                If Not strAuxCin Like "[A-Z]" Or strAuxCc = "" Then
                                    strAuxCin = Mid(strAuxCc, InStr(strAuxCc, "#") + 1, 1)
                                End If
                            End If
                            If InStr(strAuxCc, "#") > 1 Then
                                strAuxCc = Left(strAuxCc, InStr(strAuxCc, "#") - 1)
                            Else
                                strAuxCc = ""
                            End If
                        End If

                        ' The account must be non-empty and at most 12 characters, because it is
                        ' left-padded to exactly 12 digits in the IBAN.
                        If strAuxCc = "" Or Len(strAuxCc) > 12 Then 'Campo obbligatorio
                            strErr &= vbCrLf & oApp.Tr(Me, 130221486319768546, "Attenzione! numero conto corrente non corretto |'" & NTSCStr(arrScade(i).Item("sc_numcc")) & "'| per la scadenza al |" & NTSCStr(arrScade(i).Item("sc_datsca")) & "| di conto/controp. |" & arrScade(i).Item("sc_conto").ToString & "/" & arrScade(i).Item("sc_controp").ToString & "|." & vbCrLf & vbCrLf & "Non rispetta la convenzione adottata: max 12 caratteri per il num. conto corrente.")
                        End If

                        If Not strAuxCin Like "[A-Z]" Then ' Campo obbligatorio
                            strErr &= vbCrLf & oApp.Tr(Me, 130221486385035415, "Attenzione! il carattere di controllo CIN deve essere un carattere alfabetico A-Z per la scadenza al |" & NTSCStr(arrScade(i).Item("sc_datsca")) & "| di conto/controp. |" & arrScade(i).Item("sc_conto").ToString & "/" & arrScade(i).Item("sc_controp").ToString & "|.")
                        End If

                        'Definizione dell'IBAN che prevede PREFISSO.CIN.ABI.CAB.N°CONTO
                        strIbanDeb = Trim(NTSCStr(arrScade(i).Item("sc_prefiban"))).ToUpper

                        If strIbanDeb = "" Then
                            strErr &= vbCrLf & oApp.Tr(Me, 130221486468750523, "Attenzione! Non è indicato il 'prefisso IBAN' per la scadenza al |" & NTSCStr(arrScade(i).Item("sc_datsca")) & "| di conto/controp. |" & arrScade(i).Item("sc_conto").ToString & "/" & arrScade(i).Item("sc_controp").ToString & "|.")
                        End If
                        If Len(strIbanDeb) <> 4 Then
                            strErr &= vbCrLf & oApp.Tr(Me, 130221486484669295, "Attenzione! Il 'prefisso IBAN', per la scadenza al |" & NTSCStr(arrScade(i).Item("sc_datsca")) & "| di conto/controp. |" & arrScade(i).Item("sc_conto").ToString & "/" & arrScade(i).Item("sc_controp").ToString & "| deve essere di 4 caratteri")
                        End If
                        If Left(strIbanDeb, 2) <> "IT" And Left(strIbanDeb, 2) <> "SM" Then
                            strErr &= vbCrLf & oApp.Tr(Me, 130221486573931767, "Attenzione! Il 'prefisso IBAN', per la scadenza al |" & NTSCStr(arrScade(i).Item("sc_datsca")) & "| di conto/controp. |" & arrScade(i).Item("sc_conto").ToString & "/" & arrScade(i).Item("sc_controp").ToString & "|, deve iniziare con i caratteri IT o SM.")
                        End If

                        ' The debtor IBAN has the same layout as the creditor's: prefix, CIN, ABI
                        ' padded to 5, CAB padded to 5, account padded to 12. A wrong prefix or
                        ' CIN still produces an IBAN, and strErr holds the warnings.
                        strIbanDeb = strIbanDeb & strAuxCin & Right("00000" & NTSCInt(arrScade(i).Item("sc_abi")), 5) & Right("00000" & NTSCInt(arrScade(i).Item("sc_cab")), 5) & Right("000000000000" & strAuxCc, 12)
                    End If

                End If

                ' A blank document letter is compared as a single space. With the default "X",
                ' only documents with letter X get the statement reference, or the item
                ' description when invoice references are to be printed.
                If IIf(Trim(NTSCStr(arrScade(i).Item("sc_alfdoc"))) = "", " ", Left(arrScade(i).Item("sc_alfdoc").ToString, 1)).ToString.ToUpper = strRiapriPartiteRaggPartita.ToUpper Then
                    If bStampaRiferimentiFatture Then
                        strRiferimentoPagam = NTSCStr(arrScade(i).Item("sc_descr"))
                    Else
                        strRiferimentoPagam = strRifEstrConto & CStr(arrScade(i).Item("sc_numdoc")) & "/" & strRiapriPartiteRaggPartita & " DEL " & NTSCDate(arrScade(i).Item("sc_datdoc")).ToString("dd/MM/yy")
                    End If
                Else
                    If NTSCInt(arrScade(i).Item("sc_controp")) <> 0 Then
                        ' The invoice reference reads prefix, number, "/" plus the letter (or two
                        ' spaces when there is none), " DEL " and the date as dd/MM/yy. The
                        ' counterpart code is appended after " C:" when it is not zero.
                        strRiferimentoPagam = strRifNsFatt & CStr(arrScade(i).Item("sc_numdoc")) & _
                            IIf(Trim(NTSCStr(arrScade(i).Item("sc_alfdoc"))) = "", "  ", "/" & Left(arrScade(i).Item("sc_alfdoc").ToString, 1)).ToString & _
                            " DEL " & NTSCDate(arrScade(i).Item("sc_datdoc")).ToString("dd/MM/yy") & " C:" & NTSCStr(arrScade(i).Item("sc_controp"))
                    Else
                        strRiferimentoPagam = strRifNsFatt & CStr(arrScade(i).Item("sc_numdoc")) & _
                            IIf(Trim(NTSCStr(arrScade(i).Item("sc_alfdoc"))) = "", "  ", "/" & Left(arrScade(i).Item("sc_alfdoc").ToString, 1)).ToString & _
                            " DEL " & NTSCDate(arrScade(i).Item("sc_datdoc")).ToString("dd/MM/yy")
                    End If
                End If

                ' CUP and CIG codes, when present, are appended after the reference with
                ' translated labels.
                If NTSCStr(arrScade(i).Item("sc_cup")).Trim <> "" Then
                    strRiferimentoPagam &= " " & oApp.Tr(Me, 130540426108281220, "CUP:") & NTSCStr(arrScade(i).Item("sc_cup")).Trim
                End If
                If NTSCStr(arrScade(i).Item("sc_cig")).Trim <> "" Then
                    strRiferimentoPagam &= " " & oApp.Tr(Me, 130540426286883070, "CIG:") & NTSCStr(arrScade(i).Item("sc_cig")).Trim
                End If

                strRiferimentoPagam = ConvStrFileAbi(strRiferimentoPagam)
                ' The remittance text is capped at 140 characters after conversion, so appended
                ' codes beyond that limit are cut off.
                strRiferimentoPagam = strRiferimentoPagam.PadRight(140).Substring(0, 140).Trim


                ' Both counters grow by one for each item, so InstrId is unique across the whole
                ' file. The third transaction of the file, sitting in block 2, gets EndToEndId
                ' MSGID-2-3.
                conDispCorrente += 1
                nNumeroDisposizEffettive += 1
                dTotImporto += NTSCDec(arrScade(i).Item("sc_importo"))

                sOut.Append(" <RLM:DrctDbtTxInf>" & vbCrLf)
                sOut.Append("  <RLM:PmtId>" & vbCrLf)
                sOut.Append("   <RLM:InstrId>" & strMsgId & "-" & conDispCorrente.ToString & "</RLM:InstrId>" & vbCrLf)
                sOut.Append("   <RLM:EndToEndId>" & strMsgId & "-" & nNumPmtInf.ToString & "-" & conDispCorrente.ToString & "</RLM:EndToEndId>" & vbCrLf)
                sOut.Append("  </RLM:PmtId>" & vbCrLf)

                ' The amount uses two decimals with the comma turned into a point, so 10,5 in an
                ' Italian culture is written as 10.50.
                sOut.Append("  <RLM:InstdAmt Ccy=""EUR"">" & NTSCDec(arrScade(i).Item("sc_importo")).ToString("0.00").Replace(",", ".") & "</RLM:InstdAmt>" & vbCrLf)
                sOut.Append("  <RLM:DrctDbtTx>" & vbCrLf)
                sOut.Append("   <RLM:MndtRltdInf>" & vbCrLf)
                sOut.Append("    <RLM:MndtId>" & NTSCStr(arrScade(i).Item("sc_idmandrid")).Trim & "</RLM:MndtId>" & vbCrLf)
                sOut.Append("    <RLM:DtOfSgntr>" & NTSCDate(arrScade(i).Item("sc_dtmandrid")).ToString("yyyy-MM-dd") & "</RLM:DtOfSgntr>" & vbCrLf)
                sOut.Append("    <RLM:AmdmntInd>false</RLM:AmdmntInd>" & vbCrLf)
                sOut.Append("   </RLM:MndtRltdInf>" & vbCrLf)
                sOut.Append("  </RLM:DrctDbtTx>" & vbCrLf)
                'BIC solo per IBAN non italiani/sammarinesi
                If Not strIbanDeb.ToUpper.StartsWith("IT") And Not strIbanDeb.ToUpper.StartsWith("SM") Then
                    sOut.Append("  <RLM:DbtrAgt>" & vbCrLf)
                    sOut.Append("   <RLM:FinInstnId>" & vbCrLf)
                    sOut.Append("    <RLM:BIC>" & NTSCStr(arrScade(i).Item("sc_swift")).Trim & "</RLM:BIC>" & vbCrLf)
                    sOut.Append("   </RLM:FinInstnId>" & vbCrLf)
                    sOut.Append("  </RLM:DbtrAgt>" & vbCrLf)
                End If
                sOut.Append("  <RLM:Dbtr>" & vbCrLf)
                sOut.Append("   <RLM:Nm>" & (strDenominazDeb & " " & strDenominazDeb2).PadRight(70).Substring(0, 70).Trim & "</RLM:Nm>" & vbCrLf)
                sOut.Append("   <RLM:PstlAdr>" & vbCrLf)
                sOut.Append("    <RLM:Ctry>" & strStatoDeb & "</RLM:Ctry>" & vbCrLf)
                sOut.Append("    <RLM:AdrLine>" & strIndirDeb.Trim & "</RLM:AdrLine>" & vbCrLf)
                sOut.Append("    <RLM:AdrLine>" & (strCapDeb & " " & strLocDeb & " " & strProvDeb).PadRight(70).Substring(0, 70).Trim & "</RLM:AdrLine>" & vbCrLf)
                sOut.Append("   </RLM:PstlAdr>" & vbCrLf)
                sOut.Append("  </RLM:Dbtr>" & vbCrLf)
                sOut.Append("  <RLM:DbtrAcct>" & vbCrLf)
                sOut.Append("   <RLM:Id>" & vbCrLf)
                sOut.Append("    <RLM:IBAN>" & strIbanDeb.Trim & "</RLM:IBAN>" & vbCrLf)
                sOut.Append("   </RLM:Id>" & vbCrLf)
                sOut.Append("  </RLM:DbtrAcct>" & vbCrLf)
                sOut.Append("  <RLM:Purp>" & vbCrLf)
                ' The purpose code is the same for every transaction: the business setting read at
                ' the start, CASH by default.
                sOut.Append("    <RLM:Cd>" & strCausaleRidSepa & "</RLM:Cd>" & vbCrLf)
                sOut.Append("  </RLM:Purp>" & vbCrLf)
                sOut.Append("  <RLM:RmtInf>" & vbCrLf)
                sOut.Append("   <RLM:Ustrd>" & strRiferimentoPagam & "</RLM:Ustrd>" & vbCrLf)
                sOut.Append("  </RLM:RmtInf>" & vbCrLf)
                sOut.Append(" </RLM:DrctDbtTxInf>" & vbCrLf)

            Next

            ' chiusura file Sepa
            sOut.Append("</RLM:PmtInf>" & vbCrLf)
            sOut.Append("</BODY:CBISDDReqLogMsg>" & vbCrLf)
            sOut.Append("</BODY:CBIEnvelSDDReqLogMsg>" & vbCrLf)
            sOut.Append("</CBIBdySDDReq>" & vbCrLf)
            strAuxdoc = sOut.ToString


            ' The count is the number of items, and the sum uses the point decimal. Items of
            ' 10.50, 20.00 and 5.25 give NbOfTxs 3 and CtrlSum 35.75.
            strAuxdoc = strAuxdoc.Replace("°NUM_DISP°", nNumeroDisposizEffettive.ToString)
            strAuxdoc = strAuxdoc.Replace("°TOT_DISP°", dTotImporto.ToString("0.00").Replace(",", "."))

            'scrivo il file...
            sw = New StreamWriter(strNomeFile, False)

            sw.Write(strAuxdoc)
            sw.Flush()
            sw.Close()


            'copia del file nella cartella indicata nelle opzioni
            strEstensFileAbi = oCldComm.GetSettingBusDitt(strDitta, "OPZIONI", ".", ".", "FileABICBICopiaIn", "", " ", "").Trim
            If strEstensFileAbi <> "" Then
                Try
                    ' A copy failure is ignored, so the method still returns True and strNomeFile
                    ' keeps only the original path.
                    File.Copy(strNomeFile, strEstensFileAbi.TrimEnd("\"c) & "\" & strNomeFileAbi, True)
                    strNomeFile &= vbCrLf & "e copiato in " & strEstensFileAbi.TrimEnd("\"c) & "\" & strNomeFileAbi
                Catch exc As Exception
                    'Lasciare proseguire
                End Try
            End If

            Return True

        Catch ex As Exception

            ' Closes the writer if the exception came after it was opened, then rethrows through
            ' the error handler instead of returning False.
            If sw IsNot Nothing Then sw.Close()

            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        Finally
            ' The tables are cleared on every exit path: success, validation return and exception.
            datScadDist.Clear()
            datDitta.Clear()
            datBankPresCbi.Clear()
        End Try

    End Function

End Class
