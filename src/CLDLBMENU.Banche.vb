''' <summary>
''' Strato dati dei file bancari: scadenze di una distinta (SCADEN), righe di magazzino per il MAV,
''' BIC da ABI/CAB, codice paese 770 del beneficiario.
''' </summary>
Partial Public Class CLDLBMENU

    ' chiave di raggruppamento dei bonifici: stesso beneficiario, stesse coordinate bancarie, stessa scadenza
    Private Shared ReadOnly arrChiaveGruppoBanche() As String = {"sc_conto", "sc_controp", "sc_coddest", "sc_abi", "sc_cab", "sc_numcc", "sc_cin",
                                                                 "sc_prefiban", "sc_iban", "sc_swift", "sc_datsca"}

    ' ordine delle righe = ordine dei record nei file
    Private Const strOrdineScadenBanche As String = " ORDER BY sc_datsca, sc_conto, sc_annpar, sc_alfpar, sc_numpar, sc_numrata"

    ''' <summary>
    ''' Le scadenze della distinta (anno, numero, sc_pnint) con tipo pagamento strTippaga, piu' la colonna
    ''' nrec (righe raggruppate). Con bRaggruppa una riga per gruppo (arrChiaveGruppoBanche): gli importi
    ''' sono sommati, le altre colonne sono della prima scadenza del gruppo.
    ''' </summary>
    Public Function GetDataScadenDistinta(ByVal strDitta As String, ByVal strTippaga As String, ByVal nDistAnno As Integer, ByVal lDistNum As Integer,
                                          ByVal strPnint As String, ByVal bRaggruppa As Boolean, ByRef dtt As DataTable) As Boolean
        Try
            dtt = LeggiTabella("SELECT s.*, 1 AS nrec FROM scaden s WHERE codditt = $1 AND sc_tippaga = $2 AND sc_annodist = $3 AND sc_numdist = $4 " &
                               "AND trim(sc_pnint) = trim($5)" & strOrdineScadenBanche,
                               strDitta, NTSCStr(strTippaga), nDistAnno, lDistNum, NTSCStr(strPnint))
            If bRaggruppa Then
                Dim dicGruppi As New Dictionary(Of String, DataRow)
                For Each dtrScad As DataRow In dtt.Rows.Cast(Of DataRow).ToList
                    Dim strChiave As String = String.Join("|", arrChiaveGruppoBanche.Select(Function(c) NTSCStr(dtrScad(c))))
                    Dim dtrGruppo As DataRow = Nothing
                    If dicGruppi.TryGetValue(strChiave, dtrGruppo) Then
                        For Each strImporto As String In {"sc_importo", "sc_importoda", "sc_impvalda"}
                            dtrGruppo(strImporto) = NTSCDec(dtrGruppo(strImporto)) + NTSCDec(dtrScad(strImporto))
                        Next
                        dtrGruppo("nrec") = NTSCInt(dtrGruppo("nrec")) + 1
                        dtrScad.Delete()
                    Else
                        dicGruppi(strChiave) = dtrScad
                    End If
                Next
                dtt.AcceptChanges()
            End If
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Le scadenze della distinta raccolte nella riga raggruppata drGroup (stessa chiave di gruppo).
    ''' La scadenza fa parte della chiave, quindi il filtro sulla data resta anche con bDataValFissa.
    ''' </summary>
    Public Function GetAbiBonifSepaRiferim(ByVal strDitta As String, ByVal bDataValFissa As Boolean, ByVal nDistAnno As Integer, ByVal lDistNum As Integer,
                                           ByVal strPnint As String, ByVal drGroup As DataRow, ByRef dtt As DataTable) As Boolean
        Try
            Dim lstParam As New List(Of Object) From {strDitta, nDistAnno, lDistNum, NTSCStr(strPnint), NTSCStr(drGroup("sc_tippaga"))}
            Dim strSQL As String = "SELECT * FROM scaden WHERE codditt = $1 AND sc_annodist = $2 AND sc_numdist = $3 AND trim(sc_pnint) = trim($4) AND sc_tippaga = $5"
            For Each strCol As String In arrChiaveGruppoBanche
                lstParam.Add(drGroup(strCol))
                strSQL &= " AND " & strCol & " = $" & lstParam.Count
            Next
            dtt = LeggiTabella(strSQL & strOrdineScadenBanche, lstParam.ToArray)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Le righe di magazzino (MOVMAG) dei documenti con anno, serie e numero dati, per il MAV esteso.
    ''' </summary>
    Public Function GenMavGetMovmag(ByVal strDitta As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dtt As DataTable) As Boolean
        Try
            dtt = LeggiTabella("SELECT mm_descr, mm_ump, mm_quant, mm_valore FROM movmag WHERE codditt = $1 AND mm_anno = $2 AND mm_serie = $3 AND mm_numdoc = $4 " &
                               "ORDER BY mm_tipork, mm_riga", strDitta, nAnno, NTSCStr(strSerie), lNumdoc)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Il BIC della filiale: abcswift di CAB, se vuoto abicodalf di ABI, "" se non c'e'.
    ''' </summary>
    Public Function GenAbiBIC(ByVal nAbi As Integer, ByVal nCab As Integer) As String
        Try
            Dim strBic As String = NTSCStr(LeggiValore("SELECT abcswift FROM cab WHERE abccodcab = $1 AND abccodabi = $2", nCab, nAbi)).Trim
            If strBic = "" Then strBic = NTSCStr(LeggiValore("SELECT abicodalf FROM abi WHERE abicodabi = $1", nAbi)).Trim
            Return strBic
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Il codice paese 770 (TABSTAT.tb_cod770) dello stato del conto (an_stato); 0 se non c'e'.
    ''' </summary>
    Public Function GenAnagraCod770BonifEst(ByVal strDitta As String, ByVal lConto As Integer) As Integer
        Try
            Return NTSCInt(LeggiValore("SELECT t.tb_cod770 FROM anagra a JOIN tabstat t ON t.tb_codstat = a.an_stato WHERE a.codditt = $1 AND a.an_conto = $2",
                                       strDitta, lConto))
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

End Class
