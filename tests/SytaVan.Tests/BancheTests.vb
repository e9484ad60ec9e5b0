Imports System.IO
Imports System.Linq
Imports System.Xml.Linq

''' <summary>
''' File bancari (RiBa, bonifici CBI e SEPA, RID e SDD, MAV, bonifici esteri) scritti da CLELBMENU
''' su una distinta (anno 2024, numero 42) seminata nel database dei test.
''' </summary>
Public Class BancheTests
    Inherits TestDb
    Implements IDisposable

    ''' <summary>
    ''' Written as dd/MM/yyyy; the header records expect it as ddMMyy, "010324", at columns 14-19.
    ''' </summary>
    Private Const DATA_DIST As String = "01/03/2024"
    ''' <summary>
    ''' Each instance gets its own folder under the temp path, and xUnit creates one instance per
    ''' fact. The trailing "/" lets file names be appended directly, as in strCartella &amp;
    ''' "Abi00042.asc".
    ''' </summary>
    Private ReadOnly strCartella As String = Path.Combine(Path.GetTempPath(), "banche_" & Guid.NewGuid.ToString("N")) & "/"
    ' risposta alla domanda MSG_YESNO e domande ricevute
    Private strRisposta As String = "NO"
    ''' <summary>
    ''' Collects the TipoEvento of each event received, across every call made on menus built by
    ''' Menu().
    ''' </summary>
    Private ReadOnly lstDomande As New List(Of String)

    ''' <summary>
    ''' Seeds company PROVA and accounts 100, 200 and 300. Account 300 has no postal code or
    ''' province, and its an_stato "D" points to the tabstat row that supplies "DE" and 94.
    ''' </summary>
    Public Sub New(ByVal oFixture As DbFixture)
        MyBase.New(oFixture)
        Directory.CreateDirectory(strCartella)
        Inserisci("tabanaz", "codditt", "PROVA", "tb_azrags1", "ALFA SRL", "tb_azindir", "VIA ROMA 1", "tb_azcap", "20100",
                  "tb_azcitta", "MILANO", "tb_azprov", "MI", "tb_azpiva", "01234567890")
        ' an_contatt "CLI-100" is the customer code the RID record 10 expects at columns 98-113.
        Inserisci("anagra", "codditt", "PROVA", "an_conto", 100, "an_descr1", "BETA SPA", "an_indir", "VIA VERDI 2", "an_cap", "10100",
                  "an_citta", "TORINO", "an_prov", "TO", "an_pariva", "09876543210", "an_contatt", "CLI-100")
        Inserisci("anagra", "codditt", "PROVA", "an_conto", 200, "an_descr1", "GAMMA SNC", "an_indir", "CORSO ITALIA 3", "an_cap", "00184",
                  "an_citta", "ROMA", "an_prov", "RM", "an_pariva", "11122233344")
        Inserisci("anagra", "codditt", "PROVA", "an_conto", 300, "an_descr1", "DELTA GMBH", "an_indir", "HAUPTSTRASSE 5",
                  "an_citta", "BERLIN", "an_stato", "D")
        Inserisci("tabstat", "tb_codstat", "D", "tb_siglacee", "DE", "tb_cod770", 94)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deletes recursively, so the network-copy subfolder made by the foreign-transfer test
        ' goes too.
        If Directory.Exists(strCartella) Then Directory.Delete(strCartella, True)
    End Sub

