''' <summary>
''' Raggruppamento di una DataTable: "campo AS alias, SUM(campo) AS alias", con filtro e campi di gruppo.
''' </summary>
Public Class CLEGROUPBY

    ''' <summary>
    ''' Groups the rows of dttIn that pass strWhere into dttOut, with one row per distinct set of
    ''' strGroupBy values. The field list is parsed into parallel lists of source column and sum
    ''' flag whose order matches dttOut's columns. Rows are then merged through a dictionary keyed
    ''' on the group values.
    ''' </summary>
    Public Function NTSGroupBy(ByVal dttIn As DataTable, ByRef dttOut As DataTable, ByVal strCampi As String, ByVal strWhere As String, ByVal strGroupBy As String) As Boolean
        Dim arGruppo() As String = strGroupBy.Split(","c).Select(Function(s) s.Trim).ToArray
        Dim lstOrig As New List(Of String)
        Dim lstSomma As New List(Of Boolean)
        dttOut = New DataTable(dttIn.TableName)
        For Each strCampo As String In strCampi.Split(","c)
            Dim strExpr As String = strCampo.Trim
            Dim strAlias As String = strExpr
            ' " AS " is matched case-insensitively, so "qta as tot" yields expression "qta" and
            ' alias "tot".
            Dim nAs As Integer = strExpr.ToUpper.IndexOf(" AS ")
            If nAs >= 0 Then
                strAlias = strExpr.Substring(nAs + 4).Trim
                strExpr = strExpr.Substring(0, nAs).Trim
            End If
            Dim bSomma As Boolean = strExpr.ToUpper.StartsWith("SUM(")
            ' "SUM(qta)" becomes "qta". Summed columns are Decimal whatever the source type.
            If bSomma Then strExpr = strExpr.Substring(4, strExpr.Length - 5).Trim
            lstOrig.Add(strExpr)
            lstSomma.Add(bSomma)
            dttOut.Columns.Add(strAlias, If(bSomma, GetType(Decimal), dttIn.Columns(strExpr).DataType))
        Next

        Dim dicGruppi As New Dictionary(Of String, DataRow)
        For Each dtrIn As DataRow In dttIn.Select(strWhere, strGroupBy)
            ' ChrW(1) keeps keys distinct, e.g. "a","bc" versus "ab","c".
            Dim strChiave As String = String.Join(ChrW(1), arGruppo.Select(Function(c) NTSCStr(dtrIn(c))))
            Dim dtrOut As DataRow = Nothing
            If Not dicGruppi.TryGetValue(strChiave, dtrOut) Then
                dtrOut = dttOut.NewRow
                For i As Integer = 0 To lstOrig.Count - 1
                    ' Non-summed columns keep the group's first row in sort order. Sums start at
                    ' 0.
                    dtrOut(i) = If(lstSomma(i), CObj(0D), dtrIn(lstOrig(i)))
                Next
                dttOut.Rows.Add(dtrOut)
                dicGruppi.Add(strChiave, dtrOut)
            End If
            For i As Integer = 0 To lstOrig.Count - 1
                If lstSomma(i) Then dtrOut(i) = CDec(dtrOut(i)) + NTSCDec(dtrIn(lstOrig(i)))
            Next
        Next
        dttOut.AcceptChanges()
        Return True
    End Function

End Class
