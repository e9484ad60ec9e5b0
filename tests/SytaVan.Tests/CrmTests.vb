''' <summary>
''' Prelievo lotti, blocchi di accesso, negozi disconnessi, barcode EAN-128, contatti, configurazione posta,
''' attivita' automatiche del CRM, lead fittizio e relazioni guest/utenti CRM.
''' </summary>
Public Class CrmTests
    Inherits TestDb

    Public Sub New(ByVal oFixture As DbFixture)
        MyBase.New(oFixture)
    End Sub

#Region "Aiuti"
    ''' <summary>
    ''' The handler stays attached for the menu's lifetime, so tests take the list before their
    ''' calls and read it afterwards. The lambda declares e ByRef to match the RemoteEvent delegate.
    ''' </summary>
    Private Shared Function Eventi(ByVal oMenu As CLELBMENU) As List(Of NTSEventArgs)
        Dim lstEventi As New List(Of NTSEventArgs)
        AddHandler oMenu.RemoteEvent, Sub(sender As Object, ByRef e As NTSEventArgs) lstEventi.Add(e)
        Return lstEventi
    End Function

    ''' <summary>
    ''' Runs the query through the menu's own oCldComm, filling the $1, $2 … placeholders in order
    ''' from oParam, so the checks read the rows the code under test wrote.
    ''' </summary>
    Private Shared Function Leggi(ByVal oMenu As CLELBMENU, ByVal strSQL As String, ByVal ParamArray oParam() As Object) As DataTable
        Return oMenu.oCldComm.LeggiTabella(strSQL, oParam)
    End Function

    ' errori notificati con RemoteEvent invece che rilanciati, per la durata dell'azione
    Private Shared Sub SenzaRilancio(ByVal azione As Action)
        ' GestErrorCallThrow is shared state. The Finally block puts it back to True even when the
        ' action throws, so later code keeps the default behaviour of rethrowing errors.
        GestErrorCallThrow = False
        Try
            azione()
        Finally
            GestErrorCallThrow = True
        End Try
    End Sub

    ' righe del documento in corso per ScaricaLottox_CercaLotti
    Private Shared Function RigheDocumento(ByVal ParamArray arRighe()() As Object) As DataTable
        ' Each row array must follow this column order (article, phase, lot, quantity). Phase and
        ' lot are Integer so that the filters inside ScaricaLottox_CercaLotti compare numbers.
        Dim dtt As New DataTable
        dtt.Columns.Add("ec_codart", GetType(String))
        dtt.Columns.Add("ec_fase", GetType(Integer))
        dtt.Columns.Add("ec_lotto", GetType(Integer))
        dtt.Columns.Add("ec_quant", GetType(Decimal))
        For Each arRiga As Object() In arRighe
            dtt.Rows.Add(arRiga)
        Next
        Return dtt
    End Function

    ' testo del barcode e tasti letti dal lettore: i segmenti "#Nome" sono tasti senza carattere
    Private Shared Sub Barcode(ByRef strTesto As String, ByRef strTasti As String, ByVal ParamArray arSegmenti() As String)
        ' Builds the key log the way the scanner reports it: it opens with ControlKey, each digit
        ' becomes "D" plus the digit, and each other character becomes ShiftKey followed by the
        ' character. Every token ends in §, and the log closes with Return. For example, "10A"
        ' gives the text "10A" and the keys "ControlKey§D1§D0§ShiftKey§A§Return§". A "#Tab"
        ' segment adds "Tab§" to the keys and nothing to the text.
        Dim sbTesto As New Text.StringBuilder
        Dim sbTasti As New Text.StringBuilder("ControlKey§")
        For Each strSeg As String In arSegmenti
            If strSeg.StartsWith("#") Then
                sbTasti.Append(strSeg.Substring(1) & "§")
                Continue For
            End If
            sbTesto.Append(strSeg)
            For Each c As Char In strSeg
                sbTasti.Append(If(Char.IsDigit(c), "D" & c & "§", "ShiftKey§" & c & "§"))
            Next
        Next
        sbTasti.Append("Return§")
        strTesto = sbTesto.ToString
        strTasti = sbTasti.ToString
    End Sub

    Private Shared Function Valore(ByVal dtt As DataTable, ByVal strTipo As String) As String
        ' Assert.Single makes each barcode field appear exactly once. CStrSQL quotes the type name
        ' for the DataTable filter expression.
        Dim dtr() As DataRow = dtt.Select("tipo = " & CStrSQL(strTipo))
        Assert.Single(dtr)
        Return NTSCStr(dtr(0)("valore"))
    End Function

    ' righe di organizzazione come le passano i chiamanti delle attivita' automatiche
    Private Shared Function TabellaOrganig() As DataTable
        ' The column order must match the positional Rows.Add in Organig.
        Dim dtt As New DataTable
        dtt.Columns.Add("og_progr", GetType(Integer))
        dtt.Columns.Add("og_descont", GetType(String))
        dtt.Columns.Add("og_descont2", GetType(String))
        dtt.Columns.Add("og_old", GetType(String))
        dtt.Columns.Add("og_codlead", GetType(Integer))
        dtt.Columns.Add("og_dtfine", GetType(Date))
        dtt.Columns.Add("og_codstco", GetType(Integer))
        Return dtt
    End Function

    Private Shared Sub Organig(ByVal dtt As DataTable, ByVal lProgr As Integer, ByVal strNome As String, ByVal strCognome As String,
                               Optional ByVal strOld As String = "N", Optional ByVal lLead As Integer = 10,
                               Optional ByVal dtFine As Date = Nothing, Optional ByVal nStco As Integer = 0)
        ' A Date parameter left as Nothing holds Date.MinValue, which is compared here and
        ' replaced by a far-future end date. The default lead 10 is the lead that TipiAttivita
        ' inserts.
        dtt.Rows.Add(lProgr, strNome, strCognome, strOld, lLead, If(dtFine = Nothing, New Date(2099, 12, 31), dtFine), nStco)
    End Sub

    ' tipi attivita' di default: 4 opportunita', 5 organizzazione, 6 status
    Private Sub TipiAttivita()
        ' Type 3 is the default for nothing, while types 4, 5 and 6 are each the default for one
        ' kind of activity. The ALTRA type has every flag set but belongs to another company, so
        ' it must never be picked for PROVA. Lead 10 supplies the lead description used in
        ' activity subjects, and status 3 supplies the status text 'Cliente'.
        oDb.Esegui("INSERT INTO tabtaco (codditt, tb_codtaco, tb_destaco, tb_defoppo, tb_deforga, tb_defstco) VALUES " &
                   "('PROVA', 3, 'Telefonata', 'N', 'N', 'N'), ('PROVA', 4, 'Opportunita''', 'S', 'N', 'N'), " &
                   "('PROVA', 5, 'Organizzazione', 'N', 'S', 'N'), ('PROVA', 6, 'Status', 'N', 'N', 'S'), ('ALTRA', 1, 'Altra', 'S', 'S', 'S')")
        oDb.Esegui("INSERT INTO leads (codditt, le_codlead, le_descr1) VALUES ('PROVA', 10, 'ACME')")
        oDb.Esegui("INSERT INTO tabstco (codditt, tb_codstco, tb_desstco) VALUES ('PROVA', 3, 'Cliente')")
    End Sub

    ' ora dell'attivita' in ore centesimali: 10:05 = 10,0833 (non 10:50 = 10,8333)
    Private Shared Sub VerificaOra(ByVal dtrAtt As DataRow, ByVal dtPrima As Date, ByVal dtDopo As Date)
        ' Now is sampled before and after the call because the minute may change in between, so
        ' either value is accepted. Rounding to 4 decimals matches the NDecSuTempiDiba = 4 that
        ' every activity test sets before calling.
        Dim dOra As Decimal = CDec(dtrAtt!ca_oraes)
        Dim arAttese() As Decimal = {dtPrima, dtDopo}.Select(Function(d) Math.Round(d.Hour + d.Minute / 60D, 4, MidpointRounding.AwayFromZero)).ToArray
        Assert.Contains(dOra, arAttese)
        Assert.Equal(dtPrima.Date, CDate(dtrAtt!ca_dataes).Date)
    End Sub
#End Region

