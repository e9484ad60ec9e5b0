' Helpers for promotion calculation in CLELBMENU that work on the document rows held by an
' NTSPromozioni object (dttEc, plus the optional dttEcTc and dttMovMatr tables) and on a promotion
' record row read from TABREPR. One method builds a WHERE fragment that narrows which dttEc rows
' are considered. Others write promotion codes into per-row slots, zero a row's discounts, and cap
' how often a promotion may apply in one document using the limits in tb_nprdoc, tb_npromo and
' tb_nprclie. When that cap cuts through a line, a new dttEc row is created. The MxNSpezza helpers
' divide the quantities of matching dttEcTc and dttMovMatr rows between an old and a new line
' number.
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__STD
Imports System.Data.SqlClient


Partial Public Class CLELBMENU
    Inherits CLE__BASN

    ''' <summary>
    ''' Returns a fragment of conditions, each starting with " AND ", so the caller must append it
    ''' to an existing WHERE clause. A condition is added only for a column that exists in dttEc, so
    ''' the same call works whichever columns the table has. The result is an empty string when
    ''' bDaGPV is set or when none of the columns are present.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_FiltroEvasione_ConsideraDaOfferte(ByVal oPromozioni As NTSPromozioni) As String
        Dim strSQLWhere As String

        strSQLWhere = ""
        Try

            If Not oPromozioni.Parametri.bDaGPV Then
                If oPromozioni.dttEc.Columns.Contains("ec_oaanno") Then
                    strSQLWhere += " AND ec_oaanno = 0 "
                End If
                If oPromozioni.dttEc.Columns.Contains("ec_oranno") Then
                    strSQLWhere += " AND ec_oranno = 0 "
                End If
                If oPromozioni.dttEc.Columns.Contains("ec_npanno") Then
                    strSQLWhere += " AND ec_npanno = 0 "
                End If

                If oPromozioni.dttEc.Columns.Contains("ec_flevas") Then
                    strSQLWhere += " AND ec_flevas = 'C' "
                End If
                If oPromozioni.dttEc.Columns.Contains("ec_nprquaeva") Then
                    strSQLWhere += " AND ec_nprquaeva = 0 "
                End If
                If oPromozioni.dttEc.Columns.Contains("ec_quaeva") Then
                    strSQLWhere += " AND ec_quaeva = 0 "
                End If
            End If

        Catch objErr As Exception
            ' When GestErrorCallThrow is false, the error is sent as a remote event and execution
            ' continues after the Try, so whatever fragment had been built so far is still
            ' returned.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(objErr, Me, "", oApp.InfoError, "", False))
            Else
                Call Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(objErr, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
        Return strSQLWhere
    End Function

    ''' <summary>
    ''' Writes lCodrepr into the first of ec_codrepr1..ec_codrepr6 that is either 0 or already holds
    ''' that code, and returns True. It returns False when all six slots hold other codes. Example:
    ''' with slots 5,7,0 and lCodrepr 7, slot 2 matches, is rewritten with the same value, and slot
    ''' 3 stays 0.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_AggiornaPromozioneDiRiga(ByVal lCodrepr As Integer, ByRef dtrRow As System.Data.DataRow) As Boolean
        Dim nC As Integer
        Dim strFieldName As String

        Try
            For nC = 1 To 6
                strFieldName = "ec_codrepr" & nC
                If NTSCInt(dtrRow.Item(strFieldName)) = 0 OrElse NTSCInt(dtrRow.Item(strFieldName)) = lCodrepr Then
                    dtrRow.Item(strFieldName) = lCodrepr
                    Return True
                End If
            Next
            Return False
        Catch objErr As Exception
            ' If the error is raised as an event instead of thrown, control falls out of the Try
            ' and the function returns the Boolean default, False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(objErr, Me, "", oApp.InfoError, "", False))
            Else
                Call Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(objErr, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same slot search as CalcolaPromozioni_AggiornaPromozioneDiRiga, but it uses the
    ''' ec_codrepr1out..ec_codrepr6out columns.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_AggiornaPromozioneDiRigaOut(ByVal lCodrepr As Integer, ByRef dtrRow As System.Data.DataRow) As Boolean
        Dim nC As Integer
        Dim strFieldName As String

        Try
            For nC = 1 To 6
                strFieldName = "ec_codrepr" & nC & "out"
                If NTSCInt(dtrRow.Item(strFieldName)) = 0 OrElse NTSCInt(dtrRow.Item(strFieldName)) = lCodrepr Then
                    dtrRow.Item(strFieldName) = lCodrepr
                    Return True
                End If
            Next
            Return False
        Catch objErr As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(objErr, Me, "", oApp.InfoError, "", False))
            Else
                Call Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(objErr, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Checks row dtrRow(i) against the promotion's per-document cap, and returns False when the
    ''' cap is already used up. dCountDoc is the running count of applications and is updated in
    ''' place. If the row would exceed the cap, it is split, or the next row is consumed, and i and
    ''' dtrRow(i) may change for the caller. The function returns True when there is no cap.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_CheckMaxPerDocu(ByRef dCountDoc As Decimal, ByVal dtrPromo As System.Data.DataRow, ByRef dtrRow() As System.Data.DataRow, ByRef i As Integer, ByVal oPromozioni As NTSPromozioni) As Boolean
        Dim nMaxPerDocu As Integer = 0
        Dim nPerDocu As Integer
        Dim nPerSettim As Integer
        Dim nPerClie As Integer
        Dim bRowGiaCopiata As Boolean = False
        Dim dQtaDaOmaggiare As Decimal
        Dim dQtaPerRigaSpez As Decimal
        Dim dtrNew As System.Data.DataRow
        Dim drs As System.Data.DataRow()
        Dim strTipoPromo As String


        Try
            dQtaPerRigaSpez = 1
            nPerDocu = NTSCInt(dtrPromo.Item("tb_nprdoc"))
            ' These are remaining allowances: the configured limit minus the amount already
            ' counted in the xx_ columns.
            nPerSettim = NTSCInt(dtrPromo.Item("tb_npromo")) - NTSCInt(dtrPromo.Item("xx_npromo"))
            nPerClie = NTSCInt(dtrPromo.Item("tb_nprclie")) - NTSCInt(dtrPromo.Item("xx_nprclie"))

            ' The cap becomes the smallest positive value among the three limits. A limit replaces
            ' a zero cap even when it is not positive. Example: tb_nprdoc 4, remaining tb_npromo
            ' 3, remaining tb_nprclie 2 gives 2; tb_nprdoc 0, remaining tb_npromo 3, remaining
            ' tb_nprclie 0 gives 3.
            If nPerDocu > 0 Then nMaxPerDocu = nPerDocu
            If nMaxPerDocu = 0 Or (nPerSettim > 0 And nPerSettim < nMaxPerDocu) Then nMaxPerDocu = nPerSettim
            If nMaxPerDocu = 0 Or (nPerClie > 0 And nPerClie < nMaxPerDocu) Then nMaxPerDocu = nPerClie

            If nMaxPerDocu = 0 Then Return True

            ' For M and N promotions, one application corresponds to tb_quantn units of quantity,
            ' so quantities are divided by it when counted. For all other types one unit counts as
            ' one application.
            If NTSCStr(dtrPromo.Item("tb_tipopr")) = "M" OrElse NTSCStr(dtrPromo.Item("tb_tipopr")) = "N" Then
                dQtaPerRigaSpez = NTSCDec(dtrPromo.Item("tb_quantn"))
            End If

            If dCountDoc >= nMaxPerDocu Then
                Return False
            End If

            'Se la quantità del documento + quanita che mi sono rimasti da omaggiare della promo è > della Max
            'dobbiamo spezzare la riga

            If NTSCDec(dtrRow(i)("ec_quant")) + (dCountDoc * dQtaPerRigaSpez) > nMaxPerDocu * dQtaPerRigaSpez Then
                If i < dtrRow.Length - 1 Then
                    'Se le quantità che ci servono mandare in omaggio matchano esattamente la quantità della riga successiva
                    'aggiorniamo solo quest'ultima con le qta della promo usando quella della successiva
                    'senza creare una riga nuova e incrementando il contatore della funzione, così nel prossimo giro
                    'nessuno controllerà la qta della riga eliminata (omaggiata)
                    If nMaxPerDocu - dCountDoc = NTSCDec(dtrRow(i + 1)("ec_quant")) Then
                        i = i + 1
                        bRowGiaCopiata = True
                        dCountDoc += NTSCDec(dtrRow(i)("ec_quant"))
                    End If
                End If

                If Not bRowGiaCopiata Then
                    'Ne calcolo i max che posso usare x fare l'omaggio
                    dQtaDaOmaggiare = (nMaxPerDocu - dCountDoc) * dQtaPerRigaSpez

                    ' Rows.Add with no values appends a blank row. Its values are then overwritten
                    ' with a copy of the current row.
                    oPromozioni.dttEc.Rows.Add()
                    dtrNew = oPromozioni.dttEc.Rows(oPromozioni.dttEc.Rows.Count - 1)
                    dtrNew.ItemArray = dtrRow(i).ItemArray

                    ' The new row gets a line number above the current maximum ec_riga, stepped by
                    ' nIncremContatoreRiga, so it cannot clash with an existing line.
                    drs = oPromozioni.dttEc.Select("MAX(ec_riga) = ec_riga")
                    dtrNew.Item("ec_riga") = NTSCInt(drs(0)("ec_riga")) + oPromozioni.Parametri.nIncremContatoreRiga

                    dtrNew.Item("ec_quant") = dQtaDaOmaggiare

                    If Not oPromozioni.Parametri.bDaOfferta Then
                        dtrNew.Item("ec_codrepc") = oPromozioni.Parametri.strCodRepc
                        dtrNew.Item("ec_opnome") = oApp.User.Nome
                    End If

                    strTipoPromo = NTSCStr(dtrPromo.Item("tb_tipopr"))
                    If strTipoPromo = "M" OrElse strTipoPromo = "N" Then   'omaggio di quantità
                        dtrNew.Item("ec_stasino") = oPromozioni.Parametri.strStampaRigaOmaggi
                    Else
                        dtrNew.Item("ec_stasino") = "S"
                    End If

                    If oPromozioni.Parametri.lCodivaOmaggi <> 0 Then
                        dtrNew.Item("ec_codiva") = oPromozioni.Parametri.lCodivaOmaggi
                    End If

                    'Aggiorno la qta sulla dtr orginale correggendo quanto omaggio x questa data promo 
                    'e partendo dalla prossima riga andrò a omaggiare il resto
                    dtrRow(i)("ec_quant") = NTSCDec(dtrRow(i)("ec_quant")) - dQtaDaOmaggiare

                    ' Only the array slot is replaced, and both rows stay in dttEc. The caller's
                    ' further work on dtrRow(i) therefore acts on the new promoted row of quantity
                    ' 2.
                    dtrRow(i) = dtrNew

                    ' The cap is now fully used, so the next call for this document returns False
                    ' at the dCountDoc check.
                    dCountDoc = nMaxPerDocu
                End If
            Else
                ' No split is needed, so the row's quantity is converted to applications and added
                ' to the count.
                dCountDoc = dCountDoc + (NTSCDec(dtrRow(i)("ec_quant")) / dQtaPerRigaSpez)
            End If

            '*************** RETURN VALUE *****************************
            Return True

        Catch objErr As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(objErr, Me, "", oApp.InfoError, "", False))
            Else
                Call Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(objErr, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Computes the same cap as CalcolaPromozioni_CheckMaxPerDocu, here with short-circuit
    ''' operators. It scales the cap into a quantity and lowers dQtaDaOmaggiare in place when it
    ''' reaches or exceeds that quantity. The function returns True on every path that does not
    ''' fail.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_CheckMaxPerDocuMxN(ByRef dQtaDaOmaggiare As Decimal, ByVal dtrPromo As System.Data.DataRow, ByVal oPromozioni As NTSPromozioni) As Boolean
        Dim nMaxPerDocu As Integer
        Dim nPerDocu As Integer
        Dim nPerSettim As Integer
        Dim nPerClie As Integer



        Try

            nPerDocu = NTSCInt(dtrPromo.Item("tb_nprdoc"))
            nPerSettim = NTSCInt(dtrPromo.Item("tb_npromo")) - NTSCInt(dtrPromo.Item("xx_npromo"))
            nPerClie = NTSCInt(dtrPromo.Item("tb_nprclie")) - NTSCInt(dtrPromo.Item("xx_nprclie"))

            If nPerDocu > 0 Then nMaxPerDocu = nPerDocu
            If nMaxPerDocu = 0 OrElse (nPerSettim > 0 AndAlso nPerSettim < nMaxPerDocu) Then nMaxPerDocu = nPerSettim
            If nMaxPerDocu = 0 OrElse (nPerClie > 0 AndAlso nPerClie < nMaxPerDocu) Then nMaxPerDocu = nPerClie

            If nMaxPerDocu = 0 Then Return True

            ' Example: a cap of 2 with tb_quantm 3 and tb_quantn 2 gives 2 * (3 - 2) = 2. A
            ' requested dQtaDaOmaggiare of 5 is then clamped to 2, while 1 is left unchanged.
            nMaxPerDocu = nMaxPerDocu * (NTSCInt(dtrPromo.Item("tb_quantm")) - NTSCInt(dtrPromo.Item("tb_quantn")))

            If dQtaDaOmaggiare >= nMaxPerDocu Then
                dQtaDaOmaggiare = CDec(nMaxPerDocu)
            End If

            Return True


        Catch objErr As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(objErr, Me, "", oApp.InfoError, "", False))
            Else
                Call Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(objErr, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function


    ''' <summary>
    ''' Acts only when tb_flnosconti is "S". It then zeroes all six discount columns and sets the
    ''' matching modified flags to "N". Any other flag value leaves dtrEc untouched, and the
    ''' function still returns True.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_AnnullaScontiRiga(ByVal dtrPromo As System.Data.DataRow, ByRef dtrEc As System.Data.DataRow) As Boolean

        Try

            If NTSCStr(dtrPromo.Item("tb_flnosconti")) = "S" Then
                dtrEc.Item("ec_scont1") = 0
                dtrEc.Item("ec_scont2") = 0
                dtrEc.Item("ec_scont3") = 0
                dtrEc.Item("ec_scont4") = 0
                dtrEc.Item("ec_scont5") = 0
                dtrEc.Item("ec_scont6") = 0

                dtrEc.Item("ec_flsc1mod") = "N"
                dtrEc.Item("ec_flsc2mod") = "N"
                dtrEc.Item("ec_flsc3mod") = "N"
                dtrEc.Item("ec_flsc4mod") = "N"
                dtrEc.Item("ec_flsc5mod") = "N"
                dtrEc.Item("ec_flsc6mod") = "N"
            End If


            Return True

        Catch objErr As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(objErr, Me, "", oApp.InfoError, "", False))
            Else
                Call Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(objErr, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function


    ''' <summary>
    ''' Called after a line has been split into dtrOld and dtrNew. Each detail table is processed
    ''' only if it is loaded, first dttEcTc and then dttMovMatr. The results of both calls are
    ''' ignored.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_MxNSpezza_AggiornaTcoMatricole(ByVal oPromozioni As NTSPromozioni, ByVal dtrOld As System.Data.DataRow, ByVal dtrNew As System.Data.DataRow) As Boolean

        Try
            If Not oPromozioni.dttEcTc Is Nothing Then
                Call CalcolaPromozioni_MxNSpezza_AggiornaDettaglioTco(oPromozioni, dtrOld, dtrNew)
            End If
            If Not oPromozioni.dttMovMatr Is Nothing Then
                Call CalcolaPromozioni_MxNSpezza_AggiornaDettaglioMatricole(oPromozioni, dtrOld, dtrNew)
            End If

            Return True

        Catch objErr As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(objErr, Me, "", oApp.InfoError, "", False))
            Else
                Call Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(objErr, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Splits the first dttEcTc row of dtrOld's line into two rows. dtrOld's current ec_quant is
    ''' treated as the amount the old line keeps. The 24 quantity columns are filled in order from
    ''' that amount, and whatever is left over goes to a copy placed on dtrNew's line. If no dttEcTc
    ''' row matches, nothing changes.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_MxNSpezza_AggiornaDettaglioTco(ByVal oPromozioni As NTSPromozioni, ByVal dtrOld As System.Data.DataRow, ByVal dtrNew As System.Data.DataRow) As Boolean
        Dim nProg As Integer
        Dim dtrEcTc As System.Data.DataRow
        Dim dtrEcTcOrig As System.Data.DataRow
        Dim dQuantOld As Decimal = 0
        Dim strFld As String
        Dim drs As System.Data.DataRow()

        Try
            dQuantOld = NTSCDec(dtrOld("ec_quant"))


            drs = oPromozioni.dttEcTc.Select("ec_riga = " & NTSCInt((dtrOld("ec_riga"))))
            If drs.Length = 0 Then Return True

            dtrEcTcOrig = drs(0)

            ' The copy starts with the original's values, so columns skipped because they are 0
            ' are already 0 in the copy.
            oPromozioni.dttEcTc.Rows.Add(dtrEcTcOrig.ItemArray)
            dtrEcTc = oPromozioni.dttEcTc.Rows(oPromozioni.dttEcTc.Rows.Count - 1)

            dtrEcTc.Item("ec_riga") = dtrNew("ec_riga")

            ' Example: old quantity 3 and original columns 2,2,1. Column 1 stays whole on the
            ' original, leaving 1. Column 2 is split 1 to the original and 1 to the copy. Column 3
            ' moves entirely to the copy. The original ends with 2,1,0 and the copy with 0,1,1.
            For nProg = 1 To 24
                strFld = "ec_quant" & nProg.ToString("00")
                If NTSCDec(dtrEcTcOrig(strFld)) = 0 Then Continue For
                If dQuantOld >= NTSCDec(dtrEcTcOrig(strFld)) Then
                    dQuantOld = dQuantOld - NTSCDec(dtrEcTcOrig.Item(strFld))
                    dtrEcTc.Item(strFld) = 0
                ElseIf dQuantOld > 0 Then
                    dtrEcTc.Item(strFld) = NTSCDec(dtrEcTcOrig(strFld)) - dQuantOld
                    dtrEcTcOrig.Item(strFld) = NTSCDec(dtrEcTcOrig(strFld)) - NTSCDec(dtrEcTc.Item(strFld))
                    dQuantOld = 0
                Else
                    dtrEcTc.Item(strFld) = dtrEcTcOrig.Item(strFld)
                    dtrEcTcOrig.Item(strFld) = 0
                End If
            Next

            Return True


        Catch objErr As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(objErr, Me, "", oApp.InfoError, "", False))
            Else
                Call Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(objErr, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Divides the dttMovMatr rows of dtrOld's line in their selected order. The first rows, up to
    ''' dtrOld's ec_quant, stay on the old line. The row that straddles that amount is split, and
    ''' every later row moves to dtrNew's line.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_MxNSpezza_AggiornaDettaglioMatricole(ByVal oPromozioni As NTSPromozioni, ByVal dtrOld As System.Data.DataRow, ByVal dtrNew As System.Data.DataRow) As Boolean
        Dim drs() As System.Data.DataRow = Nothing
        Dim dtrMatr As System.Data.DataRow
        Dim dQuantOld As Decimal = 0
        Dim dQuantOldApp As Decimal
        Dim nProg As Integer

        Try

            dQuantOld = NTSCDec(dtrOld("ec_quant"))

            ' The matching rows are captured before any rows are added, so the copy added during a
            ' split is not visited again by the loop.
            drs = oPromozioni.dttMovMatr.Select("mma_riga = " & NTSCInt((dtrOld("ec_riga"))))

            For nProg = 0 To drs.Length - 1
                dtrMatr = drs(nProg)

                ' Example: old quantity 3 and rows with quantities 2,2,1. Row 1 stays, leaving 1.
                ' Row 2 is split, with 1 kept on the old line and 1 moved. Row 3 is moved whole.
                If dQuantOld >= NTSCDec(dtrMatr("mma_quant")) Then
                    dQuantOld = dQuantOld - NTSCDec(dtrMatr("mma_quant"))
                ElseIf dQuantOld > 0 Then
                    dQuantOldApp = NTSCDec(dtrMatr("mma_quant"))
                    dtrMatr("mma_quant") = dQuantOld

                    ' The added copy keeps the old line number and the reduced quantity, so the
                    ' old line holds exactly dQuantOld. The existing row object is then moved to
                    ' the new line with the remainder and mma_rigaa 1.
                    oPromozioni.dttMovMatr.Rows.Add(dtrMatr.ItemArray)
                    dtrMatr("mma_riga") = dtrNew("ec_riga")
                    dtrMatr("mma_rigaa") = 1
                    dtrMatr("mma_quant") = dQuantOldApp - dQuantOld
                    dQuantOld = 0
                Else
                    dtrMatr("mma_riga") = dtrNew("ec_riga")
                    ' Each moved row is numbered after the highest mma_rigaa already on the new
                    ' line, stepped by nIncremContatoreRiga.
                    dtrMatr("mma_rigaa") = NTSCInt(oPromozioni.dttMovMatr.Compute("MAX(mma_rigaa)", "mma_riga = " & NTSCInt(dtrNew("ec_riga")))) + oPromozioni.Parametri.nIncremContatoreRiga
                End If
            Next nProg

            Return True


        Catch objErr As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(objErr, Me, "", oApp.InfoError, "", False))
            Else
                Call Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(objErr, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Looks up promotion lPromo for company strDitta in TABREPR through ValCodiceDb. It returns
    ''' True only when tb_tipopr is W, X, Y or Z. A code of 0 returns False without a lookup, and so
    ''' does a code that is not found.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_PromozionePerAgente(ByVal strDitta As String, ByVal lPromo As Integer) As Boolean
        Dim dttTmp As System.Data.DataTable
        Dim strTipo As String

        Try
            If lPromo = 0 Then Return False

            dttTmp = New System.Data.DataTable()
            oCldComm.ValCodiceDb(lPromo.ToString, strDitta, "TABREPR", "N", "", dttTmp, "", "", "")
            If dttTmp.Rows.Count = 0 Then Return False

            strTipo = NTSCStr(dttTmp.Rows(0)("tb_tipopr"))
            If strTipo = "W" OrElse strTipo = "X" OrElse strTipo = "Y" OrElse strTipo = "Z" Then
                Return True
            End If

            Return False

        Catch objErr As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(objErr, Me, "", oApp.InfoError, "", False))
            Else
                Call Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(objErr, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as CalcolaPromozioni_PromozionePerAgente, but it returns True only for type W, a
    ''' subset of the types accepted there.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni_PromozioneImmediataPerAgente(ByVal strDitta As String, ByVal lPromo As Integer) As Boolean
        Dim dttTmp As System.Data.DataTable
        Dim strTipo As String

        Try
            If lPromo = 0 Then Return False

            dttTmp = New System.Data.DataTable()
            oCldComm.ValCodiceDb(lPromo.ToString, strDitta, "TABREPR", "N", "", dttTmp, "", "", "")
            If dttTmp.Rows.Count = 0 Then Return False

            strTipo = NTSCStr(dttTmp.Rows(0)("tb_tipopr"))
            If strTipo = "W" Then
                Return True
            End If

            Return False

        Catch objErr As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(objErr, Me, "", oApp.InfoError, "", False))
            Else
                Call Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(objErr, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

End Class
