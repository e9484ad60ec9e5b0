''' <summary>
''' Strato dati dei prezzi: listini, sconti, provvigioni, unita' di misura, disponibilita',
''' codici articolo (barcode, codici cliente/fornitore, lingue), organigramma e allegati.
''' </summary>
Partial Public Class CLDLBMENU

    ' "nessun limite superiore" della fascia di quantita', come nei default dei chiamanti
    Private Const QTA_ILLIMITATA As Decimal = 9999999999D

#Region "Listini"
    ' codici sotto cui si cercano i prezzi: il codice stesso e quello con cui SalvaListino registra
    ' (radice, o radice + prima variante se ar_prevar = "1"; il codice stesso se non ha radice o ar_prevar = "S")
    Private Function CodiciListino(ByVal strDitta As String, ByVal strCodart As String) As String()
        ' Converts the incoming code once. The single-code early returns and arCodici(0) then
        ' carry the same string that TrovaRigaListino later compares against for its exact-code
        ' ordering.
        strCodart = NTSCStr(strCodart)
        ' Reads only the three columns that decide the shared code: the root, the first variant
        ' and the ar_prevar flag.
        Dim dttArt As DataTable = LeggiTabella("SELECT ar_codroot, ar_codvar1, ar_prevar FROM artico WHERE codditt = $1 AND ar_codart = $2", strDitta, strCodart)
        ' An article missing from ARTICO is still searched under the code as given, so price,
        ' discount and commission lookups do not fail just because the article row is absent.
        If dttArt.Rows.Count = 0 Then Return New String() {strCodart}
        Dim dtrArt As DataRow = dttArt.Rows(0)
        Dim strCodice As String
        ' With no root, or with ar_prevar = "S", the article keeps prices under its own code, so
        ' the shared code equals strCodart and the guard below returns a single-element array.
        If NTSCStr(dtrArt("ar_codroot")) = "" OrElse NTSCStr(dtrArt("ar_prevar")) = "S" Then
            strCodice = strCodart
        ElseIf NTSCStr(dtrArt("ar_prevar")) = "1" Then
            strCodice = NTSCStr(dtrArt("ar_codroot")) & NTSCStr(dtrArt("ar_codvar1"))
        Else
            ' Any other flag value, the empty one included, makes every variant of the root share
            ' the root's own code.
            strCodice = NTSCStr(dtrArt("ar_codroot"))
        End If
        ' Avoids a duplicate element when the shared code is the article itself, so the array
        ' always holds one or two distinct codes.
        If strCodice = strCodart Then Return New String() {strCodart}
        ' Keeps the article's own code first, because TrovaRigaListino ranks rows on arCodici(0)
        ' above rows on the shared code. A price entered for the variant itself therefore wins
        ' over one entered for its root.
        Return New String() {strCodart, strCodice}
    End Function

    ' la riga di listino in vigore piu' specifica, Nothing se non c'e'.
    ' strUnmis "" = qualsiasi unita'; lc_conto 0 = tutti i clienti; lc_aquant 0 = senza limite;
    ' strTipoval "C" = solo righe del cliente, "G" = solo righe generiche, altro = entrambe.
    ' Ordine: cliente, promozione, codice esatto, fascia di quantita' piu' alta, data di inizio piu' recente.
    Private Function TrovaRigaListino(ByVal strDitta As String, ByVal arCodici() As String, ByVal nCodlavo As Integer, ByVal lConto As Integer,
                                      ByVal nListino As Integer, ByVal strUnmis As String, ByVal nFase As Integer, ByVal strTipoval As String,
                                      ByVal bConspromo As Boolean, ByVal nCodpromo As Integer, ByVal dtData As Date, ByVal nCodvalu As Integer,
                                      ByVal dQuant As Decimal) As DataRow
        ' Filters: the same list, currency, work code and phase; destination 0 only; any unit when
        ' $7 is empty; customer rows or generic rows; validity covering the date; and a quantity
        ' band containing dQuant, where an upper bound of 0 is open. Promotion rows count only
        ' with bConspromo, and only for nCodpromo when that is not 0. Boolean keys sorted DESC put
        ' true first. A customer row with band from 10 therefore beats a generic row with band
        ' from 100 for quantity 150. dtData.Date drops the time, so a row that expires today still
        ' matches a document stamped later in the day.
        Dim dttList As DataTable = LeggiTabella("SELECT * FROM listini WHERE codditt = $1 AND lc_codart = ANY($2) AND lc_codlavo = $3 " &
            "AND lc_listino = $4 AND lc_codvalu = $5 AND lc_fase = $6 AND lc_coddest = 0 AND ($7 = '' OR lc_unmis = $7) " &
            "AND lc_conto IN (0, $8) AND lc_datagg <= $9 AND lc_datscad >= $9 AND lc_daquant <= $10 AND (lc_aquant = 0 OR lc_aquant >= $10) " &
            "AND (lc_codtpro = 0 OR ($11 AND ($12 = 0 OR lc_codtpro = $12))) AND ($13 <> 'C' OR lc_conto <> 0) AND ($13 <> 'G' OR lc_conto = 0) " &
            "ORDER BY (lc_conto <> 0) DESC, (lc_codtpro <> 0) DESC, (lc_codart = $14) DESC, lc_daquant DESC, lc_datagg DESC, lc_progr DESC LIMIT 1",
            strDitta, arCodici, nCodlavo, nListino, nCodvalu, nFase, NTSCStr(strUnmis).Trim, lConto, dtData.Date, dQuant,
            bConspromo, nCodpromo, NTSCStr(strTipoval).Trim, arCodici(0))
        ' No matching row gives Nothing. CercaPrezzo then fills neutral defaults instead of
        ' reading a row.
        If dttList.Rows.Count = 0 Then Return Nothing
        Return dttList.Rows(0)
    End Function

    ' origine del valore trovato: "C" riga del cliente, "G" riga generica
    Private Shared Function TipoValore(ByVal lConto As Integer) As String
        ' Only whether the account is zero matters: 0 gives "G", and any other value, including a
        ' negative one, gives "C".
        Return If(lConto <> 0, "C", "G")
    End Function

    ''' <summary>
    ''' Prezzo dell'articolo da LISTINI. Torna True se ha trovato una riga; dPrelist e' il prezzo della riga
    ''' generica (senza cliente ne' promozione), non cercato con bNoPrelist.
    ''' Con strCodart vuoto e una selezione (lListaSel o strWhereArtico) cerca i prezzi di piu' articoli in dttListini.
    ''' </summary>
    Public Overridable Function CercaPrezzo(ByVal strDitta As String, ByVal strCodart As String, ByVal nCodlavo As Integer, ByVal lConto As Integer,
                                            ByVal nListino As Integer, ByVal strUnmisin As String, ByVal nFase As Integer, ByVal strTipoval As String,
                                            ByVal bConspromo As Boolean, ByVal nCodpromoin As Integer, ByVal lLottoin As Integer, ByVal dtDatdoc As Date,
                                            ByVal nCodvalu As Integer, ByVal dQuant As Decimal, ByRef dPrezzo As Decimal, ByRef dPrelist As Decimal,
                                            ByRef nCodpromo As Integer, ByRef strPrzNet As String, ByRef strTipoOut As String, ByRef nPerqta As Integer,
                                            ByRef dDaQuant As Decimal, ByRef dAquant As Decimal, ByRef dPerqta As Decimal, ByRef strUnmisout As String,
                                            ByRef strTipovalout As String, ByRef strCodCas As String, ByRef strErr As String, ByRef dtDatAggOut As Date,
                                            ByRef dtAData As Date, ByRef lProgr As Integer, Optional ByVal bNoPrelist As Boolean = False,
                                            Optional ByVal lListaSel As Integer = 0, Optional ByVal strWhereArtico As String = "",
                                            Optional ByRef dttListini As DataTable = Nothing) As Boolean
        Try
            ' Cleared first. Nothing on the single-article path sets it again, so errors reach the
            ' caller only as exceptions.
            strErr = ""
            ' Multi-article mode needs both an empty code and a selection. With an empty code and
            ' no selection the call goes on as a normal lookup of the empty code.
            If NTSCStr(strCodart) = "" AndAlso (lListaSel <> 0 OrElse NTSCStr(strWhereArtico).Trim <> "") Then
                Return CercaPrezzoArticoli(strDitta, nCodlavo, lConto, nListino, strUnmisin, nFase, strTipoval, bConspromo, nCodpromoin, lLottoin,
                                           dtDatdoc, nCodvalu, dQuant, bNoPrelist, lListaSel, strWhereArtico, dttListini)
            End If

            ' The codes are computed once and reused for both the main lookup and the list-price
            ' lookup, saving a second ARTICO read.
            Dim arCodici() As String = CodiciListino(strDitta, strCodart)
            ' The main lookup applies every filter the caller passed, including customer,
            ' promotion and strTipoval.
            Dim dtrList As DataRow = TrovaRigaListino(strDitta, arCodici, nCodlavo, lConto, nListino, strUnmisin, nFase, strTipoval,
                                                      bConspromo, nCodpromoin, dtDatdoc, nCodvalu, dQuant)
            ' When no row is found, every ByRef output still gets a defined value: price 0, not
            ' net, per-quantity 1, a band from 0 to QTA_ILLIMITATA, the input unit echoed back,
            ' and fixed dates. Callers can therefore read them without checking the return value
            ' first.
            If dtrList Is Nothing Then
                dPrezzo = 0
                nCodpromo = 0
                lProgr = 0
                strPrzNet = "N"
                ' The type is a single space rather than an empty string, the same literal that
                ' CercaCondCommerciali_CercaPrezzo passes in for it.
                strTipoOut = " "
                nPerqta = 1
                dPerqta = 1
                dDaQuant = 0
                dAquant = QTA_ILLIMITATA
                strUnmisout = NTSCStr(strUnmisin)
                strTipovalout = ""
                dtDatAggOut = New Date(1900, 1, 1)
                dtAData = dtScadenzaCatalogo
            Else
                dPrezzo = NTSCDec(dtrList("lc_prezzo"))
                nCodpromo = NTSCInt(dtrList("lc_codtpro"))
                lProgr = NTSCInt(dtrList("lc_progr"))
                strPrzNet = NTSCStr(dtrList("lc_netto"))
                strTipoOut = NTSCStr(dtrList("lc_tipo"))
                ' Per-quantity is kept as a decimal and also converted to an integer for callers
                ' that use the integer form. A fractional value is exact only in dPerqta.
                dPerqta = NTSCDec(dtrList("lc_perqta"))
                nPerqta = NTSCInt(dPerqta)
                dDaQuant = NTSCDec(dtrList("lc_daquant"))
                dAquant = NTSCDec(dtrList("lc_aquant"))
                ' A stored upper bound of 0 means open-ended, as in the query's lc_aquant = 0
                ' test. It is reported as QTA_ILLIMITATA so callers can compare the quantity
                ' against it directly.
                If dAquant = 0 Then dAquant = QTA_ILLIMITATA
                strUnmisout = NTSCStr(dtrList("lc_unmis"))
                ' Tells the caller whether the price came from a customer-specific row or from a
                ' generic one.
                strTipovalout = TipoValore(NTSCInt(dtrList("lc_conto")))
                dtDatAggOut = NTSCDate(dtrList("lc_datagg"))
                dtAData = NTSCDate(dtrList("lc_datscad"))
            End If

            ' Reset before the optional second lookup, so bNoPrelist = True always yields 0.
            dPrelist = 0
            If Not bNoPrelist Then
                ' Second query with account 0, strTipoval "" and promotions off. It matches only
                ' generic rows with lc_codtpro = 0 for the same list, unit, phase, currency, date
                ' and quantity, which is the plain list price beside any customer or promotional
                ' price.
                Dim dtrPrelist As DataRow = TrovaRigaListino(strDitta, arCodici, nCodlavo, 0, nListino, strUnmisin, nFase, "",
                                                             False, 0, dtDatdoc, nCodvalu, dQuant)
                If dtrPrelist IsNot Nothing Then dPrelist = NTSCDec(dtrPrelist("lc_prezzo"))
            End If

            ' The result reflects only the main lookup. For example, with strTipoval "C" and only
            ' a generic row on file, this returns False while dPrelist still holds that row's
            ' price.
            Return dtrList IsNot Nothing
        Catch ex As Exception
            ' Any failure, database errors included, is rethrown as NTSException built by
            ' GestError, the same wrapping used by every public method here.
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' prezzi degli articoli della lista lListaSel (LISTSEL) e/o del filtro strWhereArtico (condizione SQL su ARTICO
    ' scritta dal chiamante): una riga per articolo con prezzo trovato
    Private Function CercaPrezzoArticoli(ByVal strDitta As String, ByVal nCodlavo As Integer, ByVal lConto As Integer, ByVal nListino As Integer,
                                         ByVal strUnmisin As String, ByVal nFase As Integer, ByVal strTipoval As String, ByVal bConspromo As Boolean,
                                         ByVal nCodpromoin As Integer, ByVal lLottoin As Integer, ByVal dtDatdoc As Date, ByVal nCodvalu As Integer,
                                         ByVal dQuant As Decimal, ByVal bNoPrelist As Boolean, ByVal lListaSel As Integer, ByVal strWhereArtico As String,
                                         ByRef dttListini As DataTable) As Boolean
        ' With lListaSel = 0 every article of the company is taken; otherwise only the articles
        ' listed under that list number in LISTSEL. Ordering by code keeps dttListini in code
        ' order.
        Dim strSQL As String = "SELECT ar_codart FROM artico WHERE codditt = $1 AND ($2 = 0 OR ar_codart IN (SELECT lse_codart FROM listsel WHERE codditt = $1 AND lse_lista = $2))"
        ' The caller's condition is appended as text inside its own parentheses, so an OR in it
        ' cannot escape the AND with the company and list filters.
        If NTSCStr(strWhereArtico).Trim <> "" Then strSQL &= " AND (" & strWhereArtico & ")"
        strSQL &= " ORDER BY ar_codart"
        ' Only $1 and $2 are bound. The appended condition carries no parameters of its own.
        Dim dttArt As DataTable = LeggiTabella(strSQL, strDitta, lListaSel)

        ' A new table replaces whatever the caller passed in. Its column order must match the
        ' positional Rows.Add below.
        dttListini = New DataTable("LISTINI")
        dttListini.Columns.Add("codart", GetType(String))
        dttListini.Columns.Add("prezzo", GetType(Decimal))
        dttListini.Columns.Add("prelist", GetType(Decimal))
        dttListini.Columns.Add("codpromo", GetType(Integer))
        dttListini.Columns.Add("progr", GetType(Integer))
        dttListini.Columns.Add("prznet", GetType(String))
        dttListini.Columns.Add("tipo", GetType(String))
        dttListini.Columns.Add("perqta", GetType(Decimal))
        dttListini.Columns.Add("daquant", GetType(Decimal))
        dttListini.Columns.Add("aquant", GetType(Decimal))
        dttListini.Columns.Add("unmis", GetType(String))
        dttListini.Columns.Add("tipoval", GetType(String))
        dttListini.Columns.Add("datagg", GetType(Date))
        dttListini.Columns.Add("adata", GetType(Date))

        ' One CercaPrezzo call per article, each costing an ARTICO read and one or two LISTINI
        ' queries. lListaSel and strWhereArtico are not passed, so even an empty article code
        ' stays on the single-article path and cannot recurse back here.
        For Each dtrArt As DataRow In dttArt.Rows
            Dim dPrezzo, dPrelist, dDaQuant, dAquant, dPerqta As Decimal
            Dim nCodpromo, nPerqta, lProgr As Integer
            ' strCodCas is reinitialised each pass because CercaPrezzo never assigns it. Every
            ' other output is assigned by CercaPrezzo on both of its branches, so no value carries
            ' over from the previous article.
            Dim strPrzNet As String = "", strTipo As String = "", strUnmis As String = "", strTipovalout As String = "", strCodCas As String = " ", strErr As String = ""
            Dim dtDatAgg, dtAData As Date
            ' Articles without a matching row are skipped, so dttListini can hold fewer rows than
            ' the selection.
            If CercaPrezzo(strDitta, NTSCStr(dtrArt("ar_codart")), nCodlavo, lConto, nListino, strUnmisin, nFase, strTipoval, bConspromo, nCodpromoin,
                           lLottoin, dtDatdoc, nCodvalu, dQuant, dPrezzo, dPrelist, nCodpromo, strPrzNet, strTipo, nPerqta, dDaQuant, dAquant,
                           dPerqta, strUnmis, strTipovalout, strCodCas, strErr, dtDatAgg, dtAData, lProgr, bNoPrelist) Then
                dttListini.Rows.Add(NTSCStr(dtrArt("ar_codart")), dPrezzo, dPrelist, nCodpromo, lProgr, strPrzNet, strTipo, dPerqta,
                                    dDaQuant, dAquant, strUnmis, strTipovalout, dtDatAgg, dtAData)
            End If
        Next
        ' Marks the rows as unchanged, so a caller inspecting row states or changes does not see
        ' them as pending additions.
        dttListini.AcceptChanges()
        ' True only when at least one article has a price. An empty selection yields an empty
        ' table and False.
        Return dttListini.Rows.Count > 0
    End Function

    ' prezzo di listino ridotto: senza lavorazione, unita', fase e promozioni
    Public Overridable Function CercaPrezzoVCL(ByVal strDitta As String, ByVal strCodart As String, ByVal lConto As Integer, ByVal nListino As Integer,
                                               ByVal strTipoval As String, ByVal dtDatdoc As Date, ByVal nCodvalu As Integer, ByVal dQuant As Decimal,
                                               ByRef dPrezzo As Decimal, ByRef strTipovalout As String, ByRef dDaQuant As Decimal, ByRef dAquant As Decimal) As Boolean
        Try
            Dim dPrelist, dPerqta As Decimal
            Dim nCodpromo, nPerqta, lProgr As Integer
            Dim strPrzNet As String = "", strTipo As String = "", strUnmis As String = "", strCodCas As String = " ", strErr As String = ""
            Dim dtDatAgg, dtAData As Date
            ' Fixes work code 0, unit "" (any unit), phase 0, promotions off and lot 0, and passes
            ' bNoPrelist = True so only one LISTINI query runs. The extra outputs are collected
            ' into locals and discarded; only price, origin and quantity band reach the caller.
            Return CercaPrezzo(strDitta, strCodart, 0, lConto, nListino, "", 0, strTipoval, False, 0, 0, dtDatdoc, nCodvalu, dQuant,
                               dPrezzo, dPrelist, nCodpromo, strPrzNet, strTipo, nPerqta, dDaQuant, dAquant, dPerqta, strUnmis,
                               strTipovalout, strCodCas, strErr, dtDatAgg, dtAData, lProgr, True)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Registra il prezzo in LISTINI: aggiorna la voce con le stesse chiavi e la stessa data di inizio
    ''' (prima fascia di quantita'), altrimenti ne aggiunge una valida da strDatIni senza scadenza.
    ''' </summary>
    Public Overridable Function SalvaListino(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal strUnmis As String,
                                             ByVal strTipoListino As String, ByVal nListino As Integer, ByVal lConto As Integer, ByVal strDatIni As String,
                                             ByVal nCodlavo As Integer, ByVal nCodvalu As Integer, ByVal nCodtpro As Integer, ByVal dPerqta As Decimal,
                                             ByVal dPrezzo As Decimal, ByVal lCoddest As Integer, Optional ByVal oTrans As Object = Nothing) As Boolean
        Try
            ' One parameter array serves both statements, so $1 to $12 are the row keys and $13
            ' and $14 the values in both. The start date is parsed from strDatIni and stripped of
            ' time, matching how lookups compare dates.
            Dim oPar() As Object = {strDitta, NTSCStr(strCodart), nFase, NTSCStr(strUnmis), NTSCStr(strTipoListino), nListino, lConto,
                                    NTSCDate(strDatIni).Date, nCodlavo, nCodvalu, nCodtpro, lCoddest, dPerqta, dPrezzo}
            ' Updates only the first-band row (lc_daquant = 0) with identical keys and start date.
            ' Rows for higher quantity bands are never touched here. A result of 0 from the update
            ' leads to the insert.
            If EseguiSQL("UPDATE listini SET lc_perqta = $13, lc_prezzo = $14 WHERE codditt = $1 AND lc_codart = $2 AND lc_fase = $3 " &
                         "AND lc_unmis = $4 AND lc_tipo = $5 AND lc_listino = $6 AND lc_conto = $7 AND lc_datagg = $8 AND lc_codlavo = $9 " &
                         "AND lc_codvalu = $10 AND lc_codtpro = $11 AND lc_coddest = $12 AND lc_daquant = 0", oPar) = 0 Then
                ' The insert sets only the key and value columns. Bands, expiry, net flag and
                ' progressive are left to the table's own defaults.
                EseguiSQL("INSERT INTO listini (codditt, lc_codart, lc_fase, lc_unmis, lc_tipo, lc_listino, lc_conto, lc_datagg, lc_codlavo, " &
                          "lc_codvalu, lc_codtpro, lc_coddest, lc_perqta, lc_prezzo) VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14)", oPar)
            End If
            ' Always True when it returns normally; failures surface as NTSException.
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Valore FIFO di dQta alla data dtData (gg/mm/aaaa; vuota = senza limite): i carichi di MOVMAG, dal piu' vecchio,
    ''' al netto di quanto gia' scaricato (e, con nConsEsPrenImp &lt;&gt; 0, dell'impegnato e prenotato di ARTPRO).
    ''' Torna il valore unitario; dValoretot e' il valore di dQta. Oltre i carichi vale l'ultimo costo di carico.
    ''' </summary>
    Public Overridable Function CercaPrezzoFifo(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal nCodmaga As Integer,
                                                ByVal dtData As String, ByVal dQta As Decimal, ByVal nConsEsPrenImp As Integer,
                                                ByRef dValoretot As Decimal, ByRef strErr As String) As Decimal
        Try
            dValoretot = 0
            strErr = ""
            ' A zero or negative quantity returns 0 with no message, before the division by dQta
            ' at the end.
            If dQta <= 0 Then Return 0
            ' An empty date becomes 9999-12-31 so every movement counts; otherwise the time is
            ' dropped so the whole day is included.
            Dim dtLimite As Date = If(NTSCStr(dtData).Trim = "", New Date(9999, 12, 31), NTSCDate(dtData).Date)
            ' Loads are the movements with mm_segnoesist = 1 up to the limit date. They are
            ' ordered by date, then year, number and row, so same-day loads are consumed in a
            ' fixed order.
            Dim dttCarichi As DataTable = LeggiTabella("SELECT mm_quant, mm_valore FROM movmag WHERE codditt = $1 AND mm_codart = $2 AND mm_fase = $3 " &
                "AND ($4 = 0 OR mm_magaz = $4) AND mm_segnoesist = 1 AND mm_datdoc <= $5 ORDER BY mm_datdoc, mm_anno, mm_numdoc, mm_riga",
                strDitta, strCodart, nFase, nCodmaga, dtLimite)
            ' Without loads there is nothing to value. The method returns 0 with a message, and
            ' dValoretot stays 0.
            If dttCarichi.Rows.Count = 0 Then
                strErr = "Nessun carico per l'articolo " & strCodart & "."
                Return 0
            End If
            ' All outgoing quantity up to the same date and in the same warehouse filter counts as
            ' already taken from the oldest loads first.
            Dim dUsciti As Decimal = NTSCDec(LeggiValore("SELECT COALESCE(SUM(mm_quant), 0) FROM movmag WHERE codditt = $1 AND mm_codart = $2 " &
                "AND mm_fase = $3 AND ($4 = 0 OR mm_magaz = $4) AND mm_segnoesist = -1 AND mm_datdoc <= $5", strDitta, strCodart, nFase, nCodmaga, dtLimite))
            ' Optionally, committed and reserved quantities from ARTPRO are also treated as gone.
            ' They are not limited by date.
            If nConsEsPrenImp <> 0 Then
                dUsciti += NTSCDec(LeggiValore("SELECT COALESCE(SUM(ap_impeg + ap_prenot), 0) FROM artpro WHERE codditt = $1 AND ap_codart = $2 " &
                    "AND ap_fase = $3 AND ($4 = 0 OR ap_magaz = $4)", strDitta, strCodart, nFase, nCodmaga))
            End If

            Dim dDaPrendere As Decimal = dQta
            Dim dCostoCarico As Decimal = 0
            Dim dValore As Decimal = 0
            ' Worked case: loads of 10 for 50 and 20 for 120, outgoing 15, dQta 10. The first load
            ' is fully used up. The second has 5 used up, so 10 of its 15 are taken at 6, giving a
            ' total of 60 and a unit value of 6.
            For Each dtrCar As DataRow In dttCarichi.Rows
                Dim dQtaCar As Decimal = NTSCDec(dtrCar("mm_quant"))
                ' Loads with zero or negative quantity are skipped entirely. They neither absorb
                ' outgoing quantity nor change the last cost, and they never divide by zero.
                If dQtaCar <= 0 Then Continue For
                ' Updated on every positive load, even a fully used one. After the loop it holds
                ' the unit cost of the last positive load, which prices any shortage.
                dCostoCarico = NTSCDec(dtrCar("mm_valore")) / dQtaCar
                ' la parte del carico gia' uscita non conta
                Dim dUscita As Decimal = Math.Min(dUsciti, dQtaCar)
                dUsciti -= dUscita
                Dim dPresa As Decimal = Math.Min(dQtaCar - dUscita, dDaPrendere)
                ' A load already fully used contributes nothing. The loop continues after
                ' dDaPrendere reaches 0, which only affects dCostoCarico.
                If dPresa <= 0 Then Continue For
                dValore += dPresa * dCostoCarico
                dDaPrendere -= dPresa
            Next
            ' Any quantity not covered by the remaining loads is valued at the last load's unit
            ' cost. strErr warns about it, but a value is still returned. For example, needing 10
            ' with only 4 left at 5 and a last cost of 6 gives 20 + 36.
            If dDaPrendere > 0 Then
                strErr = "Carichi insufficienti per l'articolo " & strCodart & ": la quantita' mancante e' valorizzata all'ultimo costo di carico."
                dValore += dDaPrendere * dCostoCarico
            End If
            ' The total is rounded with TrovaNdec(0) and the unit value with TrovaNdecSuPrzUn(0).
            ' The unit value is computed from the unrounded total, so unit times quantity can
            ' differ slightly from dValoretot.
            dValoretot = ArrDbl(dValore, TrovaNdec(0))
            Return ArrDbl(dValore / dQta, TrovaNdecSuPrzUn(0))
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

