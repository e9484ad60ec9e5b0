''' <summary>
''' Init: l'entity parte con il suo strato dati e le opzioni UsaVecchiaCerca* scelgono la ricerca vecchia o nuova.
''' </summary>
Public Class AvvioTests
    Inherits TestDb

    Public Sub New(ByVal oFixture As DbFixture)
        MyBase.New(oFixture)
    End Sub

    <Fact>
    Public Sub Init_StratoDatiEOpzioniUsaVecchiaCerca()
        oDb.Esegui("INSERT INTO impostazioni VALUES ('', 'OPZIONI', '.', '.', 'UsaVecchiaCercaPrezzo', '-1'), ('', 'OPZIONI', '.', '.', 'UsaVecchiaCercaSconti', '1')")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Assert.IsType(Of CLDLBMENU)(oMenu.oCldComm)
        Assert.Same(oMenu.ocldBase, oMenu.oCldComm)
        Assert.True(oMenu.bUsaVecchiaCercaPrezzo)
        Assert.False(oMenu.bUsaVecchiaCercaSconti)
        ' senza opzione: le classi standard usano la ricerca nuova
        Assert.False(oMenu.bUsaVecchiaCercaProvvigioni)
    End Sub

End Class
