' Computes a document's IVA-related totals and shares its state through the class fields oTestata,
' oCorpo, oPar, nValuta and bScorp. CalcolaDoc drives the main sequence: Calcola0, then Calcola1,
' then Calcola2. It then recomputes transport costs and stamp duty, rerunning Calcola2 from a
' saved snapshot whenever either changes, and can settle cash payments in full.
' DeterminaIvaSpeseIncasso picks the IVA code for collection expenses from the body rows.
' CastellettoIvaOmaggiP1 adds gift-item amounts into eight per-rate slots, and
' CastellettoIvaOmaggiP2 later turns those slots into tax and totals.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD

Partial Public Class CLELBMENU
    Inherits CLE__BASN

    '********************************
    '* DICHIARAZIONE VARIABILI
    '********************************

    Public Overridable Sub DeterminaIvaSpeseIncasso(ByVal dttCorpo As DataTable, _
                                                    ByVal strProgramma As String)
        Dim oGroupBy As New CLEGROUPBY()
        Dim strGroupBy As String
        Dim strCampiG As String
        Dim dttImporto As New DataTable
        Dim dtrCurrent As DataRow

        Try

            'verifica se il gestionale è configurato per calcolare l'iva delle spese di incasso 
            'in base alla legge 448/2005
            If Not oApp.oGvar.bIvaSpeseIncassoDaImponibMaggiore Then
                Exit Sub
            End If

            If dttCorpo.Rows.Count = 0 Then
                Exit Sub
            End If

            ' The program name selects the body column names. Each choice aliases its columns to
            ' CODIVA and IMPONIBILE, so the loop below reads the same names. An unlisted program
            ' exits without touching nIvaSpeseIncasso.
            Select Case strProgramma
                'IN DTTRUOLI LE RIGHE IMPONIBILI NON SONO CONSIDERATE
                Case "GENERAL"
                    strCampiG = "CODIVA, SUM(VALORE) AS IMPONIBILE"
                    strGroupBy = "CODIVA"

                Case "BSVEBOLL", "BSORGSOR" _
                    , "BSCRGSOF", "BSREGSRE" _
                    , "BSPABOLL"

                    strCampiG = "ec_codiva AS CODIVA, SUM(ec_valore) AS IMPONIBILE"
                    strGroupBy = "ec_codiva"

                Case "BSVEFDIN"

                    strCampiG = "mm_codiva AS CODIVA, SUM(mm_valore) AS IMPONIBILE"
                    strGroupBy = "mm_codiva"


                Case Else
                    Exit Sub

            End Select


            oGroupBy = New CLEGROUPBY()

            ' The body rows are grouped into dttImporto as one row per IVA code with its summed
            ' taxable amount, and the scan runs only when the grouping reports success.
            If oGroupBy.NTSGroupBy(dttCorpo, _
                                   dttImporto, _
                                   strCampiG, _
                                   "", _
                                   strGroupBy) Then

                ' Sorting by taxable descending means the first code with a non-zero rate is the
                ' one with the largest taxable amount. Example: A=500 with rate 0, B=300, C=200,
                ' so A is skipped and B is chosen. If every rate is zero, nIvaSpeseIncasso keeps
                ' its previous value.
                For Each dtrCurrent In dttImporto.Select("", "IMPONIBILE DESC")
                    'cerca la prima aliquota iva non esente e la prende come
                    'aliquota delle spese di incasso
                    If oCldComm.AliquotaIva(CLN__STD.NTSCInt(dtrCurrent("CODIVA"))) = 0 Then
                        Continue For
                    End If

                    oTestata.nIvaSpeseIncasso = CLN__STD.NTSCInt(dtrCurrent("CODIVA"))
                    Exit For
                Next dtrCurrent

            End If

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Sub

    Public Sub CastellettoIvaOmaggiP1(ByVal nCodiva As Int32, _
                                      ByVal zValore As Decimal, _
                                      ByVal zValoreciva As Decimal)
        Dim nIndexRighe As Int32
        ' Two decimals apply to the base currency. A document currency uses its own decimal count,
        ' which is used only for the currency totals below.
        Dim nDecValu As Int32 = 2
        Try

            If nValuta <> 0 Then nDecValu = oCldComm.TrovaNdec(nValuta)
            'ATTENZIONE nDecval = ndec di nvaluta se <> 0, altrimenti 2

            'SUDDIVIDO L'IVA DEGLI ART OMAGGIATI A CASTELETTI IN BASE ALL'ALIQUOTA
            If nCodiva <> 0 Then
                ' Slots are filled in order. An amount joins the first slot holding the same code
                ' or the first empty one. Example: calls with codes 5, 7, 5 leave slot 0 = code 5
                ' holding both amounts and slot 1 = code 7.
                For nIndexRighe = 0 To 7
                    If oTestata.nCodivaOMAGP(nIndexRighe) = nCodiva Or oTestata.nCodivaOMAGP(nIndexRighe) = 0 Then
                        oTestata.nCodivaOMAGP(nIndexRighe) = nCodiva
                        ' With a currency, only the currency taxable amount is accumulated; its
                        ' base value is produced by conversion in CastellettoIvaOmaggiP2.
                        If nValuta <> 0 Then
                            oTestata.dImponibvOMAGP(nIndexRighe) = CLN__STD.ArrDbl(oTestata.dImponibvOMAGP(nIndexRighe) + zValore, nDecValu)   'tot imponibile in valuta
                        Else
                            oTestata.dImponibOMAGP(nIndexRighe) = CLN__STD.ArrDbl(oTestata.dImponibOMAGP(nIndexRighe) + zValore, oCldComm.TrovaNdec(0))   'tot imponibile in euro
                            ' When bScorp is set, the gross amounts are also kept so that
                            ' CastellettoIvaOmaggiP2 can split them into taxable and tax.
                            If bScorp Then
                                oTestata.dImponibcivaOMAGP(nIndexRighe) = CLN__STD.ArrDbl(oTestata.dImponibcivaOMAGP(nIndexRighe) + zValoreciva, oCldComm.TrovaNdec(0))
                            End If
                        End If
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Sub

    Public Sub CastellettoIvaOmaggiP2(ByVal strDitta As String, _
                                      ByRef dTotomagP As Decimal, _
                                      ByRef dTotomagvP As Decimal)
        Dim nIndexRighe As Int32
        Dim nDecValu As Int32
        Dim bStampaValu As Boolean
        Try

            ' In a currency document, the tax is computed on the currency taxable amount with
            ' currency decimals, and then both values are converted to base-currency amounts. Each
            ' loop stops at the first empty slot, since slots fill contiguously.
            If nValuta <> 0 Then
                nDecValu = oCldComm.TrovaNdec(nValuta)
                For nIndexRighe = 0 To 7
                    If oTestata.nCodivaOMAGP(nIndexRighe) = 0 Then Exit For
                    oTestata.dImpostavOMAGP(nIndexRighe) = oCldComm.CalcolaIva(oTestata.dImponibvOMAGP(nIndexRighe), oTestata.nCodivaOMAGP(nIndexRighe), nDecValu)
                    oTestata.dImponibOMAGP(nIndexRighe) = oCldComm.ConvImpValuta(strDitta, 0, oTestata.dImponibvOMAGP(nIndexRighe), nValuta, dtDatDoc, dCambio, bStampaValu)
                    oTestata.dImpostaOMAGP(nIndexRighe) = oCldComm.ConvImpValuta(strDitta, 0, oTestata.dImpostavOMAGP(nIndexRighe), nValuta, dtDatDoc, dCambio, bStampaValu)
                Next
            Else
                For nIndexRighe = 0 To 7
                    If oTestata.nCodivaOMAGP(nIndexRighe) = 0 Then Exit For

                    ' When bScorp is set, the taxable amount is rebuilt from the accumulated gross
                    ' amount through ScorporaIva, and the tax is then rounded to base-currency
                    ' decimals.
                    If bScorp Then
                        oTestata.dImponibOMAGP(nIndexRighe) = ScorporaIva(oTestata.dImponibcivaOMAGP(nIndexRighe), oTestata.nCodivaOMAGP(nIndexRighe), oTestata.dImpostaOMAGP(nIndexRighe))
                        oTestata.dImpostaOMAGP(nIndexRighe) = CLN__STD.ArrDbl(oTestata.dImpostaOMAGP(nIndexRighe), oCldComm.TrovaNdec(0))
                        oTestata.dImpostav(nIndexRighe) = 0
                        oTestata.dImponibv(nIndexRighe) = 0
                    Else
                        ' Without bScorp, the tax is computed directly on the base taxable amount,
                        ' and the currency slots are zeroed.
                        oTestata.dImpostaOMAGP(nIndexRighe) = oCldComm.CalcolaIva(oTestata.dImponibOMAGP(nIndexRighe), oTestata.nCodivaOMAGP(nIndexRighe), oCldComm.TrovaNdec(0))
                        oTestata.dImpostavOMAGP(nIndexRighe) = 0
                        oTestata.dImponibvOMAGP(nIndexRighe) = 0
                    End If
                Next
            End If

            'TOTALIZZA L'OMAGGIO
            dTotomagP = 0 : dTotomagvP = 0
            For nIndexRighe = 0 To 8
                If oTestata.nCodivaOMAGP(nIndexRighe) = 0 Then
                    Exit For
                End If
                If nValuta <> 0 Then
                    dTotomagvP = CLN__STD.ArrDbl((dTotomagvP + oTestata.dImponibvOMAGP(nIndexRighe)) + oTestata.dImpostavOMAGP(nIndexRighe), nDecValu) 'tot omaggio in valuta
                End If
                dTotomagP = CLN__STD.ArrDbl((dTotomagP + oTestata.dImponibOMAGP(nIndexRighe)) + oTestata.dImpostaOMAGP(nIndexRighe), oCldComm.TrovaNdec(0)) 'tot omaggio in euro
            Next
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Sub

    Public Overridable Function CalcolaDoc(ByVal strDitta As String, _
                                            ByVal oParams As Parametri, _
                                            ByRef dtrTestata As DataRow, _
                                            ByRef dttTestataC As DataTable, _
                                            ByRef dttCorpo As DataTable, _
                                            ByRef Testata As OutTestata, _
                                            ByRef Corpo() As OutCorpo, _
                                            ByRef strError As String) As Boolean


        Dim dSpeacc As Decimal
        Dim aImpCalc(8) As Decimal
        Dim aImpCalcv(8) As Decimal
        Dim aImpCalci(8) As Decimal
        Dim i As Int32 = 0
        Dim dTotimp As Decimal
        Dim dBaseCas As Decimal
        Dim bOk As Boolean
        Dim bStampaValu As Boolean
        Dim nTipopag As Int32
        Dim dttAppo As New DataTable

        Try

            ' A fresh dttCiva is created on every call, so figures from an earlier document are
            ' not carried over.
            dttCiva = New DataTable

            ' Testata and Corpo are stored in shared fields so that Calcola0/1/2 and the helpers
            ' work on them. A rebuilt body array is handed back through the ByRef Corpo.
            oTestata = Testata
            oCorpo = Corpo

            If oCorpo.Length <> dttCorpo.Rows.Count Then
                ReDim oCorpo(dttCorpo.Rows.Count)
                For i = 0 To oCorpo.Length - 1
                    oCorpo(i) = New OutCorpo
                Next i
                Corpo = oCorpo
            End If

            oPar = oParams

            ' Each stage must succeed before the next one runs; a False result ends the
            ' calculation with False.
            If Not Calcola0() Then Return False

            'TUTTO OK INIZIO CALCOLI
            'CALCOLA IMPONIBILE E IVA
            If Not Calcola1(strDitta, dtrTestata, dttTestataC, dttCorpo) Then
                Return False
            End If
            'SALVA VARIABILE CON IMP TOT PRIMA DI CONVERTIRE X LA VALUTA
            'imp. imponibileTot PRIMA dell'e/es of omaggio e sconto in valore e prima delle sp trasporto
            dTotimp = oTestata.dTotimpocontr
            dBaseCas = oTestata.dBaseCascom

            For i = 0 To 8
                aImpCalc(i) = oTestata.dImponib(i)
                aImpCalcv(i) = oTestata.dImponibv(i)
                aImpCalci(i) = oTestata.dImponibciva(i)
            Next i

            bOk = Calcola2(strDitta)
            bFlspegenCalc = True

            ' The transport cost before recalculation is kept so that a change can be detected
            ' below.
            dSpeacc = oTestata.dSpeacc

            'RICALCOLO LE SPESE DI TRASPORTO
            If Not (oPar.bCalcolaSpeseTraspSoloNuovi AndAlso Not oParams.bNew) Then
                If oPar.strCalcolaSpeseTrasp = "S" OrElse (oPar.strCalcolaSpeseTrasp = "E" AndAlso oPar.bDocEmesso) Then
                    Dim dPerc As Decimal = 0
                    'CALCOLA LE SPESE DI TRASPORTO SOLO SULL'IMPONIBILE
                    If oPar.bUsaVettore1perCalcoloSpeseTrasp Then
                        nCodVett = 1
                    End If


                    ' The rate of the IVA code nPeveIvaInc is read from TABCIVA as a percentage.
                    ' It stays 0 when the code is not found.
                    oCldComm.ValCodiceDb(CLN__STD.NTSCStr(oPar.nPeveIvaInc), strDittaCorrente, "TABCIVA", "N", "", dttAppo, "", "", "")
                    If dttAppo.Rows.Count > 0 Then
                        dPerc = CLN__STD.NTSCDec(dttAppo.Rows(0).Item("tb_aliq"))
                    End If

                    ' The base excludes the current transport cost grossed up by that rate.
                    ' Example: dTotdoc 1220, dSpeacc 100, rate 22 gives 1220 − 122 = 1098.
                    oTestata.dSpeacc = CalcSpeTrasp(strDitta, lConto, oPar.nPeveIvaInc, nCodVett, strPorto, oTestata.dPeso, oTestata.dTotdoc - ((oTestata.dSpeacc * (100 + dPerc)) / 100), oTestata.dTotMerce)

                    ' The cost is converted to the document currency and back, so the stored base
                    ' amount is the one derived from the currency amount.
                    If nValuta <> 0 Then
                        oTestata.dSpeaccv = oCldComm.ConvImpEur(0, oTestata.dSpeacc, nValuta, dtDatDoc, dCambio, bStampaValu)
                        oTestata.dSpeacc = oCldComm.ConvImpValuta(strDitta, 0, oTestata.dSpeaccv, nValuta, dtDatDoc, dCambio, bStampaValu)
                    End If
                End If
            End If

            ' A changed transport cost requires restoring the snapshot and rerunning Calcola2, so
            ' that totals include the new cost exactly once.
            If oTestata.dSpeacc <> dSpeacc Then
                'SONO CAMBIATE LE SPESE DI TRASPORTO
                'RIPRISTINA IMPONIBILE PRIMA DI RICALCOLO
                'imp imponibileTot PRIMA DELL'eff/es omaggio e sconto in valore e prima delle sp trasporto
                oTestata.dTotimpocontr = dTotimp
                oTestata.dBaseCascom = dBaseCas
                For i = 0 To 8
                    oTestata.dImponib(i) = aImpCalc(i)
                    oTestata.dImponibv(i) = aImpCalcv(i)
                    oTestata.dImponibciva(i) = aImpCalci(i)
                Next i
                bOk = Calcola2(strDitta)
            End If

            ' bOk holds the result of whichever Calcola2 ran last.
            If Not bOk Then Return False

            If Not oPar.bSbloccaIva Then

                'CALCOLA LE SPESE DI BOLLO
                If oPar.bCalcolaBolli OrElse oPar.nCodese <> 0 OrElse Not oPar.bDeterminaBolliSuOperazEsenti Then

                    ' BSREGSRE dates stamp duty by et_datcom, while all other programs use
                    ' et_datdoc.
                    If oParams.strNomProg = "BSREGSRE" Then
                        oTestata.dBolli = CalcolaBolli(strDitta, nCodPaga, CLN__STD.NTSCDate(dtrTestata.Item("et_datcom")))
                    Else
                        oTestata.dBolli = CalcolaBolli(strDitta, nCodPaga, CLN__STD.NTSCDate(dtrTestata.Item("et_datdoc")))
                    End If


                    ' The company setting TipoCalcoloBolli = "D" zeroes the stamp duty unless
                    ' bCalcolaBolli is set.
                    If oCldComm.GetSettingBusDitt(strDitta, "OPZIONI", ".", ".", "TipoCalcoloBolli", "X", " ", "X") = "D" And Not oPar.bCalcolaBolli Then oTestata.dBolli = 0

                    If oTestata.dBolli <> 0 Then

                        ' For these document types, the stamp duty is stored with a reversed sign.
                        If dtrTestata.Item("et_tipork").ToString = "N" OrElse dtrTestata.Item("et_tipork").ToString = "J" OrElse dtrTestata.Item("et_tipork").ToString = "2" OrElse dtrTestata.Item("et_tipork").ToString = "4" Then
                            oTestata.dBolli = oTestata.dBolli * -1
                        End If
                        If nValuta <> 0 Then
                            oTestata.dBolliv = oCldComm.ConvImpEur(0, oTestata.dBolli, nValuta, dtDatDoc, dCambio, bStampaValu)
                            oTestata.dBolli = oCldComm.ConvImpValuta(strDitta, 0, oTestata.dBolliv, nValuta, dtDatDoc, dCambio, bStampaValu)
                        End If
                        ' As with transport, the snapshot is restored and Calcola2 is rerun so
                        ' that the stamp duty enters the totals from the same base.
                        oTestata.dTotimpocontr = dTotimp
                        oTestata.dBaseCascom = dBaseCas
                        For i = 0 To 8
                            oTestata.dImponib(i) = aImpCalc(i)
                            oTestata.dImponibv(i) = aImpCalcv(i)
                            oTestata.dImponibciva(i) = aImpCalci(i)
                        Next i
                        bOk = Calcola2(strDitta)
                        If Not bOk Then Return False

                    Else
                        If nValuta <> 0 Then
                            oTestata.dBolliv = 0
                        End If
                    End If
                End If
            End If

            'se devo considerare totalmente incassato il documento emesso e il codice pagamento associato è contante
            'quindi deve considerare l'importo contare come pagato, setto la rimanenza a zero e il pagato con il valore del totale documento
            If oParams.bIncassoTotalePagContanti AndAlso oParams.bDocEmesso AndAlso oParams.bNew Then
                nTipopag = 0
                'recupero il tipo di pagamento del codice pagamento inserito sulla ricevuta

                oCldComm.ValCodiceDb(CLN__STD.NTSCInt(dtrTestata.Item("et_codpaga")).ToString, strDitta, "TABPAGA", "N", "", dttAppo, "", "", "")
                If dttAppo.Rows.Count > 0 Then
                    nTipopag = CLN__STD.NTSCInt(dttAppo.Rows(0).Item("tb_tippaga"))
                End If

                'se pagamento contante setto il pagato e la rimanenza a zero
                If nTipopag = 4 Then
                    oTestata.dPagato = oTestata.dRimanenza
                    oTestata.dPagatov = oTestata.dRimanenzav
                    oTestata.dRimanenza = 0
                    oTestata.dRimanenzav = 0
                End If

            End If

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        Finally
            ' The lookup table is cleared on every exit path, including after an exception.
            dttAppo.Clear()
        End Try

    End Function

End Class
