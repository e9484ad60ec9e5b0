Imports Npgsql

''' <summary>
''' I lavori dei documenti attraverso CLELBMENU: totali (CalcolaDoc), fattura riepilogativa dai DDT,
''' bolli, scadenze, spese di trasporto, data valuta, cancellazione di una registrazione, cambio.
''' </summary>
Public Class DocumentiTests
    Inherits TestDb

    ''' <summary>
    ''' Company code passed to every CLELBMENU call and written as codditt into every seeded row;
    ''' the menu only finds the seeded data when the two match.
    ''' </summary>
    Private Const DITTA As String = "PROVA"
    ''' <summary>
    ''' Collects the text of every message raised through RemoteEvent by menus built with Menu().
    ''' The rejection test expects exactly one message per call and clears the list between its two
    ''' halves. xUnit builds a new instance for each test, so the list starts empty in every test.
    ''' </summary>
    Private ReadOnly lstMessaggi As New List(Of String)

    ''' <summary>
    ''' The fixture goes straight to TestDb. oDb, which every test uses to seed and read the
    ''' database, is inherited from that base class.
    ''' </summary>
    Public Sub New(ByVal oFixture As DbFixture)
        MyBase.New(oFixture)
    End Sub

#Region "Aiuti"
    ''' <summary>
    ''' Only e.Message is kept. The ByRef on e matches the event's delegate, and the handler does
    ''' not write it back.
    ''' </summary>
    Private Sub SuMessaggio(ByVal sender As Object, ByRef e As NTSEventArgs)
        lstMessaggi.Add(e.Message)
    End Sub

    ''' <summary>
    ''' Each call builds a new CLELBMENU for DITTA and wires SuMessaggio before returning it.
    ''' Messages raised during the first calculation are therefore already captured. Tests that call
    ''' Menu() twice get two independent instances, and both feed the same list.
    ''' </summary>
    Private Function Menu() As CLELBMENU
        Dim oMenu As CLELBMENU = NuovoMenu(DITTA)
        AddHandler oMenu.RemoteEvent, AddressOf SuMessaggio
        Return oMenu
    End Function

    ''' <summary>
    ''' Seeds four VAT codes. 22 and 10 are at their own rate, while 8 and 15 are at 0%. Code 15 is
    ''' the one NuoviParametri gives for the stamp-duty line (nPeveIva15), and code 8 is the exempt
    ''' code used by the stamp-duty and collection-expense tests. The test with too many rates skips
    ''' this call and runs with no VAT codes.
    ''' </summary>
    Private Sub SemaIva()
        oDb.Esegui("INSERT INTO tabciva (tb_codciva, tb_aliq) VALUES (22, 22), (10, 10), (8, 0), (15, 0)")
        ' tabella bolli senza soglie: il calcolo dei bolli la legge sempre
        oDb.Esegui("INSERT INTO tabbotr (codditt, tb_codbotr) VALUES ('PROVA', 1)")
    End Sub

    ' testata di un DDT di vendita (BSVEBOLL) come la tiene la videata: flag "N", importi 0, data 15/03/2024
    Private Shared Function NuovaTestata() As DataRow
        ' Column defaults do the work here: every row made by NewRow starts with flags "N",
        ' amounts 0 and both dates on 15/03/2024. Tests then override only the fields they
        ' exercise.
        Dim dtt As New DataTable("TESTMAG")
        ' The flags: scorpo drives VAT-inclusive prices, flspinc the collection expenses, and
        ' flboll the stamp duty on instalments. Each of these is switched to "S" in the test that
        ' needs it.
        For Each strCol As String In {"scorpo", "flspinc", "flboll", "porto", "tipork"}
            dtt.Columns.Add("et_" & strCol, GetType(String)).DefaultValue = "N"
        Next
        ' Code fields such as valuta, conto, codpaga and codese are also typed Decimal. That is
        ' why tests assign them as 1D, 8D and so on rather than as integers.
        For Each strCol As String In ("scont1 scont2 scopag valuta cambio conto vettor codpaga codntra codese pagato pagato2 resto pagatov " &
                                      "abbuono abbuonov speacc speaccv speimb speimbv speinc speincv totcoll peso pesonetto").Split(" "c)
            dtt.Columns.Add("et_" & strCol, GetType(Decimal)).DefaultValue = 0D
        Next
        For Each strCol As String In {"datdoc", "datapag"}
            dtt.Columns.Add("et_" & strCol, GetType(Date)).DefaultValue = New Date(2024, 3, 15)
        Next
        ' NewRow takes the defaults, and the two assignments then override porto (empty) and
        ' tipork ("B").
        Dim dtr As DataRow = dtt.NewRow
        dtr!et_porto = ""
        dtr!et_tipork = "B"
        ' The row is added to its table before it is returned, so callers get a row that belongs
        ' to a TESTMAG table rather than a detached one.
        dtt.Rows.Add(dtr)
        Return dtr
    End Function

    ''' <summary>
    ''' Builds the empty body table. Amounts and discounts default to 0 and ec_perqta to 1, while
    ''' VAT code, contropartita and acnum are integers defaulting to 0. ec_stasino defaults to "S"
    ''' for an ordinary line; tests pass "O" and "P" for the two kinds of free-gift line.
    ''' </summary>
    Private Shared Function NuovoCorpo() As DataTable
        Dim dtt As New DataTable("MOVMAG")
        For Each strCol As String In "quant prezzo prezvalc preziva scont1 scont2 scont3 scont4 scont5 scont6 scontp scontv colli vprovv vprovv2 valore".Split(" "c)
            dtt.Columns.Add("ec_" & strCol, GetType(Decimal)).DefaultValue = 0D
        Next
        dtt.Columns.Add("ec_perqta", GetType(Decimal)).DefaultValue = 1D
        For Each strCol As String In {"codiva", "controp", "acnum"}
            dtt.Columns.Add("ec_" & strCol, GetType(Integer)).DefaultValue = 0
        Next
        dtt.Columns.Add("ec_stasino", GetType(String)).DefaultValue = "S"
        dtt.Columns.Add("ec_umprz", GetType(String)).DefaultValue = "N"
        dtt.Columns.Add("ec_codart", GetType(String)).DefaultValue = ""
        dtt.Columns.Add("ec_flkit", GetType(String)).DefaultValue = ""
        Return dtt
    End Function

    ''' <summary>
    ''' Appends one body row with quantity, unit price, VAT code, contropartita, line type and first
    ''' discount. Every other column keeps its default. The row is returned so a caller can set one
    ''' more column inline, as in Riga(...)!ec_preziva = 10D. For example, Riga(dtt, 2, 100, 22,
    ''' 4001, dScont1:=10) gives a line of 2 × 100 less 10%, which is 180 before any header
    ''' discount.
    ''' </summary>
    Private Shared Function Riga(ByVal dtt As DataTable, ByVal dQuant As Decimal, ByVal dPrezzo As Decimal, ByVal nCodiva As Integer, ByVal nControp As Integer,
                                 Optional ByVal strStasino As String = "S", Optional ByVal dScont1 As Decimal = 0) As DataRow
        Dim dtr As DataRow = dtt.NewRow
        dtr!ec_quant = dQuant
        dtr!ec_prezzo = dPrezzo
        dtr!ec_codiva = nCodiva
        dtr!ec_controp = nControp
        dtr!ec_stasino = strStasino
        dtr!ec_scont1 = dScont1
        dtt.Rows.Add(dtr)
        Return dtr
    End Function

    ' documento emesso nuovo: IVA 22 sulle spese, 15 sui bolli, nessun ricalcolo di trasporto o bolli
    Private Shared Function NuoviParametri(Optional ByVal strNomProg As String = "BSVEBOLL") As CLELBMENU.Parametri
        ' bCalcolaBolli keeps its default and strCalcolaSpeseTrasp is empty, so each test switches
        ' on only the stamp-duty or transport calculation it checks. strNomProg selects the
        ' calculation path: BSVEBOLL for DDTs, BSVEFDIN for the summary invoice, and an unhandled
        ' name in the exception test.
        Return New CLELBMENU.Parametri With {.strNomProg = strNomProg, .bNew = True, .bDocEmesso = True,
                                             .nPeveIvaInc = 22, .nPeveIva15 = 15, .strCalcolaSpeseTrasp = ""}
    End Function

    ' CalcolaDoc come lo chiama la videata: una OutCorpo per riga
    Private Shared Function Calcola(ByVal oMenu As CLELBMENU, ByVal oPar As CLELBMENU.Parametri, ByVal dtrTestata As DataRow, ByVal dttCorpo As DataTable,
                                    ByRef oTestata As CLELBMENU.OutTestata, Optional ByRef oCorpo() As CLELBMENU.OutCorpo = Nothing) As Boolean
        ' A new OutTestata is created on every call. A test that reuses the same variable across
        ' two calculations therefore reads only the second result.
        oTestata = New CLELBMENU.OutTestata
        ' One OutCorpo per body row, in row order, so oCorpo(i) holds the result for
        ' dttCorpo.Rows(i).
        oCorpo = Enumerable.Range(0, dttCorpo.Rows.Count).Select(Function(i) New CLELBMENU.OutCorpo).ToArray
        ' No extra header table is supplied; Nothing is passed through as is.
        Dim dttTestataC As DataTable = Nothing
        ' The error text stays local and is dropped. The test sees only the Boolean result, the
        ' messages gathered in lstMessaggi, and any exception.
        Dim strErr As String = ""
        Return oMenu.CalcolaDoc(DITTA, oPar, dtrTestata, dttTestataC, dttCorpo, oTestata, oCorpo, strErr)
    End Function

    ''' <summary>
    ''' Opens a separate Npgsql connection on oDb.strConnessione, so the database is read directly
    ''' rather than through the menu under test. PostgreSQL returns count(*) as bigint, and CLng
    ''' turns it into the Long the assertions compare with 0L and 1L.
    ''' </summary>
    Private Function Conta(ByVal strSQL As String) As Long
        Using dbConn As New NpgsqlConnection(oDb.strConnessione)
            dbConn.Open()
            Using dbCmd As New NpgsqlCommand(strSQL, dbConn)
                Return CLng(dbCmd.ExecuteScalar())
            End Using
        End Using
    End Function
#End Region

#Region "CalcolaDoc"
    <Fact>
    Public Sub CalcolaDoc_DueAliquoteScontoOmaggioSpeseIncasso()
        ' Exercises header discount, line discount, two VAT rates, a free-gift line and collection
        ' expenses all at once. The traced numbers follow in the assertions below.
        SemaIva()
        Dim dtrTestata As DataRow = NuovaTestata()
        dtrTestata!et_scont1 = 5D          ' sconto di testata
        dtrTestata!et_flspinc = "S"
        dtrTestata!et_speinc = 5D          ' spese di incasso
        dtrTestata!et_pagato = 100D
        Dim dttCorpo As DataTable = NuovoCorpo()
        Riga(dttCorpo, 2, 100, 22, 4001, dScont1:=10)
        Riga(dttCorpo, 3, 20, 10, 4002)
        Riga(dttCorpo, 1, 30, 22, 4001, "O")   ' omaggio
        Dim oTestata As CLELBMENU.OutTestata = Nothing
        Dim oCorpo() As CLELBMENU.OutCorpo = Nothing

        Assert.True(Calcola(Menu(), NuoviParametri(), dtrTestata, dttCorpo, oTestata, oCorpo))

        ' righe: 2 x 100 -10% = 180, poi -5% di testata; 60 -5%; omaggio 30 -5%
        Assert.Equal({171D, 57D, 28.5D}, oCorpo.Select(Function(c) c.dValore).ToArray)
        ' The gross total is taken after line discounts but before the 5% header discount: 180 +
        ' 60 + 30 = 270. The goods total of 256.5 is the same lines after that discount.
        Assert.Equal(270D, oTestata.dTotlordo)
        Assert.Equal(256.5D, oTestata.dTotMerce)
        ' castelletto: 22% = 171 + 28,50 + 5 di incasso; 10% = 57
        Assert.Equal({22, 10, 0}, oTestata.nCodiva.Take(3).ToArray)
        Assert.Equal({204.5D, 57D}, oTestata.dImponib.Take(2).ToArray)
        ' Tax per rate on its own base: 204.50 × 22% = 44.99 and 57 × 10% = 5.70.
        Assert.Equal({44.99D, 5.7D}, oTestata.dImposta.Take(2).ToArray)
        ' Contropartite appear in order of first use, with an unused slot left at 0. Their total
        ' of 256.5 equals the goods only; the 5 of collection expenses stays out of it.
        Assert.Equal({4001, 4002, 0}, oTestata.nCcontr.Take(3).ToArray)
        Assert.Equal(256.5D, oTestata.dTotimpocontr)
        Assert.Equal(5D, oTestata.dTotSpese)
        ' Taxable total = goods 256.50 + expenses 5.00 = 261.50. VAT is 44.99 + 5.70 = 50.69, and
        ' the document total is 261.50 + 50.69 = 312.19.
        Assert.Equal(261.5D, oTestata.dTotImpon)
        Assert.Equal(50.69D, oTestata.dTotIva)
        Assert.Equal(312.19D, oTestata.dTotdoc)
        Assert.Equal(0D, oTestata.dDiffDA)
        ' l'omaggio non si paga: dovuto = 312,19 - 28,50 - 100 pagati
        Assert.Equal(28.5D, oTestata.dTotomag)
        Assert.Equal(283.69D, oTestata.dTotdocsom)
        Assert.Equal(183.69D, oTestata.dRimanenza)
        ' Quantity total counts every line, the gift included: 2 + 3 + 1 = 6.
        Assert.Equal(6D, oTestata.dTotquant)
    End Sub

    <Fact>
    Public Sub CalcolaDoc_OmaggioConIvaNelCastellettoOmaggi()
        ' A "P" gift line stays in the main VAT summary and is also tracked in its own OMAGP
        ' summary, with its tax borne by the seller.
        SemaIva()
        Dim dttCorpo As DataTable = NuovoCorpo()
        Riga(dttCorpo, 1, 100, 22, 4001)
        Riga(dttCorpo, 1, 50, 22, 4001, "P")   ' omaggio con IVA a carico del venditore
        Dim oTestata As CLELBMENU.OutTestata = Nothing

        Assert.True(Calcola(Menu(), NuoviParametri(), NuovaTestata(), dttCorpo, oTestata))

        ' Main base 22% = 100 + 50 = 150. Document total = 150 + 33 of VAT = 183.
        Assert.Equal(150D, oTestata.dImponib(0))
        Assert.Equal(22, oTestata.nCodivaOMAGP(0))
        Assert.Equal(50D, oTestata.dImponibOMAGP(0))
        Assert.Equal(11D, oTestata.dImpostaOMAGP(0))
        Assert.Equal(183D, oTestata.dTotdoc)
        ' Unlike the "O" gift in the previous test, the gift amount here includes its tax, 50 + 11
        ' = 61. What remains due is 183 − 61 = 122.
        Assert.Equal(61D, oTestata.dTotomag)
        Assert.Equal(122D, oTestata.dRimanenza)
    End Sub

    <Fact>
    Public Sub CalcolaDoc_PrezziIvaInclusaScorporoEQuadraturaContropartite()
        ' With et_scorpo "S", the rows carry only ec_preziva and a prezzo of 0, so the net values
        ' must come from removing VAT from the gross price.
        SemaIva()
        Dim dtrTestata As DataRow = NuovaTestata()
        dtrTestata!et_scorpo = "S"
        Dim dttCorpo As DataTable = NuovoCorpo()
        Riga(dttCorpo, 1, 0, 22, 4001)!ec_preziva = 10D
        Riga(dttCorpo, 1, 0, 22, 4001)!ec_preziva = 10D
        Dim oTestata As CLELBMENU.OutTestata = Nothing
        Dim oCorpo() As CLELBMENU.OutCorpo = Nothing

        Assert.True(Calcola(Menu(), NuoviParametri(), dtrTestata, dttCorpo, oTestata, oCorpo))

        ' ogni riga 10 / 1,22 = 8,20; sul totale 20 / 1,22 = 16,39 e IVA 3,61
        Assert.Equal(8.2D, oCorpo(0).dValore)
        ' dImponibciva keeps the gross 20. Removing VAT from the total, rather than adding up the
        ' rows, gives 16.39, while the two rows on their own would sum to 8.20 + 8.20 = 16.40.
        Assert.Equal(20D, oTestata.dImponibciva(0))
        Assert.Equal(16.39D, oTestata.dImponib(0))
        Assert.Equal(3.61D, oTestata.dImposta(0))
        Assert.Equal(16.39D, oTestata.dTotMerce)
        Assert.Equal(20D, oTestata.dTotdoc)
        ' il centesimo di differenza va sulla prima contropartita
        Assert.Equal(16.39D, oTestata.dImpocont(0))
        Assert.Equal(16.39D, oTestata.dTotimpocontr)
        Assert.Equal(0D, oTestata.dDiffDA)
    End Sub

    <Fact>
    Public Sub CalcolaDoc_ValutaEsteraConvertitaAlCambioDelDocumento()
        ' Currency 1 has 2 decimals for amounts and 4 for unit prices. The header puts the
        ' document in that currency at a rate of 1.1.
        SemaIva()
        oDb.Esegui("INSERT INTO tabvalu (tb_codvalu, tb_sigla, tb_ndec, tb_ndecpu) VALUES (1, 'USD', 2, 4)")
        Dim dtrTestata As DataRow = NuovaTestata()
        dtrTestata!et_valuta = 1D
        dtrTestata!et_cambio = 1.1D
        Dim dttCorpo As DataTable = NuovoCorpo()
        ' Only the foreign-currency price is set. The account-currency value is expected to come
        ' from dividing by the rate: 110 / 1.1 = 100.
        Riga(dttCorpo, 1, 0, 22, 4001)!ec_prezvalc = 110D
        Dim oTestata As CLELBMENU.OutTestata = Nothing
        Dim oCorpo() As CLELBMENU.OutCorpo = Nothing

        Assert.True(Calcola(Menu(), NuoviParametri(), dtrTestata, dttCorpo, oTestata, oCorpo))

        Assert.Equal(110D, oCorpo(0).dValorev)
        Assert.Equal(100D, oCorpo(0).dValore)
        ' VAT is computed in both currencies: 110 × 22% = 24.20 and 100 × 22% = 22. The
        ' contropartite total is in account currency (100), while the remaining amount in currency
        ' is the full 134.20, since nothing was paid.
        Assert.Equal(110D, oTestata.dImponibv(0))
        Assert.Equal(24.2D, oTestata.dImpostav(0))
        Assert.Equal(100D, oTestata.dImponib(0))
        Assert.Equal(22D, oTestata.dImposta(0))
        Assert.Equal(134.2D, oTestata.dTotdocv)
        Assert.Equal(122D, oTestata.dTotdoc)
        Assert.Equal(100D, oTestata.dTotimpocontr)
        Assert.Equal(134.2D, oTestata.dRimanenzav)
    End Sub

    <Fact>
    Public Sub CalcolaDoc_PagamentoContanteDocumentoIncassato()
        SemaIva()
        ' Payment 1 has tb_tippaga 4 and payment 2 has tb_tippaga 1. Only the first is treated as
        ' cash in this test, and only while bIncassoTotalePagContanti is on.
        oDb.Esegui("INSERT INTO tabpaga (codditt, tb_codpaga, tb_tippaga) VALUES ('PROVA', 1, 4), ('PROVA', 2, 1)")
        Dim oPar As CLELBMENU.Parametri = NuoviParametri()
        oPar.bIncassoTotalePagContanti = True
        Dim dttCorpo As DataTable = NuovoCorpo()
        Riga(dttCorpo, 1, 100, 22, 4001)
        Dim dtrTestata As DataRow = NuovaTestata()
        dtrTestata!et_pagato = 50D
        Dim oTestata As CLELBMENU.OutTestata = Nothing

        ' contanti: il pagato scritto in testata non conta, il documento e' incassato tutto
        dtrTestata!et_codpaga = 1D
        ' With the cash payment, the 50 in et_pagato is replaced by the whole total of 100 × 1.22
        ' = 122, which leaves 0 due.
        Assert.True(Calcola(Menu(), oPar, dtrTestata, dttCorpo, oTestata))
        Assert.Equal(122D, oTestata.dPagato)
        Assert.Equal(0D, oTestata.dRimanenza)

        ' altro tipo di pagamento: resta il pagato della testata
        dtrTestata!et_codpaga = 2D
        ' The same header and parameters are reused with only the payment code changed. The 50
        ' written in the header then stands, and 122 − 50 = 72 remains.
        Assert.True(Calcola(Menu(), oPar, dtrTestata, dttCorpo, oTestata))
        Assert.Equal(50D, oTestata.dPagato)
        Assert.Equal(72D, oTestata.dRimanenza)
    End Sub

    <Fact>
    Public Sub CalcolaDoc_IvaSpeseIncassoDallImponibileMaggiore()
        SemaIva()
        ' The flag lives on this menu instance's oApp.oGvar. That is why the test keeps its own
        ' oMenu instead of calling Menu() inline, which would build a new instance without the
        ' flag.
        Dim oMenu As CLELBMENU = Menu()
        oMenu.oApp.oGvar.bIvaSpeseIncassoDaImponibMaggiore = True
        Dim dtrTestata As DataRow = NuovaTestata()
        dtrTestata!et_flspinc = "S"
        dtrTestata!et_speinc = 5D
        Dim dttCorpo As DataTable = NuovoCorpo()
        ' ec_valore is filled alongside the prices. The choice of the largest base is expected to
        ' read these line values.
        Riga(dttCorpo, 1, 100, 22, 4001)!ec_valore = 100D
        Riga(dttCorpo, 1, 300, 10, 4001)!ec_valore = 300D
        Riga(dttCorpo, 1, 500, 8, 4001)!ec_valore = 500D     ' il maggiore, ma esente
        Dim oTestata As CLELBMENU.OutTestata = Nothing

        Assert.True(Calcola(oMenu, NuoviParametri(), dtrTestata, dttCorpo, oTestata))

        ' le spese di incasso prendono il 10 (e non il 22 dei parametri)
        Assert.Equal(10, oTestata.nIvaSpeseIncasso)
        Assert.Equal({22, 10, 8, 0}, oTestata.nCodiva.Take(4).ToArray)
        ' The 5 of collection expenses is added to code 10: 300 + 5 = 305, taxed at 10% = 30.50.
        ' The 500 base of exempt code 8 is passed over even though it is the largest. Codes stay
        ' in order of first appearance.
        Assert.Equal({100D, 305D, 500D}, oTestata.dImponib.Take(3).ToArray)
        Assert.Equal(30.5D, oTestata.dImposta(1))
    End Sub

    <Fact>
    Public Sub CalcolaDoc_OltreOttoAliquoteOVentiContropartiteRifiuta()
        ' No VAT codes are seeded. The check on the number of distinct codes is expected to fire
        ' before any rate is needed.
        Dim oTestata As CLELBMENU.OutTestata = Nothing
        Dim dttCorpo As DataTable = NuovoCorpo()
        ' Nine distinct VAT codes, one more than the eight the menu accepts.
        For nCodiva As Integer = 1 To 9
            Riga(dttCorpo, 1, 10, nCodiva, 4001)
        Next
        Assert.False(Calcola(Menu(), NuoviParametri(), NuovaTestata(), dttCorpo, oTestata))
        Assert.Equal("Sono gestibili al massimo 8 diverse aliquote IVA per documento.", Assert.Single(lstMessaggi))

        lstMessaggi.Clear()
        dttCorpo = NuovoCorpo()
        ' Twenty-one distinct contropartite, all at code 22, one more than the twenty accepted.
        For nControp As Integer = 1 To 21
            Riga(dttCorpo, 1, 10, 22, nControp)
        Next
        Assert.False(Calcola(Menu(), NuoviParametri(), NuovaTestata(), dttCorpo, oTestata))
        Assert.Equal("Sono gestibili al massimo 20 diverse contropartite per documento.", Assert.Single(lstMessaggi))
        ' The 21st slot (index 20) holds -1 after the refusal, distinct from the 0 left in unused
        ' slots.
        Assert.Equal(-1, oTestata.nCcontr(20))
    End Sub

    <Fact>
    Public Sub CalcolaDoc_ProgrammaNonGestitoLanciaEccezione()
        Dim dttCorpo As DataTable = NuovoCorpo()
        Riga(dttCorpo, 1, 10, 22, 4001)
        Dim oTestata As CLELBMENU.OutTestata = Nothing
        ' The unhandled program name surfaces as an NTSException whose message quotes the name. No
        ' message goes through RemoteEvent in this case.
        Dim ex As NTSException = Assert.Throws(Of NTSException)(Sub() Calcola(Menu(), NuoviParametri("BSXXXXXX"), NuovaTestata(), dttCorpo, oTestata))
        Assert.Contains("nome programma 'BSXXXXXX' non gestito", ex.Message)
    End Sub
#End Region

#Region "CalcolaDocFattureRieplig"
    ''' <summary>
    ''' Builds the invoice header with the tm_ prefix and tipork "F". Flags default to "N", amounts
    ''' and codes to 0, and both dates to 31/03/2024. It is the same single-row-in-a-table layout as
    ''' NuovaTestata, under another prefix.
    ''' </summary>
    Private Shared Function NuovaTestataFattura() As DataRow
        Dim dtt As New DataTable("TESTMAG")
        For Each strCol As String In {"flspinc", "flbolli", "scorpo", "flscdb", "tipork"}
            dtt.Columns.Add("tm_" & strCol, GetType(String)).DefaultValue = "N"
        Next
        For Each strCol As String In "scont1 scont2 scopag valuta cambio speinc speincv codntra codese conto codpaga".Split(" "c)
            dtt.Columns.Add("tm_" & strCol, GetType(Decimal)).DefaultValue = 0D
        Next
        For Each strCol As String In {"datdoc", "datapag"}
            dtt.Columns.Add("tm_" & strCol, GetType(Date)).DefaultValue = New Date(2024, 3, 31)
        Next
        Dim dtr As DataRow = dtt.NewRow
        dtr!tm_tipork = "F"
        dtt.Rows.Add(dtr)
        Return dtr
    End Function

    ''' <summary>
    ''' Each row names one DDT to bill by tipork, serie, anno and numdoc, which match mm_tipork,
    ''' mm_serie, mm_anno and mm_numdoc of the seeded movmag rows. The other columns carry the DDT's
    ''' own header amounts, such as transport expenses and amounts already paid, all 0 by default.
    ''' </summary>
    Private Shared Function NuovoElencoDDT() As DataTable
        Dim dtt As New DataTable("ELENCO")
        dtt.Columns.Add("tm_tipork", GetType(String)).DefaultValue = "B"
        dtt.Columns.Add("tm_serie", GetType(String)).DefaultValue = "A"
        dtt.Columns.Add("tm_anno", GetType(Integer)).DefaultValue = 2024
        ' tm_numdoc has no default, so every row must be added through DDT, which sets it.
        dtt.Columns.Add("tm_numdoc", GetType(Integer))
        For Each strCol As String In ("bolli bolliv speacc speaccv speimb speimbv pagato pagatov pagato2 resto abbuono abbuonov " &
                                      "totcoll peso pesonetto impprov totprov totprov2").Split(" "c)
            dtt.Columns.Add("tm_" & strCol, GetType(Decimal)).DefaultValue = 0D
        Next
        Return dtt
    End Function

    Private Shared Function DDT(ByVal dttElenco As DataTable, ByVal lNumdoc As Integer) As DataRow
        Dim dtr As DataRow = dttElenco.NewRow
        dtr!tm_numdoc = lNumdoc
        dttElenco.Rows.Add(dtr)
        Return dtr
    End Function

    ''' <summary>
    ''' Calls the summary-invoice calculation under program BSVEFDIN and asserts that it succeeds,
    ''' so a False result fails the test here. strErr is cleared before every call so a later
    ''' assertion of "" reflects only that call. The companion header row comes from an empty
    ''' TESTMAGC table.
    ''' </summary>
    Private Function Fattura(ByVal dtrTestata As DataRow, ByVal dttElenco As DataTable, ByVal bRaggruppa As Boolean, ByRef strErr As String) As CLELBMENU.OutTestata
        Dim oTestata As New CLELBMENU.OutTestata
        Dim dtrTestataC As DataRow = New DataTable("TESTMAGC").NewRow
        strErr = ""
        Assert.True(Menu().CalcolaDocFattureRieplig(DITTA, NuoviParametri("BSVEFDIN"), dtrTestata, dtrTestataC, dttElenco, oTestata, strErr, bRaggruppa))
        Return oTestata
    End Function

    <Fact>
    Public Sub CalcolaDocFattureRieplig_DueDDTPerBollaERaggruppati()
        SemaIva()
        ' Payment 1 carries 3 of collection expenses. The invoice takes them from the payment, not
        ' from the header's tm_speinc, which starts at 0.
        oDb.Esegui("INSERT INTO tabpaga (codditt, tb_codpaga, tb_tippaga, tb_speinca) VALUES ('PROVA', 1, 1, 3)")
        ' DDT 1 has two lines of 1 × 100 at 22% on 4001. DDT 2 has one line of 2 × 25 at 10% on
        ' 4002.
        oDb.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_quant, mm_prezzo, mm_codiva, mm_controp) VALUES " &
                   "('PROVA', 'B', 2024, 'A', 1, 1, 1, 100, 22, 4001), ('PROVA', 'B', 2024, 'A', 1, 2, 1, 100, 22, 4001), " &
                   "('PROVA', 'B', 2024, 'A', 2, 1, 2, 25, 10, 4002)")
        Dim dttElenco As DataTable = NuovoElencoDDT()
        DDT(dttElenco, 1)!tm_speacc = 10D
        DDT(dttElenco, 2)!tm_pagato = 20D
        Dim dtrTestata As DataRow = NuovaTestataFattura()
        dtrTestata!tm_flspinc = "S"
        dtrTestata!tm_codpaga = 1D
        Dim strErr As String = ""

        ' The totals must be the same whether DDT lines are grouped or not. The header row is
        ' shared by both passes, so tm_speinc already holds 3 when the second pass starts.
        For Each bRaggruppa As Boolean In {False, True}
            Dim oTestata As CLELBMENU.OutTestata = Fattura(dtrTestata, dttElenco, bRaggruppa, strErr)
            Assert.Equal("", strErr)
            ' spese di incasso dal pagamento, scritte anche in testata
            Assert.Equal(3D, CDec(dtrTestata!tm_speinc))
            Assert.Equal(3D, oTestata.dSpeinc)
            Assert.Equal(10D, oTestata.dSpeacc)
            ' 22%: merce 200 + trasporto 10 + incasso 3; 10%: 50
            Assert.Equal({22, 10, 0}, oTestata.nCodiva.Take(3).ToArray)
            Assert.Equal({213D, 50D}, oTestata.dImponib.Take(2).ToArray)
            ' 213 × 22% = 46.86 and 50 × 10% = 5. Document total = 213 + 50 + 46.86 + 5 = 314.86,
            ' less the 20 paid on DDT 2 = 294.86. Quantity total = 1 + 1 + 2 = 4.
            Assert.Equal({46.86D, 5D}, oTestata.dImposta.Take(2).ToArray)
            Assert.Equal(250D, oTestata.dTotimpocontr)
            Assert.Equal(13D, oTestata.dTotSpese)
            Assert.Equal(314.86D, oTestata.dTotdoc)
            Assert.Equal(294.86D, oTestata.dRimanenza)
            Assert.Equal(4D, oTestata.dTotquant)
        Next
    End Sub

    <Fact>
    Public Sub CalcolaDocFattureRieplig_NotaDaResoStornaLeRigheDelDDT()
        SemaIva()
        ' Turns on the StornaDDTResoForn option (-1) for BSVEFDIN. Together with tipork "K" on the
        ' invoice header, this makes the DDT lines enter with reversed sign.
        oDb.Esegui("INSERT INTO impostazioni VALUES ('PROVA', 'BSVEFDIN', 'OPZIONI', '.', 'StornaDDTResoForn', '-1')")
        oDb.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_quant, mm_prezzo, mm_codiva, mm_controp) VALUES " &
                   "('PROVA', 'B', 2024, 'A', 1, 1, 1, 100, 22, 4001)")
        Dim dttElenco As DataTable = NuovoElencoDDT()
        DDT(dttElenco, 1)
        Dim dtrTestata As DataRow = NuovaTestataFattura()
        dtrTestata!tm_tipork = "K"
        Dim strErr As String = ""

        For Each bRaggruppa As Boolean In {False, True}
            Dim oTestata As CLELBMENU.OutTestata = Fattura(dtrTestata, dttElenco, bRaggruppa, strErr)
            ' The single 1 × 100 line comes out negated: base −100, VAT −22, total −122, quantity
            ' −1.
            Assert.Equal(-100D, oTestata.dImponib(0))
            Assert.Equal(-22D, oTestata.dImposta(0))
            Assert.Equal(-122D, oTestata.dTotdoc)
            Assert.Equal(-1D, oTestata.dTotquant)
        Next
    End Sub

    <Fact>
    Public Sub CalcolaDocFattureRieplig_DDTSenzaRigheRifiuta()
        Dim dttElenco As DataTable = NuovoElencoDDT()
        ' DDT 9 has no movmag rows, which is the condition that must be refused.
        DDT(dttElenco, 9)
        Dim strErr As String = ""
        ' strErr is ByRef, and the test expects the text both in the thrown exception and already
        ' written to strErr.
        Dim ex As NTSException = Assert.Throws(Of NTSException)(
            Sub() Menu().CalcolaDocFattureRieplig(DITTA, NuoviParametri("BSVEFDIN"), NuovaTestataFattura(), New DataTable().NewRow,
                                                   dttElenco, New CLELBMENU.OutTestata, strErr, False))
        Assert.Contains("bolle senza righe", ex.Message)
        Assert.Contains("bolle senza righe", strErr)
    End Sub
#End Region

#Region "CalcolaBolli"
    <Fact>
    Public Sub CalcolaBolli_OperazioneEsenteSopraSogliaEntraNelDocumento()
        SemaIva()
        ' Fixed stamp duty of 2 on exempt operations, a threshold of 77.47, and exemption code 8
        ' as the first listed. The header uses the same exemption 8.
        oDb.Esegui("UPDATE tabbotr SET tb_impboes = 2, tb_impftes = 77.47, tb_codesb_1 = 8")
        Dim oPar As CLELBMENU.Parametri = NuoviParametri()
        oPar.bCalcolaBolli = True
        Dim dtrTestata As DataRow = NuovaTestata()
        dtrTestata!et_codese = 8D           ' esenzione del documento
        Dim dttCorpo As DataTable = NuovoCorpo()
        Dim dtrRiga As DataRow = Riga(dttCorpo, 1, 100, 8, 4001)
        Dim oTestata As CLELBMENU.OutTestata = Nothing

        Assert.True(Calcola(Menu(), oPar, dtrTestata, dttCorpo, oTestata))
        ' bollo fisso sul codice bolli (15), non toccato dall'esenzione
        Assert.Equal(2D, oTestata.dBolli)
        Assert.Equal({8, 15, 0}, oTestata.nCodiva.Take(3).ToArray)
        ' 100 at code 8 plus the 2 of stamp duty at code 15 gives a document total of 102.
        Assert.Equal({100D, 2D}, oTestata.dImponib.Take(2).ToArray)
        Assert.Equal(102D, oTestata.dTotdoc)

        ' sotto la soglia di 77,47: niente bollo
        dtrRiga!ec_prezzo = 50D
        Assert.True(Calcola(Menu(), oPar, dtrTestata, dttCorpo, oTestata))
        Assert.Equal(0D, oTestata.dBolli)
        Assert.Equal(50D, oTestata.dTotdoc)
    End Sub

    <Fact>
    Public Sub CalcolaBolli_BolloSulleRateArrotondatoConMinimo()
        SemaIva()
        ' Stamp duty at 0.5% of each instalment, rounded up to whole units, with a minimum of 3.
        oDb.Esegui("UPDATE tabbotr SET tb_botrita = 0.5, tb_arrot = 1, tb_minimo = 3")
        ' due rate, la prima e' l'IVA
        oDb.Esegui("INSERT INTO tabpaga (codditt, tb_codpaga, tb_tippaga, tb_numrate, tb_gioperi, tb_prirata) VALUES ('PROVA', 1, 1, 2, 30, 1)")
        Dim oPar As CLELBMENU.Parametri = NuoviParametri()
        oPar.bCalcolaBolli = True
        Dim dtrTestata As DataRow = NuovaTestata()
        dtrTestata!et_flboll = "S"
        dtrTestata!et_codpaga = 1D
        Dim dttCorpo As DataTable = NuovoCorpo()
        Riga(dttCorpo, 1, 1000, 22, 4001)
        Dim oTestata As CLELBMENU.OutTestata = Nothing

        ' With a payment in two instalments and the first equal to the VAT, 1000 at 22% splits
        ' into 220 and 1000. That gives 3 + 5 = 8 of stamp duty, and 1220 + 8 = 1228 as the total.
        Assert.True(Calcola(Menu(), oPar, dtrTestata, dttCorpo, oTestata))
        ' rata 220: 1,10 arrotondato per eccesso a 2, alzato al minimo 3; rata 1000: 5 esatti
        Assert.Equal(8D, oTestata.dBolli)
        Assert.Equal(15, oTestata.nCodiva(1))
        Assert.Equal(8D, oTestata.dImponib(1))
        Assert.Equal(1228D, oTestata.dTotdoc)
    End Sub

    <Fact>
    Public Sub CalcolaBolli_SenzaTabellaBolliRifiuta()
        SemaIva()
        oDb.Esegui("DELETE FROM tabbotr")
        Dim oPar As CLELBMENU.Parametri = NuoviParametri()
        oPar.bCalcolaBolli = True
        Dim dttCorpo As DataTable = NuovoCorpo()
        Riga(dttCorpo, 1, 100, 22, 4001)
        Dim oTestata As CLELBMENU.OutTestata = Nothing

        ' The stamp-duty table was just emptied. With bCalcolaBolli on, the calculation is
        ' expected to throw rather than return False.
        Dim ex As NTSException = Assert.Throws(Of NTSException)(Sub() Calcola(Menu(), oPar, NuovaTestata(), dttCorpo, oTestata))
        Assert.Equal("Impossibile calcolare i Bolli : manca tabella relativa !", ex.Message)

        ' con l'opzione "N" (bolli non gestiti) la tabella non serve
        oDb.Esegui("INSERT INTO impostazioni VALUES ('PROVA', 'OPZIONI', '.', '.', 'TipoCalcoloBolli', 'N')")
        ' The TipoCalcoloBolli "N" setting is stored under the general OPZIONI section, not under
        ' a program name. Once present, the same call succeeds with no stamp duty: 100 × 1.22 =
        ' 122.
        Assert.True(Calcola(Menu(), oPar, NuovaTestata(), dttCorpo, oTestata))
        Assert.Equal(0D, oTestata.dBolli)
        Assert.Equal(122D, oTestata.dTotdoc)
    End Sub
#End Region

#Region "CalcolaScad"
    ''' <summary>
    ''' Arrays are sized 0..60 and CalcolaScad fills them from index 1. Hence Skip(1).Take(nRate),
    ''' and the same offset on dImpsca and nTiporata in the assertions. Every call uses a document
    ''' dated 15/01/2024 with 1220 in total, of which 220 is VAT, as the expected instalments show.
    ''' dImpscaval is kept local and never checked.
    ''' </summary>
    Private Shared Function Scadenze(ByVal oMenu As CLELBMENU, ByVal nCodpaga As Integer, ByVal lConto As Integer, ByRef dImpsca() As Decimal,
                                     ByRef nTiporata() As Integer, ByRef strErr As String) As String()
        Dim strDatsca(60) As String
        Dim dImpscaval(60) As Decimal
        ' ReDim gives the caller fresh arrays on each call, so instalments from a previous call
        ' never remain in them.
        ReDim dImpsca(60)
        ReDim nTiporata(60)
        Dim nRate As Integer = oMenu.CalcolaScad(DITTA, nCodpaga, "15/01/2024", 1220, 0, 220, 0, 0, 0, strDatsca, dImpsca, dImpscaval, nTiporata, strErr, 0, lConto)
        Return strDatsca.Skip(1).Take(nRate).ToArray
    End Function

    <Fact>
    Public Sub CalcolaScad_RateFineMeseEMesiEsclusiDelCliente()
        ' 30-60-90 giorni fine mese, prima rata l'IVA
        oDb.Esegui("INSERT INTO tabpaga (codditt, tb_codpaga, tb_tippaga, tb_numrate, tb_gioiniz, tb_gioperi, tb_prirata, tb_decpaga) VALUES ('PROVA', 1, 2, 3, 30, 30, 1, 2)")
        ' clienti con marzo escluso: uno con giorno fisso 10, uno senza
        oDb.Esegui("INSERT INTO anagra (codditt, an_conto, an_mesees1, an_giofiss) VALUES ('PROVA', 501, 3, 10), ('PROVA', 502, 3, 0)")
        Dim oMenu As CLELBMENU = Menu()
        Dim dImpsca() As Decimal = Nothing
        Dim nTiporata() As Integer = Nothing
        Dim strErr As String = Nothing

        ' Each instalment falls on the last day of its month, and 2024 is a leap year, hence
        ' 29/02. The first instalment is the 220 of VAT, and the 1000 of goods is split evenly
        ' over the other two: 500 and 500.
        Assert.Equal({"29/02/2024", "31/03/2024", "30/04/2024"}, Scadenze(oMenu, 1, 0, dImpsca, nTiporata, strErr))
        Assert.Equal({220D, 500D, 500D}, dImpsca.Skip(1).Take(3).ToArray)
        Assert.Equal({2, 2, 2}, nTiporata.Skip(1).Take(3).ToArray)
        Assert.Equal("", strErr)

        ' marzo escluso: a fine mese piu' il giorno fisso, oppure al mese dopo restando a fine mese
        Assert.Equal({"29/02/2024", "10/04/2024", "30/04/2024"}, Scadenze(oMenu, 1, 501, dImpsca, nTiporata, strErr))
        ' Client 502 has no fixed day, so the March instalment moves to the end of April and
        ' coincides with the third one.
        Assert.Equal({"29/02/2024", "30/04/2024", "30/04/2024"}, Scadenze(oMenu, 1, 502, dImpsca, nTiporata, strErr))

        ' pagamento sconosciuto: nessuna rata
        Assert.Empty(Scadenze(oMenu, 99, 0, dImpsca, nTiporata, strErr))
    End Sub

    <Fact>
    Public Sub CalcolaScad_RatePersonalizzateEDifferenzaSegnalata()
        ' rata 1: 100% dell'IVA subito (tipo 1); rata 2: la merce a 60 giorni (tipo 2), al 100% o al 90%
        oDb.Esegui("INSERT INTO tabpaga (codditt, tb_codpaga, tb_numrate, tb_flcondp, tb_tipp_1, tb_base_1, tb_quota_1, tb_tipp_2, tb_base_2, tb_quota_2, tb_giorni_2) VALUES " &
                   "('PROVA', 1, 2, 'S', 1, 'I', 100, 2, 'M', 100, 60), ('PROVA', 2, 2, 'S', 1, 'I', 100, 2, 'M', 90, 60)")
        Dim oMenu As CLELBMENU = Menu()
        Dim dImpsca() As Decimal = Nothing
        Dim nTiporata() As Integer = Nothing
        Dim strErr As String = Nothing

        ' Rate 1 takes 100% of the VAT on the document date. Rate 2 takes 100% of the goods 60
        ' days later; 15/01/2024 + 60 days is 15/03/2024.
        Assert.Equal({"15/01/2024", "15/03/2024"}, Scadenze(oMenu, 1, 0, dImpsca, nTiporata, strErr))
        Assert.Equal({220D, 1000D}, dImpsca.Skip(1).Take(2).ToArray)
        Assert.Equal({1, 2}, nTiporata.Skip(1).Take(2).ToArray)
        Assert.Equal("", strErr)

        ' le quote lasciano scoperti 100: segnalato, e l'ultima rata li prende
        Scadenze(oMenu, 2, 0, dImpsca, nTiporata, strErr)
        Assert.Contains("differenza di inputazione alle rate", strErr)
        Assert.Equal({220D, 1000D}, dImpsca.Skip(1).Take(2).ToArray)
    End Sub
#End Region

#Region "Spese di trasporto"
    <Fact>
    Public Sub CalcSpeTrasp_FasceMinimoEPercentualeSulTotale()
        ' vettore 1: fisso 5 + fascia sul valore merce; vettore 2: fascia sul peso + 2% del totale documento + 1
        oDb.Esegui("INSERT INTO spetrasp (codditt, st_codvett, st_porto, st_addclie, st_percval, st_fisso, st_base1, st_val1, st_base2, st_val2) VALUES " &
                   "('PROVA', 1, 'F', 'V', 'V', 5, 100, 10, 500, 20)")
        oDb.Esegui("INSERT INTO spetrasp (codditt, st_codvett, st_porto, st_addclie, st_percval, st_base1, st_val1, st_base2, st_val2, st_percvalcs, st_fissocs, st_basecs1, st_valcs1) VALUES " &
                   "('PROVA', 2, 'F', 'P', 'V', 50, 8, 200, 12, 'P', 1, 1000, 2)")
        Dim oMenu As CLELBMENU = Menu()

        ' The sixth to eighth arguments carry weight, document total and goods value, as the
        ' values in each case show. Carrier 1 on goods of 80 uses band 1: 5 fixed + 10 = 15. On
        ' 300 it uses band 2: 5 + 20 = 25.
        Assert.Equal(15D, oMenu.CalcSpeTrasp(DITTA, 0, 22, 1, "F", 0, 0, 80))
        Assert.Equal(25D, oMenu.CalcSpeTrasp(DITTA, 0, 22, 1, "F", 0, 0, 300))
        ' 120 kg: fascia 2 = 12; 2% di 333,33 + 1 = 7,6666; arrotondato ai decimali degli importi
        Assert.Equal(19.67D, oMenu.CalcSpeTrasp(DITTA, 0, 22, 2, "F", 120, 333.33D, 0))
        ' il minimo copre fisso e fascia
        oDb.Esegui("UPDATE spetrasp SET st_minimo = 20 WHERE st_codvett = 1")
        ' With a minimum of 20, the 15 computed for goods of 80 is raised to 20.
        Assert.Equal(20D, oMenu.CalcSpeTrasp(DITTA, 0, 22, 1, "F", 0, 0, 80))
        ' senza vettore, senza porto o senza tariffa: niente spese
        Assert.Equal(0D, oMenu.CalcSpeTrasp(DITTA, 0, 22, 0, "F", 0, 0, 80))
        Assert.Equal(0D, oMenu.CalcSpeTrasp(DITTA, 0, 22, 1, " ", 0, 0, 80))
        ' Carrier 1 has a tariff only for porto "F", so "A" finds none and yields 0, as do carrier
        ' 0 and a blank porto.
        Assert.Equal(0D, oMenu.CalcSpeTrasp(DITTA, 0, 22, 1, "A", 0, 0, 80))
    End Sub

    <Fact>
    Public Sub CalcolaDoc_RicalcolaSpeseTrasportoDelVettore()
        SemaIva()
        ' Tariff of 5 fixed plus 10 for goods up to 100. The header already holds 7 of transport
        ' expenses, which the recalculation is expected to replace.
        oDb.Esegui("INSERT INTO spetrasp (codditt, st_codvett, st_porto, st_addclie, st_percval, st_fisso, st_base1, st_val1) VALUES ('PROVA', 1, 'F', 'V', 'V', 5, 100, 10)")
        Dim oPar As CLELBMENU.Parametri = NuoviParametri()
        oPar.strCalcolaSpeseTrasp = "S"
        Dim dtrTestata As DataRow = NuovaTestata()
        dtrTestata!et_vettor = 1D
        dtrTestata!et_porto = "F"
        dtrTestata!et_speacc = 7D
        Dim dttCorpo As DataTable = NuovoCorpo()
        Riga(dttCorpo, 1, 80, 22, 4001)
        Dim oTestata As CLELBMENU.OutTestata = Nothing

        Assert.True(Calcola(Menu(), oPar, dtrTestata, dttCorpo, oTestata))
        ' 80 of goods gives 5 + 10 = 15 of expenses. Base at 22% = 80 + 15 = 95, and the total is
        ' 95 × 1.22 = 115.90.
        Assert.Equal(15D, oTestata.dSpeacc)
        Assert.Equal(95D, oTestata.dImponib(0))
        Assert.Equal(115.9D, oTestata.dTotdoc)

        ' solo sui documenti nuovi: un documento gia' registrato tiene le spese scritte (7)
        oPar.bCalcolaSpeseTraspSoloNuovi = True
        oPar.bNew = False
        ' With recalculation limited to new documents and bNew False, the written 7 is kept: (80 +
        ' 7) × 1.22 = 106.14.
        Assert.True(Calcola(Menu(), oPar, dtrTestata, dttCorpo, oTestata))
        Assert.Equal(7D, oTestata.dSpeacc)
        Assert.Equal(106.14D, oTestata.dTotdoc)
    End Sub
#End Region

#Region "Data valuta"
    <Fact>
    Public Sub CalcolaDataValuta_GiorniLavorativiSolariEFeriali()
        oDb.Esegui("INSERT INTO tabbanc (codditt, tb_codbanc, tb_conbanc) VALUES ('PROVA', 1, 5500)")
        ' One condition per causale: 10 is +1 working day, 11 is +1 calendar day, 12 is +1 day
        ' skipping Sundays, and 13 is −1 working day. 5 January 2024 is a Friday and 8 January a
        ' Monday.
        oDb.Esegui("INSERT INTO condban (codditt, cb_codbanc, cb_causale, cb_avaind, cb_valfiss, cb_ggvalu) VALUES " &
                   "('PROVA', 1, 10, '+', 'N', 1), ('PROVA', 1, 11, '+', 'S', 1), ('PROVA', 1, 12, '+', 'D', 1), ('PROVA', 1, 13, '-', 'N', 1)")
        Dim oMenu As CLELBMENU = Menu()
        Dim bNontrovato As Boolean
        ' nCodbanc is ByRef. It starts at 0, and the first call fills it from account 5500. The
        ' later calls pass account 0 and rely on the bank code carried over.
        Dim nCodbanc As Integer = 0

        ' solo il conto: la banca si trova dal conto e torna al chiamante; venerdi' + 1 lavorativo = lunedi'
        Assert.Equal("08/01/2024", oMenu.CalcolaDataValuta(DITTA, nCodbanc, 5500, 10, "05/01/2024", bNontrovato))
        Assert.Equal(1, nCodbanc)
        Assert.False(bNontrovato)
        ' da sabato: + 1 solare = domenica; + 1 escluse le domeniche = lunedi'
        Assert.Equal("07/01/2024", oMenu.CalcolaDataValuta(DITTA, nCodbanc, 0, 11, "06/01/2024", bNontrovato))
        Assert.Equal("08/01/2024", oMenu.CalcolaDataValuta(DITTA, nCodbanc, 0, 12, "06/01/2024", bNontrovato))
        ' lunedi' - 1 lavorativo = venerdi'
        Assert.Equal("05/01/2024", oMenu.CalcolaDataValuta(DITTA, nCodbanc, 0, 13, "08/01/2024", bNontrovato))
        Assert.False(bNontrovato)
    End Sub

    <Fact>
    Public Sub CalcolaDataValuta_SenzaBancaOCondizioneRestaLaDataRegistrazione()
        oDb.Esegui("INSERT INTO tabbanc (codditt, tb_codbanc, tb_conbanc) VALUES ('PROVA', 1, 5500)")
        Dim oMenu As CLELBMENU = Menu()
        Dim bNontrovato As Boolean
        Dim nCodbanc As Integer = 0

        ' With no bank code and no account, the registration date comes back exactly as given,
        ' including its unpadded format. bNontrovato is raised.
        Assert.Equal("5/1/2024", oMenu.CalcolaDataValuta(DITTA, nCodbanc, 0, 10, "5/1/2024", bNontrovato))
        Assert.True(bNontrovato)
        ' conto senza banca
        Assert.Equal("5/1/2024", oMenu.CalcolaDataValuta(DITTA, nCodbanc, 9999, 10, "5/1/2024", bNontrovato))
        Assert.Equal(0, nCodbanc)
        ' banca senza condizione per la causale
        Assert.Equal("5/1/2024", oMenu.CalcolaDataValuta(DITTA, nCodbanc, 5500, 10, "5/1/2024", bNontrovato))
        Assert.Equal(1, nCodbanc)
        Assert.True(bNontrovato)
    End Sub
#End Region

#Region "Cancellazione registrazione"
    <Fact>
    Public Sub TestPreCancellaRegistrazione_RegistrazioneUsataAltroveRifiutata()
        ' Three registrations on 10/03/2024. Number 5 is tied to a withholding record, number 6 to
        ' an instalment settled later, and number 7 is flagged "S" in pn_flstgio, which the check
        ' below treats as printed on the journal.
        oDb.Esegui("INSERT INTO prinot (codditt, pn_datreg, pn_numreg, pn_riga, pn_flstgio) VALUES ('PROVA', $1, 5, 1, 'N'), ('PROVA', $1, 6, 1, 'N'), ('PROVA', $1, 7, 1, 'S')",
                   New Date(2024, 3, 10))
        oDb.Esegui("INSERT INTO ritenut (codditt, rt_progr, rt_datreg, rt_numreg) VALUES ('PROVA', 1, $1, 5)", New Date(2024, 3, 10))
        ' una scadenza della 6 saldata due giorni dopo
        oDb.Esegui("INSERT INTO scaden (codditt, sc_conto, sc_annpar, sc_numpar, sc_numrata, sc_datreg, sc_numreg, sc_datsaldo) VALUES ('PROVA', 501, 2024, 1, 1, $1, 6, $2)",
                   New Date(2024, 3, 10), New Date(2024, 3, 12))
        Dim oMenu As CLELBMENU = Menu()
        Dim strErr As String = Nothing
        Dim dttScad As New DataTable

        Assert.False(oMenu.TestPreCancellaRegistrazione(DITTA, "10/03/2024", 5, "N", False, strErr))
        Assert.Equal("Esistono dati in 'Compensi professionisti'" & vbCrLf & "relativi alla registrazione di Prima Nota del 10/03/2024 numero 5." & vbCrLf &
                     "Eliminazione registrazione non effettuata.", strErr)

        ' The Ex variant also fills dttScad with the blocking instalments. Here that is the single
        ' one of account 501.
        Assert.False(oMenu.TestPreCancellaRegistrazioneEx(DITTA, "10/03/2024", 6, "N", False, strErr, dttScad))
        Assert.Contains("Scadenze saldate in data uguale o successiva", strErr)
        Assert.Equal(501, CInt(Assert.Single(dttScad.Rows.Cast(Of DataRow))!sc_conto))

        ' la stampa sul libro giornale blocca solo se richiesto il controllo
        Assert.False(oMenu.TestPreCancellaRegistrazione(DITTA, "10/03/2024", 7, "N", True, strErr))
        Assert.Contains("stampata sul libro giornale", strErr)
        ' The same registration 7 passes once the journal check is off, and strErr is reset to ""
        ' on success.
        Assert.True(oMenu.TestPreCancellaRegistrazione(DITTA, "10/03/2024", 7, "N", False, strErr))
        Assert.Equal("", strErr)
    End Sub

    <Fact>
    Public Sub CancellaRegistrazione_RegistrazioneLiberaRimossa()
        Dim dtDatreg As New Date(2024, 3, 10)
        oDb.Esegui("INSERT INTO prinot (codditt, pn_datreg, pn_numreg, pn_riga) VALUES ('PROVA', $1, 8, 1), ('PROVA', $1, 8, 2), ('PROVA', $1, 9, 1)", dtDatreg)
        oDb.Esegui("INSERT INTO moviva (codditt, mi_datreg, mi_numreg, mi_riga) VALUES ('PROVA', $1, 8, 1)", dtDatreg)
        ' scadenza non ancora saldata
        oDb.Esegui("INSERT INTO scaden (codditt, sc_conto, sc_annpar, sc_numpar, sc_numrata, sc_datreg, sc_numreg) VALUES ('PROVA', 501, 2024, 1, 1, $1, 8)", dtDatreg)
        Dim oMenu As CLELBMENU = Menu()
        Dim strErr As String = Nothing

        ' Registration 8 has an unsettled instalment and no journal flag, so the pre-check passes
        ' even with the journal check on.
        Assert.True(oMenu.TestPreCancellaRegistrazione(DITTA, "10/03/2024", 8, "N", True, strErr))
        Assert.Equal("", strErr)
        ' Deletion is expected to remove the registration's journal rows together with its VAT and
        ' instalment rows.
        Assert.True(oMenu.CancellaRegistrazione(DITTA, "10/03/2024", 8, "N"))

        Assert.Equal(0L, Conta("SELECT count(*) FROM prinot WHERE pn_numreg = 8"))
        ' Both counts are summed. Since counts are never negative, a total of 0 means both tables
        ' are empty.
        Assert.Equal(0L, Conta("SELECT count(*) FROM moviva") + Conta("SELECT count(*) FROM scaden"))
        ' l'altra registrazione resta
        Assert.Equal(1L, Conta("SELECT count(*) FROM prinot WHERE pn_numreg = 9"))
    End Sub
#End Region

    <Fact>
    Public Sub ConvImpEur_DallaValutaDiContoAlCambioDelGiorno()
        oDb.Esegui("INSERT INTO tabvalu (tb_codvalu, tb_sigla, tb_ndec, tb_ndecpu) VALUES (1, 'USD', 2, 4)")
        ' Two rates for currency 1: 1.1 from 01/01/2024 and 1.25 from 01/06/2024. A date of
        ' 15/03/2024 falls under the first.
        oDb.Esegui("INSERT INTO cambi VALUES (1, $1, 1.1), (1, $2, 1.25)", New Date(2024, 1, 1), New Date(2024, 6, 1))
        Dim oMenu As CLELBMENU = Menu()
        Dim dCambio As Decimal = 0

        ' cambio cercato alla data e restituito
        Assert.Equal(110D, oMenu.ConvImpEur(False, 100, 1, New Date(2024, 3, 15), dCambio))
        Assert.Equal(1.1D, dCambio)
        ' cambio dato dal chiamante
        dCambio = 1.2D
        ' A nonzero dCambio is used as given instead of the stored rate: 100 × 1.2 = 120.
        Assert.Equal(120D, oMenu.ConvImpEur(False, 100, 1, New Date(2024, 3, 15), dCambio))
        ' prezzo unitario: decimali dei prezzi della valuta (4)
        dCambio = 0
        ' dCambio is reset to 0 so the lookup happens again. 1.2345 × 1.1 = 1.35795, rounded to
        ' the 4 price decimals of the currency, gives 1.3580.
        Assert.Equal(1.3580D, oMenu.ConvImpEur(True, 1.2345D, 1, New Date(2024, 3, 15), dCambio))
        ' valuta di conto: l'importo resta
        Assert.Equal(100D, oMenu.ConvImpEur(False, 100, 0, New Date(2024, 3, 15), dCambio))
    End Sub

End Class