#Region "Sconti e provvigioni"
    ''' <summary>
    ''' Sconti in cascata da SCONTI: articolo (o classe sconto articolo, o tutti), cliente (o classe sconto cliente, o tutti),
    ''' listino (999999999 = qualsiasi), validita', fascia di quantita', promozione. Prezzo netto (strPrzNet "S"): nessuno sconto.
    ''' Torna True se ha trovato una riga.
    ''' </summary>
    Public Overridable Function CercaSconti(ByVal strDitta As String, ByVal strCodart As String, ByVal lConto As Integer, ByVal nClscar As Integer,
                                            ByVal nClscan As Integer, ByVal strTipoval As String, ByVal bConspromo As Boolean, ByVal nCodpromoin As Integer,
                                            ByVal dtDatdoc As Date, ByVal dQuant As Decimal, ByRef dSc1 As Decimal, ByRef dSc2 As Decimal,
                                            ByRef dSc3 As Decimal, ByRef dSc4 As Decimal, ByRef dSc5 As Decimal, ByRef dSc6 As Decimal,
                                            ByRef nPromo As Integer, ByVal strPrzNet As String, ByRef nPerqta As Integer, ByRef dDaQuant As Decimal,
                                            ByRef dAquant As Decimal, ByRef strUnmisout As String, ByRef strTipovalout As String,
                                            ByRef dtDaData As Date, ByRef dtAData As Date, ByVal nListino As Integer) As Boolean
        Try
            ' All outputs are reset first, so both the net-price exit and the no-row exit return
            ' neutral values rather than the caller's previous ones.
            dSc1 = 0 : dSc2 = 0 : dSc3 = 0 : dSc4 = 0 : dSc5 = 0 : dSc6 = 0
            nPromo = 0
            nPerqta = 1
            dDaQuant = 0
            dAquant = QTA_ILLIMITATA
            strUnmisout = ""
            strTipovalout = ""
            dtDaData = New Date(1900, 1, 1)
            dtAData = dtScadenzaCatalogo
            ' A net price takes no discounts. The method returns before querying, so strPrzNet
            ' must come from the price lookup (lc_netto) to have effect.
            If NTSCStr(strPrzNet) = "S" Then Return False

            ' Article match: rows on the article's own or shared code, or article-less rows for
            ' its class or class 0. Customer match: rows on lConto when it is not 0, or
            ' account-less rows for its class or class 0. List 999999999 accepts any so_listino.
            ' Order: customer row, then article row, customer class, article class, promotion,
            ' list, band, date and progressive. A customer row with no article therefore beats an
            ' article row with no customer. Unlike listini, own and shared codes rank equally.
            Dim dttSco As DataTable = LeggiTabella("SELECT * FROM sconti WHERE codditt = $1 " &
                "AND ((so_codart <> '' AND so_codart = ANY($2)) OR (so_codart = '' AND so_clscar IN (0, $3))) " &
                "AND ((so_conto = $4 AND $4 <> 0) OR (so_conto = 0 AND so_clscan IN (0, $5))) AND ($6 = 999999999 OR so_listino IN (0, $6)) AND so_coddest = 0 " &
                "AND so_datagg <= $7 AND so_datscad >= $7 AND so_daquant <= $8 AND (so_aquant = 0 OR so_aquant >= $8) " &
                "AND (so_codtpro = 0 OR ($9 AND ($10 = 0 OR so_codtpro = $10))) AND ($11 <> 'C' OR so_conto <> 0) AND ($11 <> 'G' OR so_conto = 0) " &
                "ORDER BY (so_conto <> 0) DESC, (so_codart <> '') DESC, (so_clscan <> 0) DESC, (so_clscar <> 0) DESC, (so_codtpro <> 0) DESC, " &
                "(so_listino <> 0) DESC, so_daquant DESC, so_datagg DESC, so_progr DESC LIMIT 1",
                strDitta, CodiciListino(strDitta, strCodart), nClscar, lConto, nClscan, nListino, dtDatdoc.Date, dQuant,
                bConspromo, nCodpromoin, NTSCStr(strTipoval).Trim)
            ' No row means False, with every output at the reset values above.
            If dttSco.Rows.Count = 0 Then Return False

            Dim dtrSco As DataRow = dttSco.Rows(0)
            dSc1 = NTSCDec(dtrSco("so_sconto1"))
            dSc2 = NTSCDec(dtrSco("so_sconto2"))
            dSc3 = NTSCDec(dtrSco("so_sconto3"))
            dSc4 = NTSCDec(dtrSco("so_sconto4"))
            dSc5 = NTSCDec(dtrSco("so_sconto5"))
            dSc6 = NTSCDec(dtrSco("so_sconto6"))
            ' The promotion code is returned so the caller knows the discounts were promotional;
            ' it is 0 for ordinary rows.
            nPromo = NTSCInt(dtrSco("so_codtpro"))
            dDaQuant = NTSCDec(dtrSco("so_daquant"))
            dAquant = NTSCDec(dtrSco("so_aquant"))
            ' As for prices, a stored upper bound of 0 is reported as QTA_ILLIMITATA.
            If dAquant = 0 Then dAquant = QTA_ILLIMITATA
            ' The unit is only reported, not filtered: discount rows match whatever unit the
            ' document uses.
            strUnmisout = NTSCStr(dtrSco("so_unmis"))
            strTipovalout = TipoValore(NTSCInt(dtrSco("so_conto")))
            dtDaData = NTSCDate(dtrSco("so_datagg"))
            dtAData = NTSCDate(dtrSco("so_datscad"))
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Provvigione dell'agente da PERPROV: agente (0 = tutti), articolo (o classe provvigione articolo, o tutti),
    ''' cliente (o classe provvigione cliente, o tutti), unita' ("" = tutte), validita', promozione.
    ''' dProvv = percentuale, dVprovv = provvigione a valore. Torna True se ha trovato una riga.
    ''' </summary>
    Public Overridable Function CercaProvv(ByVal strDitta As String, ByVal strCodart As String, ByVal lConto As Integer, ByVal nClprar As Integer,
                                           ByVal nClpran As Integer, ByVal strTipoval As String, ByVal bConspromo As Boolean, ByVal nCodpromoin As Integer,
                                           ByVal dtDatdoc As Date, ByVal nCodage As Integer, ByVal dSc1 As Decimal, ByVal dSc2 As Decimal,
                                           ByVal dSc3 As Decimal, ByVal dSc4 As Decimal, ByVal dSc5 As Decimal, ByVal dSc6 As Decimal,
                                           ByVal dSt1 As Decimal, ByVal dSt2 As Decimal, ByVal dPrezzo As Decimal, ByVal strUnmisin As String,
                                           ByVal dQuant As Decimal, ByRef dProvv As Decimal, ByRef strError As String, ByRef nPromo As Integer,
                                           ByRef dVprovv As Decimal, ByRef strTipovalout As String) As Boolean
        Try
            ' Reset first, so every False exit leaves zero commission and an empty origin.
            dProvv = 0
            dVprovv = 0
            nPromo = 0
            strError = ""
            strTipovalout = ""
            ' Agent rows for nCodage or for all agents; article and customer matching as in
            ' CercaSconti, but on commission classes. An empty strUnmisin accepts any unit;
            ' otherwise only rows for that unit or for no unit. There is no quantity band filter.
            ' The agent key sorts first, so a generic row for this agent beats a customer-specific
            ' row valid for every agent.
            Dim dttProvv As DataTable = LeggiTabella("SELECT * FROM perprov WHERE codditt = $1 AND per_codcage IN (0, $2) " &
                "AND ((per_codart <> '' AND per_codart = ANY($3)) OR (per_codart = '' AND per_clprar IN (0, $4))) " &
                "AND ((per_conto = $5 AND $5 <> 0) OR (per_conto = 0 AND per_clpran IN (0, $6))) AND per_coddest = 0 AND ($7 = '' OR per_unmis IN ('', $7)) " &
                "AND per_datagg <= $8 AND per_datscad >= $8 AND (per_codtpro = 0 OR ($9 AND ($10 = 0 OR per_codtpro = $10))) " &
                "AND ($11 <> 'C' OR per_conto <> 0) AND ($11 <> 'G' OR per_conto = 0) " &
                "ORDER BY (per_codcage <> 0) DESC, (per_conto <> 0) DESC, (per_codart <> '') DESC, (per_clpran <> 0) DESC, (per_clprar <> 0) DESC, " &
                "(per_codtpro <> 0) DESC, (per_unmis <> '') DESC, per_datagg DESC, per_progr DESC LIMIT 1",
                strDitta, nCodage, CodiciListino(strDitta, strCodart), nClprar, lConto, nClpran, NTSCStr(strUnmisin).Trim, dtDatdoc.Date,
                bConspromo, nCodpromoin, NTSCStr(strTipoval).Trim)
            If dttProvv.Rows.Count = 0 Then Return False

            ' Percentage and fixed value come from the same row. Both are returned, and combining
            ' them is left to the caller.
            dProvv = NTSCDec(dttProvv.Rows(0)("per_provv"))
            dVprovv = NTSCDec(dttProvv.Rows(0)("per_vprovv"))
            nPromo = NTSCInt(dttProvv.Rows(0)("per_codtpro"))
            strTipovalout = TipoValore(NTSCInt(dttProvv.Rows(0)("per_conto")))
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Prezzo di oCondCommerciali in OutputPrezzo, come la ricerca del business: con i prezzi per unita' di misura cerca
    ''' nell'unita' del documento con i colli e, a prezzo zero, nell'unita' principale (bDoppiaRicerca: il prezzo
    ''' non e' ancora convertito). Una ricerca senza prezzo non e' un errore: torna True.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_CercaPrezzo(ByVal oCondCommerciali As NTSCondCommerciali) As Boolean
        Try
            With oCondCommerciali
                ' Cleared on entry, so a True left by an earlier call on the same object never
                ' survives into this one.
                .OutputPrezzo.bDoppiaRicerca = False
                ' With a filter text, every article is priced into OutputPrezzo.dttListini. The
                ' literals fill the single-article ByRef outputs, whose values are thrown away. A
                ' list number alone, without a filter, does not enter this path.
                If NTSCStr(.Input.strWhereArtico).Trim <> "" Then
                    CercaPrezzo(.Input.strDitta, "", .Input.nCodlavo, .Input.lConto, .Input.nListino, .Input.strUnmis, 0, .Input.strTipoval,
                                .Input.bConspromo, .Input.nCodpromo, .Input.lLotto, .Input.dtDatdoc, .Input.nCodvalu, .Input.dQuant,
                                0, 0, 0, "N", " ", 0, 0, 0, 0, "", "", " ", "", New Date(1900, 1, 1), New Date(1900, 1, 1), 0,
                                .Input.bNoPrelist, .Input.lListaSel, .Input.strWhereArtico, .OutputPrezzo.dttListini)
                    ' True regardless of how many prices were found.
                    Return True
                End If

                ' Copied before the search because CercaPrezzo never writes strCodCas, so this
                ' input value is what the caller reads back.
                .OutputPrezzo.strCodCas = .Input.strCodCas
                ' Per-unit prices need both the consider flag and the article having them.
                Dim bPerUnmis As Boolean = .Input.bConsideraPrezziUnmis AndAlso .Input.bPrezziPerUnmis
                Dim strUnmis As String = .Input.strUnmis
                Dim dQuant As Decimal = .Input.dQuant
                ' With per-unit prices the document unit is kept and the package count becomes the
                ' quantity, so bands are matched in packages. Otherwise, when units are
                ' considered, the search uses the main unit if bGestionePrezzi is set, or "" (any
                ' unit) if not.
                If bPerUnmis Then
                    dQuant = .Input.dColli
                ElseIf .Input.bConsideraPrezziUnmis Then
                    strUnmis = If(.Input.bGestionePrezzi, .Input.strUmp, "")
                End If
                CercaPrezzoCond(oCondCommerciali, strUnmis, dQuant)

                ' A zero price in the document unit, whether from no row or from a row priced 0,
                ' triggers a second search in the main unit with the original quantity. That
                ' search overwrites every output, dPrelist included. bDoppiaRicerca tells the
                ' caller the price is still per main unit.
                If bPerUnmis AndAlso .OutputPrezzo.dPrezzo = 0 Then
                    CercaPrezzoCond(oCondCommerciali, .Input.strUmp, .Input.dQuant)
                    .OutputPrezzo.bDoppiaRicerca = True
                End If
            End With
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Shared body of both searches in CercaCondCommerciali_CercaPrezzo: only the unit and the
    ''' quantity differ between the calls. Every result is written straight into OutputPrezzo, and
    ''' the phase comes from Input here, while the multi-article path passes 0.
    ''' </summary>
    Private Sub CercaPrezzoCond(ByVal oCondCommerciali As NTSCondCommerciali, ByVal strUnmis As String, ByVal dQuant As Decimal)
        With oCondCommerciali
            CercaPrezzo(.Input.strDitta, .Input.strCodart, .Input.nCodlavo, .Input.lConto, .Input.nListino, strUnmis, .Input.nFase, .Input.strTipoval,
                        .Input.bConspromo, .Input.nCodpromo, .Input.lLotto, .Input.dtDatdoc, .Input.nCodvalu, dQuant,
                        .OutputPrezzo.dPrezzo, .OutputPrezzo.dPrelist, .OutputPrezzo.nCodpromo, .OutputPrezzo.strPrzNet, .OutputPrezzo.strTipo,
                        .OutputPrezzo.nPerqta, .OutputPrezzo.dDaQuant, .OutputPrezzo.dAquant, .OutputPrezzo.dPerqta, .OutputPrezzo.strUnmis,
                        .OutputPrezzo.strTipoval, .OutputPrezzo.strCodCas, .OutputPrezzo.strErr, .OutputPrezzo.dtDatAgg, .OutputPrezzo.dtAData,
                        .OutputPrezzo.lProgr, .Input.bNoPrelist)
        End With
    End Sub

    ' sconti di oCondCommerciali in OutputSconti; torna True anche senza sconti
    Public Overridable Function CercaCondCommerciali_CercaSconti(ByVal oCondCommerciali As NTSCondCommerciali) As Boolean
        Try
            With oCondCommerciali
                ' strPrzNet comes from Input, so a net price the caller carried over from the
                ' price search skips the discounts. The Boolean result is ignored because
                ' CercaSconti always resets its outputs.
                CercaSconti(.Input.strDitta, .Input.strCodart, .Input.lConto, .Input.nClscar, .Input.nClscan, .Input.strTipoval, .Input.bConspromo,
                            .Input.nCodpromo, .Input.dtDatdoc, .Input.dQuant, .OutputSconti.dSconto1, .OutputSconti.dSconto2, .OutputSconti.dSconto3,
                            .OutputSconti.dSconto4, .OutputSconti.dSconto5, .OutputSconti.dSconto6, .OutputSconti.nPromo, .Input.strPrzNet,
                            .OutputSconti.nPerqta, .OutputSconti.dDaQuant, .OutputSconti.dAquant, .OutputSconti.strUnmis, .OutputSconti.strTipoval,
                            .OutputSconti.dtDaData, .OutputSconti.dtAData, .Input.nListino)
            End With
            ' True even when no discount row exists; the outputs then hold CercaSconti's neutral
            ' values.
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' provvigioni dei due agenti di oCondCommerciali (un agente 0 e' saltato); torna True anche senza provvigioni
    Public Overridable Function CercaCondCommerciali_CercaProvvigioni(ByVal oCondCommerciali As NTSCondCommerciali) As Boolean
        Try
            With oCondCommerciali
                ' An agent code of 0 skips the call entirely, so that agent's output block keeps
                ' whatever it held before rather than being reset.
                If .Input.nCodage1 <> 0 Then
                    CercaProvv(.Input.strDitta, .Input.strCodart, .Input.lConto, .Input.nClprar, .Input.nClpran, .Input.strTipoval, .Input.bConspromo,
                               .Input.nCodpromo, .Input.dtDatdoc, .Input.nCodage1, .Input.dSconto1, .Input.dSconto2, .Input.dSconto3, .Input.dSconto4,
                               .Input.dSconto5, .Input.dSconto6, .Input.dScontT1, .Input.dScontT2, .Input.dPrezzo, .Input.strUnmis, .Input.dQuant,
                               .OutputProvvAgente1.dProvv, .OutputProvvAgente1.strError, .OutputProvvAgente1.nPromo, .OutputProvvAgente1.dVprovv,
                               .OutputProvvAgente1.strTipoval)
                End If
                ' The second agent is searched independently with the same inputs; only the agent
                ' code and the output block change.
                If .Input.nCodage2 <> 0 Then
                    CercaProvv(.Input.strDitta, .Input.strCodart, .Input.lConto, .Input.nClprar, .Input.nClpran, .Input.strTipoval, .Input.bConspromo,
                               .Input.nCodpromo, .Input.dtDatdoc, .Input.nCodage2, .Input.dSconto1, .Input.dSconto2, .Input.dSconto3, .Input.dSconto4,
                               .Input.dSconto5, .Input.dSconto6, .Input.dScontT1, .Input.dScontT2, .Input.dPrezzo, .Input.strUnmis, .Input.dQuant,
                               .OutputProvvAgente2.dProvv, .OutputProvvAgente2.strError, .OutputProvvAgente2.nPromo, .OutputProvvAgente2.dVprovv,
                               .OutputProvvAgente2.strTipoval)
                End If
            End With
            ' True even when neither agent has a commission row.
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' agente con provvigioni legate agli sconti (tb_gestscpr = "S")
    Public Overridable Function AgenteGestitoSCPR(ByVal strDitta As String, ByVal nCodage As Integer) As Boolean
        Try
            ' Only the exact stored value "S" gives True; anything else gives False.
            Return NTSCStr(LeggiValore("SELECT tb_gestscpr FROM tabcage WHERE codditt = $1 AND tb_codcage = $2", strDitta, nCodage)) = "S"
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

#Region "Unita' di misura"
    ' dati di conversione dell'articolo (i valori "." o -1 dei chiamanti si leggono da ARTICO)
    Private Class DatiUM
        ''' <summary>
        ''' Fields hold the article's main unit and three alternative units: unmis2 with its
        ''' conversion factor, confez2 with its pack quantity, and unmis4 with a formula on
        ''' measures. FattoreUM checks them in that order.
        ''' </summary>
        Public strUnmis As String = ""
        Public strUnmis2 As String = ""
        Public dConver As Decimal = 0
        Public strConfez2 As String = ""
        Public dQtacon2 As Decimal = 0
        Public strUnmis4 As String = ""
        Public strFormula As String = ""
    End Class

    ' Nothing (con strError) se l'articolo serve e non c'e'
    Private Function LeggiDatiUM(ByVal strDitta As String, ByVal strCodart As String, ByVal strUnmis As String, ByVal strConfez2 As String,
                                 ByVal dQtacon2 As Decimal, ByVal strUnmis2 As String, ByVal dConver As Decimal, ByVal strFormula As String,
                                 ByVal strUnmis4 As String, ByRef strError As String) As DatiUM
        Dim dtrArt As DataRow = Nothing
        ' ARTICO is read only if at least one argument is a sentinel ("." or -1). When every value
        ' is supplied, no query runs and the article's existence is not checked.
        If strUnmis = "." OrElse strConfez2 = "." OrElse dQtacon2 = -1 OrElse strUnmis2 = "." OrElse dConver = -1 OrElse strFormula = "." OrElse strUnmis4 = "." Then
            Dim dttArt As DataTable = LeggiTabella("SELECT ar_unmis, ar_unmis2, ar_conver, ar_confez2, ar_qtacon2, ar_unmis4, ar_formula FROM artico " &
                                                   "WHERE codditt = $1 AND ar_codart = $2", strDitta, NTSCStr(strCodart))
            ' A missing article yields Nothing with a message. ConvQuantUM and ConvQuantUMP return
            ' False on it, and ConvertiPrezzoperUM leaves the price unchanged.
            If dttArt.Rows.Count = 0 Then
                strError = "Articolo " & strCodart & " inesistente."
                Return Nothing
            End If
            dtrArt = dttArt.Rows(0)
        End If
        Dim oUM As New DatiUM
        ' Each field is read from the row only when its own argument is the sentinel. dtrArt is
        ' Nothing only when no argument is a sentinel, and since If() evaluates just the chosen
        ' branch it is never dereferenced then.
        oUM.strUnmis = If(strUnmis = ".", NTSCStr(dtrArt("ar_unmis")), NTSCStr(strUnmis))
        oUM.strConfez2 = If(strConfez2 = ".", NTSCStr(dtrArt("ar_confez2")), NTSCStr(strConfez2))
        oUM.dQtacon2 = If(dQtacon2 = -1, NTSCDec(dtrArt("ar_qtacon2")), dQtacon2)
        oUM.strUnmis2 = If(strUnmis2 = ".", NTSCStr(dtrArt("ar_unmis2")), NTSCStr(strUnmis2))
        oUM.dConver = If(dConver = -1, NTSCDec(dtrArt("ar_conver")), dConver)
        oUM.strFormula = If(strFormula = ".", NTSCStr(dtrArt("ar_formula")), NTSCStr(strFormula))
        oUM.strUnmis4 = If(strUnmis4 = ".", NTSCStr(dtrArt("ar_unmis4")), NTSCStr(strUnmis4))
        Return oUM
    End Function

    ' unita' principali in una unita' strUM ("" = principale); 0 se l'unita' non e' dell'articolo o le misure danno 0.
    ' bDaMisure: il fattore viene dalla formula sulle misure (mis1, mis2, mis3)
    Private Shared Function FattoreUM(ByVal oUM As DatiUM, ByVal strUM As String, ByVal dMis1 As Decimal, ByVal dMis2 As Decimal, ByVal dMis3 As Decimal,
                                      ByRef bDaMisure As Boolean) As Decimal
        bDaMisure = False
        strUM = NTSCStr(strUM).Trim
        ' An empty unit or the main unit gives factor 1. The checks run in order, so if a unit
        ' code appears twice, the first matching definition wins.
        If strUM = "" OrElse strUM = oUM.strUnmis Then Return 1
        ' The factor is the number of main units in one strUM. For example, main PZ and unmis2 CF
        ' with conversion 12 give 12. A zero factor falls through to the next check.
        If strUM = oUM.strUnmis2 AndAlso oUM.dConver <> 0 Then Return oUM.dConver
        If strUM = oUM.strConfez2 AndAlso oUM.dQtacon2 <> 0 Then Return oUM.dQtacon2
        ' Measures are substituted case-insensitively, each wrapped in parentheses, and the text
        ' is evaluated by DataTable.Compute. For example, "mis1*mis2" with 2.5 and 4 becomes
        ' "(2.5)*(4)" = 10. Invariant culture keeps "." as the decimal separator the expression
        ' syntax expects. A malformed formula makes Compute throw.
        If strUM = oUM.strUnmis4 AndAlso oUM.strFormula.Trim <> "" Then
            bDaMisure = True
            Dim strEspr As String = oUM.strFormula
            strEspr = System.Text.RegularExpressions.Regex.Replace(strEspr, "mis1", "(" & dMis1.ToString(CultureInfo.InvariantCulture) & ")", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            strEspr = System.Text.RegularExpressions.Regex.Replace(strEspr, "mis2", "(" & dMis2.ToString(CultureInfo.InvariantCulture) & ")", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            strEspr = System.Text.RegularExpressions.Regex.Replace(strEspr, "mis3", "(" & dMis3.ToString(CultureInfo.InvariantCulture) & ")", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Return NTSCDec(New DataTable().Compute(strEspr, ""))
        End If
        ' A unit that does not belong to the article gives 0, which every caller treats as "cannot
        ' convert".
        Return 0
    End Function

    ''' <summary>
    ''' A negative rounding argument, such as the -1 default of the conversions, selects
    ''' oApp.NDecQta; any other value is used as given.
    ''' </summary>
    Private Function DecimaliQta(ByVal nRound As Integer) As Integer
        Return If(nRound < 0, oApp.NDecQta, nRound)
    End Function

    ''' <summary>
    ''' Converte dQtaUM (unita' strUM) nell'unita' strUM2, passando per l'unita' principale. False con strError se
    ''' un'unita' non e' dell'articolo.
    ''' </summary>
    Public Overridable Function ConvQuantUM(ByVal strDitta As String, ByVal strCodart As String, ByVal strUM As String, ByVal dQtaUM As Decimal,
                                            ByVal dMis1 As Decimal, ByVal dMis2 As Decimal, ByVal dMis3 As Decimal, ByVal strUM2 As String,
                                            ByRef dQtaUM2 As Decimal, ByRef strError As String, Optional ByVal nRound As Integer = -1,
                                            Optional ByVal strUnmis As String = ".", Optional ByVal strConfez2 As String = ".",
                                            Optional ByVal dQtacon2 As Decimal = -1, Optional ByVal strUnmis2 As String = ".",
                                            Optional ByVal dConver As Decimal = -1, Optional ByVal strFormula As String = ".",
                                            Optional ByVal strUnmis4 As String = ".") As Boolean
        Try
            strError = ""
            dQtaUM2 = 0
            Dim oUM As DatiUM = LeggiDatiUM(strDitta, strCodart, strUnmis, strConfez2, dQtacon2, strUnmis2, dConver, strFormula, strUnmis4, strError)
            If oUM Is Nothing Then Return False
            Dim bDaMisure As Boolean
            ' Both factors are measured in main units, so the conversion goes through the main
            ' unit. bDaMisure is overwritten by the second call and not used here.
            Dim dFattore1 As Decimal = FattoreUM(oUM, strUM, dMis1, dMis2, dMis3, bDaMisure)
            Dim dFattore2 As Decimal = FattoreUM(oUM, strUM2, dMis1, dMis2, dMis3, bDaMisure)
            ' Either unit being foreign to the article, or a formula giving 0, aborts with a
            ' message and dQtaUM2 left at 0.
            If dFattore1 = 0 OrElse dFattore2 = 0 Then
                strError = "Articolo " & strCodart & ": impossibile convertire da " & strUM & " a " & strUM2 & "."
                Return False
            End If
            ' For example, with CF = 12 PZ and SC = 6 PZ, 3 CF becomes 3 × 12 / 6 = 6 SC before
            ' rounding.
            dQtaUM2 = ArrDbl(dQtaUM * dFattore1 / dFattore2, DecimaliQta(nRound))
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Converte dQtaUM (unita' strUM) nell'unita' principale. bDaMisure: calcolata con la formula sulle misure.
    ''' Misure che danno zero: eccezione con il messaggio per l'utente tra "°°°".
    ''' </summary>
    Public Overridable Function ConvQuantUMP(ByVal strDitta As String, ByVal strCodart As String, ByVal strUM As String, ByVal dQtaUM As Decimal,
                                             ByVal dMis1 As Decimal, ByVal dMis2 As Decimal, ByVal dMis3 As Decimal, ByRef dQtaUMP As Decimal,
                                             ByRef bDaMisure As Boolean, ByRef strError As String, Optional ByVal nRound As Integer = -1,
                                             Optional ByVal strUnmis As String = ".", Optional ByVal strConfez2 As String = ".",
                                             Optional ByVal dQtacon2 As Decimal = -1, Optional ByVal strUnmis2 As String = ".",
                                             Optional ByVal dConver As Decimal = -1, Optional ByVal strFormula As String = ".",
                                             Optional ByVal strUnmis4 As String = ".") As Boolean
        Try
            strError = ""
            dQtaUMP = 0
            bDaMisure = False
            Dim oUM As DatiUM = LeggiDatiUM(strDitta, strCodart, strUnmis, strConfez2, dQtacon2, strUnmis2, dConver, strFormula, strUnmis4, strError)
            If oUM Is Nothing Then Return False
            ' Only the source unit needs a factor, since the target is the main unit with factor
            ' 1.
            Dim dFattore As Decimal = FattoreUM(oUM, strUM, dMis1, dMis2, dMis3, bDaMisure)
            If dFattore = 0 Then
                ' A formula unit whose measures give 0 throws rather than returning False. The
                ' Catch below turns it into NTSException, and the "°°°" delimiters mark the
                ' user-facing part of the message.
                If bDaMisure Then Throw New Exception("°°°Articolo " & strCodart & ": indicare le misure per calcolare la quantita' in " & oUM.strUnmis & ".°°°")
                strError = "Articolo " & strCodart & ": impossibile convertire da " & strUM & " a " & oUM.strUnmis & "."
                Return False
            End If
            ' For example, 2 CF with CF = 12 PZ gives 24 PZ, rounded as DecimaliQta decides.
            dQtaUMP = ArrDbl(dQtaUM * dFattore, DecimaliQta(nRound))
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' quantita' nell'unita' supplementare Intra dell'articolo (ar_umintra2); False se non c'e' o non si converte
    Public Overridable Function ConvQuantUMIntra2(ByVal strDitta As String, ByVal strCodart As String, ByVal strUM As String, ByVal dQtaUM As Decimal,
                                                  ByVal dMis1 As Decimal, ByVal dMis2 As Decimal, ByVal dMis3 As Decimal, ByRef dQtaUM2 As Decimal,
                                                  Optional ByVal nRound As Integer = 3) As Boolean
        Try
            dQtaUM2 = 0
            ' The Intra supplementary unit is read separately, so ConvQuantUM will read ARTICO a
            ' second time for the conversion data.
            Dim strUMIntra As String = NTSCStr(LeggiValore("SELECT ar_umintra2 FROM artico WHERE codditt = $1 AND ar_codart = $2", strDitta, NTSCStr(strCodart))).Trim
            If strUMIntra = "" Then Return False
            Dim strError As String = ""
            ' The conversion message is discarded; callers see only False. Rounding defaults to 3
            ' decimals here instead of the quantity setting.
            Return ConvQuantUM(strDitta, strCodart, strUM, dQtaUM, dMis1, dMis2, dMis3, strUMIntra, dQtaUM2, strError, nRound)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' prezzo per unita' principale -> prezzo per strUnMisin, arrotondato ai decimali dei prezzi della valuta; invariato se non si converte
    Public Overridable Sub ConvertiPrezzoperUM(ByVal strDitta As String, ByVal strCodart As String, ByVal strUnMisin As String, ByRef dPrezzo As Decimal,
                                               ByVal nCodValu As Integer)
        Try
            Dim strError As String = ""
            ' Every argument is a sentinel, so the conversion data always comes from ARTICO; a
            ' missing article leaves dPrezzo unchanged.
            Dim oUM As DatiUM = LeggiDatiUM(strDitta, strCodart, ".", ".", -1, ".", -1, ".", ".", strError)
            If oUM Is Nothing Then Exit Sub
            Dim bDaMisure As Boolean
            ' Measures are passed as 0, so for a formula unit the factor is the formula's value at
            ' zero measures.
            Dim dFattore As Decimal = FattoreUM(oUM, strUnMisin, 0, 0, 0, bDaMisure)
            If dFattore = 0 Then Exit Sub
            ' Price per main unit times main units per strUnMisin gives the price per that unit.
            ' For example, 2.00 per PZ with CF = 12 PZ becomes 24.00 per CF, rounded to the
            ' currency's price decimals.
            dPrezzo = ArrDbl(dPrezzo * dFattore, TrovaNdecSuPrzUn(nCodValu))
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Sub

    ' prezzi per unita' di misura: con la gestione attiva, strUnmis non e' l'unita' principale e l'articolo ha prezzi in strUnmis
    Public Overridable Function GestioneUMPrezzo(ByVal bGestisciPrezzi As Boolean, ByVal strNomeprog As String, ByVal strTipork As String,
                                                 ByVal bTerzista As Boolean, ByVal strCodart As String, ByVal strUnmis As String,
                                                 ByVal strDitta As String) As Boolean
        Try
            strUnmis = NTSCStr(strUnmis).Trim
            ' With management off or no unit given, there are never per-unit prices.
            If Not bGestisciPrezzi OrElse strUnmis = "" Then Return False
            ' The main unit is never a per-unit price case, even if rows exist for it.
            If strUnmis = TrovaArticoUnMis(strDitta, strCodart) Then Return False
            ' Any LISTINI row in that unit, under the article's own or shared code, is enough,
            ' whatever its date, customer or list.
            Return NTSCInt(LeggiValore("SELECT COUNT(*) FROM listini WHERE codditt = $1 AND lc_codart = ANY($2) AND lc_unmis = $3",
                                       strDitta, CodiciListino(strDitta, strCodart), strUnmis)) > 0
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' unita' di misura principale ("" se l'articolo non c'e')
    Public Overridable Function TrovaArticoUnMis(ByVal strDitta As String, ByVal strCodart As String) As String
        Try
            ' Same article read as the other lookups; the value is passed through NTSCStr.
            Return NTSCStr(LeggiValore("SELECT ar_unmis FROM artico WHERE codditt = $1 AND ar_codart = $2", strDitta, NTSCStr(strCodart)))
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

#Region "Magazzino"
    ' magazzini: la lista strDispMultiMag ("1,3"), altrimenti nMagaz; vuota (0) = tutti
    Private Shared Function ListaMagazzini(ByVal nMagaz As Integer, ByVal strDispMultiMag As String) As Integer()
        ' The list wins over nMagaz when it is not blank. Commas, semicolons and spaces all
        ' separate entries, and entries that convert to 0 are dropped. For example, "1; 3" gives
        ' {1, 3}.
        If NTSCStr(strDispMultiMag).Trim <> "" Then
            Return NTSCStr(strDispMultiMag).Split(New Char() {","c, ";"c, " "c}, StringSplitOptions.RemoveEmptyEntries).
                Select(Function(s) NTSCInt(s)).Where(Function(n) n <> 0).ToArray
        End If
        ' An empty array means every warehouse: the queries test cardinality = 0. A list made only
        ' of zeros also ends up empty and so covers all warehouses.
        If nMagaz = 0 Then Return New Integer() {}
        Return New Integer() {nMagaz}
    End Function

    ' magazzino di un terzista: ha il conto del terzista (tb_magconto)
    Public Overridable Function IsTerzista(ByVal strDitta As String, ByVal nMaga As Integer) As Boolean
        Try
            ' A non-zero account on the warehouse marks it as a subcontractor warehouse.
            Return NTSCInt(LeggiValore("SELECT tb_magconto FROM tabmaga WHERE codditt = $1 AND tb_codmaga = $2", strDitta, nMaga)) <> 0
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' righe di ARTPRO dell'articolo e fase nei magazzini; True se ce ne sono
    Public Overridable Function LeggiArtpro(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal nMagaz As Integer,
                                            ByVal strDispMultiMag As String, ByRef dttArtPro As DataTable) As Boolean
        Try
            ' The array parameter is cast to integer[] so cardinality works even when it is empty,
            ' which selects every warehouse. Rows come out in warehouse order.
            dttArtPro = LeggiTabella("SELECT * FROM artpro WHERE codditt = $1 AND ap_codart = $2 AND ap_fase = $3 " &
                                     "AND (cardinality($4::integer[]) = 0 OR ap_magaz = ANY($4)) ORDER BY ap_magaz",
                                     strDitta, NTSCStr(strCodart), nFase, ListaMagazzini(nMagaz, strDispMultiMag))
            ' The fixed table name lets callers find the table by name once it is placed in a
            ' DataSet.
            dttArtPro.TableName = "ARTPRO"
            Return dttArtPro.Rows.Count > 0
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Disponibilita' dell'articolo nei magazzini (ARTPRO; per la sola commessa lCommeca da ARTPROX se bRilevaDisponibPerCommessa):
    ''' dDisponibilita = esistenza + ordinato - impegnato - prenotato, dDisponibilitaNetta = esistenza - impegnato - prenotato,
    ''' dUltCost = ultimo costo dell'articolo.
    ''' </summary>
    Public Overridable Sub LeggiDisponibilita(ByVal strDitta As String, ByVal strCodart As String, ByVal nMagaz As Integer, ByVal nFase As Integer,
                                              ByVal lCommeca As Integer, ByRef dDisponibilita As Decimal, ByRef dDisponibilitaNetta As Decimal,
                                              ByRef dUltCost As Decimal, ByRef dOrdinato As Decimal, ByRef dImpegnato As Decimal,
                                              ByRef dPrenotato As Decimal, ByVal bRilevaDisponibPerCommessa As Boolean, ByVal strDispMultiMag As String,
                                              ByVal strTestScominCome As String, Optional ByVal strGescomm As String = "?")
        Try
            Dim dttProgr As DataTable
            If bRilevaDisponibPerCommessa Then
                ' In order mode, ARTPROX is summed for the single order lCommeca across the chosen
                ' warehouses. The aggregate query always returns exactly one row, and COALESCE
                ' turns empty sums into 0, so Rows(0) below always exists.
                dttProgr = LeggiTabella("SELECT COALESCE(SUM(apx_esist), 0) AS esist, COALESCE(SUM(apx_ordin), 0) AS ordin, COALESCE(SUM(apx_impeg), 0) AS impeg, " &
                                        "COALESCE(SUM(apx_prenot), 0) AS prenot FROM artprox WHERE codditt = $1 AND apx_codart = $2 AND apx_fase = $3 " &
                                        "AND (cardinality($4::integer[]) = 0 OR apx_magaz = ANY($4)) AND apx_commeca = $5",
                                        strDitta, NTSCStr(strCodart), nFase, ListaMagazzini(nMagaz, strDispMultiMag), lCommeca)
            Else
                ' Without order mode, lCommeca is ignored and the ARTPRO totals over the chosen
                ' warehouses are used.
                dttProgr = LeggiTabella("SELECT COALESCE(SUM(ap_esist), 0) AS esist, COALESCE(SUM(ap_ordin), 0) AS ordin, COALESCE(SUM(ap_impeg), 0) AS impeg, " &
                                        "COALESCE(SUM(ap_prenot), 0) AS prenot FROM artpro WHERE codditt = $1 AND ap_codart = $2 AND ap_fase = $3 " &
                                        "AND (cardinality($4::integer[]) = 0 OR ap_magaz = ANY($4))",
                                        strDitta, NTSCStr(strCodart), nFase, ListaMagazzini(nMagaz, strDispMultiMag))
            End If
            Dim dEsist As Decimal = NTSCDec(dttProgr.Rows(0)("esist"))
            dOrdinato = NTSCDec(dttProgr.Rows(0)("ordin"))
            dImpegnato = NTSCDec(dttProgr.Rows(0)("impeg"))
            dPrenotato = NTSCDec(dttProgr.Rows(0)("prenot"))
            ' For example, stock 100, committed 30, reserved 10 and on order 50 give a net
            ' availability of 60 and an availability of 110.
            dDisponibilitaNetta = dEsist - dImpegnato - dPrenotato
            dDisponibilita = dDisponibilitaNetta + dOrdinato
            ' The last cost is the article's own value from ARTICO, not a per-warehouse or
            ' per-order figure.
            dUltCost = NTSCDec(LeggiValore("SELECT ar_ultcos FROM artico WHERE codditt = $1 AND ar_codart = $2", strDitta, NTSCStr(strCodart)))
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Sub

    ' esistenza da ARTPROX; 0 o vuoto = tutti (magazzino, taglia, commessa, lotto, ubicazione)
    Private Function EsistenzaXpro(ByVal strDitta As String, ByVal strCodart As String, ByVal nCodmaga As Integer, ByVal strTaglia As String,
                                   ByVal lCommeca As Integer, ByVal lLotto As Integer, ByVal nFase As Integer, ByVal strUbicaz As String,
                                   ByRef dOrdin As Decimal, ByRef dImpeg As Decimal, ByRef dPrenot As Decimal) As Decimal
        ' Zero or empty filters widen the sum to all warehouses, sizes, orders, lots or locations;
        ' the phase always matches exactly. Being an aggregate, the query returns one row even
        ' with no matching movements.
        Dim dttProgr As DataTable = LeggiTabella("SELECT COALESCE(SUM(apx_esist), 0) AS esist, COALESCE(SUM(apx_ordin), 0) AS ordin, " &
            "COALESCE(SUM(apx_impeg), 0) AS impeg, COALESCE(SUM(apx_prenot), 0) AS prenot FROM artprox WHERE codditt = $1 AND apx_codart = $2 " &
            "AND ($3 = 0 OR apx_magaz = $3) AND ($4 = '' OR apx_taglia = $4) AND ($5 = 0 OR apx_commeca = $5) AND ($6 = 0 OR apx_lotto = $6) " &
            "AND apx_fase = $7 AND ($8 = '' OR apx_ubicaz = $8)",
            strDitta, NTSCStr(strCodart), nCodmaga, NTSCStr(strTaglia).Trim, lCommeca, lLotto, nFase, NTSCStr(strUbicaz).Trim)
        ' The on-order, committed and reserved totals go out through ByRef, while stock is the
        ' return value.
        dOrdin = NTSCDec(dttProgr.Rows(0)("ordin"))
        dImpeg = NTSCDec(dttProgr.Rows(0)("impeg"))
        dPrenot = NTSCDec(dttProgr.Rows(0)("prenot"))
        Return NTSCDec(dttProgr.Rows(0)("esist"))
    End Function

    Public Overridable Function TrovaEsistDaXpro(ByVal strDitta As String, ByVal strCodart As String, ByVal nCodmaga As Integer, ByVal lCommeca As Integer,
                                                 ByVal lLotto As Integer, ByVal nFase As Integer, ByVal strUbicaz As String, ByRef dOrdin As Decimal,
                                                 ByRef dImpeg As Decimal, ByRef dPrenot As Decimal) As Decimal
        Try
            ' Passes an empty size, so the totals cover every size of the article.
            Return EsistenzaXpro(strDitta, strCodart, nCodmaga, "", lCommeca, lLotto, nFase, strUbicaz, dOrdin, dImpeg, dPrenot)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    Public Overridable Function TrovaEsistDaXproTC(ByVal strDitta As String, ByVal strCodart As String, ByVal nCodmaga As Integer, ByVal strTaglia As String,
                                                   ByVal lCommeca As Integer, ByVal lLotto As Integer, ByVal nFase As Integer, ByVal strUbicaz As String,
                                                   ByRef dOrdin As Decimal, ByRef dImpeg As Decimal, ByRef dPrenot As Decimal) As Decimal
        Try
            ' Same sum as TrovaEsistDaXpro, but restricted to strTaglia when it is not blank.
            Return EsistenzaXpro(strDitta, strCodart, nCodmaga, strTaglia, lCommeca, lLotto, nFase, strUbicaz, dOrdin, dImpeg, dPrenot)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' ubicazione predefinita dell'articolo nel magazzino (ARTDEF), "" se non c'e'
    Public Overridable Function TrovaUbicazionePerMagazzino(ByVal strDitta As String, ByVal strCodart As String, ByVal nMagaz As Integer) As String
        Try
            ' Exact warehouse match; there is no fallback to another warehouse or to warehouse 0.
            Return NTSCStr(LeggiValore("SELECT ad_ubicaz FROM artdef WHERE codditt = $1 AND ad_codart = $2 AND ad_magaz = $3", strDitta, NTSCStr(strCodart), nMagaz))
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' codice pagamento del cliente per il tipo documento (CLTIPB), 0 se non c'e'
    Public Overridable Function LeggiCodpagaCltipb(ByVal strDitta As String, ByVal lConto As Integer, ByVal nTpbf As Integer) As Integer
        Try
            ' Keyed by customer and document type together; a missing combination yields whatever
            ' NTSCInt makes of the empty read.
            Return NTSCInt(LeggiValore("SELECT cb_codpaga FROM cltipb WHERE codditt = $1 AND cb_conto = $2 AND cb_tipobf = $3", strDitta, lConto, nTpbf))
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

#Region "Codici articolo"
    ' descrizione dell'articolo nella lingua; False (uscite invariate) se non c'e'
    Public Overridable Function TrovaCodartDescrLingua(ByVal strDitta As String, ByVal strCodart As String, ByVal nLingua As Integer, ByRef strDescr As String,
                                                       ByRef strDesint As String, ByRef strNote As String) As Boolean
        Try
            Dim dttLing As DataTable = LeggiTabella("SELECT al_descr, al_desint, al_note FROM artling WHERE codditt = $1 AND al_codart = $2 AND al_lingua = $3",
                                                    strDitta, NTSCStr(strCodart), nLingua)
            ' With no row the ByRef outputs are left untouched, so the caller's default-language
            ' texts survive.
            If dttLing.Rows.Count = 0 Then Return False
            strDescr = NTSCStr(dttLing.Rows(0)("al_descr"))
            strDesint = NTSCStr(dttLing.Rows(0)("al_desint"))
            strNote = NTSCStr(dttLing.Rows(0)("al_note"))
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' codice dell'articolo presso il conto (CODARFO); con bCodarfoDaBarcode l'articolo e' quello del barcode, se c'e'. "" se non c'e'
    Public Overridable Function TrovaCodarfoDaCodart(ByVal strCodArt As String, ByVal lContoCli As Integer, ByVal strDitta As String,
                                                     ByVal bCodarfoDaBarcode As Boolean, ByVal strBarcode As String) As String
        Try
            ' The barcode's article replaces strCodArt only when the barcode exists; otherwise the
            ' code as passed is used.
            If bCodarfoDaBarcode AndAlso NTSCStr(strBarcode).Trim <> "" Then
                Dim strDaBarcode As String = NTSCStr(LeggiValore("SELECT bc_codart FROM barcode WHERE codditt = $1 AND bc_code = $2", strDitta, NTSCStr(strBarcode)))
                If strDaBarcode <> "" Then strCodArt = strDaBarcode
            End If
            ' The account-specific code is looked up for the resulting article and account.
            Return NTSCStr(LeggiValore("SELECT caf_codarfo FROM codarfo WHERE codditt = $1 AND caf_codart = $2 AND caf_conto = $3",
                                       strDitta, NTSCStr(strCodArt), lContoCli))
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' articolo dal codice del conto (CODARFO); "" con strError se non c'e'
    Public Overridable Function TrovaCodartDaCodarfo(ByVal strCodarfo As String, ByVal lContoCli As Integer, ByVal strDitta As String, ByRef strError As String) As String
        Try
            strError = ""
            ' Several articles may carry the same account code. Ordering by article code and
            ' taking one makes the choice repeatable: the lowest code wins.
            Dim strCodart As String = NTSCStr(LeggiValore("SELECT caf_codart FROM codarfo WHERE codditt = $1 AND caf_codarfo = $2 AND caf_conto = $3 " &
                                                          "ORDER BY caf_codart LIMIT 1", strDitta, NTSCStr(strCodarfo), lContoCli))
            ' An empty result is reported in strError, but the empty string is still returned, so
            ' callers can check either.
            If strCodart = "" Then strError = "Codice articolo " & strCodarfo & " del conto " & lContoCli & " inesistente."
            Return strCodart
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Articolo del barcode; unita', quantita', colli (1) e fase dalla sua riga. dsBarcode ha sempre la tabella "BARCODE"
    ''' (le righe del barcode). Barcode inesistente: "" con strError, le altre uscite invariate.
    ''' </summary>
    Public Overridable Function TrovaCodartDaBarcode(ByVal strChild As String, ByVal strBarcode As String, ByVal strDitta As String, ByRef strUnmis As String,
                                                     ByRef dQuant As Decimal, ByRef dColli As Decimal, ByRef nFaseBC As Integer, ByRef strError As String,
                                                     Optional ByRef dsBarcode As DataSet = Nothing) As String
        Try
            ' The table is built and placed in dsBarcode before the existence check, so the caller
            ' always gets a "BARCODE" table, empty when the barcode is unknown.
            Dim dttBarcode As DataTable = LeggiTabella("SELECT * FROM barcode WHERE codditt = $1 AND bc_code = $2", strDitta, NTSCStr(strBarcode))
            dttBarcode.TableName = "BARCODE"
            dsBarcode = New DataSet
            dsBarcode.Tables.Add(dttBarcode)
            ' On an unknown barcode only strError changes; unit, quantity, packages and phase keep
            ' the caller's values.
            If dttBarcode.Rows.Count = 0 Then
                strError = "Barcode " & strBarcode & " inesistente."
                Return ""
            End If
            strError = ""
            strUnmis = NTSCStr(dttBarcode.Rows(0)("bc_unmis"))
            dQuant = NTSCDec(dttBarcode.Rows(0)("bc_quant"))
            ' Packages are always 1, whatever the barcode row holds.
            dColli = 1
            nFaseBC = NTSCInt(dttBarcode.Rows(0)("bc_fase"))
            ' Unit, quantity, phase and article all come from the first row returned.
            Return NTSCStr(dttBarcode.Rows(0)("bc_codart"))
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

#Region "Organigramma e allegati"
    ' risorsa dell'organigramma (og_progr = strValuein) con il suo contatto: tabella "ORGANIG" in dsRaas; True se c'e'
    Public Overridable Function LegOrgaDitt(ByVal strDitta As String, ByVal strValuein As String, ByVal bObbl As Boolean, ByRef strOut As String,
                                            ByRef strError As String, ByRef dsRaas As DataSet) As Boolean
        Try
            ' The LEFT JOIN keeps the organisation row when its contact code has no TABCONT entry,
            ' and COALESCE turns the missing descriptions into "". The incoming string is
            ' converted to an integer to match og_progr.
            Dim dttOrga As DataTable = LeggiTabella("SELECT o.og_progr, o.og_codcont, o.og_descont, o.og_descont2, COALESCE(t.tb_descont, '') AS tb_descont, " &
                "COALESCE(t.tb_descont2, '') AS tb_descont2 FROM organig o LEFT JOIN tabcont t ON t.codditt = o.codditt AND t.tb_codcont = o.og_codcont " &
                "WHERE o.codditt = $1 AND o.og_progr = $2", strDitta, NTSCInt(strValuein))
            dttOrga.TableName = "ORGANIG"
            ' A new DataSet is always returned, holding the "ORGANIG" table even when it is empty.
            dsRaas = New DataSet
            dsRaas.Tables.Add(dttOrga)
            Return dttOrga.Rows.Count > 0
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' allegati con le stesse chiavi: tabella "ALLOLE" in dsAlleg
    Public Overridable Function GetAllole(ByVal strDitta As String, ByVal strTipo As String, ByVal strTipork As String, ByVal strNomeFile As String,
                                          ByVal strStrcod As String, ByVal lCodice As Integer, ByVal lCommeca As Integer, ByVal lLotto As Integer,
                                          ByVal strTipodoc As String, ByVal nAnnoDoc As Integer, ByVal strSerieDoc As String, ByVal lNumdoc As Integer,
                                          ByVal strMatric As String, ByVal lRigadoc As Integer, ByVal lCodlead As Integer, ByRef dsAlleg As DataSet) As Boolean
        Try
            ' Every key must match exactly, with no wildcard for 0 or "". Rows come back in
            ' progressive order.
            Dim dttAlleg As DataTable = LeggiTabella("SELECT * FROM allole WHERE codditt = $1 AND ao_tipo = $2 AND ao_tipork = $3 AND ao_nomefile = $4 " &
                "AND ao_strcod = $5 AND ao_codice = $6 AND ao_commeca = $7 AND ao_lotto = $8 AND ao_tipodoc = $9 AND ao_annodoc = $10 " &
                "AND ao_seriedoc = $11 AND ao_numdoc = $12 AND ao_matric = $13 AND ao_rigadoc = $14 AND ao_codlead = $15 ORDER BY ao_progress",
                strDitta, NTSCStr(strTipo), NTSCStr(strTipork), NTSCStr(strNomeFile), NTSCStr(strStrcod), lCodice, lCommeca, lLotto,
                NTSCStr(strTipodoc), nAnnoDoc, NTSCStr(strSerieDoc), lNumdoc, NTSCStr(strMatric), lRigadoc, lCodlead)
            dttAlleg.TableName = "ALLOLE"
            ' As with the other readers, the DataSet always contains the named table, possibly
            ' empty.
            dsAlleg = New DataSet
            dsAlleg.Tables.Add(dttAlleg)
            Return dttAlleg.Rows.Count > 0
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' nuovo allegato, con il progressivo successivo della ditta
    Public Overridable Function SalvaAllole(ByVal strDitta As String, ByVal strTipo As String, ByVal lCodice As Integer, ByVal strStrcod As String,
                                            ByVal strTipodoc As String, ByVal nAnnoDoc As Integer, ByVal strSerieDoc As String, ByVal lNumdoc As Integer,
                                            ByVal lRigadoc As Integer, ByVal lCommeca As Integer, ByVal lLotto As Integer, ByVal strMatric As String,
                                            ByVal strDescr As String, ByVal strPercorsoFile1 As String, ByVal strNomeFile As String, ByVal strTipork As String,
                                            ByVal lControp As Integer, ByVal lCodlead As Integer, ByVal lCodoppo As Integer, ByVal lCodchia As Integer,
                                            ByVal lNumcontr As Integer) As Boolean
        Try
            ' The new progressive is the company's highest plus 1, computed inside the same INSERT
            ' … SELECT. The aggregate returns one row even with no existing attachments, giving 1
            ' for the first one.
            EseguiSQL("INSERT INTO allole (codditt, ao_progress, ao_tipo, ao_codice, ao_strcod, ao_tipodoc, ao_annodoc, ao_seriedoc, ao_numdoc, ao_rigadoc, " &
                      "ao_commeca, ao_lotto, ao_matric, ao_descr, ao_percorso, ao_nomefile, ao_tipork, ao_controp, ao_codlead, ao_codoppo, ao_codchia, ao_numcontr) " &
                      "SELECT $1, COALESCE(MAX(ao_progress), 0) + 1, $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17, $18, $19, $20, $21 " &
                      "FROM allole WHERE codditt = $1",
                      strDitta, NTSCStr(strTipo), lCodice, NTSCStr(strStrcod), NTSCStr(strTipodoc), nAnnoDoc, NTSCStr(strSerieDoc), lNumdoc, lRigadoc,
                      lCommeca, lLotto, NTSCStr(strMatric), NTSCStr(strDescr), NTSCStr(strPercorsoFile1), NTSCStr(strNomeFile), NTSCStr(strTipork),
                      lControp, lCodlead, lCodoppo, lCodchia, lNumcontr)
            ' Always True when it returns normally.
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' bRet: riscrive l'allegato nProgr; altrimenti lo aggiunge come SalvaAllole
    Public Overridable Function SovrascriviAllole(ByVal strDitta As String, ByVal bRet As Boolean, ByVal strTipo As String, ByVal lCodice As Integer,
                                                  ByVal strStrcod As String, ByVal strTipodoc As String, ByVal nAnnoDoc As Integer, ByVal strSerieDoc As String,
                                                  ByVal lNumdoc As Integer, ByVal lRigadoc As Integer, ByVal lCommeca As Integer, ByVal lLotto As Integer,
                                                  ByVal strMatric As String, ByVal strDescr As String, ByVal strPercorsoFile1 As String, ByVal strNomeFile As String,
                                                  ByVal strTipork As String, ByVal lControp As Integer, ByVal lCodlead As Integer, ByVal lCodoppo As Integer,
                                                  ByVal lCodchia As Integer, ByVal lNumcontr As Integer, ByVal nProgr As Integer) As Boolean
        Try
            ' Without bRet, the call delegates to SalvaAllole, so the new row gets the next
            ' progressive and nProgr is ignored.
            If Not bRet Then
                Return SalvaAllole(strDitta, strTipo, lCodice, strStrcod, strTipodoc, nAnnoDoc, strSerieDoc, lNumdoc, lRigadoc, lCommeca, lLotto, strMatric,
                                   strDescr, strPercorsoFile1, strNomeFile, strTipork, lControp, lCodlead, lCodoppo, lCodchia, lNumcontr)
            End If
            ' The row is found by company and progressive alone, and every other column is
            ' overwritten. A progressive with no row changes nothing, and the method still returns
            ' True.
            EseguiSQL("UPDATE allole SET ao_tipo = $3, ao_codice = $4, ao_strcod = $5, ao_tipodoc = $6, ao_annodoc = $7, ao_seriedoc = $8, ao_numdoc = $9, " &
                      "ao_rigadoc = $10, ao_commeca = $11, ao_lotto = $12, ao_matric = $13, ao_descr = $14, ao_percorso = $15, ao_nomefile = $16, " &
                      "ao_tipork = $17, ao_controp = $18, ao_codlead = $19, ao_codoppo = $20, ao_codchia = $21, ao_numcontr = $22 " &
                      "WHERE codditt = $1 AND ao_progress = $2",
                      strDitta, nProgr, NTSCStr(strTipo), lCodice, NTSCStr(strStrcod), NTSCStr(strTipodoc), nAnnoDoc, NTSCStr(strSerieDoc), lNumdoc,
                      lRigadoc, lCommeca, lLotto, NTSCStr(strMatric), NTSCStr(strDescr), NTSCStr(strPercorsoFile1), NTSCStr(strNomeFile),
                      NTSCStr(strTipork), lControp, lCodlead, lCodoppo, lCodchia, lNumcontr)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

End Class
