''' <summary>
''' Scenari e statistiche del datawarehouse, aggiornamento listini da ricarichi, contabilita' analitica duplice, lotti.
''' </summary>
Public Class StatisticheTests
    Inherits TestDb

    ''' <summary>
    ''' Passes the shared database fixture unchanged to the TestDb base constructor.
    ''' </summary>
    Public Sub New(ByVal oFixture As DbFixture)
        MyBase.New(oFixture)
    End Sub

#Region "Appoggio"
    ''' <summary>
    ''' Adds one option row to impostazioni with positional values, so the values must follow the
    ''' table's column order. An empty ditta gives an option that is not tied to a company, as the
    ''' BSDWQVDA options below use. The tests then see these options come back as defaults: for
    ''' example, GestJoinMov = -1 shows up as bGestJoinMov = -1 in the parameter table.
    ''' </summary>
    Private Sub Opzione(ByVal strDitta As String, ByVal strProgramma As String, ByVal strChiave As String, ByVal strValore As String)
        oDb.Esegui("INSERT INTO impostazioni VALUES ($1, $2, 'OPZIONI', '.', $3, $4)", strDitta, strProgramma, strChiave, strValore)
    End Sub

    ''' <summary>
    ''' Builds a parameter table from name/value pairs, each stored with type "V". The array must
    ''' have an even length, or reading i + 1 on the last item runs past the end. The table starts
    ''' as Nothing, so the first CreaRigadttPar call has to create it. With no pairs at all, Nothing
    ''' is returned.
    ''' </summary>
    Private Function Par(ByVal oMenu As CLELBMENU, ByVal ParamArray arNomeValore() As String) As DataTable
        Dim dttPar As DataTable = Nothing
        For i As Integer = 0 To arNomeValore.Length - 1 Step 2
            oMenu.oCldComm.CreaRigadttPar(dttPar, arNomeValore(i), arNomeValore(i + 1), "V")
        Next
        Return dttPar
    End Function

    ' statistica 10 dello scenario 1: per cliente (verticale) e anno (orizzontale), totale importo, dal 01/01/2025
    Private Sub SeminaStatistica()
        ' Scenario 1 has four dimensions: customer (dw_conto), article (dw_codart), year (dw_anno)
        ' and date (dw_datdoc). Scenario 2 has a single dimension, which lets the loaders show
        ' filtering by scenario. The last column becomes the default detail visibility checked in
        ' the datawarehouse test, where year (N) starts hidden.
        oDb.Esegui("INSERT INTO tabdime VALUES (1, 1, 'Cliente', 'dw_conto', 'N', ' ', 'S'), (1, 2, 'Articolo', 'dw_codart', 'S', ' ', 'S'), " &
                   "(1, 3, 'Anno', 'dw_anno', 'N', ' ', 'N'), (1, 4, 'Data', 'dw_datdoc', 'D', ' ', 'S'), (2, 1, 'Lead', 'dw_conto', 'N', ' ', 'S')")
        ' Statistic 10 of company PROVA on scenario 1 carries the condition dw_conto < 300.
        ' LeggiStatistica copies it into strAlimSelwherem, and it drops the customer-300 row from
        ' the results.
        oDb.Esegui("INSERT INTO tabdwim VALUES ('PROVA', 10, 'Vendite', 1, 'S', 'dw_conto < 300', 'N')")
        ' Only dimensions 1 and 3 are selected. Customer has order 1 on the vertical axis, and
        ' year has order 2 with the H flag, which makes it the horizontal axis (strSQLH).
        oDb.Esegui("INSERT INTO dwselect VALUES ('PROVA', 10, 1, 1, '', ' '), ('PROVA', 10, 3, 2, '', 'H')")
        ' Filter on dimension 4 (the date) with >= 01/01/2025, which excludes the row dated
        ' 2024-12-31.
        oDb.Esegui("INSERT INTO dwfilt VALUES ('PROVA', 10, 1, 4, '>=', '01/01/2025')")
        ' A single calculated field, totale = SUM(dw_importo), which becomes the measure column of
        ' the vertical query.
        oDb.Esegui("INSERT INTO dwcamcal VALUES ('PROVA', 10, 1, 'totale', 'SUM', 'dw_importo')")
        ' Traced for PROVA, scenario 1: customer 100 has 10 + 5 = 15 in 2025 and 7 in 2026, and
        ' customer 200 has 3 in 2025. The 99 from 2024 fails the date filter, customer 300 fails
        ' the condition, and the scenario 2 and ALTRA rows are outside the statistic. Analisi sees
        ' all six PROVA scenario 1 rows: 10 + 5 + 7 + 3 + 99 + 50 = 174.
        oDb.Esegui("INSERT INTO dwarehe (codditt, dw_scenario, dw_datdoc, dw_anno, dw_conto, dw_codart, dw_importo) VALUES " &
                   "('PROVA', 1, '2025-02-01', 2025, 100, 'A1', 10), ('PROVA', 1, '2025-05-01', 2025, 100, 'A2', 5), " &
                   "('PROVA', 1, '2026-01-10', 2026, 100, 'A1', 7), ('PROVA', 1, '2025-03-01', 2025, 200, 'A1', 3), " &
                   "('PROVA', 1, '2024-12-31', 2024, 200, 'A1', 99), ('PROVA', 1, '2025-03-01', 2025, 300, 'A1', 50), " &
                   "('PROVA', 2, '2025-03-01', 2025, 100, 'A1', 1000), ('ALTRA', 1, '2025-03-01', 2025, 100, 'A1', 500)")
    End Sub

    ''' <summary>
    ''' Flattens each row into one pipe-joined string through NTSCStr, in the table's row order, so
    ''' whole result sets can be compared as string arrays. Decimal cells may render with trailing
    ''' ",000000", which one test strips.
    ''' </summary>
    Private Function Righe(ByVal dtt As DataTable) As String()
        Return dtt.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(Function(o) NTSCStr(o)))).ToArray
    End Function

    ''' <summary>
    ''' Reads a single scalar through a fresh DAL and returns it as text. The tests compare a
    ''' missing value with an empty string.
    ''' </summary>
    Private Function Valore(ByVal strSQL As String) As String
        Return NTSCStr(NuovoDal().LeggiValore(strSQL))
    End Function

    ' conti della contabilita' analitica duplice: CG 1001 gestito, 1002 no; contropartite 5 (CA 7001) e 6 (nessun conto)
    Private Sub SeminaAnalitica()
        ' CG account 1001 is managed in the dual analytic accounting (an_flci = 'S') and 1002 is
        ' not. Both have period handling 'N', which the CA accounts are compared against.
        oDb.Esegui("INSERT INTO anagra (codditt, an_conto, an_flci, an_accperi) VALUES ('PROVA', 1001, 'S', 'N'), ('PROVA', 1002, ' ', 'N')")
        ' Link code 1 gives the two linking CA accounts. The opposite row of a dare posting goes
        ' to 9001, and the opposite row of an avere posting goes to 9002.
        oDb.Esegui("INSERT INTO tabpecx (codditt, tb_codpecx, tb_acontocoll, tb_dcontocoll) VALUES ('PROVA', 1, 9001, 9002)")
        ' Counter-entry 5 leads to CA account 7001. Counter-entry 6 has no CA account (0), which
        ' the write rejects.
        oDb.Esegui("INSERT INTO tabcove (codditt, tb_codcove, tb_concova) VALUES ('PROVA', 5, 7001), ('PROVA', 6, 0)")
        ' 7001 requires both a cost centre and an order. 9001 and 9002 require nothing. 7003 has
        ' period handling 'D', which differs from the 'N' of CG account 1001.
        oDb.Esegui("INSERT INTO anagca (codditt, ac_conto, ac_accperi, ac_richcena, ac_richcomm) VALUES ('PROVA', 7001, 'N', 'S', 'S'), " &
                   "('PROVA', 9001, 'N', 'N', 'N'), ('PROVA', 9002, 'N', 'N', 'N'), ('PROVA', 7003, 'D', 'N', 'N')")
    End Sub

    ''' <summary>
    ''' Gets the empty PRIANA2 structure as a DataTable. WriPriana2CG appends its rows to this
    ''' table, and the tests read them back from it.
    ''' </summary>
    Private Function TabellaPriana2(ByVal oMenu As CLELBMENU) As DataTable
        Dim dtt As DataTable = Nothing
        oMenu.oCldComm.GetTableStructure("PRIANA2", False, dtt)
        Return dtt
    End Function

    ' testata e riga del documento per i lotti
    Private Function Documento(ByVal dtData As Date, ByVal lConto As Integer, ByVal strTipork As String, ByVal nMagaz2 As Integer, ByVal strCodart As String, ByRef dtrC As DataRow) As DataRow
        Dim dttT As New DataTable
        dttT.Columns.Add("et_datdoc", GetType(Date))
        dttT.Columns.Add("et_conto", GetType(Integer))
        dttT.Rows.Add(dtData, lConto)
        Dim dttC As New DataTable
        dttC.Columns.Add("ec_tipork", GetType(String))
        dttC.Columns.Add("ec_magaz2", GetType(Integer))
        dttC.Columns.Add("ec_codart", GetType(String))
        dttC.Rows.Add(strTipork, nMagaz2, strCodart)
        dtrC = dttC.Rows(0)
        Return dttT.Rows(0)
    End Function
#End Region

#Region "Scenari"
    ''' <summary>
    ''' Four dimension rows span scenarios 1, 6 and 11, and scenario 1 appears twice, so TABSCEN
    ''' must get exactly one row per distinct scenario. Scenario 6 has no standard description and
    ''' comes out blank. The first call creates the DataSet (ds starts as Nothing) with TABSCEN as
    ''' its only table. The second call has to reread the existing rows, because creating them again
    ''' would hit a duplicate key.
    ''' </summary>
    <Fact>
    Public Sub CheckTabscen_TabellaVuotaCreataDagliScenariConDescrizioneStandard()
        oDb.Esegui("INSERT INTO tabdime (tb_scenario, tb_coddimd, tb_campo) VALUES (1, 1, 'dw_conto'), (1, 2, 'dw_anno'), (6, 1, 'dw_conto'), (11, 1, 'dw_conto')")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim ds As DataSet = Nothing

        Assert.True(oMenu.CheckTabscen(ds))
        Assert.Equal({"1|Ciclo attivo/passivo", "6|", "11|Scadenziario"}, Righe(ds.Tables("TABSCEN").Select("", "tb_codscen").CopyToDataTable))
        Assert.Equal(1, ds.Tables.Count)
        ' gia' popolata: riletta senza crearla di nuovo (altrimenti chiave duplicata)
        Assert.True(oMenu.CheckTabscen(ds))
        Assert.Equal(3, ds.Tables("TABSCEN").Rows.Count)
        ' Standard descriptions are looked up by scenario number. An unknown number such as 99
        ' gives an empty string, not an error.
        Assert.Equal("CRM Opportunità", oMenu.DescScenariStandard(3))
        Assert.Equal("", oMenu.DescScenariStandard(99))
    End Sub