#Region "Aiuti"
    ' INSERT con coppie colonna, valore
    Private Sub Inserisci(ByVal strTabella As String, ByVal ParamArray arCampi() As Object)
        ' A repeated column name overwrites the earlier value, which is how arAltri in Banca and
        ' Scadenza replaces defaults; an odd number of arguments throws at arCampi(i + 1).
        Dim dic As New Dictionary(Of String, Object)
        For i As Integer = 0 To arCampi.Length - 1 Step 2
            dic(CStr(arCampi(i))) = arCampi(i + 1)
        Next
        ' Keys and Values enumerate in the same order, so column n gets parameter $n; for three
        ' columns this gives "VALUES ($1, $2, $3)".
        oDb.Esegui("INSERT INTO " & strTabella & " (" & String.Join(", ", dic.Keys) & ") VALUES (" &
                   String.Join(", ", Enumerable.Range(1, dic.Count).Select(Function(n) "$" & n)) & ")", dic.Values.ToArray)
    End Sub

    ' la nostra banca 1 (IBAN IT60X0300201600000000123456); arAltri sostituisce colonne
    Private Sub Banca(ByVal ParamArray arAltri() As Object)
        ' Bank 1 defaults; arAltri is appended, so Banca("tb_cin", "") clears the CIN. The
        ' expected IBAN IT60X0300201600000000123456 is prefix IT60, CIN X, ABI 3002 padded to
        ' 03002, CAB 1600 padded to 01600 and account 123456 padded to 12 digits.
        Dim arCampi As New List(Of Object) From {"codditt", "PROVA", "tb_codbanc", 1, "tb_rifriba", "A1B2C", "tb_abi", 3002, "tb_cab", 1600,
            "tb_csbf", "123456", "tb_prefiban", "IT60", "tb_cin", "X", "tb_codcuc", "CUC12345", "tb_swift", "BCITITMM",
            "tb_rididcred", "IT97ZZZ0000012345"}
        arCampi.AddRange(arAltri)
        Inserisci("tabbanc", arCampi.ToArray)
    End Sub

    ' scadenza della distinta 2024/42, fattura 125/A del 05/03/2024, banca del conto IT40K0542811101000000987654
    Private Sub Scadenza(ByVal nConto As Integer, ByVal nNumpar As Integer, ByVal dtScad As Date, ByVal dImporto As Decimal,
                         ByVal strTippaga As String, ByVal ParamArray arAltri() As Object)
        ' sc_importo, sc_importoda and sc_impvalda start equal. The counterpart bank (IT40, K,
        ' 5428, 11101, 987654) makes IT40K0542811101000000987654 in the same way as bank 1.
        Dim arCampi As New List(Of Object) From {"codditt", "PROVA", "sc_conto", nConto, "sc_annpar", 2024, "sc_alfpar", "A",
            "sc_numpar", nNumpar, "sc_numrata", 1, "sc_datsca", dtScad, "sc_annodist", 2024, "sc_numdist", 42, "sc_tippaga", strTippaga,
            "sc_codbanc", 1, "sc_importo", dImporto, "sc_importoda", dImporto, "sc_impvalda", dImporto, "sc_abi", 5428, "sc_cab", 11101,
            "sc_numcc", "987654", "sc_cin", "K", "sc_prefiban", "IT40", "sc_datdoc", New Date(2024, 3, 5), "sc_numdoc", 125, "sc_alfdoc", "A"}
        arCampi.AddRange(arAltri)
        Inserisci("scaden", arCampi.ToArray)
    End Sub

    Private Sub Rispondi(ByVal sender As Object, ByRef e As NTSEventArgs)
        lstDomande.Add(e.TipoEvento)
        ' Writing RetValue on the event's object is what the generator reads back as the answer.
        e.RetValue = strRisposta
    End Sub

    Private Function Menu() As CLELBMENU
        Dim oMenu As CLELBMENU = NuovoMenu()
        ' Each call builds a new menu, so a second Menu() sees options inserted after the first.
        AddHandler oMenu.RemoteEvent, AddressOf Rispondi
        Return oMenu
    End Function

    ' dispatcher sulla distinta 2024/42
    Private Function Distinta(ByVal oMenu As CLELBMENU, ByVal strTipoScad As String, ByVal strTippaga As String, ByRef strFile As String, ByRef strErr As String,
                              Optional ByVal bRaggruppa As Boolean = False, Optional ByVal strDtdist As String = DATA_DIST, Optional ByVal lNum As Integer = 42) As Boolean
        ' Only the scadenza type, tippaga, grouping, date and distinta number vary; company PROVA,
        ' operator "op", year 2024 and the output folder stay fixed.
        Return oMenu.GenAbiBonifRiba("PROVA", "op", strDtdist, "", strFile, strTipoScad, strTippaga, 2024, lNum, " ", False, False, False,
                                     bRaggruppa, False, False, strCartella, strErr)
    End Function

    ' righe del file, ognuna di 120 caratteri ASCII (anche in byte)
    Private Shared Function Record120(ByVal strFile As String, ByVal nRighe As Integer) As String()
        Dim arRighe() As String = File.ReadAllLines(strFile)
        Assert.Equal(nRighe, arRighe.Length)
        Assert.All(arRighe, Sub(r) Assert.Equal(120, r.Length))
        ' The byte length must equal lines × (120 + newline length), for example 16 × 122 on CRLF.
        ' A multibyte character or a missing final newline fails this check.
        Assert.Equal(CLng(nRighe * (120 + Environment.NewLine.Length)), New FileInfo(strFile).Length)
        Return arRighe
    End Function

    ' colonne da nDa a nA (da 1)
    Private Shared Function Col(ByVal strRiga As String, ByVal nDa As Integer, ByVal nA As Integer) As String
        ' 1-based and inclusive: Col(r, 114, 114) is the single character at index 113.
        Return strRiga.Substring(nDa - 1, nA - nDa + 1)
    End Function

    Private Shared Function Valori(ByVal oXml As XContainer, ByVal strNome As String) As List(Of String)
        ' Matches on LocalName, so the XML namespace is ignored; elements come back in document
        ' order, and callers use Single, First or Last to also check how many there are.
        Return oXml.Descendants.Where(Function(x) x.Name.LocalName = strNome).Select(Function(x) x.Value).ToList
    End Function

    Private Shared Function Nodo(ByVal oXml As XContainer, ByVal strNome As String) As XElement
        ' First throws when no element matches, so a missing node fails the test.
        Return oXml.Descendants.First(Function(x) x.Name.LocalName = strNome)
    End Function
#End Region

