''' <summary>
''' Catalogo: giorni lavorativi, articolo da catalogo esterno, scrittura di prezzi, sconti e provvigioni,
''' campi e finestre di ricerca dei livelli gerarchici.
''' </summary>
Public Class CatalogoTests
    Inherits TestDb

    Public Sub New(ByVal oFixture As DbFixture)
        MyBase.New(oFixture)
    End Sub

    ''' <summary>
    ''' Without calendar rows, DateAddEx with interval "d" counts only Monday to Friday in both
    ''' directions: one day after a Friday is the next Monday, and one day before that Monday is the
    ''' Friday. Passing a trailing 0, the same value as the cc_codcent of the calendar rows inserted
    ''' below, gives the same result while those rows are absent.
    ''' </summary>
    <Fact>
    Public Sub DateAddEx_GiorniLavorativiWeekendECalendario()
        Dim oMenu As CLELBMENU = NuovoMenu()
        ' senza calendario: si saltano sabato e domenica (venerdi' 11/12/2026)
        Assert.Equal(New Date(2026, 12, 14), oMenu.DateAddEx("PROVA", "d", 1, New Date(2026, 12, 11)))
        Assert.Equal(New Date(2026, 12, 11), oMenu.DateAddEx("PROVA", "d", -1, New Date(2026, 12, 14)))
        Assert.Equal(New Date(2026, 12, 14), oMenu.DateAddEx("PROVA", "d", 1, New Date(2026, 12, 11), 0))
        ' calendario della ditta: lunedi' 14 festivo, sabato 12 lavorativo
        oDb.Esegui("INSERT INTO calcent (codditt, cc_codcent, cc_data, cc_lavora) VALUES ('PROVA', 0, $1, 'N'), ('PROVA', 0, $2, 'S')",
                   New Date(2026, 12, 14), New Date(2026, 12, 12))
        ' Two working days from the Friday: Saturday counts because its calendar row says 'S',
        ' Sunday is skipped, and Monday is skipped because its row says 'N', so the second day is
        ' the Tuesday.
        Assert.Equal(New Date(2026, 12, 15), oMenu.DateAddEx("PROVA", "d", 2, New Date(2026, 12, 11), 0))
        ' Going back one working day from the Tuesday skips the Monday holiday and Sunday and
        ' stops on the Saturday that the calendar marks as worked.
        Assert.Equal(New Date(2026, 12, 12), oMenu.DateAddEx("PROVA", "d", -1, New Date(2026, 12, 15), 0))
        ' intervalli diversi da "d": DateAdd normale
        Assert.Equal(New Date(2027, 1, 11), oMenu.DateAddEx("PROVA", "m", 1, New Date(2026, 12, 11), 0))
    End Sub

    <Fact>
    Public Sub CreaArticoDaArtest_ControlliECreazioneConListini()
        ' The catalogue row is keyed by company, supplier code F-100, supplier 501 and brand 7,
        ' the same three values later passed to CreaArticoDaArtest as strings. Its public price of
        ' 12.5 is the one checked below.
        oDb.Esegui("INSERT INTO artest (codditt, ae_codartf, ae_forn, ae_codmarc, ae_descr, ae_unmis, ae_przpubb, ae_przingr) VALUES ('PROVA', 'F-100', 501, '7', 'Vite inox', 'PZ', 12.5, 8)")
        oDb.Esegui("INSERT INTO tabling (tb_codling, tb_desling) VALUES (1, 'Italiano'), (2, 'Inglese')")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim strErr As String = ""
        ' manca la lingua 3
        Assert.False(oMenu.TestPreImportaArticoDaArtest("PROVA", strErr))
        Assert.Contains("Codice lingua 3 mancante", strErr)
        ' lingua 3 senza descrizione
        oDb.Esegui("INSERT INTO tabling (tb_codling, tb_desling) VALUES (3, '')")
        Assert.False(oMenu.TestPreImportaArticoDaArtest("PROVA", strErr))
        Assert.Contains("Descrizione codice lingua 3", strErr)
        oDb.Esegui("UPDATE tabling SET tb_desling = 'Tedesco' WHERE tb_codling = 3")
        ' tipo 2 senza lunghezza dell'estensione
        oDb.Esegui("INSERT INTO impostazioni VALUES ('PROVA', 'BSMGARTI', 'OPZIONI', '.', 'CodartDaCatalogoTipoGen', '2')")
        Assert.False(oMenu.TestPreImportaArticoDaArtest("PROVA", strErr))
        Assert.Contains("GeneraCodiceLungExt", strErr)
        oDb.Esegui("DELETE FROM impostazioni")
        ' Cleared so that a message left over from the failed checks above cannot pass for one
        ' produced by the calls that follow.
        strErr = ""
        Assert.True(oMenu.TestPreImportaArticoDaArtest("PROVA", strErr))

        Dim strCodart As String = ""
        Assert.True(oMenu.CreaArticoDaArtest("PROVA", "F-100", "501", "7", strCodart, strErr))
        ' With the default generation type, the new article code is the supplier's own code.
        Assert.Equal("F-100", strCodart)
        ' il prezzo pubblico (listino 11) si ritrova con CercaPrezzo
        Dim dPrezzo, dPrelist As Decimal
        Dim strPrzNet As String = ""
        Assert.True(oMenu.CercaPrezzo("PROVA", strCodart, 0, 0, 11, "PZ", 0, "", False, 0, 0, Date.Today, 0, 1, dPrezzo, dPrelist, 0, strPrzNet))
        Assert.Equal(12.5D, dPrezzo)
        ' seconda volta: il codice esiste gia'; riga di catalogo assente
        Assert.False(oMenu.CreaArticoDaArtest("PROVA", "F-100", "501", "7", strCodart, strErr))
        Assert.False(oMenu.CreaArticoDaArtest("PROVA", "F-999", "501", "7", strCodart, strErr))
        Assert.NotEqual("", strErr)
    End Sub

    <Fact>
    Public Sub ScriviPrezzoScontoProvvig_RitrovatiDalleRicerche()
        oDb.Esegui("INSERT INTO artico (codditt, ar_codart, ar_descr, ar_unmis) VALUES ('PROVA', 'A1', 'Articolo', 'PZ')")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim dtDal As New Date(2026, 1, 1)
        ' Both calls use the same article, keys and start date. The second one, whose last flag is
        ' True, changes the price to 10 on the existing row instead of adding a row, so listini
        ' keeps exactly one row.
        oMenu.ScriviPrezzo("PROVA", "A1", 0, 0, " ", 1, 0, 0, "PZ", 0, 0, dtDal, 9.5D, Nothing, 1, 0, "", "N", False)
        ' aggiornamento della stessa riga
        oMenu.ScriviPrezzo("PROVA", "A1", 0, 0, " ", 1, 0, 0, "PZ", 0, 0, dtDal, 10D, Nothing, 1, 0, "", "N", True)
        Assert.Equal(1, NuovoDal().LeggiTabella("SELECT 1 FROM listini").Rows.Count)
        ' The 10 and 5 written as the first two discount rates come back as dSc1 and dSc2. The 3
        ' passed to ScriviProvvig is passed again as the tenth argument of CercaProvv, which then
        ' finds the 4.5 rate.
        Assert.True(oMenu.ScriviSconto("PROVA", "A1", 0, 0, 0, 0, 0, 0, 0, dtDal, Nothing, "PZ", 10, 5, 0, 0, 0, 0, False))
        Assert.True(oMenu.ScriviProvvig("PROVA", "A1", 3, 0, 0, 0, 0, dtDal, Nothing, 4.5D, 0, "PZ", False))

        Dim dPrezzo, dPrelist As Decimal
        Dim strPrzNet As String = ""
        ' The search date falls after the start date used by the writes, and no end date was given
        ' (Nothing), so the rows written above apply.
        Assert.True(oMenu.CercaPrezzo("PROVA", "A1", 0, 0, 1, "PZ", 0, "", False, 0, 0, New Date(2026, 6, 1), 0, 1, dPrezzo, dPrelist, 0, strPrzNet))
        Assert.Equal(10D, dPrezzo)
        Dim dSc1, dSc2, dSc3, dSc4, dSc5, dSc6 As Decimal
        Assert.True(oMenu.CercaSconti("PROVA", "A1", 0, 0, 0, "", False, 0, New Date(2026, 6, 1), 1, dSc1, dSc2, dSc3, dSc4, dSc5, dSc6, 0, "N"))
        Assert.Equal(10D, dSc1)
        Assert.Equal(5D, dSc2)
        Dim dProvv As Decimal
        Assert.True(oMenu.CercaProvv("PROVA", "A1", 0, 0, 0, "", False, 0, New Date(2026, 6, 1), 3, 0, 0, 0, 0, 0, 0, 0, 0, 10D, "PZ", 1, dProvv))
        Assert.Equal(4.5D, dProvv)
    End Sub

    <Fact>
    Public Sub LeggiCampiPerHlvlETrovaNomeZoomHlvl()
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim dttCampi As DataTable = Nothing
        ' LeggiCampiPerHlvl returns a table with one row per column of the named table, exposed
        ' through column_name. An unknown table gives False.
        Assert.True(oMenu.LeggiCampiPerHlvl("TESTMAG", dttCampi))
        Assert.Contains(dttCampi.Rows.Cast(Of DataRow), Function(r) CStr(r!column_name) = "tm_causale")
        Assert.False(oMenu.LeggiCampiPerHlvl("NONESISTE", dttCampi))
        ' campi corretti (TM_, WX_, PN_) e ricerca di ripiego
        Assert.Equal("ZOOMTABCAUM", oMenu.TrovaNomeZoomHlvl("testmag.tm_causale"))
        Assert.Equal("ZOOMTABCAUM", oMenu.TrovaNomeZoomHlvl("TESTMAG.TM_CAUSTRA"))
        Assert.Equal("ZOOMTABVALU", oMenu.TrovaNomeZoomHlvl("CAMBI.WX_CODVALU"))
        Assert.Equal("ZOOMTABVALU", oMenu.TrovaNomeZoomHlvl("PRINOT.PN_CODVALU"))
        Assert.Equal("ZOOMHLVL", oMenu.TrovaNomeZoomHlvl("ARTICO.AR_NONESISTE"))
        ' i nomi elencati vincono sui frammenti: il conto del cliente/fornitore, un altro CONTO al fornitore
        Assert.Equal("ZOOMANAGRAC", oMenu.TrovaNomeZoomHlvl("ANAGRA.AN_CONTO"))
        Assert.Equal("ZOOMANAGRAF", oMenu.TrovaNomeZoomHlvl("XYZ.XY_CONTO"))
    End Sub

End Class
