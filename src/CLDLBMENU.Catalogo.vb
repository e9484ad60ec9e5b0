Imports Npgsql

''' <summary>
''' Strato dati: calendario dei centri, articoli dal catalogo esterno (ARTEST), scrittura di prezzi,
''' sconti e provvigioni (LISTINI, SCONTI, PERPROV), campi di una tabella per la gerarchia.
''' </summary>
Partial Public Class CLDLBMENU

    ' fine validita' quando non ne viene data una (come il default delle tabelle)
    Private Shared ReadOnly dtScadenzaCatalogo As New Date(2099, 12, 31)

#Region "Calendario"
    ''' <summary>
    ''' Sposta Data di nNumGG giorni lavorativi (negativo = indietro) secondo il calendario del centro
    ''' (0 = calendario della ditta). Un giorno presente in CALCENT e' lavorativo se cc_lavora = 'S';
    ''' un giorno assente lo e' se non e' sabato o domenica. False se il centro non ha calendario.
    ''' </summary>
    Public Function CaricaCalCentro(ByVal strDitta As String, ByVal nCodCentro As Integer, ByVal nNumGG As Integer, ByVal Data As Date, ByRef dRet As Date) As Boolean
        Try
            Dim dttCal As DataTable = LeggiTabella("SELECT cc_data, cc_lavora FROM calcent WHERE codditt = $1 AND cc_codcent = $2", strDitta, nCodCentro)
            If dttCal.Rows.Count = 0 Then Return False

            Dim dicGiorni As New Dictionary(Of Date, Boolean)
            For Each dtrCal As DataRow In dttCal.Rows
                dicGiorni(NTSCDate(dtrCal("cc_data")).Date) = (NTSCStr(dtrCal("cc_lavora")) = "S")
            Next

            Dim nPasso As Integer = If(nNumGG < 0, -1, 1)
            Dim dtGiorno As Date = Data
            For nIndex As Integer = 1 To Math.Abs(nNumGG)
                Do
                    dtGiorno = dtGiorno.AddDays(nPasso)
                Loop Until GiornoLavorativoCatalogo(dicGiorni, dtGiorno)
            Next
            dRet = dtGiorno
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    Private Shared Function GiornoLavorativoCatalogo(ByVal dicGiorni As Dictionary(Of Date, Boolean), ByVal dtGiorno As Date) As Boolean
        Dim bLavora As Boolean
        If dicGiorni.TryGetValue(dtGiorno.Date, bLavora) Then Return bLavora
        Return dtGiorno.DayOfWeek <> DayOfWeek.Saturday AndAlso dtGiorno.DayOfWeek <> DayOfWeek.Sunday
    End Function
#End Region

#Region "Articolo dal catalogo"
    ''' <summary>
    ''' Crea l'articolo dalla riga di ARTEST (codice fornitore, fornitore, marca): ARTICO, i prezzi di
    ''' catalogo nei listini nListPubb (ae_przpubb) e nListIngr (ae_przingr), e con bGestFase la fase
    ''' nFase in ARTFASI. Il codice dipende da nTipoGen:
    ''' 1 = marca + codice fornitore; 2 = progressivo di nLungExt cifre; 3 = marca portata a nLungRoot
    ''' caratteri (tagliata o completata con zeri) + progressivo di nLungExt cifre; altri = codice fornitore.
    ''' False con il motivo in strError se la riga manca, il codice non e' valido o esiste gia'.
    ''' </summary>
    Public Function CreaArticoDaArtest(ByVal strDitta As String, ByVal strAe_codartf As String, ByVal strAe_forn As String, ByVal strAe_codmarc As String,
                                       ByRef strArticoCodArt As String, ByRef strError As String,
                                       ByVal nControa As Integer, ByVal nControp As Integer, ByVal nContros As Integer,
                                       ByVal nLungRoot As Integer, ByVal nLungExt As Integer, ByVal nTipoGen As Integer,
                                       ByVal nListPubb As Integer, ByVal nListIngr As Integer,
                                       ByVal bGestFase As Boolean, ByVal nFase As Integer, ByVal nLavorazione As Integer, ByVal strDesFase As String) As Boolean
        Try
            Dim dttArtest As DataTable = LeggiTabella("SELECT * FROM artest WHERE codditt = $1 AND ae_codartf = $2 AND ae_forn = $3 AND ae_codmarc = $4",
                                                      strDitta, NTSCStr(strAe_codartf), NTSCInt(strAe_forn), NTSCStr(strAe_codmarc))
            If dttArtest.Rows.Count = 0 Then
                strError = "Articolo |" & strAe_codartf & "| del fornitore |" & strAe_forn & "| marca |" & strAe_codmarc & "| non presente nel catalogo." & vbCrLf & "Generazione articolo non possibile!"
                Return False
            End If
            Dim dtrArtest As DataRow = dttArtest.Rows(0)
            Dim strMarca As String = NTSCStr(dtrArtest("ae_codmarc")).Trim
            Dim strCodartf As String = NTSCStr(dtrArtest("ae_codartf")).Trim

            ' codice del nuovo articolo
            Dim strCodart As String
            Select Case nTipoGen
                Case 1
                    strCodart = strMarca & strCodartf
                Case 2
                    strCodart = ProssimoCodiceCatalogo(strDitta, "", nLungExt)
                Case 3
                    strCodart = ProssimoCodiceCatalogo(strDitta, Left(strMarca.PadRight(Math.Max(nLungRoot, 0), "0"c), Math.Max(nLungRoot, 0)), nLungExt)
                Case Else
                    strCodart = strCodartf
            End Select
            If strCodart = "" OrElse strCodart.Length > CodartMaxLen Then
                strError = "Codice articolo |" & strCodart & "| non generabile (tipo generazione |" & nTipoGen & "|)." & vbCrLf & "Generazione articolo non possibile!"
                Return False
            End If
            If LeggiValore("SELECT 1 FROM artico WHERE codditt = $1 AND ar_codart = $2", strDitta, strCodart) IsNot Nothing Then
                strError = "Articolo |" & strCodart & "| gia' esistente." & vbCrLf & "Generazione articolo non possibile!"
                Return False
            End If

            Dim nFaseListino As Integer = If(bGestFase, nFase, 0)
            Using dbConn As NpgsqlConnection = ApriConnessione()
                Using dbTrans As NpgsqlTransaction = dbConn.BeginTransaction()
                    EseguiSQLSu(dbConn, "INSERT INTO artico (codditt, ar_codart, ar_descr, ar_desint, ar_unmis, ar_forn, ar_codmarc, ar_controa, ar_controp, ar_contros, ar_gesfasi) " &
                                      "VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9, $10, $11)",
                                      strDitta, strCodart, NTSCStr(dtrArtest("ae_descr")), NTSCStr(dtrArtest("ae_desint")), NTSCStr(dtrArtest("ae_unmis")),
                                      NTSCInt(dtrArtest("ae_forn")), NTSCInt(dtrArtest("ae_codmarc")), nControa, nControp, nContros, If(bGestFase, "S", "N"))
                    ' prezzi di catalogo: pubblico e ingrosso
                    For Each oListino As Object() In {New Object() {nListPubb, NTSCDec(dtrArtest("ae_przpubb"))}, New Object() {nListIngr, NTSCDec(dtrArtest("ae_przingr"))}}
                        If CDec(oListino(1)) = 0 Then Continue For
                        EseguiSQLSu(dbConn, "INSERT INTO listini (codditt, lc_codart, lc_fase, lc_listino, lc_unmis, lc_daquant, lc_aquant, lc_datagg, lc_prezzo) " &
                                          "VALUES ($1, $2, $3, $4, $5, 0, $6, $7, $8)",
                                          strDitta, strCodart, nFaseListino, CInt(oListino(0)), NTSCStr(dtrArtest("ae_unmis")), QTA_ILLIMITATA, Date.Today, CDec(oListino(1)))
                    Next
                    If bGestFase Then
                        EseguiSQLSu(dbConn, "INSERT INTO artfasi (codditt, af_fase, af_codart, af_descr, af_codlavo) VALUES ($1, $2, $3, $4, $5)",
                                          strDitta, nFase, strCodart, NTSCStr(strDesFase), nLavorazione)
                    End If
                    dbTrans.Commit()
                End Using
            End Using

            strArticoCodArt = strCodart
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' radice + primo progressivo libero di nLungExt cifre fra i codici articolo della ditta
    Private Function ProssimoCodiceCatalogo(ByVal strDitta As String, ByVal strRadice As String, ByVal nLungExt As Integer) As String
        If nLungExt <= 0 Then Return ""
        Dim dProssimo As Decimal = NTSCDec(LeggiValore("SELECT COALESCE(MAX(substr(ar_codart, $2 + 1)::numeric), 0) + 1 FROM artico " &
                                                       "WHERE codditt = $1 AND length(ar_codart) = $2 + $3 AND left(ar_codart, $2) = $4 AND substr(ar_codart, $2 + 1) ~ '^[0-9]+$'",
                                                       strDitta, strRadice.Length, nLungExt, strRadice))
        Dim strProgr As String = dProssimo.ToString("0", CultureInfo.InvariantCulture)
        If strProgr.Length > nLungExt Then Return ""    ' numerazione esaurita
        Return strRadice & strProgr.PadLeft(nLungExt, "0"c)
    End Function

#End Region

#Region "Prezzi, sconti, provvigioni"
    ' fine validita': la scadenza della promozione se data, se no quella del listino (stringa), se no 31/12/2099
    Private Shared Function DataScadenzaCatalogo(ByVal dtDatscadPromo As Date, Optional ByVal strDataScadenzaListino As String = "") As Date
        If dtDatscadPromo.Year > 1900 Then Return dtDatscadPromo
        If NTSCStr(strDataScadenzaListino).Trim <> "" AndAlso IsDate(strDataScadenzaListino) Then Return NTSCDate(strDataScadenzaListino)
        Return dtScadenzaCatalogo
    End Function

    ''' <summary>
    ''' Scrive un prezzo in LISTINI. Con bUpdateexistingrk aggiorna la riga con la stessa chiave
    ''' (articolo, fase, lavorazione, listino, conto, destinazione, valuta, promozione, unita' di misura,
    ''' quantita' iniziale, data di inizio validita'), se c'e'; altrimenti aggiunge una riga.
    ''' Torna lc_progr della riga scritta. oTrans non e' usato.
    ''' </summary>
    Public Function ScriviPrezzo(ByVal strDitta As String, ByVal strCodartListino As String, ByVal nFase As Integer, ByVal nCodlavo As Integer,
                                 ByVal strTipo As String, ByVal nListino As Integer, ByVal lConto As Integer, ByVal nCodvalu As Integer,
                                 ByVal strUnmis As String, ByVal nCodtpro As Integer, ByVal dDaQuant As Decimal, ByVal dtDatAgg As Date,
                                 ByVal dPrezzo As Decimal, ByVal dtDatscadPromo As Date, ByVal dPerqta As Decimal, ByVal dAquant As Decimal,
                                 ByVal strNote As String, ByVal strNetto As String, ByVal bUpdateexistingrk As Boolean,
                                 ByVal strDataScadenzaListino As String, ByVal lCoddest As Integer, Optional ByVal oTrans As Object = Nothing) As Integer
        Try
            Return NTSCInt(LeggiValore(
                "WITH agg AS (UPDATE listini SET lc_tipo = $5, lc_prezzo = $13, lc_perqta = $15, lc_aquant = $16, lc_note = $17, lc_netto = $18, lc_datscad = $19 " &
                "  WHERE $20 AND codditt = $1 AND lc_codart = $2 AND lc_fase = $3 AND lc_codlavo = $4 AND lc_listino = $6 AND lc_conto = $7 AND lc_codvalu = $8 " &
                "  AND lc_unmis = $9 AND lc_codtpro = $10 AND lc_daquant = $11 AND lc_datagg = $12 AND lc_coddest = $14 RETURNING lc_progr), " &
                "ins AS (INSERT INTO listini (codditt, lc_codart, lc_fase, lc_codlavo, lc_tipo, lc_listino, lc_conto, lc_codvalu, lc_unmis, lc_codtpro, " &
                "  lc_daquant, lc_datagg, lc_prezzo, lc_coddest, lc_perqta, lc_aquant, lc_note, lc_netto, lc_datscad) " &
                "  SELECT $1, $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17, $18, $19 WHERE NOT EXISTS (SELECT 1 FROM agg) RETURNING lc_progr) " &
                "SELECT lc_progr FROM agg UNION ALL SELECT lc_progr FROM ins LIMIT 1",
                strDitta, NTSCStr(strCodartListino), nFase, nCodlavo, NTSCStr(strTipo), nListino, lConto, nCodvalu, NTSCStr(strUnmis), nCodtpro,
                dDaQuant, dtDatAgg, dPrezzo, lCoddest, dPerqta, dAquant, NTSCStr(strNote), If(NTSCStr(strNetto) = "S", "S", "N"),
                DataScadenzaCatalogo(dtDatscadPromo, strDataScadenzaListino), bUpdateexistingrk))
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Scrive gli sconti in SCONTI (so_listino 0 = tutti i listini). Con bUpdateexistingrk aggiorna la
    ''' riga con la stessa chiave (articolo, classe articolo, conto, classe cliente, fase, destinazione,
    ''' promozione, unita' di misura, quantita' iniziale, data di inizio), se c'e'; altrimenti aggiunge una riga.
    ''' </summary>
    Public Function ScriviSconto(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal lConto As Integer,
                                 ByVal nClscan As Integer, ByVal nClscar As Integer, ByVal nCodtpro As Integer, ByVal dDaQuant As Decimal,
                                 ByVal dAquant As Decimal, ByVal dtDatAgg As Date, ByVal dtDatscadPromo As Date, ByVal strUnmis As String,
                                 ByVal dScont1 As Decimal, ByVal dScont2 As Decimal, ByVal dScont3 As Decimal, ByVal dScont4 As Decimal,
                                 ByVal dScont5 As Decimal, ByVal dScont6 As Decimal, ByVal bUpdateexistingrk As Boolean, ByVal lCoddest As Integer,
                                 Optional ByVal oTrans As Object = Nothing) As Boolean
        Try
            LeggiValore(
                "WITH agg AS (UPDATE sconti SET so_aquant = $9, so_datscad = $11, so_sconto1 = $13, so_sconto2 = $14, so_sconto3 = $15, " &
                "  so_sconto4 = $16, so_sconto5 = $17, so_sconto6 = $18 " &
                "  WHERE $19 AND codditt = $1 AND so_codart = $2 AND so_fase = $3 AND so_conto = $4 AND so_clscan = $5 AND so_clscar = $6 AND so_codtpro = $7 " &
                "  AND so_daquant = $8 AND so_datagg = $10 AND so_unmis = $12 AND so_coddest = $20 AND so_listino = 0 RETURNING so_progr), " &
                "ins AS (INSERT INTO sconti (codditt, so_codart, so_fase, so_conto, so_clscan, so_clscar, so_codtpro, so_daquant, so_aquant, so_datagg, " &
                "  so_datscad, so_unmis, so_sconto1, so_sconto2, so_sconto3, so_sconto4, so_sconto5, so_sconto6, so_coddest) " &
                "  SELECT $1, $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17, $18, $20 WHERE NOT EXISTS (SELECT 1 FROM agg) RETURNING so_progr) " &
                "SELECT so_progr FROM agg UNION ALL SELECT so_progr FROM ins LIMIT 1",
                strDitta, NTSCStr(strCodart), nFase, lConto, nClscan, nClscar, nCodtpro, dDaQuant, dAquant, dtDatAgg,
                DataScadenzaCatalogo(dtDatscadPromo), NTSCStr(strUnmis), dScont1, dScont2, dScont3, dScont4, dScont5, dScont6, bUpdateexistingrk, lCoddest)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Scrive la provvigione dell'agente lCodcage in PERPROV. Con bUpdateexistingrk aggiorna la riga con
    ''' la stessa chiave (agente, articolo, classe articolo, conto, classe cliente, destinazione,
    ''' promozione, unita' di misura, data di inizio), se c'e'; altrimenti aggiunge una riga.
    ''' </summary>
    Public Function ScriviProvvig(ByVal strDitta As String, ByVal strCodart As String, ByVal lCodcage As Integer, ByVal lConto As Integer,
                                  ByVal nClpran As Integer, ByVal nClprar As Integer, ByVal nCodtpro As Integer, ByVal dtDatAgg As Date,
                                  ByVal dtDatscadPromo As Date, ByVal dProvv As Decimal, ByVal dVprovv As Decimal, ByVal strUnmis As String,
                                  ByVal bUpdateexistingrk As Boolean, ByVal lCoddest As Integer, Optional ByVal oTrans As Object = Nothing) As Boolean
        Try
            LeggiValore(
                "WITH agg AS (UPDATE perprov SET per_datscad = $9, per_provv = $10, per_vprovv = $11 " &
                "  WHERE $13 AND codditt = $1 AND per_codart = $2 AND per_codcage = $3 AND per_conto = $4 AND per_clpran = $5 AND per_clprar = $6 " &
                "  AND per_codtpro = $7 AND per_datagg = $8 AND per_unmis = $12 AND per_coddest = $14 RETURNING per_progr), " &
                "ins AS (INSERT INTO perprov (codditt, per_codart, per_codcage, per_conto, per_clpran, per_clprar, per_codtpro, per_datagg, per_datscad, " &
                "  per_provv, per_vprovv, per_unmis, per_coddest) " &
                "  SELECT $1, $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $14 WHERE NOT EXISTS (SELECT 1 FROM agg) RETURNING per_progr) " &
                "SELECT per_progr FROM agg UNION ALL SELECT per_progr FROM ins LIMIT 1",
                strDitta, NTSCStr(strCodart), lCodcage, lConto, nClpran, nClprar, nCodtpro, dtDatAgg, DataScadenzaCatalogo(dtDatscadPromo),
                dProvv, dVprovv, NTSCStr(strUnmis), bUpdateexistingrk, lCoddest)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

#Region "Gerarchia"
    ''' <summary>
    ''' I campi della tabella (column_name, data_type) nell'ordine della tabella; False se la tabella non esiste.
    ''' </summary>
    Public Function LeggiCampiPerHlvl(ByVal strTabella As String, ByRef dttOut As DataTable) As Boolean
        Try
            dttOut = LeggiTabella("SELECT column_name, data_type FROM information_schema.columns WHERE table_schema = 'public' AND table_name = $1 ORDER BY ordinal_position",
                                  NTSCStr(strTabella).Trim.ToLower)
            Return dttOut.Rows.Count > 0
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

End Class
