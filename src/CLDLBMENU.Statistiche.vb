Imports System.Text.RegularExpressions

''' <summary>
''' Strato dati: scenari e datawarehouse (statistiche), aggiornamento listini da ricarichi, lotti.
''' </summary>
Partial Public Class CLDLBMENU

#Region "Appoggio"
    ' mette la tabella nel DataSet (creato se manca) al posto di quella con lo stesso nome
    Private Sub StatMettiInDataSet(ByRef ds As DataSet, ByVal dttTab As DataTable, ByVal strNome As String)
        ' The DataSet is passed ByRef, so a caller may pass Nothing and get back the one created
        ' here. Every table load in this file goes through this method, so each result lands in
        ' the caller's DataSet under a fixed name.
        If ds Is Nothing Then ds = New DataSet
        ' DataTableCollection.Add throws on a duplicate name, so a table already stored under
        ' strNome is removed first. Reloading therefore replaces the old result instead of
        ' failing.
        If ds.Tables.Contains(strNome) Then ds.Tables.Remove(strNome)
        ' The name is set after the removal, so the new table never clashes with the old one.
        ' Callers find the result by this name. The table must not already belong to another
        ' DataSet, or Add throws.
        dttTab.TableName = strNome
        ds.Tables.Add(dttTab)
    End Sub

    ' righe di una definizione della statistica (strTabella, con la colonna strPrefisso_coddwim)
    Private Sub StatCaricaDefinizione(ByVal strTabella As String, ByVal strPrefisso As String, ByVal strOrdine As String, ByVal strDitta As String, ByVal lCoddwim As Integer, ByRef ds As DataSet)
        ' Only the firm and the statistic code are SQL parameters; the table name, prefix and
        ' ORDER BY text are joined into the SQL as given. For example, ("DWFILT", "df", "df_riga")
        ' reads dwfilt filtered on df_coddwim and stores the result as "DWFILT", which is the name
        ' CreaQuery looks for.
        Dim dttTab As DataTable = LeggiTabella("SELECT * FROM " & strTabella.ToLower & " WHERE codditt = $1 AND " & strPrefisso & "_coddwim = $2 ORDER BY " & strOrdine, strDitta, lCoddwim)
        StatMettiInDataSet(ds, dttTab, strTabella)
    End Sub

    ' storico: la versione piu' recente salvata fino alla data/ora indicata
    Private Sub StatCaricaStorico(ByVal strTabella As String, ByVal strPrefisso As String, ByVal strOrdine As String, ByVal strDitta As String, ByVal lCoddwim As Integer, ByVal strDataora As String, ByRef ds As DataSet)
        ' The versioned tables key each saved copy by <prefix>_coddwim and <prefix>_dataorasto.
        Dim strCod As String = strPrefisso & "_coddwim"
        Dim strSto As String = strPrefisso & "_dataorasto"
        ' The subquery picks the latest save time not after the requested one, and the outer query
        ' keeps every row with exactly that time, so one whole saved version comes back. With
        ' saves at 10:00 and 12:00 and a request for 11:00, the rows saved at 10:00 are returned.
        ' If nothing was saved by then, MAX is NULL, nothing equals it, and the table is empty but
        ' keeps its columns.
        Dim dttTab As DataTable = LeggiTabella("SELECT * FROM " & strTabella.ToLower & " WHERE codditt = $1 AND " & strCod & " = $2 AND " & strSto & " = " &
                                               "(SELECT MAX(" & strSto & ") FROM " & strTabella.ToLower & " WHERE codditt = $1 AND " & strCod & " = $2 AND " & strSto & " <= $3) ORDER BY " & strOrdine,
                                               strDitta, lCoddwim, NTSCDate(strDataora))
        StatMettiInDataSet(ds, dttTab, strTabella)
    End Sub

    ' colonne di dwarehe dello scenario: le dimensioni di TABDIME e le misure
    Private Function StatCampiScenario(ByVal nTipoScenario As Integer) As List(Of String)
        ' This is the list of real dwarehe columns, used to check every dimension name taken from
        ' TABDIME.
        Dim lstColonne As List(Of String) = ColonneTabella("dwarehe")
        ' TABDIME is read without a firm filter, so the dimensions of a scenario are the same for
        ' every firm. The names are lower-cased here because List.Contains compares them with
        ' case.
        Dim dttCampi As DataTable = LeggiTabella("SELECT DISTINCT lower(tb_campo) AS campo FROM tabdime WHERE tb_scenario = $1 ORDER BY 1", nTipoScenario)
        ' Names that are not dwarehe columns are dropped, so the list holds only real column
        ' names. This is what lets Analisi and CreaQuery, through StatControllaCampo, write these
        ' names into SQL text.
        Dim lstCampi As List(Of String) = dttCampi.Rows.Cast(Of DataRow).Select(Function(r) NTSCStr(r!campo).Trim).Where(Function(c) lstColonne.Contains(c)).ToList
        ' The two measures are always added at the end if no dimension already lists them. For
        ' example, dimensions dw_codart and dw_anno give dw_anno, dw_codart, dw_quant, dw_importo:
        ' the names come sorted by the query, then the measures follow.
        For Each strMisura As String In {"dw_quant", "dw_importo"}
            If Not lstCampi.Contains(strMisura) Then lstCampi.Add(strMisura)
        Next
        Return lstCampi
    End Function
#End Region

#Region "Scenari"
    ' scenari presenti nelle dimensioni: DataSet con la tabella TABDIME, colonna scenario
    Public Function GetScenari(ByRef ds As DataSet) As Boolean
        Try
            ' The list has no firm filter and is stored as "TABDIME", the same name GetTabdime
            ' uses. Loading one of the two into the same DataSet replaces the other.
            StatMettiInDataSet(ds, LeggiTabella("SELECT DISTINCT tb_scenario AS scenario FROM tabdime ORDER BY 1"), "TABDIME")
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' The code is converted with NTSCInt before the insert. The result is True when a row was
    ''' written; a failed insert, such as a duplicate code, reaches the Catch and is rethrown as
    ''' NTSException.
    ''' </summary>
    Public Function InsertTabscen(ByVal strCodscen As String, ByVal strDescr As String) As Boolean
        Try
            Return EseguiSQL("INSERT INTO tabscen (tb_codscen, tb_desscen) VALUES ($1, $2)", NTSCInt(strCodscen), NTSCStr(strDescr)) > 0
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' dimensioni dello scenario, con le colonne di lavoro xx_* (ordine, selezione, valore combo, visibilita' nel dettaglio)
    Public Function GetTabdime(ByVal nTipoScenario As Integer, ByRef ds As DataSet) As Boolean
        Try
            ' The xx_* columns are built in the query with starting values. CreaQuery later reads
            ' xx_selez ("S" means selected) and xx_order from these rows, so the user's choices
            ' must be written into this table before that call. xx_visdet starts as a copy of
            ' tb_visdim.
            Dim dttDime As DataTable = LeggiTabella("SELECT tb_scenario, tb_coddimd, tb_desdimd, tb_campo, tb_tipo, tb_gruppo, tb_visdim, " &
                                                    "''::varchar AS xx_order, 'N'::varchar AS xx_selez, ''::varchar AS xx_valcombo, tb_visdim AS xx_visdet " &
                                                    "FROM tabdime WHERE tb_scenario = $1 ORDER BY tb_coddimd", nTipoScenario)
            StatMettiInDataSet(ds, dttDime, "TABDIME")
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

