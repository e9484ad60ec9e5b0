Imports Npgsql

''' <summary>
''' Strato dati delle liste di prelievo (TESTPIC/MOVPIC) e dei numeri di commessa.
''' Il documento (TESTMAG) e' legato alla lista dalla colonna tm_idpick.
''' </summary>
Partial Public Class CLDLBMENU

#Region "Liste di prelievo"
    ' testate gia' presenti per l'id di picking
    Public Overridable Function CreaPickingControllaEsiste(ByVal strDitta As String, ByVal lIdpick As Integer, ByRef dttOut As DataTable) As Boolean
        Try
            ' True is returned even when nothing is found; the caller decides from the row count
            ' of dttOut whether the list already exists.
            dttOut = LeggiTabella("SELECT tp_idpick, tp_rigapick FROM testpic WHERE codditt = $1 AND tp_idpick = $2", strDitta, lIdpick)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' cancella righe e testate della lista, in una transazione
    Public Overridable Function CreaPickingCancellaVecchio(ByVal strDitta As String, ByVal lIdpick As Integer) As Boolean
        Try
            ' Rows in movpic are deleted before their headers in testpic, both filtered by the
            ' same company and pick id.
            EseguiInTransazione({"DELETE FROM movpic WHERE codditt = $1 AND mp_idpick = $2",
                                 "DELETE FROM testpic WHERE codditt = $1 AND tp_idpick = $2"}, strDitta, lIdpick)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' la lista esistente diventa un groupage: le sue testate e righe scalano di un posto (tp_rigapick/mp_rigapick + 1)
    ' per lasciare il posto 0 al documento che si aggiunge
    Public Overridable Function CraePickingGroupage(ByVal strDitta As String, ByVal lIdpick As Integer) As Boolean
        ' Example for headers at 0 and 1: the first UPDATE turns them into -1 and -2, and the
        ' second into 1 and 2, so no intermediate value collides with an existing one. The same
        ' two steps are then repeated on movpic.
        Try
            ' in due passi (prima negativi) per non urtare la chiave primaria
            EseguiInTransazione({"UPDATE testpic SET tp_rigapick = -(tp_rigapick + 1), tp_tiporkp = 'G' WHERE codditt = $1 AND tp_idpick = $2",
                                 "UPDATE testpic SET tp_rigapick = -tp_rigapick WHERE codditt = $1 AND tp_idpick = $2 AND tp_rigapick < 0",
                                 "UPDATE movpic SET mp_rigapick = -(mp_rigapick + 1) WHERE codditt = $1 AND mp_idpick = $2",
                                 "UPDATE movpic SET mp_rigapick = -mp_rigapick WHERE codditt = $1 AND mp_idpick = $2 AND mp_rigapick < 0"}, strDitta, lIdpick)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' testata del documento con la descrizione del vettore
    Public Overridable Function CreaPickingLeggiNota(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttOut As DataTable) As Boolean
        Try
            ' The LEFT JOIN keeps the header when the carrier code has no match in tabvett;
            ' tb_desvett is then NULL. The carrier is matched by code alone, without a company
            ' filter.
            dttOut = LeggiTabella("SELECT t.tm_magaz, t.tm_coddest, t.tm_conto, t.tm_datdoc, t.tm_conto2, t.tm_riferim, t.tm_vettor, " &
                                  "t.tm_aspetto, t.tm_totcoll, t.tm_peso, t.tm_pesonetto, t.tm_note, v.tb_desvett " &
                                  "FROM testmag t LEFT JOIN tabvett v ON v.tb_codvett = t.tm_vettor " &
                                  "WHERE t.codditt = $1 AND t.tm_tipork = $2 AND t.tm_anno = $3 AND t.tm_serie = $4 AND t.tm_numdoc = $5",
                                  strDitta, strTipork, nAnno, strSerie, lNumdoc)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' righe del documento con i dati dell'articolo; mm_tctaglia/mm_tcindtagl (taglia) partono vuote e il chiamante le scrive
    Public Overridable Function CreaPickingLeggiRigheNota(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttOut As DataTable) As Boolean
        Try
            ' The loop yields m.mm_quant01 up to m.mm_quant24, each followed by ", ". That
            ' trailing separator is what lets the next fragment start directly with m.mm_lotto.
            Dim strTaglie As String = ""
            For nTaglia As Integer = 1 To 24
                strTaglie &= "m.mm_quant" & nTaglia.ToString("00") & ", "
            Next
            ' The two constant columns are cast to varchar and smallint so the returned table
            ' already has typed columns the caller can write into. The LEFT JOIN keeps rows whose
            ' article is missing from artico, with the ar_* columns NULL.
            dttOut = LeggiTabella("SELECT m.mm_tipork, m.mm_anno, m.mm_serie, m.mm_numdoc, m.mm_riga, m.mm_codart, m.mm_descr, m.mm_desint, " &
                                  "m.mm_unmis, m.mm_ump, m.mm_colli, m.mm_quant, " & strTaglie &
                                  "m.mm_lotto, m.mm_matric, m.mm_stasino, m.mm_note, m.mm_fase, m.mm_ubicaz, m.mm_commeca, " &
                                  "' '::varchar AS mm_tctaglia, 0::smallint AS mm_tcindtagl, " &
                                  "a.ar_codtagl, a.ar_gesubic, a.ar_ubicaz, a.ar_gestmatr, a.ar_geslotti, a.ar_unmis2, a.ar_conver, a.ar_confez2, a.ar_qtacon2 " &
                                  "FROM movmag m LEFT JOIN artico a ON a.codditt = m.codditt AND a.ar_codart = m.mm_codart " &
                                  "WHERE m.codditt = $1 AND m.mm_tipork = $2 AND m.mm_anno = $3 AND m.mm_serie = $4 AND m.mm_numdoc = $5 " &
                                  "ORDER BY m.mm_riga",
                                  strDitta, strTipork, nAnno, strSerie, lNumdoc)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' codici a barre dell'articolo in quella unita' di misura ("" = qualsiasi); il primo e' quello usato
    Public Overridable Function CreaPickingGetFirstBarcode(ByVal strDitta As String, ByVal strCodart As String, ByVal strUnmis As String, ByRef dttOut As DataTable) As Boolean
        Try
            ' When the unit is '' the first half of the OR matches every unit. Sorting by bc_code
            ' makes the lowest code the first row.
            dttOut = LeggiTabella("SELECT bc_code, bc_codart, bc_fase, bc_unmis, bc_quant FROM barcode " &
                                  "WHERE codditt = $1 AND bc_codart = $2 AND ($3 = '' OR bc_unmis = $3) ORDER BY bc_code",
                                  strDitta, strCodart, NTSCStr(strUnmis))
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' matricole di una riga del documento
    Public Overridable Function CreaPickingGetMatricole(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lRiga As Integer, ByRef dttOut As DataTable) As Boolean
        Try
            ' Serial numbers come back in mma_rigaa order for the single document row lRiga.
            dttOut = LeggiTabella("SELECT mma_matric, mma_quant FROM movmatr " &
                                  "WHERE codditt = $1 AND mma_tipork = $2 AND mma_anno = $3 AND mma_serie = $4 AND mma_numdoc = $5 AND mma_riga = $6 " &
                                  "ORDER BY mma_rigaa",
                                  strDitta, strTipork, nAnno, strSerie, lNumdoc, lRiga)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' lega il documento alla lista di prelievo
    Public Overridable Function CreaPickingAggIdpickNota(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lIdpick As Integer) As Boolean
        Try
            ' The pick id is the last argument, so it binds to $6, while the five document key
            ' values take $1 to $5.
            EseguiSQL("UPDATE testmag SET tm_idpick = $6 WHERE codditt = $1 AND tm_tipork = $2 AND tm_anno = $3 AND tm_serie = $4 AND tm_numdoc = $5",
                      strDitta, strTipork, nAnno, strSerie, lNumdoc, lIdpick)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' inserisce le righe nuove di testata e righe della lista, in una transazione
    Public Overridable Function CreaPickingSalvaDati(ByVal strDitta As String, ByVal lIdpick As Integer, ByVal strOpnome As String, ByVal dttTestPic As DataTable, ByVal dttMovPic As DataTable) As Boolean
        Try
            ' A dedicated connection and transaction cover both tables, and Commit is reached only
            ' when every insert into testpic and movpic has run. Disposing an uncommitted Npgsql
            ' transaction rolls it back, so an exception leaves neither table changed.
            Using dbConn As NpgsqlConnection = ApriConnessione()
                Using dbTrans As NpgsqlTransaction = dbConn.BeginTransaction()
                    ' Headers are inserted before rows.
                    PickInserisciNuove(dbConn, "testpic", dttTestPic)
                    PickInserisciNuove(dbConn, "movpic", dttMovPic)
                    dbTrans.Commit()
                End Using
            End Using
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' codici a barre di tutti gli articoli dei documenti legati alla lista (tm_idpick)
    Public Overridable Function CreaPickingGetAllBarcode(ByVal strDitta As String, ByVal lIdpick As Integer, ByRef dttOut As DataTable) As Boolean
        Try
            ' The IN subquery collects the articles of every movmag row whose document header
            ' carries this tm_idpick, and an article found in several documents still lists each
            ' barcode once. Output is grouped by article, then by code.
            dttOut = LeggiTabella("SELECT b.bc_code, b.bc_codart, b.bc_fase, b.bc_unmis, b.bc_quant FROM barcode b " &
                                  "WHERE b.codditt = $1 AND b.bc_codart IN (SELECT m.mm_codart FROM movmag m JOIN testmag t " &
                                  "ON t.codditt = m.codditt AND t.tm_tipork = m.mm_tipork AND t.tm_anno = m.mm_anno AND t.tm_serie = m.mm_serie AND t.tm_numdoc = m.mm_numdoc " &
                                  "WHERE t.codditt = $1 AND t.tm_idpick = $2) " &
                                  "ORDER BY b.bc_codart, b.bc_code",
                                  strDitta, lIdpick)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function


    ' INSERT delle righe Added; le colonne sono quelle della tabella (da GetTableStructure)
    Private Sub PickInserisciNuove(ByVal dbConn As NpgsqlConnection, ByVal strTabella As String, ByVal dtt As DataTable)
        ' Only the columns present both in the database table and in the DataTable are used, in
        ' the table's own order; extra DataTable columns are ignored.
        Dim lstColonne As List(Of String) = ColonneTabella(strTabella).Where(Function(c) dtt.Columns.Contains(c)).ToList
        ' Placeholders are numbered by position. For columns codditt, tp_idpick and tp_rigapick
        ' the text is INSERT INTO testpic (codditt, tp_idpick, tp_rigapick) VALUES ($1, $2, $3).
        Dim strSQL As String = "INSERT INTO " & strTabella & " (" & String.Join(", ", lstColonne) & ") VALUES (" &
            String.Join(", ", lstColonne.Select(Function(c, i) "$" & (i + 1))) & ")"
        For Each dtrRiga As DataRow In dtt.Rows
            ' Unchanged, modified or deleted rows are skipped, so rows already saved are never
            ' inserted twice.
            If dtrRiga.RowState <> DataRowState.Added Then Continue For
            ' One statement per row, on the connection passed by the caller, with values taken in
            ' the same column order as the placeholders.
            EseguiSQLSu(dbConn, strSQL, lstColonne.Select(Function(c) dtrRiga(c)).ToArray)
        Next
    End Sub
#End Region

#Region "Commesse"
    ' budget della commessa: una testata per commessa, creata una volta sola
    Public Overridable Function GeneraNumcommeca_CreaBudget(ByVal strDitta As String, ByVal lCommeca As Integer) As Boolean
        Try
            ' The header is copied from commess. A missing commessa inserts nothing and still
            ' returns True, and ON CONFLICT DO NOTHING skips an insert that would violate a unique
            ' constraint, so repeated calls leave the existing budget header as it is. now() is
            ' the database time.
            EseguiSQL("INSERT INTO budcomm (codditt, bdc_commeca, bdc_descr, bdc_datcrea) " &
                      "SELECT codditt, co_comme, co_descr1, now() FROM commess WHERE codditt = $1 AND co_comme = $2 " &
                      "ON CONFLICT DO NOTHING",
                      strDitta, lCommeca)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

End Class
