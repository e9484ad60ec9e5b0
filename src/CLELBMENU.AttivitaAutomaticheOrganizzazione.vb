' Creates automatic CRM activities when an organization's commercial status changes, links guest
' operators with CRM users through lead access records, and checks whether a promotion clashes
' with the others on a card type. For a status change, the main function pairs each new
' organization row with its old row by og_progr. The ValutaStatusCambiato function returns a
' subject text, or "" when nothing changed. PreparaDati builds a one-row CRACT table, which
' oCldComm saves. Every method shares oCldComm for data access and handles errors the same way:
' GestErrorCallThrow decides between throwing an NTSException and raising a remote event, and in
' the second case the function ends with its default return value.
Imports System.Data.SqlClient


Imports PersistentLayer
Imports SytaVan.CLN__STD
Imports SytaVan.CLNServer__STD
Imports SytaVan.CLE__APP
Imports SytaVan.CLSAgent__MSN
Imports SytaVan.CLDLBMENU.CLDORDCLI


Partial Public Class CLELBMENU
	Inherits CLE__BASN


    Public Overridable Function CreazioneAutomaticaAttivita_CambioStatusCommercialeOrganizzazione(ByVal strDitta As String, ByVal dttOrganizzazioneNew As DataTable, ByVal dttOrganizzazioneOld As DataTable) As Boolean
        Try


            Dim lTaco As Integer


            ' Without a default activity type for the "S" argument there is nothing to assign to
            ' the activities, so the whole run is abandoned with False before any row is examined.
            lTaco = oCldComm.RitornaTipoAttivitaDefault(strDitta, "S")

            If lTaco = 0 Then Return False

            ' The copies let AcceptChanges below work without altering the caller's tables,
            ' because the ByVal parameters are only rebound locally.
            dttOrganizzazioneOld = dttOrganizzazioneOld.Copy
            dttOrganizzazioneNew = dttOrganizzazioneNew.Copy

            ' AcceptChanges removes rows marked Deleted, so the loop and Select never touch a
            ' deleted row, whose fields cannot be read.
            dttOrganizzazioneOld.AcceptChanges()
            dttOrganizzazioneNew.AcceptChanges()


            Dim dtrOrganizzazione As DataRow
            Dim dtrOrganizzazioneOld As DataRow

            Dim dtrsOrganizzazione() As DataRow

            For Each dtrOrganizzazione In dttOrganizzazioneNew.Rows

                ' The old row is matched on og_progr, forced to an integer so the filter is a
                ' plain numeric comparison, e.g. "og_progr = 15".
                dtrsOrganizzazione = dttOrganizzazioneOld.Select("og_progr = " & NTSCInt(dtrOrganizzazione("og_progr")))

                ' An organization with no old row, such as one just inserted, gets no activity.
                If dtrsOrganizzazione.Length = 0 Then

                Else

                    dtrOrganizzazioneOld = dtrsOrganizzazione(0)

                    Dim strOggetto As String
                    Dim dttAttivita As DataTable

                    strOggetto = CreazioneAutomaticaAttivita_CambioStatusCommercialeOrganizzazione_ValutaStatusCambiato(strDitta, dtrOrganizzazione, dtrOrganizzazioneOld)

                    ' An empty subject means the status code did not change, so no activity is
                    ' made for this row.
                    If strOggetto = "" Then Continue For


                    dttAttivita = CreazioneAutomaticaAttivita_CambioStatusCommercialeOrganizzazione_PreparaDati(strDitta, dtrOrganizzazione, lTaco, strOggetto)


                    ' Each organization whose status changed gets exactly one saved activity.
                    oCldComm.SalvaNuovaAttivita(dttAttivita)

                End If


            Next

            ' True only means the run finished; it is also returned when no activity was created.
            Return True

        Catch ex As Exception

            ' When the error is not rethrown, the function falls through and returns False, the
            ' Boolean default.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If

        End Try
    End Function


    Public Overridable Function CreazioneAutomaticaAttivita_CambioStatusCommercialeOrganizzazione_ValutaStatusCambiato(ByVal strDitta As String, ByVal dtrOrganizzazioneNew As DataRow, ByVal dtrOrganizzazioneOld As DataRow) As String
        Try


            Dim lTipoStatusCommerciale As Integer

            Dim strTipoStatusCommerciale As String = ""

            ' With either row missing there is nothing to compare, and "" tells the caller to skip
            ' the row.
            If dtrOrganizzazioneNew Is Nothing OrElse
                dtrOrganizzazioneOld Is Nothing Then Return ""


            ' The codes are compared as integers. For example, old 3 and new 3 return "", while
            ' old 3 and new 0 or old 0 and new 5 go on to build a subject.
            If NTSCInt(dtrOrganizzazioneNew("og_codstco")) = NTSCInt(dtrOrganizzazioneOld("og_codstco")) Then Return ""


            lTipoStatusCommerciale = NTSCInt(dtrOrganizzazioneNew("og_codstco"))

            ' A new code of 0 means the organization has no status any more, so the subject
            ' reports a removal and no description is looked up.
            If lTipoStatusCommerciale = 0 Then

                ' The subject names the organization by og_descont and og_descont2, joined with a
                ' single space.
                Return oApp.Tr(Me, 130481615953828580, "Lo status di |" & NTSCStr(dtrOrganizzazioneNew("og_descont")) & " " & NTSCStr(dtrOrganizzazioneNew("og_descont2")) & "| è stato rimosso")

            Else

                Dim dttTabStco As DataTable = Nothing

                ' The status description is read from TABSTCO into strTipoStatusCommerciale. The
                ' return value is not checked, and the variable starts as "".
                Call oCldComm.ValCodiceDb(lTipoStatusCommerciale.ToString, strDitta, "TABSTCO", "N", strTipoStatusCommerciale, dttTabStco)

                Return oApp.Tr(Me, 130481615934467654, "Lo status di |" & NTSCStr(dtrOrganizzazioneNew("og_descont")) & " " & NTSCStr(dtrOrganizzazioneNew("og_descont2")) & "| è diventato '|" & strTipoStatusCommerciale & "|'")

            End If


        Catch ex As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If

        End Try

        ' Reached only after an error was turned into a remote event, so the caller sees "" and
        ' skips the row.
        Return ""

    End Function


    ''' <summary>
    ''' Returns a new, unsaved CRACT table holding one activity row for the organization, with the
    ''' given type and subject.
    ''' </summary>
    Public Overridable Function CreazioneAutomaticaAttivita_CambioStatusCommercialeOrganizzazione_PreparaDati(ByVal strDitta As String, ByVal dtrOrganizzazione As DataRow, ByVal lTaco As Integer, ByVal strOggetto As String) As DataTable


        Dim dttAttivita As New DataTable


        Try


            ' GetTableStructure gives the empty table the CRACT columns. The table's DataSet is
            ' used on the next line to apply the database defaults, so this order must stay.
            Call oCldComm.GetTableStructure("CRACT", False, dttAttivita)

            Call oCldComm.SetTableDefaultValueFromDB("CRACT", dttAttivita.DataSet)


            ' Rows.Add() with no values creates a single row that starts from the column defaults.
            ' The fields below then overwrite those defaults.
            dttAttivita.Rows.Add()


            With dttAttivita.Rows(0)

                .Item("codditt") = strDitta
                ' The activity is tied to the organization through its lead code (og_codlead) and
                ' its progressive number (og_progr).
                .Item("ca_codlead") = dtrOrganizzazione("og_codlead")
                .Item("ca_organig") = dtrOrganizzazione("og_progr")
                .Item("ca_oggetto") = strOggetto
                .Item("ca_codtaco") = lTaco
                .Item("ca_status") = "E"
                .Item("ca_note") = " "

                .Item("ca_ultagg") = Now
                .Item("ca_opnome") = oApp.User.Nome
                ' The date is stored as a short date string, whose format follows the current
                ' culture.
                .Item("ca_dataes") = Now.ToShortDateString
                ' The time is passed as hours with two-digit minutes after a comma, so 9:05
                ' becomes "9,05" and 9:50 becomes "9,50". It is converted with
                ' oApp.NDecSuTempiDiba decimals.
                .Item("ca_oraes") = ConvOra60Ora100(NTSCDec(Now.Hour & "," & Now.Minute.ToString("00")), oApp.NDecSuTempiDiba)
                .Item("ca_opnomeinc") = oApp.User.Nome


            End With

        Catch ex As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If


        End Try


        ' The table is returned even after a handled error, so it may lack its row or have some
        ' fields unset.
        Return dttAttivita

    End Function


    ''' <summary>
    ''' Delegates entirely to oCldComm, adding only the shared error handling.
    ''' </summary>
    Public Overridable Sub GeneraLeadFittizio()
        Try

            oCldComm.GeneraLeadFittizio()

        Catch ex As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If

        End Try
    End Sub


    ''' <summary>
    ''' Finds the operators who have access to lead lLead and creates a relation between each
    ''' visible operator and strGuest. It then sends an info message and returns True.
    ''' </summary>
    Public Overridable Function CollegaGuestConUtentiCRM(ByVal strDitta As String, ByVal lLead As Integer, ByVal strGuest As String) As Boolean

        Try


            Dim dttOpAcLead As DataTable

            dttOpAcLead = oCldComm.TrovaAccessiLeadDaLead(strDitta, lLead)

            For Each dtrAcLead As DataRow In dttOpAcLead.Rows

                ' Only the exact value "N" skips a row; any other value in opcr_crmvis, including
                ' an empty one, creates a relation.
                If NTSCStr(dtrAcLead("opcr_crmvis")) = "N" Then Continue For

                oCldComm.CreaRelazione(NTSCStr(dtrAcLead("opcr_opnome")), strGuest)

            Next

            ' The info message is sent even when no access row was found and no relation was
            ' created.
            Me.ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 130543788255903814, "Operazione completata.")))

            Return True

        Catch ex As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ' On this path the function returns False, the Boolean default.
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If

        End Try
    End Function


    ''' <summary>
    ''' Works in the opposite direction to CollegaGuestConUtentiCRM: starting from one CRM user, it
    ''' finds the guest operators (og_coperat) of the leads that user can access and relates each of
    ''' them to the user.
    ''' </summary>
    Public Overridable Function CollegaUtenteCRMConLeadGuest(ByVal strUtenteCRM As String) As Boolean

        Try


            Dim dttGuestsDaUtentiCRM As DataTable

            dttGuestsDaUtentiCRM = oCldComm.TrovaOperatoriGuestDaAccessiLead(strUtenteCRM)

            For Each dtrGuestsDaUtentiCRM As DataRow In dttGuestsDaUtentiCRM.Rows

                ' As in the other direction, rows with opcr_crmvis = "N" are skipped.
                If NTSCStr(dtrGuestsDaUtentiCRM("opcr_crmvis")) = "N" Then Continue For

                oCldComm.CreaRelazione(NTSCStr(dtrGuestsDaUtentiCRM("og_coperat")), strUtenteCRM)

            Next

            ' Sent unconditionally after the loop, even if the table was empty.
            Me.ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 130543799191793489, "Operazione completata.")))

            Return True

        Catch ex As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If

        End Try
    End Function


    ' Controllo promozione applicata a tipi tessera
    Public Overridable Function CompatibilitaPromozioni(ByVal strDitta As String, ByVal lPromo As Integer, ByVal lTipoTessera As Integer, Optional ByVal dtrPromo As DataRow = Nothing) As Boolean
        ' Returns True when the promotion clashes with none of the others on the card type, or
        ' when it cannot be checked. Two promotions clash when they have the same tb_tipopr and
        ' different codes, share a department, and overlap in dates, hours and at least one
        ' flagged weekday. The exception is when both have tb_fltutti = "N" and
        ' ControllaPromoArticoli returns True. Every clash is collected and reported together,
        ' then False is returned.
        Try

            ' dttPromoPresentiSuTipoTessera = tabella con i dati delle promozioni presenti sul tipo tessera esaminato
            Dim dttPromoPresentiSuTipoTessera As New DataTable
            ' dttTabellaReprCorrente = tabella temporanea con i dati del tipo promo che compare in riga
            Dim dttTabellaReprCorrente As New DataTable
            Dim dtrTabellaReprCorrente As DataRow
            ' Situazione articoli
            Dim bCatArticoliValida As Boolean
            ' Dichiarazione contatori
            Dim lCont, lCont2 As Integer
            ' Controllo date periodo di validità
            Dim strDatiTipoTessera As String
            ' Serve per tener traccia di una promo utilizzata piu di una volta con date diverse
            strDatiTipoTessera = ""
            Dim dtmDataInizioValidita, dtmDataFineValidita As Date
            Dim dOraInizioValidita, dOraFineValidita As Decimal

            Dim dtrPromoPresTipoTessera() As DataRow

            ' Missing input only triggers a warning and returns True, so the caller carries on as
            ' if the promotions were compatible. Because Or is used, all three conditions are
            ' evaluated.
            If strDitta.Trim = "" Or lPromo = 0 Or lTipoTessera = 0 Then
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129394731358279184, "Impossibile verificare la compatibilità delle promozioni sul tipo tessera")))
                Return True
            End If

            ' Loads every promotion attached to the card type; the skipped optional arguments keep
            ' their defaults.
            If Not oCldComm.CaricaPromoDaTipoTessera(strDitta, lTipoTessera, , , , , , dttPromoPresentiSuTipoTessera) Then Return False


            If dtrPromo Is Nothing Then

                ' Without a row from the caller, the promotion is read from TABREPR. Rows(0)
                ' expects the lookup to have returned at least one row.
                If Not oCldComm.ValCodiceDb(lPromo.ToString, strDitta, "TABREPR", "N", "", dttTabellaReprCorrente) Then Return False
                dtrTabellaReprCorrente = dttTabellaReprCorrente.Rows(0)

            Else

                dtrTabellaReprCorrente = dtrPromo

            End If


            ' Promotions of type "Q" or "V" are never checked and always count as compatible.
            If NTSCStr(dtrTabellaReprCorrente("tb_tipopr")) = "Q" OrElse NTSCStr(dtrTabellaReprCorrente("tb_tipopr")) = "V" Then Return True

            ' Leggo i dati della promo corrente con l'intero tipo tessera

            dtrPromoPresTipoTessera = dttPromoPresentiSuTipoTessera.Select("tb_tipopr = " & CStrSQL(dtrTabellaReprCorrente("tb_tipopr")))

            ' Se per qualche motivo non torova la tabella ....
            If dtrPromoPresTipoTessera.Length = 0 Then Return True

            ' Controllo le promozioni presenti sul tipo tessera che sono diverse da quella corrente
            For lCont = 0 To dtrPromoPresTipoTessera.Length - 1

                ' Esclusi gli elementi uguali
                If NTSCInt(dtrPromoPresTipoTessera(lCont)("tb_codrepr")) <> NTSCInt(dtrTabellaReprCorrente("tb_codrepr")) Then

                    ' Se vengono applicate a reparti in comune (oppure su tutti i reparti)
                    ' e le date di validita sono accavallate allora so che ho un problema di compatibilità
                    If NTSCInt(dtrPromoPresTipoTessera(lCont)("tb_codrere")) = NTSCInt(dtrTabellaReprCorrente("tb_codrere")) OrElse _
                        NTSCInt(dtrPromoPresTipoTessera(lCont)("tb_codrere")) = 0 OrElse _
                        NTSCInt(dtrTabellaReprCorrente("tb_codrere")) = 0 Then

                        ' Controllo le date accavallate di validità ci sono ?

                        ' Trovo la data maggiore di inizio
                        If NTSCDate(dtrPromoPresTipoTessera(lCont)("tb_datini")) > NTSCDate(dtrTabellaReprCorrente("tb_datini")) Then
                            ' The date overlap runs from the later start to the earlier end. For
                            ' example, 1–20 March against 10–31 March gives 10–20 March.
                            dtmDataInizioValidita = NTSCDate(dtrPromoPresTipoTessera(lCont)("tb_datini"))
                        Else
                            dtmDataInizioValidita = NTSCDate(dtrTabellaReprCorrente("tb_datini"))
                        End If

                        ' Trovo la data minore di fine validità
                        If NTSCDate(dtrPromoPresTipoTessera(lCont)("tb_datfin")) < NTSCDate(dtrTabellaReprCorrente("tb_datfin")) Then
                            dtmDataFineValidita = NTSCDate(dtrPromoPresTipoTessera(lCont)("tb_datfin"))
                        Else
                            dtmDataFineValidita = NTSCDate(dtrTabellaReprCorrente("tb_datfin"))
                        End If

                        ' Controllo se l'intervallo di validità comba con il periodo delle 2 promo
                        If dtmDataInizioValidita > dtmDataFineValidita Then
                            ' When the later start falls after the earlier end, the ranges are
                            ' disjoint. For example, 1–5 against 10–20 gives start 10 and end 5.
                            ' Equal dates still count as a one-day overlap.
                            GoTo UscitaProssimoTipoPromo
                        End If

                        ' Trovo l'orario maggiore di inizio validità
                        If NTSCDec(dtrPromoPresTipoTessera(lCont)("tb_orini")) > NTSCDec(dtrTabellaReprCorrente("tb_orini")) Then
                            ' Hours are overlapped the same way, as plain decimals with no wrap
                            ' past midnight. For example, 8–12 against 11–18 gives 11–12.
                            dOraInizioValidita = NTSCDec(dtrPromoPresTipoTessera(lCont)("tb_orini"))
                        Else
                            dOraInizioValidita = NTSCDec(dtrTabellaReprCorrente("tb_orini"))
                        End If

                        ' Trovo l'orario minore di fine validità
                        If NTSCDec(dtrPromoPresTipoTessera(lCont)("tb_orfin")) < NTSCDec(dtrTabellaReprCorrente("tb_orfin")) Then
                            dOraFineValidita = NTSCDec(dtrPromoPresTipoTessera(lCont)("tb_orfin"))
                        Else
                            dOraFineValidita = NTSCDec(dtrTabellaReprCorrente("tb_orfin"))
                        End If

                        ' Controllo se l'intervallo di orario di validità comba con il periodo delle 2 promo
                        If dOraInizioValidita > dOraFineValidita Then
                            GoTo UscitaProssimoTipoPromo
                        End If

                        ' Ora che so che le date coincidono, controllo che i giorni della settimana validi siano o meno coincidenti
                        ' Se si allora ho l'incompatibilità, se no passo alla prossima promo
                        bCatArticoliValida = True
                        ' Seven steps from the overlap start cover every weekday once. The loop
                        ' stops earlier at the overlap end, so a Friday–Saturday overlap checks
                        ' only tb_flven and tb_flsab.
                        For lCont2 = 0 To 6

                            Select Case dtmDataInizioValidita.AddDays(lCont2).DayOfWeek

                                ' A weekday clashes only when both promotions have that day's flag
                                ' set to "S".
                                Case DayOfWeek.Monday
                                    If NTSCStr(dtrPromoPresTipoTessera(lCont)("tb_fllun")) = "S" And NTSCStr(dtrTabellaReprCorrente("tb_fllun")) = "S" Then
                                        bCatArticoliValida = False
                                        Exit For
                                    End If

                                Case DayOfWeek.Tuesday
                                    If NTSCStr(dtrPromoPresTipoTessera(lCont)("tb_flmar")) = "S" And NTSCStr(dtrTabellaReprCorrente("tb_flmar")) = "S" Then
                                        bCatArticoliValida = False
                                        Exit For
                                    End If

                                Case DayOfWeek.Wednesday
                                    If NTSCStr(dtrPromoPresTipoTessera(lCont)("tb_flmer")) = "S" And NTSCStr(dtrTabellaReprCorrente("tb_flmer")) = "S" Then
                                        bCatArticoliValida = False
                                        Exit For
                                    End If

                                Case DayOfWeek.Thursday
                                    If NTSCStr(dtrPromoPresTipoTessera(lCont)("tb_flgio")) = "S" And NTSCStr(dtrTabellaReprCorrente("tb_flgio")) = "S" Then
                                        bCatArticoliValida = False
                                        Exit For
                                    End If

                                Case DayOfWeek.Friday
                                    If NTSCStr(dtrPromoPresTipoTessera(lCont)("tb_flven")) = "S" And NTSCStr(dtrTabellaReprCorrente("tb_flven")) = "S" Then
                                        bCatArticoliValida = False
                                        Exit For
                                    End If

                                Case DayOfWeek.Saturday
                                    If NTSCStr(dtrPromoPresTipoTessera(lCont)("tb_flsab")) = "S" And NTSCStr(dtrTabellaReprCorrente("tb_flsab")) = "S" Then
                                        bCatArticoliValida = False
                                        Exit For
                                    End If

                                Case DayOfWeek.Sunday
                                    If NTSCStr(dtrPromoPresTipoTessera(lCont)("tb_fldom")) = "S" And NTSCStr(dtrTabellaReprCorrente("tb_fldom")) = "S" Then
                                        bCatArticoliValida = False
                                        Exit For
                                    End If

                            End Select

                            ' Se sono arrivato al master day della promo in corso
                            ' allora ho raggiunto l'ultimo giorno da valutare
                            If dtmDataInizioValidita.AddDays(lCont2) = dtmDataFineValidita Then Exit For

                        Next

                        ' Controllo la validità della categ. articoli che è a parte, cioè se ho trovato un giorno di 
                        ' accavallamento però è categoria articoli ?
                        If bCatArticoliValida Then GoTo UscitaProssimoTipoPromo

                        ' The article check runs only when both promotions are limited to specific
                        ' articles. If either one has a tb_fltutti value other than "N", the clash
                        ' stands.
                        If NTSCStr(dtrPromoPresTipoTessera(lCont)("tb_fltutti")) = "N" And NTSCStr(dtrTabellaReprCorrente("tb_fltutti")) = "N" Then
                            ' Se le cat articoli sono compatibili, ovvero nessuno dei 2 articoli
                            ' della promozione in corso è compreso nella seconda
                            ' promozione, o viceversa, allora ho evitato un errore di compatibilità
                            If oCldComm.ControllaPromoArticoli(strDitta, dtrPromoPresTipoTessera(lCont), dtrTabellaReprCorrente) Then GoTo UscitaProssimoTipoPromo

                        End If

                        ' Se sono qui allora significa che le date e gli orari di validità con la promozione corrente

                        strDatiTipoTessera &= "    " & NTSCInt(dtrPromoPresTipoTessera(lCont)("tb_codrepr")) & " - " & NTSCStr(dtrPromoPresTipoTessera(lCont)("tb_desrepr")) & vbCrLf