#Region "Statistiche"
    ' query base dello scenario: le sue righe di dwarehe ($1 = ditta, $2 = scenario)
    Public Function Analisi(ByVal nTipoScenario As Integer) As String
        Try
            ' Only the SQL text is built here; nothing runs. Its $1 and $2 expect the firm and the
            ' scenario as the first two parameters, which is how CreaQuery starts its parameter
            ' list.
            Return "SELECT " & String.Join(", ", StatCampiScenario(nTipoScenario)) & " FROM dwarehe WHERE codditt = $1 AND dw_scenario = $2"
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' data (o nome di un parametro di dttPar che la contiene) in formato yyyy-MM-dd; "" e strErrore se non valida
    Public Function ConvertiInData(ByRef dttPar As DataTable, ByVal strData As String, ByRef strErrore As String) As String
        Try
            ' The error text is cleared first, so a valid date always returns with strErrore
            ' empty.
            strErrore = ""
            Dim strValore As String = NTSCStr(strData).Trim
            ' If the text is the name of a parameter in dttPar, the date is read from that
            ' parameter's value. Filters can therefore refer to a date held in the run parameters
            ' instead of holding it directly.
            If strValore <> "" AndAlso ControllaPresenzadttPar(dttPar, strValore) Then strValore = LeggidttPar(dttPar, strValore).Trim
            Dim dtData As Date
            ' The compact eight-digit yyyyMMdd form is tried first with the invariant culture, so
            ' it never depends on regional settings. Only text that is not in that form falls back
            ' to parsing with the current culture's formats.
            If Date.TryParseExact(strValore, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, dtData) OrElse
               Date.TryParse(strValore, CultureInfo.CurrentCulture, DateTimeStyles.None, dtData) Then
                ' The ISO form is what CreaQuery turns back into a Date with ParseExact and the
                ' same pattern.
                Return dtData.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            End If
            ' The message quotes the argument as received, not the value read from dttPar.
            strErrore = "Data non valida: |" & strData & "|"
            Return ""
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Costruisce ed esegue la statistica dalle tabelle di dsAggiorna (TABDIME con xx_selez/xx_order, DWFILT, DWCAMCAL):
    ''' strSQLV raggruppa per le dimensioni verticali e orizzontali (tb_gruppo H) con i campi calcolati,
    ''' strSQLH da' i valori distinti delle orizzontali. Il testo delle due query va in dttPar, i risultati
    ''' nelle tabelle DWAREHEV e DWAREHEH di dsDwarehe.
    ''' </summary>
    Public Function CreaQuery(ByVal dsAggiorna As DataSet, ByRef dsDwarehe As DataSet, ByRef dttPar As DataTable) As Boolean
        Try
            Dim strDitta As String = LeggidttPar(dttPar, "strDitta")
            Dim nScenario As Integer = NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
            ' Any value other than "N" limits the query to the dimensions whose xx_selez is "S".
            Dim bSoloSel As Boolean = LeggidttPar(dttPar, "strAlimSolofsel") <> "N"
            ' When this is non-zero, LIKE filters match the value anywhere in the field; when it
            ' is zero, they match it only at the start.
            Dim bLikeNonOttimistico As Boolean = NTSCInt(LeggidttPar(dttPar, "bLikeNonOttimistico")) <> 0
            ' This text is added at the end as a raw condition, in parentheses.
            Dim strSelwherem As String = LeggidttPar(dttPar, "strAlimSelwherem").Trim
            Dim dttDime As DataTable = dsAggiorna.Tables("TABDIME")
            ' This is the same column list Analisi builds, so every field accepted by
            ' StatControllaCampo is a column of the subquery named "an".
            Dim lstCampi As List(Of String) = StatCampiScenario(nScenario)
            ' The firm and the scenario fill $1 and $2 of the text from Analisi. Each filter then
            ' appends its value and uses lstParam.Count as its placeholder, so the first filter
            ' gets $3, the next $4, and so on.
            Dim lstParam As New List(Of Object) From {strDitta, nScenario}
            Dim lstVert As New List(Of String)
            Dim lstOriz As New List(Of String)
            Dim lstMisure As New List(Of String)
            Dim lstWhere As New List(Of String)

            ' dimensioni: le selezionate (o tutte), nell'ordine scelto
            Dim lstDime As List(Of DataRow) = dttDime.Rows.Cast(Of DataRow).Where(Function(r) Not bSoloSel OrElse NTSCStr(r!xx_selez) = "S").
                OrderBy(Function(r) NTSCInt(r!xx_order)).ThenBy(Function(r) NTSCInt(r!tb_coddimd)).ToList
            ' Dimensions are taken in xx_order order, then by code, and each field is used only
            ' once. tb_gruppo "H" puts a field among the horizontal (column) dimensions; any other
            ' value puts it among the vertical (row) dimensions.
            For Each dtrDime As DataRow In lstDime
                ' A field that is not in the scenario's dwarehe columns throws, which stops the
                ' whole statistic.
                Dim strCampo As String = StatControllaCampo(NTSCStr(dtrDime!tb_campo), lstCampi)
                If NTSCStr(dtrDime!tb_gruppo) = "H" Then
                    If Not lstOriz.Contains(strCampo) Then lstOriz.Add(strCampo)
                ElseIf Not lstVert.Contains(strCampo) Then
                    lstVert.Add(strCampo)
                End If
            Next

            ' campi calcolati
            If dsAggiorna.Tables.Contains("DWCAMCAL") Then
                ' Select with an empty filter returns the current rows sorted by dc_riga, so
                ' deleted rows are skipped and the measures keep the order the user set.
                For Each dtrCalc As DataRow In dsAggiorna.Tables("DWCAMCAL").Select("", "dc_riga")
                    Dim strFunz As String = NTSCStr(dtrCalc!dc_funzione).Trim.ToUpper
                    Dim strNome As String = NTSCStr(dtrCalc!dc_nome).Trim.ToLower
                    ' The function and the alias go into the SQL text, so only the five
                    ' aggregates, and aliases made of lower-case letters, digits and underscores
                    ' that do not start with a digit, are accepted. For example, " sum " with name
                    ' "Totale" on dw_importo gives SUM(dw_importo) AS totale.
                    If Not {"SUM", "COUNT", "AVG", "MIN", "MAX"}.Contains(strFunz) OrElse Not Regex.IsMatch(strNome, "^[a-z_][a-z0-9_]*$") Then
                        Throw New NTSException("Campo calcolato |" & NTSCStr(dtrCalc!dc_nome) & "| non valido")
                    End If
                    lstMisure.Add(strFunz & "(" & StatControllaCampo(NTSCStr(dtrCalc!dc_campo), lstCampi) & ") AS " & strNome)
                Next
            End If
            ' Without calculated fields, a row count is still added, so the grouped query always
            ' has at least one aggregate.
            If lstMisure.Count = 0 Then lstMisure.Add("COUNT(*) AS xx_righe")

            ' filtri: valori sempre come parametri
            If dsAggiorna.Tables.Contains("DWFILT") Then
                For Each dtrFilt As DataRow In dsAggiorna.Tables("DWFILT").Select("", "df_riga")
                    ' The lookup runs over the whole TABDIME table, not only the selected rows, so
                    ' a filter may use a dimension that is not displayed.
                    Dim dtrDime() As DataRow = dttDime.Select("tb_coddimd = " & NTSCInt(dtrFilt!df_coddimd))
                    If dtrDime.Length = 0 Then Throw New NTSException("Dimensione |" & NTSCStr(dtrFilt!df_coddimd) & "| del filtro non presente nello scenario")
                    Dim strCampo As String = StatControllaCampo(NTSCStr(dtrDime(0)!tb_campo), lstCampi)
                    Dim strOper As String = NTSCStr(dtrFilt!df_operat).Trim.ToUpper
                    Dim strValore As String = NTSCStr(dtrFilt!df_valore)
                    ' LIKE is handled apart, below; every other operator must be one of these
                    ' comparisons because it is written into the SQL.
                    If Not {"=", "<>", "<", "<=", ">", ">=", "LIKE"}.Contains(strOper) Then Throw New NTSException("Operatore |" & strOper & "| non valido")
                    If strOper = "LIKE" Then
                        ' For example, the value AB becomes "AB%" for a match at the start, or
                        ' "%AB%" when bLikeNonOttimistico is set.
                        lstParam.Add(If(bLikeNonOttimistico, "%" & strValore & "%", strValore & "%"))
                        ' The cast to text lets LIKE also work on numeric and date columns.
                        lstWhere.Add(strCampo & "::text LIKE $" & lstParam.Count)
                        Continue For
                    End If
                    ' The parameter is given the dimension's type: "D" a Date, "N" a Decimal,
                    ' anything else the text as written. The database then compares values of the
                    ' right type.
                    Select Case NTSCStr(dtrDime(0)!tb_tipo)
                        Case "D"
                            Dim strErr As String = ""
                            ' A date filter may hold a parameter name of dttPar as well as a
                            ' literal date; see ConvertiInData.
                            Dim strData As String = ConvertiInData(dttPar, strValore, strErr)
                            If strErr <> "" Then Throw New NTSException(strErr)
                            lstParam.Add(Date.ParseExact(strData, "yyyy-MM-dd", CultureInfo.InvariantCulture))
                        Case "N"
                            lstParam.Add(NTSCDec(strValore))
                        Case Else
                            lstParam.Add(strValore)
                    End Select
                    ' For example, dimension dw_anno of type "N" with ">=" and value "5" adds the
                    ' Decimal 5 to the parameters and, as the first filter, writes "dw_anno >=
                    ' $3".
                    lstWhere.Add(strCampo & " " & strOper & " $" & lstParam.Count)
                Next
            End If
            ' condizione aggiuntiva scritta nella definizione della statistica
            If strSelwherem <> "" Then lstWhere.Add("(" & strSelwherem & ")")

            ' Analisi runs again here and reads TABDIME once more. The filters apply to the
            ' columns of its subquery, named "an". Both queries below share this FROM and the same
            ' parameter list, so the placeholder numbers match in each.
            Dim strFrom As String = " FROM (" & Analisi(nScenario) & ") an" & If(lstWhere.Count > 0, " WHERE " & String.Join(" AND ", lstWhere), "")
            Dim lstGruppo As List(Of String) = lstVert.Concat(lstOriz).ToList
            ' Grouping is by the vertical dimensions, then the horizontal ones. With no dimension,
            ' there is no GROUP BY, and the query returns one row of totals.
            Dim strSQLV As String = "SELECT " & String.Join(", ", lstGruppo.Concat(lstMisure)) & strFrom
            If lstGruppo.Count > 0 Then strSQLV &= " GROUP BY " & String.Join(", ", lstGruppo) & " ORDER BY " & String.Join(", ", lstGruppo)
            Dim strSQLH As String = ""
            ' This query gives the distinct values of the horizontal dimensions, presumably the
            ' column headers of the grid. Without horizontal dimensions, the text stays empty.
            If lstOriz.Count > 0 Then strSQLH = "SELECT DISTINCT " & String.Join(", ", lstOriz) & strFrom & " ORDER BY " & String.Join(", ", lstOriz)

            ' Both texts are stored in dttPar for the caller; strSQLH may be empty.
            CreaRigadttPar(dttPar, "strSQLV", strSQLV, "R")
            CreaRigadttPar(dttPar, "strSQLH", strSQLH, "R")
            ' dsDwarehe is created here if it was Nothing, which the Remove call further down
            ' depends on.
            StatMettiInDataSet(dsDwarehe, LeggiTabella(strSQLV, lstParam.ToArray), "DWAREHEV")
            If strSQLH <> "" Then
                StatMettiInDataSet(dsDwarehe, LeggiTabella(strSQLH, lstParam.ToArray), "DWAREHEH")
            ElseIf dsDwarehe.Tables.Contains("DWAREHEH") Then
                dsDwarehe.Tables.Remove("DWAREHEH")
            End If
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' il campo deve essere una colonna della query base dello scenario
    Private Function StatControllaCampo(ByVal strCampo As String, ByVal lstCampi As List(Of String)) As String
        ' The name is trimmed and lower-cased before the check, and this form is returned and used
        ' in the SQL, so "DW_ANNO " in a definition becomes dw_anno.
        strCampo = strCampo.Trim.ToLower
        If Not lstCampi.Contains(strCampo) Then Throw New NTSException("Campo |" & strCampo & "| non presente nel datawarehouse dello scenario")
        Return strCampo
    End Function
