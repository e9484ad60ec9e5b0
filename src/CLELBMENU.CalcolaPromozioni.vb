Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD

Partial Public Class CLELBMENU
    Inherits CLE__BASN

#Region "Promozioni"
    ''' <summary>
    ''' Runs every promotion in dttPromo over the document rows, in table order, and writes the
    ''' running point total into the header row. Returns True when done; when the error handler does
    ''' not rethrow, it ends with the default False.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni(ByVal oPromozioni As NTSPromozioni) As Boolean
        Dim strSql As String = ""
        Dim nPunti As Integer = 0

        ' Seven slots, 0 to 6. The same array is passed to every "P" promotion in the loop, so
        ' values set by one are still there for the next.
        Dim dScontoTotalePromo(6) As Decimal
        Try
            'Con l'oggetto enumeratore li scorro tutti senza l'uso dell'indice
            'non tengo conto del tipo della tabella e delle date di validita
            For Each dtrRow As DataRow In oPromozioni.dttPromo.Rows

                With dtrRow
                    ' Types F and A are never evaluated here, whatever their filters.
                    If NTSCStr(.Item("tb_tipopr")) = "F" OrElse NTSCStr(.Item("tb_tipopr")) = "A" Then Continue For

                    'le promo differite prescindono dall'importo minimo di acquisto
                    If NTSCInt(.Item("tb_valmin")) > 0 AndAlso _
                       NTSCStr(.Item("tb_tipopr")) <> "D" AndAlso _
                       NTSCStr(.Item("tb_tipopr")) <> "E" AndAlso _
                       NTSCStr(.Item("tb_tipopr")) <> "O" AndAlso _
                       NTSCStr(.Item("tb_tipopr")) <> "X" AndAlso _
                       NTSCStr(.Item("tb_tipopr")) <> "Y" AndAlso _
                       NTSCStr(.Item("tb_tipopr")) <> "Z" Then
                        ' The event is raised right before each read of the total, not once before
                        ' the loop, because promotions applied earlier in this loop may already
                        ' have changed the rows.
                        Me.ThrowRemoteEvent(New NTSEventArgs("CalcolaTotali", ""))
                        ' A total of 0, which is what the total function returns after a handled
                        ' error, skips every promotion with a positive minimum.
                        If NTSCDec(.Item("tb_valmin")) > CalcolaPromozioni_PromoTotaleDoc(oPromozioni) Then
                            Continue For
                        End If
                    End If

                    Call CalcolaPromozioni_FiltroPromozione(dtrRow, strSql, oPromozioni)

                    'Se la promo si puo' applicare la vado a calcolare  
                    Dim dtrPromoRow() As DataRow = oPromozioni.dttEc.Select(strSql)

                    ' Each matched row can carry up to six group codes, ec_codrepr1 to
                    ' ec_codrepr6. A value of 0 marks an empty slot.
                    Dim nGruppoReprRow As Integer = 0
                    For Each drrEc As DataRow In dtrPromoRow
                        For nIndice As Integer = 1 To 6
                            nGruppoReprRow = NTSCInt(drrEc("ec_codrepr" & nIndice))
                            If nGruppoReprRow = 0 Then Continue For

                            ' Every nonzero group code on a row must match a row in dttPromo.
                            ' Otherwise the (0) index throws and the whole calculation ends in the
                            ' error handler.
                            Dim dtrReprRow As DataRow = oPromozioni.dttPromo.Select("tb_codrepr = " & nGruppoReprRow)(0)
                            'nel caso di PROMO con MAX SOMMA tra promo diverse, applico filtro perchè articoli
                            'già scorrendo il curso vengono poi esclusi dal resto del calcolo della promo, ma rientrano in una promo
                            'diversa senza tale vincolo.
                            If Not Me.CompatibilitaPromozioniPerArticolo(oPromozioni.Parametri.strDitta, dtrRow, dtrReprRow, NTSCStr(drrEc("ec_codart"))) Then
                                ' The row is dropped by its ec_riga, so ec_riga must be unique
                                ' within dttEc. Appending with AND works because the filter always
                                ' ends with a condition.
                                strSql &= " AND ec_riga <> " & NTSCInt(drrEc("ec_riga"))
                            End If
                        Next
                    Next

                    'Ricerco nuovamente perchè ho aggiunto vincolo su distinct key riga
                    dtrPromoRow = oPromozioni.dttEc.Select(strSql)
                    ' Skipping here also skips the point write below, so xx_totpunti keeps the
                    ' value from the last promotion that matched rows.
                    If dtrPromoRow.Length = 0 Then Continue For

                    Select Case NTSCStr(.Item("tb_tipopr"))
                        Case "V" 'Punti per Valore
                            Call CalcolaPromozioni_PuntiPerValore(dtrRow, dtrPromoRow, nPunti, oPromozioni)

                        Case "Q" 'Punti per Quantità
                            Call CalcolaPromozioni_PuntiPerQta(dtrRow, dtrPromoRow, nPunti, oPromozioni)

                        Case "T" 'Sconto sulla Fattura % 
                            Call CalcolaPromozioni_ScontoPiedePerc(dtrRow, dtrPromoRow, oPromozioni)

                        Case "U" 'Sconto sulla Fattura Valore
                            Call CalcolaPromozioni_ScontoPiedeValore(dtrRow, dtrPromoRow, oPromozioni)

                        Case "M"  'M x N stesso Articolo
                            Call CalcolaPromozioni_MxNstessoArticolo(dtrRow, dtrPromoRow, oPromozioni)

                        Case "N" 'M x N misto
                            Call CalcolaPromozioni_MxNmisto(dtrRow, dtrPromoRow, oPromozioni)

                        Case "P" 'Sconto % di Riga
                            Call CalcolaPromozioni_ScontoRigaPerc(dtrRow, dtrPromoRow, dScontoTotalePromo, oPromozioni)

                        Case "L" 'Prezzi Promozionali
                            Call CalcolaPromozioni_ApplicaListino(dtrRow, dtrPromoRow, oPromozioni)

                        Case "D" 'Sconto % Differito 
                            Call CalcolaPromozioni_ScontoPercDiff(dtrRow, dtrPromoRow, oPromozioni)

                        Case "E" 'Sconto Valore Differito 
                            Call CalcolaPromozioni_ScontoValoreDiff(dtrRow, dtrPromoRow, oPromozioni)

                        Case "O" 'Omaggio Differito 
                            Call CalcolaPromozioni_OmaggioDiff(dtrRow, dtrPromoRow, oPromozioni)

                        Case "X" 'Provvigione % Cliente Differito
                            Call CalcolaPromozioni_ProvvigPercDiff(dtrRow, dtrPromoRow, oPromozioni)

                        Case "Y" 'Provvigione Valore Cliente Differito
                            Call CalcolaPromozioni_ProvvigValoreDiff(dtrRow, dtrPromoRow, oPromozioni)

                        Case "Z" 'Premio Differito 
                            Call CalcolaPromozioni_PremioDiff(dtrRow, dtrPromoRow, oPromozioni)

                        Case "W" 'Provv % Agente
                            Call CalcolaPromozioni_ProvvigioneAgentePerc(dtrRow, dtrPromoRow, oPromozioni)

                        Case Else
                            'nessuna promozione standard da applicare: procedura personalizzata
                            CalcolaPromozioni_ApplicaPromozione_Pers(dtrRow, dtrPromoRow, oPromozioni)
                    End Select

                    ' nPunti accumulates across all promotions and can go negative through return
                    ' rows. Only the stored value is floored at 0, not the running total.
                    If nPunti < 0 Then nPunti = 0
                    ' dttEt must hold the header as row 0.
                    oPromozioni.dttEt.Rows(0).Item("xx_totpunti") = nPunti

                End With
            Next

            ' Colouring runs once, after every promotion has marked its rows.
            Call CalcolaPromozioni_ColoreGrigliaPromozioni(oPromozioni)

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' Document total used against tb_valmin: et_totdoc - et_abbuono - et_totomag, less accessory
    ''' charges with VAT added, plus gift and service rows. Example: 1000 - 50 - 30 = 920 before
    ''' charges and extra rows.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_PromoTotaleDoc(ByVal oPromozioni As NTSPromozioni) As Decimal
        Try
            With oPromozioni
                Dim dcmTotDoc As Decimal = NTSCDec(oPromozioni.dttEt.Rows(0).Item("et_totdoc")) - _
                                           NTSCDec(oPromozioni.dttEt.Rows(0).Item("et_abbuono")) - _
                                           NTSCDec(oPromozioni.dttEt.Rows(0).Item("et_totomag"))

                'se sono presenti delle speseaccessorie senza IVA allora le tolgo dal totale con iva
                Dim dcmSpeseAccNoIva As Decimal = NTSCDec(oPromozioni.dttEt.Rows(0).Item("et_speacc")) + _
                                                  NTSCDec(oPromozioni.dttEt.Rows(0).Item("et_speimb")) + _
                                                  NTSCDec(oPromozioni.dttEt.Rows(0).Item("et_speinc")) + _
                                                  NTSCDec(oPromozioni.dttEt.Rows(0).Item("et_bolli"))

                If dcmSpeseAccNoIva <> 0 Then
                    ' The VAT code is et_codese when set, otherwise the nPeacIvainc parameter.
                    If NTSCInt(oPromozioni.dttEt.Rows(0).Item("et_codese")) > 0 Then
                        dcmTotDoc = dcmTotDoc - AggiungiIva(dcmSpeseAccNoIva, NTSCInt(oPromozioni.dttEt.Rows(0).Item("et_codese")))
                    Else
                        dcmTotDoc = dcmTotDoc - AggiungiIva(dcmSpeseAccNoIva, .Parametri.nPeacIvainc)
                    End If
                End If


                For Each drwEc As DataRow In .dttEc.Rows
                    With drwEc
                        ' Gift rows from GPV, and rows with ec_acnum > 0, are added back one by
                        ' one.
                        If (oPromozioni.Parametri.bDaGPV AndAlso NTSCStr(.Item("xxo_gift")) <> "N") OrElse _
                           (.Table.Columns.Contains("ec_acnum") AndAlso NTSCInt(.Item("ec_acnum")) > 0) Then
                            'nella riga c'è un servizio valorizzato vuol dire che l'articolo non è di magazzino
                            If oPromozioni.Parametri.bDaGPV AndAlso NTSCDec(.Item("xxo_valoreiva")) > 0 Then
                                dcmTotDoc += Math.Abs(NTSCDec(.Item("xxo_valoreiva")))
                            Else
                                ' Math.Abs means a negative row still raises the total.
                                dcmTotDoc += AggiungiIva(Math.Abs(NTSCDec(.Item("ec_valore"))), NTSCInt(.Item("ec_codiva")))
                            End If
                        End If
                    End With
                Next
                CalcolaPromozioni_PromoTotaleDoc = dcmTotDoc
            End With
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
            ' Returning 0 makes the caller skip any promotion that has a positive minimum.
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Priority is a single article, then an article list, then group, subgroup and family. Only
    ''' the first that is set is used. Returns False only when the list query fails.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_FiltroPromozione(ByVal dtrRow As DataRow, ByRef strSelect As String, ByVal oPromozioni As NTSPromozioni) As Boolean
        'Questa funzione mi scrive in strSelect il filtro con cui ricerco le righe che hanno lo stesso
        'gruppo di rappresentatività 
        Try
            With dtrRow
                strSelect = ""

                'Se il filtro e' selezionato su "N" (No tutti) vado a caricare il campo articoli o
                'il filtro di listino
                If NTSCStr(.Item("tb_fltutti")) = "N" Then
                    'Caricamento articoli
                    If NTSCStr(.Item("tb_codart")).Trim <> "" Then
                        'si riferisce a un solo articolo
                        strSelect = " ec_codart = " & CStrSQL(.Item("tb_codart"))

                    ElseIf NTSCInt(.Item("tb_codlsar")) <> 0 Then

                        ' The list lookup needs oCldComm to be set before this call.
                        Dim dtbArticoli As New DataTable
                        If Not oCldComm.ArticoliInListaSelezionata(oPromozioni.Parametri.strDitta, _
                                                                    NTSCInt(.Item("tb_codlsar")), _
                                                                    dtbArticoli) Then
                            Return False
                        End If
                        Dim sbCodart As New System.Text.StringBuilder
                        For Each drwArticolo As DataRow In dtbArticoli.Rows
                            sbCodart.Append(CStrSQL(drwArticolo.Item("lsa_codart")) & ", ")
                        Next

                        ' This drops the trailing ", ". An empty list becomes ' ', so IN () stays
                        ' valid and matches only a blank article code.
                        If sbCodart.Length > 0 Then
                            sbCodart = sbCodart.Remove(sbCodart.Length - 2, 2)
                        Else
                            sbCodart.Append("' '")
                        End If


                        strSelect = " ec_codart IN (" & sbCodart.ToString & ")"
                    Else
                        If NTSCInt(.Item("tb_gruppo")) <> 0 Then _
                        strSelect &= " AND xxo_gruppo = " & NTSCInt(.Item("tb_gruppo"))

                        If NTSCInt(.Item("tb_sotgru")) <> 0 Then _
                        strSelect &= " AND xxo_sotgru = " & NTSCInt(.Item("tb_sotgru"))

                        If NTSCStr(.Item("tb_codcfam")).Trim <> "" Then _
                        strSelect &= " AND ec_codcfam = " & CStrSQL(.Item("tb_codcfam"))

                        'Tolgo il primo and e unisco il filtro al resto della select
                        If strSelect <> "" Then strSelect = strSelect.Substring(5)

                    End If
                End If

                ' After this the filter is never empty, and every condition is joined with AND.
                If strSelect.Length > 0 Then strSelect &= " AND "
                strSelect &= " ec_codart <> 'D' AND ec_stasino = 'S'"

                'Aggiungo promo solo se piu' o meno riguardano righe escluse dal gpv 23/06/09
                'Cosi' non rischiamo di far diventare a 0 il valore dell'articolo
                If oPromozioni.Parametri.bDaGPV Then
                    strSelect &= " AND xxo_gift = 'N' "
                End If
                'Distinguo le righe di storno tra Doc Fatturazione e resi 20/04/09
                If oPromozioni.dttEc.Columns.Contains("xxo_reso") Then
                    ' Promotion types listed in strPromoNoStornoResi keep return rows. ISNULL
                    ' keeps rows with no xxo_reso value.
                    If Not oPromozioni.Parametri.strPromoNoStornoResi.ToUpper.Contains(NTSCStr(.Item("tb_tipopr"))) Then
                        strSelect &= " AND ISNULL(xxo_reso, ' ') NOT IN ('R','D') "
                    End If
                End If

                Select Case NTSCStr(dtrRow.Item("tb_tipopr"))
                    ' W, X, Y and Z use the offer-aware variant of the fulfilment filter. M and N
                    ' add a restriction on ec_flkit.
                    Case "W", "X", "Y", "Z"
                        strSelect &= CalcolaPromozioni_FiltroEvasione_ConsideraDaOfferte(oPromozioni)

                    Case "M", "N"
                        'per le M per N servono anche gli omaggi
                        strSelect &= " AND ec_flkit = ' '"
                        strSelect &= CalcolaPromozioni_FiltroEvasione(oPromozioni)
                    Case Else
                        strSelect &= CalcolaPromozioni_FiltroEvasione(oPromozioni)

                End Select

            End With

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Adds floor(total value / tb_valric) * tb_ptiacc to lPuntiTot. Example: 2350 with tb_valric
    ''' 500 and tb_ptiacc 5 gives 4 * 5 = 20. tb_valric must not be 0.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_PuntiPerValore(ByVal dtrPromo As DataRow, _
                                                                 ByRef dtrRow() As DataRow, _
                                                                 ByRef lPuntiTot As Integer, _
                                                                 ByVal oPromozioni As NTSPromozioni) As Boolean
        'Le promozioni per valore accumulate come punti vengono rapportate come di seguito
        'es. 10 punti ogni 1000 euro  oggi compro 2000 euro di articoli ne mesi scorsi ne ho 
        ' comprati 900 euro ho 900 + 2000 = 2900 allora avrò 20 punti

        Dim nNumeroPromo As Integer
        Try
            With dtrPromo
                'Cerco totale delle somme delle righe che soddisfano le condizioni di reprserito

                Dim dcmTotValoreRow As Decimal = 0 'totale delle somme delle righe del medesimo repr che soddisfano la select

                For nIndice As Integer = 0 To dtrRow.Length - 1 'faccio il ciclo cosi se ho un array di rowstate ignorati non totalizzo

                    If NTSCStr(dtrRow(nIndice).Item("ec_stasino")) <> "S" Then Continue For
                    'Al termine di questo metodo sono a conoscenza del tipo di riga(righe afflueri, totale merci etc)
                    If Not CalcolaPromozioni_AggiornaPromozioneDiRiga(NTSCInt(.Item("tb_codrepr")), dtrRow(nIndice)) Then Continue For

                    ' A positive xxo_valoreiva is already VAT-inclusive. Otherwise VAT is added to
                    ' ec_valore.
                    If oPromozioni.Parametri.bDaGPV AndAlso NTSCDec(dtrRow(nIndice)("xxo_valoreiva")) > 0 Then
                        dcmTotValoreRow += NTSCDec(dtrRow(nIndice)("xxo_valoreiva"))
                    Else
                        dcmTotValoreRow += AggiungiIva(NTSCDec(dtrRow(nIndice)("ec_valore")), NTSCInt(dtrRow(nIndice)("ec_codiva")))
                    End If
                Next 'End for nIndice = 0 To dtrRow.Length() - 1

                'Nei punti prendo sempre solo la parte intera del risultato della divisione sottaccuta
                Dim lPuntiPrima As Integer = lPuntiTot
                lPuntiTot += NTSCInt(Math.Floor(dcmTotValoreRow / NTSCDec(.Item("tb_valric")))) * NTSCInt(.Item("tb_ptiacc"))
                ' The cap is the first nonzero of the per-document limit, the remaining
                ' per-promotion count and the remaining per-customer count, lowered by any smaller
                ' positive one. Example: tb_nprdoc 3 and 10 - 8 = 2 left on the promotion give a
                ' cap of 2.
                Dim nNumMaxDoc As Integer = NTSCInt(.Item("tb_nprdoc"))
                Dim nNumMaxPromo As Integer = NTSCInt(.Item("tb_npromo")) - NTSCInt(.Item("xx_npromo"))
                Dim nNumMaxClie As Integer = NTSCInt(.Item("tb_nprclie")) - NTSCInt(.Item("xx_nprclie"))

                If nNumMaxDoc > 0 Then nNumeroPromo = nNumMaxDoc
                If nNumeroPromo = 0 Or (nNumMaxPromo > 0 And nNumMaxPromo < nNumeroPromo) Then nNumeroPromo = nNumMaxPromo
                If nNumeroPromo = 0 Or (nNumMaxClie > 0 And nNumMaxClie < nNumeroPromo) Then nNumeroPromo = nNumMaxClie
                If nNumeroPromo > 0 Then
                    For nIndice As Integer = 0 To dtrRow.Length - 1
                        If NTSCStr(dtrRow(nIndice).Item("ec_stasino")) <> "S" Then Continue For
                        If Not CalcolaPromozioni_AggiornaPromozioneDiRiga(NTSCInt(.Item("tb_codrepr")), dtrRow(nIndice)) Then Continue For

                    Next

                    ' The cap is cap count * tb_ptiacc, on this promotion's points only: the points
                    ' of earlier promotions in lPuntiTot stay.
                    Dim nPuntiPotenziali As Integer = (nNumeroPromo * NTSCInt(.Item("tb_ptiacc")))

                    If nPuntiPotenziali < lPuntiTot - lPuntiPrima Then
                        lPuntiTot = lPuntiPrima + nPuntiPotenziali
                    End If

                End If
            End With

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' Same as the per-value case but on ec_quant. Example: 13 units with tb_qtaric 6 and tb_ptiacc
    ''' 2 gives floor(2.16) * 2 = 4. tb_qtaric must not be 0.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_PuntiPerQta(ByVal dtrPromo As DataRow, _
                                                              ByRef dtrRow() As DataRow, _
                                                              ByRef lPuntiTot As Integer, _
                                                              ByVal oPromozioni As NTSPromozioni) As Boolean

        ' Passed by reference to CalcolaPromozioni_CheckMaxPerDocu, which tracks quantity already
        ' counted across rows.
        Dim dcmDiffGiaConteg As Decimal = 0
        'vale come esempio la funzione di sopra
        Try
            With dtrPromo
                'Cerco totale delle quantita' delle righe che soddisfano le condizioni di reprserito
                Dim dcmTotQtaRow As Decimal = 0 'totale delle somme delle righe del medesimo repr che soddisfano la select)
                For nIndice As Integer = 0 To dtrRow.Length() - 1 'faccio il ciclo cosi se ho un array di rowstate ignorati non totalizzo

                    If NTSCStr(dtrRow(nIndice).Item("ec_stasino")) <> "S" Then Continue For

                    ' The first row that exceeds the per-document maximum stops the sum, so later
                    ' rows are not counted.
                    If Not Me.CalcolaPromozioni_CheckMaxPerDocu(dcmDiffGiaConteg, dtrPromo, dtrRow, nIndice, oPromozioni) Then Exit For

                    dcmTotQtaRow += NTSCDec(dtrRow(nIndice).Item("ec_quant"))
                Next 'End for nIndice = 0 To dtrRow.Length() - 1


                'Nei punti prendo sempre solo la parte intera del risultato della divisione sottaccuta
                Dim nPuntiTemp As Integer = NTSCInt(Math.Floor(dcmTotQtaRow / NTSCDec(.Item("tb_qtaric")))) * NTSCInt(.Item("tb_ptiacc"))

                ' Only positive results are credited and mark rows. Return quantities, for example
                ' -5 units giving -1 * 2, never subtract points here, unlike the per-value case.
                If nPuntiTemp > 0 Then
                    lPuntiTot += nPuntiTemp

                    For nIndice As Integer = 0 To dtrRow.Length() - 1
                        If NTSCStr(dtrRow(nIndice).Item("ec_stasino")) <> "S" Then Continue For
                        If Not CalcolaPromozioni_AggiornaPromozioneDiRiga(NTSCInt(.Item("tb_codrepr")), dtrRow(nIndice)) Then Continue For

                    Next


                End If

            End With

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

#End Region

End Class
