#Region "Imports"

Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Drawing

Imports SytaVan.CLN__STD
Imports SytaVan.CLN_SQL
Imports SytaVan.CLN__STR

#End Region

Partial Public Class CLELBMENU
    Inherits CLE__BASN


#Region " Dichiarazioni "

#End Region

#Region " Routine entry point aggiuntive "

#Region " Promozioni "

    ''' <summary>
    ''' Calcola il colore con cui devono essere evidenziate le righe delle promozioni
    ''' sulla griglia (abbinate o non abbinate a righe della griglia)
    ''' </summary>
    ''' <param name="oPromozioni"></param>
    ''' <remarks></remarks>
    Public Overridable Sub CalcolaPromozioni_ColoreGrigliaPromozioni(ByVal oPromozioni As NTSPromozioni)

        Try

            Dim dtrPromo As DataRow
            Dim drPromoTmp() As DataRow
            Dim lNumRepartoPromo As Integer

            For Each dtrPromo In oPromozioni.dttPromo.Rows

                lNumRepartoPromo = NTSCInt(dtrPromo("tb_codrepr"))

                ' A promotion matches a line if its department code is in any of the six inbound
                ' or six outbound department columns.
                drPromoTmp = oPromozioni.dttEc.Select("ec_codrepr1 = " & lNumRepartoPromo & " OR ec_codrepr2 = " & lNumRepartoPromo & " OR ec_codrepr3 = " & lNumRepartoPromo & " OR ec_codrepr4 = " & lNumRepartoPromo & " OR ec_codrepr5 = " & lNumRepartoPromo & " OR ec_codrepr6 = " & lNumRepartoPromo & " OR ec_codrepr1out = " & lNumRepartoPromo & " OR ec_codrepr2out = " & lNumRepartoPromo & " OR ec_codrepr3out = " & lNumRepartoPromo & " OR ec_codrepr4out = " & lNumRepartoPromo & " OR ec_codrepr5out = " & lNumRepartoPromo & " OR ec_codrepr6out = " & lNumRepartoPromo)

                If drPromoTmp.Length = 0 Then
                    ' La promo non è abbinata a righe della griglia
                    dtrPromo("backcolor_row") = -1
                Else
                    ' Matched rows store the LightGreen ARGB integer; unmatched rows store -1.
                    dtrPromo("backcolor_row") = Color.LightGreen.ToArgb
                End If

            Next

            ' Confermo le modifiche fatte alla datatable
            oPromozioni.dttPromo.AcceptChanges()

        Catch Ex As Exception

            ' Either rethrows wrapped or raises a remote event. In the second case the method ends
            ' normally.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try

    End Sub

    ''' <summary>Calcola gli omaggi associabili alle righe della griglia
    ''' per le promozioni di tipo "F" e "A" </summary>
    ''' <param name="oPromozioni"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <revisionHistory>
    ''' <revision date="18/01/2010"></revision>
    ''' <revision date="12/12/2013">
    ''' Se l'articolo in promo è uno di quelli forniti in omaggio, ma il dettaglio è foraggiato, l'omaggio non veniva caricato
    ''' </revision>
    ''' </revisionHistory>
    Public Overridable Function CalcolaOmaggiDaPromozioni(ByVal oPromozioni As NTSPromozioni) As Boolean

        Try

            ' PreparaOmaggiDaProporre rebuilds the table structure only when it is empty. Clearing
            ' here makes the first promotion that yields gifts define the columns again.
            If Not oPromozioni.dttOmaggi Is Nothing Then : oPromozioni.dttOmaggi.Clear() : End If

            Dim dtrPromo As DataRow
            Dim drTmp() As DataRow
            Dim nNumRip As Integer
            Dim strFilter As String = ""
            Dim dNumArtAval As Decimal
            Dim dttAppoggio As DataTable
            Dim dtrAppoggio As DataRow

            For Each dtrPromo In oPromozioni.dttPromo.Rows

                ' Considero solo le promozioni di tipo "F" e "A"
                If NTSCStr(dtrPromo("tb_tipopr")) <> "F" And NTSCStr(dtrPromo("tb_tipopr")) <> "A" Then : Continue For : End If

                ' Calcolo il filtro di ricerca per la promozione trattata nel singolo ciclo
                CalcolaPromozioni_FiltroPromozione(dtrPromo, strFilter, oPromozioni)

                ' Only normal 'N' lines earn gifts. Gift lines ('O') are counted separately as
                ' already given.
                If strFilter.Trim <> "" Then : strFilter = strFilter & " AND " : End If
                strFilter = strFilter & " ec_tiporiga = 'N'"

                drTmp = oPromozioni.dttEc.Select(strFilter)

                If drTmp.Length = 0 Then : Continue For : End If

                ' The amount is reset for each promotion so totals do not carry over.
                dNumArtAval = 0.0

                Select Case NTSCStr(dtrPromo("tb_tipopr"))
                    Case "F"

                        ' ...........................................................
                        ' PROMOZIONE DI TIPO FIDELITY CARD  
                        ' ...........................................................

                        dNumArtAval = 0

                        For nNumRip = 0 To drTmp.Length - 1
                            ' Documents from GPV use the stored VAT-inclusive value when it is
                            ' positive. Otherwise VAT is added to the net value.
                            If oPromozioni.Parametri.bDaGPV AndAlso NTSCDec(drTmp(nNumRip)("xxo_valoreiva")) > 0 Then
                                dNumArtAval += NTSCDec(drTmp(nNumRip)("xxo_valoreiva"))
                            Else
                                dNumArtAval += AggiungiIva(NTSCDec(drTmp(nNumRip)("ec_valore")), NTSCInt(drTmp(nNumRip)("ec_codiva")))
                            End If
                        Next

                        ' Only gross amounts count toward tb_valmin. Worked example: 130 earned
                        ' against a tb_valmin of 50 gives Math.Floor(2.6) = 2 gifts. A tb_valmin
                        ' of 0 grants exactly 1 gift.
                        If dNumArtAval >= NTSCDec(dtrPromo("tb_valmin")) Then

                            ' Calcolo il numero di cadeaux erogabili dall'utente
                            If NTSCDec(dtrPromo("tb_valmin")) = 0 Then : nNumRip = 1
                            Else : nNumRip = NTSCInt(Math.Floor(dNumArtAval / NTSCDec(dtrPromo("tb_valmin"))))
                            End If
                            ' tb_nprdoc caps gifts per document, and 0 means no cap. Worked
                            ' example: 5 earned with tb_nprdoc 3 gives 3.
                            If nNumRip > NTSCInt(dtrPromo("tb_nprdoc")) And NTSCInt(dtrPromo("tb_nprdoc")) <> 0 Then
                                nNumRip = NTSCInt(dtrPromo("tb_nprdoc"))
                            End If

                            ' A False result (no gift data) skips only this promotion; the
                            ' remaining promotions are still processed.
                            If Not CalcolaOmaggiDaPromozioni_PreparaOmaggiDaProporre(dtrPromo, nNumRip, oPromozioni) Then : Continue For : End If

                        End If

                    Case "A"

                        ' ...........................................................
                        ' PROMOZIONE DI TIPO ARTICOLI FIDELITY CARD
                        ' ...........................................................

                        If NTSCDec(dtrPromo("tb_valmin")) <= 0 OrElse NTSCDec(dtrPromo("tb_valmin")) <= CalcolaPromozioni_PromoTotaleDoc(oPromozioni) Then

                            ' With no article list, one gift is earned per whole unit of matching
                            ' quantity. Worked example: 3.5 units give 3.
                            If NTSCInt(dtrPromo("tb_codlsar")) = 0 Then

                                For nNumRip = 0 To drTmp.Length - 1
                                    dNumArtAval = dNumArtAval + NTSCDec(drTmp(nNumRip)("ec_quant"))
                                Next

                                nNumRip = NTSCInt(Math.Floor(dNumArtAval))
                                If nNumRip > NTSCInt(dtrPromo("tb_nprdoc")) And NTSCInt(dtrPromo("tb_nprdoc")) <> 0 Then
                                    nNumRip = NTSCInt(dtrPromo("tb_nprdoc"))
                                End If

                                If Not CalcolaOmaggiDaPromozioni_PreparaOmaggiDaProporre(dtrPromo, nNumRip, oPromozioni) Then : Continue For : End If

                            Else

                                ' Recupero la lista di articoli associati alla promozione selezionata
                                dttAppoggio = New DataTable
                                ' A failed list load ends the whole calculation with False. Gifts
                                ' already added stay in dttOmaggi.
                                If Not oCldComm.ArticoliInListaSelezionata(oPromozioni.Parametri.strDitta, NTSCInt(dtrPromo("tb_codlsar")), dttAppoggio) Then
                                    Return False
                                End If

                                ' 999999 means no list article has limited the count yet. It
                                ' becomes 1 when every article was skipped for a zero lsa_esist.
                                nNumRip = 999999

                                For Each dtrAppoggio In dttAppoggio.Rows
                                    ' Escludo gli articoli senza giacenza
                                    If NTSCDec(dtrAppoggio("lsa_esist")) = 0 Then : Continue For : End If
                                    dNumArtAval = 0
                                    ' drTmp is reused here. It counts every normal line of this
                                    ' article, not only the lines that matched the promotion
                                    ' filter.
                                    drTmp = oPromozioni.dttEc.Select("ec_codart = " & _
                                                                                    CStrSQL(dtrAppoggio("lsa_codart")) & " AND ec_tiporiga = 'N'")
                                    For n As Integer = 0 To drTmp.Length - 1
                                        dNumArtAval = dNumArtAval + NTSCDec(drTmp(n)("ec_quant"))
                                    Next
                                    ' lsa_esist acts as the number of units needed per gift, so
                                    ' the smallest ratio across the list is the number of complete
                                    ' sets. Worked example: A needs 2 and B needs 3; with 5 A and
                                    ' 6 B the result is min(2, 2) = 2. A listed article absent
                                    ' from the document forces 0.
                                    If nNumRip > NTSCInt(Math.Floor(dNumArtAval / NTSCDec(dtrAppoggio("lsa_esist")))) Then
                                        nNumRip = NTSCInt(Math.Floor(dNumArtAval / NTSCDec(dtrAppoggio("lsa_esist"))))
                                    End If
                                Next

                                If nNumRip = 999999 Then : nNumRip = 1 : End If
                                ' Same per-document cap, applied after the sentinel reset.
                                If nNumRip > NTSCInt(dtrPromo("tb_nprdoc")) And NTSCInt(dtrPromo("tb_nprdoc")) > 0 Then
                                    nNumRip = NTSCInt(dtrPromo("tb_nprdoc"))
                                End If

                                If Not CalcolaOmaggiDaPromozioni_PreparaOmaggiDaProporre(dtrPromo, nNumRip, oPromozioni) Then : Continue For : End If

                            End If

                        End If

                End Select

            Next

            Return True

        Catch Ex As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Ex, Me, "", oApp.InfoError, "", False)))
            End If
            ' Leaving here returns False, as for a failed list load.
            Exit Function

        End Try

    End Function

    ''' <summary>
    ''' Composta la datatable dei samples articoli in omaggio con cui popolare la griglia
    ''' degli omaggi associabili. Considero la possibilità che l'omaggio possa essere
    ''' composto da più articoli, per cui controllo quali articoli sono stati associati 
    ''' in griglia di documento e se le quantita sono nella proporzione giusta, 
    ''' considerando la configurazione dell'omaggio di proposta (bundle). 
    ''' Esempio: PropE = X= 3 => 1 Y + 1Z
    ''' se in griglia ho 3 articoli X ma solo 1 Y, allora posso proporre solo un bundle (1Y+1Z). 
    ''' Se posso farlo altre volte, allora mi limito comunque all'eventuale N° massimo di 
    ''' rilasci in omaggio che posso accettare. (es. Nmax = 1 allora propongo solo il primo bundle)
    ''' </summary>
    ''' <param name="dtrPromo"></param>
    ''' <param name="lNumMaxRilasci"></param>
    ''' <param name="oPromozioni"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function CalcolaOmaggiDaPromozioni_PreparaOmaggiDaProporre(ByVal dtrPromo As DataRow, _
                                                                ByVal lNumMaxRilasci As Integer, _
                                                                ByVal oPromozioni As NTSPromozioni) As Boolean

        Try

            Dim dttOmaggi As New DataTable
            Dim drOmaggi() As DataRow
            Dim dtrNew As DataRow
            Dim dtrOmaggio As DataRow
            Dim dtrCurr As DataRow
            Dim dtrOutCurr As DataRow
            Dim N As Integer
            Dim dNumArtAvalPromoOutCorrente As Decimal = 0.0
            Dim dtrAppoggio As DataRow

            dtrAppoggio = dtrPromo

            '
            ' CALCOLO L'ELENCO DEI POSSIBILI OMAGGI
            '
            If NTSCStr(dtrAppoggio("tb_artomg")).Trim <> "" Then

                ' Sono associati articoli all'omaggio
                oCldComm.CaricaDatiOmaggioDaArticolo(oPromozioni.Parametri.strDitta, NTSCStr(dtrAppoggio("tb_artomg")), False, dttOmaggi)

                ' Without gift article data this promotion proposes nothing. False tells the
                ' caller to skip it.
                If dttOmaggi.Rows.Count = 0 Then : Return False : End If

                ' Calcolo la quantità in promo kit out del prodotto
                drOmaggi = oPromozioni.dttEc.Select("ec_codart = " & CStrSQL(dtrAppoggio("tb_artomg")) & " " & _
                                                        "AND ec_tiporiga = 'O' " & _
                                                        "AND ec_codrepr1out = " & NTSCInt(dtrAppoggio("tb_codrepr")))

                For Each dtrRigaOmg As DataRow In drOmaggi : dNumArtAvalPromoOutCorrente += NTSCDec(dtrRigaOmg("ec_quant")) : Next

                If oPromozioni.dttOmaggi.Rows.Count = 0 Then

                    ' Entitled total minus what the document already gives. Worked example:
                    ' tb_artqta 2 and 3 releases give 6; with 4 already given, xx_quant is 2. With
                    ' 7 given it would be -1, and the loop below deletes that row.
                    If NTSCDec(dtrAppoggio("tb_artqta")) * lNumMaxRilasci <> dNumArtAvalPromoOutCorrente Then

                        ' Duplico la struttura della datatable con gli omaggi
                        CalcolaOmaggiDaPromozioni_DuplicaDatatable(dttOmaggi, oPromozioni.dttOmaggi)

                        ' Rows(0) requires the duplicate call to leave at least one row in
                        ' oPromozioni.dttOmaggi.
                        dtrNew = oPromozioni.dttOmaggi.Rows(0)
                        dtrNew("xx_quant") = (NTSCDec(dtrAppoggio("tb_artqta")) * lNumMaxRilasci) - dNumArtAvalPromoOutCorrente
                        dtrNew("xx_maxquant") = dtrNew("xx_quant")
                        dtrNew("xx_codrepr") = NTSCInt(dtrAppoggio("tb_codrepr"))
                        dtrNew("xx_desrepr") = NTSCStr(dtrAppoggio("tb_desrepr"))
                        dtrNew("xx_tipo") = dtrAppoggio("tb_tipopr")
                        CalcolaOmaggiDaPromozioni_AggiornaMassimoOmaggi(dtrPromo, dtrNew, oPromozioni)

                    End If

                Else

                    If NTSCDec(dtrAppoggio("tb_artqta")) * lNumMaxRilasci <> dNumArtAvalPromoOutCorrente Then

                        oPromozioni.dttOmaggi.Rows.Add()
                        dtrOmaggio = oPromozioni.dttOmaggi.Rows(oPromozioni.dttOmaggi.Rows.Count - 1)
                        ' ItemArray copies values by position, so both tables must have the same
                        ' column order.
                        dtrOmaggio.ItemArray = dttOmaggi.Rows(0).ItemArray

                        dtrOmaggio("xx_quant") = (NTSCDec(dtrAppoggio("tb_artqta")) * lNumMaxRilasci) - dNumArtAvalPromoOutCorrente
                        dtrOmaggio("xx_maxquant") = dtrOmaggio("xx_quant")

                        dtrOmaggio("xx_codrepr") = NTSCInt(dtrAppoggio("tb_codrepr"))
                        dtrOmaggio("xx_desrepr") = NTSCStr(dtrAppoggio("tb_desrepr"))
                        dtrOmaggio("xx_tipo") = dtrAppoggio("tb_tipopr")
                        CalcolaOmaggiDaPromozioni_AggiornaMassimoOmaggi(dtrPromo, dtrOmaggio, oPromozioni)

                    End If

                End If

            Else

                ' Non ho associato articoli all'omaggio, bensì una lista di articoli
                If NTSCInt(dtrAppoggio("tb_lsaromg")) <> 0 Then

                    ' Carico gli articoli della lista associata all'omaggio
                    oCldComm.CaricaDatiOmaggioDaLista(oPromozioni.Parametri.strDitta, NTSCInt(dtrAppoggio("tb_lsaromg")), dttOmaggi)

                    If dttOmaggi.Rows.Count = 0 Then : Return False : End If

                    If oPromozioni.dttOmaggi.Rows.Count = 0 Then

                        ' Primo ciclo
                        ' Completo il master
                        CalcolaOmaggiDaPromozioni_DuplicaDatatable(dttOmaggi, oPromozioni.dttOmaggi)

                        ' Sommo su tutti gli articoli la quantità in promo kit out del prodotto
                        For Each dtrNew In oPromozioni.dttOmaggi.Rows

                            drOmaggi = oPromozioni.dttEc.Select("ec_codart = " & CStrSQL(dtrNew("ar_codart")) & " " & _
                                                                                              "AND ec_tiporiga = 'O' " & _
                                                                                              "AND ec_codrepr1out = " & NTSCInt(dtrAppoggio("tb_codrepr")))

                            ' The already-given quantity is summed over all list articles and then
                            ' compared with each article's own quantity.
                            For Each dtrRigaOmg As DataRow In drOmaggi : dNumArtAvalPromoOutCorrente += NTSCDec(dtrRigaOmg("ec_quant")) : Next

                        Next

                        For Each dtrNew In oPromozioni.dttOmaggi.Rows

                            If NTSCDec(dtrNew("xx_quant")) * lNumMaxRilasci <> dNumArtAvalPromoOutCorrente Then
                                ' xx_quant holds the per-release quantity loaded from the list; it
                                ' is turned into the remaining total in place.
                                dtrNew("xx_quant") = (NTSCDec(dtrNew("xx_quant")) * lNumMaxRilasci) - dNumArtAvalPromoOutCorrente
                                dtrNew("xx_maxquant") = dtrNew("xx_quant")
                                dtrNew("xx_codrepr") = NTSCInt(dtrAppoggio("tb_codrepr"))
                                dtrNew("xx_desrepr") = NTSCStr(dtrAppoggio("tb_desrepr"))
                                dtrNew("xx_tipo") = dtrAppoggio("tb_tipopr")
                                CalcolaOmaggiDaPromozioni_AggiornaMassimoOmaggi(dtrPromo, dtrNew, oPromozioni)
                            Else
                                dtrNew.Delete()
                            End If

                        Next

                    Else

                        ' Dal secondo ciclo in poi aggiungo le righe della lista
                        For Each dtrCurr In dttOmaggi.Rows

                            drOmaggi = oPromozioni.dttEc.Select("ec_codart = " & CStrSQL(dtrCurr("ar_codart")) & " " & _
                                    "AND ec_tiporiga = 'O' " & _
                                    "AND ec_codrepr1out = " & NTSCInt(dtrAppoggio("tb_codrepr")))

                            For Each dtrRigaOmg As DataRow In drOmaggi : dNumArtAvalPromoOutCorrente += NTSCDec(dtrRigaOmg("ec_quant")) : Next

                        Next

                        For Each dtrCurr In dttOmaggi.Rows

                            ' dNumArtAvalPromoOutCorrente starts at 0 on each call, since this
                            ' branch never runs after the fixed-article branch.
                            If NTSCDec(dtrCurr("xx_quant")) * lNumMaxRilasci <> dNumArtAvalPromoOutCorrente Then

                                oPromozioni.dttOmaggi.Rows.Add()
                                dtrOutCurr = oPromozioni.dttOmaggi.Rows(oPromozioni.dttOmaggi.Rows.Count - 1)
                                dtrOutCurr.ItemArray = dtrCurr.ItemArray

                                dtrOutCurr("xx_quant") = (NTSCDec(dtrOutCurr("xx_quant")) * lNumMaxRilasci) - dNumArtAvalPromoOutCorrente
                                dtrOutCurr("xx_maxquant") = dtrOutCurr("xx_quant")

                                dtrOutCurr("xx_codrepr") = NTSCInt(dtrAppoggio("tb_codrepr"))
                                dtrOutCurr("xx_desrepr") = NTSCStr(dtrAppoggio("tb_desrepr"))
                                dtrOutCurr("xx_tipo") = dtrAppoggio("tb_tipopr")
                                CalcolaOmaggiDaPromozioni_AggiornaMassimoOmaggi(dtrPromo, dtrOutCurr, oPromozioni)

                            End If

                        Next

                    End If

                End If

            End If

            dtrAppoggio = Nothing

            ' Aggiorno la datatable fisica dopo aver fatto le modifiche 
            oPromozioni.dttOmaggi.AcceptChanges()

            ' Elimino gli omaggi senza quantità e inizializzo la selezione degli altri
            For N = oPromozioni.dttOmaggi.Rows.Count - 1 To 0 Step -1

                dtrOmaggio = oPromozioni.dttOmaggi.Rows(N)

                ' Zero or negative remainders mean the document already holds all entitled gifts.
                If NTSCDec(dtrOmaggio("xx_quant")) <= 0 Then
                    dtrOmaggio.Delete()
                Else
                    ' "A" preselects one gift per type, "N" none and "T" all. Any other value
                    ' leaves xx_sel unchanged.
                    Select Case oPromozioni.Parametri.strOmaggiDesel
                        Case "A"
                            ' Deleted rows are left out of Select, so a gift removed just above
                            ' never counts as an existing selection.
                            If oPromozioni.dttOmaggi.Select("xx_tipo = " & CStrSQL(dtrOmaggio("xx_tipo")) & " AND xx_sel = 'S'").Length = 0 Then
                                dtrOmaggio("xx_sel") = "S"
                            End If
                        Case "N"
                            dtrOmaggio("xx_sel") = "N"
                        Case "T"
                            dtrOmaggio("xx_sel") = "S"
                    End Select
                End If

                dtrOmaggio = Nothing

            Next

            ' Commits the deletions above so callers only see rows that still have a quantity.
            oPromozioni.dttOmaggi.AcceptChanges()

            Return True

        Catch Ex As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Ex, Me, "", oApp.InfoError, "", False)))
            End If
            ' Leaving here returns False, which the caller treats as nothing to propose.
            Exit Function

        End Try

    End Function

#End Region

#End Region

End Class