#End Region

#Region "Statistiche"
    ''' <summary>
    ''' Only ditta and statistic code are passed in. LeggiStatistica writes every other parameter
    ''' back into the same dttPar, taking each value from TABDWIM, the options or a default, and
    ''' then runs both queries into dsDw.
    ''' </summary>
    <Fact>
    Public Sub LeggiStatistica_ParametriDefaultEQueryPerClienteEAnnoDalFiltroData()
        SeminaStatistica()
        Opzione("", "BSDWQVDA", "GestJoinMov", "-1")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim dttPar As DataTable = Par(oMenu, "strDitta", "PROVA", "lCoddwim", "10")
        Dim dsDw As New DataSet

        Assert.True(oMenu.LeggiStatistica(dttPar, dsDw))
        Dim oC As CLDLBMENU = oMenu.oCldComm
        ' nTipoScenario = 1 comes from the scenario of statistic 10, and the where condition comes
        ' from the same TABDWIM row.
        Assert.Equal("1", oC.LeggidttPar(dttPar, "nTipoScenario"))
        Assert.Equal("0", oC.LeggidttPar(dttPar, "bCellDblClick"))
        Assert.Equal("S", oC.LeggidttPar(dttPar, "strAlimSolofsel"))
        Assert.Equal("0", oC.LeggidttPar(dttPar, "bGestAnaextC"))
        Assert.Equal("dw_conto < 300", oC.LeggidttPar(dttPar, "strAlimSelwherem"))
        Assert.Equal("N", oC.LeggidttPar(dttPar, "strAlimMultid"))
        Assert.Equal("-1", oC.LeggidttPar(dttPar, "bGestJoinMov"))
        Assert.Equal("0", oC.LeggidttPar(dttPar, "bLikeNonOttimistico"))
        ' The vertical query groups on the selected dimensions in their order (customer, then
        ' year) and adds the calculated measure. The horizontal query gives the distinct values of
        ' the H dimension, which become the columns.
        Assert.StartsWith("SELECT dw_conto, dw_anno, SUM(dw_importo) AS totale FROM", oC.LeggidttPar(dttPar, "strSQLV"))
        Assert.StartsWith("SELECT DISTINCT dw_anno FROM", oC.LeggidttPar(dttPar, "strSQLH"))
        ' 2024 fuori dal filtro data, conto 300 escluso dalla condizione della statistica, altro scenario e altra ditta esclusi
        Assert.Equal({"100|2025|15", "100|2026|7", "200|2025|3"}, Righe(dsDw.Tables("DWAREHEV")).Select(Function(s) s.Replace(",000000", "")).ToArray)
        ' 2024 is missing from the horizontal values because the date filter applies to that query
        ' too.
        Assert.Equal({"2025", "2026"}, Righe(dsDw.Tables("DWAREHEH")))
    End Sub

    ''' <summary>
    ''' Without lCoddwim, or without strDitta, LeggiStatistica returns False before it reads
    ''' anything.
    ''' </summary>
    <Fact>
    Public Sub LeggiStatistica_SenzaParametriEssenzialiOStatisticaInesistenteFalse()
        SeminaStatistica()
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim dsDw As New DataSet
        Assert.False(oMenu.LeggiStatistica(Par(oMenu, "strDitta", "PROVA"), dsDw))
        Assert.False(oMenu.LeggiStatistica(Par(oMenu, "lCoddwim", "10"), dsDw))
        ' nessuna riga TABDWIM: le tabelle lette restano, la statistica non parte
        Dim dsAgg As DataSet = Nothing
        ' For an unknown statistic the loader still creates dsAgg with an empty TABDWIM, then
        ' stops before loading the dimensions. LeggiStatistica returns False and adds no table to
        ' dsDw.
        Assert.False(oMenu.CaricaDatatableDatawarehouse(dsAgg, Par(oMenu, "strDitta", "PROVA", "lCoddwim", "99")))
        Assert.Equal(0, dsAgg.Tables("TABDWIM").Rows.Count)
        Assert.False(dsAgg.Tables.Contains("TABDIME"))
        Assert.False(oMenu.LeggiStatistica(Par(oMenu, "strDitta", "PROVA", "lCoddwim", "99"), dsDw))
        Assert.Equal(0, dsDw.Tables.Count)
    End Sub

    ''' <summary>
    ''' The double-click flag (bCellDblClick = -1) overrides the passed strAlimSolofsel S and
    ''' bGestAnaextC -1 with N and 0. strDitta is not passed and is filled with the menu's current
    ''' company PROVA. bLikeNonOttimistico comes from the company-less option, and bGestJoinMov
    ''' falls back to 0 because no option for it exists. The DataSet is empty, and this still works
    ''' because every value that would come from TABDWIM is already in the parameters.
    ''' </summary>
    <Fact>
    Public Sub PopoladttParDefault_DoppioClickImponeAlimentazioneTotaleEDittaCorrente()
        Opzione("", "BSDWQVDA", "LikeNonOttimistico", "-1")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim oC As CLDLBMENU = oMenu.oCldComm
        Dim dttPar As DataTable = Par(oMenu, "nTipoScenario", "1", "bCellDblClick", "-1", "lCoddwim", "5", "strAlimSelwherem", "",
                                      "strAlimMultid", "N", "strAlimSolofsel", "S", "bGestAnaextC", "-1", "strSQLH", "SELECT 1")
        ' da sola, senza TABDWIM: bastano i parametri gia' presenti
        Assert.True(oMenu.PopoladttParDefault(New DataSet, dttPar))
        Assert.Equal("N", oC.LeggidttPar(dttPar, "strAlimSolofsel"))
        Assert.Equal("0", oC.LeggidttPar(dttPar, "bGestAnaextC"))
        Assert.Equal("PROVA", oC.LeggidttPar(dttPar, "strDitta"))
        Assert.Equal("-1", oC.LeggidttPar(dttPar, "bLikeNonOttimistico"))
        Assert.Equal("0", oC.LeggidttPar(dttPar, "bGestJoinMov"))
        ' strSQLV is not passed and comes out equal to the strSQLH value.
        Assert.Equal("SELECT 1", oC.LeggidttPar(dttPar, "strSQLV"))
        ' No row of the parameter table may remain in the Added state afterwards, including those
        ' created by Par and the defaults added here.
        Assert.Equal(0, dttPar.Select("", "", DataViewRowState.Added).Length)
        ' un valore da prendere dalla TABDWIM che manca: False
        Assert.False(oMenu.PopoladttParDefault(New DataSet, Par(oMenu, "strDitta", "PROVA")))
        ' When a value must come from TABDWIM and the DataSet holds no such table, the call
        ' returns False, both with only strDitta and with only scenario and statistic code.
        Assert.False(oMenu.PopoladttParDefault(New DataSet, Par(oMenu, "nTipoScenario", "1", "lCoddwim", "5")))
    End Sub

    ''' <summary>
    ''' The filter is moved to dimension 2 (article) with LIKE and value '2'. The three steps must
    ''' run in this order: load the definitions, fill the parameter defaults, then build and run the
    ''' queries.
    ''' </summary>
    <Fact>
    Public Sub CreaQuery_TutteLeDimensioniFiltroLikeECampiNonValidi()
        SeminaStatistica()
        oDb.Esegui("UPDATE dwfilt SET df_coddimd = 2, df_operat = 'LIKE', df_valore = '2'")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim oC As CLDLBMENU = oMenu.oCldComm
        Dim dttPar As DataTable = Par(oMenu, "strDitta", "PROVA", "lCoddwim", "10")
        Dim dsAgg As DataSet = Nothing
        Dim dsDw As DataSet = Nothing
        Assert.True(oMenu.CaricaDatatableDatawarehouse(dsAgg, dttPar))
        Assert.True(oMenu.PopoladttParDefault(dsAgg, dttPar))

        ' LIKE ottimistico: il valore e' l'inizio del campo, nessun articolo inizia con 2
        Assert.True(oMenu.CreaQuery(dsAgg, dsDw, dttPar))
        ' With the default LIKE the value is matched as a prefix, and neither A1 nor A2 starts
        ' with 2, so the vertical table is empty.
        Assert.Equal(0, dsDw.Tables("DWAREHEV").Rows.Count)
        ' non ottimistico (%2%) e tutte le dimensioni: prima quelle senza ordine (articolo, data), poi cliente; anno orizzontale
        oC.CreaRigadttPar(dttPar, "bLikeNonOttimistico", "-1", "V")
        ' With the non-optimistic LIKE the value matches anywhere (%2%), and strAlimSolofsel = N
        ' brings in every dimension of the scenario. The unordered dimensions, article and date,
        ' come before customer, and the H dimension, year, stays last.
        oC.CreaRigadttPar(dttPar, "strAlimSolofsel", "N", "V")
        Assert.True(oMenu.CreaQuery(dsAgg, dsDw, dttPar))
        Assert.StartsWith("SELECT dw_codart, dw_datdoc, dw_conto, dw_anno, SUM(dw_importo) AS totale", oC.LeggidttPar(dttPar, "strSQLV"))
        ' Only the A2 row of customer 100 (2025-05-01, amount 5) matches, so there is exactly one
        ' grouped row with totale 5.
        Dim dtr As DataRow = dsDw.Tables("DWAREHEV").Rows.Cast(Of DataRow).Single
        Assert.Equal("A2", NTSCStr(dtr!dw_codart))
        Assert.Equal(New Date(2025, 5, 1), CDate(dtr!dw_datdoc))
        Assert.Equal(5D, CDec(dtr!totale))

        ' funzione del campo calcolato e dimensione del filtro non ammesse
        dsAgg.Tables("DWCAMCAL").Rows(0)!dc_funzione = "DROP"
        ' A calculated-field function outside the accepted set, such as DROP, makes CreaQuery
        ' throw instead of building SQL. The function is then reset to MAX so the next check hits
        ' only the filter on dimension 9, which does not exist in TABDIME.
        Assert.Contains("non valido", Assert.Throws(Of NTSException)(Function() oMenu.CreaQuery(dsAgg, dsDw, dttPar)).Message)
        dsAgg.Tables("DWCAMCAL").Rows(0)!dc_funzione = "MAX"
        dsAgg.Tables("DWFILT").Rows(0)!df_coddimd = 9
        Assert.Contains("del filtro non presente", Assert.Throws(Of NTSException)(Function() oMenu.CreaQuery(dsAgg, dsDw, dttPar)).Message)
    End Sub

    ''' <summary>
    ''' Adds to scenario 1 a dimension whose field is not a dwarehe column. The base query of the
    ''' scenario lists only the dimension fields that are dwarehe columns, in alphabetical order,
    ''' followed by the measures dw_quant and dw_importo, with company and scenario as $1 and $2.
    ''' </summary>
    <Fact>
    Public Sub Analisi_QueryBaseDelloScenarioSulleRigheDellaDitta()
        SeminaStatistica()
        oDb.Esegui("INSERT INTO tabdime (tb_scenario, tb_coddimd, tb_campo) VALUES (1, 9, 'DW_CAMPOVECCHIO')")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim strSQL As String = oMenu.Analisi(1)
        ' solo le colonne del datawarehouse, piu' le misure
        Assert.Equal("SELECT dw_anno, dw_codart, dw_conto, dw_datdoc, dw_quant, dw_importo FROM dwarehe WHERE codditt = $1 AND dw_scenario = $2", strSQL)
        Dim dtt As DataTable = oMenu.oCldComm.LeggiTabella(strSQL, "PROVA", 1)
        ' The six PROVA scenario 1 rows come back regardless of the statistic's filters, and their
        ' amounts add up to 174.
        Assert.Equal(6, dtt.Rows.Count)
        Assert.Equal(174D, dtt.Rows.Cast(Of DataRow).Sum(Function(r) CDec(r!dw_importo)))
    End Sub

    ''' <summary>
    ''' Accepts yyyymmdd, dd/mm/yyyy, or the name of a parameter holding such a date, and always
    ''' returns yyyy-mm-dd. strErr starts as "x" to show that a valid conversion clears it. An
    ''' impossible date such as 31/02 returns an empty string, and the message wraps the input in
    ''' pipes.
    ''' </summary>
    <Fact>
    Public Sub ConvertiInData_FormatiNomeDiParametroEDataNonValida()
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim dttPar As DataTable = Par(oMenu, "dtInizio", "01/02/2025")
        Dim strErr As String = "x"
        Assert.Equal("2025-03-15", oMenu.ConvertiInData(dttPar, "20250315", strErr))
        Assert.Equal("", strErr)
        Assert.Equal("2025-03-15", oMenu.ConvertiInData(dttPar, "15/03/2025", strErr))
        Assert.Equal("2025-02-01", oMenu.ConvertiInData(dttPar, "dtInizio", strErr))
        Assert.Equal("", oMenu.ConvertiInData(dttPar, "31/02/2025", strErr))
        Assert.Equal("Data non valida: |31/02/2025|", strErr)
    End Sub
