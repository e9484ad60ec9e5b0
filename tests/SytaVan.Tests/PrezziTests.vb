Imports Npgsql

''' <summary>
''' Prezzi, sconti, provvigioni, unita' di misura, disponibilita', codici articolo e allegati:
''' i lavori di CLELBMENU sul database dei test.
''' </summary>
Public Class PrezziTests
    Inherits TestDb

    ''' <summary>
    ''' The fixture goes to the TestDb base, whose oDb, NuovoMenu and GestErrorCallThrow the tests
    ''' below rely on.
    ''' </summary>
    Public Sub New(ByVal oFixture As DbFixture)
        MyBase.New(oFixture)
    End Sub

#Region "Aiuti"
    ''' <summary>
    ''' Opens its own connection from oDb.strConnessione and binds each extra argument as a
    ''' positional parameter. It loads the whole result into a DataTable before the Using blocks
    ''' close the reader and connection, so the returned table stays readable afterwards.
    ''' </summary>
    Private Function Tabella(ByVal strSQL As String, ByVal ParamArray oParam() As Object) As DataTable
        Using dbConn As New NpgsqlConnection(oDb.strConnessione)
            dbConn.Open()
            Using dbCmd As New NpgsqlCommand(strSQL, dbConn)
                For Each oPar As Object In oParam
                    ' Unnamed Npgsql parameters bind to $1, $2 and so on in the order of oParam,
                    ' and their type follows the .NET value (for example, Date).
                    dbCmd.Parameters.Add(New NpgsqlParameter With {.Value = oPar})
                Next
                Dim dtt As New DataTable
                Using dbRd As NpgsqlDataReader = dbCmd.ExecuteReader
                    ' DataTable.Load reads every row while the reader is still open; after End
                    ' Using the reader can no longer be read.
                    dtt.Load(dbRd)
                End Using
                Return dtt
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Converts the first column of the first row to Integer. It is meant for COUNT(*) queries,
    ''' which always return exactly one row, so Rows(0) exists.
    ''' </summary>
    Private Function Conta(ByVal strSQL As String, ByVal ParamArray oParam() As Object) As Integer
        Return CInt(Tabella(strSQL, oParam).Rows(0)(0))
    End Function

    ' CercaPrezzo (forma corta): prezzo, inizio validita' e fascia trovati
    Private Shared Function Prezzo(ByVal oMenu As CLELBMENU, ByVal strCodart As String, ByVal dtData As Date, ByVal dQuant As Decimal,
                                   ByRef dPrezzo As Decimal, Optional ByRef dtDatAgg As Date = Nothing, Optional ByRef dDaQuant As Decimal = 0) As Boolean
        ' Wraps the short CercaPrezzo with fixed company PROVA, conto 0, listino 1 and unit PZ. Of
        ' its outputs, only the price, the start date and the band start go back to the caller;
        ' the rest are dropped here.
        Dim dPrelist, dAquant, dPerqta As Decimal
        Dim nCodpromo, nPerqta As Integer
        Dim strPrzNet As String = "", strUnmisout As String = "", strTipovalout As String = "", strCodCas As String = " ", strErr As String = ""
        ' By the positions in PrezzoPersonalizzato's CercaPrezzo, the leading constants are code
        ' 0, conto 0, listino 1, unit PZ, phase 0, an empty tipoval, no promotions, promo 0, lot
        ' 0, then the date, currency 0 and the quantity. When the Optional ByRef arguments are
        ' omitted, VB passes temporaries, so those results are lost.
        Return oMenu.CercaPrezzo("PROVA", strCodart, 0, 0, 1, "PZ", 0, "", False, 0, 0, dtData, 0, dQuant, dPrezzo, dPrelist, nCodpromo, strPrzNet,
                                 nPerqta, dDaQuant, dAquant, dPerqta, strUnmisout, strTipovalout, strCodCas, strErr, dtDatAgg)
    End Function

    ' condizioni per l'articolo A1 nel listino 1 al 01/06/2024
    Private Shared Function NuoveCondizioni() As NTSCondCommerciali
        ' Each test builds a new condition set, so Input fields changed by one test never reach
        ' another. Only the date, article, company, listino and strUmp are preset here.
        Dim oCond As New NTSCondCommerciali
        oCond.Input.strDitta = "PROVA"
        oCond.Input.strCodart = "A1"
        oCond.Input.nListino = 1
        oCond.Input.dtDatdoc = New Date(2024, 6, 1)
        oCond.Input.strUmp = "PZ"
        Return oCond
    End Function

    ' classe personalizzata del chiamante: risponde alla CercaPrezzo con bNoPrelist
    Public Class PrezzoPersonalizzato
        Public Function CercaPrezzo(ByVal strDitta As String, ByVal strCodart As String, ByVal nCodlavo As Integer, ByVal lConto As Integer, ByVal nListino As Integer,
                                    ByVal strUnmisin As String, ByVal nFase As Integer, ByVal strTipoval As String, ByVal bConspromo As Boolean, ByVal nCodpromoin As Integer,
                                    ByVal lLottoin As Integer, ByVal dtDatdoc As Date, ByVal nCodvalu As Integer, ByVal dQuant As Decimal, ByRef dPrezzo As Decimal,
                                    ByRef dPrelist As Decimal, ByRef nCodpromo As Integer, ByRef lProgr As Integer, ByRef strPrzNet As String, ByRef strTipoOut As String,
                                    ByRef nPerqta As Integer, ByRef dDaQuant As Decimal, ByRef dAquant As Decimal, ByRef dPerqta As Decimal, ByRef strUnmisout As String,
                                    ByRef strTipovalout As String, ByRef strCodCas As String, ByRef strErr As String, ByRef dtDatAggOut As Date, ByRef dtAData As Date,
                                    ByVal bNoPrelist As Boolean) As Boolean
            ' Any article other than A1 returns False and leaves all outputs untouched.
            If strCodart <> "A1" Then Return False
            dPrezzo = dQuant * 2 : lProgr = 9 : strUnmisout = strUnmisin : dtDatAggOut = dtDatdoc : dtAData = dtDatdoc.AddDays(30)
            Return True
        End Function
    End Class
#End Region

#Region "Listini"
    <Fact>
    Public Sub SalvaListino_CercaPrezzo_PerDataEFasciaDiQuantita()
        oDb.Esegui("INSERT INTO artico (codditt, ar_codart, ar_unmis) VALUES ('PROVA', 'A1', 'PZ')")
        Dim oMenu As CLELBMENU = NuovoMenu()
        ' Two list entries for listino 1 with prices 10 from 1 Jan 2024 and 12 from 1 Jul 2024.
        ' The date is passed as a dd/MM/yyyy string.
        Assert.True(oMenu.SalvaListino("PROVA", "A1", 0, "PZ", " ", 1, 0, "01/01/2024", 0, 0, 0, 10D))
        Assert.True(oMenu.SalvaListino("PROVA", "A1", 0, "PZ", " ", 1, 0, "01/07/2024", 0, 0, 0, 12D))
        ' la stessa data di inizio riscrive la voce
        Assert.True(oMenu.SalvaListino("PROVA", "A1", 0, "PZ", " ", 1, 0, "01/07/2024", 0, 0, 0, 12.5D))
        ' Three saves leave two rows because the third has the same start date as the second and
        ' overwrites it with 12.5.
        Assert.Equal(2, Conta("SELECT COUNT(*) FROM listini"))
        ' fascia da 10 pezzi in su, dal 01/07/2024
        oDb.Esegui("INSERT INTO listini (codditt, lc_codart, lc_listino, lc_unmis, lc_datagg, lc_daquant, lc_prezzo) VALUES ('PROVA', 'A1', 1, 'PZ', $1, 10, 9)",
                   New Date(2024, 7, 1))

        ' The outputs are reused across calls, so each assert also shows what a call overwrites.
        Dim dPrezzo As Decimal, dtDatAgg As Date, dDaQuant As Decimal
        ' On 1 Mar only the 1 Jan entry is valid. The 10-piece band starts on 1 Jul, so even 20
        ' pieces get 10, with start date 1 Jan.
        Assert.True(Prezzo(oMenu, "A1", New Date(2024, 3, 1), 20D, dPrezzo, dtDatAgg))
        Assert.Equal(10D, dPrezzo)
        Assert.Equal(New Date(2024, 1, 1), dtDatAgg)
        ' On 1 Aug with 5 pieces, the band from 10 does not apply, so the overwritten 1 Jul entry
        ' of 12.5 is chosen.
        Assert.True(Prezzo(oMenu, "A1", New Date(2024, 8, 1), 5D, dPrezzo, dtDatAgg))
        Assert.Equal(12.5D, dPrezzo)
        Assert.Equal(New Date(2024, 7, 1), dtDatAgg)
        ' On 1 Aug with 20 pieces, the band from 10 applies, giving price 9 and a band start of 10
        ' in dDaQuant.
        Assert.True(Prezzo(oMenu, "A1", New Date(2024, 8, 1), 20D, dPrezzo, dtDatAgg, dDaQuant))
        Assert.Equal(9D, dPrezzo)
        Assert.Equal(10D, dDaQuant)
        ' prima di ogni listino: non trovato, prezzo 0
        Assert.False(Prezzo(oMenu, "A1", New Date(2023, 12, 31), 1D, dPrezzo))
        ' The previous call left 9 in dPrezzo, so the 0 shows that a failed search resets the
        ' price instead of keeping it.
        Assert.Equal(0D, dPrezzo)
    End Sub

    <Fact>
    Public Sub SalvaListino_CodiceRadiceOVarianteEArticoloInesistente()
        oDb.Esegui("INSERT INTO artico (codditt, ar_codart, ar_codroot, ar_codvar1, ar_prevar, ar_perqta) VALUES " &
                   "('PROVA', 'ABC-01-R', 'ABC', '01', '1', 1), ('PROVA', 'DEF01', 'DEF', '01', '0', 100), ('PROVA', 'GHI01', 'GHI', '01', 'S', 1)")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Assert.True(oMenu.SalvaListino("PROVA", "ABC-01-R", 0, "PZ", " ", 1, 0, "01/01/2024", 0, 0, 0, 1D))
        Assert.True(oMenu.SalvaListino("PROVA", "DEF01", 0, "PZ", " ", 1, 0, "01/01/2024", 0, 0, 0, 250D))
        Assert.True(oMenu.SalvaListino("PROVA", "GHI01", 0, "PZ", " ", 1, 0, "01/01/2024", 0, 0, 0, 3D))
        ' An article missing from artico returns False and adds no row, so only three rows are
        ' read back.
        Assert.False(oMenu.SalvaListino("PROVA", "ZZZ", 0, "PZ", " ", 1, 0, "01/01/2024", 0, 0, 0, 4D))

        Dim dttList As DataTable = Tabella("SELECT lc_codart, lc_perqta FROM listini ORDER BY lc_codart")
        ' With ar_prevar '1', the row is stored as root plus variant (ABC01); with '0', under the
        ' root alone (DEF); with 'S', under the article's own code (GHI01). ORDER BY fixes the
        ' array order.
        Assert.Equal({"ABC01", "DEF", "GHI01"}, dttList.Rows.Cast(Of DataRow).Select(Function(r) CStr(r!lc_codart)).ToArray)
        ' il prezzo e' per ar_perqta unita'
        Assert.Equal(100D, CDec(dttList.Rows(1)!lc_perqta))
        ' la variante ritrova il prezzo registrato sotto la radice
        Dim dPrezzo As Decimal
        ' Looking up the variant DEF01 finds the 250 stored under root DEF.
        Assert.True(Prezzo(oMenu, "DEF01", New Date(2024, 6, 1), 1D, dPrezzo))
        Assert.Equal(250D, dPrezzo)
    End Sub

    <Fact>
    Public Sub CercaPrezzo_ClassePersonalizzata_RendeIRisultatiAlPostoGiusto()
        Dim oMenu As CLELBMENU = NuovoMenu()
        ' With CustomClass set, CercaPrezzo is answered by PrezzoPersonalizzato instead of the
        ' listini table, which holds no rows in this test.
        oMenu.CustomClass = New PrezzoPersonalizzato
        Dim dPrezzo, dPrelist, dDaQuant, dAquant, dPerqta As Decimal
        Dim nCodpromo, lProgr, nPerqta As Integer
        Dim strPrzNet As String = "", strTipoOut As String = "", strUnmisout As String = "", strTipovalout As String = "", strCodCas As String = "", strErr As String = ""
        Dim dtDatAgg, dtAData As Date

        ' The final True is bNoPrelist. Quantity 3 and the date 1 Jun 2024 feed the worked values
        ' in PrezzoPersonalizzato.
        Assert.True(oMenu.CercaPrezzo("PROVA", "A1", 0, 0, 1, "PZ", 0, "", False, 0, 0, New Date(2024, 6, 1), 0, 3D, dPrezzo, dPrelist, nCodpromo, lProgr,
                                      strPrzNet, strTipoOut, nPerqta, dDaQuant, dAquant, dPerqta, strUnmisout, strTipovalout, strCodCas, strErr, dtDatAgg, dtAData, True))
        ' One tuple comparison checks five slots at once: 3×2 = 6, progressive 9, unit PZ, 1 Jun,
        ' and 1 Jun + 30 days = 1 Jul.
        Assert.Equal((6D, 9, "PZ", New Date(2024, 6, 1), New Date(2024, 7, 1)), (dPrezzo, lProgr, strUnmisout, dtDatAgg, dtAData))
    End Sub

    <Fact>
    Public Sub CercaPrezzoMultiArti_PerListaSelezionataOFiltroArticoli()
        ' A2 exists in artico but gets no listini row, so it has no price.
        oDb.Esegui("INSERT INTO artico (codditt, ar_codart) VALUES ('PROVA', 'A1'), ('PROVA', 'A2'), ('PROVA', 'B1')")
        oDb.Esegui("INSERT INTO listini (codditt, lc_codart, lc_listino, lc_prezzo) VALUES ('PROVA', 'A1', 1, 10), ('PROVA', 'B1', 1, 30)")
        ' Selection list 5 holds all three articles.
        oDb.Esegui("INSERT INTO listsel (codditt, lse_lista, lse_codart) VALUES ('PROVA', 5, 'A1'), ('PROVA', 5, 'A2'), ('PROVA', 5, 'B1')")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim dttListini As DataTable = Nothing

        ' lista 5: A2 non ha prezzo e non compare
        Assert.True(oMenu.CercaPrezzoMultiArti("PROVA", 0, 0, 1, "", "", False, 0, 0, New Date(2024, 6, 1), 0, 1D, False, 5, "", dttListini))
        ' The result has codart and prezzo columns. A2 is dropped because it has no price, leaving
        ' A1 at 10 and B1 at 30.
        Assert.Equal({"A1:10", "B1:30"}, dttListini.Rows.Cast(Of DataRow).Select(Function(r) CStr(r!codart) & ":" & CDec(r!prezzo).ToString("0")).ToArray)

        ' With list 0, the artico filter fragment chooses the articles. A2 matches the filter but
        ' has no price and B1 does not match, so only A1 remains.
        Assert.True(oMenu.CercaPrezzoMultiArti("PROVA", 0, 0, 1, "", "", False, 0, 0, New Date(2024, 6, 1), 0, 1D, False, 0, "ar_codart LIKE 'A%'", dttListini))
        Assert.Equal(1, dttListini.Rows.Count)
        Assert.Equal("A1", CStr(dttListini.Rows(0)!codart))
    End Sub

    <Fact>
    Public Sub CercaPrezzoVCL_RigaDelClienteNellaFasciaAltrimentiGenerica()
        ' A generic row (conto 0, no bands) at 10 and a row for client 7 in the 5–50 band at 8.
        oDb.Esegui("INSERT INTO listini (codditt, lc_codart, lc_listino, lc_conto, lc_daquant, lc_aquant, lc_prezzo) VALUES " &
                   "('PROVA', 'A1', 1, 0, 0, 0, 10), ('PROVA', 'A1', 1, 7, 5, 50, 8)")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim dPrezzo, dDaQuant, dAquant As Decimal
        Dim strTipovalout As String = ""

        ' A quantity of 10 falls inside client 7's band, so the client row wins and the type comes
        ' back as C along with its band limits.
        Assert.True(oMenu.CercaPrezzoVCL("PROVA", "A1", 7, 1, "", New Date(2024, 6, 1), 0, 10D, dPrezzo, strTipovalout, dDaQuant, dAquant))
        Assert.Equal((8D, "C", 5D, 50D), (dPrezzo, strTipovalout, dDaQuant, dAquant))
        ' fuori dalla fascia del cliente: la riga per tutti, senza limite superiore
        Assert.True(oMenu.CercaPrezzoVCL("PROVA", "A1", 7, 1, "", New Date(2024, 6, 1), 0, 1D, dPrezzo, strTipovalout, dDaQuant, dAquant))
        ' A quantity of 1 falls outside the client band, so the generic row is used. Its band
        ' upper limit of 0 is reported as 9999999999.
        Assert.Equal((10D, "G", 0D, 9999999999D), (dPrezzo, strTipovalout, dDaQuant, dAquant))
        ' "G": solo le righe generiche
        Assert.True(oMenu.CercaPrezzoVCL("PROVA", "A1", 7, 1, "G", New Date(2024, 6, 1), 0, 10D, dPrezzo, strTipovalout, dDaQuant, dAquant))
        ' An input type of G restricts the search to generic rows, even though 10 pieces would fit
        ' the client band.
        Assert.Equal((10D, "G"), (dPrezzo, strTipovalout))
    End Sub

    <Fact>
    Public Sub CercaPrezzoFifo_CarichiDalPiuVecchioDopoLeUscite()
        ' carichi: 10 a 10 e 10 a 15; uscita di 4 che consuma il primo carico
        oDb.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_numdoc, mm_riga, mm_codart, mm_quant, mm_valore, mm_magaz, mm_datdoc, mm_segnoesist) VALUES " &
                   "('PROVA', 'A', 2024, 1, 1, 'A1', 10, 100, 1, $1, 1), ('PROVA', 'A', 2024, 2, 1, 'A1', 10, 150, 1, $2, 1), " &
                   "('PROVA', 'B', 2024, 1, 1, 'A1', 4, 0, 1, $3, -1)", New Date(2024, 1, 10), New Date(2024, 2, 10), New Date(2024, 2, 15))
        ' The loads have mm_segnoesist 1 and the issue has -1, with unit costs 100/10 = 10 and
        ' 150/10 = 15. The date "31/03/2024" passed below falls after all three movements.
        Dim oMenu As CLELBMENU = NuovoMenu()
        ' strErr keeps the warning from each call, and each later call replaces it.
        Dim dValoretot As Decimal, strErr As String = ""

        ' 8 = 6 a 10 + 2 a 15 = 90
        Assert.Equal(11.25D, oMenu.CercaPrezzoFifo("PROVA", "A1", 0, 1, "31/03/2024", 8D, 0, dValoretot, strErr))
        ' The total value comes back through the ByRef argument.
        Assert.Equal(90D, dValoretot)
        Assert.Equal("", strErr)
        ' 20 = 6 a 10 + 10 a 15, i 4 mancanti all'ultimo costo 15: 270
        Assert.Equal(13.5D, oMenu.CercaPrezzoFifo("PROVA", "A1", 0, 1, "31/03/2024", 20D, 0, dValoretot, strErr))
        Assert.Equal(270D, dValoretot)
        ' A shortfall still returns a value but fills strErr with a warning.
        Assert.StartsWith("Carichi insufficienti", strErr)
        ' articolo senza carichi
        Assert.Equal(0D, oMenu.CercaPrezzoFifo("PROVA", "ZZ", 0, 1, "31/03/2024", 1D, 0, dValoretot, strErr))
        Assert.Equal("Nessun carico per l'articolo ZZ.", strErr)
    End Sub

    <Fact>
    Public Sub ErroreComeEvento_SalvaListinoECercaCondCommercialiTornanoFalse()
        ' An impostazioni row for the whole installation (empty company) turns on the
        ' UsaVecchiaCercaPrezzo option for this menu.
        oDb.Esegui("INSERT INTO impostazioni VALUES ('', 'OPZIONI', '.', '.', 'UsaVecchiaCercaPrezzo', '-1')")
        oDb.Esegui("INSERT INTO artico (codditt, ar_codart) VALUES ('PROVA', 'A1')")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim lstMsg As New List(Of String)
        ' Collects every message raised through RemoteEvent, so the test can count them.
        AddHandler oMenu.RemoteEvent, Sub(s As Object, ByRef e As NTSEventArgs) lstMsg.Add(e.Message)
        ' un'unita' di misura che non sta nella colonna (3 caratteri, errore 22001) fa fallire la scrittura
        Assert.Throws(Of NTSException)(Sub() oMenu.SalvaListino("PROVA", "A1", 0, "PEZZI", " ", 1, 0, "01/01/2024", 0, 0, 0, 10D))
        ' The WHERE fragment names a column artico lacks, which makes CercaCondCommerciali's query
        ' fail.
        Dim oCond As NTSCondCommerciali = NuoveCondizioni()
        oCond.Input.strWhereArtico = "ar_nonesiste = 1"
        Try
            ' With GestErrorCallThrow off, errors arrive as events and the calls return False
            ' instead of throwing. Finally restores it even when an assert fails.
            GestErrorCallThrow = False
            ' The same five-character unit that threw above now only returns False.
            Assert.False(oMenu.SalvaListino("PROVA", "A1", 0, "PEZZI", " ", 1, 0, "01/01/2024", 0, 0, 0, 10D))
            Assert.False(oMenu.CercaCondCommerciali(oCond))
        Finally
            GestErrorCallThrow = True
        End Try
        ' Exactly two messages arrive. The first starts with PostgreSQL SQLSTATE 22001 (string too
        ' long for the column), and the second names the missing column.
        Assert.Equal(2, lstMsg.Count)
        Assert.StartsWith("22001", lstMsg(0))
        Assert.Contains("ar_nonesiste", lstMsg(1))
        ' Neither the throwing save nor the one returning False left a listini row.
        Assert.Equal(0, Conta("SELECT COUNT(*) FROM listini"))
    End Sub
#End Region

#Region "Sconti, provvigioni, condizioni commerciali"
    <Fact>
    Public Sub CercaSconti_ArticoloClienteClasseEPrezzoNetto()
        ' Rows: article A1 for everyone (10 and 5); A1 for client 7 (20); article class 2 with no
        ' article (3); A1 for client class 7, in so_clscan (15).
        oDb.Esegui("INSERT INTO sconti (codditt, so_codart, so_conto, so_clscar, so_clscan, so_sconto1, so_sconto2) VALUES " &
                   "('PROVA', 'A1', 0, 0, 0, 10, 5), ('PROVA', 'A1', 7, 0, 0, 20, 0), ('PROVA', '', 0, 2, 0, 3, 0), ('PROVA', 'A1', 0, 0, 7, 15, 0)")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim dSc1, dSc2, dSc3, dSc4, dSc5, dSc6 As Decimal, nPromo As Integer
        Dim dtData As New Date(2024, 6, 1)

        ' senza cliente: non la riga della classe sconto cliente 7
        Assert.True(oMenu.CercaSconti("PROVA", "A1", 0, 0, 0, "", False, 0, dtData, 1D, dSc1, dSc2, dSc3, dSc4, dSc5, dSc6, nPromo, "N"))
        ' With conto and both classes 0, the generic A1 row gives 10 and 5, and the client-class-7
        ' row is ignored.
        Assert.Equal((10D, 5D), (dSc1, dSc2))
        ' la riga del cliente prevale
        Assert.True(oMenu.CercaSconti("PROVA", "A1", 7, 0, 0, "", False, 0, dtData, 1D, dSc1, dSc2, dSc3, dSc4, dSc5, dSc6, nPromo, "N"))
        ' Client 7 (third argument) takes its own row. Sconto2 comes back 0, so the row is used
        ' whole, not mixed with the generic one.
        Assert.Equal((20D, 0D), (dSc1, dSc2))
        ' articolo senza righe proprie: la classe sconto articolo 2
        Assert.True(oMenu.CercaSconti("PROVA", "B1", 0, 2, 0, "", False, 0, dtData, 1D, dSc1, dSc2, dSc3, dSc4, dSc5, dSc6, nPromo, "N"))
        ' B1 has no rows of its own, so the article class 2 row (fourth argument) supplies 3.
        Assert.Equal(3D, dSc1)
        ' prezzo netto: nessuno sconto
        Assert.False(oMenu.CercaSconti("PROVA", "A1", 0, 0, 0, "", False, 0, dtData, 1D, dSc1, dSc2, dSc3, dSc4, dSc5, dSc6, nPromo, "S"))
        ' Net price S returns False and zeroes the discounts; the 3 left by the previous call is
        ' gone.
        Assert.Equal((0D, 0D), (dSc1, dSc2))
    End Sub

    <Fact>
    Public Sub CercaProvv_AgenteOTuttiGliAgentiNellaValidita()
        ' All three rows start on 1 Jan 2024: agent 5 on A1 at 3, any agent on any article at 1,
        ' and client class 7 at 2.5.
        oDb.Esegui("INSERT INTO perprov (codditt, per_codcage, per_codart, per_clpran, per_datagg, per_provv) VALUES ('PROVA', 5, 'A1', 0, $1, 3), ('PROVA', 0, '', 0, $1, 1), " &
                   "('PROVA', 0, '', 7, $1, 2.5)", New Date(2024, 1, 1))
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim dProvv As Decimal

        ' Agent 5 (the tenth argument) matches its own A1 row, giving 3.
        Assert.True(oMenu.CercaProvv("PROVA", "A1", 0, 0, 0, "", False, 0, New Date(2024, 6, 1), 5, 0, 0, 0, 0, 0, 0, 0, 0, 10D, "PZ", 1D, dProvv))
        Assert.Equal(3D, dProvv)
        ' senza cliente: non la riga della classe provvigione cliente 7
        Assert.True(oMenu.CercaProvv("PROVA", "A1", 0, 0, 0, "", False, 0, New Date(2024, 6, 1), 6, 0, 0, 0, 0, 0, 0, 0, 0, 10D, "PZ", 1D, dProvv))
        ' Agent 6 has no row. With client class 0, the class-7 row is skipped and the generic 1
        ' applies.
        Assert.Equal(1D, dProvv)
        ' prima della validita'
        Assert.False(oMenu.CercaProvv("PROVA", "A1", 0, 0, 0, "", False, 0, New Date(2023, 6, 1), 6, 0, 0, 0, 0, 0, 0, 0, 0, 10D, "PZ", 1D, dProvv))
        ' A date before every row's validity returns False and resets the commission to 0.
        Assert.Equal(0D, dProvv)
    End Sub

    <Fact>
    Public Sub CercaCondCommerciali_RicercaVecchia_PrezzoDivisoScontoEUnSoloAgente()
        oDb.Esegui("INSERT INTO impostazioni VALUES ('', 'OPZIONI', '.', '.', 'UsaVecchiaCercaPrezzo', '-1'), ('', 'OPZIONI', '.', '.', 'UsaVecchiaCercaSconti', '-1'), " &
                   "('', 'OPZIONI', '.', '.', 'UsaVecchiaCercaProvvigioni', '-1')")
        oDb.Esegui("INSERT INTO artico (codditt, ar_codart, ar_unmis) VALUES ('PROVA', 'A1', 'PZ')")
        oDb.Esegui("INSERT INTO listini (codditt, lc_codart, lc_listino, lc_unmis, lc_prezzo) VALUES ('PROVA', 'A1', 1, 'PZ', 120)")
        oDb.Esegui("INSERT INTO sconti (codditt, so_codart, so_sconto1) VALUES ('PROVA', 'A1', 10)")
        oDb.Esegui("INSERT INTO perprov (codditt, per_codcage, per_codart, per_provv) VALUES ('PROVA', 5, 'A1', 3)")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Assert.True(oMenu.bUsaVecchiaCercaPrezzo AndAlso oMenu.bUsaVecchiaCercaSconti AndAlso oMenu.bUsaVecchiaCercaProvvigioni)
        Dim oCond As NTSCondCommerciali = NuoveCondizioni()
        ' Only dColli is given; dQuant stays 0 so the call must fill it.
        oCond.Input.dColli = 2
        oCond.Input.strCodCas = "K1"
        ' A divisor of 12 splits the list price into the unit price copied to Input.
        oCond.Input.dDivisorePrezzo = 12
        oCond.Input.nCodage1 = 5
        ' The preset -1 shows whether the search for agent 2 ever wrote to this output.
        oCond.OutputProvvAgente2.dProvv = -1

        Assert.True(oMenu.CercaCondCommerciali(oCond))
        ' quantita' 0 -> colli; unita' vuota -> unita' principale
        Assert.Equal(2D, oCond.Input.dQuant)
        ' The empty unit is replaced by the article's main unit PZ, and the quantity 0 by the 2
        ' colli.
        Assert.Equal("PZ", oCond.Input.strUnmis)
        ' The strCodCas given in Input is echoed into OutputPrezzo.
        Assert.Equal("K1", oCond.OutputPrezzo.strCodCas)
        Assert.Equal(120D, oCond.OutputPrezzo.dPrezzo)
        ' OutputPrezzo keeps 120, while Input.dPrezzo receives 120/12 = 10.
        Assert.Equal(10D, oCond.Input.dPrezzo)
        ' The net-price flag N lets the discount search run, giving 10.
        Assert.Equal("N", oCond.Input.strPrzNet)
        Assert.Equal(10D, oCond.Input.dSconto1)
        ' Agent 1 gets 3. Agent 2 is 0, so its output stays -1.
        Assert.Equal(3D, oCond.OutputProvvAgente1.dProvv)
        ' agente 2 = 0: non cercato
        Assert.Equal(-1D, oCond.OutputProvvAgente2.dProvv)
    End Sub

    <Fact>
    Public Sub CercaCondCommerciali_RicercaNuova_DoppiaRicercaPerUnitaClasseClienteEDueAgenti()
        ' One CF carton is 12 PZ, and the only list price is per PZ.
        oDb.Esegui("INSERT INTO artico (codditt, ar_codart, ar_unmis, ar_unmis2, ar_conver) VALUES ('PROVA', 'A1', 'PZ', 'CF', 12)")
        oDb.Esegui("INSERT INTO listini (codditt, lc_codart, lc_listino, lc_unmis, lc_prezzo) VALUES ('PROVA', 'A1', 1, 'PZ', 2.5)")
        ' This discount applies only through client class 3, which Input.nClscan supplies.
        oDb.Esegui("INSERT INTO sconti (codditt, so_codart, so_clscan, so_sconto1) VALUES ('PROVA', '', 3, 15)")
        oDb.Esegui("INSERT INTO perprov (codditt, per_codcage, per_codart, per_provv) VALUES ('PROVA', 5, 'A1', 3), ('PROVA', 6, 'A1', 2)")
        Dim oMenu As CLELBMENU = NuovoMenu()
        ' Without impostazioni rows, all three flags are false, so the new search path runs.
        Assert.False(oMenu.bUsaVecchiaCercaPrezzo OrElse oMenu.bUsaVecchiaCercaSconti OrElse oMenu.bUsaVecchiaCercaProvvigioni)
        Dim oCond As NTSCondCommerciali = NuoveCondizioni()
        oCond.Input.strUnmis = "CF"
        oCond.Input.dColli = 2
        oCond.Input.dQuant = 24
        ' Both unit flags are on, so the price is searched in CF first.
        oCond.Input.bConsideraPrezziUnmis = True
        oCond.Input.bPrezziPerUnmis = True
        oCond.Input.nClscan = 3
        oCond.Input.nCodage1 = 5
        oCond.Input.nCodage2 = 6

        Assert.True(oMenu.CercaCondCommerciali(oCond))
        ' nessun prezzo in CF: il prezzo in PZ (2,5) convertito a cartone da 12
        Assert.True(oCond.OutputPrezzo.bDoppiaRicerca)
        ' With no CF price, the second search finds 2.5 per PZ and converts it to the carton:
        ' 2.5×12 = 30, for both the price and the list price.
        Assert.Equal((30D, 30D), (oCond.OutputPrezzo.dPrezzo, oCond.OutputPrezzo.dPrelist))
        Assert.Equal(30D, oCond.Input.dPrezzo)
        ' The class-3 row gives 15.
        Assert.Equal(15D, oCond.Input.dSconto1)
        ' Both agents are searched: 5 gets 3 and 6 gets 2.
        Assert.Equal((3D, 2D), (oCond.OutputProvvAgente1.dProvv, oCond.OutputProvvAgente2.dProvv))
    End Sub
#End Region

#Region "Unita' di misura"
    ''' <summary>
    ''' A1 has PZ as main unit, CF as 12 PZ, SC as 6 PZ, MQ with formula mis1*mis2, and CF as its
    ''' Intra unit. B1 has only PZ and blank conversions.
    ''' </summary>
    Private Sub ArticoloConUnita()
        oDb.Esegui("INSERT INTO artico (codditt, ar_codart, ar_unmis, ar_unmis2, ar_conver, ar_confez2, ar_qtacon2, ar_unmis4, ar_formula, ar_umintra2) VALUES " &
                   "('PROVA', 'A1', 'PZ', 'CF', 12, 'SC', 6, 'MQ', 'mis1*mis2', 'CF'), ('PROVA', 'B1', 'PZ', ' ', 0, ' ', 0, '', '', '')")
    End Sub

    <Fact>
    Public Sub ConvQuantUM_TraUnitaDellArticoloEUnitaSconosciute()
        ArticoloConUnita()
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim dQta As Decimal, strError As String = ""

        ' 2 CF × 12 = 24 PZ.
        Assert.True(oMenu.ConvQuantUM("PROVA", "A1", "CF", 2D, 0, 0, 0, "PZ", dQta, strError))
        Assert.Equal(24D, dQta)
        ' 2 cartoni = 24 pezzi = 4 scatole da 6
        Assert.True(oMenu.ConvQuantUM("PROVA", "A1", "CF", 2D, 0, 0, 0, "SC", dQta, strError))
        ' 2 CF = 24 PZ, and 24/6 = 4 SC.
        Assert.Equal(4D, dQta)
        ' KG is none of A1's units, so the call returns False and the message names both units.
        Assert.False(oMenu.ConvQuantUM("PROVA", "A1", "KG", 2D, 0, 0, 0, "PZ", dQta, strError))
        Assert.Equal("Articolo A1: impossibile convertire da KG a PZ.", strError)
        ' An unknown article returns False with its own message.
        Assert.False(oMenu.ConvQuantUM("PROVA", "ZZ", "CF", 2D, 0, 0, 0, "PZ", dQta, strError))
        Assert.Equal("Articolo ZZ inesistente.", strError)
        ' dati dell'articolo passati dal chiamante: l'articolo non si legge
        Assert.True(oMenu.ConvQuantUM("PROVA", "ZZ", "CF", 2D, 0, 0, 0, "PZ", dQta, strError, -1, "PZ", "", 0, "CF", 10, "", ""))
        ' The trailing arguments supply the article data (main PZ, CF with conversion 10), so ZZ
        ' is never read: 2×10 = 20.
        Assert.Equal(20D, dQta)
    End Sub

    <Fact>
    Public Sub ConvQuantUMPEIntra2_DaMisureAvvisoSenzaMisureEUnitaIntra()
        ArticoloConUnita()
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim lstMsg As New List(Of String)
        ' Collects warnings raised as events rather than returned in strError.
        AddHandler oMenu.RemoteEvent, Sub(s As Object, ByRef e As NTSEventArgs) lstMsg.Add(e.Message)
        Dim dQta As Decimal, bDaMisure As Boolean, strError As String = ""

        ' 2 MQ con misure 1,5 x 2: 2 * 3 = 6 PZ
        Assert.True(oMenu.ConvQuantUMP("PROVA", "A1", "MQ", 2D, 1.5D, 2D, 0, dQta, bDaMisure, strError))
        ' The measurements give 1.5×2 = 3 PZ per MQ, so 2 MQ = 6 PZ, and bDaMisure reports that
        ' the formula was used.
        Assert.Equal(6D, dQta)
        Assert.True(bDaMisure)
        ' senza misure: avviso come evento, quantita' 0 e True
        Assert.True(oMenu.ConvQuantUMP("PROVA", "A1", "MQ", 2D, 0, 0, 0, dQta, bDaMisure, strError))
        ' Without measurements, the quantity is 0 yet the call returns True.
        Assert.Equal(0D, dQta)
        ' The only event is the warning asking for measurements.
        Assert.Equal({"Articolo A1: indicare le misure per calcolare la quantita' in PZ."}, lstMsg.ToArray)

        ' unita' Intra CF: 30 PZ = 2,5 CF
        Assert.True(oMenu.ConvQuantUMIntra2("PROVA", "A1", "PZ", 30D, 0, 0, 0, dQta))
        ' The Intra unit CF holds 12 PZ, so 30/12 = 2.5.
        Assert.Equal(2.5D, dQta)
        ' B1 has no Intra unit, giving False and quantity 0.
        Assert.False(oMenu.ConvQuantUMIntra2("PROVA", "B1", "PZ", 30D, 0, 0, 0, dQta))
        Assert.Equal(0D, dQta)
    End Sub

    <Fact>
    Public Sub ConvertiPrezzoperUMEGestioneUMPrezzo()
        ArticoloConUnita()
        ' Currency 1 has 3 decimals for unit prices (tb_ndecpu).
        oDb.Esegui("INSERT INTO tabvalu (tb_codvalu, tb_sigla, tb_ndec, tb_ndecpu) VALUES (1, 'USD', 2, 3)")
        oDb.Esegui("INSERT INTO listini (codditt, lc_codart, lc_listino, lc_unmis, lc_prezzo) VALUES ('PROVA', 'A1', 1, 'CF', 14)")
        Dim oMenu As CLELBMENU = NuovoMenu()

        ' 1,2345 al pezzo = 14,814 al cartone: 3 decimali nella valuta 1, 2 nella valuta di conto
        Dim dPrezzo As Decimal = 1.2345D
        ' 1.2345 per PZ × 12 = 14.814 per CF, which fits currency 1's 3 decimals.
        oMenu.ConvertiPrezzoperUM("PROVA", "A1", "CF", dPrezzo, 1)
        Assert.Equal(14.814D, dPrezzo)
        dPrezzo = 1.2345D
        oMenu.ConvertiPrezzoperUM("PROVA", "A1", "CF", dPrezzo, 0)
        ' With currency 0, the same 14.814 is rounded to 2 decimals, giving 14.81.
        Assert.Equal(14.81D, dPrezzo)
        dPrezzo = 1.2345D
        oMenu.ConvertiPrezzoperUM("PROVA", "A1", "KG", dPrezzo, 0)
        ' KG is not an A1 unit, so the ByRef price is left as it was.
        Assert.Equal(1.2345D, dPrezzo)

        ' prezzi per unita': solo con la gestione attiva, per un'unita' non principale che ha prezzi
        Assert.True(oMenu.GestioneUMPrezzo(True, "BSVEBOLL", "A", False, "A1", "CF", "PROVA"))
        ' The first argument off turns the check off.
        Assert.False(oMenu.GestioneUMPrezzo(False, "BSVEBOLL", "A", False, "A1", "CF", "PROVA"))
        ' PZ is the main unit, so the result is False.
        Assert.False(oMenu.GestioneUMPrezzo(True, "BSVEBOLL", "A", False, "A1", "PZ", "PROVA"))
        ' SC has no list prices, so the result is False.
        Assert.False(oMenu.GestioneUMPrezzo(True, "BSVEBOLL", "A", False, "A1", "SC", "PROVA"))
    End Sub
#End Region

#Region "Disponibilita' e ubicazione"
    <Fact>
    Public Sub LeggiDisponibilita_MagazzinoPiuMagazziniECommessa()
        ' The last cost comes from artico, not from artpro.
        oDb.Esegui("INSERT INTO artico (codditt, ar_codart, ar_ultcos) VALUES ('PROVA', 'A1', 7.5)")
        ' Warehouse 3 holds a large stock that the multi-warehouse call must leave out.
        oDb.Esegui("INSERT INTO artpro (codditt, ap_codart, ap_magaz, ap_esist, ap_ordin, ap_impeg, ap_prenot) VALUES " &
                   "('PROVA', 'A1', 1, 100, 20, 30, 5), ('PROVA', 'A1', 2, 50, 0, 10, 0), ('PROVA', 'A1', 3, 1000, 0, 0, 0)")
        ' Order 9 and order 8 share warehouse 1, so the order filter must keep only 9.
        oDb.Esegui("INSERT INTO artprox (codditt, apx_codart, apx_magaz, apx_commeca, apx_esist, apx_impeg) VALUES ('PROVA', 'A1', 1, 9, 40, 15), ('PROVA', 'A1', 1, 8, 99, 0)")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim dDisp, dNetta, dUltCost, dOrdinato, dImpegnato, dPrenotato As Decimal

        ' Net = stock − committed − reserved = 100 − 30 − 5 = 65; availability adds the 20 on
        ' order, giving 85.
        oMenu.LeggiDisponibilita("PROVA", "A1", 1, 0, 0, dDisp, dNetta, dUltCost, False, "", "", dOrdinato, dImpegnato, dPrenotato)
        ' 100 - 30 - 5 = 65; + 20 ordinati = 85
        Assert.Equal((85D, 65D, 7.5D), (dDisp, dNetta, dUltCost))
        ' The longer form also returns the three parts separately.
        Assert.Equal((20D, 30D, 5D), (dOrdinato, dImpegnato, dPrenotato))
        ' magazzini 1 e 2 (forma corta): 150 - 40 - 5 = 105; + 20 = 125
        oMenu.LeggiDisponibilita("PROVA", "A1", 1, 0, 0, dDisp, dNetta, dUltCost, False, "1,2", "")
        ' The list 1,2 sums both warehouses: 150 − 40 − 5 = 105 net, plus 20 on order = 125.
        ' Warehouse 3 is left out.
        Assert.Equal((125D, 105D), (dDisp, dNetta))
        ' per la commessa 9: 40 - 15
        oMenu.LeggiDisponibilita("PROVA", "A1", 1, 0, 9, dDisp, dNetta, dUltCost, True, "", "")
        ' With order 9 and the flag True, only the artprox row counts: 40 − 15 = 25, with nothing
        ' on order.
        Assert.Equal((25D, 25D), (dDisp, dNetta))
    End Sub

    <Fact>
    Public Sub TrovaUbicazionePerMagazzino_UbicazionePredefinitaOVuota()
        oDb.Esegui("INSERT INTO artdef (codditt, ad_codart, ad_magaz, ad_ubicaz) VALUES ('PROVA', 'A1', 1, 'A-01-02')")
        Dim oMenu As CLELBMENU = NuovoMenu()
        ' The default location is stored for each warehouse.
        Assert.Equal("A-01-02", oMenu.TrovaUbicazionePerMagazzino("PROVA", "A1", 1))
        ' A warehouse without a row gives an empty string.
        Assert.Equal("", oMenu.TrovaUbicazionePerMagazzino("PROVA", "A1", 2))
    End Sub
#End Region

#Region "Codici articolo"
    <Fact>
    Public Sub TrovaCodartDaBarcode_ArticoloUnitaQuantitaFaseEBarcodeInesistente()
        ' Barcode 8001 fixes phase 2, unit CF and quantity 12.
        oDb.Esegui("INSERT INTO barcode (codditt, bc_code, bc_codart, bc_fase, bc_unmis, bc_quant) VALUES ('PROVA', '8001', 'A1', 2, 'CF', 12)")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim strUnmis As String = "", dQuant, dColli As Decimal, nFase As Integer, strError As String = ""

        Assert.Equal("A1", oMenu.TrovaCodartDaBarcode("", "8001", "PROVA", strUnmis, dQuant, dColli, nFase, strError))
        ' The barcode's unit, quantity and phase are returned, colli comes back as 1, and strError
        ' stays empty.
        Assert.Equal(("CF", 12D, 1D, 2, ""), (strUnmis, dQuant, dColli, nFase, strError))
        Dim dsBarcode As DataSet = Nothing
        ' An unknown barcode returns an empty code, and dsBarcode still receives an empty BARCODE
        ' table.
        Assert.Equal("", oMenu.TrovaCodartDaBarcode("", "999", "PROVA", strUnmis, dQuant, dColli, nFase, strError, dsBarcode))
        Assert.Equal("Barcode 999 inesistente.", strError)
        Assert.Equal(0, dsBarcode.Tables("BARCODE").Rows.Count)
        ' le uscite restano quelle di prima
        Assert.Equal(("CF", 12D), (strUnmis, dQuant))
    End Sub

    <Fact>
    Public Sub CodiceDelConto_DaArticoloDaBarcodeEDiRitorno()
        ' A supplier code for A1 valid only for conto 7.
        oDb.Esegui("INSERT INTO codarfo (codditt, caf_codart, caf_conto, caf_codarfo) VALUES ('PROVA', 'A1', 7, 'FORN-A1')")
        oDb.Esegui("INSERT INTO barcode (codditt, bc_code, bc_codart) VALUES ('PROVA', '8001', 'A1')")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim strError As String = ""

        ' Looked up directly from the article code.
        Assert.Equal("FORN-A1", oMenu.TrovaCodarfoDaCodart("A1", 7, "PROVA", False, ""))
        ' With the flag True, the empty article code is resolved from barcode 8001 to A1 first.
        Assert.Equal("FORN-A1", oMenu.TrovaCodarfoDaCodart("", 7, "PROVA", True, "8001"))
        ' Conto 8 has no row, so the result is empty.
        Assert.Equal("", oMenu.TrovaCodarfoDaCodart("A1", 8, "PROVA", False, ""))
        Assert.Equal("A1", oMenu.TrovaCodartDaCodarfo("FORN-A1", 7, "PROVA", strError))
        Assert.Equal("", strError)
        ' The reverse lookup fails for conto 8 and fills strError.
        Assert.Equal("", oMenu.TrovaCodartDaCodarfo("FORN-A1", 8, "PROVA", strError))
        Assert.Equal("Codice articolo FORN-A1 del conto 8 inesistente.", strError)
    End Sub

    <Fact>
    Public Sub TrovaCodartDescrLinguaETrovaArticoUnMis()
        oDb.Esegui("INSERT INTO artico (codditt, ar_codart, ar_unmis) VALUES ('PROVA', 'A1', 'PZ')")
        oDb.Esegui("INSERT INTO artling (codditt, al_codart, al_lingua, al_descr, al_desint, al_note) VALUES ('PROVA', 'A1', 2, 'Screw', 'M6 steel', 'boxed')")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim strDescr As String = "", strDesint As String = "", strNote As String = ""

        ' Language 2 fills all three outputs.
        Assert.True(oMenu.TrovaCodartDescrLingua("PROVA", "A1", 2, strDescr, strDesint, strNote))
        Assert.Equal(("Screw", "M6 steel", "boxed"), (strDescr, strDesint, strNote))
        ' Language 3 has no row, so the call returns False.
        Assert.False(oMenu.TrovaCodartDescrLingua("PROVA", "A1", 3, strDescr, strDesint, strNote))
        Assert.Equal("PZ", oMenu.TrovaArticoUnMis("PROVA", "A1"))
        ' An unknown article yields an empty unit.
        Assert.Equal("", oMenu.TrovaArticoUnMis("PROVA", "ZZ"))
    End Sub

    <Fact>
    Public Sub LeggiArtproEIsTerzista_MagazziniSceltiEMagazzinoDelTerzista()
        oDb.Esegui("INSERT INTO artpro (codditt, ap_codart, ap_magaz, ap_esist) VALUES ('PROVA', 'A1', 1, 10), ('PROVA', 'A1', 2, 20), ('PROVA', 'A1', 3, 30)")
        oDb.Esegui("INSERT INTO tabmaga (codditt, tb_codmaga, tb_magconto) VALUES ('PROVA', 1, 0), ('PROVA', 5, 2001)")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim dttArtpro As DataTable = Nothing

        ' The list 1,3 returns those two warehouses, in the order 10 then 30.
        Assert.True(oMenu.LeggiArtpro("PROVA", "A1", 0, 0, "1,3", dttArtpro))
        Assert.Equal({10D, 30D}, dttArtpro.Rows.Cast(Of DataRow).Select(Function(r) CDec(r!ap_esist)).ToArray)
        ' An empty list with warehouse 2 returns that single row.
        Assert.True(oMenu.LeggiArtpro("PROVA", "A1", 0, 2, "", dttArtpro))
        Assert.Equal(20D, CDec(dttArtpro.Rows.Cast(Of DataRow).Single!ap_esist))
        Assert.False(oMenu.LeggiArtpro("PROVA", "ZZ", 0, 0, "", dttArtpro))
        ' With no rows the call returns False, but the table still has its columns.
        Assert.True(dttArtpro.Columns.Contains("ap_esist"))

        Assert.True(oMenu.IsTerzista("PROVA", 5))
        Assert.False(oMenu.IsTerzista("PROVA", 1))
        ' A warehouse missing from tabmaga gives False.
        Assert.False(oMenu.IsTerzista("PROVA", 9))
    End Sub

    <Fact>
    Public Sub TrovaEsistDaXpro_PerCommessaETCPerTagliaLottoEUbicazione()
        ' Warehouse 1 has a plain row, an order-9 row, and a lot-77 row at location U1 with size
        ' M. Warehouse 2 holds 500 that must stay out.
        oDb.Esegui("INSERT INTO artprox (codditt, apx_codart, apx_magaz, apx_commeca, apx_lotto, apx_ubicaz, apx_taglia, apx_esist, apx_ordin, apx_impeg) VALUES " &
                   "('PROVA', 'A1', 1, 0, 0, ' ', ' ', 10, 0, 0), ('PROVA', 'A1', 1, 9, 0, ' ', ' ', 4, 2, 1), ('PROVA', 'A1', 1, 0, 77, 'U1', 'M', 6, 0, 0), " &
                   "('PROVA', 'A1', 2, 0, 0, ' ', ' ', 500, 0, 0)")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim dOrdin, dImpeg, dPrenot As Decimal

        ' magazzino 1, tutto
        Assert.Equal(20D, oMenu.TrovaEsistDaXpro("PROVA", "A1", 1, 0, 0, 0, " ", dOrdin, dImpeg, dPrenot))
        ' With no filters, warehouse 1 sums 10 + 4 + 6 = 20; the quantities on order (2) and
        ' committed (1) come from the order-9 row.
        Assert.Equal((2D, 1D), (dOrdin, dImpeg))
        ' Order 9 alone gives 4.
        Assert.Equal(4D, oMenu.TrovaEsistDaXpro("PROVA", "A1", 1, 9, 0, 0, " ", dOrdin, dImpeg, dPrenot))
        ' Size M matches only the lot-77 row.
        Assert.Equal(6D, oMenu.TrovaEsistDaXproTC("PROVA", "A1", 1, "M"))
        ' A blank size with lot 77 and location U1 finds the same row.
        Assert.Equal(6D, oMenu.TrovaEsistDaXproTC("PROVA", "A1", 1, " ", 0, 77, 0, "U1"))
        ' No row has size L.
        Assert.Equal(0D, oMenu.TrovaEsistDaXproTC("PROVA", "A1", 1, "L"))
    End Sub

    <Fact>
    Public Sub LeggiCodpagaCltipbEAgenteGestitoSCPR()
        oDb.Esegui("INSERT INTO cltipb (codditt, cb_conto, cb_tipobf, cb_codpaga) VALUES ('PROVA', 7, 2, 30)")
        ' Agent 5 has S and agent 6 has N; agent 99 has no row.
        oDb.Esegui("INSERT INTO tabcage (codditt, tb_codcage, tb_gestscpr) VALUES ('PROVA', 5, 'S'), ('PROVA', 6, 'N')")
        Dim oMenu As CLELBMENU = NuovoMenu()

        Assert.Equal(30, oMenu.LeggiCodpagaCltipb("PROVA", 7, 2))
        ' Document type 3 has no row, so the result is 0.
        Assert.Equal(0, oMenu.LeggiCodpagaCltipb("PROVA", 7, 3))
        Assert.True(oMenu.AgenteGestitoSCPR("PROVA", 5))
        Assert.False(oMenu.AgenteGestitoSCPR("PROVA", 6))
        Assert.False(oMenu.AgenteGestitoSCPR("PROVA", 99))
    End Sub
#End Region

#Region "Organigramma e allegati"
    <Fact>
    Public Sub LegOrgaDitt_DescrizioneDellaRisorsaODelContattoEErrori()
        ' Row 7 has two name parts, row 8 has a contact code 4 with no second part, and row 9 has
        ' neither.
        oDb.Esegui("INSERT INTO organig (codditt, og_progr, og_descont, og_descont2, og_codcont) VALUES " &
                   "('PROVA', 7, 'Mario', 'Rossi', 0), ('PROVA', 8, 'X', '', 4), ('PROVA', 9, '', '', 0)")
        oDb.Esegui("INSERT INTO tabcont (codditt, tb_codcont, tb_descont, tb_descont2) VALUES ('PROVA', 4, 'Ufficio', 'Acquisti')")
        Dim oMenu As CLELBMENU = NuovoMenu()

        ' strOut starts as ? so each case shows whether the call cleared or filled it.
        Dim Decodifica = Function(strValore As String, bObbl As Boolean) As (Boolean, String, String)
                             Dim strOut As String = "?", strError As String = ""
                             Dim bOk As Boolean = oMenu.LegOrgaDitt("PROVA", strValore, bObbl, strOut, strError)
                             Return (bOk, strOut, strError)
                         End Function
        ' 007 finds row 7, and the two parts are joined with a space.
        Assert.Equal((True, "Mario Rossi", ""), Decodifica("007", True))
        ' Row 8's contact code reads its description from tabcont.
        Assert.Equal((True, "Ufficio Acquisti", ""), Decodifica("8", False))
        ' vuoto e non obbligatorio: nessun errore
        Assert.Equal((False, "", ""), Decodifica("0", False))
        ' An empty value that is required fails with a message.
        Assert.Equal((False, "", "Risorsa-Contatto obbligatorio."), Decodifica("", True))
        ' Row 9 has no text and no contact code.
        Assert.Equal((False, "", "Dati insufficenti per effettuare la decodifica."), Decodifica("9", False))
        ' Row 10 does not exist.
        Assert.Equal((False, "", "Risorsa-Contatto inesistente."), Decodifica("10", False))
    End Sub

    <Fact>
    Public Sub ScriviAllole_SottocartellaENomeSovrascritturaEPercorsoFuoriCartella()
        ' GeneraAllole enables writing for BSVEBOLL, and the folder option sets the base folder
        ' C:\Doc.
        oDb.Esegui("INSERT INTO impostazioni VALUES ('PROVA', 'BSVEBOLL', 'OPZIONI', '.', 'GeneraAllole', '-1'), ('PROVA', 'BS--AOLE', 'OPZIONI', '.', 'Cartella_per_documenti', 'C:\Doc')")
        Dim oMenu As CLELBMENU = NuovoMenu()
        ' Only the description, the overwrite flag and the path vary; the document keys are fixed,
        ' with document number 15.
        Dim Scrivi = Function(strDescr As String, bSovrascrivi As Boolean, strPercorso As String) _
                         oMenu.ScriviAllole("PROVA", "BSVEBOLL", "DOC", "A", "FAT", 2024, "A", 15, 0, 0, 0, "", 0, 0, "", strDescr, bSovrascrivi, strPercorso)

        ' la cartella si confronta senza maiuscole
        Assert.True(Scrivi("Fattura", False, "c:\DOC\a\b\f.pdf"))
        ' With overwrite on, the same file reuses row 1 and replaces its description.
        Assert.True(Scrivi("Fattura firmata", True, "C:\Doc\a\b\f.pdf"))
        ' A path outside C:\Doc is stored whole in the file name with an empty folder.
        Assert.True(Scrivi("Altro", True, "D:\Altro\g.pdf"))
        ' A file directly in C:\Doc has an empty subfolder.
        Assert.True(Scrivi("Diretto", False, "C:\Doc\h.pdf"))

        Dim dttAlle As DataTable = Tabella("SELECT ao_progress, ao_descr, ao_percorso, ao_nomefile, ao_numdoc FROM allole ORDER BY ao_progress")
        ' Four calls leave three rows numbered 1 to 3, with the subfolder a\b kept relative to
        ' C:\Doc.
        Assert.Equal({"1|Fattura firmata|a\b|f.pdf|15", "2|Altro||D:\Altro\g.pdf|15", "3|Diretto||h.pdf|15"},
                     dttAlle.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).ToArray)
    End Sub

    <Fact>
    Public Sub ScriviAllole_OpzioneSpentaNonScriveECartellaPredefinitaOffice()
        ' Writing is enabled only for BSVEBOLL, and no folder option is set.
        oDb.Esegui("INSERT INTO impostazioni VALUES ('PROVA', 'BSVEBOLL', 'OPZIONI', '.', 'GeneraAllole', '-1')")
        Dim oMenu As CLELBMENU = NuovoMenu()
        ' With no folder option, this folder serves as the base.
        oMenu.oApp.OfficeDir = "C:\Office"

        ' BSVEFATT is not enabled, so nothing is written.
        Assert.False(oMenu.ScriviAllole("PROVA", "BSVEFATT", "DOC", "A", "FAT", 2024, "A", 15, 0, 0, 0, "", 0, 0, "", "x", False, "C:\Office\x\y.pdf"))
        Assert.Equal(0, Conta("SELECT COUNT(*) FROM allole"))
        Assert.True(oMenu.ScriviAllole("PROVA", "BSVEBOLL", "DOC", "A", "FAT", 2024, "A", 15, 0, 0, 0, "", 0, 0, "", "x", False, "C:\Office\x\y.pdf"))
        Dim dtrAlle As DataRow = Tabella("SELECT ao_percorso, ao_nomefile FROM allole").Rows(0)
        ' The path is split relative to C:\Office into x and y.pdf.
        Assert.Equal(("x", "y.pdf"), (CStr(dtrAlle!ao_percorso), CStr(dtrAlle!ao_nomefile)))
    End Sub
#End Region

End Class
