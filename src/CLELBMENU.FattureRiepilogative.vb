' Builds the totals of a summary invoice header from a list of delivery notes, filling the shared
' output header (oTestata) and line array (oCorpo) that the Calcola0, Calcola1 and Calcola2 steps
' work on. For each note the method loads its lines, reverses quantities when a return note is
' being credited, and adds the note's header amounts (accessory costs, packing, payments, parcels,
' weights, commissions) to oTestata. The lines are then calculated either once per note or once on
' an aggregated set (bCalcolaRagg). Collection charges and stamp duty are then recomputed, and
' Calcola2 is run a second time if the stamp duty changed.
Imports System
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports SytaVan.CLN__STD
Imports SytaVan.CLN_SQL
Imports System.Threading.Thread


Partial Public Class CLELBMENU
    Inherits CLE__BASN

    ' Calcola la testata del documento relativo alle fatture differite di acquisto
    Public Overridable Function CalcolaDocFattureRieplig(ByVal strDitta As String, ByVal oParams As Parametri, ByRef dtrTestata As DataRow, ByRef dtrTestataC As DataRow, ByRef dttElencoDDT As DataTable, _
                                                         ByRef Testata As OutTestata, ByRef strError As String, ByRef bCalcolaRagg As Boolean) As Boolean
        ' Filled by the currency conversion calls on collection charges and stamp duty. The method
        ' returns True whenever no exception occurs; any failure is rethrown as an NTSException
        ' built by GestError.
        Dim bConvFlag As Boolean
        ' Imposto le collezioni per mantenere i valori dei totali per aliquota
        Dim dImponibili(8) As Decimal
        Dim dImponibiliV(8) As Decimal
        Dim dImponibiliCIVA(8) As Decimal
        Dim bRit As Boolean
        Dim dtrDDt As DataRow
        Dim dttRighe As New DataTable
        Dim dttPaga As New DataTable
        Dim dBolliIniziali As Decimal = 0
        ' Company setting read once, default "0"; when true, lines of "B" notes billed on a "K"
        ' header are negated.
        Dim bStornaDDTResoForn As Boolean = CBool(oCldComm.GetSettingBusDitt(strDitta, "BSVEFDIN", "OPZIONI", ".", "StornaDDTResoForn", "0", " ", "0"))
        ' Sign applied to each note's parcel count; reset to 1 at the start of every note.
        Dim nSegno As Integer = 1
        Try
            ' oPar and oTestata are class-level state read and written by Calcola0, Calcola1,
            ' Calcola2 and CalcolaBolli, so they must be set before any of those calls.
            oPar = oParams
            oTestata = Testata

            ' Calcola0 must run before any note is processed; if it returns False the whole
            ' calculation is skipped and the method still returns True.
            bRit = Calcola0()
            If bRit = True Then
                For Each dtrDDt In dttElencoDDT.Rows

                    ' dttRighe is reused for every note and is refilled with the current note's
                    ' lines.
                    Call oCldComm.GetDDTPerCalcoladoc(strDitta, dtrDDt("tm_tipork").ToString, NTSCInt(dtrDDt("tm_anno")), dtrDDt("tm_serie").ToString, NTSCInt(dtrDDt("tm_numdoc")), dttRighe)
                    ' A note with no lines stops the calculation; the message is appended to
                    ' strError and raised through the Catch below.
                    bRit = (dttRighe.Rows.Count = 0)

                    If bRit Then
                        strError += oApp.Tr(Me, 128722727616718750, "Attenzione! Esiste una o più bolle senza righe. Impossibile continuare.") & vbNewLine
                        Throw (New NTSException(strError))
                    Else

                        nSegno = 1

                        ' Se il tipo DDT di testata e' nota e anche le righe d'origine sono bolle e devo stornare allora devo mettere le righe negative
                        bRit = NTSCStr(dtrTestata("tm_tipork")) = "K" And NTSCStr(dtrDDt("tm_tipork")) = "B" And bStornaDDTResoForn
                        If bRit Then
                            nSegno = -1

                            For Each oRow As DataRow In dttRighe.Rows
                                ' Example: a line with 3 parcels and quantity 10 becomes -3 and
                                ' -10, so the note is subtracted from the invoice.
                                oRow("mm_colli") = NTSCDec(oRow("mm_colli")) * -1
                                oRow("mm_quant") = NTSCDec(oRow("mm_quant")) * -1
                            Next

                            ' Commits the negated values so the rows are passed on as unchanged
                            ' data.
                            dttRighe.AcceptChanges()
                        End If

                        '*******************************************************************
                        'Aggiorno le variabili delle spese e sconti con quelle della testata
                        '*******************************************************************
                        With dtrTestata
                            ' Flags, discounts, currency and exchange rate come from the invoice
                            ' header, not the note, so every iteration sets the same values.
                            bSpeinc = False
                            bBolli = False
                            bScorp = False

                            If .Item("tm_flspinc").ToString = "S" Then bSpeinc = True
                            If .Item("tm_flbolli").ToString = "S" Then bBolli = True
                            If .Item("tm_scorpo").ToString = "S" Then bScorp = True

                            dScont1 = NTSCDec(.Item("tm_scont1"))
                            dScont2 = NTSCDec(.Item("tm_scont2"))
                            dScoPag = NTSCDec(.Item("tm_scopag"))
                            nValuta = NTSCInt(.Item("tm_valuta"))
                            dCambio = NTSCDec(.Item("tm_cambio"))

                            oTestata.dSpeinc = NTSCDec(.Item("tm_speinc"))
                            oTestata.dSpeincv = NTSCDec(.Item("tm_speincv"))

                            ' Assegno i bolli e i totali merce solo se presenti
                            If .Item("tm_flscdb").ToString = "S" Then
                                oTestata.dBolli = NTSCDec(.Item("tm_bolli"))
                                oTestata.dBolliv = NTSCDec(.Item("tm_bolliv"))

                                dTotomagLocal = NTSCDec(.Item("tm_totomag"))
                                dTotomagvLocal = NTSCDec(.Item("tm_totomagv"))
                                ' Columns suffixed 1 to 8 map to array indexes 0 to 7.
                                For nCont As Integer = 0 To 7
                                    oTestata.nCodiva(nCont) = NTSCInt(dtrTestata.Item("tm_codiva_" & (nCont + 1).ToString))

                                    oTestata.dImponib(nCont) = NTSCDec(dtrTestata.Item("tm_imponib_" & (nCont + 1).ToString))
                                    oTestata.dImposta(nCont) = NTSCDec(dtrTestata.Item("tm_imposta_" & (nCont + 1).ToString))
                                    oTestata.dImponibv(nCont) = NTSCDec(dtrTestata.Item("tm_imponibv_" & (nCont + 1).ToString))
                                    oTestata.dImpostav(nCont) = NTSCDec(dtrTestata.Item("tm_impostav_" & (nCont + 1).ToString))
                                Next

                                ' Ledger columns suffixed 1 to 20 come from dtrTestataC, the
                                ' second header row, and map to indexes 0 to 19.
                                For nCont As Integer = 0 To 19
                                    oTestata.nCcontr(nCont) = NTSCInt(dtrTestataC.Item("tm_ccontr_" & (nCont + 1).ToString))

                                    oTestata.dImpocont(nCont) = NTSCDec(dtrTestataC.Item("tm_impcont_" & (nCont + 1).ToString))
                                    oTestata.dImpcontv(nCont) = NTSCDec(dtrTestataC.Item("tm_impcontv_" & (nCont + 1).ToString))
                                Next
                            Else
                                ' Otherwise the stamp duty of each note is added, so the header
                                ' carries the sum over all notes.
                                With oTestata
                                    .dBolli += NTSCDec(dtrDDt.Item("tm_bolli"))
                                    .dBolliv += NTSCDec(dtrDDt.Item("tm_bolliv"))
                                End With
                            End If

                            ' Pero' mantengo sempre i vari tipi di dati delle spese accessorie, imballo, ...
                            ' i pagamenti e gli arrotondamenti anche nel caso in cui si lavori a doc. fiscali.
                            strTipork = .Item("tm_tipork").ToString
                            dtDatDoc = NTSCDate(.Item("tm_datdoc"))
                            dtDatapag = NTSCDate(.Item("tm_datapag"))
                            nCodntra = NTSCInt(.Item("tm_codntra"))
                            nCodese = NTSCInt(.Item("tm_codese"))
                            lConto = NTSCInt(.Item("tm_conto"))
                            nCodPaga = NTSCInt(.Item("tm_codpaga"))

                            With oTestata
                                ' Importi delle spese accessorie (EUR e VAL)
                                .dSpeacc += NTSCDec(dtrDDt.Item("tm_speacc"))
                                .dSpeaccv += NTSCDec(dtrDDt.Item("tm_speaccv"))
                                ' Imballo
                                .dSpeimb += NTSCDec(dtrDDt.Item("tm_speimb"))
                                .dSpeimbv += NTSCDec(dtrDDt.Item("tm_speimbv"))
                                ' Pagamento
                                .dPagato += NTSCDec(dtrDDt.Item("tm_pagato"))
                                .dPagatov += NTSCDec(dtrDDt.Item("tm_pagatov"))
                                .dPagato2 += NTSCDec(dtrDDt.Item("tm_pagato2"))

                                .dResto += NTSCDec(dtrDDt.Item("tm_resto"))
                                .dAbbuono += NTSCDec(dtrDDt.Item("tm_abbuono"))
                                .dAbbuonov += NTSCDec(dtrDDt.Item("tm_abbuonov"))
                            End With

                            ' Coste aggiunte per calcolare in modo corretto i totali
                            oParams.bCalcolaColli = False
                            oParams.bCalcolaPesoLordo = False
                            oParams.bCalcolaPesoNetto = False

                            With oTestata
                                ' Only the parcel count takes nSegno. Example: a reversed note
                                ' with 4 parcels and 12 kg adds -4 parcels but +12 kg.
                                .dTotcoll += NTSCDec(dtrDDt.Item("tm_totcoll")) * nSegno
                                .dPeso += NTSCDec(dtrDDt.Item("tm_peso"))
                                .dPesonetto += NTSCDec(dtrDDt.Item("tm_pesonetto"))
                            End With

                            ' Commissions are likewise summed from the notes instead of being
                            ' recalculated.
                            oParams.bNonCalcolaProvvig = True

                            With oTestata
                                ' Importi provvigioni
                                .dImpprov += NTSCDec(dtrDDt.Item("tm_impprov"))
                                .dTotprov += NTSCDec(dtrDDt.Item("tm_totprov"))
                                .dTotprov2 += NTSCDec(dtrDDt.Item("tm_totprov2"))
                            End With
                        End With

                        ' Per-note mode: the lines of each note are calculated as soon as they are
                        ' loaded.
                        If bCalcolaRagg = False Then
                            ' ReDim takes the upper bound, so 3 lines give 4 OutCorpo slots (0 to
                            ' 3), each created below.
                            ReDim oCorpo(dttRighe.Rows.Count)

                            For nCount As Integer = 0 To oCorpo.Length - 1
                                oCorpo(nCount) = New OutCorpo
                            Next

                            ' Calcola1 receives the table that owns dtrTestataC, not the row
                            ' itself.
                            Call Calcola1(strDitta, dtrTestata, dtrTestataC.Table, dttRighe)
                        End If
                    End If
                Next

                ' Aggregated mode: the lines of all notes are fetched together and calculated
                ' once. The per-note loop has already run the empty-line check and added the
                ' header amounts.
                If bCalcolaRagg = True Then
                    Call oCldComm.GetDDTPerCalcoladocRagg(strDitta, dttElencoDDT, dttRighe)
                    ' Same reversal of the "B" lines as in the per-note loop.
                    If NTSCStr(dtrTestata("tm_tipork")) = "K" And bStornaDDTResoForn Then
                        ' Only lines whose own mm_tipork is "B" are negated, matching the per-note
                        ' rule for the aggregated set.
                        For Each oRow As DataRow In dttRighe.Select("mm_tipork = 'B'")
                            oRow("mm_colli") = NTSCDec(oRow("mm_colli")) * -1
                            oRow("mm_quant") = NTSCDec(oRow("mm_quant")) * -1
                        Next
                        dttRighe.AcceptChanges()
                    End If

                    ' Same sizing as in per-note mode: one more slot than there are rows.
                    ReDim oCorpo(dttRighe.Rows.Count)

                    For nCount As Integer = 0 To oCorpo.Length - 1
                        oCorpo(nCount) = New OutCorpo
                    Next

                    Call Calcola1(strDitta, dtrTestata, dtrTestataC.Table, dttRighe)
                End If

                ' Collection charges are recalculated only when header values are not being taken
                ' as given (tm_flscdb not "S").
                If NTSCStr(dtrTestata("tm_flscdb")) <> "S" Then
                    ' Devo cercarmi tutti dati relativi alla testata dalla tabella della condizione di pagamento.
                    bRit = (oParams.bNew = False) AndAlso NTSCInt(dtrTestata("tm_codpaga")) = NTSCInt(dtrTestata("tm_codpaga", DataRowVersion.Original))
                    If Not bRit Then

                        ' Looks up the payment code in TABPAGA, filling dttPaga.
                        Call oCldComm.ValCodiceDb(NTSCInt(dtrTestata("tm_codpaga")).ToString, strDitta, "TABPAGA", "N", "", dttPaga, "", "", "")
                        bRit = (dttPaga.Rows.Count > 0)
                        ' If the payment code is not found, tm_speinc keeps its current value.
                        If bRit Then
                            If dtrTestata.Item("tm_flspinc").ToString = "S" Then
                                dtrTestata.Item("tm_speinc") = NTSCDec(dttPaga.Rows.Item(0).Item("tb_speinca"))
                            Else
                                dtrTestata.Item("tm_speinc") = 0
                            End If
                        End If

                        dttPaga.Clear()

                        ' Calcolo le sp.ef. in val.estera
                        bRit = NTSCInt(dtrTestata("tm_valuta")) <> 0
                        If bRit Then
                            dtrTestata("tm_speincv") = oCldComm.ConvImpEur(False, _
                                                                           NTSCDec(dtrTestata("tm_speinc")), _
                                                                           NTSCInt(dtrTestata("tm_valuta")), _
                                                                           NTSCDate(dtrTestata("tm_datdoc")), _
                                                                           NTSCDec(dtrTestata("tm_cambio")), _
                                                                           bConvFlag)
                            dtrTestata("tm_speinc") = oCldComm.ConvImpValuta(strDitta, _
                                                                             False, _
                                                                             NTSCDec(dtrTestata("tm_speincv")), _
                                                                             NTSCInt(dtrTestata("tm_valuta")), _
                                                                             NTSCDate(dtrTestata("tm_datdoc")), _
                                                                             NTSCDec(dtrTestata("tm_cambio")), _
                                                                             bConvFlag)
                        End If
                        ' The header fields, updated or not, become the output values for
                        ' collection charges.
                        oTestata.dSpeinc = NTSCDec(dtrTestata("tm_speinc"))
                        oTestata.dSpeincv = NTSCDec(dtrTestata("tm_speincv"))
                    End If
                End If

                ' Snapshot of the ledger total and taxable amounts taken before Calcola2 modifies
                ' them.
                Dim dTotimpocontrSalv As Decimal = oTestata.dTotimpocontr

                For nCont As Integer = 0 To 8
                    dImponibili(nCont) = oTestata.dImponib(nCont)
                    dImponibiliV(nCont) = oTestata.dImponibv(nCont)
                    dImponibiliCIVA(nCont) = oTestata.dImponibciva(nCont)
                Next

                ' First totals pass; a False result skips the stamp-duty check.
                bRit = Calcola2(strDitta)
                If bRit Then
                    ' Solo se devo aggiornare gli importi della testata del documento
                    bRit = Not oPar.bSbloccaIva

                    If bRit Then
                        ' Stamp duty is recalculated when requested, when an exemption code is
                        ' set, or when duty on exempt operations must be determined.
                        If oPar.bCalcolaBolli Or oPar.nCodese <> 0 Or oPar.bDeterminaBolliSuOperazEsenti Then
                            dBolliIniziali = oTestata.dBolli

                            ' Uses the header's payment code and document date; the two-argument
                            ' overload below uses the current time instead.
                            oTestata.dBolli = Me.CalcolaBolli(strDitta, _
                                                              NTSCInt(dtrTestata("tm_codpaga")), _
                                                              NTSCDate(dtrTestata("tm_datdoc")))

                            ' Gestisco il caso che sia a documenti
                            If oCldComm.GetSettingBusDitt(strDitta, "OPZIONI", ".", ".", "TipoCalcoloBolli", "X", " ", "X") = "D" And oPar.bCalcolaBolli = False Then
                                oTestata.dBolli = 0
                            End If

                            ' A "£" header type takes the stamp duty as a negative amount.
                            If dtrTestata("tm_tipork").ToString = "£" Then
                                oTestata.dBolli = oTestata.dBolli * -1
                            End If

                            ' The second pass happens only on a real change. Example: initial 2.00
                            ' and computed 2.00 means no rerun.
                            If oTestata.dBolli <> dBolliIniziali Then
                                ' As for collection charges, the duty is converted to currency and
                                ' back so both values match.
                                If NTSCInt(dtrTestata("tm_valuta")) <> 0 Then
                                    oTestata.dBolliv = oCldComm.ConvImpEur(False, _
                                                                           oTestata.dBolli, _
                                                                           NTSCInt(dtrTestata("tm_valuta")), _
                                                                           NTSCDate(dtrTestata("tm_datdoc")), _
                                                                           NTSCDec(dtrTestata("tm_cambio")), _
                                                                           bConvFlag)
                                    oTestata.dBolli = oCldComm.ConvImpValuta(strDitta, _
                                                                             False, _
                                                                             oTestata.dBolliv, _
                                                                             NTSCInt(dtrTestata("tm_valuta")), _
                                                                             NTSCDate(dtrTestata("tm_datdoc")), _
                                                                             NTSCDec(dtrTestata("tm_cambio")), _
                                                                             bConvFlag)
                                End If

                                ' Restores the values saved before the first Calcola2 call, so the
                                ' rerun starts from the same base with only the stamp duty
                                ' changed.
                                oTestata.dTotimpocontr = dTotimpocontrSalv
                                For nCont As Integer = 0 To 8
                                    oTestata.dImponib(nCont) = dImponibili(nCont)
                                    oTestata.dImponibv(nCont) = dImponibiliV(nCont)
                                    oTestata.dImponibciva(nCont) = dImponibiliCIVA(nCont)
                                Next

                                bRit = Calcola2(strDitta)
                            End If
                        End If
                    End If
                End If
            End If

            ' Reached after both the successful and the skipped paths; the results of Calcola0 and
            ' Calcola2 are not returned.
            Return True

        Catch ex As Exception
            ' Every exception, including the empty-note one, is rewrapped through GestError.
            Throw (New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False)))
        Finally
            ' The working tables are emptied whether the method succeeds or fails.
            dttRighe.Clear()
            dttPaga.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Overload without a date: delegates to the three-argument version using the current date and
    ''' time; errors are rewrapped as NTSException.
    ''' </summary>
    Public Overridable Function CalcolaBolli(ByVal strDitta As String, ByVal nCodpaga As Integer) As Decimal
        Try
            Return CalcolaBolli(strDitta, nCodpaga, Now)
        Catch ex As Exception
            Throw (New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

End Class