#End Region

#Region "Datawarehouse"
    ''' <summary>
    ''' Per-statistic detail visibility is set to N for dimension 2 and S for dimension 3. Dimension
    ''' 8 does not exist in TABDIME and must be ignored.
    ''' </summary>
    <Fact>
    Public Sub CaricaDatatableDatawarehouse_DimensioniSelezionateEVisibiliNelDettaglio()
        SeminaStatistica()
        oDb.Esegui("INSERT INTO dwselvis VALUES ('PROVA', 10, 2, 'N'), ('PROVA', 10, 3, 'S'), ('PROVA', 10, 8, 'N')")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim dsAgg As DataSet = Nothing
        Assert.True(oMenu.CaricaDatatableDatawarehouse(dsAgg, Par(oMenu, "strDitta", "PROVA", "lCoddwim", "10")))
        ' The loader fills the five tables in this order, and TABDIME is last because it is
        ' enriched from the others.
        Assert.Equal({"TABDWIM", "DWSELECT", "DWFILT", "DWCAMCAL", "TABDIME"}, dsAgg.Tables.Cast(Of DataTable).Select(Function(t) t.TableName).ToArray)
        Dim dttDime As DataTable = dsAgg.Tables("TABDIME")
        ' coddimd, gruppo, visdim, ordine, selezionata, valore combo, visibile nel dettaglio
        Dim Stato = Function() dttDime.Rows.Cast(Of DataRow).Select(Function(r) $"{r!tb_coddimd}{r!tb_gruppo}{r!xx_order}{r!xx_selez}{r!xx_visdet}").ToArray
        ' Each string is dimension code, group, order, selected flag and detail visibility, with a
        ' blank group shown as a space. Only 1 and 3 have an order, from DWSELECT. Dimension 3
        ' gets group H. Every dimension shows as selected, and detail visibility starts from the
        ' dimension's default: N for year, S for the rest.
        Assert.Equal({"1 1SS", "2 NS", "3H2SN", "4 NS"}, Stato())
        ' GetChanges returns Nothing, so the extra columns added to TABDIME leave no pending
        ' changes.
        Assert.Null(dttDime.GetChanges)

        Dim ds As DataSet = Nothing
        Assert.True(oMenu.GetDwselvis("PROVA", 10, ds))
        Assert.True(oMenu.AggiornaTabdimeVisDet(dttDime, ds.Tables("DWSELVIS")))
        ' The DWSELVIS rows override detail visibility, turning dimension 2 to N and dimension 3
        ' to S. Dimension 8 has no TABDIME row and changes nothing.
        Assert.Equal({"1 1SS", "2 NN", "3H2SS", "4 NS"}, Stato())
        ' senza impostazioni per dimensione: tutte tornano al default tb_visdim
        Assert.True(oMenu.GetDwselvis("PROVA", 11, ds))
        ' Statistic 11 has no DWSELVIS rows, so every dimension returns to its default.
        Assert.True(oMenu.AggiornaTabdimeVisDet(dttDime, ds.Tables("DWSELVIS")))
        Assert.Equal({"1 1SS", "2 NS", "3H2SN", "4 NS"}, Stato())
    End Sub

    ''' <summary>
    ''' Each loader reads only rows of company PROVA. Statistic 20 on scenario 2 and the ALTRA rows
    ''' are there to prove the filtering by statistic, scenario and company.
    ''' </summary>
    <Fact>
    Public Sub Caricatori_DefinizioniDellaStatisticaDellaDitta()
        SeminaStatistica()
        oDb.Esegui("INSERT INTO tabdwim VALUES ('PROVA', 20, 'Leads', 2, 'S', '', 'N'), ('ALTRA', 10, 'Altra', 1, 'S', '', 'N')")
        oDb.Esegui("INSERT INTO dwselvis VALUES ('PROVA', 10, 2, 'N'), ('PROVA', 20, 1, 'N')")
        oDb.Esegui("INSERT INTO dwcrus VALUES ('PROVA', 10, 1, 'Cruscotto A'), ('PROVA', 20, 1, 'Cruscotto B'), ('ALTRA', 10, 1, 'X')")
        oDb.Esegui("INSERT INTO dwlayoute VALUES ('PROVA', 10, '<layout/>')")
        oDb.Esegui("INSERT INTO tabaext VALUES ('PROVA', 1, 'Foto', 'A'), ('PROVA', 2, 'Schede', 'B')")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim ds As DataSet = Nothing

        ' With zeros for statistic and scenario, every PROVA statistic comes back and ALTRA's
        ' statistic 10 does not.
        Assert.True(oMenu.GetTabdwim("PROVA", 0, 0, False, ds))
        Assert.Equal({10, 20}, ds.Tables("TABDWIM").Rows.Cast(Of DataRow).Select(Function(r) CInt(r!tb_coddwim)).ToArray)
        Assert.True(oMenu.GetTabdwim("PROVA", 0, 2, True, ds))
        ' With scenario 2 and the True flag, only statistic 20 comes back, reduced to code,
        ' description and scenario.
        Assert.Equal({"20|Leads|2"}, Righe(ds.Tables("TABDWIM")))
        Assert.True(oMenu.GetDwselect("PROVA", 10, ds))
        Assert.Equal({1, 3}, ds.Tables("DWSELECT").Rows.Cast(Of DataRow).Select(Function(r) CInt(r!ds_coddimd)).ToArray)
        Assert.True(oMenu.CaricaFiltri("PROVA", 10, ds))
        Assert.Equal("01/01/2025", NTSCStr(ds.Tables("DWFILT").Rows(0)!df_valore))
        Assert.True(oMenu.CaricaCalc("PROVA", 10, ds))
        Assert.Equal("totale", NTSCStr(ds.Tables("DWCAMCAL").Rows(0)!dc_nome))
        Assert.True(oMenu.GetDwselvis("PROVA", 20, ds))
        Assert.Equal(1, CInt(ds.Tables("DWSELVIS").Rows.Cast(Of DataRow).Single!dsv_coddimd))
        ' With False, only the dashboards of statistic 10 come back. With True, every PROVA
        ' dashboard comes back, but none of ALTRA's.
        Assert.True(oMenu.GetDwcrus("PROVA", 10, False, ds))
        Assert.Equal({"Cruscotto A"}, ds.Tables("DWCRUS").Rows.Cast(Of DataRow).Select(Function(r) NTSCStr(r!dcr_descr)).ToArray)
        Assert.True(oMenu.GetDwcrus("PROVA", 10, True, ds))
        Assert.Equal({"Cruscotto A", "Cruscotto B"}, ds.Tables("DWCRUS").Rows.Cast(Of DataRow).Select(Function(r) NTSCStr(r!dcr_descr)).ToArray)
        Assert.True(oMenu.GetDwlayoute("PROVA", 10, ds))
        Assert.Equal("<layout/>", NTSCStr(ds.Tables("DWLAYOUTE").Rows(0)!dle_layout))
        ' The second argument filters the extended attachment types by their last column. An empty
        ' value returns all of them.
        Assert.True(oMenu.GetTabaext("PROVA", "B", ds))
        Assert.Equal({"Schede"}, ds.Tables("TABAEXT").Rows.Cast(Of DataRow).Select(Function(r) NTSCStr(r!tb_desaext)).ToArray)
        Assert.True(oMenu.GetTabaext("PROVA", "", ds))
        Assert.Equal(2, ds.Tables("TABAEXT").Rows.Count)
        Assert.True(oMenu.GetTabdime(2, ds))
        ' The dimensions of scenario 2 come back with the extra columns the loader adds after the
        ' seeded ones.
        Assert.Equal({"2|1|Lead|dw_conto|N| |S||N||S"}, Righe(ds.Tables("TABDIME")))
        ' ogni caricatore sostituisce la sua tabella nel DataSet
        Assert.Equal(9, ds.Tables.Count)
    End Sub

    ''' <summary>
    ''' Three versions are written to every history table, and each row is marked with its version
    ''' number. Loading as of 15/01/2025 12:00 must pick, in every table, the newest version that is
    ''' not after that moment, which is version 2 from 2025-01-01.
    ''' </summary>
    <Fact>
    Public Sub CaricatoriStorico_VersionePiuRecenteFinoAllaDataOra()
        Dim arVersioni() As String = {"2024-12-01 08:00", "2025-01-01 08:00", "2025-02-01 08:00"}
        For n As Integer = 1 To 3
            Dim dtVer As Date = Date.Parse(arVersioni(n - 1), CultureInfo.InvariantCulture)
            oDb.Esegui("INSERT INTO dwimsto (codditt, tb_coddwim, tb_dataorasto, tb_deswim) VALUES ('PROVA', 10, $1, $2)", dtVer, "V" & n)
            oDb.Esegui("INSERT INTO dwselsto (codditt, ds_coddwim, ds_dataorasto, ds_coddimd) VALUES ('PROVA', 10, $1, $2)", dtVer, n)
            oDb.Esegui("INSERT INTO dwfilsto (codditt, df_coddwim, df_dataorasto, df_riga, df_coddimd) VALUES ('PROVA', 10, $1, 1, $2)", dtVer, n)
            oDb.Esegui("INSERT INTO dwcamsto (codditt, dc_coddwim, dc_dataorasto, dc_riga, dc_nome) VALUES ('PROVA', 10, $1, 1, $2)", dtVer, "c" & n)
            oDb.Esegui("INSERT INTO dwsevsto (codditt, dsv_coddwim, dsv_dataorasto, dsv_coddimd) VALUES ('PROVA', 10, $1, $2)", dtVer, n)
            oDb.Esegui("INSERT INTO dwlaysto (codditt, dle_coddwim, dle_dataorasto, dle_layout) VALUES ('PROVA', 10, $1, $2)", dtVer, "L" & n)
        Next
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim ds As DataSet = Nothing
        Const QUANDO As String = "15/01/2025 12:00:00"

        Assert.True(oMenu.GetDwimsto("PROVA", 10, QUANDO, ds))
        Assert.True(oMenu.GetDwselsto("PROVA", 10, QUANDO, ds))
        Assert.True(oMenu.CaricaDwfilsto("PROVA", 10, QUANDO, ds))
        Assert.True(oMenu.CaricaDwcamsto("PROVA", 10, QUANDO, ds))
        Assert.True(oMenu.GetDwsevsto("PROVA", 10, QUANDO, ds))
        Assert.True(oMenu.GetDwlaysto("PROVA", 10, QUANDO, ds))
        Assert.Equal("V2", NTSCStr(ds.Tables("DWIMSTO").Rows.Cast(Of DataRow).Single!tb_deswim))
        Assert.Equal(2, CInt(ds.Tables("DWSELSTO").Rows.Cast(Of DataRow).Single!ds_coddimd))
        Assert.Equal(2, CInt(ds.Tables("DWFILSTO").Rows.Cast(Of DataRow).Single!df_coddimd))
        Assert.Equal("c2", NTSCStr(ds.Tables("DWCAMSTO").Rows.Cast(Of DataRow).Single!dc_nome))
        Assert.Equal(2, CInt(ds.Tables("DWSEVSTO").Rows.Cast(Of DataRow).Single!dsv_coddimd))
        Assert.Equal("L2", NTSCStr(ds.Tables("DWLAYSTO").Rows.Cast(Of DataRow).Single!dle_layout))
        ' prima della prima versione: nessuna riga
        Assert.True(oMenu.GetDwlaysto("PROVA", 10, "30/11/2024", ds))
        Assert.Equal(0, ds.Tables("DWLAYSTO").Rows.Count)
    End Sub

    ''' <summary>
    ''' The connection points at port 1 with a two-second timeout, so every loader fails to connect.
    ''' </summary>
    <Fact>
    Public Sub Caricatori_DatabaseNonRaggiungibileEccezioneOppureEventoEFalse()
        Dim oMenu As CLELBMENU = NuovoMenu()
        oMenu.oCldComm.strConnessione = "Host=127.0.0.1;Port=1;Database=nessuno;Username=x;Password=x;Timeout=2"
        Dim ds As DataSet = Nothing
        ' By default the failure surfaces as an NTSException.
        Assert.Throws(Of NTSException)(Function() oMenu.GetTabdwim("PROVA", 10, 0, False, ds))
        Dim lstMsg As New List(Of String)
        AddHandler oMenu.RemoteEvent, Sub(s As Object, ByRef e As NTSEventArgs) lstMsg.Add(e.Message)
        ' With GestErrorCallThrow off, each failing loader returns False and raises RemoteEvent
        ' once with a non-empty message, giving two messages for two calls. The flag is restored
        ' in Finally so a failed assertion cannot leave it off for the tests that follow.
        GestErrorCallThrow = False
        Try
            Assert.False(oMenu.GetDwimsto("PROVA", 10, "01/01/2025", ds))
            Assert.False(oMenu.GetTabdime(1, ds))
            Assert.Equal(2, lstMsg.Count)
            Assert.All(lstMsg, Sub(m) Assert.False(String.IsNullOrEmpty(m)))
        Finally
            GestErrorCallThrow = True
        End Try
    End Sub
