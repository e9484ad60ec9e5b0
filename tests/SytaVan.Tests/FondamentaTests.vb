''' <summary>
''' Le regole dello strato dati su cui poggiano i lavori: decodifiche, opzioni, numeratori.
''' </summary>
Public Class FondamentaTests
    Inherits TestDb

    ''' <summary>
    ''' Each test gets its database through the DbFixture that is passed on to TestDb.
    ''' </summary>
    Public Sub New(ByVal oFixture As DbFixture)
        MyBase.New(oFixture)
    End Sub

    <Fact>
    Public Sub ValCodiceDb_TrovaENonTrova_TabellaNuovaConLeColonne()
        ' Seeds one VAT code, 22 with rate 22, so that "22" is found and "10" is not.
        oDb.Esegui("INSERT INTO tabciva (tb_codciva, tb_desciva, tb_aliq) VALUES (22, 'Ordinaria', 22)")
        Dim oDal As CLDLBMENU = NuovoDal()
        Dim dttCiva As New DataTable
        Dim strDescr As String = ""

        ' On a hit ValCodiceDb returns True, puts the description in strDescr and the matching row
        ' in dttCiva.
        Assert.True(oDal.ValCodiceDb("22", "PROVA", "TABCIVA", "N", strDescr, dttCiva))
        Assert.Equal("Ordinaria", strDescr)
        Assert.Equal(22D, CDec(dttCiva.Rows(0)!tb_aliq))
        ' Keeps the first table, so the miss below can show that it hands back a new table and
        ' leaves this one untouched.
        Dim dttPrima As DataTable = dttCiva

        ' On a miss the result is False, and dttCiva becomes a new empty table, outside any
        ' DataSet, that still has the tb_aliq column.
        Assert.False(oDal.ValCodiceDb("10", "PROVA", "TABCIVA", "N", strDescr, dttCiva))
        Assert.Equal(0, dttCiva.Rows.Count)
        Assert.True(dttCiva.Columns.Contains("tb_aliq"))
        Assert.Null(dttCiva.DataSet)
        Assert.NotSame(dttPrima, dttCiva)
        Assert.Equal(1, dttPrima.Rows.Count)
    End Sub

    <Fact>
    Public Sub GetSettingBusDitt_ValoreRegistratoOppureDefault()
        oDb.Esegui("INSERT INTO impostazioni VALUES ('PROVA', 'OPZIONI', '.', '.', 'TipoCalcoloBolli', 'D')")
        Dim oDal As CLDLBMENU = NuovoDal()
        ' The stored value is returned only for ditta PROVA. ALTRA, and GetSettingBus with no
        ' ditta, both fall back to the default "X".
        Assert.Equal("D", oDal.GetSettingBusDitt("PROVA", "OPZIONI", ".", ".", "TipoCalcoloBolli", "X", " ", "X"))
        Assert.Equal("X", oDal.GetSettingBusDitt("ALTRA", "OPZIONI", ".", ".", "TipoCalcoloBolli", "X", " ", "X"))
        Assert.Equal("X", oDal.GetSettingBus("OPZIONI", ".", ".", "TipoCalcoloBolli", "X", " ", "X"))
    End Sub

    <Fact>
    Public Sub LegNumaAggNuma_DueEstrazioniDannoNumeriCrescenti()
        Dim oDal As CLDLBMENU = NuovoDal()
        Dim strErr As String = ""
        ' With no PK numerator row, LegNuma reads 1 and AggNuma registers 1 and returns it.
        Dim lPrimo As Integer = oDal.AggNuma("PROVA", "PK", " ", 0, oDal.LegNuma("PROVA", "PK", " ", 0, True), True, False, strErr, Nothing)
        ' due letture prima della registrazione: la seconda non riusa il numero
        Dim lLetto As Integer = oDal.LegNuma("PROVA", "PK", " ", 0, True)
        oDal.AggNuma("PROVA", "PK", " ", 0, lLetto, True, False, strErr, Nothing)
        ' lLetto (2) was already registered by the previous call, so registering it again gives 3
        ' instead of reusing 2.
        Dim lTerzo As Integer = oDal.AggNuma("PROVA", "PK", " ", 0, lLetto, True, False, strErr, Nothing)
        Assert.Equal("", strErr)
        Assert.Equal(1, lPrimo)
        Assert.Equal(2, lLetto)
        Assert.Equal(3, lTerzo)
    End Sub

End Class
