' Computes the due dates and amounts of a payment's installments for a document total, from the
' payment-terms row that `nCodpaga` selects in the company schema. When `lConto` is set, the
' account's own excluded months and fixed day can override the ones in that row. The caller passes
' arrays with room for at least 60 entries. They are cleared, then filled from index 1, and the
' function returns how many installments it produced, or 0 for an unknown code. Two paths build
' the installments: an even split with day offsets from a start date, or up to six table-defined
' installments, each with its own percentage, base and offset. Both paths feed a shared tail that
' drops zero-amount installments, clamps dates to an optional ceiling and moves dates out of
' excluded months.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports SytaVan.CLN__STD
Imports SytaVan.CLN__CFG
Imports SytaVan.CLE__CLDP

Partial Public Class CLELBMENU
    Inherits CLE__BASN
    '
    '
    
    Public Overridable Function CalcolaScad(ByVal strDitta As String, ByVal nCodpaga As Integer, ByVal strDatrif As String, ByVal dTotfat As Decimal, ByVal dTotfatval As Decimal, ByVal dIva As Decimal, ByVal dIvaval As Decimal, ByVal dSpese As Decimal, ByVal dSpeseval As Decimal, ByRef strDatsca() As String, ByRef dImpsca() As Decimal, ByRef dImpscaval() As Decimal, ByRef nTiporata() As Integer, ByRef strErr As String, Optional ByVal nCodvalu As Integer = 99, Optional ByVal lConto As Integer = 0) As Integer
        Dim dttPaga As DataTable
        'Valuta di conversione
        Dim nFlValuta As Integer
        ' Numero di cifre decimali
        Dim nDecorPaga As Integer, nDecValRec As Integer
        ' Running sums of the amounts already assigned, in base amounts and in currency amounts.
        ' The last installment takes the difference from the totals, so the parts always add up
        ' exactly.
        Dim dImpAcc1 As Decimal, dImpAcc2 As Decimal
        Dim bFineMese As Boolean, bInvertiFM As Boolean
        ' nGgIniz is the offset in days to the first installment, nGioPeri the gap between later
        ' ones, and nGioPeri2 the offset to the second.
        Dim nNumRate As Integer, nGgIniz As Integer, nGioPeri As Integer, nGioPeri2 As Integer
        ' nGiorni holds the per-installment day offsets for the table path. Like the other
        ' six-entry arrays here, only indices 1 to 6 are used.
        Dim nGiorni(6) As Integer, nGiornoFis As Integer, nGiornoFissa As Integer, nMeseEsc1 As Integer, nMeseEsc2 As Integer
        Dim nTipoPaga As Integer
        Dim nIndice1 As Integer, nIndice2 As Integer ' Indici di ciclo
        Dim nResto As Integer, nResto2 As Integer, nResto3 As Integer
        Dim nIntMese As Integer, nIntMese2 As Integer, nIntMese3 As Integer, nIntMeseFis As Integer
        Dim nDecValRif As Integer
        ' Residuals of the totals, used only by installments whose base is "R" in the table path.
        Dim dTotfatResiduo As Decimal, dTotfatvalResiduo As Decimal
        Dim strDatsca2 As String
        Dim nRataTipp(6) As Integer
        Dim dRataQuota(6) As Decimal
        Dim strRataBase(6) As String
        Dim dttAnag As System.Data.DataTable
        Dim nTipportMese As Integer
        dttAnag = New DataTable
        dttPaga = New DataTable
        Dim dImpPrimaRata As Decimal, dImpPrimaRataval As Decimal
        dTotfatResiduo = 0
        dTotfatvalResiduo = 0
        '
        ''' <summary><para>Calcola la struttura del pagamento in base alle informazioni in tabella dei pagamenti riferita alla chiave nCodpaga
        '''  Ritorna il numero di scadenze generate e parametrizza un vettore con le date di scadenza(strDatsca()) e un vettore con gli importi delle scadenze(dImpsca())</para>
        ''' <para>Input: azienda,struttura del pagamento non risolta,data inizio di calcolo,importo totale dell'effetto,valuta di valorizzazione,numero di cifre decimali</para>
        ''' <para>Output: struttura del pagamento risolta (strDatsca,dImpsca)</para>
        ''' </summary>'
        Dim strGioPeri As String
        Dim bGioPeriFineMese As Boolean
        Dim strTipo As String
        Dim strCalVal As String
        Dim strDatscaFis As String
        Dim strTipoMese As String
        strTipo = ""
        strDatsca2 = ""
        bFineMese = False
        Try
            '   Inizializzazione vettore strDatsca
            strErr = ""
            'Valuta
            nFlValuta = nCodvalu
            ' A currency code of 0 is treated the same as 99.
            If nFlValuta = 0 Then nFlValuta = 99 'default lira
            'Decimali di stampa
            nDecValRif = 2
            ' nDecValRec sets the decimals for the currency amounts: 0 for code 100, otherwise 2.
            ' Base amounts always use the 2 decimals in nDecValRif.
            Select Case nFlValuta
                Case Is = 99
                    nDecValRec = 2
                Case 100
                    nDecValRec = 0
                Case Else
                    nDecValRec = 2
            End Select
            ' Rate a 0
            Dim nPrimaRata As Integer
            dImpAcc1 = 0
            dImpAcc2 = 0
            ' Clears indices 1 to 60, so every output array needs an upper bound of at least 60.
            ' Index 0 is never touched.
            For nIndice1 = 1 To 60
                strDatsca(nIndice1) = ""
                dImpsca(nIndice1) = 0
                dImpscaval(nIndice1) = 0
                nTiporata(nIndice1) = 0
            Next
            '
            ' Lettura tabella pagamenti - prima lettura nello schema azienda DITTA
            Call oCldComm.ValCodiceDb(nCodpaga.ToString, strDitta, "TABPAGA", "N", "", dttPaga, "", "", "")
            '
            ' Caso di codice pagamento errato
            If dttPaga.Rows.Count = 0 Then
                dttPaga.Clear()
                ' With no matching row, the outputs stay cleared and the count is 0.
                CalcolaScad = 0
                Exit Function
            End If

            'Mod: 10/12/1997
            nTipoPaga = NTSCInt(dttPaga.Rows(0).Item("tb_tippaga"))
            nNumRate = NTSCInt(dttPaga.Rows(0).Item("tb_numrate"))
            nGgIniz = NTSCInt(dttPaga.Rows(0).Item("tb_gioiniz"))
            nGioPeri = NTSCInt(dttPaga.Rows(0).Item("tb_gioperi"))
            ' nPrimaRata selects how the first installment's amount is built in the even-split
            ' path.
            nPrimaRata = NTSCInt(dttPaga.Rows(0).Item("tb_prirata"))
            '
            ' Tipo decorrenza del pagamento
            nDecorPaga = NTSCInt(dttPaga.Rows(0).Item("tb_decpaga"))
            nGiornoFis = NTSCInt(dttPaga.Rows(0).Item("tb_giofiss"))
            'Test: 10-01-98
            nMeseEsc1 = NTSCInt(dttPaga.Rows(0).Item("tb_mesees1"))
            nMeseEsc2 = NTSCInt(dttPaga.Rows(0).Item("tb_mesees2"))
            '16/01/98
            strTipoMese = "N"
            nGioPeri2 = 0
            strTipoMese = dttPaga.Rows(0).Item("tb_shiftm").ToString
            nGioPeri2 = NTSCInt(dttPaga.Rows(0).Item("tb_gioiniz2"))
            ' The second installment's offset defaults to first offset plus period, e.g. 30 + 30 =
            ' 60 days.
            If nGioPeri2 = 0 Then nGioPeri2 = nGgIniz + nGioPeri
            ' Only "N" runs the even-split path below. The per-installment arrays are loaded only
            ' for "S", and any value other than "N" takes the table path.
            strCalVal = dttPaga.Rows(0).Item("tb_flcondp").ToString
            '
            ' Pagamento diverso
            If strCalVal = "S" Then
                nRataTipp(1) = NTSCInt(dttPaga.Rows(0).Item("tb_tipp_1"))
                nRataTipp(2) = NTSCInt(dttPaga.Rows(0).Item("tb_tipp_2"))
                nRataTipp(3) = NTSCInt(dttPaga.Rows(0).Item("tb_tipp_3"))
                nRataTipp(4) = NTSCInt(dttPaga.Rows(0).Item("tb_tipp_4"))
                nRataTipp(5) = NTSCInt(dttPaga.Rows(0).Item("tb_tipp_5"))
                nRataTipp(6) = NTSCInt(dttPaga.Rows(0).Item("tb_tipp_6"))
                '
                dRataQuota(1) = NTSCDec(dttPaga.Rows(0).Item("tb_quota_1"))
                dRataQuota(2) = NTSCDec(dttPaga.Rows(0).Item("tb_quota_2"))
                dRataQuota(3) = NTSCDec(dttPaga.Rows(0).Item("tb_quota_3"))
                dRataQuota(4) = NTSCDec(dttPaga.Rows(0).Item("tb_quota_4"))
                dRataQuota(5) = NTSCDec(dttPaga.Rows(0).Item("tb_quota_5"))
                dRataQuota(6) = NTSCDec(dttPaga.Rows(0).Item("tb_quota_6"))
                '
                nGiorni(1) = NTSCInt(dttPaga.Rows(0).Item("tb_giorni_1"))
                nGiorni(2) = NTSCInt(dttPaga.Rows(0).Item("tb_giorni_2"))
                nGiorni(3) = NTSCInt(dttPaga.Rows(0).Item("tb_giorni_3"))
                nGiorni(4) = NTSCInt(dttPaga.Rows(0).Item("tb_giorni_4"))
                nGiorni(5) = NTSCInt(dttPaga.Rows(0).Item("tb_giorni_5"))
                nGiorni(6) = NTSCInt(dttPaga.Rows(0).Item("tb_giorni_6"))
                '
                strRataBase(1) = dttPaga.Rows(0).Item("tb_base_1").ToString
                strRataBase(2) = dttPaga.Rows(0).Item("tb_base_2").ToString
                strRataBase(3) = dttPaga.Rows(0).Item("tb_base_3").ToString
                strRataBase(4) = dttPaga.Rows(0).Item("tb_base_4").ToString
                strRataBase(5) = dttPaga.Rows(0).Item("tb_base_5").ToString
                strRataBase(6) = dttPaga.Rows(0).Item("tb_base_6").ToString
            End If
            'lettura Fissa decorrenza in base a anagrafica del cliente/fornitore se specificato
            If lConto <> 0 Then
                Call oCldComm.ValCodiceDb(lConto.ToString, strDitta, "ANAGRA", "N", "", dttAnag, "", "", "")
                If dttAnag.Rows.Count > 0 Then
                    If NTSCInt(dttAnag.Rows(0).Item("an_mesees1")) <> 0 Then
                        nMeseEsc1 = NTSCInt(dttAnag.Rows(0).Item("an_mesees1"))
                        nMeseEsc2 = NTSCInt(dttAnag.Rows(0).Item("an_mesees2"))
                    End If
                    If NTSCInt(dttAnag.Rows(0).Item("an_giofiss")) <> 0 Then
                        nGiornoFis = NTSCInt(dttAnag.Rows(0).Item("an_giofiss"))
                    End If
                End If
                dttAnag.Clear()
            End If
            '
            ' Numero di rate
            nTipportMese = nNumRate
            '
            ' - Data di inizio scadenze effetti
            strGioPeri = strDatrif
            ' Per il calcolo, parto sempre da Fine Mese controllando che i giorni siano 30*nTerm
            bInvertiFM = False
            '
            If nTipportMese = 1 And nDecorPaga = 2 And (nGgIniz Mod 30) <> 0 And strCalVal = "N" Then ' Pagam a cavallo mese
                bInvertiFM = CBool(oCldComm.GetSettingBusDitt(strDitta, "OPZIONI", ".", ".", "InvertiFMmonorata", "0", " ", "0")) ' x scadenziario
                ' Skips the month-end move of the start date. bInvertiFM can only be True from
                ' this branch.
                If bInvertiFM Then GoTo ImpostaP
            End If
            ' Decorrenza type 2 moves the start to the end of its month, e.g. 10/03 becomes 31/03.
            If nDecorPaga = 2 Then ' Fine Mese
                strGioPeri = FineMese(strGioPeri)
            End If
ImpostaP:
            ' Type 6 replaces the start with a fixed date from the table. The exception thrown
            ' when that date is blank is rewrapped by the Catch at the end.
            If nDecorPaga = 6 Then
                'data inizio calcolo riferita a data fissa ma tipo decorrenza diverso da fissa
                If dttPaga.Rows(0).Item("tb_datafdec").ToString = "" Then
                    Throw New NTSException("Attenzione: manca data fissa decorrenza su pagamento " & nCodpaga)
                End If
                strGioPeri = dttPaga.Rows(0).Item("tb_datafdec").ToString
            End If
            'Mod 30/01/97 - Rel. 3.02
            strTipo = NTSCStr(dttPaga.Rows(0).Item("tb_ggcalend")).Trim
            ' The optional ceiling is the end of the start month plus 30 ("A") or 60 ("B") days,
            ' e.g. start in March gives 31/03 + 30 = 30/04.
            If strTipo = "A" Then
                strDatsca2 = DateAdd("d", 30.0#, FineMese(strGioPeri)).ToShortDateString
            End If
            If strTipo = "B" Then
                strDatsca2 = DateAdd("d", 60.0#, FineMese(strGioPeri)).ToShortDateString
            End If
            dttPaga.Clear()
            ' The fixed day is split into whole 30-day months and leftover days, e.g. 40 gives 1
            ' month and 10 days.
            nIntMeseFis = NTSCInt(Fix(nGiornoFis / 30))
            nGiornoFissa = nGiornoFis - (nIntMeseFis * 30)
            '
            If strCalVal = "N" Then
                ' Each offset is applied as whole months plus leftover days rather than as raw
                ' days. For example, 45 gives 1 month and 15 days.
                nIntMese = NTSCInt(Fix(nGgIniz / 30))
                nResto = nGgIniz - (nIntMese * 30)
                nIntMese2 = NTSCInt(Fix(nGioPeri2 / 30))
                nResto2 = nGioPeri2 - (nIntMese2 * 30)
                nIntMese3 = NTSCInt(Fix(nGioPeri / 30))
                nResto3 = nGioPeri - (nIntMese3 * 30)
                For nIndice1 = 1 To nTipportMese
                    nTiporata(nIndice1) = nTipoPaga
                    If nIndice1 = 1 Then
                        ' When the start is a month end, the shifted date is pushed to month end
                        ' before the days are added. Example: 30/04 plus one month is 30/05, which
                        ' becomes 31/05.
                        strDatsca(nIndice1) = DateAdd("m", nIntMese, strGioPeri).ToShortDateString
                        If EstFineMese(strGioPeri) Then
                            strDatsca(nIndice1) = FineMese(strDatsca(nIndice1))
                        End If
                        strDatsca(nIndice1) = DateAdd("d", nResto, strDatsca(nIndice1)).ToShortDateString
                        'Storico 10/02/99
                        If nDecorPaga = 5 Then
                            strGioPeri = FineMese(strGioPeri)
                        End If
                        'Storico 10/02/99
                        If bInvertiFM Then
                            strDatsca(nIndice1) = FineMese(strDatsca(nIndice1))
                        End If
                    ElseIf nIndice1 = 2 Then
                        strDatsca(nIndice1) = DateAdd("m", nIntMese2, strGioPeri).ToShortDateString
                        If EstFineMese(strGioPeri) Then
                            strDatsca(nIndice1) = FineMese(strDatsca(nIndice1))
                        End If
                        strDatsca(nIndice1) = DateAdd("d", nResto2, strDatsca(nIndice1)).ToShortDateString
                    Else
                        ' Installments from the third on add the period's months and days once for
                        ' each step beyond the second. Example with offsets 30/30: the third is 3
                        ' months out, the fourth 4.
                        strDatsca(nIndice1) = DateAdd("m", nIntMese2 + (nIntMese3 * (nIndice1 - 2)), strGioPeri).ToShortDateString
                        If EstFineMese(strGioPeri) Then
                            strDatsca(nIndice1) = FineMese(strDatsca(nIndice1))
                        End If
                        strDatsca(nIndice1) = DateAdd("d", nResto2 + (nResto3 * (nIndice1 - 2)), strDatsca(nIndice1)).ToShortDateString
                    End If
                    ' -- Gestione giorno fisso
                    If DatePart("m", strDatsca(nIndice1)) = nMeseEsc1 _
                    Or DatePart("m", strDatsca(nIndice1)) = nMeseEsc2 Then
                        ' A date that falls in an excluded month moves to the end of that month,
                        ' plus the fixed day's months and days. Example: 15/08 with August
                        ' excluded and fixed day 10 gives 31/08 + 10 = 10/09.
                        strDatscaFis = strDatsca(nIndice1)
                        strDatsca(nIndice1) = DateAdd("m", nIntMeseFis, FineMese(strDatsca(nIndice1))).ToShortDateString
                        strDatsca(nIndice1) = DateAdd("d", nGiornoFissa, strDatsca(nIndice1)).ToShortDateString
                        'Fine mese per Shift=Si
                        If strTipoMese = "S" Then
                            ' In shift mode the start date also advances a month, keeping month
                            ' end if it had it, so every following installment moves forward too.
                            If EstFineMese(strGioPeri) Then
                                bGioPeriFineMese = True
                            Else
                                bGioPeriFineMese = False
                            End If
                            strGioPeri = DateAdd("m", 1.0#, strGioPeri).ToShortDateString
                            If bGioPeriFineMese Then strGioPeri = FineMese(strGioPeri)
                            If EstFineMese(strDatscaFis) Then
                                ' With a fixed day that is a whole number of months, a date that
                                ' was a month end stays one. Example: 30/09 plus one month is
                                ' 30/10, which becomes 31/10.
                                If nGiornoFissa = 0 And nIntMeseFis > 0 Then
                                    strDatsca(nIndice1) = FineMese(strDatsca(nIndice1))
                                End If
                            End If
                        ElseIf EstFineMese(strDatscaFis) Then
                            If nGiornoFissa = 0 And nIntMeseFis > 0 Then
                                strDatsca(nIndice1) = FineMese(strDatsca(nIndice1))
                            End If
                        End If
                    End If

                    'Con l'ultima rata l'importo arrotondato potrebbe non essere corretto
                    'Quindi si calcola per differenza
                    '
                    ' Ultima rata: calcola per differenza
                    If nIndice1 = nTipportMese Then
                        ' The last installment absorbs any rounding. With a single installment it
                        ' receives the whole total.
                        dImpsca(nIndice1) = dTotfat - dImpAcc1 'nImportoAcc
                        dImpscaval(nIndice1) = dTotfatval - dImpAcc2
                    Else
                        If nIndice1 = 1 Then
                            ' A value outside 0–4 leaves the first amount at 0, and the removal
                            ' step below then drops that installment.
                            Select Case nPrimaRata
                                Case 0
                                    ' Example: a total of 100 over 3 installments gives 100/3
                                    ' here. The second takes (100 − first)/2, and the third takes
                                    ' what remains, so the sum is exactly 100.
                                    dImpsca(nIndice1) = ArrDbl(dTotfat / nTipportMese, nDecValRif)
                                    dImpscaval(nIndice1) = ArrDbl(dTotfatval / nTipportMese, nDecValRec)
                                Case 1
                                    dImpsca(nIndice1) = dIva                  'PrimaIva
                                    dImpscaval(nIndice1) = dIvaval            'PrimaIva
                                Case 2
                                    dImpsca(nIndice1) = dIva + dSpese
                                    dImpscaval(nIndice1) = dIvaval + dSpeseval
                                Case 3
                                    dImpsca(nIndice1) = ArrDbl((dTotfat - dIva) / nTipportMese, nDecValRif) + dIva
                                    dImpscaval(nIndice1) = ArrDbl((dTotfatval - dIvaval) / nTipportMese, nDecValRec) + dIvaval
                                Case 4
                                    dImpsca(nIndice1) = ArrDbl((dTotfat - dIva - dSpese) / nTipportMese, nDecValRif) + dIva + dSpese
                                    dImpscaval(nIndice1) = ArrDbl((dTotfatval - dIvaval - dSpeseval) / nTipportMese, nDecValRec) + dIvaval + dSpeseval
                            End Select
                            dImpAcc1 = dImpAcc1 + dImpsca(nIndice1)
                            dImpAcc2 = dImpAcc2 + dImpscaval(nIndice1)
                            dImpPrimaRata = dImpAcc1
                            dImpPrimaRataval = dImpAcc2
                        Else
                            ' Installments after the first share what is left after the first,
                            ' equally.
                            dImpsca(nIndice1) = ArrDbl((dTotfat - dImpPrimaRata) / (nTipportMese - 1), nDecValRif)
                            dImpscaval(nIndice1) = ArrDbl((dTotfatval - dImpPrimaRataval) / (nTipportMese - 1), nDecValRec)
                            dImpAcc1 = dImpAcc1 + dImpsca(nIndice1)
                            dImpAcc2 = dImpAcc2 + dImpscaval(nIndice1)
                        End If
                    End If
                    '---
                Next
            Else
                ' Ciclo per visualizzare inizialmente le rate prefissate e gestite dalla proc. inserimento scad..
                dTotfatResiduo = dTotfat
                dTotfatvalResiduo = dTotfatval
                '
                ' Accumulatori rate per calcolo percentuale
                For nIndice1 = 1 To nTipportMese
                    nTiporata(nIndice1) = nRataTipp(nIndice1)
                    ' A base with no matching case leaves that installment at 0.
                    Select Case strRataBase(nIndice1)
                        Case "T"    ' Su Totale
                            dImpsca(nIndice1) = ArrDbl(dTotfat * dRataQuota(nIndice1) / 100, nDecValRif)
                            dImpscaval(nIndice1) = ArrDbl(dTotfatval * dRataQuota(nIndice1) / 100, nDecValRec)
                        Case "I"    ' Su Imposta
                            dImpsca(nIndice1) = ArrDbl(dIva * dRataQuota(nIndice1) / 100, nDecValRif)
                            dImpscaval(nIndice1) = ArrDbl(dIvaval * dRataQuota(nIndice1) / 100, nDecValRec)
                        Case "S"    ' Su Imposta+Spese
                            dImpsca(nIndice1) = ArrDbl((dIva + dSpese) * dRataQuota(nIndice1) / 100, nDecValRif)
                            dImpscaval(nIndice1) = ArrDbl((dIvaval + dSpeseval) * dRataQuota(nIndice1) / 100, nDecValRec)
                        Case "M"    ' Su Merce
                            dImpsca(nIndice1) = ArrDbl((dTotfat - dIva - dSpese) * dRataQuota(nIndice1) / 100, nDecValRif)
                            dImpscaval(nIndice1) = ArrDbl((dTotfatval - dIvaval - dSpeseval) * dRataQuota(nIndice1) / 100, nDecValRec)
                        Case "N"    ' Su Netto
                            dImpsca(nIndice1) = ArrDbl((dTotfat - dIva) * dRataQuota(nIndice1) / 100, nDecValRif)
                            dImpscaval(nIndice1) = ArrDbl((dTotfatval - dIvaval) * dRataQuota(nIndice1) / 100, nDecValRec)
                        Case "R"    ' In percentuale sul restante
                            ' "R" uses the residual after the non-"R" installments only. Example
                            ' on 100: "T" 30% gives 30 and leaves 70, then two "R" 50%
                            ' installments give 35 each, for a sum of 100.
                            dImpsca(nIndice1) = ArrDbl(dTotfatResiduo * dRataQuota(nIndice1) / 100, nDecValRif)
                            dImpscaval(nIndice1) = ArrDbl(dTotfatvalResiduo * dRataQuota(nIndice1) / 100, nDecValRec)
                    End Select
                    dImpAcc1 = dImpAcc1 + dImpsca(nIndice1)
                    dImpAcc2 = dImpAcc2 + dImpscaval(nIndice1)
                    ' An "R" installment never reduces the residual, so consecutive "R" rows all
                    ' take their percentage of the same amount.
                    If strRataBase(nIndice1) <> "R" Then
                        dTotfatResiduo = dTotfatResiduo - dImpsca(nIndice1)
                        dTotfatvalResiduo = dTotfatvalResiduo - dImpscaval(nIndice1)
                    End If
                Next
                'Test: ora la percentuale la mette nell'ultima riga
                If Math.Abs(ArrDbl(dTotfat - dImpAcc1, nDecValRif)) > 0.02 Then
                    strErr = oApp.Tr(Me, 128073602372994978, "Calcolo scadenze: Attenzione! La differenza di inputazione alle rate (|" & ArrDbl(dTotfat - dImpAcc1, nDecValRif) & "|) è superiore a 0,02 euro: potrebbe essere male inserita la struttura del pagamento nella tabella dei pagamenti (Codice |" & nCodpaga & "|); controllare le rate e le scadenze calcolate.")
                End If
                ' Any leftover difference, warned about or not, goes onto the last installment.
                If Not dImpAcc1 = dTotfat Then
                    dImpsca(nTipportMese) = dImpsca(nTipportMese) + (dTotfat - dImpAcc1)
                End If
                If Not dImpAcc2 = dTotfatval Then
                    dImpscaval(nTipportMese) = dImpscaval(nTipportMese) + (dTotfatval - dImpAcc2)
                End If

                For nIndice1 = 1 To nTipportMese
                    ' Each table installment is offset independently from the current start date,
                    ' not chained to the previous one.
                    nIntMese3 = NTSCInt(Fix(nGiorni(nIndice1) / 30))
                    nResto3 = nGiorni(nIndice1) - (nIntMese3 * 30)
                    strDatsca(nIndice1) = DateAdd("m", nIntMese3, strGioPeri).ToShortDateString
                    If EstFineMese(strGioPeri) Then
                        strDatsca(nIndice1) = FineMese(strDatsca(nIndice1))
                    End If
                    strDatsca(nIndice1) = DateAdd("d", nResto3, strDatsca(nIndice1)).ToShortDateString
                    ' -- Gestione giorno fisso
                    If DatePart("m", strDatsca(nIndice1)) = nMeseEsc1 _
                    Or DatePart("m", strDatsca(nIndice1)) = nMeseEsc2 Then
                        ' Same excluded-month and shift handling as in the even-split path.
                        strDatscaFis = strDatsca(nIndice1)
                        strDatsca(nIndice1) = DateAdd("m", nIntMeseFis, FineMese(strDatsca(nIndice1))).ToShortDateString
                        strDatsca(nIndice1) = DateAdd("d", nGiornoFissa, strDatsca(nIndice1)).ToShortDateString
                        If strTipoMese = "S" Then
                            If EstFineMese(strGioPeri) Then
                                bGioPeriFineMese = True
                            Else
                                bGioPeriFineMese = False
                            End If
                            strGioPeri = DateAdd("m", 1.0#, strGioPeri).ToShortDateString

                            If bGioPeriFineMese Then strGioPeri = FineMese(strGioPeri)

                            If EstFineMese(strDatscaFis) Then
                                If nGiornoFissa = 0 And nIntMeseFis > 0 Then
                                    strDatsca(nIndice1) = FineMese(strDatsca(nIndice1))
                                End If
                            End If
                        ElseIf EstFineMese(strDatscaFis) Then
                            If nGiornoFissa = 0 And nIntMeseFis > 0 Then
                                strDatsca(nIndice1) = FineMese(strDatsca(nIndice1))
                            End If
                        End If
                    End If
                    '
                    If nIndice1 = 1 Then
                        'Fine mese per data decorrenza
                        If nDecorPaga = 5 Then
                            ' Type 5 again: the first date uses the raw start, and the later dates
                            ' use its month end.
                            strGioPeri = FineMese(strGioPeri)
                        End If
                    End If
                Next
            End If
            '
ContinuaPagam:
            ' Removes installments whose two amounts are both zero by shifting later entries down,
            ' clearing the last slot and restarting the scan. It runs only with more than one
            ' installment, so a lone zero installment is kept.
            If nTipportMese > 1 Then
                For nIndice1 = 1 To nTipportMese
                    If dImpsca(nIndice1) = 0 And dImpscaval(nIndice1) = 0 Then
                        For nIndice2 = nIndice1 To nTipportMese - 1
                            strDatsca(nIndice2) = strDatsca(nIndice2 + 1)
                            dImpsca(nIndice2) = dImpsca(nIndice2 + 1)
                            dImpscaval(nIndice2) = dImpscaval(nIndice2 + 1)
                            nTiporata(nIndice2) = nTiporata(nIndice2 + 1)
                        Next nIndice2
                        strDatsca(nTipportMese) = ""
                        dImpsca(nTipportMese) = 0
                        dImpscaval(nTipportMese) = 0
                        nTiporata(nTipportMese) = 0
                        nTipportMese = nTipportMese - 1
                        GoTo ContinuaPagam
                    End If
                Next nIndice1
            End If
            '
            ' -- Data riferita a fine mese --------------------------------------------------
            ' Modifica Fine Mese diventa valore massimo; se era presente una data fine mese
            ' ed accade che si finisce oltre fine mese, le date finiscono fine mese.
            If strDatsca2 <> "" Then
                ' Any date later than the ceiling is replaced by the ceiling itself.
                For nIndice1 = 1 To nTipportMese
                    If NTSCDate(strDatsca(nIndice1)) > NTSCDate(strDatsca2) Then
                        strDatsca(nIndice1) = strDatsca2
                    End If
                Next nIndice1
            End If
            ' Final pass, which stops at the first empty date. A date in an excluded month moves
            ' one month later, keeping month end if it had it. The second month is tested after
            ' the first, so with months 7 and 8 excluded a July date ends up in September.
            For nIndice1 = 1 To 60
                If strDatsca(nIndice1).Trim = "" Then Exit For
                bFineMese = False
                If strDatsca(nIndice1) = FineMese(strDatsca(nIndice1)) Then bFineMese = True
                If nMeseEsc1 <> 0 And NTSCDate(strDatsca(nIndice1)).Month = nMeseEsc1 Then
                    strDatsca(nIndice1) = NTSCStr(DateAdd(DateInterval.Month, 1, NTSCDate(strDatsca(nIndice1))))
                    If bFineMese Then
                        strDatsca(nIndice1) = FineMese(strDatsca(nIndice1))
                    End If
                End If
                If nMeseEsc2 <> 0 And NTSCDate(strDatsca(nIndice1)).Month = nMeseEsc2 Then
                    strDatsca(nIndice1) = NTSCStr(DateAdd(DateInterval.Month, 1, NTSCDate(strDatsca(nIndice1))))
                    If bFineMese Then
                        strDatsca(nIndice1) = FineMese(strDatsca(nIndice1))
                    End If
                End If
            Next nIndice1
            ' The returned count matches the number of filled entries after removals.
            CalcolaScad = nTipportMese
        Catch ex As Exception
            ' Every failure, including the missing fixed date, is rethrown as an NTSException
            ' built by GestError.
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        Finally
            ' The payment row is cleared on every exit path.
            dttPaga.Clear()
        End Try
    End Function
End Class
