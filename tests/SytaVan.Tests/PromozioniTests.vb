Imports System.Drawing

''' <summary>
''' Promozioni (caricamento per cliente e per agente, contratti, compatibilita', calcolo, omaggi,
''' annullamento) e gli aiuti IVA e nome file, attraverso CLELBMENU sul database dei test.
''' Il chiamante risponde agli eventi dell'entity (CalcolaTotali, SettaValoriRiga...) con la classe Chiamante.
''' </summary>
Public Class PromozioniTests
    Inherits TestDb

    ''' <summary>
    ''' Company code written into every inserted row and passed to every entity call, so all fixture
    ''' data shares one company.
    ''' </summary>
    Private Const DITTA As String = "PROVA"
    ''' <summary>
    ''' Reference day for every promotion and contract load. Promotions whose end date falls before
    ''' it are dropped, as promo 13 in the first load test and contract 4 in the contracts test.
    ''' </summary>
    Private Shared ReadOnly DATA As New Date(2026, 3, 10)   ' martedi'
    ''' <summary>
    ''' Hour of day as a decimal, so 10.5 is half past ten. It lies inside the 8–12 window of promo
    ''' 10 in the compatibility test and outside the 15–19 window that excludes promo 14 at load
    ''' time.
    ''' </summary>
    Private Const ORA As Decimal = 10.5D
    ''' <summary>
    ''' ARGB value the tests expect in backcolor_row for promotions that were actually applied to
    ''' the document. Rows left untouched are expected to hold -1 instead.
    ''' </summary>
    Private Shared ReadOnly VERDE As Integer = Color.LightGreen.ToArgb

    Public Sub New(ByVal oFixture As DbFixture)
        MyBase.New(oFixture)
        ' Seeds three VAT codes, 22 and 10 at their own rates and 99 at rate 0 for gift rows.
        ' Chiamante's dictionary repeats the same rates, so the two must be changed together.
        oDb.Esegui("INSERT INTO tabciva (tb_codciva, tb_desciva, tb_aliq) VALUES (22, 'Ordinaria', 22), (10, 'Ridotta', 10), (99, 'Omaggi', 0)")
    End Sub

#Region "Aiuti"
    ' una promozione: campi in coppie nome, valore
    Private Sub Promo(ByVal lCod As Integer, ByVal strTipo As String, ByVal strDescr As String, ByVal ParamArray arCampi() As Object)
        ' The four fixed columns come first, so their values take placeholders $1 to $4 and the
        ' extra pairs continue from $5.
        Dim lstCol As New List(Of String) From {"codditt", "tb_codrepr", "tb_tipopr", "tb_desrepr"}
        Dim lstVal As New List(Of Object) From {DITTA, lCod, strTipo, strDescr}
        ' arCampi is read in steps of two as column name then value, so it must hold an even
        ' number of items; a trailing name alone makes arCampi(i + 1) fall outside the array.
        For i As Integer = 0 To arCampi.Length - 1 Step 2
            lstCol.Add(CStr(arCampi(i)))
            lstVal.Add(arCampi(i + 1))
        Next
        ' The indexed Select numbers the placeholders from the column list, so with one extra pair
        ' the statement ends in "VALUES ($1, $2, $3, $4, $5)", and lstVal supplies the values in
        ' the same order.
        oDb.Esegui("INSERT INTO tabrepr (" & String.Join(", ", lstCol) & ") VALUES (" &
                   String.Join(", ", lstCol.Select(Function(c, i) "$" & (i + 1))) & ")", lstVal.ToArray)
    End Sub

    ' tipo tessera con le sue promozioni
    Private Sub Tessera(ByVal lTipo As Integer, ByVal strDescr As String, ByVal ParamArray arPromo() As Integer)
        ' The card type row goes in before its links, and each promotion code in arPromo becomes
        ' one tessrepr row tying it to this type.
        oDb.Esegui("INSERT INTO tabrett (codditt, tb_codrett, tb_desrett) VALUES ($1, $2, $3)", DITTA, lTipo, strDescr)
        For Each lPromo As Integer In arPromo
            oDb.Esegui("INSERT INTO tessrepr (codditt, trp_codrett, trp_codrepr) VALUES ($1, $2, $3)", DITTA, lTipo, lPromo)
        Next
    End Sub

    ' documento di magazzino passato del cliente con una riga per ogni (articolo, quantita', promo in, promo out)
    Private Sub DocPassato(ByVal lNum As Integer, ByVal lConto As Integer, ByVal ParamArray arRighe As Object()())
        ' Writes one past document header of type 'B' for account lConto. The per-client limits
        ' and past-gift totals in the load tests are counted from these rows.
        oDb.Esegui("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_numdoc, tm_conto) VALUES ($1, 'B', 2026, $2, $3)", DITTA, lNum, lConto)
        ' Rows are numbered from 1. The fields of each R array go to article, quantity, three
        ' incoming promotion slots and the outgoing slot mm_codrepr1out, in that order.
        For i As Integer = 0 To arRighe.Length - 1
            oDb.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_numdoc, mm_riga, mm_codart, mm_quant, mm_codrepr1, mm_codrepr2, mm_codrepr3, mm_codrepr1out) " &
                       "VALUES ($1, 'B', 2026, $2, $3, $4, $5, $6, $7, $8, $9)", DITTA, lNum, i + 1,
                       arRighe(i)(0), CDec(arRighe(i)(1)), arRighe(i)(2), arRighe(i)(3), arRighe(i)(4), arRighe(i)(5))
        Next
    End Sub

    ''' <summary>
    ''' Builds one row for DocPassato. A promotion argument left at 0 means that slot holds no
    ''' promotion; lOut marks the row as a gift released by that promotion.
    ''' </summary>
    Private Shared Function R(ByVal strCodart As String, ByVal dQuant As Decimal, Optional ByVal l1 As Integer = 0, Optional ByVal l2 As Integer = 0, Optional ByVal l3 As Integer = 0, Optional ByVal lOut As Integer = 0) As Object()
        Return New Object() {strCodart, dQuant, l1, l2, l3, lOut}
    End Function

    ' le promozioni attive per il cliente 500 alla data, dalle tessere date
    Private Shared Function Carica(ByVal oMenu As CLELBMENU, ByVal lTessere() As Integer, Optional ByRef dsOmaggi As DataSet = Nothing, Optional ByVal strProg As String = "BSVEBOLL") As DataTable
        Dim dttPromo As DataTable = Nothing
        ' The load must report success, otherwise the test stops here. The client is fixed at 500,
        ' which is also the client of the DocPassato rows. dsOmaggi is ByRef so callers can read
        ' the remaining gift quantities. The default program BSVEBOLL does not bring in the
        ' client's own promotions, as the first load test shows.
        Assert.True(oMenu.CaricaPromozioni(DITTA, strProg, 500, 0, DATA, ORA, lTessere, 0, 0, 0, dttPromo, dsOmaggi))
        Return dttPromo
    End Function

    ' numero senza zeri di scala (numeric(18,6) da' 3,000000)
    Private Shared Function N(ByVal o As Object) As String
        ' Drops the trailing zeros that a numeric(18,6) column carries, so 3.000000 becomes "3"
        ' and 0.50 becomes "0.5". The invariant culture keeps the point as decimal separator
        ' whatever the machine's locale.
        Return CDec(o).ToString("0.######", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Codici(ByVal dtt As DataTable) As Integer()
        ' Returns the codes in table row order, so assertions built on it also check the order in
        ' which the entity added the promotions.
        Return dtt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r!tb_codrepr)).ToArray
    End Function

    ' righe e testata del documento come le tiene il chiamante
    Private Shared Function NuovoDocumento(ByVal dttPromo As DataTable) As NTSPromozioni
        ' Stands in for the document the caller keeps: promotion table, an empty gift table, the
        ' row table and a one-row header.
        Dim oPromo As New NTSPromozioni
        oPromo.Parametri.strDitta = DITTA
        ' New rows the entity creates are numbered 10 past the last row, so after rows 10, 20 and
        ' 30 the split-off gift row is expected to be 40.
        oPromo.Parametri.nIncremContatoreRiga = 10
        oPromo.Parametri.strCodRepc = "R1"
        oPromo.dttPromo = dttPromo
        oPromo.dttOmaggi = New DataTable
        Dim dttEc As New DataTable
        ' Every column gets a default so rows made by NewRow, here or inside the entity, are
        ' complete without setting each field.
        For Each strCol As String In {"ec_riga", "ec_codiva", "xxo_listpromo", "xxo_gruppo", "xxo_sotgru", "ec_causale"}
            dttEc.Columns.Add(strCol, GetType(Integer)).DefaultValue = 0
        Next
        ' Six slots per row, each holding an incoming promotion, an outgoing promotion, a discount
        ' and a "modified by hand" flag. The reset test checks all six slot pairs to be zero after
        ' cancelling.
        For i As Integer = 1 To 6
            dttEc.Columns.Add("ec_codrepr" & i, GetType(Integer)).DefaultValue = 0
            dttEc.Columns.Add("ec_codrepr" & i & "out", GetType(Integer)).DefaultValue = 0
            dttEc.Columns.Add("ec_scont" & i, GetType(Decimal)).DefaultValue = 0D
            dttEc.Columns.Add("ec_flsc" & i & "mod", GetType(String)).DefaultValue = "N"
        Next
        For Each strCol As String In {"ec_quant", "ec_colli", "ec_valore", "ec_prezzo", "ec_preziva", "ec_scontp", "ec_scpercdiff", "ec_prov1percdiff", "ec_prov2percdiff", "ec_provv", "ec_provv2"}
            dttEc.Columns.Add(strCol, GetType(Decimal)).DefaultValue = 0D
        Next
        For Each strCol As String In {"codditt", "ec_codart", "ec_descr", "ec_codrepc", "ec_opnome", "ec_codcfam"}
            dttEc.Columns.Add(strCol, GetType(String)).DefaultValue = ""
        Next
        For Each strCol As String In {"ec_flprzmod", "ec_flprov1mod", "ec_flprov2mod", "ec_tiporiga"}
            dttEc.Columns.Add(strCol, GetType(String)).DefaultValue = "N"
        Next
        ' New rows are printable by default ("S"). The gift tests expect "N" on gift rows when
        ' strStampaRigaOmaggi is "N".
        dttEc.Columns.Add("ec_stasino", GetType(String)).DefaultValue = "S"
        dttEc.Columns.Add("ec_flkit", GetType(String)).DefaultValue = " "
        oPromo.dttEc = dttEc

        ' Header totals start at zero. Chiamante overwrites et_totdoc and the entity writes
        ' xx_totpunti for the points promotions.
        Dim dttEt As New DataTable
        For Each strCol As String In {"et_totdoc", "et_abbuono", "et_totomag", "et_speacc", "et_speimb", "et_speinc", "et_bolli", "et_scont1", "et_scont2", "et_scopag"}
            dttEt.Columns.Add(strCol, GetType(Decimal)).DefaultValue = 0D
        Next
        dttEt.Columns.Add("et_codese", GetType(Integer)).DefaultValue = 0
        dttEt.Columns.Add("xx_totpunti", GetType(Integer)).DefaultValue = 0
        dttEt.Columns.Add("et_scorpo", GetType(String)).DefaultValue = "N"
        ' Exactly one header row is added, because Chiamante and the assertions both read
        ' dttEt.Rows(0).
        dttEt.Rows.Add(dttEt.NewRow)
        oPromo.dttEt = dttEt
        Return oPromo
    End Function

    Private Shared Function Riga(ByVal oPromo As NTSPromozioni, ByVal lRiga As Integer, ByVal strCodart As String, ByVal dQuant As Decimal, ByVal dPrezzo As Decimal, ByVal lCodiva As Integer, Optional ByVal dScont1 As Decimal = 0, Optional ByVal dColli As Decimal = 0) As DataRow
        ' Fills only the fields a test varies, and leaves the rest at the defaults set in
        ' NuovoDocumento.
        Dim dtr As DataRow = oPromo.dttEc.NewRow
        dtr!codditt = DITTA : dtr!ec_riga = lRiga : dtr!ec_codart = strCodart : dtr!ec_quant = dQuant
        dtr!ec_prezzo = dPrezzo : dtr!ec_codiva = lCodiva : dtr!ec_scont1 = dScont1 : dtr!ec_colli = dColli
        ' A row discount is flagged as set by hand. The discount test expects the entity to clear
        ' this flag back to "N" when a promotion replaces the discount.
        If dScont1 <> 0 Then dtr!ec_flsc1mod = "S"
        oPromo.dttEc.Rows.Add(dtr)
        Return dtr
    End Function

    Private Shared Function RigaDi(ByVal oPromo As NTSPromozioni, ByVal lRiga As Integer) As DataRow
        ' Single throws when no row or more than one row carries the number, so lookups rely on
        ' ec_riga staying unique after rows are split or added.
        Return oPromo.dttEc.Select("ec_riga = " & lRiga).Single
    End Function

    ''' <summary>
    ''' Il chiamante: registra gli eventi e risponde a CalcolaTotali e SettaValoriRiga ricalcolando
    ''' il valore delle righe (omaggi a zero) e il totale documento IVA compresa.
    ''' </summary>
    Private Class Chiamante
        ''' <summary>
        ''' Each entry is "TipoEvento|Message". Messages raised with an empty type start with "|",
        ''' which is how several tests pick out user notices.
        ''' </summary>
        Public ReadOnly lstEventi As New List(Of String)
        Private ReadOnly oPromo As NTSPromozioni
        ''' <summary>
        ''' Rates per VAT code, kept in step with the codes seeded in the constructor, plus 0 for
        ''' rows with no code. Any other code in a row makes Ricalcola throw KeyNotFoundException.
        ''' </summary>
        Private Shared ReadOnly dicAliq As New Dictionary(Of Integer, Decimal) From {{0, 0D}, {22, 22D}, {10, 10D}, {99, 0D}}

        ''' <summary>
        ''' Subscribes before the first recalculation, and runs Ricalcola once so et_totdoc already
        ''' holds the document total when the entity starts reading it.
        ''' </summary>
        Public Sub New(ByVal oMenu As CLELBMENU, ByVal oPromozioni As NTSPromozioni)
            oPromo = oPromozioni
            AddHandler oMenu.RemoteEvent, AddressOf Evento
            Ricalcola()
        End Sub

        Private Sub Evento(ByVal sender As Object, ByRef e As NTSEventArgs)
            lstEventi.Add(e.TipoEvento & "|" & e.Message)
            ' Only these two events make it recompute values. Every other event is just recorded.
            If e.TipoEvento = "CalcolaTotali" OrElse e.TipoEvento = "SettaValoriRiga" Then Ricalcola()
        End Sub

        Public Function Conta(ByVal strTipo As String) As Integer
            ' The "|" after the type keeps "CalcolaTotali" from also counting event types that
            ' only start with the same text.
            Return lstEventi.Where(Function(s) s.StartsWith(strTipo & "|")).Count
        End Function

        Public Sub Ricalcola()
            Dim dTot As Decimal = 0
            For Each dtr As DataRow In oPromo.dttEc.Rows
                ' Fields of rows the entity has deleted cannot be read, so those rows are skipped
                ' instead of counted.
                If dtr.RowState = DataRowState.Deleted Then Continue For
                ' Value is quantity times price, reduced first by the promotion discount and then
                ' by each of the six row discounts in turn. For example 2 × 50 = 100, after 10%
                ' gives 90, after 5% gives 85.5, which is the value the first discount test
                ' expects.
                Dim dVal As Decimal = CDec(dtr!ec_quant) * CDec(dtr!ec_prezzo) * (100 - CDec(dtr!ec_scontp)) / 100
                For i As Integer = 1 To 6
                    dVal = dVal * (100 - CDec(dtr("ec_scont" & i))) / 100
                Next
                ' Gift rows of type M or O add nothing to the document total.
                If CStr(dtr!ec_tiporiga) = "M" OrElse CStr(dtr!ec_tiporiga) = "O" Then dVal = 0
                dtr!ec_valore = Math.Round(dVal, 2)
                ' Adds the rounded value and its VAT, rounded half away from zero. Row A at 100
                ' and 22% gives 122 and row B at 50 and 10% gives 55, so the document total is the
                ' 177 used by the footer and gift tests.
                dTot += Math.Round(dVal, 2) + Math.Round(Math.Round(dVal, 2) * dicAliq(CInt(dtr!ec_codiva)) / 100, 2, MidpointRounding.AwayFromZero)
            Next
            ' The entity reads the document total from the header, so the total is written there
            ' after every recalculation.
            oPromo.dttEt.Rows(0)!et_totdoc = dTot
        End Sub
    End Class
