' Calculates three kinds of promotion on a document held in an NTSPromozioni object: a percentage
' footer discount, a fixed-value footer discount and an M-for-N free-goods offer on a single
' article. Each method reads the promotion's settings from a DataRow (tb_ fields), the document
' lines from an array of rows (ec_ fields) and header values from the first row of dttEt. The two
' footer methods tag each line with the promotion code through
' CalcolaPromozioni_AggiornaPromozioneDiRiga. They then insert one negative-price line at the top
' of dttEc and tag it through CalcolaPromozioni_AggiornaPromozioneDiRigaOut. The M-for-N method
' groups lines by article code, works out the free quantity and passes it to
' CalcolaPromozioni_MxNstessoArticoloApplica.
Imports System.Xml.Serialization
Imports SytaVan.CLN__STD
Imports SytaVan.CLN__SQL
Imports System.Data.SqlClient
Imports SytaVan.CLE__CLDP


Partial Public Class CLELBMENU
    Inherits CLE__BASN


    ''' <summary>
    ''' Returns True both when the discount is applied and when it is skipped. It is skipped when no
    ''' footer causal is configured, the document total is not positive, a line has all six
    ''' promotion slots taken, or the discount works out to zero. Returns False only when an
    ''' exception is reported through an event instead of rethrown. dtrPromo supplies tb_sconto as a
    ''' percentage, tb_codrepr as the promotion code and tb_desrepr as the new line's description.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_ScontoPiedePerc(ByVal dtrPromo As DataRow, ByRef dtrRow() As DataRow, ByVal oPromozioni As NTSPromozioni) As Boolean

        Dim i As Integer
        ' Set when any line has no free promotion slot left; it then blocks the whole footer
        ' discount.
        Dim bSlotPromoPieni As Boolean = False
        Dim dTotSconto As Decimal = 0
        Dim dtrRiga As DataRow

        Try

            With dtrPromo

                ' Raised before et_totdoc and the line values are read below.
                ThrowRemoteEvent(New NTSEventArgs("CalcolaTotali", ""))

                ' With no footer causal configured, the message goes out through the remote event
                ' and the method still returns True, so the caller carries on without this
                ' discount.
                If oPromozioni.Parametri.lCausaleScontiPiede = 0 Then
                    'metto un errore in log
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130631153242649380, "La promozione di piede non sarà calcolata in quanto non è stata configurata l'opzione di registro BSREGSRE\OPZIONI\CausaleScontiPiede")))
                    Return True
                End If

                ' A zero or negative document total skips the promotion entirely; control falls
                ' through to Return True with no rows changed.
                If NTSCDec(oPromozioni.dttEt.Rows(0)("et_totdoc")) > 0 Then

                    For i = 0 To dtrRow.Length - 1
                        ' A line counts as full when all six slots ec_codrepr1 to ec_codrepr6 are
                        ' nonzero. One such line anywhere in the array means no line is tagged and
                        ' no discount line is added.
                        If (NTSCDec(dtrRow(i)("ec_codrepr6")) <> 0) AndAlso _
                           (NTSCDec(dtrRow(i)("ec_codrepr5")) <> 0) AndAlso _
                           (NTSCDec(dtrRow(i)("ec_codrepr4")) <> 0) AndAlso _
                           (NTSCDec(dtrRow(i)("ec_codrepr3")) <> 0) AndAlso _
                           (NTSCDec(dtrRow(i)("ec_codrepr2")) <> 0) AndAlso _
                           (NTSCDec(dtrRow(i)("ec_codrepr1")) <> 0) Then
                            bSlotPromoPieni = True
                            Exit For
                        End If
                    Next

                    If bSlotPromoPieni = False Then

                        'declare the total discount
                        dTotSconto = CalcolaPromozioni_PromoTotaleDoc(oPromozioni) * (NTSCDec(.Item("tb_sconto")) / 100)

                        ' dTotSconto is the amount returned by CalcolaPromozioni_PromoTotaleDoc
                        ' times tb_sconto / 100; for example 200 and 5 give 10. A zero result
                        ' returns before any line is tagged or added.
                        If dTotSconto = 0 Then
                            Return True
                        End If

                        'for all the rows of the doc
                        For i = 0 To dtrRow.Length - 1
                            ' Tags every document line with the promotion code. The Boolean result
                            ' is not acted on, so a False neither stops the loop nor prevents the
                            ' discount line.
                            If Not CalcolaPromozioni_AggiornaPromozioneDiRiga(CLN__STD.NTSCInt(.Item("tb_codrepr")), dtrRow(i)) Then
                            End If
                        Next

                        'Add a new line with the total
                        oPromozioni.dttEc.Rows.InsertAt(oPromozioni.dttEc.NewRow, 0)
                        ' InsertAt both adds the new row to dttEc and places it first, so Rows(0)
                        ' is that row. Because it is in the table, it is also among the rows
                        ' scanned by the Select below.
                        dtrRiga = oPromozioni.dttEc.Rows(0)

                        'fill the new line
                        dtrRiga("ec_codart") = "D"
                        dtrRiga("ec_descr") = .Item("tb_desrepr")

                        If dtrRiga.Table.Columns.Contains("ec_causale") Then
                            ' The causal is written only where the lines table has that column, so
                            ' tables without it still accept the new row.
                            dtrRiga("ec_causale") = oPromozioni.Parametri.lCausaleScontiPiede
                        End If

                        dtrRiga("ec_quant") = 1
                        ' Operator name and ec_codrepc are filled only when bDaOfferta is False.
                        If oPromozioni.Parametri.bDaOfferta = False Then
                            dtrRiga("ec_codrepc") = oPromozioni.Parametri.strCodRepc
                            dtrRiga("ec_opnome") = oApp.User.Nome
                        End If
                        ' DataTable.Select with the aggregate MAX(ec_valore) returns the rows
                        ' whose ec_valore equals the table maximum, and the discount line takes
                        ' the VAT code of the first of them. An empty result makes the index
                        ' throw, which the Catch handles.
                        dtrRiga("ec_codiva") = oPromozioni.dttEc.Select("MAX(ec_valore) = ec_valore")(0)("ec_codiva")

                        ' When et_scorpo is N, the discount is stored net of VAT: ScorporaIva
                        ' converts it using the chosen VAT code and the result goes to ec_prezzo.
                        ' Otherwise the gross amount goes to ec_preziva.
                        If NTSCStr(oPromozioni.dttEt.Rows(0)("et_scorpo")) = "N" Then

                            ' Divides by what remains after et_scont1, et_scont2 and et_scopag, so
                            ' that once the header discounts are applied the line still takes off
                            ' dTotSconto. Example: dTotSconto 10, et_scont1 10, others 0 gives divisor
                            ' 0.9 and price -11.11, and 11.11 less 10% is 10. A header discount of
                            ' 100 makes the divisor zero, and the Catch handles the exception.
                            dtrRiga("ec_prezzo") = (-ScorporaIva(dTotSconto, NTSCInt(dtrRiga("ec_codiva")), 0)) / ((100 - NTSCDec(oPromozioni.dttEt.Rows(0)("et_scont1"))) / 100 * (100 - NTSCDec(oPromozioni.dttEt.Rows(0)("et_scont2"))) / 100 * (100 - NTSCDec(oPromozioni.dttEt.Rows(0)("et_scopag"))) / 100)
                        Else
                            ' Same header-discount compensation as the net branch, applied to the
                            ' gross amount. dTotSconto 10 with et_scont2 20 and the other two
                            ' header discounts 0 gives divisor 0.8 and ec_preziva -12.5.
                            dtrRiga("ec_preziva") = (-dTotSconto) / ((100 - NTSCDec(oPromozioni.dttEt.Rows(0)("et_scont1"))) / 100 * (100 - NTSCDec(oPromozioni.dttEt.Rows(0)("et_scont2"))) / 100 * (100 - NTSCDec(oPromozioni.dttEt.Rows(0)("et_scopag"))) / 100)
                        End If

                        ' The price and all six line discounts are flagged as not manually
                        ' changed, and the line discounts are zeroed, so the price set above is
                        ' the line's whole value.
                        dtrRiga("ec_flprzmod") = "N"
                        dtrRiga("ec_scont1") = 0
                        dtrRiga("ec_scont2") = 0
                        dtrRiga("ec_scont3") = 0
                        dtrRiga("ec_scont4") = 0
                        dtrRiga("ec_scont5") = 0
                        dtrRiga("ec_scont6") = 0
                        dtrRiga("ec_flsc1mod") = "N"
                        dtrRiga("ec_flsc2mod") = "N"
                        dtrRiga("ec_flsc3mod") = "N"
                        dtrRiga("ec_flsc4mod") = "N"
                        dtrRiga("ec_flsc5mod") = "N"
                        dtrRiga("ec_flsc6mod") = "N"
                        dtrRiga("ec_tiporiga") = "S"

                        ' The new line is tagged only after all its fields are filled, using the
                        ' Out variant rather than the one applied to the existing lines.
                        CalcolaPromozioni_AggiornaPromozioneDiRigaOut(CLN__STD.NTSCInt(.Item("tb_codrepr")), dtrRiga)

                    End If

                End If

            End With

            Return True

        Catch ex As Exception

            ' GestErrorCallThrow selects the error path. Either the formatted error is rethrown to
            ' the caller as NTSException, or it is sent as a remote event and the method returns
            ' False.
            If CLN__STD.GestErrorCallThrow() = True Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            End If

            ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))

            Return False

        End Try

    End Function


    ''' <summary>
    ''' Works like CalcolaPromozioni_ScontoPiedePerc, but the discount is the fixed amount tb_scontv
    ''' rather than a percentage of a total. A missing footer causal returns True with no message,
    ''' and a zero tb_scontv is not checked, so a zero-priced line is still added.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_ScontoPiedeValore(ByVal dtrPromo As DataRow, ByRef dtrRow() As DataRow, ByVal oPromozioni As NTSPromozioni) As Boolean

        Dim i As Integer
        Dim bSlotPromoPieni As Boolean = False
        Dim dtrRiga As DataRow

        Try

            ' Raised outside the With block here, but still before any header or line value is
            ' read.
            ThrowRemoteEvent(New NTSEventArgs("CalcolaTotali", ""))

            With dtrPromo

                If oPromozioni.Parametri.lCausaleScontiPiede = 0 Then
                    Return True
                End If

                If NTSCDec(oPromozioni.dttEt.Rows(0)("et_totdoc")) > 0 Then

                    For i = 0 To dtrRow.Length - 1
                        If (NTSCDec(dtrRow(i)("ec_codrepr6")) <> 0) AndAlso _
                           (NTSCDec(dtrRow(i)("ec_codrepr5")) <> 0) AndAlso _
                           (NTSCDec(dtrRow(i)("ec_codrepr4")) <> 0) AndAlso _
                           (NTSCDec(dtrRow(i)("ec_codrepr3")) <> 0) AndAlso _
                           (NTSCDec(dtrRow(i)("ec_codrepr2")) <> 0) AndAlso _
                           (NTSCDec(dtrRow(i)("ec_codrepr1")) <> 0) Then
                            bSlotPromoPieni = True
                            Exit For
                        End If
                    Next

                    If bSlotPromoPieni = False Then

                        'for all the rows of the doc
                        For i = 0 To dtrRow.Length - 1
                            If Not CalcolaPromozioni_AggiornaPromozioneDiRiga(CLN__STD.NTSCInt(.Item("tb_codrepr")), dtrRow(i)) Then
                            End If
                        Next

                        'Add a new line with the total
                        oPromozioni.dttEc.Rows.InsertAt(oPromozioni.dttEc.NewRow, 0)
                        dtrRiga = oPromozioni.dttEc.Rows(0)

                        'fill the new line
                        dtrRiga("ec_codart") = "D"
                        dtrRiga("ec_descr") = .Item("tb_desrepr")

                        If dtrRiga.Table.Columns.Contains("ec_causale") Then
                            dtrRiga("ec_causale") = oPromozioni.Parametri.lCausaleScontiPiede
                        End If

                        dtrRiga("ec_quant") = 1
                        If oPromozioni.Parametri.bDaOfferta = False Then
                            dtrRiga("ec_codrepc") = oPromozioni.Parametri.strCodRepc
                            dtrRiga("ec_opnome") = oApp.User.Nome
                        End If
                        dtrRiga("ec_codiva") = oPromozioni.dttEc.Select("MAX(ec_valore) = ec_valore")(0)("ec_codiva")


                        '*** 20120615 - campagne sconto imponibile/totale ivato
                        If NTSCStr(oPromozioni.dttEt.Rows(0)("et_scorpo")) = "N" Then
                            ' The fixed amount is used as it is; unlike the percentage method, it
                            ' is not divided by the header discount factor. With et_scorpo N the
                            ' net amount from ScorporaIva goes to ec_prezzo, otherwise tb_scontv
                            ' goes to ec_preziva.
                            dtrRiga("ec_prezzo") = -ScorporaIva(NTSCDec(.Item("tb_scontv")), NTSCInt(dtrRiga("ec_codiva")), 0)
                        Else
                            dtrRiga("ec_preziva") = -NTSCDec(.Item("tb_scontv"))
                        End If
                        '*** 20120615

                        dtrRiga("ec_flprzmod") = "N"
                        dtrRiga("ec_scont1") = 0
                        dtrRiga("ec_scont2") = 0
                        dtrRiga("ec_scont3") = 0
                        dtrRiga("ec_scont4") = 0
                        dtrRiga("ec_scont5") = 0
                        dtrRiga("ec_scont6") = 0
                        dtrRiga("ec_flsc1mod") = "N"
                        dtrRiga("ec_flsc2mod") = "N"
                        dtrRiga("ec_flsc3mod") = "N"
                        dtrRiga("ec_flsc4mod") = "N"
                        dtrRiga("ec_flsc5mod") = "N"
                        dtrRiga("ec_flsc6mod") = "N"
                        dtrRiga("ec_tiporiga") = "S"


                        CalcolaPromozioni_AggiornaPromozioneDiRigaOut(CLN__STD.NTSCInt(.Item("tb_codrepr")), dtrRiga)

                    End If

                End If

            End With

            Return True

        Catch ex As Exception

            If CLN__STD.GestErrorCallThrow() = True Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            End If

            ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))

            Return False

        End Try

    End Function


    ''' <summary>
    ''' Applies an M-for-N offer per article code: for every tb_quantm units bought, tb_quantm -
    ''' tb_quantn units are free. Returns True unless an exception is reported through an event
    ''' instead of rethrown.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_MxNstessoArticolo(ByVal dtrPromo As DataRow, ByRef dtrRows() As DataRow, _
                                                           ByVal oPromozioni As NTSPromozioni) As Boolean

        Dim strCodArt As String = ""
        Dim arlArtTestati As New ArrayList
        ' Free units per full group of tb_quantm; a 3-for-2 offer gives 1.
        Dim dMaxMultiplo As Decimal
        Dim dQuantAcquisto As Decimal
        Dim dQuantGratis As Decimal

        Try

            With dtrPromo

                'initialize max quantity
                dMaxMultiplo = NTSCDec(.Item("tb_quantm")) - NTSCDec(.Item("tb_quantn"))

                'for all rows
                For Each dtrRow As DataRow In dtrRows

                    'line with movements in lotto quantity
                    If CalcolaPromozioni_MxNBloccoMovQtaLotto(NTSCStr(dtrRow("ec_codart")), oPromozioni) Then
                        ' Lines whose article CalcolaPromozioni_MxNBloccoMovQtaLotto reports as
                        ' blocked are skipped without being recorded, so the check runs again for
                        ' each later line with that code.
                        Continue For
                    End If

                    'if artcode is in list of tested I pass to next
                    If arlArtTestati.Contains(NTSCStr(dtrRow("ec_codart"))) Then
                        ' Each article code is handled once: its first line triggers the totals
                        ' and later lines with the same code are skipped. ArrayList.Contains
                        ' compares the strings exactly, so codes that differ in case count as
                        ' different articles.
                        Continue For
                    End If
                    strCodArt = NTSCStr(dtrRow("ec_codart"))
                    arlArtTestati.Add(NTSCStr(dtrRow("ec_codart")))

                    'set purchase quantity to 0
                    dQuantAcquisto = 0

                    'for all rows
                    For Each Row As DataRow In dtrRows

                        'se l'articolo è diverso pass to the next
                        If strCodArt <> NTSCStr(Row("ec_codart")) Then
                            ' Sums ec_quant over every line with this code, so quantities split
                            ' across several lines add up; lines of 4 and 3 give 7.
                            Continue For
                        End If

                        'increase the purchase quantity
                        dQuantAcquisto = dQuantAcquisto + NTSCDec(Row("ec_quant"))

                    Next

                    'calculate free (over purchase)
                    dQuantGratis = Math.Floor((dQuantAcquisto * dMaxMultiplo / NTSCDec(.Item("tb_quantm"))) / dMaxMultiplo) * dMaxMultiplo

                    ' The free quantity above reduces to Floor(quantity / tb_quantm) * (tb_quantm
                    ' - tb_quantn). Example: tb_quantm 3, tb_quantn 2 and 7 bought give Floor(7/3)
                    ' = 2, times 1, so 2 are free. If tb_quantm equals tb_quantn, dMaxMultiplo is
                    ' zero, the division throws and the Catch handles it.
                    CalcolaPromozioni_CheckMaxPerDocuMxN(dQuantGratis, dtrPromo, oPromozioni)

                    'if there is free
                    If dQuantGratis >= 1 Then

                        ' Below one free unit, the article's lines are left unchanged. Otherwise
                        ' each of its lines has its discounts reset and is tagged with the
                        ' promotion code before the free quantity is applied once for the whole
                        ' article.
                        For Each Row As DataRow In dtrRows

                            'if the article is different
                            If strCodArt <> NTSCStr(Row("ec_codart")) Then
                                Continue For
                            End If

                            'reset discount and unlock the line
                            CalcolaPromozioni_AnnullaScontiRiga(dtrPromo, Row)

                            'update promotions
                            If Not CalcolaPromozioni_AggiornaPromozioneDiRiga(CLN__STD.NTSCInt(.Item("tb_codrepr")), Row) Then
                            End If

                        Next

                        'aggiungo le righe omaggio
                        CalcolaPromozioni_MxNstessoArticoloApplica(dQuantGratis, dtrRows, strCodArt, dtrPromo, oPromozioni)

                    End If

                Next

            End With

            ' Reached after every article code has been considered; articles with less than one
            ' free unit keep their lines unchanged.
            Return True

        Catch ex As Exception

            ' Same error handling as the footer discount methods: rethrow as NTSException, or
            ' report through an event and return False.
            If CLN__STD.GestErrorCallThrow() = True Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            End If

            ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))

            Return False

        End Try

    End Function


End Class