#Region "Lavori"
    <Fact>
    Public Sub GenAbiBonifRiba_InstradaPerTipoPagamentoERifiutaIlResto()
        Banca()
        Scadenza(100, 1, New Date(2024, 3, 31), 10D, "2")
        Scadenza(200, 1, New Date(2024, 3, 31), 20D, "5")
        Dim oMenu As CLELBMENU = Menu()
        Dim strFile As String = "", strErr As String = ""

        ' attive con RiBa: file Abi; passive con SDD (5): bonifico, con la domanda SEPA
        Assert.True(Distinta(oMenu, "A", "2", strFile, strErr))
        ' The file name is "Abi" plus the distinta number padded to five digits: 42 gives
        ' Abi00042.asc.
        Assert.Equal(strCartella & "Abi00042.asc", strFile)
        Assert.Empty(lstDomande)
        Assert.True(Distinta(oMenu, "P", "5", strFile, strErr))
        Assert.Equal(strCartella & "Bon00042.asc", strFile)
        ' lstDomande accumulates across both calls, so only the passive call asked the question.
        Assert.Equal({"MSG_YESNO"}, lstDomande)
        Assert.Equal("", strErr)

        ' RiBa passive: non prevista
        Assert.False(Distinta(oMenu, "P", "2", strFile, strErr))
        ' Passive scadenze with tippaga "2" are refused, and no file is written.
        Assert.Contains("Generazione file ABI non prevista", strErr)
        ' distinta senza scadenze
        strErr = ""
        ' Distinta 43 has no seeded scadenze.
        Assert.False(Distinta(oMenu, "A", "2", strFile, strErr, lNum:=43))
        Assert.Contains("Nessuna scadenza autorizzata", strErr)
        ' Only Abi00042.asc and Bon00042.asc exist, so the two refused calls created nothing.
        Assert.Equal(2, Directory.GetFiles(strCartella).Length)
    End Sub

    <Fact>
    Public Sub GenAbiRiba_DueEffettiSetteRecordCiascunoEPiede()
        Banca()
        Scadenza(100, 1, New Date(2024, 3, 31), 123.45D, "2")
        Scadenza(100, 2, New Date(2024, 4, 30), 10D, "2", "sc_numdoc", 126)
        Dim strFile As String = "", strErr As String = ""

        Assert.True(Distinta(Menu(), "A", "2", strFile, strErr))
        Assert.Equal("", strErr)
        ' 16 = one header + 7 records per effect × 2 + one footer.
        Dim r() As String = Record120(strCartella & "Abi00042.asc", 16)
        Assert.Equal(" IBA1B2C03002010324Dist. 000000042-2024", Col(r(0), 1, 39))
        ' "E" is the currency letter at column 114; with nValuta = 100 it becomes "I".
        Assert.Equal("E", Col(r(0), 114, 114))
        Assert.Equal({" IB", " 14", " 20", " 30", " 40", " 50", " 51", " 70", " 14"}, r.Take(9).Select(Function(x) Col(x, 1, 3)))
        ' 14: scadenza, importo in centesimi, nostra banca, banca del debitore, SIA
        Assert.Equal("0000001", Col(r(1), 4, 10))
        Assert.Equal("310324", Col(r(1), 23, 28))
        ' After the fixed "30000", the amount in cents fills 13 digits: 123.45 gives 12345, then
        ' "0000000012345", followed by "-".
        Assert.Equal("30000" & "0000000012345" & "-", Col(r(1), 29, 47))
        ' Our bank is written as ABI + CAB + account with no prefix or CIN; the debtor's bank
        ' follows in the same layout.
        Assert.Equal("0300201600000000123456", Col(r(1), 48, 69))
        Assert.Equal("0542811101000000987654", Col(r(1), 70, 91))
        ' Our SIA code followed by a fixed "4"; the CBI transfer record has "5" here.
        Assert.Equal("A1B2C4", Col(r(1), 92, 97))
        Assert.Equal("E", Col(r(1), 120, 120))
        ' 30: debitore e partita IVA; 50: riferimento alla fattura e partita IVA della ditta
        Assert.Equal("BETA SPA".PadRight(30), Col(r(3), 11, 40))
        Assert.Equal("09876543210".PadRight(16), Col(r(3), 71, 86))
        ' The document number is right-aligned in five characters after "N. ", with "NS." because
        ' the scadenze are active.
        Assert.Equal("RIF. NS. FATT. N.   125/A DEL 05/03/24", Col(r(5), 11, 48))
        Assert.Equal("01234567890".PadRight(16), Col(r(5), 101, 116))
        ' r(8) is the second effect's record 14, numbered 0000002.
        Assert.Equal("0000002", Col(r(8), 4, 10))
        ' EF: 2 effetti, 133,45 euro, 16 record
        Assert.Equal(" EFA1B2C03002010324Dist. 000000042-2024", Col(r(15), 1, 39))
        ' Footer: count 2, total in cents 12345 + 1000 = 13345 over 15 digits, a zero second
        ' total, then 16 records.
        Assert.Equal("0000002" & "000000000013345" & "000000000000000" & "0000016", Col(r(15), 46, 89))
    End Sub

    <Fact>
    Public Sub GenAbiBonif_RispostaNo_TracciatoCbiOttoRecordPerBonifico()
        Banca()
        Scadenza(200, 1, New Date(2024, 3, 31), 1234.56D, "3")
        Scadenza(200, 2, New Date(2024, 4, 30), 100D, "3", "sc_numdoc", 126)
        Dim strFile As String = "", strErr As String = ""

        Assert.True(Distinta(Menu(), "P", "3", strFile, strErr))
        ' Answering NO keeps the CBI text layout.
        Assert.Equal({"MSG_YESNO"}, lstDomande)
        Assert.Equal("", strErr)
        Assert.Single(Directory.GetFiles(strCartella))
        ' 18 = one header + 8 records per transfer × 2 + one footer.
        Dim r() As String = Record120(strCartella & "Bon00042.asc", 18)
        Assert.Equal(" PCA1B2C03002010324Dist. 000000042-2024", Col(r(0), 1, 39))
        Assert.Equal({" 10", " 16", " 17", " 20", " 30", " 40", " 50", " 70", " 10"}, r.Skip(1).Take(9).Select(Function(x) Col(x, 1, 3)))
        ' 10: data di valuta = scadenza, importo in centesimi con "+", beneficiario sul conto
        Assert.Equal("310324" & "000000" & "48000" & "0000000123456" & "+", Col(r(1), 17, 47))
        Assert.Equal("0300201600000000123456" & "0542811101000000987654" & "A1B2C" & "5", Col(r(1), 48, 97))
        ' 16 characters holding account code 200, zero-padded.
        Assert.Equal("0000000000000200", Col(r(1), 98, 113))
        ' 16/17: IBAN nostro e del beneficiario; 30: beneficiario; 50: fattura; 70: CIN
        Assert.Equal("IT60X0300201600000000123456", Col(r(2), 11, 37))
        Assert.Equal("IT40K0542811101000000987654", Col(r(3), 11, 37))
        Assert.Equal("GAMMA SNC".PadRight(30), Col(r(5), 11, 40))
        ' Passive scadenze use "VS." where active ones use "NS.".
        Assert.Equal("RIF. VS. FATT. N.   125/A DEL 05/03/24", Col(r(7), 11, 48))
        Assert.Equal("K", Col(r(8), 111, 111))
        Assert.Equal("300424", Col(r(9), 17, 22))
        ' EF: 2 bonifici, totale 1334,56 negli accrediti, 18 record
        Assert.Equal("0000002" & "000000000000000" & "000000000133456" & "0000018", Col(r(17), 46, 89))
    End Sub

    <Fact>
    Public Sub GenAbiBonifSepa_NazionaleUnXmlPerScadenzaConIdentificativiDistinti()
        Banca()
        Scadenza(200, 1, New Date(2024, 3, 31), 1234.56D, "3")
        Scadenza(200, 2, New Date(2024, 4, 30), 100D, "3", "sc_numdoc", 126)
        ' "YES" takes the SEPA branch: one XML file per due date instead of the .asc file.
        strRisposta = "YES"
        Dim strFile As String = "", strErr As String = ""

        Assert.True(Distinta(Menu(), "P", "3", strFile, strErr))
        Assert.Equal("", strErr)
        ' Named "Bon" + the five-digit number + "_" + the due date as ddMMyy.
        Dim arFile() As String = {strCartella & "Bon00042_310324.xml", strCartella & "Bon00042_300424.xml"}
        Assert.Equal(arFile.OrderBy(Function(f) f), Directory.GetFiles(strCartella).OrderBy(Function(f) f))
        ' strFile lists each written path between CRLF pairs.
        Assert.Equal(vbCrLf & arFile(0) & vbCrLf & vbCrLf & arFile(1) & vbCrLf, strFile)

        Dim xMar As XDocument = XDocument.Load(arFile(0))
        Dim xApr As XDocument = XDocument.Load(arFile(1))
        Assert.Equal({"1", "1"}, {Valori(xMar, "NbOfTxs").Single, Valori(xApr, "NbOfTxs").Single})
        ' Amounts use a dot and two decimals, so 100 is written as "100.00".
        Assert.Equal({"1234.56", "100.00"}, {Valori(xMar, "CtrlSum").Single, Valori(xApr, "CtrlSum").Single})
        Assert.Equal("100.00", Valori(xApr, "InstdAmt").Single)
        Assert.Equal({"2024-03-31", "2024-04-30"}, {Valori(xMar, "ReqdExctnDt").Single, Valori(xApr, "ReqdExctnDt").Single})
        Assert.Equal("IT60X0300201600000000123456", Valori(Nodo(xMar, "DbtrAcct"), "IBAN").Single)
        ' MmbId carries our ABI, padded to 03002.
        Assert.Equal("03002", Valori(xMar, "MmbId").Single)
        Assert.Equal("IT40K0542811101000000987654", Valori(Nodo(xMar, "CdtrAcct"), "IBAN").Single)
        Assert.Equal("GAMMA SNC", Valori(Nodo(xMar, "Cdtr"), "Nm").Single)
        ' A domestic creditor gets country IT plus two address lines: street, then postal code,
        ' city and province.
        Assert.Equal({"IT", "CORSO ITALIA 3", "00184 ROMA RM"}, Nodo(xMar, "Cdtr").Descendants.Where(Function(x) x.Name.LocalName = "Ctry" OrElse x.Name.LocalName = "AdrLine").Select(Function(x) x.Value))
        Assert.Contains("SUPP", Valori(xMar, "Cd"))
        ' The CUC is the last Id under InitgPty.
        Assert.Equal("CUC12345", Valori(Nodo(xMar, "InitgPty"), "Id").Last)
        ' In XML the number follows "N. " with one space, without the five-character padding of
        ' the text layout.
        Assert.Equal("RIF. VS. FATT. N. 125/A DEL 05/03/24", Valori(xMar, "Ustrd").Single)
        Assert.Equal("RIF. VS. FATT. N. 126/A DEL 05/03/24", Valori(xApr, "Ustrd").Single)
        ' identificativi: MsgId diverso tra i due file, ripreso da PmtInfId ed EndToEndId
        Dim strIdMar As String = Valori(xMar, "MsgId").Single
        Dim strIdApr As String = Valori(xApr, "MsgId").Single
        ' The MsgId is the company code followed by 12 digits.
        Assert.Matches("^PROVA\d{12}$", strIdMar)
        Assert.NotEqual(strIdMar, strIdApr)
        Assert.Equal(strIdApr, Valori(xApr, "PmtInfId").Single)
        ' EndToEndId is the MsgId followed by "-1" for the file's only transaction.
        Assert.Equal(strIdApr & "-1", Valori(xApr, "EndToEndId").Single)
    End Sub

    <Fact>
    Public Sub GenAbiBonifSepa_EsteroDaGenBonifEstRispostaSi()
        Banca()
        ' Clears the domestic bank fields and supplies a foreign IBAN and SWIFT instead.
        Scadenza(300, 1, New Date(2024, 3, 31), 500D, "3", "sc_iban", "DE89370400440532013000", "sc_swift", "COBADEFFXXX",
                 "sc_abi", 0, "sc_cab", 0, "sc_numcc", "", "sc_cin", "", "sc_prefiban", "")
        strRisposta = "YES"
        Dim strFile As String = "", strErr As String = ""

        Assert.True(Menu().GenBonifEst("PROVA", "op", DATA_DIST, "", strFile, "P", "3", 2024, 42, " ", False, strCartella, strErr))
        Assert.Equal({"MSG_YESNO"}, lstDomande)
        Assert.Equal("", strErr)
        ' Foreign files use the prefix "Bone" and only four digits of the number: 42 gives 0042.
        Assert.Equal({strCartella & "Bone0042_310324.xml"}, Directory.GetFiles(strCartella))
        Dim xEst As XDocument = XDocument.Load(strCartella & "Bone0042_310324.xml")
        Assert.Equal("500.00", Valori(xEst, "CtrlSum").Single)
        Assert.Equal("DE89370400440532013000", Valori(Nodo(xEst, "CdtrAcct"), "IBAN").Single)
        Assert.Equal("COBADEFFXXX", Valori(Nodo(xEst, "CdtrAgt"), "BIC").Single)
        ' paese dalla tabella stati, citta' invece delle righe d'indirizzo, segnalazione DEBT, niente SUPP
        Assert.Equal({"BERLIN", "DE"}, Nodo(xEst, "Cdtr").Descendants.Where(Function(x) x.Name.LocalName = "TwnNm" OrElse x.Name.LocalName = "Ctry").Select(Function(x) x.Value))
        Assert.Empty(Valori(Nodo(xEst, "Cdtr"), "AdrLine"))
        ' DEBT appears only here, and the domestic SUPP code is absent.
        Assert.Equal("DEBT", Valori(xEst, "DbtCdtRptgInd").Single)
        Assert.DoesNotContain("SUPP", Valori(xEst, "Cd"))
    End Sub

    <Fact>
    Public Sub GenRid_SeiRecordPerEffettoCodiceClienteEVeloce()
        Banca()
        ' Sets RidVeloce for company PROVA under BSCGDIST; the next assertions expect "V" in four
        ' places.
        oDb.Esegui("INSERT INTO impostazioni VALUES ('PROVA', 'BSCGDIST', 'OPZIONI', '.', 'RidVeloce', '-1')")
        ' The account "1234#K" has a CIN after "#" that must not reach the file.
        Scadenza(100, 1, New Date(2024, 3, 31), 50D, "1", "sc_numcc", "1234#K")
        Scadenza(100, 2, New Date(2024, 4, 30), 25.5D, "1")
        Dim strFile As String = "", strErr As String = ""

        Assert.True(Menu().GenRid("PROVA", "op", DATA_DIST, strFile, "A", "1", 2024, 42, " ", False, True, True, False, False, strCartella, strErr))
        Assert.Equal("", strErr)
        Assert.Equal(strCartella & "Rid00042.asc", strFile)
        ' 14 = one header + 6 records per effect × 2 + one footer.
        Dim r() As String = Record120(strFile, 14)
        Assert.Equal(" IRA1B2C03002010324Dist. 000000042-2024", Col(r(0), 1, 39))
        Assert.Equal({" 10", " 20", " 30", " 40", " 50", " 70", " 10"}, r.Skip(1).Take(7).Select(Function(x) Col(x, 1, 3)))
        ' 10: scadenza due volte, 50000, importo; conto del debitore senza "#CIN", allineato a destra
        Assert.Equal("310324" & "      " & "310324" & "50000" & "0000000005000" & "-", Col(r(1), 11, 47))
        ' Our account is left-aligned and space-padded to 12 here, unlike RiBa, which zero-pads
        ' it.
        Assert.Equal("03002" & "01600" & "123456      ", Col(r(1), 48, 69))
        ' The debtor account "1234" is zero-padded on the left to 000000001234.
        Assert.Equal("05428" & "11101" & "000000001234" & "A1B2C" & "4", Col(r(1), 70, 97))
        Assert.Equal("CLI-100".PadRight(16), Col(r(1), 98, 113))
        ' r(7) is the second effect's record 10, whose debtor account is 987654.
        Assert.Equal("000000987654", Col(r(7), 80, 91))
        Assert.Equal("RIF. NS. FATT. N.   125/A DEL 05/03/24", Col(r(5), 11, 48))
        ' RidVeloce: V in testa, in coda e in ogni record 10
        Assert.Equal({"V", "V", "V", "V"}, {Col(r(0), 113, 113), Col(r(1), 119, 119), Col(r(7), 119, 119), Col(r(13), 113, 113)})
        Assert.Equal("E", Col(r(1), 120, 120))
        ' 50 + 25.50 euros = 7550 cents.
        Assert.Equal("0000002" & "000000000007550" & "000000000000000" & "0000014", Col(r(13), 46, 89))
    End Sub

    <Fact>
    Public Sub GenRidSepa_BlocchiPerSequenzaEScadenza()
        Banca()
        ' Two scadenze due 31/03 with sequence P and one due 30/04 with sequence R should give two
        ' payment blocks.
        Scadenza(100, 1, New Date(2024, 3, 31), 100D, "1", "sc_tiporid", "C", "sc_tiposeqrid", "P", "sc_idmandrid", "MND1", "sc_dtmandrid", New Date(2023, 1, 10))
        Scadenza(100, 2, New Date(2024, 3, 31), 50.25D, "1", "sc_tiporid", "C", "sc_tiposeqrid", "P", "sc_idmandrid", "MND2", "sc_dtmandrid", New Date(2023, 1, 10))
        Scadenza(100, 3, New Date(2024, 4, 30), 20D, "1", "sc_tiporid", "C", "sc_tiposeqrid", "R", "sc_idmandrid", "MND1", "sc_dtmandrid", New Date(2023, 1, 10))
        Dim strFile As String = "", strErr As String = ""

        Assert.True(Menu().GenRidSepa("PROVA", "op", DATA_DIST, strFile, "A", "1", 2024, 42, " ", False, True, False, False, False, strCartella, strErr))
        Assert.Equal("", strErr)
        Assert.Equal(strCartella & "Rid00042.xml", strFile)
        Dim xRid As XDocument = XDocument.Load(strFile)
        Assert.Equal("INC-SDDC-01", Valori(xRid, "PhyMsgTpCd").Single)
        Assert.Equal("3", Valori(xRid, "NbOfTxs").Single)
        ' 100 + 50.25 + 20 = 170.25.
        Assert.Equal("170.25", Valori(xRid, "CtrlSum").Single)
        ' Sequence P becomes FRST and R becomes RCUR, one SeqTp per block.
        Assert.Equal({"FRST", "RCUR"}, Valori(xRid, "SeqTp"))
        Assert.Equal({"2024-03-31", "2024-04-30"}, Valori(xRid, "ReqdColltnDt"))
        Assert.Equal({"CORE", "CORE"}, Valori(xRid, "LclInstrm"))
        Assert.Equal("IT97ZZZ0000012345", Valori(Nodo(xRid, "CdtrSchmeId"), "Id").Last)
        Assert.Equal("IT60X0300201600000000123456", Valori(Nodo(xRid, "CdtrAcct"), "IBAN").Single)
        Dim strMsgId As String = Valori(xRid, "MsgId").Single
        ' The format is MsgId-block-progressive, and the progressive keeps counting across blocks:
        ' the third transaction, in block 2, is "-2-3".
        Assert.Equal({strMsgId & "-1-1", strMsgId & "-1-2", strMsgId & "-2-3"}, Valori(xRid, "EndToEndId"))
        Assert.Equal("20.00", Valori(xRid, "InstdAmt").Last)
        Assert.Equal("IT40K0542811101000000987654", Valori(Nodo(xRid, "DbtrAcct"), "IBAN").Single)
        Assert.Equal("BETA SPA", Valori(Nodo(xRid, "Dbtr"), "Nm").Single)
        Assert.Equal("CASH", Valori(Nodo(xRid, "Purp"), "Cd").Single)
        ' SDD writes "N." with no space before the number.
        Assert.Equal("RIF. NS. FATT. N.125/A DEL 05/03/24", Valori(xRid, "Ustrd").First)
    End Sub

    <Fact>
    Public Sub GenMav_StandardRecordDa120ConDescrizione()
        Banca()
        Scadenza(100, 1, New Date(2024, 3, 31), 80D, "4", "sc_descr", "CANONE MARZO")
        Scadenza(100, 2, New Date(2024, 4, 30), 20D, "4")
        Dim strFile As String = "", strErr As String = ""

        Assert.True(Menu().GenMav("PROVA", "op", DATA_DIST, "", strFile, "A", "4", 2024, 42, " ", False, True, False, strCartella, strErr))
        Assert.Equal("", strErr)
        Assert.Equal(strCartella & "Mav00042.asc", strFile)
        ' 7 record per MAV, uno in piu' per la descrizione
        Dim r() As String = Record120(strFile, 17)
        ' The MAV header ends in year & number, "202442", padded to 20, instead of RiBa's "Dist."
        ' text.
        Assert.Equal(" IMA1B2C03002010324" & "202442".PadRight(20), Col(r(0), 1, 39))
        Assert.Equal("E 00000", Col(r(0), 114, 120))
        ' The first effect has two records 59, the second has one; 17 = 1 + 8 + 7 + 1.
        Assert.Equal({" 14", " 20", " 30", " 40", " 51", " 59", " 59", " 70", " 14"}, r.Skip(1).Take(9).Select(Function(x) Col(x, 1, 3)))
        ' Due date, the fixed "07000", 80 euros as 0000000008000, "-", then our ABI, CAB and
        ' space-padded account.
        Assert.Equal("310324" & "07000" & "0000000008000" & "-" & "03002" & "01600" & "123456      ", Col(r(1), 23, 69))
        Assert.Equal("A1B2C" & "4" & "100".PadRight(16), Col(r(1), 92, 113))
        ' 59: riferimento alla fattura, poi conto, anno, serie, numero e rata della partita
        Assert.Equal("RIF.NS.FATT.N.    125/A DEL 05/03/24", Col(r(6), 11, 46))
        ' Account 100 over 9 digits, year 2024, series A, number 000001 and rate 01.
        Assert.Equal("000000100" & "2024" & "A" & "000001" & "01", Col(r(6), 66, 87))
        Assert.Equal("CANONE MARZO", Col(r(7), 11, 65).TrimEnd)
        ' r(14) is the second effect's only record 59; its record 70 follows at r(15).
        Assert.Equal(" 59", Col(r(14), 1, 3))
        ' 80 + 20 = 100 euros, written as 10000 cents.
        Assert.Equal("0000002" & "000000000010000" & "000000000000000" & "0000017", Col(r(16), 46, 89))
        Assert.Equal("E000000", Col(r(16), 114, 120))
    End Sub

    <Fact>
    Public Sub GenBonifEst_RispostaNo_TracciatoEsteroESwiftAzzeratoSenzaFiliale()
        Banca()
        ' ABI 3002 maps to our BIC BCITITMM.
        Inserisci("abi", "abicodabi", 3002, "abicodalf", "BCITITMM")
        ' Branch 1111/2222 supplies the first beneficiary's SWIFT and state D.
        Inserisci("cab", "abccodcab", 2222, "abccodabi", 1111, "abcswift", "COBADEFFXXX", "abcstato", "D")
        Scadenza(300, 1, New Date(2024, 3, 31), 1234.5D, "3", "sc_abi", 1111, "sc_cab", 2222, "sc_iban", "DE89370400440532013000", "sc_cauval", "10102")
        ' filiale non in tabella CAB: niente SWIFT
        Scadenza(300, 2, New Date(2024, 4, 30), 13000D, "3", "sc_abi", 3333, "sc_cab", 4444, "sc_iban", "DE02120300000000202051", "sc_cauval", "10102")
        Dim strFile As String = "", strErr As String = ""

        Assert.True(Menu().GenBonifEst("PROVA", "op", DATA_DIST, "", strFile, "P", "3", 2024, 42, " ", False, strCartella, strErr))
        Assert.Equal({"MSG_YESNO"}, lstDomande)
        ' The missing-branch scadenza only adds a message listing account, year, series, number
        ' and rate; the call still returns True and writes the file.
        Assert.Contains("impossibile determinare lo stato della banca per la scadenza: 300 - 2024 - A - 2 - 1", strErr.Replace("|", ""))
        Assert.Equal(strCartella & "Bone0042.asc", strFile)
        ' 14 = one header + 6 records per transfer × 2 + one footer.
        Dim r() As String = Record120(strFile, 14)
        Assert.Equal(" PEA1B2C03002010324" & "202442".PadRight(20), Col(r(0), 1, 39))
        Assert.Equal({" H1", " P1", " PH", " P5", " P8", " P9", " H1"}, r.Skip(1).Take(7).Select(Function(x) Col(x, 1, 3)))
        Assert.Equal("PAYORDD  93AUN450" & "000000300" & "2024A" & "000001" & "01", Col(r(1), 11, 49))
        Assert.Equal("IN", Col(r(1), 107, 108))
        ' A comma decimal over 18 characters, then the currency: 1234.50 becomes
        ' 000000000001234,50EUR.
        Assert.Equal("000000000001234,50" & "EUR", Col(r(2), 14, 34))
        ' PH: nostro IBAN e BIC (da ABI), IBAN e SWIFT del beneficiario
        Assert.Equal("IT60X0300201600000000123456".PadRight(34) & "BCITITMM   ", Col(r(3), 11, 55))
        Assert.Equal("DE89370400440532013000".PadRight(34) & "COBADEFFXXX", Col(r(3), 61, 105))
        Assert.Equal("DELTA GMBH".PadRight(35) & "HAUPTSTRASSE 5".PadRight(35) & "BERLIN", Col(r(4), 14, 89).TrimEnd)
        Assert.Equal("380" & "1A".PadRight(17) & "171" & "20240305" & "102", Col(r(5), 11, 44))
        Assert.Equal("INF", Col(r(6), 17, 19))
        Assert.Equal("10102", Col(r(6), 60, 64))
        ' tb_cod770 94 of state D, zero-padded to three digits.
        Assert.Equal("094", Col(r(6), 103, 105))
        ' seconda scadenza: banca nazionale, SWIFT vuoto (non quello della prima), oltre 12500 euro
        Assert.Equal("DO", Col(r(7), 107, 108))
        ' The SWIFT field is 11 spaces, so no value is carried over from the previous scadenza.
        Assert.Equal("DE02120300000000202051".PadRight(34) & Space(11), Col(r(9), 61, 105))
        Assert.Equal("EMI", Col(r(12), 17, 19))
        ' Count 2, twelve spaces, 1234.50 + 13000 = 14234,50, then 14 records.
        Assert.Equal("0000002" & Space(12) & "000000000014234,50" & "0000014", Col(r(13), 46, 89))

        ' copia in una cartella di rete "\\server\..." (qui un nome nella cartella del test): le sue due barre restano
        Dim strCopia As String = strCartella & "\\srv\bon\"
        oDb.Esegui("INSERT INTO impostazioni VALUES ('PROVA', 'OPZIONI', '.', '.', 'FileABICBICopiaIn', $1)", strCopia)
        Assert.True(Menu().GenBonifEst("PROVA", "op", DATA_DIST, "", strFile, "P", "3", 2024, 42, " ", False, strCartella, strErr))
        ' strFile reports the copy path after "e copiato in".
        Assert.EndsWith("e copiato in " & strCopia & "Bone0042.asc", strFile)
        Assert.True(File.Exists(strCopia & "Bone0042.asc"))
    End Sub