#Region "Lotti"
    Private Sub LottiArticolo()
        ' Relative to the document date used by the tests, lot 1 has already expired, lot 3 is
        ' loaded later, lot 7 expires on the document day, and lot 2 is valid. Lot 6 belongs to
        ' ART2.
        oDb.Esegui("INSERT INTO analotti (codditt, alo_lotto, alo_codart, alo_lottox, alo_dtcarbus, alo_dtscad) VALUES " &
                   "('PROVA', 1, 'ART1', 'L1', $1, $2), ('PROVA', 2, 'ART1', 'L2', $3, $4), ('PROVA', 3, 'ART1', 'L3', $5, $6), ('PROVA', 6, 'ART2', 'L6', $3, $4), ('PROVA', 7, 'ART1', 'L7', $3, $7)",
                   New Date(2023, 1, 1), New Date(2024, 1, 10), New Date(2024, 1, 1), New Date(2024, 12, 31), New Date(2024, 6, 1), New Date(2025, 12, 31), New Date(2024, 2, 1))
        ' lotti 4 e 5 senza date: caricati il 01/01/1900, scadenza 31/12/2099
        oDb.Esegui("INSERT INTO analotti (codditt, alo_lotto, alo_codart, alo_lottox) VALUES ('PROVA', 4, 'ART1', 'L4'), ('PROVA', 5, 'ART1', 'L5')")
        ' Stock is kept per article, phase, warehouse and lot. Lot 2 has 10 in warehouse 1 phase
        ' 0, 5 in warehouse 2 and 20 in phase 1, and only the first of these counts for warehouse
        ' 1 phase 0. Lot 5 has no stock.
        oDb.Esegui("INSERT INTO lotpro (codditt, lp_codart, lp_fase, lp_magaz, lp_lotto, lp_esist) VALUES " &
                   "('PROVA', 'ART1', 0, 1, 1, 10), ('PROVA', 'ART1', 0, 1, 2, 10), ('PROVA', 'ART1', 0, 2, 2, 5), ('PROVA', 'ART1', 1, 1, 2, 20), " &
                   "('PROVA', 'ART1', 0, 1, 3, 10), ('PROVA', 'ART1', 0, 1, 4, 3), ('PROVA', 'ART1', 0, 1, 5, 0), ('PROVA', 'ART2', 0, 1, 6, 10), ('PROVA', 'ART1', 0, 1, 7, 2)")
    End Sub

    <Fact>
    Public Sub ScaricaLottox_CercaLotti_EsclusiScadutiECaricatiDopoEsistenzaScalataDalDocumento()
        LottiArticolo()
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim dttOut As DataTable = Nothing
        ' scala 4 dal lotto 2 e tutto il lotto 4; le righe di altra fase o senza lotto non contano
        Dim dttCorpo As DataTable = RigheDocumento({"ART1", 0, 2, 4D}, {"ART1", 0, 4, 3D}, {"ART1", 1, 7, 1D}, {"ART1", 0, 0, 5D})

        ' Worked numbers: lot 2 has 10 in stock, minus the 4 already on the document, leaving 6.
        ' Lot 4 has 3, minus 3, leaving 0, so it drops out. The document row for lot 7 is in phase
        ' 1, so lot 7 keeps its 2. The row with lot 0 takes nothing from any lot.
        Assert.True(oMenu.ScaricaLottox_CercaLotti("PROVA", "ART1", 0, 0, "", "01/02/2024", 1, 5D, "", 0, 0, dttCorpo, dttOut))

        ' 1 scaduto il 10/01, 3 caricato il 01/06, 5 senza esistenza, 4 preso tutto dal documento;
        ' 7 scade il giorno del documento e resta; magazzino 2 e fase 1 esclusi; per scadenza
        Assert.Equal({7, 2}, dttOut.Rows.Cast(Of DataRow).Select(Function(r) CInt(r!alo_lotto)).ToArray)
        Assert.Equal({2D, 6D}, dttOut.Rows.Cast(Of DataRow).Select(Function(r) CDec(r!lp_esist)).ToArray)
    End Sub

    <Fact>
    Public Sub ScaricaLottox_CercaLotti_UnicoLottoCheCopreLaQuantitaAltrimentiAvviso()
        LottiArticolo()
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim lstEventi As List(Of NTSEventArgs) = Eventi(oMenu)
        Dim dttOut As DataTable = Nothing

        ' In mode "U" only one lot that can cover the whole quantity by itself is returned. For 5,
        ' lot 7 expires first but holds only 2, so lot 2 (10) is chosen.
        Assert.True(oMenu.ScaricaLottox_CercaLotti("PROVA", "ART1", 0, 0, "U", "01/02/2024", 1, 5D, "", 0, 0, Nothing, dttOut))
        Assert.Equal({2}, dttOut.Rows.Cast(Of DataRow).Select(Function(r) CInt(r!alo_lotto)).ToArray)
        Assert.Empty(lstEventi)

        ' nessun lotto copre 11: avviso, ma True
        Assert.True(oMenu.ScaricaLottox_CercaLotti("PROVA", "ART1", 0, 0, "U", "01/02/2024", 1, 11D, "", 0, 0, Nothing, dttOut))
        Assert.Equal(0, dttOut.Rows.Count)
        Assert.Contains("Non è stato attribuito nessun numero di lotto", Assert.Single(lstEventi).Message)

        ' articolo senza lotti: True e nessun avviso
        Assert.True(oMenu.ScaricaLottox_CercaLotti("PROVA", "ART9", 0, 0, "U", "01/02/2024", 1, 1D, "", 0, 0, Nothing, dttOut))
        Assert.Equal(0, dttOut.Rows.Count)
        Assert.Single(lstEventi)
    End Sub

    <Fact>
    Public Sub ScaricaLottox_CercaLotti_ErroreRilanciatoOppureNotificato()
        LottiArticolo()
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim lstEventi As List(Of NTSEventArgs) = Eventi(oMenu)
        Dim dttOut As DataTable = Nothing
        ' righe documento senza la colonna ec_fase: il filtro fallisce
        Dim dttCorpo As New DataTable
        dttCorpo.Columns.Add("ec_codart", GetType(String))

        ' With the default setting the NTSException propagates and RemoteEvent is not raised.
        ' Under SenzaRilancio the same failure returns False and raises one event that names the
        ' missing column.
        Assert.Throws(Of NTSException)(Function() oMenu.ScaricaLottox_CercaLotti("PROVA", "ART1", 0, 0, "", "01/02/2024", 1, 1D, "", 0, 0, dttCorpo, dttOut))
        Assert.Empty(lstEventi)

        Dim bEsito As Boolean = True
        SenzaRilancio(Sub() bEsito = oMenu.ScaricaLottox_CercaLotti("PROVA", "ART1", 0, 0, "", "01/02/2024", 1, 1D, "", 0, 0, dttCorpo, dttOut))
        Assert.False(bEsito)
        Assert.Contains("ec_fase", Assert.Single(lstEventi).Message)
    End Sub
#End Region