#End Region

#Region "Definizioni datawarehouse"
    ' testata della statistica (lCoddwim 0 = tutte, nTipoScenario 0 = ogni scenario; bSoloCod: solo codice, descrizione e scenario)
    Public Function GetTabdwim(ByVal strDitta As String, ByVal lCoddwim As Integer, ByVal nTipoScenario As Integer, ByVal bSoloCod As Boolean, ByRef ds As DataSet) As Boolean
        Try
            Dim strCampi As String = If(bSoloCod, "tb_coddwim, tb_deswim, tb_dwscenario", "*")
            ' 0 turns off each filter. For example, lCoddwim 0 with scenario 3 returns every
            ' statistic of scenario 3 for the firm.
            StatMettiInDataSet(ds, LeggiTabella("SELECT " & strCampi & " FROM tabdwim WHERE codditt = $1 AND ($2 = 0 OR tb_coddwim = $2) AND ($3 = 0 OR tb_dwscenario = $3) ORDER BY tb_coddwim",
                                                strDitta, lCoddwim, nTipoScenario), "TABDWIM")
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    Public Function GetDwselect(ByVal strDitta As String, ByVal lCoddwim As Integer, ByRef ds As DataSet) As Boolean
        Try
            ' The rows come in the user's dimension order, then by dimension code.
            StatCaricaDefinizione("DWSELECT", "ds", "ds_order, ds_coddimd", strDitta, lCoddwim, ds)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    Public Function CaricaFiltri(ByVal strDitta As String, ByVal lCoddwim As Integer, ByRef ds As DataSet) As Boolean
        Try
            ' The table is stored as "DWFILT", the name CreaQuery reads its filters from.
            StatCaricaDefinizione("DWFILT", "df", "df_riga", strDitta, lCoddwim, ds)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    Public Function CaricaCalc(ByVal strDitta As String, ByVal lCoddwim As Integer, ByRef ds As DataSet) As Boolean
        Try
            ' The table is stored as "DWCAMCAL", the name CreaQuery reads its calculated fields
            ' from.
            StatCaricaDefinizione("DWCAMCAL", "dc", "dc_riga", strDitta, lCoddwim, ds)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    Public Function GetDwselvis(ByVal strDitta As String, ByVal lCoddwim As Integer, ByRef ds As DataSet) As Boolean
        Try
            StatCaricaDefinizione("DWSELVIS", "dsv", "dsv_coddimd", strDitta, lCoddwim, ds)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' cruscotto della statistica; bNonApplicaFiltro: quelli di tutte le statistiche della ditta
    Public Function GetDwcrus(ByVal strDitta As String, ByVal lCoddwim As Integer, ByVal bNonApplicaFiltro As Boolean, ByRef ds As DataSet) As Boolean
        Try
            ' $2 is a boolean: when it is True, the test on the statistic code is skipped and the
            ' rows of every statistic of the firm come back, ordered by statistic and row.
            StatMettiInDataSet(ds, LeggiTabella("SELECT * FROM dwcrus WHERE codditt = $1 AND ($2 OR dcr_coddwim = $3) ORDER BY dcr_coddwim, dcr_riga",
                                                strDitta, bNonApplicaFiltro, lCoddwim), "DWCRUS")
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    Public Function GetDwlayoute(ByVal strDitta As String, ByVal lCoddwim As Integer, ByRef ds As DataSet) As Boolean
        Try
            ' The rows are ordered by the same column they are filtered on.
            StatCaricaDefinizione("DWLAYOUTE", "dle", "dle_coddwim", strDitta, lCoddwim, ds)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' tipi di anagrafiche esterne (strTipo "" = tutti)
    Public Function GetTabaext(ByVal strDitta As String, ByVal strTipo As String, ByRef ds As DataSet) As Boolean
        Try
            ' An empty type turns off the filter on tb_tipaext.
            StatMettiInDataSet(ds, LeggiTabella("SELECT * FROM tabaext WHERE codditt = $1 AND ($2 = '' OR tb_tipaext = $2) ORDER BY tb_codaext",
                                                strDitta, NTSCStr(strTipo)), "TABAEXT")
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    Public Function GetDwimsto(ByVal strDitta As String, ByVal lCoddwim As Integer, ByVal strDataoraStoricoCarica As String, ByRef ds As DataSet) As Boolean
        Try
            ' This and the other *sto loaders below return the saved version of the matching
            ' definition table in force at strDataoraStoricoCarica, using the prefix of that
            ' table.
            StatCaricaStorico("DWIMSTO", "tb", "tb_coddwim", strDitta, lCoddwim, strDataoraStoricoCarica, ds)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    Public Function GetDwselsto(ByVal strDitta As String, ByVal lCoddwim As Integer, ByVal strDataoraStoricoCarica As String, ByRef ds As DataSet) As Boolean
        Try
            StatCaricaStorico("DWSELSTO", "ds", "ds_order, ds_coddimd", strDitta, lCoddwim, strDataoraStoricoCarica, ds)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    Public Function CaricaDwfilsto(ByVal strDitta As String, ByVal lCoddwim As Integer, ByVal strDataoraStoricoCarica As String, ByRef ds As DataSet) As Boolean
        Try
            StatCaricaStorico("DWFILSTO", "df", "df_riga", strDitta, lCoddwim, strDataoraStoricoCarica, ds)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    Public Function CaricaDwCamsto(ByVal strDitta As String, ByVal lCoddwim As Integer, ByVal strDataoraStoricoCarica As String, ByRef ds As DataSet) As Boolean
        Try
            StatCaricaStorico("DWCAMSTO", "dc", "dc_riga", strDitta, lCoddwim, strDataoraStoricoCarica, ds)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    Public Function GetDwsevsto(ByVal strDitta As String, ByVal lCoddwim As Integer, ByVal strDataoraStoricoCarica As String, ByRef ds As DataSet) As Boolean
        Try
            StatCaricaStorico("DWSEVSTO", "dsv", "dsv_coddimd", strDitta, lCoddwim, strDataoraStoricoCarica, ds)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    Public Function GetDwlaysto(ByVal strDitta As String, ByVal lCoddwim As Integer, ByVal strDataoraStoricoCarica As String, ByRef ds As DataSet) As Boolean
        Try
            StatCaricaStorico("DWLAYSTO", "dle", "dle_coddwim", strDitta, lCoddwim, strDataoraStoricoCarica, ds)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

