''' <summary>
''' Strato dati delle promozioni (tipi tessera, contratti, limiti d'uso, omaggi, liste articoli)
''' e dei passi CRM di CLELBMENU (attivita' automatiche, lead fittizio, relazioni tra operatori).
''' </summary>
Partial Public Class CLDLBMENU

#Region "Promozioni"
    ' colonne di TABREPR piu' quelle calcolate che le entity scrivono e leggono sulle promozioni caricate:
    ' xx_nagente 1 = agente 1 quando la promozione non viene da un agente
    Private Const SQL_PROMO As String = "SELECT r.*, 0 AS xx_contratto, 0 AS xx_agente, 1 AS xx_nagente, 0 AS xx_nprclie, 0 AS xx_npromo, -1 AS backcolor_row FROM tabrepr r "

    ' promozioni del tipo tessera; senza filtri (argomenti omessi) tutte quelle del tipo.
    ' lCodrere/lCodstab > 0: solo le promozioni di quel reparto/negozio o di tutti (0);
    ' bSoloValide: solo quelle valide alla data (giorno della settimana compreso) e all'ora.
    ' Il tipo -1 non esiste: torna la tabella vuota con tutte le colonne
    Public Overridable Function CaricaPromoDaTipoTessera(ByVal strDitta As String, ByVal lCodrett As Integer, Optional ByVal lCodrere As Integer = 0, Optional ByVal lCodstab As Integer = 0, Optional ByVal bSoloValide As Boolean = False, Optional ByVal dtData As Date = Nothing, Optional ByVal dOra As Decimal = 0, Optional ByRef dttOut As DataTable = Nothing) As Boolean
        Try
            Dim lstWhere As New List(Of String) From {"r.codditt = $1", "t.trp_codrett = $2"}
            Dim lstParam As New List(Of Object) From {strDitta, lCodrett}
            FiltriPromo(lstWhere, lstParam, lCodrere, lCodstab, bSoloValide, dtData, dOra)
            dttOut = LeggiTabella(SQL_PROMO & "JOIN tessrepr t ON t.codditt = r.codditt AND t.trp_codrepr = r.tb_codrepr WHERE " &
                                  String.Join(" AND ", lstWhere) & " ORDER BY r.tb_codrepr", lstParam.ToArray)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' promozioni assegnate al cliente (derivate da un premio), valide alla data e all'ora
    Public Overridable Function CaricaPromoSpecificheCliente(ByVal strDitta As String, ByVal lConto As Integer, ByVal lCodrere As Integer, ByVal dtData As Date, ByVal dOra As Decimal, ByRef dttOut As DataTable) As Boolean
        Try
            Dim lstWhere As New List(Of String) From {"r.codditt = $1", "c.crp_conto = $2"}
            Dim lstParam As New List(Of Object) From {strDitta, lConto}
            FiltriPromo(lstWhere, lstParam, lCodrere, 0, True, dtData, dOra)
            dttOut = LeggiTabella(SQL_PROMO & "JOIN clierepr c ON c.codditt = r.codditt AND c.crp_codrepr = r.tb_codrepr WHERE " &
                                  String.Join(" AND ", lstWhere) & " ORDER BY r.tb_codrepr", lstParam.ToArray)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    Private Sub FiltriPromo(ByVal lstWhere As List(Of String), ByVal lstParam As List(Of Object), ByVal lCodrere As Integer, ByVal lCodstab As Integer, ByVal bSoloValide As Boolean, ByVal dtData As Date, ByVal dOra As Decimal)
        If lCodrere > 0 Then
            lstParam.Add(lCodrere)
            lstWhere.Add("r.tb_codrere IN (0, $" & lstParam.Count & ")")
        End If
        If lCodstab > 0 Then
            lstParam.Add(lCodstab)
            lstWhere.Add("r.tb_codstab IN (0, $" & lstParam.Count & ")")
        End If
        If Not bSoloValide Then Return
        lstParam.Add(dtData.Date)
        Dim strData As String = "$" & lstParam.Count & "::date"
        lstWhere.Add("r.tb_datini::date <= " & strData & " AND r.tb_datfin::date >= " & strData)
        lstWhere.Add("(CASE EXTRACT(ISODOW FROM " & strData & ") WHEN 1 THEN r.tb_fllun WHEN 2 THEN r.tb_flmar WHEN 3 THEN r.tb_flmer " &
                     "WHEN 4 THEN r.tb_flgio WHEN 5 THEN r.tb_flven WHEN 6 THEN r.tb_flsab ELSE r.tb_fldom END) = 'S'")
        lstParam.Add(dOra)
        lstWhere.Add("r.tb_orini <= $" & lstParam.Count & " AND r.tb_orfin >= $" & lstParam.Count)
    End Sub

    ' il tipo tessera (riga di TABRETT); 0 e' il tipo generico, per tutti; nessuna riga se manca
    Public Overridable Function CaricaTipoTesseraDaTessera(ByVal strDitta As String, ByVal lCodrett As Integer, ByRef dttOut As DataTable) As Boolean
        Try
            dttOut = LeggiTabella("SELECT * FROM tabrett WHERE codditt = $1 AND tb_codrett = $2", strDitta, lCodrett)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' contratti (tessere) del cliente per la destinazione (o per tutte) validi alla data; dOra non conta:
    ' un contratto vale per giornate intere. ct_codrett e' il tipo tessera
    Public Overridable Function CaricaContrattiCliente(ByVal strDitta As String, ByVal lConto As Integer, ByVal lCoddest As Integer, ByVal dtData As Date, ByVal dOra As Decimal) As DataTable
        Try
            Return LeggiTabella("SELECT c.*, COALESCE(t.tb_desrett, '') AS tb_desrett FROM contratti c " &
                                "LEFT JOIN tabrett t ON t.codditt = c.codditt AND t.tb_codrett = c.ct_codrett " &
                                "WHERE c.codditt = $1 AND c.ct_conto = $2 AND c.ct_coddest IN (0, $3) " &
                                "AND c.ct_datini::date <= $4::date AND c.ct_datfin::date >= $4::date ORDER BY c.ct_codcont",
                                strDitta, lConto, lCoddest, dtData.Date)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' contratti (tessere) dell'agente validi alla data
    Public Overridable Function CaricaContrattiAgente(ByVal strDitta As String, ByVal lAgente As Integer, ByVal dtData As Date, ByVal dOra As Decimal) As DataTable
        Try
            Return LeggiTabella("SELECT c.*, COALESCE(t.tb_desrett, '') AS tb_desrett FROM contratti c " &
                                "LEFT JOIN tabrett t ON t.codditt = c.codditt AND t.tb_codrett = c.ct_codrett " &
                                "WHERE c.codditt = $1 AND c.ct_codage = $2 " &
                                "AND c.ct_datini::date <= $3::date AND c.ct_datfin::date >= $3::date ORDER BY c.ct_codcont",
                                strDitta, lAgente, dtData.Date)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Usi passati della promozione: i documenti di magazzino con una riga che porta la promozione.
    ''' lConto &lt;&gt; 0: quelli del cliente in xx_nprclie e la tabella "C"+codice; lConto = 0: quelli di tutti
    ''' (limite complessivo, senza periodo) in xx_npromo e la tabella "P"+codice. Le tabelle (mm_codart, QUANT)
    ''' danno la quantita' gia' data di ciascun articolo omaggio. Il cliente anonimo non ha usi suoi:
    ''' una tabella "C" vuota, e la "P" solo se la promozione ha il limite complessivo.
    ''' </summary>
    Public Overridable Sub TrovaNumeroUsiPromo(ByVal dtrPromo As DataRow, ByVal dsPromoOmaggi As DataSet, ByVal lConto As Integer)
        Try
            Dim strDitta As String = NTSCStr(dtrPromo("codditt"))
            Dim lPromo As Integer = NTSCInt(dtrPromo("tb_codrepr"))
            Const strRighe As String = "m.codditt = t.codditt AND m.mm_tipork = t.tm_tipork AND m.mm_anno = t.tm_anno AND m.mm_serie = t.tm_serie AND m.mm_numdoc = t.tm_numdoc"
            Dim nUsi As Integer = NTSCInt(LeggiValore("SELECT COUNT(*) FROM testmag t WHERE t.codditt = $1 AND ($3 = 0 OR t.tm_conto = $3) " &
                                                      "AND EXISTS (SELECT 1 FROM movmag m WHERE " & strRighe & " AND $2 IN (m.mm_codrepr1, m.mm_codrepr2, " &
                                                      "m.mm_codrepr3, m.mm_codrepr4, m.mm_codrepr5, m.mm_codrepr6, m.mm_codrepr1out, m.mm_codrepr2out, " &
                                                      "m.mm_codrepr3out, m.mm_codrepr4out, m.mm_codrepr5out, m.mm_codrepr6out))",
                                                      strDitta, lPromo, lConto))
            Dim dttQuant As DataTable = LeggiTabella("SELECT m.mm_codart, SUM(m.mm_quant) AS ""QUANT"" FROM movmag m JOIN testmag t ON " & strRighe &
                                                     " WHERE m.codditt = $1 AND ($3 = 0 OR t.tm_conto = $3) AND $2 IN (m.mm_codrepr1out, m.mm_codrepr2out, " &
                                                     "m.mm_codrepr3out, m.mm_codrepr4out, m.mm_codrepr5out, m.mm_codrepr6out) GROUP BY m.mm_codart ORDER BY m.mm_codart",
                                                     strDitta, lPromo, lConto)
            If lConto <> 0 Then
                dtrPromo("xx_nprclie") = nUsi
                MettiTabellaOmaggi(dsPromoOmaggi, "C" & lPromo, dttQuant)
            Else
                If NTSCInt(dtrPromo("tb_npromo")) > 0 Then
                    dtrPromo("xx_npromo") = nUsi
                    MettiTabellaOmaggi(dsPromoOmaggi, "P" & lPromo, dttQuant)
                End If
                If NTSCInt(dtrPromo("tb_nprclie")) > 0 AndAlso Not dsPromoOmaggi.Tables.Contains("C" & lPromo) Then
                    MettiTabellaOmaggi(dsPromoOmaggi, "C" & lPromo, dttQuant.Clone)
                End If
            End If
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Sub

    Private Sub MettiTabellaOmaggi(ByVal ds As DataSet, ByVal strNome As String, ByVal dtt As DataTable)
        If ds.Tables.Contains(strNome) Then ds.Tables.Remove(strNome)
        dtt.TableName = strNome
        ds.Tables.Add(dtt)
    End Sub
#End Region

#Region "Omaggi e liste articoli"
    ' colonne delle due tabelle omaggi, nello stesso ordine (le entity copiano le righe per posizione)
    Private Const SQL_COLONNE_OMAGGIO As String = "0::numeric(18,6) AS xx_maxquant, 0 AS xx_codrepr, ''::varchar AS xx_desrepr, ''::varchar AS xx_tipo, 'N'::varchar AS xx_sel"

    ' un articolo per riga della lista omaggi; xx_quant e' la quantita' per ogni rilascio
    Public Overridable Function CaricaDatiOmaggioDaLista(ByVal strDitta As String, ByVal lLista As Integer, ByRef dttOut As DataTable) As Boolean
        Try
            dttOut = LeggiTabella("SELECT l.lsa_codart AS ar_codart, COALESCE(a.ar_descr, '') AS ar_descr, l.lsa_esist AS xx_quant, " & SQL_COLONNE_OMAGGIO &
                                  " FROM listsar l LEFT JOIN artico a ON a.codditt = l.codditt AND a.ar_codart = l.lsa_codart " &
                                  "WHERE l.codditt = $1 AND l.lsa_codlsar = $2 ORDER BY l.lsa_codart", strDitta, lLista)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' l'articolo omaggio come una riga (nessuna se non esiste); xx_quant la scrive il chiamante.
    ' bOpzione non cambia il risultato (i chiamanti passano False)
    Public Overridable Function CaricaDatiOmaggioDaArticolo(ByVal strDitta As String, ByVal strCodart As String, ByVal bOpzione As Boolean, ByRef dttOut As DataTable) As Boolean
        Try
            dttOut = LeggiTabella("SELECT a.ar_codart, a.ar_descr, 0::numeric(18,6) AS xx_quant, " & SQL_COLONNE_OMAGGIO &
                                  " FROM artico a WHERE a.codditt = $1 AND a.ar_codart = $2", strDitta, NTSCStr(strCodart))
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' articoli della lista, con la quantita' di ciascuno (lsa_esist)
    Public Overridable Function ArticoliInListaSelezionata(ByVal strDitta As String, ByVal lLista As Integer, ByRef dttOut As DataTable) As Boolean
        Try
            dttOut = LeggiTabella("SELECT lsa_codart, lsa_esist FROM listsar WHERE codditt = $1 AND lsa_codlsar = $2 ORDER BY lsa_codart", strDitta, lLista)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' True se nessun articolo e' scelto da tutte e due le promozioni
    Public Overridable Function ControllaPromoArticoli(ByVal strDitta As String, ByVal dtrPromo1 As DataRow, ByVal dtrPromo2 As DataRow) As Boolean
        Try
            Dim lstParam As New List(Of Object) From {strDitta}
            Dim strSQL As String = "SELECT EXISTS ((" & SqlArticoliPromo(dtrPromo1, lstParam) & ") INTERSECT (" & SqlArticoliPromo(dtrPromo2, lstParam) & "))"
            Return Not CBool(LeggiValore(strSQL, lstParam.ToArray))
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' True se le due promozioni possono stare insieme sull'articolo: non lo scelgono tutte e due
    Public Overridable Function ControllaPromoSingoloArticolo(ByVal strDitta As String, ByVal dtrPromo1 As DataRow, ByVal dtrPromo2 As DataRow, ByVal strCodart As String) As Boolean
        Try
            Dim lstParam As New List(Of Object) From {strDitta, NTSCStr(strCodart)}
            Dim strSQL As String = "SELECT $2::varchar IN (" & SqlArticoliPromo(dtrPromo1, lstParam) & ") AND $2::varchar IN (" & SqlArticoliPromo(dtrPromo2, lstParam) & ")"
            Return Not CBool(LeggiValore(strSQL, lstParam.ToArray))
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' codici articolo scelti dalla promozione, come il filtro delle righe nelle entity: l'articolo,
    ' altrimenti la lista, altrimenti gruppo/sottogruppo/famiglia degli articoli ($1 = ditta)
    Private Function SqlArticoliPromo(ByVal dtrPromo As DataRow, ByVal lstParam As List(Of Object)) As String
        If NTSCStr(dtrPromo("tb_codart")).Trim <> "" Then
            lstParam.Add(NTSCStr(dtrPromo("tb_codart")))
            Return "SELECT $" & lstParam.Count & "::varchar"
        End If
        If NTSCInt(dtrPromo("tb_codlsar")) <> 0 Then
            lstParam.Add(NTSCInt(dtrPromo("tb_codlsar")))
            Return "SELECT lsa_codart FROM listsar WHERE codditt = $1 AND lsa_codlsar = $" & lstParam.Count
        End If
        Dim strSQL As String = "SELECT ar_codart FROM artico WHERE codditt = $1"
        If NTSCInt(dtrPromo("tb_gruppo")) <> 0 Then
            lstParam.Add(NTSCInt(dtrPromo("tb_gruppo")))
            strSQL &= " AND ar_gruppo = $" & lstParam.Count
        End If
        If NTSCInt(dtrPromo("tb_sotgru")) <> 0 Then
            lstParam.Add(NTSCInt(dtrPromo("tb_sotgru")))
            strSQL &= " AND ar_sotgru = $" & lstParam.Count
        End If
        If NTSCStr(dtrPromo("tb_codcfam")).Trim <> "" Then
            lstParam.Add(NTSCStr(dtrPromo("tb_codcfam")))
            strSQL &= " AND ar_codcfam = $" & lstParam.Count
        End If
        Return strSQL
    End Function
#End Region

#Region "CRM"
    ' tipo attivita' di default per l'evento: "U" nuova opportunita', "C" cambio organizzazione,
    ' "S" cambio status commerciale; 0 se non c'e'
    Public Overridable Function RitornaTipoAttivitaDefault(ByVal strDitta As String, ByVal strEvento As String) As Integer
        Try
            Dim strFlag As String
            Select Case strEvento
                Case "U" : strFlag = "tb_defoppo"
                Case "C" : strFlag = "tb_deforga"
                Case "S" : strFlag = "tb_defstco"
                Case Else : Return 0
            End Select
            Return NTSCInt(LeggiValore("SELECT MIN(tb_codtaco) FROM tabtaco WHERE codditt = $1 AND " & strFlag & " = 'S'", strDitta))
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' inserisce le righe in CRACT; le colonne vuote (ca_progr compreso) prendono il default del database
    Public Overridable Function SalvaNuovaAttivita(ByVal dttAttivita As DataTable) As Boolean
        Try
            Dim lstColonne As List(Of String) = ColonneTabella("cract")
            For Each dtrAttivita As DataRow In dttAttivita.Rows
                If dtrAttivita.RowState = DataRowState.Deleted Then Continue For
                Dim lstCol As New List(Of String)
                Dim lstParam As New List(Of Object)
                For Each strCol As String In lstColonne
                    If Not dttAttivita.Columns.Contains(strCol) OrElse IsDBNull(dtrAttivita(strCol)) Then Continue For
                    lstCol.Add(strCol)
                    lstParam.Add(dtrAttivita(strCol))
                Next
                EseguiSQL("INSERT INTO cract (" & String.Join(", ", lstCol) & ") VALUES (" &
                          String.Join(", ", lstCol.Select(Function(c, i) "$" & (i + 1))) & ")", lstParam.ToArray)
            Next
            dttAttivita.AcceptChanges()
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' il lead -1 ("nessun lead") della ditta corrente, se manca
    Public Overridable Sub GeneraLeadFittizio()
        Try
            EseguiSQL("INSERT INTO leads (codditt, le_codlead) VALUES ($1, -1) ON CONFLICT DO NOTHING", NTSCStr(oApp.Ditta))
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Sub

    ' operatori con accesso al lead: opcr_opnome, opcr_crmvis
    Public Overridable Function TrovaAccessiLeadDaLead(ByVal strDitta As String, ByVal lLead As Integer) As DataTable
        Try
            Return LeggiTabella("SELECT opcr_opnome, opcr_crmvis FROM opercrm WHERE codditt = $1 AND opcr_codlead = $2 ORDER BY opcr_opnome", strDitta, lLead)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' operatori guest (og_coperat) delle organizzazioni dei lead a cui l'utente CRM ha accesso, di ogni ditta
    Public Overridable Function TrovaOperatoriGuestDaAccessiLead(ByVal strUtenteCRM As String) As DataTable
        Try
            Return LeggiTabella("SELECT DISTINCT o.og_coperat, a.opcr_crmvis FROM opercrm a " &
                                "JOIN organig o ON o.codditt = a.codditt AND o.og_codlead = a.opcr_codlead " &
                                "WHERE a.opcr_opnome = $1 AND o.og_coperat <> '' ORDER BY o.og_coperat, a.opcr_crmvis", NTSCStr(strUtenteCRM))
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' relazione tra due operatori, senza verso (i chiamanti passano l'ordine inverso l'uno dell'altro)
    Public Overridable Function CreaRelazione(ByVal strOperatore1 As String, ByVal strOperatore2 As String) As Boolean
        Try
            EseguiSQL("INSERT INTO relazioni (rl_opnome1, rl_opnome2) VALUES (LEAST($1::varchar, $2::varchar), GREATEST($1::varchar, $2::varchar)) ON CONFLICT DO NOTHING",
                      NTSCStr(strOperatore1), NTSCStr(strOperatore2))
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

End Class
