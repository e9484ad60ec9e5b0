Imports System.IO
Imports Npgsql

''' <summary>
''' Liste di prelievo (CreaPicking: file .PIK o tabelle TESTPIC/MOVPIC, CreaPickingGetAllBarcode, GetAscServDir,
''' GetPikDir) e numeri di commessa (GeneraNumCommeca). Senza moduli di licenza l'opzione UsaNuovoPicking
''' sceglie: "N" (o assente) il file, ogni altro valore le tabelle.
''' </summary>
Public Class PickingTests
    Inherits TestDb
    Implements IDisposable

    ''' <summary>
    ''' A folder unique to each test instance, ending in "/". The constructor adds its "pik/"
    ''' subfolder and Dispose removes the whole tree, so no file outlives a test.
    ''' </summary>
    Private ReadOnly strTmp As String = Path.Combine(Path.GetTempPath(), "pik_" & Guid.NewGuid.ToString("N")) & "/"

    Public Sub New(ByVal oFixture As DbFixture)
        MyBase.New(oFixture)
        Directory.CreateDirectory(strTmp & "pik/")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(strTmp, True)
    End Sub

#Region "Aiuti"
    ' clienti, destinazione 2, magazzino 1, vettore 3, articoli, lotto 7 di VITE, barcode
    Private Sub SeminaAnagrafiche()
        oDb.Esegui("INSERT INTO anagra (codditt, an_conto, an_descr1, an_descr2, an_indir, an_cap, an_citta, an_prov) VALUES ('PROVA', 1001, 'Rossi Srl', 'Filiale', 'Via Roma 1', '20100', 'Milano', 'MI')")
        oDb.Esegui("INSERT INTO destdiv (codditt, dd_coddest, dd_conto, dd_nomdest, dd_nomdest2, dd_inddest, dd_capdest, dd_locdest, dd_prodest) VALUES ('PROVA', 2, 1001, 'Magazzino Rossi', 'Reparto B', 'Via Po 5', '10100', 'Torino', 'TO')")
        oDb.Esegui("INSERT INTO tabmaga (codditt, tb_codmaga, tb_desmaga) VALUES ('PROVA', 1, 'Sede')")
        oDb.Esegui("INSERT INTO tabvett (tb_codvett, tb_desvett) VALUES (3, 'Corriere Veloce')")
        ' VITE uses locations (default A1), PC uses serial numbers (default B2), and MAGLIA has
        ' size table 5. The picking tests depend on these three behaviours.
        oDb.Esegui("INSERT INTO artico (codditt, ar_codart, ar_gesubic, ar_ubicaz, ar_gestmatr, ar_codtagl, ar_gruppo) VALUES " &
                   "('PROVA', 'VITE', 'S', 'A1', 'N', 0, 3), ('PROVA', 'PC', 'N', 'B2', 'S', 0, 0), ('PROVA', 'MAGLIA', 'N', ' ', 'N', 5, 0)")
        ' The alphanumeric code of lot 7 is what table mode writes in mp_codalflot for the VITE
        ' row.
        oDb.Esegui("INSERT INTO analotti (codditt, alo_lotto, alo_codart, alo_lottox) VALUES ('PROVA', 7, 'VITE', 'L-2026-07')")
        ' VITE: per unita' CF il codice che viene dopo in ordine, cosi' si vede che vince l'unita' di riga
        oDb.Esegui("INSERT INTO barcode (codditt, bc_code, bc_codart, bc_fase, bc_unmis, bc_quant) VALUES " &
                   "('PROVA', 'A-PZ', 'VITE', 0, 'PZ', 1), ('PROVA', 'B-CF', 'VITE', 0, 'CF', 12), ('PROVA', '900', 'PC', 0, 'CT', 1.5)")
    End Sub

    ' documento W/2026/A/lNumdoc: riga 1 VITE (3 colli da 36, lotto 7), riga 2 PC con le matricole SN1 e SN2
    Private Sub SeminaDocumento(ByVal lNumdoc As Integer, Optional ByVal nCoddest As Integer = 2, Optional ByVal nMagaz As Integer = 1, Optional ByVal lConto As Integer = 1001)
        ' The date 30/03/2026 appears as "300326" in the file and as 2026-03-30 in testpic. In the
        ' file the CRLF notes become "Fragile Alto".
        oDb.Esegui("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_datdoc, tm_conto, tm_coddest, tm_magaz, tm_riferim, tm_vettor, tm_aspetto, tm_totcoll, tm_peso, tm_pesonetto, tm_note) " &
                   "VALUES ('PROVA', 'W', 2026, 'A', $1, $2, $3, $4, $5, 'RIF1', 3, 'Scatole', 4, 12.5, 11, $6)",
                   lNumdoc, New Date(2026, 3, 30), lConto, nCoddest, nMagaz, "Fragile" & vbCrLf & "Alto")
        ' The VITE row has its own location S5, and S5 is what the picking shows instead of the
        ' article's A1. The PC row has a blank location, so B2 from artico is used.
        oDb.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_descr, mm_unmis, mm_ump, mm_colli, mm_quant, mm_ubicaz, mm_lotto) VALUES " &
                   "('PROVA', 'W', 2026, 'A', $1, 1, 'VITE', 'Vite M4', 'CF', 'PZ', 3, 36, 'S5', 7), " &
                   "('PROVA', 'W', 2026, 'A', $1, 2, 'PC', 'Computer', 'PZ', 'PZ', 0, 2, ' ', 0)", lNumdoc)
        ' Two serials of quantity 1 each for row 2. The picking turns the PC row of quantity 2
        ' into two records of quantity 1, one per serial.
        oDb.Esegui("INSERT INTO movmatr (codditt, mma_tipork, mma_anno, mma_serie, mma_numdoc, mma_riga, mma_rigaa, mma_matric, mma_quant) VALUES " &
                   "('PROVA', 'W', 2026, 'A', $1, 2, 1, 'SN1', 1), ('PROVA', 'W', 2026, 'A', $1, 2, 2, 'SN2', 1)", lNumdoc)
    End Sub

    Private Sub Opzione(ByVal strDitta As String, ByVal strProgramma As String, ByVal strSezione As String, ByVal strChiave As String, ByVal strValore As String)
        ' This is an upsert, so a test can switch an option mid-run, for example UsaNuovoPicking
        ' from "S" to "N", without a duplicate-key error.
        oDb.Esegui("INSERT INTO impostazioni VALUES ($1, $2, $3, '.', $4, $5) ON CONFLICT (codditt, im_programma, im_sezione, im_sottosez, im_chiave, im_utente) DO UPDATE SET im_valore = EXCLUDED.im_valore",
                   strDitta, strProgramma, strSezione, strChiave, strValore)
    End Sub

    ' entity con RptDir che ha una '\' (la cartella ASC e' strTmp & "Rpt\Asc\") e la cartella PikDir strTmp & "pik/"
    Private Function NuovoMenuPicking() As CLELBMENU
        Dim oMenu As CLELBMENU = NuovoMenu()
        ' The user name ends up in tp_opnome and in the last header field of the file.
        oMenu.oApp.User.Nome = "mario"
        ' RptDir ends with '\'. The ASC folder is cut from it and created below, so the ASC check
        ' passes by default.
        oMenu.oApp.RptDir = strTmp & "Rpt\"
        Directory.CreateDirectory(strTmp & "Rpt\Asc\")
        ' The PikDir option is stored with an empty ditta, and its files are then found under
        ' "pik/".
        Opzione("", "OPZIONI", ".", "PikDir", strTmp & "pik/")
        Return oMenu
    End Function

    Private Function Leggi(ByVal strSQL As String, ByVal ParamArray oParam() As Object) As DataTable
        Dim dtt As New DataTable
        ' Opens its own connection on each call. The values in oParam bind in order to $1, $2 and
        ' so on.
        Using dbConn As New NpgsqlConnection(oDb.strConnessione)
            Using dbCmd As New NpgsqlCommand(strSQL, dbConn)
                For Each oPar As Object In oParam
                    dbCmd.Parameters.Add(New NpgsqlParameter With {.Value = oPar})
                Next
                Using dbAda As New NpgsqlDataAdapter(dbCmd)
                    dbAda.Fill(dtt)
                End Using
            End Using
        End Using
        Return dtt
    End Function

    ' una riga per stringa, i decimali senza zeri in coda
    Private Function Righe(ByVal strSQL As String, ByVal ParamArray oParam() As Object) As String()
        ' Columns are joined with '|'. Decimals use the invariant culture with trailing zeros
        ' dropped (12.500000 becomes "12.5"), dates use yyyy-MM-dd, and DBNull becomes an empty
        ' string.
        Return Leggi(strSQL, oParam).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(
            Function(v) If(TypeOf v Is Decimal, CDec(v).ToString("0.######", CultureInfo.InvariantCulture),
                           If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), Convert.ToString(v, CultureInfo.InvariantCulture)))))).ToArray
    End Function

    Private Function Conta(ByVal strSQL As String) As Integer
        ' Reads the first cell of the first row, so it only suits single-value queries such as
        ' count(*).
        Return CInt(Leggi(strSQL).Rows(0)(0))
    End Function

    Private Function Commessa(ByVal oMenu As CLELBMENU, ByVal strTipoDocOrd As String, ByVal strSerie As String, ByVal lNumord As Integer, ByVal lRiga As Integer,
                              ByRef strSub As String, ByRef strDescrOut As String, ByRef strErr As String,
                              Optional ByVal strCodart As String = "VITE", Optional ByVal strDescr As String = "Viti", Optional ByVal strDesint As String = "", Optional ByVal strNote As String = "") As Integer
        ' Fixes ditta PROVA, type R, year 2026, customer 1001 and the date 15/03/2026. Only order
        ' type, series, number, row and the texts vary between calls.
        Return oMenu.GeneraNumCommeca("PROVA", "R", 2026, strSerie, lNumord, lRiga, 0, 1001, strCodart, strDescr, strDesint, strNote, "15/03/2026", strSub, strTipoDocOrd, strDescrOut, strErr)
    End Function

    ''' <summary>
    ''' The file record of VITE row 1. It has decimal commas with six digits, barcode B-CF because
    ''' the row unit is CF, lot 7, row location S5, and file row number 1.
    ''' </summary>
    Private Const RIGA_VITE As String = "2|PROVA|W|2026|A|15|1|0|VITE|CF|Vite M4|3,000000|36,000000|B-CF|S|0|0|7||PZ||0|S5|N|N|1|| |0,000000| |0,000000||S|S|0"
#End Region

#Region "CreaPicking"
    <Fact>
    Public Sub CreaPicking_FileDelimitato_TestataRigheMatricoleEBarcode()
        SeminaAnagrafiche()
        SeminaDocumento(15)
        ' The PK numerator stands at 41, so the new list takes 42 and the file is named PIK plus
        ' the id padded to nine digits.
        oDb.Esegui("INSERT INTO tabnuma VALUES ('PROVA', 'PK', ' ', 0, 41)")
        oDb.Esegui("UPDATE movmag SET mm_note = $1 WHERE mm_riga = 2", "Due" & vbCrLf & "pezzi")
        Dim oMenu As CLELBMENU = NuovoMenuPicking()
        Dim lIdpick As Integer = 0

        ' lIdpick at 0 asks for a new id, and the id is written back into the variable.
        Assert.True(oMenu.CreaPicking("", "PROVA", "W", 2026, "A", 15, lIdpick))

        ' la nota a capo resta nel suo record; ogni record di riga ha il suo numero di riga del file
        Assert.Equal(42, lIdpick)
        ' Record type 1 is the header, with destination 2 in place of the customer's name. Type 2
        ' is one record per row or serial. Type 3 holds the barcodes of the document's articles,
        ' listed in code order.
        Assert.Equal(New String() {
            "1|PROVA|42|1001|2|Magazzino Rossi|Reparto B|Via Po 5|10100|Torino|TO|W|2026|A|15|300326|0|RIF1|3|Scatole|4|12,500000|11,000000|Fragile Alto|N|-1|mario|Corriere Veloce",
            RIGA_VITE,
            "2|PROVA|W|2026|A|15|2|0|PC|PZ|Computer|1,000000|1,000000|900|S|0|0|0||PZ|Due pezzi|0|B2|S|N|2|| |0,000000| |0,000000|SN1|S|N|0",
            "2|PROVA|W|2026|A|15|2|1|PC|PZ|Computer|1,000000|1,000000|900|S|0|0|0||PZ|Due pezzi|0|B2|S|N|3|| |0,000000| |0,000000|SN2|S|N|0",
            "3|PROVA|900|PC|0|CT|1,500000",
            "3|PROVA|A-PZ|VITE|0|PZ|1,000000",
            "3|PROVA|B-CF|VITE|0|CF|12,000000"}, File.ReadAllLines(strTmp & "pik/PIK000000042.PIK"))
        ' In file mode only tm_idpick is written to the database, and testpic stays empty.
        Assert.Equal(New String() {"42"}, Righe("SELECT tm_idpick FROM testmag"))
        Assert.Equal(0, Conta("SELECT count(*) FROM testpic"))
    End Sub

    ' UsaNuovoPicking diverso da N: tabelle; le taglie si dividono in righe, ogni matricola ha il suo numero di riga
    <Fact>
    Public Sub CreaPicking_Tabelle_TaglieMatricoleENumeriRigaProgressivi()
        SeminaAnagrafiche()
        SeminaDocumento(15)
        ' Size table 5 names position 03 "S" and position 07 "XL". MAGLIA's 7 pieces (2 in quant03
        ' plus 5 in quant07) become two movpic rows of 2 and 5.
        oDb.Esegui("INSERT INTO tabtagl (tb_codtagl, tb_dest03, tb_dest07) VALUES (5, 'S', 'XL')")
        oDb.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_descr, mm_unmis, mm_ump, mm_quant, mm_quant03, mm_quant07) " &
                   "VALUES ('PROVA', 'W', 2026, 'A', 15, 3, 'MAGLIA', 'Maglia', 'PZ', 'PZ', 7, 2, 5)")
        Opzione("PROVA", "OPZIONI", ".", "UsaNuovoPicking", "S")
        Dim oMenu As CLELBMENU = NuovoMenuPicking()
        Dim lIdpick As Integer = 0

        Assert.True(oMenu.CreaPicking("", "PROVA", "W", 2026, "A", 15, lIdpick))

        ' With no PK numerator row the first table id is 1.
        Assert.Equal(1, lIdpick)
        ' Header row 0 of type P, with date, weights and user taken from testmag and the current
        ' user.
        Assert.Equal(New String() {"PROVA|1|0|P|1001|2026|A|15|W|2026-03-30|RIF1|4|Scatole|12.5|11|mario|N|N"},
                     Righe("SELECT codditt, tp_idpick, tp_rigapick, tp_tiporkp, tp_conto, tp_mxanno, tp_mxserie, tp_mxnumdoc, tp_mxtipork, tp_datdoc, tp_riferim, tp_totcoll, tp_aspetto, tp_peso, tp_pesonetto, tp_opnome, tp_vistato, tp_flchiusa FROM testpic"))
        ' mp_riga runs from 1 to 5 across lot, serial and size splits, while mp_mxriga keeps the
        ' source row (1, 2, 2, 3, 3).
        Assert.Equal(New String() {
            "1|VITE|CF|3|36|7|L-2026-07| | |0|1",
            "2|PC|PZ|1|1|0| |SN1| |0|2",
            "3|PC|PZ|1|1|0| |SN2| |0|2",
            "4|MAGLIA|PZ|2|2|0| | |S|5|3",
            "5|MAGLIA|PZ|5|5|0| | |XL|5|3"},
            Righe("SELECT mp_riga, mp_codart, mp_unmis, mp_colli, mp_quant, mp_lotto, mp_codalflot, mp_matric, mp_tctaglia, mp_tcindtagl, mp_mxriga FROM movpic WHERE mp_idpick = 1 AND mp_rigapick = 0 ORDER BY mp_riga"))
        Assert.Equal(New String() {"1"}, Righe("SELECT tm_idpick FROM testmag"))
        ' Table mode writes no file.
        Assert.Empty(Directory.GetFiles(strTmp & "pik/"))
    End Sub

    <Fact>
    Public Sub CreaPicking_NonTipoWOSenzaCartellaAsc_NonCreaNulla()
        SeminaAnagrafiche()
        SeminaDocumento(15)
        Dim oMenu As CLELBMENU = NuovoMenuPicking()
        Dim lstEventi As New List(Of String)
        AddHandler oMenu.RemoteEvent, Sub(sender As Object, ByRef e As NTSEventArgs) lstEventi.Add(e.Message)
        Dim lIdpick As Integer = 0

        ' A document of type B is accepted and nothing is done: no event and no id.
        Assert.True(oMenu.CreaPicking("", "PROVA", "B", 2026, "A", 15, lIdpick))
        Assert.Empty(lstEventi)

        ' file, ma RptDir senza '\': nessuna cartella ASC
        oMenu.oApp.RptDir = strTmp & "Rpt"
        ' It returns True, but the only effect is the event. No id, numerator row, file or testpic
        ' row is created, as checked below.
        Assert.True(oMenu.CreaPicking("", "PROVA", "W", 2026, "A", 15, lIdpick))
        Assert.Single(lstEventi)
        Assert.StartsWith("Non è stato possibile determinare la directory ASC", lstEventi(0))

        Assert.Equal(0, lIdpick)
        Assert.Empty(Directory.GetFiles(strTmp & "pik/"))
        Assert.Equal(0, Conta("SELECT count(*) FROM tabnuma"))
        Assert.Equal(0, Conta("SELECT count(*) FROM testpic"))
        Assert.Equal(New String() {"0"}, Righe("SELECT tm_idpick FROM testmag"))
    End Sub

    <Fact>
    Public Sub CreaPicking_MagazzinoInesistenteODocumentoMancante_Rifiuta()
        SeminaAnagrafiche()
        ' Warehouse 9 does not exist in tabmaga, so table mode refuses the document.
        SeminaDocumento(15, nMagaz:=9)
        Opzione("PROVA", "OPZIONI", ".", "UsaNuovoPicking", "S")
        Dim oMenu As CLELBMENU = NuovoMenuPicking()

        Assert.False(oMenu.CreaPicking("", "PROVA", "W", 2026, "A", 15, 0))
        Assert.False(oMenu.CreaPicking("", "PROVA", "W", 2026, "A", 99, 0))
        ' file: il documento mancante lascia il file vuoto, ma chiuso
        Opzione("PROVA", "OPZIONI", ".", "UsaNuovoPicking", "N")
        ' In file mode a missing document still leaves one empty file. Opening it with
        ' FileShare.None fails if any handle is still open.
        Assert.False(oMenu.CreaPicking("", "PROVA", "W", 2026, "A", 99, 0))
        File.Open(Directory.GetFiles(strTmp & "pik/").Single, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()

        Assert.Equal(0, Conta("SELECT count(*) FROM testpic"))
        Assert.Equal(0, Conta("SELECT count(*) FROM movpic"))
        Assert.Equal(New String() {"0"}, Righe("SELECT tm_idpick FROM testmag"))
    End Sub

    ' un numero gia' usato (file presente o testata presente) viene scartato e se ne estrae un altro
    <Fact>
    Public Sub CreaPicking_IdGiaUsato_EstraeIlNumeroSuccessivo()
        SeminaAnagrafiche()
        SeminaDocumento(15)
        Dim oMenu As CLELBMENU = NuovoMenuPicking()
        ' PIK000000001 already exists, so id 1 is skipped and the old file is left as it is.
        File.WriteAllText(strTmp & "pik/PIK000000001.PIK", "vecchio" & vbLf)
        Dim lIdpick As Integer = 0

        ' The new file holds the header plus the VITE, SN1 and SN2 records, with no type 3 barcode
        ' records. The same happens in the append further down, where the ninth argument is also
        ' True.
        Assert.True(oMenu.CreaPicking("", "PROVA", "W", 2026, "A", 15, lIdpick, False, True))
        Assert.Equal(2, lIdpick)
        Assert.Equal("vecchio" & vbLf, File.ReadAllText(strTmp & "pik/PIK000000001.PIK"))
        Assert.Equal(4, File.ReadAllLines(strTmp & "pik/PIK000000002.PIK").Length)

        Opzione("PROVA", "OPZIONI", ".", "UsaNuovoPicking", "S")
        ' A testpic header with id 3 already exists. The numerator now gives 3, so 3 is discarded
        ' and 4 is used.
        oDb.Esegui("INSERT INTO testpic (codditt, tp_idpick, tp_rigapick) VALUES ('PROVA', 3, 0)")
        lIdpick = 0
        Assert.True(oMenu.CreaPicking("", "PROVA", "W", 2026, "A", 15, lIdpick))
        Assert.Equal(4, lIdpick)
        Assert.Equal(New String() {"3|0", "4|15"}, Righe("SELECT tp_idpick, tp_mxnumdoc FROM testpic ORDER BY tp_idpick"))
    End Sub

    ' id passato: senza bAggiungiFile la lista e' rifatta (P); con bAggiungiFile il documento si aggiunge (groupage G)
    <Fact>
    Public Sub CreaPicking_IdRiusatoTabelle_RifaOAggiungeInGroupage()
        SeminaAnagrafiche()
        SeminaDocumento(15)
        SeminaDocumento(16)
        Opzione("PROVA", "OPZIONI", ".", "UsaNuovoPicking", "S")
        Dim oMenu As CLELBMENU = NuovoMenuPicking()
        Dim lIdpick As Integer = 0
        ' This first call creates list 1 for document 15.
        Assert.True(oMenu.CreaPicking("", "PROVA", "W", 2026, "A", 15, lIdpick))
        Assert.Equal(1, lIdpick)

        ' With bAggiungiFile the new document takes rigapick 0 and document 15 moves to rigapick
        ' 1. Both become type G, and each keeps its three movpic rows.
        Assert.True(oMenu.CreaPicking("", "PROVA", "W", 2026, "A", 16, lIdpick, True))
        Assert.Equal(New String() {"0|G|16", "1|G|15"}, Righe("SELECT tp_rigapick, tp_tiporkp, tp_mxnumdoc FROM testpic WHERE tp_idpick = 1 ORDER BY tp_rigapick"))
        Assert.Equal(New String() {"0|16|3", "1|15|3"}, Righe("SELECT mp_rigapick, mp_mxnumdoc, count(*) FROM movpic WHERE mp_idpick = 1 GROUP BY mp_rigapick, mp_mxnumdoc ORDER BY mp_rigapick"))

        ' Without the flag, list 1 is rebuilt for document 16 alone as type P. The numerator was
        ' read only once, by the first call.
        Assert.True(oMenu.CreaPicking("", "PROVA", "W", 2026, "A", 16, lIdpick))
        Assert.Equal(1, lIdpick)
        Assert.Equal(New String() {"0|P|16"}, Righe("SELECT tp_rigapick, tp_tiporkp, tp_mxnumdoc FROM testpic"))
        Assert.Equal(New String() {"0|16|3"}, Righe("SELECT mp_rigapick, mp_mxnumdoc, count(*) FROM movpic GROUP BY mp_rigapick, mp_mxnumdoc"))
        Assert.Equal(1, Conta("SELECT count(*) FROM tabnuma"))
    End Sub

    ' id passato in modo file: senza bAggiungiFile il file e' riscritto, con bAggiungiFile accodato;
    ' destinazione 9 inesistente: l'intestazione viene dal cliente
    <Fact>
    Public Sub CreaPicking_IdRiusatoFile_RiscriveOAccoda_IntestazioneDalCliente()
        SeminaAnagrafiche()
        ' Destination 9 is missing, so name and address come from anagra, but field 5 still
        ' carries 9.
        SeminaDocumento(15, nCoddest:=9)
        Dim oMenu As CLELBMENU = NuovoMenuPicking()
        Dim strFile As String = strTmp & "pik/PIK000000042.PIK"
        File.WriteAllText(strFile, "vecchio" & vbLf)

        ' A given id draws no number. The existing file is replaced by header, three rows and
        ' three barcodes, 7 lines in all.
        Assert.True(oMenu.CreaPicking("", "PROVA", "W", 2026, "A", 15, 42))
        Dim arRighe() As String = File.ReadAllLines(strFile)
        Assert.Equal(7, arRighe.Length)
        Assert.StartsWith("1|PROVA|42|1001|9|Rossi Srl|Filiale|Via Roma 1|20100|Milano|MI|W|", arRighe(0))
        Assert.Equal(RIGA_VITE, arRighe(1))

        ' Appending adds header and row records again (4 lines) after the 7 already there, giving
        ' 11 lines.
        Assert.True(oMenu.CreaPicking("", "PROVA", "W", 2026, "A", 15, 42, True, True))
        arRighe = File.ReadAllLines(strFile)
        Assert.Equal(11, arRighe.Length)
        ' accodati di nuovo testata e righe, senza i barcode
        Assert.Equal(arRighe.Take(4), arRighe.Skip(7))
        Assert.Equal(0, Conta("SELECT count(*) FROM tabnuma"))
    End Sub

    ' cliente del documento inesistente: NTSException, oppure RemoteEvent e False
    <Fact>
    Public Sub CreaPicking_ClienteInesistente_EccezioneOppureEvento()
        SeminaAnagrafiche()
        ' Customer 2002 is not in anagra and there is no destination, so reading the header row
        ' fails.
        SeminaDocumento(15, nCoddest:=0, lConto:=2002)
        Opzione("PROVA", "OPZIONI", ".", "UsaNuovoPicking", "S")
        Dim oMenu As CLELBMENU = NuovoMenuPicking()
        Dim lstEventi As New List(Of String)
        AddHandler oMenu.RemoteEvent, Sub(sender As Object, ByRef e As NTSEventArgs) lstEventi.Add(e.Message)

        ' With GestErrorCallThrow True the failure comes back as an NTSException carrying the
        ' DataTable message.
        Dim ex As NTSException = Assert.Throws(Of NTSException)(Function() oMenu.CreaPicking("", "PROVA", "W", 2026, "A", 15, 0))
        Assert.Equal("There is no row at position 0.", ex.Message)

        Try
            ' With GestErrorCallThrow False the same message arrives through RemoteEvent and the
            ' call returns False. The Finally restores throwing even if an assert fails.
            GestErrorCallThrow = False
            Assert.False(oMenu.CreaPicking("", "PROVA", "W", 2026, "A", 15, 0))
        Finally
            GestErrorCallThrow = True
        End Try
        Assert.Equal(New String() {"There is no row at position 0."}, lstEventi.ToArray)
        Assert.Equal(0, Conta("SELECT count(*) FROM testpic"))
    End Sub
#End Region

#Region "Barcode e cartelle"
    <Fact>
    Public Sub CreaPickingGetAllBarcode_AccodaIBarcodeDeiDocumentiDellaListaERendeTrue()
        SeminaAnagrafiche()
        SeminaDocumento(15)
        ' Document 15 joins list 7, while document 20 and its barcode 777 stay outside the list
        ' and must not be appended.
        oDb.Esegui("UPDATE testmag SET tm_idpick = 7")
        ' un altro documento, non nella lista 7
        oDb.Esegui("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc) VALUES ('PROVA', 'W', 2026, 'A', 20)")
        oDb.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart) VALUES ('PROVA', 'W', 2026, 'A', 20, 1, 'DADO')")
        oDb.Esegui("INSERT INTO barcode (codditt, bc_code, bc_codart, bc_unmis, bc_quant) VALUES ('PROVA', '777', 'DADO', 'PZ', 1)")
        Dim oMenu As CLELBMENU = NuovoMenuPicking()
        Dim strFile As String = strTmp & "pik/PIK000000007.PIK"
        ' The existing file keeps its content, and the barcode records of the list's articles are
        ' added after it in code order.
        File.WriteAllText(strFile, "1|testata" & vbLf)

        Assert.True(oMenu.CreaPickingGetAllBarcode("", "PROVA", 7))
        Assert.Equal(New String() {
            "1|testata",
            "3|PROVA|900|PC|0|CT|1,500000",
            "3|PROVA|A-PZ|VITE|0|PZ|1,000000",
            "3|PROVA|B-CF|VITE|0|CF|12,000000"}, File.ReadAllLines(strFile))

        ' cartella del picking inesistente
        Opzione("", "OPZIONI", ".", "PikDir", strTmp & "manca/")
        ' When the PikDir folder is missing, the call ends in an NTSException.
        Assert.Throws(Of NTSException)(Function() oMenu.CreaPickingGetAllBarcode("", "PROVA", 7))
    End Sub

    ' la cartella ASC e' RptDir fino all'ultima '\' piu' "Asc\", e deve esistere
    <Fact>
    Public Sub GetAscServDir_TagliaRptDirAllUltimaBarraEVerificaLaCartella()
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim lstEventi As New List(Of String)
        AddHandler oMenu.RemoteEvent, Sub(sender As Object, ByRef e As NTSEventArgs) lstEventi.Add(e.Message)
        Directory.CreateDirectory(strTmp & "Rpt\Asc\")
        Directory.CreateDirectory(strTmp & "x\Asc\")

        ' RptDir is cut after its last '\' and "Asc\" is appended. "Rpt\" gives "Rpt\Asc\", and
        ' "x\Rpt" gives "x\Asc\", because the trailing "Rpt" is dropped.
        oMenu.oApp.RptDir = strTmp & "Rpt\"
        Assert.Equal(strTmp & "Rpt\Asc\", oMenu.GetAscServDir())
        oMenu.oApp.RptDir = strTmp & "x\Rpt"
        Assert.Equal(strTmp & "x\Asc\", oMenu.GetAscServDir())
        Assert.Empty(lstEventi)

        ' The folder "y\Asc\" does not exist, so the result is "" and the event names the path.
        ' For "Rpt", which has no '\', the result is "" with the other message.
        oMenu.oApp.RptDir = strTmp & "y\Rpt"
        Assert.Equal("", oMenu.GetAscServDir())
        oMenu.oApp.RptDir = strTmp & "Rpt"
        Assert.Equal("", oMenu.GetAscServDir())
        Assert.Equal(2, lstEventi.Count)
        Assert.Equal("Directory ASC sul server (" & strTmp & "y\Asc\) non corretta", lstEventi(0))
        Assert.StartsWith("Non è stato possibile determinare la directory ASC", lstEventi(1))
    End Sub

    <Fact>
    Public Sub GetPikDir_OpzionePikDirOppureCartellaAsc()
        Dim oMenu As CLELBMENU = NuovoMenu()
        oMenu.oApp.RptDir = strTmp & "Rpt\"
        Directory.CreateDirectory(strTmp & "Rpt\Asc\")
        ' Without PikDir the folder is the ASC one. With the option set, its value is returned
        ' unchanged.
        Assert.Equal(strTmp & "Rpt\Asc\", oMenu.GetPikDir())

        Opzione("", "OPZIONI", ".", "PikDir", strTmp & "pik/")
        Assert.Equal(strTmp & "pik/", oMenu.GetPikDir())
    End Sub
#End Region

#Region "GeneraNumCommeca"
    ' schema 1 (default): anno, serie, ordine; una commessa per ordine (riga 0), con il budget
    <Fact>
    Public Sub GeneraNumCommeca_Schema1_UnaCommessaPerOrdineConBudget()
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim strSub As String = "", strDescrOut As String = "", strErr As String = ""

        ' Schema 1 number 260200345 is the year (26), series B as 02 and the order number padded
        ' to 00345. The row does not count, and the sub-job is a single space.
        Assert.Equal(260200345, Commessa(oMenu, "O", "B", 345, 3, strSub, strDescrOut, strErr))
        Assert.Equal("", strErr)
        Assert.Equal(" ", strSub)
        Assert.Equal("Ordine n° 345 del 15/03/2026 Viti  ", strDescrOut)
        ' The job has row 0, close and due dates of 2099-12-31 and today's update date.
        Assert.Equal(New String() {"260200345|1001|Ordine n° 345 del 15/03/2026 Viti  | | |2026-03-15|2099-12-31|2099-12-31|R|2026|B|345|0|1|" & Date.Today.ToString("yyyy-MM-dd")},
                     Righe("SELECT co_comme, co_conto, co_descr1, co_descr2, co_note, co_dtaper, co_dtchiu, co_dtscad, co_tipork, co_anno, co_serie, co_numord, co_riga, co_listmat, co_dtagg FROM commess"))

        ' un'altra riga dello stesso ordine: la stessa commessa, senza errore
        Assert.Equal(260200345, Commessa(oMenu, "O", "B", 345, 4, strSub, strDescrOut, strErr))
        Assert.Equal("", strErr)
        Assert.Equal(1, Conta("SELECT count(*) FROM commess"))
        Assert.Equal(New String() {"260200345|Ordine n° 345 del 15/03/2026 Viti"}, Righe("SELECT bdc_commeca, rtrim(bdc_descr) FROM budcomm"))
    End Sub

    ' schema 2: le tre varianti di TipoGenNumCommeca2New; descrizione in pezzi da 40; commessa gia' presente;
    ' lista di produzione (L): schema 2 sempre, senza il controllo sul numero d'ordine
    <Fact>
    Public Sub GeneraNumCommeca_Schema2_VariantiDescrizioneEListaProduzione()
        Opzione("PROVA", "BSORGSOR", "OPZIONI", "TipoGenNumCommeca", "2")
        Opzione("PROVA", "BSORGSOR", "OPZIONI", "GenBudgetGenNumCommeca", "0")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim strSub As String = "", strDescrOut As String = "", strErr As String = ""

        ' Default variant of schema 2: 26, 02, order 345 in three digits and row 03. The text
        ' "Ordine…Nord" is cut into 40-character pieces, and the rest goes to co_note.
        Assert.Equal(260234503, Commessa(oMenu, "O", "B", 345, 3, strSub, strDescrOut, strErr, strDescr:="Bulloneria zincata per carpenteria", strDesint:="Consegna urgente", strNote:="Cantiere Nord"))
        Assert.Equal("", strErr)
        Assert.Equal(New String() {"Ordine n° 345 del 15/03/2026 Bulloneria |zincata per carpenteria Riga:3 Consegna |urgente Cantiere Nord|3"},
                     Righe("SELECT co_descr1, co_descr2, co_note, co_riga FROM commess"))

        ' The same order and row again return the same number, with the "già presente" message.
        Assert.Equal(260234503, Commessa(oMenu, "O", "B", 345, 3, strSub, strDescrOut, strErr))
        Assert.Equal("La commessa n°260234503 è già presente in archivio.", strErr)

        Opzione("PROVA", "BSORGSOR", "OPZIONI", "TipoGenNumCommeca2New", "-1")
        ' Variant -1 gives 26, series B as 2, order 0345 and row 03.
        Assert.Equal(262034503, Commessa(oMenu, "O", "B", 345, 3, strSub, strDescrOut, strErr))
        Opzione("PROVA", "BSORGSOR", "OPZIONI", "TipoGenNumCommeca2New", "1")
        ' Variant 1 fits a three-digit row (123) at the end of the number.
        Assert.Equal(260345123, Commessa(oMenu, "O", "B", 345, 123, strSub, strDescrOut, strErr))
        Assert.Equal("", strErr)

        ' Type L skips the order-number limit (5000). The progressive 500003 joins list 5000 and
        ' row 03, and the job number ends with it.
        Assert.Equal(260500003, Commessa(oMenu, "L", " ", 5000, 3, strSub, strDescrOut, strErr))
        Assert.Equal("", strErr)
        Assert.Equal("Lista prod.progr. 500003 del 15/03/2026 ", strDescrOut)

        Assert.Equal(New String() {"260234503", "260345123", "260500003", "262034503"}, Righe("SELECT co_comme FROM commess ORDER BY co_comme"))
        ' budget: GenBudgetGenNumCommeca 0 per BSORGSOR; BSDBLPRO (L) senza opzione = -1
        Assert.Equal(New String() {"260500003"}, Righe("SELECT bdc_commeca FROM budcomm"))
    End Sub

    ' schema 3: commessa per ordine e sottocommessa per riga ("03")
    <Fact>
    Public Sub GeneraNumCommeca_Schema3_SottocommessaPerRiga()
        Opzione("PROVA", "BSORGSOR", "OPZIONI", "TipoGenNumCommeca", "3")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim strSub As String = "", strDescrOut As String = "", strErr As String = ""

        ' Schema 3 gives the same order-level job as schema 1, with co_riga 0. The row only goes
        ' into the two-digit sub-job.
        Assert.Equal(260200345, Commessa(oMenu, "O", "B", 345, 3, strSub, strDescrOut, strErr))
        Assert.Equal("03", strSub)
        Assert.Equal("", strErr)
        Assert.Equal(260200345, Commessa(oMenu, "O", "B", 345, 7, strSub, strDescrOut, strErr, strDescr:=""))
        Assert.Equal("07", strSub)
        Assert.Equal("", strErr)
        ' sco_descr holds the article code and sco_note the description. An empty description is
        ' stored as a space.
        Assert.Equal(New String() {"03|260200345|VITE|Viti|R|2026|B|345|3", "07|260200345|VITE| |R|2026|B|345|7"},
                     Righe("SELECT sco_subcommeca, sco_commeca, sco_descr, sco_note, sco_tipork, sco_anno, sco_serie, sco_numord, sco_riga FROM subcomm ORDER BY sco_subcommeca"))
        Assert.Equal(New String() {"260200345|0"}, Righe("SELECT co_comme, co_riga FROM commess"))

        ' la stessa riga di nuovo: sottocommessa gia' presente, torna comunque la commessa
        Assert.Equal(260200345, Commessa(oMenu, "O", "B", 345, 3, strSub, strDescrOut, strErr))
        Assert.Equal("La sottocommessa '03' è già presente in archivio.", strErr)
        Assert.Equal("03", strSub)
        Assert.Equal(2, Conta("SELECT count(*) FROM subcomm"))
    End Sub

    ' schema 4 (chiamata C): numeratore CO; schema 5: gruppo dell'articolo e numeratore CO a 7 cifre
    <Fact>
    Public Sub GeneraNumCommeca_Schemi4e5_NumeratoreEGruppoArticolo()
        ' Article VITE is in group 3, and the CO numerator stands at 40.
        oDb.Esegui("INSERT INTO artico (codditt, ar_codart, ar_gruppo) VALUES ('PROVA', 'VITE', 3)")
        oDb.Esegui("INSERT INTO tabnuma VALUES ('PROVA', 'CO', '', 0, 40)")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim strSub As String = "", strDescrOut As String = "", strErr As String = ""

        ' A type C call with no option uses the CO numerator, giving 41. The "Documento…" text is
        ' split at 40 characters, right inside "Riga:3".
        Assert.Equal(41, Commessa(oMenu, "C", "B", 345, 3, strSub, strDescrOut, strErr))
        Assert.Equal("", strErr)
        Assert.Equal(New String() {"41|Documento n° 345 del 15/03/2026 Viti Rig|a:3  |3"}, Righe("SELECT co_comme, co_descr1, co_descr2, co_riga FROM commess"))

        Opzione("PROVA", "BSORGSOR", "OPZIONI", "TipoGenNumCommeca", "5")
        ' Schema 5: group 3 followed by the shared CO numerator, now at 42, padded to seven
        ' digits.
        Assert.Equal(30000042, Commessa(oMenu, "O", "B", 345, 3, strSub, strDescrOut, strErr))
        Assert.Equal("", strErr)

        ' articolo inesistente; numeratore oltre 9999999
        Assert.Equal(0, Commessa(oMenu, "O", "B", 345, 3, strSub, strDescrOut, strErr, strCodart:="NONCE"))
        Assert.Equal("GeneraNumCommeca: articolo NONCE inesistente", strErr)
        ' Numerator at 9999999: the next number would need an eighth digit, so 0 and the message
        ' are returned.
        oDb.Esegui("UPDATE tabnuma SET tb_numero = 9999999 WHERE tb_numtipo = 'CO'")
        Assert.Equal(0, Commessa(oMenu, "O", "B", 345, 3, strSub, strDescrOut, strErr))
        Assert.Equal("Non consentito numero commessa superiore a 9999999 con questo tipo di generazione commessa!", strErr)

        Assert.Equal(New String() {"41", "30000042"}, Righe("SELECT co_comme FROM commess ORDER BY co_comme"))
        Assert.Equal(New String() {"41", "30000042"}, Righe("SELECT bdc_commeca FROM budcomm ORDER BY bdc_commeca"))
    End Sub

    ' limiti di riga, serie e numero d'ordine per schema: 0 con il motivo, nulla scritto
    <Fact>
    Public Sub GeneraNumCommeca_LimitiSuperati_ZeroConMotivo()
        Opzione("PROVA", "BSORGSOR", "OPZIONI", "TipoGenNumCommeca", "2")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim strSub As String = "", strDescrOut As String = "", strErr As String = ""
        ' Each refusal must return 0 with exactly this message. Nothing must be written either, as
        ' the final counts check.
        Dim Rifiuta = Sub(strSerie As String, lNumord As Integer, lRiga As Integer, strMotivo As String)
                          Assert.Equal(0, Commessa(oMenu, "O", strSerie, lNumord, lRiga, strSub, strDescrOut, strErr))
                          Assert.Equal(strMotivo, strErr)
                      End Sub

        ' Default variant of schema 2: row at most 99, order at most 999.
        Rifiuta("B", 345, 100, "Non consentita numero riga superiore a 99 con questo tipo di gen. commessa!")
        Rifiuta("B", 1000, 3, "Non consentito numero ordine superiore a 999 con questo tipo di gen. commessa !!!")
        Opzione("PROVA", "BSORGSOR", "OPZIONI", "TipoGenNumCommeca2New", "-1")
        ' Variant -1: series at most I, order at most 9999.
        Rifiuta("J", 345, 3, "Non consentita serie superiore a I con questo tipo di gen. commessa!")
        Rifiuta("B", 10000, 3, "Non consentito numero ordine superiore a 9999 con questo tipo di gen. commessa !!!")
        Opzione("PROVA", "BSORGSOR", "OPZIONI", "TipoGenNumCommeca2New", "1")
        ' Variant 1 raises the row limit to 999.
        Rifiuta("B", 345, 1000, "Non consentita numero riga superiore a 999 con questo tipo di gen. commessa!")
        Opzione("PROVA", "BSORGSOR", "OPZIONI", "TipoGenNumCommeca", "3")
        ' Schema 3: row at most 99, order at most 99999.
        Rifiuta("B", 345, 100, "Non consentita numero riga superiore a 99 con questo tipo di gen. commessa!")
        Rifiuta("B", 100000, 3, "Non consentito numero ordine superiore a 99999 con questo tipo di gen. commessa !!!")

        Assert.Equal(0, Conta("SELECT count(*) FROM commess"))
        Assert.Equal(0, Conta("SELECT count(*) FROM budcomm"))
    End Sub
#End Region

End Class
