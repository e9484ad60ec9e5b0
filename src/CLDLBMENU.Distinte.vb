''' <summary>
''' Strato dati: distinte base (materiali e cicli), taglie e colori dei figli, stampe matricole e lotti.
''' </summary>
Partial Public Class CLDLBMENU

#Region "Distinte base"
    ' righe distinta con le colonne dell'articolo figlio e i valori calcolati letti dal chiamante:
    ' RRFence/Fcorrlt = anticipo fisso e variabile del padre (della fase di consumo, se c'e'),
    ' FiglioFantasma = 'S' se la distinta del figlio e' fantasma, TaglieColoriFiglio = tabella taglie
    ' del figlio (0 = articolo base), TipoOpzFiglio = tipo opzione del figlio ('G' = modello)
    Private Const SQL_FIGLI As String =
        "SELECT m.*, COALESCE(f.ar_descr, '') AS ar_descr, COALESCE(f.ar_consmrp, 'N') AS ar_consmrp, " &
        "COALESCE(f.ar_gesfasi, 'N') AS ar_gesfasi, " &
        "COALESCE(af.af_rrfence, p.ar_rrfence, 0) AS ""RRFence"", COALESCE(af.af_fcorrlt, p.ar_fcorrlt, 0) AS ""Fcorrlt"", " &
        "COALESCE(d.db_fantasma, 'N') AS ""FiglioFantasma"", COALESCE(f.ar_codtagl, 0)::integer AS ""TaglieColoriFiglio"", " &
        "COALESCE(f.ar_tipoopz, ' ') AS ""TipoOpzFiglio"" " &
        "FROM movdis m " &
        "LEFT JOIN artico f ON f.codditt = m.codditt AND f.ar_codart = m.md_codfigli " &
        "LEFT JOIN artico p ON p.codditt = m.codditt AND p.ar_codart = m.md_coddb " &
        "LEFT JOIN artfasi af ON af.codditt = m.codditt AND af.af_codart = m.md_coddb AND af.af_fase = m.md_fase AND m.md_fase > 0 " &
        "LEFT JOIN distbas d ON d.codditt = m.codditt AND d.db_coddb = m.md_codfigli " &
        "WHERE m.codditt = $1 AND m.md_coddb = $2"

    ' condizioni di validita' comuni a righe distinta (md_) e cicli (ml_): date, radice, cliente, commessa, fase
    Private Function CondizioniDistinta(ByVal strPref As String, ByVal lstParam As List(Of Object), ByVal bFiltroData As Boolean, ByVal dtDatval As Date,
                                        ByVal bUsaFiltroPadre As Boolean, ByVal strCodRoot As String, ByVal lCodClie As Integer,
                                        ByVal bUsaFiltroCommessa As Boolean, ByVal lCommeca As Integer, ByVal bFiltroFase As Boolean, ByVal nFase As Integer) As String
        ' The fragment starts empty and every condition begins with " AND ", so callers append it
        ' after a WHERE that already holds $1 and $2. Each placeholder number is lstParam.Count
        ' read just after the value is added, so the list must already contain exactly the
        ' parameters used earlier in the caller's SQL. Example: seeded with {ditta, codart}, the
        ' date becomes $3, the root $4, the customer $5, the job order $6 and the phase $7.
        Dim strWhere As String = ""
        If bFiltroData Then
            ' One parameter serves both bounds, so a row is valid when the date falls between its
            ' start and end of validity, both ends included.
            lstParam.Add(dtDatval)
            strWhere &= " AND " & strPref & "_dtinval <= $" & lstParam.Count & " AND " & strPref & "_dtfival >= $" & lstParam.Count
        End If
        If bUsaFiltroPadre Then
            lstParam.Add(NTSCStr(strCodRoot))
            ' Rows with an empty root apply to every root; rows with a root apply only when it
            ' matches the one passed.
            strWhere &= " AND " & strPref & "_codroot IN ('', $" & lstParam.Count & ")"
        End If
        ' righe di un cliente: solo per quel cliente
        lstParam.Add(lCodClie)
        ' Unlike the other conditions, this one is always added. With lCodClie = 0 both list
        ' members are 0, so only rows that are not tied to a customer remain.
        strWhere &= " AND " & strPref & "_codclie IN (0, $" & lstParam.Count & ")"
        If bUsaFiltroCommessa Then
            lstParam.Add(lCommeca)
            ' Same rule as the customer filter: rows with job order 0 are general, the others
            ' count only for the requested job order.
            strWhere &= " AND " & strPref & "_commeca IN (0, $" & lstParam.Count & ")"
        End If
        If bFiltroFase Then
            lstParam.Add(nFase)
            ' The phase is an exact match, cast to smallint like the size index in LeggiFigli, so
            ' rows of other phases and of phase 0 are left out.
            strWhere &= " AND " & strPref & "_fase = $" & lstParam.Count & "::smallint"
        End If
        Return strWhere
    End Function

    ' righe distinta: figli validi del padre; nIndiceTagliaPadr <> 0 esclude le righe di altre taglie
    Private Function LeggiFigli(ByVal strDitta As String, ByVal strCodart As String, ByVal bFiltroData As Boolean, ByVal dtDatval As Date,
                                ByVal bUsaFiltroPadre As Boolean, ByVal strCodRoot As String, ByVal lCodClie As Integer,
                                ByVal bUsaFiltroCommessa As Boolean, ByVal lCommeca As Integer, ByVal bFiltroFase As Boolean, ByVal nFase As Integer,
                                ByVal nIndiceTagliaPadr As Integer, ByVal bEscludiFornitoDaTerz As Boolean) As DataTable
        ' The two seeded values are $1 (company) and $2 (parent code) in the WHERE clause of
        ' SQL_FIGLI; every later placeholder counts on after them.
        Dim lstParam As New List(Of Object) From {strDitta, strCodart}
        ' The "m.md" prefix makes CondizioniDistinta write columns such as m.md_dtinval, matching
        ' the movdis alias used in SQL_FIGLI.
        Dim strSQL As String = SQL_FIGLI & CondizioniDistinta("m.md", lstParam, bFiltroData, dtDatval, bUsaFiltroPadre, strCodRoot, lCodClie, bUsaFiltroCommessa, lCommeca, bFiltroFase, nFase)
        ' With a parent size index, rows for all sizes (index 0) are kept together with rows for
        ' that size. Example: index 4 keeps md_indtagl 0 and 4 and drops 2.
        If nIndiceTagliaPadr <> 0 Then
            lstParam.Add(nIndiceTagliaPadr)
            strSQL &= " AND m.md_indtagl IN (0, $" & lstParam.Count & "::smallint)"
        End If
        ' This condition adds no parameter, so it does not shift the numbering of any placeholder
        ' added before it.
        If bEscludiFornitoDaTerz Then strSQL &= " AND m.md_proven <> 'T'"
        ' ORDER BY must come after every appended condition, which is why it is concatenated only
        ' here.
        Return LeggiTabella(strSQL & " ORDER BY m.md_riga", lstParam.ToArray)
    End Function

    ' righe del ciclo del padre; nTipoOp <> 0 tiene solo le lavorazioni di quel tipo
    Private Function LeggiCiclo(ByVal strDitta As String, ByVal strCodart As String, ByVal nTipoOp As Integer, ByVal bFiltroData As Boolean, ByVal dtDatval As Date,
                                ByVal bUsaFiltroPadre As Boolean, ByVal strCodRoot As String, ByVal lCodClie As Integer,
                                ByVal bUsaFiltroCommessa As Boolean, ByVal lCommeca As Integer, ByVal bFiltroFase As Boolean, ByVal nFase As Integer) As DataTable
        ' Same seeding as LeggiFigli: $1 and $2 are the company and parent code of the literal
        ' WHERE below.
        Dim lstParam As New List(Of Object) From {strDitta, strCodart}
        ' The "ml.ml" prefix produces column names such as ml.ml_dtinval on the movlav alias.
        Dim strSQL As String = "SELECT ml.* FROM movlav ml WHERE ml.codditt = $1 AND ml.ml_coddb = $2" &
            CondizioniDistinta("ml.ml", lstParam, bFiltroData, dtDatval, bUsaFiltroPadre, strCodRoot, lCodClie, bUsaFiltroCommessa, lCommeca, bFiltroFase, nFase)
        ' A type of 0 adds no filter, so every operation of the routing is returned.
        If nTipoOp <> 0 Then
            lstParam.Add(nTipoOp)
            strSQL &= " AND ml.ml_tipoop = $" & lstParam.Count & "::smallint"
        End If
        ' Operations come back in routing row order.
        Return LeggiTabella(strSQL & " ORDER BY ml.ml_riga", lstParam.ToArray)
    End Function

    ' materiali e ciclo di un articolo per la riga documento, validi alla data
    Public Function TrattaDbDoc_TrovaFiglieLav(ByVal strDitta As String, ByVal strCodart As String, ByVal strGesVarRoot As String, ByVal dtDatval As Date,
                                               ByVal strCodartRoot As String, ByVal strTipoArtConf As String, ByVal bUsaFiltroPadre As Boolean,
                                               ByVal bUsaFiltroCommessa As Boolean, ByVal lCodClie As Integer, ByVal lCommeca As Integer,
                                               ByVal strDescrTagliaPadr As String, ByVal nIndiceTagliaPadr As Integer,
                                               ByRef dttFigli As DataTable, ByRef dttFigliFasi As DataTable) As Boolean
        ' Every exception is wrapped by GestError into an NTSException, so the method either
        ' returns True or throws. An empty result shows up only as tables with no rows.
        Try
            ' The date filter is always on here, there is no phase filter and supplier-provided
            ' rows are kept.
            dttFigli = LeggiFigli(strDitta, strCodart, True, dtDatval, bUsaFiltroPadre, strCodartRoot, lCodClie, bUsaFiltroCommessa, lCommeca, False, 0, nIndiceTagliaPadr, False)
            ' Type 0 returns the operations of every type, with the same date, root, customer and
            ' job order filters as the materials.
            dttFigliFasi = LeggiCiclo(strDitta, strCodart, 0, True, dtDatval, bUsaFiltroPadre, strCodartRoot, lCodClie, bUsaFiltroCommessa, lCommeca, False, 0)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' come sopra, per una sola fase del padre: materiali consumati in quella fase e sue lavorazioni
    Public Function TrattaDbDocFasi_TrovaFiglieLav(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal strGesVarRoot As String, ByVal dtDatval As Date,
                                                   ByVal strCodartRoot As String, ByVal strTipoArtConf As String, ByVal bUsaFiltroPadre As Boolean,
                                                   ByVal bUsaFiltroCommessa As Boolean, ByVal lCodClie As Integer, ByVal lCommeca As Integer,
                                                   ByVal strDescrTagliaPadr As String, ByVal nIndiceTagliaPadr As Integer,
                                                   ByRef dttFigli As DataTable, ByRef dttFigliFasi As DataTable) As Boolean
        Try
            ' Both queries get the phase filter with nFase, so the materials and the operations
            ' belong to the same phase of the parent.
            dttFigli = LeggiFigli(strDitta, strCodart, True, dtDatval, bUsaFiltroPadre, strCodartRoot, lCodClie, bUsaFiltroCommessa, lCommeca, True, nFase, nIndiceTagliaPadr, False)
            dttFigliFasi = LeggiCiclo(strDitta, strCodart, 0, True, dtDatval, bUsaFiltroPadre, strCodartRoot, lCodClie, bUsaFiltroCommessa, lCommeca, True, nFase)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' figli della distinta con i filtri richiesti
    Public Function TrattaDb_TrovaFigli(ByVal strDitta As String, ByRef dttMovdis As DataTable, ByVal strTipoArtConf As String, ByVal strCodart As String, ByVal strCodRoot As String,
                                        ByVal strGesvarPadr As String, ByVal bNoFiltroDataVal As Boolean, ByVal bUsaFiltroPadre As Boolean, ByVal strTipoRoot As String,
                                        ByVal dtDatValConv As Date, ByVal nSortTipoFiglio As Integer, ByVal bEscludiFornitoDaTerz As Boolean, ByVal lCodclie As Integer,
                                        ByVal lLotto As Integer, ByVal bUsaFiltroCommessa As Boolean, ByVal lCommeca As Integer,
                                        ByVal strDescrTagliaPadr As String, ByVal nIndiceTagliaPadr As Integer,
                                        ByVal bGestFase As Boolean, ByVal nFase As Integer, ByVal bDbDoc As Boolean) As Boolean
        ' Callers that use the same kind of check get one behaviour from both methods: unlike the
        ' TrattaDbDoc methods, all exceptions are rethrown as NTSException.
        Try
            ' The flag has the opposite meaning to the date filter: bNoFiltroDataVal = True turns
            ' it off. bGestFase turns the exact phase filter on, and bEscludiFornitoDaTerz drops
            ' rows with md_proven 'T'.
            dttMovdis = LeggiFigli(strDitta, strCodart, Not bNoFiltroDataVal, dtDatValConv, bUsaFiltroPadre, strCodRoot, lCodclie, bUsaFiltroCommessa, lCommeca, bGestFase, nFase, nIndiceTagliaPadr, bEscludiFornitoDaTerz)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' lavorazioni del ciclo con i filtri richiesti
    Public Function TrattaDb_TrovaLav(ByVal strDitta As String, ByRef dttCicli As DataTable, ByVal nTipoOp As Integer, ByVal strTipoArtConf As String, ByVal strCodart As String,
                                      ByVal strCodRoot As String, ByVal strGesvarPadr As String, ByVal bNoFiltroDataVal As Boolean, ByVal bUsaFiltroPadre As Boolean,
                                      ByVal strTipoRoot As String, ByVal dtDatValConv As Date, ByVal lCodclie As Integer, ByVal bUsaFiltroCommessa As Boolean,
                                      ByVal lCommeca As Integer, ByVal bGestFase As Boolean, ByVal nFase As Integer) As Boolean
        ' Errors follow the same GestError wrapping; True means only that the query ran, not that
        ' it found any rows.
        Try
            ' The date flag is inverted as in TrattaDb_TrovaFigli, and nTipoOp = 0 means every
            ' operation type.
            dttCicli = LeggiCiclo(strDitta, strCodart, nTipoOp, Not bNoFiltroDataVal, dtDatValConv, bUsaFiltroPadre, strCodRoot, lCodclie, bUsaFiltroCommessa, lCommeca, bGestFase, nFase)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

#Region "Taglie e colori dei figli"
    ' variante taglia (suffisso del codice) del figlio base per l'indice taglia del padre; "" se manca
    Public Function TrattaDb_GetVarianteTagliafiglio(ByVal strDitta As String, ByVal strCodDb As String, ByVal strRiga As String, ByVal nIndiceTagliaPadr As Integer) As String
        ' The result depends on the single value LeggiValore returns for the movdistg row that
        ' matches the bill, the row and the parent size index.
        Try
            ' The row number arrives as text and is turned into an integer to match mt_riga. The
            ' parent size index is cast to smallint as in the other size filters.
            Return NTSCStr(LeggiValore("SELECT mt_vartagl FROM movdistg WHERE codditt = $1 AND mt_coddb = $2 AND mt_riga = $3 AND mt_indtaglpadr = $4::smallint",
                                       strDitta, strCodDb, NTSCInt(strRiga), nIndiceTagliaPadr))
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' taglia del figlio composto (descrizione dalla sua tabella taglie e indice); "" e 0 se manca
    Public Sub TrattaDb_GetTagliafiglio(ByVal strDitta As String, ByVal strCodDb As String, ByVal strRiga As String, ByVal nIndiceTagliaPadr As Integer,
                                        ByRef strTagliaFigl As String, ByRef nIndTagliaFigl As Integer)
        Try
            ' PostgreSQL arrays start at 1, so the child size index picks the description column
            ' directly: index 3 reads tb_dest03. An index of 0 or above 24 gives NULL, as does a
            ' missing article or size table through the LEFT JOINs, and COALESCE turns each of
            ' these into an empty description.
            Dim dttTaglia As DataTable = LeggiTabella(
                "SELECT g.mt_indtaglfigl, COALESCE((ARRAY[t.tb_dest01, t.tb_dest02, t.tb_dest03, t.tb_dest04, t.tb_dest05, t.tb_dest06, " &
                "t.tb_dest07, t.tb_dest08, t.tb_dest09, t.tb_dest10, t.tb_dest11, t.tb_dest12, t.tb_dest13, t.tb_dest14, t.tb_dest15, " &
                "t.tb_dest16, t.tb_dest17, t.tb_dest18, t.tb_dest19, t.tb_dest20, t.tb_dest21, t.tb_dest22, t.tb_dest23, t.tb_dest24])[g.mt_indtaglfigl], '') AS descrtaglia " &
                "FROM movdistg g " &
                "JOIN movdis m ON m.codditt = g.codditt AND m.md_coddb = g.mt_coddb AND m.md_riga = g.mt_riga " &
                "LEFT JOIN artico a ON a.codditt = m.codditt AND a.ar_codart = m.md_codfigli " &
                "LEFT JOIN tabtagl t ON t.tb_codtagl = a.ar_codtagl " &
                "WHERE g.codditt = $1 AND g.mt_coddb = $2 AND g.mt_riga = $3 AND g.mt_indtaglpadr = $4::smallint",
                strDitta, strCodDb, NTSCInt(strRiga), nIndiceTagliaPadr)
            ' No size mapping for this bill row and parent size: both outputs are reset, so values
            ' the caller passed in never pass through unchanged.
            If dttTaglia.Rows.Count = 0 Then
                strTagliaFigl = ""
                nIndTagliaFigl = 0
            Else
                ' Only the first row is read; the output is determined by the movdistg key of
                ' company, bill, row and parent size index.
                strTagliaFigl = NTSCStr(dttTaglia.Rows(0)("descrtaglia"))
                nIndTagliaFigl = NTSCInt(dttTaglia.Rows(0)("mt_indtaglfigl"))
            End If
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Sub

    ' colore del figlio per il colore del padre; senza corrispondenza resta il colore del padre
    Public Function TrattaDb_GetVarianteColorefiglio(ByVal strDitta As String, ByVal strCodDb As String, ByVal strRiga As String, ByVal strColorePadr As String) As String
        Try
            Dim oColore As Object = LeggiValore("SELECT mc_colfigl FROM movdisco WHERE codditt = $1 AND mc_coddb = $2 AND mc_riga = $3 AND mc_colpadr = $4",
                                                strDitta, strCodDb, NTSCInt(strRiga), NTSCStr(strColorePadr))
            ' LeggiValore gives Nothing when no mapping row exists, and in that case the parent
            ' colour is used for the child as well.
            If oColore Is Nothing Then Return strColorePadr
            Return NTSCStr(oColore)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

#Region "Stampe matricole e lotti"
    ' filtri comuni delle stampe, sulle colonne dei movimenti (tm_, mm_, ar_) e sul codice matricola/lotto
    Private Function FiltriStampaMatricole(ByVal lstParam As List(Of Object), ByVal strColCodice As String, ByVal strDaCod As String, ByVal strACod As String,
                                           ByVal strDatIni As String, ByVal strDatFin As String, ByVal nDaMagaz As Integer, ByVal nAMagaz As Integer,
                                           ByVal strDaCodart As String, ByVal strACodart As String, ByVal nDaFase As Integer, ByVal nAFase As Integer,
                                           ByVal lDaConto As Integer, ByVal lAConto As Integer, ByVal strTipork As String, ByVal strSerie As String,
                                           ByVal nCausale As Integer, ByVal nGruppo As Integer, ByVal nSotGru As Integer, ByVal nCodmarcIni As Integer,
                                           ByVal nCodmarcFin As Integer, ByVal strCodcfam As String, ByVal nQualeMatr As Integer, ByVal strQuery As String,
                                           ByVal arClasLiv() As String, ByVal strCodart As String, ByVal strConto As String,
                                           ByVal nCodlsar As Integer, ByVal nCodlsel As Integer) As String
        ' The columns named below are unqualified and refer to the mov_saldo set built by
        ' RiempiTTStMatr and RiempiTTStMats. The fragment works only inside those queries.
        Dim strWhere As String = ""
        ' aggiunge "colonna operatore $n" con il valore come parametro
        Dim Aggiungi = Sub(strCol As String, strOp As String, oValore As Object)
                           ' The value is added before its number is read, so the placeholder
                           ' matches its position in lstParam. Example: seeded with two values,
                           ' the first filter becomes $3.
                           lstParam.Add(oValore)
                           strWhere &= " AND " & strCol & " " & strOp & " $" & lstParam.Count
                       End Sub
        ' estremi vuoti (o 0) = nessun limite
        If NTSCStr(strDaCod).Trim <> "" Then Aggiungi(strColCodice, ">=", strDaCod)
        ' Every bound is tested on its own, so passing only the lower bound gives an open range.
        ' Text bounds compare as strings, not numerically.
        If NTSCStr(strACod).Trim <> "" Then Aggiungi(strColCodice, "<=", strACod)
        ' The dates arrive as text and are converted with NTSCDate before binding, so the
        ' comparison runs on tm_datdoc as a date.
        If NTSCStr(strDatIni).Trim <> "" Then Aggiungi("tm_datdoc", ">=", NTSCDate(strDatIni))
        If NTSCStr(strDatFin).Trim <> "" Then Aggiungi("tm_datdoc", "<=", NTSCDate(strDatFin))
        If nDaMagaz <> 0 Then Aggiungi("tm_magaz", ">=", nDaMagaz)
        If nAMagaz <> 0 Then Aggiungi("tm_magaz", "<=", nAMagaz)
        If NTSCStr(strDaCodart).Trim <> "" Then Aggiungi("mm_codart", ">=", strDaCodart)
        If NTSCStr(strACodart).Trim <> "" Then Aggiungi("mm_codart", "<=", strACodart)
        ' An exact article code is ANDed with the article range; a code outside the range gives no
        ' rows.
        If NTSCStr(strCodart).Trim <> "" Then Aggiungi("mm_codart", "=", strCodart)
        If nDaFase <> 0 Then Aggiungi("mm_fase", ">=", nDaFase)
        If nAFase <> 0 Then Aggiungi("mm_fase", "<=", nAFase)
        If lDaConto <> 0 Then Aggiungi("tm_conto", ">=", lDaConto)
        If lAConto <> 0 Then Aggiungi("tm_conto", "<=", lAConto)
        ' The account text is converted to an integer first, and a result of 0 adds no filter,
        ' like the lDaConto and lAConto bounds.
        If NTSCInt(strConto) <> 0 Then Aggiungi("tm_conto", "=", NTSCInt(strConto))
        If NTSCStr(strTipork).Trim <> "" Then Aggiungi("tm_tipork", "=", strTipork)
        If NTSCStr(strSerie).Trim <> "" Then Aggiungi("tm_serie", "=", strSerie)
        If nCausale <> 0 Then Aggiungi("tm_causale", "=", nCausale)
        If nGruppo <> 0 Then Aggiungi("ar_gruppo", "=", nGruppo)
        If nSotGru <> 0 Then Aggiungi("ar_sotgru", "=", nSotGru)
        If nCodmarcIni <> 0 Then Aggiungi("ar_codmarc", ">=", nCodmarcIni)
        If nCodmarcFin <> 0 Then Aggiungi("ar_codmarc", "<=", nCodmarcFin)
        If NTSCStr(strCodcfam).Trim <> "" Then Aggiungi("ar_codcfam", "=", strCodcfam)
        ' Position i of the array filters ar_clasliv(i+1): the third entry goes to ar_clasliv3.
        ' Empty entries are skipped one by one, so any single level can be filtered on its own.
        For i As Integer = 0 To arClasLiv.Length - 1
            If NTSCStr(arClasLiv(i)).Trim <> "" Then Aggiungi("ar_clasliv" & (i + 1), "=", arClasLiv(i))
        Next
        ' solo gli articoli della lista (LISTSAR) o della lista selezionata (LISTSEL)
        If nCodlsar <> 0 Then
            lstParam.Add(nCodlsar)
            ' The subquery is tied to the outer row through mov_saldo.codditt, so it keeps only
            ' the articles of that list in the same company.
            strWhere &= " AND mm_codart IN (SELECT lsa_codart FROM listsar l WHERE l.codditt = mov_saldo.codditt AND l.lsa_codlsar = $" & lstParam.Count & ")"
        End If
        If nCodlsel <> 0 Then
            lstParam.Add(nCodlsel)
            strWhere &= " AND mm_codart IN (SELECT lse_codart FROM listsel l WHERE l.codditt = mov_saldo.codditt AND l.lse_lista = $" & lstParam.Count & ")"
        End If
        ' quali: 1 = ancora in giacenza (saldo > 0), 2 = non piu' in giacenza
        If nQualeMatr = 1 Then strWhere &= " AND saldo > 0"
        If nQualeMatr = 2 Then strWhere &= " AND saldo <= 0"
        ' condizione aggiuntiva gia' composta dal chiamante sulle stesse colonne
        If NTSCStr(strQuery).Trim <> "" Then strWhere &= " AND (" & strQuery & ")"
        Return strWhere
    End Function

    ' nome della tabella di stampa: deve esistere e avere la colonna instid
    Private Function TabellaStampa(ByVal strTabella As String) As String
        ' A table whose reported columns lack instid is rejected with an NTSException before any
        ' SQL is built from its name.
        If Not ColonneTabella(NTSCStr(strTabella)).Contains("instid") Then
            Throw New NTSException(oApp.Tr(Me, 0, "Tabella di stampa |" & strTabella & "| inesistente"))
        End If
        ' The lower-case name is wrapped in double quotes and used as a quoted identifier, so
        ' PostgreSQL matches it exactly in lower case.
        Return """" & strTabella.ToLower & """"
    End Function

    ' riempie la tabella di stampa strTTStMatr (istanza lIITTStMatr) con le matricole movimentate che rispettano i filtri
    Public Function RiempiTTStMatr(ByVal strDitta As String, ByVal strTTStMatr As String, ByVal lIITTStMatr As Integer, ByVal strDaMatr As String, ByVal strAMatr As String,
                                   ByVal strDatIni As String, ByVal strDatFin As String, ByVal nDaMagaz As Integer, ByVal nAMagaz As Integer,
                                   ByVal strDaCodart As String, ByVal strACodart As String, ByVal nDaFase As Integer, ByVal nAFase As Integer,
                                   ByVal lDaConto As Integer, ByVal lAConto As Integer, ByVal strTipork As String, ByVal strSerie As String, ByVal nCausale As Integer,
                                   ByVal nGruppo As Integer, ByVal nSotGru As Integer, ByVal nCodmarcIni As Integer, ByVal nCodmarcFin As Integer,
                                   ByVal strCodcfam As String, ByVal nQualeMatr As Integer, ByRef strError As String, ByVal strQuery As String,
                                   Optional ByVal strClasLiv1 As String = "", Optional ByVal strClasLiv2 As String = "", Optional ByVal strClasLiv3 As String = "",
                                   Optional ByVal strClasLiv4 As String = "", Optional ByVal strClasLiv5 As String = "",
                                   Optional ByVal strCodart As String = "", Optional ByVal nCodlsar As Integer = 0, Optional ByVal strConto As String = "",
                                   Optional ByVal nCodlsel As Integer = 0) As Boolean
        Try
            ' The error text is cleared at the start; failures reach the caller as a thrown
            ' NTSException.
            strError = ""
            Dim strTabella As String = TabellaStampa(strTTStMatr)
            ' $1 is the print instance, used both by the delete and in the inserted rows, and $2
            ' is the company. The filters therefore start at $3.
            Dim lstParam As New List(Of Object) From {lIITTStMatr, strDitta}
            ' The code range is applied to the serial number. The returned fragment is appended
            ' after "WHERE true" on mov_saldo, so the filters act after the per-article,
            ' per-serial balance is computed. The delete CTE runs even though nothing reads it,
            ' which clears this instance and refills it in one statement. The quantity is
            ' multiplied by tb_esist of the movement reason, and a reason missing from tabcaum
            ' gives 0.
            Dim strWhere As String = FiltriStampaMatricole(lstParam, "mma_matric", strDaMatr, strAMatr, strDatIni, strDatFin, nDaMagaz, nAMagaz, strDaCodart, strACodart,
                                                           nDaFase, nAFase, lDaConto, lAConto, strTipork, strSerie, nCausale, nGruppo, nSotGru, nCodmarcIni, nCodmarcFin,
                                                           strCodcfam, nQualeMatr, strQuery, {strClasLiv1, strClasLiv2, strClasLiv3, strClasLiv4, strClasLiv5}, strCodart, strConto,
                                                           nCodlsar, nCodlsel)
            ' svuota l'istanza e la riempie in un solo comando; quantita' con il segno della causale, saldo per articolo e matricola
            EseguiSQL("WITH canc AS (DELETE FROM " & strTabella & " WHERE instid = $1), " &
                "mov AS (SELECT x.codditt, x.mma_tipork, x.mma_anno, x.mma_serie, x.mma_numdoc, x.mma_riga, x.mma_matric, " &
                "mm.mm_codart, mm.mm_fase, t.tm_tipork, t.tm_serie, t.tm_datdoc, t.tm_magaz, t.tm_conto, t.tm_causale, " &
                "COALESCE(a.ar_descr, '') AS ar_descr, a.ar_gruppo, a.ar_sotgru, a.ar_codmarc, a.ar_codcfam, " &
                "a.ar_clasliv1, a.ar_clasliv2, a.ar_clasliv3, a.ar_clasliv4, a.ar_clasliv5, " &
                "x.mma_quant * COALESCE(c.tb_esist, 0) AS qta " &
                "FROM movmatr x " &
                "JOIN movmag mm ON mm.codditt = x.codditt AND mm.mm_tipork = x.mma_tipork AND mm.mm_anno = x.mma_anno AND mm.mm_serie = x.mma_serie AND mm.mm_numdoc = x.mma_numdoc AND mm.mm_riga = x.mma_riga " &
                "JOIN testmag t ON t.codditt = x.codditt AND t.tm_tipork = x.mma_tipork AND t.tm_anno = x.mma_anno AND t.tm_serie = x.mma_serie AND t.tm_numdoc = x.mma_numdoc " &
                "LEFT JOIN artico a ON a.codditt = x.codditt AND a.ar_codart = mm.mm_codart " &
                "LEFT JOIN tabcaum c ON c.tb_codcaum = t.tm_causale " &
                "WHERE x.codditt = $2), " &
                "mov_saldo AS (SELECT mov.*, SUM(qta) OVER (PARTITION BY mm_codart, mma_matric) AS saldo FROM mov) " &
                "INSERT INTO " & strTabella & " (instid, codditt, st_codart, st_descr, st_fase, st_matric, st_magaz, st_datdoc, st_tipork, st_anno, st_serie, " &
                "st_numdoc, st_riga, st_conto, st_causale, st_quant, st_saldo) " &
                "SELECT $1, codditt, mm_codart, ar_descr, mm_fase, mma_matric, tm_magaz, tm_datdoc, mma_tipork, mma_anno, mma_serie, " &
                "mma_numdoc, mma_riga, tm_conto, tm_causale, qta, saldo FROM mov_saldo WHERE true" & strWhere &
                " ORDER BY mm_codart, mma_matric, tm_datdoc, mma_numdoc, mma_riga",
                lstParam.ToArray)
            ' Reaching this line means the statement ran; True does not say whether any rows were
            ' inserted.
            Return True
        Catch ex As Exception
            ' Errors from the table check, the filters or the statement all leave through this
            ' wrapping, so the caller never sees a False return.
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' riempie la tabella di stampa strTTStMats (istanza lIITTStMats) con i movimenti dei lotti che rispettano i filtri;
    ' l'intervallo da/a matricola si applica al codice lotto (alo_lottox)
    Public Function RiempiTTStMats(ByVal strDitta As String, ByVal strTTStMats As String, ByVal lIITTStMats As Integer, ByVal strDaMatr As String, ByVal strAMatr As String,
                                   ByVal strDatIni As String, ByVal strDatFin As String, ByVal nDaMagaz As Integer, ByVal nAMagaz As Integer,
                                   ByVal strDaCodart As String, ByVal strACodart As String, ByVal nDaFase As Integer, ByVal nAFase As Integer,
                                   ByVal lDaConto As Integer, ByVal lAConto As Integer, ByVal strTipork As String, ByVal strSerie As String, ByVal nCausale As Integer,
                                   ByVal nGruppo As Integer, ByVal nSotGru As Integer, ByVal nCodmarcIni As Integer, ByVal nCodmarcFin As Integer,
                                   ByVal strCodcfam As String, ByVal nQualeMatr As Integer, ByRef strError As String, ByVal strQuery As String,
                                   Optional ByVal strClasLiv1 As String = "", Optional ByVal strClasLiv2 As String = "", Optional ByVal strClasLiv3 As String = "",
                                   Optional ByVal strClasLiv4 As String = "", Optional ByVal strClasLiv5 As String = "",
                                   Optional ByVal strCodart As String = "", Optional ByVal nCodlsar As Integer = 0, Optional ByVal strConto As String = "",
                                   Optional ByVal nCodlsel As Integer = 0) As Boolean
        Try
            ' As in RiempiTTStMatr, the error text is cleared here and failures are thrown.
            strError = ""
            Dim strTabella As String = TabellaStampa(strTTStMats)
            ' Same layout of parameters: $1 is the instance and $2 the company, so the first
            ' filter is $3.
            Dim lstParam As New List(Of Object) From {lIITTStMats, strDitta}
            ' The from/to range is compared with the lot text alo_lottox, which is '' for
            ' movements whose lot has no analotti row, so a lower bound leaves those movements
            ' out. Only movements with mm_lotto other than 0 are read. The balance is grouped by
            ' article and lot number, and the instance is cleared and refilled in one statement as
            ' for serial numbers.
            Dim strWhere As String = FiltriStampaMatricole(lstParam, "alo_lottox", strDaMatr, strAMatr, strDatIni, strDatFin, nDaMagaz, nAMagaz, strDaCodart, strACodart,
                                                           nDaFase, nAFase, lDaConto, lAConto, strTipork, strSerie, nCausale, nGruppo, nSotGru, nCodmarcIni, nCodmarcFin,
                                                           strCodcfam, nQualeMatr, strQuery, {strClasLiv1, strClasLiv2, strClasLiv3, strClasLiv4, strClasLiv5}, strCodart, strConto,
                                                           nCodlsar, nCodlsel)
            ' svuota l'istanza e la riempie in un solo comando; quantita' con il segno della causale, saldo per articolo e lotto
            EseguiSQL("WITH canc AS (DELETE FROM " & strTabella & " WHERE instid = $1), " &
                "mov AS (SELECT mm.codditt, mm.mm_tipork, mm.mm_anno, mm.mm_serie, mm.mm_numdoc, mm.mm_riga, mm.mm_lotto, COALESCE(l.alo_lottox, '') AS alo_lottox, " &
                "mm.mm_codart, mm.mm_fase, t.tm_tipork, t.tm_serie, t.tm_datdoc, t.tm_magaz, t.tm_conto, t.tm_causale, " &
                "COALESCE(a.ar_descr, '') AS ar_descr, a.ar_gruppo, a.ar_sotgru, a.ar_codmarc, a.ar_codcfam, " &
                "a.ar_clasliv1, a.ar_clasliv2, a.ar_clasliv3, a.ar_clasliv4, a.ar_clasliv5, " &
                "mm.mm_quant * COALESCE(c.tb_esist, 0) AS qta " &
                "FROM movmag mm " &
                "JOIN testmag t ON t.codditt = mm.codditt AND t.tm_tipork = mm.mm_tipork AND t.tm_anno = mm.mm_anno AND t.tm_serie = mm.mm_serie AND t.tm_numdoc = mm.mm_numdoc " &
                "LEFT JOIN analotti l ON l.codditt = mm.codditt AND l.alo_lotto = mm.mm_lotto AND l.alo_codart = mm.mm_codart " &
                "LEFT JOIN artico a ON a.codditt = mm.codditt AND a.ar_codart = mm.mm_codart " &
                "LEFT JOIN tabcaum c ON c.tb_codcaum = t.tm_causale " &
                "WHERE mm.codditt = $2 AND mm.mm_lotto <> 0), " &
                "mov_saldo AS (SELECT mov.*, SUM(qta) OVER (PARTITION BY mm_codart, mm_lotto) AS saldo FROM mov) " &
                "INSERT INTO " & strTabella & " (instid, codditt, st_codart, st_descr, st_fase, st_lotto, st_lottox, st_magaz, st_datdoc, st_tipork, st_anno, st_serie, " &
                "st_numdoc, st_riga, st_conto, st_causale, st_quant, st_saldo) " &
                "SELECT $1, codditt, mm_codart, ar_descr, mm_fase, mm_lotto, alo_lottox, tm_magaz, tm_datdoc, mm_tipork, mm_anno, mm_serie, " &
                "mm_numdoc, mm_riga, tm_conto, tm_causale, qta, saldo FROM mov_saldo WHERE true" & strWhere &
                " ORDER BY mm_codart, alo_lottox, tm_datdoc, mm_numdoc, mm_riga",
                lstParam.ToArray)
            ' Reaching this line means the statement ran; True does not say whether any rows were
            ' inserted.
            Return True
        Catch ex As Exception
            ' Exceptions are rethrown through GestError in the same way as in the other methods of
            ' the class.
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

End Class