#End Region

#Region "Listini"
    ''' <summary>
    ''' Markup table 1: price list 2 gets +25% rounded to 0.20, price list 3 gets +10% with no
    ''' rounding step, and price list 5 gets +25% rounded to 0.50. Price lists 4 and 6 are given no
    ''' markup, and the tests treat them as markup 0.
    ''' </summary>
    Private Sub SeminaListini()
        oDb.Esegui("INSERT INTO artico (codditt, ar_codart, ar_unmis) VALUES ('PROVA', 'ART1', 'PZ')")
        oDb.Esegui("INSERT INTO tabpdon (codditt, tb_codpdon, tb_rica_2, tb_arro_2, tb_rica_3, tb_rica_5, tb_arro_5) VALUES ('PROVA', 1, 25, 0.2, 10, 25, 0.5)")
    End Sub

    ''' <summary>
    ''' Price list 1 is the starting list, with price 10 for ART1 from 2025-01-01 and the note
    ''' "base".
    ''' </summary>
    Private Sub ListinoBase()
        oDb.Esegui("INSERT INTO listini (codditt, lc_codart, lc_listino, lc_unmis, lc_datagg, lc_datscad, lc_prezzo, lc_perqta, lc_note) VALUES " &
                   "('PROVA', 'ART1', 1, 'PZ', '2025-01-01', '2099-12-31', 10, 1, 'base')")
    End Sub

    ' listino: data inizio, scadenza, prezzo (piu' righe separate da ;)
    Private Function Listino(ByVal nListino As Integer) As String
        ' One string per row, ordered by start date: start, expiry, price with two decimals, unit
        ' and the net flag. Several rows are joined with ";". A price list with no rows gives an
        ' empty string.
        Return String.Join(";", NuovoDal().LeggiTabella("SELECT to_char(lc_datagg, 'DD/MM/YYYY') || ' ' || to_char(lc_datscad, 'DD/MM/YYYY') || ' ' || lc_prezzo::numeric(18,2) || ' ' || lc_unmis || ' ' || lc_netto " &
                                                        "FROM listini WHERE lc_listino = $1 ORDER BY lc_datagg", nListino).Rows.Cast(Of DataRow).Select(Function(r) NTSCStr(r(0))))
    End Function

    ''' <summary>
    ''' Price list 2 already has 11 from 01/01. Price list 3 already has a row starting on 01/03,
    ''' the same date as the update. Starting from price list 1 with markup table 1, price list 2
    ''' becomes 10 + 25% = 12.50, rounded up to the next 0.20 step, 12.60. Its old row is closed the
    ''' day before. Price list 3 keeps its 50 rather than the computed 11.
    ''' </summary>
    <Fact>
    Public Sub AggiornaListini_RicaricoArrotondamentoPerEccessoEListinoPrecedenteChiuso()
        SeminaListini()
        ListinoBase()
        oDb.Esegui("INSERT INTO listini (codditt, lc_codart, lc_listino, lc_unmis, lc_datagg, lc_datscad, lc_prezzo) VALUES " &
                   "('PROVA', 'ART1', 2, 'PZ', '2025-01-01', '2099-12-31', 11), ('PROVA', 'ART1', 3, 'PZ', '2025-03-01', '2099-12-31', 50)")
        Dim oMenu As CLELBMENU = NuovoMenu()

        Assert.True(oMenu.AggiornaListini("PROVA", "ART1", 0, "01/03/2025", 1, False, 0, "01/03/2025", 1, 0, 0))
        ' 10 + 25% = 12,50; passo 0,20 per eccesso = 12,60. Il vecchio listino 2 chiude il giorno prima
        Assert.Equal("01/01/2025 28/02/2025 11.00 PZ N;01/03/2025 31/12/2099 12.60 PZ N", Listino(2))
        ' gia' presente alla stessa data: non sovrascritto
        Assert.Equal("01/03/2025 31/12/2099 50.00 PZ N", Listino(3))
        ' ricarico 0: saltato; 12,50 gia' multiplo di 0,50
        Assert.Equal("", Listino(4))
        ' Price list 5 is 10 + 25% = 12.50, already a multiple of 0.50, so it is unchanged. Price
        ' list 4 (markup 0) and price list 6 get no rows.
        Assert.Equal("01/03/2025 31/12/2099 12.50 PZ N", Listino(5))
        Assert.Equal("", Listino(6))
        ' The new row copies the note of the starting row, and its quantity range is set from 0 to
        ' 9999999999.
        Dim dtr As DataRow = NuovoDal().LeggiTabella("SELECT * FROM listini WHERE lc_listino = 5").Rows(0)
        Assert.Equal("base", NTSCStr(dtr!lc_note))
        Assert.Equal(9999999999D, CDec(dtr!lc_aquant))
        Assert.Equal(0D, CDec(dtr!lc_daquant))
    End Sub

    ''' <summary>
    ''' Both options apply only to company PROVA. With "d", rounding goes down, so 12.50 becomes
    ''' 12.40 on the 0.20 step. With AggListinoConPercZero, a zero markup still updates a price list
    ''' that already has rows, copying the base price of 10. The two extra arguments set unit PZ and
    ''' net flag S on the new rows.
    ''' </summary>
    <Fact>
    Public Sub AggiornaListini_ArrotondamentoPerDifettoEPercentualeZeroCopiaIlPrezzo()
        SeminaListini()
        ListinoBase()
        Opzione("PROVA", "BSMGELAR", "TipoArrotondamento", "d")
        Opzione("PROVA", "BSMGELAR", "AggListinoConPercZero", "-1")
        oDb.Esegui("INSERT INTO listini (codditt, lc_codart, lc_listino, lc_unmis, lc_datagg, lc_datscad, lc_prezzo) VALUES " &
                   "('PROVA', 'ART1', 4, 'PZ', '2025-01-01', '2099-12-31', 8), ('PROVA', 'ART1', 3, 'PZ', '2025-06-01', '2099-12-31', 70)")
        Dim oMenu As CLELBMENU = NuovoMenu()

        Assert.True(oMenu.AggiornaListini("PROVA", "ART1", 0, "01/03/2025", 1, False, 0, "01/03/2025", 1, 0, 0, "PZ", "S"))
        ' Price list 2 had no earlier row, so it has only the new one.
        Assert.Equal("01/03/2025 31/12/2099 12.40 PZ S", Listino(2))
        ' scade il giorno prima del listino successivo gia' registrato
        Assert.Equal("01/03/2025 31/05/2025 11.00 PZ S;01/06/2025 31/12/2099 70.00 PZ N", Listino(3))
        ' ricarico 0 con listino esistente: il prezzo base copiato; senza listino esistente nulla
        Assert.Equal("01/01/2025 28/02/2025 8.00 PZ N;01/03/2025 31/12/2099 10.00 PZ S", Listino(4))
        ' Price list 6 has a zero markup and no existing row, so nothing is created even with the
        ' option on.
        Assert.Equal("", Listino(6))
    End Sub

    <Fact>
    Public Sub AggiornaListini_SenzaListinoDiPartenzaOTabellaRicarichi()
        SeminaListini()
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim lstMsg As New List(Of String)
        AddHandler oMenu.RemoteEvent, Sub(s As Object, ByRef e As NTSEventArgs) lstMsg.Add(e.Message)

        Assert.False(oMenu.AggiornaListini("PROVA", "ART1", 0, "01/03/2025", 1, False, 0, "01/03/2025", 1, 0, 0, "", "", False))
        ' With no starting price list and the last argument False, the call raises one RemoteEvent
        ' with this message, returns False and writes no rows.
        Assert.Equal({"Non trovato listino di partenza."}, lstMsg)
        Assert.Equal("0", Valore("SELECT count(*) FROM listini"))
        ' silenzioso (default): si ferma lo stesso, senza messaggio e senza listini a prezzo 0
        Assert.False(oMenu.AggiornaListini("PROVA", "ART1", 0, "01/03/2025", 1, False, 0, "01/03/2025", 1, 0, 0))
        ' The shorter call also returns False and writes nothing, but raises no further event.
        Assert.Single(lstMsg)
        Assert.Equal("0", Valore("SELECT count(*) FROM listini"))
        ' con il listino di partenza: tabella ricarichi o articolo inesistenti
        ListinoBase()
        ' Once the starting price list exists, an unknown markup table (9) or an unknown article
        ' makes the call throw.
        Assert.Throws(Of NTSException)(Function() oMenu.AggiornaListini("PROVA", "ART1", 0, "01/04/2025", 1, False, 0, "01/04/2025", 9, 0, 0))
        Assert.Throws(Of NTSException)(Function() oMenu.AggiornaListini("PROVA", "NONCE", 0, "01/04/2025", 1, False, 0, "01/04/2025", 1, 0, 0))
    End Sub

    <Fact>
    Public Sub RitornaListinoDaAnagraDestdiv_DestinazioneClienteONessuno()
        oDb.Esegui("INSERT INTO destdiv (codditt, dd_coddest, dd_conto, dd_listino) VALUES ('PROVA', 2, 100, 3), ('PROVA', 4, 100, 0), ('PROVA', 7, 200, 8)")
        oDb.Esegui("INSERT INTO anagra (codditt, an_conto, an_listino) VALUES ('PROVA', 100, 5)")
        Dim oMenu As CLELBMENU = NuovoMenu()
        ' A destination of the same customer takes priority with its own price list, even when
        ' that list is 0. A destination that belongs to another customer, or no destination at
        ' all, falls back to the customer's list. An unknown customer gives 0.
        Assert.Equal(3, oMenu.RitornaListinoDaAnagraDestdiv("PROVA", 100, 2))
        ' la destinazione c'e' con listino 0: resta 0
        Assert.Equal(0, oMenu.RitornaListinoDaAnagraDestdiv("PROVA", 100, 4))
        ' destinazione di un altro cliente, o nessuna: listino del cliente
        Assert.Equal(5, oMenu.RitornaListinoDaAnagraDestdiv("PROVA", 100, 7))
        Assert.Equal(5, oMenu.RitornaListinoDaAnagraDestdiv("PROVA", 100, 0))
        Assert.Equal(0, oMenu.RitornaListinoDaAnagraDestdiv("PROVA", 999, 0))
    End Sub
#End Region

#Region "Contabilita' analitica"
    ''' <summary>
    ''' Each accepted call appends two opposite rows that share one progressive number. The dare row
    ''' always gets rigarg 1, and each row's idrigacontrop holds the rigarg of the other. The main
    ''' row goes to the CA account of the counter-entry and carries centre, order, quantity and
    ''' amount. The linking row goes to the account of link code 1 with negated quantity and amount,
    ''' stores the positive values in the "da" columns, and keeps CG account 1001.
    ''' </summary>
    <Fact>
    Public Sub WriPriana2CG_CoppiaDiRigheOppostePerLaRigaDiPrimaNota_DueFirme()
        SeminaAnalitica()
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim dtt As DataTable = TabellaPriana2(oMenu)
        Dim strErr As String = "x"

        ' firma breve: sottocommessa " " e WBS 0
        Assert.True(oMenu.WriPriana2CG("PROVA", "fattura 12", 0, "15/03/2025", 12, 3, dtt, 100D, 1, 1001, "D", 5, 3, "", 77, 0, 0, 0, "", 0,
                                       "01/03/2025", "31/03/2025", " ", 2D, strErr))
        ' strErr started as "x", so a successful write clears it.
        Assert.Equal("", strErr)
        Assert.Equal(2, dtt.Rows.Count)
        Dim r0 As DataRow = dtt.Rows(0), r1 As DataRow = dtt.Rows(1)
        Assert.Equal({"1", "1", "D", "2", "7001", "3", "77", " ", "0", " ", "2", "100", "12", "3", "C", ""},
                     {r0!pa2_progr, r0!pa2_rigarg, r0!pa2_darave, r0!pa2_idrigacontrop, r0!pa2_conto, r0!pa2_codcena, r0!pa2_commeca, r0!pa2_subcommeca,
                      r0!pa2_idwbs, r0!pa2_codart, r0!pa2_quant, r0!pa2_importo, r0!pa2_numreg, r0!pa2_riga, r0!pa2_origine, r0!pa2_contocg}.Select(Function(o) NTSCStr(o)).ToArray)
        ' collegato da TABPECX (dare, competenza N), verso opposto, senza centro ne' commessa
        Assert.Equal({"1", "2", "A", "1", "9001", "", "", "-2", "2", "-100", "100", "1001"},
                     {r1!pa2_progr, r1!pa2_rigarg, r1!pa2_darave, r1!pa2_idrigacontrop, r1!pa2_conto, r1!pa2_codcena, r1!pa2_commeca, r1!pa2_quant,
                      r1!pa2_quantda, r1!pa2_importo, r1!pa2_importoda, r1!pa2_contocg}.Select(Function(o) NTSCStr(o)).ToArray)
        ' The posting date of the linking row is the registration date of the call.
        Assert.Equal(New Date(2025, 3, 15), CDate(r1!pa2_datreg))

        ' firma completa, avere: conto collegato di avere e nuovo progressivo
        Assert.True(oMenu.WriPriana2CG("PROVA", "fattura 13", 0, "15/03/2025", 13, 1, dtt, 40D, 1, 1001, "A", 5, 3, "", 77, 0, 0, 0, "", 0,
                                       "01/03/2025", "31/03/2025", " ", 1D, strErr, 0, 0, "C", False, "SUB1", 9))
        ' An avere posting of 40 takes the next progressive, 2. The main row on 7001 becomes
        ' rigarg 2, carries -40, the subcontract and WBS, and is still appended first. The linking
        ' row is the dare side, rigarg 1, on 9002, with +40.
        Assert.Equal({"2|2|A|7001|SUB1|9|-40", "2|1|D|9002|||40"},
                     dtt.Rows.Cast(Of DataRow).Skip(2).Select(Function(r) $"{r!pa2_progr}|{r!pa2_rigarg}|{r!pa2_darave}|{r!pa2_conto}|{r!pa2_subcommeca}|{r!pa2_idwbs}|{CDec(r!pa2_importo):0}").ToArray)
    End Sub

    <Fact>
    Public Sub WriPriana2CG_RifiutiDelControlloContiEContoNonGestito()
        SeminaAnalitica()
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim dtt As DataTable = TabellaPriana2(oMenu)
        Dim strErr As String = ""
        ' Every case shares one document. Only amount, CG account, counter-entry, cost centre and
        ' an explicit CA account change.
        Dim Scrivi = Function(dImporto As Decimal, lContoCG As Integer, nControp As Integer, nCodcena As Integer, lContoCa As Integer) _
            oMenu.WriPriana2CG("PROVA", "fattura 12", 0, "15/03/2025", 12, 3, dtt, dImporto, 1, lContoCG, "D", nControp, nCodcena, "", 77, 0, 0, 0, "", 0,
                               "01/03/2025", "31/03/2025", " ", 2D, strErr, lContoCa)

        ' importo zero o conto CG non gestito in analitica duplice: nulla da scrivere
        Assert.True(Scrivi(0D, 1001, 5, 3, 0))
        ' A zero amount, or a CG account not managed in dual accounting, returns True and writes
        ' nothing. These checks come before any account validation.
        Assert.True(Scrivi(100D, 1002, 5, 3, 0))
        Assert.Equal("", strErr)
        ' Each rejection returns False and puts the reason in strErr: an unknown CG account, a
        ' missing counter-entry, a counter-entry with no CA account, and a CA account passed
        ' directly whose period handling (D) differs from the CG account's (N).
        Assert.False(Scrivi(100D, 1999, 5, 3, 0))
        Assert.Contains("non è stato indicato il conto di CG", strErr)
        Assert.False(Scrivi(100D, 1001, 8, 3, 0))
        Assert.Contains("Contropartita 8 non presente", strErr)
        Assert.False(Scrivi(100D, 1001, 6, 3, 0))
        Assert.Contains("Conto di CA non impostato", strErr)
        Assert.False(Scrivi(100D, 1001, 0, 3, 7003))
        Assert.Contains("Conto di CA 7003 ha una gestione date di competenza diverso", strErr)
        ' conto CA gestito a centro senza centro
        Assert.False(Scrivi(100D, 1001, 5, 0, 0))
        ' 7001 requires a cost centre, and centre 0 is refused. The message ends strErr.
        Assert.EndsWith("Il conto di CA 7001 è gestito a centro ma non è indicata tale informazione", strErr)
        ' No rejected or empty call left rows in the table, and none of them reserved a
        ' progressive number in tabnuma.
        Assert.Equal(0, dtt.Rows.Count)
        Assert.Equal("", Valore("SELECT tb_numero FROM tabnuma WHERE tb_numtipo = 'PX'"))
    End Sub

    ''' <summary>
    ''' With origin M, the CG account is not looked up, so 1999 is accepted. Both CA accounts come
    ''' from the caller: 9001 for the main row and 9002 for the linking row.
    ''' </summary>
    <Fact>
    Public Sub WriPriana2CG_AltraOrigineSenzaRiferimentiCGEContropartitaDelChiamante()
        SeminaAnalitica()
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim dtt As DataTable = TabellaPriana2(oMenu)
        Dim strErr As String = ""

        ' conto CG 1999 inesistente: per un'origine diversa da C non e' letto
        Assert.True(oMenu.WriPriana2CG("PROVA", "movimento", 0, "15/03/2025", 12, 3, dtt, 60D, 1, 1999, "D", 0, 0, "", 0, 0, 0, 0, "", 0,
                                       "01/03/2025", "31/03/2025", " ", 0D, strErr, 9001, 9002, "M", False, " ", 0))
        ' Rows of origin M carry no CG registration number or line.
        Assert.Equal({"9001|0|0||M", "9002|0|0|0|M"},
                     dtt.Rows.Cast(Of DataRow).Select(Function(r) $"{r!pa2_conto}|{r!pa2_numreg}|{r!pa2_riga}|{r!pa2_contocg}|{r!pa2_origine}").ToArray)
        ' senza contropartita CA del chiamante: rifiutata
        Assert.False(oMenu.WriPriana2CG("PROVA", "movimento", 0, "15/03/2025", 12, 3, dtt, 60D, 1, 0, "D", 0, 0, "", 0, 0, 0, 0, "", 0,
                                        "01/03/2025", "31/03/2025", " ", 0D, strErr, 9001, 0, "M", False, " ", 0))
        ' With origin M, a missing linking CA account from the caller makes the call fail.
        Assert.Contains("Conto di collegamento CA non indicato", strErr)
    End Sub

    <Fact>
    Public Sub WriPriana2_TestContoCa_DatiRichiestiEPeriodoDiCompetenza()
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim dtt As New DataTable
        ' A single CA account row in memory with the columns checked here. 7010 has period
        ' handling S and requires an article.
        For Each strCol As String In {"ac_conto", "ac_accperi", "ac_richcena", "ac_richcomm", "ac_richcfam", "ac_richdivi", "ac_richstab", "ac_richcli", "ac_richarti"}
            dtt.Columns.Add(strCol, GetType(String))
        Next
        dtt.Rows.Add("7010", "S", "N", "N", "N", "N", "N", "N", "S")
        ' strErr starts non-empty, which shows that messages are appended to what is already
        ' there.
        Dim strErr As String = "prima;"

        ' A blank article fails the article requirement of 7010.
        Assert.False(oMenu.WriPriana2_TestContoCa(dtt, "riga 1", 0, "", 0, 0, 0, 0, "", 0, "01/03/2025", "31/03/2025", False, strErr))
        Assert.StartsWith("prima;", strErr)
        Assert.EndsWith("Il conto di CA 7010 è gestito ad articolo ma non è indicata tale informazione", strErr)
        strErr = ""
        ' With period handling S, a competence period that starts and ends on the same day is
        ' refused.
        Assert.False(oMenu.WriPriana2_TestContoCa(dtt, "riga 1", 0, "", 0, 0, 0, 0, "A1", 0, "01/03/2025", "01/03/2025", False, strErr))
        Assert.Contains("periodo competenza economica", strErr)
        ' chiusure annuali, oppure date diverse: accettato
        strErr = ""
        ' The same single-day period is accepted when the annual-closing flag is True, and so is a
        ' real range. Neither case adds a message.
        Assert.True(oMenu.WriPriana2_TestContoCa(dtt, "riga 1", 0, "", 0, 0, 0, 0, "A1", 0, "01/03/2025", "01/03/2025", True, strErr))
        Assert.True(oMenu.WriPriana2_TestContoCa(dtt, "riga 1", 0, "", 0, 0, 0, 0, "A1", 0, "01/03/2025", "31/03/2025", False, strErr))
        Assert.Equal("", strErr)
        dtt.Rows.Clear()
        ' An empty account table makes the check throw.
        Assert.Throws(Of NTSException)(Function() oMenu.WriPriana2_TestContoCa(dtt, "riga 1", 0, "", 0, 0, 0, 0, "A1", 0, "", "", False, strErr))
    End Sub
