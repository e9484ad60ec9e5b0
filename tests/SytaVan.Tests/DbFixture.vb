Imports Npgsql

''' <summary>
''' Un database nuovo per l'esecuzione dei test, creato da src/db/schema.sql; cultura it-IT.
''' SYTAVAN_DB punta al database dei test, cosi' Init dell'entity lo usa.
''' </summary>
Public Class DbFixture
    Implements IDisposable

    Public ReadOnly strConnessione As String
    Private ReadOnly strServer As String
    Private ReadOnly strNomeDb As String = "sytavan_test_" & Environment.ProcessId

    Public Sub New()
        ImpostaCultura()
        Dim csb As New NpgsqlConnectionStringBuilder(If(Environment.GetEnvironmentVariable("SYTAVAN_DB"), CLD__BASE.CONNESSIONE_DEFAULT))
        csb.Database = "postgres"
        strServer = csb.ToString
        EseguiSu(strServer, "DROP DATABASE IF EXISTS " & strNomeDb)
        EseguiSu(strServer, "CREATE DATABASE " & strNomeDb)
        csb.Database = strNomeDb
        strConnessione = csb.ToString
        EseguiSu(strConnessione, IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "db", "schema.sql")))
        Environment.SetEnvironmentVariable("SYTAVAN_DB", strConnessione)
    End Sub

    Public Shared Sub ImpostaCultura()
        Dim oCultura As New CultureInfo("it-IT")
        CultureInfo.DefaultThreadCurrentCulture = oCultura
        CultureInfo.DefaultThreadCurrentUICulture = oCultura
        CultureInfo.CurrentCulture = oCultura
        CultureInfo.CurrentUICulture = oCultura
    End Sub

    Private Shared Sub EseguiSu(ByVal strConn As String, ByVal strSQL As String, ByVal ParamArray oParam() As Object)
        Using dbConn As New NpgsqlConnection(strConn)
            dbConn.Open()
            Using dbCmd As New NpgsqlCommand(strSQL, dbConn)
                For Each oPar As Object In oParam
                    dbCmd.Parameters.Add(New NpgsqlParameter With {.Value = oPar})
                Next
                dbCmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' righe di prova: parametri $1, $2...
    Public Sub Esegui(ByVal strSQL As String, ByVal ParamArray oParam() As Object)
        EseguiSu(strConnessione, strSQL, oParam)
    End Sub

    ' svuota tutte le tabelle
    Public Sub Svuota()
        Esegui("DO $$ DECLARE r record; BEGIN FOR r IN SELECT tablename FROM pg_tables WHERE schemaname = 'public' LOOP " &
               "EXECUTE 'TRUNCATE TABLE ' || quote_ident(r.tablename) || ' CASCADE'; END LOOP; END $$")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        NpgsqlConnection.ClearAllPools()
        EseguiSu(strServer, "DROP DATABASE IF EXISTS " & strNomeDb & " WITH (FORCE)")
    End Sub

End Class

<CollectionDefinition("Db")>
Public Class DbCollection
    Implements ICollectionFixture(Of DbFixture)
End Class

''' <summary>
''' Base dei test: tabelle vuote e cultura it-IT a ogni test.
''' </summary>
<Collection("Db")>
Public MustInherit Class TestDb

    Protected ReadOnly oDb As DbFixture

    Protected Sub New(ByVal oFixture As DbFixture)
        oDb = oFixture
        DbFixture.ImpostaCultura()
        oDb.Svuota()
    End Sub

    ' strato dati avviato come fa Init dell'entity
    Protected Function NuovoDal(Optional ByVal strDitta As String = "PROVA") As CLDLBMENU
        Dim oDal As New CLDLBMENU
        oDal.Init(New CLE__APP(strDitta))
        Return oDal
    End Function

    ' l'entity come la crea il chiamante: Init costruisce CLDLBMENU sul database dei test
    Protected Function NuovoMenu(Optional ByVal strDitta As String = "PROVA") As CLELBMENU
        Dim oMenu As New CLELBMENU
        oMenu.Init(New CLE__APP(strDitta), Nothing, Nothing, "", False, "", "")
        Return oMenu
    End Function

End Class