#Region "Aggiornamento listini"
    ' chiave del listino "generico" (senza cliente, destinazione e promozione) usata dalle query qui sotto:
    ' $1 ditta, $2 articolo, $3 valuta, $4 listino, $5 lavorazione, $6 fase
    Private Const STAT_LISTINO As String = "codditt = $1 AND lc_codart = $2 AND lc_codvalu = $3 AND lc_listino = $4 AND lc_codlavo = $5 AND lc_fase = $6 AND lc_conto = 0 AND lc_coddest = 0 AND lc_codtpro = 0"

    ' prezzo di partenza in vigore alla data: lc_prezzo, lc_perqta, lc_note nella prima riga
    Public Function SelezionaNuovoPrezzo(ByVal strDitta As String, ByVal strCodart As String, ByVal nCodvalu As Integer, ByVal strDtinvigore As String, ByVal nListino As Integer, ByVal nCodlavo As Integer, ByVal strUnmis As String, ByVal nFase As Integer, ByRef dttOut As DataTable) As Boolean
        Try
            ' The latest start date comes first, then the lowest quantity threshold, so the first
            ' row is the price in force at the date. The result is False when no row is in force;
            ' dttOut then still holds the empty table.
            dttOut = LeggiTabella("SELECT * FROM listini WHERE " & STAT_LISTINO & " AND lc_unmis = $7 AND lc_datagg <= $8 AND lc_datscad >= $8 ORDER BY lc_datagg DESC, lc_daquant",
                                  strDitta, strCodart, nCodvalu, nListino, nCodlavo, nFase, NTSCStr(strUnmis), NTSCDate(strDtinvigore))
            Return dttOut.Rows.Count > 0
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' righe del listino ancora in vigore alla data di validita' o dopo (lc_datagg, lc_progr)
    Public Function SelectLISTINIQ1(ByVal strDitta As String, ByVal strCodart As String, ByVal nCodvalu As Integer, ByVal strDatavalidita As String, ByVal nListino As Integer, ByVal nCodlavo As Integer, ByVal strUnmis As String, ByVal nFase As Integer, ByRef dttOut As DataTable) As Boolean
        Try
            ' This returns rows whose expiry is not before the date, that is, rows still valid
            ' then or starting later, in start order.
            dttOut = LeggiTabella("SELECT * FROM listini WHERE " & STAT_LISTINO & " AND lc_unmis = $7 AND lc_datscad >= $8 ORDER BY lc_datagg",
                                  strDitta, strCodart, nCodvalu, nListino, nCodlavo, nFase, NTSCStr(strUnmis), NTSCDate(strDatavalidita))
            Return dttOut.Rows.Count > 0
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' chiude la riga il giorno prima della nuova data di validita'
    Public Function UpdateLISTINIQ1(ByVal strDitta As String, ByVal strDatavalidita As String, ByVal lProgr As Integer) As Boolean
        Try
            ' The row is found only by firm and lc_progr. A validity date D sets the expiry to D
            ' minus one day, so the old row ends just before the new one starts. The result is
            ' True only if a row was updated.
            Return EseguiSQL("UPDATE listini SET lc_datscad = $2 WHERE codditt = $1 AND lc_progr = $3", strDitta, NTSCDate(strDatavalidita).AddDays(-1), lProgr) > 0
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' scadenza della nuova riga: il giorno prima del listino successivo, altrimenti 31/12/2099 (data breve)
    Public Function SelectLISTINIQ2(ByVal strDitta As String, ByVal strCodart As String, ByVal nCodlavo As Integer, ByVal lConto As Integer, ByVal nCodvalu As Integer, ByVal lCoddest As Integer, ByVal nListino As Integer, ByVal strDatavalidita As String, ByVal dDaquant As Decimal, ByVal strUnmis As String, ByVal nFase As Integer, ByVal nCodtpro As Integer) As String
        Try
            ' This looks for the earliest row with the full key (customer, destination, promotion,
            ' quantity threshold and unit included) that starts strictly after the new validity
            ' date.
            Dim oSucc As Object = LeggiValore("SELECT MIN(lc_datagg) FROM listini WHERE codditt = $1 AND lc_codart = $2 AND lc_codvalu = $3 AND lc_listino = $4 AND lc_codlavo = $5 AND lc_fase = $6 " &
                                              "AND lc_conto = $7 AND lc_coddest = $8 AND lc_codtpro = $9 AND lc_daquant = $10 AND lc_unmis = $11 AND lc_datagg > $12",
                                              strDitta, strCodart, nCodvalu, nListino, nCodlavo, nFase, lConto, lCoddest, nCodtpro, dDaquant, NTSCStr(strUnmis), NTSCDate(strDatavalidita))
            ' With no later row, MIN gives NULL and the expiry becomes the fixed far date. The
            ' result is a short date string in the current culture, which callers turn back into a
            ' date through NTSCDate.
            If oSucc Is Nothing OrElse IsDBNull(oSucc) Then Return IntSetDate("31/12/2099").ToShortDateString
            ' If the next row starts on day D, the new row ends on D minus one, so the two ranges
            ' never overlap.
            Return NTSCDate(oSucc).AddDays(-1).ToShortDateString
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' c'e' gia' una riga del listino che parte dalla data di validita' (l'unita' di misura non conta)
    Public Function ListinoGiaPresente(ByVal strDitta As String, ByVal strCodart As String, ByVal nCodlavo As Integer, ByVal lConto As Integer, ByVal nListino As Integer, ByVal nCodvalu As Integer, ByVal lCoddest As Integer, ByVal strDatavalidita As String, ByVal dDaquant As Decimal, ByVal nFase As Integer, ByVal nCodtpro As Integer) As Boolean
        Try
            ' Unlike SelectLISTINIQ2, lc_unmis is not part of the match. The result is True when
            ' the query returns a value.
            Return LeggiValore("SELECT 1 FROM listini WHERE codditt = $1 AND lc_codart = $2 AND lc_codvalu = $3 AND lc_listino = $4 AND lc_codlavo = $5 AND lc_fase = $6 " &
                               "AND lc_conto = $7 AND lc_coddest = $8 AND lc_codtpro = $9 AND lc_daquant = $10 AND lc_datagg = $11 LIMIT 1",
                               strDitta, strCodart, nCodvalu, nListino, nCodlavo, nFase, lConto, lCoddest, nCodtpro, dDaquant, NTSCDate(strDatavalidita)) IsNot Nothing
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    Public Function InsertLISTINI(ByVal strDitta As String, ByVal strCodart As String, ByVal nCodlavo As Integer, ByVal lConto As Integer, ByVal nCodvalu As Integer, ByVal lCoddest As Integer, ByVal nListino As Integer, ByVal strDatagg As String, ByVal strTipo As String, ByVal dPrezzo As Decimal, ByVal strDatscad As String, ByVal dDaquant As Decimal, ByVal dAquant As Decimal, ByVal dPerqta As Decimal, ByVal strUnmis As String, ByVal strNote As String, ByVal strNetto As String, ByVal nFase As Integer, ByVal nCodtpro As Integer) As Boolean
        Try
            ' The 19 values follow the column list in order; the dates pass through NTSCDate and
            ' the texts through NTSCStr.
            Return EseguiSQL("INSERT INTO listini (codditt, lc_codart, lc_codlavo, lc_conto, lc_codvalu, lc_coddest, lc_listino, lc_datagg, lc_tipo, lc_prezzo, lc_datscad, " &
                             "lc_daquant, lc_aquant, lc_perqta, lc_unmis, lc_note, lc_netto, lc_fase, lc_codtpro) VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17, $18, $19)",
                             strDitta, strCodart, nCodlavo, lConto, nCodvalu, lCoddest, nListino, NTSCDate(strDatagg), NTSCStr(strTipo), dPrezzo, NTSCDate(strDatscad),
                             dDaquant, dAquant, dPerqta, NTSCStr(strUnmis), NTSCStr(strNote), NTSCStr(strNetto), nFase, nCodtpro) > 0
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