#End Region

#Region "Lotti"
    ''' <summary>
    ''' Lot 7 of ART1 with code L1 exists in both analotti and analottix. An existing code returns
    ''' its id and inserts nothing. A new code gets the next id, max + 1, so 8, 9 and 10 follow.
    ''' Load and production dates take the document date, and expiry defaults to 31/12/2099 unless
    ''' both optional dates are passed.
    ''' </summary>
    <Fact>
    Public Sub CreaAnalottiDaLottox_NuovoEsistenteOVuoto_DueFirme()
        oDb.Esegui("INSERT INTO analotti (codditt, alo_lotto, alo_codart, alo_lottox) VALUES ('PROVA', 7, 'ART1', 'L1')")
        oDb.Esegui("INSERT INTO analottix VALUES ('PROVA', 'L1', 'ART1', 7)")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim lId As Integer = -1
        Dim strErr As String = "x"

        Assert.True(oMenu.CreaAnalottiDaLottox("PROVA", "ART1", "10/03/2025", "L1", "IT", lId, strErr))
        Assert.Equal(7, lId)
        Assert.Equal("", strErr)
        Assert.True(oMenu.CreaAnalottiDaLottox("PROVA", "ART1", "10/03/2025", "L2", "IT", lId, strErr))
        Assert.Equal(8, lId)
        Assert.True(oMenu.CreaAnalottiDaLottox("PROVA", "ART1", "10/03/2025", "L3", "FR", lId, strErr, "01/03/2025", "01/09/2025"))
        Assert.Equal(9, lId)
        ' stesso codice lotto di un altro articolo: lotto nuovo
        Assert.True(oMenu.CreaAnalottiDaLottox("PROVA", "ART2", "10/03/2025", "L1", "", lId, strErr))
        ' Lot codes belong to one article, so L1 for ART2 creates a new lot.
        Assert.Equal(10, lId)
        Assert.True(oMenu.CreaAnalottiDaLottox("PROVA", "ART1", "10/03/2025", "  ", "IT", lId, strErr))
        ' A blank lot code returns id 0 and creates nothing.
        Assert.Equal(0, lId)

        ' Lot 7 was seeded without dates, so only its first three fields are compared.
        Assert.Equal({"7|ART1|L1", "8|ART1|L2|10/03/2025|10/03/2025|31/12/2099|IT", "9|ART1|L3|10/03/2025|01/03/2025|01/09/2025|FR", "10|ART2|L1|10/03/2025|10/03/2025|31/12/2099|"},
                     NuovoDal().LeggiTabella("SELECT alo_lotto || '|' || alo_codart || '|' || alo_lottox || CASE WHEN alo_lotto = 7 THEN '' ELSE '|' || to_char(alo_dtcarbus, 'DD/MM/YYYY') || '|' || " &
                                             "to_char(alo_dtprod, 'DD/MM/YYYY') || '|' || to_char(alo_dtscad, 'DD/MM/YYYY') || '|' || alo_statoprov END FROM analotti ORDER BY alo_lotto").Rows.Cast(Of DataRow).Select(Function(r) NTSCStr(r(0))).ToArray)
        ' Each new lot also gets an analottix row, which with lot 7 makes four.
        Assert.Equal("4", Valore("SELECT count(*) FROM analottix"))
    End Sub

    ''' <summary>
    ''' Lot plan 3: expiry after 30 days, then sections for date (D), fixed text of length 3 (X) and
    ''' progressive (P). The fourth section is blank. The customer's country IT becomes the lot's
    ''' origin country.
    ''' </summary>
    <Fact>
    Public Sub CreaAnalottiDaDoc_CodiceDalPianoLottiDellArticolo()
        oDb.Esegui("INSERT INTO artico (codditt, ar_codart, ar_codtlox) VALUES ('PROVA', 'ART1', 3)")
        oDb.Esegui("INSERT INTO tablotx (codditt, tb_codtlox, tb_ggscad, tb_tipocod1, tb_tipocod2, tb_lencod2, tb_tipocod3, tb_tipocod4, tb_testofisso) VALUES " &
                   "('PROVA', 3, 30, 'D', 'X', 3, 'P', ' ', 'AB')")
        oDb.Esegui("INSERT INTO anagra (codditt, an_conto, an_stato) VALUES ('PROVA', 100, 'IT')")
        ' The progressive is counted on the code prefix across every article. This ART9 lot,
        ' ending 00006, sets the next number for ART1.
        oDb.Esegui("INSERT INTO analotti (codditt, alo_lotto, alo_codart, alo_lottox) VALUES ('PROVA', 5, 'ART9', '20240201AB 00006')")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim dtrC As DataRow = Nothing
        ' Document of 01/02/2024 for customer 100, row type O, no arrival warehouse.
        Dim dtrT As DataRow = Documento(New Date(2024, 2, 1), 100, "O", 0, "ART1", dtrC)
        Dim strLotto As String = ""
        Dim strErr As String = "x"

        Assert.True(oMenu.CreaAnalottiDaDoc("PROVA", dtrT, dtrC, strLotto, strErr))
        ' data, testo fisso su 3, progressivo del prefisso "20240201AB " (6 + 1)
        Assert.Equal("20240201AB 00007", strLotto)
        ' The code is date 20240201, then "AB" padded to 3, then the progressive 6 + 1 = 00007.
        Assert.Equal("", strErr)
        ' nuovo numero di lotto; caricato e prodotto il giorno del documento, scade 30 giorni dopo
        Assert.Equal("6|ART1|20240201AB 00007|01/02/2024|01/02/2024|02/03/2024|IT|3",
                     Valore("SELECT alo_lotto || '|' || alo_codart || '|' || alo_lottox || '|' || to_char(alo_dtcarbus, 'DD/MM/YYYY') || '|' || to_char(alo_dtprod, 'DD/MM/YYYY') || '|' || " &
                            "to_char(alo_dtscad, 'DD/MM/YYYY') || '|' || alo_statoprov || '|' || alo_codtlox FROM analotti WHERE alo_codart = 'ART1'"))
        ' The new lot id is 6, the highest existing 5 plus 1. Expiry is 01/02/2024 + 30 days =
        ' 02/03/2024, since February 2024 has 29 days. The lot also stores plan 3.
        Assert.Equal("6", Valore("SELECT alo_lotto FROM analottix WHERE alo_lottox = '20240201AB 00007' AND alo_codart = 'ART1'"))
    End Sub

    <Fact>
    Public Sub CreaAnalottiDaDoc_RigheEArticoliSenzaLotto()
        ' ART2 has no plan (0). Plan 4 of ART3 has only a blank section. Plan 8 of ART4 does not
        ' exist.
        oDb.Esegui("INSERT INTO artico (codditt, ar_codart, ar_codtlox) VALUES ('PROVA', 'ART1', 3), ('PROVA', 'ART2', 0), ('PROVA', 'ART3', 4), ('PROVA', 'ART4', 8)")
        oDb.Esegui("INSERT INTO tablotx (codditt, tb_codtlox, tb_tipocod1, tb_lencod1, tb_testofisso) VALUES ('PROVA', 3, 'X', 2, 'AB'), ('PROVA', 4, ' ', 0, 'AB')")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim strLotto As String = "x", strErr As String = ""
        Dim dtrC As DataRow = Nothing
        ' magazzino di arrivo, tipo riga senza lotto, articolo senza piano, piano senza sezioni, piano inesistente
        For Each oCaso In {("O", 1, "ART1"), ("A", 0, "ART1"), ("O", 0, "ART2"), ("O", 0, "ART3"), ("O", 0, "ART4")}
            ' Each case returns True, resets strLotto from "x" to an empty string and creates no
            ' lot: an arrival warehouse is set, row type A, no plan, a plan without sections, or a
            ' missing plan.
            Dim dtrT As DataRow = Documento(New Date(2024, 2, 1), 100, oCaso.Item1, oCaso.Item2, oCaso.Item3, dtrC)
            Assert.True(oMenu.CreaAnalottiDaDoc("PROVA", dtrT, dtrC, strLotto, strErr))
            Assert.Equal("", strLotto)
        Next
        Assert.Equal("0", Valore("SELECT count(*) FROM analotti"))
        ' tipo L con il piano 3: il lotto e' creato
        Assert.True(oMenu.CreaAnalottiDaDoc("PROVA", Documento(New Date(2024, 2, 1), 100, "L", 0, "ART1", dtrC), dtrC, strLotto, strErr))
        ' Row type L also creates a lot. Its only section is the fixed text padded to 2.
        Assert.Equal("AB", strLotto)
        Assert.Equal("1", Valore("SELECT count(*) FROM analotti"))
    End Sub

    <Fact>
    Public Sub CreaAnalottiDaDoc_CompilaSezione_TipiDiSezione()
        oDb.Esegui("INSERT INTO artico (codditt, ar_codart, ar_gruppo, ar_sotgru, ar_famprod) VALUES ('PROVA', 'ART1', 5, 12, 'FAM')")
        oDb.Esegui("INSERT INTO anagra (codditt, an_conto, an_stato) VALUES ('PROVA', 100, 'IT')")
        ' Two existing ART1 codes share the prefix PRE. Only PRE00041 has five digits after the
        ' prefix, so only it counts toward the progressive.
        oDb.Esegui("INSERT INTO analotti (codditt, alo_lotto, alo_codart, alo_lottox) VALUES ('PROVA', 1, 'ART1', 'PRE00041'), ('PROVA', 2, 'ART1', 'PREX0099')")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim dtrC As DataRow = Nothing
        Dim dtrT As DataRow = Documento(New Date(2024, 2, 1), 100, "O", 0, "ART1", dtrC)
        ' Runs one section type for the 01/02/2024 document with fixed text "AB" and returns the
        ' text produced. Length 0 leaves date and number sections at their own width.
        Dim Sez = Function(strTipo As String, nLen As Integer, strPrefisso As String) As String
                      Dim strOut As String = "?"
                      Assert.True(oMenu.CreaAnalottiDaDoc_CompilaSezione("PROVA", strTipo, dtrT, dtrC, "AB", strPrefisso, nLen, strOut))
                      Return strOut
                  End Function

        Assert.Equal("20240201", Sez("D", 0, ""))
        Assert.Equal("202402", Sez("M", 0, ""))
        ' 01/02/2024 is day 32 of its year, padded to three digits.
        Assert.Equal("032", Sez("Y", 0, ""))
        ' Customer 100 is zero-padded to nine digits. The country, article code and fixed text are
        ' cut or padded to the given length.
        Assert.Equal("000000100", Sez("F", 0, ""))
        Assert.Equal("IT ", Sez("N", 3, ""))
        Assert.Equal("ART", Sez("C", 3, ""))
        Assert.Equal("AB  ", Sez("X", 4, ""))
        ' The group (5) is padded to two digits and the subgroup (12) to four. The product family
        ' FAM is cut to 2.
        Assert.Equal("05", Sez("G", 0, ""))
        Assert.Equal("0012", Sez("S", 0, ""))
        Assert.Equal("FA", Sez("I", 2, ""))
        ' progressivo del prefisso: solo i codici con 5 cifre dopo il prefisso
        Assert.Equal("00042", Sez("P", 0, "PRE"))
        ' The progressive is 41 + 1 = 42 over the PRE codes. A prefix with no matching codes
        ' starts at 00001.
        Assert.Equal("00001", Sez("P", 0, "ALTRO"))
        ' A blank or unknown section type yields an empty string.
        Assert.Equal("", Sez(" ", 5, ""))
        Assert.Equal("", Sez("Q", 5, ""))
        ' cliente senza anagrafica: sezione vuota; lunghezza negativa: errore
        dtrT!et_conto = 999
        ' A customer with no anagra row gives an empty country section, while a negative length
        ' makes the call throw.
        Assert.Equal("", Sez("N", 3, ""))
        Assert.Throws(Of NTSException)(Function() Sez("C", -1, ""))
    End Sub
#End Region

End Class
