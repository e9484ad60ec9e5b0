' Creates automatic activity records in the CRACT table when a new opportunity is entered, when a
' lead's organization rows change, and when a lead's commercial status changes. Each event has an
' evaluating method that builds the activity subject, or returns an empty string to mean nothing
' worth recording. A matching PreparaDati method then builds a one-row CRACT table, and
' oCldComm.SalvaNuovaAttivita stores it. The activity type comes from RitornaTipoAttivitaDefault,
' with "C" for organization changes and "S" for status changes; a result of zero means no activity
' is created.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.Common
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__STD


Partial Public Class CLELBMENU
    Inherits CLE__BASN

#Region "Classi figlie > ClassiCostantiENTITA > CRACT"


    ''' <summary>
    ''' Only builds the row and does not save it. It copies lead code, opportunity code and subject
    ''' from the opportunity row, and the caller supplies the activity type. Unlike the other two
    ''' builders it never assigns ca_organig.
    ''' </summary>
    Public Overridable Function CreazioneAutomaticaAttivita_NuovaOpportunita_PreparaDati(ByVal strDitta As String, ByVal dtrOpportunita As DataRow, ByVal lTaco As Integer) As DataTable
        Dim dttDest As New DataTable

        Try
            '*** Nuovo Cliente
            '-----------------------------------------------------
            'Preparazione tabella con i dati da registrare
            '-----------------------------------------------------
            oCldComm.GetTableStructure("CRACT", False, dttDest, Nothing)
            ' Runs before Rows.Add because a DataRow takes column default values only when it is
            ' created; columns not assigned below keep those defaults.
            oCldComm.SetTableDefaultValueFromDB("CRACT", dttDest.DataSet)
            ' Adds one empty row, so index 0 below is always the only row in the table.
            dttDest.Rows.Add()
            With dttDest.Rows(0)
                .Item("codditt") = strDitta
                .Item("ca_codlead") = dtrOpportunita.Item("op_codlead")
                .Item("ca_codoppo") = dtrOpportunita.Item("op_codoppo")
                .Item("ca_oggetto") = dtrOpportunita.Item("op_oggetto")
                .Item("ca_codtaco") = lTaco
                .Item("ca_status") = "E"
                .Item("ca_note") = " "
                .Item("ca_ultagg") = Now
                .Item("ca_opnome") = oApp.User.Nome

                .Item("ca_dataes") = Now.ToShortDateString
                ' Builds "hours,minutes" text and converts it with NTSCDec before passing it to
                ' ConvOra60Ora100 with oApp.NDecSuTempiDiba decimals. Minutes are padded to two
                ' digits so 14:05 becomes "14,05"; unpadded it would read "14,5", a different
                ' value.
                .Item("ca_oraes") = ConvOra60Ora100(NTSCDec(Now.Hour & "," & Now.Minute.ToString("00")), oApp.NDecSuTempiDiba)
                .Item("ca_opnomeinc") = oApp.User.Nome
            End With


        Catch ex As Exception
            ' When GestErrorCallThrow is false, the error is only raised as a remote event and
            ' execution falls through to return the table as filled so far, possibly empty.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

        Return dttDest
    End Function


    ''' <summary>
    ''' Compares the new organization table with the old one, matching rows on og_progr. Each new
    ''' row whose change is judged notable gets an activity; old rows left without a match
    ''' afterwards get a "left" activity. Returns False only when no default activity type exists,
    ''' True after processing.
    ''' </summary>
    Public Overridable Function CreazioneAutomaticaAttivita_CambioOrganizzazione(ByVal strDitta As String, ByVal dttOrganizzazioneNew As DataTable, ByVal dttOrganizzazioneOld As DataTable) As Boolean

        Try


            'Ritorna il tipo di attività di default
            Dim lTaco As Integer = oCldComm.RitornaTipoAttivitaDefault(strDitta, "C")
            If lTaco = 0 Then Return False


            ' The tables are copied so the caller's tables and their row states are left untouched
            ' by the Delete and AcceptChanges calls below.
            Dim dttOrganizzazione_TempOld As DataTable = dttOrganizzazioneOld.Copy
            Dim dttOrganizzazione_TempNew As DataTable = dttOrganizzazioneNew.Copy

            ' AcceptChanges on the copies drops rows marked Deleted and clears pending states. A
            ' contact deleted from the new table is therefore absent from TempNew and stays
            ' unmatched in TempOld, which the second loop reports as "left".
            dttOrganizzazione_TempOld.AcceptChanges()
            dttOrganizzazione_TempNew.AcceptChanges()

            Dim dtrOrganizzazioneOld_Temp As DataRow()
            Dim dtrOrganizzazioneOld As DataRow

            Dim dttCRACT As DataTable
            Dim strOggetto As String
            For Each dtrOrganizzazioneNew As DataRow In dttOrganizzazione_TempNew.Rows

                ' NTSCInt turns the key into a number before it is put into the filter. If several
                ' old rows share the same og_progr, only the first is used.
                dtrOrganizzazioneOld_Temp = dttOrganizzazione_TempOld.Select("og_progr = " & NTSCInt(dtrOrganizzazioneNew("og_progr")))
                If dtrOrganizzazioneOld_Temp.Length > 0 Then
                    dtrOrganizzazioneOld = dtrOrganizzazioneOld_Temp(0)
                Else
                    dtrOrganizzazioneOld = Nothing
                End If

                ' Evaluation must happen before the old row is deleted below, because it reads
                ' that row.
                strOggetto = CreazioneAutomaticaAttivita_CambioOrganizzazione_ValutaOrganizzazioneCambiata(strDitta, dtrOrganizzazioneNew, dtrOrganizzazioneOld)
                If Not dtrOrganizzazioneOld Is Nothing Then
                    ' Matched old rows are removed and committed, so after this loop TempOld holds
                    ' only old rows with no counterpart in the new table.
                    dtrOrganizzazioneOld.Delete()
                    dttOrganizzazione_TempOld.AcceptChanges()
                End If

                If strOggetto = "" Then Continue For

                dttCRACT = CreazioneAutomaticaAttivita_CambioOrganizzazione_PreparaDati(strDitta, dtrOrganizzazioneNew, lTaco, strOggetto)
                ' The Boolean returned by SalvaNuovaAttivita is not checked, so a failed save does
                ' not stop the loop or change the result.
                oCldComm.SalvaNuovaAttivita(dttCRACT)

            Next

            ' Reuses the same variable as the loop variable. Rows with og_progr 0 are skipped.
            For Each dtrOrganizzazioneOld In dttOrganizzazione_TempOld.Rows
                If NTSCInt(dtrOrganizzazioneOld.Item("og_progr")) = 0 Then Continue For
                ' Passing Nothing as the new row sends the evaluator into its "contact left"
                ' branch, and the activity is built from the old row.
                Dim strOggettoOld As String = CreazioneAutomaticaAttivita_CambioOrganizzazione_ValutaOrganizzazioneCambiata(strDitta, Nothing, dtrOrganizzazioneOld)
                If strOggettoOld = "" Then Continue For
                Dim dttCRACTOld As DataTable = CreazioneAutomaticaAttivita_CambioOrganizzazione_PreparaDati(strDitta, dtrOrganizzazioneOld, lTaco, strOggettoOld)
                oCldComm.SalvaNuovaAttivita(dttCRACTOld)
            Next

            Return True

        Catch ex As Exception
            ' On the non-throwing path the function ends without a Return, so it yields the
            ' Boolean default, False.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function


    ''' <summary>
    ''' Checks run in this order and the first match wins: no old row; no new row; og_old flag
    ''' changed; end date changed; lead cleared to -1; lead set from -1. Every branch returns an
    ''' empty string when the lead code it uses is zero or negative, so rows without a real lead
    ''' never produce an activity.
    ''' </summary>
    Public Overridable Function CreazioneAutomaticaAttivita_CambioOrganizzazione_ValutaOrganizzazioneCambiata(ByVal strDitta As String, ByVal dtrOrganizzazioneNew As DataRow, ByVal dtrOrganizzazioneOld As DataRow) As String
        '1 = Nuovo contatto
        '2 = Contatto lascia
        '3 = Contatto entra
        '4 = Contatto ritorna
        '5 = Notifica lascerà
        Dim lCodLead As Integer = 0
        ' Passed to ValCodiceDb for the LEADS lookup and then placed in the subject text.
        Dim strDescLead As String = ""

        Try

            '*** Nuovo contatto
            If dtrOrganizzazioneOld Is Nothing Then
                lCodLead = NTSCInt(dtrOrganizzazioneNew.Item("og_codlead"))
                If lCodLead <= 0 Then Return ""

                oCldComm.ValCodiceDb(lCodLead.ToString, strDitta, "LEADS", "N", strDescLead, Nothing, "", "", "")

                Return oApp.Tr(Me, 130481599296992328, "|" & NTSCStr(dtrOrganizzazioneNew.Item("og_descont")) & " " & NTSCStr(dtrOrganizzazioneNew.Item("og_descont2")) & "| ha iniziato a lavorare per |" & strDescLead & "|")

                '*** Contatto cancellato
            ElseIf dtrOrganizzazioneNew Is Nothing Then
                lCodLead = NTSCInt(dtrOrganizzazioneOld.Item("og_codlead"))
                If lCodLead <= 0 Then Return ""

                oCldComm.ValCodiceDb(lCodLead.ToString, strDitta, "LEADS", "N", strDescLead, Nothing, "", "", "")

                Return oApp.Tr(Me, 130481599383923047, "|" & NTSCStr(dtrOrganizzazioneOld.Item("og_descont")) & " " & NTSCStr(dtrOrganizzazioneOld.Item("og_descont2")) & "| ha lasciato |" & strDescLead & "|")

                '*** Controllo se cambiato contatto
            ElseIf NTSCStr(dtrOrganizzazioneNew.Item("og_old")) <> NTSCStr(dtrOrganizzazioneOld.Item("og_old")) Then
                lCodLead = NTSCInt(dtrOrganizzazioneNew.Item("og_codlead"))
                If lCodLead <= 0 Then Return ""

                oCldComm.ValCodiceDb(lCodLead.ToString, strDitta, "LEADS", "N", strDescLead, Nothing, "", "", "")

                ' An og_old value of "S" on the new row yields "left"; any other value after a
                ' change yields "started working for".
                If NTSCStr(dtrOrganizzazioneNew.Item("og_old")) = "S" Then
                    Return oApp.Tr(Me, 130481754920335807, "|" & NTSCStr(dtrOrganizzazioneNew.Item("og_descont")) & " " & NTSCStr(dtrOrganizzazioneNew.Item("og_descont2")) & "| ha lasciato |" & strDescLead & "|")
                Else
                    Return oApp.Tr(Me, 130481602815369884, "|" & NTSCStr(dtrOrganizzazioneNew.Item("og_descont")) & " " & NTSCStr(dtrOrganizzazioneNew.Item("og_descont2")) & "| ha iniziato a lavorare per |" & strDescLead & "|")
                End If

                '*** Controllo cambio data di fine utilizzo
            ElseIf (NTSCDate(dtrOrganizzazioneNew.Item("og_dtfine")) <> NTSCDate(dtrOrganizzazioneOld.Item("og_dtfine"))) AndAlso (NTSCDate(dtrOrganizzazioneNew.Item("og_dtfine")) < New Date(2099, 12, 31)) Then
                lCodLead = NTSCInt(dtrOrganizzazioneNew.Item("og_codlead"))
                If lCodLead <= 0 Then Return ""

                oCldComm.ValCodiceDb(lCodLead.ToString, strDitta, "LEADS", "N", strDescLead, Nothing, "", "", "")

                ' Compared with Now including the time, so an end date of today at midnight is
                ' already past and gives the "ha lasciato ... il" text rather than "lascerà".
                If NTSCDate(dtrOrganizzazioneNew.Item("og_dtfine")) > Now Then
                    Return oApp.Tr(Me, 130481793410247488, "|" & NTSCStr(dtrOrganizzazioneNew.Item("og_descont")) & " " & NTSCStr(dtrOrganizzazioneNew.Item("og_descont2")) & "| lascerà |" & strDescLead & "| il | " & NTSCDate(dtrOrganizzazioneNew.Item("og_dtfine")) & "|")
                Else
                    Return oApp.Tr(Me, 130481793429912093, "|" & NTSCStr(dtrOrganizzazioneNew.Item("og_descont")) & " " & NTSCStr(dtrOrganizzazioneNew.Item("og_descont2")) & "| ha lasciato |" & strDescLead & "| il | " & NTSCDate(dtrOrganizzazioneNew.Item("og_dtfine")) & "|")
                End If

                '*** Cambiato lead da un valore ad un vuoto
            ElseIf (NTSCInt(dtrOrganizzazioneNew.Item("og_codlead")) = -1 AndAlso NTSCInt(dtrOrganizzazioneOld.Item("og_codlead")) <> -1) Then
                ' Takes the lead from the old row, since the new row holds -1, which the check
                ' below would reject.
                lCodLead = NTSCInt(dtrOrganizzazioneOld.Item("og_codlead"))
                If lCodLead <= 0 Then Return ""

                oCldComm.ValCodiceDb(lCodLead.ToString, strDitta, "LEADS", "N", strDescLead, Nothing, "", "", "")

                Return oApp.Tr(Me, 130481755019755034, "|" & NTSCStr(dtrOrganizzazioneNew.Item("og_descont")) & " " & NTSCStr(dtrOrganizzazioneNew.Item("og_descont2")) & "| ha lasciato |" & strDescLead & "|")

                '*** Cambiato lead da un vuoto ad un valore
            ElseIf (NTSCInt(dtrOrganizzazioneNew.Item("og_codlead")) <> -1 AndAlso NTSCInt(dtrOrganizzazioneOld.Item("og_codlead")) = -1) Then
                lCodLead = NTSCInt(dtrOrganizzazioneNew.Item("og_codlead"))
                If lCodLead <= 0 Then Return ""

                oCldComm.ValCodiceDb(lCodLead.ToString, strDitta, "LEADS", "N", strDescLead, Nothing, "", "", "")

                Return oApp.Tr(Me, 130481602786581069, "|" & NTSCStr(dtrOrganizzazioneNew.Item("og_descont")) & " " & NTSCStr(dtrOrganizzazioneNew.Item("og_descont2")) & "| ha iniziato a lavorare per |" & strDescLead & "|")

            End If


        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

        ' Reached when no branch matched, or after an error that was not rethrown.
        Return ""

    End Function


    Public Overridable Function CreazioneAutomaticaAttivita_CambioOrganizzazione_PreparaDati(ByVal strDitta As String, ByVal dtrOrganizzazione As DataRow, ByVal lTaco As Integer, ByVal strOggetto As String) As DataTable
        Dim dttDest As New DataTable

        Try
            '*** Nuovo Cliente
            '-----------------------------------------------------
            'Preparazione tabella con i dati da registrare
            '-----------------------------------------------------
            oCldComm.GetTableStructure("CRACT", False, dttDest, Nothing)
            oCldComm.SetTableDefaultValueFromDB("CRACT", dttDest.DataSet)
            dttDest.Rows.Add()
            With dttDest.Rows(0)
                .Item("codditt") = strDitta
                .Item("ca_codlead") = dtrOrganizzazione.Item("og_codlead")
                .Item("ca_organig") = dtrOrganizzazione.Item("og_progr")
                .Item("ca_oggetto") = strOggetto
                .Item("ca_codtaco") = lTaco
                .Item("ca_status") = "E"
                .Item("ca_note") = " "
                .Item("ca_ultagg") = Now
                .Item("ca_opnome") = oApp.User.Nome

                .Item("ca_dataes") = Now.ToShortDateString
                .Item("ca_oraes") = ConvOra60Ora100(NTSCDec(Now.Hour & "," & Now.Minute.ToString("00")), oApp.NDecSuTempiDiba)
                .Item("ca_opnomeinc") = oApp.User.Nome
            End With


        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

        Return dttDest
    End Function


    ''' <summary>
    ''' The subject is evaluated first, so no activity-type lookup is made when the status did not
    ''' change. The result of SalvaNuovaAttivita is returned as is.
    ''' </summary>
    Public Overridable Function CreazioneAutomaticaAttivita_CambioStatusCommercialeLead(ByVal strDitta As String, ByVal dtrLead As DataRow) As Boolean

        Try

            Dim strOggetto As String = CreazioneAutomaticaAttivita_CambioStatusCommercialeLead_ValutaStatusCambiato(strDitta, dtrLead)
            If strOggetto = "" Then Return False

            'Ritorna il tipo di attività di default
            Dim lTaco As Integer = oCldComm.RitornaTipoAttivitaDefault(strDitta, "S")
            If lTaco = 0 Then Return False


            '-----------------------------------------------------
            'Preparazione dati per l'inserimento
            '-----------------------------------------------------
            Dim dttCRACT As DataTable = CreazioneAutomaticaAttivita_CambioStatusCommercialeLead_PreparaDati(strDitta, dtrLead, lTaco, strOggetto)


            '-----------------------------------------------------
            'Inserimento
            '-----------------------------------------------------
            Return oCldComm.SalvaNuovaAttivita(dttCRACT)

        Catch ex As Exception
            ' If the error is not rethrown, the function ends without a Return and yields False.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function


    Public Overridable Function CreazioneAutomaticaAttivita_CambioStatusCommercialeLead_ValutaStatusCambiato(ByVal strDitta As String, ByVal dtrLead As DataRow) As String

        Dim strStatus As String = ""
        Dim lTabStco As Integer

        Try
            ' Only a Modified row has an Original version to compare against. Added or unchanged
            ' rows skip the check and return an empty string, so a new lead never creates a status
            ' activity.
            If dtrLead.RowState = DataRowState.Modified Then
                ' Compares the current and original values as integers, so a change between null
                ' and 0 reads as 0 on both sides and is ignored.
                If NTSCInt(dtrLead.Item("le_codstco")) <> NTSCInt(dtrLead.Item("le_codstco", DataRowVersion.Original)) Then
                    lTabStco = NTSCInt(dtrLead.Item("le_codstco"))
                    ' A current value of zero is reported as the status being removed, without a
                    ' TABSTCO lookup.
                    If lTabStco = 0 Then
                        Return oApp.Tr(Me, 130481755087742050, "Lo status è stato rimosso")
                    Else
                        oCldComm.ValCodiceDb(lTabStco.ToString, strDitta, "TABSTCO", "N", strStatus, Nothing, "", "", "")
                        Return oApp.Tr(Me, 130481755145472107, "Lo status è diventato '|" & strStatus & "|'")
                    End If
                End If
            End If

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

        Return ""

    End Function


    ''' <summary>
    ''' Same layout as the other builders, but ca_organig is set to 0 and ca_codlead comes from
    ''' le_codlead; ca_codoppo is left at its default.
    ''' </summary>
    Public Overridable Function CreazioneAutomaticaAttivita_CambioStatusCommercialeLead_PreparaDati(ByVal strDitta As String, ByVal dtrLead As DataRow, ByVal lTaco As Integer, ByVal strOggetto As String) As DataTable
        Dim dttDest As New DataTable

        Try
            '*** Nuovo Cliente
            '-----------------------------------------------------
            'Preparazione tabella con i dati da registrare
            '-----------------------------------------------------
            oCldComm.GetTableStructure("CRACT", False, dttDest, Nothing)
            oCldComm.SetTableDefaultValueFromDB("CRACT", dttDest.DataSet)
            dttDest.Rows.Add()
            With dttDest.Rows(0)
                .Item("codditt") = strDitta
                .Item("ca_codlead") = dtrLead.Item("le_codlead")
                .Item("ca_organig") = 0
                .Item("ca_oggetto") = strOggetto
                .Item("ca_codtaco") = lTaco
                .Item("ca_status") = "E"
                .Item("ca_note") = " "
                .Item("ca_ultagg") = Now
                .Item("ca_opnome") = oApp.User.Nome

                .Item("ca_dataes") = Now.ToShortDateString
                .Item("ca_oraes") = ConvOra60Ora100(NTSCDec(Now.Hour & "," & Now.Minute.ToString("00")), oApp.NDecSuTempiDiba)
                .Item("ca_opnomeinc") = oApp.User.Nome
            End With


        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

        ' As in the other builders, if an error is not rethrown the possibly partial table is
        ' still returned, and the caller passes it on to SalvaNuovaAttivita.
        Return dttDest
    End Function


#End Region

End Class