#End Region

#Region "Regole, rami ed errori"
    <Fact>
    Public Sub GenAbiRiba_SerieDellEstrattoConto_Record50ConLaLetteraDellOpzione()
        ' With RiapriPartiteRaggPartita set to S, a document in series S is written as a
        ' statement-of-account reference.
        oDb.Esegui("INSERT INTO impostazioni VALUES ('PROVA', 'BSCGINSO', 'OPZIONI', '.', 'RiapriPartiteRaggPartita', 'S')")
        Banca()
        Scadenza(100, 1, New Date(2024, 3, 31), 10D, "2", "sc_numdoc", 348, "sc_alfdoc", "S")
        Dim strFile As String = "", strErr As String = ""

        Assert.True(Distinta(Menu(), "A", "2", strFile, strErr))
        ' 9 = one header + 7 records + one footer for the single effect.
        Dim r() As String = Record120(strFile, 9)
        Assert.Equal("RIF.ESTR.CONTO N.   348/S DEL 05/03/24", Col(r(5), 11, 48))
    End Sub

    <Fact>
    Public Sub BonificiRaggruppati_UnaDisposizionePerFornitoreConTutteLeFatture()
        Banca()
        Scadenza(200, 1, New Date(2024, 3, 31), 100D, "3")
        Scadenza(200, 2, New Date(2024, 3, 31), 50D, "3", "sc_numdoc", 126, "sc_datdoc", New Date(2024, 3, 6))
        Dim strFile As String = "", strErr As String = ""

        ' vecchio tracciato: un bonifico da 150 euro, "e altre" nel riferimento
        Assert.True(Distinta(Menu(), "P", "3", strFile, strErr, bRaggruppa:=True))
        ' 10 = one header + 8 records + one footer: one transfer for the whole supplier.
        Dim r() As String = Record120(strCartella & "Bon00042.asc", 10)
        ' 100 + 50 euros = 15000 cents.
        Assert.Equal("0000000015000", Col(r(1), 34, 46))
        Assert.Equal("RIF. VS. FATT. N.   125/A DEL 05/03/24 e altre", Col(r(7), 11, 56))
        ' One transfer, with the total in the second (credit) field.
        Assert.Equal("0000001" & "000000000000000" & "000000000015000" & "0000010", Col(r(9), 46, 89))

        ' SEPA: una transazione con tutte le fatture del gruppo
        strRisposta = "YES"
        strFile = ""
        ' A new menu answering YES writes the XML into the same folder; the .asc file from the
        ' first call stays.
        Assert.True(Distinta(Menu(), "P", "3", strFile, strErr, bRaggruppa:=True))
        Assert.Equal("", strErr)
        Dim xBon As XDocument = XDocument.Load(strCartella & "Bon00042_310324.xml")
        Assert.Equal("1", Valori(xBon, "NbOfTxs").Single)
        Assert.Equal("150.00", Valori(xBon, "InstdAmt").Single)
        ' All invoices of the group are joined with ", " in one remittance text.
        Assert.Equal("RIF. VS. FATT. N. 125/A DEL 05/03/24, 126/A DEL 06/03/24", Valori(xBon, "Ustrd").Single)
    End Sub

    <Fact>
    Public Sub GenMav_EstesoRigheDiMagazzinoConICentesimi()
        Banca()
        Scadenza(100, 1, New Date(2024, 3, 31), 80D, "4")
        ' A warehouse row on document 125, series A, year 2024, matching the scadenza's invoice.
        Inserisci("movmag", "codditt", "PROVA", "mm_tipork", "A", "mm_anno", 2024, "mm_serie", "A", "mm_numdoc", 125, "mm_riga", 1,
                  "mm_descr", "VITI INOX", "mm_ump", "PZ", "mm_quant", 10D, "mm_valore", 12.5D)
        Dim strFile As String = "", strErr As String = ""

        Assert.True(Menu().GenMav("PROVA", "op", DATA_DIST, "", strFile, "A", "4", 2024, 42, " ", False, True, True, strCartella, strErr))
        ' 14, 20, 30, 40, 51, 59 nome, 59 "RIF.N.", 59 per la riga di magazzino, 70
        Dim r() As String = Record120(strFile, 11)
        Assert.Equal("BETA SPA", Col(r(6), 11, 65).TrimEnd)
        Assert.Equal("RIF.N. 125", Col(r(7), 11, 120).TrimEnd)
        ' Description padded to 40, unit PZ, quantity with six decimals and value 12,50, both with
        ' a comma.
        Assert.Equal("VITI INOX".PadRight(40) & " PZ  10,000000 12,50", Col(r(8), 11, 120).TrimEnd)
        ' The footer's record count at columns 83-89.
        Assert.Equal("0000011", Col(r(10), 83, 89))
    End Sub

    <Fact>
    Public Sub Valuta_CentoScriveImportoInValutaGliAltriCodiciRifiutati()
        Banca()
        ' sc_impvalda (250) differs from the amount (10), so the assertions show which of the two
        ' is written.
        Scadenza(100, 1, New Date(2024, 3, 31), 10D, "2", "sc_impvalda", 250D)
        Scadenza(100, 2, New Date(2024, 3, 31), 10D, "4")
        Dim oMenu As CLELBMENU = Menu()
        Dim strFile As String = "", strErr As String = ""

        ' 100: lettera I e sc_impvalda cosi' com'e'
        oMenu.nValuta = 100
        Assert.True(Distinta(oMenu, "A", "2", strFile, strErr))
        Dim r() As String = Record120(strFile, 9)
        Assert.Equal("I", Col(r(0), 114, 114))
        ' 250 is written as 250, not multiplied by 100 as cents.
        Assert.Equal("0000000000250", Col(r(1), 34, 46))
        Assert.Equal("I", Col(r(1), 120, 120))
        ' il MAV vuole la valuta 0
        Assert.False(oMenu.GenMav("PROVA", "op", DATA_DIST, "", strFile, "A", "4", 2024, 42, " ", False, True, False, strCartella, strErr))
        ' A MAV is refused while nValuta is 100.
        Assert.Contains("solo su aziende con valuta di conto = EURO", strErr)
        ' altri codici: rifiutati prima di aprire il file
        File.Delete(strCartella & "Abi00042.asc")
        oMenu.nValuta = 7
        strErr = ""
        Assert.False(Distinta(oMenu, "A", "2", strFile, strErr))
        Assert.Contains("Codice valuta non valido per generazione file Abi", strErr)
        Assert.Empty(Directory.GetFiles(strCartella))
    End Sub

    <Fact>
    Public Sub DataDistintaNonValida_OgniGeneratoreRifiutaSenzaFile()
        Banca()
        Scadenza(100, 1, New Date(2024, 3, 31), 10D, "2")
        Dim oMenu As CLELBMENU = Menu()
        Dim strFile As String = "", strErr As String = ""
        ' 31 February does not exist, so the date cannot be parsed.
        Const DATA As String = "31/02/2024"

        Assert.False(Distinta(oMenu, "A", "2", strFile, strErr, strDtdist:=DATA))
        Assert.Contains("Data distinta obbligatoria per la generazione dei file ABI", strErr)
        strErr = ""
        Assert.False(oMenu.GenRid("PROVA", "op", DATA, strFile, "A", "1", 2024, 42, " ", False, True, False, False, False, strCartella, strErr))
        Assert.Contains("Data distinta obbligatoria per la generazione dei file RID", strErr)
        strErr = ""
        Assert.False(oMenu.GenRidSepa("PROVA", "op", DATA, strFile, "A", "1", 2024, 42, " ", False, True, False, False, False, strCartella, strErr))
        Assert.Contains("Data distinta obbligatoria per la generazione dei file RID", strErr)
        strErr = ""
        Assert.False(oMenu.GenMav("PROVA", "op", DATA, "", strFile, "A", "4", 2024, 42, " ", False, True, False, strCartella, strErr))
        Assert.Contains("Data distinta obbligatoria per la generazione dei file MAV", strErr)
        strErr = ""
        Assert.False(oMenu.GenBonifEst("PROVA", "op", DATA, "", strFile, "P", "3", 2024, 42, " ", False, strCartella, strErr))
        Assert.Contains("Data distinta obbligatoria per la generazione dei file BONIFICO ESTERO", strErr)
        ' "YES" sends GenBonifEst to its SEPA branch, which gives the BONIFICO SEPA message.
        strRisposta = "YES"
        strErr = ""
        Assert.False(oMenu.GenBonifEst("PROVA", "op", DATA, "", strFile, "P", "3", 2024, 42, " ", False, strCartella, strErr))
        Assert.Contains("Data distinta obbligatoria per la generazione dei file BONIFICO SEPA", strErr)
        ' Every refusal happened before a file was opened.
        Assert.Empty(Directory.GetFiles(strCartella))
    End Sub

    <Fact>
    Public Sub TipoPagamentoOTipoRidNonAmmessi_Rifiutati()
        Banca()
        Scadenza(100, 1, New Date(2024, 3, 31), 10D, "1")
        Dim oMenu As CLELBMENU = Menu()
        Dim strFile As String = "", strErr As String = ""

        ' RID senza l'opzione, MAV su scadenze non contanti
        Assert.False(oMenu.GenRid("PROVA", "op", DATA_DIST, strFile, "A", "1", 2024, 42, " ", False, False, False, False, False, strCartella, strErr))
        Assert.Contains("Generazione file RID prevista solo per scadenze ATTIVE", strErr)
        strErr = ""
        ' tippaga "1" is not a cash scadenza, so the MAV is refused.
        Assert.False(oMenu.GenMav("PROVA", "op", DATA_DIST, "", strFile, "A", "1", 2024, 42, " ", False, True, False, strCartella, strErr))
        Assert.Contains("Generazione file M.AV. prevista solo su clienti", strErr)
        ' SDD con una scadenza "NO RID" (sc_tiporid vuoto)
        strErr = ""
        ' The only scadenza has no sc_tiporid.
        Assert.False(oMenu.GenRidSepa("PROVA", "op", DATA_DIST, strFile, "A", "1", 2024, 42, " ", False, True, False, False, False, strCartella, strErr))
        Assert.Contains("'Tipo RID' = 'NO RID'", strErr)
        ' SDD con scadenze CORE e B2B insieme: un file ha un solo tipo
        oDb.Esegui("UPDATE scaden SET sc_tiporid = 'C'")
        Scadenza(100, 2, New Date(2024, 3, 31), 10D, "1", "sc_tiporid", "B")
        strErr = ""
        Assert.False(oMenu.GenRidSepa("PROVA", "op", DATA_DIST, strFile, "A", "1", 2024, 42, " ", False, True, False, False, False, strCartella, strErr))
        Assert.Contains("sia RID B2B che CORE", strErr)
        Assert.Empty(Directory.GetFiles(strCartella))
    End Sub

    <Fact>
    Public Sub BancaNonCodificata_Eccezione()
        Banca()
        ' Bank 9 is not in tabbanc.
        Scadenza(100, 1, New Date(2024, 3, 31), 10D, "2", "sc_codbanc", 9)
        Scadenza(200, 1, New Date(2024, 3, 31), 10D, "3", "sc_codbanc", 9)
        Scadenza(100, 2, New Date(2024, 3, 31), 10D, "1", "sc_codbanc", 9)
        Dim oMenu As CLELBMENU = Menu()
        Dim strFile As String = "", strErr As String = ""

        ' A missing bank throws NTSException instead of returning False; each generator is checked
        ' on its own branch.
        Assert.Throws(Of NTSException)(Function() Distinta(oMenu, "A", "2", strFile, strErr))
        Assert.Throws(Of NTSException)(Function() Distinta(oMenu, "P", "3", strFile, strErr))
        Assert.Throws(Of NTSException)(Function() oMenu.GenRid("PROVA", "op", DATA_DIST, strFile, "A", "1", 2024, 42, " ", False, True, False, False, False, strCartella, strErr))
        Assert.Throws(Of NTSException)(Function() oMenu.GenBonifEst("PROVA", "op", DATA_DIST, "", strFile, "P", "3", 2024, 42, " ", False, strCartella, strErr))
        strRisposta = "YES"
        ' The SEPA branch of the transfer generator throws as well.
        Assert.Throws(Of NTSException)(Function() Distinta(oMenu, "P", "3", strFile, strErr))
    End Sub

    <Fact>
    Public Sub BancaIncompleta_RifiutoPrimaDelFile()
        ' Blanks our CIN and CUC; the later checks refill them one at a time.
        Banca("tb_cin", "", "tb_codcuc", "")
        Scadenza(200, 1, New Date(2024, 3, 31), 10D, "3")
        Scadenza(100, 1, New Date(2024, 3, 31), 10D, "1", "sc_tiporid", "C", "sc_idmandrid", "MND1")
        Dim oMenu As CLELBMENU = Menu()
        Dim strFile As String = "", strErr As String = ""

        ' bonifico CBI senza CIN della nostra banca; SEPA senza CUC
        Assert.False(Distinta(oMenu, "P", "3", strFile, strErr))
        ' "|" is removed because the message keeps the placeholders around the bank code.
        Assert.Contains("Non è indicato il 'CIN' nel cod. ns. banca 1", strErr.Replace("|", ""))
        strRisposta = "YES"
        strErr = ""
        Assert.False(Distinta(oMenu, "P", "3", strFile, strErr))
        Assert.Contains("non è stato indicato il codice CUC", strErr)
        ' SDD senza identificativo creditore
        oDb.Esegui("UPDATE tabbanc SET tb_cin = 'X', tb_codcuc = 'CUC12345', tb_rididcred = ''")
        strErr = ""
        Assert.False(oMenu.GenRidSepa("PROVA", "op", DATA_DIST, strFile, "A", "1", 2024, 42, " ", False, True, False, False, False, strCartella, strErr))
        Assert.Contains("Non è indicato il 'Identificativo Creditore'", strErr)
        ' bonifico estero con un conto non italiano
        oDb.Esegui("UPDATE tabbanc SET tb_prefiban = 'DE12'")
        strRisposta = "NO"
        strErr = ""
        Assert.False(oMenu.GenBonifEst("PROVA", "op", DATA_DIST, "", strFile, "P", "3", 2024, 42, " ", False, strCartella, strErr))
        Assert.Contains("deve iniziare con i caratteri IT o SM", strErr)
        ' None of the refusals left a file.
        Assert.Empty(Directory.GetFiles(strCartella))
    End Sub
#End Region

End Class
