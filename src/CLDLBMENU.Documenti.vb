''' <summary>
''' Strato dati dei documenti: pesi articolo, aliquote IVA, righe dei DDT per la fattura differita,
''' spese di trasporto, condizioni banca, controlli e cancellazione di una registrazione di prima nota.
''' </summary>
Partial Public Class CLDLBMENU

#Region "Calcolo documento"
    ' pesi unitari dell'articolo: dPeso1 lordo, dPeso2 netto (0 se l'articolo manca)
    Public Overridable Function CercaPesi(ByVal strDitta As String, ByVal strCodart As String, ByRef dPeso1 As Decimal, ByRef dPeso2 As Decimal) As Boolean
        Try
            ' Both weights are reset before the query, so a caller that gets False for a missing
            ' article still reads 0 in both ByRef values instead of whatever they held before.
            dPeso1 = 0
            dPeso2 = 0
            Dim dttArt As DataTable = LeggiTabella("SELECT ar_pesolor, ar_pesonet FROM artico WHERE codditt = $1 AND ar_codart = $2",
                                                   strDitta, NTSCStr(strCodart))
            ' The first matching row is the only one read; an empty result ends the method here
            ' with False.
            If dttArt.Rows.Count = 0 Then Return False
            dPeso1 = NTSCDec(dttArt.Rows(0)("ar_pesolor"))
            dPeso2 = NTSCDec(dttArt.Rows(0)("ar_pesonet"))
            Return True
        Catch ex As Exception
            ' Every method in this class wraps any failure the same way: GestError builds the
            ' error text and it is rethrown as NTSException, so no method returns False because of
            ' an exception.
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' aliquota del codice IVA (0 se esente o se il codice manca)
    Public Overridable Function AliquotaIva(ByVal nCodiva As Integer) As Decimal
        Try
            ' The lookup is by code only, with no company filter, so every company reads the same
            ' row of tabciva for a given code.
            Return NTSCDec(LeggiValore("SELECT tb_aliq FROM tabciva WHERE tb_codciva = $1", nCodiva))
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' righe (movmag) di un DDT, in ordine di riga; tabella nuova e modificabile
    Public Overridable Function GetDDTPerCalcoladoc(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttOut As DataTable) As Boolean
        Try
            ' The selection is exact on the five key values; a DDT with no rows gives an empty
            ' table and the method still returns True.
            dttOut = LeggiTabella("SELECT * FROM movmag WHERE codditt = $1 AND mm_tipork = $2 AND mm_anno = $3 AND mm_serie = $4 AND mm_numdoc = $5 ORDER BY mm_riga",
                                  strDitta, NTSCStr(strTipork), nAnno, NTSCStr(strSerie), lNumdoc)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' righe (movmag) di tutti i DDT dell'elenco (tm_tipork, tm_anno, tm_serie, tm_numdoc), nell'ordine dell'elenco
    Public Overridable Function GetDDTPerCalcoladocRagg(ByVal strDitta As String, ByVal dttElencoDDT As DataTable, ByRef dttOut As DataTable) As Boolean
        Try
            ' Four parallel lists are filled in step, one entry per DDT row, so index i of each
            ' list describes the same document.
            Dim lstTipork As New List(Of String)
            Dim lstAnno As New List(Of Integer)
            Dim lstSerie As New List(Of String)
            Dim lstNumdoc As New List(Of Integer)
            For Each dtrDDT As DataRow In dttElencoDDT.Rows
                lstTipork.Add(NTSCStr(dtrDDT("tm_tipork")))
                lstAnno.Add(NTSCInt(dtrDDT("tm_anno")))
                lstSerie.Add(NTSCStr(dtrDDT("tm_serie")))
                lstNumdoc.Add(NTSCInt(dtrDDT("tm_numdoc")))
            Next
            ' unnest with several arrays joins them column by column into rows, and WITH
            ' ORDINALITY numbers those rows from 1 in list order. Sorting by that number and then
            ' mm_riga keeps the caller's order. For example, a list holding DDT 12 and then DDT 5
            ' returns every row of 12 by mm_riga, then every row of 5. An empty list gives no
            ' rows, and a DDT listed twice has its rows returned twice.
            dttOut = LeggiTabella("SELECT m.* FROM movmag m " &
                                  "JOIN unnest($2::varchar[], $3::integer[], $4::varchar[], $5::integer[]) WITH ORDINALITY AS d(tipork, anno, serie, numdoc, ord) " &
                                  "ON m.mm_tipork = d.tipork AND m.mm_anno = d.anno AND m.mm_serie = d.serie AND m.mm_numdoc = d.numdoc " &
                                  "WHERE m.codditt = $1 ORDER BY d.ord, m.mm_riga",
                                  strDitta, lstTipork.ToArray, lstAnno.ToArray, lstSerie.ToArray, lstNumdoc.ToArray)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' tariffe di trasporto del vettore per il porto (st_*); tabella vuota con le colonne se mancano
    Public Overridable Function LeggiSpeTrasp(ByVal strDitta As String, ByVal nCodvett As Integer, ByVal strCodport As String) As DataTable
        Try
            ' All three filters are exact matches; the port code goes through NTSCStr, while
            ' company and carrier are passed unchanged.
            Return LeggiTabella("SELECT * FROM spetrasp WHERE codditt = $1 AND st_codvett = $2 AND st_porto = $3",
                                strDitta, nCodvett, NTSCStr(strCodport))
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

#Region "Banche"
    ' codice banca collegato al conto di contabilita' generale; False se non c'e'
    Public Overridable Function GetBancaFromConto(ByVal strDitta As String, ByVal lConto As Integer, ByRef nCodbanc As Integer) As Boolean
        Try
            ' One account can be linked to several banks; ORDER BY with LIMIT 1 picks the lowest
            ' bank code, so a conto linked to banks 3 and 7 returns 3.
            Dim oCodbanc As Object = LeggiValore("SELECT tb_codbanc FROM tabbanc WHERE codditt = $1 AND tb_conbanc = $2 ORDER BY tb_codbanc LIMIT 1",
                                                 strDitta, lConto)
            ' A Nothing result is treated as no linked bank; nCodbanc is then left untouched, so
            ' the caller should read it only after True.
            If oCodbanc Is Nothing Then Return False
            nCodbanc = NTSCInt(oCodbanc)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' condizioni di valuta della banca per la causale contabile (anche nessuna riga)
    Public Overridable Function GetCondban(ByVal strDitta As String, ByVal nCodbanc As Integer, ByVal nCodcauc As Integer, ByRef dttOut As DataTable) As Boolean
        Try
            ' The causale is matched against cb_causale, and an empty result still returns True.
            dttOut = LeggiTabella("SELECT * FROM condban WHERE codditt = $1 AND cb_codbanc = $2 AND cb_causale = $3",
                                  strDitta, nCodbanc, nCodcauc)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

#Region "Cancellazione registrazione di prima nota"
    ' La registrazione e' data da data (stringa) e numero. strPnint arriva dal chiamante ma non fa
    ' parte della chiave delle tabelle lette qui.

    ' gia' stampata sul libro giornale
    Public Overridable Function TestPreCancellaRegInLG(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, ByVal strPnint As String) As Boolean
        Try
            ' Like every TestPreCancella check below, this one returns True when a blocking row
            ' exists. Only rows marked 'S' in pn_flstgio count, and a single match is enough.
            Return EsisteRegistrazione("SELECT 1 FROM prinot WHERE codditt = $1 AND pn_datreg = $2 AND pn_numreg = $3 AND pn_flstgio = 'S' LIMIT 1", strDitta, strDatreg, lNumreg)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' gia' stampata sul registro IVA
    Public Overridable Function TestPreCancellaRegInRI(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, ByVal strPnint As String) As Boolean
        Try
            ' The check is on the VAT rows of the registration; it is True as soon as one has
            ' mi_flstri = 'S'.
            Return EsisteRegistrazione("SELECT 1 FROM moviva WHERE codditt = $1 AND mi_datreg = $2 AND mi_numreg = $3 AND mi_flstri = 'S' LIMIT 1", strDitta, strDatreg, lNumreg)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' compensi professionisti (ritenute)
    Public Overridable Function TestPreCancellaRegInRitenut(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer) As Boolean
        Try
            ' Any compensation row with the same date and number blocks, whatever its content.
            Return EsisteRegistrazione("SELECT 1 FROM ritenut WHERE codditt = $1 AND rt_datreg = $2 AND rt_numreg = $3 LIMIT 1", strDitta, strDatreg, lNumreg)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' pagamenti compensi professionisti
    Public Overridable Function TestPreCancellaRegInPagcomp(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer) As Boolean
        Try
            ' Presence alone decides: a single pagcomp row for the registration makes this True.
            Return EsisteRegistrazione("SELECT 1 FROM pagcomp WHERE codditt = $1 AND pc_datreg = $2 AND pc_numreg = $3 LIMIT 1", strDitta, strDatreg, lNumreg)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' movimenti cespiti
    Public Overridable Function TestPreCancellaRegInMovcesp(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer) As Boolean
        Try
            ' Presence alone decides here as well; no column of movcesp other than the key is
            ' looked at.
            Return EsisteRegistrazione("SELECT 1 FROM movcesp WHERE codditt = $1 AND mc_datreg = $2 AND mc_numreg = $3 LIMIT 1", strDitta, strDatreg, lNumreg)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' fatture professionisti
    Public Overridable Function TestPreCancellaRegInPrfatt(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer) As Boolean
        Try
            ' A single prfatt row with this date and number is enough to return True.
            Return EsisteRegistrazione("SELECT 1 FROM prfatt WHERE codditt = $1 AND pf_datreg = $2 AND pf_numreg = $3 LIMIT 1", strDitta, strDatreg, lNumreg)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' incassi/pagamenti professionisti
    Public Overridable Function TestPreCancellaRegInPrincpag(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer) As Boolean
        Try
            ' As with the other professional tables, any row with the key returns True.
            Return EsisteRegistrazione("SELECT 1 FROM princpag WHERE codditt = $1 AND pp_datreg = $2 AND pp_numreg = $3 LIMIT 1", strDitta, strDatreg, lNumreg)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' movimenti beni usati
    Public Overridable Function TestPreCancellaRegInMovusat(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer) As Boolean
        Try
            ' One movusat row with the same date and number returns True.
            Return EsisteRegistrazione("SELECT 1 FROM movusat WHERE codditt = $1 AND mu_datreg = $2 AND mu_numreg = $3 LIMIT 1", strDitta, strDatreg, lNumreg)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' movimenti di analitica agganciati a un task del Project Management
    Public Overridable Function TestPreCancellaRegInTasks(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer) As Boolean
        Try
            ' Only analytic rows with a task id other than 0 count; a NULL task id does not
            ' satisfy <> 0 and is not counted either.
            Return EsisteRegistrazione("SELECT 1 FROM priana WHERE codditt = $1 AND pa_datreg = $2 AND pa_numreg = $3 AND pa_idtask <> 0 LIMIT 1", strDitta, strDatreg, lNumreg)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' movimenti di analitica con data non oltre l'ultimo aggiornamento CA della ditta
    Public Overridable Function TestPreCancellaRegInPriana2(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer) As Boolean
        Try
            ' The join reads the last CA update date from the company's tabanaz row. If that row
            ' is missing, or tb_azdtultca is NULL, nothing matches and the result is False. A row
            ' dated on the update date itself still blocks because of <=.
            Return EsisteRegistrazione("SELECT 1 FROM priana2 p JOIN tabanaz a ON a.codditt = p.codditt " &
                                       "WHERE p.codditt = $1 AND p.pa2_datreg = $2 AND p.pa2_numreg = $3 AND p.pa2_datreg <= a.tb_azdtultca LIMIT 1", strDitta, strDatreg, lNumreg)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' incassi/pagamenti differiti non ancora scaduti
    Public Overridable Function TestPreCancellaRegInAbpd(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer) As Boolean
        Try
            ' current_date is the database server's date, and the comparison is strict: a deferred
            ' item due today is not counted, while one due tomorrow is.
            Return EsisteRegistrazione("SELECT 1 FROM abpd WHERE codditt = $1 AND ab_datreg = $2 AND ab_numreg = $3 AND ab_datsca > current_date LIMIT 1", strDitta, strDatreg, lNumreg)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' scadenze della registrazione saldate in data uguale o successiva; dttScad le riporta
    Public Overridable Function TestPreCancellaRegInScaden(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, ByRef dttScad As DataTable) As Boolean
        Try
            ' $2 is used twice, for the registration date and as the lower bound on the settlement
            ' date. With a registration on the 15th, an instalment settled on the 20th is returned
            ' and one settled on the 10th is not. A NULL sc_datsaldo never satisfies >= and is
            ' left out.
            dttScad = LeggiTabella("SELECT * FROM scaden WHERE codditt = $1 AND sc_datreg = $2 AND sc_numreg = $3 AND sc_datsaldo >= $2 " &
                                   "ORDER BY sc_datsca, sc_conto, sc_annpar, sc_alfpar, sc_numpar, sc_numrata",
                                   strDitta, NTSCDate(strDatreg), lNumreg)
            ' The result is True when at least one instalment was returned; dttScad keeps those
            ' rows for the caller, in due-date and item order.
            Return dttScad.Rows.Count > 0
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' cancella la registrazione: righe di prima nota, righe IVA, scadenze e righe di analitica, in una transazione.
    ' bModuliSupDitta: il modulo aggiuntivo non ha dati in questo schema
    Public Overridable Function CancellaRegistrazione(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, ByVal strPnInt As String, ByVal bModuliSupDitta As Boolean) As Boolean
        Try
            ' The string date is converted once, so every DELETE below gets the same date value as
            ' $2.
            Dim dtDatreg As Date = NTSCDate(strDatreg)
            ' All five statements share the same three parameters. prinot comes last, after the
            ' VAT, instalment and both analytic tables keyed by the same date and number.
            Dim arSQL() As String = {
                "DELETE FROM moviva WHERE codditt = $1 AND mi_datreg = $2 AND mi_numreg = $3",
                "DELETE FROM scaden WHERE codditt = $1 AND sc_datreg = $2 AND sc_numreg = $3",
                "DELETE FROM priana WHERE codditt = $1 AND pa_datreg = $2 AND pa_numreg = $3",
                "DELETE FROM priana2 WHERE codditt = $1 AND pa2_datreg = $2 AND pa2_numreg = $3",
                "DELETE FROM prinot WHERE codditt = $1 AND pn_datreg = $2 AND pn_numreg = $3"}
            ' The order of the array is the order of execution. A failure surfaces through the
            ' Catch below, and True is returned only when EseguiInTransazione completes.
            EseguiInTransazione(arSQL, strDitta, dtDatreg, lNumreg)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' True se la query (ditta $1, data $2, numero $3) trova almeno una riga
    Private Function EsisteRegistrazione(ByVal strSQL As String, ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer) As Boolean
        ' The string date goes through NTSCDate, like the date in TestPreCancellaRegInScaden, so
        ' the $2 placeholders compare against a date. A non-Nothing first value counts as "found",
        ' which is why each query selects the constant 1 with LIMIT 1.
        Return LeggiValore(strSQL, strDitta, NTSCDate(strDatreg), lNumreg) IsNot Nothing
    End Function
#End Region

End Class