#Region "Tabelle essenziali"
    ' registra l'ordine dei passi; con bGuastoContatti il primo passo fallisce
    Private Class MenuConPassi
        Inherits CLELBMENU
        ''' <summary>
        ''' Records the order in which ConfigurazioneTabelleEssenziali calls the overridable steps.
        ''' </summary>
        Public ReadOnly lstPassi As New List(Of String)
        Public bGuastoContatti As Boolean = False

        Public Overrides Sub InizializzaContatti()
            lstPassi.Add("Contatti")
            ' The exception is thrown before the base call, so the failing run creates no
            ' contacts.
            If bGuastoContatti Then Throw New NTSException("Contatti non inizializzati")
            MyBase.InizializzaContatti()
        End Sub
        Public Overrides Function TrasferisciConfigurazionePosta() As Boolean
            lstPassi.Add("Posta")
            Return MyBase.TrasferisciConfigurazionePosta()
        End Function
        Public Overrides Sub GeneraLeadFittizio()
            lstPassi.Add("Lead")
            MyBase.GeneraLeadFittizio()
        End Sub
        Public Overrides Sub AttivaModuliFriendly()
            lstPassi.Add("Moduli")
            MyBase.AttivaModuliFriendly()
        End Sub
    End Class

    Private Function NuovoMenuConPassi() As MenuConPassi
        ' The subclass is created directly and initialised with Init on a CLE__APP for company
        ' PROVA, because NuovoMenu returns a plain CLELBMENU.
        Dim oMenu As New MenuConPassi
        oMenu.Init(New CLE__APP("PROVA"), Nothing, Nothing, "", False, "", "")
        Return oMenu
    End Function

    <Fact>
    Public Sub ConfigurazioneTabelleEssenziali_ContattiPostaLeadModuliInOrdine()
        oDb.Esegui("INSERT INTO organig (codditt, og_progr, og_descont, og_descont2, og_coperat) VALUES ('PROVA', 1, 'Mario', 'Rossi', 'amministratore.vendite')")
        oDb.Esegui("INSERT INTO impostazioni VALUES ('PROVA', 'BSXXWMAI', 'OPZIONIUT', '.', 'AUTH', 'B', 'amministratore.vendite')")
        Dim oMenu As MenuConPassi = NuovoMenuConPassi()

        ' The organisation row with an operator becomes one contact that keeps the operator and is
        ' linked back through og_contatto. The operator's AUTH option 'B' becomes cp_configu in
        ' confposta, and the lead with code -1 is created.
        oMenu.ConfigurazioneTabelleEssenziali()

        Assert.Equal({"Contatti", "Posta", "Lead", "Moduli"}, oMenu.lstPassi.ToArray)
        Dim dttContatti As DataTable = Leggi(oMenu, "SELECT co_contatto, co_coperat FROM contatti")
        Assert.Equal("amministratore.vendite", NTSCStr(Assert.Single(dttContatti.Rows.Cast(Of DataRow))!co_coperat))
        Assert.Equal(CInt(dttContatti.Rows(0)!co_contatto), CInt(Leggi(oMenu, "SELECT og_contatto FROM organig").Rows(0)!og_contatto))
        Dim dtrPosta As DataRow = Assert.Single(Leggi(oMenu, "SELECT * FROM confposta").Rows.Cast(Of DataRow))
        Assert.Equal("B", NTSCStr(dtrPosta!cp_configu))
        Assert.Equal(1, Leggi(oMenu, "SELECT 1 FROM leads WHERE codditt = 'PROVA' AND le_codlead = -1").Rows.Count)
    End Sub

    <Fact>
    Public Sub ConfigurazioneTabelleEssenziali_ErroreFermaIPassiSuccessivi()
        oDb.Esegui("INSERT INTO organig (codditt, og_progr, og_descont, og_coperat) VALUES ('PROVA', 1, 'Mario', 'MARIO')")
        Dim oMenu As MenuConPassi = NuovoMenuConPassi()
        Dim lstEventi As List(Of NTSEventArgs) = Eventi(oMenu)
        oMenu.bGuastoContatti = True

        ' The first run rethrows, and the second, under SenzaRilancio, reports the error as one
        ' event. In both runs only "Contatti" is recorded, so the steps after a failing one are
        ' never called and no lead or mail configuration is written.
        Assert.Equal("Contatti non inizializzati", Assert.Throws(Of NTSException)(Sub() oMenu.ConfigurazioneTabelleEssenziali()).Message)
        SenzaRilancio(Sub() oMenu.ConfigurazioneTabelleEssenziali())

        Assert.Equal({"Contatti", "Contatti"}, oMenu.lstPassi.ToArray)
        Assert.Equal("Contatti non inizializzati", Assert.Single(lstEventi).Message)
        Assert.Equal(0, Leggi(oMenu, "SELECT 1 FROM leads").Rows.Count)
        Assert.Equal(0, Leggi(oMenu, "SELECT 1 FROM confposta").Rows.Count)
    End Sub
#End Region

#Region "Blocchi di accesso"
    Private Sub RegoleAccesso()
        ' Column order: user, document type ('0' means every type), series ('*' means any),
        ' warehouse (0 means any), then the insert, view, modify and delete rights.
        oDb.Esegui("INSERT INTO accconf (codditt, ac_opnome, ac_tipork, ac_serie, ac_magaz, ac_ins, ac_vis, ac_mod, ac_canc) VALUES " &
                   "('PROVA', 'MARIO', '0', '*', 0, 'S', 'S', 'N', 'N'), " &
                   "('PROVA', 'MARIO', 'A', 'B', 2, 'N', 'S', 'S', 'N'), " &
                   "('PROVA', 'LUIGI', 'A', '*', 0, 'S', 'S', 'S', 'S'), " &
                   "('PROVA', 'MARIO', '1', '*', 0, 'N', 'S', 'N', 'N'), " &
                   "('PROVA', 'MARIO', 'B', '*', 0, 'S', 'S', 'S', 'S')")
    End Sub

    <Fact>
    Public Sub AccconfGetBlocchi_GestioneSpenta_TabellaVuotaETuttoConsentito()
        RegoleAccesso()
        Dim oMenu As CLELBMENU = NuovoMenu()
        oMenu.oApp.User.Nome = "MARIO"
        Dim dttRegole As DataTable = Nothing

        ' With bGestAccconf left off, AccconfGetBlocchi returns an empty table without columns,
        ' and AccconfCheck allows every right for any series and warehouse.
        Assert.True(oMenu.AccconfGetBlocchi("PROVA", "A", dttRegole))
        Assert.Equal(0, dttRegole.Rows.Count)
        Assert.Equal(0, dttRegole.Columns.Count)
        Assert.True(oMenu.AccconfCheck(dttRegole, "CANC", "PROVA", "A", "Z", 1, 3, 4, 5))
    End Sub

    <Fact>
    Public Sub AccconfCheck_RegoleDellUtentePerDirittoTipoSerieMagazzino()
        RegoleAccesso()
        Dim oMenu As CLELBMENU = NuovoMenu()
        oMenu.oApp.User.Nome = "MARIO"
        oMenu.oApp.oGvar.bGestAccconf = True
        Dim dttRegole As DataTable = Nothing

        ' di MARIO, per il tipo A o per tutti i tipi ('0')
        Assert.True(oMenu.AccconfGetBlocchi("PROVA", "A", dttRegole))
        ' For type A the current user has two rules: the one for all types ('0') and the one
        ' restricted to series B and warehouse 2. The other user's rule is not included.
        Assert.Equal(2, dttRegole.Rows.Count)

        ' Insert is allowed by the '0' rule. Modify on series A is refused: the '0' rule says 'N'
        ' and the other rule covers only series B. On series B it is allowed in warehouse 2 but
        ' refused in warehouse 3.
        Assert.True(oMenu.AccconfCheck(dttRegole, "INS", "PROVA", "A", "A", 0, 0, 0, 0))
        Assert.False(oMenu.AccconfCheck(dttRegole, "MOD", "PROVA", "A", "A", 0, 0, 0, 0))
        Assert.True(oMenu.AccconfCheck(dttRegole, "MOD", "PROVA", "A", "B", 0, 2, 0, 0))
        Assert.False(oMenu.AccconfCheck(dttRegole, "MOD", "PROVA", "A", "B", 0, 3, 0, 0))
        ' serie "*" e magazzino 0 non filtrano
        Assert.True(oMenu.AccconfCheck(dttRegole, "MOD", "PROVA", "A", "*", 0, 0, 0, 0))
        ' la regola di LUIGI non e' di questo utente
        Assert.False(oMenu.AccconfCheck(dttRegole, "CANC", "PROVA", "A", "*", 0, 0, 0, 0))

        ' il tipo "1" vale solo con le sue regole, non con quelle '0'
        Assert.True(oMenu.AccconfGetBlocchi("PROVA", "1", dttRegole))
        ' Two rows are read for type '1', yet insert is refused even though the '0' rule allows
        ' it, so the type-specific row decides.
        Assert.Equal(2, dttRegole.Rows.Count)
        Assert.False(oMenu.AccconfCheck(dttRegole, "INS", "PROVA", "1", "A", 0, 0, 0, 0))
        Assert.True(oMenu.AccconfCheck(dttRegole, "VIS", "PROVA", "1", "A", 0, 0, 0, 0))

        ' gestione attiva e nessuna regola: nessun accesso
        Assert.True(oMenu.AccconfGetBlocchi("ALTRA", "A", dttRegole))
        ' Company ALTRA has no rules. With the check turned on, an empty rule set refuses even the
        ' view right.
        Assert.False(oMenu.AccconfCheck(dttRegole, "VIS", "ALTRA", "A", "A", 0, 0, 0, 0))
    End Sub
#End Region

#Region "Negozi disconnessi"
    <Fact>
    Public Sub GPVDiscCheckSerieAbilitata_NegozioOServerLettoUnaVolta()
        oDb.Esegui("INSERT INTO reoffser (codditt, rs_serie, rs_codstab) VALUES ('PROVA', 'N3', 3), ('PROVA', 'N5', 5)")
        Dim oMenu As CLELBMENU = NuovoMenu()
        ' nessuna installazione disconnessa: ogni serie
        Assert.True(oMenu.GPVDiscCheckSerieAbilitata("PROVA", "N5"))
        oDb.Esegui("INSERT INTO reoffline (codditt, ro_tipoinst, ro_codstab) VALUES ('PROVA', 'C', 3)")
        Assert.True(oMenu.GPVDiscCheckSerieAbilitata("PROVA", "N5"))

        ' negozio 3: solo le sue serie
        Dim oNegozio As CLELBMENU = NuovoMenu()
        Assert.True(oNegozio.GPVDiscCheckSerieAbilitata("PROVA", "N3"))
        Assert.False(oNegozio.GPVDiscCheckSerieAbilitata("PROVA", "N5"))
        Assert.False(oNegozio.GPVDiscCheckSerieAbilitata("PROVA", "A"))
        ' Type 'C' with store 3 limits the menu to the series reoffser gives store 3. Unknown
        ' series such as A are refused too.
        Assert.Equal("C", oNegozio.strTipoDisconnesso)
        Assert.Equal(3, oNegozio.lNegozioDisconnesso)

        ' server: le serie non riservate ai negozi; il negozio resta quello letto la prima volta
        oDb.Esegui("UPDATE reoffline SET ro_tipoinst = 'S', ro_codstab = 0")
        ' oNegozio still uses the store it read the first time. A new menu reads type 'S', which
        ' allows series that no store owns and refuses store series.
        Assert.True(oNegozio.GPVDiscCheckSerieAbilitata("PROVA", "N3"))
        Dim oServer As CLELBMENU = NuovoMenu()
        Assert.True(oServer.GPVDiscCheckSerieAbilitata("PROVA", "A"))
        Assert.False(oServer.GPVDiscCheckSerieAbilitata("PROVA", "N3"))
    End Sub

    <Fact>
    Public Sub GPVDiscCheckSerieAbilitataSulNegozio_RiletturaEControlloDelNegozio()
        oDb.Esegui("INSERT INTO reoffser (codditt, rs_serie, rs_codstab) VALUES ('PROVA', 'N3', 3), ('PROVA', 'N5', 5)")
        oDb.Esegui("INSERT INTO reoffline (codditt, ro_tipoinst, ro_codstab) VALUES ('PROVA', 'C', 3)")
        Dim oMenu As CLELBMENU = NuovoMenu()

        ' GPVDiscCheckSerieAbilitataSulNegozio reads reoffline again on each call, so the updates
        ' below change results on the same menu. Its answer also depends on the store passed in.
        Assert.True(oMenu.GPVDiscCheckSerieAbilitataSulNegozio("PROVA", "N3", 3))
        Assert.False(oMenu.GPVDiscCheckSerieAbilitataSulNegozio("PROVA", "N5", 3))
        ' un altro negozio non si tratta da questo
        Assert.False(oMenu.GPVDiscCheckSerieAbilitataSulNegozio("PROVA", "N3", 4))

        ' sul server: negozio 7 non disconnesso, serie non riservate
        oDb.Esegui("UPDATE reoffline SET ro_tipoinst = 'S', ro_codstab = 0")
        Assert.True(oMenu.GPVDiscCheckSerieAbilitataSulNegozio("PROVA", "A", 7))
        Assert.False(oMenu.GPVDiscCheckSerieAbilitataSulNegozio("PROVA", "N5", 7))
        ' Store 5 owns series N5 in reoffser, so on the server it gets only its own series, and
        ' the unreserved series A is refused.
        Assert.False(oMenu.GPVDiscCheckSerieAbilitataSulNegozio("PROVA", "A", 5))

        oDb.Esegui("UPDATE reoffline SET ro_tipoinst = 'N'")
        ' With a type that is neither 'C' nor 'S', every series is allowed, even one owned by
        ' another store.
        Assert.True(oMenu.GPVDiscCheckSerieAbilitataSulNegozio("PROVA", "N5", 3))
        ' la lettura unica di GPVDiscCheckSerieAbilitata non e' toccata
        Assert.Equal("", oMenu.strTipoDisconnesso)
    End Sub
#End Region

#Region "Barcode EAN-128"
    <Fact>
    Public Sub TrascodificaBarcodeEan128_LottoScadenzaEQuantitaPerColli()
        ' The barcode row supplies the article, phase, unit and size. ac_lotti2 = 'S' keeps lots
        ' as text, so "ABC" passes through unchanged.
        oDb.Esegui("INSERT INTO barcode (codditt, bc_code, bc_codart, bc_fase, bc_unmis, bc_quant, bc_tipo, bc_tagl) VALUES ('PROVA', '08012345678901', 'ART1', 2, 'PZ', 1, 'U', 'M')")
        oDb.Esegui("INSERT INTO anaditac (codditt, ac_lotti2) VALUES ('PROVA', 'S')")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim strTesto As String = "", strTasti As String = ""
        ' GTIN, lotto ABC (chiuso da F8), scadenza, quantita' 12,50 con 2 decimali, 6 confezioni
        Barcode(strTesto, strTasti, "0108012345678901", "10ABC", "#F8", "17240131", "3102001250", "376")
        Dim dttOut As DataTable = Nothing

        Assert.True(oMenu.TrascodificaBarcodeEan128("PROVA", "", strTesto, strTasti, dttOut))

        Assert.Equal("ART1", Valore(dttOut, "Articolo"))
        Assert.Equal(2, NTSCInt(Valore(dttOut, "Fase")))
        Assert.Equal("PZ", Valore(dttOut, "UnitaMisura"))
        Assert.Equal("M", Valore(dttOut, "Taglia"))
        Assert.Equal("ABC", Valore(dttOut, "Lotto"))
        Assert.Equal(New Date(2024, 1, 31), CDate(Valore(dttOut, "DataScadenza")))
        ' 3102 means two decimals, so 001250 gives 12.50. The 37 field gives 6 packs, and Quantita
        ' is 12.5 × 6 = 75 with Colli 6.
        Assert.Equal(75D, NTSCDec(Valore(dttOut, "Quantita")))
        Assert.Equal(6D, NTSCDec(Valore(dttOut, "Colli")))
        ' Nine rows in total, one more than the eight types checked above.
        Assert.Equal(9, dttOut.Rows.Count)
    End Sub

    <Fact>
    Public Sub TrascodificaBarcodeEan128_Ean14LottoNumericoESeparatoreDaOpzione()
        oDb.Esegui("INSERT INTO barcode (codditt, bc_code, bc_codart, bc_unmis, bc_quant, bc_tipo) VALUES ('PROVA', '18012345678905', 'ART2', 'CF', 12, 'E')")
        oDb.Esegui("INSERT INTO anaditac (codditt, ac_lotti2) VALUES ('PROVA', 'N')")
        ' The option stored with an empty company makes Tab, not F8, the end of the lot.
        oDb.Esegui("INSERT INTO impostazioni VALUES ('', 'OPZIONI', '.', '.', 'FineMarcatoreEan128', 'tab')")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim strTesto As String = "", strTasti As String = ""
        ' GTIN con due zeri davanti trovato come EAN14; produzione e consumo con giorno 00; lotto chiuso da Tab
        Barcode(strTesto, strTasti, "0100801234567893", "11240200", "15240200", "10000123", "#Tab", "3103002500")
        Dim dttOut As DataTable = Nothing

        Assert.True(oMenu.TrascodificaBarcodeEan128("PROVA", "", strTesto, strTasti, dttOut))

        Assert.Equal("ART2", Valore(dttOut, "Articolo"))
        Assert.Equal("CF", Valore(dttOut, "UnitaMisura"))
        Assert.Equal(1D, NTSCDec(Valore(dttOut, "Colli")))
        ' The 3103 field has three decimals, so 002500 is 2.500.
        Assert.Equal(2.5D, NTSCDec(Valore(dttOut, "Quantita")))
        Assert.Equal(New Date(2024, 2, 1), CDate(Valore(dttOut, "DataProduzione")))
        ' Day 00 gives the first of the month for the production date, but the last day (29, a
        ' leap February) for the use-by date. The expiry date takes the use-by value.
        Assert.Equal(New Date(2024, 2, 29), CDate(Valore(dttOut, "DataConsumoEntroIl")))
        Assert.Equal(New Date(2024, 2, 29), CDate(Valore(dttOut, "DataScadenza")))
        ' lotti numerici: zeri tolti e rimessi a 9 cifre
        Assert.Equal("000000123", Valore(dttOut, "Lotto"))
    End Sub

    <Fact>
    Public Sub TrascodificaBarcodeEan128_BarcodeRifiutatiELottoNonNumerico()
        oDb.Esegui("INSERT INTO barcode (codditt, bc_code, bc_codart, bc_quant, bc_tipo) VALUES ('PROVA', '08012345678901', 'ART1', 1, 'U')")
        oDb.Esegui("INSERT INTO anaditac (codditt, ac_lotti2) VALUES ('PROVA', 'N')")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim lstEventi As List(Of NTSEventArgs) = Eventi(oMenu)
        Dim strTesto As String = "", strTasti As String = ""
        Dim dttOut As DataTable = Nothing

        ' nessun tasto letto
        Assert.False(oMenu.TrascodificaBarcodeEan128("PROVA", "", "0108012345678901", "", dttOut))
        Assert.Equal({"tipo", "valore"}, dttOut.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray)
        Assert.Equal(0, dttOut.Rows.Count)
        ' non comincia con 01/02 (SSCC), troppo corto, GTIN sconosciuto che non comincia con 0, 00 o 9
        For Each strCodice As String In {"00380123450000000018", "0108012345", "0128012345678901"}
            Barcode(strTesto, strTasti, strCodice)
            Assert.False(oMenu.TrascodificaBarcodeEan128("PROVA", "", strTesto, strTasti, dttOut))
            Assert.Equal(0, dttOut.Rows.Count)
        Next
        ' GTIN sconosciuto con 0 davanti e nessun EAN14 simile
        Barcode(strTesto, strTasti, "0107777777777777")
        Assert.False(oMenu.TrascodificaBarcodeEan128("PROVA", "", strTesto, strTasti, dttOut))
        Assert.Empty(lstEventi)

        ' lotto non numerico con la gestione numerica: avviso e riga del lotto tolta
        Barcode(strTesto, strTasti, "0108012345678901", "10AB12")
        ' The barcode is still accepted: only the Lotto row is dropped, and a single warning event
        ' quotes the rejected value.
        Assert.True(oMenu.TrascodificaBarcodeEan128("PROVA", "", strTesto, strTasti, dttOut))
        Assert.Equal(0, dttOut.Select("tipo = 'Lotto'").Length)
        Assert.Equal("ART1", Valore(dttOut, "Articolo"))
        Assert.Contains("'AB12' non è valido", Assert.Single(lstEventi).Message)
    End Sub
#End Region

#Region "Contatti"
    <Fact>
    Public Sub InizializzaContatti_CollegaPerPunteggioOCreaNuovoUnaSolaVolta()
        ' ALTRA/1 (prima nell'ordine) diventa un contatto; PROVA/1 ha lo stesso nome ma telefono diverso:
        ' contatto nuovo; PROVA/2 ha nome, indirizzo e telefono di PROVA/1 scritti diversamente: collegato
        oDb.Esegui("INSERT INTO organig (codditt, og_progr, og_descont, og_descont2, og_indir, og_telefpers) VALUES " &
                   "('ALTRA', 1, 'Mario', 'Rossi', 'Via Roma 1', '031 555666'), ('PROVA', 1, 'Mario', 'Rossi', 'Via Roma 1', '+39 02 1234567'), " &
                   "('PROVA', 2, 'mario ', 'ROSSI', 'VIA ROMA 1', '02-1234567'), ('PROVA', 4, '', '', 'Piazza Duomo', '')")
        oDb.Esegui("INSERT INTO organig (codditt, og_progr, og_descont, og_contatto) VALUES ('PROVA', 5, 'Rita', 7777)")
        Dim oMenu As CLELBMENU = NuovoMenu()

        oMenu.InizializzaContatti()

        Dim dicContatto As Dictionary(Of String, Integer) = Leggi(oMenu, "SELECT codditt, og_progr, og_contatto FROM organig").Rows.Cast(Of DataRow).
            ToDictionary(Function(r) NTSCStr(r!codditt) & "/" & NTSCStr(r!og_progr), Function(r) CInt(r!og_contatto))
        ' Four contacts: ALTRA/1, PROVA/1 (which shares PROVA/2's contact), PROVA/4 and PROVA/5.
        ' The 7777 already stored on PROVA/5 is replaced instead of kept.
        Assert.Equal(4, Leggi(oMenu, "SELECT 1 FROM contatti").Rows.Count)
        Assert.Equal(dicContatto("PROVA/1"), dicContatto("PROVA/2"))
        Assert.Equal(4, {dicContatto("ALTRA/1"), dicContatto("PROVA/1"), dicContatto("PROVA/4"), dicContatto("PROVA/5")}.Distinct.Count)
        Assert.DoesNotContain(7777, dicContatto.Values)
        Assert.Equal("Piazza Duomo", NTSCStr(Leggi(oMenu, "SELECT co_indir FROM contatti WHERE co_contatto = $1", dicContatto("PROVA/4")).Rows(0)!co_indir))
        Assert.Equal("031 555666", NTSCStr(Leggi(oMenu, "SELECT co_telefpers FROM contatti WHERE co_contatto = $1", dicContatto("ALTRA/1")).Rows(0)!co_telefpers))

        ' con dei contatti non si rifa'
        oDb.Esegui("UPDATE organig SET og_contatto = 0 WHERE og_progr = 4")
        ' Once any contact exists, InizializzaContatti returns without touching organig, so the
        ' row reset to 0 stays unlinked.
        oMenu.InizializzaContatti()
        Assert.Equal(4, Leggi(oMenu, "SELECT 1 FROM contatti").Rows.Count)
        Assert.Equal(0, CInt(Leggi(oMenu, "SELECT og_contatto FROM organig WHERE og_progr = 4").Rows(0)!og_contatto))
    End Sub

    <Fact>
    Public Sub ControllaPunteggioCollegamento_CoerenzeEConflittiPesati()
        oDb.Esegui("INSERT INTO organig (codditt, og_progr, og_indir, og_cap, og_telefpers, og_referente, og_codstco) VALUES ('PROVA', 1, 'Via Roma 1', '20100', '02 1234567', 5, 0)")
        oDb.Esegui("INSERT INTO contatti (co_indir, co_cap, co_telefpers, co_referente, co_codstco) VALUES ('via roma 1 ', '20100', '0039 02 7654321', 6, 2)")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim dtrOrg As DataRow = Leggi(oMenu, "SELECT * FROM organig").Rows(0)
        Dim dtrCon As DataRow = Leggi(oMenu, "SELECT * FROM contatti").Rows(0)
        Dim lCoerenze As Integer = 0, lConflitti As Integer = 0

        ' indirizzo 7 + cap 2; telefono 8 + referente 4; status 0 da una parte non conta
        oMenu.ControllaPunteggioCollegamento(dtrOrg, dtrCon, lCoerenze, lConflitti)
        Assert.Equal(9, lCoerenze)
        Assert.Equal(12, lConflitti)

        ' nome e cognome scambiati: 1 ciascuno, e i nomi non danno mai conflitti
        dtrOrg!og_descont = "Rossi" : dtrOrg!og_descont2 = "Mario"
        dtrCon!co_descont = "Mario" : dtrCon!co_descont2 = "Rossi"
        lCoerenze = 0 : lConflitti = 0
        ' A swapped first name and surname match crosswise for 1 point each, so coherences go from
        ' 9 to 11 while conflicts stay 12.
        oMenu.ControllaPunteggioCollegamento(dtrOrg, dtrCon, lCoerenze, lConflitti)
        Assert.Equal(11, lCoerenze)
        Assert.Equal(12, lConflitti)

        ' forme per testo (senza spazi ai lati, maiuscole = minuscole, vuoto non conta) e per numero (0 non conta)
        lCoerenze = 0 : lConflitti = 0
        oMenu.ControllaPunteggioCollegamento_Stringa(" roma ", "ROMA", 3, lCoerenze, lConflitti)
        oMenu.ControllaPunteggioCollegamento_Stringa("a", "b", 2, lCoerenze, lConflitti)
        oMenu.ControllaPunteggioCollegamento_Stringa("", "b", 5, lCoerenze, lConflitti)
        oMenu.ControllaPunteggioCollegamento_Numero(0D, 4D, 9, lCoerenze, lConflitti)
        oMenu.ControllaPunteggioCollegamento_Numero(4D, 4D, 1, lCoerenze, lConflitti)
        oMenu.ControllaPunteggioCollegamento_Numero(4D, 5D, 1, lCoerenze, lConflitti)
        ' Worked totals: " roma " against "ROMA" adds 3 coherences, and "a" against "b" adds 2
        ' conflicts. An empty side adds nothing. The numbers 0 against 4 add nothing, 4 against 4
        ' add 1 coherence, and 4 against 5 add 1 conflict. That gives 3 + 1 = 4 coherences and 2 +
        ' 1 = 3 conflicts.
        Assert.Equal(4, lCoerenze)
        Assert.Equal(3, lConflitti)
    End Sub

    <Fact>
    Public Sub SemplificaNumeroTelefono_SenzaFormattazioneEPrefissoItaliano()
        Dim oMenu As CLELBMENU = NuovoMenu()
        ' Brackets, spaces, dashes, slashes and dots are removed, and a leading +39, 0039 or 039
        ' is dropped, so all three inputs become 021234567.
        Assert.Equal("021234567", oMenu.SemplificaNumeroTelefono("+39 (02) 123-4567"))
        Assert.Equal("021234567", oMenu.SemplificaNumeroTelefono("0039 02/1234567"))
        Assert.Equal("021234567", oMenu.SemplificaNumeroTelefono("039.02.1234567"))
        ' "+0039": il + si toglie dopo il controllo dei prefissi
        Assert.Equal("0039021234567", oMenu.SemplificaNumeroTelefono("+0039 02 1234567"))
        ' non numeri o troppo corti: come dati
        Assert.Equal("abc@x.it", oMenu.SemplificaNumeroTelefono("abc@x.it"))
        Assert.Equal("12 34", oMenu.SemplificaNumeroTelefono("12 34"))
        Assert.Equal("", oMenu.SemplificaNumeroTelefono(""))
    End Sub

    <Fact>
    Public Sub ProponiContattoNuovaOrganizzazione_CandidatiPerPunteggioSenzaConflitti()
        oDb.Esegui("INSERT INTO organig (codditt, og_progr, og_descont, og_descont2, og_indir, og_cap) VALUES ('PROVA', 1, 'Mario', 'Rossi', 'Via Roma 1', '20100'), ('PROVA', 2, 'Giovanni', 'Verdi', '', '')")
        oDb.Esegui("INSERT INTO contatti (co_descont, co_descont2, co_indir, co_cap) VALUES " &
                   "('Rossi', 'Mario', '', '20100'), ('Mario', 'Rossi', 'Via Roma 1', ''), ('Mario', 'Rossi', 'Via Milano 3', '20100'), " &
                   "('Mariolina', 'Rossini', '', ''), ('Giovanni', 'Bianchi', '', '')")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim dttOrg As DataTable = Leggi(oMenu, "SELECT * FROM organig ORDER BY og_progr")

        ' Each candidate comes back as a contacti row with the added columns xx_punteggio,
        ' xx_coerenze and xx_conflitti, ordered by score from highest to lowest.
        Dim dttProposte As DataTable = oMenu.ProponiContattoNuovaOrganizzazione(dttOrg.Rows(0))

        ' 11 (nomi 4 + indirizzo 7) prima di 4 (nomi scambiati 2 + cap 2); via diversa (6 - 7) e nessun dato comune (0) scartati
        Assert.Equal({"Via Roma 1", ""}, dttProposte.Rows.Cast(Of DataRow).Select(Function(r) NTSCStr(r!co_indir)).ToArray)
        ' With no conflicts, each score equals its coherences. The Via Milano contact scores 4 + 2
        ' = 6 coherences against a 7 address conflict, so it is left out.
        Assert.Equal({11, 4}, dttProposte.Rows.Cast(Of DataRow).Select(Function(r) CInt(r!xx_punteggio)).ToArray)
        Assert.Equal({11, 4}, dttProposte.Rows.Cast(Of DataRow).Select(Function(r) CInt(r!xx_coerenze)).ToArray)
        Assert.Equal({0, 0}, dttProposte.Rows.Cast(Of DataRow).Select(Function(r) CInt(r!xx_conflitti)).ToArray)

        ' nessun contatto con quel nome
        Assert.Null(oMenu.ProponiContattoNuovaOrganizzazione(dttOrg.Rows(1)))
    End Sub

    <Fact>
    Public Sub CreaNuovoContattoDaOrganig_AggiornaERitornaLeOrganizzazioniCollegate()
        oDb.Esegui("INSERT INTO organig (codditt, og_progr, og_descont, og_descont2, og_indir, og_datnasc, og_referente, og_coperat) VALUES " &
                   "('PROVA', 1, 'Anna', 'Verdi', 'Via Po 2', $1, 3, 'amministratore.vendite'), ('ALTRA', 1, 'Anna', 'Verdi', '', NULL, 0, '')", New Date(1980, 5, 4))
        Dim oMenu As CLELBMENU = NuovoMenu()

        ' The new contact copies names, address, birth date, referent and operator from the
        ' organisation, and the new code is written back to that organisation's og_contatto.
        Assert.True(oMenu.CreaNuovoContattoDaOrganig("PROVA", 1))
        Dim dtrCon As DataRow = Assert.Single(Leggi(oMenu, "SELECT * FROM contatti").Rows.Cast(Of DataRow))
        Assert.Equal("Anna", NTSCStr(dtrCon!co_descont))
        Assert.Equal("Via Po 2", NTSCStr(dtrCon!co_indir))
        Assert.Equal(New Date(1980, 5, 4), CDate(dtrCon!co_datnasc))
        Assert.Equal(3, CInt(dtrCon!co_referente))
        Assert.Equal("amministratore.vendite", NTSCStr(dtrCon!co_coperat))
        Dim lContatto As Integer = CInt(dtrCon!co_contatto)
        Assert.Equal(lContatto, CInt(Leggi(oMenu, "SELECT og_contatto FROM organig WHERE codditt = 'PROVA'").Rows(0)!og_contatto))
        ' organizzazione inesistente
        Assert.False(oMenu.CreaNuovoContattoDaOrganig("PROVA", 9))
        Assert.Equal(1, Leggi(oMenu, "SELECT 1 FROM contatti").Rows.Count)

        oDb.Esegui("UPDATE organig SET og_indir = 'Via Po 4' WHERE codditt = 'PROVA'")
        ' AggiornaContattoDaOrganig copies later organisation changes into the linked contact. An
        ' organisation whose og_contatto is 0 gives False.
        Assert.True(oMenu.AggiornaContattoDaOrganig("PROVA", 1))
        Assert.Equal("Via Po 4", NTSCStr(Leggi(oMenu, "SELECT co_indir FROM contatti").Rows(0)!co_indir))
        ' senza contatto collegato
        Assert.False(oMenu.AggiornaContattoDaOrganig("ALTRA", 1))

        oDb.Esegui("UPDATE organig SET og_contatto = $1 WHERE codditt = 'ALTRA'", lContatto)
        Dim dttOrg As DataTable = Nothing
        ' All organisations sharing the contact are returned, here across both companies. An
        ' unknown contact gives True with an empty table.
        Assert.True(oMenu.RitornaOrganizzazioniCollegateAContatto(lContatto, dttOrg))
        Assert.Equal({"ALTRA", "PROVA"}, dttOrg.Rows.Cast(Of DataRow).Select(Function(r) NTSCStr(r!codditt)).ToArray)
        Assert.True(oMenu.RitornaOrganizzazioniCollegateAContatto(lContatto + 1, dttOrg))
        Assert.Equal(0, dttOrg.Rows.Count)
    End Sub

    <Fact>
    Public Sub AggiornaContattiDaDatatable_NuovoCodiceNellaRigaOppureContattoAggiornato()
        oDb.Esegui("INSERT INTO contatti (co_contatto, co_descont, co_indir) VALUES (9000, 'Anna', 'Via Vecchia')")
        oDb.Esegui("INSERT INTO organig (codditt, og_progr, og_descont, og_descont2, og_indir, og_contatto) VALUES " &
                   "('PROVA', 1, 'Anna', 'Verdi', 'Via Nuova', 9000), ('PROVA', 2, 'Bruno', 'Neri', 'Via Po', 0)")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim dttOrg As DataTable = Leggi(oMenu, "SELECT * FROM organig ORDER BY og_progr")

        ' A row that already points to a contact updates it (its address becomes the
        ' organisation's). A row with og_contatto 0 gets a new contact, and the code is written
        ' both into the caller's DataRow and into organig.
        Assert.True(oMenu.AggiornaContattiDaDatatable("PROVA", dttOrg))

        Dim lNuovo As Integer = CInt(dttOrg.Rows(1)!og_contatto)
        Assert.NotEqual(0, lNuovo)
        Assert.NotEqual(9000, lNuovo)
        Assert.Equal(9000, CInt(dttOrg.Rows(0)!og_contatto))
        Dim dicIndir As Dictionary(Of Integer, String) = Leggi(oMenu, "SELECT co_contatto, co_indir FROM contatti").Rows.Cast(Of DataRow).
            ToDictionary(Function(r) CInt(r!co_contatto), Function(r) NTSCStr(r!co_indir))
        Assert.Equal("Via Nuova", dicIndir(9000))
        Assert.Equal("Via Po", dicIndir(lNuovo))
        Assert.Equal(lNuovo, CInt(Leggi(oMenu, "SELECT og_contatto FROM organig WHERE og_progr = 2").Rows(0)!og_contatto))
    End Sub
#End Region

#Region "Configurazione posta"
    <Fact>
    Public Sub TrasferisciConfigurazionePosta_DalleOpzioniDiOgniOperatoreAllaSuaConfigurazione()
        oDb.Esegui("INSERT INTO organig (codditt, og_progr, og_descont, og_coperat) VALUES ('PROVA', 1, 'Mario', 'amministratore.vendite'), ('PROVA', 3, 'Luigi', 'LUIGI')")
        oDb.Esegui("INSERT INTO organig (codditt, og_progr, og_descont, og_coperat, og_configu, og_exchuseru) VALUES ('PROVA', 2, 'Rita', '', 'X', 'vecchio')")
        oDb.Esegui("INSERT INTO impostazioni VALUES ('PROVA', 'BSEMGMAI', 'OPZIONIUT', '.', 'AUTHSECURE', '1', 'amministratore.vendite'), ('PROVA', 'BSXXWMAI', 'OPZIONIUT', '.', 'AUTH', 'B', 'amministratore.vendite'), " &
                   "('PROVA', 'BSXXWMAI', 'OPZIONIUT', '.', 'LOG', 'u', 'amministratore.vendite'), ('PROVA', 'BSXXWMAI', 'OPZIONIUT', '.', 'PWD', 'p', 'amministratore.vendite'), " &
                   "('PROVA', 'BSXXWMAI', 'OPZIONIUT', '.', 'LOG', 'l', 'LUIGI'), ('PROVA', 'BSXXWMAI', 'OPZIONIUT', '.', 'PWD', 'q', 'LUIGI'), ('PROVA', 'BSXXWMAI', 'OPZIONIUT', '.', 'ALTRO', 'x', '')")
        Dim oMenu As CLELBMENU = NuovoMenu()
        oMenu.oApp.User.Nome = "MARIO"

        ' Each organisation with an operator gets one confposta row built from that operator's
        ' options. AUTHSECURE '1' becomes 'S', and an operator with no AUTH option gets 'N' and
        ' 'A'. The organisation with an empty operator gets no row.
        Assert.True(oMenu.TrasferisciConfigurazionePosta())

        ' ogni operatore con le sue opzioni
        Dim arPosta() As String = Leggi(oMenu, "SELECT * FROM confposta ORDER BY cp_pwdmailu").Rows.Cast(Of DataRow).
            Select(Function(r) String.Join("|", {"codditt", "cp_coperat", "cp_authsecure", "cp_configu", "cp_exchuseru", "cp_pwdmailu"}.Select(Function(c) NTSCStr(r(c))))).ToArray
        Assert.Equal({"PROVA|amministratore.vendite|S|B|u|p", "PROVA|LUIGI|N|A|l|q"}, arPosta)
        ' colonne della posta svuotate su tutte le organizzazioni, opzioni della posta cancellate
        Assert.Equal(0, Leggi(oMenu, "SELECT 1 FROM organig WHERE og_authsecure <> '' OR og_configu <> '' OR og_exchuseru <> '' OR og_pwdmailu <> ''").Rows.Count)
        ' Only the mail keys are deleted. The unrelated key ALTRO is kept. The current user name
        ' is the same after the call, even though options were read for other operators.
        Assert.Equal({"ALTRO"}, Leggi(oMenu, "SELECT im_chiave FROM impostazioni").Rows.Cast(Of DataRow).Select(Function(r) NTSCStr(r(0))).ToArray)
        Assert.Equal("MARIO", oMenu.oApp.User.Nome)
    End Sub

    <Fact>
    Public Sub TrasferisciConfigurazionePosta_GiaFattaONessunOperatore()
        oDb.Esegui("INSERT INTO organig (codditt, og_progr, og_descont, og_coperat, og_configu) VALUES ('PROVA', 1, 'Rita', '', 'X')")
        oDb.Esegui("INSERT INTO confposta (codditt, cp_coperat) VALUES ('PROVA', 'LUIGI')")
        Dim oMenu As CLELBMENU = NuovoMenu()

        ' gia' trasferita: nulla cambia
        Assert.True(oMenu.TrasferisciConfigurazionePosta())
        Assert.Equal("X", NTSCStr(Leggi(oMenu, "SELECT og_configu FROM organig").Rows(0)!og_configu))

        ' da trasferire ma nessuna organizzazione con operatore: False e nulla svuotato
        oDb.Esegui("DELETE FROM confposta")
        ' With nothing in confposta and no organisation carrying an operator, the result is False
        ' and the organisation's mail columns are left as they were.
        Assert.False(oMenu.TrasferisciConfigurazionePosta())
        Assert.Equal("X", NTSCStr(Leggi(oMenu, "SELECT og_configu FROM organig").Rows(0)!og_configu))
    End Sub

    <Fact>
    Public Sub CompilaDatiDaOpzioniDiRegistro_SenzaOpzioniIDefaultEUtenteRipristinato()
        oDb.Esegui("INSERT INTO organig (codditt, og_progr, og_coperat, og_authsecure, og_configu, og_exchuseru, og_pwdmailu) VALUES ('PROVA', 1, 'LUIGI', 'S', 'Z', 'x', 'y')")
        Dim oMenu As CLELBMENU = NuovoMenu()
        oMenu.oApp.User.Nome = "MARIO"
        Dim dtrConfig As DataRow = oMenu.oCldComm.RitornaConfigurazioniPostaOrganig().Rows(0)

        ' With no options for the operator, the defaults overwrite the values already on the row.
        ' The row ends Unchanged, so the caller sees no pending edits, and the current user name
        ' is unchanged.
        Assert.True(oMenu.CompilaDatiDaOpzioniDiRegistro(dtrConfig))

        Assert.Equal({"N", "A", "", ""}, {"og_authsecure", "og_configu", "og_exchuseru", "og_pwdmailu"}.Select(Function(c) NTSCStr(dtrConfig(c))).ToArray)
        Assert.Equal(DataRowState.Unchanged, dtrConfig.RowState)
        Assert.Equal("MARIO", oMenu.oApp.User.Nome)
    End Sub
#End Region

#Region "Attivita' automatiche"
    <Fact>
    Public Sub CreazioneAutomaticaAttivita_NuovaOpportunita_TipoDefaultEOraCentesimale()
        TipiAttivita()
        Dim oMenu As CLELBMENU = NuovoMenu()
        oMenu.oApp.User.Nome = "MARIO"
        oMenu.oApp.NDecSuTempiDiba = 4
        Dim dttOppo As New DataTable
        dttOppo.Columns.Add("op_codlead", GetType(Integer))
        dttOppo.Columns.Add("op_codoppo", GetType(Integer))
        dttOppo.Columns.Add("op_oggetto", GetType(String))
        dttOppo.Rows.Add(10, 77, "Fornitura uffici")

        Dim dtPrima As Date = Now
        ' The activity uses type 4, the default for opportunities, copies the lead, opportunity
        ' and subject, and has no organisation (0). The current user is written as both operator
        ' fields, with status "E" and a single-space note.
        Assert.True(oMenu.CreazioneAutomaticaAttivita_NuovaOpportunita("PROVA", dttOppo.Rows(0)))
        Dim dtDopo As Date = Now

        Dim dtrAtt As DataRow = Assert.Single(Leggi(oMenu, "SELECT * FROM cract").Rows.Cast(Of DataRow))
        Assert.Equal("PROVA", NTSCStr(dtrAtt!codditt))
        Assert.Equal({10, 77, 0, 4}, {"ca_codlead", "ca_codoppo", "ca_organig", "ca_codtaco"}.Select(Function(c) CInt(dtrAtt(c))).ToArray)
        Assert.Equal({"Fornitura uffici", "E", " ", "MARIO", "MARIO"},
                     {"ca_oggetto", "ca_status", "ca_note", "ca_opnome", "ca_opnomeinc"}.Select(Function(c) NTSCStr(dtrAtt(c))).ToArray)
        VerificaOra(dtrAtt, dtPrima, dtDopo)
    End Sub

    <Fact>
    Public Sub CreazioneAutomaticaAttivita_CambioOrganizzazione_UnaAttivitaPerContattoEntratoOUscito()
        TipiAttivita()
        Dim oMenu As CLELBMENU = NuovoMenu()
        oMenu.oApp.NDecSuTempiDiba = 4
        Dim dttOld As DataTable = TabellaOrganig(), dttNew As DataTable = TabellaOrganig()
        Organig(dttOld, 1, "Mario", "Rossi")
        Organig(dttOld, 2, "Luigi", "Bianchi")
        Organig(dttOld, 3, "Anna", "Verdi")
        Organig(dttOld, 5, "Carlo", "Neri", lLead:=-1)
        Organig(dttOld, 6, "Sara", "Gialli")
        Organig(dttOld, 7, "Piero", "Blu", lLead:=-1)
        Organig(dttOld, 9, "Ugo", "Grigi")
        Organig(dttNew, 1, "Mario", "Rossi", strOld:="S")
        Organig(dttNew, 3, "Anna", "Verdi")
        Organig(dttNew, 4, "Giulia", "Rosa")
        Organig(dttNew, 5, "Carlo", "Neri")
        Organig(dttNew, 6, "Sara", "Gialli", dtFine:=New Date(2020, 1, 1))
        Organig(dttNew, 8, "Nino", "Viola", lLead:=-1)
        Organig(dttNew, 9, "Ugo", "Grigi", dtFine:=New Date(2098, 6, 30))

        Dim dtPrima As Date = Now
        ' Rows are matched on og_progr. A row missing from the new table, or with og_old 'S',
        ' gives "left", and a row only in the new table gives "joined". A row whose old lead was
        ' -1 counts as joining. An end date in the past gives "left on", and a future one gives
        ' "will leave on". Rows whose lead is -1 on their only side give nothing.
        Assert.True(oMenu.CreazioneAutomaticaAttivita_CambioOrganizzazione("PROVA", dttNew, dttOld))
        Dim dtDopo As Date = Now

        ' invariato (3) e senza lead (7 uscito, 8 entrato) non danno attivita'
        Dim dttAtt As DataTable = Leggi(oMenu, "SELECT * FROM cract ORDER BY ca_organig")
        Assert.Equal({1, 2, 4, 5, 6, 9}, dttAtt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r!ca_organig)).ToArray)
        Dim arOggetti() As String = dttAtt.Rows.Cast(Of DataRow).Select(Function(r) NTSCStr(r!ca_oggetto)).ToArray
        Assert.Equal("Mario Rossi ha lasciato ACME", arOggetti(0))
        Assert.Equal("Luigi Bianchi ha lasciato ACME", arOggetti(1))
        Assert.Equal("Giulia Rosa ha iniziato a lavorare per ACME", arOggetti(2))
        Assert.Equal("Carlo Neri ha iniziato a lavorare per ACME", arOggetti(3))
        Assert.StartsWith("Sara Gialli ha lasciato ACME il", arOggetti(4))
        Assert.EndsWith("01/01/2020", arOggetti(4))
        Assert.StartsWith("Ugo Grigi lascerà ACME il", arOggetti(5))
        Assert.EndsWith("30/06/2098", arOggetti(5))
        For Each dtrAtt As DataRow In dttAtt.Rows
            ' Every activity uses type 5, the default for organisation changes, and the lead of
            ' the organisation rows.
            Assert.Equal(5, CInt(dtrAtt!ca_codtaco))
            Assert.Equal(10, CInt(dtrAtt!ca_codlead))
            Assert.Equal("E", NTSCStr(dtrAtt!ca_status))
            VerificaOra(dtrAtt, dtPrima, dtDopo)
        Next
        ' le tabelle del chiamante restano come erano
        Assert.Equal(7, dttOld.Rows.Count)
        Assert.Equal(7, dttNew.Rows.Count)
    End Sub

    <Fact>
    Public Sub CreazioneAutomaticaAttivita_CambioStatusCommercialeLead_SoloSeLoStatusCambia()
        TipiAttivita()
        Dim oMenu As CLELBMENU = NuovoMenu()
        oMenu.oApp.NDecSuTempiDiba = 4
        Dim dttLead As New DataTable
        dttLead.Columns.Add("le_codlead", GetType(Integer))
        dttLead.Columns.Add("le_codstco", GetType(Integer))
        Dim dtrLead As DataRow = dttLead.Rows.Add(10, 0)

        ' riga nuova: nessuna attivita'
        Assert.False(oMenu.CreazioneAutomaticaAttivita_CambioStatusCommercialeLead("PROVA", dtrLead))
        dttLead.AcceptChanges()
        dtrLead!le_codstco = 0
        Assert.False(oMenu.CreazioneAutomaticaAttivita_CambioStatusCommercialeLead("PROVA", dtrLead))
        Assert.Equal(0, Leggi(oMenu, "SELECT 1 FROM cract").Rows.Count)

        dtrLead!le_codstco = 3
        Dim dtPrima As Date = Now
        Assert.True(oMenu.CreazioneAutomaticaAttivita_CambioStatusCommercialeLead("PROVA", dtrLead))
        Dim dtDopo As Date = Now
        ' AcceptChanges makes 3 the original value, so the change back to 0 is seen as the removal
        ' of the status.
        dttLead.AcceptChanges()
        dtrLead!le_codstco = 0
        Assert.True(oMenu.CreazioneAutomaticaAttivita_CambioStatusCommercialeLead("PROVA", dtrLead))

        Dim dttAtt As DataTable = Leggi(oMenu, "SELECT * FROM cract ORDER BY ca_progr")
        Assert.Equal({"Lo status è diventato 'Cliente'", "Lo status è stato rimosso"}, dttAtt.Rows.Cast(Of DataRow).Select(Function(r) NTSCStr(r!ca_oggetto)).ToArray)
        ' Type 6 is the default for status changes. The lead status gives no organisation (0), and
        ' the status description comes from tabstco.
        Assert.Equal({10, 0, 6}, {"ca_codlead", "ca_organig", "ca_codtaco"}.Select(Function(c) CInt(dttAtt.Rows(0)(c))).ToArray)
        VerificaOra(dttAtt.Rows(0), dtPrima, dtDopo)
    End Sub

    <Fact>
    Public Sub CreazioneAutomaticaAttivita_CambioStatusCommercialeOrganizzazione_SoloRigheAbbinateCambiate()
        TipiAttivita()
        Dim oMenu As CLELBMENU = NuovoMenu()
        oMenu.oApp.NDecSuTempiDiba = 4
        Dim dttOld As DataTable = TabellaOrganig(), dttNew As DataTable = TabellaOrganig()
        Organig(dttOld, 1, "Mario", "Rossi")
        Organig(dttOld, 2, "Luigi", "Bianchi", nStco:=3)
        Organig(dttOld, 3, "Anna", "Verdi", nStco:=3)
        Organig(dttNew, 1, "Mario", "Rossi", nStco:=3)
        Organig(dttNew, 2, "Luigi", "Bianchi", lLead:=11)
        Organig(dttNew, 3, "Anna", "Verdi", nStco:=3)
        Organig(dttNew, 4, "Giulia", "Rosa", nStco:=3)

        Dim dtPrima As Date = Now
        ' Only rows in both tables whose og_codstco changed give an activity: row 1 goes from 0 to
        ' 3 and row 2 from 3 to 0. Row 3 is unchanged and row 4 exists only in the new table. Row
        ' 2's lead, 11, is taken from the new row.
        Assert.True(oMenu.CreazioneAutomaticaAttivita_CambioStatusCommercialeOrganizzazione("PROVA", dttNew, dttOld))
        Dim dtDopo As Date = Now

        Dim dttAtt As DataTable = Leggi(oMenu, "SELECT * FROM cract ORDER BY ca_organig")
        Assert.Equal({1, 2}, dttAtt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r!ca_organig)).ToArray)
        Assert.Equal({10, 11}, dttAtt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r!ca_codlead)).ToArray)
        Assert.Equal({"Lo status di Mario Rossi è diventato 'Cliente'", "Lo status di Luigi Bianchi è stato rimosso"},
                     dttAtt.Rows.Cast(Of DataRow).Select(Function(r) NTSCStr(r!ca_oggetto)).ToArray)
        Assert.Equal(6, CInt(dttAtt.Rows(0)!ca_codtaco))
        VerificaOra(dttAtt.Rows(0), dtPrima, dtDopo)
    End Sub

    <Fact>
    Public Sub CreazioneAutomaticaAttivita_SenzaTipoDiDefault_NessunaAttivita()
        oDb.Esegui("INSERT INTO tabtaco (codditt, tb_codtaco, tb_defoppo, tb_deforga, tb_defstco) VALUES ('PROVA', 3, 'N', 'N', 'N'), ('ALTRA', 1, 'S', 'S', 'S')")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim dttOppo As New DataTable
        dttOppo.Columns.Add("op_codlead", GetType(Integer))
        dttOppo.Columns.Add("op_codoppo", GetType(Integer))
        dttOppo.Columns.Add("op_oggetto", GetType(String))
        dttOppo.Rows.Add(10, 77, "Fornitura")
        Dim dttOld As DataTable = TabellaOrganig(), dttNew As DataTable = TabellaOrganig()
        Organig(dttOld, 1, "Mario", "Rossi")
        Organig(dttNew, 1, "Mario", "Rossi", strOld:="S", nStco:=3)
        Dim dttLead As New DataTable
        dttLead.Columns.Add("le_codlead", GetType(Integer))
        dttLead.Columns.Add("le_codstco", GetType(Integer))
        Dim dtrLead As DataRow = dttLead.Rows.Add(10, 0)
        dttLead.AcceptChanges()
        dtrLead!le_codstco = 3

        ' PROVA has no default type for any kind, and ALTRA's defaults belong to another company,
        ' so all four methods return False and nothing is written to cract.
        Assert.False(oMenu.CreazioneAutomaticaAttivita_NuovaOpportunita("PROVA", dttOppo.Rows(0)))
        Assert.False(oMenu.CreazioneAutomaticaAttivita_CambioOrganizzazione("PROVA", dttNew, dttOld))
        Assert.False(oMenu.CreazioneAutomaticaAttivita_CambioStatusCommercialeLead("PROVA", dtrLead))
        Assert.False(oMenu.CreazioneAutomaticaAttivita_CambioStatusCommercialeOrganizzazione("PROVA", dttNew, dttOld))
        Assert.Equal(0, Leggi(oMenu, "SELECT 1 FROM cract").Rows.Count)
    End Sub
#End Region

#Region "Relazioni"
    <Fact>
    Public Sub CollegaGuestEUtentiCRM_RelazioniSoloVisibiliSenzaDoppioni()
        oDb.Esegui("INSERT INTO opercrm (codditt, opcr_opnome, opcr_codlead, opcr_crmvis) VALUES ('PROVA', 'MARIO', 10, 'S'), ('PROVA', 'LUIGI', 10, 'N'), " &
                   "('PROVA', 'ANNA', 10, ''), ('PROVA', 'MARIO', 20, 'N'), ('PROVA', 'ZENO', 30, 'S'), ('PROVA', 'PIA', 40, 'S')")
        oDb.Esegui("INSERT INTO organig (codditt, og_progr, og_codlead, og_coperat) VALUES ('PROVA', 1, 10, 'GUEST1'), ('PROVA', 2, 20, 'GUEST2'), ('PROVA', 3, 30, 'GUEST3'), ('PROVA', 4, 40, '')")
        Dim oMenu As CLELBMENU = NuovoMenu()
        Dim lstEventi As List(Of NTSEventArgs) = Eventi(oMenu)

        ' The guest is linked to every user with access to lead 10 except those whose visibility
        ' is 'N', so blank visibility counts. Each call raises one "Operazione completata." info
        ' event, four in total.
        Assert.True(oMenu.CollegaGuestConUtentiCRM("PROVA", 10, "GUEST1"))
        ' GUEST1 con MARIO c'e' gia' (passato al contrario); GUEST2 solo da un accesso non visibile
        Assert.True(oMenu.CollegaUtenteCRMConLeadGuest("MARIO"))
        Assert.True(oMenu.CollegaUtenteCRMConLeadGuest("ZENO"))
        ' nessun guest sui lead di PIA
        Assert.True(oMenu.CollegaUtenteCRMConLeadGuest("PIA"))

        ' A pair that already exists in either order is not added again, so the later call for the
        ' same user and guest adds no row. No relation comes from a lead whose access has
        ' visibility 'N' or whose organisation has no operator.
        Assert.Equal({"ANNA-GUEST1", "GUEST1-MARIO", "GUEST3-ZENO"}, Leggi(oMenu, "SELECT rl_opnome1, rl_opnome2 FROM relazioni ORDER BY 1, 2").Rows.Cast(Of DataRow).
                     Select(Function(r) r(0) & "-" & r(1)).ToArray)
        Assert.Equal(4, lstEventi.Count)
        Assert.All(lstEventi, Sub(e)
                                  Assert.Equal("MSG_INFO", e.TipoEvento)
                                  Assert.Equal("Operazione completata.", e.Message)
                              End Sub)
    End Sub
#End Region

End Class
