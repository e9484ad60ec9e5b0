' Computes a document's footer totals: goods total, VAT summary slots, accessory expenses, general
' expenses, the professional-fund contribution, document total, gift total and the remaining
' amount to pay. It reads and writes the shared header object oTestata, reads parameters from oPar
' and flags held on the instance, and uses oCldComm for currency conversion, VAT calculation and
' decimal counts. Steps run in a fixed order: goods totals first, then footer expenses are placed
' into VAT slots, then taxable and VAT per slot, then document totals, and finally the remaining
' amount. Each VAT slot holds one VAT code, the first empty slot ends the list, and 8 usable slots
' are allowed.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD

Partial Public Class CLELBMENU
	Inherits CLE__BASN

    ''' <summary>
    ''' Returns True when totals were computed and False, after raising a remote message, when a
    ''' footer expense has no VAT code or no free VAT slot is left. Any exception is rethrown as
    ''' NTSException. oTestata may be partly updated even when False is returned.
    ''' </summary>
    Public Overridable Function Calcola2(ByVal strDitta As String) As Boolean
        Dim bErrore As Boolean
        Dim dSpeAccSepScorp As Decimal
        Dim dSpeImbSepScorp As Decimal
        Dim dSpeIncSepScorp As Decimal
        Dim dBolliSepScorp As Decimal
        Dim dAppoIva As Decimal
        Dim dSpeAccvSepScorp As Decimal
        Dim dSpeImbvSepScorp As Decimal
        Dim dSpeIncvSepScorp As Decimal
        Dim dBolliSepScorpv As Decimal
        Dim dImpSpeSepScorp As Decimal
        Dim dImpSpeSepScorpv As Decimal
        Dim dImpSpeNonImp As Decimal
        Dim dImpSpeNonImpv As Decimal
        Dim dImpoPc As Decimal
        Dim nSpeTraspRipartisciIva As Integer
        Dim nAliqSpese As Integer
        Dim i As Integer
        Dim nNumDec As Integer
        Dim dBaseSpese As Decimal
        Dim dSpeseTrasp As Decimal, dTotSpeseSc As Decimal
        Dim dspeseTraspSc As Decimal
        Dim dSpeseImb As Decimal, dSpeseInc As Decimal
        Dim dSpeseImbSc As Decimal, dSpeseIncSc As Decimal
        Dim nAliqInc As Integer
        Dim nAliqSpese15 As Integer
        Dim dTotImponibile As Decimal, dSu As Decimal, dSAdd As Decimal
        Dim dTotOmag As Decimal, dTotOmagv As Decimal
        Dim nInizio As Integer, nFine As Integer
        Try
            '
            'Determino Totale merce
            oTestata.dTotomag = Me.dTotomagLocal
            oTestata.dTotomagv = Me.dTotomagvLocal


            ' The setting controls when transport is spread across the existing VAT slots: -1
            ' always, 1 only for issued documents, 2 only for received ones. The default "0" never
            ' spreads.
            nSpeTraspRipartisciIva = CLN__STD.NTSCInt(oCldComm.GetSettingBusDitt(strDitta, "OPZIONI", ".", ".", "SpeTraspRipartisciIva", "0", " ", "0"))

            ' nNumDec is the decimal count of the document currency and is used for every
            ' foreign-currency (…v) field. TrovaNdec(0) gives the domestic decimal count.
            nNumDec = oCldComm.TrovaNdec(nValuta)

            ' With VAT unlocked (bSbloccaIva False), domestic goods totals are taken from the
            ' currency ones when a currency is set. With it set, goods totals are rebuilt from the
            ' counterpart lines and the VAT slots are left untouched further down.
            If Not oPar.bSbloccaIva Then
                If nValuta <> 0 Then
                    oTestata.dTotlordo = oCldComm.ConvImpValuta(strDitta, False, oTestata.dTotlordov, nValuta, dtDatDoc, dCambio, bErrore)
                    oTestata.dTotMerce = oCldComm.ConvImpValuta(strDitta, False, oTestata.dTotmercev, nValuta, dtDatDoc, dCambio, bErrore)
                    oTestata.dTotomag = oCldComm.ConvImpValuta(strDitta, False, oTestata.dTotomagv, nValuta, dtDatDoc, dCambio, bErrore)
                End If
                ' Counterpart lines are read up to 21 entries and stop at the first zero account.
                ' Each amount is added onto whatever dTotimpocontr already holds. In currency,
                ' each domestic amount is first recomputed from dImpcontv.
                For i = 0 To 20
                    If oTestata.nCcontr(i) = 0 Then Exit For

                    If nValuta <> 0 Then
                        oTestata.dImpocont(i) = oCldComm.ConvImpValuta(strDitta, False, oTestata.dImpcontv(i), nValuta, dtDatDoc, dCambio, bErrore)
                        oTestata.dTotimpocontr = CLN__STD.ArrDbl(oTestata.dTotimpocontr + oTestata.dImpocont(i), oCldComm.TrovaNdec(0))
                    Else
                        oTestata.dTotimpocontr = CLN__STD.ArrDbl(oTestata.dTotimpocontr + oTestata.dImpocont(i), oCldComm.TrovaNdec(0))
                    End If
                Next
            Else

                ' Goods totals are rebuilt from scratch as the sum of the counterpart lines, in
                ' both currencies.
                oTestata.dTotMerce = 0
                oTestata.dTotmercev = 0
                For i = 0 To 20
                    If oTestata.nCcontr(i) <> 0 Then
                        oTestata.dTotMerce = CLN__STD.ArrDbl(oTestata.dTotMerce + oTestata.dImpocont(i), oCldComm.TrovaNdec(0))
                        oTestata.dTotmercev = CLN__STD.ArrDbl(oTestata.dTotmercev + oTestata.dImpcontv(i), nNumDec)
                        oTestata.dTotimpocontr = CLN__STD.ArrDbl(oTestata.dTotimpocontr + oTestata.dImpocont(i), oCldComm.TrovaNdec(0))
                    Else
                        Exit For
                    End If
                Next
                ' Line total, gross total and goods total are aligned to the counterpart sum, so
                ' the later dDiffCorpoRighe depends only on dTotimpocontr.
                oTestata.dTotimporighe = oTestata.dTotimpocontr
                oTestata.dTotlordo = oTestata.dTotMerce
                oTestata.dTotlordov = oTestata.dTotmercev
            End If


            'Spese generali di piede
            If bFlspegen Then

                ' bFlspegenCalc makes the percentage compute only once. Example: base 2000 at 5%
                ' gives dEdSpegen 100, added to both the fund base and the withholding base. On
                ' later calls the stored amount is reused and only dBaseCascom gets it again.
                If Not bFlspegenCalc Then
                    bFlspegenCalc = True

                    If oTestata.dBaseSpegen <> 0 Then
                        oTestata.dEdSpegen = CLN__STD.ArrDbl(oTestata.dBaseSpegen * oTestata.dEdPerspegen / 100, oCldComm.TrovaNdec(0))
                        oTestata.dBaseCascom = oTestata.dBaseCascom + oTestata.dEdSpegen
                        oTestata.dBaseRit = oTestata.dBaseRit + oTestata.dEdSpegen
                    Else
                        oTestata.dEdSpegen = 0
                    End If

                Else
                    If oTestata.dBaseSpegen <> 0 Then
                        oTestata.dBaseCascom = oTestata.dBaseCascom + oTestata.dEdSpegen
                    End If
                End If
            End If

            'Spese accessorie non prop al documento IN BASE SOLO A PARAMETRO ESTERNO bSpeinc
            If bSpeinc Then
                ' Collection expenses join the fund base only when bSpeinc is set. Otherwise both
                ' currency amounts are cleared, which also keeps them out of the expense block
                ' below.
                oTestata.dBaseCascom = oTestata.dBaseCascom + oTestata.dSpeinc
            Else
                oTestata.dSpeinc = 0 : oTestata.dSpeincv = 0
            End If

            'Cassa commercialisti
            If bFlcascom Then
                ' Example: fund base 1000 with dEdCascom 4 gives dEdNonsoggiva 40. A zero base or
                ' a zero rate clears the amount.
                If oTestata.dBaseCascom <> 0 And oTestata.dEdCascom <> 0 Then
                    oTestata.dEdNonsoggiva = CLN__STD.ArrDbl(oTestata.dBaseCascom * oTestata.dEdCascom / 100, oCldComm.TrovaNdec(0))
                Else
                    oTestata.dEdNonsoggiva = 0
                End If
            End If

            If oTestata.dEdSpegen <> 0 Then
                ' A nonzero nCodese replaces the general-expense VAT code and is written back into
                ' oPar.
                If oPar.nCodese <> 0 Then oPar.nCodivaspegen = oPar.nCodese
                If oPar.nCodivaspegen = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129691264363947488, "Sono state indicate delle 'Spese generali' di piede documento MA non è stato indicato il codice IVA da utilizzare per rilevarle")))
                    Return False
                End If


                'Cerca la prima codiva non buona
                For i = 0 To 8
                    ' Slots 0 to 7 are searched. Reaching index 8 means every slot holds a
                    ' different code, so the method stops with False.
                    If i = 8 Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129691136989907256, "Sono gestibili al massimo 8 diverse aliquote IVA per documento.")))
                        Return False
                    End If
                    ' Se aliquota iva uguale a quella delle spese generali
                    If (oTestata.nCodiva(i) = oPar.nCodivaspegen) Or oTestata.nCodiva(i) = 0 Then
                        ' ok la metto e basta
                        oTestata.nCodiva(i) = oPar.nCodivaspegen
                        ' The amount joins the first slot that already has this code, or else the
                        ' first empty one. Which of the two comes first depends on slot order.
                        oTestata.dImponib(i) = oTestata.dImponib(i) + oTestata.dEdSpegen

                        Exit For
                    End If
                Next
            End If

            If oTestata.dEdNonsoggiva <> 0 Then
                If oPar.nCodese <> 0 Then oPar.nCodivacascom = oPar.nCodese
                If oPar.nCodivacascom = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129691264836504322, "E' stato indicato un importo in 'Cassa commercialisti' di piede documento MA non è stato indicato il codice IVA da utilizzare per rilevarle")))

                    Return False
                End If

                'Cerca la prima codiva non buona
                nInizio = CLN__STD.NTSCInt(IIf(oPar.strNomProg = "BSPABOLL", 0, 1))
                nFine = CLN__STD.NTSCInt(IIf(oPar.strNomProg = "BSPABOLL", 8, 9))
                For i = nInizio To nFine
                    If i = nFine Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129691137108379477, "Sono gestibili al massimo 8 diverse aliquote IVA per documento.")))
                        Return False
                    End If
                    ' se aliq iva uguale a quella della cassa commercialisti
                    If (oTestata.nCodiva(i) = oPar.nCodivacascom) Or oTestata.nCodiva(i) = 0 Then
                        ' ok la metto e basta
                        oTestata.nCodiva(i) = oPar.nCodivacascom
                        ' The fund amount is added to the taxable of the chosen slot in the same
                        ' way as general expenses.
                        oTestata.dImponib(i) = oTestata.dImponib(i) + oTestata.dEdNonsoggiva
                        Exit For
                    End If
                Next
            End If


            ' Calcolo dell'IVA sulle spese
            If oTestata.dSpeacc <> 0 Or oTestata.dSpeinc <> 0 Or oTestata.dBolli <> 0 Or oTestata.dSpeimb <> 0 Then
                'Esistono delle spese
                'Inizializzazione delle spese
                dSpeseTrasp = 0
                dSpeAccvSepScorp = 0
                dSpeseInc = 0
                dSpeIncvSepScorp = 0
                dSpeseImb = 0
                dSpeImbvSepScorp = 0
                dImpSpeNonImp = 0
                dBolliSepScorpv = 0
                dspeseTraspSc = 0
                dImpSpeSepScorp = 0
                dSpeseImbSc = 0
                dImpSpeSepScorpv = 0
                dSpeseIncSc = 0
                dTotSpeseSc = 0
                dImpSpeNonImpv = 0
                dBaseSpese = 0

                ' Issued documents take their expense and stamp VAT codes from the sales
                ' parameters, and received documents from the purchase ones.
                If oPar.bDocEmesso Then
                    nAliqSpese = oPar.nPeveIvaInc
                    nAliqSpese15 = oPar.nPeveIva15
                Else
                    nAliqSpese = oPar.nPeacIvainc
                    nAliqSpese15 = oPar.nPeacIva15
                End If

                ' nCodese overrides the rate for transport and packing, and through nAliqInc also for
                ' collection unless nIvaSpeseIncasso is set. It never overrides the stamp-duty
                ' rate nAliqSpese15.
                If nCodese <> 0 Then
                    nAliqSpese = nCodese
                End If

                ' Collection expenses use their own header VAT code when one is set. Otherwise
                ' they follow nAliqSpese, after any nCodese override.
                If oTestata.nIvaSpeseIncasso = 0 Then
                    nAliqInc = nAliqSpese
                Else
                    nAliqInc = oTestata.nIvaSpeseIncasso
                End If


                ' In scorporo mode with VAT-inclusive footer expenses, the header amounts already
                ' contain VAT. The net part is the amount minus the VAT that ScorporaIva writes
                ' into its third argument, while the SepScorp copies keep the gross amounts for
                ' the VAT slots. Currency amounts stay at 0 on this path.
                If bScorp AndAlso oApp.oGvar.bSpesePiedeIvateDocScorporo Then
                    'logica
                    '1-Storno iva da spese

                    'le variabili sepscorp mantengono gli importi originali e rimangono come base dei castelletti
                    dSpeAccSepScorp = oTestata.dSpeacc
                    dSpeImbSepScorp = oTestata.dSpeimb
                    dSpeIncSepScorp = oTestata.dSpeinc
                    dBolliSepScorp = oTestata.dBolli
                    'spese con iva

                    'SPESE DI TRASPORTO
                    ScorporaIva(oTestata.dSpeacc, nAliqSpese, dAppoIva)
                    ' Example: if ScorporaIva puts 22 into dAppoIva for 122, net transport becomes
                    ' 100.
                    dSpeseTrasp = oTestata.dSpeacc - dAppoIva

                    ScorporaIva(oTestata.dSpeimb, nAliqSpese, dAppoIva)
                    dSpeseImb = oTestata.dSpeimb - dAppoIva

                    ScorporaIva(oTestata.dSpeinc, nAliqInc, dAppoIva)
                    dSpeseInc = oTestata.dSpeinc - dAppoIva

                    ' Stamps carry no VAT to remove, so their amount is used as it is.
                    dImpSpeNonImp = oTestata.dBolli

                Else
                    dSpeseTrasp = oTestata.dSpeacc
                    dSpeseImb = oTestata.dSpeimb
                    dSpeseInc = oTestata.dSpeinc
                    dImpSpeNonImp = oTestata.dBolli

                    'in valuta
                    If dCambio <> 0 Then
                        dspeseTraspSc = oTestata.dSpeaccv
                        dSpeseImbSc = oTestata.dSpeimbv
                        dSpeseIncSc = oTestata.dSpeincv
                        dImpSpeNonImpv = oTestata.dBolliv
                    End If


                    'IVA può essere sia compresa sia esclusa
                    If bScorp Then
                        dSpeAccSepScorp = CLN__STD.ArrDbl(oTestata.dSpeacc + oCldComm.CalcolaIva(oTestata.dSpeacc, nAliqSpese, oCldComm.TrovaNdec(0)), oCldComm.TrovaNdec(0))
                        dSpeImbSepScorp = CLN__STD.ArrDbl(oTestata.dSpeimb + oCldComm.CalcolaIva(oTestata.dSpeimb, nAliqSpese, oCldComm.TrovaNdec(0)), oCldComm.TrovaNdec(0))
                        dSpeIncSepScorp = CLN__STD.ArrDbl(oTestata.dSpeinc + oCldComm.CalcolaIva(oTestata.dSpeinc, nAliqInc, oCldComm.TrovaNdec(0)), oCldComm.TrovaNdec(0))
                        dBolliSepScorp = CLN__STD.ArrDbl(oTestata.dBolli, oCldComm.TrovaNdec(0))
                    End If
                End If

                ' ****************************************************
                ' fine spese accessorie
                ' ****************************************************

            End If

            ' ****************************************************
            ' *** Ripartizione IVA delle spese di trasporto dal Totale Merce  ***
            ' ****************************************************
            If (Not oPar.bSbloccaIva) And (Not bScorp) And (nValuta = 0) And dSpeseTrasp <> 0 And (nSpeTraspRipartisciIva = -1 _
                Or (nSpeTraspRipartisciIva = 1 And oPar.bDocEmesso) _
                Or (nSpeTraspRipartisciIva = 2 And Not oPar.bDocEmesso)) Then
                ' The total taxable is summed over slots until the first empty code. It is the
                ' denominator of each slot's share.
                dTotImponibile = 0
                For i = 0 To 8
                    If oTestata.nCodiva(i) <> 0 Then
                        dTotImponibile = dTotImponibile + oTestata.dImponib(i)
                    Else
                        Exit For
                    End If
                Next
                ' Slots are walked downward. Every nonzero slot above 0 gets a proportional share
                ' of transport, and slot 0 takes the remainder so rounding losses are absorbed.
                ' Example: slots 600 and 400 with transport 50 give slot 1 a share of 20, making
                ' 420, and slot 0 gets 30, making 630.
                For i = 8 To 0 Step -1
                    If ((oTestata.nCodiva(i) <> 0) And (oTestata.dImponib(i) <> 0)) Then
                        If i = 0 Then
                            oTestata.dImponib(i) = oTestata.dImponib(i) + (dSpeseTrasp - dSAdd)
                            dTotImponibile = 0
                        Else
                            dSu = CLN__STD.ArrDbl((dSpeseTrasp / dTotImponibile) * oTestata.dImponib(i), oCldComm.TrovaNdec(0))
                            dSAdd = dSAdd + dSu
                            oTestata.dImponib(i) = oTestata.dImponib(i) + dSu
                        End If
                    End If
                Next
            End If

            ' Totals the expenses before transport is zeroed below, so dTotSpese always includes
            ' transport.
            oTestata.dTotSpese = CLN__STD.ArrDbl(dSpeseTrasp + dSpeseInc + dImpSpeNonImp + dSpeseImb, oCldComm.TrovaNdec(0))
            ' The currency total uses the Sc amounts, which are filled only when an exchange rate
            ' was present and scorporo of inclusive expenses is off.
            oTestata.dTotSpesev = CLN__STD.ArrDbl(dspeseTraspSc + dSpeseIncSc + dImpSpeNonImpv + dSpeseImbSc, nNumDec)

            'Spese di trasporto gia' ripartite: non vanno aggiunte al castelletto
            If (Not oPar.bSbloccaIva) And (Not bScorp) And (nValuta = 0) And dSpeseTrasp <> 0 And (nSpeTraspRipartisciIva = -1 _
                Or (nSpeTraspRipartisciIva = 1 And oPar.bDocEmesso) _
                Or (nSpeTraspRipartisciIva = 2 And Not oPar.bDocEmesso)) Then
                ' Transport already spread must not be added to the transport rate again.
                ' Its amount is kept in dTotImponibile and restored further down, so the later
                ' checks still count it.
                dTotImponibile = dSpeseTrasp
                ' Clearing transport here keeps it out of the slot assignment that follows.
                dSpeseTrasp = 0
            End If

            If Not oPar.bSbloccaIva Then
                ' Transport and packing share the expense VAT code and one slot. The test reads
                ' the header packing amount, so packing still gets a slot when transport was
                ' spread and cleared.
                If dSpeseTrasp <> 0 OrElse oTestata.dSpeimb <> 0 Then
                    ' Ciclo di cerca delle codice iva tra le 8 ammesse
                    For i = 0 To 8
                        If i = 8 Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791221379843750, "Sono gestibili al massimo 8 diverse aliquote IVA per documento.")))
                            Return False
                        End If
                        If oTestata.nCodiva(i) = nAliqSpese OrElse oTestata.nCodiva(i) = 0 Then
                            ' Se aliquota iva uguale a quella delle spese accessorie
                            ' ok la metto e basta
                            oTestata.nCodiva(i) = nAliqSpese
                            ' Net, currency and gross amounts are added to the same slot, so each
                            ' slot keeps all three bases in step.
                            oTestata.dImponib(i) = CLN__STD.ArrDbl(oTestata.dImponib(i) + dSpeseTrasp + dSpeseImb, oCldComm.TrovaNdec(0)) ' Calcolo imponibile del castelletto iva
                            oTestata.dImponibv(i) = CLN__STD.ArrDbl(oTestata.dImponibv(i) + dspeseTraspSc + dSpeseImbSc, nNumDec)
                            ' dImponibciva collects VAT-inclusive bases. Only the scorporo path further
                            ' down derives the taxable amount and VAT from it.
                            oTestata.dImponibciva(i) = CLN__STD.ArrDbl(oTestata.dImponibciva(i) + dSpeAccSepScorp + dSpeImbSepScorp, oCldComm.TrovaNdec(0))

                            Exit For
                        End If
                    Next
                End If

                'SPESE INCASSO
                If oTestata.dSpeinc <> 0 Then

                    ' Ciclo di cerca delle codice iva tra le 8 ammesse
                    For i = 0 To 8
                        ' Collection expenses get their own slot search because nAliqInc may
                        ' differ from the transport rate.
                        If i = 8 Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130916410439391157, "Sono gestibili al massimo 8 diverse aliquote IVA per documento.")))
                            Return False
                        End If
                        If oTestata.nCodiva(i) = nAliqInc OrElse oTestata.nCodiva(i) = 0 Then
                            ' Se aliquota iva uguale a quella delle spese di incasso
                            ' ok la metto e basta
                            oTestata.nCodiva(i) = nAliqInc
                            oTestata.dImponib(i) = CLN__STD.ArrDbl(oTestata.dImponib(i) + dSpeseInc, oCldComm.TrovaNdec(0))
                            oTestata.dImponibv(i) = CLN__STD.ArrDbl(oTestata.dImponibv(i) + dSpeseIncSc, nNumDec)
                            oTestata.dImponibciva(i) = CLN__STD.ArrDbl(oTestata.dImponibciva(i) + dSpeIncSepScorp, oCldComm.TrovaNdec(0))
                            Exit For
                        End If
                    Next
                End If

                ' dTotImponibile is nonzero here only when transport was spread above. Restoring
                ' dSpeseTrasp lets the scorporo adjustment and dDiffDA count it.
                If Not bScorp And (nValuta = 0) And dTotImponibile <> 0 And (nSpeTraspRipartisciIva = -1 _
                                 Or (nSpeTraspRipartisciIva = 1 And oPar.bDocEmesso) _
                                 Or (nSpeTraspRipartisciIva = 2 And Not oPar.bDocEmesso)) Then
                    dSpeseTrasp = dTotImponibile
                End If
                If oTestata.dBolli <> 0 Then
                    ' ****************************************************
                    ' Imposte di bollo
                    ' ****************************************************
                    For i = 0 To 8
                        If i = 8 Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791221380000000, "Sono gestibili al massimo 8 diverse aliquote IVA per documento.")))
                            Return False
                        End If
                        ' Stamps go to the slot of the stamp VAT code, which nCodese never
                        ' overrides.
                        If oTestata.nCodiva(i) = nAliqSpese15 Or oTestata.nCodiva(i) = 0 Then
                            oTestata.nCodiva(i) = nAliqSpese15

                            oTestata.dImponib(i) = CLN__STD.ArrDbl(oTestata.dImponib(i) + dImpSpeNonImp, oCldComm.TrovaNdec(0))
                            oTestata.dImponibv(i) = CLN__STD.ArrDbl(oTestata.dImponibv(i) + dImpSpeNonImpv, nNumDec)
                            oTestata.dImponibciva(i) = CLN__STD.ArrDbl(oTestata.dImponibciva(i) + dBolliSepScorp, oCldComm.TrovaNdec(0))

                            Exit For
                        End If
                    Next
                End If
                ' ****************************************************
                ' *** Imponibile e imposta in valuta
                ' ****************************************************
                If nValuta <> 0 Then
                    ' In currency, VAT is computed on the currency base with currency decimals.
                    ' Then both base and VAT are converted into domestic amounts, which replaces
                    ' any domestic taxable built above.
                    For i = 0 To 8

                        If oTestata.nCodiva(i) = 0 Then Exit For
                        oTestata.dImpostav(i) = CLN__STD.ArrDbl(oCldComm.CalcolaIva(oTestata.dImponibv(i), oTestata.nCodiva(i), oCldComm.TrovaNdec(nValuta)), nNumDec)
                        oTestata.dImponib(i) = CLN__STD.ArrDbl(oCldComm.ConvImpValuta(strDitta, False, oTestata.dImponibv(i), nValuta, dtDatDoc, dCambio, bErrore), oCldComm.TrovaNdec(0))
                        oTestata.dImposta(i) = CLN__STD.ArrDbl(oCldComm.ConvImpValuta(strDitta, False, oTestata.dImpostav(i), nValuta, dtDatDoc, dCambio, bErrore), oCldComm.TrovaNdec(0))
                    Next i

                Else 'caso valuta nazionale e non blocco iva
                    For i = 0 To 8
                        If oTestata.nCodiva(i) = 0 Then Exit For

                        If bScorp Then
                            ' In scorporo mode each slot's taxable comes from its VAT-inclusive
                            ' base, with the VAT written into dImposta. Currency fields are
                            ' cleared in both domestic branches.
                            oTestata.dImponib(i) = ScorporaIva(oTestata.dImponibciva(i), oTestata.nCodiva(i), oTestata.dImposta(i))
                            oTestata.dImpostav(i) = 0
                            oTestata.dImponibv(i) = 0
                        Else
                            oTestata.dImposta(i) = CLN__STD.ArrDbl(oCldComm.CalcolaIva(oTestata.dImponib(i), oTestata.nCodiva(i), oCldComm.TrovaNdec(0)), oCldComm.TrovaNdec(0))
                            oTestata.dImpostav(i) = 0
                            oTestata.dImponibv(i) = 0

                        End If
                    Next i
                End If

                'Castelletto omaggi
                Call CastellettoIvaOmaggiP2(strDitta, dTotOmag, dTotOmagv)
                oTestata.dTotomagv = CLN__STD.ArrDbl(oTestata.dTotomagv + dTotOmagv, nNumDec)
                oTestata.dTotomag = CLN__STD.ArrDbl(oTestata.dTotomag + dTotOmag, oCldComm.TrovaNdec(0))
            End If

            ' ****************************************************
            ' *** Totale imponibile e iva del documento ***
            ' ****************************************************
            oTestata.dTotImpon = 0 : oTestata.dTotImponv = 0 : oTestata.dTotIva = 0 : oTestata.dTotIvav = 0
            ' Document totals are rebuilt from zero by summing the slots up to the first empty
            ' code.
            For i = 0 To 8

                If oTestata.nCodiva(i) = 0 Then Exit For


                oTestata.dTotImpon = CLN__STD.ArrDbl(oTestata.dTotImpon + oTestata.dImponib(i), oCldComm.TrovaNdec(0))
                oTestata.dTotImponv = CLN__STD.ArrDbl(oTestata.dTotImponv + oTestata.dImponibv(i), nNumDec)
                oTestata.dTotIva = CLN__STD.ArrDbl(oTestata.dTotIva + oTestata.dImposta(i), oCldComm.TrovaNdec(0))
                oTestata.dTotIvav = CLN__STD.ArrDbl(oTestata.dTotIvav + oTestata.dImpostav(i), nNumDec)
            Next

            ' ****************************************************
            ' fine tot imponibile / iva
            ' ****************************************************
            If bScorp Then
                dImpoPc = CLN__STD.ArrDbl(oTestata.dTotImpon - (oTestata.dTotimpocontr + dSpeseTrasp + dSpeseInc + dImpSpeNonImp + dSpeseImb), oCldComm.TrovaNdec(0))
                If dImpoPc <> 0 Then
                    oTestata.dTotimpocontr = oTestata.dTotimpocontr + dImpoPc
                    oTestata.dImpocont(0) = oTestata.dImpocont(0) + dImpoPc
                End If
            End If

            If nValuta <> 0 Then
                ' With a currency, the document total is built in currency and then converted.
                ' With VAT unlocked, the domestic total is summed directly from the domestic slots
                ' instead.
                oTestata.dTotdocv = CLN__STD.ArrDbl(oTestata.dTotImponv + oTestata.dTotIvav, nNumDec)
                If oPar.bSbloccaIva Then
                    oTestata.dTotdoc = CLN__STD.ArrDbl(oTestata.dTotImpon + oTestata.dTotIva, oCldComm.TrovaNdec(0))
                Else
                    oTestata.dTotdoc = CLN__STD.ArrDbl(oCldComm.ConvImpValuta(strDitta, False, oTestata.dTotdocv, nValuta, dtDatDoc, dCambio, bErrore), oCldComm.TrovaNdec(0))
                End If
            Else
                oTestata.dTotdoc = CLN__STD.ArrDbl(oTestata.dTotImpon + oTestata.dTotIva, oCldComm.TrovaNdec(0))
                oTestata.dTotdocv = CLN__STD.ArrDbl(oTestata.dTotImponv + oTestata.dTotIvav, nNumDec)
            End If


            'Differenze
            oTestata.dDiffIva = CLN__STD.ArrDbl(oTestata.dTotdoc - (oTestata.dTotImpon + oTestata.dTotIva), oCldComm.TrovaNdec(0))
            ' dDiffDA compares the total with revenue lines, VAT and expenses. This is why spread
            ' transport was restored above.
            oTestata.dDiffDA = CLN__STD.ArrDbl(oTestata.dTotdoc - (oTestata.dTotimpocontr + oTestata.dTotIva + dSpeseTrasp + dSpeseInc + dImpSpeNonImp + dSpeseImb), oCldComm.TrovaNdec(0))

            'Totomag non puo' essere maggiore del totale documento
            'stabilisco che il totomag non puo' eccedere il documento
            oTestata.dDiffCorpoRighe = CLN__STD.ArrDbl(oTestata.dTotimpocontr - oTestata.dTotimporighe, oCldComm.TrovaNdec(0))
            If nValuta <> 0 Then
                ' Gifts are capped at a positive document total. Otherwise a gift total within
                ' 0.02 of the document total is snapped to it in both currencies, which absorbs
                ' conversion rounding.
                If oTestata.dTotomagv > oTestata.dTotdocv And oTestata.dTotdocv > 0 Then
                    oTestata.dTotomagv = oTestata.dTotdocv
                    oTestata.dTotomag = oTestata.dTotdoc
                Else
                    If Math.Abs(oTestata.dTotomag - oTestata.dTotdoc) <= 0.02 Then
                        oTestata.dTotomagv = oTestata.dTotdocv
                        oTestata.dTotomag = oTestata.dTotdoc
                    End If
                End If
            Else
                ' In domestic currency only the cap applies, and the currency gift total is
                ' cleared.
                If oTestata.dTotomag > oTestata.dTotdoc And oTestata.dTotdoc > 0 Then
                    oTestata.dTotomag = oTestata.dTotdoc
                End If
                oTestata.dTotomagv = 0
            End If
            ' The amount actually due excludes gifts.
            oTestata.dTotdocsom = CLN__STD.ArrDbl(oTestata.dTotdoc - oTestata.dTotomag, oCldComm.TrovaNdec(0))
            oTestata.dTotdocsomv = CLN__STD.ArrDbl(oTestata.dTotdocv - oTestata.dTotomagv, nNumDec)

            'Rimanenza
            ' *********************************************************************************
            If oPar.strNomProg = "BSPABOLL" Then
                ' For BSPABOLL the amount payable is the total minus withholding and other
                ' contributions. Example: withholding base 1000, taxable share 50% and rate 20%
                ' give dEdRitenut 100.
                oTestata.dEdTotdapagare = oTestata.dTotdoc
                oTestata.dEdRitenut = CLN__STD.ArrDbl(oTestata.dBaseRit * oTestata.dEdPercomp / 100 * oTestata.dEdPerrite / 100, oCldComm.TrovaNdec(0))
                oTestata.dEdTotdapagare = oTestata.dEdTotdapagare - oTestata.dEdRitenut - oTestata.dEdAltriprev

                oTestata.dRimanenza = CLN__STD.ArrDbl(oTestata.dEdTotdapagare - oTestata.dPagato - oTestata.dAbbuono, oCldComm.TrovaNdec(0))
                oTestata.dRimanenzav = 0
            Else
                ' For other programs the remaining amount also takes the second payment and the
                ' change (dResto). The currency side subtracts only the first payment and the
                ' discount.
                oTestata.dRimanenza = CLN__STD.ArrDbl(oTestata.dTotdocsom - oTestata.dPagato - oTestata.dPagato2 + oTestata.dResto - oTestata.dAbbuono, oCldComm.TrovaNdec(0)) 'Rimanenza di norma = totdoc
                oTestata.dRimanenzav = CLN__STD.ArrDbl(oTestata.dTotdocsomv - oTestata.dPagatov - oTestata.dAbbuonov, nNumDec)
            End If


            ' For BSVEFADI and BSVEFDIN with prepayments, a leftover below the tolerance is
            ' written off. Mode 1 moves it into the discount and any other positive mode moves it
            ' into the paid amount. Example: leftover 0.03 with tolerance 0.05 in mode 1 adds 0.03
            ' to dAbbuono and clears dRimanenza.
            If (oPar.strNomProg = "BSVEFADI" Or oPar.strNomProg = "BSVEFDIN") And oPar.nGestScostAcconti > 0 And (oTestata.dPagato > 0 Or oTestata.dPagato2 > 0) Then
                If System.Math.Abs(oTestata.dRimanenza) < oPar.dImpoScostAcconti Then
                    If oPar.nGestScostAcconti = 1 Then
                        oTestata.dAbbuono = oTestata.dAbbuono + oTestata.dRimanenza
                        oTestata.dAbbuonov = oTestata.dAbbuonov + oTestata.dRimanenzav
                        oTestata.dRimanenza = 0
                        oTestata.dRimanenzav = 0
                    Else
                        oTestata.dPagato = oTestata.dPagato + oTestata.dRimanenza
                        oTestata.dPagatov = oTestata.dPagatov + oTestata.dRimanenzav
                        oTestata.dRimanenza = 0
                        oTestata.dRimanenzav = 0
                    End If
                End If
            End If
            ' *********************************************************************************

            Return True

        Catch ex As Exception
            ' Any failure is passed through GestError and rethrown as NTSException, so callers get
            ' an exception rather than False.
            Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try


    End Function



End Class
