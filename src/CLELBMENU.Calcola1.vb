' Computes document totals from a header DataRow and a table of detail rows, and writes the
' results into the class-level oTestata and oCorpo. Calcola1 first copies header values into class
' fields and oTestata, choosing the columns by oPar.strNomProg. It then walks every detail row,
' derives the row amount from price, quantity and cascaded percentage discounts, and applies the
' header discounts. Each result is added into the goods totals, a VAT summary of up to 8 codes and
' a contra-account summary of up to 20 entries. After the loop it calls DeterminaIvaSpeseIncasso
' and adds commissions, gifts, parcels and weights; with VAT-inclusive prices it also rebuilds the
' goods total through ScorporaIva. oCorpo is indexed by row position, so it needs an entry for
' each row of dttCorpo, and the oTestata totals are added to rather than reset here.
Imports SytaVan.CLN__STD

Partial Public Class CLELBMENU
  Inherits CLE__BASN

#Region " Funzioni di [Calcdoc]"
  ''' <summary>
  ''' Returns True once all rows are summed. Returns False, after raising a remote event with the
  ''' message, when a ninth VAT code or a 21st contra account appears. Any other failure, including
  ''' an unhandled program name, leaves as an NTSException built by GestError. strDitta is passed to
  ''' every table lookup, weight search and currency conversion. dttTestataC is read only by
  ''' BSVEBOLL with oPar.bSbloccaIva set, and then only its first row; Nothing or an empty table
  ''' leaves the contra accounts as they are.
  ''' </summary>
  Public Overridable Function Calcola1(ByVal strDitta As String, ByRef dtrTestata As DataRow, ByRef dttTestataC As DataTable, _
                                        ByRef dttCorpo As DataTable) As Boolean
    '____________________________________________________________________________
    'CALCOLA

    Dim bErr As Boolean = False
    ' Shared loop index for the header slot copies and for the VAT and contra-account searches;
    ' nInd serves the rounding loops, and lRighVend indexes both dttCorpo.Rows and oCorpo.
    Dim i As Integer = 0
    Dim j As Integer = 0
    Dim nInd As Integer = 0
    Dim lRighVend As Integer = 0

    ' Row amount before header discounts, in currency units when nValuta is not 0. dImprigaCiva is
    ' the same amount with VAT included, and dImponibciva is that amount after header discounts;
    ' both are filled only when bScorp is set.
    Dim dImpriga As Decimal = 0
    Dim dImprigaCiva As Decimal = 0
    Dim dImponibciva As Decimal = 0

    ' Receive the result and the tax output of ScorporaIva in the closing VAT-inclusive pass.
    Dim Calco As Decimal = 0
    Dim Imposta As Decimal = 0

    ' Per-call accumulators that start at 0 and are added into oTestata only after the row loop,
    ' so values already in oTestata before the call are kept and increased.
    Dim dImpProvv As Decimal = 0
    Dim dTotprov As Decimal = 0
    Dim dTotprov2 As Decimal = 0
    Dim dTotColli As Decimal = 0
    Dim dTotPesi As Decimal = 0    'Peso lordo
    Dim dTotPesiN As Decimal = 0   'Peso netto o utente
    Dim dPesonett As Decimal = 0
    Dim dPesotar As Decimal = 0
    ' Gift totals for rows flagged M or O, in base currency and in currency; P rows go to
    ' CastellettoIvaOmaggiP1 instead.
    Dim dTotomag As Decimal = 0
    Dim dTotomagv As Decimal = 0
    Dim dTotQuant As Decimal = 0

    ' Per-row working values, overwritten on each row by the case that matches oPar.strNomProg.
    ' Any value that case never assigns keeps its initial value for the whole call; for example,
    ' dScontpRiga and dScontvRiga stay 0 for GENERAL and BSCRGSOF.
    Dim dQuant As Decimal = 0
    Dim dPrezzoUnita As Decimal = 0
    Dim dPrezValc As Decimal = 0
    Dim dPrezIva As Decimal = 0
    Dim dScont1Riga As Decimal = 0
    Dim dScont2Riga As Decimal = 0
    Dim dScont3Riga As Decimal = 0
    Dim dColli As Decimal = 0
    Dim dScont4Riga As Decimal = 0
    Dim dScont5Riga As Decimal = 0
    Dim dScont6Riga As Decimal = 0
    Dim dProvv As Decimal = 0
    Dim dProvv2 As Decimal = 0

    Dim nCodaliq As Integer = 0
    Dim nContrp As Integer = 0
    ' Row flag: X leaves the row out of all amounts, and M, O and P mark gifts.
    Dim strStaSino As String = "S"
    Dim strCodArt As String = ""
    ' Price unit: S makes the amount use the parcel count instead of the quantity. BSPABOLL never
    ' assigns this value, so its rows keep N and take the quantity path.
    Dim strUMPrz As String = "N"
    ' Quantity the price refers to. A value of 0 is replaced by 1 before use, so the divisions
    ' below never divide by zero.
    Dim dPerQta As Decimal = 0
    ' A value above 0, like an article code starting with CONAI, keeps the row amount free of
    ' header discounts. In BSPABOLL it also decides where C rows are totalled.
    Dim lAcnum As Integer = 0

    ' Kit marker: A and T rows are left out of the weight totals when
    ' oPar.bNoPesiSuRigheKitFittizie is set.
    Dim strFlKit As String = ""
    Dim dScontvRiga As Decimal = 0
    Dim dScontpRiga As Decimal = 0
    ' BSPABOLL only. The row amount comes straight from ec_valore, strTiporiga routes it to the C
    ' or N totals, and strCodvpar selects the TABVPAR entry used for the retention bases.
    Dim dValore As Decimal = 0
    Dim strTiporiga As String = ""
    Dim strCodvpar As String = ""

    ' Scratch table for ValCodiceDb lookups; it is cleared after each use so the next lookup
    ' starts empty.
    Dim dttTab As DataTable = New DataTable

    Try

      ' BSVEFDIN and BSVEFADI have no header case below, so for them the three flags keep whatever
      ' the class already holds. Every other program starts the flags at False, so only an S in
      ' the header can turn them on.
      If oPar.strNomProg <> "BSVEFDIN" And oPar.strNomProg <> "BSVEFADI" Then
        bScorp = False
        bSpeinc = False
        bBolli = False
      End If
      ' Each case copies header columns into class fields and oTestata. A program without a case
      ' here, such as GENERAL, leaves all of them as they were.
      Select Case oPar.strNomProg
        Case "BSVEBOLL"
          '---------------------------VENDITA DIFFERITA---------------------------

          With dtrTestata
            ' These lines only set the flags to True, never back to False, and so rely on the
            ' reset above.
            If .Item("et_scorpo").ToString = "S" Then bScorp = True
            If .Item("et_flspinc").ToString = "S" Then bSpeinc = True
            If .Item("et_flboll").ToString = "S" Then bBolli = True
            ' Header discount percentages and payment discount, applied later to each row's net
            ' value and to the commission base.
            dScont1 = NTSCDec(.Item("et_scont1"))
            dScont2 = NTSCDec(.Item("et_scont2"))
            dScoPag = NTSCDec(.Item("et_scopag"))
            ' nValuta 0 means base currency; any other value switches the row loop to the currency
            ' price, the currency columns and that currency's decimals from TrovaNdec(nValuta).
            nValuta = NTSCInt(.Item("et_valuta"))
            dCambio = NTSCDec(.Item("et_cambio"))

            ' With bSbloccaIva, the VAT summary, contra accounts, stamp duty and gift totals are
            ' taken as stored in the header instead of being rebuilt from the rows, and the row
            ' loop skips adding to them.
            If oPar.bSbloccaIva Then
              'Spese incasso
              oTestata.dSpeinc = NTSCDec(.Item("et_speinc"))
              oTestata.dSpeincv = NTSCDec(.Item("et_speincv"))
              'Bolli
              oTestata.dBolli = NTSCDec(.Item("et_bolli"))
              oTestata.dBolliv = NTSCDec(.Item("et_bolliv"))
              'Totale omaggi
              oTestata.dTotomag = NTSCDec(.Item("et_totomag"))
              oTestata.dTotomagv = NTSCDec(.Item("et_totomagv"))
              ' dTotomagLocal and dTotomagvLocal hold the gift totals outside oTestata and are
              ' rounded together with it on every row.
              dTotomagLocal = oTestata.dTotomag
              dTotomagvLocal = oTestata.dTotomagv
              'Castelletto IVA: totali di ciascuna aliquota 
              For i = 0 To 7
                oTestata.nCodiva(i) = NTSCInt(dtrTestata.Item("et_codiva_" + (i + 1).ToString))
                oTestata.dImponib(i) = NTSCDec(dtrTestata.Item("et_imponib_" + (i + 1).ToString))
                oTestata.dImposta(i) = NTSCDec(dtrTestata.Item("et_imposta_" + (i + 1).ToString))
                oTestata.dImponibv(i) = NTSCDec(dtrTestata.Item("et_imponibv_" + (i + 1).ToString))
                oTestata.dImpostav(i) = NTSCDec(dtrTestata.Item("et_impostav_" + (i + 1).ToString))
              Next
              'Contropartite
              If Not dttTestataC Is Nothing Then
                If dttTestataC.Rows.Count > 0 Then
                  ' Same offset for the 20 contra accounts: slot 0 reads tm_ccontr_1, tm_impcont_1
                  ' and tm_impcontv_1.
                  For i = 0 To 19
                    oTestata.nCcontr(i) = NTSCInt(dttTestataC.Rows(0).Item("tm_ccontr_" + (i + 1).ToString))
                    oTestata.dImpocont(i) = NTSCDec(dttTestataC.Rows(0).Item("tm_impcont_" + (i + 1).ToString))
                    oTestata.dImpcontv(i) = NTSCDec(dttTestataC.Rows(0).Item("tm_impcontv_" + (i + 1).ToString))
                  Next
                End If
              End If
            End If

            'lConto
            lConto = NTSCInt(.Item("et_conto"))
            'Cod. vettore
            nCodVett = NTSCInt(.Item("et_vettor"))
            'Porto
            strPorto = .Item("et_porto").ToString

            nCodPaga = NTSCInt(.Item("et_codpaga"))
            'tipork
            strTipork = .Item("et_tipork").ToString
            'Data documento
            dtDatDoc = NTSCDate(.Item("et_datdoc"))
            dtDatapag = NTSCDate(.Item("et_datapag"))

            'Cod. Intra
            nCodntra = NTSCInt(.Item("et_codntra"))
            'Cod. Esercizio
            nCodese = NTSCInt(.Item("et_codese"))
            'Pagato
            oTestata.dPagato = NTSCDec(.Item("et_pagato"))
            oTestata.dPagato2 = NTSCDec(.Item("et_pagato2"))
            oTestata.dResto = NTSCDec(.Item("et_resto"))
            oTestata.dPagatov = NTSCDec(.Item("et_pagatov"))
            ' For a new, issued document with the whole cash payment to be collected, the payment
            ' code is looked up in TABPAGA. A tb_tippaga of 4 clears the amount paid in both
            ' currencies, and an unknown code leaves dttTab empty and the amounts unchanged.
            If oPar.bIncassoTotalePagContanti And oPar.bDocEmesso And oPar.bNew Then
              '"N" in ValCodiceDb per escludere validazione su date ed esercizio
              oCldComm.ValCodiceDb(NTSCInt(.Item("et_codpaga")).ToString, strDitta, "TABPAGA", "N", "", dttTab, "", "", "")
              If dttTab.Rows.Count > 0 Then
                If NTSCInt(dttTab.Rows(0).Item("tb_tippaga")) = 4 Then
                  oTestata.dPagato = 0
                  oTestata.dPagatov = 0
                End If
              End If
              dttTab.Clear()
            End If

            'Abbuono
            oTestata.dAbbuono = NTSCDec(.Item("et_abbuono"))
            oTestata.dAbbuonov = NTSCDec(.Item("et_abbuonov"))
            'Spese di accompagnamento
            oTestata.dSpeacc = NTSCDec(.Item("et_speacc"))
            oTestata.dSpeaccv = NTSCDec(.Item("et_speaccv"))
            'Spese imballo
            oTestata.dSpeimb = NTSCDec(.Item("et_speimb"))
            oTestata.dSpeimbv = NTSCDec(.Item("et_speimbv"))

            ' Se il parametro: 'Non considerare spese incasso su DDT emessi' 
            ' è selezionato e documento seguente è fattura o DDT allora azzera speinc 
            If oPar.bSegueFatt AndAlso (strTipork = "F" OrElse _
                 (strTipork = "B" AndAlso CBool(ocldBase.GetSettingBus("BSVEBOLL", "OPZIONI", ".", _
              "NonConsiderareSpeincSuDDTEmessi", "0", " ", "0")))) Then
              oTestata.dSpeinc = 0
              oTestata.dSpeincv = 0
            Else
              oTestata.dSpeinc = NTSCDec(.Item("et_speinc"))
              oTestata.dSpeincv = NTSCDec(.Item("et_speincv"))
            End If


            ' Stored parcels and weights are kept for open documents, or when the matching
            ' calculation is off. For a new document with calculation on they are not read here,
            ' and the computed totals are added after the loop.
            If Not oPar.bNew Or Not oPar.bCalcolaColli Then
              'Totale colli
              oTestata.dTotcoll = NTSCDec(.Item("et_totcoll"))
            End If
            If Not oPar.bNew Or Not oPar.bCalcolaPesoLordo Then
              'Peso lordo
              oTestata.dPeso = NTSCDec(.Item("et_peso"))
            End If
            If Not oPar.bNew Or Not oPar.bCalcolaPesoNetto Then
              'Peso netto
              oTestata.dPesonetto = NTSCDec(.Item("et_pesonetto"))
            End If

            'Reinizializza Colli o Pesi con Calcola Pesi e Colli
            If Not oPar.bNew And oPar.bCalcolaColliPesiSuDocAperti Then
              If oPar.bCalcolaColli Then oTestata.dTotcoll = 0
              If oPar.bCalcPesi Then
                If oPar.bCalcolaPesoLordo Then oTestata.dPeso = 0
                If oPar.bCalcolaPesoNetto Then oTestata.dPesonetto = 0
              End If
            End If

          End With
        Case "BSORGSOR"
          '---------------------------ORDINE DI VENDITA---------------------------

          'INIZIO GESTIONE TESTATA
          With dtrTestata

            ' Reads the same header fields as BSVEBOLL, but has no bSbloccaIva block and no
            ' payment-type check, and forces nCodntra to 0.
            If .Item("et_scorpo").ToString = "S" Then bScorp = True
            If .Item("et_flspinc").ToString = "S" Then bSpeinc = True
            If .Item("et_flboll").ToString = "S" Then bBolli = True
            strTipork = .Item("et_tipork").ToString
            ' data
            dtDatDoc = NTSCDate(.Item("et_datdoc"))
            dtDatapag = NTSCDate(.Item("et_datapag"))
            nValuta = NTSCInt(.Item("et_valuta"))
            dCambio = NTSCDec(.Item("et_cambio"))

            dScont1 = NTSCDec(.Item("et_scont1"))
            dScont2 = NTSCDec(.Item("et_scont2"))
            dScoPag = NTSCDec(.Item("et_scopag"))

            'Spese di imballo
            oTestata.dSpeimb = NTSCDec(.Item("et_speimb"))
            oTestata.dSpeimbv = NTSCDec(.Item("et_speimbv"))

            'Codice esercizio
            nCodese = NTSCInt(.Item("et_codese"))

            lConto = NTSCInt(.Item("et_conto"))
            nCodVett = NTSCInt(.Item("et_vettor"))
            strPorto = .Item("et_porto").ToString
            nCodPaga = NTSCInt(.Item("et_codpaga"))
            nCodntra = 0

            'Spese di accompagnamento
            oTestata.dSpeacc = NTSCDec(.Item("et_speacc"))
            oTestata.dSpeaccv = NTSCDec(.Item("et_speaccv"))
            ' Spese di incasso
            oTestata.dSpeinc = NTSCDec(.Item("et_speinc"))
            oTestata.dSpeincv = NTSCDec(.Item("et_speincv"))

            'Pagato
            oTestata.dPagato = NTSCDec(.Item("et_pagato"))
            oTestata.dPagato2 = NTSCDec(.Item("et_pagato2"))
            oTestata.dResto = NTSCDec(.Item("et_resto"))
            oTestata.dPagatov = NTSCDec(.Item("et_pagatov"))

            'Abbuono
            oTestata.dAbbuono = NTSCDec(.Item("et_abbuono"))
            oTestata.dAbbuonov = NTSCDec(.Item("et_abbuonov"))

            'Totale colli
            If Not oPar.bNew Or Not oPar.bCalcolaColli Then
              oTestata.dTotcoll = NTSCDec(.Item("et_totcoll"))
            End If

            'Peso lordo
            If Not oPar.bNew Or Not oPar.bCalcolaPesoLordo Then
              oTestata.dPeso = NTSCDec(.Item("et_peso"))
            End If
            'Peso netto
            If Not oPar.bNew Or Not oPar.bCalcolaPesoNetto Then
              oTestata.dPesonetto = NTSCDec(.Item("et_pesonetto"))
            End If

            'Reinizializza Colli o Pesi con Calcola Pesi e Colli
            If Not oPar.bNew And oPar.bCalcolaColliPesiSuDocAperti Then
              If oPar.bCalcolaColli Then oTestata.dTotcoll = 0
              If oPar.bCalcolaPesoLordo Then oTestata.dPeso = 0
              If oPar.bCalcolaPesoNetto Then oTestata.dPesonetto = 0
            End If

          End With
          'FINE GESTIONE TESTATA
        Case "BSCRGSOF"
          '---------------------------CARICO DI PRODUZIONE-------------------------------------------------


          'INIZIO GESTIONE TESTATA
          With dtrTestata

            ' The payment date takes the document date, the carrier and intra codes are 0, and all
            ' paid amounts are cleared.
            If .Item("et_scorpo").ToString = "S" Then bScorp = True
            If .Item("et_flspinc").ToString = "S" Then bSpeinc = True
            If .Item("et_flboll").ToString = "S" Then bBolli = True
            strTipork = .Item("et_tipork").ToString
            ' data
            dtDatDoc = NTSCDate(.Item("et_datdoc"))
            dtDatapag = NTSCDate(.Item("et_datdoc"))
            nValuta = NTSCInt(.Item("et_valuta"))
            dCambio = NTSCDec(.Item("et_cambio"))

            dScont1 = NTSCDec(.Item("et_scont1"))
            dScont2 = NTSCDec(.Item("et_scont2"))
            dScoPag = NTSCDec(.Item("et_scopag"))

            'Spese di imballo
            oTestata.dSpeimb = NTSCDec(.Item("et_speimb"))
            oTestata.dSpeimbv = NTSCDec(.Item("et_speimbv"))

            'Codice esercizio
            nCodese = NTSCInt(.Item("et_codese"))
            'lConto
            lConto = NTSCInt(.Item("et_conto"))
            nCodVett = 0
            strPorto = .Item("et_porto").ToString
            nCodPaga = NTSCInt(.Item("et_codpaga"))
            nCodntra = 0
            'Spese di accompagnamento
            oTestata.dSpeacc = NTSCDec(.Item("et_speacc"))
            oTestata.dSpeaccv = NTSCDec(.Item("et_speaccv"))
            ' Spese di incasso
            oTestata.dSpeinc = NTSCDec(.Item("et_speinc"))
            oTestata.dSpeincv = NTSCDec(.Item("et_speincv"))
            oTestata.dPagato = 0
            oTestata.dPagato2 = 0
            oTestata.dResto = 0
            oTestata.dPagatov = 0

            oTestata.dAbbuono = NTSCDec(.Item("et_abbuono"))
            oTestata.dAbbuonov = NTSCDec(.Item("et_abbuonov"))

            'Totale colli
            If Not oPar.bNew Or Not oPar.bCalcolaColli Then
              oTestata.dTotcoll = 0
            End If
            'Peso lordo
            If Not oPar.bNew Or Not oPar.bCalcolaPesoLordo Then
              oTestata.dPeso = 0
            End If
            'Peso netto
            If Not oPar.bNew Or Not oPar.bCalcolaPesoNetto Then
              oTestata.dPesonetto = 0
            End If

            'Reinizializza Colli o Pesi con Calcola Pesi e Colli
            If Not oPar.bNew And oPar.bCalcolaColliPesiSuDocAperti Then
              If oPar.bCalcolaColli Then oTestata.dTotcoll = 0
              If oPar.bCalcolaPesoLordo Then oTestata.dPeso = 0
              If oPar.bCalcolaPesoNetto Then oTestata.dPesonetto = 0
            End If
          End With
          'FINE GESTIONE TESTATA

        Case "BSREGSRE"
          '---------------------------FATTURA ACCOMPAGNATORIA ----------------


          'INIZIO GESTIONE TESTATA
          With dtrTestata

            If .Item("et_scorpo").ToString = "S" Then bScorp = True
            If .Item("et_flspinc").ToString = "S" Then bSpeinc = True
            If .Item("et_flboll").ToString = "S" Then bBolli = True
            dScont1 = NTSCDec(.Item("et_scont1"))
            dScont2 = NTSCDec(.Item("et_scont2"))
            dScoPag = NTSCDec(.Item("et_scopag"))

            If oPar.bSbloccaIva Then
              'Spese incasso
              oTestata.dSpeinc = NTSCDec(.Item("et_speinc"))
              'Bolli
              oTestata.dBolli = NTSCDec(.Item("et_bolli"))
              'Totale omaggi
              oTestata.dTotomag = NTSCDec(.Item("et_totomag"))
              dTotomagLocal = oTestata.dTotomag
            End If

            'lConto
            lConto = NTSCInt(.Item("et_conto"))
            nCodVett = NTSCInt(.Item("et_vettor"))
            strPorto = .Item("et_porto").ToString
            nCodPaga = NTSCInt(.Item("et_codpaga"))

            'Data documento
            Try
              dtDatDoc = NTSCDate(.Item("et_datcom"))
            Catch ex As Exception
              dtDatDoc = NTSCDate(.Item("et_datdoc"))
            End Try

            ' data pagamento
            dtDatapag = NTSCDate(.Item("et_datapag"))

            'Cod. Intra
            nCodntra = NTSCInt(.Item("et_codntra"))
            'Cod. Esercizio
            nCodese = NTSCInt(.Item("et_codese"))
            'Pagato
            oTestata.dPagato = NTSCDec(.Item("et_pagato"))
            oTestata.dPagato2 = NTSCDec(.Item("et_pagato2"))
            ' Only base-currency amounts are read in this case; the currency counterparts of the
            ' paid, discount and charge fields are left untouched.
            oTestata.dResto = 0

            ' Unlike the other programs, this check does not require oPar.bDocEmesso.
            If oPar.bIncassoTotalePagContanti AndAlso _
            oPar.bNew Then
              '"N" in ValCodiceDb per escludere validazione su date ed esercizio
              oCldComm.ValCodiceDb(NTSCInt(.Item("et_codpaga")).ToString, strDitta, "TABPAGA", "N", "", dttTab, "", "", "")
              If dttTab.Rows.Count > 0 Then
                If NTSCInt(dttTab.Rows(0).Item("tb_tippaga")) = 4 Then
                  oTestata.dPagato = 0
                End If
              End If
              dttTab.Clear()
            End If

            'Abbuono
            oTestata.dAbbuono = NTSCDec(.Item("et_abbuono"))
            'Spese di accompagnamento
            oTestata.dSpeacc = NTSCDec(.Item("et_speacc"))
            'Spese di imballo
            oTestata.dSpeimb = NTSCDec(.Item("et_speimb"))
            'Spese incasso
            'Le spese incasso devono essere azzerate in accompagnatoria
            'se il campo Pagato è stato svuotato, proprio perchè le spese incasso
            'hanno senso fintantochè vi sia almeno un pagamento!
            If oTestata.dPagato = 0 Then
              oTestata.dSpeinc = 0
            Else
              oTestata.dSpeinc = NTSCDec(.Item("et_speinc"))
            End If

            'Totale colli
            If Not (oPar.bNew AndAlso oPar.bCalcolaColli) Then
              oTestata.dTotcoll = NTSCDec(.Item("et_totcoll"))
            End If
            'Peso lordo
            If Not (oPar.bNew AndAlso oPar.bCalcolaPesoLordo) Then
              oTestata.dPeso = NTSCDec(.Item("et_peso"))
            End If
            'Peso netto
            If Not (oPar.bNew AndAlso oPar.bCalcolaPesoNetto) Then
              oTestata.dPesonetto = NTSCDec(.Item("et_pesonetto"))
            End If

            'Reinizializza Colli o Pesi con Calcola Pesi e Colli
            If Not oPar.bNew AndAlso oPar.bCalcolaColliPesiSuDocAperti Then
              If oPar.bCalcolaColli Then oTestata.dTotcoll = 0
              If oPar.bCalcPesi Then
                If oPar.bCalcolaPesoLordo Then oTestata.dPeso = 0
                If oPar.bCalcolaPesoNetto Then oTestata.dPesonetto = 0
              End If
            End If
          End With
          'FINE GESTIONE TESTATA

        Case "BSPABOLL"
          '---------------------------PRIMA NOTA --------------------------------

          'INIZIO GESTIONE TESTATA
          With dtrTestata
            ' VAT-inclusive prices do not apply here, and nValuta is set to 0 below, so every row
            ' takes the base-currency path.
            bScorp = False
            If .Item("et_flspinc").ToString = "S" Then      ' Speinc scorporata
              bSpeinc = True
            Else
              bSpeinc = False
            End If
            If .Item("et_flboll").ToString = "S" Then       ' Bolli scorporati
              bBolli = True
            Else
              bBolli = False
            End If
            ' These flags are set explicitly to True or False from the header, not only turned on.
            If .Item("et_flspegen").ToString = "S" Then
              bFlspegen = True
            Else
              bFlspegen = False
            End If
            If .Item("et_flcascom").ToString = "S" Then
              bFlcascom = True
            Else
              bFlcascom = False
            End If


            dScont1 = 0   '  sconti
            dScont2 = 0
            dScoPag = 0
            nValuta = 0
            dCambio = 0

            lConto = NTSCInt(.Item("et_conto"))

            nCodVett = 0
            strPorto = ""
            nCodPaga = NTSCInt(.Item("et_codpaga"))
            strTipork = .Item("et_tipork").ToString
            dtDatDoc = NTSCDate(.Item("et_datdoc"))
            dtDatapag = NTSCDate(.Item("et_datapag"))
            nCodntra = 0
            nCodese = NTSCInt(.Item("et_codese"))
            oTestata.dPagato = NTSCDec(.Item("et_pagato"))
            oTestata.dPagato2 = 0
            oTestata.dResto = 0
            oTestata.dPagatov = 0


            oTestata.dSpeinc = NTSCDec(.Item("et_speinc"))

            If oPar.bIncassoTotalePagContanti And _
            oPar.bDocEmesso And _
            oPar.bNew Then
              '"N" in ValCodiceDb per escludere validazione su date ed esercizio
              oCldComm.ValCodiceDb(NTSCInt(.Item("et_codpaga")).ToString, strDitta, "TABPAGA", "N", "", dttTab, "", "", "")
              If dttTab.Rows.Count > 0 Then
                If NTSCInt(dttTab.Rows(0).Item("tb_tippaga")) = 4 Then
                  oTestata.dPagato = 0
                  oTestata.dPagatov = 0
                End If
              End If
              dttTab.Clear()
            End If

            ' All charges other than collection charges are cleared, together with parcels and
            ' weights, and the header rates are copied into oTestata; this method does not use
            ' them further.
            oTestata.dAbbuono = NTSCDec(.Item("et_abbuono"))
            oTestata.dAbbuonov = 0
            oTestata.dSpeacc = 0
            oTestata.dSpeaccv = 0
            oTestata.dSpeimb = 0
            oTestata.dSpeimbv = 0
            oTestata.dSpeinc = NTSCDec(.Item("et_speinc"))
            oTestata.dSpeincv = 0

            oTestata.dTotcoll = 0
            oTestata.dPeso = 0
            oTestata.dPesonetto = 0
            oTestata.dEdPerspegen = NTSCDec(.Item("et_perspegen"))   '  ENASARCO SPESE ACC
            oTestata.dEdCascom = NTSCDec(.Item("et_cascom"))         '  ENASARCO SPESE ACC
            oTestata.dEdAltriprev = NTSCDec(.Item("et_altriprev"))   '  ENASARCO SPESE ACC
            oTestata.dEdPercomp = NTSCDec(.Item("et_percomp"))       '  enasarco
            oTestata.dEdPerrite = NTSCDec(.Item("et_perrite"))       '  enasarco

          End With
          'FINE GESTIONE TESTATA

      End Select

      'INIZIO GESTIONE CORPO
      For lRighVend = 0 To dttCorpo.Rows.Count - 1
        With dttCorpo.Rows(lRighVend)
          Select Case oPar.strNomProg
            Case "GENERAL"
              dQuant = NTSCDec(.Item("QUANT"))
              dPrezzoUnita = NTSCDec(.Item("PREZZO"))
              dPrezValc = NTSCDec(.Item("PREZVALC"))
              dPrezIva = NTSCDec(.Item("PREZIVA"))
              dScont1Riga = NTSCDec(.Item("SCONT1"))
              dScont2Riga = NTSCDec(.Item("SCONT2"))
              dScont3Riga = NTSCDec(.Item("SCONT3"))
              dScont4Riga = NTSCDec(.Item("SCONT4"))
              dScont5Riga = NTSCDec(.Item("SCONT5"))
              dScont6Riga = NTSCDec(.Item("SCONT6"))
              dColli = NTSCDec(.Item("COLLI"))
              dProvv = NTSCDec(.Item("VPROVV"))
              dProvv2 = NTSCDec(.Item("VPROVV2"))

              nCodaliq = NTSCInt(.Item("CODIVA"))
              nContrp = NTSCInt(.Item("CONTROP"))
              strStaSino = .Item("STASINO").ToString
              strCodArt = .Item("CODART").ToString
              strUMPrz = .Item("UMPRZ").ToString
              dPerQta = NTSCDec(.Item("PERQTA"))
              lAcnum = NTSCInt(.Item("ACNUM"))

            Case "BSVEBOLL"
              dQuant = NTSCDec(.Item("ec_quant"))
              dPrezzoUnita = NTSCDec(.Item("ec_prezzo"))
              dPrezValc = NTSCDec(.Item("ec_prezvalc"))
              dPrezIva = NTSCDec(.Item("ec_preziva"))

              dScont1Riga = NTSCDec(.Item("ec_scont1"))
              dScont2Riga = NTSCDec(.Item("ec_scont2"))
              dScont3Riga = NTSCDec(.Item("ec_scont3"))
              dScont4Riga = NTSCDec(.Item("ec_scont4"))
              dScont5Riga = NTSCDec(.Item("ec_scont5"))
              dScont6Riga = NTSCDec(.Item("ec_scont6"))
              dScontpRiga = NTSCDec(.Item("ec_scontp"))
              dScontvRiga = NTSCDec(.Item("ec_scontv"))
              dColli = NTSCDec(.Item("ec_colli"))
              dProvv = NTSCDec(.Item("ec_vprovv"))
              dProvv2 = NTSCDec(.Item("ec_vprovv2"))

              nCodaliq = NTSCInt(.Item("ec_codiva"))
              nContrp = NTSCInt(.Item("ec_controp"))
              strStaSino = .Item("ec_stasino").ToString
              strCodArt = .Item("ec_codart").ToString
              strUMPrz = .Item("ec_umprz").ToString
              dPerQta = NTSCDec(.Item("ec_perqta"))
              lAcnum = NTSCInt(.Item("ec_acnum"))
              strFlKit = NTSCStr(.Item("ec_flkit"))

            Case "BSVEFDIN"
              dQuant = NTSCDec(.Item("mm_quant"))
              dPrezzoUnita = NTSCDec(.Item("mm_prezzo"))
              dPrezValc = NTSCDec(.Item("mm_prezvalc"))
              dPrezIva = NTSCDec(.Item("mm_preziva"))

              dScont1Riga = NTSCDec(.Item("mm_scont1"))
              dScont2Riga = NTSCDec(.Item("mm_scont2"))
              dScont3Riga = NTSCDec(.Item("mm_scont3"))
              dScont4Riga = NTSCDec(.Item("mm_scont4"))
              dScont5Riga = NTSCDec(.Item("mm_scont5"))
              dScont6Riga = NTSCDec(.Item("mm_scont6"))
              dScontpRiga = NTSCDec(.Item("mm_scontp"))
              dScontvRiga = NTSCDec(.Item("mm_scontv"))

              dColli = NTSCDec(.Item("mm_colli"))
              dProvv = NTSCDec(.Item("mm_vprovv"))
              dProvv2 = NTSCDec(.Item("mm_vprovv2"))

              nCodaliq = NTSCInt(.Item("mm_codiva"))
              nContrp = NTSCInt(.Item("mm_controp"))
              strStaSino = .Item("mm_stasino").ToString
              strCodArt = .Item("mm_codart").ToString
              strUMPrz = .Item("mm_umprz").ToString
              dPerQta = NTSCDec(.Item("mm_perqta"))
              lAcnum = NTSCInt(.Item("mm_acnum"))

              strFlKit = ""

            Case "BSORGSOR"
              dQuant = NTSCDec(.Item("ec_quant"))
              dPrezzoUnita = NTSCDec(.Item("ec_prezzo"))
              dPrezValc = NTSCDec(.Item("ec_prezvalc"))
              dPrezIva = NTSCDec(.Item("ec_preziva"))
              dScont1Riga = NTSCDec(.Item("ec_scont1"))
              dScont2Riga = NTSCDec(.Item("ec_scont2"))
              dScont3Riga = NTSCDec(.Item("ec_scont3"))
              dScont4Riga = NTSCDec(.Item("ec_scont4"))
              dScont5Riga = NTSCDec(.Item("ec_scont5"))
              dScont6Riga = NTSCDec(.Item("ec_scont6"))
              dScontpRiga = NTSCDec(.Item("ec_scontp"))
              dScontvRiga = NTSCDec(.Item("ec_scontv"))
              dColli = NTSCDec(.Item("ec_colli"))
              dProvv = NTSCDec(.Item("ec_vprovv"))
              dProvv2 = NTSCDec(.Item("ec_vprovv2"))

              nCodaliq = NTSCInt(.Item("ec_codiva"))
              nContrp = NTSCInt(.Item("ec_controp"))
              strStaSino = .Item("ec_stasino").ToString
              strCodArt = .Item("ec_codart").ToString
              strUMPrz = .Item("ec_umprz").ToString
              dPerQta = NTSCDec(.Item("ec_perqta"))
              lAcnum = 0
              strFlKit = NTSCStr(.Item("ec_flkit"))

            Case "BSCRGSOF"
              dQuant = NTSCDec(.Item("ec_quant"))
              dPrezzoUnita = NTSCDec(.Item("ec_prezzo"))
              dPrezValc = NTSCDec(.Item("ec_prezvalc"))
              dPrezIva = NTSCDec(.Item("ec_preziva"))

              dScont1Riga = NTSCDec(.Item("ec_scont1"))
              dScont2Riga = NTSCDec(.Item("ec_scont2"))
              dScont3Riga = NTSCDec(.Item("ec_scont3"))
              dScont4Riga = NTSCDec(.Item("ec_scont4"))
              dScont5Riga = NTSCDec(.Item("ec_scont5"))
              dScont6Riga = NTSCDec(.Item("ec_scont6"))
              dColli = NTSCDec(.Item("ec_colli"))
              dProvv = 0
              dProvv2 = 0

              nCodaliq = NTSCInt(.Item("ec_codiva"))
              nContrp = 0
              strStaSino = .Item("ec_stasino").ToString
              strCodArt = .Item("ec_codart").ToString
              strUMPrz = .Item("ec_umprz").ToString
              dPerQta = NTSCDec(.Item("ec_perqta"))
              lAcnum = 0
              strFlKit = NTSCStr(.Item("ec_flkit"))

            Case "BSREGSRE"
              dQuant = NTSCDec(.Item("ec_quant"))
              dPrezzoUnita = NTSCDec(.Item("ec_prezzo"))
              dPrezValc = 0
              dPrezIva = NTSCDec(.Item("ec_preziva"))
              dScont1Riga = NTSCDec(.Item("ec_scont1"))
              dScont2Riga = NTSCDec(.Item("ec_scont2"))
              dScont3Riga = NTSCDec(.Item("ec_scont3"))
              dScont4Riga = NTSCDec(.Item("ec_scont4"))
              dScont5Riga = NTSCDec(.Item("ec_scont5"))
              dScont6Riga = NTSCDec(.Item("ec_scont6"))

              dScontpRiga = NTSCDec(.Item("ec_scontp"))
              dScontvRiga = NTSCDec(.Item("ec_scontv"))
              dColli = NTSCDec(.Item("ec_colli"))
              dProvv = NTSCDec(.Item("ec_vprovv"))
              dProvv2 = NTSCDec(.Item("ec_vprovv2"))

              nCodaliq = NTSCInt(.Item("ec_codiva"))
              nContrp = NTSCInt(.Item("ec_controp"))
              strStaSino = .Item("ec_stasino").ToString
              strCodArt = .Item("ec_codart").ToString
              strUMPrz = .Item("ec_umprz").ToString
              dPerQta = NTSCDec(.Item("ec_perqta"))
              lAcnum = 0
              strFlKit = NTSCStr(.Item("ec_flkit"))

            Case "BSPABOLL"
              dQuant = NTSCDec(.Item("ec_quant"))
              dPrezzoUnita = NTSCDec(.Item("ec_prezzo"))
              dScont1Riga = NTSCDec(.Item("ec_scont1"))     '  sconti
              dScont2Riga = NTSCDec(.Item("ec_scont2"))
              dScont3Riga = NTSCDec(.Item("ec_scont3"))
              dValore = NTSCDec(.Item("ec_valore"))    '  importo riga pn
              strTiporiga = NTSCStr(.Item("ec_tiporiga"))
              nCodaliq = NTSCInt(.Item("ec_codiva")) '  codice iva
              nContrp = NTSCInt(.Item("ec_controp"))
              strStaSino = .Item("ec_stasino").ToString
              strCodvpar = .Item("ec_codvpar").ToString           '  varie a partita
              lAcnum = NTSCInt(.Item("ec_acnum"))
              strFlKit = ""
            Case Else
              ' Any other program name aborts the call; the throw is caught below and raised again
              ' through GestError. BSVEFADI resets the flags above but has no row case, so it ends
              ' here as soon as there is one row.
              Throw New NTSException(oApp.Tr(Me, 127791221379375000, "Funzione CALCDOC.Calcola1: nome programma '|" & oPar.strNomProg & "|' non gestito."))
          End Select

          ' Correzione arrotondamenti
          With oTestata
            ' Header amounts, currency fields included, are rounded to the base-currency decimals
            ' from TrovaNdec(0). The block runs once per row, so with no detail rows nothing is
            ' rounded.
            .dAbbuono = ArrDbl(.dAbbuono, oCldComm.TrovaNdec(0))
            .dAbbuonov = ArrDbl(.dAbbuonov, oCldComm.TrovaNdec(0))
            .dBolli = ArrDbl(.dBolli, oCldComm.TrovaNdec(0))
            .dBolliv = ArrDbl(.dBolliv, oCldComm.TrovaNdec(0))
            For nInd = 0 To 19
              .dImpocont(nInd) = ArrDbl(.dImpocont(nInd), oCldComm.TrovaNdec(0))
              .dImpcontv(nInd) = ArrDbl(.dImpcontv(nInd), oCldComm.TrovaNdec(0))
            Next
            For nInd = 0 To 7
              .dImponib(nInd) = ArrDbl(.dImponib(nInd), oCldComm.TrovaNdec(0))
              .dImponibv(nInd) = ArrDbl(.dImponibv(nInd), oCldComm.TrovaNdec(0))
              .dImposta(nInd) = ArrDbl(.dImposta(nInd), oCldComm.TrovaNdec(0))
              .dImpostav(nInd) = ArrDbl(.dImpostav(nInd), oCldComm.TrovaNdec(0))
            Next
            .dPagato = ArrDbl(.dPagato, oCldComm.TrovaNdec(0))
            .dPagatov = ArrDbl(.dPagatov, oCldComm.TrovaNdec(0))
            .dSpeacc = ArrDbl(.dSpeacc, oCldComm.TrovaNdec(0))
            .dSpeaccv = ArrDbl(.dSpeaccv, oCldComm.TrovaNdec(0))
            .dSpeimb = ArrDbl(.dSpeimb, oCldComm.TrovaNdec(0))
            .dSpeimbv = ArrDbl(.dSpeimbv, oCldComm.TrovaNdec(0))
            .dSpeinc = ArrDbl(.dSpeinc, oCldComm.TrovaNdec(0))
            .dSpeincv = ArrDbl(.dSpeincv, oCldComm.TrovaNdec(0))
            .dTotomag = ArrDbl(.dTotomag, oCldComm.TrovaNdec(0))
            .dTotomagv = ArrDbl(.dTotomagv, oCldComm.TrovaNdec(0))
            dTotomagLocal = ArrDbl(dTotomagLocal, oCldComm.TrovaNdec(0))
            dTotomagvLocal = ArrDbl(dTotomagvLocal, oCldComm.TrovaNdec(0))
          End With

          ' Example: price 50, quantity 4 and PERQTA 0 give 50 * 4 / 1 = 200.
          If dPerQta = 0 Then
            dPerQta = 1
          End If
          ' Parcels and quantity are counted before the X check, so pass-through rows still add to
          ' them and to the weights.
          dTotColli = dTotColli + dColli
          dTotQuant = dTotQuant + dQuant
          ' pesi
          If oPar.bCalcPesi AndAlso (oPar.bCalcolaPesoLordo OrElse oPar.bCalcolaPesoNetto) Then
            dPesotar = 0
            dPesonett = 0
            ' Sulle righe di kit fittizi i pesi non si calcolano se richiesto
            If (strFlKit <> "A" AndAlso strFlKit <> "T") OrElse Not oPar.bNoPesiSuRigheKitFittizie Then
              oCldComm.CercaPesi(strDitta, strCodArt, dPesotar, dPesonett)
              dTotPesi = dTotPesi + (dPesotar * dQuant)
              dTotPesiN = dTotPesiN + (dPesonett * dQuant)
            End If
          End If

          ' X rows take no part in amounts, VAT, contra accounts, gifts or commissions.
          If strStaSino = "X" Then  '  riga di solo passaggio condizionata
          Else

            ' Amount = price * multiplier / PERQTA, times each row percentage discount in turn,
            ' minus the value discount, then rounded. The multiplier is the quantity here and the
            ' parcel count in the S branch.
            If strUMPrz <> "S" Then

              ' The commission base applies the row discounts (each can be skipped by a global
              ' flag), rounds, then applies the header and payment discounts and rounds again.
              ' Example: 100 * 2 with row discount 10 gives 180, and header discount 5 then gives
              ' 171. It is computed only for rows that carry a commission value.
              If dProvv <> 0 OrElse dProvv2 <> 0 Then
                dImpProvv = dImpProvv + ArrDbl(ArrDbl(dPrezzoUnita * dQuant / dPerQta _
                    * (100 - NTSCDec(IIf(oApp.oGvar.bCalcImponibProvvIgnoraScont1, 0, dScont1Riga))) / 100 _
                    * (100 - NTSCDec(IIf(oApp.oGvar.bCalcImponibProvvIgnoraScont2, 0, dScont2Riga))) / 100 _
                    * (100 - NTSCDec(IIf(oApp.oGvar.bCalcImponibProvvIgnoraScont3, 0, dScont3Riga))) / 100 _
                    * (100 - NTSCDec(IIf(oApp.oGvar.bCalcImponibProvvIgnoraScont4, 0, dScont4Riga))) / 100 _
                    * (100 - NTSCDec(IIf(oApp.oGvar.bCalcImponibProvvIgnoraScont5, 0, dScont5Riga))) / 100 _
                    * (100 - NTSCDec(IIf(oApp.oGvar.bCalcImponibProvvIgnoraScont6, 0, dScont6Riga))) / 100 _
                    * (100 - NTSCDec(IIf(oApp.oGvar.bCalcImponibProvvIgnoraScontp, 0, dScontpRiga))) / 100 _
                    - NTSCDec(IIf(oApp.oGvar.bCalcImponibProvvIgnoraScontv, 0, dScontvRiga)), oCldComm.TrovaNdec(0)) _
                    * (100 - NTSCDec(IIf(oApp.oGvar.bCalcImponibProvvIgnoraScont1Testa, 0, dScont1))) / 100 _
                    * (100 - NTSCDec(IIf(oApp.oGvar.bCalcImponibProvvIgnoraScont2Testa, 0, dScont2))) / 100 _
                    * (100 - NTSCDec(IIf(oApp.oGvar.bCalcImponibProvvIgnoraScontoPagam, 0, dScoPag))) / 100, oCldComm.TrovaNdec(0))
              End If
              ' Commission values are summed for every non-X row, whether or not a base was
              ' computed above.
              dTotprov = dTotprov + dProvv
              dTotprov2 = dTotprov2 + dProvv2

              If oPar.strNomProg = "BSPABOLL" Then
                ' importo riga pn
                dImpriga = dValore
              Else
                ' A currency document prices the row from PREZVALC and rounds to that currency's
                ' decimals.
                If nValuta <> 0 Then
                  dImpriga = ArrDbl(dPrezValc * dQuant / dPerQta _
                      * (100 - dScont1Riga) / 100 * (100 - dScont2Riga) / 100 * (100 - dScont3Riga) / 100 _
                      * (100 - dScont4Riga) / 100 * (100 - dScont5Riga) / 100 * (100 - dScont6Riga) / 100 _
                      * (100 - dScontpRiga) / 100 - dScontvRiga, oCldComm.TrovaNdec(nValuta))
                Else
                  ' Example: price 100, quantity 2, PERQTA 1, discounts 10 and 5 and value
                  ' discount 1 give 200 * 0.90 * 0.95 - 1 = 170.
                  dImpriga = ArrDbl(dPrezzoUnita * dQuant / dPerQta _
                      * (100 - dScont1Riga) / 100 * (100 - dScont2Riga) / 100 * (100 - dScont3Riga) / 100 _
                      * (100 - dScont4Riga) / 100 * (100 - dScont5Riga) / 100 * (100 - dScont6Riga) / 100 _
                      * (100 - dScontpRiga) / 100 - dScontvRiga, oCldComm.TrovaNdec(0))
                End If
                ' With VAT-inclusive prices, the taxable amount is derived from PREZIVA by
                ' removing VAT at the code's rate, replacing the value computed above. For
                ' example, 122 at a rate of 22 gives 122 * 100 / 122 = 100.
                If bScorp Then
                  'importo iva inclusa
                  dImprigaCiva = ArrDbl(dPrezIva * dQuant / dPerQta _
                      * (100 - dScont1Riga) / 100 * (100 - dScont2Riga) / 100 * (100 - dScont3Riga) / 100 _
                      * (100 - dScont4Riga) / 100 * (100 - dScont5Riga) / 100 * (100 - dScont6Riga) / 100 _
                      * (100 - dScontpRiga) / 100 - dScontvRiga, oCldComm.TrovaNdec(0))
                  'importo scorporato iva
                  dImpriga = ArrDbl((dPrezIva * dQuant / dPerQta _
                      * (100 - dScont1Riga) / 100 * (100 - dScont2Riga) / 100 * (100 - dScont3Riga) / 100 _
                      * (100 - dScont4Riga) / 100 * (100 - dScont5Riga) / 100 * (100 - dScont6Riga) / 100 _
                      * (100 - dScontpRiga) / 100 - dScontvRiga) * 100 / (100 + AliquotaIva(nCodaliq)), oCldComm.TrovaNdec(0))
                End If
              End If

            Else

              ' Same as the quantity branch, with the parcel count as multiplier; for example,
              ' price 30 per parcel, 4 parcels and PERQTA 1 give 120 before discounts.
              If dProvv <> 0 OrElse dProvv2 <> 0 Then
                dImpProvv = dImpProvv + ArrDbl(ArrDbl(dPrezzoUnita * dColli / dPerQta _
                    * (100 - NTSCDec(IIf(oApp.oGvar.bCalcImponibProvvIgnoraScont1, 0, dScont1Riga))) / 100 _
                    * (100 - NTSCDec(IIf(oApp.oGvar.bCalcImponibProvvIgnoraScont2, 0, dScont2Riga))) / 100 _
                    * (100 - NTSCDec(IIf(oApp.oGvar.bCalcImponibProvvIgnoraScont3, 0, dScont3Riga))) / 100 _
                    * (100 - NTSCDec(IIf(oApp.oGvar.bCalcImponibProvvIgnoraScont4, 0, dScont4Riga))) / 100 _
                    * (100 - NTSCDec(IIf(oApp.oGvar.bCalcImponibProvvIgnoraScont5, 0, dScont5Riga))) / 100 _
                    * (100 - NTSCDec(IIf(oApp.oGvar.bCalcImponibProvvIgnoraScont6, 0, dScont6Riga))) / 100 _
                    * (100 - NTSCDec(IIf(oApp.oGvar.bCalcImponibProvvIgnoraScontp, 0, dScontpRiga))) / 100 _
                    - NTSCDec(IIf(oApp.oGvar.bCalcImponibProvvIgnoraScontv, 0, dScontvRiga)), oCldComm.TrovaNdec(0)) _
                    * (100 - NTSCDec(IIf(oApp.oGvar.bCalcImponibProvvIgnoraScont1Testa, 0, dScont1))) / 100 _
                    * (100 - NTSCDec(IIf(oApp.oGvar.bCalcImponibProvvIgnoraScont2Testa, 0, dScont2))) / 100 _
                    * (100 - NTSCDec(IIf(oApp.oGvar.bCalcImponibProvvIgnoraScontoPagam, 0, dScoPag))) / 100, oCldComm.TrovaNdec(0))
              End If
              dTotprov = dTotprov + dProvv
              dTotprov2 = dTotprov2 + dProvv2

              If oPar.strNomProg = "BSPABOLL" Then
                dImpriga = dValore
              Else
                If nValuta <> 0 Then
                  dImpriga = ArrDbl(dPrezValc * dColli / dPerQta _
                      * (100 - dScont1Riga) / 100 * (100 - dScont2Riga) / 100 * (100 - dScont3Riga) / 100 _
                      * (100 - dScont4Riga) / 100 * (100 - dScont5Riga) / 100 * (100 - dScont6Riga) / 100 _
                      * (100 - dScontpRiga) / 100 - dScontvRiga, oCldComm.TrovaNdec(nValuta))
                Else
                  dImpriga = ArrDbl(dPrezzoUnita * dColli / dPerQta _
                      * (100 - dScont1Riga) / 100 * (100 - dScont2Riga) / 100 * (100 - dScont3Riga) / 100 _
                      * (100 - dScont4Riga) / 100 * (100 - dScont5Riga) / 100 * (100 - dScont6Riga) / 100 _
                      * (100 - dScontpRiga) / 100 - dScontvRiga, oCldComm.TrovaNdec(0))
                End If
                If bScorp Then
                  'importo iva inclusa
                  dImprigaCiva = ArrDbl(dPrezIva * dColli / dPerQta _
                      * (100 - dScont1Riga) / 100 * (100 - dScont2Riga) / 100 * (100 - dScont3Riga) / 100 _
                      * (100 - dScont4Riga) / 100 * (100 - dScont5Riga) / 100 * (100 - dScont6Riga) / 100 _
                      * (100 - dScontpRiga) / 100 - dScontvRiga, oCldComm.TrovaNdec(0))
                  'importo scorporato iva
                  dImpriga = ArrDbl((dPrezIva * dColli / dPerQta _
                      * (100 - dScont1Riga) / 100 * (100 - dScont2Riga) / 100 * (100 - dScont3Riga) / 100 _
                      * (100 - dScont4Riga) / 100 * (100 - dScont5Riga) / 100 * (100 - dScont6Riga) / 100 _
                      * (100 - dScontpRiga) / 100 - dScontvRiga) * 100 / (100 + AliquotaIva(nCodaliq)), oCldComm.TrovaNdec(0))
                End If
              End If
            End If


            ' Currency documents keep two values per row. dValorev is the currency amount after
            ' header discounts, and dValore is converted from it by ConvImpValuta using the
            ' document date and exchange rate.
            If nValuta <> 0 Then
              'importo valuta
              oTestata.dTotlordov = ArrDbl(oTestata.dTotlordov + dImpriga, oCldComm.TrovaNdec(nValuta))
              ' Rows whose code starts with CONAI in any letter case, or whose ACNUM is above 0,
              ' take no header or payment discount.
              If UCase(Left(strCodArt, 5)) = "CONAI" OrElse lAcnum > 0 Then
                oCorpo(lRighVend).dValorev = dImpriga
              Else
                ' Example: 170 with header discounts 10 and 0 and payment discount 0 gives 170 *
                ' 0.90 = 153.
                oCorpo(lRighVend).dValorev = ArrDbl(dImpriga * (100 - dScont1) / 100 _
                                                    * (100 - dScont2) / 100 _
                                                    * (100 - dScoPag) / 100, oCldComm.TrovaNdec(nValuta))
              End If
              oTestata.dTotmercev = ArrDbl(oTestata.dTotmercev + oCorpo(lRighVend).dValorev, oCldComm.TrovaNdec(nValuta))
              oCorpo(lRighVend).dValore = oCldComm.ConvImpValuta(strDitta, False, oCorpo(lRighVend).dValorev, nValuta, dtDatDoc, dCambio, bErr)
              oTestata.dTotimporighe = ArrDbl(oTestata.dTotimporighe + oCorpo(lRighVend).dValore, oCldComm.TrovaNdec(0))
            Else
              'importi lordi
              oTestata.dTotlordo = ArrDbl(oTestata.dTotlordo + dImpriga, oCldComm.TrovaNdec(0))

              If UCase(Left(strCodArt, 5)) = "CONAI" OrElse lAcnum > 0 Then
                oCorpo(lRighVend).dValore = dImpriga
              Else
                ' BSPABOLL rows keep the ec_valore amount unchanged.
                If oPar.strNomProg = "BSPABOLL" Then
                  oCorpo(lRighVend).dValore = dImpriga
                Else
                  oCorpo(lRighVend).dValore = ArrDbl(dImpriga * (100 - dScont1) / 100 _
                                                     * (100 - dScont2) / 100 _
                                                     * (100 - dScoPag) / 100, oCldComm.TrovaNdec(0))
                End If
              End If
              'importo lordo
              oTestata.dTotMerce = ArrDbl(oTestata.dTotMerce + oCorpo(lRighVend).dValore, oCldComm.TrovaNdec(0))
              ' In base currency, dTotMerce and dTotimporighe receive the same row value. In
              ' currency, dTotmercev gets the currency amount and dTotimporighe the converted one.
              oTestata.dTotimporighe = ArrDbl(oTestata.dTotimporighe + oCorpo(lRighVend).dValore, oCldComm.TrovaNdec(0))

              ' iva inclusa
              If bScorp Then
                ' With VAT-inclusive prices, parallel gross and net totals are kept with VAT
                ' included; the net one feeds the closing ScorporaIva pass through the VAT slots.
                oTestata.dTotlordociva = ArrDbl(oTestata.dTotlordociva + dImprigaCiva, oCldComm.TrovaNdec(0))
                If UCase(Left(strCodArt, 5)) = "CONAI" OrElse lAcnum > 0 Then
                  dImponibciva = dImprigaCiva
                Else
                  dImponibciva = ArrDbl(dImprigaCiva * (100 - dScont1) / 100 _
                                        * (100 - dScont2) / 100 _
                                        * (100 - dScoPag) / 100, oCldComm.TrovaNdec(0))
                End If
                oTestata.dTotmerceciva = ArrDbl(oTestata.dTotmerceciva + dImponibciva, oCldComm.TrovaNdec(0))
              End If
            End If

            ' C rows go to dEdTotaccscal when ACNUM is set and to dEdCompens otherwise, and N rows
            ' go to dEdNonsogg. The row's TABVPAR entry then decides, through its S flags, which
            ' retention bases include the amount.
            If oPar.strNomProg = "BSPABOLL" Then
              Select Case strTiporiga
                Case "C"
                  If lAcnum <> 0 Then
                    oTestata.dEdTotaccscal = oTestata.dEdTotaccscal + dImpriga
                  Else
                    oTestata.dEdCompens = oTestata.dEdCompens + dImpriga
                  End If
                Case "N"
                  oTestata.dEdNonsogg = oTestata.dEdNonsogg + dImpriga
              End Select
              oCldComm.ValCodiceDb(strCodvpar, strDitta, "TABVPAR", "S", "", dttTab, "", "", "")
              If dttTab.Rows.Count > 0 Then
                If NTSCStr(dttTab.Rows(0).Item("tb_apprit")) = "S" Then
                  oTestata.dBaseRit = oTestata.dBaseRit + dImpriga
                End If
                If NTSCStr(dttTab.Rows(0).Item("tb_appcascom")) = "S" Then
                  oTestata.dBaseCascom = oTestata.dBaseCascom + dImpriga
                End If
                If NTSCStr(dttTab.Rows(0).Item("tb_appspegen")) = "S" Then
                  oTestata.dBaseSpegen = oTestata.dBaseSpegen + dImpriga
                End If
              End If
              ' dttTab is shared with the payment-table lookups, so it is cleared after every use
              ' before the next lookup fills it.
              dttTab.Clear()
            End If

            If strStaSino = "M" OrElse strStaSino = "O" OrElse _
            strStaSino = "P" Then  '  omaggi

              If nValuta <> 0 Then
                If strStaSino = "P" Then
                  ' P gifts are passed to CastellettoIvaOmaggiP1 with the row's VAT code and
                  ' value. M and O gifts only add to the gift total, which is posted to oTestata
                  ' after the loop.
                  CastellettoIvaOmaggiP1(nCodaliq, oCorpo(lRighVend).dValorev, dImponibciva)
                Else
                  dTotomagv = ArrDbl(dTotomagv + oCorpo(lRighVend).dValorev, oCldComm.TrovaNdec(nValuta))
                End If
              Else
                If strStaSino = "P" Then
                  CastellettoIvaOmaggiP1(nCodaliq, oCorpo(lRighVend).dValore, dImponibciva)
                Else
                  dTotomag = ArrDbl(dTotomag + oCorpo(lRighVend).dValore, oCldComm.TrovaNdec(0))
                End If
              End If

            End If

            ' The VAT and contra-account summaries are built only when they were not loaded from
            ' the header and the row has a VAT code; a code of 0 leaves the row out of both.
            If Not oPar.bSbloccaIva Then
              If nCodaliq <> 0 Then
                ' The search runs to index 8 so it can detect a full summary. Reaching 8 means all
                ' slots hold other codes, so the user is notified and the method returns False
                ' with the totals only partly summed.
                For i = 0 To 8
                  If i = 8 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791221379531250, "Sono gestibili al massimo 8 diverse aliquote IVA per documento.")))
                    Return False
                  End If
                  ' The first slot that already holds this code or is still 0 is used. Because
                  ' slots fill from index 0 with no gaps, the first 0 marks the end of the
                  ' summary, which the loop further down relies on.
                  If oTestata.nCodiva(i) = nCodaliq OrElse oTestata.nCodiva(i) = 0 Then
                    oTestata.nCodiva(i) = nCodaliq
                    ' Currency rows add dValorev to the currency column only. Base rows add
                    ' dValore and, with VAT-inclusive prices, the VAT-inclusive amount as well.
                    If nValuta <> 0 Then
                      oTestata.dImponibv(i) = _
                        ArrDbl(oTestata.dImponibv(i) + oCorpo(lRighVend).dValorev, oCldComm.TrovaNdec(nValuta))
                    Else
                      oTestata.dImponib(i) = _
                        ArrDbl(oTestata.dImponib(i) + oCorpo(lRighVend).dValore, oCldComm.TrovaNdec(0))

                      If bScorp Then
                        oTestata.dImponibciva(i) = _
                          ArrDbl(oTestata.dImponibciva(i) + dImponibciva, oCldComm.TrovaNdec(0))
                      End If
                    End If
                    Exit For
                  End If
                Next
                ' Contra accounts follow the same first-match-or-empty rule with 20 slots. On
                ' overflow, -1 is written at index 20, so nCcontr needs at least 21 elements.
                If nContrp <> 0 Then
                  For i = 0 To 20
                    If i = 20 Then
                      ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791221379687500, "Sono gestibili al massimo 20 diverse contropartite per documento.")))
                      oTestata.nCcontr(20) = -1
                      Return False
                    End If
                    If oTestata.nCcontr(i) = nContrp OrElse oTestata.nCcontr(i) = 0 Then
                      oTestata.nCcontr(i) = nContrp
                      If nValuta <> 0 Then
                        oTestata.dImpcontv(i) = ArrDbl(oTestata.dImpcontv(i) + oCorpo(lRighVend).dValorev, oCldComm.TrovaNdec(nValuta))
                      Else
                        oTestata.dImpocont(i) = ArrDbl(oTestata.dImpocont(i) + oCorpo(lRighVend).dValore, oCldComm.TrovaNdec(0))
                      End If
                      Exit For
                    End If
                  Next
                End If
              End If
            End If
          End If
        End With
      Next
      'FINE GESTIONE CORPO
      DeterminaIvaSpeseIncasso(dttCorpo, oPar.strNomProg)
      '----------------------------------------------------------'
      '                 FINE CICLO SUI RIEPILOGHI
      '----------------------------------------------------------
      If Not oPar.bNonCalcolaProvvig Then
        ' Runs after DeterminaIvaSpeseIncasso has seen all rows. The commission base and
        ' commission values summed in this call are added onto oTestata unless commission
        ' calculation is disabled.
        oTestata.dImpprov = oTestata.dImpprov + dImpProvv        '  imponibile provvigioni
        oTestata.dTotprov = oTestata.dTotprov + dTotprov
        oTestata.dTotprov2 = oTestata.dTotprov2 + dTotprov2
      End If
      ' Includes the quantities of X rows, since they are counted before the row is skipped.
      oTestata.dTotquant = oTestata.dTotquant + dTotQuant         '  Accumulatore totale quantita 
      If Not (oPar.bSbloccaIva) Then
        ' Row gift totals are added only when the gifts were not loaded from the header; in both
        ' cases the Local copies end up equal to oTestata.
        oTestata.dTotomag = ArrDbl(oTestata.dTotomag + dTotomag, oCldComm.TrovaNdec(0))
        oTestata.dTotomagv = ArrDbl(oTestata.dTotomagv + dTotomagv, oCldComm.TrovaNdec(nValuta))
        dTotomagLocal = oTestata.dTotomag
        dTotomagvLocal = oTestata.dTotomagv
      End If
      ' Equivalent to bNew Or bCalcolaColliPesiSuDocAperti. New documents, and open ones with
      ' recalculation, add the computed totals onto the values prepared in the header step; for
      ' example, a stored 12 parcels reset to 0 plus 15 counted gives 15.
      If oPar.bNew OrElse (Not oPar.bNew AndAlso oPar.bCalcolaColliPesiSuDocAperti) Then
        If oPar.bCalcolaColli Then oTestata.dTotcoll = oTestata.dTotcoll + dTotColli
        If oPar.bCalcolaPesoLordo Then oTestata.dPeso = oTestata.dPeso + dTotPesi
        If oPar.bCalcolaPesoNetto Then oTestata.dPesonetto = oTestata.dPesonetto + dTotPesiN
      End If

      ' With VAT-inclusive prices, dTotMerce is rebuilt from each used VAT slot's inclusive amount
      ' after ScorporaIva, stopping at the first empty code. The net total thus follows the VAT
      ' summary rather than the sum of rounded rows.
      If bScorp Then

        oTestata.dTotMerce = 0
        For i = 0 To 8
          If oTestata.nCodiva(i) = 0 Then Exit For
          Calco = ScorporaIva(oTestata.dImponibciva(i), oTestata.nCodiva(i), Imposta)

          oTestata.dTotMerce = ArrDbl(oTestata.dTotMerce + Calco, oCldComm.TrovaNdec(0))
        Next i

        ' Without header or payment discounts the gross and net goods totals coincide, so
        ' dTotlordo takes the rebuilt value.
        If dScont1 = 0 AndAlso dScont2 = 0 AndAlso dScoPag = 0 Then
          oTestata.dTotlordo = oTestata.dTotMerce
        End If
      End If

      ' The Return False paths above exit before DeterminaIvaSpeseIncasso and these closing
      ' totals.
      Return True

    Catch ex As Exception
      ' Every exception, including the one raised for an unhandled program name, is wrapped by
      ' GestError into a new NTSException.
      Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
    End Try

  End Function
#End Region

End Class