#Region "Lotti"
    ' prossimo numero di lotto (alo_lotto) della ditta; cn non serve: ogni lettura apre la sua connessione
    Public Function LottoxCreaID(ByVal strDitta As String, ByRef lProgr As Integer, ByVal cn As System.Data.Common.DbConnection) As Boolean
        Try
            ' The next number is the firm's highest lot plus one, or 1 when the firm has no lots.
            ' The connection argument is not used.
            lProgr = NTSCInt(LeggiValore("SELECT COALESCE(MAX(alo_lotto), 0) + 1 FROM analotti WHERE codditt = $1", strDitta))
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' crea il lotto con un nuovo numero (lId) in analotti e in analottix; senza scadenza = 31/12/2099
    Public Function CreaAnalottiDaLottox(ByVal strDitta As String, ByVal strCodart As String, ByVal strDatdoc As String, ByVal strLottox As String, ByVal strStatoProv As String, ByRef lId As Integer, ByRef strErr As String, ByVal strDatProd As String, ByVal strDatScad As String) As Boolean
        Try
            strErr = ""
            ' A blank expiry becomes the fixed far date.
            Dim dtScad As Date = If(NTSCStr(strDatScad).Trim = "", IntSetDate("31/12/2099"), NTSCDate(strDatScad))
            ' A single statement does all the work. "nuovo" computes the next number; "ins" writes
            ' the analotti row and returns that number; "insx" writes the matching analottix row;
            ' the final SELECT returns the number. In PostgreSQL, a data-modifying WITH part runs
            ' even though the final SELECT does not read it. The document date goes into
            ' alo_dtcarbus.
            lId = NTSCInt(LeggiValore("WITH nuovo AS (SELECT COALESCE(MAX(alo_lotto), 0) + 1 AS id FROM analotti WHERE codditt = $1), " &
                                      "ins AS (INSERT INTO analotti (codditt, alo_lotto, alo_codart, alo_lottox, alo_dtcarbus, alo_dtprod, alo_dtscad, alo_statoprov) " &
                                      "SELECT $1, id, $2, $3, $4, $5, $6, $7 FROM nuovo RETURNING alo_lotto), " &
                                      "insx AS (INSERT INTO analottix (codditt, alo_lottox, alo_codart, alo_lotto) SELECT $1, $3, $2, alo_lotto FROM ins) " &
                                      "SELECT alo_lotto FROM ins",
                                      strDitta, strCodart, strLottox, NTSCDate(strDatdoc), NTSCDate(strDatProd), dtScad, NTSCStr(strStatoProv)))
            ' The result is True when a number came back; a failed insert reaches the Catch
            ' instead.
            Return lId <> 0
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' crea il lotto lProgr del piano nTablo: prodotto e caricato il giorno del documento, scadenza strDatScad
    Public Function CreaAnalottiDaLottoxDoc(ByVal strDitta As String, ByVal strCodart As String, ByVal strDatdoc As String, ByVal strLottox As String, ByVal strDatScad As String, ByVal nTablo As Integer, ByVal lProgr As Integer, ByVal strStatoProv As String) As Boolean
        Try
            ' A blank expiry becomes the fixed far date, as in CreaAnalottiDaLottox.
            Dim dtScad As Date = If(NTSCStr(strDatScad).Trim = "", IntSetDate("31/12/2099"), NTSCDate(strDatScad))
            ' Here the lot number is the caller's lProgr, not computed. The document date fills
            ' both the load date and the production date ($5 twice), and nTablo goes into
            ' alo_codtlox. The analottix row is built from the columns the first insert returns.
            Return EseguiSQL("WITH ins AS (INSERT INTO analotti (codditt, alo_lotto, alo_codart, alo_lottox, alo_dtcarbus, alo_dtprod, alo_dtscad, alo_statoprov, alo_codtlox) " &
                             "VALUES ($1, $2, $3, $4, $5, $5, $6, $7, $8) RETURNING codditt, alo_lottox, alo_codart, alo_lotto) " &
                             "INSERT INTO analottix (codditt, alo_lottox, alo_codart, alo_lotto) SELECT codditt, alo_lottox, alo_codart, alo_lotto FROM ins",
                             strDitta, lProgr, strCodart, strLottox, NTSCDate(strDatdoc), dtScad, NTSCStr(strStatoProv), nTablo) > 0
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' prossimo progressivo dei codici lotto che iniziano con il prefisso (le 5 cifre che lo seguono)
    Public Function CreaAnalottiDaLottoxDoc_GetProgr(ByVal strDitta As String, ByVal strPrefisso As String) As Integer
        Try
            ' Only codes whose next five characters after the prefix are all digits count. For
            ' example, with prefix LT, the codes LT00007 and LT00012A give 7 and 12, LT12 is
            ' ignored, and the result is 13; with no match, it is 1. left() compares the prefix
            ' literally, with no wildcards.
            Return NTSCInt(LeggiValore("SELECT COALESCE(MAX(substr(alo_lottox, length($2) + 1, 5)::integer), 0) + 1 FROM analotti " &
                                       "WHERE codditt = $1 AND left(alo_lottox, length($2)) = $2 AND substr(alo_lottox, length($2) + 1, 5) ~ '^[0-9]{5}$'",
                                       strDitta, NTSCStr(strPrefisso)))
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

End Class
