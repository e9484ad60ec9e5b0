' Generates the ABI bank file for a payment list (distinta). It checks the list date, then loads
' the company record, the list's due-date rows and the bank of the first row, and passes all three
' tables to GenAbiRiba or GenAbiBonif depending on payment type and due-date direction. Errors are
' appended to strErr, strFile is passed by reference into the chosen generator, and the three
' tables are emptied in the Finally block whatever the outcome.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.IO
Imports SytaVan.CLN__STD

Partial Public Class CLELBMENU
	Inherits CLE__BASN
	
	''' <summary>
	''' Returns True only when the chosen generator succeeds. Each error message is added to strErr
	''' after a line break, so earlier messages from the caller are kept.
	''' </summary>
	Public Overridable Function GenAbiBonifRiba(ByVal strDitta As String, ByVal strOperat As String, _
                                                ByVal strDtdist As String, ByVal strDtvalbon As String, _
                                                ByRef strFile As String, ByVal strTipoScadenze As String, _
                                                ByVal strTippaga As String, ByVal nDistAnno As Integer, _
                                                ByVal lDistNum As Integer, ByVal strPnint As String, _
                                                ByVal bPrefissaFileAbiConDitta As Boolean, _
                                                ByVal bOldPrefixRiba As Boolean, _
                                                ByVal bOldPrefixBonif As Boolean, _
                                                ByVal bRaggruppaBonificiForn As Boolean, _
                                                ByVal bStampaRiferimentiFatture As Boolean, _
                                                ByVal bDataScadInDataValBenef As Boolean, _
                                                ByVal strPathFileAbi As String, _
                                                ByRef strErr As String) As Boolean

        Dim dttDitta As New DataTable
        Dim dttBanca As New DataTable
        Dim dttScadenze As New DataTable
        Dim bOk As Boolean = False
        Try
            ' The date is checked before any database read, so an invalid date never loads
            ' anything.
            If Not IsDate(strDtdist) Then
                strErr += vbCrLf + oApp.Tr(Me, 128238680140819626, "Data distinta obbligatoria per la generazione dei file ABI")
                Return False
            End If

            ' Leggo i dati della Ditta
            oCldComm.ValCodiceDb(strDitta, strDitta, "TABANAZ", "S", "", dttDitta, "", "", "")

            ' Leggo le Scadenze
            If strTippaga = "2" And strTipoScadenze = "A" Then
                ' For active Riba lists (payment type "2" with "A"), supplier grouping is forced
                ' off. Both the due-date read and GenAbiRiba then get False, whatever the caller
                ' passed.
                bRaggruppaBonificiForn = False
            End If
            ' The two calls differ only in the grouping flag. If the read fails, the function
            ' returns False without adding its own message.
            If bRaggruppaBonificiForn Then
                If Not oCldComm.GetDataScadenDistinta(strDitta, strTippaga, nDistAnno, lDistNum, strPnint, True, dttScadenze) Then
                    Return False
                End If
            Else
                If Not oCldComm.GetDataScadenDistinta(strDitta, strTippaga, nDistAnno, lDistNum, strPnint, False, dttScadenze) Then
                    Return False
                End If
            End If
            ' An empty result stops generation, so the bank lookup below can safely read Rows(0).
            If dttScadenze.Rows.Count = 0 Then
                strErr += vbCrLf + oApp.Tr(Me, 128939606128900759, "Nessuna scadenza autorizzata")
                Return False
            End If

            ' Leggo i dati della Banca
            ' Non filtro per Ditta in quanto non ho filtrato neppure prima per generare il file Abi.
            ' La lista della stampa cerca tutti i banchi anche in piu' aziende, serve che devo trovare la descrizione
            ' della banca sul file dell'abi MA QUALE AZIENDA ???!!!, quindi ANCHE PER VELOCIZZARE 
            ' LO FACCIO ATTRAVERSO LO STRDITTA_IN SCADENZE
            oCldComm.ValCodiceDb(dttScadenze.Rows(0).Item("sc_codbanc").ToString, strDitta, "TABBANC", "N", "", dttBanca, "", "", "")


            ' Only two combinations produce a file: "2" with "A" goes to Riba, and "3" or "5" with
            ' "P" goes to transfers.
            If strTippaga = "2" And strTipoScadenze = "A" Then
                ' Scadenze attive
                ' RdR: Riba (tipo pagamento 2 Rimessa Diretta)
                bOk = GenAbiRiba(strDitta, strOperat, strDtdist, strFile, strTipoScadenze, strTippaga, nDistAnno, lDistNum, _
                                  strPnint, bPrefissaFileAbiConDitta, bOldPrefixRiba, bRaggruppaBonificiForn, dttDitta, dttBanca, dttScadenze, bStampaRiferimentiFatture, strPathFileAbi, strErr)
            ElseIf (strTippaga = "3" Or strTippaga = "5") And strTipoScadenze = "P" Then
                ' Scadenze passive
                ' AcE: Bonifici esteri (tipo pagamento 3 Accr.Bancario o 5 SDD)
                bOk = GenAbiBonif(strDitta, strOperat, strDtdist, strDtvalbon, strFile, strTipoScadenze, strTippaga, _
                                  nDistAnno, lDistNum, strPnint, bPrefissaFileAbiConDitta, bOldPrefixBonif, bRaggruppaBonificiForn, _
                                  dttDitta, dttBanca, dttScadenze, strPathFileAbi, bDataScadInDataValBenef, strErr)
            Else
                ' Any other pairing ends here, for example payment type "2" with "P", or "3" with
                ' "A".
                strErr += vbCrLf + oApp.Tr(Me, 128238681550372169, "Generazione file ABI non prevista per scadenze diverse da (PASSIVE con tipo pagamento 'Rim.Diretta' o 'Accr.Bancario')")
                Return False
            End If

            ' The generator's own result is returned. Its messages are already in strErr.
            Return bOk

        Catch ex As Exception
			' Any exception is wrapped in NTSException and rethrown, after Finally has run.
			Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
		Finally
            ' Runs on every exit, including the early returns above.
            dttScadenze.Clear()
            dttDitta.Clear()
            dttBanca.Clear()
        End Try
	End Function

End Class
