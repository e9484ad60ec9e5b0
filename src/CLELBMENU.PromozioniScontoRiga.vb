' Applies promotion rules to document rows held as DataRows. Each CalcolaPromozioni_* method takes
' one promotion row (tb_* and xx_* fields) and an array of document rows (ec_* fields), then walks
' the rows and writes discounts, a price list code, difference amounts or agent commissions into
' them. The percentage-discount and price-list appliers follow the same steps for each row.
' CalcolaPromozioni_CheckMaxPerDocu may end the loop, and
' CalcolaPromozioni_AggiornaPromozioneDiRiga decides whether the row takes the promotion.
' CalcolaPromozioni_AggiornaPromozioneDiRigaOut and CalcolaPromozioni_AnnullaScontiRiga run next,
' and finally the row's index in oPromozioni.dttEc is sent in a SettaValoriRiga event. Errors go
' through GestError and are either rethrown as NTSException or raised as an event, in which case
' the Boolean methods return False.
Option Strict Off
Option Explicit On

Partial Public Class CLELBMENU
    Inherits CLE__BASN

    ''' <summary>
    ''' Writes a promotion's chain of percentage discounts into each row: step 0 goes to ec_scontp
    ''' and nonzero steps 1 to 6 go to ec_scont1..ec_scont6. The dScontoTotalePromo array is
    ''' refilled for every row and must have at least seven elements, because the write loop below
    ''' reads indices 1 to 6.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_ScontoRigaPerc(ByVal dtrPromo As DataRow, _
                                                           ByRef dtrRow() As DataRow, _
                                                           ByRef dScontoTotalePromo() As Decimal, _
                                                           ByVal oPromozioni As NTSPromozioni) As Boolean
        Dim dtrProm As DataRow
        Dim dSconto As Decimal
        Dim nCont As Integer
        Dim nCont2 As Integer
        Dim dScontoPromo As Decimal
        Dim dScontoRiga As Decimal
        Dim i As Integer
        ' Passed to CalcolaPromozioni_CheckMaxPerDocu on every row, so any value that method keeps
        ' in it carries over from one row to the next.
        Dim dQtaMaxDaApplicare As Decimal = 0

        Try

            dtrProm = dtrPromo

            ' The discount array is recomputed for each row because compounding with an existing
            ' type P promotion depends on that row's own discounts.
            For nCont = 0 To dtrRow.Length - 1

                For i = 0 To dScontoTotalePromo.Length - 1

                    dSconto = 0
                    If i = 0 Then
                        ' Step 0 comes from tb_sconto and steps 1 and up come from tb_scont1,
                        ' tb_scont2 and so on of the same promotion row. dSconto keeps the plain
                        ' promotion value so it can still be used after the array slot is
                        ' overwritten for compounding.
                        dSconto = NTSCDec(dtrProm("tb_sconto"))
                    Else
                        dSconto = NTSCDec(dtrPromo("tb_scont" & i))
                    End If
                    dScontoTotalePromo(i) = dSconto

                    ' This is checked once per discount step. When the row already carries a
                    ' promotion of type "P", the step is compounded with the row's discount of the
                    ' same step (ec_scontp for step 0): 20 then 10 gives 28.
                    If CalcolaPromozioni_ScontoRigaPerc_VerificaAltraPromoApplicata(dtrPromo.Table, dtrRow(nCont)) Then
                        ' Row discount and promotion discount are combined as remaining-price
                        ' factors: 100 minus the row's step gives the share still to pay, and that
                        ' share is scaled by the promotion's remaining share.
                        dScontoTotalePromo(i) = 100 - NTSCDec(dtrRow(nCont)(If(i = 0, "ec_scontp", "ec_scont" & i)))
                        dScontoTotalePromo(i) = dScontoTotalePromo(i) * ((100 - dSconto) / 100)
                        dScontoTotalePromo(i) = 100 - dScontoTotalePromo(i)
                    End If
                Next

                ' When tb_flscontsup is "S", the promotion replaces the row's discounts only if
                ' its overall discount is strictly greater than what the row already has. Rows
                ' that fail this test are left untouched.
                If NTSCStr(dtrProm("tb_flscontsup")) = "S" Then
                    dScontoRiga = 100
                    dScontoRiga = dScontoRiga - NTSCDec(dtrRow(nCont)("ec_scont1"))
                    dScontoRiga = dScontoRiga * ((100 - NTSCDec(dtrRow(nCont)("ec_scont2"))) / 100)
                    dScontoRiga = dScontoRiga * ((100 - NTSCDec(dtrRow(nCont)("ec_scont3"))) / 100)
                    dScontoRiga = dScontoRiga * ((100 - NTSCDec(dtrRow(nCont)("ec_scont4"))) / 100)
                    dScontoRiga = dScontoRiga * ((100 - NTSCDec(dtrRow(nCont)("ec_scont5"))) / 100)
                    dScontoRiga = dScontoRiga * ((100 - NTSCDec(dtrRow(nCont)("ec_scont6"))) / 100)
                    ' The row's overall discount compounds only ec_scont1..ec_scont6 and leaves
                    ' out ec_scontp. For example, 10 and 10 give 100*0.9*0.9 = 81 still to pay, so
                    ' the row discount is 19.
                    dScontoRiga = 100 - dScontoRiga
                    dScontoPromo = 100
                    dScontoPromo = dScontoPromo - dScontoTotalePromo(0)
                    For i = 1 To dScontoTotalePromo.Length - 1
                        dScontoPromo = dScontoPromo * ((100 - dScontoTotalePromo(i)) / 100)
                    Next
                    ' The promotion's overall discount compounds every step, including step 0.
                    ' With steps 15 and 5, 100*0.85*0.95 = 80.75 still to pay, so the promotion
                    ' discount is 19.25, which beats 19.
                    dScontoPromo = 100 - dScontoPromo
                    If dScontoPromo <= dScontoRiga Then
                        ' Jumps to the end of the loop body, so the row is not counted by the
                        ' maximum check and is not marked with the promotion.
                        GoTo EsciDoNext
                    End If
                End If

                ' A False result stops the whole loop, so this row and all later rows keep their
                ' values.
                If Not CalcolaPromozioni_CheckMaxPerDocu(dQtaMaxDaApplicare, _
                                                    dtrPromo, _
                                                    dtrRow, _
                                                    nCont, _
                                                    oPromozioni) Then Exit For

                ' A row refused here has already passed the maximum check above. It is skipped
                ' without any discount being written.
                If Not CalcolaPromozioni_AggiornaPromozioneDiRiga(NTSCInt(dtrProm("tb_codrepr")), _
                                                            dtrRow(nCont)) Then
                    Continue For
                End If

                CalcolaPromozioni_AggiornaPromozioneDiRigaOut(NTSCInt(dtrPromo("tb_codrepr")), dtrRow(nCont))

                ' Step 0 is always written, even when it is zero, while steps 1 to 6 below are
                ' written only when they are nonzero.
                dtrRow(nCont)("ec_scontp") = dScontoTotalePromo(0)

                ' Runs after ec_scontp is set and before ec_scont1..ec_scont6 are written.
                ' Whatever it does to the row, the nonzero promotion steps are written after it.
                CalcolaPromozioni_AnnullaScontiRiga(dtrPromo, dtrRow(nCont))
                For j As Integer = 1 To 6
                    If dScontoTotalePromo(j) <> 0 Then
                        dtrRow(nCont)("ec_scont" & j) = dScontoTotalePromo(j)
                        ' Each discount written by the promotion also sets its ec_flscNmod flag to
                        ' "N".
                        dtrRow(nCont)("ec_flsc" & j & "mod") = "N"
                    End If
                Next

                ' Finds the row's position in oPromozioni.dttEc by reference identity, not by
                ' value. If the row is not in that table, no SettaValoriRiga event is raised.
                For nCont2 = 0 To oPromozioni.dttEc.Rows.Count - 1
                    If oPromozioni.dttEc.Rows(nCont2) Is dtrRow(nCont) Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("SettaValoriRiga", nCont2.ToString))
                        Exit For
                    End If
                Next

EsciDoNext:

            Next

            dtrProm = Nothing

            CalcolaPromozioni_ScontoRigaPerc = True

        Catch ex As Exception
            ' GestErrorCallThrow decides between rethrowing and raising the error as an event. In
            ' the second case the function ends without setting its result, so it returns False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
        End Try

    End Function

    ''' <summary>
    ''' Returns True when one of the promotion codes already stored on the row
    ''' (ec_codrepr1..ec_codrepr6) matches a promotion in dttPromo whose tb_tipopr is "P". The scan
    ''' stops at the first zero code, so codes stored after an empty slot are never examined.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_ScontoRigaPerc_VerificaAltraPromoApplicata(ByVal dttPromo As DataTable, _
                                                                                       ByVal dtrEc As DataRow) As Boolean
        Dim dtrRows() As DataRow
        Dim nCodrepr As Integer
        Dim nIndice As Integer

        Try

            For nIndice = 1 To 6

                nCodrepr = NTSCInt(dtrEc("ec_codrepr" & nIndice))

                If nCodrepr = 0 Then Exit For

                ' The filter is built from an integer, so the code needs no quoting. When a code
                ' has no match in the table, the scan moves on to the next slot.
                dtrRows = dttPromo.Select("tb_codrepr = " & nCodrepr)

                If dtrRows.Length > 0 Then
                    ' Only the first matching promotion row is tested.
                    If NTSCStr(dtrRows(0)("tb_tipopr")) = "P" Then
                        CalcolaPromozioni_ScontoRigaPerc_VerificaAltraPromoApplicata = True
                        Exit Function
                    End If
                End If

            Next

            CalcolaPromozioni_ScontoRigaPerc_VerificaAltraPromoApplicata = False

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
        End Try

    End Function

    ''' <summary>
    ''' Applies a promotion that switches rows to a price list. Each accepted row gets tb_codlist in
    ''' xxo_listpromo and is then handed to the same follow-up steps and SettaValoriRiga event as
    ''' the percentage discount.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_ApplicaListino(ByVal dtrPromo As DataRow, _
                                                           ByRef dtrRow() As DataRow, _
                                                           ByVal oPromozioni As NTSPromozioni) As Boolean
        Dim dtrProm As DataRow
        Dim i As Integer
        Dim nCont As Integer
        Dim dQtaMaxDaApplicare As Decimal = 0

        Try

            dtrProm = dtrPromo

            For nCont = 0 To dtrRow.Length - 1

                If Not CalcolaPromozioni_CheckMaxPerDocu(dQtaMaxDaApplicare, _
                                                    dtrPromo, _
                                                    dtrRow, _
                                                    nCont, _
                                                    oPromozioni) Then Exit For

                If Not CalcolaPromozioni_AggiornaPromozioneDiRiga(NTSCInt(dtrProm("tb_codrepr")), _
                                                            dtrRow(nCont)) Then
                    Continue For
                End If

                ' Unlike the discount path, the list code is written before
                ' CalcolaPromozioni_AggiornaPromozioneDiRigaOut and
                ' CalcolaPromozioni_AnnullaScontiRiga are called.
                dtrRow(nCont)("xxo_listpromo") = NTSCInt(dtrProm("tb_codlist"))
                CalcolaPromozioni_AggiornaPromozioneDiRigaOut(NTSCInt(dtrPromo("tb_codrepr")), dtrRow(nCont))
                CalcolaPromozioni_AnnullaScontiRiga(dtrPromo, dtrRow(nCont))

                For i = 0 To oPromozioni.dttEc.Rows.Count - 1
                    If oPromozioni.dttEc.Rows(i) Is dtrRow(nCont) Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("SettaValoriRiga", i.ToString))
                        Exit For
                    End If
                Next

            Next

            dtrProm = Nothing

            CalcolaPromozioni_ApplicaListino = True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
        End Try

    End Function

    ''' <summary>
    ''' Returns True without reading the promotion or changing any row.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_ApplicaPromozione_Pers(ByVal dtrPromo As DataRow, _
                                                           ByRef dtrRow() As DataRow, _
                                                           ByVal oPromozioni As NTSPromozioni) As Boolean

        Try

            CalcolaPromozioni_ApplicaPromozione_Pers = True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
        End Try

    End Function

    ''' <summary>
    ''' For every row accepted by CalcolaPromozioni_AggiornaPromozioneDiRiga, stores in
    ''' ec_scpercdiff the promotion's percentage of the row value. This path has no
    ''' maximum-per-document check and raises no event.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_ScontoPercDiff(ByVal dtrPromo As DataRow, _
                                                           ByRef dtrRow() As DataRow, _
                                                           ByVal oPromozioni As NTSPromozioni) As Boolean
        Dim dtrRiga As DataRow
        Dim dtrProm As DataRow
        Dim i As Integer

        Try

            dtrProm = dtrPromo
            For i = 0 To dtrRow.Length - 1
                dtrRiga = dtrRow(i)
                If Not CalcolaPromozioni_AggiornaPromozioneDiRiga(NTSCInt(dtrProm("tb_codrepr")), dtrRiga) Then
                    Continue For
                End If
                ' ec_valore 250 with tb_sconto 12 gives 250*12/100 = 30. That result is passed to
                ' ArrDbl with oApp.NDecImporti before it is stored.
                dtrRiga("ec_scpercdiff") = ArrDbl(NTSCDec(dtrRiga("ec_valore")) * NTSCDec(dtrProm("tb_sconto")) / 100, oApp.NDecImporti)

            Next

            dtrProm = Nothing

            CalcolaPromozioni_ScontoPercDiff = True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
        End Try

    End Function

    ''' <summary>
    ''' Loops over the rows calling only CalcolaPromozioni_AggiornaPromozioneDiRiga. Whatever that
    ''' call does is the only effect on each row, since nothing follows it in the loop body.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_ScontoValoreDiff(ByVal dtrPromo As DataRow, _
                                                           ByRef dtrRow() As DataRow, _
                                                           ByVal oPromozioni As NTSPromozioni) As Boolean
        Dim dtrRiga As DataRow
        Dim dtrProm As DataRow
        Dim i As Integer

        Try

            dtrProm = dtrPromo
            For i = 0 To dtrRow.Length - 1
                dtrRiga = dtrRow(i)
                If Not CalcolaPromozioni_AggiornaPromozioneDiRiga(NTSCInt(dtrProm("tb_codrepr")), dtrRiga) Then
                    Continue For
                End If

            Next

            dtrProm = Nothing

            CalcolaPromozioni_ScontoValoreDiff = True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
        End Try

    End Function

    ''' <summary>
    ''' Like the value-difference method, the only work done on each row is the
    ''' CalcolaPromozioni_AggiornaPromozioneDiRiga call.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_OmaggioDiff(ByVal dtrPromo As DataRow, _
                                                           ByRef dtrRow() As DataRow, _
                                                           ByVal oPromozioni As NTSPromozioni) As Boolean
        Dim dtrRiga As DataRow
        Dim dtrProm As DataRow
        Dim i As Integer

        Try

            dtrProm = dtrPromo
            For i = 0 To dtrRow.Length - 1
                dtrRiga = dtrRow(i)
                If Not CalcolaPromozioni_AggiornaPromozioneDiRiga(NTSCInt(dtrProm("tb_codrepr")), dtrRiga) Then
                    Continue For
                End If

            Next

            dtrProm = Nothing

            CalcolaPromozioni_OmaggioDiff = True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
        End Try

    End Function

    ''' <summary>
    ''' Stores the promotion's percentage of the row value in a commission-difference column chosen
    ''' by the agent number in xx_nagente.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_ProvvigPercDiff(ByVal dtrPromo As DataRow, _
                                                           ByRef dtrRow() As DataRow, _
                                                           ByVal oPromozioni As NTSPromozioni) As Boolean
        Dim dtrRiga As DataRow
        Dim dtrProm As DataRow
        Dim i As Integer

        Try

            dtrProm = dtrPromo
            For i = 0 To dtrRow.Length - 1
                dtrRiga = dtrRow(i)
                If Not CalcolaPromozioni_AggiornaPromozioneDiRiga(NTSCInt(dtrProm("tb_codrepr")), dtrRiga) Then
                    Continue For
                End If
                ' With xx_nagente 1, ec_valore 200 and tb_sconto 3, ec_prov1percdiff receives
                ' 200*3/100 = 6, passed to ArrDbl with oApp.NDecImporti.
                dtrRiga("ec_prov" & NTSCInt(dtrProm("xx_nagente")) & "percdiff") = _
                    ArrDbl(NTSCDec(dtrRiga("ec_valore")) * NTSCDec(dtrProm("tb_sconto")) / 100, oApp.NDecImporti)

            Next

            dtrProm = Nothing

            CalcolaPromozioni_ProvvigPercDiff = True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
        End Try

    End Function

    ''' <summary>
    ''' Per row, only CalcolaPromozioni_AggiornaPromozioneDiRiga is called, and its result changes
    ''' nothing else.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_ProvvigValoreDiff(ByVal dtrPromo As DataRow, _
                                                           ByRef dtrRow() As DataRow, _
                                                           ByVal oPromozioni As NTSPromozioni) As Boolean
        Dim dtrRiga As DataRow
        Dim dtrProm As DataRow
        Dim i As Integer

        Try

            dtrProm = dtrPromo
            For i = 0 To dtrRow.Length - 1
                dtrRiga = dtrRow(i)
                If Not CalcolaPromozioni_AggiornaPromozioneDiRiga(NTSCInt(dtrProm("tb_codrepr")), dtrRiga) Then
                    Continue For
                End If

            Next

            dtrProm = Nothing

            CalcolaPromozioni_ProvvigValoreDiff = True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
        End Try

    End Function

    ''' <summary>
    ''' Per row, only CalcolaPromozioni_AggiornaPromozioneDiRiga is called. No premium value is
    ''' written to the row here.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_PremioDiff(ByVal dtrPromo As DataRow, _
                                                           ByRef dtrRow() As DataRow, _
                                                           ByVal oPromozioni As NTSPromozioni) As Boolean
        Dim dtrRiga As DataRow
        Dim dtrProm As DataRow
        Dim i As Integer


        Try

            dtrProm = dtrPromo
            For i = 0 To dtrRow.Length - 1
                dtrRiga = dtrRow(i)
                If Not CalcolaPromozioni_AggiornaPromozioneDiRiga(NTSCInt(dtrProm("tb_codrepr")), dtrRiga) Then
                    Continue For
                End If

            Next

            dtrProm = Nothing

            CalcolaPromozioni_PremioDiff = True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
        End Try

    End Function

    ''' <summary>
    ''' Sets an agent commission percentage from tb_sconto on each accepted row. It uses the same
    ''' maximum check and promotion marking as the discount path, but it does not cancel discounts
    ''' and raises no SettaValoriRiga event.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_ProvvigioneAgentePerc(ByVal dtrPromo As DataRow, _
                                                           ByRef dtrRow() As DataRow, _
                                                           ByVal oPromozioni As NTSPromozioni) As Boolean
        Dim dtrProm As DataRow
        Dim strProvvSuff As String = ""
        Dim i As Integer
        Dim dQtaMaxDaApplicare As Decimal = 0

        Try

            dtrProm = dtrPromo
            ' Agent 2 uses ec_provv2 and ec_flprov2mod. Any other agent number uses ec_provv and
            ' ec_flprov1mod.
            If NTSCInt(dtrProm("xx_nagente")) = 2 Then
                strProvvSuff = "2"
            End If

            For i = 0 To dtrRow.Length - 1

                If NTSCStr(dtrProm("tb_flscontsup")) = "S" Then
                    ' With tb_flscontsup "S", a row is skipped when its current commission is not
                    ' above the promotion's. For a promotion of 4, a row at 3 is skipped and a row
                    ' at 5 goes on to be set to 4. Skipped rows never reach the maximum check, so
                    ' they are not counted there.
                    If NTSCDec(dtrRow(i)("ec_provv" & strProvvSuff)) <= NTSCDec(dtrPromo("tb_sconto")) Then Continue For
                End If

                If Not CalcolaPromozioni_CheckMaxPerDocu(dQtaMaxDaApplicare, _
                                                    dtrPromo, _
                                                    dtrRow, _
                                                    i, _
                                                    oPromozioni) Then Exit For

                If Not CalcolaPromozioni_AggiornaPromozioneDiRiga(NTSCInt(dtrProm("tb_codrepr")), dtrRow(i)) Then
                    Continue For
                End If

                CalcolaPromozioni_AggiornaPromozioneDiRigaOut(NTSCInt(dtrPromo("tb_codrepr")), dtrRow(i))
                ' A zero tb_sconto still marks the row through the two calls above but leaves the
                ' commission and its flag unchanged.
                If NTSCDec(dtrPromo("tb_sconto")) <> 0 Then
                    dtrRow(i)("ec_provv" & strProvvSuff) = NTSCDec(dtrPromo("tb_sconto"))
                    dtrRow(i)("ec_flprov" & NTSCStr(IIf(strProvvSuff.Length = 0, "1", strProvvSuff)) & "mod") = "N"
                End If

            Next

            dtrProm = Nothing

            CalcolaPromozioni_ProvvigioneAgentePerc = True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
        End Try

    End Function

    ''' <summary>
    ''' Builds extra filter conditions that restrict rows to ones not linked to other documents or
    ''' evasion data. Each condition is added only when dttEc has the column, and each starts with "
    ''' AND ", so the result must be appended to an existing condition. When bDaGPV is True the
    ''' result is empty.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_FiltroEvasione(ByVal oPromozioni As NTSPromozioni) As String
        Dim strRet As String = ""

        Try

            If oPromozioni.Parametri.bDaGPV = False Then

                If oPromozioni.dttEc.Columns.Contains("ec_oaanno") Then strRet &= " AND ec_oaanno = 0 "

                If oPromozioni.dttEc.Columns.Contains("ec_oranno") Then strRet &= " AND ec_oranno = 0 "

                If oPromozioni.dttEc.Columns.Contains("ec_npanno") Then strRet &= " AND ec_npanno = 0 "

                ' With only ec_flevas and ec_quaeva present, the result is " AND ec_flevas = 'C'
                ' AND ec_quaeva = 0 ".
                If oPromozioni.dttEc.Columns.Contains("ec_flevas") Then strRet &= " AND ec_flevas = 'C' "

                If oPromozioni.dttEc.Columns.Contains("ec_nprquaeva") Then strRet &= " AND ec_nprquaeva = 0 "

                If oPromozioni.dttEc.Columns.Contains("ec_quaeva") Then strRet &= " AND ec_quaeva = 0 "

                If oPromozioni.dttEc.Columns.Contains("ec_oqanno") Then strRet &= " AND ec_oqanno = 0 "

            End If

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
        End Try

        ' Assigned after the Try block, so if an error is only reported as an event, the
        ' conditions built before the failure are still returned.
        CalcolaPromozioni_FiltroEvasione = strRet

    End Function


End Class