#End Region

#Region "Caricamento, contratti e compatibilita'"
    ''' <summary>
    ''' Loads the cards in order 1 then 2 under program BEREGSRE. A promotion reached through both
    ''' cards, or through a card and the client list, is expected only once. Out-of-date and
    ''' out-of-hours promotions are expected to be filtered out, and the events are expected to
    ''' explain both the skipped client promotion and the footer promotion that has no causale.
    ''' </summary>
    <Fact>
    Public Sub CaricaPromozioni_TessereUniteFiltrateEPromoDelCliente()
        Promo(10, "P", "Sconto marzo")
        Promo(11, "T", "Sconto piede")
        Promo(12, "M", "Tre per due")
        Promo(13, "P", "Scaduta", "tb_datfin", New Date(2026, 2, 28))
        Promo(14, "P", "Pomeriggio", "tb_orini", 15D, "tb_orfin", 19D)
        Promo(15, "D", "Premio fedelta'")
        Tessera(1, "Oro", 10, 11, 13)
        Tessera(2, "Argento", 11, 12, 14)
        ' promozioni del cliente 500: la 15 (derivata da un premio) e la 10, gia' attiva dalla tessera
        oDb.Esegui("INSERT INTO clierepr (codditt, crp_conto, crp_codrepr) VALUES ($1, 500, 15), ($1, 500, 10)", DITTA)
        Dim oMenu As CLELBMENU = NuovoMenu(DITTA)
        Dim oEventi As New List(Of String)
        ' The lambda must take e ByRef to match the RemoteEvent signature, the same way
        ' Chiamante.Evento does.
        AddHandler oMenu.RemoteEvent, Sub(s As Object, ByRef e As NTSEventArgs) oEventi.Add(e.TipoEvento & "|" & e.Message)
        Dim dsOmaggi As DataSet = Nothing

        Dim dttPromo As DataTable = Carica(oMenu, {1, 2}, dsOmaggi, "BEREGSRE")

        ' 11 viene da tutte e due le tessere: resta quella della prima; 13 scaduta, 14 fuori orario
        Assert.Equal({10, 11, 12, 15}, Codici(dttPromo))
        ' xx_contratto is expected to be 1 for the promotions brought in by the first card, 2 for
        ' the one only the second card adds, and 0 for promo 15, which comes from the client list.
        Assert.Equal({1, 1, 2, 0}, dttPromo.Rows.Cast(Of DataRow).Select(Function(r) CInt(r!xx_contratto)).ToArray)
        ' senza causale di piede (0) la promozione di piede 11 e' segnalata come non applicata
        Assert.Equal(New String() {"|La promozione 10 - 'Sconto marzo' derivata da un premio non sarà valutata, in quanto è già presente tra le promozione attive",
                                   "|Le promozioni: " & vbCrLf & "Sconto piede" & vbCrLf & "Non saranno applicate in quanto non è stata indicata la causale di magazzino per le promozioni di piede nella Personalizzazione GPV"}, oEventi.ToArray)
        ' None of these promotions is a gift type, so the gift DataSet is expected to be created
        ' but left with no tables.
        Assert.Equal(0, dsOmaggi.Tables.Count)
        Assert.True(dttPromo.Columns.Contains("backcolor_row"))

        ' altro programma: niente promozioni del cliente
        Assert.Equal({10, 11, 12}, Codici(Carica(oMenu, {1, 2})))
    End Sub

    ''' <summary>
    ''' With no card list and no card type 0, the load is expected to return an empty table that
    ''' still has the promotion columns, so callers can bind to it. Once a type 0 card exists, an
    ''' empty list loads its promotions.
    ''' </summary>
    <Fact>
    Public Sub CaricaPromozioni_SenzaTessere_GenericheOppureTabellaVuotaConLeColonne()
        Promo(10, "P", "Per tutti")
        Dim oMenu As CLELBMENU = NuovoMenu(DITTA)

        ' nessun tipo tessera generico (0): tabella vuota con tutte le colonne delle promozioni
        Dim dttPromo As DataTable = Carica(oMenu, Nothing)
        Assert.Equal(0, dttPromo.Rows.Count)
        Assert.True(dttPromo.Columns.Contains("tb_tipopr") AndAlso dttPromo.Columns.Contains("xx_nprclie"))

        Tessera(0, "Generica", 10)
        Assert.Equal({10}, Codici(Carica(oMenu, New Integer() {})))
    End Sub

    <Fact>
    Public Sub CaricaPromozioni_LimitiPerClienteComplessiviEOmaggioEsaurito()
        ' Each promotion tests one limit: per client (tb_nprclie), overall across all clients
        ' (tb_npromo), or a gift already handed out up to its per-client limit.
        Promo(20, "P", "Due volte a cliente", "tb_nprclie", 2)
        Promo(21, "P", "Tre volte a cliente", "tb_nprclie", 3)
        Promo(22, "P", "Tre volte in tutto", "tb_npromo", 3)
        Promo(24, "F", "Omaggio G due volte", "tb_nprclie", 2, "tb_artomg", "G", "tb_artqta", 1D)
        Tessera(1, "Oro", 20, 21, 22, 24)
        ' Documents 1 and 2 each use 20, 21 and 22 for client 500 and give away one G through 24.
        ' Document 3 counts toward 22 only, for another client.
        DocPassato(1, 500, R("A", 1, 20, 21, 22), R("G", 1, lOut:=24))
        DocPassato(2, 500, R("A", 1, 20, 21, 22), R("G", 1, lOut:=24))
        DocPassato(3, 600, R("A", 1, 22))
        Dim dsOmaggi As DataSet = Nothing

        Dim dttPromo As DataTable = Carica(NuovoMenu(DITTA), {1}, dsOmaggi)

        ' 20: 2 usi su 2; 22: 3 usi su 3 fra tutti i clienti; 24: 1 G x 2 volte, 2 gia' dati
        Assert.Equal({21}, Codici(dttPromo))
        ' 21 has been used twice out of three allowed, and the test expects xx_nprclie to hold
        ' those two past uses.
        Assert.Equal(2, CInt(dttPromo.Rows(0)!xx_nprclie))
        ' The gift table is named "C" followed by the promotion code. QUANT is what is left to
        ' give: 1 × 2 allowed minus 2 already given is 0.
        Assert.Equal(0D, CDec(dsOmaggi.Tables("C24").Rows(0)!QUANT))
    End Sub

    ''' <summary>
    ''' Each call appends the rows for one agent to the same ByRef table. The second call passes
    ''' both cards, yet promo 11 is expected once for agent 8. An empty card list is expected to
    ''' leave the table as Nothing and still return True.
    ''' </summary>
    <Fact>
    Public Sub CaricaPromozioniAgente_RigheDiOgniAgenteSenzaDoppioni()
        Promo(10, "W", "Provvigione agente")
        Promo(11, "P", "Sconto")
        Promo(12, "W", "Provvigione extra")
        Tessera(1, "Oro", 10, 11)
        Tessera(2, "Argento", 11, 12)
        Dim oMenu As CLELBMENU = NuovoMenu(DITTA)
        Dim dttPromo As DataTable = Nothing

        Assert.True(oMenu.CaricaPromozioniAgente(DITTA, "BSVEBOLL", 1, 7, DATA, ORA, {1}, 0, 0, dttPromo))
        ' secondo agente: la 11 della tessera 2 c'e' gia' per lui
        Assert.True(oMenu.CaricaPromozioniAgente(DITTA, "BSVEBOLL", 2, 8, DATA, ORA, {1, 2}, 0, 0, dttPromo))

        ' Rows read as code/agent/agent number/contract. The agent number follows the call (1,
        ' then 2), and the contract follows the card that first brought the promotion.
        Assert.Equal({"10/7/1/1", "11/7/1/1", "10/8/2/1", "11/8/2/1", "12/8/2/2"},
                     dttPromo.Rows.Cast(Of DataRow).Select(Function(r) r!tb_codrepr & "/" & r!xx_agente & "/" & r!xx_nagente & "/" & r!xx_contratto).ToArray)
        ' senza tessere non carica nulla
        Dim dttVuota As DataTable = Nothing
        Assert.True(oMenu.CaricaPromozioniAgente(DITTA, "BSVEBOLL", 1, 7, DATA, ORA, New Integer() {}, 0, 0, dttVuota))
        Assert.Null(dttVuota)
    End Sub

    ''' <summary>
    ''' Contract 1 covers every destination (0), contract 2 only destination 3, contract 3 only
    ''' destination 4. Contract 4 ends before the reference day. Contract 5 has no account and
    ''' belongs to agent 7.
    ''' </summary>
    <Fact>
    Public Sub CaricaContratti_ClientePerDestinazioneEDataEAgente()
        Tessera(1, "Oro")
        Tessera(2, "Argento")
        oDb.Esegui("INSERT INTO contratti (codditt, ct_codcont, ct_codrett, ct_conto, ct_coddest, ct_codage, ct_datini, ct_datfin) VALUES " &
                   "($1, 1, 1, 500, 0, 0, $2, $3), ($1, 2, 2, 500, 3, 0, $2, $3), ($1, 3, 1, 500, 4, 0, $2, $3), " &
                   "($1, 4, 2, 500, 0, 0, $2, $4), ($1, 5, 1, 0, 0, 7, $2, $3)",
                   DITTA, New Date(2026, 1, 1), New Date(2026, 12, 31), New Date(2026, 2, 28))
        Dim oMenu As CLELBMENU = NuovoMenu(DITTA)

        ' destinazione 3: i contratti per tutte (0) e per la 3; il 4 e' scaduto
        Dim dttCliente As DataTable = oMenu.CaricaContrattiCliente(DITTA, 500, 3, DATA, ORA)
        ' The card description is expected joined in from tabrett next to each contract.
        Assert.Equal({"1/1/Oro", "2/2/Argento"}, dttCliente.Rows.Cast(Of DataRow).Select(Function(r) r!ct_codcont & "/" & r!ct_codrett & "/" & r!tb_desrett).ToArray)
        Dim dttAgente As DataTable = oMenu.CaricaContrattiAgente(DITTA, 7, DATA, ORA)
        Assert.Equal({5}, dttAgente.Rows.Cast(Of DataRow).Select(Function(r) CInt(r!ct_codcont)).ToArray)
    End Sub

    ''' <summary>
    ''' Promo 10 is checked against the others on card 1. 12 has no date in common with it, 13 is
    ''' for department 2, 14 is of footer type T, and 15 has no hour in common with 8–12. So only 11
    ''' clashes: same type, department 0, overlapping dates and no hour limits.
    ''' </summary>
    <Fact>
    Public Sub CompatibilitaPromozioni_SovrappostaSulTipoTessera_MessaggioEFalse()
        Promo(10, "P", "Sconto marzo", "tb_codrere", 1, "tb_datini", New Date(2026, 3, 1), "tb_datfin", New Date(2026, 3, 31), "tb_orini", 8D, "tb_orfin", 12D)
        Promo(11, "P", "Sconto primavera", "tb_datini", New Date(2026, 3, 15), "tb_datfin", New Date(2026, 4, 15))
        Promo(12, "P", "Sconto aprile", "tb_datini", New Date(2026, 4, 1), "tb_datfin", New Date(2026, 4, 30))
        Promo(13, "P", "Reparto 2", "tb_codrere", 2, "tb_datini", New Date(2026, 3, 1), "tb_datfin", New Date(2026, 3, 31))
        Promo(14, "T", "Piede marzo", "tb_datini", New Date(2026, 3, 1), "tb_datfin", New Date(2026, 3, 31))
        Promo(15, "P", "Sera", "tb_datini", New Date(2026, 3, 1), "tb_datfin", New Date(2026, 3, 31), "tb_orini", 18D, "tb_orfin", 20D)
        Tessera(1, "Oro", 10, 11, 12, 13, 14, 15)
        Dim oMenu As CLELBMENU = NuovoMenu(DITTA)
        Dim oEventi As New List(Of NTSEventArgs)
        AddHandler oMenu.RemoteEvent, Sub(s As Object, ByRef e As NTSEventArgs) oEventi.Add(e)

        Assert.False(oMenu.CompatibilitaPromozioni(DITTA, 10, 1))

        ' solo la 11: stesso tipo, reparto 0, date e orari che si accavallano
        Assert.Equal("MSG_INFO", oEventi.Single.TipoEvento)
        ' The message names the promotion and the card, then lists each clashing promotion as four
        ' spaces, code, " - ", description and a line break.
        Assert.Equal("La promozione 'Sconto marzo', applicata al tipo tessera 'Oro' non è compatibile con le promozioni:" & vbCrLf &
                     "    11 - Sconto primavera" & vbCrLf, oEventi.Single.Message)
    End Sub

    ''' <summary>
    ''' 20 runs Monday–Friday and 21 only at the weekend, so they share no day. Points promotions
    ''' (V) are expected never to clash. Price-list promotions on different articles still clash
    ''' with one that covers all articles. Card type 0 gives a notice and True.
    ''' </summary>
    <Fact>
    Public Sub CompatibilitaPromozioni_GiorniDiversiArticoliDiversiPuntiEDatiMancanti()
        Promo(20, "U", "Feriali", "tb_flsab", "N", "tb_fldom", "N")
        Promo(21, "U", "Fine settimana", "tb_fllun", "N", "tb_flmar", "N", "tb_flmer", "N", "tb_flgio", "N", "tb_flven", "N")
        Promo(30, "L", "Listino A", "tb_fltutti", "N", "tb_codart", "A")
        Promo(31, "L", "Listino B", "tb_fltutti", "N", "tb_codart", "B")
        Promo(32, "L", "Listino tutti")
        Promo(40, "V", "Punti", "tb_valric", 10D, "tb_ptiacc", 1)
        Promo(41, "V", "Punti doppi", "tb_valric", 10D, "tb_ptiacc", 2)
        Tessera(1, "Oro", 20, 21, 30, 31, 32, 40, 41)
        Dim oMenu As CLELBMENU = NuovoMenu(DITTA)
        Dim oEventi As New List(Of NTSEventArgs)
        AddHandler oMenu.RemoteEvent, Sub(s As Object, ByRef e As NTSEventArgs) oEventi.Add(e)

        ' giorni della settimana senza un giorno in comune
        Assert.True(oMenu.CompatibilitaPromozioni(DITTA, 20, 1))
        ' punti: mai controllate
        Assert.True(oMenu.CompatibilitaPromozioni(DITTA, 40, 1))
        Assert.Empty(oEventi)
        ' articoli diversi non bastano se c'e' una promozione su tutti gli articoli (32)
        Assert.False(oMenu.CompatibilitaPromozioni(DITTA, 30, 1))
        Assert.EndsWith("    32 - Listino tutti" & vbCrLf, oEventi.Single.Message)
        ' senza il tipo tessera non si puo' verificare: avviso e True
        oEventi.Clear()
        Assert.True(oMenu.CompatibilitaPromozioni(DITTA, 30, 0))
        Assert.Equal("|Impossibile verificare la compatibilità delle promozioni sul tipo tessera", oEventi.Single.TipoEvento & "|" & oEventi.Single.Message)
    End Sub

    <Fact>
    Public Sub CompatibilitaPromozioniPerArticolo_StessaTipiDiversiCumulabiliEArticoli()
        ' A and B are both in group 3, so promo 14, on group 3, covers both articles while promo
        ' 13 covers only A.
        oDb.Esegui("INSERT INTO artico (codditt, ar_codart, ar_gruppo) VALUES ($1, 'A', 3), ($1, 'B', 3)", DITTA)
        Promo(10, "P", "Sconto 1")
        Promo(11, "P", "Sconto 2")
        Promo(12, "T", "Piede")
        Promo(13, "M", "Tre per due A", "tb_fltutti", "N", "tb_codart", "A")
        Promo(14, "M", "Tre per due gruppo 3", "tb_fltutti", "N", "tb_gruppo", 3)
        Tessera(1, "Oro", 10, 11, 12, 13, 14)
        Dim oMenu As CLELBMENU = NuovoMenu(DITTA)
        Dim dttPromo As DataTable = Carica(oMenu, {1})
        Dim Pr As Func(Of Integer, DataRow) = Function(l) dttPromo.Select("tb_codrepr = " & l).Single

        ' A promotion is expected to be compatible with itself, P with footer type T, but not P
        ' with another P unless P is listed as cumulable.
        Assert.True(oMenu.CompatibilitaPromozioniPerArticolo(DITTA, Pr(10), Pr(10), "A"))
        Assert.True(oMenu.CompatibilitaPromozioniPerArticolo(DITTA, Pr(10), Pr(12), "A"))
        Assert.False(oMenu.CompatibilitaPromozioniPerArticolo(DITTA, Pr(10), Pr(11), "A"))
        ' tutte e due su articoli scelti: B e' solo nel gruppo 3, A in tutte e due
        Assert.True(oMenu.CompatibilitaPromozioniPerArticolo(DITTA, Pr(13), Pr(14), "B"))
        Assert.False(oMenu.CompatibilitaPromozioniPerArticolo(DITTA, Pr(13), Pr(14), "A"))

        ' tipi cumulabili da opzione: M, N e L non lo sono mai
        oDb.Esegui("INSERT INTO impostazioni VALUES ('', 'BSREPROM', 'OPZIONI', '.', 'TipiPromozioneCumulabili', 'PM')")
        oMenu = NuovoMenu(DITTA)
        Assert.True(oMenu.CompatibilitaPromozioniPerArticolo(DITTA, Pr(10), Pr(11), "A"))
        Assert.False(oMenu.CompatibilitaPromozioniPerArticolo(DITTA, Pr(13), Pr(14), "A"))
    End Sub
#End Region

#Region "Calcolo, omaggi e annullamento"
    ''' <summary>
    ''' 10% then 5% compound to 1 − 0.9 × 0.95 = 14.5%. That beats the 5% of row 10, so the
    ''' promotion replaces it, but not the 20% of row 30, so row 30 keeps its own discount. Row 20
    ''' is article B and out of the promotion's scope.
    ''' </summary>
    <Fact>
    Public Sub CalcolaPromozioni_ScontoDiRiga_SoloSeSuperaGliScontiDellaRiga()
        Promo(10, "P", "Sconto A", "tb_fltutti", "N", "tb_codart", "A", "tb_sconto", 10D, "tb_scont2", 5D, "tb_flscontsup", "S", "tb_flnosconti", "S")
        Tessera(1, "Oro", 10)
        Dim oMenu As CLELBMENU = NuovoMenu(DITTA)
        Dim oPromo As NTSPromozioni = NuovoDocumento(Carica(oMenu, {1}))
        Riga(oPromo, 10, "A", 2, 50, 22, dScont1:=5)
        Riga(oPromo, 20, "B", 1, 30, 22)
        Riga(oPromo, 30, "A", 1, 40, 22, dScont1:=20)
        Dim oChiamante As New Chiamante(oMenu, oPromo)

        Assert.True(oMenu.CalcolaPromozioni(oPromo))

        ' promozione 10 poi 5 = 14,5% contro il 5% della riga 10 e il 20% della riga 30
        Dim dtrA As DataRow = RigaDi(oPromo, 10)
        ' With tb_flnosconti the hand-set 5% is expected to be cleared. The promotion's first
        ' discount is expected in ec_scontp and its second in ec_scont2.
        Assert.Equal({10D, 0D, 5D}, {CDec(dtrA!ec_scontp), CDec(dtrA!ec_scont1), CDec(dtrA!ec_scont2)})
        Assert.Equal({"N", "N"}, {CStr(dtrA!ec_flsc1mod), CStr(dtrA!ec_flsc2mod)})
        Assert.Equal({10, 10}, {CInt(dtrA!ec_codrepr1), CInt(dtrA!ec_codrepr1out)})
        Assert.Equal(85.5D, CDec(dtrA!ec_valore))
        Dim dtrC As DataRow = RigaDi(oPromo, 30)
        Assert.Equal({0D, 20D}, {CDec(dtrC!ec_scontp), CDec(dtrC!ec_scont1)})
        Assert.Equal(0, CInt(dtrC!ec_codrepr1))
        Assert.Equal(0, CInt(RigaDi(oPromo, 20)!ec_codrepr1))
        ' Only one SettaValoriRiga event is expected, and no CalcolaTotali, since there is no
        ' footer promotion.
        Assert.Equal({"SettaValoriRiga|0"}, oChiamante.lstEventi.ToArray)
        Assert.Equal(VERDE, CInt(oPromo.dttPromo.Rows(0)!backcolor_row))
    End Sub

    ''' <summary>
    ''' With P cumulable, both promotions apply to row A and compose: 100 × 0.8 × 0.9 = 72, so 28%.
    ''' The promotion codes fill slots 1 and 2 in the order 10 then 11.
    ''' </summary>
    <Fact>
    Public Sub CalcolaPromozioni_DueScontiDiRigaCumulabili_SiCompongono()
        oDb.Esegui("INSERT INTO impostazioni VALUES ('', 'BSREPROM', 'OPZIONI', '.', 'TipiPromozioneCumulabili', 'P')")
        Promo(10, "P", "Sconto A", "tb_fltutti", "N", "tb_codart", "A", "tb_sconto", 20D)
        Promo(11, "P", "Sconto tutti", "tb_sconto", 10D)
        Tessera(1, "Oro", 10, 11)
        Dim oMenu As CLELBMENU = NuovoMenu(DITTA)
        Dim oPromo As NTSPromozioni = NuovoDocumento(Carica(oMenu, {1}))
        Riga(oPromo, 10, "A", 1, 100, 22)
        Riga(oPromo, 20, "B", 1, 100, 22)

        Assert.True(oMenu.CalcolaPromozioni(oPromo))

        ' 20% poi 10% = 28%; la riga B ha solo il 10%
        Assert.Equal(28D, CDec(RigaDi(oPromo, 10)!ec_scontp))
        Assert.Equal({10, 11}, {CInt(RigaDi(oPromo, 10)!ec_codrepr1), CInt(RigaDi(oPromo, 10)!ec_codrepr2)})
        Assert.Equal(10D, CDec(RigaDi(oPromo, 20)!ec_scontp))
    End Sub

    ''' <summary>
    ''' tb_fltutti "N" with no article, group or list criteria is expected to match every row rather
    ''' than none.
    ''' </summary>
    <Fact>
    Public Sub CalcolaPromozioni_FiltroNonTuttiSenzaCriteri_ValeSuOgniRiga()
        Promo(10, "P", "Sconto senza criteri", "tb_fltutti", "N", "tb_sconto", 10D)
        Tessera(1, "Oro", 10)
        Dim oMenu As CLELBMENU = NuovoMenu(DITTA)
        Dim oPromo As NTSPromozioni = NuovoDocumento(Carica(oMenu, {1}))
        Riga(oPromo, 10, "A", 1, 100, 22)
        Riga(oPromo, 20, "B", 1, 100, 22)

        Assert.True(oMenu.CalcolaPromozioni(oPromo))
        Assert.Equal({10D, 10D}, {CDec(RigaDi(oPromo, 10)!ec_scontp), CDec(RigaDi(oPromo, 20)!ec_scontp)})
    End Sub

    ''' <summary>
    ''' Points come from the VAT-included value per step of tb_valric. A: 122 / 10 gives 12 steps ×
    ''' 1 = 12 points. B: 55 / 10 gives 5 steps × 2 = 10 points, but tb_nprdoc 1 allows one
    ''' application only, so 2. Total 14.
    ''' </summary>
    <Fact>
    Public Sub CalcolaPromozioni_PuntiPerValore_IlTettoDiUnaPromozioneNonTogliePuntiAlleAltre()
        Promo(40, "V", "Punti A", "tb_fltutti", "N", "tb_codart", "A", "tb_valric", 10D, "tb_ptiacc", 1)
        Promo(41, "V", "Punti doppi B una volta", "tb_fltutti", "N", "tb_codart", "B", "tb_valric", 10D, "tb_ptiacc", 2, "tb_nprdoc", 1)
        Tessera(1, "Oro", 40, 41)
        Dim oMenu As CLELBMENU = NuovoMenu(DITTA)
        Dim oPromo As NTSPromozioni = NuovoDocumento(Carica(oMenu, {1}))
        Riga(oPromo, 10, "A", 1, 100, 22)
        Riga(oPromo, 20, "B", 1, 50, 10)
        Dim oChiamante As New Chiamante(oMenu, oPromo)

        Assert.True(oMenu.CalcolaPromozioni(oPromo))
        ' A: 122 ivati, 12 punti; B: 55 ivati, 5 x 2 = 10 ma al massimo una volta, 2: in tutto 14
        Assert.Equal(14, CInt(oPromo.dttEt.Rows(0)!xx_totpunti))
    End Sub

    ''' <summary>
    ''' Seven pieces of B across rows 10 and 20 make two full sets of three, so two pieces are free.
    ''' The test expects them split off the row whose quantity is closest above two, and the
    ''' remaining discounts removed from row 10 by tb_flnosconti.
    ''' </summary>
    <Fact>
    Public Sub CalcolaPromozioni_TrePerDue_SpezzaLaRigaPiuVicinaERendeOmaggio()
        Promo(20, "M", "Tre per due B", "tb_fltutti", "N", "tb_codart", "B", "tb_quantm", 3D, "tb_quantn", 2D, "tb_flnosconti", "S")
        Tessera(1, "Oro", 20)
        Dim oMenu As CLELBMENU = NuovoMenu(DITTA)
        Dim oPromo As NTSPromozioni = NuovoDocumento(Carica(oMenu, {1}))
        oPromo.Parametri.lCodivaOmaggi = 99
        oPromo.Parametri.strStampaRigaOmaggi = "N"
        ' The user name is expected to be copied into ec_opnome of rows the entity creates.
        oMenu.oApp.User.Nome = "mario"
        Riga(oPromo, 10, "B", 4, 10, 22, dScont1:=5, dColli:=2)
        Riga(oPromo, 20, "B", 3, 10, 22, dColli:=3)
        Riga(oPromo, 30, "A", 1, 50, 22)

        ' il chiamante annulla prima di ricalcolare
        Assert.True(oMenu.AnnullaPromozioni(oPromo))
        Assert.True(oMenu.CalcolaPromozioni(oPromo))

        ' 7 pezzi: 2 gratis, tolti dalla riga 20 (3, la piu' vicina sopra 2) in una riga nuova 40
        Assert.Equal(4, oPromo.dttEc.Rows.Count)
        Assert.Equal({4D, 0D, 20}, {CDec(RigaDi(oPromo, 10)!ec_quant), CDec(RigaDi(oPromo, 10)!ec_scont1), CInt(RigaDi(oPromo, 10)!ec_codrepr1)})
        ' Row 20 keeps one piece. Its colli are expected to follow the same split, 3 down to 1,
        ' with the other 2 moving to the new row.
        Assert.Equal({1D, 1D}, {CDec(RigaDi(oPromo, 20)!ec_quant), CDec(RigaDi(oPromo, 20)!ec_colli)})
        Dim dtrOmaggio As DataRow = RigaDi(oPromo, 40)
        Assert.Equal({"B", "M", "N", "R1", "mario"}, {CStr(dtrOmaggio!ec_codart), CStr(dtrOmaggio!ec_tiporiga), CStr(dtrOmaggio!ec_stasino), CStr(dtrOmaggio!ec_codrepc), CStr(dtrOmaggio!ec_opnome)})
        Assert.Equal({2D, 2D}, {CDec(dtrOmaggio!ec_quant), CDec(dtrOmaggio!ec_colli)})
        ' The gift row takes the VAT code from lCodivaOmaggi and carries promotion 20 in both the
        ' incoming and outgoing slot 1.
        Assert.Equal({99, 20, 20}, {CInt(dtrOmaggio!ec_codiva), CInt(dtrOmaggio!ec_codrepr1), CInt(dtrOmaggio!ec_codrepr1out)})
        Assert.Equal(0, CInt(RigaDi(oPromo, 30)!ec_codrepr1))
    End Sub

    ''' <summary>
    ''' A 10% footer promotion on a VAT-included total of 177 gives 17.70. Net of the 22% of the row
    ''' with the higher value, 17.70 / 1.22 = 14.508, rounded to 14.51. It is expected as a one-unit
    ''' row of article "D", inserted first, with a negative price.
    ''' </summary>
    <Fact>
    Public Sub CalcolaPromozioni_ScontoDiPiede_RigaInTestaNettaDiIva()
        Promo(40, "T", "Sconto piede 10%", "tb_sconto", 10D)
        Tessera(1, "Oro", 40)
        Dim oMenu As CLELBMENU = NuovoMenu(DITTA)
        Dim oPromo As NTSPromozioni = NuovoDocumento(Carica(oMenu, {1}))
        oPromo.Parametri.lCausaleScontiPiede = 5
        oMenu.oApp.User.Nome = "mario"
        Riga(oPromo, 10, "A", 2, 50, 22)
        Riga(oPromo, 20, "B", 1, 50, 10)
        Dim oChiamante As New Chiamante(oMenu, oPromo)

        Assert.True(oMenu.CalcolaPromozioni(oPromo))

        ' totale 122 + 55 = 177, 10% = 17,70 ivato; IVA della riga di valore maggiore (22%): 17,70 / 1,22 = 14,51
        Assert.Equal(3, oPromo.dttEc.Rows.Count)
        Dim dtrPiede As DataRow = oPromo.dttEc.Rows(0)
        Assert.Equal({"D", "S", "Sconto piede 10%", "R1", "mario"}, {CStr(dtrPiede!ec_codart), CStr(dtrPiede!ec_tiporiga), CStr(dtrPiede!ec_descr), CStr(dtrPiede!ec_codrepc), CStr(dtrPiede!ec_opnome)})
        Assert.Equal({1D, -14.51D}, {CDec(dtrPiede!ec_quant), CDec(dtrPiede!ec_prezzo)})
        ' The row is expected to take the causale from lCausaleScontiPiede and the footer
        ' promotion in its outgoing slot, while every row it covers gets the promotion in slot 1.
        Assert.Equal({22, 5, 40}, {CInt(dtrPiede!ec_codiva), CInt(dtrPiede!ec_causale), CInt(dtrPiede!ec_codrepr1out)})
        Assert.Equal({40, 40}, {CInt(RigaDi(oPromo, 10)!ec_codrepr1), CInt(RigaDi(oPromo, 20)!ec_codrepr1)})
        Assert.Equal(1, oChiamante.Conta("CalcolaTotali"))
        Assert.Equal(VERDE, CInt(oPromo.dttPromo.Rows(0)!backcolor_row))
    End Sub

    ''' <summary>
    ''' 177 is below the 200 minimum of promo 41. Promo 42 clears its 100 minimum but no footer
    ''' causale is set, so no footer row is expected. The three CalcolaTotali events are the totals
    ''' the entity requests while processing the footer promotions.
    ''' </summary>
    <Fact>
    Public Sub CalcolaPromozioni_ScontoDiPiede_SottoIlMinimoOSenzaCausaleNonSiApplica()
        Promo(41, "T", "Sopra 200", "tb_sconto", 10D, "tb_valmin", 200D)
        Promo(42, "T", "Sopra 100", "tb_sconto", 10D, "tb_valmin", 100D)
        Tessera(1, "Oro", 41, 42)
        Dim oMenu As CLELBMENU = NuovoMenu(DITTA)
        Dim oPromo As NTSPromozioni = NuovoDocumento(Carica(oMenu, {1}))
        Riga(oPromo, 10, "A", 2, 50, 22)
        Riga(oPromo, 20, "B", 1, 50, 10)
        Dim oChiamante As New Chiamante(oMenu, oPromo)

        Assert.True(oMenu.CalcolaPromozioni(oPromo))

        ' 177 < 200: la 41 si ferma al minimo; la 42 lo supera ma la causale di piede manca
        Assert.Equal(2, oPromo.dttEc.Rows.Count)
        Assert.Equal(0, CInt(RigaDi(oPromo, 10)!ec_codrepr1))
        Assert.Equal(3, oChiamante.Conta("CalcolaTotali"))
        ' Exactly one user notice is expected, about the missing footer causale setting.
        Assert.Equal({"|La promozione di piede non sarà calcolata in quanto non è stata configurata l'opzione di registro BSREGSRE\OPZIONI\CausaleScontiPiede"},
                     oChiamante.lstEventi.Where(Function(s) s.StartsWith("|")).ToArray)
        Assert.Equal({-1, -1}, oPromo.dttPromo.Rows.Cast(Of DataRow).Select(Function(r) CInt(r!backcolor_row)).ToArray)
    End Sub

    ''' <summary>
    ''' 177 VAT included divided by 50 gives 3 gifts of G. Promo 32 points to an article that is not
    ''' in artico and is expected to produce no proposal. Adding the same choice twice is expected
    ''' to grow the existing gift row rather than add another.
    ''' </summary>
    <Fact>
    Public Sub CalcolaOmaggiEAggiungiArticoliOmaggio_FedeltaPerValore_PropostaRigaESomma()
        oDb.Esegui("INSERT INTO artico (codditt, ar_codart, ar_descr) VALUES ($1, 'G', 'Borsa omaggio')", DITTA)
        Promo(30, "F", "Borsa ogni 50 euro", "tb_valmin", 50D, "tb_artomg", "G", "tb_artqta", 1D)
        Promo(32, "F", "Omaggio sconosciuto", "tb_artomg", "NONCE", "tb_artqta", 1D)
        Tessera(1, "Oro", 30, 32)
        Dim oMenu As CLELBMENU = NuovoMenu(DITTA)
        Dim dsOmaggi As DataSet = Nothing
        Dim oPromo As NTSPromozioni = NuovoDocumento(Carica(oMenu, {1}, dsOmaggi))
        ' The gift DataSet from the load must be handed to the document before gifts are computed.
        oPromo.dsPromoOmaggi = dsOmaggi
        oPromo.Parametri.strOmaggiDesel = "A"
        oPromo.Parametri.lCodivaOmaggi = 99
        oPromo.Parametri.strStampaRigaOmaggi = "N"
        Riga(oPromo, 10, "A", 2, 50, 22)
        Riga(oPromo, 20, "B", 1, 50, 10)
        Dim oChiamante As New Chiamante(oMenu, oPromo)

        ' 122 + 55 = 177 ivati: 3 volte 50; l'articolo omaggio che non esiste non da' proposte
        Assert.True(oMenu.CalcolaOmaggiDaPromozioni(oPromo))
        ' Proposal fields read article/quantity/maximum/promotion/type/selected. With
        ' strOmaggiDesel "A" the proposal is expected preselected.
        Assert.Equal({"G/3/3/30/F/S"}, oPromo.dttOmaggi.Rows.Cast(Of DataRow).Select(Function(r) r!ar_codart & "/" & N(r!xx_quant) & "/" & N(r!xx_maxquant) & "/" & r!xx_codrepr & "/" & r!xx_tipo & "/" & r!xx_sel).ToArray)

        Assert.True(oMenu.AggiungiArticoliOmaggio(oPromo))
        Dim dtrOmaggio As DataRow = oPromo.dttEc.Rows(0)
        Assert.Equal({"PROVA", "G", "O", "N", "R1"}, {CStr(dtrOmaggio!codditt), CStr(dtrOmaggio!ec_codart), CStr(dtrOmaggio!ec_tiporiga), CStr(dtrOmaggio!ec_stasino), CStr(dtrOmaggio!ec_codrepc)})
        ' The gift row is numbered 30, 10 past the last row, and is expected first in the table,
        ' typed O, with the gift VAT code.
        Assert.Equal({30, 99, 30}, {CInt(dtrOmaggio!ec_riga), CInt(dtrOmaggio!ec_codiva), CInt(dtrOmaggio!ec_codrepr1out)})
        Assert.Equal(3D, CDec(dtrOmaggio!ec_quant))
        Assert.Equal({VERDE, -1}, oPromo.dttPromo.Rows.Cast(Of DataRow).Select(Function(r) CInt(r!backcolor_row)).ToArray)
        ' la stessa scelta ancora: la riga omaggio c'e' gia' e cresce
        Assert.True(oMenu.AggiungiArticoliOmaggio(oPromo))
        Assert.Equal(3, oPromo.dttEc.Rows.Count)
        ' The same row is updated in place: 3 more on top of 3 makes 6, and the row count stays at
        ' 3.
        Assert.Equal(6D, CDec(dtrOmaggio!ec_quant))
        Assert.Equal(2, oChiamante.Conta("CalcolaTotali"))
        ' gli omaggi dati superano quelli spettanti: niente da proporre
        Assert.True(oMenu.CalcolaOmaggiDaPromozioni(oPromo))
        Assert.Equal(0, oPromo.dttOmaggi.Rows.Count)

        ' annullando le promozioni la riga omaggio se ne va
        Assert.True(oMenu.AnnullaPromozioni(oPromo))
        Assert.Equal({10, 20}, oPromo.dttEc.Rows.Cast(Of DataRow).Select(Function(r) CInt(r!ec_riga)).ToArray)
        Assert.Equal(-1, CInt(oPromo.dttPromo.Rows(0)!backcolor_row))
    End Sub

    ''' <summary>
    ''' Full sets are counted over the articles of list 7. Each set releases the quantities of list
    ''' 8, capped per article by what the client may still receive under tb_nprclie 4.
    ''' </summary>
    <Fact>
    Public Sub CalcolaOmaggiDaPromozioni_ArticoliDaListe_SerieCompleteETettoPerArticolo()
        ' lista 7: per un omaggio servono 2 A e 1 B; lista 8 (omaggi): 2 GA e 1 GB a ogni rilascio
        oDb.Esegui("INSERT INTO listsar (codditt, lsa_codlsar, lsa_codart, lsa_esist) VALUES ($1, 7, 'A', 2), ($1, 7, 'B', 1), ($1, 8, 'GA', 2), ($1, 8, 'GB', 1)", DITTA)
        Promo(31, "A", "Omaggi per serie", "tb_fltutti", "N", "tb_codlsar", 7, "tb_lsaromg", 8, "tb_nprclie", 4)
        Tessera(1, "Oro", 31)
        ' il cliente ha gia' avuto 1 GA e 4 GB: restano 2 x 4 - 1 = 7 GA e 1 x 4 - 4 = 0 GB
        DocPassato(1, 500, R("GA", 1, lOut:=31), R("GB", 4, lOut:=31))
        Dim oMenu As CLELBMENU = NuovoMenu(DITTA)
        Dim dsOmaggi As DataSet = Nothing
        Dim oPromo As NTSPromozioni = NuovoDocumento(Carica(oMenu, {1}, dsOmaggi))
        oPromo.dsPromoOmaggi = dsOmaggi
        oPromo.Parametri.strOmaggiDesel = "T"
        Riga(oPromo, 10, "A", 5, 10, 22)
        Riga(oPromo, 20, "B", 3, 10, 22)
        Riga(oPromo, 30, "C", 9, 10, 22)

        Assert.True(oMenu.CalcolaOmaggiDaPromozioni(oPromo))

        ' serie complete: min(5 / 2, 3 / 1) = 2 rilasci; GA 2 x 2 = 4 (sotto 7), GB 2 ma nessuno rimasto
        Assert.Equal({"7/0"}, {N(dsOmaggi.Tables("C31").Select("mm_codart = 'GA'").Single!QUANT) & "/" & N(dsOmaggi.Tables("C31").Select("mm_codart = 'GB'").Single!QUANT)})
        ' Two sets release 4 GA, within the 7 left, so GA is proposed. GB has none left and is not
        ' proposed.
        Assert.Equal({"GA/4/31/A/S"}, oPromo.dttOmaggi.Rows.Cast(Of DataRow).Select(Function(r) r!ar_codart & "/" & N(r!xx_quant) & "/" & r!xx_codrepr & "/" & r!xx_tipo & "/" & r!xx_sel).ToArray)
    End Sub

    ''' <summary>
    ''' With no promotions loaded, cancelling is expected to be a no-op that does not even add the
    ''' ex-gift column. After a full calculation, cancelling is expected to undo every promotion
    ''' effect while keeping the split-off row, and a recalculation is expected to reuse that row
    ''' instead of splitting again.
    ''' </summary>
    <Fact>
    Public Sub AnnullaPromozioni_TogliePiedeERipristinaOmaggio_RicalcoloRiusaLaRiga()
        oDb.Esegui("INSERT INTO artico (codditt, ar_codart, ar_codiva) VALUES ($1, 'B', 22)", DITTA)
        Promo(10, "P", "Sconto A", "tb_fltutti", "N", "tb_codart", "A", "tb_sconto", 10D)
        Promo(20, "M", "Tre per due B", "tb_fltutti", "N", "tb_codart", "B", "tb_quantm", 3D, "tb_quantn", 2D)
        Promo(40, "T", "Sconto piede 10%", "tb_sconto", 10D)
        Tessera(1, "Oro", 10, 20, 40)
        Dim oMenu As CLELBMENU = NuovoMenu(DITTA)
        Dim oPromo As NTSPromozioni = NuovoDocumento(Carica(oMenu, {1}))
        oPromo.Parametri.lCodivaOmaggi = 99
        oPromo.Parametri.lCausaleScontiPiede = 5
        Riga(oPromo, 10, "A", 2, 50, 22)
        Riga(oPromo, 20, "B", 3, 10, 22)
        Dim oChiamante As New Chiamante(oMenu, oPromo)
        ' senza promozioni caricate non c'e' nulla da annullare
        Dim dttPromo As DataTable = oPromo.dttPromo
        oPromo.dttPromo = Nothing
        Assert.True(oMenu.AnnullaPromozioni(oPromo))
        Assert.False(oPromo.dttEc.Columns.Contains("xxo_exomaggiomxn"))
        oPromo.dttPromo = dttPromo
        Assert.True(oMenu.AnnullaPromozioni(oPromo))
        ' Footer base: A 90 plus 19.80 VAT, the two paid B at 20 plus 4.40 VAT, 134.20 in all. 10%
        ' is 13.42, and 13.42 / 1.22 = 11.00.
        Assert.True(oMenu.CalcolaPromozioni(oPromo))
        ' piede (90 + 19,80 + 20 + 4,40 = 134,20 -> 13,42 ivato -> 11,00), A al 10%, 1 B in omaggio nella riga 30
        Assert.Equal({"D", "A", "B", "B"}, oPromo.dttEc.Rows.Cast(Of DataRow).Select(Function(r) CStr(r!ec_codart)).ToArray)
        Assert.Equal(-11D, CDec(oPromo.dttEc.Rows(0)!ec_prezzo))
        Assert.Equal({"M", "99"}, {CStr(RigaDi(oPromo, 30)!ec_tiporiga), CStr(RigaDi(oPromo, 30)!ec_codiva)})

        Assert.True(oMenu.AnnullaPromozioni(oPromo))

        Assert.Equal({10, 20, 30}, oPromo.dttEc.Rows.Cast(Of DataRow).Select(Function(r) CInt(r!ec_riga)).ToArray)
        For Each dtr As DataRow In oPromo.dttEc.Rows
            Assert.Equal("N", CStr(dtr!ec_tiporiga))
            Assert.Equal(0D, CDec(dtr!ec_scontp))
            For i As Integer = 1 To 6
                Assert.Equal(0, CInt(dtr("ec_codrepr" & i)) + CInt(dtr("ec_codrepr" & i & "out")))
            Next
        Next
        ' l'ex omaggio riprende l'IVA dell'articolo e il chiamante ne rifa' prezzo e sconti
        Assert.Equal({"22", "S"}, {CStr(RigaDi(oPromo, 30)!ec_codiva), CStr(RigaDi(oPromo, 30)!xxo_exomaggiomxn)})
        Assert.Contains("SettaPrezzoSconti|2", oChiamante.lstEventi)
        Assert.Equal({-1, -1, -1}, oPromo.dttPromo.Rows.Cast(Of DataRow).Select(Function(r) CInt(r!backcolor_row)).ToArray)

        ' ricalcolo: lo stesso risultato, l'omaggio torna sulla riga 30 senza spezzare ancora
        Assert.True(oMenu.CalcolaPromozioni(oPromo))
        Assert.Equal(4, oPromo.dttEc.Rows.Count)
        ' The recalculation puts the single free B back on row 30, so the row count stays at 4 and
        ' no new row is split off.
        Assert.Equal({"M", "1"}, {CStr(RigaDi(oPromo, 30)!ec_tiporiga), N(RigaDi(oPromo, 30)!ec_quant)})
        Assert.Equal(10D, CDec(RigaDi(oPromo, 10)!ec_scontp))
        Assert.Equal(-11D, CDec(oPromo.dttEc.Rows(0)!ec_prezzo))
    End Sub

    ''' <summary>
    ''' Cancelling a type M row needs a VAT code to replace the gift code. A header exemption
    ''' (et_codese) is expected to supply it. Otherwise the article's own code is needed, and since
    ''' article X is not in artico an NTSException is expected.
    ''' </summary>
    <Fact>
    Public Sub AnnullaPromozioni_IvaExOmaggio_DaEsenzioneDiTestataOArticoloSconosciuto()
        Promo(20, "M", "Tre per due X", "tb_fltutti", "N", "tb_codart", "X", "tb_quantm", 3D, "tb_quantn", 2D)
        Tessera(1, "Oro", 20)
        Dim oMenu As CLELBMENU = NuovoMenu(DITTA)
        Dim oPromo As NTSPromozioni = NuovoDocumento(Carica(oMenu, {1}))
        oPromo.Parametri.lCodivaOmaggi = 99
        Dim dtrOmaggio As DataRow = Riga(oPromo, 10, "X", 1, 10, 99)
        dtrOmaggio!ec_tiporiga = "M"
        dtrOmaggio!ec_codrepr1out = 20

        ' esenzione in testata: il codice IVA viene da li'
        oPromo.dttEt.Rows(0)!et_codese = 10
        Assert.True(oMenu.AnnullaPromozioni(oPromo))
        Assert.Equal(10, CInt(dtrOmaggio!ec_codiva))

        ' senza esenzione serve l'articolo, che non c'e'
        dtrOmaggio!ec_tiporiga = "M"
        dtrOmaggio!ec_codiva = 99
        oPromo.dttEt.Rows(0)!et_codese = 0
        Assert.Throws(Of NTSException)(Function() oMenu.AnnullaPromozioni(oPromo))
    End Sub

    ''' <summary>
    ''' Row 10 refers to promotion 77, which was never loaded. With GestErrorCallThrow on, the error
    ''' is expected to surface as NTSException. With it off, the call is expected to return False
    ''' and send a single user notice. Either way the row's discount is left untouched.
    ''' </summary>
    <Fact>
    Public Sub CalcolaPromozioni_RigaConPromozioneNonCaricata_ErroreRilanciatoONotificato()
        Promo(10, "P", "Sconto", "tb_sconto", 10D)
        Tessera(1, "Oro", 10)
        Dim oMenu As CLELBMENU = NuovoMenu(DITTA)
        Dim oPromo As NTSPromozioni = NuovoDocumento(Carica(oMenu, {1}))
        Dim dtrRiga As DataRow = Riga(oPromo, 10, "A", 1, 10, 22)
        dtrRiga!ec_codrepr1 = 77
        Dim oChiamante As New Chiamante(oMenu, oPromo)

        Assert.Throws(Of NTSException)(Function() oMenu.CalcolaPromozioni(oPromo))
        GestErrorCallThrow = False
        ' The Finally puts GestErrorCallThrow back even when an assertion inside fails.
        Try
            Assert.False(oMenu.CalcolaPromozioni(oPromo))
            Assert.Single(oChiamante.lstEventi.Where(Function(s) s.StartsWith("|")))
        Finally
            GestErrorCallThrow = True
        End Try
        Assert.Equal(0D, CDec(RigaDi(oPromo, 10)!ec_scontp))
    End Sub
#End Region

#Region "IVA e nome file"
    ''' <summary>
    ''' VAT added on 9.99 at 22% is 2.1978, rounded to 2.20, giving 12.19. Removing 10% VAT from
    ''' 10.01 gives 9.10, with 0.91 as the difference. At rate 0 the price comes back unrounded. A
    ''' rate once read stays cached in that menu instance, and an unknown code throws.
    ''' </summary>
    <Fact>
    Public Sub AliquotaAggiungiScorporaIva_ArrotondamentiCacheECodiceSconosciuto()
        Dim oMenu As CLELBMENU = NuovoMenu(DITTA)

        Assert.Equal(22D, oMenu.AliquotaIva(22))
        Assert.Equal(10D, oMenu.AliquotaIva(10))
        Assert.Equal(0D, oMenu.AliquotaIva(0))
        ' 9,99 al 22% = 2,1978 -> 2,20
        Assert.Equal(12.19D, oMenu.AggiungiIva(9.99D, 22))
        Dim dIva As Decimal
        Assert.Equal(10D, oMenu.ScorporaIva(12.2D, 22, dIva))
        Assert.Equal(2.2D, dIva)
        ' 10,01 / 1,10 = 9,1(0): l'IVA e' la differenza
        Assert.Equal(9.1D, oMenu.ScorporaIva(10.01D, 10, dIva))
        Assert.Equal(0.91D, dIva)
        ' aliquota 0: il prezzo resta com'e', senza arrotondare
        Assert.Equal(10.005D, oMenu.ScorporaIva(10.005D, 99, dIva))
        Assert.Equal(0D, dIva)

        ' l'aliquota letta resta quella per tutta la vita dell'entity
        oDb.Esegui("UPDATE tabciva SET tb_aliq = 23 WHERE tb_codciva = 22")
        Assert.Equal(22D, oMenu.AliquotaIva(22))
        Assert.Equal(23D, NuovoMenu(DITTA).AliquotaIva(22))

        ' un codice che non c'e'
        Assert.Throws(Of NTSException)(Function() oMenu.AliquotaIva(77))
    End Sub

    <Fact>
    Public Sub ConvStrFileAbi_AccentiApostrofoSimboliSpazio()
        Dim oMenu As CLELBMENU = NuovoMenu(DITTA)
        ' Accented lower-case letters become the letter plus an apostrophe, and the underscore and
        ' "&" become spaces. So " & " turns into three spaces.
        Assert.Equal("Perche' l'e' cosi'   co.xml", oMenu.ConvStrFileAbi("Perché l'è_così & co.xml"))
        ' Dot, slash, hyphen, parentheses, colon, comma, question mark, digits and letters without
        ' accents pass through unchanged.
        Assert.Equal("Fatt. n/12-A (2026): 100,50?", oMenu.ConvStrFileAbi("Fatt. n/12-A (2026): 100,50?"))
        ' maiuscole accentate e altri caratteri: uno spazio
        Assert.Equal(" TA   S", oMenu.ConvStrFileAbi("ÈTAñ€;S"))
        Assert.Equal("", oMenu.ConvStrFileAbi(""))
        ' Both an empty string and Nothing are expected to give an empty string.
        Assert.Equal("", oMenu.ConvStrFileAbi(Nothing))
    End Sub
#End Region

End Class