' Every "no clash" case jumps here. The label sits inside the department test, so the For loop
' just moves on to the next promotion.
UscitaProssimoTipoPromo:
                    End If

                End If

            Next

            ' Nessuna promo incompatibile. OK

            If strDatiTipoTessera = "" Then
                ' An empty list means no clash was found for any promotion of the same type.
                Return True
            Else
                Dim dttTabRett As DataTable = Nothing
                ' Filled with the card type description from TABRETT for the message text.
                Dim strDescrTipoTessera As String = ""

                ' The return value is ignored. If the lookup fails, the message shows an empty
                ' card type description.
                Call oCldComm.ValCodiceDb(lTipoTessera.ToString, strDitta, "TABRETT", "N", strDescrTipoTessera, dttTabRett)

                If NTSCStr(dtrTabellaReprCorrente("tb_tipopr")) = "V" Or NTSCStr(dtrTabellaReprCorrente("tb_tipopr")) = "Q" Then

                    Me.ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 129394881890397285, "La promozione '|" & NTSCStr(dtrTabellaReprCorrente("tb_desrepr")) & "|', applicata al tipo tessera '|" & strDescrTipoTessera & "| potrebbe non essere compatibile con le promozioni:") & vbCrLf & strDatiTipoTessera))

                Else

                    ' The message lists each clashing promotion on its own line as code and
                    ' description.
                    Me.ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 129394764530648597, "La promozione '|" & NTSCStr(dtrTabellaReprCorrente("tb_desrepr")) & "|', applicata al tipo tessera '|" & strDescrTipoTessera & "|' non è compatibile con le promozioni:") & vbCrLf & strDatiTipoTessera))

                End If

                ' False is returned only after the user has been told which promotions clash.
                Return False

            End If

        Catch ex As Exception

            ' When the error is not rethrown, the function returns False, so the caller treats the
            ' promotion as incompatible.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If

        End Try
    End Function


End Class
